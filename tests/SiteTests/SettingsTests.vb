Imports System.Data.SQLite
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>Site, spam and mail settings, the database backup and the administrator's account.</summary>
<Collection("Site")>
Public Class SettingsTests
    Inherits SiteVisit

    Public Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    <Fact>
    Public Sub SiteSettingsAreShownAndTakeEffect()
        For i = 1 To 3
            Site.Publish(Admin, "Counted Cup " & i, "catalog=Counted Shelf&tags=")
        Next
        ' Three posts in one catalog with two posts a page must show exactly two on the catalog
        ' page; a thumbnail row count of 0 is shown back as 1.
        Site.Settings(Admin, "site_setting.aspx", "title=Tea Pavilion&intro=Leaves and water&site_copyright=© Pavilion&site_blog_list_count=2&site_thumbnail_count_in_row=0")
        Try
            Dim form = Admin.Get("admin/site_setting.aspx").Body
            Assert.Contains("name=""title"" value=""Tea Pavilion""", form)
            Assert.Contains("name=""site_blog_list_count"" value=""2""", form)
            Assert.Contains("name=""site_thumbnail_count_in_row"" value=""1""", form)
            Dim home = Visitor.Get("").Body
            Assert.Contains("<h1><a href=""" & Site.Url & """>Tea Pavilion</a></h1><p>Leaves and water</p>", home)
            Assert.Contains("<div id=""footer"">© Pavilion", home)
            Dim shelf = Visitor.Get(Link(home, "Counted Shelf")).Body
            Assert.Equal(2, Regex.Matches(shelf, ">Counted Cup \d</a></h2>").Count)
        Finally
            Site.Settings(Admin, "site_setting.aspx", "title=" & Site.SiteName & "&intro=Hello Dalvitix.&site_copyright=&site_blog_list_count=10&site_thumbnail_count_in_row=4")
        End Try
        Assert.Contains("<title>" & Site.SiteName & "</title>", Visitor.Get("").Body)
    End Sub

    <Fact>
    Public Sub SpamSettingsCloseCommentsAndHoldBlackWords()
        Site.Publish(Admin, "Guarded Cup", "catalog=Tea&tags=")
        Dim url = Link(Visitor.Get("").Body, "Guarded Cup")
        ' Black words are separated by |; with comments closed the article has no postguid field,
        ' so its comment form is gone.
        Site.Settings(Admin, "site_spam.aspx", "site_comment_close=1&site_comment_blackword=casino|lottery")
        Try
            Assert.Contains("<option value=""1"" selected=""selected"">Yes</option></select></p>", Admin.Get("admin/site_spam.aspx").Body)
            Assert.DoesNotContain("name=""postguid""", Visitor.Get(url).Body)
            Site.Settings(Admin, "site_spam.aspx", "site_comment_close=0")
            ' Once comments reopen, a comment containing a black word is held: the poster is told
            ' it awaits review, the admin spam list shows it, and the article does not.
            Assert.Contains("评论已进入审核,请勿重复提交.", Site.Comment(Visitor, url, "Gambler", "来玩casino吧").Body)
            Assert.Contains("来玩casino吧", Admin.Get("admin/comment_spam.aspx").Body)
            Assert.DoesNotContain("来玩casino吧", Visitor.Get(url).Body)

            ' Holding comments without Chinese: one Chinese character, even the last, is enough.
            Site.Settings(Admin, "site_spam.aspx", "site_comment_chinese=1")
            Assert.Contains("评论已进入审核,请勿重复提交.", Site.Comment(Visitor, url, "Plain", "Only English here").Body)
            ' An accepted comment answers with a 302 redirect instead of the review notice.
            Assert.Equal(302, Site.Comment(Visitor, url, "Brief", "Fine tea 好").Status)
            Assert.Contains("Fine tea 好", Visitor.Get(url).Body)
        Finally
            ' All three spam settings are reset even if a check fails, so later comments in other
            ' tests are not held.
            Site.Settings(Admin, "site_spam.aspx", "site_comment_close=0&site_comment_blackword=&site_comment_chinese=0")
        End Try
    End Sub

    <Fact>
    Public Sub MailSettingsKeepThePasswordBehindItsMask()
        Site.Settings(Admin, "site_email.aspx", "site_sendmail_bycomment=1&site_gmail_account=teahouse&site_gmail_password=secret99")
        Try
            Dim form = Admin.Get("admin/site_email.aspx").Body
            Assert.Contains("name=""site_gmail_account"" value=""teahouse""", form)
            ' The stored password is shown only as twenty asterisks.
            Assert.Contains("name=""site_gmail_password"" value=""********************""", form)
            ' Posting the mask back still shows the mask, so a password is still stored, while
            ' posting an empty value clears it.
            Site.Settings(Admin, "site_email.aspx", "site_gmail_password=********************")
            Assert.Contains("value=""********************""", Admin.Get("admin/site_email.aspx").Body)
            Site.Settings(Admin, "site_email.aspx", "site_gmail_password=")
            Assert.Contains("name=""site_gmail_password"" value=""""", Admin.Get("admin/site_email.aspx").Body)
        Finally
            Site.Settings(Admin, "site_email.aspx", "site_sendmail_bycomment=0&site_gmail_account=&site_gmail_password=")
        End Try
    End Sub

    <Fact>
    Public Sub BackupCopiesTheDatabase()
        Admin.Get("admin/site_setting.aspx")
        Admin.Get("admin/site_backup.aspx")
        ' The backup file is named from today's date, and its name is reported in the tip on the
        ' settings page.
        Dim name = "dalvitix_" & Date.Now.ToString("yyyyMMdd") & ".db"
        Assert.Equal("数据库已备份为" & name, Tip("admin/site_setting.aspx"))
        ' The backup is opened read-only; ExecuteScalar returns the name from the first row of the
        ' User table, which must be the installed account.
        Using db As New SQLiteConnection("Data Source=" & Path.Combine(Site.Root, "App_Data", name) & ";Read Only=True")
            db.Open()
            Using command As New SQLiteCommand("SELECT Name FROM User", db)
                Assert.Equal(Site.Account, command.ExecuteScalar())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AccountIsUpdatedAndItsPasswordChanged()
        Admin.Get("admin/user_edit.aspx")
        Admin.Post("admin/user_save.aspx", "name=" & Site.Account & "&nickname=TeaKeeper&email=keeper@example.org&homepage=tea.example")
        Dim form = Admin.Get("admin/user_edit.aspx").Body
        Assert.Contains("<div class=""succeedtip"">帐号设置已更新</div>", form)
        Assert.Contains("name=""homepage"" value=""http://tea.example""", form)
        Site.Publish(Admin, "Signed Cup", "catalog=Tea&tags=")
        Assert.Matches("<p class=""info"">[^<]* TeaKeeper <a [^>]+>Tea</a>", Visitor.Get(Link(Visitor.Get("").Body, "Signed Cup")).Body)

        ' Mismatched passwords and a three-letter password are refused with their own tips, and
        ' neither changes the password.
        Admin.Post("admin/user_save.aspx", "name=" & Site.Account & "&password=newleaf1&repassword=newleaf2")
        Assert.Equal("请确认密码", Tip("admin/user_edit.aspx"))
        Admin.Post("admin/user_save.aspx", "name=" & Site.Account & "&password=abc&repassword=abc")
        Assert.Equal("密码太长或太短", Tip("admin/user_edit.aspx"))

        ' The nickname goes back to the account name while the password changes; a fresh browser
        ' must then be refused the old password and let in with the new one.
        Admin.Post("admin/user_save.aspx", "name=" & Site.Account & "&nickname=" & Site.Account & "&password=newleaf1&repassword=newleaf1")
        Dim relogin As New Browser(Site)
        Try
            Assert.Contains("账号和密码错误.", relogin.Post("login.aspx", "username=" & Site.Account & "&password=" & Site.Password).Body)
            Assert.Equal(Site.Url & "admin/", relogin.Post("login.aspx", "username=" & Site.Account & "&password=newleaf1").Location)
        Finally
            ' Finally uses the browser that logged in with the new password to set the original
            ' password back, which the last check and other tests log in with.
            relogin.Get("admin/user_edit.aspx")
            relogin.Post("admin/user_save.aspx", "name=" & Site.Account & "&password=" & Site.Password & "&repassword=" & Site.Password)
        End Try
        Assert.Equal(200, Site.Administrator().Get("admin/user_edit.aspx").Status)
    End Sub
End Class
