' Holds a site's name and an in-memory set of name/value configuration items. It also declares the
' storage operations for lists of sites. SetConfig, GetConfig, DelConfig and Config all work on
' one private ItemConfig. Setting turns that collection into a single serialized string and back,
' so saving Setting is what carries the configuration between loads.
Imports Dalvitix.Common

Public MustInherit Class Site : Inherits BaseSite
    Public Host As String = String.Empty
    Public Container As Container
    Private FConfig As New ItemConfig(Of Item)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
    End Sub

#Region "SlugName和名称是大小写不敏感的，所以都转换为小写了。"
    ''' <summary>
    ''' Both directions lower-case, so "MyBlog" is stored and read as "myblog"; a Nothing value in
    ''' the setter throws because ToLower is called on it.
    ''' </summary>
    Public Overrides Property SlugName() As String
        Get
            Return MyBase.SlugName.ToLower
        End Get
        Set(ByVal value As String)
            MyBase.SlugName() = value.ToLower
        End Set
    End Property
#End Region

#Region "配置读取"
    ''' <summary>
    ''' 设置配置
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function SetConfig(ByVal name As String, ByVal value As String) As Boolean
        ' An existing name is updated in place rather than added again, so each name holds one
        ' item; True is returned in both branches.
        If FConfig.ContainsKey(name) Then
            FConfig(name).Value = value
        Else
            FConfig.Add(New Item(name, value))
        End If
        Return True
    End Function

    ''' <summary>
    ''' 获取系统配置
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetConfig(ByVal name As String) As String
        If FConfig.ContainsKey(name) Then
            Return FConfig(name).Value
        End If
        ' An unknown name gives Nothing rather than an empty string, so callers can tell a missing
        ' setting from one set to "".
        Return Nothing
    End Function
    ''' <summary>
    ''' 删除配置
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function DelConfig(ByVal name As String) As Boolean
        ' When the name is absent nothing is removed and the function ends without a Return,
        ' giving the Boolean default False.
        If FConfig.ContainsKey(name) Then
            FConfig.Remove(New Item(name, String.Empty))
            Return True
        End If
    End Function
    ''' <summary>
    ''' 获取所有配置
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property [Config]() As Dictionary(Of String, String)
        Get
            ' A new Dictionary is built on every read, so changing it does not touch FConfig;
            ' SetConfig is the way to change a value.
            Dim c As New Dictionary(Of String, String)
            For Each s As String In FConfig.Keys
                c.Add(FConfig(s).Name, FConfig(s).Value)
            Next
            Return c
        End Get
    End Property

    Public Overrides Property [Setting]() As String
        Get
            If FConfig.Count = 0 Then
                Return String.Empty
            Else
                Return FConfig.Serialize
            End If
        End Get
        Set(ByVal value As String)
            ' Only a non-empty string is applied, and it replaces the whole collection, so items
            ' absent from the string are dropped; an empty collection reads back as String.Empty
            ' and is ignored on write.
            If String.Compare(value, String.Empty) <> 0 Then
                FConfig = (New ItemConfig(Of Item)().LoadString(value))
            End If
        End Set
    End Property

#End Region

End Class

Public MustInherit Class SiteList : Inherits BaseList(Of Site)
    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Integer) As Boolean
    Public MustOverride Overrides Function Del(ByVal GUID As System.Guid) As Boolean
    Public MustOverride Overrides Function Insert(ByVal Entry As Site) As Boolean
    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Site) As Boolean
    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
    Public MustOverride Overrides Function Load(ByVal ID As Integer) As Site
    Public MustOverride Overrides Function Load(ByVal ID As Integer, ByRef Entry As Site) As Boolean
    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid) As Site
    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid, ByRef Entry As Site) As Boolean
    Public MustOverride Overrides Function Update(ByVal ID As Integer, ByVal Entry As Site) As Boolean
    Public MustOverride Overrides Function Update(ByVal GUID As System.Guid, ByVal Entry As Site) As Boolean
End Class
