Imports Antlr.StringTemplate
Imports Dalvitix.Common

Namespace Admin
	Public Class Tag_List
		Inherits BasePage

		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()
			CompressionPage()

			CheckLogin(True)

			' The tag-list submenu item is highlighted only when no search term "s" is present.
			If IsNothing(context.Request.QueryString.GetValues("s")) Then
				LoadMenu("content", "content_tag_list")
			Else
				LoadMenu("content", "")
			End If

			Dim t As StringTemplate = AdminSTG.GetTemplateDefinition("admin_tag_list")
			Dim lt As New List(Of Dictionary(Of String, Object))
			Dim dic As New Dictionary(Of String, Object)

			Dim objList As Core.TagList = Container.GetTagList
			Blog("title") = Blog("name") & " &raquo; 标签列表"
			' The query count and elapsed time are appended to the footer as an HTML comment.
			Blog("footer") &= "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
			Admin("title") = "标签列表"

			'构建分页
			dic.Add("Page", context.Request.QueryString("page"))
			' These entries are the paging and search options that objList.List reads; "Page" may
			' be Nothing when the query string has no page.
			dic.Add("PageSize", Container.Config("SITE_MANAGE_COUNT").Value)
			If String.IsNullOrEmpty(context.Request.QueryString("s")) = False Then
				dic.Add("Search", context.Request.QueryString("s"))
				' The search term is URL-encoded into the page-link pattern so it survives paging;
				' "&amp;" is used because the link is emitted into HTML, and {%Page%} is left for
				' the pager to fill.
				dic.Add("UrlRegex", "{%HostDirectory%}admin/tag_list.aspx?page={%Page%}&amp;s=" & System.Web.HttpUtility.UrlEncode(context.Request.QueryString("s")))
			Else
				dic.Add("UrlRegex", "{%HostDirectory%}admin/tag_list.aspx?page={%Page%}")
			End If

			'构建数据
			If objList.List(dic) Then
				' odd starts False and flips after each row, so rows go False, True, False… for
				' alternating styling.
				Dim odd As Boolean = False
				For Each model As Core.Tag In objList.Items
					Dim lineArgs As New Dictionary(Of String, Object)
					lineArgs.Add("id", model.ID)
					lineArgs.Add("odd", odd)
					lineArgs.Add("url", model.Url)
					lineArgs.Add("count", model.PostCount)
					' Name, author and date are XML-encoded here because the template writes them
					' straight into the page.
					lineArgs.Add("title", Functions.Current.XmlEncode(model.Name))
					lineArgs.Add("author", Functions.Current.XmlEncode(Container.Users(model.UserGUID).Name))
					' Each row gets its own delete link, which feeds the single-id query path of
					' tag_del.aspx.
					lineArgs.Add("delurl", Blog("adminurl") & "tag_del.aspx?id=" & model.ID.ToString)
					lineArgs.Add("date", Functions.Current.XmlEncode(model.CreateTime.ToString("d")))
					' A tag whose GUID is Guid.Empty is marked isdefault for the template.
					If model.GUID = Guid.Empty Then
						lineArgs.Add("isdefault", True)
					Else
						lineArgs.Add("isdefault", False)
					End If
					lt.Add(lineArgs)
					odd = Not odd
				Next
				'放入数据
				t.SetAttribute("posts", lt)
			End If

			t.SetAttribute("pagebar", objList.PageBar)

			t.SetAttribute("admin", Admin)
			t.SetAttribute("blog", Blog)
			t.SetAttribute("container", Container)
			context.Response.Write(t.ToString())
			System_Terminate()
		End Sub

	End Class
End Namespace
