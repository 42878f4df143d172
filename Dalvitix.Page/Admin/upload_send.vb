Imports System.Web

Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
''' <summary>
''' Stores an uploaded file and records it as a new upload. It then refreshes the default gallery
''' and the statistics module before redirecting.
''' </summary>
Public Class Upload_Send
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        System_Initialize()

        '检测用户是否登陆
        CheckLogin(True)

        Dim u As Upload = Container.NewUpload

        ' Only the first posted file is used. The request is checked both for having no files and
        ' for an empty file.
        If context.Request.Files.Count = 0 Then
            Me.ShowError("请上传文件")
        End If
        u.OriginalName = context.Request.Files(0).FileName
        u.Size = context.Request.Files(0).ContentLength
        u.ContentType = context.Request.Files(0).ContentType

        If u.Size = 0 Then
            Me.ShowError("请上传文件")
        End If

        ' SelectType runs after the name and content type are set and before the image test below,
        ' which relies on u.Type.
        u.SelectType()
        u.SaveFile(context.Request.Files(0).InputStream)

        '自动插入图库
        Dim galleryGuid As String = String.Empty
        ' The posted gallery id is resolved to a GUID string. It stays empty when the id is
        ' missing or no gallery is found, and it is passed on to thumbnail creation.
        If Not IsNothing(context.Request.Form.GetValues("id")) Then
            Dim g As Gallery = Container.GetGalleryList.Load(CInt(context.Request.Form("id")))
            If Not IsNothing(g) Then
                galleryGuid = g.GUID.ToString
            End If
        End If
        '建立缩略图
        If u.Type = UploadType.Image Then
            ' ThumbGUID is set before Insert, so the link to the thumbnail is saved with the new
            ' record.
            Dim uThumb As Upload = Me.CreateThumbnailImage(u, galleryGuid)
            If Not IsNothing(uThumb) Then
                u.ThumbGUID = uThumb.GUID
            End If
        End If

        context.Session.Add("lastupload", u.GUID)

        Container.GetUploadList.Insert(u)

        ' The setting is parsed with CBool, and the default gallery string with New Guid, which
        ' throws FormatException when the string is malformed.
        If CBool(Container.Config("SITE_AUTO_INSERT_GALLERY").Value) = True Then
            Me.SaveGallerys(Me.CountGallery(New Guid() _
                             {New Guid(Container.Config("SITE_DEFAULT_GALLERY").Value)} _
                             ))
        End If

        context.Session("succeedtip") = "附件上传成功"
        ' The statistics module is rebuilt after the insert, so its counts include the new file.
        Me.SaveModules(Me.BuildModules(New Guid() _
                         {Container.Modules("statistics").GUID} _
                         ))

        System_Terminate()
        context.Response.Redirect(Referrer("upload_list.aspx"), True)
    End Sub

End Class
End Namespace
