''' <summary>
''' Declares a record with the seventeen fields shared with ILink, IMember and ISite, followed by a
''' ModuleType, five Boolean flags, an IdName string and an Integer Widget.
''' </summary>
Public Interface IModule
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
	''' <summary>
	''' The brackets only escape the identifier; callers use the property as Type.
	''' </summary>
	Property [Type]() As ModuleType
	Property IsHidden() As Boolean
	Property IsHideTitle() As Boolean
	Property IsSystem() As Boolean
	Property IsAuto() As Boolean
	Property IsLock() As Boolean
	Property IdName() As String
	Property Widget() As Integer
End Interface
