' Renders the admin form for editing one module, or a blank new module when the query string has
' no id. The module's fields are copied into a dictionary, its sidebar slots become pre-selected
' option tags, and, for list modules, each link becomes a row with edit and delete URLs. All of
' this goes to the admin_module_edit template along with the shared admin, blog and container
' objects. System_Initialize and CheckLogin run before any output, and System_Terminate is the
' last step.
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate

Namespace Admin
Public Class Module_Edit
	Inherits BasePage

	Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
		Call System_Initialize()
		Call CompressionPage()

		Call CheckLogin(True)

		Dim model = New Dictionary(Of String, Object)
		Dim md As [Module]

		Dim post_links = New List(Of Dictionary(Of String, Object))

		If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
			md = Me.Container.GetModuleList.Load(context.Request.QueryString("id"))

			' Only ids 1, 2, 3, 11 and 13 get their own submenu entry highlighted; any other id
			' highlights none. CInt throws if the id is not numeric.
			Select Case CInt(context.Request.QueryString("id"))
				Case 1
					Call LoadMenu("module", "module_navbar")
				Case 2
					Call LoadMenu("module", "module_bulletin")
				Case 3
					Call LoadMenu("module", "module_aboutme")
				Case 11
					Call LoadMenu("module", "module_blogroll")
				Case 13
					Call LoadMenu("module", "module_misc")
				Case Else
					Call LoadMenu("module", "")
			End Select
		Else
			md = Me.Container.NewModule
			Call LoadMenu("module", "")
		End If

		Dim iswidget As Boolean = False
		' Widget holds a bit set of sidebar slots. Comparing it with Nothing tests it against
		' zero, so any set bit marks the module as placed in a sidebar.
		If Not md.Widget = Nothing Then iswidget = True

		Dim optionwidget$ = ""

		' One option is built per sidebar the theme offers, up to five, with values 1, 2, 4, 8 and
		' 16. An option is selected when every bit of its flag is also set in Widget: with Widget
		' 5 and a flag of 4, Not 5 And 4 is 0, so that option is selected.
		If Container.Theme.WidgetsCount >= 1 Then _
				optionwidget += "<option value='1' " & IIf((Not md.Widget And ModuleWidget.Widget) = 0, "selected='selected'", "") & ">侧栏</option>"
		If Container.Theme.WidgetsCount >= 2 Then _
				optionwidget += "<option value='2' " & IIf((Not md.Widget And ModuleWidget.Widget2) = 0, "selected='selected'", "") & ">侧栏2</option>"
		If Container.Theme.WidgetsCount >= 3 Then _
				optionwidget += "<option value='4' " & IIf((Not md.Widget And ModuleWidget.Widget3) = 0, "selected='selected'", "") & ">侧栏3</option>"
		If Container.Theme.WidgetsCount >= 4 Then _
				optionwidget += "<option value='8' " & IIf((Not md.Widget And ModuleWidget.Widget4) = 0, "selected='selected'", "") & ">侧栏4</option>"
		If Container.Theme.WidgetsCount >= 5 Then _
				optionwidget += "<option value='16' " & IIf((Not md.Widget And ModuleWidget.Widget5) = 0, "selected='selected'", "") & ">侧栏5</option>"

		model.Add("id", Functions.Current.XmlEncode(md.ID.ToString))
		model.Add("guid", md.GUID.ToString)
		model.Add("intro", Functions.Current.XmlEncode(md.Intro))
		model.Add("idname", Functions.Current.XmlEncode(md.IdName))
		model.Add("name", Functions.Current.XmlEncode(md.Name))
		model.Add("islist", md.IsList)
		model.Add("ishtmlarea", md.IsHtmlArea)
		model.Add("issystem", md.IsSystem)
		model.Add("ishidden", md.IsHidden)
		model.Add("ishidetitle", md.IsHideTitle)
		model.Add("isauto", md.IsAuto)
		model.Add("islock", md.IsLock)
		model.Add("order", md.Order)
		model.Add("optionwidget", optionwidget)
		model.Add("iswidget", iswidget)
		model.Add("widget", Container.Theme.WidgetsCount)
		model.Add("widgetone", Me.Container.Theme.WidgetsCount <= 1)

		' Links are read only after this call, and only for list modules; any other module sends
		' an empty links list.
		md.GetLinks(True)

		If md.IsList Then
			For Each lk In md.Links
				Dim l = New Dictionary(Of String, Object)
				l.Add("id", lk.ID)
				l.Add("name", lk.Name)
				l.Add("href", lk.Href)
				l.Add("order", lk.Order)
				l.Add("url", lk.Url)
				l.Add("iswidget", lk.IsWidget)
				l.Add("ishidden", lk.IsHidden)
				l.Add("editurl", Blog.Item("adminurl") & "link_edit.aspx?id=" & lk.ID.ToString)
				l.Add("delurl", Blog.Item("adminurl") & "link_del.aspx?id=" & lk.ID.ToString)
				post_links.Add(l)
			Next
		End If

		Dim t As StringTemplate = Me.AdminSTG.GetTemplateDefinition("admin_module_edit")
		Blog("title") = Blog("name") & " &raquo; 编辑模块"
		' The query count and elapsed time are appended to the footer as an HTML comment.
		Blog("footer") = Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString & " queries. " & _
		 Me.Container.StopWatch.RunTime & " millisecond. -->"
		Admin("title") = "编辑模块"
		t.SetAttribute("post", model)
		t.SetAttribute("links", post_links)
		t.SetAttribute("admin", Me.Admin)
		t.SetAttribute("blog", Me.Blog)
		t.SetAttribute("container", Me.Container)
		context.Response.Write(t.ToString)

		Call System_Terminate()
	End Sub

End Class
End Namespace
