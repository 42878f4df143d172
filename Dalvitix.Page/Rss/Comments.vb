' Produces the comments RSS feed. A channel is built from blog settings, then one item is added
' per comment from the first page of the comment list, sized by SITE_RSS_LIST_COUNT. The feed is
' written as text/xml.
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Rss

    Public Class Comments
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            CompressionPage()

            Utility.Current.Trace.Write("进入rss comment处理程序")
            Dim rss As New Dalvitix.Common.Rss
            Dim channel As New Dalvitix.Common.Rss.Channel

            channel.title = "Comments for " & Blog("name")
            channel.description = Blog("intro")
            channel.generator = Blog("product")
            channel.link = Blog("url")
            ' The channel date is the request time in UTC, formatted with the "r" pattern.
            channel.pubDate = Date.Now.ToUniversalTime.ToString("r")
            rss.AddChannel(channel)

            Dim list As CommentList = Container.GetCommentList
            Dim lst As New List(Of Comment)

            ' Only page 1 is requested, and no Status condition is passed.
            If list.List(New String() {"Page", "PageSize"}, New Object() {1, Container.Config("SITE_RSS_LIST_COUNT").Value}) Then
                For Each comment As Comment In list.Items
                    lst.Add(comment)
                Next
            End If

            For Each comment As Comment In lst
                Dim item As New Dalvitix.Common.Rss.Item
                item.title = "Comment by " & comment.Name
                item.link = comment.Url
                item.pubDate = comment.CreateTime.ToUniversalTime.ToString("r")
                item.description = comment.Content
                ' The comment URL serves as both link and item guid, so two comments with the same
                ' Url would share a guid.
                item.guid = comment.Url
                rss.AddItem(item)
            Next

            context.Response.ContentType = "text/xml"
            context.Response.Write(rss.Xml)

            System_Terminate()

        End Sub

    End Class

End Namespace
