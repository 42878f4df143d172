Imports Dalvitix.Common

Public MustInherit Class Comment
    Inherits BaseMessage

#Region "Constructor"
    ''' <summary>
    ''' Keeps the container because the URL, Content and avatar members all dereference it for site
    ''' and user data.
    ''' </summary>
    Public Sub New(ByVal Container As Container)

        Me.Container = Container
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' IsOdd and IsOwner are read only by ClassName. The caller sets them while rendering a list of
    ''' comments.
    ''' </summary>
    Public IsOdd As Boolean = False
    Public IsOwner As Boolean = False
    Public Od As Integer = 0


    Public Container As Container


    Public Overridable ReadOnly Property HrefName As String
        Get
            ' Only a web address is linked; any other scheme leaves the name alone.
            If HomePage.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse HomePage.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                ' HomePage and Name are both XML-encoded. target="_blank" opens a new window, and
                ' rel="nofollow" tells search engines not to follow the link.
                Return String.Copy("<a href=""" + Functions.Current.XmlEncode(HomePage) + """ target=""_blank"" rel=""nofollow"">" + Functions.Current.XmlEncode(Name) + "</a>")
            Else
                Return String.Copy(Functions.Current.XmlEncode(Name))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the MD5 of Email exactly as stored, with no lowercasing. With no email it returns an
    ''' empty string.
    ''' </summary>
    Public Overridable ReadOnly Property MD5Email As String
        Get
            If String.IsNullOrEmpty(Email) = False Then
                Return Functions.Current.MD5(Email)
            End If

            Return String.Empty
        End Get
    End Property


    Public Overrides ReadOnly Property Type As MessageType
        Get
            Return MessageType.Comment
        End Get
    End Property

    ''' <summary>
    ''' Builds a CSS class list separated by spaces. Both flags set gives "alt owner " with a
    ''' trailing space, and neither gives "".
    ''' </summary>
    Public Overridable ReadOnly Property ClassName As String
        Get
            Dim R As String = String.Empty
            If IsOdd Then
                R += "alt "
            End If

            If IsOwner Then
                R += "owner "
            End If

            Return R
        End Get
    End Property


    Public Overridable ReadOnly Property DelUrl As String
        Get
            Dim I As Item
            ' The clone takes this comment's token values, so the shared ActionSplitConfig is
            ' unchanged for other URLs.
            Dim config = Container.ActionSplitConfig.Clone
            I = config.Item("{%SiteName%}")
            I.Value = Container.Site.Name
            I = config.Item("{%CommentGUID%}")
            I.Value = GUID.ToString
            I = config.Item("{%CommentID%}")
            I.Value = ID.ToString
            I = config.Item("{%HostDirectory%}")
            I.Value = Container.Site.Host

            ' Fills the "command_delcomment" template with the site name, the comment GUID and ID,
            ' and the host.
            Return Functions.Current.GetUrlbyRegex(Container.ActionConfig("command_delcomment").Value, config)

        End Get
    End Property


    ''' <summary>
    ''' Uses the same tokens as DelUrl but expands them through the "command_replaycomment"
    ''' template.
    ''' </summary>
    Public Overridable ReadOnly Property ReplayUrl As String
        Get


            Dim I As Item
            Dim config = Container.ActionSplitConfig.Clone

            I = config.Item("{%SiteName%}")
            I.Value = Container.Site.Name

            I = config.Item("{%CommentGUID%}")
            I.Value = GUID.ToString

            I = config.Item("{%CommentID%}")
            I.Value = ID.ToString

            I = config.Item("{%HostDirectory%}")
            I.Value = Container.Site.Host

            Return Functions.Current.GetUrlbyRegex(Container.ActionConfig("command_replaycomment").Value, config)

        End Get

    End Property

    Public Overrides Property Content As String
        Get
            ' Inside its own getter, assigning to Content sets the return value. The stored text
            ' holds a host placeholder, which is swapped back to the current host here.
            Content = MyBase.Content

            If String.IsNullOrEmpty(Content) = False And String.IsNullOrEmpty(Container.Site.Host) = False Then
                Content = Content.Replace("{%HostDirectory%}", Container.Site.Host)
            End If

        End Get
        Set(ByVal value As String)
            Dim s = value
            ' Reverses the getter: every occurrence of the site host becomes {%HostDirectory%}.
            ' With host "H", "see H/a" is stored as "see {%HostDirectory%}/a" and read back with
            ' whatever host is current. An empty host stores the text unchanged.
            If String.IsNullOrEmpty(s) = False And String.IsNullOrEmpty(Container.Site.Host) = False Then
                s = s.Replace(Container.Site.Host, "{%HostDirectory%}")
            End If
            MyBase.Content = s
        End Set
    End Property

    ''' <summary>
    ''' Points the comment at its post through "command_comment2post". Only the GUID identifies the
    ''' comment here; the numeric ID is not filled in.
    ''' </summary>
    Public Overrides ReadOnly Property Url As String
        Get
            Dim I As Item
            Dim config = Container.ActionSplitConfig.Clone

            I = config.Item("{%SiteName%}")
            I.Value = Container.Site.Name

            I = config.Item("{%CommentGUID%}")
            I.Value = GUID.ToString

            I = config.Item("{%HostDirectory%}")
            I.Value = Container.Site.Host

            Return Functions.Current.GetUrlbyRegex(Container.ActionConfig("command_comment2post").Value, config)

        End Get
    End Property

    ''' <summary>
    ''' Gravatar and Gravatar32 both rely on the default size of 32 pixels. The other variants pass
    ''' their size explicitly.
    ''' </summary>
    Public Overridable ReadOnly Property Gravatar As String
        Get
            Return GravatarImage()
        End Get
    End Property
    Public Overridable ReadOnly Property Gravatar16 As String
        Get
            Return GravatarImage(16)
        End Get
    End Property
    Public Overridable ReadOnly Property Gravatar32 As String
        Get
            Return GravatarImage()
        End Get
    End Property
    Public Overridable ReadOnly Property Gravatar48 As String
        Get
            Return GravatarImage(48)
        End Get
    End Property
    Public Overridable ReadOnly Property Gravatar72 As String
        Get
            Return GravatarImage(72)
        End Get
    End Property
    Public Overridable ReadOnly Property Gravatar96 As String
        Get
            Return GravatarImage(96)
        End Get
    End Property
    Public Overridable ReadOnly Property Gravatar128 As String
        Get
            Return GravatarImage(128)
        End Get
    End Property

    Private Function GravatarImage(Optional ByVal size As Integer = 32) As String
        Dim address As String = String.Empty

        ' A comment tied to a registered user takes that user's stored email. An anonymous comment
        ' uses the email entered with it.
        If UserGUID <> System.Guid.Empty Then
            address = Container.Users(UserGUID).Email
        Else
            address = Email
        End If

        ' Gravatar identifies an avatar by the MD5 of the lowercased address, so both the input
        ' and the hex digest are lowercased.
        Dim gravatarId As String = Functions.Current.MD5(address.ToLower()).ToLower

        ' s sets the pixel size, d names the fallback image shown when no avatar exists, and r=G
        ' limits the rating. The ampersands are written as &amp; because the result is HTML.
        Return "<img alt="""" src=""http://www.gravatar.com/avatar/" + gravatarId + "?s=" + size.ToString + "&amp;d=http%3A%2F%2Fwww.gravatar.com%2Favatar%2Fad516503a11cd5ca435acc9bb6523536%3Fs%3D32&amp;r=G"" class=""avatar avatar-" + size.ToString + """ height=""" + size.ToString + """ width=""" + size.ToString + """ />"

    End Function
    Private FTimes As Times = Nothing
    Public Overridable ReadOnly Property Times As Times
        Get
            ' Each read builds a new Times from CreateTime. FTimes therefore holds only the latest
            ' one, and any change to CreateTime shows up on the next read.
            FTimes = New Times(CreateTime)
            Return FTimes
        End Get
    End Property


#End Region
End Class
