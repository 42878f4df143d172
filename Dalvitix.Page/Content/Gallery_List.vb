' Renders the public gallery index. One page of public galleries is queried, and each gallery is
' flattened into a dictionary of template fields. The filled "gallery_list" template becomes the
' body of a closed post, which is shown through the theme's "page" template. The page number comes
' from the query string and the page size from SITE_BLOG_LIST_COUNT. System_Initialize runs before
' Blog, Container or ThemeSTG are used, and System_Terminate runs after the response is written.
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Content

    Public Class Gallery_List
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            System_Initialize()

            CompressionPage()

            ' These keys are the conditions passed to GalleryList.List. UrlRegex is the
            ' gallery_list action pattern, passed alongside the page number and page size.
            Dim queryConditions As New Dictionary(Of String, Object)
            Utility.Current.Trace.Write("进入gallery list处理程序")
            Dim stg As StringTemplate = ThemeSTG.GetInstanceOf("page")
            Dim list As GalleryList = Container.GetGalleryList
            queryConditions.Add("Page", context.Request.QueryString("page"))
            queryConditions.Add("PageSize", Container.Config("SITE_BLOG_LIST_COUNT").Value)
            queryConditions.Add("UrlRegex", Container.ActionConfig("gallery_list").Value)
            queryConditions.Add("Status", PostStatus.[Public])
            Blog("title") = Blog("name") & " &raquo; 相册"

            Dim galleryhs As New List(Of Dictionary(Of String, Object))
            Dim galleryTemplate As StringTemplate = ThemeSTG.GetTemplateDefinition("gallery_list")
            ' When List returns False, galleryTemplate gets no gallery, pagebar or blog attributes and is
            ' still rendered as the post content.
            If list.List(queryConditions) Then
                ' Flips after each gallery, so the first row gets odd False, the second True and
                ' the third False again, which lets the template alternate row styles.
                Dim odd As Boolean = False
                For Each gallery As Gallery In list.Items
                    ' Loads this gallery's uploads so that the count field below can be read from
                    ' UploadList.
                    gallery.GetUploads(-1, 0, Nothing)
                    Dim hs As New Dictionary(Of String, Object)
                    hs.Add("id", gallery.ID)
                    hs.Add("odd", odd)
                    hs.Add("url", gallery.Url)
                    hs.Add("count", gallery.UploadList.Items.Count)
                    hs.Add("title", Functions.Current.XmlEncode(gallery.Name))
                    hs.Add("author", Functions.Current.XmlEncode(Container.Users(gallery.UserGUID).Name))
                    hs.Add("editurl", Blog("adminurl") & "gallery_edit.aspx?id=" & gallery.ID.ToString)
                    hs.Add("delurl", Blog("adminurl") & "gallery_del.aspx?id=" & gallery.ID.ToString)
                    hs.Add("date", Functions.Current.XmlEncode(gallery.CreateTime.ToString("d")))
                    hs.Add("status", gallery.Status)
                    ' Left out when empty: a template's $if$ takes an empty string as set.
                    Dim coverUrl As String = gallery.CoverUrl
                    If coverUrl <> "" Then hs.Add("coverurl", coverUrl)
                    galleryhs.Add(hs)
                    odd = Not odd
                Next
                galleryTemplate.SetAttribute("gallerys", galleryhs)

                galleryTemplate.SetAttribute("pagebar", list.PageBar)
                galleryTemplate.SetAttribute("blog", Blog)
            End If

            ' The rendered list is wrapped in a closed post so the shared page template can show
            ' it where a post body normally goes.
            Dim post As New Post(Container)
            post.Name = "相册"
            post.Content = galleryTemplate.ToString
            post.IsClose = True

            stg.SetAttribute("post", post)

            ' Appends the query count and elapsed run time to the footer as an HTML comment,
            ' before Blog is handed to stg.
            Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
            stg.SetAttribute("blog", Blog)

            ' Each widget, and below each module, becomes a top-level attribute of the page
            ' template under its own key.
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
