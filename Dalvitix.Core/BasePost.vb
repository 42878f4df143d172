''' <summary>
''' Base for articles, pages and galleries: the stored columns of a post.
''' </summary>
Public MustInherit Class BasePost
    Inherits BaseEntry

    Public Overridable Property ID As Integer
    Public Overridable Property GUID As Guid
    Public Overridable Property Name As String
    Public Overridable Property SlugName As String
    Public Overridable Property Intro As String
    Public Overridable Property Content As String
    Public Overridable Property Note As String
    Public Overridable Property CreateTime As Date
    Public Overridable Property ModifiTime As Date
    Public Overridable Property SiteGUID As Guid
    Public Overridable Property UserGUID As Guid
    Public Overridable Property CatalogGUID As Guid
    Public Overridable Property Tag As String
    Public Overridable Property Status As PostStatus
    Public Overridable Property IsClose As Boolean
    Public Overridable Property IsTop As Boolean
    Public Overridable Property CommentCount As Integer
    Public Overridable Property AttachmentCount As Integer

    ''' <summary>
    ''' Strings start empty; the backing fields are set directly, so no override runs here.
    ''' </summary>
    Public Sub New()
        _Name = String.Empty
        _SlugName = String.Empty
        _Intro = String.Empty
        _Content = String.Empty
        _Note = String.Empty
        _Tag = String.Empty
    End Sub
End Class
