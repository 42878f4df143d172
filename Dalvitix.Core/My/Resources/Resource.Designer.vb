Namespace My.Resources

    '''<summary>
    '''  一个强类型的资源类，用于查找本地化的字符串等。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Resource

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  返回此类使用的缓存 ResourceManager 实例。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Dalvitix.Core.Resource", GetType(Resource).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  使用此强类型资源类，为所有资源查找
        '''  重写当前线程的 CurrentUICulture 属性。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property action_config() As String
            Get
                Return ResourceManager.GetString("action_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property action2_config() As String
            Get
                Return ResourceManager.GetString("action2_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property actionsplit_config() As String
            Get
                Return ResourceManager.GetString("actionsplit_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_article_addtags() As String
            Get
                Return ResourceManager.GetString("admin_article_addtags", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_article_edit() As String
            Get
                Return ResourceManager.GetString("admin_article_edit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_article_list() As String
            Get
                Return ResourceManager.GetString("admin_article_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_article_list_single() As String
            Get
                Return ResourceManager.GetString("admin_article_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_bottom() As String
            Get
                Return ResourceManager.GetString("admin_bottom", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_catalog_list() As String
            Get
                Return ResourceManager.GetString("admin_catalog_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_catalog_list_single() As String
            Get
                Return ResourceManager.GetString("admin_catalog_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_comment_list() As String
            Get
                Return ResourceManager.GetString("admin_comment_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_comment_list_single() As String
            Get
                Return ResourceManager.GetString("admin_comment_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_comment_qa() As String
            Get
                Return ResourceManager.GetString("admin_comment_qa", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_comment_spam() As String
            Get
                Return ResourceManager.GetString("admin_comment_spam", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_comment_spam_single() As String
            Get
                Return ResourceManager.GetString("admin_comment_spam_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_comment_view() As String
            Get
                Return ResourceManager.GetString("admin_comment_view", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_dashboard() As String
            Get
                Return ResourceManager.GetString("admin_dashboard", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_dashboard_last_article() As String
            Get
                Return ResourceManager.GetString("admin_dashboard_last_article", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_dashboard_last_comment() As String
            Get
                Return ResourceManager.GetString("admin_dashboard_last_comment", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_dashboard_update_info() As String
            Get
                Return ResourceManager.GetString("admin_dashboard_update_info", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_error() As String
            Get
                Return ResourceManager.GetString("admin_error", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_footer() As String
            Get
                Return ResourceManager.GetString("admin_footer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_gallery_edit() As String
            Get
                Return ResourceManager.GetString("admin_gallery_edit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_gallery_edit_single() As String
            Get
                Return ResourceManager.GetString("admin_gallery_edit_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_gallery_list() As String
            Get
                Return ResourceManager.GetString("admin_gallery_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_gallery_list_single() As String
            Get
                Return ResourceManager.GetString("admin_gallery_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_gallery_sort() As String
            Get
                Return ResourceManager.GetString("admin_gallery_sort", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_gallery_sort_single() As String
            Get
                Return ResourceManager.GetString("admin_gallery_sort_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_header() As String
            Get
                Return ResourceManager.GetString("admin_header", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_header_tinymce() As String
            Get
                Return ResourceManager.GetString("admin_header_tinymce", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_link_edit() As String
            Get
                Return ResourceManager.GetString("admin_link_edit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_login() As String
            Get
                Return ResourceManager.GetString("admin_login", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_main() As String
            Get
                Return ResourceManager.GetString("admin_main", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_module_edit() As String
            Get
                Return ResourceManager.GetString("admin_module_edit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_module_edit_htmlarea() As String
            Get
                Return ResourceManager.GetString("admin_module_edit_htmlarea", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_module_edit_list() As String
            Get
                Return ResourceManager.GetString("admin_module_edit_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_module_list() As String
            Get
                Return ResourceManager.GetString("admin_module_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_module_list_single() As String
            Get
                Return ResourceManager.GetString("admin_module_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_page_edit() As String
            Get
                Return ResourceManager.GetString("admin_page_edit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_page_list() As String
            Get
                Return ResourceManager.GetString("admin_page_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_page_list_single() As String
            Get
                Return ResourceManager.GetString("admin_page_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_pagebar() As String
            Get
                Return ResourceManager.GetString("admin_pagebar", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_searchform() As String
            Get
                Return ResourceManager.GetString("admin_searchform", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_site_email() As String
            Get
                Return ResourceManager.GetString("admin_site_email", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_site_setting() As String
            Get
                Return ResourceManager.GetString("admin_site_setting", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_site_spam() As String
            Get
                Return ResourceManager.GetString("admin_site_spam", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_tag_list() As String
            Get
                Return ResourceManager.GetString("admin_tag_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_tag_list_single() As String
            Get
                Return ResourceManager.GetString("admin_tag_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_theme_edit() As String
            Get
                Return ResourceManager.GetString("admin_theme_edit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_theme_editfile() As String
            Get
                Return ResourceManager.GetString("admin_theme_editfile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_theme_list() As String
            Get
                Return ResourceManager.GetString("admin_theme_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_theme_list_now() As String
            Get
                Return ResourceManager.GetString("admin_theme_list_now", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_theme_list_single() As String
            Get
                Return ResourceManager.GetString("admin_theme_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_theme_widget() As String
            Get
                Return ResourceManager.GetString("admin_theme_widget", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_form() As String
            Get
                Return ResourceManager.GetString("admin_upload_form", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_form_gallery() As String
            Get
                Return ResourceManager.GetString("admin_upload_form_gallery", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_form_html() As String
            Get
                Return ResourceManager.GetString("admin_upload_form_html", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_form_list() As String
            Get
                Return ResourceManager.GetString("admin_upload_form_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_form_main() As String
            Get
                Return ResourceManager.GetString("admin_upload_form_main", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_info() As String
            Get
                Return ResourceManager.GetString("admin_upload_info", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_list() As String
            Get
                Return ResourceManager.GetString("admin_upload_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_upload_list_single() As String
            Get
                Return ResourceManager.GetString("admin_upload_list_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property admin_user_edit() As String
            Get
                Return ResourceManager.GetString("admin_user_edit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property gallery_list() As String
            Get
                Return ResourceManager.GetString("gallery_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property gallery_single() As String
            Get
                Return ResourceManager.GetString("gallery_single", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property global_config() As String
            Get
                Return ResourceManager.GetString("global_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property language_config() As String
            Get
                Return ResourceManager.GetString("language_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_archives() As String
            Get
                Return ResourceManager.GetString("mod_archives", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_comments() As String
            Get
                Return ResourceManager.GetString("mod_comments", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_commentspagebar() As String
            Get
                Return ResourceManager.GetString("mod_commentspagebar", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_htmlarea() As String
            Get
                Return ResourceManager.GetString("mod_htmlarea", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_list() As String
            Get
                Return ResourceManager.GetString("mod_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_navbar() As String
            Get
                Return ResourceManager.GetString("mod_navbar", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_pagebar() As String
            Get
                Return ResourceManager.GetString("mod_pagebar", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property mod_search() As String
            Get
                Return ResourceManager.GetString("mod_search", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property qa_config() As String
            Get
                Return ResourceManager.GetString("qa_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property rewrite_config() As String
            Get
                Return ResourceManager.GetString("rewrite_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property rewrite2_config() As String
            Get
                Return ResourceManager.GetString("rewrite2_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property search_list() As String
            Get
                Return ResourceManager.GetString("search_list", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property site_config() As String
            Get
                Return ResourceManager.GetString("site_config", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  查找 System.String 类型的本地化字符串。
        '''</summary>
        Friend Shared ReadOnly Property smilies_config() As String
            Get
                Return ResourceManager.GetString("smilies_config", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
