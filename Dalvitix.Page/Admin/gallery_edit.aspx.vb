' Shows the gallery edit form after a login check. It loads the gallery named by the "id" query
' value, or creates a new one, and pulls one page of its uploads at six per page. It then fills
' the admin_gallery_edit template with encoded gallery fields, one row per upload and a page bar.
' The page title links to the public gallery when it has a name and marks the site's default
' gallery.
Imports System
Imports System.Web
Imports System.Web.SessionState

Imports System.Collections.Generic

Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate

Namespace Admin
Public Class Gallery_Edit
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CompressionPage()

        CheckLogin(True)

        Dim postData As New Dictionary(Of String, Object)

        Dim currentGallery As Gallery
        If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
            ' CInt throws on a non-numeric id before any loading takes place.
            currentGallery = Container.GetGalleryList().Load(CInt(context.Request.QueryString("id")))
            LoadMenu("gallery", "")
        Else
            currentGallery = Container.NewGallery()
            LoadMenu("gallery", "")
        End If

        ' If thumbspage is absent, CInt turns it into 0. The page link is written into HTML, so &
        ' is encoded as &amp;. {%PageNumber%} is the page-number placeholder.
        currentGallery.GetUploads(CInt(context.Request.QueryString("thumbspage")), 6, "gallery_edit.aspx?id=" & currentGallery.ID.ToString() & "&amp;thumbspage={%PageNumber%}")

        ' Creation time is split into a "d" date and a "T" long time, so the form can show them
        ' separately.
        postData.Add("id", Functions.Current.XmlEncode(currentGallery.ID.ToString()))
        postData.Add("intro", Functions.Current.XmlEncode(currentGallery.Intro))
        postData.Add("name", Functions.Current.XmlEncode(currentGallery.Name))
        postData.Add("date", Functions.Current.XmlEncode(currentGallery.CreateTime.ToString("d")))
        postData.Add("time", Functions.Current.XmlEncode(currentGallery.CreateTime.ToString("T")))
        postData.Add("isclose", currentGallery.IsClose)
        ' ispublic is a Boolean check of Status against Public, while the raw status is also
        ' passed for other uses in the template.
        postData.Add("ispublic", currentGallery.Status = PostStatus.[Public])
        postData.Add("status", currentGallery.Status)
        postData.Add("coverurl", currentGallery.CoverUrl)
        postData.Add("cover", currentGallery.CoverID)

        Dim template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_gallery_edit")

        Dim uploads As New List(Of Dictionary(Of String, Object))
        Dim odd As Boolean
        Dim uploadItem As Upload, row As Dictionary(Of String, Object)
        Dim parentUpload As Upload
        ' uploads is set only when the current page has items, but pagebar is always set, even for
        ' an empty gallery.
        If currentGallery.UploadList.Items.Count > 0 Then
            odd = False
            For Each uploadItem In currentGallery.UploadList.Items
                row = New Dictionary(Of String, Object)
                row.Add("id", uploadItem.ID)
                ' odd starts False and flips each row, so the first row is False, the second True,
                ' and so on.
                row.Add("odd", odd)
                row.Add("url", uploadItem.Url)

                ' If ParentGUID loads an upload, that upload's URL becomes the original link;
                ' otherwise the item's own URL is used.
                parentUpload = Container.GetUploadList().Load(uploadItem.ParentGUID)
                If Not IsNothing(parentUpload) Then row.Add("originalurl", parentUpload.Url) Else row.Add("originalurl", uploadItem.Url)

                row.Add("originalname", Functions.Current.XmlEncode(uploadItem.OriginalName))
                row.Add("title", Functions.Current.XmlEncode(uploadItem.Title))
                row.Add("size", uploadItem.SizeText)

                row.Add("intro", Functions.Current.XmlEncode(uploadItem.Intro))
                row.Add("name", Functions.Current.XmlEncode(uploadItem.Name))
                ' The author is looked up by the upload's UserGUID in Container.Users.
                row.Add("author", Functions.Current.XmlEncode(Container.Users(uploadItem.UserGUID).Name))

                row.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" + uploadItem.ID.ToString())
                row.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" + uploadItem.ID.ToString())
                row.Add("date", Functions.Current.XmlEncode(uploadItem.CreateTime.ToString("d")))

                uploads.Add(row)
                odd = Not odd
            Next
            template.SetAttribute("uploads", uploads)
        End If
        template.SetAttribute("pagebar", currentGallery.UploadList.PageBar)

        Blog("title") = Blog("name") & " &raquo; 编辑相册"

        ' The footer count covers only queries made up to this point, so later lookups are left
        ' out.
        Blog("footer") += "<!-- " + Container.QueryCount.ToString() & " queries. " + Container.StopWatch.RunTime + " millisecond. -->"

        ' For a gallery with an empty name, the title is plain. Otherwise it links to the gallery
        ' in a new tab with the encoded name. The default mark is added only when
        ' SITE_DEFAULT_GALLERY equals GUID.ToString() exactly, because String.Compare here is
        ' case-sensitive. IIf evaluates both branches, so the link text is built even when it is
        ' not used.
        Admin("title") = "编辑相册" + IIf(currentGallery.Name.Length <> 0, " - <a href='" & currentGallery.Url & "' target='_blank' class='link'>" & Functions.Current.XmlEncode(currentGallery.Name) & IIf(String.Compare(Container.Config("SITE_DEFAULT_GALLERY").Value, currentGallery.GUID.ToString()) = 0, "(默认相册)", "") & "</a>", "")

        template.SetAttribute("post", postData)
        template.SetAttribute("admin", Admin)
        template.SetAttribute("blog", Blog)
        template.SetAttribute("container", Container)

        ' The template is rendered only after post, admin, blog and container are all attached.
        context.Response.Write(template.ToString())

        System_Terminate()
    End Sub

End Class
End Namespace
