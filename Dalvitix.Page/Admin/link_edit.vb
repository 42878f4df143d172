Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports System.Collections.Generic

Namespace Admin
	Public Class Link_Edit
		Inherits BasePage
		''' <summary>
		''' Renders the link edit form: an id query value loads that link; otherwise a new unsaved
		''' link is used and the menu highlights the new-link entry.
		''' </summary>
		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()
			CompressionPage()
			CheckLogin(True)

			Dim linkData As New Dictionary(Of String, Object)
			Dim oLink As Link
			Dim optionmodule As String = String.Empty
			If IsNothing(context.Request.QueryString.GetValues("id")) = False Then
				oLink = Container.GetLinkList.Load(CInt(context.Request.QueryString("id")))
				LoadMenu("module", "")
			Else
				oLink = Container.NewLink()
				LoadMenu("module", "module_newlink")
			End If

			'加载模板
			Dim linkEditTemplate As StringTemplate = AdminSTG.GetTemplateDefinition("admin_link_edit")
			Blog("title") = Blog("name") & " &raquo; 编辑链接"
			' Appends an HTML comment with the container's query count and elapsed time to the
			' footer.
			Blog("footer") &= "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
			Admin("title") = "编辑链接"

			' A link without a module, such as a new one, defaults to the module keyed "blogroll".
			If oLink.ModuleGUID = Guid.Empty Then
				oLink.ModuleGUID = Container.Modules("blogroll").GUID
			End If

			' Only list modules that are not automatic are offered, and the link's current module
			' is marked selected='selected'.
			For Each oModule As [Module] In Container.Modules()
				If oModule.Type = ModuleType.List And oModule.IsAuto = False Then
					optionmodule &= "<option value='" & oModule.GUID.ToString() & "' " & IIf(oModule.GUID = oLink.ModuleGUID, "selected='selected'", "") & ">" & oModule.Name & "</option>"
				End If
			Next

			' Text fields are XML-encoded for the template, while order and the two flags go in as
			' raw values, which is why the dictionary holds Object.
			linkData.Add("id", oLink.ID.ToString)
			linkData.Add("name", Functions.Current.XmlEncode(oLink.Name))
			linkData.Add("intro", Functions.Current.XmlEncode(oLink.Intro))
			linkData.Add("image", Functions.Current.XmlEncode(oLink.Image))
			linkData.Add("href", Functions.Current.XmlEncode(oLink.Href))
			linkData.Add("order", oLink.Order)
			linkData.Add("iswidget", oLink.IsWidget)
			linkData.Add("ishidden", oLink.IsHidden)
			linkData.Add("optionmodule", optionmodule)

			Dim optiontarget As String = String.Empty
			' The blank target comes first, so a link with no target selects the empty option;
			' String.Compare is case-sensitive, so a stored "_Blank" matches none and nothing is
			' selected.
			Dim targets() As String = New String() {"", "_blank", "_self", "_top", "_parent"}
			For Each targetvalue As String In targets
				If String.Compare(oLink.Target, targetvalue) = 0 Then
					optiontarget &= "<option selected=""selected"">" & targetvalue & "</option>"
				Else
					optiontarget &= "<option>" & targetvalue & "</option>"
				End If
			Next

			' These attribute names must match the ones the admin_link_edit template reads.
			linkEditTemplate.SetAttribute("optiontarget", optiontarget)
			linkEditTemplate.SetAttribute("link", linkData)
			linkEditTemplate.SetAttribute("admin", Admin)
			linkEditTemplate.SetAttribute("blog", Blog)
			linkEditTemplate.SetAttribute("container", Container)
			context.Response.Write(linkEditTemplate.ToString())
			System_Terminate()

		End Sub

	End Class
End Namespace
