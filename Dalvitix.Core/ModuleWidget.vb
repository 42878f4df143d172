''' <summary>
''' 模块显示位置，一个模块可以定制显示在多个位置，可以重复
''' </summary>
<Flags()> _
Public Enum ModuleWidget
    ''' <summary>
    ''' Each value is a distinct bit, so positions combine with Or; None sets no bit.
    ''' </summary>
    None = 0    '            无任何值    0
    Widget = 1 '              0000 0001   1
    Widget2 = 2 '             0000 0010   2
    Widget3 = 4 '             0000 0100   4
    Widget4 = 8 '             0000 1000   8
    Widget5 = 16 '            0001 0000   16
End Enum
