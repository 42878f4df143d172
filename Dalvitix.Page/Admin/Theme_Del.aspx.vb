Namespace Admin
	Public Class Theme_Del
		Inherits BasePage

		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()

			CheckLogin(True)

			Dim model As New Core.Theme(Container)
			If IsNothing(context.Request.QueryString.GetValues("id")) = False Then
				' The id goes through GetThemeDirectory, which refuses any path outside the themes
				' folder.
				model.Load(GetThemeDirectory(context.Request.QueryString("id")))
				' Both sides are lower-cased, so the active SITE_THEME is refused regardless of
				' case.
				If String.Compare(model.SlugName.ToLower, Container.Config("SITE_THEME").Value.ToLower) = 0 Then
					ShowError("正在使用的主题不能删除")
				Else
					model.Del()
				End If
			End If

			' The success tip is set even when no id was supplied and nothing was deleted.
			context.Session("succeedtip") = "主题已删除"
			System_Terminate()
			context.Response.Redirect(Referrer("theme_list.aspx"), True)
		End Sub

		''' <summary>
		''' Resolves id under the themes folder: "default" becomes ...\themes\default, while "..\x"
		''' resolves outside it and fails the prefix test.
		''' </summary>
		Private Function GetThemeDirectory(ByVal id As String) As IO.DirectoryInfo
			Dim basePath As String = IO.Path.GetFullPath(Container.MapPath("~\themes\"))
			' The trailing separator keeps a sibling such as "themes2" from passing the StartsWith
			' test.
			If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
				basePath &= IO.Path.DirectorySeparatorChar
			End If
			Dim fullPath As String = IO.Path.GetFullPath(Container.MapPath("~\themes\") & id)
			' The length test rejects an id that resolves to the themes folder itself, such as an
			' empty id.
			If fullPath.Length <= basePath.Length OrElse Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
				ShowError("文件路径错误")
				' The throw makes sure nothing continues with the rejected path even if ShowError
				' returns.
				Throw New IO.DirectoryNotFoundException(id)
			End If
			Return My.Computer.FileSystem.GetDirectoryInfo(fullPath)
		End Function

	End Class
End Namespace
