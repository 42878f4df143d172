Imports System.Data.SqlClient
Imports Dalvitix.Core
Imports Dalvitix.Common
Namespace Admin
''' <summary>
''' Admin page for configuring sidebar widgets of the theme named by the id query value.
''' </summary>
Public Class Theme_Widget
    Inherits BasePage
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()
        Me.CompressionPage()

        Me.CheckLogin(True)

        ' The theme_widget menu item is selected only when the theme being configured is the
        ' active site theme.
        If String.Compare(context.Request.QueryString("id").ToLower, Container.Config("SITE_THEME").Value.ToLower) = 0 Then
            Me.LoadMenu("theme", "theme_widget")
        Else
            Me.LoadMenu("theme", "")
        End If

        Dim tpl As Antlr.StringTemplate.StringTemplate
        tpl = AdminSTG.GetTemplateDefinition("admin_theme_widget")

        Blog("title") = Blog("name") & " &raquo; 配置主题侧栏"
        Blog("footer") = Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString & " queries. " & Me.Container.StopWatch.RunTime & " millisecond. -->"

        Admin("title") = "配置主题侧栏"

        Dim _theme As Theme = New Theme(Container)

        ' GetTemplates runs after Load and before WidgetsCount is read below.
        _theme.Load(My.Computer.FileSystem.GetDirectoryInfo(Container.MapPath("~\themes\") & context.Request.QueryString("id")))
        _theme.GetTemplates()
        ' A theme with no version is shown as "1.0".
        If String.IsNullOrEmpty(_theme.Version) = True Then _theme.Version = "1.0"
        Dim widget1 As Boolean = False
        Dim widget2 As Boolean = False
        Dim widget3 As Boolean = False
        Dim widget4 As Boolean = False
        Dim widget5 As Boolean = False
        ' Each flag is set by a threshold. A WidgetsCount of 3 sets widget1 to widget3 True and
        ' leaves widget4 and widget5 False. Counts above 5 still yield only five flags.
        If _theme.WidgetsCount > 0 Then widget1 = True
        If _theme.WidgetsCount > 1 Then widget2 = True
        If _theme.WidgetsCount > 2 Then widget3 = True
        If _theme.WidgetsCount > 3 Then widget4 = True
        If _theme.WidgetsCount > 4 Then widget5 = True

        tpl.SetAttribute("widget1", widget1)
        tpl.SetAttribute("widget2", widget2)
        tpl.SetAttribute("widget3", widget3)
        tpl.SetAttribute("widget4", widget4)
        tpl.SetAttribute("widget5", widget5)

        tpl.SetAttribute("modules", Modules)

        tpl.SetAttribute("admin", Admin)
        tpl.SetAttribute("blog", Blog)
        tpl.SetAttribute("container", Container)
        context.Response.Write(tpl.ToString())

        Me.System_Terminate()
    End Sub

End Class
End Namespace
