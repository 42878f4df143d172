''' <summary>
''' Lists with the given filters and joins one member of each item in order; "" when nothing matched.
''' </summary>
Friend Module Listing
    Public Function Listed(ByVal List As Object, ByVal Member As String, ByVal Names As String(), ByVal Values As Object()) As String
        ' List is late-bound, so any list type with List(names, values) and Items can be passed
        ' in.
        If Not List.List(Names, Values) Then Return ""
        Dim found As New List(Of String)
        For Each item As Object In List.Items
            ' CallByName reads the named property, and CStr also turns integer IDs into text.
            found.Add(CStr(CallByName(item, Member, CallType.Get)))
        Next
        Return String.Join(",", found)
    End Function
End Module

Public Class InstallTests
    <Fact>
    Public Sub InstallSeedsSiteDefaultsAndModulesAndVerifySetsTheUser()
        ' Install returns a container over a freshly installed store; the Using block disposes of
        ' it at the end.
        Using C = TestStore.Install()
            Assert.Equal("Test Blog", C.Site.Name)
            Assert.True(CBool(C.Config("SITE_UNINITIALIZE").Value))
            ' The default catalog and gallery are found through the GUIDs stored in config.
            Assert.NotNull(C.Catalogs(New Guid(C.Config("SITE_DEFAULT_CATALOG").Value)))
            Assert.Equal(PostStatus.Public, C.GetGalleryList.Load(New Guid(C.Config("SITE_DEFAULT_GALLERY").Value)).Status)
            ' Each pair is an ID followed by the IdName expected at that ID.
            For Each pair As String In {"1 navbar", "2 bulletin", "3 aboutme", "11 blogroll", "13 misc"}
                Assert.Equal(pair.Split(" "c)(1), C.Modules(CInt(pair.Split(" "c)(0))).IdName)
            Next
            For Each name As String In {"search", "previous", "comments", "catalogs", "archives", "calendar", "hottags", "statistics"}
                Assert.NotNull(C.Modules(name))
            Next

            ' A failed Verify leaves User as Nothing.
            Assert.False(C.Verify("admin", "wrong", VerifyType.Password))
            Assert.Null(C.User)
            ' The name is trimmed and matched regardless of case, and a successful Verify sets
            ' C.User.
            Assert.True(C.Verify(" Admin ", "secret1", VerifyType.Password))
            Assert.Equal(MemberRole.Administrator, C.User.Role)
            ' Reopen gives a second container on the same store, where the stored SHA256 digest
            ' verifies under UserNamePasswordGUID.
            Using D = C.Reopen
                Assert.True(D.Verify("admin", C.User.PassWord_SHA256, VerifyType.UserNamePasswordGUID))
                Assert.Equal("admin", D.User.Name)
            End Using
        End Using
    End Sub
End Class

Public Class PostListTests
    <Fact>
    Public Sub ArticlesPagesAndGalleriesShareOneIdSpaceAndKeepTheirType()
        Using C = TestStore.Install()
            Dim a = C.NewArticle
            a.Name = "A"
            C.GetArticleList.Insert(a)
            Dim p = C.NewPage
            p.Name = "P"
            C.GetPageList.Insert(p)
            ' Articles and pages take their IDs from one sequence, so the two never collide.
            Assert.NotEqual(a.ID, p.ID)

            ' The post list loads a post of any type and records that it is a Page.
            Dim post = C.GetPostList.Load(p.ID)
            Assert.Equal(PostType.Page, post.Type)
            Assert.Null(C.GetArticleList.Load(p.ID))
            ' The article and gallery lists return Nothing for a page, while the page list loads
            ' it from the generic post.
            Assert.Null(C.GetGalleryList.Load(post))
            Assert.Equal("P", C.GetPageList.Load(post).Name)
            post.CommentCount = 3
            ' An update made through the post list shows when the same ID is loaded through the
            ' page list.
            C.GetPostList.Update(post.GUID, post)
            Assert.Equal(3, C.GetPageList.Load(p.ID).CommentCount)
            ' Deleting through the wrong type's list returns False and leaves the page in place.
            Assert.False(C.GetArticleList.Del(p.ID))
            Assert.True(C.GetPageList.Del(p.ID))
            Assert.Null(C.GetPostList.Load(p.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ArticleListFiltersAndPagesNewestFirst()
        Using C = TestStore.Install()
            Dim news = C.Catalogs("News", True)
            Dim vb = C.Tags("vb", True)
            Dim titles = {"one", "two", "three"}
            ' Test data: "one" is in month 1, public and on top; "two" is in month 2 as a draft;
            ' "three" is in month 3, public, in News, with the vb tag after a random GUID.
            For i As Integer = 0 To 2
                Dim a = C.NewArticle
                a.CreateTime = New Date(2020, 1 + i, 10)
                a.Name = titles(i)
                a.Content = "body of " & titles(i)
                a.Status = If(i = 1, PostStatus.Draft, PostStatus.Public)
                a.IsTop = (i = 0)
                If i = 2 Then
                    a.CatalogGUID = news.GUID
                    a.Tag = Guid.NewGuid.ToString & "|" & vb.GUID.ToString
                End If
                C.GetArticleList.Insert(a)
            Next
            ' A new list is built for each query because each instance keeps its own Items and
            ' PageBar.
            Dim articles = Function() C.GetArticleList
            ' With no filters, all three come back newest first, the draft included.
            Assert.Equal("three,two,one", Listed(articles(), "Name", {}, {}))
            ' Public status drops "two", and a Nothing page means no paging.
            Assert.Equal("three,one", Listed(articles(), "Name", {"Status", "Page"}, {PostStatus.[Public], Nothing}))
            Assert.Equal("three", Listed(articles(), "Name", {"CatalogGUID"}, {news.GUID}))
            ' TagGUID matches any one of the "|"-joined tags, even with an unknown GUID beside it.
            Assert.Equal("three", Listed(articles(), "Name", {"TagGUID"}, {vb.GUID}))
            Assert.Equal("one", Listed(articles(), "Name", {"IsTop"}, {True}))
            ' DateYM compares year and month only, so day 20 still finds the article made on day
            ' 10.
            Assert.Equal("two", Listed(articles(), "Name", {"DateYM", "Date"}, {New Date(2020, 2, 20), New Date(2020, 2, 20)}))
            ' DateYMD needs the exact day, and day 11 misses day 10.
            Assert.Equal("", Listed(articles(), "Name", {"DateYMD"}, {New Date(2020, 2, 11)}))
            Assert.Equal("three,two,one", Listed(articles(), "Name", {"DateY"}, {New Date(2020, 6, 1)}))
            ' The range runs from the first of month 2 to the first of month 3, so only "two", on
            ' day 10 of month 2, falls inside it.
            Assert.Equal("two", Listed(articles(), "Name", {"DateBetween", "DateAnd"}, {New Date(2020, 2, 1), New Date(2020, 3, 1)}))
            ' Search ignores case and looks in the content: "OF THREE" matches "body of three".
            Assert.Equal("three", Listed(articles(), "Name", {"Search"}, {"OF THREE"}))

            Dim paged = articles()
            ' Page and PageSize arrive as text. Three items at two per page make two pages, and
            ' page 2 holds the oldest, "one".
            Assert.Equal("one", Listed(paged, "Name", {"Page", "PageSize", "UrlRegex"}, {"2", "2", "{%HostDirectory%}page/{%Page%}"}))
            Assert.Equal(2, paged.PageBar.PageAll)
            Assert.Equal(2, paged.PageBar.PageNow)
            ' The page value "default" gives the first page.
            Assert.Equal("three,two", Listed(articles(), "Name", {"Page", "PageSize"}, {"default", "2"}))
            Dim empty = articles()
            ' When nothing matches, List returns False, yet Items is empty and PageBar is still
            ' set.
            Assert.False(empty.List({"Search"}, {"nothing like it"}))
            Assert.Empty(empty.Items)
            Assert.NotNull(empty.PageBar)
        End Using
    End Sub
End Class

Public Class CommentListTests
    <Fact>
    Public Sub CommentListFiltersByPostSpamParentStatusAndSearch()
        Using C = TestStore.Install()
            Dim published = C.NewArticle
            published.Status = PostStatus.Public
            C.GetArticleList.Insert(published)
            Dim draft = C.NewArticle
            draft.Status = PostStatus.Draft
            C.GetArticleList.Insert(draft)
            ' Each spec is name|on the published post|spam: a is on the published post, b is on it
            ' and is spam, c is on the draft.
            For Each spec As String In {"a|1|0", "b|1|1", "c|0|0"}
                Dim f = spec.Split("|"c)
                Dim m = C.NewComment
                m.Name = f(0)
                m.Content = "text " & f(0)
                m.PostGUID = If(f(1) = "1", published.GUID, draft.GUID)
                m.IsSpam = (f(2) = "1")
                C.GetCommentList.Insert(m)
            Next
            Dim comments = Function() C.GetCommentList
            ' No CreateTime is set, and the list reads back in reverse of insertion.
            Assert.Equal("c,b,a", Listed(comments(), "Name", {}, {}))
            Assert.Equal("b,a", Listed(comments(), "Name", {"PostGUID"}, {published.GUID}))
            Assert.Equal("c,a", Listed(comments(), "Name", {"IsSpam"}, {False}))
            ' PostStatus filters by the status of the comment's post, so c, on the draft, drops
            ' out.
            Assert.Equal("b,a", Listed(comments(), "Name", {"PostStatus"}, {PostStatus.[Public]}))
            Assert.Equal("b", Listed(comments(), "Name", {"Search"}, {"TEXT B"}))

            Dim first = comments()
            ' The search returns "a" alone, so Items(0) is that comment.
            first.List({"Search"}, {"text a"})
            Dim a = first.Items(0)
            a.Replay = "thanks"
            ' Update by ID, load by GUID, delete by GUID, then load by ID, which now finds
            ' nothing.
            Assert.True(C.GetCommentList.Update(a.ID, a))
            Assert.Equal("thanks", C.GetCommentList.Load(a.GUID).Replay)
            Assert.True(C.GetCommentList.Del(a.GUID))
            Assert.Null(C.GetCommentList.Load(a.ID))
        End Using
    End Sub
End Class

Public Class UploadListTests
    <Fact>
    Public Sub UploadListFiltersByGalleryAndThumbAndKeepsTheFileName()
        Using C = TestStore.Install()
            Dim gallery = C.NewGallery
            C.GetGalleryList.Insert(gallery)
            Dim original = C.NewUpload
            original.Name = "original"
            original.OriginalName = "a.png"
            original.CreateTime = New Date(2019, 5, 6, 7, 8, 9)
            C.GetUploadList.Insert(original)
            Dim thumb = C.NewUpload
            thumb.Name = "thumb"
            thumb.IsThumb = True
            thumb.ParentGUID = original.GUID
            thumb.PostGUID = gallery.GUID
            C.GetUploadList.Insert(thumb)

            ' FileName comes back from storage unchanged.
            Assert.Equal(original.FileName, C.GetUploadList.Load(original.ID).FileName)
            Assert.Equal("thumb", Listed(C.GetUploadList, "Name", {"PostGUID", "IsThumb"}, {gallery.GUID, True}))
            ' The original has no gallery, so it is matched with Guid.Empty and IsThumb False.
            Assert.Equal("original", Listed(C.GetUploadList, "Name", {"PostGUID", "IsThumb"}, {Guid.Empty, False}))
            Assert.Null(C.GetUploadList.Load(Guid.Empty))
            ' Loading by Guid.Empty, or by the gallery's own GUID, finds no upload.
            Assert.Null(C.GetUploadList.Load(gallery.GUID))
        End Using
    End Sub
End Class

Public Class ModuleAndLinkListTests
    <Fact>
    Public Sub ModulesByIdNameAndTheirLinksInOrder()
        Using C = TestStore.Install()
            ' IdName lookups ignore case: "BlogRoll" and "BLOGROLL" both find installed module 11.
            Dim blogroll = C.Modules("BlogRoll")
            Assert.Equal(11, blogroll.ID)
            Assert.Equal("11", Listed(C.GetModuleList, "ID", {"IdName"}, {"BLOGROLL"}))
            For Each spec As String In {"b|2", "a|1"}
                Dim l = C.NewLink
                l.Name = spec.Split("|"c)(0)
                l.Order = CInt(spec.Split("|"c)(1))
                l.ModuleGUID = blogroll.GUID
                ' The links are inserted with Order 2 first, then Order 1.
                C.GetLinkList.InsertorUpdate(l)
            Next
            ' GetLinks fills Links in ascending Order, so "a" comes before "b".
            blogroll.GetLinks()
            Assert.Equal({"a", "b"}, blogroll.Links.ConvertAll(Function(l) l.Name).ToArray)

            Dim extra = C.NewModule
            extra.IdName = "extra"
            C.GetModuleList.InsertorUpdate(extra)
            ' The new module takes ID 14, the next after the installed maximum of 13.
            Assert.Equal(14, extra.ID)
            extra.Content = "<p>x</p>"
            ' With its ID now set, a second InsertorUpdate updates the same row instead of adding
            ' a new one.
            C.GetModuleList.InsertorUpdate(extra)
            Assert.Equal("<p>x</p>", C.Modules(14).Content)
            ' MetaItem entries are written into Meta on save.
            extra.MetaItem.Add(New Item("note", "kept"))
            C.GetModuleList.InsertorUpdate(extra)
            Assert.Contains("kept", C.Modules(14).Meta)
            ' An empty Meta saved this way reads back empty.
            extra.Meta = ""
            C.GetModuleList.InsertorUpdate(extra)
            Assert.Equal("", C.Modules(14).Meta)
            Assert.True(C.GetModuleList.Del(14))
            ' After deleting by ID, the IdName lookup also finds nothing.
            Assert.Null(C.Modules("extra"))
        End Using
    End Sub
End Class

Public Class CategoryTests
    <Fact>
    Public Sub TagsAndCatalogsAreCreatedOnceByTrimmedName()
        Using C = TestStore.Install()
            ' A name that is blank after trimming gives Nothing, even with AutoCreate.
            Assert.Null(C.Tags(" ", True))
            Assert.Null(C.Tags("vb"))
            ' Creation trims the name, and a second AutoCreate call returns the same tag instead
            ' of a copy.
            Dim vb = C.Tags(" vb ", True)
            Assert.Equal(vb.GUID, C.Tags("vb", True).GUID)
            Assert.Equal("vb", C.Tags(vb.ID).Name)
            Assert.Equal(1, C.Tags.Count)
            ' Tags and catalogs are separate, so the tag "vb" is not a catalog.
            Assert.Null(C.Catalogs("vb"))
            C.Catalogs("News", True)
            ' Two catalogs: the installed default plus News.
            Assert.Equal(2, C.Catalogs.Count)
            ' Search ignores case, so "new" finds "News", and page 1 of size 1 holds it.
            Assert.Equal("News", Listed(C.GetCatalogList, "Name", {"Page", "PageSize", "Search"}, {1, 1, "new"}))

            vb.PostCount = 4
            ' InsertorUpdate on an existing tag saves PostCount.
            C.GetTagList.InsertorUpdate(vb)
            Assert.Equal(4, C.Tags(vb.GUID).PostCount)
            Assert.True(C.GetTagList.Del(vb.ID))
            Assert.Null(C.Tags("vb"))
        End Using
    End Sub
End Class

Public Class UserAndSiteTests
    <Fact>
    Public Sub UsersAndTheSiteSettingsPersist()
        Using C = TestStore.Install()
            ' An empty name finds no user.
            Assert.Null(C.Users(""))
            ' The name is trimmed and matched regardless of case.
            Dim admin = C.Users(" ADMIN ")
            admin.NickName = "Boss"
            C.GetUserList.InsertorUpdate(admin)
            Assert.Equal("Boss", C.Users(admin.GUID).DisplayName)
            ' The install creates exactly one user.
            Assert.Single(C.Users)

            C.Site.SetConfig("SITE_THEME", "other")
            ' The setting is saved through the site list, and a reopened container reads it back
            ' through Config.
            C.GetSiteList.Update(C.Site.ID, C.Site)
            Using D = C.Reopen
                Assert.Equal(C.Site.GUID, D.Site.GUID)
                Assert.Equal("other", D.Config("SITE_THEME").Value)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TerminateRollsBackAnUnfinishedTransaction()
        Using C = TestStore.Install()
            C.BeginTransaction()
            C.Tags("kept", True)
            ' EndTransaction commits "kept".
            C.EndTransaction()
            C.BeginTransaction()
            C.Tags("lost", True)
            ' Terminate with a transaction still open rolls it back, so "lost" is never stored.
            C.Terminate()
            Using D = C.Reopen
                Assert.NotNull(D.Tags("kept"))
                Assert.Null(D.Tags("lost"))
            End Using
        End Using
    End Sub
End Class
