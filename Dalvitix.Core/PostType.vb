''' <summary>
''' 文章、页面类型
''' </summary>
Public Enum PostType

    ''' <summary>
    ''' 未知
    ''' </summary>
    Unknown = 0

    ''' <summary>
    ''' 文章
    ''' </summary>
    Article = 1

    ''' <summary>
    ''' 页面
    ''' </summary>
    Page = 2

    ''' <summary>
    ''' 相册
    ''' </summary>
    Gallery = 4
End Enum
