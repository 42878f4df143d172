Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    Public MustOverride Function NewLink() As Link

    ''' <summary>
    ''' Return a LinkList object.
    ''' </summary>
    Public MustOverride Function GetLinkList() As LinkList
#End Region

End Class
