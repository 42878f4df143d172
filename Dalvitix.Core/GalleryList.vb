Imports System.Collections.Generic
Imports System.Web

''' <summary>
''' Abstract storage contract for galleries. It has the same create, read, update and delete shape
''' as the other lists, plus a Load from a BasePost.
''' </summary>
Public MustInherit Class GalleryList
    Inherits BaseList(Of Gallery)

    ''' <summary>
    ''' This class never assigns Container, so whoever creates the list must set it.
    ''' </summary>
    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Integer) As Boolean
    Public MustOverride Overrides Function Del(ByVal GUID As Guid) As Boolean
    Public MustOverride Overrides Function Insert(ByVal Entry As Gallery) As Boolean
    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Gallery) As Boolean
    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
    Public MustOverride Overrides Function Load(ByVal ID As Integer) As Gallery
    ''' <summary>
    ''' This ByRef form reports success as a Boolean and returns the gallery through Entry.
    ''' </summary>
    Public MustOverride Overrides Function Load(ByVal ID As Integer, ByRef Entry As Gallery) As Boolean
    Public MustOverride Overrides Function Load(ByVal GUID As Guid) As Gallery
    ''' <summary>
    ''' An extra overload, not an override: it loads the gallery that corresponds to a given
    ''' BasePost.
    ''' </summary>
    Public MustOverride Overloads Function Load(ByVal Post As BasePost) As Gallery
    Public MustOverride Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Gallery) As Boolean
    Public MustOverride Overrides Function Update(ByVal ID As Integer, ByVal Entry As Gallery) As Boolean
    Public MustOverride Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Gallery) As Boolean
End Class
