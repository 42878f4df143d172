' Makes the catalog named by the query-string id the site default by storing its GUID in the
' SITE_DEFAULT_CATALOG setting and saving the site record, then returns to the referring page.
Imports Dalvitix.Core

Namespace Admin
Public Class Catalog_Setdefault
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        System_Initialize()

        CheckLogin(True)

        Dim cat As Catalog = Container.Catalogs(CInt(context.Request.QueryString("id")))
        If IsNothing(cat) Then ShowError("分类不存在")

        Container.Site.SetConfig("SITE_DEFAULT_CATALOG", cat.GUID.ToString)
        Container.GetSiteList.Update(Container.Site.ID, Container.Site)
        context.Session("succeedtip") = cat.Name & "已设置为默认分类"

        System_Terminate()

        context.Response.Redirect(Referrer("catalog_list.aspx"), True)

    End Sub

End Class
End Namespace
