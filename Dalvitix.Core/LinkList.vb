Imports System.Collections.Generic

''' <summary>
''' Abstract storage contract for links. Every operation is MustOverride, so a concrete subclass
''' supplies deletion, insertion, listing, loading and updating by ID or GUID.
''' </summary>
Public MustInherit Class LinkList
    Inherits BaseList(Of Link)

    ''' <summary>
    ''' This class never assigns Container, so whoever creates the list must set it.
    ''' </summary>
    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Integer) As Boolean
    Public MustOverride Overrides Function Del(ByVal GUID As Guid) As Boolean
    Public MustOverride Overrides Function Insert(ByVal Entry As Link) As Boolean
    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Link) As Boolean
    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
    Public MustOverride Overrides Function Load(ByVal ID As Integer) As Link
    ''' <summary>
    ''' This ByRef form reports success as a Boolean and returns the link through Entry.
    ''' </summary>
    Public MustOverride Overrides Function Load(ByVal ID As Integer, ByRef Entry As Link) As Boolean
    Public MustOverride Overrides Function Load(ByVal GUID As Guid) As Link
    Public MustOverride Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Link) As Boolean
    Public MustOverride Overrides Function Update(ByVal ID As Integer, ByVal Entry As Link) As Boolean
    Public MustOverride Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Link) As Boolean

End Class
