Imports Dalvitix.Common
Imports Dalvitix.Core
Imports System.Web

Namespace Admin
	Public Class Module_Del
		Inherits BasePage

		''' <summary>
		''' Deletes the module named by the id query value inside a transaction; without an id the
		''' list stays empty and nothing is deleted.
		''' </summary>
		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()
			CheckLogin(True)

			Dim oModules As New List(Of [Module])
			If IsNothing(context.Request.QueryString.GetValues("id")) = False Then
				oModules.Add(Container.GetModuleList.Load(CInt(context.Request.QueryString("id"))))
			End If
			For Each oModule As [Module] In oModules
				' A system module is refused: the warning replaces any success tip, and Redirect
				' with True ends the request before anything is deleted.
				If oModule.IsSystem Then
					context.Session("warntip") = "不能删除系统模块"
					context.Session("succeedtip") = ""
					context.Response.Redirect("module_list.aspx", True)
				End If
			Next

			Container.BeginTransaction()
			For Each oModule As [Module] In oModules
				Container.GetModuleList.Del(oModule.ID)
			Next
			Container.EndTransaction()
			' Unlike link deletion, this handler rebuilds no modules after the delete.
			context.Session("succeedtip") = "模块已删除"
			System_Terminate()
			context.Response.Redirect("module_list.aspx", True)
		End Sub
	End Class
End Namespace
