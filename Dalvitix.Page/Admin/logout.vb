Imports Dalvitix.Common
Imports System.Web

Namespace Admin
	Public Class Logout
		Inherits BasePage

		''' <summary>
		''' Signing out overwrites both credential cookies with empty ones and sends the visitor to
		''' the blog's home URL; no-cache keeps this response from being reused.
		''' </summary>
		Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
			System_Initialize()

			context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
			context.Response.SetCookie(New HttpCookie("username"))
			context.Response.SetCookie(New HttpCookie("password"))
			context.Response.Redirect(Blog("url"))
			System_Terminate()
		End Sub
	End Class
End Namespace
