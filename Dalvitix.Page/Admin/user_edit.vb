Imports System.Collections.Generic
Imports System.Web
Imports Antlr.StringTemplate
Imports Antlr.StringTemplate.Language

Imports Dalvitix.Common
Imports Dalvitix.Core
Imports PageValue = System.Collections.Generic.Dictionary(Of String, Object)

Namespace Admin
''' <summary>
''' Shows the account settings form for the logged-in user.
''' </summary>
Public Class User_Edit
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        System_Initialize()
        CompressionPage()                           '开启页面缓冲

        '检测用户是否登陆
        CheckLogin(True)

        Me.LoadMenu("user", "user_setting")

        Dim stemplate As StringTemplate = AdminSTG.GetTemplateDefinition("admin_user_edit")
        Blog.Item("title") = Blog.Item("name") & " &raquo; 帐号设置"

        ' The footer comment records the query count and elapsed time taken at this point, before
        ' the user record is loaded.
        Blog.Item("footer") = Blog.Item("footer") + "<!-- " & Container.QueryCount.ToString() & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"
        Admin.Item("title") = "帐号设置"

        ' Loads the logged-in user's record by ID. Name, NickName and Intro are then XML-encoded
        ' on this object so the form can show them within markup.
        Dim user As User = Container.GetUserList.Load(Container.User.ID)
        user.Name = Functions.Current.XmlEncode(user.Name)
        user.NickName = Functions.Current.XmlEncode(user.NickName)
        user.Intro = Functions.Current.XmlEncode(user.Intro)

        stemplate.SetAttribute("user", user)
        stemplate.SetAttribute("admin", Admin)
        stemplate.SetAttribute("blog", Blog)
        stemplate.SetAttribute("container", Container)
        context.Response.Write(stemplate.ToString())

        System_Terminate()
    End Sub


End Class
End Namespace
