' Deletes one or more catalogs chosen by the query-string id or the posted check boxes, and moves
' their articles into the default catalog. The articles are gathered and pointed at the default
' catalog in memory first. The catalog deletions and article updates then run inside one
' transaction. After commit, counts for every catalog are recomputed, the catalogs module is
' rebuilt, and the admin returns to the list with the number of moved articles.
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
Public Class Catalog_Del
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        System_Initialize()

        CheckLogin(True)

        ' With only one catalog left, nothing can be deleted; Redirect with endResponse True stops
        ' the handler here, so no later step runs.
        If Container.Catalogs.Count = 1 Then
            context.Session("warntip") = "默认分类不能删除"
            context.Session("succeedtip") = ""
            context.Response.Redirect("catalog_list.aspx", True)
        End If

        Dim catalogs As New List(Of Catalog)
        Dim articles As New List(Of Article)

        If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
            catalogs.Add(Container.Catalogs(CInt(context.Request.QueryString("id"))))
        End If

        If Not IsNothing(context.Request.Form.GetValues("check")) Then
            ' Checked boxes sharing the name check arrive joined by commas, so ids 3 and 5 come in
            ' as "3,5" and both catalogs are added.
            For Each id As String In context.Request.Form("check").Split(",".ToCharArray)
                catalogs.Add(Container.Catalogs(CInt(id)))
            Next
        End If

        For Each catalog As Catalog In catalogs
            ' The default catalog is skipped here and again before deletion, so selecting it
            ' leaves it and its articles as they are.
            If catalog.GUID <> New Guid(Container.Config("SITE_DEFAULT_CATALOG").Value) Then
                With Container.GetArticleList

                    If .List(New String() {"CatalogGUID"}, New Object() {catalog.GUID}) Then

                        For Each article As Article In .Items

                            article.CatalogGUID = New Guid(Container.Config("SITE_DEFAULT_CATALOG").Value)
                            article.ModifiTime = Date.Now
                            articles.Add(article)

                        Next

                    End If

                End With

            End If
        Next

        Container.BeginTransaction()

        For Each catalog As Catalog In catalogs
            If catalog.GUID <> New Guid(Container.Config("SITE_DEFAULT_CATALOG").Value) Then
                Container.GetCatalogList.Del(catalog.ID)
            End If
        Next

        For Each article As Article In articles
            Container.GetArticleList.Update(article.ID, article)
        Next

        Container.EndTransaction()

        context.Session("succeedtip") = "分类已删除,受影响文章" & articles.Count.ToString & "篇"

        ' The default catalog's count follows the articles moved into it.
        SaveCatalog(CountCatalogs(Container.Catalogs()))
        SaveModules(BuildModules(New Guid() {Container.Modules("catalogs").GUID}))

        System_Terminate()

        context.Response.Redirect("catalog_list.aspx", True)

    End Sub

End Class
End Namespace
