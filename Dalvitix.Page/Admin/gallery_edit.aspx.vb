Imports System
Imports System.Web
Imports System.Web.SessionState

Imports System.Collections.Generic

Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate

Namespace Admin
''' <summary>
''' Edit form for a gallery with six thumbnails per page. Without an id, a new empty gallery is
''' shown.
''' </summary>
Public Class Gallery_Edit
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CompressionPage()

        CheckLogin(True)

        Dim postData As New Dictionary(Of String, Object)

        Dim currentGallery As Gallery
        If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
            currentGallery = Container.GetGalleryList().Load(CInt(context.Request.QueryString("id")))
            LoadMenu("gallery", "")
        Else
            currentGallery = Container.NewGallery()
            LoadMenu("gallery", "")
        End If

        ' If thumbspage is absent, CInt turns it into 0. The page link is written into HTML, so &
        ' is encoded as &amp;. {%PageNumber%} is the page-number placeholder.
        currentGallery.GetUploads(CInt(context.Request.QueryString("thumbspage")), 6, "gallery_edit.aspx?id=" & currentGallery.ID.ToString() & "&amp;thumbspage={%PageNumber%}")

        ' Values are XML-encoded here because they are written into the page markup.
        postData.Add("id", Functions.Current.XmlEncode(currentGallery.ID.ToString()))
        postData.Add("intro", Functions.Current.XmlEncode(currentGallery.Intro))
        postData.Add("name", Functions.Current.XmlEncode(currentGallery.Name))
        postData.Add("date", Functions.Current.XmlEncode(currentGallery.CreateTime.ToString("d")))
        postData.Add("time", Functions.Current.XmlEncode(currentGallery.CreateTime.ToString("T")))
        postData.Add("isclose", currentGallery.IsClose)
        ' Only status 1 counts as public.
        postData.Add("ispublic", IIf(currentGallery.Status = 1, True, False))
        postData.Add("status", currentGallery.Status)
        postData.Add("coverurl", currentGallery.CoverUrl)
        postData.Add("cover", currentGallery.CoverID)

        Dim st2 As StringTemplate = AdminSTG.GetTemplateDefinition("admin_gallery_edit")

        Dim uploads As New List(Of Dictionary(Of String, Object))
        Dim i2 As Boolean
        Dim line2 As Upload, d2 As Dictionary(Of String, Object)
        Dim _upload As Upload
        ' uploads is set only when the current page has images, but pagebar is always set.
        If currentGallery.UploadList.Items.Count > 0 Then
            i2 = False
            For Each line2 In currentGallery.UploadList.Items
                d2 = New Dictionary(Of String, Object)
                d2.Add("id", line2.ID)
                d2.Add("odd", i2)
                d2.Add("url", line2.Url)

                ' An upload with a loadable parent links to the parent's URL, and otherwise to its
                ' own.
                _upload = Container.GetUploadList().Load(line2.ParentGUID)
                If Not IsNothing(_upload) Then d2.Add("originalurl", _upload.Url) Else d2.Add("originalurl", line2.Url)

                d2.Add("originalname", Functions.Current.XmlEncode(line2.OriginalName))
                d2.Add("title", Functions.Current.XmlEncode(line2.Title))
                d2.Add("size", line2.SizeText)

                d2.Add("intro", Functions.Current.XmlEncode(line2.Intro))
                d2.Add("name", Functions.Current.XmlEncode(line2.Name))
                d2.Add("author", Functions.Current.XmlEncode(Container.Users(line2.UserGUID).Name))

                d2.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" + line2.ID.ToString())
                d2.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" + line2.ID.ToString())
                d2.Add("date", Functions.Current.XmlEncode(line2.CreateTime.ToString("d")))

                uploads.Add(d2)
                i2 = Not i2
            Next
            st2.SetAttribute("uploads", uploads)
        End If
        st2.SetAttribute("pagebar", currentGallery.UploadList.PageBar)

        Blog("title") = Blog("name") & " &raquo; 编辑相册"

        Blog("footer") += "<!-- " + Container.QueryCount.ToString() & " queries. " + Container.StopWatch.RunTime + " millisecond. -->"

        ' Only a named gallery is linked. It is marked as the default when SITE_DEFAULT_GALLERY
        ' exactly matches the GUID's string form, case-sensitively.
        Admin("title") = "编辑相册" + IIf(currentGallery.Name.Length <> 0, " - <a href='" & currentGallery.Url & "' target='_blank' class='link'>" & Functions.Current.XmlEncode(currentGallery.Name) & IIf(String.Compare(Container.Config("SITE_DEFAULT_GALLERY").Value, currentGallery.GUID.ToString()) = 0, "(默认相册)", "") & "</a>", "")

        st2.SetAttribute("post", postData)
        st2.SetAttribute("admin", Admin)
        st2.SetAttribute("blog", Blog)
        st2.SetAttribute("container", Container)

        context.Response.Write(st2.ToString())

        System_Terminate()
    End Sub

End Class
End Namespace
