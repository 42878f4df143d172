' Renders the mail settings form for the current site. The site is reloaded, its name and intro
' are XML-encoded, and missing config keys are filled from the container config. The mail flags
' and account then go into a dictionary that the template reads alongside the admin, blog and
' container objects.
Imports Dalvitix.Common
Imports Antlr.StringTemplate


Namespace Admin
Public Class Site_Email
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        Call Me.System_Initialize()
        Call Me.CompressionPage()
        Call Me.CheckLogin(True)
        Call Me.LoadMenu("site", "site_email")


        Dim st As StringTemplate = AdminSTG.GetTemplateDefinition("admin_site_email")

        Me.Blog("title") = Me.Blog("name") & " &raquo; 邮件发送设置"
        ' The footer gets an HTML comment with the query count and the run time so far.
        Me.Blog("footer") = Me.Blog("footer") & "<!-- " & Me.Container.QueryCount.ToString() & " queries. " & Me.Container.StopWatch.RunTime() & " millisecond. -->"
        Me.Admin("title") = "邮件发送设置"


        Dim site As Dalvitix.Core.Site = Me.Container.GetSiteList().Load(Me.Container.Site.ID)
        Dim config As New Dictionary(Of String, Object)

        site.Name = Functions.Current.XmlEncode(site.Name)
        site.Intro = Functions.Current.XmlEncode(site.Intro)

        ' Keys the site lacks take the container's value, so the lookups below find every key the
        ' container holds.
        For Each configItem As Item In Me.Container.Config
            If Not site.Config.ContainsKey(configItem.Name) Then
                site.SetConfig(configItem.Name, configItem.Value)
            End If
        Next

        config.Add("site_sendmail_bypost", CBool(site.Config("SITE_SENDMAIL_BYPOST")))
        config.Add("site_sendmail_bycomment", CBool(site.Config("SITE_SENDMAIL_BYCOMMENT")))
        config.Add("site_sendmail_torevert", CBool(site.Config("SITE_SENDMAIL_TOREVERT")))
        config.Add("site_sendmail_byspam", CBool(site.Config("SITE_SENDMAIL_BYSPAM")))
        config.Add("site_gmail_account", site.Config("SITE_GMAIL_ACCOUNT"))
        ' A stored password is never sent back. The form instead shows a fixed mask of 20
        ' asterisks, which Site_Save treats as "keep the stored value".
        If Not String.IsNullOrEmpty(site.Config("SITE_GMAIL_PASSWORD")) Then
            config.Add("site_gmail_password", "********************")
        Else
            config.Add("site_gmail_password", "")
        End If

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
