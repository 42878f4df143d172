Imports System.Web

Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
''' <summary>
''' Checks each posted account field in turn and applies it to a user object, then saves the record.
''' The first failed check sets a warning tip and sends the browser back to the edit page.
''' </summary>
Public Class User_Save
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        System_Initialize()

        '检测用户是否登陆
        CheckLogin(True)

        ' Defaults to the logged-in user. A posted id loads that user's record instead.
        Dim user As User = Container.User
        If Not IsNothing(context.Request.Form.GetValues("id")) Then
            user = Container.GetUserList.Load(CInt(context.Request.Form("id")))
        End If

        ' Each field is handled only when its key is posted. Redirect with True ends the request,
        ' so a failed check saves nothing, and any fields changed earlier exist only on the
        ' in-memory object.
        If Not IsNothing(context.Request.Form.GetValues("name")) Then
            Dim n As String = Trim(context.Request.Form("name"))
            ' The trimmed length must fall inside the configured minimum and maximum, both
            ' inclusive. With a minimum of 3 and a maximum of 20, lengths 3 through 20 pass.
            If n.Length < CInt(Container.Config("APPLICATION_ACCOUNT_MIN").Value) _
                Or n.Length > CInt(Container.Config("APPLICATION_ACCOUNT_MAX").Value) _
                Then
                context.Session("warntip") = "帐号太长或太短"
                context.Session("succeedtip") = ""
                context.Response.Redirect(Referrer("user_edit.aspx"), True)
            End If
            If Functions.Current.CheckAccount(n, "") = True Then
                user.Name = n
            Else
                context.Session("warntip") = "帐号必须是限定的字符组合"
                context.Session("succeedtip") = ""
                context.Response.Redirect(Referrer("user_edit.aspx"), True)
            End If
        End If

        If Not IsNothing(context.Request.Form.GetValues("nickname")) Then
            Dim n As String = Trim(context.Request.Form("nickname"))
            ' An empty nickname clears the stored one. A non-empty nickname must pass both the
            ' maximum length check and CheckName.
            If String.IsNullOrEmpty(n) = False Then

                If n.Length > CInt(Container.Config("APPLICATION_NAME_MAX").Value) Then
                    context.Session("warntip") = "帐号太长或太短"
                    context.Session("succeedtip") = ""
                    context.Response.Redirect(Referrer("user_edit.aspx"), True)
                End If
                If Functions.Current.CheckName(n, "") = True Then
                    user.NickName = n
                Else
                    context.Session("warntip") = "昵称(用户名)必须是限定的字符组合"
                    context.Session("succeedtip") = ""
                    context.Response.Redirect(Referrer("user_edit.aspx"), True)
                End If
            Else
                user.NickName = String.Empty
            End If
        End If

        If Not IsNothing(context.Request.Form.GetValues("email")) Then
            Dim n As String = Trim(context.Request.Form("email"))
            ' Email has no empty branch, so an empty value goes straight to CheckEmail.
            If n.Length > CInt(Container.Config("APPLICATION_EMAIL_MAX").Value) Then
                context.Session("warntip") = "邮箱名称太长"
                context.Session("succeedtip") = ""
                context.Response.Redirect(Referrer("user_edit.aspx"), True)
            End If
            If Functions.Current.CheckEmail(n, "") = True Then
                user.Email = Trim(n)
            Else
                context.Session("warntip") = "请输入正确的邮箱名称"
                context.Session("succeedtip") = ""
                context.Response.Redirect(Referrer("user_edit.aspx"), True)
            End If
        End If

        If Not IsNothing(context.Request.Form.GetValues("homepage")) Then
            Dim n As String = Trim(context.Request.Form("homepage"))
            If String.IsNullOrEmpty(n) = False Then
                If Functions.Current.CheckUrl(n, "") = True Then
                    user.HomePage = n
                ElseIf Functions.Current.CheckUrl("http://" & n, "") = True Then
                    n = "http://" & n
                    user.HomePage = n
                Else
                    context.Session("warntip") = "请输入正确的主页名称"
                    context.Session("succeedtip") = ""
                    context.Response.Redirect(Referrer("user_edit.aspx"), True)
                End If
            Else
                user.HomePage = String.Empty
            End If

            ' The length check runs after the prefix is added. A 20-character entry that is
            ' accepted only with the prefix counts as 27 characters here.
            If n.Length > CInt(Container.Config("APPLICATION_URL_MAX").Value) Then
                context.Session("warntip") = "主页名称太长"
                context.Session("succeedtip") = ""
                context.Response.Redirect(Referrer("user_edit.aspx"), True)
            End If
        End If

        If Not IsNothing(context.Request.Form.GetValues("password")) Then
            Dim n As String = Trim(context.Request.Form("password"))
            ' An empty password leaves the stored one unchanged. String.Compare here is
            ' case-sensitive, and any nonzero result counts as a mismatch with the repassword
            ' field.
            If String.IsNullOrEmpty(n) = False Then

                If String.Compare(n, Trim(context.Request.Form("repassword"))) <> 0 Then
                    context.Session("warntip") = "请确认密码"
                    context.Session("succeedtip") = ""
                    context.Response.Redirect(Referrer("user_edit.aspx"), True)
                End If

                If n.Length < CInt(Container.Config("APPLICATION_PASSWORD_MIN").Value) Or n.Length > CInt(Container.Config("APPLICATION_PASSWORD_MAX").Value) Then
                    context.Session("warntip") = "密码太长或太短"
                    context.Session("succeedtip") = ""
                    context.Response.Redirect(Referrer("user_edit.aspx"), True)
                End If
                If Functions.Current.CheckPassWord(n, "") = True Then
                    user.Password = Trim(n)
                Else
                    context.Session("warntip") = "密码必须是限定的字符组合"
                    context.Session("succeedtip") = ""
                    context.Response.Redirect(Referrer("user_edit.aspx"), True)
                End If
            End If
        End If


        If Not IsNothing(context.Request.Form.GetValues("intro")) Then
            user.Intro = Trim(context.Request.Form("intro"))
        End If

        ' ModifiTime is stamped before InsertorUpdate writes the record.
        user.ModifiTime = DateTime.Now
        Container.GetUserList.InsertorUpdate(user)
        context.Session("succeedtip") = "帐号设置已更新"

        System_Terminate()
        context.Response.Redirect(Referrer("user_edit.aspx"), True)

    End Sub

End Class
End Namespace
