' Saves one page posted from the admin editor and sends the browser back to the page list. A form
' id of 0 makes a new page through the container, and any other id loads the stored one. The
' posted fields are then copied onto that page, the page is saved, the rewrite file is rebuilt and
' the statistics module is rebuilt before the redirect.
Imports Dalvitix.Common


Namespace Admin
Public Class Page_Save
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        Call Me.System_Initialize()
        Call Me.CheckLogin(True)
        Dim page As Dalvitix.Core.Page
        If CInt(context.Request.Form("id")) = 0 Then
            page = Me.Container.NewPage()
        Else
            page = Me.Container.GetPageList().Load(CInt(context.Request.Form("id")))

        End If

        ' Each field is applied only when the form contains it, so a post that leaves one out
        ' keeps the stored value.
        If Not IsNothing(context.Request.Form.GetValues("title")) Then page.Name = Trim(context.Request.Form("title"))
        If Not IsNothing(context.Request.Form.GetValues("content")) Then page.Content = context.Request.Form("content")
        If Not IsNothing(context.Request.Form.GetValues("slugname")) Then page.SlugName = Trim(context.Request.Form("slugname"))
        If Not IsNothing(context.Request.Form.GetValues("template")) Then page.Template = Trim(context.Request.Form("template"))
        If Not IsNothing(context.Request.Form.GetValues("status")) Then page.Status = DirectCast([Enum].Parse(GetType(Dalvitix.Core.PostStatus), context.Request.Form("status")), Dalvitix.Core.PostStatus)
        ' Unlike the fields above, isclose is set on every save: True when the form holds it at
        ' all, False when it is absent.
        If Not IsNothing(context.Request.Form.GetValues("isclose")) Then
            page.IsClose = True
        Else
            page.IsClose = False
        End If
        Dim dt As DateTime
        ' The date and time fields are joined with a space and parsed as one value; if parsing
        ' fails, CreateTime keeps its old value.
        If (Not IsNothing(context.Request.Form.GetValues("date"))) AndAlso DateTime.TryParse(context.Request.Form("date") + " " + context.Request.Form("time"), dt) Then page.CreateTime = dt
        page.ModifiTime = DateTime.Now()

        Call Me.SavePages(page)
        Call Me.MakeRewriteFile()

        ' The session tip wording depends on whether the saved page is public.
        If page.Status = Dalvitix.Core.PostStatus.[Public] Then
            context.Session("succeedtip") = "页面发布成功"
        Else
            context.Session("succeedtip") = "页面保存成功"
        End If
        Call Me.SaveModules(Me.BuildModules(Me.Container.Modules("statistics").GUID))

        Call Me.System_Terminate()

        context.Response.Redirect(Me.Blog("adminurl") & "page_list.aspx", True)

    End Sub

End Class
End Namespace
