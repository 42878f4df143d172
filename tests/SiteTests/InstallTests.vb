''' <summary>The web host: a fresh site installed through install.aspx serves its admin and home page.</summary>
<Collection("Site")>
Public Class InstallTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub InstalledSiteServesDashboardAndHomePage()
        Assert.Contains("系统数据库已建立", Site.Installed.Body)

        ' The admin entry runs the dashboard, whose first visit builds the sidebar modules.
        Dim dashboard = Site.Administrator().Get("admin/")
        Assert.Equal(200, dashboard.Status)
        Assert.Contains("Dalvitix.Portal.dll", dashboard.Body)
        Assert.Contains("Antlr4.StringTemplate.dll", dashboard.Body)

        Dim home = New Browser(Site).Get("")
        Assert.Equal(200, home.Status)
        Assert.Contains("<h1><a href=""" & Site.Url & """>" & Site.SiteName & "</a></h1>", home.Body)
        Assert.Contains(Site.Url & "themes/default/style/style.css", home.Body)
        Assert.Contains("id=""mod-catalogs""", home.Body)
    End Sub
End Class
