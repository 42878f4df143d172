Imports Dalvitix.Common
Imports Dalvitix.Core
Imports System.Web

Namespace Admin
	Public Class Link_Save
		Inherits BasePage
		''' <summary>
		''' A linkid of 0 creates a new link and any other value loads that link; each text field
		''' changes only when present in the post, so an omitted field keeps its stored value.
		''' </summary>
		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()
			CheckLogin(True)
			Dim oLink As Link = Nothing
			Dim redirectUrl As String = String.Empty
			context.Session("succeedtip") = "链接已修改"
			If CInt(context.Request.Form("linkid")) = 0 Then
				oLink = Container.NewLink
			Else
				oLink = Container.GetLinkList.Load(CInt(context.Request.Form("linkid")))
			End If
			If IsNothing(context.Request.Form.GetValues("linkname")) = False Then
				oLink.Name = Trim(context.Request.Form("linkname"))
			End If
			If IsNothing(context.Request.Form.GetValues("linkintro")) = False Then
				oLink.Intro = Trim(context.Request.Form("linkintro"))
			End If
			If IsNothing(context.Request.Form.GetValues("linkhref")) = False Then
				oLink.Href = Trim(context.Request.Form("linkhref"))
			End If
			If IsNothing(context.Request.Form.GetValues("linkimage")) = False Then
				oLink.Image = Trim(context.Request.Form("linkimage"))
			End If
			If IsNothing(context.Request.Form.GetValues("linktarget")) = False Then
				oLink.Target = Trim(context.Request.Form("linktarget"))
			End If
			If IsNothing(context.Request.Form.GetValues("linkorder")) = False Then
				' CInt and the Guid constructor throw on malformed values, e.g. a linkorder of
				' "abc".
				oLink.Order = CInt(Trim(context.Request.Form("linkorder")))
			End If
			If IsNothing(context.Request.Form.GetValues("linkmoduleguid")) = False Then
				oLink.ModuleGUID = New Global.System.Guid(Trim(context.Request.Form("linkmoduleguid")))
			End If
			' Unchecked checkboxes are left out of a post, so the field's presence alone sets
			' IsWidget to True.
			If IsNothing(context.Request.Form.GetValues("linkiswidget")) = False Then
				oLink.IsWidget = True
			Else
				oLink.IsWidget = False
			End If
			' IsHidden takes the opposite of the field's presence: present gives False, absent
			' gives True.
			If IsNothing(context.Request.Form.GetValues("linkishidden")) = False Then
				oLink.IsHidden = False
			Else
				oLink.IsHidden = True
			End If

			' The link is saved before its module is rebuilt, and the redirect goes to that
			' module's edit page by its numeric ID.
			SaveLinks(oLink)
			SaveModules(BuildModules(oLink.ModuleGUID))
			redirectUrl = Blog("adminurl") & "module_edit.aspx?id=" & Container.Modules(oLink.ModuleGUID).ID.ToString()
			' System_Terminate runs before Redirect, since Redirect with True ends the request.
			System_Terminate()
			context.Response.Redirect(redirectUrl, True)
		End Sub
	End Class
End Namespace
