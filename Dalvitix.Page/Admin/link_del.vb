Imports Dalvitix.Common
Imports Dalvitix.Core
Imports System.Web

Namespace Admin
	Public Class Link_Del
		Inherits BasePage
		''' <summary>
		''' Link ids come from a single "id" query value and/or a comma-separated "check" form list,
		''' e.g. id=5 plus check=7,9 gives 5, 7, 9; CInt throws on non-numeric input.
		''' </summary>
		Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
			System_Initialize()
			CheckLogin(True)
			Dim linkid As New List(Of Integer)
			Dim moduleguidlist As New List(Of Global.System.Guid)
			If IsNothing(context.Request.QueryString.GetValues("id")) = False Then
				linkid.Add(CInt(context.Request.QueryString("id")))
			End If
			If IsNothing(context.Request.Form.GetValues("check")) = False Then
				For Each CheckValue As String In context.Request.Form("check").Split(","c)
					linkid.Add(CInt(CheckValue))
				Next
			End If

			' Each link is loaded before deletion to record its module GUID once, so every
			' affected module is rebuilt a single time after the transaction.
			Dim oLink As Link
			Container.BeginTransaction()
			For Each id As Integer In linkid
				oLink = Container.GetLinkList().Load(id)
				If moduleguidlist.Contains(oLink.ModuleGUID) = False Then
					moduleguidlist.Add(oLink.ModuleGUID)
				End If
				Container.GetLinkList.Del(id)
			Next
			Container.EndTransaction()
			context.Session("succeedtip") = "链接已删除"
			' Modules are rebuilt only after EndTransaction, with the deletions already applied.
			SaveModules(BuildModules(moduleguidlist.ToArray()))

			context.Response.Redirect(Referrer("module_list.aspx"), True)
			System_Terminate()
		End Sub
	End Class
End Namespace
