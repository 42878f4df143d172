' Clears the spam flag on comments picked by the query-string id or the posted check boxes.
' Affected posts are loaded before the transaction starts. Inside it the comments are updated, the
' comments module is rebuilt, and the affected posts are recounted and saved. The statistics
' module is rebuilt after commit, and the admin goes to the spam list with the affected-post
' count.
Imports Dalvitix.Core

Namespace Admin
Public Class Comment_Approve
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
            ' Several checked boxes arrive as one comma-joined value; for example, "7,9" is split
            ' into ids 7 and 9.
            For Each id As String In context.Request.Form("check").Split(",".ToCharArray)
                comments.Add(Container.GetCommentList.Load(CInt(id)))
            Next
        End If

        For Each comment As Comment In comments
            ' Posts are keyed by GUID, so each affected post is loaded and recounted once however
            ' many of its comments change. affectedPosts.Count is the number reported below.
            If Not affectedPosts.ContainsKey(comment.PostGUID) Then
                affectedPosts.Add(comment.PostGUID, Container.GetPostList.Load(comment.PostGUID))
            End If
        Next

        Container.BeginTransaction()

        For Each comment As Comment In comments
            comment.IsSpam = False
            Container.GetCommentList.Update(comment.ID, comment)
        Next

        SaveModules(BuildModules(New Guid() {Container.Modules("comments").GUID}))

        posts = New List(Of Post)

        For Each p As Post In affectedPosts.Values
            posts.Add(p)
        Next

        ' Recounting runs after the comment updates in the same transaction, so it follows the new
        ' spam flags.
        SavePosts(CountPosts(posts))

        Container.EndTransaction()

        SaveModules(BuildModules(New Guid() {Container.Modules("statistics").GUID}))

        context.Session("succeedtip") = "评论已通过,受影响文章(页面,相册)" & affectedPosts.Count.ToString & "篇"

        System_Terminate()

        context.Response.Redirect("comment_spam.aspx", True)

    End Sub

End Class
End Namespace
