' Marks comments picked by the query-string id or the posted check boxes as spam, which sends them
' back into moderation. Affected posts are loaded first, once per GUID. One transaction then
' updates the comments, rebuilds the comments and statistics modules, and recounts and saves the
' posts. The statistics module is rebuilt again after commit, and the admin goes to the comment
' list with the affected-post count.
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
Public Class Comment_Disapprove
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
            ' Checked ids arrive comma-joined; for example, "4,8" is split into 4 and 8, and a
            ' non-numeric piece makes CInt throw.
            For Each id As String In context.Request.Form("check").Split(",".ToCharArray)
                comments.Add(Container.GetCommentList.Load(CInt(id)))
            Next
        End If

        For Each comment As Comment In comments
            ' Each post is loaded once per GUID. affectedPosts.Count is the affected-post number in the
            ' message.
            If Not affectedPosts.ContainsKey(comment.PostGUID) Then
                affectedPosts.Add(comment.PostGUID, Container.GetPostList.Load(comment.PostGUID))
            End If
        Next

        Container.BeginTransaction()

        For Each comment As Comment In comments
            comment.IsSpam = True
            Container.GetCommentList.Update(comment.ID, comment)
        Next

        ' Both modules are rebuilt while the transaction is still open, before the posts are
        ' recounted.
        SaveModules(BuildModules(New Guid() {Container.Modules("comments").GUID, Container.Modules("statistics").GUID}))

        posts = New List(Of Post)

        For Each p As Post In affectedPosts.Values
            posts.Add(p)
        Next

        SavePosts(CountPosts(posts))

        Container.EndTransaction()

        SaveModules(BuildModules(New Guid() {Container.Modules("statistics").GUID}))

        context.Session("succeedtip") = "评论已进入审核,受影响文章(页面,相册)" & affectedPosts.Count.ToString & "篇"

        System_Terminate()

        context.Response.Redirect("comment_list.aspx", True)

    End Sub

End Class
End Namespace
