Imports System.Collections.Generic
Imports System.Web
Imports Antlr.StringTemplate
Imports Antlr.StringTemplate.Language

Imports Dalvitix.Common
Imports Dalvitix.Core
Imports PageValue = System.Collections.Generic.Dictionary(Of String, Object)

Namespace Admin
''' <summary>
''' Lists attachments for the admin one page at a time. The query string can add a search term under
''' "s" and a page number under "page".
''' </summary>
Public Class Upload_List
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        System_Initialize()
        CompressionPage()                           '开启页面缓冲

        '检测用户是否登陆
        CheckLogin(True)

        If IsNothing(context.Request.QueryString.GetValues("s")) Then
            Me.LoadMenu("content", "content_upload_list")
        Else
            Me.LoadMenu("content", "")
        End If


        Dim stemplate As StringTemplate = AdminSTG.GetTemplateDefinition("admin_upload_list")
        Dim items As New List(Of PageValue)
        Dim item As New PageValue
        Dim uploads As UploadList = Container.GetUploadList
        Blog.Item("title") = Blog.Item("name") & " &raquo; 附件管理"

        Dim odd As Boolean

        ' The query count and run time are read at this point. Queries made later, such as the
        ' list load below, are not included in the footer comment.
        Blog.Item("footer") = Blog.Item("footer") + "<!-- " & Container.QueryCount.ToString() & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"

        Admin.Item("title") = "附件管理"


        ' Here item holds the paging and filter arguments for uploads.List. Page is passed as the
        ' raw query text, and PageSize comes from the SITE_MANAGE_COUNT setting.
        item.Add("Page", context.Request.QueryString("page"))
        item.Add("PageSize", Container.Config("SITE_MANAGE_COUNT").Value)
        item.Add("IsThumb", False)
        If String.IsNullOrEmpty(context.Request.QueryString("s")) = False Then
            item.Add("Search", context.Request.QueryString("s"))
            ' UrlRegex is the link pattern for the page bar, with {%HostDirectory%} and {%Page%}
            ' left as placeholders. The search term is URL-encoded and joined with "&amp;" because
            ' the link ends up in HTML.
            item.Add("UrlRegex", "{%HostDirectory%}admin/upload_list.aspx?page={%Page%}&amp;s=" & HttpUtility.UrlEncode(context.Request.QueryString("s")))
        Else
            item.Add("UrlRegex", "{%HostDirectory%}admin/upload_list.aspx?page={%Page%}")
        End If

        ' Rows are built only when List returns True. Otherwise "posts" is never set, while the
        ' page bar and the other attributes are still passed to the template. The item variable is
        ' reused and gets a new dictionary for each row.
        If uploads.List(item) = True Then
            odd = False
            For Each upload As Upload In uploads.Items
                item = New PageValue
                item.Add("id", upload.ID)
                ' The odd flag flips after each row, giving False, True, False and so on, so rows
                ' can alternate in style.
                item.Add("odd", odd)
                item.Add("url", upload.Url)
                item.Add("sizetext", upload.SizeText)
                item.Add("size", upload.Size)
                item.Add("link", Functions.Current.XmlEncode(upload.Link))
                item.Add("extension", upload.Extension)
                item.Add("contenttype", upload.ContentType)
                item.Add("originalname", Functions.Current.XmlEncode(upload.OriginalName))
                item.Add("title", Functions.Current.XmlEncode(upload.FileName))
                item.Add("original", Functions.Current.XmlEncode(upload.OriginalName))
                ' The author name is looked up by the upload's user GUID. Text fields are
                ' XML-encoded, while url, extension and content type are passed through unchanged.
                item.Add("author", Functions.Current.XmlEncode(Container.Users(upload.UserGUID).Name))

                item.Add("delurl", Blog.Item("adminurl") & "upload_del.aspx?id=" & upload.ID.ToString())
                item.Add("editurl", Blog.Item("adminurl") & "upload_info.aspx?id=" & upload.ID.ToString())

                ' The "d" format gives the short date pattern of the current culture.
                item.Add("date", Functions.Current.XmlEncode(upload.CreateTime.ToString("d")))
                item.Add("type", upload.Type)
                items.Add(item)
                odd = Not odd
            Next
            stemplate.SetAttribute("posts", items)
        End If


        stemplate.SetAttribute("pagebar", uploads.PageBar)
        stemplate.SetAttribute("admin", Admin)
        stemplate.SetAttribute("blog", Blog)
        stemplate.SetAttribute("container", Container)
        context.Response.Write(stemplate.ToString())
        System_Terminate()
    End Sub


End Class
End Namespace
