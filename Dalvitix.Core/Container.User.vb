Imports System.Collections.Generic
Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    Public MustOverride Function NewUser() As User

    Public MustOverride Function GetUserList() As UserList

    ''' <summary>
    ''' The Users overloads return every user, or one by GUID, ID or name. Verify and the comment
    ''' avatar depend on these lookups.
    ''' </summary>
    Public MustOverride Function Users() As List(Of User)

    Public MustOverride Function Users(ByVal Guid As Guid) As User

    Public MustOverride Function Users(ByVal ID As Integer) As User

    Public MustOverride Function Users(ByVal Name As String) As User

#End Region
End Class
