' Renders the anti-spam settings form for the current site, covering the comment flags, the link
' count and the blocked-word list. It uses the same load, encode and fill steps as the other
' settings forms, then builds the dictionary that the template reads.
Imports Dalvitix.Common
Imports Antlr.StringTemplate


Namespace Admin
Public Class Site_Spam
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        Call Me.System_Initialize()
        Call Me.CompressionPage()
        Call Me.CheckLogin(True)
        Call Me.LoadMenu("site", "site_spam")


        Dim st As StringTemplate = AdminSTG.GetTemplateDefinition("admin_site_spam")

        Me.Blog("title") = Me.Blog("name") & " &raquo; 防Spam设置"
        Me.Blog("footer") = Me.Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString() & " queries. " & Me.Container.StopWatch.RunTime() & " millisecond. -->"
        Me.Admin("title") = "防Spam设置"


        Dim site As Dalvitix.Core.Site = Me.Container.GetSiteList().Load(Me.Container.Site.ID)
        Dim config As New Dictionary(Of String, Object)

        site.Name = Functions.Current.XmlEncode(site.Name)
        site.Intro = Functions.Current.XmlEncode(site.Intro)

        ' Missing keys are filled from the container first, so the blocked-word lookup below finds
        ' any key the container holds.
        For Each configItem As Item In Me.Container.Config
            If Not site.Config.ContainsKey(configItem.Name) Then
                site.SetConfig(configItem.Name, configItem.Value)
            End If
        Next

        config.Add("site_comment_close", CBool(site.Config("SITE_COMMENT_CLOSE")))
        config.Add("site_comment_valida", CBool(site.Config("SITE_COMMENT_VALIDA")))
        config.Add("site_comment_chinese", CBool(site.Config("SITE_COMMENT_CHINESE")))
        ' The link value is passed on as its stored string, unlike the three flags above it.
        config.Add("site_comment_links", site.Config("SITE_COMMENT_LINKS"))
        Dim blackword As String = site.Config("SITE_COMMENT_BLACKWORD")
        ' Starts empty, so an empty blocked-word list renders as an empty field.
        Dim blackwordhtml As String = String.Empty
        ' Every character of the blocked-word list is written as a numeric entity, so "ab|"
        ' becomes "&#97;&#98;&#124;", and no character of the list is read as markup.
        For Each c As Char In blackword
            ' AscW gives the UTF-16 code of the character, and that decimal number goes into the
            ' entity, so a space becomes "&#32;".
            blackwordhtml = blackwordhtml & "&#" & AscW(c).ToString() & ";"
        Next
        config.Add("site_comment_blackword", blackwordhtml)

        st.SetAttribute("site", site)
        st.SetAttribute("config", config)

        st.SetAttribute("admin", Me.Admin)
        st.SetAttribute("blog", Me.Blog)
        st.SetAttribute("container", Me.Container)

        context.Response.Write(st.ToString())


        Call Me.System_Terminate()

    End Sub
End Class
End Namespace
