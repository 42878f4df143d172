' Deletes galleries after a login check. IDs come from an "id" query value and from a
' comma-separated "check" form field. In one transaction it unlinks every upload of each gallery,
' removes their comments through DelComments, and deletes the galleries. Then it rebuilds the
' statistics module, stores a success message with the comment and image counts in the session,
' and redirects to the gallery list.
Imports System
Imports System.Web
Imports System.Web.SessionState

Imports System.Collections.Generic

Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
Public Class Gallery_Del
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CheckLogin(True)

        Dim checklist As New List(Of Integer)
        Dim value As String
        Dim items() As String
        Dim item As String
        If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
            ' CInt throws on a non-numeric value, which ends the request before any transaction is
            ' opened.
            checklist.Add(CInt(context.Request.QueryString("id")))
        End If
        If Not IsNothing(context.Request.Form.GetValues("check")) Then
            value = context.Request.Form("check")
            items = value.Split(","c)
            For Each item In items
                checklist.Add(CInt(item))
            Next
        End If

        Container.BeginTransaction()

        Dim galleries As New List(Of Post)
        Dim id As Integer
        Dim galleryPost As Post
        For Each id In checklist
            galleryPost = Container.GetPostList().Load(id)
            ' IDs that load no post are skipped, so they count toward nothing and are not deleted.
            If Not IsNothing(galleryPost) Then
                galleries.Add(galleryPost)
            End If
        Next

        Dim uploadlist As New List(Of Upload)
        Dim uploadItem As Upload
        Dim _gallery As Gallery
        For Each galleryPost In galleries
            _gallery = Container.GetGalleryList().Load(galleryPost)
            _gallery.GetUploads(-1, 0, Nothing)
            For Each uploadItem In _gallery.UploadList.Items
                uploadlist.Add(uploadItem)
            Next
        Next

        For Each uploadItem In uploadlist
            ' Uploads are kept but detached by setting an empty post GUID, so the image files
            ' survive the deletion.
            uploadItem.PostGUID = System.Guid.Empty
            Container.GetUploadList().Update(uploadItem.GUID, uploadItem)
        Next

        Dim commentlist As List(Of Dalvitix.Core.Comment) = DelComments(galleries)

        For Each galleryPost In galleries
            ' Galleries are deleted only after their uploads are detached and their comments
            ' removed, all inside the same transaction.
            Container.GetGalleryList().Del(galleryPost.ID)
        Next

        Container.EndTransaction()

        ' The statistics module is rebuilt after the transaction ends, so it reflects the
        ' committed deletions.
        SaveModules(BuildModules(Container.Modules("statistics").GUID))

        context.Session("succeedtip") = "相册已删除,受影响评论" & commentlist.Count.ToString() & "条,受影响图片" & uploadlist.Count.ToString() & "张"

        System_Terminate()

        ' System_Terminate runs first, because Redirect with True ends the response.
        context.Response.Redirect("gallery_list.aspx", True)
    End Sub

End Class
End Namespace
