' Defines the page form of a post and the abstract storage contract for pages. Page reuses Post's
' stored fields under page rules: an empty name falls back to the creation time, the slug loses
' regular-expression metacharacters and falls back to the GUID, and the template name lives in
' Note. Url fills a cloned placeholder table from the page's date, ID, GUID, slug and site host,
' then applies the "page_single" action pattern through GetUrlbyRegex. HrefName wraps that URL in
' an encoded anchor.
Imports System
Imports Dalvitix.Common

Public MustInherit Class Page
    Inherits Post

    Public Container As Container

    ''' <summary>
    ''' Post has its own Container field; assigning both keeps code in Page and in Post pointing at
    ''' the same container.
    ''' </summary>
    Public Sub New(ByVal Container As Container)
        MyBase.New(Container)
        Me.Container = Container
    End Sub

    ''' <summary>
    ''' Setting Nothing or "" stores CreateTime in the "g" format (short date and short time of the
    ''' current culture), so CreateTime should be set before Name.
    ''' </summary>
    Public Overrides Property Name() As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            If System.String.IsNullOrEmpty(value) Then
                value = CreateTime.ToString("g")
            End If
            MyBase.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Removes . $ ^ { } [ ] ( ) | * + ? and turns backslashes into forward slashes, so "C++
    ''' (notes)" becomes "C notes". If nothing is left, as with "..." or "()", the GUID string is
    ''' stored, so the slug is never empty; it feeds {%PostName%} in Url.
    ''' </summary>
    Public Overrides Property SlugName() As String
        Get
            Return MyBase.SlugName
        End Get
        Set(ByVal value As String)
            If Not System.String.IsNullOrEmpty(value) Then
                value = value.Replace(".", "")
                value = value.Replace("$", "")
                value = value.Replace("^", "")
                value = value.Replace("{", "")
                value = value.Replace("}", "")
                value = value.Replace("[", "")
                value = value.Replace("]", "")
                value = value.Replace("(", "")
                value = value.Replace(")", "")
                value = value.Replace("|", "")
                value = value.Replace("*", "")
                value = value.Replace("+", "")
                value = value.Replace("?", "")
                value = value.Replace("\", "/")
            End If
            If System.String.IsNullOrEmpty(value) Then
                value = GUID.ToString
            End If
            MyBase.SlugName = value
        End Set
    End Property

    ''' <summary>
    ''' Reads "page" whenever Note is empty, so every page resolves to some template name; setting
    ''' it overwrites Note.
    ''' </summary>
    Public Overridable Property Template() As String
        Get
            If Not System.String.IsNullOrEmpty(Note) Then
                Return Note
            End If
            Return "page"
        End Get
        Set(ByVal value As String)
            Note = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the whole Content, after Post's host and smiley conversions, not a shortened part.
    ''' </summary>
    Public Overridable ReadOnly Property Excerpt() As String
        Get
            Return System.String.Copy(Content)
        End Get
    End Property

    ''' <summary>
    ''' True only when CommentCount is 0; IsOneComment below likewise tests for exactly 1.
    ''' </summary>
    Public Overridable ReadOnly Property IsNoneComment() As Boolean
        Get
            If CommentCount = 0 Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IsOneComment() As Boolean
        Get
            If CommentCount = 1 Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Always PostType.Page, whatever Type value Post keeps in FType.
    ''' </summary>
    Public ReadOnly Property Type() As PostType
        Get
            Return PostType.Page
        End Get
    End Property

    Public Overridable ReadOnly Property HrefName() As String
        Get
            ' Both the URL and the name are XML-encoded, so quotes or angle brackets in a slug or
            ' title cannot break the attribute or the markup.
            Return System.String.Copy("<a href=""" & Functions.Current.XmlEncode(Url) & """>" & Functions.Current.XmlEncode(Name) & "</a>")
        End Get
    End Property

    Public Overrides ReadOnly Property Url() As String
        Get
            ' Cloned so the per-page values set below do not leak into the container's
            ' ActionSplitConfig.
            Dim config As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
            config.Item("{%SiteName%}").Value = Me.Container.Site.Name
            config.Item("{%Year%}").Value = Me.CreateTime.ToString("yyyy")
            config.Item("{%Month%}").Value = Me.CreateTime.ToString("MM")
            config.Item("{%Day%}").Value = Me.CreateTime.ToString("dd")
            config.Item("{%PostID%}").Value = Me.ID.ToString
            config.Item("{%PostGUID%}").Value = Me.GUID.ToString
            config.Item("{%PostName%}").Value = Me.SlugName
            ' {%PostName%} gets the raw slug and {%PostNameEncode%} the URL-encoded form; which
            ' one ends up in the URL depends on the page_single pattern.
            config.Item("{%PostNameEncode%}").Value = System.Web.HttpUtility.UrlEncode(Me.SlugName)
            config.Item("{%HostDirectory%}").Value = Me.Container.Site.Host
            Return Functions.Current.GetUrlbyRegex(Container.ActionConfig("page_single").Value, config)
        End Get
    End Property

End Class

''' <summary>
''' Storage contract for pages, like the one for posts plus a Load overload that takes a BasePost
''' and returns a Page.
''' </summary>
Public MustInherit Class PageList
    Inherits BaseList(Of Core.Page)

    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Int32) As Boolean

    Public MustOverride Overrides Function Del(ByVal GUID As System.Guid) As Boolean

    Public MustOverride Overrides Function Insert(ByVal Entry As Core.Page) As Boolean

    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Core.Page) As Boolean

    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean

    Public MustOverride Overrides Function Load(ByVal ID As Int32) As Core.Page

    Public MustOverride Overrides Function Load(ByVal ID As Int32, ByRef Entry As Core.Page) As Boolean

    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid) As Core.Page

    Public MustOverride Overloads Function Load(ByVal Post As BasePost) As Page

    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid, ByRef Entry As Core.Page) As Boolean

    Public MustOverride Overrides Function Update(ByVal ID As Int32, ByVal Entry As Core.Page) As Boolean

    Public MustOverride Overrides Function Update(ByVal GUID As System.Guid, ByVal Entry As Core.Page) As Boolean

End Class
