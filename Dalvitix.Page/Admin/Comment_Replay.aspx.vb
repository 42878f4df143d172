Imports System.Web
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Comment_Replay
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            Call System_Initialize()
            Call CheckLogin(True)

            ' The comment id comes from the posted form, and the reply is trimmed before it is
            ' stored, so a reply of only spaces counts as empty.
            Dim comment As Comment = Container.GetCommentList.Load(CInt(context.Request.Form("id")))
            comment.Replay = Trim(context.Request.Form("replay"))
            comment.ModifiTime = DateTime.Now
            '发信?
            If Container.Config("SITE_SENDMAIL_TOREVERT").Value AndAlso Not String.IsNullOrEmpty(comment.Replay) Then
                Call SendMailByRevert(comment)
            End If
            Call SaveComments(comment)
            ' These steps follow SaveComments, so the post recount and the "comments" module
            ' rebuild work from the saved reply.
            Call SavePosts(CountPosts(New Guid() {comment.PostGUID}))
            Call SaveModules(BuildModules(New Guid() {Container.Modules("comments").GUID}))

            Call System_Terminate()
            context.Response.Redirect(Referrer("comment_list.aspx"), True)
        End Sub

       
    End Class
End Namespace
