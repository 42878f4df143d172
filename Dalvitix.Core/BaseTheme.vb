Imports System
Imports Dalvitix.Common

''' <summary>
''' Theme record. It adds descriptive strings (screenshot, author details, source, version,
''' publish) to the shared entry fields, all stored exactly as given.
''' </summary>
Public MustInherit Class BaseTheme
	Inherits BaseEntry
	Implements ITheme

#Region " 成员 "
	
	''' <summary>
	''' String fields default to String.Empty rather than Nothing. Guid and Date fields start at
	''' their zero values.
	''' </summary>
	Private FSlugName As String = String.Empty

	''' <summary>
	''' FContent holds the theme's body text as given; its setter does no trimming, so leading and
	''' trailing whitespace is kept.
	''' </summary>
	Private FContent As String = String.Empty

	''' <summary>
	''' CreateTime and ModifiTime start at Date.MinValue and no setter here updates either one, so
	''' both keep that value until assigned.
	''' </summary>
	Private FCreateTime As Date
	
	Private FID As Integer
	
	Private FIntro As String = String.Empty
	
	''' <summary>
	''' The three status flags are independent booleans; setting IsDelete, for example, leaves
	''' IsDisable and IsUnaudited as they were.
	''' </summary>
	Private FIsDelete As Boolean
	
	Private FIsDisable As Boolean
	
	Private FIsUnaudited As Boolean
	
	Private FModifiTime As Date
	
	Private FName As String = String.Empty
	
	Private FNote As String = String.Empty
	
	''' <summary>
	''' The Guid links are stored only. An unassigned ParentGUID, SiteGUID or UserGUID reads as
	''' Guid.Empty, and the linked records are never looked up here.
	''' </summary>
	Private FParentGUID As Guid
	
	Private FSiteGUID As Guid
	
	Private FUserGUID As Guid
	
	Private FGUID As Guid
	
	''' <summary>
	''' FMeta holds whatever the last Meta read produced, because the Meta getter overwrites it;
	''' MetaItem, not this field, carries the lasting state.
	''' </summary>
	Private FMeta As String = String.Empty
	
	Private FOrder As Integer
	
	''' <summary>
	''' ScreenShot is a plain string stored as given, with no check of its content.
	''' </summary>
	Private FScreenShot As String = String.Empty
	
	''' <summary>
	''' Author is free text kept apart from UserGUID; neither is derived from or checked against the
	''' other.
	''' </summary>
	Private FAuthor As String = String.Empty
	
	Private FAuthorEmail As String = String.Empty
	
	Private FAuthorUrl As String = String.Empty
	
	''' <summary>
	''' Source and SourceUrl are two unrelated strings; setting one does not fill or clear the
	''' other.
	''' </summary>
	Private FSource As String = String.Empty
	
	Private FSourceUrl As String = String.Empty
	
	''' <summary>
	''' Version and Publish are plain strings. Nothing here parses them or checks their format.
	''' </summary>
	Private FVersion As String = String.Empty
	
	''' <summary>
	''' Publish is a String while CreateTime and ModifiTime are Date, so nothing here converts
	''' between them or orders themes by it.
	''' </summary>
	Private FPublish As String = String.Empty
	
	
#End Region

#Region " 公开属性 "
       ''' <summary>
       ''' Each setter stores the value as given, Nothing included; after SlugName is set to
       ''' Nothing, the getter returns Nothing, not the String.Empty default.
       ''' </summary>
       Public Overridable Property SlugName() As String Implements ITheme.SlugName
           Get
               Return Me.FSlugName
           End Get
           Set(ByVal value As String)
               Me.FSlugName = value
           End Set
       End Property

	Public Overridable Property Content() As String Implements ITheme.Content
		Set(ByVal value As String)
			Me.FContent = value
		End Set
		Get
			Return Me.FContent
		End Get

	End Property
	
	
	Public Overridable Property CreateTime() As Date Implements ITheme.CreateTime
		Set(ByVal value As Date)
			Me.FCreateTime = value
		End Set
		Get
			Return Me.FCreateTime
		End Get

	End Property
	
	
	''' <summary>
	''' ID and GUID are assigned separately and nothing here generates them, so a new theme has ID 0
	''' and Guid.Empty.
	''' </summary>
	Public Overridable Property ID() As Integer Implements ITheme.ID
		Set(ByVal value As Integer)
			Me.FID = value
		End Set
		Get
			Return Me.FID
		End Get

	End Property
	
	
	Public Overridable Property Intro() As String Implements ITheme.Intro
		Set(ByVal value As String)
			Me.FIntro = value
		End Set
		Get
			Return Me.FIntro
		End Get

	End Property
	
	
	Public Overridable Property IsDelete() As Boolean Implements ITheme.IsDelete
		Set(ByVal value As Boolean)
			Me.FIsDelete = value
		End Set
		Get
			Return Me.FIsDelete
		End Get

	End Property
	
	
	Public Overridable Property IsDisable() As Boolean Implements ITheme.IsDisable
		Set(ByVal value As Boolean)
			Me.FIsDisable = value
		End Set
		Get
			Return Me.FIsDisable
		End Get

	End Property
	
	
	Public Overridable Property IsUnaudited() As Boolean Implements ITheme.IsUnaudited
		Set(ByVal value As Boolean)
			Me.FIsUnaudited = value
		End Set
		Get
			Return Me.FIsUnaudited
		End Get

	End Property
	
	
	Public Overridable Property ModifiTime() As Date Implements ITheme.ModifiTime
		Set(ByVal value As Date)
			Me.FModifiTime = value
		End Set
		Get
			Return Me.FModifiTime
		End Get

	End Property
	
	
	Public Overridable Property Name() As String Implements ITheme.Name
		Set(ByVal value As String)
			Me.FName = value
		End Set
		Get
			Return Me.FName
		End Get

	End Property
	
	
	Public Overridable Property Note() As String Implements ITheme.Note
		Set(ByVal value As String)
			Me.FNote = value
		End Set
		Get
			Return Me.FNote
		End Get

	End Property
	
	
	Public Overridable Property ParentGUID() As Guid Implements ITheme.ParentGUID
		Set(ByVal value As Guid)
			Me.FParentGUID = value
		End Set
		Get
			Return Me.FParentGUID
		End Get

	End Property
	
	
	Public Overridable Property SiteGUID() As Guid Implements ITheme.SiteGUID
		Set(ByVal value As Guid)
			Me.FSiteGUID = value
		End Set
		Get
			Return Me.FSiteGUID
		End Get

	End Property
	
	
	Public Overridable Property UserGUID() As Guid Implements ITheme.UserGUID
		Set(ByVal value As Guid)
			Me.FUserGUID = value
		End Set
		Get
			Return Me.FUserGUID
		End Get

	End Property
	
	
	Public Overridable Property GUID() As Guid Implements ITheme.GUID
		Set(ByVal value As Guid)
			Me.FGUID = value
		End Set
		Get
			Return Me.FGUID
		End Get

	End Property
	
	
	''' <summary>
	''' Meta mirrors MetaItem from BaseEntry. What is read back is a fresh serialization, not
	''' the assigned text.
	''' </summary>
	Public Overridable Property Meta() As String Implements ITheme.Meta
		Set(ByVal value As String)
			' FMeta is assigned before parsing because the next line parses from FMeta rather than
			' from value.
			Me.FMeta = value
               ' Only a non-empty string is parsed. Nothing or String.Empty clears MetaItem.
               If Not String.IsNullOrEmpty(Me.FMeta) Then Me.MetaItem = New ItemConfig(Of Item)().LoadString(Me.FMeta) Else Me.MetaItem = New ItemConfig(Of Item)()
		End Set
		Get
               ' An empty MetaItem reads as String.Empty. Otherwise the items are serialized on
               ' each read, so edits made through MetaItem show up here.
               If Me.MetaItem.Count = 0 Then
                   ' The getter writes FMeta as well as returning it, so every read refreshes the
                   ' cached field.
                   Me.FMeta = String.Empty
               Else
                   Me.FMeta = Me.MetaItem.Serialize()
               End If
               ' For example, after MetaItem gains one item, Meta returns that item's serialized
               ' form, even if Meta was last set to String.Empty.
               Return Me.FMeta
		End Get

	End Property
	
	
	''' <summary>
	''' Order is stored with no range check, so negative and repeated values are kept as given.
	''' </summary>
	Public Overridable Property Order() As Integer Implements ITheme.Order
		Set(ByVal value As Integer)
			Me.FOrder = value
		End Set
		Get
			Return Me.FOrder
		End Get

	End Property
	
	
	Public Overridable Property ScreenShot() As String Implements ITheme.ScreenShot
		Set(ByVal value As String)
			Me.FScreenShot = value
		End Set
		Get
			Return Me.FScreenShot
		End Get

	End Property
	
	
	''' <summary>
	''' All properties are Overridable and implement ITheme, so a call made through ITheme reaches a
	''' derived class's override if one exists.
	''' </summary>
	Public Overridable Property Author() As String Implements ITheme.Author
		Set(ByVal value As String)
			Me.FAuthor = value
		End Set
		Get
			Return Me.FAuthor
		End Get

	End Property
	
	
	''' <summary>
	''' AuthorEmail and AuthorUrl are stored without any format check.
	''' </summary>
	Public Overridable Property AuthorEmail() As String Implements ITheme.AuthorEmail
		Set(ByVal value As String)
			Me.FAuthorEmail = value
		End Set
		Get
			Return Me.FAuthorEmail
		End Get

	End Property
	
	
	''' <summary>
	''' AuthorUrl and AuthorEmail are separate strings; setting one leaves the other as it was.
	''' </summary>
	Public Overridable Property AuthorUrl() As String Implements ITheme.AuthorUrl
		Set(ByVal value As String)
			Me.FAuthorUrl = value
		End Set
		Get
			Return Me.FAuthorUrl
		End Get

	End Property
	
	
	Public Overridable Property Source() As String Implements ITheme.Source
		Set(ByVal value As String)
			Me.FSource = value
		End Set
		Get
			Return Me.FSource
		End Get

	End Property
	
	
	Public Overridable Property SourceUrl() As String Implements ITheme.SourceUrl
		Set(ByVal value As String)
			Me.FSourceUrl = value
		End Set
		Get
			Return Me.FSourceUrl
		End Get

	End Property
	
	
	''' <summary>
	''' Assigning Version leaves Publish and ModifiTime unchanged, because each field changes only
	''' through its own setter.
	''' </summary>
	Public Overridable Property Version() As String Implements ITheme.Version
		Set(ByVal value As String)
			Me.FVersion = value
		End Set
		Get
			Return Me.FVersion
		End Get

	End Property
	
	
	Public Overridable Property Publish() As String Implements ITheme.Publish
		Set(ByVal value As String)
			Me.FPublish = value
		End Set
		Get
			Return Me.FPublish
		End Get

	End Property
	
#End Region

End Class
