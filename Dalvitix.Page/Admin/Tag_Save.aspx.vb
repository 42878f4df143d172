Namespace Admin
	Public Class Tag_Save
		Inherits BasePage

		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()

			CheckLogin(True)

			Dim tags As New List(Of Core.Tag)
			' This default tip is overwritten when a tag is added or a duplicate is found.
			context.Session("succeedtip") = "标签已修改"

			If IsNothing(context.Request.Form.GetValues("id")) = False Then
				Dim newNamesById As New Dictionary(Of Integer, String)

				'构建需要重命名的标签列表
				Dim ids() As String = context.Request.Form.GetValues("id")
				' "id" and "title" are paired by index, so the form must post at least as many
				' titles as ids.
				Dim names() As String = context.Request.Form.GetValues("title")
				For i As Integer = 0 To ids.Length - 1
					Dim name As String = Trim(names(i))
					' Dictionary.Add throws on a repeated id, so a post can carry only one row
					' with id 0.
					newNamesById.Add(CInt(ids(i)), name)
				Next

				For Each id As Integer In newNamesById.Keys
					' An id of 0 means a new tag row; it is inserted only when its name is
					' non-empty and no tag with that name is found.
					If id = 0 Then
						Dim model As Core.Tag = Container.NewTag()
						If String.IsNullOrEmpty(newNamesById(id)) = False Then
							If IsNothing(Container.Tags(newNamesById(id), False)) Then
								model.Name = newNamesById(id)
								Container.GetTagList.Insert(model)
								context.Session("succeedtip") = "标签已添加"
							Else
								context.Session("warntip") = "标签已存在"
								context.Session("succeedtip") = ""
								' Redirect with True ends the request here, so the remaining ids
								' are not processed and SaveTag is not reached.
								context.Response.Redirect(Referrer("tag_list.aspx"), True)
							End If
						End If
					Else
						Dim model As Core.Tag = Container.Tags(id)
						'检测名称重复
						For Each t As Core.Tag In Container.Tags
							' String.Compare here is case-sensitive; any other tag with exactly
							' the new name stops the save.
							If t.ID <> id And String.Compare(t.Name, newNamesById(id)) = 0 Then
								context.Session("warntip") = "标签名称重复"
								context.Session("succeedtip") = ""
								context.Response.Redirect(Referrer("tag_list.aspx"), True)
							End If
						Next
						'更新内存中的标签列表
						If IsNothing(Container.Tags(newNamesById(id), False)) Then
							If String.IsNullOrEmpty(newNamesById(id)) = False Then
								model.Name = newNamesById(id)
							End If
							model.ModifiTime = Date.Now
						End If
						' Every existing row is passed on for recounting, changed or not; new tags
						' were already inserted and are not in this list.
						tags.Add(model)
					End If
				Next
			End If

			' Post counts are recalculated for the edited tags before they are saved, then the
			' "hottags" module is rebuilt.
			SaveTag(CountTags(tags))
			SaveModules(BuildModules(New Guid() {Container.Modules("hottags").GUID}))

			System_Terminate()
			context.Response.Redirect(Referrer("tag_list.aspx"), True)
		End Sub

	End Class
End Namespace
