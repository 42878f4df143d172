Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI

Namespace Admin
	Public Class Login
		Inherits BasePage
		''' <summary>
		''' Signs in an admin user; posted credentials are verified and per-user failure counts are
		''' kept in the container cache under "LoginError".
		''' </summary>
		Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
			System_Initialize()
			CompressionPage()

			' Visitors who are already signed in are sent straight to the admin URL; Redirect with
			' True ends the request.
			If CheckLogin(False) = True Then
				context.Response.Redirect(Blog("adminurl"), True)
			End If

			' No-cache keeps the login form and its result out of browser and proxy caches.
			context.Response.Cache.SetCacheability(HttpCacheability.NoCache)

			' 失败次数过多则锁定帐号
			Dim loginErrors As Dictionary(Of Guid, Integer) = Nothing
			' The failure map is keyed by user GUID; when nothing is cached yet, an empty map is
			' used and no lock check takes place.
			If IsNothing(Container.LoadCache("LoginError")) Then
				loginErrors = New Dictionary(Of Guid, Integer)
			Else
				loginErrors = Container.LoadCache("LoginError")
				Dim username As String = Trim(context.Request.Form.Get("username"))
				If IsNothing(Container.Users(username)) = False Then
					If loginErrors.ContainsKey(Container.Users(username).GUID) Then
						' The count includes the current attempt, so a user with 100 stored
						' failures is refused on the 101st, while one with 99 stored goes ahead.
						Dim failCount As Integer = loginErrors(Container.Users(username).GUID) + 1
						If failCount > 100 Then
							ShowError("密码输入次数太多,帐号已锁定.")
						End If
					End If

				End If

			End If

			' Both fields must be in the form; a plain GET skips verification and just renders the
			' page.
			If IsNothing(context.Request.Form.Get("username")) = False And IsNothing(context.Request.Form.Get("password")) = False Then
				If Container.Verify(context.Request.Form("username").ToString(), context.Request.Form("password").ToString, VerifyType.Password) Then
					' The username cookie is URL-encoded; the password cookie holds the user's
					' SHA-256 value, is HttpOnly, and is Secure only on HTTPS requests.
					Dim CookieUser As New HttpCookie("username", HttpUtility.UrlEncode(Container.User.Name))
					Dim CookiePass As New HttpCookie("password", Container.User.PassWord_SHA256)
					CookiePass.HttpOnly = True
					CookiePass.Secure = context.Request.IsSecureConnection
					' Without rememberme the cookies carry no expiry and last only for the browser
					' session; with it they last one month.
					If IsNothing(context.Request.Form.Get("rememberme")) = False Then
						CookieUser.Expires = DateTime.Now.AddMonths(1)
						CookiePass.Expires = DateTime.Now.AddMonths(1)
					End If
					context.Response.SetCookie(CookieUser)
					context.Response.SetCookie(CookiePass)
					context.Response.Redirect(Blog("adminurl"))
				Else
					'失败处理 ----
					Dim username As String = Trim(context.Request.Form.Get("username"))
					' Failures are counted only for existing user names; an unknown name still
					' resaves the map but adds nothing to it.
					If IsNothing(Container.Users(username)) = False Then
						If loginErrors.ContainsKey(Container.Users(username).GUID) Then
							' A known user's count goes up by one from its stored value, or starts
							' at 1 on the first failure.
							Dim failCount As Integer = loginErrors(Container.Users(username).GUID) + 1
							loginErrors(Container.Users(username).GUID) = failCount
						Else
							loginErrors.Add(Container.Users(username).GUID, 1)
						End If
					End If
					Container.SaveCache("LoginError", loginErrors)
					'失败处理 ----
					context.Response.SetCookie(New HttpCookie("username"))
					context.Response.SetCookie(New HttpCookie("password"))
					AddTip("账号和密码错误.", "", "")
				End If
			End If

			'加载模板
			Dim loginTemplate As StringTemplate = AdminSTG.GetTemplateDefinition("admin_login")
			' The page is rendered both on a first visit and after a failure, carrying any tip
			' added above.
			Blog("title") = Blog("name") & " &raquo; 登陆页"
			Blog("footer") &= "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
			loginTemplate.SetAttribute("blog", Blog)
			loginTemplate.SetAttribute("admin", Admin)
			loginTemplate.SetAttribute("container", Container)
			context.Response.Write(loginTemplate.ToString())
			System_Terminate()
		End Sub
	End Class
End Namespace
