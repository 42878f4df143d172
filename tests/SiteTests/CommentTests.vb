Imports System.Data.SQLite
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Guests' comments, the question check, comment moderation and the mail notices.</summary>
<Collection("Site")>
Public Class CommentTests
    Inherits SiteVisit

    ''' <summary>
    ''' The Site fixture is shared by every class in the "Site" collection, so each test here
    ''' publishes articles under titles of its own to keep its pages apart from the others'.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        MyBase.New(site)
    End Sub

    ''' <summary>Publishes an article and answers its address, relative to the site.</summary>
    Private Function Article(ByVal title As String) As String
        ' Publishes as Admin into the catalog Tea with no tags, then finds the link by its title
        ' on the home page as a visitor gets it, so the address is the one a guest would follow.
        Site.Publish(Admin, title, "catalog=Tea&tags=")
        Return Link(Visitor.Get("").Body, title)
    End Function

    <Fact>
    Public Sub GuestCommentShowsAndItsNameFillsTheNextForm()
        Dim url = Article("Guest Cup")
        Site.Comment(Visitor, url, "Wanderer", "路过,喝茶")
        Dim page = Visitor.Get(url).Body
        ' The comment is numbered #1, and the pattern binds the name and the text to the same
        ' comment block by its id.
        Assert.Matches("id=""comment-\d+""><p class=""info"">#1 [^<]*Wanderer[^<]*</p><div>路过,喝茶</div>", page)
        ' The same Browser gets the name and e-mail back in the next comment form.
        Assert.Contains("<input name=""author"" value=""Wanderer"" />", page)
        Assert.Contains("<input name=""email"" value=""Wanderer@example.org"" />", page)

        ' An empty comment is refused with the empty-or-too-long message, and the single comment
        ' block left on the page shows that nothing was stored.
        Assert.Contains("评论内容不能为空或过长.", Site.Comment(Visitor, url, "Wanderer", "").Body)
        Assert.Single(Regex.Matches(Visitor.Get(url).Body, "<div class=""comment"))
    End Sub

    <Fact>
    Public Sub QuestionCheckTakesOnlyTheRightAnswer()
        Dim url = Article("Quiz Cup")
        ' The post guid is read from the form's hidden field, because the answers below are posted
        ' straight to sendcomment.aspx rather than through Site.Comment.
        Dim post = Regex.Match(Visitor.Get(url).Body, "name=""postguid"" value=""([^""]+)""").Groups(1).Value
        ' Turning on site_comment_valida makes the article page open the question dialog; Finally
        ' turns it off again so the other tests in the shared site post without it.
        Site.Settings(Admin, "site_spam.aspx", "site_comment_valida=1")
        Try
            Assert.Contains("tb_show(", Visitor.Get(url).Body)
            ' The dialog holds the question id in its script (q.value) and one button per offered
            ' answer.
            Dim dialog = Visitor.Get("admin/comment_qa.aspx?height=240&width=300&modal=true").Body
            ' The image's src is absolute, so the site URL is cut off and the escaped ampersands
            ' are turned back before the Browser requests it.
            Dim image = Visitor.Get(Regex.Match(dialog, "<img src=""" & Regex.Escape(Site.Url) & "([^""]+)""").Groups(1).Value.Replace("&amp;", "&"))
            ' Body is the bytes read as UTF-8; the GIF signature is plain ASCII, so StartsWith
            ' works on it.
            Assert.StartsWith("GIF8", image.Body)
            Dim question = Regex.Match(dialog, "q.value='(\d+)'").Groups(1).Value
            Dim accepted As New List(Of String)
            ' Each offered answer is posted once with its question: a 302 means the comment was
            ' taken, and anything else must show the wrong-answer message.
            For Each answer As Match In Regex.Matches(dialog, "<input type=""button"" value=""(\d+)""")
                Dim sent = Visitor.Post("cmd/sendcomment.aspx", "postguid=" & post & "&author=Quizzer&email=&url=&comment=答案是" & answer.Groups(1).Value & "&q=" & question & "&a=" & answer.Groups(1).Value)
                If sent.Status = 302 Then accepted.Add(answer.Groups(1).Value) Else Assert.Contains("验证答案错误.", sent.Body)
            Next
            ' Exactly one button is right; a second accepted answer would mean the check lets a
            ' wrong one through.
            Assert.Single(accepted)
            Assert.Contains("<div>答案是" & accepted(0) & "</div>", Visitor.Get(url).Body)
        Finally
            Site.Settings(Admin, "site_spam.aspx", "site_comment_valida=0")
        End Try
    End Sub

    <Fact>
    Public Sub AdminHoldsApprovesRepliesToAndDeletesComments()
        Dim url = Article("Moderated Cup")
        ' Two comments, but the list search s=需要审核 matches only the first, so its id is read from
        ' the link to comment_view and the other must be absent.
        Site.Comment(Visitor, url, "Critic", "需要审核的评论")
        Site.Comment(Visitor, url, "Critic", "另一条评论")
        Dim list = Admin.Get("admin/comment_list.aspx?s=需要审核").Body
        Dim id = Regex.Match(list, "comment_view.aspx\?id=(\d+)"">需要审核的评论<").Groups(1).Value
        Assert.DoesNotContain("另一条评论", list)

        ' Disapproving redirects to the list, gives the comment an approve link in the spam list
        ' and takes it off the article page.
        Assert.Equal("/admin/comment_list.aspx", Admin.Get("admin/comment_disapprove.aspx?id=" & id).Location)
        Assert.Contains("comment_approve.aspx?id=" & id & """", Admin.Get("admin/comment_spam.aspx").Body)
        Assert.DoesNotContain("需要审核的评论", Visitor.Get(url).Body)

        ' Approving redirects to the spam list, whose tip then reports one affected article.
        Assert.Equal("/admin/comment_spam.aspx", Admin.Get("admin/comment_approve.aspx?id=" & id).Location)
        Assert.Contains("<div class=""succeedtip"">评论已通过,受影响文章(页面,相册)1篇</div>", Admin.Get("admin/comment_spam.aspx").Body)
        ' The reply field is named replay, and the posted reply shows under the comment in a
        ' blockquote headed by the admin account.
        Assert.Contains("name=""replay""", Admin.Get("admin/comment_view.aspx?id=" & id).Body)
        Admin.Post("admin/comment_replay.aspx", "id=" & id & "&replay=谢谢指正")
        Assert.Contains("<div>需要审核的评论<blockquote><span>" & Site.Account & " 回复:</span><br/>谢谢指正</blockquote></div>", Visitor.Get(url).Body)

        ' The delete is checked from both sides, the article page and the admin list.
        Admin.Get("admin/comment_del.aspx?id=" & id)
        Assert.DoesNotContain("需要审核的评论", Visitor.Get(url).Body)
        Assert.DoesNotContain("需要审核的评论", Admin.Get("admin/comment_list.aspx").Body)
    End Sub

    ''' <summary>Runs a command to its end and answers what it printed; its progress on the error stream is dropped.</summary>
    Private Shared Function Run(ByVal command As String, ByVal arguments As String, ByVal folder As String) As String
        ' Both streams are redirected; stderr is read through so the program can finish writing
        ' before WaitForExit.
        Using program = Process.Start(New ProcessStartInfo(command, arguments) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Run = program.StandardOutput.ReadToEnd().Trim()
            program.StandardError.ReadToEnd()
            program.WaitForExit()
            ' A non-zero exit fails the test here, before the site's settings are touched.
            Assert.Equal(0, program.ExitCode)
        End Using
    End Function

    <Fact>
    Public Sub MailNoticesReachTheSmtpServerTheSettingsName()
        ' A local SMTP server over STARTTLS, its certificate trusted by Mono for this user.
        Dim folder = Site.Root & ".mail", port = Site.FreePort()
        Directory.CreateDirectory(folder)
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 1 -subj /CN=127.0.0.1/O=" & Guid.NewGuid.ToString("N") & " -addext subjectAltName=IP:127.0.0.1", folder)
        ' Mono's TLS looks a trusted certificate up by the hash of its subject in the user's store.
        Dim trusted = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".config/.mono/new-certs/Trust", Run("openssl", "x509 -subject_hash -noout -in cert.pem", folder) & ".0")
        Directory.CreateDirectory(Path.GetDirectoryName(trusted))
        File.Copy(Path.Combine(folder, "cert.pem"), trusted)
        ' The account and password are the ones posted to site_email.aspx below, and box is the
        ' folder whose new subfolder is polled for mail.
        Dim smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-W ignore '" & Path.Combine(Site.Repository, "tests/SiteTests/smtp_server.py") & "' " & port & " cert.pem key.pem box admin@gmail.com mailpass1") With {.WorkingDirectory = folder, .UseShellExecute = False})
        ' Waits up to 50 × 200 ms, about 10 s, for the server to accept a connection; if it never
        ' does, the loop just ends and the test goes on.
        For attempt = 1 To 50
            Try
                Using New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        ' No form sets the SMTP host and port; here they point at this machine in the site's stored settings.
        Using db As New SQLiteConnection("Data Source=" & Path.Combine(Site.Root, "App_Data/dalvitix.db"))
            db.Open()
            ' Setting holds an XML ArrayOfItem, and replacing its closing tag appends the host and
            ' port items before it; without that tag the row is left unchanged.
            Using command As New SQLiteCommand("UPDATE Site SET Setting = replace(Setting, '</ArrayOfItem>', @items)", db)
                command.Parameters.AddWithValue("@items", "<Item><Name>SITE_GMAIL_SMTP</Name><Value>127.0.0.1</Value></Item><Item><Name>SITE_GMAIL_SMTPPORT</Name><Value>" & port & "</Value></Item></ArrayOfItem>")
                command.ExecuteNonQuery()
            End Using
        End Using
        Try
            ' Turns on notices for posts, comments, spam and replies, with the account and
            ' password the SMTP server expects; Finally turns them all off and blanks the account.
            Site.Settings(Admin, "site_email.aspx", "site_sendmail_bypost=1&site_sendmail_bycomment=1&site_sendmail_byspam=1&site_sendmail_torevert=1&site_gmail_account=admin&site_gmail_password=mailpass1")
            Dim url = Article("Mailed Cup")
            Site.Comment(Visitor, url, "Asker", "请回信")
            ' Four links in one comment; its notice must still arrive and carry the last link.
            Site.Comment(Visitor, url, "Spammer", "广告 http://a.example http://b.example http://c.example http://d.example")
            Dim id = Regex.Match(Admin.Get("admin/comment_list.aspx?s=请回信").Body, "comment_view.aspx\?id=(\d+)").Groups(1).Value
            Admin.Post("admin/comment_replay.aspx", "id=" & id & "&replay=已回信")

            ' Four mails are expected: the post notice, two comment notices and the reply. Polls
            ' every 500 ms for up to 30 s, rebuilding the list from all the files present on each
            ' pass.
            Dim deadline = Now.AddSeconds(30), mails As New List(Of String)
            Do While mails.Count < 4 AndAlso Now < deadline
                Threading.Thread.Sleep(500)
                mails.Clear()
                If Directory.Exists(Path.Combine(folder, "box/new")) Then
                    For Each mail In Directory.GetFiles(Path.Combine(folder, "box/new"))
                        ' Splits at the first blank line into headers and body, and takes the body
                        ' as one base64 block decoded as UTF-8; each entry is the To address, a
                        ' space, then the text.
                        Dim parts = File.ReadAllText(mail).Split(New String() {vbLf & vbLf}, 2, StringSplitOptions.None)
                        mails.Add(Regex.Match(parts(0), "^To: (.*)$", RegexOptions.Multiline).Groups(1).Value & " " & Encoding.UTF8.GetString(Convert.FromBase64String(parts(1))))
                    Next
                End If
            Loop
            ' Notices go to the author's e-mail, or to the mail account when the author has none.
            Dim author = Regex.Match(Admin.Get("admin/user_edit.aspx").Body, "name=""email"" value=""([^""]*)""").Groups(1).Value
            If author = "" Then author = "admin@gmail.com"
            ' The post notice is HTML opening with "Notes on" and the title, and the comment
            ' notices open with the visitor label and the name.
            Assert.Contains(mails, Function(m) m.StartsWith(author & " <html><body>Notes on Mailed Cup<br/>"))
            Assert.Contains(mails, Function(m) m.StartsWith(author & " 访客:Asker") AndAlso m.Contains("请回信"))
            Assert.Contains(mails, Function(m) m.StartsWith(author & " 访客:Spammer") AndAlso m.Contains("http://d.example"))
            Assert.Contains(mails, Function(m) m.StartsWith("Asker@example.org 已回信"))
        Finally
            Site.Settings(Admin, "site_email.aspx", "site_sendmail_bypost=0&site_sendmail_bycomment=0&site_sendmail_byspam=0&site_sendmail_torevert=0&site_gmail_account=&site_gmail_password=")
            ' Stops the server, takes the certificate out of the user's trust store and removes
            ' the mail folder.
            smtp.Kill()
            File.Delete(trusted)
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
