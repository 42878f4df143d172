Imports System.Web
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Comment_View
        Inherits BasePage

        Public Overloads Overrides Sub ProcessRequest(ByVal context As HttpContext)
            Call System_Initialize()
            Call CompressionPage()
            Call CheckLogin(True)

            ' The comment is loaded by the id in the query string; the page title and admin title
            ' are then set to the same heading text.
            Dim comment As Comment = Container.GetCommentList.Load(CInt(context.Request.QueryString("id")))
            Dim cmt As Antlr.StringTemplate.StringTemplate = AdminSTG.GetTemplateDefinition("admin_comment_view")
            Blog("title") = Me.Blog("name") & " &raquo; 查看评论"
            Me.Admin("title") = "查看评论"

            ' Content and reply are XML-encoded on the loaded object just before it is passed to
            ' the template, so the template can print them as they are; nothing here saves the
            ' encoded text back.
            comment.Content = Functions.Current.XmlEncode(comment.Content)
            comment.Replay = Functions.Current.XmlEncode(comment.Replay)
            cmt.SetAttribute("comment", comment)
            cmt.SetAttribute("admin", Me.Admin)
            cmt.SetAttribute("blog", Blog)
            cmt.SetAttribute("container", Container)
            context.Response.Write(cmt.ToString)
            Call System_Terminate()
        End Sub

    End Class
End Namespace
