Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    ''' <summary>
    ''' Return a PostList object.
    ''' </summary>
    Public MustOverride Function GetPostList() As PostList


#End Region


End Class
