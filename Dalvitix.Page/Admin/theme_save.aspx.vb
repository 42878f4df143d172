Imports System.Data.SqlClient
Imports Dalvitix.Core
Imports Dalvitix.Common
Namespace Admin
''' <summary>
''' Form handler that writes a theme's info fields back through SaveInfo and then redirects.
''' </summary>
Public Class Theme_Save
    Inherits BasePage
    ''' <summary>
    ''' Each field is overwritten only when the form posts it, so a partial form keeps the values
    ''' loaded from the theme folder.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()

        Me.CheckLogin(True)
        Dim _theme As Theme = New Theme(Container)

        If Not IsNothing(context.Request.Form.GetValues("id")) Then
            ' id names the folder under ~\themes; when id is absent, SaveInfo runs on a freshly
            ' constructed Theme.
            _theme.Load(My.Computer.FileSystem.GetDirectoryInfo(Container.MapPath("~\themes\") & context.Request.Form("id")))
        End If

        If Not IsNothing(context.Request.Form.GetValues("name")) Then _theme.Name = Trim$(context.Request.Form("name"))
        If Not IsNothing(context.Request.Form.GetValues("publish")) Then _theme.Publish = Trim$(context.Request.Form("publish"))
        If Not IsNothing(context.Request.Form.GetValues("intro")) Then _theme.Intro = Trim$(context.Request.Form("intro"))
        If Not IsNothing(context.Request.Form.GetValues("author")) Then _theme.Author = Trim$(context.Request.Form("author"))
        If Not IsNothing(context.Request.Form.GetValues("authoremail")) Then _theme.AuthorEmail = Trim$(context.Request.Form("authoremail"))
        If Not IsNothing(context.Request.Form.GetValues("authorurl")) Then _theme.AuthorUrl = Trim$(context.Request.Form("authorurl"))
        If Not IsNothing(context.Request.Form.GetValues("source")) Then _theme.Source = Trim$(context.Request.Form("source"))
        If Not IsNothing(context.Request.Form.GetValues("sourceurl")) Then _theme.SourceUrl = Trim$(context.Request.Form("sourceurl"))
        If Not IsNothing(context.Request.Form.GetValues("version")) Then _theme.Version = Trim$(context.Request.Form("version"))
        ' DateTime.Parse reads the text in the current culture and throws if it cannot parse it.
        If Not IsNothing(context.Request.Form.GetValues("createtime")) Then _theme.CreateTime = DateTime.Parse(Trim$(context.Request.Form("createtime")))
        ' HTML is removed after the optional overwrite, so a loaded name that was not posted is
        ' stripped as well.
        _theme.Name = Functions.Current.HtmlRemove(_theme.Name)
        ' ModifiTime is set to the current time on every save, whatever the form sends.
        _theme.ModifiTime = DateTime.Now

        _theme.SaveInfo()

        Me.SaveModules(Me.BuildModules(Container.Modules("statistics").GUID))

        context.Session("succeedtip") = "主题已保存"
        Me.System_Terminate()
        ' System_Terminate runs first because Redirect with True ends the response, and nothing
        ' after it would run.
        context.Response.Redirect(Referrer("theme_list.aspx"), True)
    End Sub

End Class
End Namespace
