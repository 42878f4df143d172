''' <summary>
''' The lists over the tables. Articles, pages and galleries are rows of one Post table told apart
''' by Type, so they share one ID space; catalogs and tags share the Category table.
''' </summary>
Public Class ArticleList
    Inherits Core.ArticleList

    ''' <summary>
    ''' All SQL for this list goes through Rows; the overrides below only forward to it, so
    ''' filtering, ordering and what a miss returns are decided there. Friend access lets Container
    ''' call Rows.First and Read directly, as its lookups do on other lists.
    ''' </summary>
    Friend ReadOnly Rows As Rows(Of Core.Article)

    ''' <summary>
    ''' Takes the SQLite Container rather than Core.Container, so these lists are built only over
    ''' this storage. Container is assigned before Rows is built.
    ''' </summary>
    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Articles are Post rows with Type=1, newest CreateTime first; when two rows share a
        ' CreateTime, the higher ID comes first. The lambda captures this Container, so every
        ' Article read is built over it.
        Rows = New Rows(Of Core.Article)(Container, "Post", "Type=1", "CreateTime DESC, ID DESC", {"Name", "Content"}, Function() New Article(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Article
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Article
        Return Rows.Load(GUID)
    End Function
    ''' <summary>
    ''' Only Post.GUID is used, not the post's ID or type. A Nothing Post throws before Rows is
    ''' reached.
    ''' </summary>
    Public Overrides Function Load(ByVal Post As Core.BasePost) As Core.Article
        Return Rows.Load(Post.GUID)
    End Function
    ''' <summary>
    ''' Entry is always overwritten with what Rows.Load returned, so on False it holds Nothing and
    ''' any earlier value is gone.
    ''' </summary>
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Article) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Article) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Insert(ByVal Entry As Core.Article) As Boolean
        Return Rows.Insert(Entry)
    End Function
    ''' <summary>
    ''' The row is picked by the ID argument through the column named "ID", not by Entry.ID, so the
    ''' two need not agree.
    ''' </summary>
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Article) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Article) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    ''' <summary>
    ''' Whether this inserts or updates is decided inside Rows; the list adds nothing.
    ''' </summary>
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Article) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    ''' <summary>
    ''' Passes this list object itself to Rows along with Params; the Boolean comes straight from
    ''' Rows.
    ''' </summary>
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class PageList
    Inherits Core.PageList

    Friend ReadOnly Rows As Rows(Of Core.Page)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Pages are the Type=2 rows of the same Post table, in the same newest-first order as
        ' articles; the two lists differ only in this filter and in the entity the lambda builds.
        Rows = New Rows(Of Core.Page)(Container, "Post", "Type=2", "CreateTime DESC, ID DESC", {"Name", "Content"}, Function() New Page(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Page
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Page
        Return Rows.Load(GUID)
    End Function
    ''' <summary>
    ''' Looks up by the given post's GUID only, as ArticleList does.
    ''' </summary>
    Public Overrides Function Load(ByVal Post As Core.BasePost) As Core.Page
        Return Rows.Load(Post.GUID)
    End Function
    ''' <summary>
    ''' Returns True exactly when Rows.Load found a row; Entry is replaced either way.
    ''' </summary>
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Page) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Page) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Insert(ByVal Entry As Core.Page) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Page) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    ''' <summary>
    ''' Picks the row through the "GUID" column by the GUID argument, not by the entry's own GUID.
    ''' </summary>
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Page) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Page) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    ''' <summary>
    ''' Params go to Rows unchanged, together with this PageList.
    ''' </summary>
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class GalleryList
    Inherits Core.GalleryList

    Friend ReadOnly Rows As Rows(Of Core.Gallery)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Galleries are the Type=4 Post rows, and no list here filters on Type=3. NewGallery makes
        ' each new gallery Public before it reaches Insert.
        Rows = New Rows(Of Core.Gallery)(Container, "Post", "Type=4", "CreateTime DESC, ID DESC", {"Name", "Content"}, Function() New Gallery(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Gallery
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Gallery
        Return Rows.Load(GUID)
    End Function
    ''' <summary>
    ''' Uses only Post.GUID, so passing a post of another type looks for that GUID in this list's
    ''' rows.
    ''' </summary>
    Public Overrides Function Load(ByVal Post As Core.BasePost) As Core.Gallery
        Return Rows.Load(Post.GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Gallery) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Gallery) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' InitializeDB inserts the default gallery through this method and stores its GUID as
    ''' SITE_DEFAULT_GALLERY.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Gallery) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Gallery) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Gallery) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Gallery) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    ''' <summary>
    ''' Deletes through the "GUID" column; the Boolean is whatever Rows.Del reports.
    ''' </summary>
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class PostList
    Inherits Core.PostList

    Friend ReadOnly Rows As Rows(Of Core.Post)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' No Type filter, so Post rows of every Type come through this list, each built as a plain
        ' Core.Post because Entities has no SQLite Post class. It uses the same order as the typed
        ' post lists.
        Rows = New Rows(Of Core.Post)(Container, "Post", "", "CreateTime DESC, ID DESC", {"Name", "Content"}, Function() New Core.Post(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Post
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Post
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Post) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Post) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' Container has no NewPost, so an entry inserted here carries only the GUID, times and site
    ''' that its caller set.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Post) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Post) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Post) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Post) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    ''' <summary>
    ''' The ID is looked up across the whole Post table, whatever the row's Type.
    ''' </summary>
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class CommentList
    Inherits Core.CommentList

    Friend ReadOnly Rows As Rows(Of Core.Comment)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Comments have their own table, newest first with ID DESC breaking ties. The column array
        ' names four text columns here, where the post lists name two.
        Rows = New Rows(Of Core.Comment)(Container, "Comment", "", "CreateTime DESC, ID DESC", {"Content", "Name", "Email", "HomePage"}, Function() New Comment(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Comment
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Comment
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Comment) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Comment) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' A comment made by NewComment already carries its site and, when someone is logged in, its
    ''' author.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Comment) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Comment) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Comment) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Comment) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    ''' <summary>
    ''' Deleting by ID goes through the column named "ID", which is Rows' own key.
    ''' </summary>
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class UploadList
    Inherits Core.UploadList

    Friend ReadOnly Rows As Rows(Of Core.Upload)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Uploads are ordered by ID alone, oldest first, unlike posts and comments.
        Rows = New Rows(Of Core.Upload)(Container, "Upload", "", "ID", {"OriginalName", "Name", "Intro"}, Function() New Upload(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Upload
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Upload
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Upload) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Upload) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' Forwards to Rows.Insert, and its result is returned unchanged.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Upload) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Upload) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Upload) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Upload) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    ''' <summary>
    ''' Removes only the database row; nothing in this class touches the uploaded file on disk.
    ''' </summary>
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class ModuleList
    Inherits Core.ModuleList

    Friend ReadOnly Rows As Rows(Of Core.Module)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' [Order] is bracketed because ORDER is an SQL keyword. Modules sort by that column, then
        ' by ID when two share an Order value. InitializeDB inserts the 13 system modules through
        ' this list.
        Rows = New Rows(Of Core.Module)(Container, "Module", "", "[Order], ID", {"Name"}, Function() New [Module](Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Module
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Module
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Module) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Module) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' NewModule stamps GUID, times and site; IsSystem and the other flags come from the caller, as
    ''' the seeds in InitializeDB show.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Module) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Module) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Module) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Module) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    ''' <summary>
    ''' The ID argument alone selects the row to delete.
    ''' </summary>
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class LinkList
    Inherits Core.LinkList

    Friend ReadOnly Rows As Rows(Of Core.Link)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Links use the same [Order]-then-ID sort as modules, so two links with equal Order stay
        ' in creation order.
        Rows = New Rows(Of Core.Link)(Container, "Link", "", "[Order], ID", {"Name"}, Function() New Link(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Link
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Link
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Link) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Link) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' Forwards to Rows.Insert unchanged.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Link) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Link) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Link) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Link) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class TagList
    Inherits Core.TagList

    Friend ReadOnly Rows As Rows(Of Core.Tag)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Tags are Category rows with Type=2, ordered by ID. Container.Named inserts through these
        ' Rows when AutoCreate is set.
        Rows = New Rows(Of Core.Tag)(Container, "Category", "Type=2", "ID", {"Name"}, Function() New Tag(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Tag
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Tag
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Tag) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Tag) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' Tags made by NewTag already carry GUID, times, site and author from Init.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Tag) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Tag) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Tag) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Tag) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    ''' <summary>
    ''' Forwards the delete through the "ID" column and returns what Rows reports.
    ''' </summary>
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class CatalogList
    Inherits Core.CatalogList

    Friend ReadOnly Rows As Rows(Of Core.Catalog)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Catalogs are the Type=1 rows of the same Category table, ordered by ID. InitializeDB
        ' inserts the default catalog here and stores its GUID as SITE_DEFAULT_CATALOG.
        Rows = New Rows(Of Core.Catalog)(Container, "Category", "Type=1", "ID", {"Name"}, Function() New Catalog(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Catalog
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Catalog
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Catalog) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Catalog) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' Insert goes straight to Rows; its Boolean is returned unchanged.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Catalog) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Catalog) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Catalog) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Catalog) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class UserList
    Inherits Core.UserList

    Friend ReadOnly Rows As Rows(Of Core.User)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Users are ordered by ID. Container builds a new UserList for every Users lookup, and
        ' Users(Name) matches through Rows.First in any case.
        Rows = New Rows(Of Core.User)(Container, "User", "", "ID", {"Name"}, Function() New User(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.User
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.User
        Return Rows.Load(GUID)
    End Function
    ''' <summary>
    ''' Entry ends up Nothing exactly when the method returns False.
    ''' </summary>
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.User) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.User) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' InitializeDB inserts the administrator through this method, after the site row exists.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.User) As Boolean
        Return Rows.Insert(Entry)
    End Function
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.User) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.User) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.User) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class

Public Class SiteList
    Inherits Core.SiteList

    Friend ReadOnly Rows As Rows(Of Core.Site)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Initialize reads this list before any site is chosen. When no SlugName matches the host,
        ' it takes the first row in this ID order.
        Rows = New Rows(Of Core.Site)(Container, "Site", "", "ID", {"Name"}, Function() New Site(Container))
    End Sub

    Public Overrides Function Load(ByVal ID As Integer) As Core.Site
        Return Rows.Load(ID)
    End Function
    Public Overrides Function Load(ByVal GUID As Guid) As Core.Site
        Return Rows.Load(GUID)
    End Function
    Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As Core.Site) As Boolean
        Entry = Rows.Load(ID)
        Return Entry IsNot Nothing
    End Function
    Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Core.Site) As Boolean
        Entry = Rows.Load(GUID)
        Return Entry IsNot Nothing
    End Function
    ''' <summary>
    ''' InitializeDB inserts its site here, then saves the site's settings with Update by ID once
    ''' they are set.
    ''' </summary>
    Public Overrides Function Insert(ByVal Entry As Core.Site) As Boolean
        Return Rows.Insert(Entry)
    End Function
    ''' <summary>
    ''' The ID argument picks the row through the "ID" column; InitializeDB passes the site's own
    ''' ID.
    ''' </summary>
    Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As Core.Site) As Boolean
        Return Rows.Update("ID", ID, Entry)
    End Function
    Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Core.Site) As Boolean
        Return Rows.Update("GUID", GUID, Entry)
    End Function
    Public Overrides Function InsertorUpdate(ByVal Entry As Core.Site) As Boolean
        Return Rows.InsertorUpdate(Entry)
    End Function
    Public Overrides Function Del(ByVal ID As Integer) As Boolean
        Return Rows.Del("ID", ID)
    End Function
    Public Overrides Function Del(ByVal GUID As Guid) As Boolean
        Return Rows.Del("GUID", GUID)
    End Function
    ''' <summary>
    ''' As in every list here, Params and this list object go to Rows.List as they are.
    ''' </summary>
    Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
        Return Rows.List(Me, Params)
    End Function
End Class
