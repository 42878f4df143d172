Imports System.Web
Imports System.Collections.Generic
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Comment_Spam
        Inherits BasePage

        Public Overloads Overrides Sub ProcessRequest(ByVal context As HttpContext)
            Call System_Initialize()
            Call CompressionPage()
            Call CheckLogin(True)

            ' GetValues returns Nothing only when the "s" key is missing, so "?s=" still selects
            ' the "content" menu even though an empty term adds no Search filter below.
            If IsNothing(context.Request.QueryString.GetValues("s")) Then
                Call LoadMenu("comment", "comment_spam")
            Else
                Call LoadMenu("content", "")
            End If

            Dim comments As Antlr.StringTemplate.StringTemplate = AdminSTG.GetTemplateDefinition("admin_comment_spam")
            Dim list As New List(Of Dictionary(Of String, Object))
            Dim data As Dictionary(Of String, Object)

            Dim spamList As CommentList = Me.Container.GetCommentList
            Blog("title") = Me.Blog("name") & " &raquo; 审核评论"
            ' The query count and elapsed time are read at this point, before the comment list is
            ' loaded, and are appended to the footer as an HTML comment.
            Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
            Me.Admin("title") = "审核评论"

            ' This dictionary holds the listing options; the same variable is then reused for each
            ' row once List has run.
            data = New Dictionary(Of String, Object)
            data.Add("Page", context.Request.QueryString("page"))
            data.Add("PageSize", Me.Container.Config("SITE_MANAGE_COUNT").Value)
            data.Add("IsSpam", True)
            If Not String.IsNullOrEmpty(context.Request.QueryString("s")) Then
                data.Add("Search", context.Request.QueryString("s"))
                ' The search term is URL-encoded and the separator is written as &amp; so the page
                ' links stay valid inside HTML; {%Page%} is filled with each page number when the
                ' page bar is built.
                data.Add("UrlRegex", "{%HostDirectory%}admin/comment_spam.aspx?page={%Page%}&amp;s=" & HttpUtility.UrlEncode(context.Request.QueryString("s")))
            Else
                data.Add("UrlRegex", "{%HostDirectory%}admin/comment_spam.aspx?page={%Page%}")
            End If
            If spamList.List(data) Then
                ' The odd flag flips after each row, so rows alternate false, true, false…
                ' starting from the first comment.
                Dim odd As Boolean = False
                Dim comment As Comment
                For Each comment In spamList.Items
                    data = New Dictionary(Of String, Object)
                    data.Add("id", comment.ID)
                    data.Add("odd", odd)
                    data.Add("url", comment.Url)
                    data.Add("viewurl", Blog("adminurl") & "comment_view.aspx?id=" & comment.ID.ToString)
                    ' Content is cut to 20 characters and the author to 16 before XML-encoding, so
                    ' the cut can never split an entity the encoder adds.
                    data.Add("content", Functions.Current.XmlEncode(Left(comment.Content, 20)))
                    data.Add("author", Functions.Current.XmlEncode(Left(comment.Name, 16)))
                    data.Add("delurl", Blog("adminurl") & "comment_del.aspx?id=" & comment.ID.ToString)
                    data.Add("disapproveurl", Blog("adminurl") & "comment_disapprove.aspx?id=" & comment.ID.ToString)
                    data.Add("approveurl", Blog("adminurl") & "comment_approve.aspx?id=" & comment.ID.ToString)
                    data.Add("date", Functions.Current.XmlEncode(comment.CreateTime.ToString("g")))
                    list.Add(data)
                    odd = (Not odd)
                Next
                ' "comments" is set only when List succeeds, but "article", "pagebar" and the
                ' shared objects are always set; when nothing is found, "article" is an empty
                ' list.
                comments.SetAttribute("comments", list)
            End If
            comments.SetAttribute("pagebar", spamList.PageBar)
            comments.SetAttribute("article", list)
            comments.SetAttribute("admin", Me.Admin)
            comments.SetAttribute("blog", Blog)
            comments.SetAttribute("container", Container)
            context.Response.Write(comments.ToString)
            Call System_Terminate()
        End Sub

    End Class
End Namespace
