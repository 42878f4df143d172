' Saves an article posted from the admin form, either creating one or updating an existing one,
' and then refreshes the related data that depends on it. Catalogs and tags are recorded twice,
' once before and once after the form values are applied. That way both the old and the new
' catalog and tags get recounted. After saving, a success message is put in the session and the
' browser is redirected to the article list.
Imports Dalvitix.Core

Namespace Admin
    Public Class Article_Save
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            System_Initialize()
            CheckLogin(True)

            Dim _post As Article        '文章
            ' Keyed by GUID, so a catalog that is the same before and after the edit is recorded
            ' only once.
            Dim _catalogs As New Dictionary(Of Guid, Catalog)   '记录更新的目录
            Dim _tags As New Dictionary(Of Guid, Tag)           '记录更新的标签

            ' An id of 0 means a new article; any other value loads the existing one.
            If (CInt(context.Request.Form.Item("id")) = 0) Then           '创建文档
                _post = Container.NewArticle
            Else                                                    '更新文档
                _post = Container.GetArticleList.Load(CInt(context.Request.Form.Item("id")))
            End If
            ' Records the catalog before any edits, so its count is still refreshed if the article
            ' moves to another catalog.
            If Not (_catalogs.ContainsKey(_post.CatalogGUID)) Then
                _catalogs.Add(_post.CatalogGUID, Container.Catalogs(_post.CatalogGUID))  '记录文档所属目录
            End If
            For Each tagguid As Guid In _post.TagsGUID
                If Not (_tags.ContainsKey(tagguid)) Then
                    _tags.Add(tagguid, Container.Tags(tagguid))     '记录文档所属标签
                End If
            Next
            ' GetValues is Nothing only when the field was not posted, so missing fields keep
            ' their stored value while an empty field overwrites it.
            If Not (IsNothing(context.Request.Form.GetValues("title"))) Then
                _post.Name = Trim(context.Request.Form.Item("title"))
            End If

            If Not (IsNothing(context.Request.Form.GetValues("content"))) Then
                _post.Content = context.Request.Form.Item("content")
            End If

            If Not (IsNothing(context.Request.Form.GetValues("status"))) Then
                ' Enum.Parse throws if the posted text names no PostStatus member.
                _post.Status = [Enum].Parse(GetType(PostStatus), context.Request.Form.Item("status"))
            End If

            If Not (IsNothing(context.Request.Form.GetValues("tags"))) Then
                Dim _tagguids As String = Trim(context.Request.Form.Item("tags"))
                ' Turns full-width commas into ASCII commas so both separators split tags; for
                ' example "a，b" becomes "a,b" and yields "a" and "b".
                _tagguids = _tagguids.Replace("，", ",")
                _post.TagsGUID.Clear()

                For Each _tagname As String In Split(_tagguids, ",")
                    ' A tag is added only when this lookup returns an object; names that resolve
                    ' to Nothing are dropped.
                    If Not (IsNothing(Container.Tags(_tagname, True))) Then
                        _post.TagsGUID.Add(Container.Tags(_tagname, True).GUID)
                    End If
                Next
            End If

            If Not (IsNothing(context.Request.Form.GetValues("catalog"))) Then
                _post.CatalogGUID = Container.Catalogs(Trim(context.Request.Form.Item("catalog")), True).GUID
            End If

            ' Checkbox semantics: the field is present only when checked, so its absence clears
            ' the flag.
            If Not (IsNothing(context.Request.Form.GetValues("isclose"))) Then
                _post.IsClose = True
            Else
                _post.IsClose = False
            End If

            If Not (IsNothing(context.Request.Form.GetValues("istop"))) Then
                _post.IsTop = True
            Else
                _post.IsTop = False
            End If

            If Not (IsNothing(context.Request.Form.GetValues("postpassword"))) Then
                _post.PassWord = Trim(context.Request.Form.Item("postpassword"))
            End If

            If Not (IsNothing(context.Request.Form.GetValues("date"))) Then
                Dim _datetime As DateTime

                ' Date and time are joined with a space; if the combination does not parse,
                ' CreateTime stays unchanged.
                If (DateTime.TryParse(context.Request.Form.Item("date") + " " + context.Request.Form.Item("time"), _datetime)) Then
                    _post.CreateTime = _datetime
                End If

            End If
            ' Falls back to the configured default catalog when the current catalog GUID resolves
            ' to nothing.
            If IsNothing(Container.Catalogs(_post.CatalogGUID)) Then
                _post.CatalogGUID = New Guid(Container.Config("SITE_DEFAULT_CATALOG").Value)
            End If
            _post.ModifiTime = DateTime.Now
            ' Second pass records the catalog and tags the article has after editing.
            If Not (_catalogs.ContainsKey(_post.CatalogGUID)) Then                '记录新的目录
                _catalogs.Add(_post.CatalogGUID, Container.Catalogs(_post.CatalogGUID))
            End If
            For Each tagguid As Guid In _post.TagsGUID
                If Not (_tags.ContainsKey(tagguid)) Then                            '记录新的标签
                    _tags.Add(tagguid, Container.Tags(tagguid))
                End If
            Next

            Dim _catalogList As New List(Of Catalog)
            Dim _tagList As New List(Of Tag)

            For Each _catalog As Catalog In _catalogs.Values
                _catalogList.Add(_catalog)
            Next
            For Each _tag As Tag In _tags.Values
                _tagList.Add(_tag)
            Next

            ' The article is saved first; then the recorded catalogs and tags are counted and
            ' saved, and the listed sidebar modules are rebuilt.
            Me.SaveArticles(_post)
            Me.SaveCatalog(Me.CountCatalogs(_catalogList))
            Me.SaveTag(Me.CountTags(_tagList))
            Me.SaveModules(Me.BuildModules(Container.Modules("previous").GUID, Container.Modules("catalogs").GUID, Container.Modules("archives").GUID, Container.Modules("calendar").GUID, Container.Modules("hottags").GUID, Container.Modules("comments").GUID, Container.Modules("statistics").GUID))
            '显示成功提示
            If (_post.Status = PostStatus.[Public]) Then
                context.Session.Item("succeedtip") = "文章发布成功"
            Else
                context.Session.Item("succeedtip") = "文章保存成功"
            End If

            System_Terminate()
            ' Redirect with True ends the response, so System_Terminate must run before it.
            context.Response.Redirect(Blog("adminurl") + "article_list.aspx", True)
        End Sub
    End Class
End Namespace
