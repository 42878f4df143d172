' Holds the HTTP handlers for article lists, single articles, the blogroll page and
' comment-to-post redirects. Each handler calls System_Initialize first, so that Blog("header")
' already holds the shared markup before handler-specific lines append to it. The three page
' handlers then fill a theme StringTemplate, set the title, and append a footer comment with query
' count and runtime. Next they push Blog and every Widgets and Modules entry into the template as
' attributes, write the result, and call System_Terminate. Comment2post renders nothing; it
' resolves a comment to its post URL and redirects.
Imports System.Web
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate

Namespace Content
Public Class Article_List
    Inherits BasePage

    ''' <summary>
    ''' 输出作品列表页模板
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()

        'HTTP进行 gzip/deflate 压缩处理
        CompressionPage()

        ' The list filters collected here are passed together to ArticleList.List, including the
        ' page, page size, URL rule, date or ID, and the placeholder values for building page
        ' links.
        Dim QueryConditions As New Dictionary(Of String, Object)
        '加载地址解析规则
        Dim PathRegexConfig = Container.ActionSplitConfig.Clone()

        Utility.Current.Trace.Write("进入blog list处理程序")

        Dim template As StringTemplate = ThemeSTG.GetInstanceOf("index")
        Dim current_post_list As ArticleList = Container.GetArticleList

        ' A parameter counts as present when GetValues is not Nothing, so an empty value such as
        ' "year=" still selects this branch.
        If Not IsNothing(context.Request.QueryString.GetValues("year")) Then
            '按日期归档列表显示

            QueryConditions.Add("Page", context.Request.QueryString("page"))
            QueryConditions.Add("PageSize", Container.Config("SITE_BLOG_LIST_COUNT").Value)

            Dim date_current As Date
            Dim title As String = String.Empty
            ' day is tested before month, so the most specific archive wins: day, then month, then
            ' the year alone.
            If Not IsNothing(context.Request.QueryString.GetValues("day")) Then '选定月
                QueryConditions.Add("UrlRegex", Container.ActionConfig("blog_yearmonthday").Value)
                ' For example, year=2009, month=3 and day=7 becomes "2009-3-7" and the title
                ' "2009/3/7". Input that cannot be parsed throws, because nothing here catches the
                ' error.
                date_current = Date.Parse(context.Request.QueryString("year") & "-" & context.Request.QueryString("month") & "-" & context.Request.QueryString("day"), System.Globalization.DateTimeFormatInfo.InvariantInfo)
                QueryConditions.Add("DateYMD", date_current)
                title = date_current.ToString("yyyy/M/d", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                '加载日历
                Modules("calendar").Content = MakeCalendar(CInt(context.Request.QueryString("year")), CInt(context.Request.QueryString("month")))

                ' These values fill the cloned placeholder set, which is passed on as
                ' "PathRegexConfig" so that page links repeat the same date.
                PathRegexConfig("{%Year%}").Value = date_current.ToString("yyyy")
                PathRegexConfig("{%Month%}").Value = date_current.ToString("MM")
                PathRegexConfig("{%Day%}").Value = date_current.ToString("dd")

            ElseIf Not IsNothing(context.Request.QueryString.GetValues("month")) Then '选定年
                QueryConditions.Add("UrlRegex", Container.ActionConfig("blog_yearmonth").Value)
                date_current = Date.Parse(context.Request.QueryString("year") & "-" & context.Request.QueryString("month"), System.Globalization.DateTimeFormatInfo.InvariantInfo)
                QueryConditions.Add("DateYM", date_current)
                title = date_current.ToString("yyyy/M", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                '加载日历
                Modules("calendar").Content = MakeCalendar(CInt(context.Request.QueryString("year")), CInt(context.Request.QueryString("month")))

                PathRegexConfig("{%Year%}").Value = date_current.ToString("yyyy")
                PathRegexConfig("{%Month%}").Value = date_current.ToString("MM")

            Else '未指定月
                QueryConditions.Add("UrlRegex", Container.ActionConfig("blog_year").Value)
                ' ParseExact with "yyyy" accepts only a four-digit year, and yields 1 January of
                ' that year.
                date_current = Date.ParseExact(context.Request.QueryString("year"), "yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                QueryConditions.Add("DateY", date_current)
                title = date_current.ToString("yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                '加载日历
                Modules("calendar").Content = MakeCalendar(CInt(context.Request.QueryString("year")), 1)

                PathRegexConfig("{%Year%}").Value = date_current.ToString("yyyy")
                ' In the year-only case date_current is 1 January, so the Month placeholder is
                ' always "01", matching the calendar built for month 1.
                PathRegexConfig("{%Month%}").Value = date_current.ToString("MM")
            End If

            QueryConditions.Add("Date", date_current)
            QueryConditions.Add("PathRegexConfig", PathRegexConfig)

            ' The first page is either the configured default page token or "1". Any other page
            ' value is HTML-encoded before it goes into the title, because it comes straight from
            ' the query string.
            Select Case context.Request.QueryString("page")
                Case Container.ActionSplitConfig("{%Default%}").Value, "1"
                    '第一页
                    Blog("title") = Blog.Item("name") & " &raquo; " & title
                Case Else
                    '其它页
                    Blog("title") = Blog.Item("name") & " &raquo; " & title & " &raquo; 第" & HttpUtility.HtmlEncode(context.Request.QueryString("page")) & "页"
            End Select
            ' Date archive pages get the noindex robots meta on every page, including the first.
            Blog.Item("header") &= "<meta name=""robots"" content=""noindex, follow"">" & vbNewLine

        ElseIf Not IsNothing(context.Request.QueryString.GetValues("catalogid")) Then
            '按分类归档列表显示

            QueryConditions.Add("Page", context.Request.QueryString("page"))
            QueryConditions.Add("PageSize", Container.Config("SITE_BLOG_LIST_COUNT").Value)
            QueryConditions.Add("UrlRegex", Container.ActionConfig("blog_catalog_list").Value)
            ' catalogid is converted with CInt and used as a key into Catalogs, so a non-numeric
            ' value throws before any query runs.
            QueryConditions.Add("CatalogGUID", Container.Catalogs(CInt(context.Request.QueryString("catalogid"))).GUID)

            '地址解析
            PathRegexConfig("{%CategoryID%}").Value = CInt(context.Request.QueryString("catalogid")).ToString
            QueryConditions.Add("PathRegexConfig", PathRegexConfig)

            Select Case context.Request.QueryString("page")
                Case Container.ActionSplitConfig("{%Default%}").Value, "1"
                    '第一页
                    Blog("title") = Blog.Item("name") & " &raquo; " & Container.Catalogs(CInt(context.Request.QueryString("catalogid"))).Name
                Case Else
                    '其它页
                    Blog("title") = Blog.Item("name") & " &raquo; " & Container.Catalogs(CInt(context.Request.QueryString("catalogid"))).Name & " &raquo; 第" & HttpUtility.HtmlEncode(context.Request.QueryString("page")) & "页"
                    ' In the catalog branch, only pages after the first get the noindex meta.
                    Blog.Item("header") &= "<meta name=""robots"" content=""noindex, follow"">" & vbNewLine
            End Select

        ElseIf Not IsNothing(context.Request.QueryString.GetValues("tagid")) Then
            '按标签归档列表显示

            QueryConditions.Add("Page", context.Request.QueryString("page"))
            QueryConditions.Add("PageSize", Container.Config("SITE_BLOG_LIST_COUNT").Value)
            QueryConditions.Add("UrlRegex", Container.ActionConfig("blog_tags_list").Value)
            ' Works like the catalog branch, but with Tags and tagid.
            QueryConditions.Add("TagGUID", Container.Tags(CInt(context.Request.QueryString("tagid"))).GUID)

            '地址解析
            PathRegexConfig("{%TagID%}").Value = CInt(context.Request.QueryString("tagid")).ToString
            QueryConditions.Add("PathRegexConfig", PathRegexConfig)

            Select Case context.Request.QueryString("page")
                Case Container.ActionSplitConfig("{%Default%}").Value, "1"
                    '第一页
                    Blog("title") = Blog.Item("name") & " &raquo; " & Container.Tags(CInt(context.Request.QueryString("tagid"))).Name
                Case Else
                    '其它页
                    Blog("title") = Blog.Item("name") & " &raquo; " & Container.Tags(CInt(context.Request.QueryString("tagid"))).Name & " &raquo; 第" & HttpUtility.HtmlEncode(context.Request.QueryString("page")) & "页"
            End Select
            ' Unlike the catalog branch, this noindex meta is added on every tag page, including
            ' the first.
            Blog.Item("header") &= "<meta name=""robots"" content=""noindex, follow"">" & vbNewLine

        Else
            '通常列表
            QueryConditions.Add("Page", context.Request.QueryString("page"))
            QueryConditions.Add("PageSize", Container.Config("SITE_BLOG_LIST_COUNT").Value)
            QueryConditions.Add("UrlRegex", Container.ActionConfig("blog_list").Value)

            Select Case context.Request.QueryString("page")
                ' The site root itself comes without a page, and is the first page too.
                Case Container.ActionSplitConfig("{%Default%}").Value, "1", Nothing
                    '第一页
                    Blog("title") = Blog.Item("name")
                    ' Only the first page of the main list advertises the RSD, Live Writer
                    ' manifest and RSS feed discovery links, built from Site.Host and Blog("rss").
                    Blog.Item("header") &= "<link rel=""EditURI"" type=""application/rsd+xml"" href=""" & Container.Site.Host & "xmlrpc/rsd.aspx"" />" & vbNewLine
                    Blog.Item("header") &= "<link rel=""wlwmanifest"" type=""application/wlwmanifest+xml"" href=""" & Container.Site.Host & "xmlrpc/wlwmanifest.aspx"" />" & vbNewLine
                    Blog.Item("header") &= "<link rel=""alternate"" type=""application/rss+xml"" href=""" & Blog("rss") & """ title=""" & Blog.Item("name") & """ />" & vbNewLine

                Case Else
                    '其它页
                    Blog("title") = Blog.Item("name") & " &raquo; 第" & HttpUtility.HtmlEncode(context.Request.QueryString("page")) & "页"
                    Blog.Item("header") &= "<meta name=""robots"" content=""noindex, follow"">" & vbNewLine
            End Select

        End If

        '发布状态
        QueryConditions.Add("Status", PostStatus.[Public])

        '加载文章列表 Article
        QueryConditions.Add("IsTop", False)
        ' The main query asks only for non-pinned public articles, so pinned ones are never
        ' repeated when they are prepended below. If List returns False, no "post" attribute is
        ' set, but the page bar is still output.
        If current_post_list.List(QueryConditions) Then
            For Each item As Article In current_post_list.Items
                ' Called with an empty string, since list pages carry no password form field.
                item.CheckPassword(String.Empty)
            Next
            '查询置顶的记录放到最前面
            Dim top_post_list As ArticleList = Container.GetArticleList
            ' Pinned public articles are queried separately and put in front on every page of the
            ' list, whatever the page number.
            If top_post_list.List(New String() {"IsTop", "Status"}, New Object() {True, PostStatus.[Public]}) Then
                ' Reversing first and then inserting each item at index 0 keeps their order. For
                ' example, [A,B,C] becomes [C,B,A], and inserting C, then B, then A gives
                ' [A,B,C,…].
                top_post_list.Items.Reverse()
                For Each item As Article In top_post_list.Items
                    current_post_list.Items.Insert(0, item)
                Next
            End If

            '加载到模板
            template.SetAttribute("post", current_post_list.Items)
        End If

        '加载页码条到模板
        template.SetAttribute("pagebar", current_post_list.PageBar)
        ' The footer comment is appended before Blog is set on the template, so it appears in the
        ' output.
        Blog.Item("footer") &= "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"

        '输出模板
        template.SetAttribute("blog", Blog)

        '输出所有Widgets组件到模板
        For Each key As String In Widgets.Keys
            ' Each widget and module is exposed under its own key, so theme templates refer to
            ' them by those names.
            template.SetAttribute(key, Widgets(key))
        Next

        '输出所有模板
        For Each key As String In Modules.Keys
            template.SetAttribute(key, Modules(key))
        Next
        context.Response.Write(template.ToString)

        System_Terminate()
    End Sub

End Class

''' <summary>
''' Renders one public article found by id or guid, with its comments page, neighbour links and
''' related links, or answers 404.
''' </summary>
Public Class Article_Single
    Inherits BasePage

    ''' <summary>
    ''' 输出文章单页模板
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()

        'HTTP进行 gzip/deflate 压缩处理
        CompressionPage()

        '验证登录
        CheckLogin(False)


        Utility.Current.Trace.Write("进入blog single处理程序")

        Dim template As StringTemplate = ThemeSTG.GetInstanceOf("single")
        Dim current_post_list As ArticleList = Container.GetArticleList
        Dim Post As Article = Nothing
        Dim QueryConditions As New Dictionary(Of String, Object)
        QueryConditions.Add("Status", PostStatus.[Public])

        If context.Request.QueryString("id") IsNot Nothing Then
            ' Only the part before the first '#' is used; a non-numeric id makes CInt throw. When
            ' neither id nor guid is given, Status is the only condition.
            QueryConditions.Add("ID", CInt(context.Request.QueryString("id").Split("#"c)(0)))
        ElseIf context.Request.QueryString("guid") IsNot Nothing Then
            QueryConditions.Add("GUID", New Guid(context.Request.QueryString("guid").Split("#"c)(0)))
        End If

        If current_post_list.List(QueryConditions) Then
            ' The first matching item is used as the article.
            Post = current_post_list.Items(0)
            ' The password posted in the form is checked here, so protected articles unlock from a
            ' form POST to the same URL.
            Post.CheckPassword(context.Request.Form("password"))
            ' When commentspage is absent, CInt of Nothing gives 0.
            Post.GetComments(CInt(context.Request.QueryString("commentspage")))

            '读取相关文章
            GetRelatelink(Post)

            Post.Content = Post.Content

            ' The site-wide close flag can only close comments; when it is False, the article's
            ' own IsClose value is kept.
            If CBool(Container.Config("SITE_COMMENT_CLOSE").Value) Then
                Post.IsClose = CBool(Container.Config("SITE_COMMENT_CLOSE").Value)
            End If

            '输出文章
            template.SetAttribute("post", Post)
            '输出留言分页
            template.SetAttribute("commentspagebar", Post.CommentsPageBar)

            Blog("title") = Post.Name & " &laquo; " & Blog("name")
        Else
            ' Response.End stops the request at this point, so no template is written and
            ' System_Terminate is not reached from this branch.
            context.Response.StatusCode = 404
            context.Response.End()
        End If

        '完成调用
        Blog.Item("footer") &= "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"

        '输出模板
        template.SetAttribute("blog", Blog)

        '输出所有Widgets组件到模板
        For Each key As String In Widgets.Keys
            template.SetAttribute(key, Widgets(key))
        Next

        '输出所有模板
        For Each key As String In Modules.Keys
            template.SetAttribute(key, Modules(key))
        Next
        context.Response.Write(template.ToString)

        System_Terminate()
    End Sub

End Class

''' <summary>
''' Builds an unsaved article whose content is a list of the blogroll module's links, and renders it
''' with the "page" template.
''' </summary>
Public Class Blogroll
    Inherits BasePage

    ''' <summary>
    ''' 输出页面模板
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()

        'HTTP进行 gzip/deflate 压缩处理
        CompressionPage()

        Dim template As StringTemplate = ThemeSTG.GetInstanceOf("page")
        Dim Page As Article
        Dim QueryConditions As New Dictionary(Of String, Object)
        Dim current_page_list As ArticleList = Container.GetArticleList
        Dim content As String = String.Empty

        Dim modBlogRoll As [Module] = Container.Modules("blogroll")
        modBlogRoll.GetLinks(True)
        For Each item As Link In modBlogRoll.Links
            ' Only links whose ModuleGUID equals the blogroll module's GUID are listed.
            If item.ModuleGUID = modBlogRoll.GUID Then
                ' Href, Target, Name and Note are joined into the markup exactly as stored.
                content &= "<li><a href=""" & item.Href & """ target=""" & item.Target & """>" & item.Name & "</a>" & item.Note & "</li>"
            End If
        Next

        Page = Container.NewArticle
        Page.Name = "Blog Rolls"
        Page.Content = "<ul>" & content & "</ul>"
        ' The page is marked closed so the template treats it as not taking comments.
        Page.IsClose = True

        '输出模板
        template.SetAttribute("post", Page)
        '完成调用
        Blog("title") = Blog.Item("name") & " &raquo; Blog Rolls"
        Blog.Item("footer") &= "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"

        '输出模板
        template.SetAttribute("blog", Blog)

        '输出所有Widgets组件到模板
        For Each key As String In Widgets.Keys
            template.SetAttribute(key, Widgets(key))
        Next

        '输出所有模板
        For Each key As String In Modules.Keys
            template.SetAttribute(key, Modules(key))
        Next
        context.Response.Write(template.ToString)

        System_Terminate()
    End Sub

End Class

''' <summary>
''' Looks up a comment by GUID, finds the post it belongs to, and redirects to that post's URL with
''' the comment anchor. Known crawlers get an empty response instead.
''' </summary>
Public Class Comment2post
    Inherits BasePage

    ''' <summary>
    ''' 处理方法
    ''' 输出评论所在文章的地址
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()

        Dim Post As Post = Nothing
        Dim Comment As Comment = Nothing
        Dim pid As Integer
        Dim guid As Guid
        Dim pguid As Guid
        Dim url As String = String.Empty

        ' A missing or malformed guid makes the Guid constructor throw.
        guid = New Guid(context.Request.QueryString("guid"))
        '读取评论基本信息
        Comment = Container.GetCommentList.Load(guid)
        pid = Comment.ID
        pguid = Comment.PostGUID
        '通过文章GUID读取文章基本信息
        Dim postInfo As Post = Container.GetPostList.Load(pguid)

        Post = Nothing
        Select Case postInfo.Type
            Case PostType.Article
                Post = Container.GetArticleList.Load(postInfo)
            Case PostType.Gallery
                Post = Container.GetGalleryList.Load(postInfo)
            Case PostType.Page
                Post = Container.GetPageList.Load(postInfo)
        End Select

        ' For example, a post URL plus comment ID 42 gives "…#comment-42".
        url = Post.Url & "#comment-" & Comment.ID.ToString

        ' System_Terminate runs before the response ends, because both Response.End and Redirect
        ' with True stop the request.
        System_Terminate()

        ' If() turns a missing User-Agent into an empty string, so ToLower below never sees
        ' Nothing.
        Dim userAgent As String = If(context.Request.ServerVariables("HTTP_USER_AGENT"), String.Empty)

        Dim robotList As List(Of String) = New List(Of String)
        robotList.Add("Yahoo! Slurp")
        robotList.Add("Googlebot")
        robotList.Add("Baiduspider")
        robotList.Add("msnbot")
        robotList.Add("iaskspider")
        robotList.Add("yodaobot")

        For Each robot As String In robotList
            ' The match is a case-insensitive substring test; a matching crawler gets a cleared,
            ' empty response instead of the redirect.
            If userAgent.ToLower.Contains(robot.ToLower) Then
                context.Response.Clear()
                context.Response.End()
            End If
        Next
        ' Passing True ends the response right after the redirect header is set.
        context.Response.Redirect(url, True)
    End Sub

End Class
End Namespace
