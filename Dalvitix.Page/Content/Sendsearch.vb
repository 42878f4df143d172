' Turns a posted search form into a redirect to the search page, with the term stripped of HTML by
' HtmlRemove and URL-encoded into q.
Imports Dalvitix.Common

Namespace Content
    Public Class Sendsearch
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            Dim s As String = String.Empty
            Dim key As String = String.Empty

            If Not IsNothing(context.Request.Form.GetValues("q")) Then
                key = context.Request.Form("q")
            End If
            ' Checked after q, so when both q and s are posted, s wins.
            If Not IsNothing(context.Request.Form.GetValues("s")) Then
                key = context.Request.Form("s")
            End If

            s = Container.Site.Host & "search.aspx?q=" & context.Server.UrlEncode(Functions.Current.HtmlRemove(key))

            System_Terminate()

            context.Response.Redirect(s, True)

        End Sub

    End Class
End Namespace
