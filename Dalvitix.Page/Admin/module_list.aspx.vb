' Renders the admin table of all modules. Each module in the container's module list becomes a
' dictionary row with escaped text, edit and delete URLs, an alternating odd flag and a sidebar
' label. The rows go to the admin_module_list template. When List returns False, the template gets
' an empty list.
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate

Namespace Admin
Public Class Module_List
	Inherits BasePage

	Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
		Call System_Initialize()
		Call CompressionPage()

		Call CheckLogin(True)

		Call LoadMenu("module", "module_list")

		Dim t As StringTemplate = Me.AdminSTG.GetTemplateDefinition("admin_module_list")

		Dim modules = New List(Of Dictionary(Of String, Object))

		Blog("title") = Blog("name") & " &raquo; 模块列表"
		Blog("footer") = Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString & " queries. " & _
																Me.Container.StopWatch.RunTime & " millisecond. -->"

		Admin("title") = "模块列表"

		Dim odd As Boolean = False

		Dim ml = Me.Container.GetModuleList

		If ml.List Then
			For Each md As Dalvitix.Core.Module In ml.Items
				Dim m = New Dictionary(Of String, Object)
				m.Add("id", md.ID)

				m.Add("odd", odd) '隔行变色
				m.Add("guid", md.GUID.ToString)
				m.Add("url", md.Url)
				m.Add("title", Functions.Current.XmlEncode(md.Name))
				m.Add("idname", Functions.Current.XmlEncode(md.IdName))
				m.Add("islist", md.IsList)
				m.Add("ishtmlarea", md.IsHtmlArea)
				m.Add("issystem", md.IsSystem)
				m.Add("ishidden", md.IsHidden)
				m.Add("type", md.Type)
				' The author name is looked up in Container.Users by the module's user GUID.
				m.Add("author", Functions.Current.XmlEncode(Me.Container.Users(md.UserGUID).Name))
				m.Add("editurl", Blog.Item("adminurl") & "module_edit.aspx?id=" & md.ID.ToString)
				m.Add("delurl", Blog.Item("adminurl") & "module_del.aspx?id=" & md.ID.ToString)
				m.Add("date", Functions.Current.XmlEncode(md.CreateTime.ToString("d")))

				' A zero Widget shows the unassigned label, and exactly the first sidebar shows
				' the bare sidebar label. Any other value appends Widget's ToString text to that
				' label.
				m.Add("widget", IIf(md.Widget = Nothing, "未指定", "侧栏" & IIf(md.Widget = ModuleWidget.Widget, "", md.Widget.ToString)))
				modules.Add(m)

				odd = Not odd
			Next
		End If

		t.SetAttribute("modules", modules)
		t.SetAttribute("admin", Me.Admin)
		t.SetAttribute("blog", Me.Blog)
		t.SetAttribute("container", Me.Container)
		context.Response.Write(t.ToString)

		' The last line of the method
		Call System_Terminate()
	End Sub

End Class
End Namespace
