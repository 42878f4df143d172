Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    ''' <summary>
    ''' NewGallery creates an unsaved gallery, and GetGalleryList returns the list that stores
    ''' galleries.
    ''' </summary>
    Public MustOverride Function NewGallery() As Gallery

    Public MustOverride Function GetGalleryList() As GalleryList

#End Region

End Class
