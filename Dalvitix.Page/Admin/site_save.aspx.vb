' Applies the posted settings form to a site and stores it. The target is the container's current
' site unless an id is posted. Each field is applied only when the form contains it. Numbers go
' through CInt and flags through CInt(CBool(...)), so a value that fails to convert throws before
' anything is stored. Once the upload folder has been moved (only if its name changed), every site
' config entry is copied into the container config, the site is written with a new modify time,
' and the modules are rebuilt before the redirect.
Imports Dalvitix.Common
Imports System.Resources


Namespace Admin
Public Class Site_Save
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        Call Me.System_Initialize()
        Call Me.CheckLogin(True)


        Dim site As Dalvitix.Core.Site = Me.Container.Site
        ' With an id, the site is loaded from the site list; without one, the container's current
        ' Site is edited.
        If Not IsNothing(context.Request.Form.GetValues("id")) Then site = Me.Container.GetSiteList().Load(CInt(context.Request.Form("id")))
        Dim mgr As ResourceManager
        Dim mgr2 As ResourceManager


        If Not IsNothing(context.Request.Form.GetValues("title")) Then site.Name = Trim(context.Request.Form("title"))
        If Not IsNothing(context.Request.Form.GetValues("intro")) Then site.Intro = Trim(context.Request.Form("intro"))
        If Not IsNothing(context.Request.Form.GetValues("site_copyright")) Then site.SetConfig("SITE_COPYRIGHT", Trim(context.Request.Form("site_copyright")))
        If Not IsNothing(context.Request.Form.GetValues("site_statistics")) Then site.SetConfig("SITE_STATISTICS", Trim(context.Request.Form("site_statistics")))
        ' Counts are stored as the text of CInt, so " 10 " is stored as "10", while "abc" throws.
        If Not IsNothing(context.Request.Form.GetValues("site_blog_list_count")) Then site.SetConfig("SITE_BLOG_LIST_COUNT", CInt(Trim(context.Request.Form("site_blog_list_count"))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_blog_comment_count")) Then site.SetConfig("SITE_BLOG_COMMENT_COUNT", CInt(Trim(context.Request.Form("site_blog_comment_count"))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_rss_list_count")) Then site.SetConfig("SITE_RSS_LIST_COUNT", CInt(Trim(context.Request.Form("site_rss_list_count"))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_msg_count")) Then site.SetConfig("SITE_MSG_COUNT", CInt(Trim(context.Request.Form("site_msg_count"))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_thumbnail_size")) Then site.SetConfig("SITE_THUMBNAIL_SIZE", CInt(Trim(context.Request.Form("site_thumbnail_size"))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_thumbnail_count_in_row")) Then
            Dim count As Integer = CInt(Trim(context.Request.Form("site_thumbnail_count_in_row")))
            ' Values below 1 are raised to 1, so 0 or -3 are stored as "1"; there is no upper
            ' limit.
            If count < 1 Then count = 1
            site.SetConfig("SITE_THUMBNAIL_COUNT_IN_ROW", count.ToString())
        End If
        ' CInt(True) is -1 in Visual Basic, so a true flag is stored as "-1" and a false one as
        ' "0"; CBool reads both back.
        If Not IsNothing(context.Request.Form.GetValues("site_auto_insert_gallery")) Then site.SetConfig("SITE_AUTO_INSERT_GALLERY", CInt(CBool(Trim(context.Request.Form("site_auto_insert_gallery")))).ToString())

        If Not IsNothing(context.Request.Form.GetValues("site_rewrite_enable")) Then
            site.SetConfig("SITE_REWRITE_ENABLE", CInt(CBool(Trim(context.Request.Form("site_rewrite_enable")))).ToString())
            ' Switching rewriting swaps the container's action table for one of two resource
            ' strings in the Dalvitix.Core assembly, and the swap happens before the site itself
            ' is written.
            If CBool(Trim(context.Request.Form("site_rewrite_enable"))) Then
                mgr = New ResourceManager("Dalvitix.Core.Resource", System.Reflection.Assembly.Load("Dalvitix.Core"))
                Me.Container.ActionConfig = (New ItemConfig(Of Item)()).LoadString(mgr.GetString("action_config"))
            Else
                mgr2 = New ResourceManager("Dalvitix.Core.Resource", System.Reflection.Assembly.Load("Dalvitix.Core"))
                Me.Container.ActionConfig = (New ItemConfig(Of Item)()).LoadString(mgr2.GetString("action2_config"))
            End If
        End If

        If Not IsNothing(context.Request.Form.GetValues("site_comment_close")) Then site.SetConfig("SITE_COMMENT_CLOSE", CInt(CBool(Trim(context.Request.Form("site_comment_close")))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_comment_valida")) Then site.SetConfig("SITE_COMMENT_VALIDA", CInt(CBool(Trim(context.Request.Form("site_comment_valida")))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_comment_links")) Then site.SetConfig("SITE_COMMENT_LINKS", CInt(Trim(context.Request.Form("site_comment_links"))).ToString())
        ' Line breaks are removed and pipes are trimmed off both ends, so "|spam|" CRLF "ads|"
        ' becomes "spam|ads", one pipe-separated line.
        If Not IsNothing(context.Request.Form.GetValues("site_comment_blackword")) Then site.SetConfig("SITE_COMMENT_BLACKWORD", Trim(context.Request.Form("site_comment_blackword")).Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "").Trim("|"c))
        If Not IsNothing(context.Request.Form.GetValues("site_comment_chinese")) Then site.SetConfig("SITE_COMMENT_CHINESE", CInt(CBool(Trim(context.Request.Form("site_comment_chinese")))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_sendmail_bypost")) Then site.SetConfig("SITE_SENDMAIL_BYPOST", CInt(CBool(Trim(context.Request.Form("site_sendmail_bypost")))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_sendmail_bycomment")) Then site.SetConfig("SITE_SENDMAIL_BYCOMMENT", CInt(CBool(Trim(context.Request.Form("site_sendmail_bycomment")))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_sendmail_byspam")) Then site.SetConfig("SITE_SENDMAIL_BYSPAM", CInt(CBool(Trim(context.Request.Form("site_sendmail_byspam")))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_sendmail_torevert")) Then site.SetConfig("SITE_SENDMAIL_TOREVERT", CInt(CBool(Trim(context.Request.Form("site_sendmail_torevert")))).ToString())
        If Not IsNothing(context.Request.Form.GetValues("site_gmail_account")) Then site.SetConfig("SITE_GMAIL_ACCOUNT", Trim(context.Request.Form("site_gmail_account")))
        If Not IsNothing(context.Request.Form.GetValues("site_gmail_password")) Then
            ' An empty value clears the stored password and the 20-asterisk mask from Site_Email
            ' keeps it; any other text is stored as Base64 of its UTF-16 bytes.
            If String.Equals("", Trim(context.Request.Form("site_gmail_password"))) Then
                site.SetConfig("SITE_GMAIL_PASSWORD", "")
            ElseIf Not String.Equals("********************", Trim(context.Request.Form("site_gmail_password"))) Then
                site.SetConfig("SITE_GMAIL_PASSWORD", Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(Trim(context.Request.Form("site_gmail_password")))))
            End If
        End If

        ' The upload folder moves only after every other field has been read, so a bad value
        ' elsewhere stops the save before any file moves.
        If Not IsNothing(context.Request.Form.GetValues("site_upload_directory")) Then
            ' Slashes of either kind are cut from both ends and backslashes become slashes, so "
            ' \Upload\Files/ " is finally stored as "upload/files".
            Dim path As String = Trim(context.Request.Form("site_upload_directory")).Trim(New Char() {"/"c, "\"c})
            If Not String.IsNullOrEmpty(path) Then
                path = Replace(path, "\", "/")
                ' The folder moves only when the name differs ignoring case: the new folder is
                ' created, then the old one is moved into it with overwrite.
                If String.Compare(path.ToLower(), Me.Container.Config("SITE_UPLOAD_DIRECTORY").Value.ToLower()) <> 0 Then
                    My.Computer.FileSystem.CreateDirectory(Me.Container.MapPath("~/" & path))
                    My.Computer.FileSystem.MoveDirectory(Me.Container.MapPath("~/" & Me.Container.Config("SITE_UPLOAD_DIRECTORY").Value), Me.Container.MapPath("~/" & path), True)
                End If

                site.SetConfig("SITE_UPLOAD_DIRECTORY", String.Copy(path.ToLower()))
            End If
        End If

        ' The container config mirrors the site config and gains any key it lacks, so the
        ' container holds the new values even before the site is written below.
        For Each key As String In site.Config.Keys
            If Not Me.Container.Config.ContainsKey(key) Then
                Me.Container.Config.Add(New Item(String.Copy(key), String.Copy(site.Config(key))))
            Else
                Me.Container.Config(key).Value = String.Copy(site.Config(key))
            End If
        Next

        site.ModifiTime = DateTime.Now()
        Me.Container.GetSiteList().InsertorUpdate(site)

        context.Session("succeedtip") = "设置已保存"
        ' Modules are rebuilt from the updated settings; here BuildModules gets no argument,
        ' unlike in Page_Save.
        Call Me.SaveModules(Me.BuildModules())
        Call Me.System_Terminate()

        context.Response.Redirect(Referrer("site_setting.aspx"), True)

    End Sub

End Class
End Namespace
