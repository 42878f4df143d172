' Renders the admin form for editing a page, or a blank new page when no id is given. Page fields
' are escaped into a dictionary. Together with template options built from the current theme's
' template folder, they go to the admin_page_edit template.
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate
Imports System.Web
Namespace Admin
Public Class Page_Edit  
    Inherits BasePage

	Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
		Call System_Initialize()
		Call CompressionPage()

		Call CheckLogin(True)

		Dim page As Dalvitix.Core.Page
		Dim model = New Dictionary(Of String, Object)

		If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
			page = Me.Container.GetPageList.Load(context.Request.QueryString("id"))
			' The new-page submenu entry is highlighted only when creating a page; editing
			' highlights none.
			Call LoadMenu("content", "")
		Else
			page = Me.Container.NewPage
			Call LoadMenu("content", "content_page_edit")
		End If

		Dim optiontemplate As String = ""
		' Each file in the theme's template folder becomes an option named without its extension,
		' so "page.html" yields "page". The option that matches page.Template in a case-sensitive
		' compare is pre-selected. Replace removes every occurrence of the extension text from the
		' name, not only the trailing one.
		For Each pt As String In My.Computer.FileSystem.GetFiles(Me.Container.MapPath("~/themes/" & Me.Container.Config("SITE_THEME").Value & "/template/"))
			Dim fi = My.Computer.FileSystem.GetFileInfo(pt)
			If String.Compare(fi.Name.Replace(fi.Extension, ""), page.Template) = 0 Then
				optiontemplate += "<option selected=""selected"">" & fi.Name.Replace(fi.Extension, "") & "</option>"
			Else
				optiontemplate += "<option>" & fi.Name.Replace(fi.Extension, "") & "</option>"
			End If
		Next

		model.Add("id", Functions.Current.XmlEncode(page.ID.ToString))
		model.Add("content", Functions.Current.XmlEncode(page.Content))
		model.Add("title", Functions.Current.XmlEncode(page.Name))
		' The date and time use the short-date and long-time formats of the current culture.
		model.Add("date", Functions.Current.XmlEncode(page.CreateTime.ToString("d")))
		model.Add("time", Functions.Current.XmlEncode(page.CreateTime.ToString("T")))
		model.Add("slugname", Functions.Current.XmlEncode(page.SlugName))
		model.Add("isclose", page.IsClose)
		model.Add("status", page.Status)
		model.Add("optiontemplate", optiontemplate)

		Dim t As StringTemplate = Me.AdminSTG.GetTemplateDefinition("admin_page_edit")
		Blog("title") = Blog("name") & " &raquo; 编辑页面"
		Blog("footer") = Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString & " queries. " & _
		 Me.Container.StopWatch.RunTime & " millisecond. -->"
		Admin("title") = "编辑页面"
		t.SetAttribute("post", model)
		t.SetAttribute("admin", Me.Admin)
		t.SetAttribute("blog", Me.Blog)
		t.SetAttribute("container", Me.Container)
		context.Response.Write(t.ToString)

		Call System_Terminate()
	End Sub

End Class
End Namespace
