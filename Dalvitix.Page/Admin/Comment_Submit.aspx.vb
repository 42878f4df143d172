Imports System.Web
Imports System.Collections.Generic
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Comment_Submit
        Inherits BasePage

        Public Overloads Overrides Sub ProcessRequest(ByVal context As HttpContext)
            Call System_Initialize()
            Call CheckLogin(False)

            Dim comment As Comment = Container.NewComment

            ' The answer check runs only when the site flag is on and CheckLogin(False) returns
            ' False, and both "q" and "a" must be posted; a missing field gives the same error as
            ' a wrong answer.
            If Container.Config("SITE_COMMENT_VALIDA").Value AndAlso Not CheckLogin(False) Then
                If Not IsNothing(context.Request.Form.GetValues("q")) And Not IsNothing(context.Request.Form.GetValues("a")) Then
                    Dim questionId As String = context.Request.Form("q")
                    Dim answer As String = context.Request.Form("a")
                    If Not Functions.Current.CheckQuestionAnswer(Container.QuestionConfig, "", CInt(questionId), answer) Then
                        Call ShowError("验证答案错误.")
                    End If
                Else
                    Call ShowError("验证答案错误.")
                End If
            End If

            If Not IsNothing(context.Request.Form.GetValues("postguid")) Then
                comment.PostGUID = New Guid(context.Request.Form("postguid"))
            End If

            ' Guests supply their own name, email and site, with HTML removed; for a signed-in
            ' user these come from the account, and the name checks below run only for guests.
            If IsNothing(Container.User) Then
                comment.UserGUID = Guid.Empty
                If Not IsNothing(context.Request.Form.GetValues("author")) Then
                    comment.Name = Functions.Current.HtmlRemove(Trim(context.Request.Form("author")))
                End If
                If Not IsNothing(context.Request.Form.GetValues("email")) Then
                    comment.Email = Functions.Current.HtmlRemove(Trim(context.Request.Form("email")))
                End If
                If Not IsNothing(context.Request.Form.GetValues("url")) Then
                    comment.HomePage = Functions.Current.HtmlRemove(Trim(context.Request.Form("url")))
                End If
                ' A guest name is refused if it is a key in Users, and the loop below also refuses
                ' it when it equals any user's NickName ignoring case, e.g. "Admin" against
                ' "admin".
                If Not IsNothing(Container.Users(comment.Name)) Then
                    Call ShowError("用户已存在,请先登陆.")
                End If
                Dim user As User
                Dim list As New List(Of String)
                For Each user In Container.Users
                    list.Add(user.NickName)
                Next
                Dim username As String
                For Each username In list
                    If String.Compare(username.ToLower, comment.Name.ToLower) = 0 Then
                        Call ShowError("用户已存在,请先登陆.")
                    End If
                Next

            Else
                comment.UserGUID = Container.User.GUID
                comment.Name = Container.User.Name
                comment.Email = Container.User.Email
                comment.HomePage = Container.User.HomePage
            End If

            If Not IsNothing(context.Request.Form.GetValues("comment")) Then
                comment.Content = Functions.Current.HtmlRemove(Trim(context.Request.Form("comment")))
            End If

            ' VB Trim strips only spaces, so line breaks survive it; the first pattern collapses
            ' each run of CRLFs into one, and the second drops a leading one, e.g.
            ' "\r\n\r\nhi\r\n\r\nyo" becomes "hi\r\nyo".
            comment.Content = Text.RegularExpressions.Regex.Replace(comment.Content, "(\r\n)+", ControlChars.CrLf)
            comment.Content = Text.RegularExpressions.Regex.Replace(comment.Content, "^(\r\n)+", String.Empty)

            '验证数据
            If (comment.Name.Length < CInt(Container.Config("APPLICATION_NAME_MIN").Value)) Or (comment.Name.Length > CInt(Container.Config("APPLICATION_NAME_MAX").Value)) Then
                Call ShowError("名称不能为空或过长.")
            End If
            If (comment.Content.Length < CInt(Container.Config("APPLICATION_COMMENT_MIN").Value)) Or (comment.Content.Length > CInt(Container.Config("APPLICATION_COMMENT_MAX").Value)) Then
                Call ShowError("评论内容不能为空或过长.")
            End If
            If (comment.Email.Length > CInt(Container.Config("APPLICATION_EMAIL_MAX").Value)) Then
                Call ShowError("邮箱名称过长.")
            End If
            If (comment.HomePage.Length > CInt(Container.Config("APPLICATION_URL_MAX").Value)) Then
                Call ShowError("网站名称过长.")
            End If
            If Not Functions.Current.CheckName(comment.Name, "") Then
                Call ShowError("名称格式错误.")
            End If
            ' The format checks run only when the length is strictly greater than the configured
            ' minimum, so a value at or below it, such as an empty field with a minimum of 0,
            ' skips validation.
            If (comment.Email.Length > CInt(Container.Config("APPLICATION_EMAIL_MIN").Value)) Then
                If Not Functions.Current.CheckEmail(comment.Email, "") Then
                    Call ShowError("邮箱格式错误.")
                End If
            End If
            If (comment.HomePage.Length > CInt(Container.Config("APPLICATION_URL_MIN").Value)) Then
                If Not Functions.Current.CheckUrl(comment.HomePage, "") Then
                    If Not Functions.Current.CheckUrl("http://" & comment.HomePage, "") Then
                        Call ShowError("网址格式错误.")
                    Else
                        comment.HomePage = "http://" & comment.HomePage
                    End If
                End If
            End If

            comment.IP = context.Request.UserHostAddress
            ' A request with no User-Agent stores an empty string, and longer values are cut to
            ' 200 characters.
            comment.Agent = If(context.Request.UserAgent, String.Empty)
            If comment.Agent.Length > 0 Then
                comment.Agent = Left(comment.Agent, 200)
            End If

            '如果以上都没有错误,开始分析是否垃圾评论
            If Not CheckLogin(False) Then
                ' The spam tests read the raw form fields, not the cleaned comment, so text
                ' removed by HtmlRemove still counts toward links and blocked words.
                Dim body As String = Trim(context.Request.Form("comment"))
                Dim whole As String = Trim(context.Request.Form("author")) & Trim(context.Request.Form("email")) & Trim(context.Request.Form("url")) & Trim(context.Request.Form("comment"))

                If System.Text.RegularExpressions.Regex.Matches(body, "http://|https://").Count > CInt(Container.Config("SITE_COMMENT_LINKS").Value) Then
                    comment.IsSpam = True
                    Call SaveComments(comment)
                    Call ShowError("评论已进入审核,请勿重复提交.")
                End If

                Dim isSpamComment As Boolean = False
                Dim rule As String
                ' SITE_COMMENT_BLACKWORD is a "|"-separated list; empty pieces from "a||b" or a
                ' trailing bar are skipped, since InStr with an empty pattern would match
                ' everything.
                For Each rule In Container.Config("SITE_COMMENT_BLACKWORD").Value.Split("|"c)
                    If rule.Length > 0 AndAlso InStr(whole, rule) > 0 Then
                        isSpamComment = True
                    End If
                Next
                '屏蔽所有没有汉字的评论
                If Container.Config("SITE_COMMENT_CHINESE").Value Then
                    If Not System.Text.RegularExpressions.Regex.IsMatch(context.Request.Form("comment"), "[\u3021-\u9fa5]") Then
                        comment.IsSpam = True
                        Call SaveComments(comment)
                        Call ShowError("评论已进入审核,请勿重复提交.")
                    End If
                End If

                If isSpamComment Then
                    comment.IsSpam = True
                    Call SaveComments(comment)
                    Call ShowError("评论已进入审核,请勿重复提交.")
                End If
                '如果不是垃圾评论的话,增加cookie信息
                Dim guestname As New HttpCookie("guest_name", HttpUtility.UrlEncode(comment.Name))
                Dim guestemail As New HttpCookie("guest_email", HttpUtility.UrlEncode(comment.Email))
                Dim guesturl As New HttpCookie("guest_url", HttpUtility.UrlEncode(comment.HomePage))
                '一年有效
                guestname.Expires = DateTime.Now.AddYears(1)
                guestemail.Expires = DateTime.Now.AddYears(1)
                guesturl.Expires = DateTime.Now.AddYears(1)
                context.Response.SetCookie(guestname)
                context.Response.SetCookie(guestemail)
                context.Response.SetCookie(guesturl)
            End If

            ' The post recount and the rebuild of the "comments" and "statistics" modules come
            ' after the save, so they are built from the stored comment.
            Call SaveComments(comment)
            Call SavePosts(CountPosts(New Guid() {comment.PostGUID}))
            Call SaveModules(BuildModules(New Guid() {Container.Modules("comments").GUID, Container.Modules("statistics").GUID}))

            Call System_Terminate()
            ' The redirect target is produced by Referrer, which is given the blog's url as its
            ' argument.
            context.Response.Redirect(Referrer(Blog("url")), True)
        End Sub

    End Class
End Namespace
