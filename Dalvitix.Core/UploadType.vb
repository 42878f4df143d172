''' <summary>
''' 文件类型
''' </summary>
Public Enum UploadType

    ''' <summary>
    ''' 未知
    ''' </summary>
    Unknown

    ''' <summary>
    ''' 音频文件
    ''' </summary>
    Audio

    ''' <summary>
    ''' 视频文件
    ''' </summary>
    Movie

    ''' <summary>
    ''' 图片文件
    ''' </summary>
    Image

    ''' <summary>
    ''' Flash文件
    ''' </summary>
    Flash

    ''' <summary>
    ''' 压缩文件
    ''' </summary>
    Zip

    ''' <summary>
    ''' 文档文件
    ''' </summary>
    Document
End Enum
