Namespace Admin
	Public Class Theme_Export
		Inherits BasePage

		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()

			CheckLogin(True)

			Dim model As New Core.Theme(Container)
			' A separate instance is loaded and SaveInfo is called first, then a fresh instance is
			' loaded so the export reads the folder after that write.
			Dim tmp As New Core.Theme(Container)
			If tmp.Load(GetThemeDirectory(context.Request.QueryString("id"))) Then
				tmp.SaveInfo()
			End If
			' Each GetThemeDirectory call repeats the path check; when Load returns False nothing
			' is written to the response.
			If model.Load(GetThemeDirectory(context.Request.QueryString("id"))) Then
				' The attachment header with model.FileName and the octet-stream type make the
				' browser download the exported bytes.
				context.Response.AppendHeader("Content-Disposition", "attachment;filename=" & model.FileName)
				context.Response.ContentType = "application/octet-stream"
				context.Response.BinaryWrite(model.ExportBinary())
			End If

			' No redirect follows here, so the exported bytes remain the whole response.
			System_Terminate()
		End Sub

		''' <summary>
		''' Same containment check as in Theme_Del, so only folders strictly inside the themes
		''' directory can be exported.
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
