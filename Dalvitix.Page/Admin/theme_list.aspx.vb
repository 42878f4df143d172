Imports System.Data.SqlClient
Imports Dalvitix.Core
Imports Dalvitix.Common
Imports Dalvitix.Common.Functions
Namespace Admin
''' <summary>
''' Admin page that lists every folder under ~\themes as a theme and sets the site's active theme
''' apart from the rest.
''' </summary>
Public Class Theme_List
    Inherits BasePage
    ''' <summary>
    ''' Renders admin_theme_list; the active theme reaches the template as "now" and each other
    ''' theme as one entry of "themes".
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()
        Me.CompressionPage()

        Me.CheckLogin(True)

        Me.LoadMenu("theme", "theme_list")

        Dim tpl As Antlr.StringTemplate.StringTemplate
        tpl = AdminSTG.GetTemplateDefinition("admin_theme_list")

        Dim now As Dictionary(Of String, Object)
        Dim themes As New List(Of Dictionary(Of String, Object))

        ' Starts out empty, so if no folder's slug matches SITE_THEME the template still receives
        ' an empty "now" rather than Nothing.
        now = New Dictionary(Of String, Object)

        Blog("title") = Blog("name") & " &raquo; 主题管理"
        ' Query count and run time are read at this point, so work done later in this request is
        ' not counted in the HTML comment.
        Blog("footer") = Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString & " queries. " & Me.Container.StopWatch.RunTime & " millisecond. -->"

        Admin("title") = "主题管理"

        ' Keyed by SlugName, so Add throws if two folders load with the same slug.
        Dim themesBySlug As New Dictionary(Of String, Theme)

        For Each themeDirectory As String In My.Computer.FileSystem.GetDirectories(Container.MapPath("~\themes"))
            Dim _theme As Theme = New Theme(Container)

            _theme.Load(My.Computer.FileSystem.GetDirectoryInfo(themeDirectory))
            themesBySlug.Add(_theme.SlugName, _theme)
        Next

        For Each _theme As Theme In themesBySlug.Values
            Dim _now As Dictionary(Of String, Object)
            _now = New Dictionary(Of String, Object)
            _now.Add("url", _theme.Url.XmlEncode)
            _now.Add("name", _theme.Name.XmlEncode)
            _now.Add("id", _theme.SlugName)
            _now.Add("intro", _theme.Intro)
            _now.Add("author", _theme.Author.XmlEncode)
            ' The slug is URL-encoded for the edit, delete, switch and export links, so a slug
            ' containing a space or "&" still arrives as a single id value.
            _now.Add("editurl", Blog("adminurl") & "theme_edit.aspx?id=" & context.Server.UrlEncode(_theme.SlugName))
            _now.Add("delurl", Blog("adminurl") & "theme_del.aspx?id=" & context.Server.UrlEncode(_theme.SlugName))
            _now.Add("switchurl", Blog("adminurl") & "theme_switch.aspx?id=" & context.Server.UrlEncode(_theme.SlugName))
            _now.Add("exporturl", Blog("adminurl") & "theme_export.aspx?id=" & context.Server.UrlEncode(_theme.SlugName))
            _now.Add("createtime", _theme.CreateTime.ToString("d").XmlEncode)
            _now.Add("modifitime", _theme.ModifiTime.ToString("d").XmlEncode)


            ' Case-insensitive match against SITE_THEME, so a folder slug "Default" matches a
            ' config value "default"; if more than one slug matched, the last one visited would
            ' end up in "now".
            If String.Compare(_theme.SlugName.ToLower, Container.Config.Item("SITE_THEME").Value.ToLower) = 0 Then
                now = _now
            Else
                themes.Add(_now)
            End If
        Next

        tpl.SetAttribute("now", now)
        tpl.SetAttribute("themes", themes)

        tpl.SetAttribute("admin", Admin)
        tpl.SetAttribute("blog", Blog)
        tpl.SetAttribute("container", Container)
        context.Response.Write(tpl.ToString())

        Me.System_Terminate()
    End Sub

End Class
End Namespace
