' Routes the admin search box: the posted type code picks one list page, and the search text goes
' to that page as the s query parameter, URL-encoded.
Imports Dalvitix.Common
Imports System.Web


Namespace Admin
Public Class Search
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        Call Me.System_Initialize()
        Call Me.CheckLogin(True)


        ' Codes are compared as strings after Trim, so " 8 " matches but "08" does not, and an
        ' unknown code redirects nowhere.
        Dim type As String = Trim(context.Request.Form("t"))

        ' Redirect with one argument ends the response, so System_Terminate below is reached only
        ' when no code matched.
        If type = "1" Then

            context.Response.Redirect("article_list.aspx" & "?s=" & HttpUtility.UrlEncode(context.Request.Form("s")))

        ElseIf type = "2" Then

            context.Response.Redirect("comment_list.aspx" & "?s=" & HttpUtility.UrlEncode(context.Request.Form("s")))

        ElseIf type = "4" Then

            context.Response.Redirect("catalog_list.aspx" & "?s=" & HttpUtility.UrlEncode(context.Request.Form("s")))

        ElseIf type = "8" Then

            context.Response.Redirect("tag_list.aspx" & "?s=" & HttpUtility.UrlEncode(context.Request.Form("s")))

        ElseIf type = "16" Then

            context.Response.Redirect("comment_spam.aspx" & "?s=" & HttpUtility.UrlEncode(context.Request.Form("s")))

        ElseIf type = "32" Then

            context.Response.Redirect("upload_list.aspx" & "?s=" & HttpUtility.UrlEncode(context.Request.Form("s")))


        ElseIf type = "64" Then

            context.Response.Redirect("page_list.aspx" & "?s=" & HttpUtility.UrlEncode(context.Request.Form("s")))

        End If

        Call Me.System_Terminate()

    End Sub

End Class
End Namespace
