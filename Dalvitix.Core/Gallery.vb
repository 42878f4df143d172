Imports System.Collections.Generic
Imports Dalvitix.Common
Imports Dalvitix.Common.ExtensionMethods

Public MustInherit Class Gallery
    Inherits Post

#Region "Construct"
    ''' <summary>
    ''' Passes the container to Post and also keeps its own copy in the Container field declared
    ''' here.
    ''' </summary>
    Public Sub New(ByVal Container As Container)
        MyBase.New(Container)
        Me.Container = Container

    End Sub


#End Region

#Region "Properties"
    ''' <summary>
    ''' GetUploads fills this list, and CoverUrl falls back to its first item.
    ''' </summary>
    Public UploadList As UploadList = Nothing

    ''' <summary>
    ''' Return link of the default covers. <remarks>If the gallery no exists covers, will be return this value.</remarks>
    ''' </summary>
    Public Overridable ReadOnly Property DefaultImage As String
        Get
            ' Always empty at this level; a subclass overrides it to supply a real default cover.
            Return String.Empty
        End Get
    End Property

    Public Container As Container

    Public Overrides Property Name As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            ' An empty name falls back to the creation time in the current culture's short date
            ' and time pattern ("g").
            If String.IsNullOrEmpty(value) = True Then
                value = CreateTime.ToString("g")
            End If
            MyBase.Name = value
        End Set
    End Property
    Public Overridable ReadOnly Property Excerpt As String
        Get
            ' Content holds the cover's number (CoverID); the description is Intro.
            Return String.Copy(Intro)
        End Get
    End Property

    Public Overridable ReadOnly Property IsNoneComment As Boolean
        Get
            ' The getter has no Return for other counts, so it yields False unless CommentCount
            ' matches.
            If CommentCount = 0 Then Return True
        End Get
    End Property
    Public Overridable ReadOnly Property IsOneComment As Boolean
        Get
            If CommentCount = 1 Then Return True
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base Type instead of overriding it. Code holding a Post reference reads
    ''' the base value rather than Gallery.
    ''' </summary>
    Public ReadOnly Overloads Property Type As PostType
        Get
            Return PostType.Gallery
        End Get
    End Property

    Public Overridable ReadOnly Property HrefName As String
        Get
            Return String.Copy("<a href=""" + Url + """>" + Functions.Current.XmlEncode(Name) + "</a>")
        End Get
    End Property

    Public Overrides ReadOnly Property Url As String
        Get
            Dim I As Item
            ' The clone takes this gallery's date, ID and GUID tokens, leaving the shared config
            ' unchanged. "MM" and "dd" zero-pad the month and day.
            Dim config = Container.ActionSplitConfig.Clone
            I = config.Item("{%SiteName%}")
            I.Value = Container.Site.Name
            I = config.Item("{%Year%}")
            I.Value = CreateTime.ToString("yyyy")
            I = config.Item("{%Month%}")
            I.Value = CreateTime.ToString("MM")
            I = config.Item("{%Day%}")
            I.Value = CreateTime.ToString("dd")
            I = config.Item("{%PostID%}")
            I.Value = ID.ToString
            I = config.Item("{%PostGUID%}")
            I.Value = GUID.ToString
            I = config.Item("{%HostDirectory%}")
            I.Value = Container.Site.Host

            ' Expands the filled tokens through the "gallery_single" template.
            Return Functions.Current.GetUrlbyRegex(Container.ActionConfig("gallery_single").Value, config)

        End Get
    End Property


    Public Overridable Sub GetUploads(Optional ByVal Page As Integer = 1, Optional ByVal PageSize As Integer = 0, Optional ByVal UrlRegex As String = Nothing)
        ' A PageSize of 0 means "use the site setting SITE_BLOG_LIST_COUNT".
        If PageSize = 0 Then
            PageSize = Me.Container.Config("SITE_BLOG_LIST_COUNT").Value
        End If

        If String.IsNullOrEmpty(UrlRegex) = True Then
            ' Without a UrlRegex, paging links come from the "post_single_thumbspage" template.
            UrlRegex = Container.ActionConfig("post_single_thumbspage").Value
        End If

        ' These tokens, including this gallery's own Url, go to the upload list as
        ' PathRegexConfig.
        Dim config = Container.ActionSplitConfig.Clone
        config("{%SiteName%}").Value = Container.Site.Name
        config("{%Year%}").Value = CreateTime.ToString("yyyy")
        config("{%Month%}").Value = CreateTime.ToString("MM")
        config("{%Day%}").Value = CreateTime.ToString("dd")
        config("{%PostID%}").Value = ID.ToString
        config("{%PostGUID%}").Value = GUID.ToString
        config("{%PostUrl%}").Value = Url
        config("{%HostDirectory%}").Value = Container.Site.Host

        ' Each call replaces any earlier upload list with a fresh one.
        UploadList = Container.GetUploadList
        Dim Params As New Dictionary(Of String, Object)
        Params.Add("Page", Page)
        Params.Add("PageSize", PageSize)
        Params.Add("UrlRegex", UrlRegex)
        Params.Add("PostGUID", GUID)
        Params.Add("PathRegexConfig", config)

        ' A Page of -1 drops both paging keys, so List receives no paging at all for this post's
        ' uploads.
        If Page = -1 Then
            Params.Remove("Page")
            Params.Remove("PageSize")
        End If
        UploadList.List(Params)
    End Sub


    Public Overridable ReadOnly Property CoverUrl As String
        Get
            ' A set CoverID wins. If it loads nothing, the first item of a loaded UploadList is
            ' used, and otherwise the result is an empty string.
            If CoverID <> 0 Then
                Dim cover = Container.GetUploadList.Load(CoverID)
                If IsNothing(cover) = False Then
                    Return cover.Url
                End If
            End If

            If IsNothing(UploadList) = False Then
                If UploadList.Items.Count > 0 Then
                    Return UploadList.Items(0).Url
                End If
            End If
            Return String.Empty
        End Get
    End Property


    Public Overridable Property CoverID As Integer
        Get
            ' The cover ID is kept in Content as text. "12" reads as 12, and empty or non-numeric
            ' text gives 0. "12.6" passes IsNumeric, and CInt rounds it to 13.
            If IsNumeric(Content) = True Then
                Return CInt(Content)
            End If
            Return Nothing
        End Get
        Set(ByVal value As Integer)
            ' Writing CoverID overwrites the whole of Content.
            Content = value.ToString
        End Set
    End Property

#End Region

End Class
