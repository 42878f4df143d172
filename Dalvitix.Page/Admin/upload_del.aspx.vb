Imports System.Data.SqlClient
Imports Dalvitix.Core
Imports Dalvitix.Common
Namespace Admin
''' <summary>
''' Handler that deletes attachments named by an id query value, by the posted "check" list, or by
''' both.
''' </summary>
Public Class Upload_Del
    Inherits BasePage
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()

        Me.CheckLogin(True)
        Dim uploads As New List(Of Upload)

        If IsNothing(context.Request.QueryString.GetValues("id")) = False Then
            uploads.Add(Container.GetUploadList.Load(context.Request.QueryString("id")))
        End If

        If IsNothing(context.Request.Form.GetValues("check")) = False Then
            ' Several checkboxes sharing the name "check" come back from Form joined by commas, so
            ' splitting yields one id per box.
            For Each one As String In context.Request.Form("check").Split(","c)
                uploads.Add(Container.GetUploadList.Load(one))
            Next
        End If
        ' Ids that no longer load, as after a second click, are skipped.
        uploads.RemoveAll(Function(one) IsNothing(one))

        '组合所有的图片找到它们所属的相册
        Dim images As New List(Of Upload)
        For Each one As Upload In uploads
            If one.Type = UploadType.Image Then
                images.Add(one)
            End If
        Next

        '获取影响到所有相册并重新统计
        Dim _galleries As List(Of Gallery) = Me.DelImages(images)
        Me.SaveGallerys(Me.CountGallery(_galleries))

        '删除所有的附件数据
        For Each one As Upload In uploads
            ' Each attachment's file is deleted before its record.
            one.DelFile()
            Container.GetUploadList.Del(one.ID)
        Next

        ' The number of affected galleries is added to the tip only when at least one image was
        ' among the deleted attachments.
        context.Session("succeedtip") = "附件删除成功" & CStr(IIf(images.Count > 0, ",受影响相册" & _galleries.Count.ToString & "篇", ""))
        Me.SaveModules(Me.BuildModules(Container.Modules("statistics").GUID))
        Me.System_Terminate()
        context.Response.Redirect(Referrer("upload_list.aspx"), True)
    End Sub

End Class
End Namespace
