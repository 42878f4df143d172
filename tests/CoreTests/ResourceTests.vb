''' <summary>
''' The strings of Dalvitix.Core.Resource, read the way the pages read them.
''' </summary>
Public Class ResourceTests
    ''' <summary>
    ''' One shared ResourceManager serves every test; GetString returns Nothing for a name the
    ''' resources lack.
    ''' </summary>
    Private Shared ReadOnly Strings As New System.Resources.ResourceManager("Dalvitix.Core.Resource", System.Reflection.Assembly.Load("Dalvitix.Core"))

    Private Shared Function Load(ByVal name As String) As ItemConfig(Of Item)
        ' Clone copies every Name and Value, so it fails on an item without a Value.
        Return New ItemConfig(Of Item)().LoadString(Strings.GetString(name)).Clone()
    End Function

    ''' <summary>
    ''' Keys are separated by single spaces, and a missing key fails with that key as the message.
    ''' </summary>
    Private Shared Sub AssertKeys(ByVal config As ItemConfig(Of Item), ByVal keys As String)
        For Each key As String In keys.Split(" "c)
            Assert.True(config.ContainsKey(key), key)
        Next
    End Sub

    <Fact>
    Public Sub EveryNamedResourceIsThere()
        ' Walks the static non-public properties of the generated resource class, one per named
        ' resource.
        Dim resource As Type = System.Reflection.Assembly.Load("Dalvitix.Core").GetType("Dalvitix.Core.My.Resources.Resource")
        Dim count As Integer = 0
        For Each p As System.Reflection.PropertyInfo In resource.GetProperties(System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.NonPublic)
            ' admin_bottom and admin_main are named but no code loads them.
            If p.PropertyType Is GetType(String) AndAlso p.Name <> "admin_bottom" AndAlso p.Name <> "admin_main" Then
                ' Each string property must also resolve by name through the ResourceManager. The
                ' count of 79 has to change whenever a string resource is added or removed.
                Assert.True(Strings.GetString(p.Name) IsNot Nothing, p.Name)
                count += 1
            End If
        Next
        Assert.Equal(79, count)
    End Sub

    <Fact>
    Public Sub SettingsParseAndHoldTheKeysTheCodeReads()
        ' The site_config items are added to global_config, so the key check runs over both
        ' together.
        Dim config As ItemConfig(Of Item) = Load("global_config")
        For Each i As Item In Load("site_config")
            config.Add(i)
        Next
        AssertKeys(config, "APPLICATION_PRODUCT_NAME APPLICATION_PRODUCT_VERSION APPLICATION_DIRECTORY APPLICATION_SUBDIRECTORY " &
            "APPLICATION_ACCOUNT_MIN APPLICATION_ACCOUNT_MAX APPLICATION_PASSWORD_MIN APPLICATION_PASSWORD_MAX APPLICATION_NAME_MIN " &
            "APPLICATION_NAME_MAX APPLICATION_COMMENT_MIN APPLICATION_COMMENT_MAX APPLICATION_EMAIL_MIN APPLICATION_EMAIL_MAX " &
            "APPLICATION_URL_MIN APPLICATION_URL_MAX SITE_THEME SITE_UPLOAD_DIRECTORY SITE_COPYRIGHT SITE_STATISTICS " &
            "SITE_BLOG_LIST_COUNT SITE_BLOG_COMMENT_COUNT SITE_BLOG_SEARCH_COUNT SITE_RSS_LIST_COUNT SITE_MSG_COUNT SITE_MANAGE_COUNT " &
            "SITE_HOTTAGS_COUNT SITE_THUMBNAIL_SIZE SITE_THUMBNAIL_COUNT_IN_ROW SITE_AUTO_INSERT_GALLERY SITE_DEFAULT_GALLERY " &
            "SITE_DEFAULT_CATALOG SITE_REWRITE_ENABLE SITE_COMMENT_CLOSE SITE_COMMENT_VALIDA SITE_COMMENT_LINKS SITE_COMMENT_BLACKWORD " &
            "SITE_COMMENT_CHINESE SITE_SENDMAIL_BYPOST SITE_SENDMAIL_BYCOMMENT SITE_SENDMAIL_BYSPAM SITE_SENDMAIL_TOREVERT " &
            "SITE_GMAIL_ACCOUNT SITE_GMAIL_PASSWORD SITE_GMAIL_SMTP SITE_GMAIL_SMTPPORT SITE_UNINITIALIZE SITE_UPDATE_INFO_URL " &
            "SITE_UPDATE_INFO_TIME SITE_UPDATE_INFO_CONTENT")
        ' Both action configs must define the same action names.
        For Each name As String In {"action_config", "action2_config"}
            AssertKeys(Load(name), "blog_single page_single gallery_single gallery_list blog_list blog_year blog_yearmonth " &
                "blog_yearmonthday blog_catalog_list blog_tags_list blog_search post_single_commentspage post_single_thumbspage " &
                "command_delcomment command_replaycomment command_comment2post")
        Next
        ' In actionsplit_config the keys are the placeholder tokens themselves, braces included.
        AssertKeys(Load("actionsplit_config"), "{%SiteName%} {%HostDirectory%} {%Year%} {%Month%} {%Day%} {%PostID%} {%PostGUID%} " &
            "{%PostName%} {%PostNameEncode%} {%PostUrl%} {%DefaultUrl%} {%TagID%} {%CategoryID%} {%CommentID%} {%CommentGUID%} " &
            "{%Page%} {%PageNumber%} {%Default%}")
        For Each qa As Item In Load("qa_config")
            ' Each qa_config value is a comma-separated list with at least five fields.
            Assert.True(qa.Value.Split(","c).Length >= 5, qa.Name)
        Next
        For Each rule As Item In Load("rewrite_config")
            ' Each rewrite target must be application-relative, starting with "~/".
            Assert.StartsWith("~/", rule.Value)
        Next
        Assert.NotEmpty(Load("smilies_config"))
        ' These two only have to parse and clone without throwing.
        Load("rewrite2_config")
        Load("language_config")
    End Sub
End Class
