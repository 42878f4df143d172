Imports System.Collections.Generic
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Article_List
        Inherits BasePage

#Region "Method - Public"
        ''' <summary>
        ''' The list is filtered and paged from a single dictionary; each filter read below adds a
        ''' key to it and extends UrlRegex so that page links carry the same filter.
        ''' </summary>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            CompressionPage()

            CheckLogin(True)

            ' The list menu entry is highlighted only when there is no "s" (search) query key.
            If IsNothing(context.Request.QueryString.GetValues("s")) Then
                LoadMenu("content", "content_article_list")
            Else
                LoadMenu("content", "")
            End If

            Dim template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_article_list")
            Dim list As New List(Of Dictionary(Of String, Object))
            Dim data As New Dictionary(Of String, Object)
            Dim postlist As ArticleList = Container.GetArticleList()
            Dim catalogOptions As String
            Blog("title") = Blog("name") & " &raquo; 文章列表"

            Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"

            Admin("title") = "文章列表"

            data.Add("Page", context.Request.QueryString("page"))
            data.Add("PageSize", Container.Config("SITE_MANAGE_COUNT").Value)
            ' {%Page%} is the page-number placeholder for the page bar. Appended parameters use
            ' "&amp;" so the links stay valid inside HTML.
            data.Add("UrlRegex", "{%HostDirectory%}admin/article_list.aspx?page={%Page%}")

            ' A posted catalog name that is blank or only spaces is ignored; otherwise it is
            ' resolved to a catalog GUID by its trimmed name.
            If Not IsNothing(context.Request.Form.GetValues("filter_catalog")) AndAlso Trim(context.Request.Form("filter_catalog")) <> String.Empty Then
                data.Add("CatalogGUID", Container.Catalogs(Trim(context.Request.Form("filter_catalog")), False).GUID)
                data("UrlRegex") = CStr(data("UrlRegex")) & "&amp;catalog=" & System.Web.HttpUtility.UrlEncode(Trim(context.Request.Form("filter_catalog")))
            End If

            ' A posted size clears both paging keys. For example, "20" sets Page to 1 and PageSize
            ' to 20 and adds "&amp;size=20" to the links. A size of "0" re-adds neither key, so
            ' List gets no paging values.
            If Not IsNothing(context.Request.Form.GetValues("filter_size")) Then
                data.Remove("Page")
                data.Remove("PageSize")

                If Trim(context.Request.Form("filter_size")) <> "0" Then
                    data.Add("Page", 1)
                    ' CInt throws on a posted size that is not numeric.
                    data.Add("PageSize", CInt(Trim(context.Request.Form("filter_size"))))
                    data("UrlRegex") = CStr(data("UrlRegex")) & "&amp;size=" & System.Web.HttpUtility.UrlEncode(Trim(context.Request.Form("filter_size")))
                End If
            End If

            If Not String.IsNullOrEmpty(context.Request.QueryString("catalog")) Then
                ' Dictionary.Add throws ArgumentException if the posted catalog filter has already
                ' added CatalogGUID.
                data.Add("CatalogGUID", Container.Catalogs(Trim(context.Request.QueryString("catalog")), False).GUID)
                data("UrlRegex") = CStr(data("UrlRegex")) & "&amp;catalog=" & System.Web.HttpUtility.UrlEncode(Trim(context.Request.QueryString("catalog")))
            End If

            If Not String.IsNullOrEmpty(context.Request.QueryString("s")) Then
                data.Add("Search", context.Request.QueryString("s"))
                data("UrlRegex") = CStr(data("UrlRegex")) & "&amp;s=" & System.Web.HttpUtility.UrlEncode(context.Request.QueryString("s"))
            End If

            If Not String.IsNullOrEmpty(context.Request.QueryString("size")) Then
                ' The indexer overwrites PageSize with the raw query string. It also re-creates
                ' the key if a posted size of "0" removed it.
                data("PageSize") = context.Request.QueryString("size")
                data("UrlRegex") = CStr(data("UrlRegex")) & "&amp;size=" & System.Web.HttpUtility.UrlEncode(Trim(context.Request.QueryString("size")))
            End If

            ' Posts are set only when List returns True, but the page bar and catalog options are
            ' set either way.
            If postlist.List(data) Then
                Dim odd As Boolean = False

                For Each post As Article In postlist.Items
                    Dim posttemplate As New Dictionary(Of String, Object)

                    posttemplate.Add("id", post.ID)
                    ' Rows alternate starting at False, so the first row is False, the second
                    ' True, and so on.
                    posttemplate.Add("odd", odd)
                    posttemplate.Add("url", post.Url)
                    posttemplate.Add("title", Dalvitix.Common.Functions.Current.XmlEncode(post.Name))
                    ' The author name is looked up from Container.Users by the post's UserGUID.
                    posttemplate.Add("author", Dalvitix.Common.Functions.Current.XmlEncode(Container.Users(post.UserGUID).Name))
                    posttemplate.Add("editurl", Blog("adminurl") & "article_edit.aspx?id=" & post.ID.ToString)
                    ' The link sends the "id" query value that article_del.aspx reads, so it
                    ' deletes one article.
                    posttemplate.Add("delurl", Blog("adminurl") & "article_del.aspx?id=" & post.ID.ToString)
                    posttemplate.Add("date", Dalvitix.Common.Functions.Current.XmlEncode(post.CreateTime.ToString("d")))
                    posttemplate.Add("status", post.Status)

                    list.Add(posttemplate)

                    odd = Not odd
                Next

                template.SetAttribute("posts", list)
            End If

            catalogOptions = ""
            ' Unlike the edit page, these filter options mark no catalog as selected.
            For Each Catalog As Catalog In Container.Catalogs
                catalogOptions = catalogOptions & "<option>" & Dalvitix.Common.Functions.Current.XmlEncode(Catalog.Name) & "</option>"
            Next

            template.SetAttribute("optioncatalog", catalogOptions)

            ' PageBar is read after List has run with the final dictionary.
            template.SetAttribute("pagebar", postlist.PageBar)
            template.SetAttribute("admin", Admin)
            template.SetAttribute("blog", Blog)
            template.SetAttribute("container", Container)

            context.Response.Write(template.ToString())

            System_Terminate()
        End Sub
#End Region

    End Class
End Namespace
