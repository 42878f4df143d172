Imports System.Collections.Generic
Imports System
Imports Dalvitix.Common

''' <summary>
''' 模块抽象类
''' </summary>
Public MustInherit Class BaseModule
	Inherits BaseEntry
	Implements IModule
	

#Region " 成员 "

	''' <summary>
	''' String fields start as String.Empty rather than Nothing, so every text property of a new
	''' module reads as empty until assigned. Guid and Date fields start at their zero values.
	''' </summary>
	Private FSlugName As String = String.Empty

	''' <summary>
	''' Content and Intro are separate texts; setting one never fills or trims the other, and
	''' neither setter checks length or format.
	''' </summary>
	Private FContent As String = String.Empty

	''' <summary>
	''' FCreateTime is not set on construction, so CreateTime reads Date.MinValue until a caller
	''' assigns it.
	''' </summary>
	Private FCreateTime As Date
	
	''' <summary>
	''' ID and GUID are separate identities and nothing here generates either, so a new module has
	''' ID 0 and a GUID equal to Guid.Empty until both are assigned.
	''' </summary>
	Private FID As Integer
	
	Private FIntro As String = String.Empty
	
	''' <summary>
	''' Each flag field changes only through its own property, and no setter here touches another
	''' flag, so combinations such as IsDelete and IsDisable both True are kept as given.
	''' </summary>
	Private FIsDelete As Boolean
	
	Private FIsDisable As Boolean
	
	Private FIsUnaudited As Boolean
	
	''' <summary>
	''' No other setter here updates ModifiTime, so editing Name or Content leaves it unchanged
	''' unless the caller also assigns it.
	''' </summary>
	Private FModifiTime As Date
	
	Private FName As String = String.Empty
	
	Private FNote As String = String.Empty
	
	''' <summary>
	''' ParentGUID, SiteGUID and UserGUID hold only a Guid. The linked records are neither loaded
	''' nor checked here, and an unassigned link reads as Guid.Empty.
	''' </summary>
	Private FParentGUID As Guid
	
	Private FSiteGUID As Guid
	
	Private FUserGUID As Guid
	
	Private FGUID As Guid
	
	''' <summary>
	''' FMeta works as a cache for the Meta property and is overwritten on every read of Meta, so
	''' reading the field directly can give text older than MetaItem.
	''' </summary>
	Private FMeta As String = String.Empty
	
	''' <summary>
	''' Order is stored with no range check, so zero, negative and repeated values are all kept as
	''' given.
	''' </summary>
	Private FOrder As Integer
	
	Private FIsHidden As Boolean
	
	''' <summary>
	''' Type reads as ModuleType.Unknown until a value is assigned.
	''' </summary>
	Private FType As ModuleType = Core.ModuleType.Unknown
	
	Private FIdName As String = String.Empty
	
	''' <summary>
	''' Widget is a plain Integer; nothing here ties its value to Type or checks it against a range.
	''' </summary>
	Private FWidget As Integer
	
	Private FIsSystem As Boolean
	
	Private FIsAuto As Boolean
	
	Private FIsLock As Boolean
	
	Private FIsHideTitle As Boolean

#End Region

#Region " 公开属性 "

	''' <summary>
	''' Every setter in this class stores the value as given, Nothing included, so a string property
	''' set to Nothing reads Nothing afterwards rather than the String.Empty default.
	''' </summary>
	Public Overridable Property SlugName() As String Implements IModule.SlugName
		Get
			Return Me.FSlugName
		End Get
		Set(ByVal value As String)
			Me.FSlugName = value
		End Set
	End Property

	Public Overridable Property Content() As String Implements IModule.Content
		Set(ByVal value As String)
			Me.FContent = value
		End Set
		Get
			Return Me.FContent
		End Get

	End Property
	
	
	''' <summary>
	''' All properties are Overridable and implement IModule, so a call made through IModule runs a
	''' derived class's override if one exists.
	''' </summary>
	Public Overridable Property CreateTime() As Date Implements IModule.CreateTime
		Set(ByVal value As Date)
			Me.FCreateTime = value
		End Set
		Get
			Return Me.FCreateTime
		End Get

	End Property
	
	
	Public Overridable Property ID() As Integer Implements IModule.ID
		Set(ByVal value As Integer)
			Me.FID = value
		End Set
		Get
			Return Me.FID
		End Get

	End Property
	
	
	Public Overridable Property Intro() As String Implements IModule.Intro
		Set(ByVal value As String)
			Me.FIntro = value
		End Set
		Get
			Return Me.FIntro
		End Get

	End Property
	
	
	Public Overridable Property IsDelete() As Boolean Implements IModule.IsDelete
		Set(ByVal value As Boolean)
			Me.FIsDelete = value
		End Set
		Get
			Return Me.FIsDelete
		End Get

	End Property
	
	
	Public Overridable Property IsDisable() As Boolean Implements IModule.IsDisable
		Set(ByVal value As Boolean)
			Me.FIsDisable = value
		End Set
		Get
			Return Me.FIsDisable
		End Get

	End Property
	
	
	Public Overridable Property IsUnaudited() As Boolean Implements IModule.IsUnaudited
		Set(ByVal value As Boolean)
			Me.FIsUnaudited = value
		End Set
		Get
			Return Me.FIsUnaudited
		End Get

	End Property
	
	
	Public Overridable Property ModifiTime() As Date Implements IModule.ModifiTime
		Set(ByVal value As Date)
			Me.FModifiTime = value
		End Set
		Get
			Return Me.FModifiTime
		End Get

	End Property
	
	
	Public Overridable Property Name() As String Implements IModule.Name
		Set(ByVal value As String)
			Me.FName = value
		End Set
		Get
			Return Me.FName
		End Get

	End Property
	
	
	Public Overridable Property Note() As String Implements IModule.Note
		Set(ByVal value As String)
			Me.FNote = value
		End Set
		Get
			Return Me.FNote
		End Get

	End Property
	
	
	Public Overridable Property ParentGUID() As Guid Implements IModule.ParentGUID
		Set(ByVal value As Guid)
			Me.FParentGUID = value
		End Set
		Get
			Return Me.FParentGUID
		End Get

	End Property
	
	
	Public Overridable Property SiteGUID() As Guid Implements IModule.SiteGUID
		Set(ByVal value As Guid)
			Me.FSiteGUID = value
		End Set
		Get
			Return Me.FSiteGUID
		End Get

	End Property
	
	
	Public Overridable Property UserGUID() As Guid Implements IModule.UserGUID
		Set(ByVal value As Guid)
			Me.FUserGUID = value
		End Set
		Get
			Return Me.FUserGUID
		End Get

	End Property
	
	
	Public Overridable Property GUID() As Guid Implements IModule.GUID
		Set(ByVal value As Guid)
			Me.FGUID = value
		End Set
		Get
			Return Me.FGUID
		End Get

	End Property
	
	
	''' <summary>
	''' Meta is a serialized view of MetaItem, which is held by BaseEntry. This property is what
	''' keeps the text and the item collection in step.
	''' </summary>
	Public Overridable Property Meta() As String Implements IModule.Meta
		Set(ByVal value As String)
			' The raw text goes into FMeta first because the next line parses from FMeta. It is
			' kept only until the next read of Meta replaces it.
			Me.FMeta = value
			' Only a non-empty string is parsed. Assigning Nothing or String.Empty clears
			' MetaItem, so the getter then reads String.Empty.
			If Not String.IsNullOrEmpty(Me.FMeta) Then Me.MetaItem = New ItemConfig(Of Item)().LoadString(Me.FMeta) Else Me.MetaItem = New ItemConfig(Of Item)()
		End Set
		Get
               ' The getter never returns the raw assigned text. It re-serializes MetaItem on
               ' every read, so changes made through MetaItem show up here, and an empty
               ' collection reads as String.Empty.
               If Me.MetaItem.Count = 0 Then
                   ' Reading Meta writes FMeta as a side effect: the getter both refreshes the
                   ' cached field and returns it.
                   Me.FMeta = String.Empty
               Else
                   Me.FMeta = Me.MetaItem.Serialize()
               End If
			Return Me.FMeta
		End Get

	End Property
	
	
	Public Overridable Property Order() As Integer Implements IModule.Order
		Set(ByVal value As Integer)
			Me.FOrder = value
		End Set
		Get
			Return Me.FOrder
		End Get

	End Property
	
	
	Public Overridable Property IsHidden() As Boolean Implements IModule.IsHidden
		Set(ByVal value As Boolean)
			Me.FIsHidden = value
		End Set
		Get
			Return Me.FIsHidden
		End Get

	End Property
	
	
	''' <summary>
	''' Type accepts any ModuleType value, Unknown included, without a check, and it is not derived
	''' from Widget, IdName or Meta.
	''' </summary>
	Public Overridable Property Type() As ModuleType Implements IModule.Type
		Set(ByVal value As ModuleType)
			Me.FType = value
		End Set
		Get
			Return Me.FType
		End Get

	End Property
	
	
	''' <summary>
	''' IdName is stored apart from Name and SlugName; none of the three is derived from or checked
	''' against the others.
	''' </summary>
	Public Overridable Property IdName() As String Implements IModule.IdName
		Set(ByVal value As String)
			Me.FIdName = value
		End Set
		Get
			Return Me.FIdName
		End Get

	End Property
	
	
	Public Overridable Property Widget() As Integer Implements IModule.Widget
		Set(ByVal value As Integer)
			Me.FWidget = value
		End Set
		Get
			Return Me.FWidget
		End Get

	End Property
	
	
	''' <summary>
	''' IsSystem, IsAuto, IsLock and IsHideTitle are only stored here. No setter in this class reads
	''' them, so IsLock does not stop other properties from being changed.
	''' </summary>
	Public Overridable Property IsSystem() As Boolean Implements IModule.IsSystem
		Set(ByVal value As Boolean)
			Me.FIsSystem = value
		End Set
		Get
			Return Me.FIsSystem
		End Get

	End Property
	
	
	Public Overridable Property IsAuto() As Boolean Implements IModule.IsAuto
		Set(ByVal value As Boolean)
			Me.FIsAuto = value
		End Set
		Get
			Return Me.FIsAuto
		End Get

	End Property
	
	
	Public Overridable Property IsLock() As Boolean Implements IModule.IsLock
		Set(ByVal value As Boolean)
			Me.FIsLock = value
		End Set
		Get
			Return Me.FIsLock
		End Get

	End Property
	
	
	Public Overridable Property IsHideTitle() As Boolean Implements IModule.IsHideTitle
		Set(ByVal value As Boolean)
			Me.FIsHideTitle = value
		End Set
		Get
			Return Me.FIsHideTitle
		End Get

	End Property
	
#End Region

End Class
