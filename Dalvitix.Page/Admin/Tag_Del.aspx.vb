Namespace Admin
	Public Class Tag_Del
		Inherits BasePage

		Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
			System_Initialize()

			CheckLogin(True)

			' The tags to delete, gathered from both request sources below before anything is
			' changed.
			Dim tags As New List(Of Core.Tag)
			' Articles are keyed by GUID, so an article carrying several of the deleted tags is
			' collected and updated once.
			Dim articles As New Dictionary(Of Guid, Core.Article)

			' A single id comes from the query string and checked ids from the posted form; both
			' sources add to the same list.
			If IsNothing(context.Request.QueryString.GetValues("id")) = False Then
				tags.Add(Container.Tags(CInt(context.Request.QueryString("id"))))
			End If
			' The "check" form value arrives comma-joined, so "3,5" splits into "3" and "5"; CInt
			' throws on any piece that is not numeric.
			If IsNothing(context.Request.Form.GetValues("check")) = False Then
				Dim idArrStr As String = context.Request.Form("check")
				Dim idArr() As String = idArrStr.Split(","c)
				For Each id As String In idArr
					tags.Add(Container.Tags(CInt(id)))
				Next
			End If

			For Each tag As Core.Tag In tags
				Dim taggedArticles As Core.ArticleList = Container.GetArticleList
				' Articles are collected while the tag GUIDs are still on them, because the lookup
				' filters on TagGUID.
				If taggedArticles.List(New String() {"TagGUID"}, New Object() {tag.GUID}) Then
					For Each article As Core.Article In taggedArticles.Items
						If articles.ContainsKey(article.GUID) = False Then
							articles.Add(article.GUID, article)
						End If
					Next
				End If
			Next

			' Tag GUIDs are removed in memory first; the database changes are written together in
			' the transaction below.
			For Each tag As Core.Tag In tags
				For Each article As Core.Article In articles.Values
					article.TagsGUID.Remove(tag.GUID)
					article.ModifiTime = Date.Now
				Next
			Next

			' Tag deletes and article updates are wrapped between BeginTransaction and
			' EndTransaction so they are committed as one unit.
			With Container
				.BeginTransaction()
				For Each tag As Core.Tag In tags
					.GetTagList.Del(tag.ID)
				Next
				For Each article As Core.Article In articles.Values
					.GetArticleList.Update(article.ID, article)
				Next
				.EndTransaction()
			End With

			context.Session("succeedtip") = "标签已删除,受影响文章" & articles.Count.ToString() & "篇"
			' Only the "hottags" module is rebuilt, so deleted tags stop appearing there.
			SaveModules(BuildModules(New Guid() {Container.Modules("hottags").GUID}))

			' Redirect with True ends the response, so System_Terminate has to run before it.
			System_Terminate()
			context.Response.Redirect("tag_list.aspx", True)
		End Sub

	End Class
End Namespace
