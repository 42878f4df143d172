' Common base for stored entries: it holds a reference to the owning BaseContainer, a MetaItem
' configuration for extra metadata, and a read-only Url that subclasses override. Clone gives a
' shallow member copy.
Imports Dalvitix.Common

Public MustInherit Class BaseEntry
    Implements ICloneable
    ''' <summary>
    ''' 参照实体
    ''' </summary>
    Public Container As BaseContainer

    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies fields shallowly, so the clone shares MetaItem and Container with
        ' the original.
        Return Me.MemberwiseClone
    End Function

    Public Sub New()
        MyBase.New()
    End Sub
    Private FMetaItem As New ItemConfig(Of Common.Item)

    Public Overridable Property MetaItem() As ItemConfig(Of Common.Item)
        Get
            Return FMetaItem
        End Get
        Set(ByVal value As ItemConfig(Of Common.Item))
            FMetaItem = value
        End Set
    End Property

    ''' <summary>
    ''' 路径
    ''' </summary>
    Private FUrl As String = String.Empty
    ''' <summary>
    ''' FUrl is never assigned in this class, so this returns an empty string unless a subclass
    ''' overrides Url.
    ''' </summary>
    Public Overridable ReadOnly Property Url() As String
        Get
            Return FUrl
        End Get
    End Property


End Class
