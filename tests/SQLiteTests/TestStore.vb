Imports Dalvitix.Core.SQLite

''' <summary>
''' The provider with ~/ mapped to a folder of its own, as there is no web host in the tests.
''' Install makes a fresh database there the way install.aspx does.
''' </summary>
Public Class TestStore
    Inherits Dalvitix.Core.SQLite.Container

    Public ReadOnly Root As String

    Public Sub New(ByVal Root As String)
        Me.Root = Root
    End Sub

    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        Return IO.Path.Combine(Root, virtualPath.TrimStart("~"c, "/"c, "\"c))
    End Function

    ''' <summary>
    ''' Creates and seeds a database with the account "admin" / "secret1", then opens it.
    ''' </summary>
    Public Shared Function Install() As TestStore
        Dim root = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "App_Data"))
        Dim installer As New TestStore(root)
        CreateDataBase(installer.MapPath("~/App_Data/dalvitix.db"))
        installer.Initialize()
        installer.InitializeDB("Test Blog", "Hello Dalvitix.", "admin", "secret1", "")
        installer.Terminate()
        installer.Dispose()
        Install = New TestStore(root)
        Install.Initialize()
    End Function

    ''' <summary>
    ''' Another container over the same database.
    ''' </summary>
    Public Function Reopen() As TestStore
        Reopen = New TestStore(Root)
        Reopen.Initialize()
    End Function
End Class
