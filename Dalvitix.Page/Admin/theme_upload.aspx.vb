Imports System.Data.SqlClient
Imports System.IO
Imports Dalvitix.Core
Imports Dalvitix.Common
Namespace Admin
''' <summary>
''' Handler that installs an uploaded theme package, asking for confirmation first when a folder
''' with the same slug already exists.
''' </summary>
Public Class Theme_Upload
    Inherits BasePage
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Me.System_Initialize()

        Me.CheckLogin(True)

        Dim _theme As Theme = New Theme(Container)
        Dim _existingTheme As Theme = New Theme(Container)
        Dim _installed As Boolean = False
        ' Confirm step: the bytes stored in Session("dti") on the first pass are loaded with True,
        ' and the session copy is removed whether or not the load succeeds.
        If IsNothing(context.Request.QueryString("confirm")) = False Then

            _installed = _theme.Load(context.Session("dti"), True)
            context.Session.Remove("dti")

        Else
            ' This first Load passes False; only the Load calls that pass True set _installed.
            If _theme.Load(context.Request.Files.Item("dti").InputStream, False) Then
                ' An existing folder with the uploaded package's slug leads to the overwrite
                ' prompt instead of an install.
                If _existingTheme.Load(My.Computer.FileSystem.GetDirectoryInfo(Container.MapPath("~\themes\") & _theme.SlugName)) = True Then
                    If IsNothing(context.Request.QueryString.GetValues("confirm")) = True Then
                        Dim uploadStream As IO.Stream = context.Request.Files.Item("dti").InputStream
                        Dim contentLength As Integer = uploadStream.Length
                        Dim _bytes As Byte()

                        ' The first Load has already read from the stream, so it is rewound before
                        ' its bytes are copied into the session.
                        uploadStream.Seek(0, IO.SeekOrigin.Begin)

                        ' The upper bound is Length - 1, giving exactly Length bytes; a 2048-byte
                        ' upload uses indexes 0 to 2047.
                        ReDim _bytes(contentLength - 1)
                        uploadStream.Read(_bytes, 0, contentLength)
                        context.Session.Add("dti", _bytes)
                        context.Response.Write("主题已存在,是否要覆盖?")
                        Me.ShowError("主题已存在,是否要覆盖?<p><a href=""?confirm=ok"">我知道了</a></p>")
                    End If
                Else
                    _installed = _theme.Load(context.Request.Files.Item("dti").InputStream, True)
                End If
            End If
        End If


        ' _installed stays False unless a Load with True returned True.
        If _installed Then
            context.Session("succeedtip") = "主题上传成功"
        Else
            context.Session("warntip") = "主题上传失败"
        End If
        Me.System_Terminate()
        context.Response.Redirect("theme_list.aspx", True)
    End Sub

End Class
End Namespace
