Imports System.Collections.Generic
Imports System.Web
Imports Antlr.StringTemplate
Imports Antlr.StringTemplate.Language

Imports Dalvitix.Common
Imports Dalvitix.Core
Imports PageValue = System.Collections.Generic.Dictionary(Of String, Object)

Namespace Admin
''' <summary>
''' Renders the edit form for a single attachment, which is picked by the numeric "id" in the query
''' string.
''' </summary>
Public Class Upload_Info
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        System_Initialize()
        CompressionPage()                           '开启页面缓冲

        '检测用户是否登陆
        CheckLogin(True)

        ' The id goes through CInt, so a value that isn't numeric raises a conversion error before
        ' any output is written.
        Dim upload_info As Upload = Container.GetUploadList.Load(CInt(context.Request.QueryString("id")))

        Dim stemplate As StringTemplate = AdminSTG.GetTemplateDefinition("admin_upload_info")
        Blog.Item("title") = Blog.Item("name") & " &raquo; 编辑附件信息"
        Admin.Item("title") = "编辑附件信息"

        ' Name and Intro are XML-encoded in place on the loaded object. The template receives the
        ' object as it is, so it can place these fields inside the form markup as they stand.
        upload_info.Name = Functions.Current.XmlEncode(upload_info.Name)
        upload_info.Intro = Functions.Current.XmlEncode(upload_info.Intro)

        stemplate.SetAttribute("upload", upload_info)
        stemplate.SetAttribute("admin", Admin)
        stemplate.SetAttribute("blog", Blog)
        stemplate.SetAttribute("container", Container)
        context.Response.Write(stemplate.ToString())
        System_Terminate()
    End Sub
 
End Class
End Namespace
