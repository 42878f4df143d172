' Admin pages for managing photo galleries: a paged gallery list, a handler that marks one gallery
' as the site default, two paged views of uploaded images, and a save handler that edits a gallery
' and moves images in or out of it. Each handler calls System_Initialize and CheckLogin(True)
' first. The display pages fill dictionaries or HTML strings, set them on a StringTemplate and
' write the rendered result. The action handlers call System_Terminate before redirecting. The
' SITE_DEFAULT_GALLERY setting is written by Gallery_Setdefault and read back as a Guid by the
' list, sort and view pages to mark or preselect the default gallery.
Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate
Imports System.Collections.Generic

Imports Dalvitix.Page.Utility

Namespace Admin

Public Class Gallery_List
    Inherits BasePage
    ''' <summary>
    ''' Loads one page of galleries and turns each into a flat dictionary of encoded strings, URLs
    ''' and flags for the admin_gallery_list template, then renders the page.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CompressionPage()
        CheckLogin(True)
        LoadMenu("gallery", "gallery_list")
        Dim _template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_gallery_list")
        Dim _gallerys As New List(Of Dictionary(Of String, Object))
        Dim _data As New Dictionary(Of String, Object)
        Dim _gallerylist As GalleryList = Container.GetGalleryList()

        Blog("title") = Blog("name") & " &raquo; 相册列表"
        ' The query count and stopwatch time are read here, so the queries made by the listing
        ' below are not part of the figures in this HTML comment.
        Blog("footer") &= "<!-- " & Container.QueryCount.ToString() & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
        Admin("title") = "相册列表"

        '传入分页设置
        _data.Add("Page", context.Request.QueryString("page"))
        ' The page size is fixed at 10 here, while the sort and view pages take theirs from
        ' SITE_MANAGE_COUNT.
        _data.Add("PageSize", 10)
        ' Page is the raw query-string value and may be Nothing. It is passed with this URL
        ' pattern so the list can work out the current page and fill PageBar.
        _data.Add("UrlRegex", "{%HostDirectory%}admin/gallery_list.aspx?page={%Page%}")

        ' If listing fails, "posts" is never set, but "pagebar", "admin", "blog" and "container"
        ' are still set and the page still renders.
        If _gallerylist.List(_data) Then
            ' Alternates per row: the first row gets False, the second True, and so on, giving the
            ' template a flag for row striping.
            Dim _odd As Boolean = False
            For Each _galleryinfo As Gallery In _gallerylist.Items

                ' Runs before the dictionary is built so that UploadList is filled when its
                ' Items.Count is read for "count" below.
                _galleryinfo.GetUploads(-1, 0, Nothing)
                Dim _post As New Dictionary(Of String, Object)

                _post.Add("id", _galleryinfo.ID)
                _post.Add("odd", _odd)
                _post.Add("url", _galleryinfo.Url)
                _post.Add("count", _galleryinfo.UploadList.Items.Count)
                ' Text taken from stored data is XML-encoded because it goes into HTML. IDs and
                ' URLs are added as they are.
                _post.Add("title", Dalvitix.Common.Functions.Current.XmlEncode(_galleryinfo.Name))
                ' Container.Users is looked up by the gallery owner's GUID, and that user's Name
                ' is read.
                _post.Add("author", Dalvitix.Common.Functions.Current.XmlEncode(Container.Users(_galleryinfo.UserGUID).Name))
                _post.Add("editurl", Blog("adminurl") & "gallery_edit.aspx?id=" & _galleryinfo.ID.ToString())
                _post.Add("delurl", Blog("adminurl") & "gallery_del.aspx?id=" & _galleryinfo.ID.ToString())
                _post.Add("setdefaulturl", Blog("adminurl") & "gallery_setdefault.aspx?id=" & _galleryinfo.ID.ToString())
                _post.Add("date", Dalvitix.Common.Functions.Current.XmlEncode(_galleryinfo.CreateTime.ToString("d")))
                _post.Add("status", _galleryinfo.Status)
                ' Left out when empty: a template's $if$ takes an empty string as set.
                Dim coverUrl As String = _galleryinfo.CoverUrl
                If coverUrl <> "" Then _post.Add("coverurl", coverUrl)
                ' The setting is parsed into a new Guid for every row. If the stored value is not
                ' in a Guid format, the constructor throws and the page fails.
                If _galleryinfo.GUID = New System.Guid(Container.Config("SITE_DEFAULT_GALLERY").Value) Then
                    _post.Add("isdefault", True)
                Else
                    _post.Add("isdefault", False)
                End If

                _gallerys.Add(_post)
                _odd = Not _odd
            Next
            ' "posts" is set only after every row is built. An empty page still sets an empty list
            ' here.
            _template.SetAttribute("posts", _gallerys)
        End If
        _template.SetAttribute("pagebar", _gallerylist.PageBar)
        _template.SetAttribute("admin", Admin)
        _template.SetAttribute("blog", Blog)
        _template.SetAttribute("container", Container)
        ' Rendering happens after every attribute is set, because ToString evaluates the template
        ' against the attributes present at that moment.
        context.Response.Write(_template.ToString())
        System_Terminate()
    End Sub
End Class


'设置相册为默认相册
Public Class Gallery_Setdefault
    Inherits BasePage
    ''' <summary>
    ''' Stores the chosen gallery's GUID as the site's default gallery, persists the site record,
    ''' leaves a success message in the session and redirects back.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CheckLogin(True)

        ' CInt turns a missing id into 0 and throws on non-numeric text. The gallery returned by
        ' Load is used directly for its GUID and Name.
        Dim _gallery As Gallery = Container.GetGalleryList.Load(CInt(context.Request.QueryString("id")))
        ' SetConfig only changes the in-memory site object. The Update call that follows is what
        ' writes it back, so the two must stay in this order.
        Container.Site.SetConfig("SITE_DEFAULT_GALLERY", _gallery.GUID.ToString())
        Container.GetSiteList.Update(Container.Site.ID, Container.Site)
        context.Session("succeedtip") = _gallery.Name & "已设置为默认相册"

        ' Terminate is called before Redirect, because Redirect with True ends the response at
        ' once and later code would not run.
        System_Terminate()
        context.Response.Redirect(Referrer("gallery_list.aspx"), True)
    End Sub
End Class


Public Class Gallery_Sort
    Inherits BasePage
    ''' <summary>
    ''' Pages through uploaded images whose PostGUID is Guid.Empty and builds a gallery drop-down,
    ''' so images can be picked and sent to a gallery.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CompressionPage()
        CheckLogin(True)
        LoadMenu("gallery", "gallery_sort")
        Dim _template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_gallery_sort")
        Dim _galleryuploads As New List(Of Dictionary(Of String, Object))
        Dim _data As New Dictionary(Of String, Object)
        Dim _uploadlist As Dalvitix.Core.UploadList = Container.GetUploadList()

        Blog("title") = Blog("name") & " &raquo; 图片整理"
        Blog("footer") &= "<!-- " & Container.QueryCount.ToString() & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
        Admin("title") = "所有未指定相册的图片"

        '传入分页设置
        _data.Add("Page", context.Request.QueryString("page"))
        ' Unlike the fixed 10 on the gallery list, the page size here comes from the site
        ' configuration value.
        _data.Add("PageSize", Container.Config("SITE_MANAGE_COUNT").Value)
        _data.Add("IsThumb", True)
        ' Guid.Empty is the PostGUID that Gallery_Save gives an image removed from a gallery, so
        ' this filter selects images that belong to no gallery.
        _data.Add("PostGUID", System.Guid.Empty)
        _data.Add("UrlRegex", "{%HostDirectory%}admin/gallery_sort.aspx?page={%Page%}")
        If _uploadlist.List(_data) Then
            Dim _odd As Boolean = False
            For Each _uploadinfo As Dalvitix.Core.Upload In _uploadlist.Items
                Dim _upload As New Dictionary(Of String, Object)
                _upload.Add("id", _uploadinfo.ID)
                _upload.Add("odd", _odd)
                _upload.Add("url", _uploadinfo.Url)
                _upload.Add("originalname", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.OriginalName))
                _upload.Add("title", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.Title))
                _upload.Add("size", _uploadinfo.SizeText)
                _upload.Add("intro", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.Intro))
                _upload.Add("name", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.Name))
                _upload.Add("author", Dalvitix.Common.Functions.Current.XmlEncode(Container.Users(_uploadinfo.UserGUID).Name))
                _upload.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" & _uploadinfo.ID.ToString())
                _upload.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" & _uploadinfo.ID.ToString())
                _upload.Add("date", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.CreateTime.ToString("d")))
                _galleryuploads.Add(_upload)
                _odd = Not _odd
            Next
            _template.SetAttribute("uploads", _galleryuploads)
        End If
        _template.SetAttribute("pagebar", _uploadlist.PageBar)

        ' The option list is built as raw HTML by concatenation. Only the gallery name is encoded;
        ' the numeric ID is used as the option value.
        Dim _gallerytree As String = String.Empty
        Dim _gallerylist As GalleryList = Container.GetGalleryList()
        If _gallerylist.List() Then
            For Each _galleryinfo As Gallery In _gallerylist.Items
                ' The gallery whose GUID matches SITE_DEFAULT_GALLERY is preselected. As on the
                ' list page, a value not in Guid format throws here.
                If _galleryinfo.GUID = New System.Guid(Container.Config("SITE_DEFAULT_GALLERY").Value) Then
                    _gallerytree &= "<option selected=""selected"" value=""" & _galleryinfo.ID.ToString() & """>" & Dalvitix.Common.Functions.Current.XmlEncode(_galleryinfo.Name) & "</option>"
                Else
                    _gallerytree &= "<option value=""" & _galleryinfo.ID.ToString() & """>" & Dalvitix.Common.Functions.Current.XmlEncode(_galleryinfo.Name) & "</option>"
                End If
            Next
        End If

        ' An empty string is set when listing fails or there are no galleries, so the template
        ' always gets this attribute.
        _template.SetAttribute("optiongallery", _gallerytree)

        _template.SetAttribute("admin", Admin)
        _template.SetAttribute("blog", Blog)
        _template.SetAttribute("container", Container)

        context.Response.Write(_template.ToString())
        System_Terminate()
    End Sub
End Class




Public Class Gallery_View
    Inherits BasePage
    ''' <summary>
    ''' Builds the same page as Gallery_Sort with the same admin_gallery_sort template. It uses its
    ''' own menu entry, title and paging URL, and sets no PostGUID filter.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CompressionPage()
        CheckLogin(True)
        LoadMenu("gallery", "gallery_view")
        Dim _template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_gallery_sort")
        Dim _galleryuploads As New List(Of Dictionary(Of String, Object))
        Dim _data As New Dictionary(Of String, Object)
        Dim _uploadlist As Dalvitix.Core.UploadList = Container.GetUploadList()

        Blog("title") = Blog("name") & " &raquo; 图片整理"
        Blog("footer") &= "<!-- " & Container.QueryCount.ToString() & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
        Admin("title") = "所有相册里的图片"

        '传入分页设置
        _data.Add("Page", context.Request.QueryString("page"))
        _data.Add("PageSize", Container.Config("SITE_MANAGE_COUNT").Value)
        _data.Add("IsThumb", True)
        ' Without a PostGUID key, the upload list is not limited to images lacking a gallery, as
        ' it is on the sort page.
        _data.Add("UrlRegex", "{%HostDirectory%}admin/gallery_view.aspx?page={%Page%}")
        If _uploadlist.List(_data) Then
            Dim _odd As Boolean = False
            For Each _uploadinfo As Dalvitix.Core.Upload In _uploadlist.Items
                Dim _upload As New Dictionary(Of String, Object)
                _upload.Add("id", _uploadinfo.ID)
                _upload.Add("odd", _odd)
                _upload.Add("url", _uploadinfo.Url)
                _upload.Add("originalname", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.OriginalName))
                _upload.Add("title", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.Title))
                _upload.Add("size", _uploadinfo.SizeText)
                _upload.Add("intro", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.Intro))
                _upload.Add("name", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.Name))
                _upload.Add("author", Dalvitix.Common.Functions.Current.XmlEncode(Container.Users(_uploadinfo.UserGUID).Name))
                _upload.Add("editurl", Blog("adminurl") & "upload_info.aspx?id=" & _uploadinfo.ID.ToString())
                _upload.Add("delurl", Blog("adminurl") & "upload_del.aspx?id=" & _uploadinfo.ID.ToString())
                _upload.Add("date", Dalvitix.Common.Functions.Current.XmlEncode(_uploadinfo.CreateTime.ToString("d")))
                _galleryuploads.Add(_upload)
                _odd = Not _odd
            Next
            _template.SetAttribute("uploads", _galleryuploads)
        End If
        _template.SetAttribute("pagebar", _uploadlist.PageBar)

        Dim _gallerytree As String = String.Empty
        Dim _gallerylist As GalleryList = Container.GetGalleryList()
        If _gallerylist.List() Then
            For Each _galleryinfo As Gallery In _gallerylist.Items
                ' The default gallery is preselected here too, so the same template behaves the
                ' same way on both pages.
                If _galleryinfo.GUID = New System.Guid(Container.Config("SITE_DEFAULT_GALLERY").Value) Then
                    _gallerytree &= "<option selected=""selected"" value=""" & _galleryinfo.ID.ToString() & """>" & Dalvitix.Common.Functions.Current.XmlEncode(_galleryinfo.Name) & "</option>"
                Else
                    _gallerytree &= "<option value=""" & _galleryinfo.ID.ToString() & """>" & Dalvitix.Common.Functions.Current.XmlEncode(_galleryinfo.Name) & "</option>"
                End If
            Next
        End If

        _template.SetAttribute("optiongallery", _gallerytree)

        _template.SetAttribute("admin", Admin)
        _template.SetAttribute("blog", Blog)
        _template.SetAttribute("container", Container)

        context.Response.Write(_template.ToString())
        System_Terminate()
    End Sub
End Class

Public Class Gallery_Save
    Inherits BasePage
    ''' <summary>
    ''' Creates or edits a gallery from the posted form. It handles the sort, remove and del lists
    ''' in that order, then the gallery's own fields, and saves every gallery whose image set
    ''' changed.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CheckLogin(True)

        Dim _gallery As Gallery, _sortlist As String, _removelist As String, _dellist As String
        ' Each list holds upload IDs parsed from one comma-separated form field.
        Dim _sortuploadidlist As New List(Of Integer), _removeuploadidlist As New List(Of Integer), _deluploadidlist As New List(Of Integer)
        Dim _galleries As List(Of Gallery)
        ' Keyed by GUID so that each affected gallery is collected once, however many moved images
        ' it had.
        Dim _changedgalleries As New Dictionary(Of System.Guid, Gallery)
        ' CInt gives 0 for a missing id as well as for "0", so both cases create a new gallery.
        If CInt(context.Request.Form("id")) = 0 Then
            _gallery = Container.NewGallery()
        Else
            '从数据库加载
            _gallery = Container.GetGalleryList.Load(CInt(context.Request.Form("id")))
        End If

        ' GetValues is used only to test whether the field was posted. Form("sort") joins repeated
        ' values with commas, so the split below handles both forms.
        If Not IsNothing(context.Request.Form.GetValues("sort")) Then
            _sortlist = context.Request.Form("sort")
            ' Pieces are trimmed and blanks skipped. For example, "3, 7,,9" gives 3, 7 and 9. A
            ' piece that is not a number makes CInt throw.
            For Each _uploadidtext As String In _sortlist.Split(",")
                _uploadidtext = Trim(_uploadidtext)
                If Not String.IsNullOrEmpty(_uploadidtext) Then
                    _sortuploadidlist.Add(CInt(_uploadidtext))
                End If
            Next
            If _sortuploadidlist.Count > 0 Then
                Dim _sortuploadlist As New List(Of Dalvitix.Core.Upload)
                ' Images are moved only into a gallery that already has an ID, so a new gallery
                ' gets no images during the save that creates it.
                If _gallery.ID > 0 Then
                    For Each _uploadid As Integer In _sortuploadidlist
                        ' IDs that load as Nothing are dropped without notice.
                        Dim _uploadinfo As Dalvitix.Core.Upload = Container.GetUploadList.Load(_uploadid)
                        If Not IsNothing(_uploadinfo) Then
                            _sortuploadlist.Add(_uploadinfo)
                        End If
                    Next

                    For Each _upload As Dalvitix.Core.Upload In _sortuploadlist
                        ' The image's current gallery is recorded before PostGUID is overwritten,
                        ' so the gallery it leaves is saved as well. If Load returns Nothing for
                        ' that GUID, no gallery is recorded.
                        If Not _changedgalleries.ContainsKey(_upload.PostGUID) Then
                            Dim _oldgallery As Gallery = Container.GetGalleryList.Load(_upload.PostGUID)
                            If Not IsNothing(_oldgallery) Then
                                _changedgalleries.Add(_oldgallery.GUID, _oldgallery)
                            End If
                        End If
                        ' Each image is written back one at a time as it is moved.
                        _upload.PostGUID = _gallery.GUID
                        Container.GetUploadList.Update(_upload.ID, _upload)
                    Next

                    ' The target gallery is added last, as the object edited on this request,
                    ' unless a stored copy with the same GUID was already recorded.
                    If Not _changedgalleries.ContainsKey(_gallery.GUID) Then
                        _changedgalleries.Add(_gallery.GUID, _gallery)
                    End If


                End If
            End If
        End If
        ' Works like the sort step, but each listed image is detached by giving it Guid.Empty,
        ' which puts it back on the sort page.
        If Not IsNothing(context.Request.Form.GetValues("remove")) Then
            _removelist = context.Request.Form("remove")
            For Each _uploadidtext As String In _removelist.Split(",")
                _uploadidtext = Trim(_uploadidtext)
                If Not String.IsNullOrEmpty(_uploadidtext) Then
                    _removeuploadidlist.Add(CInt(_uploadidtext))
                End If
            Next
            If _removeuploadidlist.Count > 0 Then
                Dim _removeuploadlist As New List(Of Dalvitix.Core.Upload)
                If _gallery.ID > 0 Then
                    For Each _uploadid As Integer In _removeuploadidlist
                        Dim _uploadinfo As Dalvitix.Core.Upload = Container.GetUploadList.Load(_uploadid)
                        If Not IsNothing(_uploadinfo) Then
                            _removeuploadlist.Add(_uploadinfo)
                        End If
                    Next

                    ' The gallery an image leaves is recorded, but no target gallery is added,
                    ' because detached images belong to none.
                    For Each _upload As Dalvitix.Core.Upload In _removeuploadlist
                        If Not _changedgalleries.ContainsKey(_upload.PostGUID) Then
                            Dim _oldgallery As Gallery = Container.GetGalleryList.Load(_upload.PostGUID)
                            If Not IsNothing(_oldgallery) Then
                                _changedgalleries.Add(_oldgallery.GUID, _oldgallery)
                            End If
                        End If
                        _upload.PostGUID = Guid.Empty
                        Container.GetUploadList.Update(_upload.ID, _upload)
                    Next
                End If
            End If
        End If
        ' Images in del go to DelImages, which returns the galleries to be saved afterwards. Those
        ' are merged into the same map.
        If Not IsNothing(context.Request.Form.GetValues("del")) Then
            _dellist = context.Request.Form("del")
            For Each _uploadidtext As String In _dellist.Split(",")
                _uploadidtext = Trim(_uploadidtext)
                If Not String.IsNullOrEmpty(_uploadidtext) Then
                    _deluploadidlist.Add(CInt(_uploadidtext))
                End If
            Next
            ' An ID named in more than one list is handled by each step in turn, so a sorted image
            ' can then be removed or deleted.
            If _deluploadidlist.Count > 0 Then
                Dim _deluploadlist As New List(Of Dalvitix.Core.Upload)
                If _gallery.ID > 0 Then
                    For Each _uploadid As Integer In _deluploadidlist
                        Dim _uploadinfo As Dalvitix.Core.Upload = Container.GetUploadList.Load(_uploadid)
                        If Not IsNothing(_uploadinfo) Then
                            _deluploadlist.Add(_uploadinfo)
                        End If
                    Next
                    _galleries = DelImages(_deluploadlist)
                    For Each _g As Gallery In _galleries
                        If Not _changedgalleries.ContainsKey(_g.GUID) Then
                            _changedgalleries.Add(_g.GUID, _g)
                        End If
                    Next
                End If
            End If
        End If


        If Not IsNothing(context.Request.Form.GetValues("name")) Then
            ' The name is trimmed, but intro is stored exactly as posted.
            _gallery.Name = Trim(context.Request.Form("name"))
        End If
        If Not IsNothing(context.Request.Form.GetValues("intro")) Then
            _gallery.Intro = context.Request.Form("intro")
        End If

        '只有编辑文章的时候才会设置文章状态
        If CInt(context.Request.Form("id")) <> 0 Then
            If Not IsNothing(context.Request.Form.GetValues("status")) Then
                _gallery.Status = PostStatus.Draft
            Else
                _gallery.Status = PostStatus.[Public]
            End If
        End If

        ' An empty cover value falls back to coverid. Both go through CInt, so non-numeric text
        ' throws.
        If Not IsNothing(context.Request.Form.GetValues("cover")) Then
            If String.IsNullOrEmpty(context.Request.Form("cover")) Then
                _gallery.CoverID = CInt(context.Request.Form("coverid"))
            Else
                _gallery.CoverID = CInt(context.Request.Form("cover"))
            End If
            ' A cover change marks the gallery as changed so that it reaches SaveGallerys in the
            ' edit path.
            If Not _changedgalleries.ContainsKey(_gallery.GUID) Then
                _changedgalleries.Add(_gallery.GUID, _gallery)
            End If
        End If

        ' Checkbox handling: only presence matters, so an unchecked box clears IsClose.
        If Not IsNothing(context.Request.Form.GetValues("isclose")) Then
            _gallery.IsClose = True
        Else
            _gallery.IsClose = False
        End If

        Dim _date As Date
        ' Date and time are joined with a space and parsed together. If parsing fails, CreateTime
        ' keeps its loaded or default value.
        If Not IsNothing(context.Request.Form.GetValues("date")) AndAlso Date.TryParse(context.Request.Form("date") & " " & context.Request.Form("time"), _date) Then
            '设置创建时间
            _gallery.CreateTime = _date
        End If
        ' ModifiTime is updated on every save, even when nothing else changed.
        _gallery.ModifiTime = DateTime.Now

        ' ID still being 0 means this is a new gallery, because the move steps were skipped for
        ' it. Only the gallery itself is inserted.
        If _gallery.ID = 0 Then
            '新文章
            Container.GetGalleryList.InsertorUpdate(_gallery)
            context.Session("succeedtip") = "相册新建成功"
        Else
            Dim _gallerylist As New List(Of Gallery)
            ' In the edit path only galleries collected in _changedgalleries reach SaveGallerys.
            ' The edited gallery is among them only if a sort or cover step added it.
            For Each _changedgallery As Gallery In _changedgalleries.Values
                ' Skips null entries even though only non-null galleries were added above.
                If Not IsNothing(_changedgallery) Then
                    _gallerylist.Add(_changedgallery)
                End If
            Next
            ' The collected galleries go through CountGallery, and its result is saved in one
            ' SaveGallerys call.
            SaveGallerys(CountGallery(_gallerylist))
            ' The number reported is how many galleries were collected, not how many images moved.
            context.Session("succeedtip") = "相册保存成功,受影响相册" & _gallerylist.Count.ToString() & "篇"

        End If
        ' The statistics module is rebuilt and saved on both the new and edit paths.
        SaveModules(BuildModules(New Guid() {Container.Modules("statistics").GUID}))

        System_Terminate()
        ' Terminate comes first because a Redirect with True ends the request before any later
        ' line could run.
        context.Response.Redirect(Referrer("gallery_list.aspx"), True)
    End Sub
End Class

End Namespace
