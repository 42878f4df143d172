Imports System.Data.SqlClient
Imports Dalvitix.Core
Imports Dalvitix.Common
Imports Dalvitix.Common.Functions
Namespace Admin
''' <summary>
''' Attachment panel with four views chosen by the view query value: upload form, file list, image
''' gallery and HTML insert.
''' </summary>
Public Class Upload_Form
    Inherits BasePage
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()
        Me.CompressionPage()

        Me.CheckLogin(True)

        Dim tpl As Antlr.StringTemplate.StringTemplate
        tpl = AdminSTG.GetTemplateDefinition("admin_upload_form")
        Dim view As String = String.Empty
        ' Any view value other than list, gallery or html, including none, falls to the upload
        ' view. In each navbar the current view is a plain span and the other three are links.
        If context.Request.QueryString("view") = "list" Then
            Me.Blog("navbar") = "<li><a href='upload_form.aspx'>附件上传</a></li><li><span>浏览附件</span></li><li><a href='upload_form.aspx?view=gallery'>浏览图片</a></li><li><a href='upload_form.aspx?view=html'>插入代码</a></li>"
            view = "list"
        ElseIf context.Request.QueryString("view") = "gallery" Then
            Me.Blog("navbar") = "<li><a href='upload_form.aspx'>附件上传</a></li><li><a href='upload_form.aspx?view=list'>浏览附件</a></li><li><span>浏览图片</span></li><li><a href='upload_form.aspx?view=html'>插入代码</a></li>"
            view = "gallery"
        ElseIf context.Request.QueryString("view") = "html" Then
            Me.Blog("navbar") = "<li><a href='upload_form.aspx'>附件上传</a></li><li><a href='upload_form.aspx?view=list'>浏览附件</a></li><li><a href='upload_form.aspx?view=gallery'>浏览图片</a></li><li><span>插入代码</span></li>"
            view = "html"
        Else
            Me.Blog("navbar") = "<li><span>附件上传</span></li><li><a href='upload_form.aspx?view=list'>浏览附件</a></li><li><a href='upload_form.aspx?view=gallery'>浏览图片</a></li><li><a href='upload_form.aspx?view=html'>插入代码</a></li>"
            view = "main"
        End If

        Select Case view
            Case "main"
                Me.Admin("title") = "上传文件"
                tpl.SetAttribute("ismain", True)
                ' Without a "lastupload" session value, Guid.Empty is looked up; when Load returns
                ' Nothing, no last-upload block is shown.
                Dim lastID As Guid = Guid.Empty
                If IsNothing(context.Session("lastupload")) = False Then
                    lastID = CType(context.Session("lastupload"), Guid)
                End If

                Dim tmpUpload As Upload = Container.GetUploadList.Load(lastID)
                If IsNothing(tmpUpload) = False Then
                    tpl.SetAttribute("islastupload", True)
                    Dim now As New Dictionary(Of String, Object)
                    now.Add("id", tmpUpload.ID)
                    now.Add("url", tmpUpload.Url)
                    now.Add("sizetext", tmpUpload.SizeText)
                    now.Add("size", tmpUpload.Size)
                    now.Add("link", tmpUpload.Link.XmlEncode)
                    now.Add("extension", tmpUpload.Extension)
                    now.Add("contenttype", tmpUpload.ContentType)
                    now.Add("originalname", tmpUpload.OriginalName.XmlEncode)
                    now.Add("title", tmpUpload.FileName.XmlEncode)
                    now.Add("original", tmpUpload.OriginalName.XmlEncode)
                    now.Add("originalurl", tmpUpload.OriginalUrl.XmlEncode)
                    now.Add("thumburl", tmpUpload.ThumbUrl.XmlEncode)
                    ' The author name comes from Container.Users, looked up by the upload's
                    ' UserGUID.
                    now.Add("author", Container.Users(tmpUpload.UserGUID).Name.XmlEncode)
                    now.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" & tmpUpload.ID.ToString)
                    now.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" & tmpUpload.ID.ToString)
                    now.Add("date", tmpUpload.CreateTime.ToString("d").XmlEncode)
                    now.Add("type", tmpUpload.Type)
                    ' The thumbnail link and image flag are added only for images that are not
                    ' themselves thumbnails. And evaluates both sides, which makes no difference
                    ' here.
                    If tmpUpload.Type = UploadType.Image And tmpUpload.IsThumb = False Then
                        tpl.SetAttribute("isimage", True)
                        now.Add("thumblink", tmpUpload.ThumbLink.XmlEncode)
                    End If
                    tpl.SetAttribute("lastupload", now)
                End If
            Case "list"
                Me.Admin("title") = "浏览附件列表"
                tpl.SetAttribute("islist", True)
                Dim posts As New List(Of Dictionary(Of String, Object))
                Dim settings As New Dictionary(Of String, Object)
                Dim pagedUploads As UploadList = Container.GetUploadList
                ' Page is taken straight from the query string and may be Nothing when absent.
                ' PageSize 10 and IsThumb False restrict the list to non-thumbnail uploads.
                settings.Add("Page", context.Request.QueryString("page"))
                settings.Add("PageSize", 10)
                settings.Add("IsThumb", False)
                ' UrlRegex is the page-link pattern; {%Page%} in it is replaced with each page
                ' number for the list view.
                settings.Add("UrlRegex", "{%HostDirectory%}admin/upload_form.aspx?view=list&amp;page={%Page%}")
                If pagedUploads.List(settings) Then
                    ' odd starts False and flips after each row, so the rows alternate False,
                    ' True, False and so on for striping.
                    Dim odd As Boolean = False
                    For Each tmpUpload As Upload In pagedUploads.Items
                        Dim now As New Dictionary(Of String, Object)
                        now.Add("id", tmpUpload.ID)
                        now.Add("odd", odd)
                        now.Add("url", tmpUpload.Url)
                        now.Add("sizetext", tmpUpload.SizeText)
                        now.Add("size", tmpUpload.Size)
                        now.Add("link", tmpUpload.Link.XmlEncode)
                        now.Add("extension", tmpUpload.Extension)
                        now.Add("contenttype", tmpUpload.ContentType)
                        now.Add("originalname", tmpUpload.OriginalName.XmlEncode)
                        now.Add("title", tmpUpload.FileName.XmlEncode)
                        now.Add("original", tmpUpload.OriginalName.XmlEncode)
                        now.Add("author", Container.Users(tmpUpload.UserGUID).Name.XmlEncode)
                        now.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" & tmpUpload.ID.ToString)
                        now.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" & tmpUpload.ID.ToString)
                        now.Add("date", tmpUpload.CreateTime.ToString("d").XmlEncode)
                        now.Add("type", tmpUpload.Type)
                        posts.Add(now)
                        odd = Not odd
                    Next
                    tpl.SetAttribute("posts", posts)
                End If
                ' pagebar is set even when List returns False, in which case "posts" is never set.
                tpl.SetAttribute("pagebar", pagedUploads.PageBar)
            Case "gallery"
                Me.Admin("title") = "查看所有的图片"
                tpl.SetAttribute("isgallery", True)
                Dim uploads As New List(Of Dictionary(Of String, Object))
                Dim settings As New Dictionary(Of String, Object)
                Dim pagedUploads As UploadList = Container.GetUploadList
                settings.Add("Page", context.Request.QueryString("page"))
                settings.Add("PageSize", 10)
                ' The gallery view passes IsThumb True, unlike the list view, and links its pages
                ' back to view=gallery.
                settings.Add("IsThumb", True)
                settings.Add("UrlRegex", "{%HostDirectory%}admin/upload_form.aspx?view=gallery&amp;page={%Page%}")
                If pagedUploads.List(settings) Then
                    Dim odd As Boolean = False
                    For Each tmpUpload As Upload In pagedUploads.Items
                        Dim now As New Dictionary(Of String, Object)
                        now.Add("id", tmpUpload.ID)
                        now.Add("odd", odd)
                        now.Add("url", tmpUpload.Url)
                        now.Add("originalname", tmpUpload.OriginalName.XmlEncode)
                        now.Add("original", tmpUpload.OriginalName.XmlEncode)
                        now.Add("originallink", tmpUpload.OriginalLink.XmlEncode)
                        now.Add("title", tmpUpload.Title.XmlEncode)
                        now.Add("sizetext", tmpUpload.SizeText)
                        now.Add("size", tmpUpload.Size)
                        now.Add("link", tmpUpload.Link.XmlEncode)
                        now.Add("intro", tmpUpload.Intro.XmlEncode)
                        now.Add("name", tmpUpload.Name.XmlEncode)
                        now.Add("author", Container.Users(tmpUpload.UserGUID).Name.XmlEncode)
                        now.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" & tmpUpload.ID.ToString)
                        now.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" & tmpUpload.ID.ToString)
                        now.Add("date", tmpUpload.CreateTime.ToString("d").XmlEncode)
                        uploads.Add(now)
                        odd = Not odd
                    Next
                    tpl.SetAttribute("uploads", uploads)
                End If
                ' As in the list view, pagebar is set whether or not List succeeded.
                tpl.SetAttribute("pagebar", pagedUploads.PageBar)
            Case "html"
                Me.Admin("title") = "插入HTML代码"
                ' The html view only sets its flag and passes no upload data.
                tpl.SetAttribute("ishtml", True)
        End Select

        ' The page title is set once here for every view, after the view-specific admin titles.
        Blog("title") = Blog("name") & " &raquo; 编辑附件信息"
        tpl.SetAttribute("admin", Admin)
        tpl.SetAttribute("blog", Blog)
        tpl.SetAttribute("container", Container)
        context.Response.Write(tpl.ToString())
        Me.System_Terminate()
    End Sub

End Class
End Namespace
