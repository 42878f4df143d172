' Deletes comments picked by the query-string id or the posted check boxes, then recounts their
' posts. Affected posts are found from each comment's PostGUID before anything is deleted. The
' deletions, the rebuild of the comments and statistics modules and the post recount share one
' transaction. The admin returns to the referring page, or to comment_list.aspx, with the
' affected-post count.
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
Public Class Comment_Del
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        System_Initialize()

        CheckLogin(True)

        Dim comments As New List(Of Comment)
        Dim posts As List(Of Post)
        Dim affectedPosts As New Dictionary(Of Guid, Post)

        If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
            comments.Add(Container.GetCommentList.Load(CInt(context.Request.QueryString("id"))))
        End If

        If Not IsNothing(context.Request.Form.GetValues("check")) Then
            For Each id As String In context.Request.Form("check").Split(",".ToCharArray)
                comments.Add(Container.GetCommentList.Load(CInt(id)))
            Next
        End If

        For Each comment As Comment In comments
            ' Posts are loaded once per distinct PostGUID, so two deleted comments on one post
            ' count that post once.
            If Not affectedPosts.ContainsKey(comment.PostGUID) Then
                affectedPosts.Add(comment.PostGUID, Container.GetPostList.Load(comment.PostGUID))
            End If
        Next

        Container.BeginTransaction()

        For Each comment As Comment In comments
            Container.GetCommentList.Del(comment.ID)
        Next

        SaveModules(BuildModules(New Guid() {Container.Modules("comments").GUID, Container.Modules("statistics").GUID}))

        posts = New List(Of Post)

        For Each p As Post In affectedPosts.Values
            posts.Add(p)
        Next

        ' Recounting comes after the deletions, inside the same transaction.
        SavePosts(CountPosts(posts))

        Container.EndTransaction()

        context.Session("succeedtip") = "评论已删除,受影响文章(页面,相册)" & affectedPosts.Count.ToString & "篇"

        System_Terminate()

        context.Response.Redirect(Referrer("comment_list.aspx"), True)

    End Sub

End Class
End Namespace
