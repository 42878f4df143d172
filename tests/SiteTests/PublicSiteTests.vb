Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>The public site and its feeds, on content made through the admin.</summary>
<Collection("Site")>
Public Class PublicSiteTests
    Inherits SiteVisit

    Public Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    ''' <summary>The page without its sidebar, whose modules list the latest posts of every kind.</summary>
    Private Shared Function Main(ByVal body As String) As String
        ' Splitting on the sidebar's opening tag keeps everything before it, or the whole body if
        ' there is no sidebar, so names listed in the sidebar modules cannot upset checks on the
        ' main column.
        Return body.Split(New String() {"<div id=""sidebar"">"}, StringSplitOptions.None)(0)
    End Function

    <Fact>
    Public Sub HomeListsThePinnedPostFirstAndPages()
        ' The pinned post comes first, and the eleven posts after it are newest first, so Daily
        ' Cup 1 has at least ten posts above it and falls past the first page at ten posts a page.
        Site.Publish(Admin, "Pinned Notice", "catalog=Tea&tags=&istop=1")
        For i = 1 To 11
            Site.Publish(Admin, "Daily Cup " & i, "catalog=Tea&tags=")
        Next

        Dim home = Visitor.Get("")
        Assert.Contains("<title>" & Site.SiteName & "</title>", home.Body)
        Assert.DoesNotContain("noindex", home.Body)
        Dim titles = Regex.Matches(home.Body, "<h2><a [^>]+>([^<]+)</a></h2>")
        Assert.Equal("Pinned Notice", titles(0).Groups(1).Value)
        Assert.Equal("Daily Cup 11", titles(1).Groups(1).Value)
        Assert.DoesNotContain(">Daily Cup 1</a>", Main(home.Body))

        ' The pager link labelled 2 opens the second page, whose title gains a page suffix and
        ' which repeats the pinned post.
        Dim second = Visitor.Get(Link(home.Body, "2"))
        Assert.Contains(Site.SiteName & " &raquo; 第2页</title>", second.Body)
        Assert.Contains(">Pinned Notice</a>", second.Body)
        Assert.Contains(">Daily Cup 1</a>", second.Body)
    End Sub

    <Fact>
    Public Sub DateArchivesListTheirPostsWithTheCalendar()
        Site.Publish(Admin, "Archived Leaf", "catalog=Tea&tags=")
        ' The month name is formatted in the invariant culture so the expected calendar caption
        ' does not depend on the test machine's language.
        Dim today = Date.Now, month = today.ToString("yyyy MMMM", CultureInfo.InvariantCulture)
        ' The year, month and day archives must each list today's post and carry the noindex,
        ' follow robots tag.
        For Each query In {"year=" & today.Year, "year=" & today.Year & "&month=" & today.Month, "year=" & today.Year & "&month=" & today.Month & "&day=" & today.Day}
            Dim archive = Visitor.Get("cmd/article_list.ashx?" & query & "&page=default")
            Assert.Contains(">Archived Leaf</a>", archive.Body)
            Assert.Contains("<meta name=""robots"" content=""noindex, follow"">", archive.Body)
        Next
        Dim days = Visitor.Get("cmd/article_list.ashx?year=" & today.Year & "&month=" & today.Month & "&page=default")
        Assert.Matches("id=""wp-calendar""[^>]*><caption>.*&nbsp;" & month & "&nbsp;", days.Body)

        ' An archive of a year with no posts still answers 200, and its main column must not show
        ' the new post.
        Dim older = Visitor.Get("cmd/article_list.ashx?year=2001&month=1&page=default")
        Assert.Equal(200, older.Status)
        Assert.DoesNotContain("Archived Leaf", Main(older.Body))
    End Sub

    <Fact>
    Public Sub CatalogAndTagListTheirOwnPosts()
        ' Tags are comma-separated, so the first post gets two tags; the second post has another
        ' catalog and tag, and each list must leave it out.
        Site.Publish(Admin, "Oolong Field", "catalog=Oolong Shelf&tags=smoky,dark")
        Site.Publish(Admin, "Green Field", "catalog=Green Shelf&tags=floral")
        Dim home = Visitor.Get("").Body
        ' The catalog list and the tag list are both reached by their links on the home page and
        ' titled with their own names.
        For Each name In {"Oolong Shelf", "smoky"}
            Dim list = Visitor.Get(Link(home, name))
            Assert.Contains(Site.SiteName & " &raquo; " & name & "</title>", list.Body)
            Assert.Contains(">Oolong Field</a>", list.Body)
            Assert.DoesNotContain("Green Field", Main(list.Body))
        Next
    End Sub

    <Fact>
    Public Sub ArticleShowsItsNeighboursRelatedPostsAndComments()
        ' The three posts share one tag and are published in this order, so Kettle Two has One
        ' before it and Three after it.
        For Each title In {"Kettle One", "Kettle Two", "Kettle Three"}
            Site.Publish(Admin, title, "catalog=Tea&tags=kettle")
        Next
        Dim url = Link(Visitor.Get("").Body, "Kettle Two")
        Dim article = Visitor.Get(url)
        Assert.Contains("<h2>Kettle Two</h2>", article.Body)
        ' The published body is the title prefixed with Notes on, as this check and the password
        ' test both rely on.
        Assert.Contains("<div class=""content"">Notes on Kettle Two</div>", article.Body)
        Assert.Matches("<p class=""links""><a [^>]+>&laquo; Kettle One</a> <a [^>]+>Kettle Three &raquo;</a></p>", article.Body)
        ' The related list shows the newest post first; without Singleline the dot stays on one
        ' line, so the whole list must be printed on one line.
        Assert.Matches("<ul class=""relate"">.*>Kettle Three</a>.*>Kettle One</a>", article.Body)

        Site.Comment(Visitor, url, "Reader", "好茶,谢谢")
        ' The first comment on a post is numbered #1 and gets an anchor id of the form comment-
        ' followed by digits.
        Assert.Matches("<div class=""comment[^""]*"" id=""comment-\d+""><p class=""info"">#1 [^<]*Reader[^<]*</p><div>好茶,谢谢</div>", Visitor.Get(url).Body)
    End Sub

    <Fact>
    Public Sub ProtectedArticleOpensOnlyWithItsPassword()
        Site.Publish(Admin, "Locked Blend", "catalog=Tea&tags=&postpassword=steep42")
        ' The link to the protected post is taken from the search results page.
        Dim url = Link(Visitor.Get("search.aspx?q=Locked").Body, "Locked Blend")

        Dim locked = Visitor.Get(url)
        Assert.Contains("请输入密码访问该篇文章", locked.Body)
        Assert.DoesNotContain("Notes on Locked Blend", locked.Body)
        ' A wrong password posted to the article still hides the content; only the right one shows
        ' it.
        Assert.DoesNotContain("Notes on Locked Blend", Visitor.Post(url, "password=wrong").Body)
        Assert.Contains("<div class=""content"">Notes on Locked Blend</div>", Visitor.Post(url, "password=steep42").Body)
    End Sub

    <Fact>
    Public Sub PageShowsByIdAndBySlugWhenRewriting()
        ' A page is saved with the slug tearoom; its View link in the admin list opens it by id,
        ' while the slug address gives a 404 until rewriting is on.
        Admin.Post("admin/page_save.aspx", "id=0&title=Tea Room&content=Our tea room&status=1&slugname=tearoom&template=page&date=&time=")
        Dim page = Visitor.Get(Link(Admin.Get("admin/page_list.aspx?s=Tea Room").Body, "View"))
        Assert.Contains("<title>Tea Room &laquo; " & Site.SiteName & "</title>", page.Body)
        Assert.Contains("<div class=""content"">Our tea room</div>", page.Body)
        Assert.Equal(404, Visitor.Get("tearoom.aspx").Status)

        ' Finally turns rewriting back off even if the check fails, since other tests expect the
        ' plain addresses.
        Site.Settings(Admin, "site_setting.aspx", "site_rewrite_enable=1")
        Try
            Assert.Contains("<div class=""content"">Our tea room</div>", Visitor.Get("tearoom.aspx").Body)
        Finally
            Site.Settings(Admin, "site_setting.aspx", "site_rewrite_enable=0")
        End Try
    End Sub

    <Fact>
    Public Sub BlogrollShowsTheLinks()
        ' The link form preselects a module in its list; that option's value is posted as the
        ' module the new link belongs to.
        Dim blogroll = Regex.Match(Admin.Get("admin/link_edit.aspx").Body, "<option value='([^']+)' selected").Groups(1).Value
        Admin.Post("admin/link_save.aspx", "linkid=0&linkname=Leaf Friends&linkhref=http://friends.example/&linkintro=&linkimage=&linkorder=1&linktarget=_blank&linkishidden=1&linkmoduleguid=" & blogroll)

        Dim page = Visitor.Get("cmd/blogroll.ashx")
        Assert.Contains("<title>" & Site.SiteName & " &raquo; Blog Rolls</title>", page.Body)
        Assert.Contains("<li><a href=""http://friends.example/"" target=""_blank"">Leaf Friends</a></li>", page.Body)
        ' The same link also shows in the blogroll module on the home page.
        Assert.Matches("id=""mod-blogroll"">.*>Leaf Friends</a>", Visitor.Get("").Body)
    End Sub

    <Fact>
    Public Sub SearchFindsPostsAndTakesAnEmptyQuery()
        Site.Publish(Admin, "Jasmine Pearl", "catalog=Tea&tags=")
        ' The search form redirects to the search page with the query, and the results carry
        ' noindex, nofollow, unlike the noindex, follow of the archives.
        Dim sent = Visitor.Post("cmd/sendsearch.aspx", "q=Jasmine")
        Assert.Equal(Site.Url & "search.aspx?q=Jasmine", sent.Location)
        Dim results = Visitor.Get("search.aspx?q=Jasmine")
        Assert.Contains("<meta name=""robots"" content=""noindex, nofollow"">", results.Body)
        Assert.Contains(">Jasmine Pearl</a>", results.Body)

        ' An empty query still redirects and answers 200, and its main column lists no posts.
        Assert.Equal(Site.Url & "search.aspx?q=", Visitor.Post("cmd/sendsearch.aspx", "q=").Location)
        Dim empty = Visitor.Get("search.aspx?q=")
        Assert.Equal(200, empty.Status)
        Assert.DoesNotContain("Jasmine Pearl", Main(empty.Body))
    End Sub

    <Fact>
    Public Sub CommentLinkLeadsToItsPost()
        Site.Publish(Admin, "Silver Needle", "catalog=Tea&tags=")
        Dim url = Link(Visitor.Get("").Body, "Silver Needle")
        Site.Comment(Visitor, url, "Jumper", "跳转测试")

        ' The commenter's name is linked on the home page; following it answers 302 to the post's
        ' URL with the comment's anchor, matched whole from start to end.
        Dim jump = Visitor.Get(Link(Visitor.Get("").Body, "Jumper"))
        Assert.Equal(302, jump.Status)
        Assert.Matches("^" & Regex.Escape(Site.Url & url) & "#comment-\d+$", jump.Location)
    End Sub

    <Fact>
    Public Sub FeedsAndSitemapAreXmlWithTheirItems()
        Site.Publish(Admin, "Feed Brew", "catalog=Tea&tags=")
        Dim url = Link(Visitor.Get("").Body, "Feed Brew")
        Site.Comment(Visitor, url, "Feeder", "订阅测试")

        ' LoadXml throws on malformed text, so parsing each of the three responses already checks
        ' that they are well-formed XML.
        Dim feed As New XmlDocument, comments As New XmlDocument, sitemap As New XmlDocument
        feed.LoadXml(Visitor.Get("feed/default.aspx").Body)
        comments.LoadXml(Visitor.Get("feed/comments.aspx").Body)
        sitemap.LoadXml(Visitor.Get("feed/sitemap.aspx").Body)
        Assert.Equal(Site.SiteName, feed.SelectSingleNode("/rss/channel/title").InnerText)
        Assert.Equal(Site.Url & url, feed.SelectSingleNode("//item[title='Feed Brew']/link").InnerText)
        Assert.Equal("订阅测试", comments.SelectSingleNode("//item[title='Comment by Feeder']/description").InnerText)
        Dim names As New XmlNamespaceManager(sitemap.NameTable)
        ' The sitemap elements are in the sitemap namespace, and an XPath name without a prefix
        ' matches only unnamespaced elements, hence the s prefix.
        names.AddNamespace("s", "http://www.sitemaps.org/schemas/sitemap/0.9")
        Assert.NotNull(sitemap.SelectSingleNode("//s:url[s:loc='" & Site.Url & url & "']", names))

        ' Feed dates are RFC 822 dates and sitemap dates W3C datetimes, whatever the server's culture.
        For Each node As XmlNode In feed.SelectNodes("//pubDate").Cast(Of XmlNode).Concat(comments.SelectNodes("//pubDate").Cast(Of XmlNode))
            ' The r pattern reads the GMT time without converting it, so each date is compared
            ' with UtcNow over the last hour.
            Assert.InRange(Date.ParseExact(node.InnerText, "r", CultureInfo.InvariantCulture), Date.UtcNow.AddHours(-1), Date.UtcNow)
        Next
        Dim lastmod = sitemap.SelectSingleNode("//s:url[s:loc='" & Site.Url & url & "']/s:lastmod", names).InnerText
        ' Parsing with the zzz offset converts the time to local time, so it is compared with
        ' Date.Now.
        Assert.InRange(Date.ParseExact(lastmod, "yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture), Date.Now.AddHours(-1), Date.Now)
    End Sub

    <Fact>
    Public Sub EveryPrintedUrlReachesItsPageWithRewritingOffAndOn()
        Site.Publish(Admin, "Linked Everywhere", "catalog=Linked Shelf&tags=linked")
        ' The same checks run with rewriting off, then on; Finally resets it to off on each pass,
        ' so a failure does not leave rewriting on.
        For Each rewriting In {False, True}
            Site.Settings(Admin, "site_setting.aspx", "site_rewrite_enable=" & If(rewriting, "1", "0"))
            Try
                Dim home = Visitor.Get("")
                Dim pages As New List(Of String) From {home.Body, Visitor.Get(Link(home.Body, "Linked Everywhere")).Body}
                Assert.Contains(Site.Url & If(rewriting, "post/", "cmd/article_single.ashx?id="), home.Body)
                ' The rewrite configuration holds the post rule only while rewriting is enabled.
                Assert.Equal(rewriting, IO.File.ReadAllText(IO.Path.Combine(Site.Root, "App_Data/rewrite.config")).Contains("post/([0-9]+)"))
                For Each body In pages
                    ' Only links on this site are followed; the capture stops at a quote or #, so
                    ' fragments are dropped, and &amp; is unescaped before the request.
                    For Each found As Match In Regex.Matches(body, "href=""" & Regex.Escape(Site.Url) & "([^""#]*)")
                        Dim path = found.Groups(1).Value.Replace("&amp;", "&")
                        If path.StartsWith("xmlrpc/") Then Continue For
                        Dim answer = Visitor.Get(path)
                        ' A redirect counts as reaching the page; the message names the status and
                        ' the path that failed.
                        Assert.True(answer.Status = 200 OrElse answer.Status = 302, answer.Status & " for " & path)
                    Next
                Next
            Finally
                Site.Settings(Admin, "site_setting.aspx", "site_rewrite_enable=0")
            End Try
        Next
    End Sub
End Class
