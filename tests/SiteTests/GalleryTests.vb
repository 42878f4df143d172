Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Uploads and their thumbnails, galleries in the admin, and the public gallery pages.</summary>
<Collection("Site")>
Public Class GalleryTests
    Inherits SiteVisit

    ''' <summary>
    ''' The base class keeps the shared site; the Admin and Visitor browsers and the Link and Id
    ''' helpers used below come from it, so every test here runs against one installed site and sees
    ''' content left by other tests.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    ''' <summary>A PNG image of the size, in one colour.</summary>
    Private Shared Function Picture(ByVal width As Integer, ByVal height As Integer) As Byte()
        ' The Graphics object is disposed before Save so the drawing is finished, and Clear fills
        ' every pixel, so the result is a one-colour image of exactly the requested size.
        Using image As New Bitmap(width, height), stream As New MemoryStream
            Using canvas = Graphics.FromImage(image)
                canvas.Clear(Color.SeaGreen)
            End Using
            ' The upload is a PNG while the server's thumbnails come back as JPEG, which lets the
            ' tests tell an original from its thumbnail by the .png or .jpg ending.
            image.Save(stream, Imaging.ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>Sends the file from the upload list, into the gallery when one is given.</summary>
    Private Sub Send(ByVal name As String, ByVal content() As Byte, Optional ByVal gallery As String = "")
        ' The list page is opened first, as an admin would before sending a file; the later
        ' success tips are read from this same list page.
        Admin.Get("admin/upload_list.aspx")
        ' The gallery id travels as an extra form field next to the file; with no gallery an empty
        ' field string is passed, so the file is uploaded outside any gallery.
        Admin.Upload("admin/upload_send.aspx", "file", name, content, If(gallery = "", "", "id=" & gallery))
    End Sub

    <Fact>
    Public Sub FilesAndImagesAreUploadedWithThumbnails()
        ' A plain text upload has no thumbnail; the list must show the success tip, and the stored
        ' file must be served byte for byte to an anonymous visitor.
        Send("brewing-notes.txt", Encoding.UTF8.GetBytes("steep for three minutes"))
        Dim list = Admin.Get("admin/upload_list.aspx").Body
        Assert.Contains("<div class=""succeedtip"">附件上传成功</div>", list)
        Dim notes = Link(list, "brewing-notes.txt")
        Assert.Equal("steep for three minutes", Visitor.Get(notes).Body)

        ' A 400 by 300 image should get a 200 by 150 thumbnail: both sides are halved, which keeps
        ' the 4:3 shape.
        Send("wide-leaf.png", Picture(400, 300))
        Dim popup = Admin.Get("admin/upload_form.aspx").Body
        ' The popup prints an insertable img snippet HTML-escaped, hence the &lt; and &quot; in
        ' the pattern; group 1 is the thumbnail path after the site URL, which Visitor.Get takes
        ' as a relative path.
        Dim thumbnail = Regex.Match(popup, "&lt;img src=&quot;" & Regex.Escape(Site.Url) & "([^&]+\.jpg)&quot; alt=&quot;wide-leaf.png&quot;").Groups(1).Value
        Using small = Image.FromStream(New MemoryStream(Visitor.Get(thumbnail).Bytes))
            ' The Guid is compared because RawFormat returns its own ImageFormat instance, not the
            ' shared Jpeg one.
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, small.RawFormat.Guid)
            Assert.Equal(New Size(200, 150), small.Size)
        End Using

        ' A zero-byte file and a post with no file at all must both get the same refusal, so an
        ' empty upload counts as no upload.
        Assert.Contains("请上传文件", Admin.Upload("admin/upload_send.aspx", "file", "empty.txt", New Byte() {}).Body)
        Assert.Contains("请上传文件", Admin.Post("admin/upload_send.aspx", "id=").Body)
    End Sub

    <Fact>
    Public Sub UploadListSearchesAndThePopupShowsItsViews()
        Send("oolong-label.png", Picture(120, 80))
        Send("puer-label.png", Picture(120, 80))
        ' The s parameter filters the list by name: only the oolong label may appear, not the puer
        ' one uploaded just before.
        Dim found = Admin.Get("admin/upload_list.aspx?s=oolong").Body
        Assert.Contains(">oolong-label.png</a>", found)
        Assert.DoesNotContain("puer-label.png", found)

        ' The popup has three views: a linked list, a gallery of escaped img snippets, and an HTML
        ' view inside a textarea.
        Assert.Contains(">oolong-label.png</a>", Admin.Get("admin/upload_form.aspx?view=list").Body)
        Assert.Contains("alt=&quot;oolong-label.png&quot;", Admin.Get("admin/upload_form.aspx?view=gallery").Body)
        Assert.Contains("<textarea", Admin.Get("admin/upload_form.aspx?view=html").Body)
    End Sub

    <Fact>
    Public Sub UploadInfoIsSavedAndDeletingRemovesTheFiles()
        Send("tea-field.png", Picture(300, 300))
        ' Group 1 is the file's path below the site URL and group 2 its id, taken from the first
        ' upload_info link after the name; without Singleline the dot does not cross line breaks,
        ' so both must sit on one line of the list.
        Dim row = Regex.Match(Admin.Get("admin/upload_list.aspx?s=tea-field").Body, "<a href=""" & Regex.Escape(Site.Url) & "([^""]+)"">tea-field.png</a>.*?upload_info.aspx\?id=(\d+)")
        Dim id = row.Groups(2).Value
        Admin.Get("admin/upload_info.aspx?id=" & id)
        ' The save form names its fields upload_info_*; the info page opened next must show the
        ' success tip and the new name.
        Admin.Post("admin/upload_save.aspx", "upload_info_id=" & id & "&upload_info_name=Tea field&upload_info_intro=Morning light")
        Dim info = Admin.Get("admin/upload_info.aspx?id=" & id).Body
        Assert.Contains("<div class=""succeedtip"">附件信息修改成功</div>", info)
        Assert.Contains("value=""Tea field""", info)

        ' The original's path on disk is the site root joined with the path from its link; the
        ' JPEG count in its folder is taken before deleting.
        Dim original = Path.Combine(Site.Root, row.Groups(1).Value)
        Dim thumbnails = Directory.GetFiles(Path.GetDirectoryName(original), "*.jpg").Length
        Assert.True(File.Exists(original))
        Admin.Get("admin/upload_list.aspx")
        Admin.Get("admin/upload_del.aspx?id=" & id)
        Assert.Contains("附件删除成功", Admin.Get("admin/upload_list.aspx").Body)
        Assert.False(File.Exists(original))
        ' Exactly one JPEG, the thumbnail, must disappear with the original; a count is compared
        ' rather than a name because other uploads may keep their thumbnails in the same folder.
        Assert.Equal(thumbnails - 1, Directory.GetFiles(Path.GetDirectoryName(original), "*.jpg").Length)
    End Sub

    <Fact>
    Public Sub GalleriesAreMadeFilledSortedAndDeleted()
        Admin.Get("admin/gallery_edit.aspx")
        ' An id of 0 creates a new gallery, and empty date and time fields are accepted.
        Admin.Post("admin/gallery_save.aspx", "id=0&name=First Flush&intro=Spring leaves&date=&time=")
        Assert.Contains("<div class=""succeedtip"">相册新建成功</div>", Admin.Get("admin/gallery_list.aspx").Body)
        ' Id looks up the gallery's id in the admin list by its name; the later check that it is
        ' gone relies on it returning an empty string when no row matches.
        Dim gallery = Id("admin/gallery_list.aspx", "First Flush")
        ' A gallery without images has no cover to show.
        Assert.DoesNotContain("src=""""", Admin.Get("admin/gallery_list.aspx").Body)
        ' The public gallery list must also print no empty img source for the empty gallery.
        Assert.DoesNotContain("src=""""", Visitor.Get("cmd/gallery_list.ashx?page=default").Body)
        ' Uploading into the gallery raises the count shown after its name in the list from none
        ' to 1.
        Send("flush.png", Picture(260, 200), gallery)
        Assert.Contains(">First Flush</a> (1)", Admin.Get("admin/gallery_list.aspx").Body)

        Dim edit = Admin.Get("admin/gallery_edit.aspx?id=" & gallery).Body
        ' The edit form offers every image of the gallery as a cover radio button carrying the
        ' image id; with a single image the first match is that image.
        Dim image = Regex.Match(edit, "name=""cover"" value=""(\d+)""").Groups(1).Value
        ' Posting the image id as cover and 0 as coverid makes that image the cover.
        Admin.Post("admin/gallery_save.aspx", "id=" & gallery & "&name=First Flush&intro=Spring leaves&cover=" & image & "&coverid=0&date=&time=")
        ' Renamed alone, as the form posts it when no other cover is picked.
        edit = Admin.Get("admin/gallery_edit.aspx?id=" & gallery).Body
        ' Once a cover is set, the form checks the empty cover option and puts the current cover's
        ' id in coverid, so a plain save posts cover empty and coverid set.
        Assert.Contains("name=""cover"" value="""" checked=""checked""", edit)
        Dim cover = Regex.Match(edit, "name=""coverid"" value=""(\d+)""").Groups(1).Value
        Assert.Equal(image, cover)
        ' Only the name and intro change here; the cover is kept through coverid, as the following
        ' edit form shows.
        Admin.Post("admin/gallery_save.aspx", "id=" & gallery & "&name=Second Flush&intro=Summer leaves&cover=&coverid=" & cover & "&date=&time=")
        Assert.Contains("name=""name"" value=""Second Flush""", Admin.Get("admin/gallery_edit.aspx?id=" & gallery).Body)

        Admin.Get("admin/gallery_list.aspx")
        ' The list page is visited first so the default-gallery tip is read from it afterwards.
        Admin.Get("admin/gallery_setdefault.aspx?id=" & gallery)
        Dim list = Admin.Get("admin/gallery_list.aspx").Body
        Assert.Contains("<div class=""succeedtip"">Second Flush已设置为默认相册</div>", list)
        ' The negative lookahead takes the first gallery link whose text is not Second Flush, and
        ' the default is handed to it before this gallery is deleted further down.
        Dim others = Regex.Match(list, "gallery_edit.aspx\?id=(\d+)"">(?!Second Flush)").Groups(1).Value
        Admin.Get("admin/gallery_setdefault.aspx?id=" & others)

        ' Posting remove with the image id takes the image out of the gallery, dropping its count
        ' to 0 and putting the image on the sort page as unsorted.
        Admin.Post("admin/gallery_save.aspx", "id=" & gallery & "&remove=" & image & "&name=Second Flush&intro=Summer leaves&date=&time=")
        Assert.Contains(">Second Flush</a> (0)", Admin.Get("admin/gallery_list.aspx").Body)
        Assert.Contains("name=""sort"" value=""" & image & """", Admin.Get("admin/gallery_sort.aspx").Body)
        ' Posting sort with the gallery id puts the image back in, so the count returns to 1 and
        ' the image leaves the sort page.
        Admin.Post("admin/gallery_save.aspx", "id=" & gallery & "&sort=" & image)
        Assert.Contains(">Second Flush</a> (1)", Admin.Get("admin/gallery_list.aspx").Body)
        Assert.DoesNotContain("name=""sort"" value=""" & image & """", Admin.Get("admin/gallery_sort.aspx").Body)
        Assert.Contains("alt=""flush.png""", Admin.Get("admin/gallery_view.aspx").Body)

        ' Deleted with more images than a page of the list holds, every one is left to sorting.
        Send("second.png", Picture(120, 100), gallery)
        ' The lookahead skips the first image's id, so this captures the id of the newly sent
        ' second image.
        Dim second = Regex.Match(Admin.Get("admin/gallery_edit.aspx?id=" & gallery).Body, "name=""cover"" value=""((?!" & image & """)\d+)""").Groups(1).Value
        ' With one item per list page, the gallery's two images span two pages; Finally restores
        ' ten per page even if the delete fails, since other tests page with that count.
        Site.Settings(Admin, "site_setting.aspx", "site_blog_list_count=1")
        Try
            Admin.Get("admin/gallery_del.aspx?id=" & gallery)
            ' The tip reports zero comments and two images affected, so both pages of images were
            ' handled.
            Assert.Contains("<div class=""succeedtip"">相册已删除,受影响评论0条,受影响图片2张</div>", Admin.Get("admin/gallery_list.aspx").Body)
        Finally
            Site.Settings(Admin, "site_setting.aspx", "site_blog_list_count=10")
        End Try
        Assert.Equal("", Id("admin/gallery_list.aspx", "Second Flush"))
        Dim sort = Admin.Get("admin/gallery_sort.aspx").Body
        ' Both images, from both pages, must be back on the sort page.
        Assert.Contains("name=""sort"" value=""" & image & """", sort)
        Assert.Contains("name=""sort"" value=""" & second & """", sort)
    End Sub

    <Fact>
    Public Sub PublicGalleryPagesShowTheImagesAndComments()
        Admin.Get("admin/gallery_edit.aspx")
        Admin.Post("admin/gallery_save.aspx", "id=0&name=Tea Garden&intro=Rows of bushes&date=&time=")
        Send("garden.png", Picture(240, 240), Id("admin/gallery_list.aspx", "Tea Garden"))

        Dim galleries = Visitor.Get("cmd/gallery_list.ashx?page=default").Body
        ' The public list shows the gallery's cover as a JPEG thumbnail, its name and its image
        ' count in parentheses.
        Assert.Matches("<img src=""[^""]+\.jpg"" alt=""Tea Garden"" /></a><br /><a [^>]+>Tea Garden</a> \(1\)", galleries)
        Dim url = Link(galleries, "Tea Garden")
        Dim gallery = Visitor.Get(url).Body
        Assert.Contains("<h2>Tea Garden</h2>", gallery)
        ' The gallery page links each full PNG in a thickbox group, with the JPEG thumbnail as the
        ' link's image.
        Assert.Matches("<a class=""thickbox"" rel=""gallery-plants"" href=""[^""]+\.png""><img src=""[^""]+\.jpg"" alt=""garden.png"" /></a>", gallery)

        ' Site.Comment posts a comment to the gallery page as the visitor; the comment must then
        ' appear in its body.
        Site.Comment(Visitor, url, "Gardener", "好漂亮的茶园")
        Assert.Contains("<div>好漂亮的茶园</div>", Visitor.Get(url).Body)
        ' An id with no gallery behind it gives a 404 instead of an empty page.
        Assert.Equal(404, Visitor.Get("cmd/gallery_single.ashx?id=999999").Status)
    End Sub
End Class
