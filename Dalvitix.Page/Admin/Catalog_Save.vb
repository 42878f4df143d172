' Saves the catalog names posted from the catalog list form, where each row posts an id and a
' title in matching order and id 0 stands for a new catalog. A new name is inserted only if no
' catalog has it yet. A renamed catalog must not clash with another catalog's name. Any clash sets
' a warning and redirects back at once. The edited catalogs are then recounted and saved, and the
' catalogs module is rebuilt.
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
Public Class Catalog_Save
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        System_Initialize()

        CheckLogin(True)

        Dim catalogs As New List(Of Catalog)

        context.Session("succeedtip") = "分类已修改"

        If Not IsNothing(context.Request.Form.GetValues("id")) Then

            Dim titlesById As New Dictionary(Of Integer, String)
            ' Each posted field is read on its own, so a title holding a comma stays whole.
            Dim id() As String = context.Request.Form.GetValues("id")
            Dim title() As String = context.Request.Form.GetValues("title")

            ' The i-th title belongs to the i-th id; a repeated id makes Dictionary.Add throw, so
            ' a single post can add only one new catalog.
            For i As Integer = 0 To id.Length - 1
                titlesById.Add(CInt(id(i)), Trim(title(i)))
            Next

            For Each catalogId As Integer In titlesById.Keys

                If catalogId = 0 Then
                    Dim cat As Catalog = Container.NewCatalog

                    If Not String.IsNullOrEmpty(titlesById(catalogId)) Then
                        If IsNothing(Container.Catalogs(titlesById(catalogId), False)) Then
                            cat.Name = titlesById(catalogId)
                            Container.GetCatalogList.Insert(cat)
                            context.Session("succeedtip") = "分类已添加"
                        Else
                            context.Session("warntip") = "分类已存在"
                            context.Session("succeedtip") = ""
                            context.Response.Redirect(Referrer("catalog_list.aspx"), True)
                        End If
                    End If
                Else
                    Dim cat As Catalog = Container.Catalogs(catalogId)

                    For Each ca As Catalog In Container.Catalogs
                        ' String.Compare without options is case-sensitive, so names that differ
                        ' only in case are not treated as duplicates.
                        If ca.ID <> catalogId And String.Compare(ca.Name, titlesById(catalogId)) = 0 Then
                            context.Session("warntip") = "分类名称重复"
                            context.Session("succeedtip") = ""
                            context.Response.Redirect(Referrer("catalog_list.aspx"), True)
                        End If
                    Next

                    ' An empty title keeps the old name, but the catalog is still recounted and
                    ' saved.
                    If Not String.IsNullOrEmpty(titlesById(catalogId)) Then
                        cat.Name = titlesById(catalogId)
                        cat.ModifiTime = Date.Now
                    End If
                    catalogs.Add(cat)
                End If
            Next

        End If

        SaveCatalog(CountCatalogs(catalogs))

        SaveModules(BuildModules(New Guid() {Container.Modules("catalogs").GUID}))

        System_Terminate()

        context.Response.Redirect(Referrer("catalog_list.aspx"), True)

    End Sub

End Class
End Namespace
