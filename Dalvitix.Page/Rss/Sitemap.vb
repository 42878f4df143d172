Namespace Rss
Public Class Sitemap
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        MyBase.System_Initialize()

        ' Compression is switched on before anything is written to the response.
        MyBase.CompressionPage()

        Dim map As Dalvitix.Common.Sitemap = New Dalvitix.Common.Sitemap()

        Dim l As Dalvitix.Core.ArticleList = Container.GetArticleList()
        l.List()
        For Each item As Dalvitix.Core.Article In l.Items
            Dim mapItem As Dalvitix.Common.Sitemap.Item = New Dalvitix.Common.Sitemap.Item()
            mapItem.loc = item.Url
            ' Creation time serves as lastmod, so later edits to an article never change its
            ' sitemap date. It is written in the W3C datetime form.
            mapItem.lastmod = item.CreateTime.ToString("yyyy-MM-ddTHH:mm:sszzz", Globalization.CultureInfo.InvariantCulture)
            map.AddItem(mapItem)
        Next item

        context.Response.ContentType = "text/xml"
        context.Response.Write(map.Xml)

        MyBase.System_Terminate()
    End Sub

End Class
End Namespace
