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

	Private FContent As String = String.Empty

	Private FCreateTime As Date
	
	Private FID As Integer
	
	Private FIntro As String = String.Empty
	
	Private FIsDelete As Boolean
	
	Private FIsDisable As Boolean
	
	Private FIsUnaudited As Boolean
	
	Private FModifiTime As Date
	
	Private FName As String = String.Empty
	
	Private FNote As String = String.Empty
	
	Private FParentID As Guid
	
	Private FSiteID As Guid
	
	Private FUserID As Guid
	
	Private FGUID As Guid
	
	Private FMeta As String = String.Empty
	
	Private FOrder As Integer
	
	Private FIsHidden As Boolean
	
	''' <summary>
	''' Type reads as ModuleType.Unknown until a value is assigned.
	''' </summary>
	Private FType As ModuleType = Core.ModuleType.Unknown
	
	Private FIdName As String = String.Empty
	
	Private FWidget As Integer
	
	Private FIsSystem As Boolean
	
	Private FIsAuto As Boolean
	
	Private FIsLock As Boolean
	
	Private FIsHideTitle As Boolean

#End Region

#Region " 公开属性 "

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
			Me.FParentID = value
		End Set
		Get
			Return Me.FParentID
		End Get

	End Property
	
	
	Public Overridable Property SiteGUID() As Guid Implements IModule.SiteGUID
		Set(ByVal value As Guid)
			Me.FSiteID = value
		End Set
		Get
			Return Me.FSiteID
		End Get

	End Property
	
	
	Public Overridable Property UserGUID() As Guid Implements IModule.UserGUID
		Set(ByVal value As Guid)
			Me.FUserID = value
		End Set
		Get
			Return Me.FUserID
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
	
	
	Public Overridable Property Type() As ModuleType Implements IModule.Type
		Set(ByVal value As ModuleType)
			Me.FType = value
		End Set
		Get
			Return Me.FType
		End Get

	End Property
	
	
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

''' <summary>
''' Builds one pagination bar. Make fills the totals, the first, last, previous and next links,
''' and a window of numbered links, all as public fields.
''' </summary>
Public NotInheritable Class BasePageBar

#Region " 公开信息 "

	''' <summary>
	''' 获取一个页码结构
	''' </summary>
	Public Structure Page

		''' <summary>
		''' 页码
		''' </summary>
		Public Number As Integer

		''' <summary>
		''' 页链接
		''' </summary>
		Public Url As String

		''' <summary>
		''' 是否为当前页
		''' </summary>
		Public IsCurrent As Boolean
	End Structure

#End Region

	''' <summary>
	''' 总页数
	''' </summary>
	Public PageAll As Integer = 0

	''' <summary>
	''' 当前页数
	''' </summary>
	Public PageNow As Integer = 0

	''' <summary>
	''' 首页页码
	''' </summary>
	Public PageFirst As Integer = 0

	''' <summary>
	''' 尾页页码
	''' </summary>
	Public PageLast As Integer = 0

	''' <summary>
	''' 上一页页码
	''' </summary>
	Public PagePrevious As Integer = 0

	''' <summary>
	''' 下一页页码
	''' </summary>
	Public PageNext As Integer = 0

	''' <summary>
	''' 分页条长度
	''' </summary>
	Public PageLength As Integer = 0

	''' <summary>
	''' 分页条开始页码
	''' </summary>
	Public PageBegin As Integer = 0

	''' <summary>
	''' 分页条结尾页码
	''' </summary>
	Public PageEnd As Integer = 0

	''' <summary>
	''' 单个页码属性
	''' </summary>
	Public Pages As List(Of Page) = New List(Of Page)

	''' <summary>
	''' 第一页
	''' </summary>
	Public FirstPage As Page = New Page

	''' <summary>
	''' 最后一页
	''' </summary>
	Public LastPage As Page = New Page

	''' <summary>
	''' 上一页
	''' </summary>
	Public PreviousPage As Page = New Page

	''' <summary>
	''' 下一页
	''' </summary>
	Public NextPage As Page = New Page

	''' <summary>
	''' This stays True until Make runs, so a bar that was never built reports at most one page.
	''' </summary>
	Private FIsOneOrNullPage As Boolean = True

	''' <summary>
	''' 当前是否为只有一页或无此页
	''' </summary>
	Public ReadOnly Property IsOneOrNullPage() As Boolean
		Get
			Return Me.FIsOneOrNullPage
		End Get
	End Property

	''' <summary>
	''' 生成分页条
	''' </summary>
	''' <param name="intOnePageLength">每页长度</param>
	''' <param name="intPageNow">当前页数</param>
	''' <param name="intAllCount">总数</param>
	''' <param name="intPageBarLength">生成分页条长度</param>
	''' <param name="RegexAlias">当前路径模版别名</param>
	''' <param name="PathRegexConfig">当前路径模版信息</param>
	''' <param name="strDefaultUrl">默认第一页时的Url，为空时不加入</param>
	Public Function Make(ByVal intOnePageLength As Integer, ByVal intPageNow As Integer, _
								ByVal intAllCount As Integer, _
								ByVal intPageBarLength As Integer, _
								ByVal RegexAlias As String, _
								ByVal PathRegexConfig As ItemConfig(Of Item), _
								Optional ByVal strDefaultUrl As String = "") As Boolean
		Dim pageItem As Page
		Dim lpage As List(Of Page) = New List(Of Page)
		' PageLength is used as given. With zero or less, PageEnd falls before PageBegin and
		' the loop below adds no pages.
		Me.PageLength = intPageBarLength '保证分页条组成正确

		' This is ceiling division. 45 items at 10 per page give 45 \ 10 + 1 = 5 pages, while
		' 40 items give 4. IIf evaluates both branches, and an intOnePageLength of zero raises
		' DivideByZeroException in Mod. Zero items give PageAll = 0.
		Me.PageAll = CInt(IIf(intAllCount Mod intOnePageLength > 0, intAllCount \ intOnePageLength + 1, intAllCount \ intOnePageLength))
		' PageNow is stored without checking that it lies within 1 to PageAll.
		Me.PageNow = intPageNow
		Me.PageFirst = 1
		Me.PageLast = PageAll
		' Previous and next are clamped to 1 and PageAll. On the first page PagePrevious
		' equals PageNow, and on the last page PageNext does, so both get flagged as current
		' below. With PageAll = 0, PageNext becomes 0.
		Me.PagePrevious = CInt(IIf(PageNow - 1 < 1, 1, PageNow - 1))
		Me.PageNext = CInt(IIf(PageNow + 1 > PageAll, PageAll, PageNow + 1))
		'以上是计算各页数
		Me.PageBegin = PageNow
		' The window starts at the current page and runs forward PageLength pages. It is not
		' centred on the current page.
		Me.PageEnd = PageBegin + PageLength - 1
		'以上是保证分页条能组成的页码最大化
		If PageEnd > PageAll Then
			PageEnd = PageAll
			' Near the end, the window slides back so it still shows PageLength pages ending
			' at PageAll. For example, PageAll 12, PageNow 10 and PageLength 5 give 14, which
			' is cut to 12, so the bar shows 8 to 12. With fewer pages than PageLength, the
			' window starts at 1.
			PageBegin = PageAll - PageLength + 1
			If PageBegin < 1 Then
				PageBegin = 1
			End If
		End If
		'以上是保证到尾页后分页条能充分组成
		Dim path As String = String.Empty

		'以下是生成第一页页码属性
		FirstPage.Number = PageFirst '第1页页码
		' Page 1 is written into {%Page%} as the literal "default", while {%PageNumber%}
		' always gets the number. This lets the URL pattern give the first page its own
		' address.
		PathRegexConfig("{%Page%}").Value = CStr(IIf(PageFirst = 1, "default", PageFirst))
		PathRegexConfig("{%PageNumber%}").Value = CStr(PageFirst)
		' PathRegexConfig is the caller's object and is overwritten for each link. After Make
		' returns, it holds the values of the last numbered page built.
		FirstPage.Url = Functions.Current.GetUrlbyRegex(RegexAlias, PathRegexConfig)
		' PageFirst is always 1, so a non-empty strDefaultUrl always replaces the first-page
		' link.
		If Not String.IsNullOrEmpty(strDefaultUrl) Then
			FirstPage.Url = strDefaultUrl
		End If
		' IsCurrent is only ever set to True and never reset here. The flags on FirstPage,
		' LastPage, PreviousPage and NextPage therefore carry over if Make runs again on the
		' same instance.
		If PageFirst = PageNow Then
			FirstPage.IsCurrent = True '如果page为当前页
		End If
		'以下是生成最后页页码属性
		LastPage.Number = PageLast '最后页页码
		PathRegexConfig("{%Page%}").Value = CStr(IIf(PageLast = 1, "default", PageLast))
		PathRegexConfig("{%PageNumber%}").Value = CStr(PageLast)
		LastPage.Url = Functions.Current.GetUrlbyRegex(RegexAlias, PathRegexConfig)
		If PageLast = PageNow Then
			LastPage.IsCurrent = True '如果page为当前页
		End If
		'以下是生成上一页页码属性
		PreviousPage.Number = PagePrevious '上页码
		PathRegexConfig("{%Page%}").Value = CStr(IIf(PagePrevious = 1, "default", PagePrevious))
		PathRegexConfig("{%PageNumber%}").Value = CStr(PagePrevious)
		PreviousPage.Url = Functions.Current.GetUrlbyRegex(RegexAlias, PathRegexConfig)
		' Only a link that points at page 1 is swapped for strDefaultUrl.
		If PagePrevious = 1 Then
			If Not String.IsNullOrEmpty(strDefaultUrl) Then
				PreviousPage.Url = strDefaultUrl
			End If
		End If
		If PagePrevious = PageNow Then
			PreviousPage.IsCurrent = True '如果page为当前页
		End If
		'以下是生成下一页页码属性
		NextPage.Number = PageNext '下页码
		PathRegexConfig("{%Page%}").Value = CStr(IIf(PageNext = 1, "default", PageNext))
		PathRegexConfig("{%PageNumber%}").Value = CStr(PageNext)
		NextPage.Url = Functions.Current.GetUrlbyRegex(RegexAlias, PathRegexConfig)
		If PageNext = 1 Then
			If Not String.IsNullOrEmpty(strDefaultUrl) Then
				NextPage.Url = strDefaultUrl
			End If
		End If
		If PageNext = PageNow Then
			NextPage.IsCurrent = True '如果page为当前页
		End If
		'以下是生成分页条
		Dim i As Integer
		' Pages is appended to and not cleared here, so each call adds another run of entries
		' after any earlier ones.
		For i = PageBegin To PageEnd
			PathRegexConfig("{%Page%}").Value = CStr(IIf(i = 1, "default", i))
			PathRegexConfig("{%PageNumber%}").Value = CStr(i)
			path = Functions.Current.GetUrlbyRegex(RegexAlias, PathRegexConfig)
			pageItem = New Page
			If i = PageNow Then
				pageItem.IsCurrent = True '如果page为当前页
			End If
			pageItem.Number = i '分页条页码
			pageItem.Url = path
			If i = 1 Then
				If Not String.IsNullOrEmpty(strDefaultUrl) Then
					pageItem.Url = strDefaultUrl
				End If

			End If
			Me.Pages.Add(pageItem)
		Next
		' Zero pages (no items) is treated the same as a single page.
		If (Me.PageAll = 1 Or Me.PageAll = 0) Then Me.FIsOneOrNullPage = True Else Me.FIsOneOrNullPage = False
	End Function
End Class
