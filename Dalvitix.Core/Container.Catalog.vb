Imports System.Web
Imports Dalvitix.Common

Partial Public MustInherit Class Container

#Region "Functions"
    ''' <summary>
    ''' NewCatalog creates an unsaved catalog, and GetCatalogList returns the list that stores
    ''' catalogs.
    ''' </summary>
    Public MustOverride Function NewCatalog() As Catalog

    Public MustOverride Function GetCatalogList() As CatalogList

    Public MustOverride Function Catalogs() As List(Of Catalog)

    ''' <summary>
    ''' Looks up a catalog by name. AutoCreate is off by default; when set, it lets the
    ''' implementation create a catalog for an unknown name.
    ''' </summary>
    Public MustOverride Function Catalogs(ByVal Name As String, Optional ByVal AutoCreate As Boolean = False) As Catalog

    Public MustOverride Function Catalogs(ByVal Guid As Guid) As Catalog

    Public MustOverride Function Catalogs(ByVal ID As Integer) As Catalog
#End Region
End Class
