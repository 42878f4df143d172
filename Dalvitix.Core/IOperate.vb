Imports System.Collections.Generic

''' <summary>
''' Generic contract in which Load, Del and Update each come in an Integer ID form and a Guid form.
''' The ByRef Load overloads report success as a Boolean and pass the entry back through Entry.
''' </summary>
Public Interface IOperate(Of T)
	Function Load(ByVal ID As Integer) As T
	Function Load(ByVal ID As Integer, ByRef Entry As T) As Boolean
	Function Del(ByVal ID As Integer) As Boolean
	Function Load(ByVal GUID As Guid) As T
	Function Load(ByVal GUID As Guid, ByRef Entry As T) As Boolean
	Function Del(ByVal GUID As Guid) As Boolean
	Function Insert(ByVal Entry As T) As Boolean
	Function Update(ByVal ID As Integer, ByVal Entry As T) As Boolean
	Function Update(ByVal GUID As Guid, ByVal Entry As T) As Boolean
	Function InsertorUpdate(ByVal Entry As T) As Boolean
	''' <summary>
	''' Every List overload returns only a Boolean, so no rows come back through these signatures.
	''' </summary>
	Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
	Function List(ByVal ParamName As String(), ByVal ParamValue As Object()) As Boolean
	Function List() As Boolean
End Interface
