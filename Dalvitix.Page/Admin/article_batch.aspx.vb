Imports System.Collections.Generic
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Article_Batch
        Inherits BasePage

#Region "Method - Public"
        ''' <summary>
        ''' A posted "operation" of "move" moves every checked article to one catalog; any other
        ''' value, or no value at all, deletes them.
        ''' </summary>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            System_Initialize()

            CheckLogin(True)

            Dim idlist As New List(Of Integer)
            If Not IsNothing(context.Request.Form.GetValues("check")) Then
                ' Form("check") joins repeated "check" fields with commas, so splitting the joined
                ' string yields one id per selected row; a value that is not numeric throws when
                ' it is converted to Integer below.
                Dim checkvalue As String = context.Request.Form("check")
                Dim checkvalues() As String = checkvalue.Split(","c)

                For Each checkvalue In checkvalues
                    idlist.Add(checkvalue)
                Next
            End If

            ' The loads, edits and deletes run between BeginTransaction and EndTransaction, and
            ' the counts are rebuilt only after EndTransaction.
            Container.BeginTransaction()

            If context.Request.Form("operation") = "move" Then
                ' The catalog is found by its trimmed name as posted, and its GUID is given to
                ' every loaded post before a single SavePosts call.
                Dim catalog As Catalog = Container.Catalogs(Trim(context.Request.Form("operation_catalog")), False)
                Dim posts As New List(Of Post)

                For Each id As Integer In idlist
                    posts.Add(Container.GetPostList().Load(id))
                Next

                For Each post As Post In posts
                    post.CatalogGUID = catalog.GUID
                Next

                SavePosts(posts)
                context.Session("succeedtip") = posts.Count.ToString() & "篇文章已转移分类"
            Else
                Dim posts As New List(Of Post)

                For Each id As Integer In idlist
                    posts.Add(Container.GetPostList().Load(id))
                Next

                ' Comments are removed while the posts are still loaded, before the articles are
                ' deleted; the returned list gives the comment count used in the message.
                Dim comments As List(Of Comment) = DelComments(posts)

                For Each id As Integer In idlist
                    Container.GetArticleList().Del(id)
                Next

                context.Session("succeedtip") = posts.Count.ToString() & "篇文章已删除,受影响评论" & comments.Count.ToString & "条"
            End If

            Container.EndTransaction()

            ' Catalog and tag counts follow the articles moved or deleted.
            SaveCatalog(CountCatalogs(Container.Catalogs()))
            SaveTag(CountTags(Container.Tags()))
            ' The six named sidebar modules are rebuilt from their GUIDs, because their content
            ' depends on the article set.
            SaveModules(BuildModules(Container.Modules("previous").GUID, _
                                     Container.Modules("catalogs").GUID, _
                                     Container.Modules("archives").GUID, _
                                     Container.Modules("calendar").GUID, _
                                     Container.Modules("hottags").GUID, _
                                     Container.Modules("statistics").GUID))

            System_Terminate()

            ' Redirect with True ends the response, so System_Terminate has to run before it.
            context.Response.Redirect("article_list.aspx", True)
        End Sub
#End Region

    End Class
End Namespace
