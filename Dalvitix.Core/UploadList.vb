Imports System.Collections.Generic

''' <summary>
''' Fixes BaseList's item type to Upload. Every derived class must supply both key forms of Del,
''' Load and Update, plus Insert, InsertorUpdate and the Dictionary form of List.
''' </summary>
Public MustInherit Class UploadList
	Inherits BaseList(Of Dalvitix.Core.Upload)

	Public Container As Dalvitix.Core.Container

	Public MustOverride Overrides Function Del(ByVal ID As Integer) As Boolean
	Public MustOverride Overrides Function Del(ByVal GUID As Guid) As Boolean
	Public MustOverride Overrides Function Insert(ByVal Entry As Upload) As Boolean
	Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Upload) As Boolean
	Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
	Public MustOverride Overrides Function Load(ByVal ID As Integer) As Upload
	Public MustOverride Overrides Function Load(ByVal ID As Integer, ByRef Entry As Upload) As Boolean
	''' <summary>
	''' Upload's OriginalLink, ThumbLink, OriginalUrl and ThumbUrl treat a Nothing result from a
	''' GUID Load as no related upload and return an empty string.
	''' </summary>
	Public MustOverride Overrides Function Load(ByVal GUID As Guid) As Upload
	Public MustOverride Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Upload) As Boolean
	Public MustOverride Overrides Function Update(ByVal ID As Integer, ByVal Entry As Upload) As Boolean
	Public MustOverride Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Upload) As Boolean
End Class
