' Produces the main RSS feed of public articles. The channel comes from blog settings. One page of
' articles, chosen by the page query parameter and sized by SITE_RSS_LIST_COUNT, becomes the feed
' items, and the XML is written as text/xml.
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Rss

    Public Class Index
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            CompressionPage()

            Utility.Current.Trace.Write("进入rss index处理程序")
            Dim rss As New Dalvitix.Common.Rss
            Dim channel As New Dalvitix.Common.Rss.Channel

            channel.title = Blog("name")
            channel.description = Blog("intro")
            channel.generator = Blog("product")
            channel.link = Blog("url")
            channel.pubDate = Date.Now.ToUniversalTime.ToString("r")
            rss.AddChannel(channel)

            Dim list As ArticleList = Container.GetArticleList
            Dim lst As New List(Of Article)

            If list.List(New String() {"Page", "PageSize", "Status"}, New Object() {context.Request.QueryString("page"), Container.Config("SITE_RSS_LIST_COUNT").Value, PostStatus.[Public]}) Then
                For Each article As Article In list.Items
                    lst.Add(article)
                Next
            End If

            For Each article As Article In lst
                ' CheckPassword runs with an empty password before Content is read for the item
                ' description.
                article.CheckPassword(String.Empty)
                Dim item As New Dalvitix.Common.Rss.Item
                item.title = article.Name
                item.link = article.Url
                ' Item dates use the modification time, not the creation time, in RFC 822 form.
                item.pubDate = article.ModifiTime.ToUniversalTime.ToString("r")
                item.description = article.Content
                item.guid = article.Url
                ' These fallbacks keep both fields filled when possible: an untitled article uses
                ' its content as the title, and an article without content uses its name as the
                ' description. An article with both empty keeps both empty.
                If item.title = String.Empty Then item.title = article.Content
                If item.description = String.Empty Then item.description = article.Name
                rss.AddItem(item)
            Next

            context.Response.ContentType = "text/xml"
            context.Response.Write(rss.Xml)

            System_Terminate()

        End Sub

    End Class

End Namespace
