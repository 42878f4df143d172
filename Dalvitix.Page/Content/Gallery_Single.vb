' Renders a single public gallery with its comments and one page of thumbnails. The gallery is
' looked up by id or guid, and its uploads are turned into template dictionaries. The
' "gallery_single" template is then rendered to HTML, and row-break markers in that HTML are
' resolved before the result replaces the gallery's content. The gallery is set as the post of the
' theme's "page" template, or a 404 is returned when the query finds nothing.
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Content

    Public Class Gallery_Single
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            CompressionPage()

            CheckLogin(False)

            Utility.Current.Trace.Write("进入gallery single处理程序")
            Dim stg As StringTemplate = ThemeSTG.GetInstanceOf("page")
            Dim list As GalleryList = Container.GetGalleryList
            Dim galleryTemplate As StringTemplate
            Dim gallery As Gallery = Nothing
            Dim queryConditions As New Dictionary(Of String, Object)
            queryConditions.Add("Status", PostStatus.[Public])
            ' id takes precedence over guid when both are given. Text after a "#" is dropped
            ' before parsing, so id=12#c3 yields 12. With neither parameter, only the Status
            ' condition is passed.
            If context.Request.QueryString("id") IsNot Nothing Then
                queryConditions.Add("ID", CInt(context.Request.QueryString("id").Split("#")(0)))
            ElseIf context.Request.QueryString("guid") IsNot Nothing Then
                queryConditions.Add("GUID", New System.Guid(context.Request.QueryString("guid").Split("#")(0)))
            End If

            Dim uploadItems As New List(Of Dictionary(Of String, Object))
            galleryTemplate = ThemeSTG.GetTemplateDefinition("gallery_single")

            Dim hs As New Dictionary(Of String, Object)

            If list.List(queryConditions) Then
                gallery = list.Items(0)
                ' Comment paging and thumbnail paging read separate query parameters, commentspage
                ' and thumbspage, so each can move independently.
                gallery.GetComments(CInt(context.Request.QueryString("commentspage")))
                gallery.Content = gallery.Content
                If Container.Config("SITE_COMMENT_CLOSE").Value Then gallery.IsClose = True


                gallery.GetUploads(CInt(context.Request.QueryString("thumbspage")), 0, Nothing)

                Dim odd As Boolean = False
                For Each img As Upload In gallery.UploadList.Items
                    ' Each listed upload is looked up by its ParentGUID. When that finds an
                    ' upload, its URL becomes originalurl; otherwise the listed upload's own URL
                    ' is used.
                    Dim ori As Upload = Container.GetUploadList.Load(img.ParentGUID)
                    Dim uploadItem As New Dictionary(Of String, Object)
                    uploadItem.Add("id", img.ID)
                    uploadItem.Add("odd", odd)
                    uploadItem.Add("url", img.Url)
                    If Not IsNothing(ori) Then uploadItem.Add("originalurl", ori.Url) Else uploadItem.Add("originalurl", img.Url)
                    uploadItem.Add("originalname", Functions.Current.XmlEncode(img.OriginalName))
                    uploadItem.Add("title", Functions.Current.XmlEncode(img.Title))
                    uploadItem.Add("size", img.SizeText)
                    uploadItem.Add("intro", Functions.Current.XmlEncode(img.Intro))
                    uploadItem.Add("name", Functions.Current.XmlEncode(img.Name))
                    uploadItem.Add("author", Functions.Current.XmlEncode(Container.Users(img.UserGUID).Name))
                    uploadItem.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" & img.ID.ToString)
                    uploadItem.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" & img.ID.ToString)
                    uploadItem.Add("date", Functions.Current.XmlEncode(img.CreateTime.ToString("d")))
                    uploadItems.Add(uploadItem)
                    odd = Not odd
                Next

                galleryTemplate.SetAttribute("post", gallery)
                galleryTemplate.SetAttribute("uploads", uploadItems)
                galleryTemplate.SetAttribute("pagebar", gallery.UploadList.PageBar)
                galleryTemplate.SetAttribute("blog", Blog)

                ' The template is rendered first because row breaks are decided on the finished
                ' HTML, by counting the {~#hr#~} markers the theme emits.
                Dim galleryHtml As String = galleryTemplate.ToString
                Dim count As Integer = 0
                Dim rowcount As Integer = Container.Config("SITE_THUMBNAIL_COUNT_IN_ROW").Value
                ' Clamped to at least 1 so the Mod below never divides by zero.
                If rowcount < 1 Then rowcount = 1
                ' Markers are replaced one at a time from the left. With rowcount 3 and seven
                ' markers, the 3rd and 6th become hidden clearing hr tags and the rest are
                ' removed, so a new row starts after every third thumbnail.
                While InStr(galleryHtml, "{~#hr#~}") > 0
                    count += 1
                    If count Mod rowcount <> 0 Then
                        galleryHtml = Replace(galleryHtml, "{~#hr#~}", "", 1, 1)
                    Else
                        galleryHtml = Replace(galleryHtml, "{~#hr#~}", "<hr style=""margin-top:1px;margin-bottom:1px;clear:both;visibility:hidden;"" />", 1, 1)
                    End If
                End While

                gallery.Name = gallery.Name
                gallery.Content = galleryHtml
                If Container.Config("SITE_COMMENT_CLOSE").Value Then gallery.IsClose = True
                stg.SetAttribute("post", gallery)
                stg.SetAttribute("commentspagebar", gallery.CommentsPageBar)

                Blog("title") = gallery.Name & " &laquo; " & Blog("name")
            Else
                context.Response.StatusCode = 404
                ' Ending the response stops the handler here, so the rendering below runs only
                ' when a gallery was found.
                context.Response.End()
            End If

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
