Imports System.Data.SQLite
Imports System.Resources
Imports System.Web

''' <summary>
''' The storage over one SQLite file, ~/App_Data/dalvitix.db. Every row carries its site's GUID, and
''' a container sees only the site it chose at Initialize.
''' </summary>
Public Class Container
    Inherits Core.Container

    ''' <summary>
    ''' Open only while a database file exists for this container: Nothing before Initialize finds
    ''' the file and again after Terminate. It is Friend so that the Rows objects behind the lists
    ''' can run their commands on it through Command.
    ''' </summary>
    Friend Connection As SQLiteConnection
    ''' <summary>
    ''' BeginTransaction sets this and EndTransaction or Terminate clears it. While it is set, every
    ''' command that Command builds joins it; while it is Nothing, each command runs on its own.
    ''' </summary>
    Private Transaction As SQLiteTransaction
    ''' <summary>
    ''' Never Nothing once Initialize has run: it is either a stored site or, with no database or no
    ''' site rows, a new unsaved one. Init stamps its GUID on every new entry.
    ''' </summary>
    Private FSite As Core.Site
    ''' <summary>
    ''' Nothing until Verify succeeds or InitializeDB creates the administrator. Init copies its
    ''' GUID to each new entry as the author.
    ''' </summary>
    Private FUser As Core.User
    Private FTheme As Core.Theme

    Public Overrides ReadOnly Property Site As Core.Site
        Get
            Return FSite
        End Get
    End Property

    Public Overrides ReadOnly Property User As Core.User
        Get
            Return FUser
        End Get
    End Property

    ''' <summary>
    ''' The theme that SITE_THEME names now, loaded again once that setting changes.
    ''' </summary>
    Public Overrides ReadOnly Property Theme As Core.Theme
        Get
            ' Checked on every read, so a change to SITE_THEME in Config takes effect at the next
            ' read. For example, SITE_THEME "classic" loads the theme from the mapped folder
            ' ~/themes/classic.
            If FTheme.SlugName <> Config("SITE_THEME").Value Then
                ' A fresh Theme replaces the old object rather than reloading it in place, so any
                ' reference to the old theme still holds its old templates.
                FTheme = New Core.Theme(Me)
                FTheme.Load(New IO.DirectoryInfo(MapPath("~/themes/" & Config("SITE_THEME").Value)))
                FTheme.GetTemplates()
            End If
            Return FTheme
        End Get
    End Property

#Region "Start and end"
    ''' <summary>
    ''' Loads the settings, opens the database when it exists and chooses the site whose SlugName
    ''' is the request's host, else the first one; then the site's own settings and the URL tables.
    ''' The theme loads when first read.
    ''' </summary>
    Public Overrides Sub Initialize()
        ' Every settings table is a string resource of the Dalvitix.Core assembly, not of this
        ' assembly.
        Dim resource As New ResourceManager("Dalvitix.Core.Resource", Reflection.Assembly.Load("Dalvitix.Core"))
        ' Each call parses its resource again, so every config below is a separate object. That is
        ' why ActionSplitConfig can be edited further down without touching any other table.
        Dim settings = Function(name As String) New ItemConfig(Of Item)().LoadString(resource.GetString(name))
        GlobalConfig = settings("global_config")
        SiteConfig = settings("site_config")
        ' Config is built in three layers, in order: the global settings; then SiteConfig's items,
        ' added here; then the chosen site's stored settings, which the later loop uses to
        ' overwrite existing keys or add new ones.
        Config = GlobalConfig.Clone
        ' Each item is copied as a new Item, so writing site values into Config leaves
        ' SiteConfig's own items unchanged.
        For Each i As Item In SiteConfig.Values
            Config.Add(New Item(i.Name, i.Value))
        Next

        Dim path = MapPath("~/App_Data/dalvitix.db")
        Dim request = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Request)
        ' With no file there is no connection and no site to read, so FSite becomes an unsaved new
        ' site. This is the state in which CreateDataBase and InitializeDB set up a new install.
        If IO.File.Exists(path) Then
            Connection = New SQLiteConnection("Data Source=" & path)
            Connection.Open()
            ' Dalvitix.Portal closes it when the request ends, should a handler throw before Terminate.
            If request IsNot Nothing Then HttpContext.Current.Items(Me) = Connection
            ' SiteList orders its rows by ID, so the fallback two lines down takes the first site
            ' in that order.
            Dim sites = New SiteList(Me).Rows.Read(Nothing, Nothing)
            ' Only the host is lowered; SlugName is compared as stored, so a SlugName saved with
            ' capitals never matches. Without a request this step is skipped and the first site is
            ' taken.
            If request IsNot Nothing Then FSite = sites.Find(Function(s) s.SlugName = request.Url.Host.ToLower)
            If FSite Is Nothing AndAlso sites.Count > 0 Then FSite = sites(0)
        End If
        ' NewSite runs while FSite is still Nothing, so Init leaves this site's SiteGUID unset.
        If FSite Is Nothing Then FSite = NewSite()
        ' Host is the scheme and authority plus the application path with exactly one closing
        ' slash. An application at "/blog" gives authority + "/blog/"; one at the root "/" trims
        ' to "" and gives authority + "/". Without a request, Host keeps whatever the stored or
        ' new site already had.
        If request IsNot Nothing Then FSite.Host = request.Url.GetLeftPart(UriPartial.Authority) & request.ApplicationPath.TrimEnd("/"c) & "/"
        ' The site's settings take precedence: an existing key takes the site's value, and an
        ' unknown key is added.
        For Each setting In FSite.Config
            If Config.ContainsKey(setting.Key) Then Config(setting.Key).Value = setting.Value Else Config.Add(New Item(setting.Key, setting.Value))
        Next

        ' CBool accepts "True", "False" or a number such as "-1" or "0", and throws on other text.
        ' This is read after the site settings are merged, so each site can pick its own action
        ' and rewrite tables.
        Dim rewrite = CBool(Config("SITE_REWRITE_ENABLE").Value)
        ActionConfig = settings(If(rewrite, "action_config", "action2_config"))
        RewriteConfig = settings(If(rewrite, "rewrite_config", "rewrite2_config"))
        ActionSplitConfig = settings("actionsplit_config")
        ' Filled only after Host is set above, so these placeholders carry this request's address
        ' and the chosen site's name.
        ActionSplitConfig("{%HostDirectory%}").Value = FSite.Host
        ActionSplitConfig("{%SiteName%}").Value = FSite.Name
        SmiliesConfig = settings("smilies_config")
        QuestionConfig = settings("qa_config")
        LanguageConfig = settings("language_config")

        ' Created empty; nothing is loaded until the first read of Theme compares its SlugName
        ' with SITE_THEME.
        FTheme = New Core.Theme(Me)
    End Sub

    ''' <summary>
    ''' Rolls back a transaction left open and closes the database.
    ''' </summary>
    Public Overrides Sub Terminate()
        ' Undoes work begun by BeginTransaction but never ended, so a request that failed midway
        ' commits none of that work.
        If Transaction IsNot Nothing Then Transaction.Rollback()
        ' Both fields are cleared, so a second call, as when Dispose follows Terminate, finds
        ' nothing left to close.
        Transaction = Nothing
        If Connection IsNot Nothing Then Connection.Close()
        Connection = Nothing
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Terminate runs whether disposing is True or False.
        Terminate()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub BeginTransaction()
        ' Needs the open Connection, so Initialize must have found the database file first. Every
        ' command built from here on joins this transaction.
        Transaction = Connection.BeginTransaction
    End Sub

    Public Overrides Sub EndTransaction()
        ' Must follow BeginTransaction; if Transaction is Nothing, this call throws.
        Transaction.Commit()
        Transaction = Nothing
    End Sub

    Friend Function Command(ByVal Sql As String, ByVal Values As List(Of Object)) As SQLiteCommand
        ' The command is bound to the current transaction, if there is one, and the caller owns
        ' and disposes the returned command.
        Command = New SQLiteCommand(Sql, Connection, Transaction)
        ' Values are bound by position as @p0, @p1 and so on. For example, Values {5, "abc"} gives
        ' @p0 = ToDb(5) and @p1 = ToDb("abc"). Values must not be Nothing.
        For i As Integer = 0 To Values.Count - 1
            Command.Parameters.AddWithValue("@p" & i, ToDb(Values(i)))
        Next
        ' The command is counted when it is built, whether or not the caller then runs it.
        AddQueryCount()
    End Function

    ''' <summary>
    ''' As the base, and a match becomes the current User.
    ''' </summary>
    Public Overrides Function Verify(ByVal Username As String, ByVal Password As String, Optional ByVal Type As Core.VerifyType = Core.VerifyType.Original) As Boolean
        ' The base decides whether the credentials match. Only then is the user loaded by account
        ' name (trimmed, matched in any case) and used as the author of new entries.
        If Not MyBase.Verify(Username, Password, Type) Then Return False
        FUser = Users(Username)
        Return True
    End Function
#End Region

#Region "Install"
    ''' <summary>
    ''' Creates the database file with every table.
    ''' </summary>
    Public Shared Sub CreateDataBase(ByVal Path As String)
        ' Shared and run on its own connection, so it needs no container. Initialize must run
        ' afterwards for a container to open the new file.
        SQLiteConnection.CreateFile(Path)
        Using c As New SQLiteConnection("Data Source=" & Path)
            c.Open()
            ' CreateSql holds the statements for all tables, and they run as one command.
            Using create As New SQLiteCommand(CreateSql, c)
                create.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Seeds an empty database: the site, its administrator, the default catalog and gallery, and
    ''' the modules, whose IDs 1, 2, 3, 11 and 13 the admin menu names.
    ''' </summary>
    Public Sub InitializeDB(ByVal SiteName As String, ByVal SiteIntro As String, ByVal Account As String, ByVal Password As String, ByVal Email As String)
        ' Writes into the unsaved site that Initialize made when it found no rows, so Initialize
        ' must have run against the new file first.
        FSite.Name = SiteName
        FSite.Intro = SiteIntro
        ' The request host becomes the SlugName that Initialize matches on later requests; outside
        ' a request the site's SlugName is "default".
        FSite.SlugName = If(HttpContext.Current Is Nothing, "default", HttpContext.Current.Request.Url.Host)
        GetSiteList.Insert(FSite)

        ' FUser is set before the catalog, gallery and modules are created, so Init stamps the
        ' administrator as their author.
        FUser = NewUser()
        FUser.Name = Account
        FUser.NickName = Account
        FUser.Password = Password
        FUser.Email = Email
        FUser.Role = Core.MemberRole.Administrator
        GetUserList.Insert(FUser)

        Dim catalog = NewCatalog()
        catalog.Name = "默认分类"
        GetCatalogList.Insert(catalog)
        Dim gallery = NewGallery()
        gallery.Name = "默认相册"
        GetGalleryList.Insert(gallery)

        ' Each seed has the fields IdName|Name|Type|IsAuto|Widget. For example, "search|搜索|2|-1|1"
        ' gives IdName search, Type 2, IsAuto CBool("-1") = True and Widget 1, while a "0" in the
        ' fourth field gives IsAuto False.
        For Each seed As String In {"navbar|导航栏|1|0|0", "bulletin|公告|2|0|1", "aboutme|关于我|2|0|1", "search|搜索|2|-1|1", "previous|最新文章|1|-1|1", "comments|最新评论|1|-1|1", "catalogs|分类|1|-1|1", "archives|归档|1|-1|1", "calendar|日历|2|-1|1", "hottags|热门标签|2|-1|1", "blogroll|链接|1|0|1", "statistics|统计|2|-1|1", "misc|杂项|2|0|0"}
            Dim f = seed.Split("|"c)
            Dim m = NewModule()
            m.IdName = f(0)
            m.Name = f(1)
            m.Type = CInt(f(2))
            m.IsAuto = CBool(f(3))
            m.Widget = CInt(f(4))
            m.IsSystem = True
            GetModuleList.Insert(m)
        Next

        ' Init gave both GUIDs when the catalog and gallery were created. The settings are saved
        ' by the Update below, because the site row was inserted earlier.
        FSite.SetConfig("SITE_DEFAULT_CATALOG", catalog.GUID.ToString)
        FSite.SetConfig("SITE_DEFAULT_GALLERY", gallery.GUID.ToString)
        FSite.SetConfig("SITE_UNINITIALIZE", "-1")
        ' Now.ToString formats the time in the current culture.
        FSite.SetConfig("SITE_UPDATE_INFO_TIME", Now.ToString)
        GetSiteList.Update(FSite.ID, FSite)
        ' SetConfig does not refresh Config, which was built in Initialize, so the folder name
        ' comes from the setting as it stood then. CreateDirectory does nothing if the folder
        ' already exists.
        IO.Directory.CreateDirectory(MapPath("~/" & Config("SITE_UPLOAD_DIRECTORY").Value))
    End Sub
#End Region

#Region "New entries and lists"
    ''' <summary>
    ''' A new entry has a GUID, the current time, the current site and, when someone is logged in,
    ''' its author.
    ''' </summary>
    Private Function Init(Of T)(ByVal Entry As T) As T
        ' Works through late binding on Object: every entry type must have GUID, CreateTime,
        ' ModifiTime, SiteGUID and UserGUID, or the assignment fails at run time.
        Dim e As Object = Entry
        e.GUID = Guid.NewGuid
        e.CreateTime = Now
        ' Both times are set to the same instant, so a fresh entry shows no change since it was
        ' created.
        e.ModifiTime = e.CreateTime
        If FSite IsNot Nothing Then e.SiteGUID = FSite.GUID
        ' When no one is logged in, UserGUID keeps the entry's default value.
        If FUser IsNot Nothing Then e.UserGUID = FUser.GUID
        Return Entry
    End Function

    Public Overrides Function NewArticle() As Core.Article
        Return Init(New Article(Me))
    End Function
    Public Overrides Function NewCatalog() As Core.Catalog
        Return Init(New Catalog(Me))
    End Function
    Public Overrides Function NewComment() As Core.Comment
        Return Init(New Comment(Me))
    End Function
    Public Overrides Function NewGallery() As Core.Gallery
        ' Galleries are the only entries given a Status here; the other New methods set none.
        NewGallery = Init(New Gallery(Me))
        NewGallery.Status = Core.PostStatus.Public
    End Function
    Public Overrides Function NewLink() As Core.Link
        Return Init(New Link(Me))
    End Function
    Public Overrides Function NewModule() As Core.Module
        Return Init(New [Module](Me))
    End Function
    Public Overrides Function NewPage() As Core.Page
        Return Init(New Page(Me))
    End Function
    Public Overrides Function NewSite() As Core.Site
        Return Init(New Site(Me))
    End Function
    Public Overrides Function NewTag() As Core.Tag
        Return Init(New Tag(Me))
    End Function
    Public Overrides Function NewUpload() As Core.Upload
        Return Init(New Upload(Me))
    End Function
    Public Overrides Function NewUser() As Core.User
        Return Init(New User(Me))
    End Function

    ''' <summary>
    ''' Each call builds a new list with its own Rows, and nothing is cached between calls.
    ''' </summary>
    Public Overrides Function GetArticleList() As Core.ArticleList
        Return New ArticleList(Me)
    End Function
    Public Overrides Function GetCatalogList() As Core.CatalogList
        Return New CatalogList(Me)
    End Function
    Public Overrides Function GetCommentList() As Core.CommentList
        Return New CommentList(Me)
    End Function
    Public Overrides Function GetGalleryList() As Core.GalleryList
        Return New GalleryList(Me)
    End Function
    Public Overrides Function GetLinkList() As Core.LinkList
        Return New LinkList(Me)
    End Function
    Public Overrides Function GetModuleList() As Core.ModuleList
        Return New ModuleList(Me)
    End Function
    Public Overrides Function GetPageList() As Core.PageList
        Return New PageList(Me)
    End Function
    Public Overrides Function GetPostList() As Core.PostList
        Return New PostList(Me)
    End Function
    Public Overrides Function GetSiteList() As Core.SiteList
        Return New SiteList(Me)
    End Function
    Public Overrides Function GetTagList() As Core.TagList
        Return New TagList(Me)
    End Function
    Public Overrides Function GetUploadList() As Core.UploadList
        Return New UploadList(Me)
    End Function
    Public Overrides Function GetUserList() As Core.UserList
        Return New UserList(Me)
    End Function
#End Region

#Region "Lookups"
    ''' <summary>
    ''' Every lookup below builds a new list, so each result is read from the database again.
    ''' </summary>
    Public Overrides Function Users() As List(Of Core.User)
        Return New UserList(Me).Rows.Read(Nothing, Nothing)
    End Function
    Public Overrides Function Users(ByVal Guid As Guid) As Core.User
        Return New UserList(Me).Rows.Load(Guid)
    End Function
    Public Overrides Function Users(ByVal ID As Integer) As Core.User
        Return New UserList(Me).Rows.Load(ID)
    End Function
    ''' <summary>
    ''' By account, trimmed and in any case.
    ''' </summary>
    Public Overrides Function Users(ByVal Name As String) As Core.User
        ' Trimmed, then lower() is applied to both sides, so " Admin " finds "admin". SQLite's
        ' built-in lower() folds only ASCII letters. Trim of Nothing gives "".
        Return New UserList(Me).Rows.First("lower(Name)=lower({0})", Trim(Name))
    End Function

    Public Overrides Function Tags() As List(Of Core.Tag)
        Return New TagList(Me).Rows.Read(Nothing, Nothing)
    End Function
    Public Overrides Function Tags(ByVal Guid As Guid) As Core.Tag
        Return New TagList(Me).Rows.Load(Guid)
    End Function
    Public Overrides Function Tags(ByVal ID As Integer) As Core.Tag
        Return New TagList(Me).Rows.Load(ID)
    End Function
    Public Overrides Function Tags(ByVal Name As String, Optional ByVal AutoCreate As Boolean = False) As Core.Tag
        ' Tags and catalogs both go through Named, each with its own Rows and its own New method.
        Return Named(New TagList(Me).Rows, Name, AutoCreate, AddressOf NewTag)
    End Function

    Public Overrides Function Catalogs() As List(Of Core.Catalog)
        Return New CatalogList(Me).Rows.Read(Nothing, Nothing)
    End Function
    Public Overrides Function Catalogs(ByVal Guid As Guid) As Core.Catalog
        Return New CatalogList(Me).Rows.Load(Guid)
    End Function
    Public Overrides Function Catalogs(ByVal ID As Integer) As Core.Catalog
        Return New CatalogList(Me).Rows.Load(ID)
    End Function
    Public Overrides Function Catalogs(ByVal Name As String, Optional ByVal AutoCreate As Boolean = False) As Core.Catalog
        Return Named(New CatalogList(Me).Rows, Name, AutoCreate, AddressOf NewCatalog)
    End Function

    ''' <summary>
    ''' The category of that name, trimmed; with AutoCreate a name not found is added once. An
    ''' empty name gives Nothing.
    ''' </summary>
    Private Function Named(Of T As Core.BaseCategory)(ByVal Rows As Rows(Of T), ByVal Name As String, ByVal AutoCreate As Boolean, ByVal Create As Func(Of T)) As T
        ' Trim turns Nothing into "", so both Nothing and blank names return Nothing before any
        ' query runs.
        Name = Trim(Name)
        If Name = "" Then Return Nothing
        ' Unlike Users(Name), this match is Name={0} with no lower(), so letter case counts as far
        ' as the database comparison does.
        Named = Rows.First("Name={0}", Name)
        ' For example, Tags(" news ", True) with no such tag creates one named "news" through
        ' NewTag, which stamps its GUID, site and author, and inserts it. A second call then finds
        ' that tag instead of creating another.
        If Named Is Nothing AndAlso AutoCreate Then
            Named = Create()
            Named.Name = Name
            Rows.Insert(Named)
        End If
    End Function

    Public Overrides Function Modules() As List(Of Core.Module)
        Return New ModuleList(Me).Rows.Read(Nothing, Nothing)
    End Function
    Public Overrides Function Modules(ByVal IdName As String) As Core.Module
        ' IdName is not trimmed here, unlike the name in Users(Name).
        Return New ModuleList(Me).Rows.First("lower(IdName)=lower({0})", IdName)
    End Function
    Public Overrides Function Modules(ByVal Guid As Guid) As Core.Module
        Return New ModuleList(Me).Rows.Load(Guid)
    End Function
    Public Overrides Function Modules(ByVal ID As Integer) As Core.Module
        Return New ModuleList(Me).Rows.Load(ID)
    End Function
#End Region

End Class
