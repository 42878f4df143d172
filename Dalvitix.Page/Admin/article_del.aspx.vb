Imports System.Collections.Generic
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Article_Del
        Inherits BasePage

#Region "Method - Public"
        ''' <summary>
        ''' Ids come from a single "id" query value, from the comma-joined "check" form values, or
        ''' from both combined.
        ''' </summary>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            System_Initialize()

            CheckLogin(True)

            Dim idlist As New List(Of Integer)
            If Not IsNothing(context.Request.QueryString.GetValues("id")) Then
                idlist.Add(context.Request.QueryString("id"))
            End If

            If Not IsNothing(context.Request.Form.GetValues("check")) Then
                Dim checkvalue As String = context.Request.Form("check")
                Dim checkvalues() As String = checkvalue.Split(","c)

                ' Each split string becomes an Integer as it is added. An id sent in both places
                ' is kept twice, so it is loaded twice and passed to Del twice.
                For Each checkvalue In checkvalues
                    idlist.Add(checkvalue)
                Next
            End If

            Container.BeginTransaction()

            Dim posts As New List(Of Post)
            For Each id As Integer In idlist
                posts.Add(Container.GetPostList().Load(id))
            Next
            ' Comments go first, using the loaded posts, and the articles are deleted afterward.
            ' The returned count appears in the message.
            Dim comments As List(Of Comment) = DelComments(posts)

            For Each id As Integer In idlist
                Container.GetArticleList().Del(id)
            Next

            ' The transaction closes before the catalog, tag and module data are recounted and
            ' saved outside it.
            Container.EndTransaction()

            ' Catalog and tag counts follow the articles moved or deleted.
            SaveCatalog(CountCatalogs(Container.Catalogs()))
            SaveTag(CountTags(Container.Tags()))
            SaveModules(BuildModules(Container.Modules("previous").GUID, _
                                     Container.Modules("catalogs").GUID, _
                                     Container.Modules("archives").GUID, _
                                     Container.Modules("calendar").GUID, _
                                     Container.Modules("hottags").GUID, _
                                     Container.Modules("statistics").GUID))

            ' The message is kept in session so it is still available after the redirect to
            ' article_list.aspx.
            context.Session("succeedtip") = "文章已删除,受影响评论" & comments.Count.ToString & "条"

            System_Terminate()

            ' True ends the response at the redirect, which is why System_Terminate is called just
            ' before it.
            context.Response.Redirect("article_list.aspx", True)
        End Sub
#End Region

    End Class
End Namespace
