''' <summary>
''' Base for the storage lists: Items holds the rows of the last List, PageBar their page links.
''' </summary>
Public MustInherit Class BaseList(Of T)
    Implements IOperate(Of T)

    Public Items As New List(Of T)
    Public PageBar As New BasePageBar

    Public MustOverride Function Load(ByVal ID As Integer) As T Implements IOperate(Of T).Load
    Public MustOverride Function Load(ByVal ID As Integer, ByRef Entry As T) As Boolean Implements IOperate(Of T).Load
    Public MustOverride Function Load(ByVal GUID As Guid) As T Implements IOperate(Of T).Load
    Public MustOverride Function Load(ByVal GUID As Guid, ByRef Entry As T) As Boolean Implements IOperate(Of T).Load
    Public MustOverride Function Del(ByVal ID As Integer) As Boolean Implements IOperate(Of T).Del
    Public MustOverride Function Del(ByVal GUID As Guid) As Boolean Implements IOperate(Of T).Del
    Public MustOverride Function Insert(ByVal Entry As T) As Boolean Implements IOperate(Of T).Insert
    Public MustOverride Function Update(ByVal ID As Integer, ByVal Entry As T) As Boolean Implements IOperate(Of T).Update
    Public MustOverride Function Update(ByVal GUID As Guid, ByVal Entry As T) As Boolean Implements IOperate(Of T).Update
    Public MustOverride Function InsertorUpdate(ByVal Entry As T) As Boolean Implements IOperate(Of T).InsertorUpdate
    Public MustOverride Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean Implements IOperate(Of T).List

    ''' <summary>
    ''' Pairs each name with the value at the same index and lists with them.
    ''' </summary>
    Public Overridable Function List(ByVal ParamName As String(), ByVal ParamValue As Object()) As Boolean Implements IOperate(Of T).List
        Dim Params As New Dictionary(Of String, Object)
        For i As Integer = 0 To ParamName.Length - 1
            Params(ParamName(i)) = ParamValue(i)
        Next
        Return List(Params)
    End Function

    ''' <summary>
    ''' Lists every row.
    ''' </summary>
    Public Overridable Function List() As Boolean Implements IOperate(Of T).List
        Return List(New Dictionary(Of String, Object))
    End Function
End Class
