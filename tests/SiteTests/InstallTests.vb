Imports System.IO

''' <summary>Install, log in, log out, the admin entry and its dashboard, and the admin search.</summary>
<Collection("Site")>
Public Class InstallTests
    ''' <summary>
    ''' Unlike the other classes, this one does not derive from SiteVisit and builds its own
    ''' browsers from the shared site.
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub InstallRefusesAShortAccountThenCreatesTheSiteOnce()
        Assert.Contains("用户帐号必须在4-20长度", Site.Refused.Body)
        ' The refused install form keeps the entered site name, with its apostrophe HTML-encoded
        ' as &#39;.
        Assert.Contains("name='sitename' type='text' value='Tom&#39;s " & Site.SiteName & "'", Site.Refused.Body)
        Assert.Contains("系统数据库已建立", Site.Installed.Body)
        Assert.Contains("<a href='" & Site.Url & "'>", Site.Installed.Body)
        ' A finished install leaves the database and the rewrite configuration in App_Data.
        Assert.True(File.Exists(Path.Combine(Site.Root, "App_Data", "dalvitix.db")))
        Assert.True(File.Exists(Path.Combine(Site.Root, "App_Data", "rewrite.config")))

        ' A cookie-less browser asking for the installer again gets status 200 with an empty body,
        ' so installation runs only once.
        Dim again = New Browser(Site).Get("install.aspx")
        Assert.Equal(200, again.Status)
        Assert.Equal("", again.Body)
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPasswordAndAdminPagesNeedItsCookies()
        Dim visitor As New Browser(Site)
        ' An anonymous request for an admin page is redirected to the login page.
        Assert.Equal(Site.Url & "login.aspx", visitor.Get("admin/article_list.aspx").Location)
        Assert.Contains("账号和密码错误.", visitor.Post("login.aspx", "username=" & Site.Account & "&password=wrong99").Body)

        ' The right password redirects to the admin root, and the same browser, now holding the
        ' login cookies, is let into the admin page.
        Assert.Equal(Site.Url & "admin/", visitor.Post("login.aspx", "username=" & Site.Account & "&password=" & Site.Password).Location)
        Assert.Equal(200, visitor.Get("admin/article_list.aspx").Status)
    End Sub

    <Fact>
    Public Sub LogoutEndsTheLogin()
        Dim admin = Site.Administrator()
        ' Logging out redirects to the site root, after which the admin root sends this browser
        ' back to login.
        Assert.Equal(Site.Url, admin.Get("logout.aspx").Location)
        Assert.Equal(Site.Url & "login.aspx", admin.Get("admin/").Location)
    End Sub

    <Fact>
    Public Sub AdminEntryRunsTheDashboard()
        Dim admin = Site.Administrator()
        Site.Publish(admin, "Dashboard Brew", "catalog=Tea&tags=")

        ' The first visit of a session is welcomed; the first visit after install also builds the modules.
        Dim dashboard = admin.Get("admin/")
        Assert.Equal(200, dashboard.Status)
        Assert.Contains("欢迎使用Dutory!", dashboard.Body)
        ' The dashboard prints the database path and its size in megabytes; a fresh test database
        ' is expected to stay below 1 MB.
        Assert.Matches("Database: ~/App_Data/dalvitix.db \(0\.\d+ MB\)", dashboard.Body)
        Assert.Contains(">Dashboard Brew</a>", dashboard.Body)
        For Each assembly In {"Dalvitix.Common", "Dalvitix.Core", "Dalvitix.Core.SQLite", "Dalvitix.Page", "Dalvitix.Portal", "Antlr4.StringTemplate", "StringTemplate", "System.Data.SQLite"}
            ' Each listed library must appear with a four-part version number; the dots are
            ' escaped so they match only literal dots.
            Assert.Matches(">" & assembly.Replace(".", "\.") & "\.dll +- \d+\.\d+\.\d+\.\d+<", dashboard.Body)
        Next

        ' A second visit in the same session no longer shows the welcome, and a fresh admin
        ' session does not see the initialisation message, so the modules are built once only.
        Dim again = admin.Get("admin/default.aspx")
        Assert.Contains(">Dashboard Brew</a>", again.Body)
        Assert.DoesNotContain("欢迎使用Dutory!", again.Body)
        Assert.DoesNotContain("系统初始化完成", Site.Administrator().Get("admin/dashboard.aspx").Body)

        Dim home = New Browser(Site).Get("")
        Assert.Contains("<h1><a href=""" & Site.Url & """>" & Site.SiteName & "</a></h1>", home.Body)
        ' The home page's catalog module must list at least one linked entry after the dashboard's
        ' first run.
        Assert.Matches("id=""mod-catalogs""><h3>[^<]+</h3><ul><li><a ", home.Body)
    End Sub

    <Fact>
    Public Sub AdminSearchReachesTheMatchingList()
        Dim admin = Site.Administrator()
        Site.Publish(admin, "Oolong Evening", "catalog=Tea&tags=")
        Site.Publish(admin, "Puer Morning", "catalog=Tea&tags=")

        Dim search = admin.Post("admin/search.aspx", "t=1&s=Oolong")
        ' With t=1 the search redirects to the article list filtered by s; the Location is
        ' root-relative, so its leading slash is trimmed before being passed to Get, which takes
        ' paths relative to the site URL.
        Assert.Equal("/admin/article_list.aspx?s=Oolong", search.Location)
        Dim list = admin.Get(search.Location.TrimStart("/"c))
        Assert.Contains(">Oolong Evening</a>", list.Body)
        Assert.DoesNotContain("Puer Morning", list.Body)
    End Sub
End Class
