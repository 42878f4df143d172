''' <summary>
''' Test double: a Container over in-memory users and the configs that the entities read.
''' Storage members the tests never reach throw.
''' </summary>
Public Class TestContainer
    Inherits Container

    ''' <summary>
    ''' Field initializers run before the body of New, so TestSite and TestTheme already exist when
    ''' New configures them.
    ''' </summary>
    Public ReadOnly TestSite As New TestSite(Me)
    ''' <summary>
    ''' Users(Name) searches this list; tests add users to it directly.
    ''' </summary>
    Public ReadOnly UserStore As New List(Of User)
    ''' <summary>
    ''' TemplateTests put template text into this theme's TemplateFiles before loading templates.
    ''' </summary>
    Public ReadOnly TestTheme As New Theme(Me)

    Public Sub New()
        TestSite.Name = "Blog"
        ' The host ends with a slash, and the URLs checked in the tests follow it directly with a
        ' path.
        TestSite.Host = "http://blog.test/"
        ' Post content resolves relative upload links under this directory name.
        Config.Add(New Item("SITE_UPLOAD_DIRECTORY", "upload"))
        For Each key As String In New String() {"{%SiteName%}", "{%Year%}", "{%Month%}", "{%Day%}", "{%PostID%}", "{%PostGUID%}", "{%PostName%}", "{%HostDirectory%}", "{%CategoryID%}", "{%TagID%}"}
            ' Each token is added with an empty value.
            ActionSplitConfig.Add(New Item(key, ""))
        Next
        ' ArticleTests expects Url to come out of this pattern: an article with ID 7 gives the
        ' host, then year/month/day, then 7.aspx.
        ActionConfig.Add(New Item("blog_single", "{%HostDirectory%}{%Year%}/{%Month%}/{%Day%}/{%PostID%}.aspx"))
        ' "smile" is the only smiley entry, so any other bracketed code stays as text.
        SmiliesConfig.Add(New Item("smile", "smile.gif"))
    End Sub

    Public Overrides ReadOnly Property Site As Site
        Get
            ' Returning the same TestSite each time lets a test change its Host and see the change
            ' in posts it already built.
            Return TestSite
        End Get
    End Property
    Public Overrides Function Users(ByVal Name As String) As User
        ' The name must match exactly; List.Find returns Nothing when no user matches, which is
        ' how unknown and empty names fail Verify.
        Return UserStore.Find(Function(u) u.Name = Name)
    End Function

    Public Overrides ReadOnly Property User As User
        Get
            ' No user is ever signed in.
            Return Nothing
        End Get
    End Property
    Public Overrides ReadOnly Property Theme As Theme
        Get
            Return TestTheme
        End Get
    End Property
    ''' <summary>
    ''' The lifecycle and transaction members do nothing because there is no storage behind this
    ''' container.
    ''' </summary>
    Public Overrides Sub Initialize()
    End Sub
    Public Overrides Sub Terminate()
    End Sub
    Public Overrides Sub BeginTransaction()
    End Sub
    Public Overrides Sub EndTransaction()
    End Sub
    Public Overrides Function NewArticle() As Article
        ' Each storage factory and lookup throws NotSupportedException, so a test that reaches
        ' storage fails at once.
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetArticleList() As ArticleList
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewCatalog() As Catalog
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetCatalogList() As CatalogList
        Throw New NotSupportedException
    End Function
    Public Overrides Function Catalogs() As List(Of Catalog)
        Throw New NotSupportedException
    End Function
    Public Overrides Function Catalogs(ByVal Name As String, Optional ByVal AutoCreate As Boolean = False) As Catalog
        Throw New NotSupportedException
    End Function
    Public Overrides Function Catalogs(ByVal Guid As Guid) As Catalog
        Throw New NotSupportedException
    End Function
    Public Overrides Function Catalogs(ByVal ID As Integer) As Catalog
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewComment() As Comment
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetCommentList() As CommentList
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewGallery() As Gallery
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetGalleryList() As GalleryList
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewLink() As Link
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetLinkList() As LinkList
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewModule() As [Module]
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetModuleList() As ModuleList
        Throw New NotSupportedException
    End Function
    Public Overrides Function Modules() As List(Of [Module])
        Throw New NotSupportedException
    End Function
    Public Overrides Function Modules(ByVal IdName As String) As [Module]
        Throw New NotSupportedException
    End Function
    Public Overrides Function Modules(ByVal Guid As Guid) As [Module]
        Throw New NotSupportedException
    End Function
    Public Overrides Function Modules(ByVal ID As Integer) As [Module]
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewPage() As Page
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetPageList() As PageList
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetPostList() As PostList
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewSite() As Site
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetSiteList() As SiteList
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewTag() As Tag
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetTagList() As TagList
        Throw New NotSupportedException
    End Function
    Public Overrides Function Tags() As List(Of Tag)
        Throw New NotSupportedException
    End Function
    Public Overrides Function Tags(ByVal Name As String, Optional ByVal AutoCreate As Boolean = False) As Tag
        Throw New NotSupportedException
    End Function
    Public Overrides Function Tags(ByVal Guid As Guid) As Tag
        Throw New NotSupportedException
    End Function
    Public Overrides Function Tags(ByVal ID As Integer) As Tag
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewUpload() As Upload
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetUploadList() As UploadList
        Throw New NotSupportedException
    End Function
    Public Overrides Function NewUser() As User
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetUserList() As UserList
        Throw New NotSupportedException
    End Function
    Public Overrides Function Users() As List(Of User)
        Throw New NotSupportedException
    End Function
    Public Overrides Function Users(ByVal Guid As Guid) As User
        Throw New NotSupportedException
    End Function
    Public Overrides Function Users(ByVal ID As Integer) As User
        Throw New NotSupportedException
    End Function
End Class

Public Class TestSite : Inherits Site
    ''' <summary>
    ''' These subclasses add nothing beyond passing the container to the base constructor, and exist
    ''' only so tests can construct these entities.
    ''' </summary>
    Public Sub New(ByVal Container As Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class TestUser : Inherits User
    Public Sub New(ByVal Container As Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class TestArticle : Inherits Article
    Public Sub New(ByVal Container As Container)
        MyBase.New(Container)
    End Sub
End Class
