' Holds the stored fields of a site record as an abstract base that concrete site types inherit
' from, and exposes each field through an overridable property that satisfies ISite. Almost every
' property plainly reads and writes a private backing field, so values pass through unchanged and
' nothing is validated. Meta is the exception: it keeps a string form in step with the inherited
' MetaItem collection. Setting Meta parses the text into MetaItem, and reading Meta serializes
' MetaItem back, so code may edit either side and the next read of Meta reflects MetaItem.
Imports System
Imports Dalvitix.Common

Public MustInherit Class BaseSite
	Inherits BaseEntry
	Implements ISite

#Region " 成员 "

	''' <summary>
	''' Value type describing one column of a site: its identifier, display name, address, sort
	''' position and feed address. Because it is a structure, each assignment or by-value pass makes
	''' a copy, so changing a field on a copy leaves the source untouched.
	''' </summary>
	Public Structure Column

		''' <summary>
		''' 栏目编号
		''' </summary>
		Public Id As String
		''' <summary>
		''' 栏目名称
		''' </summary>
		Public Name As String

		''' <summary>
		''' 栏目URL
		''' </summary>
		Public Url As String

		''' <summary>
		''' 栏目排序
		''' </summary>
		Public Order As Integer

		''' <summary>
		''' RSS的URL
		''' </summary>
		Public RssUrl As String
	End Structure

	''' <summary>
	''' String backing fields start as String.Empty, so a new instance reports empty text rather
	''' than Nothing until a setter stores something else. The setters store Nothing as given.
	''' </summary>
	Private FSlugName As String = String.Empty

	Private FContent As String = String.Empty

	''' <summary>
	''' Date fields hold the Date default of midnight, 1 January of year 1, until assigned. Nothing
	''' here stamps creation or modification times.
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
	''' Guid fields default to Guid.Empty, which the reference properties return until they are
	''' assigned.
	''' </summary>
	Private FParentGUID As Guid
	
	Private FSiteGUID As Guid
	
	Private FUserGUID As Guid
	
	Private FGUID As Guid
	
	''' <summary>
	''' The count fields start at zero and are only stored here. This class never increments them or
	''' checks them against actual records.
	''' </summary>
	Private FCategoryCount As Integer
	
	Private FCommentCount As Integer
	
	Private FPostCount As Integer
	
	Private FUserCount As Integer
	
	Private FViewCount As Integer
	
	''' <summary>
	''' Cached string form of the metadata. The Meta getter overwrites it from MetaItem on every
	''' read, so the stored value only matters right after a set.
	''' </summary>
	Private FMeta As String = String.Empty
	
	Private FOrder As Integer
	
	Private FAttachmentCount As Integer
	
	Private FSetting As String = String.Empty
	
	
#End Region

#Region " 公开属性 "

	''' <summary>
	''' Overridable so a derived site can add behaviour. Because the property also implements ISite,
	''' calls made through the interface reach the override too.
	''' </summary>
	Public Overridable Property SlugName() As String Implements ISite.SlugName
		Get
			Return Me.FSlugName
		End Get
		Set(ByVal value As String)
			Me.FSlugName = value
		End Set
	End Property

	Public Overridable Property Content() As String Implements ISite.Content
		Set(ByVal value As String)
			Me.FContent = value
		End Set
		Get
			Return Me.FContent
		End Get

	End Property
	
	
	Public Overridable Property CreateTime() As Date Implements ISite.CreateTime
		Set(ByVal value As Date)
			Me.FCreateTime = value
		End Set
		Get
			Return Me.FCreateTime
		End Get

	End Property
	
	
	Public Overridable Property ID() As Integer Implements ISite.ID
		Set(ByVal value As Integer)
			Me.FID = value
		End Set
		Get
			Return Me.FID
		End Get

	End Property
	
	
	Public Overridable Property Intro() As String Implements ISite.Intro
		Set(ByVal value As String)
			Me.FIntro = value
		End Set
		Get
			Return Me.FIntro
		End Get

	End Property
	
	
	Public Overridable Property IsDelete() As Boolean Implements ISite.IsDelete
		Set(ByVal value As Boolean)
			Me.FIsDelete = value
		End Set
		Get
			Return Me.FIsDelete
		End Get

	End Property
	
	
	Public Overridable Property IsDisable() As Boolean Implements ISite.IsDisable
		Set(ByVal value As Boolean)
			Me.FIsDisable = value
		End Set
		Get
			Return Me.FIsDisable
		End Get

	End Property
	
	
	Public Overridable Property IsUnaudited() As Boolean Implements ISite.IsUnaudited
		Set(ByVal value As Boolean)
			Me.FIsUnaudited = value
		End Set
		Get
			Return Me.FIsUnaudited
		End Get

	End Property
	
	
	Public Overridable Property ModifiTime() As Date Implements ISite.ModifiTime
		Set(ByVal value As Date)
			Me.FModifiTime = value
		End Set
		Get
			Return Me.FModifiTime
		End Get

	End Property
	
	
	Public Overridable Property Name() As String Implements ISite.Name
		Set(ByVal value As String)
			Me.FName = value
		End Set
		Get
			Return Me.FName
		End Get

	End Property
	
	
	Public Overridable Property Note() As String Implements ISite.Note
		Set(ByVal value As String)
			Me.FNote = value
		End Set
		Get
			Return Me.FNote
		End Get

	End Property
	
	
	Public Overridable Property ParentGUID() As Guid Implements ISite.ParentGUID
		Set(ByVal value As Guid)
			Me.FParentGUID = value
		End Set
		Get
			Return Me.FParentGUID
		End Get

	End Property
	
	
	Public Overridable Property SiteGUID() As Guid Implements ISite.SiteGUID
		Set(ByVal value As Guid)
			Me.FSiteGUID = value
		End Set
		Get
			Return Me.FSiteGUID
		End Get

	End Property
	
	
	Public Overridable Property UserGUID() As Guid Implements ISite.UserGUID
		Set(ByVal value As Guid)
			Me.FUserGUID = value
		End Set
		Get
			Return Me.FUserGUID
		End Get

	End Property
	
	
	Public Overridable Property GUID() As Guid Implements ISite.GUID
		Set(ByVal value As Guid)
			Me.FGUID = value
		End Set
		Get
			Return Me.FGUID
		End Get

	End Property
	
	
	Public Overridable Property CategoryCount() As Integer Implements ISite.CategoryCount
		Set(ByVal value As Integer)
			Me.FCategoryCount = value
		End Set
		Get
			Return Me.FCategoryCount
		End Get

	End Property
	
	
	Public Overridable Property CommentCount() As Integer Implements ISite.CommentCount
		Set(ByVal value As Integer)
			Me.FCommentCount = value
		End Set
		Get
			Return Me.FCommentCount
		End Get

	End Property
	
	
	Public Overridable Property PostCount() As Integer Implements ISite.PostCount
		Set(ByVal value As Integer)
			Me.FPostCount = value
		End Set
		Get
			Return Me.FPostCount
		End Get

	End Property
	
	
	Public Overridable Property UserCount() As Integer Implements ISite.UserCount
		Set(ByVal value As Integer)
			Me.FUserCount = value
		End Set
		Get
			Return Me.FUserCount
		End Get

	End Property
	
	
	Public Overridable Property ViewCount() As Integer Implements ISite.ViewCount
		Set(ByVal value As Integer)
			Me.FViewCount = value
		End Set
		Get
			Return Me.FViewCount
		End Get

	End Property
	
	
	''' <summary>
	''' Setting replaces MetaItem outright, so the new text discards any entries that were added to
	''' MetaItem earlier.
	''' </summary>
	Public Overridable Property Meta() As String Implements ISite.Meta
		Set(ByVal value As String)
			Me.FMeta = value
               ' Only a non-empty string is parsed. Nothing or String.Empty clears MetaItem.
               If Not String.IsNullOrEmpty(Me.FMeta) Then Me.MetaItem = New ItemConfig(Of Item)().LoadString(Me.FMeta) Else Me.MetaItem = New ItemConfig(Of Item)()
		End Set
		Get
               ' An empty collection is reported as String.Empty rather than as whatever Serialize
               ' gives for no entries. For example, if Meta is set to non-empty text that parses
               ' to zero items, reading it back returns String.Empty, not the original text.
               If Me.MetaItem.Count = 0 Then
                   Me.FMeta = String.Empty
               Else
                   ' Serializing on every read makes direct changes to MetaItem visible here
                   ' without calling the setter.
                   Me.FMeta = Me.MetaItem.Serialize()
               End If
			Return Me.FMeta
		End Get

	End Property
	
	
	Public Overridable Property Order() As Integer Implements ISite.Order
		Set(ByVal value As Integer)
			Me.FOrder = value
		End Set
		Get
			Return Me.FOrder
		End Get

	End Property
	
	
	Public Overridable Property AttachmentCount() As Integer Implements ISite.AttachmentCount
		Set(ByVal value As Integer)
			Me.FAttachmentCount = value
		End Set
		Get
			Return Me.FAttachmentCount
		End Get

	End Property
	
	
	Public Overridable Property Setting() As String Implements ISite.Setting
		Set(ByVal value As String)
			Me.FSetting = value
		End Set
		Get
			Return Me.FSetting
		End Get

	End Property
	
#End Region

End Class
