''' <summary>
''' Declares a record with the seventeen fields shared with ILink, IMember and IModule, then a
''' Setting string and six Integer counts: users, categories, posts, comments, views and
''' attachments.
''' </summary>
Public Interface ISite
	Property ID() As Integer
	Property GUID() As Guid
	Property IsDisable() As Boolean
	Property IsUnaudited() As Boolean
	Property IsDelete() As Boolean
	Property Name() As String
	Property SlugName() As String
	Property Intro() As String
	Property Content() As String
	Property Note() As String
	Property CreateTime() As DateTime
	Property ModifiTime() As DateTime
	Property ParentGUID() As Guid
	Property SiteGUID() As Guid
	Property UserGUID() As Guid
	Property [Order]() As Integer
	Property Meta() As String
	Property Setting() As String
	Property UserCount() As Integer
	Property CategoryCount() As Integer
	Property PostCount() As Integer
	Property CommentCount() As Integer
	Property ViewCount() As Integer
	Property AttachmentCount() As Integer
End Interface
