' Renders the admin home page for a logged-in user. It gathers the database file size, the count
' and total size of files under the upload folder, assembly file versions, the first page of five
' articles and five non-spam comments, and a cached update feed, then fills the admin_dashboard
' template. On the first visit after setup it clears the uninitialized flag, saves the site and
' rebuilds modules inside a transaction. The Admin and Blog dictionaries are filled throughout and
' passed to the template at the end, together with the container.
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Web.SessionState
Imports System.Xml

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

Imports Dalvitix.Common
Imports Dalvitix.Core
Imports Antlr.StringTemplate

Namespace Admin
Public Class Dashboard
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        System_Initialize()
        CompressionPage()

        CheckLogin(True)

        LoadMenu("main", "main_dashboard")

        ' The template is fetched early so that the article, comment and feed lists can be
        ' attached as each one is built.
        Dim st As StringTemplate = AdminSTG.GetTemplateDefinition("admin_dashboard")

        Blog("title") = Blog("name") & " &raquo; 后台首页"
        ' The byte count is divided into a Double of megabytes, and Left keeps its first four
        ' characters. For example, 1,500,000 bytes gives 1.430511474609375, shown as "1.43", and
        ' 12,582,912 bytes gives 12, shown as "12".
        Admin.Add("database", "~/App_Data/dalvitix.db (" & Left((My.Computer.FileSystem.GetFileInfo(Container.MapPath("~\App_Data\dalvitix.db")).Length / (1024 * 1024)).ToString(), 4) & " MB)")
        Dim totalLength As Long = 0
        Dim filePath As String
        Dim files As ReadOnlyCollection(Of String)
        Dim fileslist As List(Of String) = New List(Of String)

        ' The configured upload directory is resolved under the site root and searched
        ' recursively, so files in nested folders are counted too.
        files = My.Computer.FileSystem.GetFiles(Container.MapPath("~/" & Container.Config("SITE_UPLOAD_DIRECTORY").Value), FileIO.SearchOption.SearchAllSubDirectories, "*.*")

        For Each filePath In files
            ' A path that vanished after the listing is skipped, because reading Length for a
            ' missing file throws. Such a path is then left out of both the count and the total.
            If My.Computer.FileSystem.FileExists(filePath) Then
                fileslist.Add(filePath)
                totalLength = totalLength + My.Computer.FileSystem.GetFileInfo(filePath).Length
            End If
        Next
        ' The total uses the same four-character megabyte text as the database size.
        Admin.Add("attachment", fileslist.Count.ToString() & "个文件 (合计" & Left((totalLength / (1024 * 1024)).ToString(), 4) & " MB)")

        Admin("title") = "后台首页"
        ' The session flag makes the welcome tip appear once per session. On the first run, while
        ' SITE_UNINITIALIZE is still set, the tip gets an extra sentence.
        If String.IsNullOrEmpty(context.Session("dashboard")) Then
            context.Session.Add("dashboard", True)
            AddTip("", "", "欢迎使用Dutory!" & IIf(Container.Config("SITE_UNINITIALIZE").Value, "系统初始化完成.", ""))
        End If

        ' Each assembly name is padded to 30 characters so the versions line up inside the pre
        ' block. Every listed DLL must exist in ~/bin, or GetVersionInfo throws.
        Blog("fullproduct") = "<pre>"
        Blog("fullproduct") += "Dalvitix.Common.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/Dalvitix.Common.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "Dalvitix.Core.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/Dalvitix.Core.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "Dalvitix.Core.SQLite.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/Dalvitix.Core.SQLite.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "Dalvitix.Page.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/Dalvitix.Page.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "Dalvitix.Portal.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/Dalvitix.Portal.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "Antlr4.StringTemplate.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/Antlr4.StringTemplate.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "StringTemplate.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/StringTemplate.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "System.Data.SQLite.dll".PadRight(30, " ") & " - " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Utility.Current.MapPath("~/bin/System.Data.SQLite.dll")).FileVersion & "<br/>"
        Blog("fullproduct") += "</pre>"
        ' The flag is reset to "0" and the site is saved before the modules are rebuilt, so later
        ' requests skip this one-time block. The module rebuild runs between BeginTransaction and
        ' EndTransaction.
        If Container.Config("SITE_UNINITIALIZE").Value Then
            Container.Site.SetConfig("SITE_UNINITIALIZE", 0.ToString())
            Container.GetSiteList().InsertorUpdate(Container.Site)
            Container.BeginTransaction()
            SaveModules(BuildModules())
            Container.EndTransaction()
        End If

        MakeRewriteFile()

        ' The count and time are taken here, so the article, comment and feed queries that follow
        ' are not included in the footer.
        Blog("footer") += "<!-- " + Container.QueryCount.ToString() & " queries. " + Container.StopWatch.RunTime + " millisecond. -->"

        Dim lastarticles As New List(Of Dictionary(Of String, Object))
        Dim lastcomments As New List(Of Dictionary(Of String, Object))

        Dim listOptions As New Dictionary(Of String, Object)
        Dim articles As ArticleList = Container.GetArticleList
        Dim comments As CommentList = Container.GetCommentList

        ' The same options dictionary is extended below for comments, so both lists ask for page 1
        ' with 5 rows.
        listOptions.Add("Page", 1)
        listOptions.Add("PageSize", 5)
        If articles.List(listOptions) Then
            Dim lastarticle As Article, d As Dictionary(Of String, Object)
            ' odd starts False and flips after each row, so rows 1, 3 and 5 get False and rows 2
            ' and 4 get True.
            Dim odd As Boolean = False
            For Each lastarticle In articles.Items
                d = New Dictionary(Of String, Object)
                d.Add("id", lastarticle.ID)
                d.Add("odd", odd)
                d.Add("url", lastarticle.Url)
                ' Free text is XML-encoded before it reaches the template, while numeric IDs and
                ' URLs are passed as they are.
                d.Add("title", Functions.Current.XmlEncode(lastarticle.Name))
                d.Add("author", Functions.Current.XmlEncode(Container.Users(lastarticle.UserGUID).Name))
                d.Add("editurl", Blog("adminurl") & "article_edit.aspx?id=" + lastarticle.ID.ToString())
                d.Add("delurl", Blog("adminurl") & "article_del.aspx?id=" + lastarticle.ID.ToString())
                d.Add("date", Functions.Current.XmlEncode(lastarticle.CreateTime.ToString("d")))
                d.Add("status", lastarticle.Status)
                lastarticles.Add(d)
                odd = Not odd
            Next
            ' The attribute is set only when List returns True, so otherwise the template gets no
            ' lastarticles value at all.
            st.SetAttribute("lastarticles", lastarticles)
        End If

        ' The same listOptions dictionary is reused, so comments also get page 1 with 5 rows,
        ' excluding spam. Each key is added only once, because Dictionary.Add throws on a
        ' duplicate key.
        listOptions.Add("IsSpam", False)
        If comments.List(listOptions) Then
            Dim lastcomment As Comment
            Dim d As Dictionary(Of String, Object)
            Dim odd As Boolean = False
            For Each lastcomment In comments.Items
                d = New Dictionary(Of String, Object)
                d.Add("id", lastcomment.ID)
                d.Add("odd", odd)
                d.Add("url", lastcomment.Url)
                d.Add("viewurl", Blog("adminurl") & "comment_view.aspx?id=" + lastcomment.ID.ToString())
                d.Add("content", Functions.Current.XmlEncode(lastcomment.Content))
                d.Add("author", Functions.Current.XmlEncode(lastcomment.Name))
                d.Add("delurl", Blog("adminurl") & "comment_del.aspx?id=" + lastcomment.ID.ToString())
                d.Add("disapproveurl", Blog("adminurl") & "comment_disapprove.aspx?id=" + lastcomment.ID.ToString())
                d.Add("approveurl", Blog("adminurl") & "comment_approve.aspx?id=" + lastcomment.ID.ToString())
                ' Comments use the "g" format, which shows date and time, while articles use "d",
                ' which shows the date only.
                d.Add("date", Functions.Current.XmlEncode(lastcomment.CreateTime.ToString("g")))
                lastcomments.Add(d)
                odd = Not odd
            Next
            st.SetAttribute("lastcomments", lastcomments)
        End If

        Dim updateinfo As New List(Of Dalvitix.Core.Link)
        Try
            ' An unparsable stored time throws here. The outer Catch then skips both the refresh
            ' and the feed list.
            Dim time As DateTime = DateTime.Parse(Container.Config("SITE_UPDATE_INFO_TIME").Value)
            ' A refresh happens when the last stamp is more than 24 hours old, or when the URL
            ' contains "updateinfo". For a stamp 25 hours old, Now minus 24h is later than the
            ' stamp, so Compare returns a value above 0.
            If DateTime.Compare(System.DateTime.Now.AddHours(-24), time) > 0 Or context.Request.Url.PathAndQuery.Contains("updateinfo") Then
                Dim data As String = String.Empty
                Try
                    data = Utility.Current.RequestFile(Container.Config("SITE_UPDATE_INFO_URL").Value)
                    time = System.DateTime.Now
                Catch ex As Exception
                    ' After a failed fetch the stamp is set 7 days ahead. With the 24-hour test,
                    ' the next automatic try comes about 8 days after the failure.
                    time = System.DateTime.Now.AddDays(7)
                End Try
                ' The fetched text, or an empty string after a failure, replaces the cached
                ' content and is saved with the new stamp.
                Container.Site.SetConfig("SITE_UPDATE_INFO_CONTENT", data)
                Container.Site.SetConfig("SITE_UPDATE_INFO_TIME", time.ToString())
                Container.GetSiteList().InsertorUpdate(Container.Site)
            End If

            Dim xml As XmlDocument = New XmlDocument()
            ' With no resolver, external DTDs and entities in the cached feed are not fetched
            ' during parsing.
            xml.XmlResolver = Nothing
            xml.LoadXml(Container.Site.Config("SITE_UPDATE_INFO_CONTENT"))

            ' Each item must have title, description, link and pubDate children. A missing child
            ' gives Nothing, and the resulting exception drops the whole list through the outer
            ' Catch.
            For Each n As XmlNode In xml.DocumentElement.SelectNodes("//item")
                Dim item As Link = Container.NewLink()
                item.Name = n.SelectSingleNode("title").InnerText
                item.Content = n.SelectSingleNode("description").InnerText
                item.Href = n.SelectSingleNode("link").InnerText
                item.CreateTime = DateTime.Parse(n.SelectSingleNode("pubDate").InnerText)
                item.Target = "_blank"
                updateinfo.Add(item)
            Next
            st.SetAttribute("updateinfo", updateinfo)
        Catch ex As Exception

        End Try

        ' Admin and Blog are attached last, so the title, database, attachment, product and footer
        ' values set above are included.
        st.SetAttribute("admin", Admin)
        st.SetAttribute("blog", Blog)
        st.SetAttribute("container", Container)
        context.Response.Write(st.ToString())

        System_Terminate()
    End Sub

End Class
End Namespace
