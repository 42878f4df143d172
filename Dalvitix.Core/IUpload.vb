''' <summary>
''' 上传文件接口定义
''' </summary>
Public Interface IUpload

#Region " 属性 "

    ''' <summary>
    ''' 编号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ID() As Integer

    ''' <summary>
    ''' GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property GUID() As Guid

    ''' <summary>
    ''' 是否禁用
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property IsDisable() As Boolean

    ''' <summary>
    ''' 是否未审核
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property IsUnaudited() As Boolean

    ''' <summary>
    ''' 是否删除
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property IsDelete() As Boolean

    ''' <summary>
    ''' 名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Name() As String

    ''' <summary>
    ''' 别名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property SlugName() As String

    ''' <summary>
    ''' 简介
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Intro() As String

    ''' <summary>
    ''' 内容
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Content() As String

    ''' <summary>
    ''' 备注
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Note() As String

    ''' <summary>
    ''' 创建时间
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property CreateTime() As DateTime

    ''' <summary>
    ''' 修改时间
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ModifiTime() As DateTime

    ''' <summary>
    ''' 父级GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ParentGUID() As Guid

    ''' <summary>
    ''' 站点GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property SiteGUID() As Guid

    ''' <summary>
    ''' 用户GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property UserGUID() As Guid

    ''' <summary>
    ''' 排序
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Order() As Integer

    ''' <summary>
    ''' 元数据
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Meta() As String

    ''' <summary>
    ''' 文件原始名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OriginalName() As String

    ''' <summary>
    ''' 缩略图的GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ThumbGUID() As Guid

    ''' <summary>
    ''' 文件内容类型
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ContentType() As String

    ''' <summary>
    ''' 是否是缩略图
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property IsThumb() As Boolean

    ''' <summary>
    ''' 文件类型
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Type() As UploadType

    ''' <summary>
    ''' 文件大小
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Size() As Integer

    ''' <summary>
    ''' 文章的GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property PostGUID() As Guid

    ''' <summary>
    ''' 查看次数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ViewCount() As Integer

    ''' <summary>
    ''' 下载次数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property DownloadCount() As Integer


#End Region

End Interface
