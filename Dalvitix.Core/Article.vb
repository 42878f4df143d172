' Models a blog article on top of Post, keeping the owning Container for lookups, previous, next
' and related links, and a list of tag GUIDs. Tags are stored as GUIDs and exposed as a
' pipe-joined string through Tag, while JoinTags and the Href properties resolve each GUID through
' the container's Tags and Catalogs collections. The Content setter leaves at most one more-marker
' for Excerpt and IsExcerpt to split on. Url fills a cloned template from the article's date, ID,
' GUID and slug. CheckPassword replaces Name and Content with a password form when the given
' password does not match the one kept in Note. ArticleList declares the storage operations a
' concrete article list must supply.
Imports Dalvitix.Common
Imports Dalvitix.Common.ExtensionMethods.StringExtensionMethods

Partial Public MustInherit Class Article
    Inherits Post

#Region "属性"

    ''' <summary>
    ''' Typed container set by the constructor; Url, JoinTags, HrefTagsName and HrefCatalogName all
    ''' read it, so it must hold the site, tag, catalog and URL configuration before those members
    ''' are used.
    ''' </summary>
    Public Container As Container
    Public PreviousLink As Link = Nothing
    Public NextLink As Link = Nothing
    ''' <summary>
    ''' Related links; IsRelate is True only while this list has at least one entry.
    ''' </summary>
    Public Relatelink As New List(Of Link)
    ''' <summary>
    ''' Backing list shared by TagsGUID and Tag; the Tag setter clears this same list object in
    ''' place rather than replacing it.
    ''' </summary>
    Private FTagsGUID As New List(Of Guid)

#End Region

#Region "声明"
    '实例化
    Public Sub New(ByVal Container As Container)
        ' The container goes to the base constructor and is also stored in the typed field above,
        ' so both see the same object.
        MyBase.New(Container)
        Me.Container = Container
    End Sub
#End Region

#Region "计算"
    ''' <summary>
    ''' 是否有上一篇
    ''' </summary>
    Public Overridable ReadOnly Property IsHasPrevious() As Boolean
        Get
            ' When PreviousLink is Nothing the getter ends without a Return and VB yields the
            ' Boolean default False; IsHasNext, IsRelate, IsExcerpt and the IsNone/IsOne checks
            ' work the same way.
            If Not IsNothing(PreviousLink) Then
                Return True
            End If
        End Get
    End Property


    ''' <summary>
    ''' 是否有下一篇
    ''' </summary>
    Public Overridable ReadOnly Property IsHasNext() As Boolean
        Get
            If Not IsNothing(NextLink) Then
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' 是否有相关文章
    ''' </summary>
    Public Overridable ReadOnly Property IsRelate() As Boolean
        Get
            If Me.Relatelink.Count > 0 Then
                Return True
            End If
        End Get
    End Property


    ''' <summary>
    ''' 标签GUID列表
    ''' </summary>
    Public Overridable Property TagsGUID() As List(Of Guid)
        Get
            Return Me.FTagsGUID
        End Get
        Set(ByVal value As List(Of Guid))
            Me.FTagsGUID = value
        End Set
    End Property

    ''' <summary>
    ''' 标题
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Name() As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            ' An empty or missing title falls back to CreateTime in the general short date and
            ' time format, so CreateTime should be set before Name or the fallback shows the unset
            ' date.
            If String.IsNullOrEmpty(value) Then value = CreateTime.ToString("g")
            MyBase.Name = value
        End Set
    End Property

    ''' <summary>
    ''' 标签
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Tag() As String
        Get
            Dim l As New List(Of String)
            ' Builds the pipe-joined form; an empty list gives an empty string.
            If Me.FTagsGUID.Count > 0 Then
                For Each r As Guid In Me.FTagsGUID
                    ' Guid.Empty entries are skipped, so a list holding only empty GUIDs also
                    ' yields an empty string.
                    If Not r = Guid.Empty Then
                        l.Add(r.ToString)
                    End If
                Next
                ' Example: two GUIDs give "guid1|guid2", each in the default hyphenated
                ' 36-character form, which the setter below can parse back.
                Return (Join(l.ToArray, "|"))
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            ' The old tags are always dropped first, so assigning an empty string leaves the
            ' article with no tags.
            Me.FTagsGUID.Clear()
            If Not String.Compare(value, String.Empty) = 0 Then

                ' Each pipe-separated segment must be a GUID string the Guid constructor accepts;
                ' a malformed segment makes it throw and stops the loop partway.
                Dim s() As String = Split(value, "|")

                For Each r As String In s
                    ' Unlike the getter, empty GUIDs are not filtered out here, and duplicates are
                    ' kept.
                    Me.FTagsGUID.Add(New Guid(r))
                Next

            End If
        End Set
    End Property

#End Region

#Region "Override"
    ''' <summary>
    ''' 摘要
    ''' </summary>
    Public Overridable ReadOnly Property Excerpt() As String
        Get
            ' A marker at index 0 counts as no excerpt, so content that starts with the marker
            ' returns the whole content.
            If Content.IndexOf("<!--more-->") > 0 Then
                ' The text before the marker is passed through CloseHtml, then copied; for
                ' "A<p>B<!--more-->C" the input to CloseHtml is "A<p>B".
                Return String.Copy(Functions.Current.CloseHtml(Content.Substring(0, Content.IndexOf("<!--more-->"))))
            Else
                Return String.Copy(Content)
            End If

        End Get
    End Property

    ''' <summary>
    ''' 是否有摘要
    ''' </summary>
    Public Overridable ReadOnly Property IsExcerpt() As Boolean
        Get
            ' Uses the same index test as Excerpt, so the two always agree on whether a split
            ' happens.
            If Content.IndexOf("<!--more-->") > 0 Then
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' 无评论
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsNoneComment() As Boolean
        Get
            If Me.CommentCount = 0 Then Return True
        End Get
    End Property

    ''' <summary>
    ''' 无标签
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsNoneTags() As Boolean
        Get
            If Me.TagsGUID.Count = 0 Then Return True
        End Get
    End Property

    ''' <summary>
    ''' 只有一个评论
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsOneComment() As Boolean
        Get
            If Me.CommentCount = 1 Then Return True
        End Get
    End Property

    ''' <summary>
    ''' 类别
    ''' </summary>
    Public ReadOnly Property Type() As PostType
        Get
            Return PostType.Article
        End Get
    End Property

    ''' <summary>
    ''' 链接名
    ''' </summary>
    Public Overridable ReadOnly Property HrefName() As String
        Get
            ' Only the title is XML-encoded; Url is inserted into the href attribute as it is.
            Return String.Copy("<a href=""" & Url & """>" & Functions.Current.XmlEncode(Name) & "</a>")
        End Get
    End Property

    ''' <summary>
    ''' 合并标签
    ''' </summary>
    Public Overridable Function JoinTags(Optional ByVal Delimiter As String = " ") As String
        Dim l As New List(Of String)
        ' Tag names come out in the order of TagsGUID, and each GUID is looked up in
        ' Container.Tags without the empty-GUID filter the Tag getter applies.
        For Each r As Guid In Me.TagsGUID
            l.Add(Me.Container.Tags(r).Name)
        Next
        Return Join(l.ToArray, Delimiter)
    End Function

    ''' <summary>
    ''' 标签名
    ''' </summary>
    Public Overridable ReadOnly Property HrefTagsName() As String
        Get
            Dim p As String = ", "
            Dim l As New List(Of String)
            For Each r As Guid In Me.TagsGUID
                l.Add(Me.Container.Tags(r).HrefName)
            Next
            Return Join(l.ToArray, p)
        End Get
    End Property

    ''' <summary>
    ''' 分类名
    ''' </summary>
    Public Overridable ReadOnly Property HrefCatalogName() As String
        Get
            ' Resolves CatalogGUID through the container's catalog collection and returns that
            ' catalog's link markup.
            Return Me.Container.Catalogs(Me.CatalogGUID).HrefName
        End Get
    End Property

    ''' <summary>
    ''' 内容
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Content() As String
        Get
            Return MyBase.Content
        End Get
        Set(ByVal value As String)
            Dim s As String = value
            ' A marker wrapped alone in a paragraph is unwrapped first so the steps below treat it
            ' like a bare marker.
            If Not String.IsNullOrEmpty(s) Then s = Replace(s, "<p><!--more--></p>", "<!--more-->")
            If Not String.IsNullOrEmpty(s) Then
                ' Keeps only the first marker: it is swapped for a placeholder, every other marker
                ' is removed, then the placeholder is restored. Example:
                ' "A<!--more-->B<!--more-->C" becomes "A<!--more-->BC".
                s = Replace(s, "<!--more-->", "<!--#more#-->", 1, 1)
                s = Replace(s, "<!--more-->", "")
                s = Replace(s, "<!--#more#-->", "<!--more-->")
            End If
            MyBase.Content = s
        End Set
    End Property


    ''' <summary>
    ''' 路径
    ''' </summary>
    Public Overrides ReadOnly Property Url() As String
        Get
            ' The shared split configuration is cloned so filling in this article's values does
            ' not alter the template other articles use.
            Dim c As ItemConfig(Of Common.Item) = Me.Container.ActionSplitConfig.Clone
            c.Item("{%SiteName%}").Value = Me.Container.Site.Name
            c.Item("{%Year%}").Value = Me.CreateTime.ToString("yyyy")
            c.Item("{%Month%}").Value = Me.CreateTime.ToString("MM")
            c.Item("{%Day%}").Value = Me.CreateTime.ToString("dd")
            c.Item("{%PostID%}").Value = Me.ID.ToString
            c.Item("{%PostGUID%}").Value = Me.GUID.ToString
            c.Item("{%PostName%}").Value = Me.SlugName
            c.Item("{%HostDirectory%}").Value = Me.Container.Site.Host
            ' The "blog_single" action pattern and the filled placeholders go to GetUrlbyRegex,
            ' which returns the final URL.
            Return Common.Functions.Current.GetUrlbyRegex(Me.Container.ActionConfig("blog_single").Value, c)
        End Get
    End Property

    ''' <summary>
    ''' 获取或设置文章密码
    ''' </summary>
    Public Overridable Property PassWord() As String
        Get

            ' The password lives in Note; a missing or empty Note reads as an empty string,
            ' meaning no password.
            If Not String.IsNullOrEmpty(Note) Then
                Return Note
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            Note = value
        End Set
    End Property

    ''' <summary>
    ''' 检查密码
    ''' </summary>
    ''' <param name="s"></param>
    ''' <remarks></remarks>
    Public Overridable Sub CheckPassword(ByVal s As String)
        ' Articles without a password are left untouched whatever is passed in.
        If Not String.IsNullOrEmpty(PassWord) Then
            ' The comparison is case-sensitive.
            If String.Compare(PassWord, s) <> 0 Then
                Name = Times.longdate & "的加密文章"
                ' This changes the object's own Name and Content, so the real title and body are
                ' no longer on this instance after a failed check; the form posts back to the
                ' article's own Url.
                Content = "<form action=""" & Url & """ method=""post""><p>请输入密码访问该篇文章:</p><p><input name=""password"" type=""password"" size=""40"" />&nbsp;&nbsp;<input type=""submit"" name=""Submit"" value=""Submit"" /></p></form>"
            End If
        End If
    End Sub

#End Region

End Class
''' <summary>
''' Abstract collection of articles; concrete subclasses supply how articles are loaded, stored,
''' removed and listed.
''' </summary>
Public MustInherit Class ArticleList
    Inherits BaseList(Of Article)

#Region "属性"
    ''' <summary>
    ''' 文章仓库
    ''' </summary>
    Public Container As Container

#End Region

#Region "声明"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Override"
    ''' <summary>
    ''' Articles can be found by integer ID, by GUID, or from a BasePost.
    ''' </summary>
    Public MustOverride Overloads Overrides Function Load(ByVal ID As Integer) As Article
    Public MustOverride Overloads Overrides Function Load(ByVal GUID As Guid) As Article
    Public MustOverride Overloads Function Load(ByVal Post As BasePost) As Article

    ''' <summary>
    ''' These overloads return whether the article was found and hand it back through the ByRef
    ''' Entry argument.
    ''' </summary>
    Public MustOverride Overloads Overrides Function Load(ByVal ID As Integer, ByRef Entry As Article) As Boolean
    Public MustOverride Overloads Overrides Function Load(ByVal GUID As Guid, ByRef Entry As Article) As Boolean


    Public MustOverride Overloads Overrides Function Insert(ByVal Entry As Article) As Boolean
    Public MustOverride Overloads Overrides Function Update(ByVal ID As Integer, ByVal Entry As Article) As Boolean
    Public MustOverride Overloads Overrides Function Update(ByVal GUID As Guid, ByVal Entry As Article) As Boolean
    Public MustOverride Overloads Overrides Function Del(ByVal ID As Integer) As Boolean
    Public MustOverride Overloads Overrides Function Del(ByVal GUID As Guid) As Boolean
    Public MustOverride Overloads Overrides Function InsertorUpdate(ByVal Entry As Article) As Boolean
    Public MustOverride Overloads Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean

#End Region

End Class
