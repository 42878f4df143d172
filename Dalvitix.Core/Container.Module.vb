Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    Public MustOverride Function NewModule() As [Module]

    Public MustOverride Function GetModuleList() As ModuleList

    ''' <summary>
    ''' The Modules overloads return every module, or find one by its IdName, its GUID or its
    ''' numeric ID.
    ''' </summary>
    Public MustOverride Function Modules() As List(Of [Module])

    Public MustOverride Function Modules(ByVal IdName As String) As [Module]

    Public MustOverride Function Modules(ByVal Guid As Guid) As [Module]

    Public MustOverride Function Modules(ByVal ID As Integer) As [Module]
#End Region

End Class
