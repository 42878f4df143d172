' Deletes the pages named by the id query value and the comma-separated check form field. It then
' reports how many comments were removed and refreshes the statistics module and the rewrite file.
Imports Dalvitix.Common
Imports Dalvitix.Core
Namespace Admin
Public Class Page_Del
	Inherits BasePage

	Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
		Call System_Initialize()

		Call CheckLogin(True)

		Dim ids = New List(Of Integer)

		If Not IsNothing(context.Request.QueryString.GetValues("id")) Then ids.Add(context.Request.QueryString("id"))

		If Not IsNothing(context.Request.Form.GetValues("check")) Then
			For Each id As String In context.Request.Form("check").Split(","c)
				ids.Add(id)
			Next
		End If

		' The post loads, comment deletion and page deletions all happen between BeginTransaction
		' and EndTransaction.
		Me.Container.BeginTransaction()

		Dim pls = New List(Of Post)

		For Each id As Integer In ids
			pls.Add(Me.Container.GetPostList.Load(id)) '此处要分为二步主要考虑到评论要删除，并且省去一些功能性代码
		Next

		Dim deletedcomments = DelComments(pls) '删除相关评论
		For Each id As Integer In ids
			Me.Container.GetPageList.Del(id) '删除页面
		Next

		Me.Container.EndTransaction()

		context.Session.Item("succeedtip") = "页面已删除,受影响评论" & deletedcomments.Count.ToString & "条"
		' The statistics module is rebuilt after the transaction ends.
		Me.SaveModules(Me.BuildModules(New Guid() {Me.Container.Modules("statistics").GUID}))
		Me.MakeRewriteFile()
		Call System_Terminate()

		context.Response.Redirect("page_list.aspx", True)

	End Sub

End Class
End Namespace
