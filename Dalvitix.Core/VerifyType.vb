''' <summary>
''' 验证类型
''' </summary>
Public Enum VerifyType

    ''' <summary>
    ''' 不加密
    ''' </summary>
    Original

    ''' <summary>
    ''' MD5加密
    ''' </summary>
    MD5

    ''' <summary>
    ''' SHA1加密
    ''' </summary>
    SHA1

    ''' <summary>
    ''' SHA256加密
    ''' </summary>
    SHA256

    ''' <summary>
    ''' SHA512加密
    ''' </summary>
    SHA512

    ''' <summary>
    ''' Plain password, as the login form posts it.
    ''' </summary>
    Password = Original

    ''' <summary>
    ''' SHA256 of the password, as the login cookie holds it.
    ''' </summary>
    UserNamePasswordGUID = SHA256
End Enum
