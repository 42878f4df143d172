' Renders the paged admin catalog list through the admin_catalog_list template. The query
' parameters page and s give the page number and an optional search, and the page size comes from
' the SITE_MANAGE_COUNT setting. Each catalog returned by the list query becomes a dictionary row
' with encoded text, action links and a flag for the site's default catalog. The page bar and the
' admin, blog and container objects are bound afterwards.
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
Public Class Catalog_List
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        System_Initialize()

        CompressionPage()

        CheckLogin(True)

        ' The menu checks only whether s is present, while the search below needs it non-empty, so
        ' a bare s= clears the menu highlight without filtering anything.
        If IsNothing(context.Request.QueryString.GetValues("s")) Then
            LoadMenu("content", "content_catalog_list")
        Else
            LoadMenu("content", "")
        End If

        Dim template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_catalog_list")
        Dim odd As Boolean
        Dim CatalogData As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Dim CatalogOptions As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim cl As CatalogList = Container.GetCatalogList

        Blog("title") = Blog("name") & " &raquo; 分类列表"
        ' The query count and elapsed run time are appended to the footer as an HTML comment.
        Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
        Admin("title") = "分类列表"

        CatalogOptions.Add("Page", context.Request.QueryString("page"))
        CatalogOptions.Add("PageSize", Container.Config("SITE_MANAGE_COUNT").Value)

        If Not String.IsNullOrEmpty(context.Request.QueryString("s")) Then
            CatalogOptions.Add("Search", context.Request.QueryString("s"))
            ' The search term is URL-encoded and joined with "&amp;" because the paging URL ends
            ' up in HTML. {%HostDirectory%} and {%Page%} stay as placeholders in the pattern.
            CatalogOptions.Add("UrlRegex", "{%HostDirectory%}admin/catalog_list.aspx?page={%Page%}&amp;s=" & System.Web.HttpUtility.UrlEncode(context.Request.QueryString("s")))
        Else
            CatalogOptions.Add("UrlRegex", "{%HostDirectory%}admin/catalog_list.aspx?page={%Page%}")
        End If

        ' Rows are bound only when List returns True; the page bar is bound in any case.
        If cl.List(CatalogOptions) Then

            ' odd alternates for odd and even row styling. The first row gets odd = False.
            odd = False

            For Each cat As Catalog In cl.Items
                Dim dt As New Dictionary(Of String, Object)
                dt.Add("id", cat.ID)
                dt.Add("odd", odd)
                dt.Add("url", cat.Url)
                dt.Add("count", cat.PostCount)
                ' Name and author are XML-encoded because the template writes them into HTML.
                dt.Add("title", Functions.Current.XmlEncode(cat.Name))
                dt.Add("author", Functions.Current.XmlEncode(Container.Users(cat.UserGUID).Name))
                dt.Add("setdefaulturl", Blog("adminurl") & "catalog_setdefault.aspx?id=" & cat.ID.ToString)
                dt.Add("delurl", Blog("adminurl") & "catalog_del.aspx?id=" & cat.ID.ToString)
                ' Format "d" is the current culture's short date pattern.
                dt.Add("date", Functions.Current.XmlEncode(cat.CreateTime.ToString("d")))
                ' isdefault is True for the row whose GUID equals the one parsed from
                ' SITE_DEFAULT_CATALOG.
                If cat.GUID = (New Guid(Container.Config("SITE_DEFAULT_CATALOG").Value)) Then
                    dt.Add("isdefault", True)
                Else
                    dt.Add("isdefault", False)
                End If
                CatalogData.Add(dt)
                odd = Not odd
            Next

            template.SetAttribute("posts", CatalogData)

        End If

        template.SetAttribute("pagebar", cl.PageBar)
        template.SetAttribute("admin", Admin)
        template.SetAttribute("blog", Blog)
        template.SetAttribute("container", Container)
        context.Response.Write(template.ToString)
        System_Terminate()

    End Sub

End Class
End Namespace
