' Turns an item count, page size, current page and bar length into page numbers, four navigation
' links and the numbered bar in Pages. Each link's URL comes from writing the page into
' PathRegexConfig's {%Page%} and {%PageNumber%} items and passing the alias and config to
' Functions.Current.GetUrlbyRegex. The shared config is rewritten before each URL is built. Call
' Make once per instance, since Pages is only appended to and the IsCurrent flags are only ever
' set to True.
Imports System.Collections.Generic
Imports System
Imports Dalvitix.Common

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
	''' Stays True until Make has run.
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
		Me.PageLength = intPageBarLength '保证分页条组成正确

		' Rounds up, so 25 items at 10 per page give 25 \ 10 + 1 = 3 pages, and 0 items give 0
		' pages. A page size of zero throws DivideByZeroException.
		Me.PageAll = CInt(IIf(intAllCount Mod intOnePageLength > 0, intAllCount \ intOnePageLength + 1, intAllCount \ intOnePageLength))
		Me.PageNow = intPageNow
		Me.PageFirst = 1
		Me.PageLast = PageAll
		' Clamps to the range 1 to PageAll, so Previous stays on page 1 there. With PageAll 0,
		' PageNext becomes 0.
		Me.PagePrevious = CInt(IIf(PageNow - 1 < 1, 1, PageNow - 1))
		Me.PageNext = CInt(IIf(PageNow + 1 > PageAll, PageAll, PageNow + 1))
		'以上是计算各页数
		Me.PageBegin = PageNow
		' The bar starts at the current page. For example, PageNow 6 with length 5 gives pages 6
		' to 10.
		Me.PageEnd = PageBegin + PageLength - 1
		'以上是保证分页条能组成的页码最大化
		If PageEnd > PageAll Then
			' Near the end the window shifts back. With PageAll 7, the bar 6 to 10 becomes 3 to 7.
			PageEnd = PageAll
			PageBegin = PageAll - PageLength + 1
			' With fewer pages than the bar length, such as 2 pages and a length of 5, PageBegin
			' would be -2, so it is clamped to 1.
			If PageBegin < 1 Then
				PageBegin = 1
			End If
		End If
		'以上是保证到尾页后分页条能充分组成
		Dim path As String = String.Empty

		'以下是生成第一页页码属性
		FirstPage.Number = PageFirst '第1页页码
		' Page 1 is written as "default" in {%Page%}, while {%PageNumber%} always keeps the digit.
		PathRegexConfig("{%Page%}").Value = CStr(IIf(PageFirst = 1, "default", PageFirst))
		PathRegexConfig("{%PageNumber%}").Value = CStr(PageFirst)
		FirstPage.Url = Functions.Current.GetUrlbyRegex(RegexAlias, PathRegexConfig)
		' A non-empty strDefaultUrl replaces any generated page-1 URL here, in Previous and Next,
		' and in the bar. LastPage keeps its generated URL even when it is page 1.
		If Not String.IsNullOrEmpty(strDefaultUrl) Then
			FirstPage.Url = strDefaultUrl
		End If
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
		If PagePrevious = 1 Then
			If Not String.IsNullOrEmpty(strDefaultUrl) Then
				PreviousPage.Url = strDefaultUrl
			End If
		End If
		' On page 1, Previous equals the current page and is marked current. Next behaves the same
		' way on the last page.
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
		' With 0 pages the range is 1 to 0, so no bar items are added.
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
		' Zero or one page means no bar needs to be shown.
		If (Me.PageAll = 1 Or Me.PageAll = 0) Then Me.FIsOneOrNullPage = True Else Me.FIsOneOrNullPage = False
	End Function
End Class
