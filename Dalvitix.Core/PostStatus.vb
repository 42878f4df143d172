''' <summary>
''' 文章、页面状态
''' </summary>
Public Enum PostStatus

    ''' <summary>
    ''' 未知
    ''' </summary>
    Unknown = 0

    ''' <summary>
    ''' 公开发布
    ''' </summary>
    [Public] = 1

    ''' <summary>
    ''' 私密文章
    ''' </summary>
    [Private] = 2

    ''' <summary>
    ''' 草稿
    ''' </summary>
    Draft = 4
End Enum
