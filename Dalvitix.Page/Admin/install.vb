Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports System
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Reflection
Imports System.Web
Imports Antlr.StringTemplate.Language

Namespace Admin
	''' <summary>
	''' Serves the first-run setup form and, once valid fields are posted, creates and seeds the
	''' database file under App_Data, then shows a success page through the same admin_error
	''' template.
	''' </summary>
	Public Class Install
		Inherits BasePage
		
		Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
			' An existing database file means setup has already run, so the request returns
			' without this method writing anything; the form is reachable only before that file
			' exists.
			If My.Computer.FileSystem.FileExists(Utility.Current.MapPath("~/App_Data/dalvitix.db")) = True Then
				Exit Sub
			End If
			
			'加载模板
			Dim admin_error As New StringTemplate(LoadStringTemplateWithResource("admin_error"))
			' Becomes the template's "blog" attribute; its "error" entry carries the whole HTML
			' body, whether that is the setup form or the success message.
			Dim installBlog As New Dictionary(Of String, String)
			Dim username As String, sitename As String, tips As String, blogaccount As String
			Dim blogpassword As String, rewriteurl As String
			' Fields start empty so the form shows blank inputs on a first visit; after a rejected
			' post, only the field that failed is cleared again.
			tips = String.Empty
			sitename = String.Empty
			username = String.Empty
			blogaccount = String.Empty
			blogpassword = String.Empty
			rewriteurl = String.Empty
			installBlog.Add("producturl", "http://www.blogsoft.example/")
			
			' Single-pass loop, so each failed check can Exit For straight to the form-building
			' code below with tips set.
			For i As Integer = 1 To 1
				' All three fields must be in the post; a first GET has none of them, so it falls
				' through to the blank form.
				If IsNothing(context.Request.Form.GetValues("sitename")) = False AndAlso _
				   IsNothing(context.Request.Form.GetValues("username")) = False AndAlso _
				   IsNothing(context.Request.Form.GetValues("userpassword")) = False Then
					sitename = Trim(context.Request.Form("sitename"))
					blogaccount = Trim(context.Request.Form("username"))
					blogpassword = Trim(context.Request.Form("userpassword"))

					' Checks run in order, account length, password length, account characters,
					' password characters, and only the first failure is reported; e.g. a
					' 3-character account stops here even if the password is also bad, and only
					' the account is blanked in the redisplayed form.
					If blogaccount.Length < 4 Or blogaccount.Length > 20 Then
						tips = "用户帐号必须在4-20长度"
						blogaccount = String.Empty
						Exit For
					End If
					If blogpassword.Length < 6 Or blogpassword.Length > 20 Then
						tips = "密码必须在6-20长度"
						blogpassword = String.Empty
						Exit For
					End If
					If Functions.Current.CheckAccount(blogaccount, "") = False Then
						tips = "用户帐号必须是字母或数字或'.'的组合"
						blogaccount = String.Empty
						Exit For
					End If
					If Functions.Current.CheckPassWord(blogpassword, "") = False Then
						tips = "密码必须是字母或数字的组合"
						blogpassword = String.Empty
						Exit For
					End If
					' The site name is optional; blank input falls back to "My Blog".
					If String.IsNullOrEmpty(sitename) = True Then
						sitename = "My Blog"
					End If


					' The success markup is built before the database work; the "error" key is
					' added with Add, which Response.End below keeps from running twice.
					installBlog.Add("error", "<b>Dutory程序已安装成功!</b></p>")
					installBlog("error") &= "<div class='tip'><div class='succeedtip'>系统数据库已建立</div></div>"
					' The home link is what Referrer returns for the current URL, lower-cased with
					' "install.aspx" stripped, so .../Admin/Install.aspx would become .../admin/.
					installBlog("error") &= "<p><a href='" & Referrer(context.Request.Url.ToString).ToLower.Replace("install.aspx", "") & "'>回到首页,开始使用Dutory.</a></p>"


					'初始化容器
					Dim newContainer As Container = TryCast(System.Reflection.Assembly.Load(ConfigurationManager.AppSettings("Dalvitix_Container_AssemblyName")).CreateInstance(ConfigurationManager.AppSettings("Dalvitix_Container_TypeName")), Dalvitix.Core.Container)

					'创建数据库
					newContainer.GetType().GetMethod("CreateDataBase").Invoke(Nothing, New Object() {Utility.Current.MapPath("~/App_Data/dalvitix.db")})

					'初始化数据库,
					newContainer.Initialize()
					' CreateDataBase is invoked with Nothing as target, so it is a static method
					' on the configured type; InitializeDB is an instance call made between
					' Initialize and Terminate, taking site name, greeting text, account, password
					' and an empty string.
					newContainer.GetType.GetMethod("InitializeDB").Invoke(newContainer, New Object() {sitename, "Hello Dalvitix.", blogaccount, blogpassword, ""})
					' The setup container is terminated and disposed before System_Initialize,
					' which opens the base page's own context around MakeRewriteFile.
					newContainer.Terminate()
					newContainer.Dispose()
					newContainer = Nothing

					System_Initialize()
					MakeRewriteFile()
					System_Terminate()
					'写入静态文本
					admin_error.SetAttribute("blog", installBlog)

					'返回页面
					context.Response.Write(admin_error.ToString())
					' Response.End stops the request here, so the form-building code after the
					' loop never runs on success.
					context.Response.End()
				End If
			Next
			

			

			' Reached on a first visit or after a failed check; the welcome text is followed by
			' the warning tip, if any.
			installBlog.Add("error", "<b>欢迎使用Dutory!</b><br/><span class='note'>请设置用户帐号,密码和网站名称.</span></p>")
			If String.IsNullOrEmpty(tips) = False Then
				installBlog("error") &= "<div class='tip'><div class='warntip'>" & tips & "</div></div>"
			End If

			installBlog("error") &= "<p>网站名称:<br/>"
			' The site name and account are HTML-encoded when echoed back into value attributes.
			installBlog("error") &= "<input class='input' name='sitename' type='text' value='" & HttpUtility.HtmlEncode(sitename) & "' style='width:320px;' />"
			installBlog("error") &= "</p>"

			installBlog("error") &= "<p>用户帐号:<span class='note'>(4-20位的字母或数字或'.'的组合)</span><br/>"
			installBlog("error") &= "<input class='input'  name='username' type='text' value='" & HttpUtility.HtmlEncode(blogaccount) & "' style='width:320px;' />"
			installBlog("error") &= "</p>"

			installBlog("error") &= "<p>密码:<span class='note'>(6-20位的字母或数字的组合,不区分大小写)</span><br/>"
			installBlog("error") &= "<input class='input'  name='userpassword' type='password' value='" & blogpassword & "' style='width:320px;' />"
			installBlog("error") &= "</p>"

			installBlog("error") &= "<p style='text-align:right;width:90%;'><input type='submit' value='提交' />"

			'写入静态文本
			admin_error.SetAttribute("blog", installBlog)

			'返回页面
			context.Response.Write(admin_error.ToString())

		End Sub
	End Class
End Namespace
