' Adds shared page chrome and related-article links for pages under this namespace.
' System_Initialize appends thickbox and jQuery references into Blog("header"), adds an anti-spam
' dialog for anonymous visitors, then resolves URL placeholders. GetRelatelink finds the post's
' position among all articles to set its neighbour links, then scores the other articles to fill
' its related list.
Imports System.Web
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Content
Public Class BasePage
    Inherits Dalvitix.Page.BasePage

    Public Overrides Sub System_Initialize()
        MyBase.System_Initialize()

        Blog("header") &= "<link rel=""stylesheet"" href=""$blog.url$common/style/thickbox.css"" type=""text/css""/>" & vbNewLine
        Blog("header") &= "<script src=""$blog.url$common/javascript/jquery.js"" type=""text/javascript""></script>" & vbNewLine
        Blog("header") &= "<script type=""text/javascript"">var tb_pathToImage = ""$blog.url$common/style/images/loadingAnimation.gif"";</script>" & vbNewLine
        Blog("header") &= "<script src=""$blog.url$common/javascript/thickbox.js"" type=""text/javascript""></script>" & vbNewLine

        ' The dialog script is added only when the config flag is true and nobody is logged in;
        ' its click handler returns false, which cancels the normal submit.
        If CBool(Container.Config("SITE_COMMENT_VALIDA").Value) AndAlso Not CheckLogin(False) Then
            Blog("header") &= "<script type=""text/javascript"">jQuery(document).ready(function(){jQuery(""#submitbutton"").click(function(){tb_show('为了防止Spam,请选择正确的答案.', '$blog.adminurl$comment_qa.aspx?height=240&amp;width=300&amp;modal=true', null);return false;});});</script>" & vbNewLine
        End If
        ' Placeholders are replaced after every fragment is appended, so the conditional script
        ' above also gets real URLs.
        Blog("header") = Blog.Item("header").Replace("$blog.url$", Blog.Item("url"))
        Blog("header") = Blog.Item("header").Replace("$blog.adminurl$", Blog.Item("adminurl"))
        Blog("footer") &= Container.Config("SITE_STATISTICS").Value
    End Sub

    ''' <summary>
    ''' 获取日志关联信息
    ''' </summary>
    Public Overridable Sub GetRelatelink(ByVal Post As Article)
        '排序日志
        Dim postList As List(Of Article) = LoadAllArticles()
        Dim currentIndex As Integer = 0
        Dim nextLink As Link = Nothing, previousLink As Link = Nothing
        Dim relateLink As New List(Of Link)
        ' If no article matches Post's GUID, currentIndex stays 0 and the neighbours are taken as
        ' if Post were first in the list.
        For i As Integer = 0 To postList.Count - 1
            If postList(i).GUID = Post.GUID Then
                currentIndex = i
                Exit For
            End If
        Next

        ' previousLink comes from the entry after Post in the list and nextLink from the entry
        ' before it, so the last entry gets no previous link and the first gets no next link.
        If currentIndex < postList.Count - 1 Then
            previousLink = Container.NewLink
            previousLink.Href = postList(currentIndex + 1).Url
            previousLink.Name = "&laquo; " & postList(currentIndex + 1).Name
        End If
        If currentIndex > 0 Then
            nextLink = Container.NewLink
            nextLink.Href = postList(currentIndex - 1).Url
            nextLink.Name = postList(currentIndex - 1).Name & " &raquo;"
        End If

        For Each p As Article In postList
            If p.GUID <> Post.GUID And String.IsNullOrEmpty(p.PassWord) Then
                Dim link As Link = Container.NewLink
                Dim i As Integer = 0
                ' The score is 10 for the same catalog plus 20 per matching tag pair; for example,
                ' the same catalog and two shared tags gives 50. Articles that score 0, Post
                ' itself and password-protected articles are left out.
                If Post.CatalogGUID = p.CatalogGUID Then
                    i += 10
                End If
                For Each tag1 As Guid In p.TagsGUID
                    For Each tag2 As Guid In Post.TagsGUID
                        If tag1 = tag2 Then i += 20
                    Next
                Next
                link.ID = i
                link.Href = p.Url
                link.Name = p.Name
                If link.ID > 0 Then
                    relateLink.Add(link)
                End If
            End If
        Next

        ' Links are sorted by descending score and at most ten are kept; the sort is not stable,
        ' so ties may come out in any order.
        relateLink.Sort(AddressOf CompareLinkbyID)
        Post.PreviousLink = previousLink
        Post.NextLink = nextLink
        Post.Relatelink.Clear()
        For i As Integer = 0 To relateLink.Count - 1
            If i > 9 Then Exit For
            Post.Relatelink.Add(relateLink(i))
        Next
    End Sub
    ''' <summary>
    ''' Returns -1 when x scores higher, so higher IDs sort first; if either link is Nothing, the
    ''' two compare equal.
    ''' </summary>
    Private Function CompareLinkbyID(ByVal x As Link, ByVal y As Link) As Integer
        If Not IsNothing(x) And Not IsNothing(y) Then
            If x.ID > y.ID Then Return -1
            If x.ID < y.ID Then Return 1
        End If
        Return 0
    End Function
End Class
End Namespace
