''' <summary>
''' Base for site members: every IMember column behind an overridable property.
''' </summary>
Public MustInherit Class BaseUser
    Inherits BaseEntry
    Implements IMember

    ''' <summary>
    ''' ID starts at 0 and GUID at Guid.Empty, since neither an initializer nor the constructor sets
    ''' them.
    ''' </summary>
    Public Overridable Property ID As Integer Implements IMember.ID
    Public Overridable Property GUID As Guid Implements IMember.GUID
    ''' <summary>
    ''' All three flags start as False on a new instance.
    ''' </summary>
    Public Overridable Property IsDisable As Boolean Implements IMember.IsDisable
    Public Overridable Property IsUnaudited As Boolean Implements IMember.IsUnaudited
    Public Overridable Property IsDelete As Boolean Implements IMember.IsDelete
    Public Overridable Property Name As String Implements IMember.Name
    Public Overridable Property SlugName As String Implements IMember.SlugName
    Public Overridable Property Intro As String Implements IMember.Intro
    Public Overridable Property Content As String Implements IMember.Content
    Public Overridable Property Note As String Implements IMember.Note
    ''' <summary>
    ''' The Date properties here and Birthday start at Date.MinValue, because the constructor leaves
    ''' them unset.
    ''' </summary>
    Public Overridable Property CreateTime As Date Implements IMember.CreateTime
    Public Overridable Property ModifiTime As Date Implements IMember.ModifiTime
    ''' <summary>
    ''' ParentGUID, SiteGUID and UserGUID hold Guid.Empty until they are assigned.
    ''' </summary>
    Public Overridable Property ParentGUID As Guid Implements IMember.ParentGUID
    Public Overridable Property SiteGUID As Guid Implements IMember.SiteGUID
    Public Overridable Property UserGUID As Guid Implements IMember.UserGUID
    ''' <summary>
    ''' The brackets escape Order, which VB treats as a query keyword; code that reads the property
    ''' can still write x.Order without them.
    ''' </summary>
    Public Overridable Property [Order] As Integer Implements IMember.Order
    Public Overridable Property Meta As String Implements IMember.Meta
    ''' <summary>
    ''' An unset Role holds the enum value 0, the default for any enum field.
    ''' </summary>
    Public Overridable Property Role As MemberRole Implements IMember.Role
    Public Overridable Property Password As String Implements IMember.Password
    Public Overridable Property Email As String Implements IMember.Email
    Public Overridable Property HomePage As String Implements IMember.HomePage
    Public Overridable Property NickName As String Implements IMember.NickName
    Public Overridable Property Phone As String Implements IMember.Phone
    Public Overridable Property Birthday As Date Implements IMember.Birthday
    ''' <summary>
    ''' Byte keeps Gender between 0 and 255, and converting a larger or negative number to Byte
    ''' raises OverflowException.
    ''' </summary>
    Public Overridable Property Gender As Byte Implements IMember.Gender
    Public Overridable Property Homeplace As String Implements IMember.Homeplace
    Public Overridable Property Resideplace As String Implements IMember.Resideplace
    Public Overridable Property Avatar As String Implements IMember.Avatar
    Public Overridable Property AvatarSize As Integer Implements IMember.AvatarSize
    Public Overridable Property QQ As String Implements IMember.QQ
    Public Overridable Property MSN As String Implements IMember.MSN
    Public Overridable Property GTalk As String Implements IMember.GTalk
    Public Overridable Property WangWang As String Implements IMember.WangWang
    Public Overridable Property BaiduHi As String Implements IMember.BaiduHi
    Public Overridable Property Skype As String Implements IMember.Skype
    ''' <summary>
    ''' These counts are stored numbers that start at 0, and nothing in this class recomputes them.
    ''' </summary>
    Public Overridable Property PostCount As Integer Implements IMember.PostCount
    Public Overridable Property CommentCount As Integer Implements IMember.CommentCount
    Public Overridable Property AttachmentCount As Integer Implements IMember.AttachmentCount

    ''' <summary>
    ''' Strings start empty; the backing fields are set directly, so no override runs here.
    ''' </summary>
    Public Sub New()
        ' All twenty String properties declared above are set here, so none of them reads as
        ' Nothing on a new instance; the other properties keep their type defaults.
        _Name = String.Empty
        _SlugName = String.Empty
        _Intro = String.Empty
        _Content = String.Empty
        _Note = String.Empty
        _Meta = String.Empty
        _Password = String.Empty
        _Email = String.Empty
        _HomePage = String.Empty
        _NickName = String.Empty
        _Phone = String.Empty
        _Homeplace = String.Empty
        _Resideplace = String.Empty
        _Avatar = String.Empty
        _QQ = String.Empty
        _MSN = String.Empty
        _GTalk = String.Empty
        _WangWang = String.Empty
        _BaiduHi = String.Empty
        _Skype = String.Empty
    End Sub
End Class
