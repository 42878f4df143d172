' Copies the site database to a dated copy in App_Data, reports the new file name through the
' session, then redirects back.
Imports Dalvitix.Common


Namespace Admin
Public Class Site_Backup
    Inherits BasePage

    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

        Dim fileName As String = String.Empty
        Dim fileNameBackup As String = String.Empty


        Call Me.System_Initialize()
        Call Me.CheckLogin(True)


        fileName = Me.Container.MapPath("~\App_Data\dalvitix.db")
        ' The name holds only the day, so a second backup on the same day replaces the first,
        ' because CopyFile is told to overwrite.
        fileNameBackup = Me.Container.MapPath("~\App_Data\dalvitix_" & DateTime.Now.ToString("yyyyMMdd") & ".db")

        Call Me.System_Terminate()

        My.Computer.FileSystem.CopyFile(fileName, fileNameBackup, True)
        context.Session("succeedtip") = "数据库已备份为dalvitix_" & DateTime.Now.ToString("yyyyMMdd") & ".db"
        context.Response.Redirect(Referrer("site_setting.aspx"), True)

    End Sub

End Class
End Namespace
