' Defines the blog post entity and the abstract storage contract for posts. Content rewrites text
' in both directions. On write, site-host and upload-directory URLs become {%HostDirectory%} and
' {%UploadDirectory%} tokens and smiley codes become image tags. On read, linked upload images get
' thickbox attributes, the tokens are expanded and ConvSmilies runs in reverse. GetComments loads
' one page of non-spam comments through the container's comment list, decorates each comment's
' content and numbering, then replaces Comments and CommentsPageBar.
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports Dalvitix.Common

Public Class Post
    Inherits BasePost

    ''' <summary>
    ''' Filled only by GetComments, and only when the listing succeeds; otherwise it keeps its
    ''' earlier contents.
    ''' </summary>
    Public Comments As New List(Of Comment)()

    Public CommentsPageBar As New BasePageBar()

    Public Container As Container

    Public Sub New(ByVal Container As Container)
        MyBase.new()
        Me.Container = Container
    End Sub

    Private FTimes As Times = Nothing

    ''' <summary>
    ''' Builds a new Times from CreateTime on every read, so it follows changes to CreateTime;
    ''' FTimes only holds the last instance built.
    ''' </summary>
    Public Overridable ReadOnly Property Times() As Times
        Get
            FTimes = New Times(Me.CreateTime)
            Return FTimes
        End Get
    End Property

    Private FType As PostType

    Public Property Type() As PostType
        Get
            Return FType
        End Get
        Set(ByVal value As PostType)
            FType = value
        End Set
    End Property

    ''' <summary>
    ''' Looked up on every read from the container's user table by this post's UserGUID.
    ''' </summary>
    Public Overridable ReadOnly Property Author() As User
        Get
            Return Container.Users(UserGUID)
        End Get
    End Property

    Public Overrides Property Content() As String
        Get
            Dim s As String = MyBase.Content
            If Not System.String.IsNullOrEmpty(s) And Not System.String.IsNullOrEmpty(Me.Container.Site.Host) Then
                ' Matches an href whose value is the two tokens, then /four digits/two digits/ and
                ' a 32-character name of lowercase letters or digits with an image extension, in
                ' either quote style. Each match gets thickbox class and rel attributes inserted
                ' before it, and the setter strips them again.
                For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(s, "href=(""|')\{%HostDirectory%\}\{%UploadDirectory%\}/[0-9]{4}/[0-9]{2}/[a-z0-9]{32}\.(gif|bmp|jpg|jpeg|png)(""|')")
                    ' Character 6 of the match is the quote right after href=, so the inserted
                    ' attributes use the same quote style.
                    If Microsoft.VisualBasic.Mid(m.Value, 6, 1) = """" Then
                        s = Replace(s, m.Value, "class=""thickbox"" rel=""gallery-plants"" " & m.Value)
                    End If
                    If Microsoft.VisualBasic.Mid(m.Value, 6, 1) = "'" Then
                        s = Replace(s, m.Value, "class='thickbox' rel='gallery-plants' " & m.Value)
                    End If
                Next
                ' The thickbox tagging above has to run first, while the tokens are still present
                ' for its pattern. The combined tokens are expanded before the lone
                ' {%HostDirectory%}, so upload links get host plus SITE_UPLOAD_DIRECTORY.
                s = s.Replace("=""{%HostDirectory%}{%UploadDirectory%}", "=""" & Me.Container.Site.Host & Container.Config("SITE_UPLOAD_DIRECTORY").Value)
                s = s.Replace("='{%HostDirectory%}{%UploadDirectory%}", "='" & Me.Container.Site.Host & Container.Config("SITE_UPLOAD_DIRECTORY").Value)
                s = s.Replace("{%HostDirectory%}", Me.Container.Site.Host)
            End If
            If Not System.String.IsNullOrEmpty(s) Then
                s = Me.ConvSmilies(s, Me.Container.SmiliesConfig, True)
            End If
            Return s
        End Get
        Set(ByVal Value As String)
            Dim s As String = Value
            If Not System.String.IsNullOrEmpty(s) And Not System.String.IsNullOrEmpty(Me.Container.Site.Host) Then
                ' Relative "../" upload paths and absolute host-plus-upload paths both become the
                ' combined tokens. This must come before the general host replacement below;
                ' otherwise only the host would become {%HostDirectory%} and the upload directory
                ' would stay literal.
                s = s.Replace("=""../" & Container.Config("SITE_UPLOAD_DIRECTORY").Value & "", "=""{%HostDirectory%}{%UploadDirectory%}")
                s = s.Replace("=""" & Me.Container.Site.Host & Container.Config("SITE_UPLOAD_DIRECTORY").Value & "", "=""{%HostDirectory%}{%UploadDirectory%}")
                s = s.Replace("='../" & Container.Config("SITE_UPLOAD_DIRECTORY").Value & "", "='{%HostDirectory%}{%UploadDirectory%}")
                s = s.Replace("='" & Me.Container.Site.Host & Container.Config("SITE_UPLOAD_DIRECTORY").Value & "", "='{%HostDirectory%}{%UploadDirectory%}")
                ' Strips the thickbox attributes the getter inserted, but only where they sit
                ' directly before an upload href in token form, which is where the getter puts
                ' them.
                s = s.Replace(" class=""thickbox"" rel=""gallery-plants"" href=""{%HostDirectory%}{%UploadDirectory%}", " href=""{%HostDirectory%}{%UploadDirectory%}")
                s = s.Replace(" class='thickbox' rel='gallery-plants' href='{%HostDirectory%}{%UploadDirectory%}", " href='{%HostDirectory%}{%UploadDirectory%}")
                s = s.Replace(Me.Container.Site.Host, "{%HostDirectory%}")
            End If
            If Not System.String.IsNullOrEmpty(s) Then
                s = Me.ConvSmilies(s, Me.Container.SmiliesConfig)
            End If
            MyBase.Content = s
        End Set
    End Property

    ''' <summary>
    ''' Page is 1-based. 0 is treated as 1 for numbering only, and -1 drops PageSize from the query
    ''' and numbers comments by position.
    ''' </summary>
    Public Overridable Sub GetComments(Optional ByVal Page As Integer = 1)
        Dim pageComments As CommentList = Nothing
        Dim Params As Dictionary(Of String, Object)
        ' A clone of the container's placeholder table, filled for this post and passed to the
        ' comment list as PathRegexConfig; {%PostUrl%} and {%DefaultUrl%} get Url without its "#"
        ' fragment.
        Dim Config As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
        Config.Item("{%SiteName%}").Value = Me.Container.Site.Name
        Config.Item("{%Year%}").Value = Me.CreateTime.ToString("yyyy")
        Config.Item("{%Month%}").Value = Me.CreateTime.ToString("MM")
        Config.Item("{%Day%}").Value = Me.CreateTime.ToString("dd")
        Config.Item("{%PostID%}").Value = Me.ID.ToString
        Config.Item("{%PostGUID%}").Value = Me.GUID.ToString
        Config.Item("{%PostUrl%}").Value = Me.Url.Split("#"c)(0)
        Config.Item("{%HostDirectory%}").Value = Me.Container.Site.Host
        Config.Item("{%DefaultUrl%}").Value = Me.Url.Split("#"c)(0)
        pageComments = Me.Container.GetCommentList
        Params = New Dictionary(Of String, Object)
        Params.Add("Page", Page)
        Params.Add("PageSize", Me.Container.Config("SITE_BLOG_COMMENT_COUNT").Value)
        Params.Add("UrlRegex", Me.Container.ActionConfig("post_single_commentspage").Value)
        Params.Add("PostGUID", GUID)
        Params.Add("IsSpam", False)
        Params.Add("PathRegexConfig", Config)
        If Page = -1 Then
            Params.Remove("Pag")
            Params.Remove("PageSize")
        End If

        If pageComments.List(Params) Then
            If Page = 0 Then
                Page = 1
            End If
            pageComments.Items.Reverse()
            Dim Odd As Boolean = False
            Dim position As Int32 = 0
            For Each entry As Comment In pageComments.Items
                If entry.UserGUID <> System.Guid.Empty Then
                    Dim commentUser As User = Me.Container.Users(entry.UserGUID)
                    If Not Microsoft.VisualBasic.IsNothing(commentUser) Then
                        entry.Name = commentUser.DisplayName
                    End If
                End If
                ' Encoded before any markup is appended, so user text is escaped while the
                ' blockquote and links added below stay HTML.
                entry.Content = Functions.Current.XmlEncode(entry.Content)
                Odd = (Not Odd)
                entry.IsOdd = Odd
                position += 1
                ' Floor number of the comment. With 25 comments and a page size of 10, page 1
                ' gives 25 - 10 + 1 = 16 through 25. Page 3 gives 25 - 30 + 1 = -4, so it
                ' falls back to the position, 1 through 5, as do all comments (page -1).
                entry.Od = Me.CommentCount - Page * CInt(Me.Container.Config("SITE_BLOG_COMMENT_COUNT").Value) + position
                If entry.Od < 1 OrElse Page = -1 Then
                    entry.Od = position
                End If
                If Not String.IsNullOrEmpty(entry.Replay) Then
                    ' The reply is labelled with the display name of this post's author (the
                    ' post's UserGUID), not the commenter's.
                    entry.Content &= "<blockquote><span>" & Functions.Current.XmlEncode(Me.Container.Users(UserGUID).DisplayName) & " 回复:</span><br/>" & Functions.Current.XmlEncode(entry.Replay) & "</blockquote>"
                End If
                If Not entry.UserGUID = System.Guid.Empty Then
                    entry.IsOwner = True
                End If
                ' Reply and delete links are appended only when the container has a current user.
                If Not IsNothing(Me.Container.User) Then
                    '可编辑的情况下
                    entry.Content &= "<br/><span><a href=""" & entry.ReplayUrl & "&amp;height=300&amp;width=400"" title=""回复此评论"" class=""thickbox"">#回复此评论</a>&nbsp;&nbsp;&nbsp;&nbsp;<a href=""" & entry.DelUrl & """ onclick=""return window.confirm('你是否确认要这样做?');"">#删除此评论</a></span>"
                End If
                ' Smilies and line breaks are converted after encoding, so the generated img and
                ' br tags are not escaped.
                entry.Content = Me.ConvSmilies(entry.Content, Me.Container.SmiliesConfig)
                entry.Content = entry.Content.Replace(vbCrLf, "<br/>")
            Next

            Me.Comments.Clear()
            For Each entry As Comment In pageComments.Items
                Me.Comments.Add(entry)
            Next
            ' Taken from the same listing, so the page bar matches the comments just loaded.
            Me.CommentsPageBar = pageComments.PageBar
        End If
    End Sub

    ''' <summary>
    ''' Example: key "smile" with value "smile.gif" turns "[smile]" into an img tag with src
    ''' {%HostDirectory%}common/smilies/smile.gif. Reverse mode turns that tag, or one using
    ''' ../common/smilies/, back into "[smile]".
    ''' </summary>
    Private Function ConvSmilies(ByVal s As String, ByVal config As ItemConfig(Of Item), Optional ByVal reverse As Boolean = False) As String
        If Not reverse Then
            For Each key As String In config.Keys
                s = s.Replace("[" & key & "]", "<img src=""{%HostDirectory%}common/smilies/" & config.Item(key).Value & """ border=""0"" alt="""" />")
            Next
        Else
            For Each key As String In config.Keys
                s = s.Replace("<img src=""../common/smilies/" & config.Item(key).Value & """ border=""0"" alt="""" />", "[" & key & "]")
                s = s.Replace("<img src=""{%HostDirectory%}common/smilies/" & config.Item(key).Value & """ border=""0"" alt="""" />", "[" & key & "]")
            Next
        End If
        Return s
    End Function

    Public Overridable ReadOnly Property Gravatar() As String
        Get
            Return GravatarImage()
        End Get
    End Property

    Public Overridable ReadOnly Property Gravatar16() As String
        Get
            Return GravatarImage(16)
        End Get
    End Property

    Public Overridable ReadOnly Property Gravatar32() As String
        Get
            Return GravatarImage(32)
        End Get
    End Property

    Public Overridable ReadOnly Property Gravatar48() As String
        Get
            Return GravatarImage(48)
        End Get
    End Property

    Public Overridable ReadOnly Property Gravatar72() As String
        Get
            Return GravatarImage(72)
        End Get
    End Property

    Public Overridable ReadOnly Property Gravatar96() As String
        Get
            Return GravatarImage(96)
        End Get
    End Property

    Public Overridable ReadOnly Property Gravatar128() As String
        Get
            Return GravatarImage(128)
        End Get
    End Property

    ''' <summary>
    ''' Hashes the lowercased email of the post's author with MD5, lowercased. The size, 32 by
    ''' default, goes into the s query parameter and into the width, height and avatar class. A
    ''' default image and rating G are fixed in the URL.
    ''' </summary>
    Private Function GravatarImage(Optional ByVal size As Integer = 32) As String
        Dim Email As String = String.Empty
        Email = Me.Container.Users(UserGUID).Email
        Dim gravatarid As String = Functions.Current.MD5(Email.ToLower()).ToLower()
        Return "<img alt="""" src=""http://www.gravatar.com/avatar/" & gravatarid & "?s=" & size.ToString & "&amp;d=http%3A%2F%2Fwww.gravatar.com%2Favatar%2Fad516503a11cd5ca435acc9bb6523536%3Fs%3D32&amp;r=G"" class=""avatar avatar-" & size.ToString & """ height=""" & size.ToString & """ width=""" & size.ToString & """ />"
    End Function

End Class

''' <summary>
''' Storage contract for posts: a concrete data layer supplies every member, by ID and by GUID where
''' both overloads exist.
''' </summary>
Public MustInherit Class PostList
    Inherits BaseList(Of Core.Post)

    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Int32) As Boolean

    Public MustOverride Overrides Function Del(ByVal GUID As System.Guid) As Boolean

    Public MustOverride Overrides Function Insert(ByVal Entry As Core.Post) As Boolean

    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Core.Post) As Boolean

    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean

    Public MustOverride Overrides Function Load(ByVal ID As Int32) As Core.Post

    Public MustOverride Overrides Function Load(ByVal ID As Int32, ByRef Entry As Core.Post) As Boolean

    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid) As Core.Post

    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid, ByRef Entry As Core.Post) As Boolean

    Public MustOverride Overrides Function Update(ByVal ID As Int32, ByVal Entry As Core.Post) As Boolean

    Public MustOverride Overrides Function Update(ByVal GUID As System.Guid, ByVal Entry As Core.Post) As Boolean

End Class
