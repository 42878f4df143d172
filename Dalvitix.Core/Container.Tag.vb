Imports System.Web
Imports Dalvitix.Common

Partial Public MustInherit Class Container

#Region "Functions"
    Public MustOverride Function NewTag() As Tag

    Public MustOverride Function GetTagList() As TagList

    Public MustOverride Function Tags() As List(Of Tag)

    ''' <summary>
    ''' Looks up a tag by name. AutoCreate is off by default; when set, it lets the implementation
    ''' create a tag for an unknown name.
    ''' </summary>
    Public MustOverride Function Tags(ByVal Name As String, Optional ByVal AutoCreate As Boolean = False) As Tag

    Public MustOverride Function Tags(ByVal Guid As Guid) As Tag

    Public MustOverride Function Tags(ByVal ID As Integer) As Tag
#End Region

End Class
