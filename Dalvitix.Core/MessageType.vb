''' <summary>
''' 消息类型
''' </summary>
Public Enum MessageType

    ''' <summary>
    ''' 未知
    ''' </summary>
    Unknown = 0

    ''' <summary>
    ''' 留言、评论
    ''' </summary>
    Comment = 1

    ''' <summary>
    ''' 系统消息
    ''' </summary>
    SystemMessage = 2

    ''' <summary>
    ''' 朋友消息
    ''' </summary>
    FriendMessage = 4

    ''' <summary>
    ''' 隐藏（已删除、已屏蔽）
    ''' </summary>
    HideMessage = 8
End Enum
