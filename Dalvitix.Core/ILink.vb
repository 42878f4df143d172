Imports System

''' <summary>
''' The first seventeen properties, ID through Meta, match IMember, IModule and ISite in name and
''' type. ILink adds ModuleGUID, IsHidden, IsWidget and IdName, then five String fields from Href to
''' Rel.
''' </summary>
Public Interface ILink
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
	''' <summary>
	''' The brackets only escape the identifier; callers use the property as Order.
	''' </summary>
	Property [Order]() As Integer
	Property Meta() As String
	Property ModuleGUID() As Guid
	Property IsHidden() As Boolean
	Property IsWidget() As Boolean
	Property IdName() As String
	Property Href() As String
	Property Target() As String
	Property Rss() As String
	Property Image() As String
	Property Rel() As String
End Interface
