''' <summary>
''' 主题接口定义
''' </summary>
''' <remarks>
'''     主题内容用于模板编译引擎编译使用
''' </remarks>
Public Interface ITheme
#Region " 属性 "

    ''' <summary>
    ''' 编号
    ''' </summary>
    ''' <remarks></remarks>
    Property ID() As Integer

    ''' <summary>
    ''' GUID
    ''' </summary>
    ''' <remarks></remarks>
    Property GUID() As Guid

    ''' <summary>
    ''' 是否禁用
    ''' </summary>
    ''' <remarks></remarks>
    Property IsDisable() As Boolean

    ''' <summary>
    ''' 是否未审核
    ''' </summary>
    ''' <remarks></remarks>
    Property IsUnaudited() As Boolean

    ''' <summary>
    ''' 是否删除
    ''' </summary>
    ''' <remarks></remarks>
    Property IsDelete() As Boolean

    ''' <summary>
    ''' 主题名称
    ''' </summary>
    ''' <remarks></remarks>
    Property Name() As String

    ''' <summary>
    ''' 别名
    ''' </summary>
    ''' <remarks></remarks>
    Property SlugName() As String

    ''' <summary>
    ''' 简介
    ''' </summary>
    ''' <remarks></remarks>
    Property Intro() As String

    ''' <summary>
    ''' 内容
    ''' </summary>
    ''' <remarks></remarks>
    Property Content() As String

    ''' <summary>
    ''' 备注
    ''' </summary>
    ''' <remarks></remarks>
    Property Note() As String

    ''' <summary>
    ''' 创建时间
    ''' </summary>
    ''' <remarks></remarks>
    Property CreateTime() As DateTime

    ''' <summary>
    ''' 修改时间
    ''' </summary>
    ''' <remarks></remarks>
    Property ModifiTime() As DateTime

    ''' <summary>
    ''' 父级GUID
    ''' </summary>
    ''' <remarks></remarks>
    Property ParentGUID() As Guid

    ''' <summary>
    ''' 站点GUID
    ''' </summary>
    ''' <remarks></remarks>
    Property SiteGUID() As Guid

    ''' <summary>
    ''' 用户GUID
    ''' </summary>
    ''' <remarks></remarks>
    Property UserGUID() As Guid

    ''' <summary>
    ''' 排序
    ''' </summary>
    ''' <remarks></remarks>
    Property Order() As Integer

    ''' <summary>
    ''' 元数据
    ''' </summary>
    ''' <remarks></remarks>
    Property Meta() As String

    ''' <summary>
    ''' 主题截屏
    ''' </summary>
    ''' <remarks></remarks>
    Property ScreenShot() As String

    ''' <summary>
    ''' 主题作者名称
    ''' </summary>
    ''' <remarks></remarks>
    Property Author() As String

    ''' <summary>
    ''' 主题作者邮箱
    ''' </summary>
    ''' <remarks></remarks>
    Property AuthorEmail() As String

    ''' <summary>
    ''' 主题作者URL
    ''' </summary>
    ''' <remarks></remarks>
    Property AuthorUrl() As String

    ''' <summary>
    ''' 主题发布方
    ''' </summary>
    ''' <remarks></remarks>
    Property Publish() As String

    ''' <summary>
    ''' 主题源
    ''' </summary>
    ''' <remarks></remarks>
    Property Source() As String

    ''' <summary>
    ''' 主题SourceURL
    ''' </summary>
    ''' <remarks></remarks>
    Property SourceUrl() As String

    ''' <summary>
    ''' 版本号
    ''' </summary>
    ''' <remarks></remarks>
    Property Version() As String

#End Region
End Interface
