Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Modules, links and widgets, and themes, in the admin.</summary>
<Collection("Site")>
Public Class SidebarThemeTests
    Inherits SiteVisit

    ''' <summary>
    ''' The Site comes from the "Site" collection fixture, so every test class in that collection
    ''' shares one installed site, and the modules, links and themes changed here stay changed for
    ''' the tests that run after.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    ''' <summary>The id of the module the admin module list shows with the IdName.</summary>
    Private Function ModuleId(ByVal idName As String) As String
        ' The idName goes into the pattern unescaped and must be the text of the cell right after
        ' the edit link. When no row matches, Groups(1).Value is the empty string, which the
        ' delete check below relies on.
        Return Regex.Match(Admin.Get("admin/module_list.aspx").Body, "module_edit.aspx\?id=(\d+)"">[^<]*</a></td><td>" & idName & "<").Groups(1).Value
    End Function

    <Fact>
    Public Sub ModulesAreSavedShownAndDeletedExceptSystemOnes()
        ' The aboutme module comes with the installed site, so its row is found without creating
        ' it first.
        Dim aboutme = ModuleId("aboutme")
        Admin.Get("admin/module_edit.aspx?id=" & aboutme)
        ' With widgets=1 the module is shown as a sidebar widget; the intro is rendered unescaped
        ' inside it, so the bold tag appears as markup.
        Admin.Post("admin/module_save.aspx", "id=" & aboutme & "&name=About the House&idname=aboutme&order=0&widgets=1&widget=1&intro=<b>Tea since 1999</b>")
        Assert.Contains("<div class=""widget"" id=""mod-aboutme""><h3>About the House</h3><div><b>Tea since 1999</b></div></div>", Visitor.Get("").Body)
        ' The same save with widgets=0 takes the module out of the sidebar while keeping the
        ' module itself.
        Admin.Post("admin/module_save.aspx", "id=" & aboutme & "&name=About the House&idname=aboutme&order=0&widgets=0&widget=1&intro=<b>Tea since 1999</b>")
        Assert.DoesNotContain("mod-aboutme", Visitor.Get("").Body)

        Admin.Get("admin/module_edit.aspx")
        ' An id of 0 asks the save to create a new module rather than update one.
        Admin.Post("admin/module_save.aspx", "id=0&name=Opening Hours&idname=hours&order=9&type=HtmlArea&widgets=1&widget=1&intro=Daily 9-18")
        Assert.Equal("模块已保存", Tip("admin/module_list.aspx"))
        Assert.Contains("<div class=""widget"" id=""mod-hours""><h3>Opening Hours</h3><div>Daily 9-18</div></div>", Visitor.Get("").Body)
        ' The flag ishidden=1 removes the widget from the page even though widgets=1 is still
        ' sent.
        Admin.Post("admin/module_save.aspx", "id=" & ModuleId("hours") & "&name=Opening Hours&idname=hours&order=9&type=HtmlArea&widgets=1&widget=1&intro=Daily 9-18&ishidden=1")
        Assert.DoesNotContain("mod-hours", Visitor.Get("").Body)

        Admin.Get("admin/module_del.aspx?id=" & ModuleId("hours"))
        Assert.Equal("模块已删除", Tip("admin/module_list.aspx"))
        ' After the delete, no row carries hours, so the lookup falls back to the empty string.
        Assert.Equal("", ModuleId("hours"))
        ' The navbar module is refused deletion and must still be listed afterwards.
        Admin.Get("admin/module_del.aspx?id=" & ModuleId("navbar"))
        Assert.Equal("不能删除系统模块", Tip("admin/module_list.aspx"))
        Assert.NotEqual("", ModuleId("navbar"))
    End Sub

    <Fact>
    Public Sub LinksAreSavedIntoTheirModuleAndDeleted()
        Admin.Get("admin/module_edit.aspx")
        Admin.Post("admin/module_save.aspx", "id=0&name=Tea Shops&idname=shops&order=8&type=List&widgets=1&widget=1")
        ' Links point at their module by the guid in the link editor's module dropdown, not by the
        ' numeric id the module list shows.
        Dim shops = Regex.Match(Admin.Get("admin/link_edit.aspx").Body, "<option value='([^']+)' >Tea Shops</option>").Groups(1).Value
        Admin.Post("admin/link_save.aspx", "linkid=0&linkname=Leaf Store&linkhref=http://store.example/&linkintro=&linkimage=&linkorder=1&linktarget=_blank&linkishidden=1&linkmoduleguid=" & shops)
        Dim shopsId = ModuleId("shops")
        Dim edit = Admin.Get("admin/module_edit.aspx?id=" & shopsId).Body
        ' The link's own numeric id is read from the module editor, which lists the links saved
        ' into that module.
        Dim link = Regex.Match(edit, "link_edit.aspx\?id=(\d+)"">Leaf Store<").Groups(1).Value
        Assert.Contains("<div class=""widget"" id=""mod-shops""><h3>Tea Shops</h3><ul><li><a href=""http://store.example/"" target=""_blank"">Leaf Store</a></li></ul></div>", Visitor.Get("").Body)

        Assert.Contains("name=""linkname"" value=""Leaf Store""", Admin.Get("admin/link_edit.aspx?id=" & link).Body)
        Admin.Post("admin/link_save.aspx", "linkid=" & link & "&linkname=Bud Store&linkhref=http://store.example/&linkintro=&linkimage=&linkorder=1&linktarget=&linkmoduleguid=" & shops)
        Assert.DoesNotContain("Store</a>", Visitor.Get("").Body)

        ' The module editor is opened first, and the same page is loaded again after the delete,
        ' where the deletion tip is read.
        Admin.Get("admin/module_edit.aspx?id=" & shopsId)
        Admin.Get("admin/link_del.aspx?id=" & link)
        Dim after = Admin.Get("admin/module_edit.aspx?id=" & shopsId).Body
        Assert.Contains("<div class=""succeedtip"">链接已删除</div>", after)
        Assert.DoesNotContain("Bud Store", after)
    End Sub

    <Fact>
    Public Sub ThemeWidgetShowsTheCurrentThemesSidebars()
        Dim widgets = Admin.Get("admin/theme_widget.aspx?id=default")
        Assert.Equal(200, widgets.Status)
        Assert.Contains("<li><span>配置当前主题侧栏</span></li>", widgets.Body)
        ' The dot does not cross line breaks, so the catalogs module's edit link has to sit on the
        ' same line as the Sidebar 1 heading.
        Assert.Matches("<h3>Sidebar 1</h3><ul>.*module_edit.aspx\?id=" & ModuleId("catalogs") & """>", widgets.Body)
    End Sub

    <Fact>
    Public Sub ThemeInfoAndFilesAreSaved()
        Dim edit = Admin.Get("admin/theme_edit.aspx?id=default").Body
        Admin.Post("admin/theme_save.aspx", "id=default&name=Plain & Leaf&publish=http://themes.example/leaf&intro=A plain theme&author=Keeper&authoremail=keeper@example.org&authorurl=&source=&sourceurl=&version=1.1&createtime=2026-12-01")
        ' The theme name is HTML-escaped in the admin theme list, in theme.xml and on the public
        ' page alike.
        Assert.Contains("<a href=""http://themes.example/leaf"">Plain &amp; Leaf</a> (default) by Keeper", Admin.Get("admin/theme_list.aspx").Body)
        Assert.Contains("<name>Plain &amp; Leaf</name>", File.ReadAllText(Path.Combine(Site.Root, "themes/default/theme.xml")))
        Assert.Contains("主题:<a href=""http://themes.example/leaf"" target=""_blank"">Plain &amp; Leaf</a>", Visitor.Get("").Body)

        ' The crc is taken from the theme editor's link to style.css; %5c is the backslash of the
        ' file path, URL-encoded.
        Dim crc = Regex.Match(edit, "theme_editfile.aspx\?id=default&amp;file=%5cstyle%5cstyle.css&amp;crc=(\w+)'").Groups(1).Value
        Dim css = Visitor.Get("themes/default/style/style.css").Body
        Assert.Contains(">\style\style.css<br />", Admin.Get("admin/theme_editfile.aspx?id=default&file=%5cstyle%5cstyle.css&crc=" & crc).Body)
        ' The new content is the file as currently served plus one extra rule, so the check only
        ' needs to look at how the file ends.
        Admin.Post("admin/theme_savefile.aspx", "id=default&name=\style\style.css&crc=" & crc & "&content=" & css & "h1 { color: teal; }")
        Assert.EndsWith("h1 { color: teal; }", Visitor.Get("themes/default/style/style.css").Body)
        ' The crc belongs to style.css, so the same crc sent with another file name is refused,
        ' and index.html keeps its content.
        Assert.Contains("文件路径错误", Admin.Post("admin/theme_savefile.aspx", "id=default&name=\template\index.html&crc=" & crc & "&content=broken").Body)
        Assert.DoesNotContain("broken", File.ReadAllText(Path.Combine(Site.Root, "themes/default/template/index.html")))
    End Sub

    <Fact>
    Public Sub ThemesAreExportedUploadedSwitchedAndDeleted()
        ' An exported package is gzip-compressed UTF-8 text that holds the theme's id element.
        Dim export = Admin.Get("admin/theme_export.aspx?id=default").Bytes
        Dim package As String
        Using unzip As New StreamReader(New GZipStream(New MemoryStream(export), CompressionMode.Decompress), Encoding.UTF8)
            package = unzip.ReadToEnd()
        End Using
        Assert.Contains("<id>default</id>", package)
        ' The exported package with its id element replaced, compressed as a package is.
        Dim withId = Function(id As String) As Byte()
                         Dim packed As New MemoryStream
                         ' Disposing the GZipStream writes the end of the gzip data;
                         ' MemoryStream.ToArray still works after the stream is closed.
                         Using zip As New GZipStream(packed, CompressionMode.Compress)
                             Dim bytes = Encoding.UTF8.GetBytes(package.Replace("<id>default</id>", id))
                             zip.Write(bytes, 0, bytes.Length)
                         End Using
                         Return packed.ToArray()
                     End Function

        Admin.Get("admin/theme_list.aspx")
        Admin.Upload("admin/theme_upload.aspx", "dti", "copper.dti", withId("<id>copper</id>"))
        Assert.Equal("主题上传成功", Tip("admin/theme_list.aspx"))
        Assert.True(File.Exists(Path.Combine(Site.Root, "themes/copper/template/index.html")))
        ' A distinct navbar template marks copper's pages, so the switch can be seen on the public
        ' site.
        File.WriteAllText(Path.Combine(Site.Root, "themes/copper/template/mod_navbar.html"), "<div id=""copper-nav"">$list$</div>")
        ' The sidebars shown are those of the theme asked for, not the current theme's one.
        File.Copy(Path.Combine(Site.Root, "themes/copper/template/widget.html"), Path.Combine(Site.Root, "themes/copper/template/widget2.html"))
        ' Adding widget2.html gives copper a second sidebar that the current theme lacks.
        Assert.Contains("<h3>Sidebar 2</h3>", Admin.Get("admin/theme_widget.aspx?id=copper").Body)
        ' Uploading the untouched export collides with the existing default theme; the upload asks
        ' for confirmation, and confirming redirects to the list.
        Assert.Contains("主题已存在,是否要覆盖?", Admin.Upload("admin/theme_upload.aspx", "dti", "default.dti", export).Body)
        Assert.Equal("/admin/theme_list.aspx", Admin.Get("admin/theme_upload.aspx?confirm=ok").Location)

        ' A package without an id names no folder of its own: nothing is written, and the upload fails.
        Admin.Upload("admin/theme_upload.aspx", "dti", "noid.dti", withId(""))
        Admin.Get("admin/theme_upload.aspx?confirm=ok")
        Assert.Equal("主题上传失败", Tip("admin/theme_list.aspx"))
        ' Without an id, the theme's template folder would land directly under themes, so the
        ' check makes sure no such folder exists.
        Assert.False(Directory.Exists(Path.Combine(Site.Root, "themes/template")))

        Admin.Get("admin/theme_switch.aspx?id=copper")
        ' The Finally switches back to default even if an assertion fails, so later tests on the
        ' shared site do not run under copper.
        Try
            Assert.Equal("主题已切换,已设置为copper主题", Tip("admin/theme_list.aspx"))
            Assert.Contains(Site.Url & "themes/copper/style/style.css", Visitor.Get("").Body)
            Assert.Contains("<div id=""copper-nav"">", Visitor.Get("").Body)
            Assert.Contains("正在使用的主题不能删除", Admin.Get("admin/theme_del.aspx?id=copper").Body)
            Admin.Get("admin/theme_switch.aspx?id=nosuchtheme")
            Assert.Equal("主题不存在", Tip("admin/theme_list.aspx"))
        Finally
            Admin.Get("admin/theme_switch.aspx?id=default")
        End Try
        Assert.DoesNotContain("copper-nav", Visitor.Get("").Body)
        Admin.Get("admin/theme_list.aspx")
        ' The theme in use cannot be deleted, so copper is deleted only after default is current
        ' again.
        Admin.Get("admin/theme_del.aspx?id=copper")
        Assert.Equal("主题已删除", Tip("admin/theme_list.aspx"))
        Assert.False(Directory.Exists(Path.Combine(Site.Root, "themes/copper")))
    End Sub
End Class
