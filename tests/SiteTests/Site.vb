Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The site started as the README starts it (bash start.sh WEBROOT PORT) over a fresh web root,
''' and installed over HTTP through install.aspx; stopped when the tests are done.
''' </summary>
Public Class Site
    Implements IDisposable

    Public Const SiteName As String = "Test Blog", Account As String = "admin", Password As String = "secret12"
    Public ReadOnly Url As String
    ''' <summary>The checkout the site is built from, found by its start.sh.</summary>
    Public ReadOnly Repository As String = Path.GetDirectoryName(GetType(Site).Assembly.Location)
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "dalvitix-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' What install.aspx answered to a form with a 3-character account and an apostrophe in the site name, then to
    ''' the good form, sent with no referrer as a browser that withholds it does.
    ''' </summary>
    Public ReadOnly Refused, Installed As Browser.Answer
    Private ReadOnly Server As Process

    Public Sub New()
        ' start.sh serves on the port, and FastCGI on the next one.
        Dim port As Integer = FreePort()
        Do Until Free(port + 1)
            port = FreePort()
        Loop
        Url = "http://127.0.0.1:" & port & "/"

        Do Until File.Exists(Path.Combine(Repository, "start.sh"))
            Repository = Path.GetDirectoryName(Repository.TrimEnd("/"c))
        Loop
        Server = Process.Start(New ProcessStartInfo("bash", "-c ""exec bash start.sh '" & Root & "' " & port & " > '" & Root & ".log' 2>&1""") With {.WorkingDirectory = Repository, .UseShellExecute = False})

        Dim visitor As New Browser(Me)
        Dim deadline As Date = Now.AddMinutes(5)
        Do Until visitor.Get("install.aspx").Status = 200
            If Server.HasExited OrElse Now > deadline Then Throw New Exception("The site did not start: " & File.ReadAllText(Root & ".log"))
            Threading.Thread.Sleep(1000)
        Loop
        Refused = visitor.Post("install.aspx", "sitename=Tom's " & SiteName & "&username=adm&userpassword=" & Password)
        Installed = New Browser(Me).Post("install.aspx", "sitename=" & SiteName & "&username=" & Account & "&userpassword=" & Password)
    End Sub

    ''' <summary>A TCP port on 127.0.0.1 that nothing listens on.</summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function Free(ByVal port As Integer) As Boolean
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, port)
        Try
            listener.Start()
            listener.Stop()
            Return True
        Catch ex As Sockets.SocketException
            Return False
        End Try
    End Function

    ''' <summary>A browser logged in as the site's administrator.</summary>
    Public Function Administrator() As Browser
        Dim admin As New Browser(Me)
        admin.Post("login.aspx", "username=" & Account & "&password=" & Password)
        Return admin
    End Function

    ''' <summary>Publishes an article through the editor's form target; the fields give at least its catalog and tags.</summary>
    Public Shared Sub Publish(ByVal admin As Browser, ByVal title As String, ByVal fields As String)
        admin.Post("admin/article_save.aspx", "id=0&title=" & title & "&content=Notes on " & title & "&status=1&date=&time=&" & fields)
    End Sub

    ''' <summary>Posts a guest's comment through the comment form of the page at the path.</summary>
    Public Shared Function Comment(ByVal visitor As Browser, ByVal path As String, ByVal author As String, ByVal text As String) As Browser.Answer
        Dim post As String = Regex.Match(visitor.Get(path).Body, "name=""postguid"" value=""([^""]+)""").Groups(1).Value
        Return visitor.Post("cmd/sendcomment.aspx", "postguid=" & post & "&author=" & author & "&email=" & author & "@example.org&url=&comment=" & text)
    End Function

    ''' <summary>Saves settings through the admin settings form (site_setting, site_spam or site_email.aspx), then visits it again, as the save's redirect does.</summary>
    Public Shared Sub Settings(ByVal admin As Browser, ByVal form As String, ByVal fields As String)
        admin.Get("admin/" & form)
        admin.Post("admin/site_save.aspx", fields)
        admin.Get("admin/" & form)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
        Server.WaitForExit(10000)
        Directory.Delete(Root, True)
        Directory.Delete(Root & ".nginx", True)
        File.Delete(Root & ".log")
    End Sub
End Class

''' <summary>A test class over the started site, with a browser logged in as its administrator and a guest's.</summary>
Public MustInherit Class SiteVisit
    Protected ReadOnly Site As Site
    Protected ReadOnly Admin As Browser
    Protected ReadOnly Visitor As Browser

    Protected Sub New(ByVal site As Site)
        Me.Site = site
        Admin = site.Administrator()
        Visitor = New Browser(site)
    End Sub

    ''' <summary>The id of the row the admin list links the text to its editor from.</summary>
    Protected Function Id(ByVal list As String, ByVal text As String) As String
        Return Regex.Match(Admin.Get(list).Body, "_edit\.aspx\?id=(\d+)"">" & Regex.Escape(text) & "<").Groups(1).Value
    End Function

    ''' <summary>The tip an admin page shows after a change.</summary>
    Protected Function Tip(ByVal page As String) As String
        Return Regex.Match(Admin.Get(page).Body, "<div class=""(?:succeed|warn)tip"">([^<]*)</div>").Groups(1).Value
    End Function

    ''' <summary>Where the page links the text to, relative to the site.</summary>
    Protected Function Link(ByVal body As String, ByVal text As String) As String
        Dim found = Regex.Match(body, "<a href=""" & Regex.Escape(Site.Url) & "([^""]*)""[^>]*>" & Regex.Escape(text) & "</a>")
        Assert.True(found.Success, "no link to " & text)
        Return found.Groups(1).Value.Replace("&amp;", "&")
    End Function
End Class

<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
