Imports System.Web

Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
''' <summary>
''' Saves the edited name and intro of one attachment, copies them onto any linked parent and
''' thumbnail records, and then redirects back.
''' </summary>
Public Class Upload_Save
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        System_Initialize()

        '检测用户是否登陆
        CheckLogin(True)

        ' When the form has no upload_info_id, nothing is saved, but the success tip is still set
        ' and the redirect still happens.
        If Not IsNothing(context.Request.Form.GetValues("upload_info_id")) Then

            Dim u As Upload = Container.GetUploadList.Load(CInt(context.Request.Form("upload_info_id")))
            Dim parentUpload As Upload = Nothing
            Dim thumbUpload As Upload = Nothing

            ' Guid.Empty means there is no link. Linked records are loaded so that the same text
            ' can be written to them as well.
            If u.ParentGUID <> Guid.Empty Then
                parentUpload = Container.GetUploadList.Load(u.ParentGUID)
            End If

            If u.ThumbGUID <> Guid.Empty Then
                thumbUpload = Container.GetUploadList.Load(u.ThumbGUID)
            End If


            ' A field changes only when its key is present in the form. A key that is present but
            ' empty clears the field after Trim. The same value goes to all loaded records so they
            ' stay in step.
            If Not IsNothing(context.Request.Form.GetValues("upload_info_name")) Then
                u.Name = Trim(context.Request.Form("upload_info_name"))
                If Not IsNothing(parentUpload) Then
                    parentUpload.Name = Trim(context.Request.Form("upload_info_name"))
                End If
                If Not IsNothing(thumbUpload) Then
                    thumbUpload.Name = Trim(context.Request.Form("upload_info_name"))
                End If
            End If

            If Not IsNothing(context.Request.Form.GetValues("upload_info_intro")) Then
                u.Intro = Trim(context.Request.Form("upload_info_intro"))
                If Not IsNothing(parentUpload) Then
                    parentUpload.Intro = Trim(context.Request.Form("upload_info_intro"))
                End If
                If Not IsNothing(thumbUpload) Then
                    thumbUpload.Intro = Trim(context.Request.Form("upload_info_intro"))
                End If
            End If

            ' Each record is written back under its own GUID. u is updated even when neither field
            ' was posted.
            Container.GetUploadList.Update(u.GUID, u)
            If Not IsNothing(parentUpload) Then
                Container.GetUploadList.Update(parentUpload.GUID, parentUpload)
            End If
            If Not IsNothing(thumbUpload) Then
                Container.GetUploadList.Update(thumbUpload.GUID, thumbUpload)
            End If
        End If


        context.Session("succeedtip") = "附件信息修改成功"
        System_Terminate()
        ' Redirect with True ends the response, which is why System_Terminate has to run before
        ' it.
        context.Response.Redirect(Referrer("upload_list.aspx"), True)

    End Sub
End Class
End Namespace
