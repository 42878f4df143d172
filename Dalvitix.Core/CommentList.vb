Imports System.Collections.Generic
Imports System.Web

''' <summary>
''' Abstract storage contract for comments. Every operation is MustOverride, so a concrete subclass
''' supplies deletion, insertion, listing, loading and updating by ID or GUID.
''' </summary>
Public MustInherit Class CommentList
    Inherits BaseList(Of Comment)

    ''' <summary>
    ''' This class never assigns Container, so whoever creates the list must set it.
    ''' </summary>
    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Integer) As Boolean
    Public MustOverride Overrides Function Del(ByVal GUID As Guid) As Boolean
    Public MustOverride Overrides Function Insert(ByVal Entry As Comment) As Boolean
    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Comment) As Boolean
    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
    Public MustOverride Overrides Function Load(ByVal ID As Integer) As Comment
    ''' <summary>
    ''' This ByRef form reports success as a Boolean and returns the loaded comment through Entry.
    ''' </summary>
    Public MustOverride Overrides Function Load(ByVal ID As Integer, ByRef Entry As Comment) As Boolean
    Public MustOverride Overrides Function Load(ByVal GUID As Guid) As Comment
    Public MustOverride Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Comment) As Boolean
    Public MustOverride Overrides Function Update(ByVal ID As Integer, ByVal Entry As Comment) As Boolean
    Public MustOverride Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Comment) As Boolean
End Class
