''' <summary>
''' Base for data containers; it counts queries per instance through AddQueryCount.
''' </summary>
Public MustInherit Class BaseContainer
    Implements IDisposable

    Private disposedValue As Boolean = False        ' 检测冗余的调用
    Private FQueryCount As Integer = 0

    Public Sub New()
        MyBase.New()
    End Sub

    '此 Code 添加 Visual Basic 正确实现可处置模式的功能。
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The base class holds nothing to release and only records that disposal happened.
        ' Subclasses override this to free their own resources.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' 查询次数
    ''' </summary>
    Public Overridable ReadOnly Property QueryCount() As Integer
        Get
            Return FQueryCount
        End Get
    End Property

    ''' <summary>
    ''' 添加查询次数
    ''' </summary>
    Public Overridable Sub AddQueryCount()
        Me.FQueryCount += 1
    End Sub


    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
