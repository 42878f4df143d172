''' <summary>
''' The theme's templates, defined by BasePage.LoadTemplateFile and rendered the way Content.vb renders
''' the index, through the StringTemplate replacement.
''' </summary>
Public Class TemplateTests
    ''' <summary>
    ''' An empty BasePage subclass, used only to call LoadTemplateFile and read ThemeSTG.
    ''' </summary>
    Private Class TestPage : Inherits BasePage
    End Class

    <Fact>
    Public Sub IndexRendersBlogPostsIncludesAndModules()
        Dim C As New TestContainer
        For Each name As String In {"search_list", "gallery_list", "gallery_single", "mod_commentspagebar", "mod_navbar", "mod_search", "mod_archives", "mod_htmlarea", "mod_list", "mod_comments"}
            ' Every template this test does not exercise is registered as an empty string.
            C.TestTheme.TemplateFiles.Add(name, "")
        Next
        C.TestTheme.TemplateFiles.Add("mod_pagebar", "[$pagebar.PageNow$/$pagebar.PageAll$]")
        C.TestTheme.TemplateFiles.Add("post_single", "<h2>$it.Name$</h2>")
        ' The index prints the title and then an undefined attribute, which renders as nothing. It
        ' then renders each post through post_single and joins the names with ", ", concatenates
        ' the widget values, and shows the page bar only when post is set.
        C.TestTheme.TemplateFiles.Add("index", "$blog.title$$blog.missing$|$post:post_single()$|$post:{p|$p.Name$}; separator="", ""$|$widget:{m|$m$}$|$if(post)$$mod_pagebar()$$else$none$endif$")
        Dim page As New TestPage With {.Container = C}
        page.LoadTemplateFile()

        Dim template = page.ThemeSTG.GetInstanceOf("index")
        template.SetAttribute("blog", New Dictionary(Of String, String) From {{"title", "My Blog"}})
        For Each name As String In {"One", "Two"}
            Dim a As New TestArticle(C)
            a.Name = name
            ' Setting "post" twice makes it a multi-valued attribute holding both articles, in
            ' order.
            template.SetAttribute("post", a)
        Next
        template.SetAttribute("pagebar", New BasePageBar With {.PageNow = 1, .PageAll = 2})
        template.SetAttribute("widget", New Dictionary(Of String, String) From {{"a", "A"}, {"b", "B"}})
        Assert.Equal("My Blog|<h2>One</h2><h2>Two</h2>|One, Two|AB|[1/2]", template.ToString)
        ' A fresh instance has no attributes, so each part renders empty and the $if$ falls to
        ' "none".
        Assert.Equal("||||none", page.ThemeSTG.GetInstanceOf("index").ToString)
    End Sub
End Class
