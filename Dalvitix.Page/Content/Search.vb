' Shows blog search results. The trimmed q parameter is matched against articles, and each hit
' becomes a dated link line. The lines fill the "search_list" template, which becomes the body of
' a closed article rendered through the theme's "page" template. The page header marks it noindex,
' nofollow for robots.
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Content
    Public Class Search
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            CompressionPage()

            Dim stg As StringTemplate = ThemeSTG.GetInstanceOf("page")

            Dim queryConditions As New Dictionary(Of String, Object)
            ' The search term is written into the {%PostName%} entry of the object Clone returns,
            ' not into Container.ActionSplitConfig directly, and that object goes to the query as
            ' PathRegexConfig.
            Dim patternconfig As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
            Dim list As ArticleList = Container.GetArticleList
            Dim search As String = Trim(context.Request.QueryString("q"))
            queryConditions.Add("Page", context.Request.QueryString("page"))
            queryConditions.Add("PageSize", Container.Config("SITE_BLOG_SEARCH_COUNT").Value)
            queryConditions.Add("UrlRegex", Container.ActionConfig("blog_search").Value)
            queryConditions.Add("Search", search)
            queryConditions.Add("PathRegexConfig", patternconfig)
            Blog("title") = Blog("name") & " &raquo; Search Results: " & Functions.Current.XmlEncode(search)

            Blog("header") &= "<meta name=""robots"" content=""noindex, nofollow"">" & vbCrLf

            Dim searchstr As String = String.Empty
            ' An empty or whitespace-only query skips the article query entirely and leaves
            ' searchstr empty, but the page bar is still taken from the list below.
            If Not String.IsNullOrEmpty(search) Then
                patternconfig("{%PostName%}").Value = context.Server.UrlEncode(search)

                If list.List(queryConditions) Then
                    For Each entry As Article In list.Items
                        ' Produces one paragraph per hit, holding the creation date in the "d"
                        ' short date pattern followed by a link to the article named by its Name.
                        searchstr &= "<p>[" & entry.CreateTime.ToString("d") & "]<a href=""" & entry.Url & """>" & entry.Name & "</a></p>"
                    Next
                End If
            End If

            Dim resultsTemplate As StringTemplate = ThemeSTG.GetTemplateDefinition("search_list")
            resultsTemplate.SetAttribute("search", searchstr)
            resultsTemplate.SetAttribute("pagebar", list.PageBar)
            resultsTemplate.SetAttribute("blog", Blog)

            Dim article As Article = Container.NewArticle()
            ' Concatenating with String.Empty turns a missing q into an empty string before
            ' encoding. Unlike the title above, this value is not trimmed.
            article.Name = "Search Results: " & Functions.Current.XmlEncode(String.Empty & context.Request.QueryString("q"))
            article.Content = resultsTemplate.ToString
            article.IsClose = True

            stg.SetAttribute("post", article)

            Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
            stg.SetAttribute("blog", Blog)

            For Each entry As String In Widgets.Keys
                stg.SetAttribute(entry, Widgets(entry))
            Next

            For Each entry As String In Modules.Keys
                stg.SetAttribute(entry, Modules(entry))
            Next

            context.Response.Write(stg.ToString)

            System_Terminate()

        End Sub

    End Class
End Namespace
