Imports System.Collections.Generic
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Article_Edit
        Inherits BasePage

#Region "Method - Public"
        ''' <summary>
        ''' With an "id" query value, the page edits that stored article; without one, it fills the
        ''' same form from Container.NewArticle().
        ''' </summary>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            CompressionPage()

            CheckLogin(True)

            Dim article As Article
            Dim postTemplateData As New Dictionary(Of String, Object)

            If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
                article = Container.GetArticleList().Load(context.Request.QueryString("id"))
                ' An existing article passes an empty second menu key, while a new one passes
                ' "content_article_edit".
                LoadMenu("content", "")
            Else
                article = Container.NewArticle()
                LoadMenu("content", "content_article_edit")
            End If

            Dim catalogOptions As String = ""
            ' Each option has no value attribute, so the browser submits the catalog name as its
            ' text. Only the option whose GUID equals the article's CatalogGUID is marked
            ' selected.
            For Each catalog As Catalog In Container.Catalogs
                If article.CatalogGUID = catalog.GUID Then
                    catalogOptions = catalogOptions & "<option selected=""selected"">" & Dalvitix.Common.Functions.Current.XmlEncode(catalog.Name) & "</option>"
                Else
                    catalogOptions = catalogOptions & "<option>" & Dalvitix.Common.Functions.Current.XmlEncode(catalog.Name) & "</option>"
                End If
            Next

            ' Text fields are XML-encoded so that quotes, angle brackets and ampersands cannot
            ' break the form markup.
            postTemplateData.Add("id", Dalvitix.Common.Functions.Current.XmlEncode(article.ID.ToString))
            postTemplateData.Add("tags", Dalvitix.Common.Functions.Current.XmlEncode(article.JoinTags(",")))
            postTemplateData.Add("content", Dalvitix.Common.Functions.Current.XmlEncode(article.Content))
            postTemplateData.Add("title", Dalvitix.Common.Functions.Current.XmlEncode(article.Name))
            ' "d" and "T" are the short-date and long-time patterns of the current culture, so the
            ' date and time fields follow the server's culture.
            postTemplateData.Add("date", Dalvitix.Common.Functions.Current.XmlEncode(article.CreateTime.ToString("d")))
            postTemplateData.Add("time", Dalvitix.Common.Functions.Current.XmlEncode(article.CreateTime.ToString("T")))
            ' These values go in without encoding, keeping their own types so the template can
            ' test them directly.
            postTemplateData.Add("isclose", article.IsClose)
            postTemplateData.Add("password", article.PassWord)
            postTemplateData.Add("optioncatalog", catalogOptions)
            postTemplateData.Add("status", article.Status)
            postTemplateData.Add("istop", article.IsTop)

            Dim template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_article_edit")

            Blog("title") = Blog("name") & " &raquo; 编辑文章"

            ' The query count and run time are read at this point, so they leave out any work done
            ' after it, such as rendering the template.
            Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"

            Admin("title") = "编辑文章"
            ' Drafts get a note appended to the page title.
            If article.Status = PostStatus.Draft Then
                Admin("title") = Admin("title") & "<span class='note'>(这是一篇草稿)</span>"
            End If

            template.SetAttribute("post", postTemplateData)

            template.SetAttribute("admin", Admin)
            template.SetAttribute("blog", Blog)
            template.SetAttribute("container", Container)

            context.Response.Write(template.ToString())

            System_Terminate()
        End Sub
#End Region

    End Class
End Namespace
