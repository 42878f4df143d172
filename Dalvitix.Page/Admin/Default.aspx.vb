' Serves the admin root by transferring server-side to dashboard.aspx.
Imports System.Web

Namespace Admin
Public Class [Default]
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        context.Server.Transfer("dashboard.aspx")
    End Sub

End Class
End Namespace
