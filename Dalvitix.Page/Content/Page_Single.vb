' Renders one public static page with its comments through the theme. The page is looked up by id
' or guid, and a 404 is returned when nothing matches. Otherwise the page and its comment page bar
' go to the theme template, followed by the blog data, widgets and modules, before the output is
' written.
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Content

    Public Class Page_Single
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            System_Initialize()

            CompressionPage()

            CheckLogin(False)

            Utility.Current.Trace.Write("进入page single处理程序")
            Dim stg As StringTemplate = ThemeSTG.GetInstanceOf("page")
            Dim list As PageList = Container.GetPageList
            Dim page As Dalvitix.Core.Page = Nothing
            Dim queryConditions As New Dictionary(Of String, Object)
            queryConditions.Add("Status", PostStatus.[Public])
            ' id takes precedence over guid, and anything after a "#" in the value is dropped
            ' before parsing.
            If context.Request.QueryString("id") IsNot Nothing Then
                queryConditions.Add("ID", CInt(context.Request.QueryString("id").Split("#")(0)))
            ElseIf context.Request.QueryString("guid") IsNot Nothing Then
                queryConditions.Add("GUID", New System.Guid(context.Request.QueryString("guid").Split("#")(0)))
            End If
            If list.List(queryConditions) Then
                page = list.Items(0)
                page.GetComments(CInt(context.Request.QueryString("commentspage")))
                page.Content = page.Content
                If Container.Config("SITE_COMMENT_CLOSE").Value Then page.IsClose = True
                ' A page can name its own theme template. When that name is defined, it replaces
                ' the default "page" instance, and this must happen before the attributes below
                ' are set on stg.
                If ThemeSTG.IsDefined(page.Template) Then stg = ThemeSTG.GetInstanceOf(page.Template)
                stg.SetAttribute("post", page)
                stg.SetAttribute("commentspagebar", page.CommentsPageBar)

                Blog("title") = page.Name & " &laquo; " & Blog("name")
            Else
                ' Response.End stops further processing, so nothing below runs for a missing page.
                context.Response.StatusCode = 404
                context.Response.End()
            End If

            Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
            stg.SetAttribute("blog", Blog)

            For Each entry As String In Widgets.Keys
                stg.SetAttribute(entry, Widgets(entry))
            Next

            For Each entry As String In Modules.Keys
                stg.SetAttribute(entry, Modules(entry))
            Next

            context.Response.Write(stg.ToString)

            System_Terminate()
        End Sub

    End Class

End Namespace
