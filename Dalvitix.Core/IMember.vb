Imports System

''' <summary>
''' Starts with the same seventeen shared properties as ILink, IModule and ISite. It then adds
''' account, profile and contact fields, and ends with three Integer counts.
''' </summary>
Public Interface IMember
	Property ID() As Integer
	Property GUID() As Guid
	Property IsDisable() As Boolean
	Property IsUnaudited() As Boolean
	Property IsDelete() As Boolean
	Property Name() As String
	Property SlugName() As String
	Property Intro() As String
	Property Content() As String
	Property Note() As String
	Property CreateTime() As DateTime
	Property ModifiTime() As DateTime
	Property ParentGUID() As Guid
	Property SiteGUID() As Guid
	Property UserGUID() As Guid
	Property [Order]() As Integer
	Property Meta() As String
	Property Role() As MemberRole
	''' <summary>
	''' The User class overrides this to lowercase the value on both set and get. Its digest
	''' properties hash that lowercase text.
	''' </summary>
	Property Password() As String
	Property Email() As String
	Property HomePage() As String
	Property NickName() As String
	Property Phone() As String
	Property Birthday() As DateTime
	Property Gender() As Byte
	Property Homeplace() As String
	Property Resideplace() As String
	Property Avatar() As String
	Property AvatarSize() As Integer
	Property QQ() As String
	Property MSN() As String
	Property GTalk() As String
	Property WangWang() As String
	Property BaiduHi() As String
	Property Skype() As String
	''' <summary>
	''' The three counts are plain Integer properties, and nothing in this interface keeps them in
	''' step with any list.
	''' </summary>
	Property PostCount() As Integer
	Property CommentCount() As Integer
	Property AttachmentCount() As Integer
End Interface
