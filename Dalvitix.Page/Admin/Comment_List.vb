' Renders the paged admin list of comments not flagged as spam through the admin_comment_list
' template. The query parameters page and s give the page number and an optional search, with the
' page size taken from SITE_MANAGE_COUNT. Each comment becomes a dictionary row with a shortened,
' encoded excerpt and author, its date, and links to view, delete, approve and disapprove it. The
' rows, the page bar and the shared admin, blog and container objects are then bound.
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
Public Class Comment_List
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        System_Initialize()

        CompressionPage()

        CheckLogin(True)

        ' The presence of s, even when empty, switches the menu, while the search below needs a
        ' non-empty s.
        If IsNothing(context.Request.QueryString.GetValues("s")) Then
            LoadMenu("comment", "comment_list")
        Else
            LoadMenu("content", "")
        End If

        Dim template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_comment_list")
        Dim odd As Boolean
        Dim CommentData As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Dim CommentOptions As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim cl As CommentList = Container.GetCommentList

        Blog("title") = Blog("name") & " &raquo; 评论列表"
        Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
        Admin("title") = "评论列表"

        CommentOptions.Add("Page", context.Request.QueryString("page"))
        CommentOptions.Add("PageSize", Container.Config("SITE_MANAGE_COUNT").Value)
        ' IsSpam False limits the list to comments outside moderation.
        CommentOptions.Add("IsSpam", False)

        ' The search term is URL-encoded and joined with "&amp;" because the paging URL ends up in
        ' HTML.
        If Not String.IsNullOrEmpty(context.Request.QueryString("s")) Then
            CommentOptions.Add("Search", context.Request.QueryString("s"))
            CommentOptions.Add("UrlRegex", "{%HostDirectory%}admin/comment_list.aspx?page={%Page%}&amp;s=" & System.Web.HttpUtility.UrlEncode(context.Request.QueryString("s")))
        Else
            CommentOptions.Add("UrlRegex", "{%HostDirectory%}admin/comment_list.aspx?page={%Page%}")
        End If

        ' Rows are built only when List returns True; otherwise comments stays unbound.
        If cl.List(CommentOptions) Then

            ' odd alternates for odd and even row styling, starting with odd = False.
            odd = False

            For Each com As Comment In cl.Items
                Dim dt As New Dictionary(Of String, Object)
                dt.Add("id", com.ID)
                dt.Add("odd", odd)
                dt.Add("url", com.Url)
                dt.Add("viewurl", Blog("adminurl") & "comment_view.aspx?id=" & com.ID.ToString)
                ' Text is cut before encoding, so an entity such as &amp; is never split; content
                ' keeps 20 characters and the author 16.
                dt.Add("content", Functions.Current.XmlEncode(Left(com.Content, 20)))
                dt.Add("author", Functions.Current.XmlEncode(Left(com.Name, 16)))
                dt.Add("delurl", Blog("adminurl") & "comment_del.aspx?id=" & com.ID.ToString)
                dt.Add("disapproveurl", Blog("adminurl") & "comment_disapprove.aspx?id=" & com.ID.ToString)
                dt.Add("approveurl", Blog("adminurl") & "comment_approve.aspx?id=" & com.ID.ToString)
                ' Format "g" is the culture's short date with short time.
                dt.Add("date", Functions.Current.XmlEncode(com.CreateTime.ToString("g")))
                CommentData.Add(dt)
                odd = Not odd
            Next

            template.SetAttribute("comments", CommentData)

        End If

        template.SetAttribute("pagebar", cl.PageBar)
        ' The same rows are bound again as article; when List returns False, this is the empty
        ' list.
        template.SetAttribute("article", CommentData)
        template.SetAttribute("admin", Admin)
        template.SetAttribute("blog", Blog)
        template.SetAttribute("container", Container)
        context.Response.Write(template.ToString)
        System_Terminate()

    End Sub

End Class
End Namespace
