Imports System.Data.SqlClient
Imports Dalvitix.Core
Imports Dalvitix.Common
Namespace Admin
''' <summary>
''' Handler that writes posted text over a file inside a theme's folder.
''' </summary>
Public Class Theme_Savefile
    Inherits BasePage
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()
        Me.CompressionPage()
        Me.CheckLogin(True)
        ' A file is written only when id loads a theme and both name and content are posted; every
        ' path still ends in a redirect.
        If IsNothing(context.Request.Form.GetValues("id")) = False Then
            Dim _theme As Theme = New Theme(Container)
            If _theme.Load(My.Computer.FileSystem.GetDirectoryInfo(Container.MapPath("~\themes\") & context.Request.Form("id"))) = True Then
                If IsNothing(context.Request.Form.GetValues("name")) = False AndAlso IsNothing(context.Request.Form.GetValues("content")) = False Then
                    ' crc must equal Container.GetHash of the posted name, and a mismatch goes to
                    ' ShowError.
                    If String.Compare(Container.GetHash(context.Request.Form("name")), context.Request.Form("crc")) <> 0 Then
                        Me.ShowError("文件路径错误")
                    End If
                    ' name is appended as it stands to FullDirectory, so it is a path relative to
                    ' the theme folder, such as "css\style.css".
                    Dim filePath As String = _theme.FullDirectory & context.Request.Form("name")
                    If IsInsideDirectory(_theme.FullDirectory, filePath) = False Then
                        Me.ShowError("文件路径错误")
                    Else
                        ' False means the file is replaced with the posted content, not appended
                        ' to.
                        My.Computer.FileSystem.WriteAllText(filePath, context.Request.Form("content"), False)
                        context.Session("succeedtip") = "文件保存成功"
                    End If
                End If
            End If
        End If
        Me.System_Terminate()
        context.Response.Redirect(Referrer("theme_list.aspx"), True)
    End Sub

    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments collapse before the compare. For
    ''' example, base C:\t\blue and file C:\t\blue\..\red\a.css resolve to C:\t\red\a.css and fail.
    ''' The trailing separator keeps a sibling such as C:\t\blue2 from passing. Case is ignored.
    ''' </summary>
    Private Shared Function IsInsideDirectory(ByVal baseDirectory As String, ByVal filePath As String) As Boolean
        Dim root As String = IO.Path.GetFullPath(baseDirectory)
        If Not root.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then root &= IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(filePath).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
End Namespace
