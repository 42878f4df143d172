''' <summary>
''' 模块类型
''' </summary>
Public Enum ModuleType

    ''' <summary>
    ''' 未知
    ''' </summary>
    Unknown

    ''' <summary>
    ''' 列表模块
    ''' </summary>
    List

    ''' <summary>
    ''' Html编辑器模块
    ''' </summary>
    HtmlArea
End Enum
