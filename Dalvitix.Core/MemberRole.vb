''' <summary>
''' 站点用户角色
''' </summary>
Public Enum MemberRole
    ''' <summary>
    ''' 未知
    ''' </summary>
    Unknown = 0

    ''' <summary>
    ''' 管理员
    ''' </summary>
    Administrator = 1

    ''' <summary>
    ''' 队友
    ''' </summary>
    Teammate = 2

    ''' <summary>
    ''' 贡献者
    ''' </summary>
    Contributor = 4

    ''' <summary>
    ''' 观察者
    ''' </summary>
    Observer = 8

    ''' <summary>
    ''' 客户
    ''' </summary>
    Guest = 16
End Enum
