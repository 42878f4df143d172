''' <summary>
''' Base for catalogs and tags: the stored columns of a category.
''' </summary>
Public MustInherit Class BaseCategory
    Inherits BaseEntry

    Public Overridable Property ID As Integer
    Public Overridable Property GUID As Guid
    Public Overridable Property Name As String
    Public Overridable Property Description As String
    Public Overridable Property Image As String
    Public Overridable Property Content As String
    Public Overridable Property PostCount As Integer
    Public Overridable Property CreateTime As Date
    Public Overridable Property ModifiTime As Date
    Public Overridable Property SiteGUID As Guid
    Public Overridable Property UserGUID As Guid

    ''' <summary>
    ''' Strings start empty; the backing fields are set directly, so no override runs here.
    ''' </summary>
    Public Sub New()
        _Name = String.Empty
        _Description = String.Empty
        _Image = String.Empty
        _Content = String.Empty
    End Sub

    Public Overridable ReadOnly Property Type As CategoryType
        Get
            Return CategoryType.Unknown
        End Get
    End Property
End Class
