Imports System.Text.RegularExpressions

''' <summary>Articles, catalogs, tags and pages in the admin, and what the site then shows.</summary>
<Collection("Site")>
Public Class ContentAdminTests
    Inherits SiteVisit

    ''' <summary>
    ''' Classes in the "Site" collection share one site, so each test uses titles, catalogs and tags
    ''' of its own and sets back any setting it changes.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    ''' <summary>The count the catalogs module of the home page shows for the catalog.</summary>
    Private Function Count(ByVal catalog As String) As String
        ' Reads the number in parentheses after the catalog's link in the home page's catalogs
        ' module; ">Tea</a><span>(3)</span>" gives "3". It answers "" when the catalog is not
        ' listed at all, which differs from "0".
        Return Regex.Match(Visitor.Get("").Body, ">" & Regex.Escape(catalog) & "</a><span>\((\d+)\)</span>").Groups(1).Value
    End Function

    <Fact>
    Public Sub ArticleListSearchesAndPages()
        ' Published in order and listed newest first, so with size=2 page one holds 3 and 2, and
        ' page two holds 1.
        For i = 1 To 3
            Site.Publish(Admin, "Stacked Cup " & i, "catalog=Tea&tags=")
        Next
        Dim first = Admin.Get("admin/article_list.aspx?s=Stacked&size=2").Body
        Assert.Equal({"Stacked Cup 3", "Stacked Cup 2"}, From m As Match In Regex.Matches(first, ">(Stacked Cup \d)</a>").Cast(Of Match)() Select m.Groups(1).Value)
        ' Link finds the anchor whose text is 2, the pager's link to the second page.
        Dim second = Admin.Get(Link(first, "2")).Body
        Assert.Equal({"Stacked Cup 1"}, From m As Match In Regex.Matches(second, ">(Stacked Cup \d)</a>").Cast(Of Match)() Select m.Groups(1).Value)
    End Sub

    <Fact>
    Public Sub ArticleSavesNewAndExistingAndTheSiteFollows()
        Dim editor = Admin.Get("admin/article_edit.aspx").Body
        Assert.Contains("<option>Tea</option>", editor)
        ' id=0 makes a new article. The tags are split at the full-width comma, as the editor
        ' later shows "cupping,tasting". The <!--more--> marker cuts the home page's excerpt to
        ' the first paragraph plus a » link.
        Admin.Post("admin/article_save.aspx", "id=0&title=Marked Cup&content=<p>Opening</p><p><!--more--></p><p>Closing</p>&status=Public&tags=cupping，tasting&catalog=Cupping Room&date=&time=")
        Assert.Contains("<div class=""succeedtip"">文章发布成功</div>", Admin.Get("admin/article_list.aspx").Body)
        Dim home = Visitor.Get("").Body
        Dim url = Link(home, "Marked Cup")
        Assert.Matches("<div class=""content""><p>Opening</p> <a href=""[^""]+"">&raquo;</a></div><p class=""tags""><a [^>]+>cupping</a>, <a [^>]+>tasting</a></p>", home)
        Assert.Equal("1", Count("Cupping Room"))

        ' Id looks the title up in the list search and answers the article's id.
        Dim edit = Admin.Get("admin/article_edit.aspx?id=" & Id("admin/article_list.aspx?s=Marked", "Marked Cup")).Body
        Assert.Contains("<input name=""tags"" value=""cupping,tasting"" />", edit)
        Dim articleId = Regex.Match(edit, "name=""id"" value=""(\d+)""").Groups(1).Value
        ' Saving with the article's id updates it: isclose=1 takes away the comment form (no
        ' postguid field), istop=1 puts it first on the home page, and moving it to Tea drops
        ' Cupping Room to 0.
        Admin.Post("admin/article_save.aspx", "id=" & articleId & "&title=Marked Cup&content=Whole text&status=Public&tags=tasting&catalog=Tea&date=&time=&postpassword=&isclose=1&istop=1")
        Dim article = Visitor.Get(url).Body
        Assert.Contains("<div class=""content"">Whole text</div>", article)
        Assert.DoesNotContain("name=""postguid""", article)
        Assert.Equal("Marked Cup", Regex.Match(Visitor.Get("").Body, "<h2><a [^>]+>([^<]+)</a></h2>").Groups(1).Value)
        Assert.Equal("0", Count("Cupping Room"))

        ' Draft answers 404 to visitors while the editor marks it as a draft, and the tip says
        ' saved rather than published.
        Admin.Post("admin/article_save.aspx", "id=" & articleId & "&title=Marked Cup&content=Whole text&status=Draft&tags=tasting&catalog=Tea&date=&time=&postpassword=steep")
        Assert.Contains("<div class=""succeedtip"">文章保存成功</div>", Admin.Get("admin/article_list.aspx").Body)
        Assert.Equal(404, Visitor.Get(url).Status)
        Assert.Contains("这是一篇草稿", Admin.Get("admin/article_edit.aspx?id=" & articleId).Body)
    End Sub

    <Fact>
    Public Sub AddTagsPopupOffersTheTags()
        Site.Publish(Admin, "Tagged Cup", "catalog=Tea&tags=popular")
        Assert.Contains("onclick='AddTags(jQuery(this).html())'>popular</a>", Admin.Get("admin/article_addtags.aspx").Body)
    End Sub

    <Fact>
    Public Sub ArticleDeleteTakesItsCommentsAndCounts()
        ' This catalog is used only here, so its count is that of this one article.
        Site.Publish(Admin, "Doomed Cup", "catalog=Doomed Shelf&tags=")
        Dim url = Link(Visitor.Get("").Body, "Doomed Cup")
        Site.Comment(Visitor, url, "Mourner", "再见了")
        Assert.Equal("1", Count("Doomed Shelf"))

        ' Deleting redirects to the list and reports the one comment removed with the article; the
        ' page, the comment and the catalog's count all go.
        Dim delete = "admin/article_del.aspx?id=" & Id("admin/article_list.aspx?s=Doomed", "Doomed Cup")
        Assert.Equal("/admin/article_list.aspx", Admin.Get(delete).Location)
        Assert.Contains("<div class=""succeedtip"">文章已删除,受影响评论1条</div>", Admin.Get("admin/article_list.aspx").Body)
        Assert.Equal(404, Visitor.Get(url).Status)
        Assert.DoesNotContain("再见了", Admin.Get("admin/comment_list.aspx").Body)
        Assert.Equal("0", Count("Doomed Shelf"))

        ' The stale link throws in its transaction; the request's end must still free the database.
        Assert.Equal(500, Admin.Get(delete).Status)
        ' If the failed request had left the database held, this save would fail and the count
        ' would not come back to 1.
        Site.Publish(Admin, "Reborn Cup", "catalog=Doomed Shelf&tags=")
        Assert.Equal("1", Count("Doomed Shelf"))
    End Sub

    <Fact>
    Public Sub BatchMovesAndDeletesTheTickedArticles()
        Site.Publish(Admin, "Batch Cup A", "catalog=Batch From&tags=")
        Site.Publish(Admin, "Batch Cup B", "catalog=Batch From&tags=")
        Site.Publish(Admin, "Batch Cup C", "catalog=Batch From&tags=")
        ' The list is fetched first so the save carries it as its referrer, as a post from the
        ' list's form would.
        Admin.Get("admin/catalog_list.aspx")
        Admin.Post("admin/catalog_save.aspx", "id=0&title=Batch To")
        Dim a = Id("admin/article_list.aspx?s=Batch Cup", "Batch Cup A"), b = Id("admin/article_list.aspx?s=Batch Cup", "Batch Cup B")

        ' The check field is repeated once per ticked article; move needs operation_catalog, and
        ' delete sends it empty.
        Admin.Post("admin/article_batch.aspx", "check=" & a & "&check=" & b & "&operation=move&operation_catalog=Batch To")
        Assert.Contains("<div class=""succeedtip"">2篇文章已转移分类</div>", Admin.Get("admin/article_list.aspx").Body)
        Assert.Equal("1", Count("Batch From"))
        Assert.Equal("2", Count("Batch To"))

        Admin.Post("admin/article_batch.aspx", "check=" & a & "&operation=delete&operation_catalog=")
        ' Only a is deleted, so b keeps Batch To at 1, and the article had no comments.
        Assert.Contains("<div class=""succeedtip"">1篇文章已删除,受影响评论0条</div>", Admin.Get("admin/article_list.aspx").Body)
        Assert.Equal("1", Count("Batch To"))
    End Sub

    <Fact>
    Public Sub CatalogsAreAddedRenamedMadeDefaultAndDeleted()
        Dim list = "admin/catalog_list.aspx"
        Admin.Get(list)
        Admin.Post("admin/catalog_save.aspx", "id=0&title=Draft Shelf")
        Assert.Contains("<div class=""succeedtip"">分类已添加</div>", Admin.Get(list).Body)
        ' The same title again with id=0 gets the exists warning rather than a second row.
        Admin.Post("admin/catalog_save.aspx", "id=0&title=Draft Shelf")
        Assert.Contains("<div class=""warntip"">分类已存在</div>", Admin.Get(list).Body)

        ' The row's hidden id input gives the catalog's id, and posting that id with a new title
        ' renames it in place.
        Dim shelf = Regex.Match(Admin.Get(list).Body, "name=""id"" value=""(\d+)"" /><input name=""title"" value=""Draft Shelf""").Groups(1).Value
        Admin.Post("admin/catalog_save.aspx", "id=" & shelf & "&title=Final Shelf")
        Site.Publish(Admin, "Shelved Cup", "catalog=Final Shelf&tags=")
        Assert.Equal("1", Count("Final Shelf"))

        Dim page = Admin.Get(list).Body
        ' Matched by its Default cell, Groups(1) is the current default's id and Groups(2) its
        ' title, kept so it can be restored.
        Dim original = Regex.Match(page, "name=""id"" value=""(\d+)"" /><input name=""title"" value=""([^""]+)"" /></td><td>\d+</td><td>Default<").Groups
        Admin.Get("admin/catalog_setdefault.aspx?id=" & shelf)
        Assert.Contains("<div class=""succeedtip"">Final Shelf已设置为默认分类</div>", Admin.Get(list).Body)
        ' Deleting the default catalog is refused: Final Shelf is still listed afterwards.
        Admin.Get("admin/catalog_del.aspx?id=" & shelf)
        Assert.Contains("value=""Final Shelf""", Admin.Get(list).Body)

        ' With the old default back, Final Shelf can go; its one article then shows the default
        ' catalog and counts toward it.
        Admin.Get("admin/catalog_setdefault.aspx?id=" & original(1).Value)
        Assert.Equal("/admin/catalog_list.aspx", Admin.Get("admin/catalog_del.aspx?id=" & shelf).Location)
        page = Admin.Get(list).Body
        Assert.Contains("<div class=""succeedtip"">分类已删除,受影响文章1篇</div>", page)
        Assert.DoesNotContain("Final Shelf", page)
        Assert.Contains(">" & original(2).Value & "</a>", Visitor.Get(Link(Visitor.Get("").Body, "Shelved Cup")).Body)
        Assert.NotEqual("0", Count(original(2).Value))
    End Sub

    <Fact>
    Public Sub TagsAreAddedRenamedAndDeleted()
        Dim list = "admin/tag_list.aspx"
        Site.Publish(Admin, "Herbal Cup", "catalog=Tea&tags=herbal")
        Admin.Get(list)
        Admin.Post("admin/tag_save.aspx", "id=0&title=herbal")
        Assert.Contains("<div class=""warntip"">标签已存在</div>", Admin.Get(list).Body)
        Admin.Post("admin/tag_save.aspx", "id=0&title=floral")
        Assert.Contains("<div class=""succeedtip"">标签已添加</div>", Admin.Get(list).Body)

        ' herbal's row has 1 in its count cell, from the article published above; floral has none.
        Dim herbal = Regex.Match(Admin.Get(list).Body, "name=""id"" value=""(\d+)"" /><input name=""title"" value=""herbal"" /></td><td>1<").Groups(1).Value
        Dim floral = Regex.Match(Admin.Get(list).Body, "name=""id"" value=""(\d+)"" /><input name=""title"" value=""floral""").Groups(1).Value
        ' Both rows are posted, as the list's form does; a name may hold a comma and an ampersand.
        Admin.Post("admin/tag_save.aspx", "id=" & herbal & "&title=Tisane & Co, Ltd&id=" & floral & "&title=floral")
        Dim url = Link(Visitor.Get("").Body, "Herbal Cup")
        ' Browser.Post keeps "& Co" in the value because no "name=" follows it, and the page shows
        ' the ampersand escaped.
        Assert.Contains(">Tisane &amp; Co, Ltd</a>", Visitor.Get(url).Body)
        Assert.Contains("value=""floral""", Admin.Get(list).Body)

        ' Deleting the tag reports one affected article and takes the tag off that article's page.
        Admin.Get("admin/tag_del.aspx?id=" & herbal)
        Assert.Contains("<div class=""succeedtip"">标签已删除,受影响文章1篇</div>", Admin.Get(list).Body)
        Assert.DoesNotContain("Tisane", Visitor.Get(url).Body)
    End Sub

    <Fact>
    Public Sub PagesAreSavedByStatusAndSlugAndDeleted()
        ' template, slugname and status are all posted on each save; the slug comes back in the
        ' editor.
        Admin.Post("admin/page_save.aspx", "id=0&title=Tasting Room&content=Come and taste&slugname=tasting&template=page&status=Public&date=&time=")
        Assert.Contains("<div class=""succeedtip"">页面发布成功</div>", Admin.Get("admin/page_list.aspx").Body)
        Dim pageId = Id("admin/page_list.aspx?s=Tasting", "Tasting Room")
        Assert.Contains("<input name=""slugname"" value=""tasting"" />", Admin.Get("admin/page_edit.aspx?id=" & pageId).Body)
        ' Without rewriting, the page is reached by its id through page_single.ashx;
        ' template=single adds a comment form, and Draft answers 404.
        Dim url = "cmd/page_single.ashx?id=" & pageId

        Admin.Post("admin/page_save.aspx", "id=" & pageId & "&title=Tasting Room&content=Come and taste&slugname=tasting&template=single&status=Public&date=&time=")
        Assert.Contains("<textarea name=""comment""", Visitor.Get(url).Body)
        Admin.Post("admin/page_save.aspx", "id=" & pageId & "&title=Tasting Room&content=Come and taste&slugname=tasting&template=page&status=Draft&date=&time=")
        Assert.Equal(404, Visitor.Get(url).Status)

        Admin.Post("admin/page_save.aspx", "id=" & pageId & "&title=Tasting Room&content=Come and taste&slugname=tasting&template=page&status=Public&date=&time=")
        ' With rewriting on, the slug answers as tasting.aspx; Finally turns it off again for the
        ' other tests.
        Site.Settings(Admin, "site_setting.aspx", "site_rewrite_enable=1")
        Try
            Assert.Contains("<div class=""content"">Come and taste</div>", Visitor.Get("tasting.aspx").Body)
            ' After the delete, both the slug address and the id address answer 404.
            Admin.Get("admin/page_del.aspx?id=" & pageId)
            Assert.Contains("<div class=""succeedtip"">页面已删除,受影响评论0条</div>", Admin.Get("admin/page_list.aspx").Body)
            Assert.Equal(404, Visitor.Get("tasting.aspx").Status)
            Assert.Equal(404, Visitor.Get(url).Status)
        Finally
            Site.Settings(Admin, "site_setting.aspx", "site_rewrite_enable=0")
        End Try
    End Sub
End Class
