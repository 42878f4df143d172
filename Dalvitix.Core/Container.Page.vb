Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    ''' <summary>
    ''' NewPage creates an unsaved page, and GetPageList returns the list that stores pages.
    ''' </summary>
    Public MustOverride Function NewPage() As Page

    Public MustOverride Function GetPageList() As PageList
#End Region

End Class
