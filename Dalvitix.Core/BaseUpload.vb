' Holds the stored fields of an uploaded file record as an abstract base for concrete upload
' types, and exposes each field through an overridable property that satisfies IUpload. Besides
' the common record fields, it carries a post reference, the file size, download and view counts,
' the upload kind, the original file name, content type text, and a thumbnail reference and flag.
' Each property simply stores or returns its backing field. Meta is the exception: setting it
' parses text into the inherited MetaItem, and every get serializes MetaItem back.
Imports System
Imports Dalvitix.Common

Public MustInherit Class BaseUpload
	Inherits BaseEntry
	Implements IUpload
	

#Region " 成员 "
	
	
	''' <summary>
	''' String fields start as String.Empty, so their getters return empty text rather than Nothing
	''' until something else is assigned. The setters store Nothing as given.
	''' </summary>
	Private FSlugName As String = String.Empty

	Private FContent As String = String.Empty

	''' <summary>
	''' Date fields hold the Date default of midnight, 1 January of year 1, until assigned. This
	''' class never sets the current time itself.
	''' </summary>
	Private FCreateTime As Date
	
	Private FID As Integer
	
	Private FIntro As String = String.Empty
	
	Private FIsDelete As Boolean
	
	Private FIsDisable As Boolean
	
	Private FIsUnaudited As Boolean
	
	Private FModifiTime As Date
	
	Private FName As String = String.Empty
	
	Private FNote As String = String.Empty
	
	''' <summary>
	''' Every Guid field, including PostGUID and ThumbGUID, defaults to Guid.Empty until assigned.
	''' </summary>
	Private FParentGUID As Guid
	
	Private FSiteGUID As Guid
	
	Private FUserGUID As Guid
	
	Private FGUID As Guid
	
	Private FPostGUID As Guid
	
	''' <summary>
	''' Cached text of the metadata. The Meta getter rebuilds it from MetaItem on each read, so its
	''' stored value only matters right after a set.
	''' </summary>
	Private FMeta As String = String.Empty
	
	Private FOrder As Integer
	
	''' <summary>
	''' Download and view counters start at zero and only change when a caller assigns them. Nothing
	''' here increments them.
	''' </summary>
	Private FDownloadCount As Integer
	
	''' <summary>
	''' Size is a 32-bit Integer, so the largest value it can hold is 2,147,483,647. The setter
	''' performs no range check.
	''' </summary>
	Private FSize As Integer
	
	''' <summary>
	''' Starts as UploadType.Unknown, so a new upload has a defined kind before one is assigned.
	''' </summary>
	Private FType As UploadType = Core.UploadType.Unknown
	
	Private FViewCount As Integer
	
	Private FOriginalName As String = String.Empty
	
	''' <summary>
	''' ThumbGUID and IsThumb are stored independently. Setting one does not change or check the
	''' other.
	''' </summary>
	Private FThumbGUID As Guid
	
	Private FIsThumb As Boolean
	
	Private FContentType As String = String.Empty
	
	
#End Region

#Region " 公开属性 "
       ''' <summary>
       ''' Overridable so a derived upload type can add behaviour. Because the property also
       ''' implements IUpload, calls made through the interface reach the override as well.
       ''' </summary>
       Public Overridable Property SlugName() As String Implements IUpload.SlugName
           Get
               Return Me.FSlugName
           End Get
           Set(ByVal value As String)
               Me.FSlugName = value
           End Set
       End Property

	Public Overridable Property Content() As String Implements IUpload.Content
		Set(ByVal value As String)
			Me.FContent = value
		End Set
		Get
			Return Me.FContent
		End Get

	End Property
	
	
	Public Overridable Property CreateTime() As Date Implements IUpload.CreateTime
		Set(ByVal value As Date)
			Me.FCreateTime = value
		End Set
		Get
			Return Me.FCreateTime
		End Get

	End Property
	
	
	Public Overridable Property ID() As Integer Implements IUpload.ID
		Set(ByVal value As Integer)
			Me.FID = value
		End Set
		Get
			Return Me.FID
		End Get

	End Property
	
	
	Public Overridable Property Intro() As String Implements IUpload.Intro
		Set(ByVal value As String)
			Me.FIntro = value
		End Set
		Get
			Return Me.FIntro
		End Get

	End Property
	
	
	Public Overridable Property IsDelete() As Boolean Implements IUpload.IsDelete
		Set(ByVal value As Boolean)
			Me.FIsDelete = value
		End Set
		Get
			Return Me.FIsDelete
		End Get

	End Property
	
	
	Public Overridable Property IsDisable() As Boolean Implements IUpload.IsDisable
		Set(ByVal value As Boolean)
			Me.FIsDisable = value
		End Set
		Get
			Return Me.FIsDisable
		End Get

	End Property
	
	
	Public Overridable Property IsUnaudited() As Boolean Implements IUpload.IsUnaudited
		Set(ByVal value As Boolean)
			Me.FIsUnaudited = value
		End Set
		Get
			Return Me.FIsUnaudited
		End Get

	End Property
	
	
	Public Overridable Property ModifiTime() As Date Implements IUpload.ModifiTime
		Set(ByVal value As Date)
			Me.FModifiTime = value
		End Set
		Get
			Return Me.FModifiTime
		End Get

	End Property
	
	
	Public Overridable Property Name() As String Implements IUpload.Name
		Set(ByVal value As String)
			Me.FName = value
		End Set
		Get
			Return Me.FName
		End Get

	End Property
	
	
	Public Overridable Property Note() As String Implements IUpload.Note
		Set(ByVal value As String)
			Me.FNote = value
		End Set
		Get
			Return Me.FNote
		End Get

	End Property
	
	
	Public Overridable Property ParentGUID() As Guid Implements IUpload.ParentGUID
		Set(ByVal value As Guid)
			Me.FParentGUID = value
		End Set
		Get
			Return Me.FParentGUID
		End Get

	End Property
	
	
	Public Overridable Property SiteGUID() As Guid Implements IUpload.SiteGUID
		Set(ByVal value As Guid)
			Me.FSiteGUID = value
		End Set
		Get
			Return Me.FSiteGUID
		End Get

	End Property
	
	
	Public Overridable Property UserGUID() As Guid Implements IUpload.UserGUID
		Set(ByVal value As Guid)
			Me.FUserGUID = value
		End Set
		Get
			Return Me.FUserGUID
		End Get

	End Property
	
	
	Public Overridable Property GUID() As Guid Implements IUpload.GUID
		Set(ByVal value As Guid)
			Me.FGUID = value
		End Set
		Get
			Return Me.FGUID
		End Get

	End Property
	
	
	Public Overridable Property PostGUID() As Guid Implements IUpload.PostGUID
		Set(ByVal value As Guid)
			Me.FPostGUID = value
		End Set
		Get
			Return Me.FPostGUID
		End Get

	End Property
	
	
	''' <summary>
	''' Setting replaces MetaItem with a fresh collection, so any entries placed in MetaItem before
	''' this call are lost.
	''' </summary>
	Public Overridable Property Meta() As String Implements IUpload.Meta
		Set(ByVal value As String)
			Me.FMeta = value
               ' Only a non-empty string is parsed. Assigning Nothing or String.Empty clears
               ' MetaItem.
               If Not String.IsNullOrEmpty(Me.FMeta) Then Me.MetaItem = New ItemConfig(Of Item)().LoadString(Me.FMeta) Else Me.MetaItem = New ItemConfig(Of Item)()
		End Set
		Get
               ' An empty collection yields String.Empty rather than serialized output. For
               ' example, text that parses to zero items reads back as String.Empty, not as the
               ' text that was set.
               If Me.MetaItem.Count = 0 Then
                   Me.FMeta = String.Empty
               Else
                   ' Re-serializing on every read means changes made directly to MetaItem show up
                   ' here without going through the setter.
                   Me.FMeta = Me.MetaItem.Serialize()
               End If
			Return Me.FMeta
		End Get

	End Property
	
	
	Public Overridable Property Order() As Integer Implements IUpload.Order
		Set(ByVal value As Integer)
			Me.FOrder = value
		End Set
		Get
			Return Me.FOrder
		End Get

	End Property
	
	
	Public Overridable Property DownloadCount() As Integer Implements IUpload.DownloadCount
		Set(ByVal value As Integer)
			Me.FDownloadCount = value
		End Set
		Get
			Return Me.FDownloadCount
		End Get

	End Property
	
	
	Public Overridable Property Size() As Integer Implements IUpload.Size
		Set(ByVal value As Integer)
			Me.FSize = value
		End Set
		Get
			Return Me.FSize
		End Get

	End Property
	
	
	''' <summary>
	''' Visual Basic enums accept any value of their underlying type, so this setter also stores
	''' numbers that match no named UploadType member.
	''' </summary>
	Public Overridable Property Type() As UploadType Implements IUpload.Type
		Set(ByVal value As UploadType)
			Me.FType = value
		End Set
		Get
			Return Me.FType
		End Get

	End Property
	
	
	Public Overridable Property ViewCount() As Integer Implements IUpload.ViewCount
		Set(ByVal value As Integer)
			Me.FViewCount = value
		End Set
		Get
			Return Me.FViewCount
		End Get

	End Property
	
	
	Public Overridable Property OriginalName() As String Implements IUpload.OriginalName
		Set(ByVal value As String)
			Me.FOriginalName = value
		End Set
		Get
			Return Me.FOriginalName
		End Get

	End Property
	
	
	Public Overridable Property ThumbGUID() As Guid Implements IUpload.ThumbGUID
		Set(ByVal value As Guid)
			Me.FThumbGUID = value
		End Set
		Get
			Return Me.FThumbGUID
		End Get

	End Property
	
	
	Public Overridable Property IsThumb() As Boolean Implements IUpload.IsThumb
		Set(ByVal value As Boolean)
			Me.FIsThumb = value
		End Set
		Get
			Return Me.FIsThumb
		End Get

	End Property
	
	
	Public Overridable Property ContentType() As String Implements IUpload.ContentType
		Set(ByVal value As String)
			Me.FContentType = value
		End Set
		Get
			Return Me.FContentType
		End Get

	End Property
	
#End Region

End Class
