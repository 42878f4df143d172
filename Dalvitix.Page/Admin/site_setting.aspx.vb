' Renders the general settings form for the current site, using the same steps as the mail and
' spam forms. It reloads the site, XML-encodes the name and intro, fills missing config keys from
' the container, and hands the template a dictionary of values. After the page is written, the
' rewrite file is regenerated.
Imports Dalvitix.Common
Imports Antlr.StringTemplate


Namespace Admin
Public Class Site_Setting
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        Call Me.System_Initialize()
        Call Me.CompressionPage()
        Call Me.CheckLogin(True)
        Call Me.LoadMenu("site", "site_setting")


        Dim st As StringTemplate = AdminSTG.GetTemplateDefinition("admin_site_setting")

        Me.Blog("title") = Me.Blog("name") & " &raquo; 网站设置"
        Me.Blog("footer") = Me.Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString() & " queries. " & Me.Container.StopWatch.RunTime() & " millisecond. -->"
        Me.Admin("title") = "网站设置"


        Dim site As Dalvitix.Core.Site = Me.Container.GetSiteList().Load(Me.Container.Site.ID)
        Dim config As New Dictionary(Of String, Object)

        site.Name = Functions.Current.XmlEncode(site.Name)
        site.Intro = Functions.Current.XmlEncode(site.Intro)

        For Each configItem As Item In Me.Container.Config
            If Not site.Config.ContainsKey(configItem.Name) Then
                site.SetConfig(configItem.Name, configItem.Value)
            End If
        Next

        ' Free-text values are XML-encoded for the form; counts go out as their stored strings and
        ' flags as Booleans.
        config.Add("site_copyright", Functions.Current.XmlEncode(site.Config("SITE_COPYRIGHT")))
        config.Add("site_statistics", Functions.Current.XmlEncode(site.Config("SITE_STATISTICS")))
        config.Add("site_blog_list_count", site.Config("SITE_BLOG_LIST_COUNT"))
        config.Add("site_rss_list_count", site.Config("SITE_RSS_LIST_COUNT"))
        config.Add("site_msg_count", site.Config("SITE_MSG_COUNT"))
        config.Add("site_upload_directory", Functions.Current.XmlEncode(site.Config("SITE_UPLOAD_DIRECTORY")))
        config.Add("site_thumbnail_size", site.Config("SITE_THUMBNAIL_SIZE"))
        config.Add("site_thumbnail_count_in_row", site.Config("SITE_THUMBNAIL_COUNT_IN_ROW"))
        ' CBool accepts the "-1" or "0" written by Site_Save, and "1" too; text that is neither
        ' numeric nor Boolean throws.
        config.Add("site_auto_insert_gallery", CBool(site.Config("SITE_AUTO_INSERT_GALLERY")))
        config.Add("site_rewrite_enable", CBool(site.Config("SITE_REWRITE_ENABLE")))
        config.Add("site_blog_comment_count", site.Config("SITE_BLOG_COMMENT_COUNT"))

        st.SetAttribute("site", site)
        st.SetAttribute("config", config)

        st.SetAttribute("admin", Me.Admin)
        st.SetAttribute("blog", Me.Blog)
        st.SetAttribute("container", Me.Container)

        context.Response.Write(st.ToString())

        ' MakeRewriteFile runs on every view of this page, after the body is written, so the
        ' rewrite file follows the stored setting even when the form is never submitted.
        Call Me.MakeRewriteFile()
        Call Me.System_Terminate()

    End Sub
End Class
End Namespace
