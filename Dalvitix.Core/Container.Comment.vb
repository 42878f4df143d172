Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    ''' <summary>
    ''' NewComment creates an unsaved comment, and GetCommentList returns the list that stores
    ''' comments.
    ''' </summary>
    Public MustOverride Function NewComment() As Comment

    Public MustOverride Function GetCommentList() As CommentList
#End Region

End Class
