' Provides the shared base for the admin pages: it loads the admin template set, builds the
' two-level admin menu and the tip messages, and supplies helpers that save, count and delete
' content, send notification mail, make thumbnails and render sidebar modules. AdminSTG, MenuLink
' and SubMenuLink stay empty until LoadTemplateFile and System_Initialize have run, and LoadMenu
' then reads the menus and appends HTML to Blog. The Save* helpers blank Container.Site.Host
' around each store call and restore it afterwards. The Count* helpers only set counters on the
' objects they are given and return them; storing them is a separate Save* call. BuildModules
' sends each module to a builder that renders it through a theme template and stores the HTML in
' the module's Content.
Imports System.Net.Mail
Imports System.Text
Imports Antlr.StringTemplate
Imports System.Collections.Generic
Imports System.IO
Imports System.Configuration
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.HttpUtility
Imports Dalvitix.Core
Imports Dalvitix.Common
Imports Dalvitix.Common.Functions
Imports Dalvitix.Common.Utility

Namespace Admin
    ''' <summary>
    ''' Admin pages inherit from this class rather than from the public base page, so they get the
    ''' noindex header, the menus, the tips and the helpers below on top of the base lifecycle.
    ''' </summary>
    Public MustInherit Class BasePage
        Inherits Dalvitix.Page.BasePage
#Region "公共属性"
        ''' <summary>
        ''' Holds the per-request tip strings ("warntip", "succeedtip", "normaltip") and the
        ''' combined "tip" HTML that AddTip builds from them.
        ''' </summary>
        Public Admin As New Dictionary(Of String, String)

        ''' <summary>
        ''' Top-level admin menu, keyed by a short menu key such as "content". The same keys select
        ''' the matching entry in SubMenuLink, so the two dictionaries must be kept in step.
        ''' </summary>
        Public MenuLink As New Dictionary(Of String, Dalvitix.Core.Link)
        ''' <summary>
        ''' Second-level menus: outer key is the top-level menu key, inner key is the submenu key
        ''' (for example "content_tag_list") that LoadMenu receives to mark the current page.
        ''' </summary>
        Public SubMenuLink As New Dictionary(Of String, Dictionary(Of String, Dalvitix.Core.Link))
        ''' <summary>
        ''' Filled by LoadTemplateFile and read by ShowError through GetTemplateDefinition, so a
        ''' template is only reachable here once its name has been registered below.
        ''' </summary>
        Public AdminSTG As New Antlr.StringTemplate.StringTemplateGroup("admin")
#End Region

#Region "Page lifecycle overrides"

        ''' <summary>
        ''' Runs the base template loading first, then registers every admin template by name in
        ''' AdminSTG. A new admin template has to be added to this list, or lookups for it in
        ''' AdminSTG will find nothing.
        ''' </summary>
        Public Overrides Sub LoadTemplateFile()

            MyBase.LoadTemplateFile()

            '加载所有后台模板
            Dim tempnames As New List(Of String)
            tempnames.Add("admin_article_edit")
            tempnames.Add("admin_footer")
            tempnames.Add("admin_dashboard")
            tempnames.Add("admin_dashboard_last_article")
            tempnames.Add("admin_dashboard_last_comment")
            tempnames.Add("admin_dashboard_update_info")
            tempnames.Add("admin_login")
            tempnames.Add("admin_searchform")
            tempnames.Add("admin_header")
            tempnames.Add("admin_header_tinymce")
            tempnames.Add("admin_article_list")
            tempnames.Add("admin_article_list_single")
            tempnames.Add("admin_article_addtags")
            tempnames.Add("admin_pagebar")
            tempnames.Add("admin_comment_list")
            tempnames.Add("admin_comment_list_single")
            tempnames.Add("admin_page_edit")
            tempnames.Add("admin_page_list")
            tempnames.Add("admin_page_list_single")
            tempnames.Add("admin_comment_spam")
            tempnames.Add("admin_comment_spam_single")
            tempnames.Add("admin_catalog_list_single")
            tempnames.Add("admin_catalog_list")
            tempnames.Add("admin_tag_list")
            tempnames.Add("admin_tag_list_single")
            tempnames.Add("admin_comment_view")
            tempnames.Add("admin_site_setting")
            tempnames.Add("admin_site_spam")
            tempnames.Add("admin_site_email")
            tempnames.Add("admin_user_edit")
            tempnames.Add("admin_module_list")
            tempnames.Add("admin_module_list_single")
            tempnames.Add("admin_module_edit")
            tempnames.Add("admin_module_edit_list")
            tempnames.Add("admin_module_edit_htmlarea")
            tempnames.Add("admin_link_edit")
            tempnames.Add("admin_comment_qa")
            tempnames.Add("admin_error")
            tempnames.Add("admin_theme_list")
            tempnames.Add("admin_theme_list_single")
            tempnames.Add("admin_theme_list_now")
            tempnames.Add("admin_theme_edit")
            tempnames.Add("admin_theme_editfile")
            tempnames.Add("admin_theme_widget")
            tempnames.Add("admin_upload_list_single")
            tempnames.Add("admin_upload_list")
            tempnames.Add("admin_gallery_sort")
            tempnames.Add("admin_gallery_sort_single")
            tempnames.Add("admin_gallery_list_single")
            tempnames.Add("admin_gallery_list")
            tempnames.Add("admin_gallery_edit")
            tempnames.Add("admin_gallery_edit_single")
            tempnames.Add("admin_upload_info")
            tempnames.Add("admin_upload_form")
            tempnames.Add("admin_upload_form_main")
            tempnames.Add("admin_upload_form_list")
            tempnames.Add("admin_upload_form_gallery")
            tempnames.Add("admin_upload_form_html")

            For Each n As String In tempnames
                ' The template text comes from LoadStringTemplateWithResource under the same name,
                ' so the resource name and the template name are always identical.
                AdminSTG.DefineTemplate(n, Me.LoadStringTemplateWithResource(n))
            Next
        End Sub


        ''' <summary>
        ''' Builds the per-request admin state: search-engine exclusion header, one-shot tip
        ''' messages from the session, and the full menu tree. It calls Dictionary.Add, so running
        ''' it twice on one instance would throw on the duplicate keys.
        ''' </summary>
        Public Overrides Sub System_Initialize()
            MyBase.System_Initialize()

            '禁用搜索引擎
            Me.Blog("header") &= "<meta name=""robots"" content=""noindex, nofollow"">" & vbCrLf

            ' Tips travel through the session so that a page can set one, redirect, and have it
            ' shown on the next request. Removing them right after reading means each tip is shown
            ' once. A missing session value arrives as Nothing, and because VB compares Nothing as
            ' equal to String.Empty, AddTip then emits no div for it.
            AddTip(Context.Session("warntip"), Context.Session("succeedtip"), Context.Session("normaltip"))
            Context.Session.Remove("succeedtip")
            Context.Session.Remove("normaltip")
            Context.Session.Remove("warntip")

            '//顶部菜单
            Dim main As Dalvitix.Core.Link = Container.NewLink
            ' Every menu Href is built by prefixing Blog("adminurl"), so the admin folder location
            ' comes from one place.
            main.Href = Blog("adminurl") & "dashboard.aspx"
            main.Name = "后台首页"

            Dim content As Dalvitix.Core.Link = Container.NewLink
            content.Href = Blog("adminurl") & "article_list.aspx"
            content.Name = "内容管理"

            Dim comment As Dalvitix.Core.Link = Container.NewLink
            comment.Href = Blog("adminurl") & "comment_list.aspx"
            comment.Name = "评论管理"

            Dim gallery As Dalvitix.Core.Link = Container.NewLink
            gallery.Href = Blog("adminurl") & "gallery_list.aspx"
            gallery.Name = "相册管理"

            Dim theme As Dalvitix.Core.Link = Container.NewLink
            theme.Href = Blog("adminurl") & "theme_list.aspx"
            theme.Name = "主题管理"

            Dim [module] As Dalvitix.Core.Link = Container.NewLink
            [module].Href = Blog("adminurl") & "module_list.aspx"
            [module].Name = "模块管理"

            Dim site As Dalvitix.Core.Link = Container.NewLink
            site.Href = Blog("adminurl") & "site_setting.aspx"
            site.Name = "网站设置"

            Dim user As Dalvitix.Core.Link = Container.NewLink
            user.Href = Blog("adminurl") & "user_edit.aspx"
            user.Name = "帐号管理"

            ' These keys are the names LoadMenu expects as its Menu argument and must also exist
            ' in SubMenuLink, otherwise LoadMenu throws when it looks up the submenu.
            MenuLink.Add("main", main)
            MenuLink.Add("content", content)
            MenuLink.Add("comment", comment)
            MenuLink.Add("gallery", gallery)
            MenuLink.Add("theme", theme)
            MenuLink.Add("module", [module])
            MenuLink.Add("site", site)
            MenuLink.Add("user", user)

            '//次要菜单

            'Main菜单
            Dim mainSubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim dashboard As Dalvitix.Core.Link = Container.NewLink
            dashboard.Href = Blog("adminurl") & "dashboard.aspx"
            dashboard.Name = "统计信息"

            Dim newarticle As Dalvitix.Core.Link = Container.NewLink
            newarticle.Href = Blog("adminurl") & "article_edit.aspx"
            newarticle.Name = "新建文章"

            Dim newpage As Dalvitix.Core.Link = Container.NewLink
            newpage.Href = Blog("adminurl") & "page_edit.aspx"
            newpage.Name = "新建页面"

            Dim uploadlist As Dalvitix.Core.Link = Container.NewLink
            uploadlist.Href = Blog("adminurl") & "upload_list.aspx"
            uploadlist.Name = "上传附件"
            ' Within one submenu the keys must be unique, since Add throws on a repeated key. The
            ' same target page may still appear under different menus under different keys, as
            ' article_edit.aspx does here and under "content".
            mainSubLinks.Add("main_dashboard", dashboard)
            mainSubLinks.Add("main_newarticle", newarticle)
            mainSubLinks.Add("main_newpage", newpage)

            Dim gallery_view As Dalvitix.Core.Link = Container.NewLink
            gallery_view.Href = Blog("adminurl") & "gallery_view.aspx"
            gallery_view.Name = "查看所有图片"

            mainSubLinks.Add("main_upload_list", uploadlist)
            mainSubLinks.Add("main_gallery_view", gallery_view)
            SubMenuLink.Add("main", mainSubLinks)


            '内容管理
            Dim contentSubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim articlelist As Dalvitix.Core.Link = Container.NewLink
            articlelist.Href = Blog("adminurl") & "article_list.aspx"
            articlelist.Name = "文章列表"
            contentSubLinks.Add("content_article_list", articlelist)

            Dim newarticle2 As Dalvitix.Core.Link = Container.NewLink
            newarticle2.Href = Blog("adminurl") & "article_edit.aspx"
            newarticle2.Name = "新建文章"
            contentSubLinks.Add("content_article_edit", newarticle2)

            Dim pagelist As Dalvitix.Core.Link = Container.NewLink
            pagelist.Href = Blog("adminurl") & "page_list.aspx"
            pagelist.Name = "页面列表"
            contentSubLinks.Add("content_page_list", pagelist)

            Dim newpage2 As Dalvitix.Core.Link = Container.NewLink
            newpage2.Href = Blog("adminurl") & "page_edit.aspx"
            newpage2.Name = "新建页面"
            contentSubLinks.Add("content_page_edit", newpage2)

            Dim catalogs As Dalvitix.Core.Link = Container.NewLink
            catalogs.Href = Blog("adminurl") & "catalog_list.aspx"
            catalogs.Name = "分类管理"
            contentSubLinks.Add("content_catalog_list", catalogs)

            Dim tags As Dalvitix.Core.Link = Container.NewLink
            tags.Href = Blog("adminurl") & "tag_list.aspx"
            tags.Name = "标签管理"
            contentSubLinks.Add("content_tag_list", tags)

            Dim uploadfile As Dalvitix.Core.Link = Container.NewLink
            uploadfile.Href = Blog("adminurl") & "upload_list.aspx"
            uploadfile.Name = "附件管理"
            contentSubLinks.Add("content_upload_list", uploadfile)

            SubMenuLink.Add("content", contentSubLinks)

            'gallery_list.aspx
            Dim gallerySubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim gallery_list As Dalvitix.Core.Link = Container.NewLink
            gallery_list.Href = Blog("adminurl") & "gallery_list.aspx"
            gallery_list.Name = "相册管理"
            gallerySubLinks.Add("gallery_list", gallery_list)

            Dim gallery_view2 As Dalvitix.Core.Link = Container.NewLink
            gallery_view2.Href = Blog("adminurl") & "gallery_view.aspx"
            gallery_view2.Name = "查看所有图片"
            gallerySubLinks.Add("gallery_view", gallery_view2)

            Dim gallery_sort As Dalvitix.Core.Link = Container.NewLink
            gallery_sort.Href = Blog("adminurl") & "gallery_sort.aspx"
            gallery_sort.Name = "查看未归类图片"
            gallerySubLinks.Add("gallery_sort", gallery_sort)

            SubMenuLink.Add("gallery", gallerySubLinks)

            '评论管理
            Dim commentSubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim commentlist As Dalvitix.Core.Link = Container.NewLink
            commentlist.Href = Blog("adminurl") & "comment_list.aspx"
            commentlist.Name = "评论管理"
            commentSubLinks.Add("comment_list", commentlist)

            Dim commentaudit As Dalvitix.Core.Link = Container.NewLink
            commentaudit.Href = Blog("adminurl") & "comment_spam.aspx"
            commentaudit.Name = "评论审核"
            commentSubLinks.Add("comment_spam", commentaudit)

            Dim antispam As Dalvitix.Core.Link = Container.NewLink
            antispam.Href = Blog("adminurl") & "site_spam.aspx"
            antispam.Name = "防Spam设置"
            commentSubLinks.Add("comment_antispam", antispam)

            SubMenuLink.Add("comment", commentSubLinks)


            'theme_list.aspx
            Dim themeSubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim themelist As Dalvitix.Core.Link = Container.NewLink
            themelist.Href = Blog("adminurl") & "theme_list.aspx"
            themelist.Name = "主题管理"
            themeSubLinks.Add("theme_list", themelist)

            Dim nowtheme As Dalvitix.Core.Link = Container.NewLink
            ' The theme name is URL-encoded twice. With HttpServerUtility a space becomes "+" and
            ' then "+" becomes "%2b", so a theme named "my theme" gives id=my%2btheme; after the
            ' framework's own decoding the target page still sees "my+theme" and must decode once
            ' more to get the real name.
            nowtheme.Href = Blog("adminurl") & "theme_edit.aspx?id=" & Context.Server.UrlEncode(Context.Server.UrlEncode(Container.Config("SITE_THEME").Value))
            nowtheme.Name = "编辑当前主题"
            themeSubLinks.Add("theme_edit", nowtheme)

            Dim nowwidget As Dalvitix.Core.Link = Container.NewLink
            nowwidget.Href = Blog("adminurl") & "theme_widget.aspx?id=" & Context.Server.UrlEncode(Context.Server.UrlEncode(Container.Config("SITE_THEME").Value))
            nowwidget.Name = "配置当前主题侧栏"
            themeSubLinks.Add("theme_widget", nowwidget)

            Dim nowexport As Dalvitix.Core.Link = Container.NewLink
            nowexport.Href = Blog("adminurl") & "theme_export.aspx?id=" & Context.Server.UrlEncode(Context.Server.UrlEncode(Container.Config("SITE_THEME").Value))
            nowexport.Name = "导出当前主题"
            ' Only this link carries a Target, so LoadMenu renders it with target="_blank" and it
            ' opens in a new window.
            nowexport.Target = "_blank"
            themeSubLinks.Add("theme_export", nowexport)

            SubMenuLink.Add("theme", themeSubLinks)

            '模块管理
            Dim moduleSubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim modulelist As Dalvitix.Core.Link = Container.NewLink
            modulelist.Href = Blog("adminurl") & "module_list.aspx"
            modulelist.Name = "模块列表"
            moduleSubLinks.Add("module_list", modulelist)

            Dim module_navbar As Dalvitix.Core.Link = Container.NewLink
            module_navbar.Href = Blog("adminurl") & "module_edit.aspx?id=1"
            ' Module menu entries take their display text from the module's own Name, so renaming
            ' a module in the data renames its menu item.
            module_navbar.Name = Container.Modules("navbar").Name
            moduleSubLinks.Add("module_navbar", module_navbar)

            Dim module_bulletin As Dalvitix.Core.Link = Container.NewLink
            module_bulletin.Href = Blog("adminurl") & "module_edit.aspx?id=2"
            module_bulletin.Name = Container.Modules("bulletin").Name
            moduleSubLinks.Add("module_bulletin", module_bulletin)

            Dim module_aboutme As Dalvitix.Core.Link = Container.NewLink
            module_aboutme.Href = Blog("adminurl") & "module_edit.aspx?id=3"
            module_aboutme.Name = Container.Modules("aboutme").Name
            moduleSubLinks.Add("module_aboutme", module_aboutme)

            Dim module_blogroll As Dalvitix.Core.Link = Container.NewLink
            module_blogroll.Href = Blog("adminurl") & "module_edit.aspx?id=11"
            module_blogroll.Name = Container.Modules("blogroll").Name
            moduleSubLinks.Add("module_blogroll", module_blogroll)


            Dim module_misc As Dalvitix.Core.Link = Container.NewLink
            module_misc.Href = Blog("adminurl") & "module_edit.aspx?id=13"
            module_misc.Name = Container.Modules("misc").Name
            moduleSubLinks.Add("module_misc", module_misc)



            Dim newlink As Dalvitix.Core.Link = Container.NewLink
            newlink.Href = Blog("adminurl") & "link_edit.aspx"
            newlink.Name = "添加链接"
            moduleSubLinks.Add("module_newlink", newlink)
            SubMenuLink.Add("module", moduleSubLinks)

            '//网站设置
            Dim siteSubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim site_setting As Dalvitix.Core.Link = Container.NewLink
            site_setting.Href = Blog("adminurl") & "site_setting.aspx"
            site_setting.Name = "网站设置"
            siteSubLinks.Add("site_setting", site_setting)

            Dim site_spam As Dalvitix.Core.Link = Container.NewLink
            site_spam.Href = Blog("adminurl") & "site_spam.aspx"
            site_spam.Name = "防Spam设置"
            siteSubLinks.Add("site_spam", site_spam)

            Dim site_email As Dalvitix.Core.Link = Container.NewLink
            site_email.Href = Blog("adminurl") & "site_email.aspx"
            site_email.Name = "邮件发送设置"
            siteSubLinks.Add("site_email", site_email)

            SubMenuLink.Add("site", siteSubLinks)

            '//帐号管理
            Dim userSubLinks As New Dictionary(Of String, Dalvitix.Core.Link)

            Dim user_setting As Dalvitix.Core.Link = Container.NewLink
            user_setting.Href = Blog("adminurl") & "user_edit.aspx"
            user_setting.Name = "帐号设置"
            userSubLinks.Add("user_setting", user_setting)

            SubMenuLink.Add("user", userSubLinks)

        End Sub

        Public Overrides Sub System_Terminate()
            MyBase.System_Terminate()
        End Sub

#End Region

#Region "自定义函数"

        ''' <summary>
        ''' Stores the three tip texts and concatenates a div for each non-empty one into
        ''' Admin("tip"), in the fixed order warn, succeed, normal. For example a warn text "A" and
        ''' a normal text "B" give &lt;div class="warntip"&gt;A&lt;/div&gt;&lt;div
        ''' class="normaltip"&gt;B&lt;/div&gt;. The text is inserted without HTML encoding.
        ''' </summary>
        Public Overridable Sub AddTip(ByVal Warntip As String, ByVal Succeedtip As String, ByVal Normaltip As String)
            Admin("warntip") = Warntip
            Admin("succeedtip") = Succeedtip
            Admin("normaltip") = Normaltip
            ' Reset first because "tip" is built with &=, so a second call would otherwise stack
            ' onto the earlier output.
            Admin("tip") = String.Empty

            If Admin("warntip") <> String.Empty Then
                Admin("tip") &= "<div class=""warntip"">" & Admin("warntip") & "</div>"
            End If

            If Admin("succeedtip") <> String.Empty Then
                Admin("tip") &= "<div class=""succeedtip"">" & Admin("succeedtip") & "</div>"
            End If

            If Admin("normaltip") <> String.Empty Then
                Admin("tip") &= "<div class=""normaltip"">" & Admin("normaltip") & "</div>"
            End If
        End Sub

        ''' <summary>
        ''' The page the request came from, where a change sends the browser back to; the fallback
        ''' when the browser sent no referrer.
        ''' </summary>
        Public Function Referrer(ByVal fallback As String) As String
            ' UrlReferrer is Nothing when the browser sent no Referer header or it could not be
            ' parsed as a URI, and the fallback covers both.
            If IsNothing(Context.Request.UrlReferrer) Then Return fallback
            Return Context.Request.UrlReferrer.ToString
        End Function

        ''' <summary>
        ''' Appends the top menu to Blog("navbar") and the submenu of Menu to Blog("subnavbar") as
        ''' li items. The selected entries are marked by blanking their Href, which makes them
        ''' render as a span instead of a link. For example LoadMenu("content", "content_tag_list")
        ''' renders 内容管理 and 标签管理 as spans and the rest as anchors. Menu must be a key of both
        ''' dictionaries. An empty SubMenu highlights no submenu item.
        ''' </summary>
        Public Overridable Sub LoadMenu(ByVal Menu As String, ByVal SubMenu As String)

            For Each l As Dalvitix.Core.Link In MenuLink.Values
                ' The selected top entry is blanked during the first pass, before its own turn
                ' comes, so it always shows as a span. The change is made on the stored Link, so
                ' it stays blank for the rest of the request.
                MenuLink(Menu).Href = String.Empty
                If l.Href = String.Empty Then
                    Blog("navbar") &= "<li><span>" & l.Name & "</span></li>"
                Else
                    ' A Target of Nothing or "" both count as no target, so only links that set
                    ' one get a target attribute.
                    If String.IsNullOrEmpty(l.Target) Then
                        Blog("navbar") &= "<li><a href=""" & l.Href & """>" & l.Name & "</a></li>"
                    Else
                        Blog("navbar") &= "<li><a target=""" & l.Target & """ href=""" & l.Href & """>" & l.Name & "</a></li>"
                    End If
                End If
            Next


            ' Only the submenu belonging to the selected top menu is rendered.
            For Each l As Dalvitix.Core.Link In SubMenuLink(Menu).Values
                ' Looking up a SubMenu key that is not in this menu's dictionary throws, so
                ' callers must pass a key that exists or an empty string.
                If SubMenu <> String.Empty Then SubMenuLink(Menu)(SubMenu).Href = String.Empty

                If l.Href = String.Empty Then
                    Blog("subnavbar") &= "<li><span>" & l.Name & "</span></li>"
                Else
                    If String.IsNullOrEmpty(l.Target) Then
                        Blog("subnavbar") &= "<li><a href=""" & l.Href & """>" & l.Name & "</a></li>"
                    Else
                        Blog("subnavbar") &= "<li><a target=""" & l.Target & """ href=""" & l.Href & """>" & l.Name & "</a></li>"
                    End If
                End If
            Next

        End Sub
#End Region

#Region "左侧侧栏函数"

        '生成伪静态文件
        Public Overridable Sub MakeRewriteFile()
            ' Starts from the current rewrite configuration loaded from Container.RewriteConfig
            ' and adds rules to it. Existing rules are kept, and a page rule is only added when an
            ' equal item is not already present.
            Dim RewriteXML As ItemConfig(Of Item) = New ItemConfig(Of Item)().LoadString(Container.RewriteConfig.ToString)

            ' When rewriting is disabled no page rules are added, but the configuration file below
            ' is still rewritten from the loaded rules.
            If Container.Config("SITE_REWRITE_ENABLE").Value Then
                '页面
                Dim Pages As PageList = Container.GetPageList()
                If Pages.List() Then
                    For Each m As Dalvitix.Core.Page In Pages.Items
                        If m.Status = PostStatus.[Public] Then
                            ' Maps the XML-encoded slug followed by .aspx to the single-page
                            ' handler. For example a public page with slug "about" and ID 4
                            ' becomes the pattern "about(\.aspx)" pointing to
                            ' "~/cmd/page_single.ashx?id=4". Pages that are not public get no
                            ' rule.
                            Dim key As New Dalvitix.Common.Item(Functions.Current.XmlEncode(m.SlugName) & "(\.aspx)", "~/cmd/page_single.ashx?id=" & m.ID.ToString)
                            If Not RewriteXML.Contains(key) Then
                                RewriteXML.Add(New Dalvitix.Common.Item(Functions.Current.XmlEncode(m.SlugName) & "(\.aspx)", "~/cmd/page_single.ashx?id=" & m.ID.ToString))
                            End If
                        End If
                    Next
                End If
            End If

            ' The path comes from the Dalvitix_RewriteConfig_FileName app setting mapped to disk,
            ' and the final False argument overwrites the file rather than appending to it.
            My.Computer.FileSystem.WriteAllText(Container.MapPath(ConfigurationManager.AppSettings("Dalvitix_RewriteConfig_FileName")), RewriteXML.Serialize, False)
        End Sub


        ''' <summary>
        ''' Replaces whatever output was buffered with the admin_error template showing s, then ends
        ''' the request. HttpResponse.End stops the request by throwing ThreadAbortException, so no
        ''' code in the caller after ShowError runs.
        ''' </summary>
        Public Overridable Sub ShowError(ByVal s As String)
            Context.Response.Clear()
            Dim template As StringTemplate = AdminSTG.GetTemplateDefinition("admin_error")

            Blog.Add("error", s)
            Blog("title") = Blog("name") & " &raquo; 提示信息"
            ' Appends an HTML comment with the query count and elapsed time to the footer, so the
            ' figures are visible in the page source but not on screen.
            Blog("footer") = Blog("footer") & "<!-- " & Container.QueryCount.ToString & " queries. " & Container.StopWatch.RunTime & " millisecond. -->"

            template.SetAttribute("blog", Blog)
            template.SetAttribute("container", Container)
            Context.Response.Write(template.ToString())
            ' System_Terminate is called by hand here because Response.End on the next line cuts
            ' the request short.
            System_Terminate()
            Context.Response.End()
        End Sub


        ''' <summary>
        ''' Scales the uploaded image to fit inside a square of SITE_THUMBNAIL_SIZE pixels, keeping
        ''' its aspect ratio, and saves it as a JPEG at quality 90. It records the thumbnail as a
        ''' new upload linked to the original through ParentGUID and returns it. Any exception, such
        ''' as bytes that are not an image or a failed write, makes the method return Nothing
        ''' instead of throwing.
        ''' </summary>
        Public Overridable Function CreateThumbnailImage(ByVal ImageUploadFile As Dalvitix.Core.Upload, Optional ByVal PostGuid As String = Nothing) As Dalvitix.Core.Upload
            ' Without a given post, the thumbnail goes to the default gallery when automatic
            ' gallery insertion is on. When it is off, the Guid.Empty text is used, but PostGUID
            ' is only assigned further down when insertion is on.
            If String.IsNullOrEmpty(PostGuid) Then
                If Container.Config("SITE_AUTO_INSERT_GALLERY").Value Then
                    PostGuid = Container.Config("SITE_DEFAULT_GALLERY").Value
                Else
                    PostGuid = Guid.Empty.ToString
                End If
            End If

            Dim thumbnail As Dalvitix.Core.Upload = Nothing
            Try

                Dim stream As New IO.MemoryStream(ImageUploadFile.Bytes)
                Using img As Image = Image.FromStream(stream)
                    '计算图片的宽度及高度
                    Dim originWidth As Integer = img.Width
                    Dim originHeight As Integer = img.Height

                    '计算生成的图片宽度和高度
                    Dim newWidth As Integer = 0
                    Dim newHeight As Integer = 0

                    Dim scale As Double = 0.0
                    ' Both ratios are taken against the same limit, and the larger one decides
                    ' which side is pinned to the limit. For a limit of 200 and an 800x600 image,
                    ' wScale is 4 and hScale is 3, so the width becomes 200 and the height
                    ' Int(600/4) = 150. For a 300x600 image, hScale wins, giving 100x200.
                    Dim wScale As Double = originWidth / CType(Container.Config("SITE_THUMBNAIL_SIZE").Value, Integer)
                    Dim hScale As Double = originHeight / CType(Container.Config("SITE_THUMBNAIL_SIZE").Value, Integer)
                    If hScale > wScale Then
                        scale = hScale
                        newHeight = CType(Container.Config("SITE_THUMBNAIL_SIZE").Value, Integer)
                        newWidth = Int(originWidth / scale)
                    Else
                        scale = wScale
                        newWidth = CType(Container.Config("SITE_THUMBNAIL_SIZE").Value, Integer)
                        newHeight = Int(originHeight / scale)
                    End If

                    ' An image smaller than the limit on both sides keeps its size rather than
                    ' being enlarged. For example 100x50 with a limit of 200 stays 100x50. If only
                    ' one side is smaller, the scaling above still applies.
                    If originWidth < CType(Container.Config("SITE_THUMBNAIL_SIZE").Value, Integer) And originHeight < CType(Container.Config("SITE_THUMBNAIL_SIZE").Value, Integer) Then
                        newWidth = originWidth
                        newHeight = originHeight
                    End If


                    ' The pixel format is premultiplied 32-bit ARGB, and the bitmap is written out
                    ' below as JPEG, which stores no alpha.
                    Using bm As Bitmap = New Bitmap(newWidth, newHeight, PixelFormat.Format32bppPArgb)

                        Using g As Graphics = Graphics.FromImage(bm)
                            thumbnail = Container.NewUpload
                            thumbnail.IsThumb = True
                            thumbnail.ParentGUID = ImageUploadFile.GUID
                            thumbnail.OriginalName = ImageUploadFile.OriginalName

                            Dim fromR As New Rectangle(0, 0, originWidth, originHeight)
                            Dim toR As New Rectangle(0, 0, newWidth, newHeight)
                            ' High-quality bicubic interpolation is used when reducing, and
                            ' DrawImage maps the whole source rectangle onto the whole target
                            ' rectangle in pixel units.
                            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            '在指定位置并且按指定大小绘制原图片的指定部分
                            g.DrawImage(img, toR, fromR, GraphicsUnit.Pixel)

                            Dim encoders As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

                            Dim jpegEncoder As ImageCodecInfo = Nothing
                            ' The loop variable is jpegEncoder itself, so leaving the loop early
                            ' keeps the codec whose MIME type is image/jpeg in it for the Save
                            ' call.
                            For Each jpegEncoder In encoders
                                If jpegEncoder.MimeType = "image/jpeg" Then
                                    Exit For
                                End If
                            Next
                            ' The parameterless EncoderParameters constructor makes room for
                            ' exactly one parameter, which is filled with quality 90.
                            Dim ep As New Imaging.EncoderParameters()
                            ep.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, CLng(90))
                            ' GDI+ gets the path as it is, so its separators are this system's.
                            bm.Save(thumbnail.FullFileName.Replace("\"c, IO.Path.DirectorySeparatorChar), jpegEncoder, ep)

                            thumbnail.ContentType = "image/jpeg"
                            ' The size is read back from the file just written, so it is the size
                            ' of the encoded JPEG and not the in-memory bitmap.
                            thumbnail.Size = My.Computer.FileSystem.GetFileInfo(thumbnail.FullFileName).Length
                            thumbnail.Type = UploadType.Image

                            If Container.Config("SITE_AUTO_INSERT_GALLERY").Value Then
                                thumbnail.PostGUID = New Guid(PostGuid)
                            End If
                            ' The thumbnail is only stored as an upload after the file exists on
                            ' disk and its size is known.
                            Container.GetUploadList.Insert(thumbnail)

                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Return Nothing
            End Try

            Return thumbnail
        End Function

        Public Overridable Function SendMail(ByVal Mail As MailMessage) As Boolean
            If String.IsNullOrEmpty(Container.Config("SITE_GMAIL_ACCOUNT").Value) Then Return False
            If String.IsNullOrEmpty(Container.Config("SITE_GMAIL_PASSWORD").Value) Then Return False

            Try
                Dim client As New System.Net.Mail.SmtpClient(Container.Config("SITE_GMAIL_SMTP").Value, CType(Container.Config("SITE_GMAIL_SMTPPORT").Value, Integer))
                Mail.Headers.Add("X-Organization", Blog("product"))
                ' The sender display name is the blog name. UTF-8 is set for sender, subject and
                ' body so the Chinese text in the notification mails survives.
                Mail.From = New MailAddress(Container.Config("SITE_GMAIL_ACCOUNT").Value & "@gmail.com", Blog("name"), Encoding.UTF8)
                Mail.BodyEncoding = Encoding.UTF8
                Mail.SubjectEncoding = Encoding.UTF8
                ' The stored password setting is Base64 text whose bytes are read as UTF-16
                ' (Encoding.Unicode) to get the password. A value that is not valid Base64 throws
                ' here and ends in the False branch.
                client.Credentials = New System.Net.NetworkCredential(Container.Config("SITE_GMAIL_ACCOUNT").Value & "@gmail.com", Encoding.Unicode.GetString(System.Convert.FromBase64String(Container.Config("SITE_GMAIL_PASSWORD").Value)))
                client.EnableSsl = True
                client.SendAsync(Mail, Nothing)

                Return True
            Catch ex As Exception
                Utility.Current.Trace.Write("发送邮件失败")
                Return False
            End Try


        End Function

        ''' <summary>
        ''' Convenience overload for a plain-text message. MailAddressCollection.Add accepts a
        ''' comma-separated list, so Recipients can hold several addresses.
        ''' </summary>
        Public Overridable Function SendMail(ByVal Recipients As String, ByVal Subject As String, ByVal Body As String) As Boolean
            Dim m As New MailMessage
            m.To.Add(Recipients)
            m.Subject = Subject
            m.Body = Body
            Return SendMail(m)
        End Function


        ''' <summary>
        ''' Notifies the post author of a new post with an HTML body holding the post content and
        ''' URL. When the author has no email, the site account address is used, and when that is
        ''' also unset nothing is sent and False is returned.
        ''' </summary>
        Public Overridable Function SendMailByPost(ByVal post As Dalvitix.Core.Post) As Boolean

            Dim m As New MailMessage
            Dim MailAddress As String = post.Author.Email
            If String.IsNullOrEmpty(MailAddress) Then
                If String.IsNullOrEmpty(Container.Config("SITE_GMAIL_ACCOUNT").Value) Then Return False
                MailAddress = Container.Config("SITE_GMAIL_ACCOUNT").Value & "@gmail.com"
            End If

            m.To.Add(MailAddress)
            m.Subject = "您发布了一篇新文章: """ & post.Name & """"
            m.Body = "<html><body>" & post.Content
            m.Body &= "<br/>文章链接:<br/>" & post.Url & "</body></html>"
            m.IsBodyHtml = True

            Return SendMail(m)
        End Function

        ''' <summary>
        ''' Notifies the author of the commented post about a new comment, using the same address
        ''' fallback as SendMailByPost. The body is plain text with the visitor's name, the comment
        ''' text and its URL. The post is loaded from the comment's PostGUID, so the comment must
        ''' point to an existing post.
        ''' </summary>
        Public Overridable Function SendMailByComment(ByVal comment As Dalvitix.Core.Comment) As Boolean

            Dim m As New MailMessage
            Dim post As Dalvitix.Core.Post = Container.GetPostList.Load(comment.PostGUID)
            Dim MailAddress As String = post.Author.Email
            If String.IsNullOrEmpty(MailAddress) Then
                If String.IsNullOrEmpty(Container.Config("SITE_GMAIL_ACCOUNT").Value) Then Return False
                MailAddress = Container.Config("SITE_GMAIL_ACCOUNT").Value & "@gmail.com"
            End If

            m.To.Add(MailAddress)
            m.Subject = """" & post.Name & """ 收到了一条评论"
            m.Body = "访客:" & comment.Name & vbNewLine & vbNewLine
            m.Body &= "评论内容:" & vbNewLine
            m.Body &= comment.Content
            m.Body &= vbNewLine & vbNewLine & "评论链接:" & vbNewLine & comment.Url

            Return SendMail(m)

        End Function

        ''' <summary>
        ''' Same as SendMailByComment, but for a comment marked as spam; it links to the admin area
        ''' instead of the comment.
        ''' </summary>
        Public Overridable Function SendMailBySpam(ByVal spam As Dalvitix.Core.Comment) As Boolean

            Dim m As New MailMessage
            Dim post As Dalvitix.Core.Post = Container.GetPostList.Load(spam.PostGUID)
            Dim MailAddress As String = post.Author.Email
            If String.IsNullOrEmpty(MailAddress) Then
                If String.IsNullOrEmpty(Container.Config("SITE_GMAIL_ACCOUNT").Value) Then Return False
                MailAddress = Container.Config("SITE_GMAIL_ACCOUNT").Value & "@gmail.com"
            End If

            m.To.Add(MailAddress)
            m.Subject = """" & post.Name & """ 收到了一条垃圾留言"
            m.Body = "访客:" & spam.Name & vbNewLine & vbNewLine
            m.Body &= "留言内容:" & vbNewLine
            m.Body &= spam.Content
            m.Body &= vbNewLine & vbNewLine & "后台管理:" & vbNewLine & Blog("adminurl")

            Return SendMail(m)

        End Function


        ''' <summary>
        ''' Mails the reply text held in comment.Replay to the comment's own author, naming the
        ''' current user as the sender in the subject. A comment with no email gets no mail and the
        ''' method returns False.
        ''' </summary>
        Public Overridable Function SendMailByRevert(ByVal comment As Dalvitix.Core.Comment) As Boolean
            If String.IsNullOrEmpty(comment.Email) Then Return False

            Dim m As New MailMessage
            m.To.Add(comment.Email)
            m.Subject = "您收到了 " & Container.User.DisplayName & " 的回复"
            m.Body = comment.Replay
            m.Body &= vbNewLine & vbNewLine & "您的评论所在文章链接:" & vbNewLine & comment.Url

            Return SendMail(m)
        End Function

        ''' <summary>
        ''' Stores each catalog with InsertorUpdate and skips Nothing entries, so the list can come
        ''' straight from the Count* helpers.
        ''' </summary>
        Public Overridable Sub SaveCatalog(ByVal CatalogList As List(Of Dalvitix.Core.Catalog))
            For Each cl As Dalvitix.Core.Catalog In CatalogList
                If Not IsNothing(cl) Then
                    Container.GetCatalogList.InsertorUpdate(cl)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The GUID and dictionary overloads only gather non-Nothing catalogs, dropping GUIDs that
        ''' do not load, and then hand off to the list overload that does the counting.
        ''' </summary>
        Public Function CountCatalogs(ByVal CatalogGuids() As Guid) As List(Of Dalvitix.Core.Catalog)
            Dim CatalogList As New List(Of Dalvitix.Core.Catalog)
            For Each CatalogGuid As Guid In CatalogGuids
                Dim CatalogItem As Dalvitix.Core.Catalog = Container.GetCatalogList.Load(CatalogGuid)
                If Not IsNothing(CatalogItem) Then
                    CatalogList.Add(CatalogItem)
                End If
            Next

            Return Me.CountCatalogs(CatalogList)
        End Function

        Public Function CountCatalogs(ByVal CatalogList As Dictionary(Of Guid, Dalvitix.Core.Catalog)) As List(Of Dalvitix.Core.Catalog)
            Dim cs As New List(Of Dalvitix.Core.Catalog)
            For Each CatalogItem As Dalvitix.Core.Catalog In CatalogList.Values
                If Not IsNothing(CatalogItem) Then
                    cs.Add(CatalogItem)
                End If
            Next

            Return Me.CountCatalogs(cs)
        End Function

        ''' <summary>
        ''' Sets each catalog's PostCount to the number of public articles in it, one listing query
        ''' per catalog, and returns the same list with the counts changed in place. Nothing is
        ''' stored until SaveCatalog is called.
        ''' </summary>
        Public Function CountCatalogs(ByVal CatalogList As List(Of Dalvitix.Core.Catalog)) As List(Of Dalvitix.Core.Catalog)
            For Each CatalogItem As Dalvitix.Core.Catalog In CatalogList
                If Not IsNothing(CatalogItem) Then
                    Dim articles As Dalvitix.Core.ArticleList = Container.GetArticleList
                    articles.List(New String() {"CatalogGUID", "Status"}, New Object() {CatalogItem.GUID, PostStatus.[Public]})
                    CatalogItem.PostCount = articles.Items.Count
                End If
            Next

            Return CatalogList
        End Function

        ''' <summary>
        ''' Stores each tag with InsertorUpdate and skips Nothing entries.
        ''' </summary>
        Public Overridable Sub SaveTag(ByVal TagList As List(Of Dalvitix.Core.Tag))
            For Each t As Dalvitix.Core.Tag In TagList
                If Not IsNothing(t) Then
                    Container.GetTagList.InsertorUpdate(t)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Like CountCatalogs, these overloads reduce GUIDs or a dictionary to a list of loaded
        ''' tags before counting.
        ''' </summary>
        Public Function CountTags(ByVal TagGuids() As Guid) As List(Of Dalvitix.Core.Tag)
            Dim TagList As New List(Of Dalvitix.Core.Tag)
            For Each TagGuid As Guid In TagGuids
                Dim TagItem As Dalvitix.Core.Tag = Container.GetTagList.Load(TagGuid)
                If Not IsNothing(TagItem) Then
                    TagList.Add(TagItem)
                End If
            Next

            Return Me.CountTags(TagList)
        End Function

        Public Function CountTags(ByVal TagList As Dictionary(Of Guid, Dalvitix.Core.Tag)) As List(Of Dalvitix.Core.Tag)
            Dim t As New List(Of Dalvitix.Core.Tag)
            For Each TagItem As Dalvitix.Core.Tag In TagList.Values
                If Not IsNothing(TagItem) Then
                    t.Add(TagItem)
                End If
            Next

            Return Me.CountTags(t)
        End Function

        ''' <summary>
        ''' Counts articles per tag with a filter on TagGUID only, so unlike CountCatalogs articles
        ''' of every status are counted. Counts are set in place and need SaveTag to be stored.
        ''' </summary>
        Public Function CountTags(ByVal TagList As List(Of Dalvitix.Core.Tag)) As List(Of Dalvitix.Core.Tag)
            For Each TagItem As Dalvitix.Core.Tag In TagList
                If Not IsNothing(TagItem) Then
                    Dim articles As Dalvitix.Core.ArticleList = Container.GetArticleList
                    articles.List(New String() {"TagGUID"}, New Object() {TagItem.GUID})
                    TagItem.PostCount = articles.Items.Count
                End If
            Next

            Return TagList
        End Function

        ''' <summary>
        ''' Sends any notification before storing because the ID = 0 test that marks a new comment
        ''' would no longer hold after InsertorUpdate. A new non-spam comment triggers mail only
        ''' when SITE_SENDMAIL_BYCOMMENT is on and CheckLogin(False) fails, so comments made while
        ''' logged in send nothing. A new spam comment triggers mail whenever SITE_SENDMAIL_BYSPAM
        ''' is on.
        ''' </summary>
        Public Overridable Sub SaveComments(ByVal Comment As Dalvitix.Core.Comment)


            If Not Comment.IsSpam AndAlso Container.Config("SITE_SENDMAIL_BYCOMMENT").Value AndAlso Comment.ID = 0 Then
                If Not Me.CheckLogin(False) Then
                    Me.SendMailByComment(Comment)
                End If
            End If

            If Comment.IsSpam AndAlso Container.Config("SITE_SENDMAIL_BYSPAM").Value AndAlso Comment.ID = 0 Then

                Me.SendMailBySpam(Comment)
            End If

            Container.GetCommentList.InsertorUpdate(Comment)
        End Sub

        ''' <summary>
        ''' Stores an article with Site.Host blanked for the duration of InsertorUpdate, restores
        ''' Host, then sends the new-post mail if SITE_SENDMAIL_BYPOST is on. When Host was already
        ''' empty, hostdirectory stays String.Empty and Host is restored to empty.
        ''' </summary>
        Public Overridable Sub SaveArticles(ByVal Article As Dalvitix.Core.Article)
            Dim hostdirectory As String = String.Empty
            If Not String.IsNullOrEmpty(Container.Site.Host) Then
                hostdirectory = String.Copy(Container.Site.Host)
                Container.Site.Host = String.Empty
            End If

            ' Insert gives a new article its ID, so whether it is new is noted before the save.
            Dim isNew As Boolean = (Article.ID = 0)
            Container.GetArticleList.InsertorUpdate(Article)
            Container.Site.Host = String.Copy(hostdirectory)
            If Container.Config("SITE_SENDMAIL_BYPOST").Value Then
                If isNew Then
                    ' The article is reloaded by GUID after the save, so the mail is built from
                    ' the stored record rather than the object that was passed in.
                    Me.SendMailByPost(Container.GetArticleList.Load(Article.GUID))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stores one page with the same blank-and-restore handling of Site.Host as SaveArticles,
        ''' without any mail.
        ''' </summary>
        Public Overridable Sub SavePages(ByVal Page As Dalvitix.Core.Page)

            Dim hostdirectory As String = String.Empty
            If Not String.IsNullOrEmpty(Container.Site.Host) Then
                hostdirectory = String.Copy(Container.Site.Host)
                Container.Site.Host = String.Empty
            End If

            Container.GetPageList.InsertorUpdate(Page)
            Container.Site.Host = String.Copy(hostdirectory)
        End Sub

        ''' <summary>
        ''' Stores one link with Site.Host blanked during InsertorUpdate and restored afterwards.
        ''' </summary>
        Public Overridable Sub SaveLinks(ByVal Link As Dalvitix.Core.Link)

            Dim hostdirectory As String = String.Empty
            If Not String.IsNullOrEmpty(Container.Site.Host) Then
                hostdirectory = String.Copy(Container.Site.Host)
                Container.Site.Host = String.Empty
            End If
            Container.GetLinkList.InsertorUpdate(Link)
            Container.Site.Host = String.Copy(hostdirectory)
        End Sub

        ''' <summary>
        ''' Inserts or updates one gallery with Site.Host blanked during the call and restored
        ''' afterwards.
        ''' </summary>
        Public Overridable Sub SaveGallerys(ByVal Gallery As Dalvitix.Core.Gallery)

            Dim hostdirectory As String = String.Empty
            If Not String.IsNullOrEmpty(Container.Site.Host) Then
                hostdirectory = String.Copy(Container.Site.Host)
                Container.Site.Host = String.Empty
            End If
            Container.GetGalleryList.InsertorUpdate(Gallery)
            Container.Site.Host = String.Copy(hostdirectory)
        End Sub


        ''' <summary>
        ''' Unlike the single-gallery overload this only calls Update, by GUID, so the galleries
        ''' must already exist. Nothing entries are skipped, and Host stays blank for the whole
        ''' batch.
        ''' </summary>
        Public Overridable Sub SaveGallerys(ByVal GalleryList As List(Of Dalvitix.Core.Gallery))

            Dim hostdirectory As String = String.Empty
            If Not String.IsNullOrEmpty(Container.Site.Host) Then
                hostdirectory = String.Copy(Container.Site.Host)
                Container.Site.Host = String.Empty
            End If
            For Each Gallery As Dalvitix.Core.Gallery In GalleryList
                If Not IsNothing(Gallery) Then
                    Container.GetGalleryList.Update(Gallery.GUID, Gallery)
                End If
            Next

            Container.Site.Host = String.Copy(hostdirectory)
        End Sub


        ''' <summary>
        ''' Updates existing posts by GUID with Site.Host blanked across the batch; entries that are
        ''' Nothing are skipped.
        ''' </summary>
        Public Overridable Sub SavePosts(ByVal PostList As List(Of Dalvitix.Core.Post))

            Dim hostdirectory As String = String.Empty
            If Not String.IsNullOrEmpty(Container.Site.Host) Then
                hostdirectory = String.Copy(Container.Site.Host)
                Container.Site.Host = String.Empty
            End If
            For Each Post As Dalvitix.Core.Post In PostList
                If Not IsNothing(Post) Then
                    Container.GetPostList.Update(Post.GUID, Post)
                End If
            Next
            Container.Site.Host = String.Copy(hostdirectory)
        End Sub


        ''' <summary>
        ''' Loads each GUID as a post, drops those that do not load, and recounts comments through
        ''' the list overload.
        ''' </summary>
        Public Function CountPosts(ByVal PostGuids() As Guid) As List(Of Dalvitix.Core.Post)
            Dim PostList As New List(Of Dalvitix.Core.Post)

            For Each PostGuid As Guid In PostGuids
                Dim postitem As Dalvitix.Core.Post = Container.GetPostList.Load(PostGuid)
                If Not IsNothing(postitem) Then
                    PostList.Add(postitem)
                End If
            Next

            Return Me.CountPosts(PostList)
        End Function

        ''' <summary>
        ''' For each post, loads it through the list that matches its Type, and only when that load
        ''' returns something reloads the post's comments and sets CommentCount to their number.
        ''' Posts of other types keep their old count. Counts are set in place and need SavePosts to
        ''' be stored.
        ''' </summary>
        Public Function CountPosts(ByVal PostList As List(Of Dalvitix.Core.Post)) As List(Of Dalvitix.Core.Post)

            For Each Post As Dalvitix.Core.Post In PostList
                Select Case Post.Type
                    Case PostType.Article
                        Dim A As Dalvitix.Core.Article = Container.GetArticleList.Load(Post)
                        If Not IsNothing(A) Then
                            Post.GetComments(-1)
                            Post.CommentCount = Post.Comments.Count
                        End If
                    Case PostType.Gallery
                        Dim g As Dalvitix.Core.Gallery = Container.GetGalleryList.Load(Post)
                        If Not IsNothing(g) Then
                            Post.GetComments(-1)
                            Post.CommentCount = Post.Comments.Count
                        End If
                    Case PostType.Page
                        Dim pageEntry As Dalvitix.Core.Page = Container.GetPageList.Load(Post)
                        If Not IsNothing(pageEntry) Then
                            Post.GetComments(-1)
                            Post.CommentCount = Post.Comments.Count
                        End If
                End Select
            Next

            Return PostList
        End Function

        ''' <summary>
        ''' Loads each GUID as a post, drops those that do not load, and deletes their comments
        ''' through the list overload.
        ''' </summary>
        Public Function DelComments(ByVal PostGuids() As Guid) As List(Of Dalvitix.Core.Comment)
            Dim PostList As New List(Of Dalvitix.Core.Post)

            For Each PostGuid As Guid In PostGuids
                Dim postitem As Dalvitix.Core.Post = Container.GetPostList.Load(PostGuid)
                If Not IsNothing(postitem) Then
                    PostList.Add(postitem)
                End If
            Next

            Return Me.DelComments(PostList)
        End Function


        ''' <summary>
        ''' Deletes every comment of the given posts and returns the deleted comments. All comments
        ''' are gathered into a separate list before any delete, so no listing is being walked while
        ''' records are removed.
        ''' </summary>
        Public Function DelComments(ByVal PostList As List(Of Dalvitix.Core.Post)) As List(Of Dalvitix.Core.Comment)
            Dim comments As New List(Of Dalvitix.Core.Comment)

            For Each Post As Dalvitix.Core.Post In PostList
                Dim comlist As Dalvitix.Core.CommentList = Container.GetCommentList()
                If comlist.List(New String() {"PostGUID"}, New Object() {Post.GUID}) Then
                    For Each c As Dalvitix.Core.Comment In comlist.Items
                        comments.Add(c)
                    Next
                End If
            Next

            For Each comment As Dalvitix.Core.Comment In comments

                Container.GetCommentList.Del(comment.GUID)

            Next

            Return comments
        End Function


        ''' <summary>
        ''' Loads each GUID as an upload, skips those that do not load, and passes the rest to the
        ''' list overload.
        ''' </summary>
        Public Function DelImages(ByVal ImageGuid() As Guid) As List(Of Dalvitix.Core.Gallery)
            Dim ImageList As New List(Of Dalvitix.Core.Upload)
            For Each ug As Guid In ImageGuid
                Dim u As Dalvitix.Core.Upload = Container.GetUploadList.Load(ug)
                If Not IsNothing(u) Then
                    ImageList.Add(u)
                End If
            Next

            Return Me.DelImages(ImageList)
        End Function

        ''' <summary>
        ''' Deletes the given uploads together with their parent and thumbnail records, each file
        ''' and record once. It returns the galleries that held any of them so the caller can
        ''' recount them, for example with CountGallery.
        ''' </summary>
        Public Function DelImages(ByVal ImageList As List(Of Dalvitix.Core.Upload)) As List(Of Dalvitix.Core.Gallery)
            Dim GalleryList As New List(Of Dalvitix.Core.Gallery)
            Dim dic As New Dictionary(Of Guid, Dalvitix.Core.Upload)
            For Each u As Dalvitix.Core.Upload In ImageList
                If Not IsNothing(u) Then
                    Dim parentUpload As Dalvitix.Core.Upload = Nothing
                    Dim thumbUpload As Dalvitix.Core.Upload = Nothing
                    ' The dictionary keyed by GUID removes duplicates. Passing a thumbnail and its
                    ' original together, or a thumbnail whose ParentGUID points to an original
                    ' already listed, still yields one entry per upload. Only one level is
                    ' followed: parents and thumbnails of added records are not expanded further.
                    If Not dic.ContainsKey(u.GUID) Then dic.Add(u.GUID, u)
                    If u.ParentGUID <> Guid.Empty Then
                        parentUpload = Container.GetUploadList.Load(u.ParentGUID)
                        If Not IsNothing(parentUpload) AndAlso Not dic.ContainsKey(parentUpload.GUID) Then dic.Add(parentUpload.GUID, parentUpload)
                    End If
                    If u.ThumbGUID <> Guid.Empty Then
                        thumbUpload = Container.GetUploadList.Load(u.ThumbGUID)
                        If Not IsNothing(thumbUpload) AndAlso Not dic.ContainsKey(thumbUpload.GUID) Then dic.Add(thumbUpload.GUID, thumbUpload)
                    End If

                End If
            Next

            ' Galleries are looked up while the uploads still exist, because the lookup uses each
            ' upload's PostGUID.
            For Each u As Dalvitix.Core.Upload In dic.Values
                Dim g As Dalvitix.Core.Gallery = Container.GetGalleryList.Load(u.PostGUID)
                If Not IsNothing(g) AndAlso Not GalleryList.Contains(g) Then
                    GalleryList.Add(g)
                End If
            Next

            For Each u As Dalvitix.Core.Upload In dic.Values
                ' The file on disk is removed before the record, for each collected upload.
                u.DelFile()
                Container.GetUploadList.Del(u.GUID)
            Next

            Return GalleryList
        End Function

        ''' <summary>
        ''' Loads each GUID as a gallery, drops those that do not load, and recounts through the
        ''' list overload.
        ''' </summary>
        Public Function CountGallery(ByVal GalleryGuid() As Guid) As List(Of Dalvitix.Core.Gallery)
            Dim GalleryList As New List(Of Dalvitix.Core.Gallery)
            For Each gg As Guid In GalleryGuid
                Dim g As Dalvitix.Core.Gallery = Container.GetGalleryList.Load(gg)
                If Not IsNothing(g) Then
                    GalleryList.Add(g)
                End If
            Next

            Return Me.CountGallery(GalleryList)
        End Function

        ''' <summary>
        ''' Reloads each gallery's uploads, checks its cover and sets AttachmentCount to the number
        ''' of uploads. Changes are in place and need SaveGallerys to be stored.
        ''' </summary>
        Public Function CountGallery(ByVal GalleryList As List(Of Dalvitix.Core.Gallery)) As List(Of Dalvitix.Core.Gallery)
            For Each g As Dalvitix.Core.Gallery In GalleryList
                If Not IsNothing(g) Then
                    g.GetUploads(-1, 0, Nothing)
                    ' A cover is kept only if its upload still loads and belongs to this gallery;
                    ' otherwise CoverID goes to 0. A gallery whose cover was deleted or moved then
                    ' takes its first upload as cover, for example the upload with ID 12 when it
                    ' comes first, and an empty gallery keeps 0.
                    If g.CoverID > 0 Then
                        Dim image As Dalvitix.Core.Upload = Container.GetUploadList.Load(g.CoverID)
                        If IsNothing(image) Then
                            g.CoverID = 0
                        Else
                            If image.PostGUID <> g.GUID Then
                                g.CoverID = 0
                            End If
                        End If
                    End If
                    If g.CoverID = 0 AndAlso g.UploadList.Items.Count > 0 Then
                        g.CoverID = g.UploadList.Items(0).ID
                    End If
                    g.AttachmentCount = g.UploadList.Items.Count
                End If
            Next
            Return GalleryList
        End Function

        ''' <summary>
        ''' Updates each module by GUID with Site.Host blanked during the batch, then clears the
        ''' "AllArticles" cache entry by saving Nothing under that key. An empty list does nothing
        ''' at all, cache included.
        ''' </summary>
        Public Overridable Sub SaveModules(ByVal ModuleList As List(Of Dalvitix.Core.Module))
            If ModuleList.Count > 0 Then
                Dim hostdirectory As String = String.Empty
                If Not String.IsNullOrEmpty(Container.Site.Host) Then
                    hostdirectory = String.Copy(Container.Site.Host)
                    Container.Site.Host = String.Empty
                End If

                For Each m As Dalvitix.Core.Module In ModuleList
                    Container.GetModuleList.Update(m.GUID, m)
                Next
                Container.Site.Host = String.Copy(hostdirectory)
                Container.SaveCache("AllArticles", Nothing)
            End If
        End Sub

#End Region

#Region "生成模板函数"

        ''' <summary>
        ''' Builds every module known to the container.
        ''' </summary>
        Public Overridable Function BuildModules() As List(Of Dalvitix.Core.Module)
            Return Me.BuildModules(Container.Modules)
        End Function

        ''' <summary>
        ''' Loads each module GUID and builds the result. A GUID that does not load is added as
        ''' Nothing and reaches the dispatcher as such.
        ''' </summary>
        Public Overridable Function BuildModules(ByVal ParamArray ModuleGuids() As Guid) As List(Of Dalvitix.Core.Module)
            Dim ModuleList As New List(Of Dalvitix.Core.Module)
            For Each ModuleGuid As Guid In ModuleGuids
                ModuleList.Add(Container.GetModuleList.Load(ModuleGuid))
            Next

            Return Me.BuildModules(ModuleList)
        End Function

        ''' <summary>
        ''' Picks a builder by the module's IdName. Any other name falls back to the module Type:
        ''' HtmlArea and List modules are rendered generically, and modules of other types are left
        ''' out, so the result can be shorter than the input. Builders set Content on the module
        ''' object itself and return it.
        ''' </summary>
        Public Overridable Function BuildModules(ByVal ModuleList As List(Of Dalvitix.Core.Module)) As List(Of Dalvitix.Core.Module)
            Dim Modules As New List(Of Dalvitix.Core.Module)
            If ModuleList.Count = 0 Then Return Modules

            For Each Mdl As Dalvitix.Core.Module In ModuleList
                Select Case Mdl.IdName
                    Case "navbar"
                        Modules.Add(Me.BuildModules_Navbar(Mdl))
                    Case "search"
                        Modules.Add(Me.BuildModules_Search(Mdl))
                    Case "previous"
                        Modules.Add(Me.BuildModules_Previous(Mdl))
                    Case "comments"
                        Modules.Add(Me.BuildModules_Comments(Mdl))
                    Case "catalogs"
                        Modules.Add(Me.BuildModules_Catalogs(Mdl))
                    Case "archives"
                        Modules.Add(Me.BuildModules_Archives(Mdl))
                    Case "calendar"
                        Modules.Add(Me.BuildModules_Calendar(Mdl))
                    Case "hottags"
                        Modules.Add(Me.BuildModules_Hottags(Mdl))
                    Case "statistics"
                        Modules.Add(Me.BuildModules_Statistics(Mdl))
                    Case Else
                        If Mdl.Type = ModuleType.HtmlArea Then
                            Modules.Add(Me.BuildModules_HtmlArea(Mdl))
                        End If

                        If Mdl.Type = ModuleType.List Then
                            Modules.Add(Me.BuildModules_List(Mdl))
                        End If
                End Select
            Next

            Return Modules
        End Function

        ''' <summary>
        ''' Loads the module's links via GetLinks(True) and renders them through the theme's
        ''' mod_list template.
        ''' </summary>
        Public Overridable Function BuildModules_List(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim mod_list As StringTemplate = ThemeSTG.GetInstanceOf("mod_list")
            m.GetLinks(True)
            mod_list.SetAttribute("module", m)
            mod_list.SetAttribute("blog", Blog)
            m.Content = mod_list.ToString
            Return m
        End Function

        ''' <summary>
        ''' Renders the module through mod_htmlarea without loading anything; the template reads the
        ''' module's own fields.
        ''' </summary>
        Public Overridable Function BuildModules_HtmlArea(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim htmlarea As StringTemplate = ThemeSTG.GetInstanceOf("mod_htmlarea")
            htmlarea.SetAttribute("module", m)
            htmlarea.SetAttribute("blog", Blog)
            m.Content = htmlarea.ToString
            Return m
        End Function

        ''' <summary>
        ''' Sort comparer for tags: higher PostCount first, and on equal counts the higher ID first.
        ''' For example tags (count 9, ID 1), (5, 7) and (5, 3) sort in that order. If either tag is
        ''' Nothing, no Return is reached and the function yields the Integer default 0, so the pair
        ''' counts as equal.
        ''' </summary>
        Friend Function CompareTagbyPostCount(ByVal x As Dalvitix.Core.Tag, ByVal y As Dalvitix.Core.Tag) As Integer
            If Not IsNothing(x) And Not IsNothing(y) Then
                If x.PostCount > y.PostCount Then
                    Return -1
                ElseIf x.PostCount = y.PostCount Then
                    If x.ID > y.ID Then
                        Return -1
                    ElseIf x.ID < y.ID Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    Return 1
                End If
            End If
        End Function

        ''' <summary>
        ''' Lists the tags with the most posts as space-separated HrefName text in the module Intro
        ''' and renders it through mod_htmlarea. Order uses the stored PostCount, so it reflects the
        ''' counts last saved by CountTags and SaveTag.
        ''' </summary>
        Public Overridable Function BuildModules_Hottags(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim htmlarea As StringTemplate = ThemeSTG.GetInstanceOf("mod_htmlarea")

            '文章数量最多的标签排序
            Dim tl As New List(Of Tag)
            Dim list As TagList = Container.GetTagList()
            If list.List() Then
                For Each t As Tag In list.Items
                    tl.Add(t)
                Next
                tl.Sort(AddressOf Me.CompareTagbyPostCount)

            End If

            m.Intro = String.Empty

            Dim count As Integer = 0
            Dim maxcount As Integer = CType(Container.Config("SITE_HOTTAGS_COUNT").Value, Integer)
            For Each t As Tag In tl
                count += 1
                ' count is raised before the test, so exactly SITE_HOTTAGS_COUNT tags are written.
                ' With a limit of 3 the fourth tag exits the loop, and a limit of 0 leaves Intro
                ' empty.
                If count > maxcount Then Exit For
                m.Intro &= t.HrefName & " "
            Next

            htmlarea.SetAttribute("module", m)
            htmlarea.SetAttribute("blog", Blog)
            m.Content = htmlarea.ToString
            Return m
        End Function

        ''' <summary>
        ''' A theme may provide its own mod_navbar template; otherwise mod_list is used. The links
        ''' are also passed as a separate "links" attribute for templates that read them directly.
        ''' </summary>
        Public Overridable Function BuildModules_Navbar(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim mod_list As StringTemplate
            If ThemeSTG.IsDefined("mod_navbar") Then
                mod_list = ThemeSTG.GetInstanceOf("mod_navbar")
            Else
                mod_list = ThemeSTG.GetInstanceOf("mod_list")
            End If

            m.GetLinks(True)
            mod_list.SetAttribute("module", m)
            mod_list.SetAttribute("links", m.Links)
            mod_list.SetAttribute("blog", Blog)
            m.Content = mod_list.ToString
            Return m
        End Function

        Public Overridable Function BuildModules_Search(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim mod_search As StringTemplate = ThemeSTG.GetInstanceOf("mod_search")
            mod_search.SetAttribute("module", m)
            mod_search.SetAttribute("blog", Blog)
            m.Content = mod_search.ToString
            Return m
        End Function

        ''' <summary>
        ''' Rebuilds the module's links from the first page of public articles, SITE_MSG_COUNT per
        ''' page, one link per article with its URL and name, and renders them through mod_list.
        ''' </summary>
        Public Overridable Function BuildModules_Previous(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim mod_list As StringTemplate = ThemeSTG.GetInstanceOf("mod_list")

            Dim articles As Dalvitix.Core.ArticleList = Container.GetArticleList
            m.Links.Clear()
            If articles.List(New String() {"Page", "PageSize", "Status"}, New Object() {1, Container.Config("SITE_MSG_COUNT").Value, PostStatus.[Public]}) Then
                For Each a As Dalvitix.Core.Article In articles.Items
                    a.CheckPassword(String.Empty)
                    Dim l As Dalvitix.Core.Link = Container.NewLink
                    l.Href = a.Url
                    l.Name = a.Name

                    m.Links.Add(l)
                Next
            End If
            mod_list.SetAttribute("module", m)
            mod_list.SetAttribute("blog", Blog)
            m.Content = mod_list.ToString
            Return m
        End Function


        ''' <summary>
        ''' Renders the latest non-spam comments on public posts, first page of SITE_MSG_COUNT
        ''' items, through mod_comments. When comments are closed no listing is run and the template
        ''' gets whatever the unlisted comment list holds.
        ''' </summary>
        Public Overridable Function BuildModules_Comments(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim mod_comments As StringTemplate = ThemeSTG.GetInstanceOf("mod_comments")

            Dim comments As Dalvitix.Core.CommentList = Container.GetCommentList
            m.Links.Clear()
            If Not Container.Config("SITE_COMMENT_CLOSE").Value Then
                If comments.List(New String() {"Page", "PageSize", "IsSpam", "PostStatus"}, New Object() {1, Container.Config("SITE_MSG_COUNT").Value, False, PostStatus.[Public]}) Then
                    For Each c As Dalvitix.Core.Comment In comments.Items
                        Dim l As Dalvitix.Core.Link = Container.NewLink
                        l.Href = c.Url
                        ' Only CR+LF pairs are removed, so a lone line feed stays in the excerpt.
                        Dim content As String = c.Content.Replace(vbCrLf, "")
                        Dim excerpt As String = ""
                        Dim count As Integer = 0
                        If Not String.IsNullOrEmpty(content) Then
                            For Each _Char As Char In content
                                ' Builds a width-weighted excerpt: characters above code 255, such
                                ' as Chinese, count 2 and the rest count 1, and the test runs
                                ' before each character is added. Forty-one ASCII characters fit
                                ' (stop at 41), twenty-one Chinese characters fit (stop at 42),
                                ' and 30 ASCII plus 6 Chinese characters fit (30 + 12 = 42).
                                If count > 40 Then
                                    Exit For
                                End If
                                If AscW(_Char) > 255 Then
                                    count += 2
                                Else
                                    count += 1
                                End If

                                excerpt &= _Char
                            Next
                        End If

                        ' The comment's Content is overwritten with the excerpt, so the comments
                        ' handed to the template carry the shortened text. The link name gets an
                        ' HTML-encoded copy.
                        c.Content = excerpt
                        l.Name = HtmlEncode(excerpt)

                        m.Links.Add(l)
                    Next
                End If
            End If
            ' The template receives the comment items, not m.Links, so the links built above are
            ' not what mod_comments renders from.
            mod_comments.SetAttribute("comments", comments.Items)
            mod_comments.SetAttribute("blog", Blog)
            m.Content = mod_comments.ToString
            Return m
        End Function

        ''' <summary>
        ''' Lists every catalog with its stored PostCount in a span note, for example
        ''' "&lt;span&gt;(3)&lt;/span&gt;", through mod_list.
        ''' </summary>
        Public Overridable Function BuildModules_Catalogs(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim mod_list As StringTemplate = ThemeSTG.GetInstanceOf("mod_list")
            m.Links.Clear()
            Dim catalogs As Dalvitix.Core.CatalogList = Container.GetCatalogList
            If catalogs.List() Then
                For Each c As Dalvitix.Core.Catalog In catalogs.Items
                    Dim l As Dalvitix.Core.Link = Container.NewLink
                    l.Href = c.Url

                    l.Name = c.Name
                    l.Note = "<span>(" & c.PostCount.ToString & ")</span>"
                    m.Links.Add(l)
                Next
            End If

            mod_list.SetAttribute("module", m)
            mod_list.SetAttribute("blog", Blog)
            m.Content = mod_list.ToString
            Return m
        End Function


        ''' <summary>
        ''' Groups all articles by year and month and makes one link per month through the
        ''' blog_yearmonth action pattern. A theme's own mod_archives template is preferred over
        ''' mod_list.
        ''' </summary>
        Public Overridable Function BuildModules_Archives(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim mod_list As StringTemplate

            If ThemeSTG.IsDefined("mod_archives") Then
                mod_list = ThemeSTG.GetInstanceOf("mod_archives")
            Else
                mod_list = ThemeSTG.GetInstanceOf("mod_list")
            End If

            Dim articles As Dalvitix.Core.ArticleList = Container.GetArticleList
            Dim archives As New Dictionary(Of DateTime, DateTime)
            If articles.List() Then
                For Each a As Dalvitix.Core.Article In articles.Items
                    ' Formatting as "yyyy-MM" and parsing back gives midnight on the first day of
                    ' that month, so all articles of one month share one key and the dictionary
                    ' keeps a single entry per month.
                    Dim d As DateTime = DateTime.Parse(a.CreateTime.ToString("yyyy-MM"))
                    If Not archives.ContainsKey(d) Then
                        archives.Add(d, d)
                    End If
                Next
            End If

            m.Links.Clear()
            For Each archive As DateTime In archives.Values
                Dim l As Dalvitix.Core.Link = Container.NewLink
                ' The split map is cloned for each month so that the placeholder values set for
                ' one link do not carry over into the shared configuration or the next link.
                Dim map As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
                map("{%SiteName%}").Value = Container.Site.Name
                map("{%Year%}").Value = archive.ToString("yyyy")
                map("{%Month%}").Value = archive.ToString("MM")
                map("{%HostDirectory%}").Value = Container.Site.Host

                Dim yearmonthurl As String = Functions.Current.GetUrlbyRegex(Container.ActionConfig("blog_yearmonth").Value, map)
                l.Href = yearmonthurl
                ' "yyyy MMMM" uses the current culture's full month name, so the link text follows
                ' the server culture.
                l.Name = archive.ToString("yyyy MMMM")

                m.Links.Add(l)
            Next

            mod_list.SetAttribute("module", m)
            mod_list.SetAttribute("blog", Blog)
            m.Content = mod_list.ToString
            Return m
        End Function

        ''' <summary>
        ''' Renders a calendar for the current server month, built by MakeCalendar, into the module
        ''' Intro through mod_htmlarea.
        ''' </summary>
        Public Overridable Function BuildModules_Calendar(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim htmlarea As StringTemplate = ThemeSTG.GetInstanceOf("mod_htmlarea")
            m.Intro = MakeCalendar(DateTime.Now.Year, DateTime.Now.Month)
            htmlarea.SetAttribute("module", m)
            htmlarea.SetAttribute("blog", Blog)
            m.Content = htmlarea.ToString
            Return m
        End Function

        ''' <summary>
        ''' Counts users, tags, catalogs, posts by type, comments and spam, and uploads and images.
        ''' It writes these counts back to the current site record, then renders a short summary in
        ''' Intro through mod_htmlarea. Each call runs a full listing of every one of those lists
        ''' and a site update.
        ''' </summary>
        Public Overridable Function BuildModules_Statistics(ByVal m As Dalvitix.Core.Module) As Dalvitix.Core.Module
            Dim htmlarea As StringTemplate = ThemeSTG.GetInstanceOf("mod_htmlarea")
            Dim posts As Dalvitix.Core.PostList = Container.GetPostList
            Dim usercount As Integer = 0

            Dim userlist As Dalvitix.Core.UserList = Container.GetUserList
            If userlist.List Then
                usercount = userlist.Items.Count
            End If

            Dim articles As Integer = 0
            Dim galleries As Integer = 0
            Dim staticpages As Integer = 0
            Dim allposts As Integer = 0
            Dim catalogcount As Integer = 0
            Dim tagcount As Integer = 0
            Dim catalogtags As Integer = 0

            Dim Tags As Dalvitix.Core.TagList = Container.GetTagList
            If Tags.List Then
                tagcount = Tags.Items.Count
            End If

            Dim catalogs As Dalvitix.Core.CatalogList = Container.GetCatalogList
            If catalogs.List Then
                catalogcount = catalogs.Items.Count
            End If
            ' The site's CategoryCount combines tags and catalogs, so 3 tags and 2 catalogs store
            ' 5. The separate figures are kept in the SITE_STATISTICS_TAG_COUNT and
            ' SITE_STATISTICS_CATALOG_COUNT settings.
            catalogtags = tagcount + catalogcount

            If posts.List Then
                For Each p As Dalvitix.Core.Post In posts.Items
                    If p.Type = PostType.Article Then
                        articles += 1
                    End If
                    If p.Type = PostType.Gallery Then
                        galleries += 1
                    End If
                    If p.Type = PostType.Page Then
                        staticpages += 1
                    End If
                Next
                allposts = posts.Items.Count
            End If

            Dim allComments As Integer = 0
            Dim nonSpamComments As Integer = 0
            Dim spams As Integer = 0
            Dim comments As Dalvitix.Core.CommentList = Container.GetCommentList

            If comments.List Then
                For Each c As Dalvitix.Core.Comment In comments.Items
                    ' allComments includes spam, so the comment total shown below counts spam as
                    ' well.
                    allComments += 1
                    If Not c.IsSpam Then
                        nonSpamComments += 1
                    Else
                        spams += 1
                    End If
                Next
            End If

            Dim images As Integer = 0
            Dim uploads As Integer = 0
            Dim files As Dalvitix.Core.UploadList = Container.GetUploadList
            If files.List Then
                For Each f As Dalvitix.Core.Upload In files.Items
                    uploads += 1
                    ' uploads counts every upload including thumbnails, while images counts only
                    ' image uploads that are not thumbnails, so an image with its thumbnail adds 2
                    ' to uploads and 1 to images.
                    If f.Type = UploadType.Image AndAlso Not f.IsThumb Then
                        images += 1
                    End If
                Next
            End If

            Dim th As Dalvitix.Core.Theme = New Dalvitix.Core.Theme(Container)
            Dim thstring As String = String.Empty
            ' When the current theme's folder under ~\themes loads as a theme, the summary shows
            ' its name linked to its URL, both XML-encoded. Otherwise the raw SITE_THEME value is
            ' shown.
            If th.Load(My.Computer.FileSystem.GetDirectoryInfo(Container.MapPath("~\themes\" & Container.Config("SITE_THEME").Value))) Then
                thstring = "<a href=""" & Functions.Current.XmlEncode(th.Url) & """ target=""_blank"">" & Functions.Current.XmlEncode(th.Name) & "</a>"
            Else
                thstring = Container.Config("SITE_THEME").Value
            End If

            ' The site is reloaded by GUID so that the counts are written onto the stored record
            ' before Update, rather than onto Container.Site.
            Dim s As Dalvitix.Core.Site = Container.GetSiteList.Load(Container.Site.GUID)
            s.UserCount = usercount
            s.CommentCount = allComments
            s.CategoryCount = catalogtags
            s.AttachmentCount = uploads
            s.PostCount = allposts
            s.SetConfig("SITE_STATISTICS_ARTICLE_COUNT", articles.ToString)
            s.SetConfig("SITE_STATISTICS_PAGE_COUNT", staticpages.ToString)
            s.SetConfig("SITE_STATISTICS_GALLERY_COUNT", galleries.ToString)
            s.SetConfig("SITE_STATISTICS_COMMENT_COUNT", nonSpamComments.ToString)
            s.SetConfig("SITE_STATISTICS_SPAM_COUNT", spams.ToString)
            s.SetConfig("SITE_STATISTICS_IMAGE_COUNT", images.ToString)
            s.SetConfig("SITE_STATISTICS_TAG_COUNT", tagcount.ToString)
            s.SetConfig("SITE_STATISTICS_CATALOG_COUNT", catalogcount.ToString)
            Container.GetSiteList.Update(s.GUID, s)

            m.Intro = String.Empty
            m.Intro &= "文章:" & articles.ToString & "篇<br/>"
            m.Intro &= "评论:" & allComments.ToString & "条 (" & spams.ToString & "条Spam)<br/>"
            m.Intro &= "相册:" & galleries.ToString & "个 (" & images.ToString & "张图片)<br/>"
            m.Intro &= "主题:" & thstring & "<br/>"

            htmlarea.SetAttribute("module", m)
            htmlarea.SetAttribute("blog", Blog)
            m.Content = htmlarea.ToString
            Return m
        End Function

#End Region

    End Class
End Namespace
