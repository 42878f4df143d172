Imports Antlr.StringTemplate
Imports Dalvitix.Common

Namespace Admin
	Public Class Theme_Editfile
		Inherits BasePage

		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()
			CompressionPage()

			CheckLogin(True)

			' Both branches select no submenu item, so the menu is the same for the active theme
			' and for others.
			If String.Compare(context.Request.QueryString("id").ToLower, Container.Config("SITE_THEME").Value.ToLower) = 0 Then
				LoadMenu("theme", "")
			Else
				LoadMenu("theme", "")
			End If

			Dim t As StringTemplate = AdminSTG.GetTemplateDefinition("admin_theme_editfile")
			Blog("title") = Blog("name") & " &raquo; 主题编辑"
			Blog("footer") &= "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
			Admin("title") = "主题编辑"

			Dim model As New Core.Theme(Container)
			Dim args As New Dictionary(Of String, Object)

			' The theme is loaded through the containment check so the file lists and the file
			' read below are rooted in its folder.
			model.Load(GetThemeDirectory(context.Request.QueryString("id")))
			If String.IsNullOrEmpty(model.Version) Then
				model.Version = "1.0"
			End If
			args.Add("id", Functions.Current.XmlEncode(model.SlugName))
			args.Add("slugname", Functions.Current.XmlEncode(model.SlugName))
			args.Add("name", Functions.Current.XmlEncode(model.Name))
			args.Add("intro", Functions.Current.XmlEncode(model.Intro))
			args.Add("publish", Functions.Current.XmlEncode(model.Publish))
			args.Add("createtime", Functions.Current.XmlEncode(model.CreateTime.ToString("d")))
			args.Add("modifitime", Functions.Current.XmlEncode(model.ModifiTime.ToString("d")))
			args.Add("author", Functions.Current.XmlEncode(model.Author))
			args.Add("authoremail", Functions.Current.XmlEncode(model.AuthorEmail))
			args.Add("authorurl", Functions.Current.XmlEncode(model.AuthorUrl))
			args.Add("source", Functions.Current.XmlEncode(model.Source))
			args.Add("sourceurl", Functions.Current.XmlEncode(model.SourceUrl))
			args.Add("version", Functions.Current.XmlEncode(model.Version))

			' The template and style file lists are rebuilt here so the editor page shows the same
			' links as theme_edit.aspx.
			Dim tf As New List(Of Object)
			' The file list and its links are built exactly as in Theme_Edit, including the hash
			' each link carries.
			For Each FileName As String In My.Computer.FileSystem.GetFiles(model.FullDirectory & "\template")
				Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FileName)
				If InStr(fi.Name, ".html") > 0 Then
					tf.Add("<p>&nbsp;<a class='file file-template' href='theme_editfile.aspx?id=" & context.Server.UrlEncode(model.SlugName) & "&amp;file=" & context.Server.UrlEncode("\template\" & fi.Name) & "&amp;crc=" & Container.GetHash("\template\" & fi.Name) & "'>" & fi.Name & "</a></p>")
				End If
			Next
			t.SetAttribute("templatefiles", tf)

			Dim cf As New List(Of Object)
			' Style files are listed with the same ".css" substring match as the edit page.
			For Each FileName As String In My.Computer.FileSystem.GetFiles(model.FullDirectory & "\style")
				Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FileName)
				If InStr(fi.Name, ".css") > 0 Then
					cf.Add("<p>&nbsp;<a class='file file-css' href='theme_editfile.aspx?id=" & context.Server.UrlEncode(model.SlugName) & "&amp;file=" & context.Server.UrlEncode("\style\" & fi.Name) & "&amp;crc=" & Container.GetHash("\style\" & fi.Name) & "'>" & fi.Name & "</a></p>")
				End If
			Next
			t.SetAttribute("cssfiles", cf)

			' The "file" value is accepted only when its GetHash equals the "crc" passed along,
			' which ties it to a link built from the listings; a missing "file" or "crc" makes the
			' comparison fail.
			If String.Compare(Container.GetHash(context.Request.QueryString("file")), context.Request.QueryString("crc")) <> 0 Then
				ShowError("文件路径错误")
			End If

			' The crc and file name are passed back XML-encoded so the template can repeat them in
			' its form.
			t.SetAttribute("crc", Functions.Current.XmlEncode(context.Request.QueryString("crc")))
			t.SetAttribute("id", Functions.Current.XmlEncode(model.SlugName))
			t.SetAttribute("name", Functions.Current.XmlEncode(context.Request.QueryString("file")))
			' The relative path is appended to the theme folder, so "\style\a.css" reads
			' FullDirectory & "\style\a.css"; the content is XML-encoded so it displays as text.
			t.SetAttribute("content", Functions.Current.XmlEncode(My.Computer.FileSystem.ReadAllText(model.FullDirectory & context.Request.QueryString("file"))))

			t.SetAttribute("admin", Admin)
			t.SetAttribute("blog", Blog)
			t.SetAttribute("container", Container)
			context.Response.Write(t.ToString())

			System_Terminate()
		End Sub

		''' <summary>
		''' Same containment check as in Theme_Del; an id resolving to the themes folder itself or
		''' outside it is refused.
		''' </summary>
		Private Function GetThemeDirectory(ByVal id As String) As IO.DirectoryInfo
			Dim basePath As String = IO.Path.GetFullPath(Container.MapPath("~\themes\"))
			If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
				basePath &= IO.Path.DirectorySeparatorChar
			End If
			Dim fullPath As String = IO.Path.GetFullPath(Container.MapPath("~\themes\") & id)
			If fullPath.Length <= basePath.Length OrElse Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
				ShowError("文件路径错误")
				Throw New IO.DirectoryNotFoundException(id)
			End If
			Return My.Computer.FileSystem.GetDirectoryInfo(fullPath)
		End Function

	End Class
End Namespace
