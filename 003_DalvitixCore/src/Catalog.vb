Imports Dalvitix.Common
Imports Dalvitix.Common.ExtensionMethods

Partial Public MustInherit Class Catalog
    Inherits BaseTerm

#Region "Construct"
    Public Sub New(ByVal Container As Container)
        Me.Container = Container
    End Sub

#End Region

#Region "Properties"

    Public Overridable Property Container As Container

    Public Overridable Overloads ReadOnly Property Type As TypeConst
        Get
            Return TypeConst.Category
        End Get
    End Property

    Public Overridable Overloads Property CatalogName As String
        Get
            Return Name
        End Get
        Set(ByVal value As String)
            Me.Name = value
        End Set
    End Property
    Public Overridable Overloads Property CatalogDescription As String
        Get
            Return Description
        End Get
        Set(ByVal value As String)
            Me.Description = value
        End Set
    End Property
    Public Overridable Overloads Property CatalogImage As String
        Get
            Return Image
        End Get
        Set(ByVal value As String)
            Me.Image = value
        End Set
    End Property

    Public Overridable Overloads Property CatalogContent As String
        Get
            Return Content
        End Get
        Set(ByVal value As String)
            Me.Content = value
        End Set
    End Property

#End Region

End Class
