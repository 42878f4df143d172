Imports System.IO.Compression
Imports System.Configuration
Imports System.Resources
Imports System.Web

Imports Dalvitix.Common
Imports Dalvitix.Core

Imports Antlr.StringTemplate

''' <summary>
''' Abstract ASP.NET page base that builds the shared state a page renders from. System_Initialize
''' creates a Container by reflection from app settings, initializes it, then fills the Blog string
''' table, the ThemeSTG template group and the module and widget tables from it. Every other member
''' reads Container, so System_Initialize must run first, and System_Terminate releases the
''' Container afterwards. Other members are helpers for pages: output compression, an XML-RPC fault
''' body, a month calendar in HTML, a cookie-based login check and a cached list of public articles.
''' </summary>
Public MustInherit Class BasePage

    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Nothing until System_Initialize assigns it and again after System_Terminate; LoadBlogInfo,
    ''' LoadTemplateFile, LoadModules, MakeCalendar, CheckLogin and LoadAllArticles all dereference
    ''' it.
    ''' </summary>
    Public Container As Container

    ''' <summary>
    ''' Keys are created by LoadBlogInfo with Add, so calling it twice on one page instance throws
    ''' on the duplicate keys; CheckLogin later overwrites the username and guest_* entries.
    ''' </summary>
    Public Blog As New Dictionary(Of String, String)
    ''' <summary>
    ''' Every module from the Container, keyed by IdName, hidden ones included; the widget tables
    ''' hold only the visible ones.
    ''' </summary>
    Public Modules As New Dictionary(Of String, [Module])
    ''' <summary>
    ''' Theme templates are defined here first; LoadTemplateFile then fills only the names the theme
    ''' left undefined, so a theme overrides every built-in template.
    ''' </summary>
    Public ThemeSTG As New StringTemplateGroup("theme")
    ''' <summary>
    ''' Holds exactly the keys "widget" to "widget5", each mapping IdName to the visible modules
    ''' whose Widget flags include that slot.
    ''' </summary>
    Public Widgets As New Dictionary(Of String, Dictionary(Of String, [Module]))

    ''' <summary>
    ''' Set only as the last step of System_Initialize, so if any loader throws it stays False and
    ''' System_Terminate skips the teardown.
    ''' </summary>
    Protected IsRunning As Boolean = False

    ''' <summary>
    ''' 检查客户端接受的编码
    ''' </summary>
    ''' <param name="Encoding">类型</param>
    ''' <returns>接受的Boolean值</returns>
    Public Overridable Function IsEncodingAccepted(ByVal Encoding As String) As Boolean
        Utility.Current.Trace.Write("Accept-Encoding: " & HttpContext.Current.Request.Headers.Get("Accept-Encoding"))
        ' Plain case-sensitive substring test on the raw header: "gzip, deflate" accepts both
        ' names, and quality values such as ";q=0" are not parsed.
        If HttpContext.Current.Request.Headers("Accept-Encoding") IsNot Nothing AndAlso HttpContext.Current.Request.Headers("Accept-Encoding").Contains(Encoding) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' 开启压缩页面
    ''' </summary>
    Public Overridable Sub CompressionPage()
        Utility.Current.Trace.Write("开启压缩")

        ' gzip is preferred whenever both are listed, so "deflate, gzip" still gives gzip; if
        ' neither matches, the filter and headers are left unchanged.
        If Not IsNothing(HttpContext.Current.Response.Filter) Then
            If (IsEncodingAccepted("gzip")) Then
                HttpContext.Current.Response.Filter = New GZipStream(HttpContext.Current.Response.Filter, CompressionMode.Compress)
                HttpContext.Current.Response.AppendHeader("Content-Encoding", "gzip")
            ElseIf (IsEncodingAccepted("deflate")) Then
                HttpContext.Current.Response.Filter = New DeflateStream(HttpContext.Current.Response.Filter, CompressionMode.Compress)
                HttpContext.Current.Response.AppendHeader("Content-Encoding", "deflate")
            End If
        End If
    End Sub

    ''' <summary>
    ''' 系统初始化
    ''' </summary>
    Public Overridable Sub System_Initialize()

        ' Both the assembly name and the type name come from appSettings; the created object must
        ' be a Container or derived type, otherwise TryCast yields Nothing and the Initialize call
        ' on the next line fails.
        Container = TryCast(System.Reflection.Assembly.Load(ConfigurationManager.AppSettings("Dalvitix_Container_AssemblyName")).CreateInstance(ConfigurationManager.AppSettings("Dalvitix_Container_TypeName")), Container)
        Container.Initialize()

        ' These three loaders read Container.Site, Config, Theme and Modules, so they must follow
        ' Initialize.
        LoadBlogInfo()
        LoadTemplateFile()
        LoadModules()

        IsRunning = True
    End Sub

    ''' <summary>
    ''' 系统注销
    ''' </summary>
    Public Overridable Sub System_Terminate()
        If IsRunning Then
            Container.Terminate()
            ' Terminate is called before Dispose, and the field is cleared so later use of the
            ' released Container fails at once.
            Container.Dispose()
            Container = Nothing
        End If
    End Sub

    Public Overridable Sub LoadTemplateFile()
        Dim Key As String
        ' Copies every template the theme supplies into ThemeSTG before the eleven built-in
        ' fallbacks below are checked.
        For Each Key In Container.Theme.TemplateFiles.Keys
            ThemeSTG.DefineTemplate(Key, Container.Theme.TemplateFiles(Key))
        Next

        If (Not ThemeSTG.IsDefined("search_list")) Then
            ThemeSTG.DefineTemplate("search_list", LoadStringTemplateWithResource("search_list"))
        End If

        If (Not ThemeSTG.IsDefined("gallery_list")) Then
            ThemeSTG.DefineTemplate("gallery_list", LoadStringTemplateWithResource("gallery_list"))
        End If
        If (Not ThemeSTG.IsDefined("gallery_single")) Then
            ThemeSTG.DefineTemplate("gallery_single", LoadStringTemplateWithResource("gallery_single"))
        End If

        If (Not ThemeSTG.IsDefined("mod_pagebar")) Then
            ThemeSTG.DefineTemplate("mod_pagebar", LoadStringTemplateWithResource("mod_pagebar"))
        End If

        If (Not ThemeSTG.IsDefined("mod_commentspagebar")) Then
            ThemeSTG.DefineTemplate("mod_commentspagebar", LoadStringTemplateWithResource("mod_commentspagebar"))
        End If

        If (Not ThemeSTG.IsDefined("mod_navbar")) Then
            ThemeSTG.DefineTemplate("mod_navbar", LoadStringTemplateWithResource("mod_navbar"))
        End If

        If (Not ThemeSTG.IsDefined("mod_search")) Then
            ThemeSTG.DefineTemplate("mod_search", LoadStringTemplateWithResource("mod_search"))
        End If
        If (Not ThemeSTG.IsDefined("mod_archives")) Then
            ThemeSTG.DefineTemplate("mod_archives", LoadStringTemplateWithResource("mod_archives"))
        End If
        If (Not ThemeSTG.IsDefined("mod_htmlarea")) Then
            ThemeSTG.DefineTemplate("mod_htmlarea", LoadStringTemplateWithResource("mod_htmlarea"))
        End If
        If (Not ThemeSTG.IsDefined("mod_list")) Then
            ThemeSTG.DefineTemplate("mod_list", LoadStringTemplateWithResource("mod_list"))
        End If
        If (Not ThemeSTG.IsDefined("mod_comments")) Then
            ThemeSTG.DefineTemplate("mod_comments", LoadStringTemplateWithResource("mod_comments"))
        End If
    End Sub

    Friend Overridable Function LoadStringTemplateWithResource(ByVal name As String) As String
        Dim resources As ResourceManager
        ' A new ResourceManager is made on each call, reading the "Dalvitix.Core.Resource"
        ' resources of the Dalvitix.Core assembly; GetString returns Nothing for a name that has
        ' no entry.
        resources = New ResourceManager("Dalvitix.Core.Resource", System.Reflection.Assembly.Load("Dalvitix.Core"))
        Return resources.GetString(name)
    End Function

    Public Overridable Function RespondError(ByVal faultCode As String, ByVal faultString As String) As String
        Dim Result As String
        ' Builds an XML-RPC fault response by text substitution; faultCode sits inside an int
        ' element, so callers pass a numeric string, and both values are XML-encoded before
        ' insertion.
        Result = "<?xml version=""1.0"" encoding=""UTF-8""?><methodResponse><fault><value><struct><member><name>faultCode</name><value><int>$1</int></value></member><member><name>faultString</name><value><string>$2</string></value></member></struct></value></fault></methodResponse>"
        Result = Replace(Result, "$1", Functions.Current.XmlEncode(faultCode))
        Result = Replace(Result, "$2", Functions.Current.XmlEncode(faultString))
        Return Result
    End Function

    ''' <summary>
    ''' 加载系统信息
    ''' </summary>
    Public Overridable Sub LoadBlogInfo()
        ' The URL entries are formed by plain concatenation onto Site.Host, so Host must end with
        ' a slash: Host "/blog/" and SITE_THEME "default" give themeurl "/blog/themes/default/".
        Blog.Add("name", Container.Site.Name)
        Blog.Add("username", String.Empty)
        Blog.Add("intro", Container.Site.Intro)
        Blog.Add("url", Container.Site.Host)
        Blog.Add("themeurl", Container.Site.Host & "themes/" & Container.Config.Item("SITE_THEME").Value & "/")
        Blog.Add("adminurl", Container.Site.Host & "admin/")
        Blog.Add("productname", Container.Config.Item("APPLICATION_PRODUCT_NAME").Value)
        Blog.Add("productversion", Container.Config.Item("APPLICATION_PRODUCT_VERSION").Value)
        Blog.Add("producturl", "http://www.blogproduct.example/")
        Blog.Add("product", Container.Config.Item("APPLICATION_PRODUCT_NAME").Value & " " & Container.Config.Item("APPLICATION_PRODUCT_VERSION").Value)
        ' The empty entries are placeholders that templates can read; CheckLogin fills the
        ' username and guest_* ones.
        Blog.Add("header", String.Empty)
        Blog.Add("footer", String.Empty)
        Blog.Add("rss", Container.Site.Host & "feed/default.aspx")
        Blog.Add("commentsrss", Container.Site.Host & "feed/comments.aspx")
        Blog.Add("login", Container.Site.Host & "login.aspx")
        Blog.Add("logout", Container.Site.Host & "logout.aspx")
        Blog.Add("copyright", Container.Config.Item("SITE_COPYRIGHT").Value)

        Blog.Add("xmlrpc", Container.Site.Host & "xmlrpc/default.aspx")

        Blog.Add("sendsearch", Container.Site.Host & "cmd/sendsearch.aspx")
        Blog.Add("sendcomment", Container.Site.Host & "cmd/sendcomment.aspx")

        Blog.Add("warntip", String.Empty)
        Blog.Add("succeedtip", String.Empty)
        Blog.Add("normaltip", String.Empty)
        Blog.Add("tip", String.Empty)

        Blog.Add("navbar", String.Empty)
        Blog.Add("subnavbar", String.Empty)

        Blog.Add("guest_name", String.Empty)
        Blog.Add("guest_email", String.Empty)
        Blog.Add("guest_url", String.Empty)

        ' header starts empty, so after this it holds only the generator meta tag built from the
        ' product entry, followed by CRLF.
        Blog("header") = Blog("header") & "<meta name=""generator"" content=""" & Blog.Item("product") & """ />" & vbCrLf
    End Sub

    ''' <summary>
    ''' 获取所有模块信息
    ''' </summary>
    Public Overridable Sub LoadModules()
        Dim Mod_Item As [Module]
        ' Add throws if two Container modules share an IdName.
        For Each Mod_Item In Container.Modules
            Modules.Add(Mod_Item.IdName, Mod_Item)
        Next

        Dim W1Modules As Dictionary(Of String, [Module]) = New Dictionary(Of String, [Module])
        Dim W2Modules As Dictionary(Of String, [Module]) = New Dictionary(Of String, [Module])
        Dim W3Modules As Dictionary(Of String, [Module]) = New Dictionary(Of String, [Module])
        Dim W4Modules As Dictionary(Of String, [Module]) = New Dictionary(Of String, [Module])
        Dim W5Modules As Dictionary(Of String, [Module]) = New Dictionary(Of String, [Module])

        For Each Mod_Item In Modules.Values
            If Not Mod_Item.IsHidden Then
                ' In VB, Not binds tighter than And, so this is zero only when every bit of the
                ' slot flag is set in Widget; a module flagged Widget Or Widget3 lands in
                ' W1Modules and W3Modules only.
                If (Not Mod_Item.Widget And ModuleWidget.Widget) = 0 Then
                    W1Modules.Add(Mod_Item.IdName, Mod_Item)
                End If
                If (Not Mod_Item.Widget And ModuleWidget.Widget2) = 0 Then
                    W2Modules.Add(Mod_Item.IdName, Mod_Item)
                End If
                If (Not Mod_Item.Widget And ModuleWidget.Widget3) = 0 Then
                    W3Modules.Add(Mod_Item.IdName, Mod_Item)
                End If
                If (Not Mod_Item.Widget And ModuleWidget.Widget4) = 0 Then
                    W4Modules.Add(Mod_Item.IdName, Mod_Item)
                End If
                If (Not Mod_Item.Widget And ModuleWidget.Widget5) = 0 Then
                    W5Modules.Add(Mod_Item.IdName, Mod_Item)
                End If
            End If
        Next
        ' These key names are how pages look up each widget slot.
        Widgets.Add("widget", W1Modules)
        Widgets.Add("widget2", W2Modules)
        Widgets.Add("widget3", W3Modules)
        Widgets.Add("widget4", W4Modules)
        Widgets.Add("widget5", W5Modules)

    End Sub

    ''' <summary>
    ''' 生成月历
    ''' </summary>
    ''' <param name="year">年份</param>
    ''' <param name="month">月份</param>
    ''' <returns>月历的Html</returns>
    Public Overridable Function MakeCalendar(ByVal year As Integer, ByVal month As Integer) As String
        Dim monthArticles As ArticleList
        Dim daysgroup As List(Of String)
        Dim firstDate, nextdate, predate, maxdate As Date
        Dim DayArchive As Dictionary(Of Integer, String)
        Dim firstdayofweek As Integer

        Dim html As String = String.Empty
        html &= "<table width=""100%"" style=""text-align:center;"" id=""wp-calendar"" summary=""Calendar"">"
        '第一行添加年和月
        firstDate = Date.Parse(year.ToString & "-" & month.ToString & "-01")
        maxdate = Date.Parse(year.ToString & "-" & month.ToString & "-" & Date.DaysInMonth(year, month).ToString)
        ' Only Year and Month of these are used for the links: for January 2024, predate
        ' 2023-12-31 links to 2023/12 and nextdate 2024-02-01 links to 2024/2.
        predate = firstDate.AddDays(-1)
        nextdate = maxdate.AddDays(1)
        ' Each link gets its own Clone of ActionSplitConfig with the placeholders set, which
        ' GetUrlbyRegex then expands into the blog_yearmonth action pattern.
        Dim PreDateSplitConfig As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
        PreDateSplitConfig.Item("{%SiteName%}").Value = Container.Site.Name
        PreDateSplitConfig.Item("{%Year%}").Value = predate.Year.ToString
        PreDateSplitConfig.Item("{%Month%}").Value = predate.Month.ToString
        PreDateSplitConfig.Item("{%HostDirectory%}").Value = Container.Site.Host
        Dim NextDateSplitConfig As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
        NextDateSplitConfig.Item("{%SiteName%}").Value = Container.Site.Name
        NextDateSplitConfig.Item("{%Year%}").Value = nextdate.Year.ToString
        NextDateSplitConfig.Item("{%Month%}").Value = nextdate.Month.ToString
        NextDateSplitConfig.Item("{%HostDirectory%}").Value = Container.Site.Host

        Dim premonthurl As String = Functions.Current.GetUrlbyRegex(Container.ActionConfig.Item("blog_yearmonth").Value, PreDateSplitConfig)
        Dim nextmonthurl As String = Functions.Current.GetUrlbyRegex(Container.ActionConfig.Item("blog_yearmonth").Value, NextDateSplitConfig)

        html &= "<caption><a href=""" & premonthurl & """>&laquo;</a>&nbsp;" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).yearmonth & "&nbsp;<a href=""" & nextmonthurl & """>&raquo;</a></caption>"

        html &= "<thead>"
        html &= "<tr>"
        ' Columns run Sunday to Saturday, indexes 0 to 6 of AbbrDayNames, matching Date.DayOfWeek
        ' numbering that the padding below relies on.
        html &= "<th abbr=""Sunday"" scope=""col"" title=""Sunday"">" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).AbbrDayNames(0) & "</th>"
        html &= "<th abbr=""Monday"" scope=""col"" title=""Monday"">" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).AbbrDayNames(1) & "</th>"
        html &= "<th abbr=""Tuesday"" scope=""col"" title=""Tuesday"">" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).AbbrDayNames(2) & "</th>"
        html &= "<th abbr=""Wednesday"" scope=""col"" title=""Wednesday"">" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).AbbrDayNames(3) & "</th>"
        html &= "<th abbr=""Thursday"" scope=""col"" title=""Thursday"">" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).AbbrDayNames(4) & "</th>"
        html &= "<th abbr=""Friday"" scope=""col"" title=""Friday"">" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).AbbrDayNames(5) & "</th>"
        html &= "<th abbr=""Saturday"" scope=""col"" title=""Saturday"">" & New Times(Date.Parse(year.ToString & "-" & month.ToString)).AbbrDayNames(6) & "</th>"
        html &= "</tr>"
        html &= "</thead>"

        html &= "<tbody>"



        DayArchive = New Dictionary(Of Integer, String)
        monthArticles = Container.GetArticleList
        Dim Log As Article
        ' The upper bound is the first moment of the next month, so articles from any time on the
        ' last day fall inside the range; if List returns False no day gets a link.
        If monthArticles.List(New String() {"DateBetween", "DateAnd"}, New Object() {Date.Parse(year.ToString & "-" & month.ToString & "-01"), Date.Parse(year.ToString & "-" & month.ToString & "-" & Date.DaysInMonth(year, month).ToString).AddDays(1)}) Then
            For Each Log In monthArticles.Items
                Dim Timeblock As Date
                Timeblock = Date.Parse(Log.CreateTime.Year.ToString & "-" & Log.CreateTime.Month.ToString & "-" & Log.CreateTime.Day.ToString)
                Dim day As Integer
                day = Log.CreateTime.Day
                ' The per-day URL is expanded from the blog_yearmonthday pattern using the
                ' article's own year, month and day.
                Dim BlockSplitConfig As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
                BlockSplitConfig.Item("{%SiteName%}").Value = Container.Site.Name
                BlockSplitConfig.Item("{%Year%}").Value = Log.CreateTime.Year.ToString
                BlockSplitConfig.Item("{%Month%}").Value = Log.CreateTime.Month.ToString
                BlockSplitConfig.Item("{%Day%}").Value = Log.CreateTime.Day.ToString
                BlockSplitConfig.Item("{%HostDirectory%}").Value = Container.Site.Host

                Dim daysurl As String = Functions.Current.GetUrlbyRegex(Container.ActionConfig.Item("blog_yearmonthday").Value, BlockSplitConfig)
                ' Several articles on one day yield the same key; only the first is kept, and this
                ' check also keeps Add from throwing.
                If Not DayArchive.ContainsKey(day) Then
                    DayArchive.Add(day, daysurl)
                End If
            Next
        End If
        Dim DateBlock As Date
        DateBlock = Date.Parse(year.ToString & "-" & month.ToString & "-01")
        ' DayOfWeek is 0 for Sunday through 6 for Saturday, which is the number of blank cells
        ' before day 1: a month starting on Wednesday gets three.
        firstdayofweek = DateBlock.DayOfWeek

        daysgroup = New List(Of String)

        '填充第一天前面的空格
        Dim l As Integer
        For l = 0 To firstdayofweek - 1
            daysgroup.Add("<td class=""pad"">&nbsp;</td>")
        Next
        '填充数字
        Dim monthDay As Integer
        For monthDay = 1 To Date.DaysInMonth(year, month)
            If DayArchive.ContainsKey(monthDay) Then
                daysgroup.Add("<td><a href=""" & DayArchive(monthDay) & """>" & monthDay.ToString & "</a></td>")
            Else
                daysgroup.Add("<td>" & monthDay.ToString & "</td>")
            End If
        Next
        '填充最后一天后的空格 
        Dim lastdaydate As Date
        lastdaydate = Date.Parse(year.ToString & "-" & month.ToString & "-" & Date.DaysInMonth(year, month).ToString)
        ' Pads the last week to Saturday: a last day on Thursday (4) adds cells for 5 and 6, while
        ' a Saturday (6) adds none.
        For m As Integer = lastdaydate.DayOfWeek + 1 To 6
            daysgroup.Add("<td class=""pad"">&nbsp;</td>")
        Next
        html &= "<tr>"
        ' The cell count is always a multiple of seven, so the final cell also emits "</tr><tr>";
        ' with the closing "</tr>" that leaves an empty row, which the Replace below strips.
        ' February 2015 starts on Sunday and ends on Saturday: 28 cells, four rows, no padding.
        For j As Integer = 0 To daysgroup.Count - 1
            html &= daysgroup.Item(j)
            If (j + 1) Mod 7 = 0 Then
                html &= "</tr><tr>"
            Else
                Continue For
            End If

        Next
        html &= "</tr>"

        html &= "</tbody>"
        html &= "</table>"
        html = Replace(html, "<tr></tr>", "")
        Return html
    End Function

    ''' <summary>
    ''' 验证登录状态
    ''' </summary>
    ''' <param name="RedirectLogin">是否跳转到登录页面</param>
    ''' <returns>登录状态</returns>
    Public Overridable Function CheckLogin(Optional ByVal RedirectLogin As Boolean = True) As Boolean
        Dim IsLogin As Boolean
        IsLogin = False
        ' Both cookies must exist; the username is URL-decoded while the password cookie value is
        ' passed to Verify unchanged, with the UserNamePasswordGUID check type.
        If Not IsNothing(Context.Request.Cookies.Get("username")) And Not IsNothing(Context.Request.Cookies.Get("password")) Then
            IsLogin = Container.Verify(HttpUtility.UrlDecode(Context.Request.Cookies("username").Value), Context.Request.Cookies("password").Value, VerifyType.UserNamePasswordGUID)
        Else
            IsLogin = False
        End If
        If IsLogin = False Then
            ' The Container is released before Redirect, whose True argument ends the response, so
            ' the lines after this block run only when RedirectLogin is False.
            If RedirectLogin Then
                System_Terminate()
                Context.Response.Redirect(Blog.Item("login"), True)
            End If
            ' Anonymous visitors get their guest fields prefilled from their own guest_* cookies,
            ' URL-decoded; a missing cookie leaves the empty value from LoadBlogInfo.
            If Not IsNothing(Context.Request.Cookies.Get("guest_name")) Then Blog.Item("guest_name") = HttpUtility.UrlDecode(Context.Request.Cookies("guest_name").Value)
            If Not IsNothing(Context.Request.Cookies.Get("guest_email")) Then Blog.Item("guest_email") = HttpUtility.UrlDecode(Context.Request.Cookies("guest_email").Value)
            If Not IsNothing(Context.Request.Cookies.Get("guest_url")) Then Blog.Item("guest_url") = HttpUtility.UrlDecode(Context.Request.Cookies("guest_url").Value)
        Else
            ' A verified visitor's guest fields are taken from Container.User instead of cookies.
            Blog.Item("username") = Container.User.DisplayName
            Blog.Item("guest_name") = Container.User.Name
            Blog.Item("guest_email") = Container.User.Email
            Blog.Item("guest_url") = Container.User.HomePage
        End If
        Return IsLogin
    End Function

    ''' <summary>
    ''' Returns the public articles from the Container cache under "AllArticles"; on a miss it
    ''' builds the list and stores it, even when empty, so later calls skip the query.
    ''' </summary>
    Friend Function LoadAllArticles() As List(Of Article)
        Dim Logs As ArticleList
        Logs = Container.GetArticleList
        Dim AllArticles As List(Of Article)
        AllArticles = New List(Of Article)
        If IsNothing(Container.LoadCache("AllArticles")) Then
            If Logs.List(New String() {"Status"}, New Object() {PostStatus.Public}) Then
                For Each Log As Article In Logs.Items
                    Dim Target As Article
                    ' Each entry is a fresh Article from NewArticle carrying only listing fields;
                    ' Content is copied only for articles marked IsTop, so other entries have no
                    ' body.
                    Target = Container.NewArticle
                    Target.GUID = Log.GUID
                    Target.CreateTime = Log.CreateTime
                    Target.ModifiTime = Log.ModifiTime
                    Target.SiteGUID = Log.SiteGUID
                    Target.CatalogGUID = Log.CatalogGUID
                    Target.Status = Log.Status
                    Target.Tag = String.Copy(Log.Tag)
                    Target.Name = String.Copy(Log.Name)
                    Target.ID = Log.ID
                    Target.IsClose = Log.IsClose
                    Target.IsTop = Log.IsTop
                    If Log.IsTop = True Then
                        Target.Content = String.Copy(Log.Content)
                    End If
                    AllArticles.Add(Target)
                Next
            End If
            Container.SaveCache("AllArticles", AllArticles)
        Else
            ' The cached object is cast back with CType, which throws if something other than a
            ' List(Of Article) was stored under this key.
            AllArticles = CType(Container.LoadCache("AllArticles"), List(Of Article))
        End If
        Return AllArticles
    End Function
End Class
