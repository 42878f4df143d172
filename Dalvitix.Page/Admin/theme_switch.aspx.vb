Imports System.Data.SqlClient
Imports Dalvitix.Core
Imports Dalvitix.Common
Namespace Admin
''' <summary>
''' Handler that makes the theme folder named by the id query value the site theme.
''' </summary>
Public Class Theme_Switch
    Inherits BasePage
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()

        Me.CheckLogin(True)
        If IsNothing(context.Request.QueryString.GetValues("id")) = False Then
            If My.Computer.FileSystem.DirectoryExists(Container.MapPath("~/themes/" & context.Request.QueryString("id"))) = True Then
                Dim _site As Site = Container.Site
                ' The id is written to the site config, to the in-memory Container.Config and,
                ' through GetSiteList.Update, to the site record.
                _site.SetConfig("SITE_THEME", context.Request.QueryString("id"))
                Container.Config("SITE_THEME").Value = context.Request.QueryString("id")
                Container.GetSiteList.Update(_site.ID, _site)
                context.Session("succeedtip") = "主题已切换,已设置为" & context.Request.QueryString("id") & "主题"
            Else
                context.Session("succeedtip") = ""
                context.Session("warntip") = "主题不存在"
            End If
            ' Both template groups are recreated and reloaded, even when the folder was missing,
            ' so later rendering uses the files of whichever theme is now set.
            ThemeSTG = New Antlr.StringTemplate.StringTemplateGroup("theme")
            AdminSTG = New Antlr.StringTemplate.StringTemplateGroup("admin")
            Me.LoadTemplateFile()
        Else
            context.Session("succeedtip") = ""
            context.Session("warntip") = "主题不存在"
        End If
        ' BuildModules is called with no GUID here, unlike the save and delete handlers.
        Me.SaveModules(Me.BuildModules())
        Me.System_Terminate()
        ' Goes straight to theme_list.aspx instead of through Referrer.
        context.Response.Redirect("theme_list.aspx", True)
    End Sub

End Class
End Namespace
