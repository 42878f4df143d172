' Stores the common fields of a linkable item, such as identity, ownership, timestamps, status
' flags and link attributes, and implements ILink over them with overridable properties. Nearly
' every property simply reads and writes its private backing field, so subclasses such as Article
' can override a single property to add normalisation or fallbacks. Meta is the exception: it
' converts between a serialized string and the MetaItem configuration inherited from BaseEntry,
' and MetaItem is the copy the getter serializes. A new instance starts with empty strings,
' Guid.Empty GUIDs, DateTime.MinValue dates, zero numbers and False flags.
Imports Dalvitix.Common

Public MustInherit Class BaseLink
    Inherits BaseEntry
    Implements ILink

#Region "属性"

    ''' <summary>
    ''' String fields start as String.Empty, so a fresh instance returns empty strings rather than
    ''' Nothing from its getters.
    ''' </summary>
    Private FSlugName As String = String.Empty
    Private FContent As String = String.Empty
    ''' <summary>
    ''' Dates start at DateTime.MinValue until set; Article builds its URL date parts and its
    ''' fallback title from CreateTime.
    ''' </summary>
    Private FCreateTime As Date
    ''' <summary>
    ''' Integer identifier used together with GUID; ArticleList offers load, update and delete by
    ''' either one.
    ''' </summary>
    Private FID As Integer
    Private FIntro As String = String.Empty
    Private FIsDelete As Boolean
    Private FIsDisable As Boolean
    Private FIsUnaudited As Boolean
    Private FModifiTime As Date
    Private FName As String = String.Empty
    Private FNote As String = String.Empty
    ''' <summary>
    ''' GUID fields start as Guid.Empty; Article's Tag getter treats that value as no tag.
    ''' </summary>
    Private FParentGUID As Guid
    Private FSiteGUID As Guid
    Private FUserGUID As Guid
    Private FGUID As Guid
    ''' <summary>
    ''' Cache for the serialized metadata; the Meta getter rewrites it from MetaItem on every read,
    ''' so MetaItem holds the actual data.
    ''' </summary>
    Private FMeta As String = String.Empty
    Private FOrder As Integer
    Private FIdName As String = String.Empty
    Private FIsHidden As Boolean
    Private FModuleGUID As Guid
    Private FRss As String = String.Empty
    Private FHref As String = String.Empty
    Private FImage As String = String.Empty
    Private FRel As String = String.Empty
    Private FIsWidget As Boolean
    Private FTarget As String = String.Empty
#End Region

#Region "接口"


    ''' <summary>
    ''' 文章短名
    ''' </summary>
    Public Overridable Property SlugName() As String Implements ILink.SlugName
        Get
            ' Article places this value in its URL under the {%PostName%} placeholder.
            Return FSlugName
        End Get
        Set(ByVal value As String)
            FSlugName = value
        End Set
    End Property

    ''' <summary>
    ''' 文章内容
    ''' </summary>
    Public Overridable Property Content() As String Implements ILink.Content
        Get
            ' Article overrides Content so that at most one more-marker survives when a value is
            ' assigned.
            Return FContent
        End Get
        Set(ByVal value As String)
            FContent = value
        End Set
    End Property


    ''' <summary>
    ''' 创建时间
    ''' </summary>
    Public Overridable Property CreateTime() As Date Implements ILink.CreateTime
        Get
            Return FCreateTime
        End Get
        Set(ByVal value As Date)
            FCreateTime = value
        End Set
    End Property

    ''' <summary>
    ''' 编号
    ''' </summary>
    Public Overridable Property ID() As Integer Implements ILink.ID
        Get
            ' Article places this number in its URL under {%PostID%}.
            Return FID
        End Get
        Set(ByVal value As Integer)
            FID = value
        End Set
    End Property


    ''' <summary>
    ''' 简介
    ''' </summary>
    Public Overridable Property Intro() As String Implements ILink.Intro
        Get
            Return FIntro
        End Get
        Set(ByVal value As String)
            FIntro = value
        End Set
    End Property

    ''' <summary>
    ''' 是否删除
    ''' </summary>
    Public Overridable Property IsDelete() As Boolean Implements ILink.IsDelete
        Get
            Return FIsDelete
        End Get
        Set(ByVal value As Boolean)
            FIsDelete = value
        End Set
    End Property


    ''' <summary>
    ''' 是否禁用
    ''' </summary>
    Public Overridable Property IsDisable() As Boolean Implements ILink.IsDisable
        Get
            Return FIsDisable
        End Get
        Set(ByVal value As Boolean)
            FIsDisable = value
        End Set
    End Property

    ''' <summary>
    ''' 是否待审
    ''' </summary>
    Public Overridable Property IsUnaudited() As Boolean Implements ILink.IsUnaudited
        Get
            Return FIsUnaudited
        End Get
        Set(ByVal value As Boolean)
            FIsUnaudited = value
        End Set
    End Property

    ''' <summary>
    ''' 修改时间
    ''' </summary>
    Public Overridable Property ModifiTime() As DateTime Implements ILink.ModifiTime
        Get
            Return FModifiTime
        End Get
        Set(ByVal value As DateTime)
            FModifiTime = value
        End Set
    End Property


    ''' <summary>
    ''' 标题
    ''' </summary>
    Public Overridable Property Name() As String Implements ILink.Name
        Get
            ' Article overrides Name to fall back to the formatted creation time when given an
            ' empty title.
            Return FName
        End Get
        Set(ByVal value As String)
            FName = value
        End Set
    End Property

    ''' <summary>
    ''' 注记
    ''' </summary>
    Public Overridable Property Note() As String Implements ILink.Note
        Get
            ' Article reuses Note as the storage for its password.
            Return FNote
        End Get
        Set(ByVal value As String)
            FNote = value
        End Set
    End Property

    ''' <summary>
    ''' 上级编号
    ''' </summary>
    Public Overridable Property ParentGUID() As Guid Implements ILink.ParentGUID
        Get
            Return FParentGUID
        End Get
        Set(ByVal value As Guid)
            FParentGUID = value
        End Set
    End Property

    ''' <summary>
    ''' 所属网站
    ''' </summary>
    Public Overridable Property SiteGUID() As Guid Implements ILink.SiteGUID
        Get
            Return FSiteGUID
        End Get
        Set(ByVal value As Guid)
            FSiteGUID = value
        End Set
    End Property


    ''' <summary>
    ''' 用户编号
    ''' </summary>
    Public Overridable Property UserGUID() As Guid Implements ILink.UserGUID
        Get
            Return FUserGUID
        End Get
        Set(ByVal value As Guid)
            FUserGUID = value
        End Set
    End Property

    ''' <summary>
    ''' 编号
    ''' </summary>
    Public Overridable Property GUID() As Guid Implements ILink.GUID
        Get
            ' Article places this value in its URL under {%PostGUID%}.
            Return FGUID
        End Get
        Set(ByVal value As Guid)
            FGUID = value
        End Set
    End Property

    ''' <summary>
    ''' 元数据
    ''' </summary>
    Public Overridable Property Meta() As String Implements ILink.Meta
        Get
            ' An empty MetaItem reads as an empty string, which the setter turns back into an
            ' empty configuration.
            If MetaItem.Count = 0 Then
                FMeta = String.Empty
            Else
                ' Serializes the current MetaItem on every read, so changes made directly to
                ' MetaItem appear here, and the text may differ from the last string assigned.
                FMeta = MetaItem.Serialize
            End If

            Return FMeta
        End Get
        Set(ByVal value As String)
            ' Setting an empty string or Nothing clears MetaItem. A non-empty value replaces
            ' MetaItem with a newly parsed config.
            FMeta = value
            If Not String.IsNullOrEmpty(FMeta) Then
                ' LoadString parses the text into a fresh configuration, and its result replaces
                ' MetaItem, dropping any earlier metadata entries.
                MetaItem = New ItemConfig(Of Common.Item)().LoadString(FMeta)
            Else
                MetaItem = New ItemConfig(Of Common.Item)()
            End If

        End Set
    End Property


    ''' <summary>
    ''' 排序
    ''' </summary>
    Public Overridable Property Order() As Integer Implements ILink.Order
        Get
            Return FOrder
        End Get
        Set(ByVal value As Integer)
            ' Ordering value for the item, zero until set.
            FOrder = value
        End Set
    End Property

    ''' <summary>
    ''' 编号名
    ''' </summary>
    Public Overridable Property IdName() As String Implements ILink.IdName
        Get
            ' Identifier name kept as plain text and stored as given.
            Return FIdName
        End Get
        Set(ByVal value As String)
            FIdName = value
        End Set
    End Property

    ''' <summary>
    ''' 是否隐藏
    ''' </summary>
    Public Overridable Property IsHidden() As Boolean Implements ILink.IsHidden
        Get
            Return FIsHidden
        End Get
        Set(ByVal value As Boolean)
            FIsHidden = value
        End Set
    End Property

    ''' <summary>
    ''' 模块编号
    ''' </summary>
    Public Overridable Property ModuleGUID() As Guid Implements ILink.ModuleGUID
        Get
            Return FModuleGUID
        End Get
        Set(ByVal value As Guid)
            FModuleGUID = value
        End Set
    End Property

    ''' <summary>
    ''' Rss
    ''' </summary>
    Public Overridable Property Rss() As String Implements ILink.Rss
        Get
            Return FRss

        End Get
        Set(ByVal value As String)
            FRss = value
        End Set
    End Property


    ''' <summary>
    ''' 链接
    ''' </summary>
    Public Overridable Property Href() As String Implements ILink.Href
        Get
            Return FHref
        End Get
        Set(ByVal value As String)
            ' Link target text; stored and returned as given, with no encoding or validation.
            FHref = value
        End Set
    End Property

    ''' <summary>
    ''' 图片
    ''' </summary>
    Public Overridable Property Image() As String Implements ILink.Image
        Get
            Return FImage
        End Get
        Set(ByVal value As String)
            FImage = value
        End Set
    End Property


    ''' <summary>
    ''' 关系
    ''' </summary>
    Public Overridable Property Rel() As String Implements ILink.Rel
        Get
            Return FRel
        End Get
        Set(ByVal value As String)
            FRel = value
        End Set
    End Property

    ''' <summary>
    ''' 是否挂件
    ''' </summary>
    Public Overridable Property IsWidget() As Boolean Implements ILink.IsWidget
        Get
            Return FIsWidget
        End Get
        Set(ByVal value As Boolean)
            FIsWidget = value
        End Set
    End Property

    ''' <summary>
    ''' 目标窗口
    ''' </summary>
    Public Overridable Property Target() As String Implements ILink.Target
        Get
            Return FTarget
        End Get
        Set(ByVal value As String)
            ' Target window name for the link, stored as given.
            FTarget = value
        End Set
    End Property

#End Region



End Class
