' Renders the paged admin list of pages, optionally filtered by the s search term. Paging and
' search settings go into a parameter dictionary for the page list's List call, which fills Items
' and PageBar. Each page becomes a row with escaped text, edit and delete URLs and an alternating
' odd flag.
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate
Imports System.Web
Namespace Admin
Public Class Page_List
    Inherits BasePage
   
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Call System_Initialize()
        Call CompressionPage()

        Call CheckLogin(True)
        ' The list menu entry is highlighted only for the plain listing, not for search results.
        If IsNothing(context.Request.QueryString.GetValues("s")) Then
            Call LoadMenu("content", "content_page_list")
        Else
            Call LoadMenu("content", "")
        End If

        Dim t As StringTemplate = Me.AdminSTG.GetTemplateDefinition("admin_page_list")

        Dim posts = New List(Of Dictionary(Of String, Object))


        Dim par = New Dictionary(Of String, Object)
        Dim pl = Me.Container.GetPageList

        Blog("title") = Blog("name") & " &raquo; 页面列表"
        Blog("footer") = Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString & " queries. " & _
                                                                Me.Container.StopWatch.RunTime & " millisecond. -->"
        Admin("title") = "页面列表"

        ' Page is the raw query value, which is Nothing when it is absent. PageSize comes from the
        ' SITE_MANAGE_COUNT setting.
        par.Add("Page", context.Request.QueryString("page"))
        par.Add("PageSize", Container.Config.Item("SITE_MANAGE_COUNT").Value)
        If Not String.IsNullOrEmpty(context.Request.QueryString("s")) Then _
                par.Add("Search", context.Request.QueryString("s"))
        If Not String.IsNullOrEmpty(context.Request.QueryString("s")) Then
            ' The search term is URL-encoded so pagebar links keep it. &amp; is used because the
            ' link is written into HTML.
            par.Add("UrlRegex", "{%HostDirectory%}admin/page_list.aspx?page={%Page%}&amp;s=" & _
                    HttpUtility.UrlEncode(context.Request.QueryString("s")))
        Else
            ' {%HostDirectory%} and {%Page%} are placeholders in the pagebar link pattern.
            par.Add("UrlRegex", "{%HostDirectory%}admin/page_list.aspx?page={%Page%}")
        End If

        ' When List returns False, no rows are built and posts is not set, but pagebar and an
        ' empty article list still are.
        If pl.List(par) Then
            Dim odd As Boolean = False
            For Each p In pl.Items
                Dim post = New Dictionary(Of String, Object)
                post.Add("id", p.ID)
                ' The odd flag flips after each row, so the rows alternate False, True, False.
                post.Add("odd", odd)
                post.Add("url", p.Url)
                post.Add("title", Functions.Current.XmlEncode(p.Name))
                post.Add("author", Functions.Current.XmlEncode(Me.Container.Users(p.UserGUID).Name))
                post.Add("editurl", Blog.Item("adminurl") & "page_edit.aspx?id=" & p.ID.ToString)
                post.Add("delurl", Blog.Item("adminurl") & "page_del.aspx?id=" & p.ID.ToString)
                post.Add("date", Functions.Current.XmlEncode(p.CreateTime.ToString("d")))
                post.Add("status", p.Status)

                posts.Add(post)
                odd = Not odd
            Next
            t.SetAttribute("posts", posts)
        End If
        t.SetAttribute("pagebar", pl.PageBar)
        ' The same row list is passed as both posts and article.
        t.SetAttribute("article", posts)
        t.SetAttribute("admin", Me.Admin)
        t.SetAttribute("blog", Me.Blog)
        t.SetAttribute("container", Me.Container)
        context.Response.Write(t.ToString)

        Call System_Terminate()
    End Sub
    
End Class
End Namespace
