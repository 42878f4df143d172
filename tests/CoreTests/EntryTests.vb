''' <summary>
''' Checks the core entities against an in-memory TestContainer, with no database behind them.
''' Articles turn tag GUIDs into "|" text and cut content at its first more marker. Their Name and
''' Url are derived from other fields, and a wrong password hides the post. Posts store links as
''' placeholders and add gallery attributes and smiley images when read. Site settings go through a
''' serialized Setting, and user passwords are checked through Container.Verify. BaseList pairs name
''' and value arrays into one filter dictionary.
''' </summary>
Public Class ArticleTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own container and no
    ''' state carries over.
    ''' </summary>
    Private ReadOnly C As New TestContainer

    <Fact>
    Public Sub TagJoinsGuidsSkipsEmptyAndEmptyStringClears()
        Dim a As New TestArticle(C)
        Dim g1 = Guid.NewGuid, g2 = Guid.NewGuid
        ' Tag is built from TagsGUID by skipping Guid.Empty and joining the rest with "|", so
        ' three entries give two parts.
        a.TagsGUID.AddRange({g1, Guid.Empty, g2})
        Assert.Equal(g1.ToString & "|" & g2.ToString, a.Tag)
        ' Setting Tag replaces the whole list and does not append to it, so only g2 is left.
        a.Tag = g2.ToString
        Assert.Equal({g2}, a.TagsGUID.ToArray)
        ' Empty text clears the list, and Tag then reads back as an empty string, not as
        ' Guid.Empty.
        a.Tag = String.Empty
        Assert.Empty(a.TagsGUID)
        Assert.Equal(String.Empty, a.Tag)
    End Sub

    <Fact>
    Public Sub ContentKeepsOnlyTheFirstMoreMarkerAndExcerptStopsThere()
        Dim a As New TestArticle(C)
        ' The first marker is wrapped in its own paragraph; it is kept bare, without that
        ' paragraph. The second marker is dropped, so "two" and "three" run together.
        a.Content = "<p>one</p><p><!--more--></p><div>two<!--more-->three"
        Assert.Equal("<p>one</p><!--more--><div>twothree", a.Content)
        Assert.True(a.IsExcerpt)
        ' Excerpt is everything before the kept marker, and IsExcerpt is True because that part is
        ' not empty.
        Assert.Equal("<p>one</p>", a.Excerpt)
        a.Content = "<div>head<!--more-->tail"
        ' The marker cut through an open div, and Excerpt closes that div itself.
        Assert.Equal("<div>head</div>", a.Excerpt)
        ' With the marker at the very start there is nothing to excerpt: IsExcerpt is False and
        ' Excerpt returns the whole content, marker included.
        a.Content = "<!--more-->all"
        Assert.False(a.IsExcerpt)
        Assert.Equal("<!--more-->all", a.Excerpt)
    End Sub

    <Fact>
    Public Sub EmptyNameFallsBackToCreateTime()
        Dim a As New TestArticle(C)
        a.CreateTime = New Date(2020, 3, 4, 5, 6, 0)
        a.Name = ""
        ' An empty Name reads back as CreateTime in the "g" pattern of the current culture, so the
        ' test compares against the same formatting and not a fixed string.
        Assert.Equal(a.CreateTime.ToString("g"), a.Name)
        a.Name = "Title"
        Assert.Equal("Title", a.Name)
    End Sub

    <Fact>
    Public Sub UrlFillsBlogSingleAndWrongPasswordMasksThePost()
        Dim a As New TestArticle(C)
        a.ID = 7
        a.CreateTime = New Date(2021, 2, 5)
        a.Name = "Secret"
        a.Content = "hidden text"
        ' Url fills the container's blog_single pattern from the host, the two-digit month and day
        ' (2 and 5 become 02 and 05) and the ID 7.
        Assert.Equal("http://blog.test/2021/02/05/7.aspx", a.Url)
        a.PassWord = "pw"
        ' The right password leaves Content as stored.
        a.CheckPassword("pw")
        Assert.Equal("hidden text", a.Content)
        ' A wrong password swaps Content for a form that posts a "password" field back to the
        ' post's own Url, and it also changes Name.
        a.CheckPassword("wrong")
        Assert.DoesNotContain("hidden text", a.Content)
        Assert.Contains("name=""password""", a.Content)
        Assert.Contains("action=""http://blog.test/2021/02/05/7.aspx""", a.Content)
        Assert.NotEqual("Secret", a.Name)
    End Sub
End Class

Public Class PostTests
    Private ReadOnly C As New TestContainer

    <Fact>
    Public Sub HostAndUploadLinksAreStoredAsPlaceholdersAndFollowTheHost()
        Dim p As New Post(C)
        ' The host link and the relative upload path are stored as placeholders. The getter
        ' rebuilds them from the current host and SITE_UPLOAD_DIRECTORY, so changing Host
        ' afterwards changes the output.
        p.Content = "<a href=""http://blog.test/page.aspx"">x</a><img src=""../upload/2020/01/a.png"" />"
        C.TestSite.Host = "http://new.test/"
        Assert.Equal("<a href=""http://new.test/page.aspx"">x</a><img src=""http://new.test/upload/2020/01/a.png"" />", p.Content)
    End Sub

    <Fact>
    Public Sub UploadedImageLinksGetTheThickboxGalleryOnceOnly()
        Dim p As New Post(C)
        ' The link targets a file under the upload directory with a 32-character name and a .jpg
        ' extension.
        Dim link As String = "<a href=""http://blog.test/upload/2020/01/" & New String("a"c, 32) & ".jpg"">i</a>"
        p.Content = link
        Dim shown As String = p.Content
        ' When read back, such a link gains a thickbox class and the gallery-plants rel before
        ' href.
        Assert.Equal(link.Replace("<a href", "<a class=""thickbox"" rel=""gallery-plants"" href"), shown)
        ' Feeding the rendered text back in must not add a second class and rel pair.
        p.Content = shown
        Assert.Equal(shown, p.Content)
    End Sub

    <Fact>
    Public Sub KnownSmileyCodesShowAsImagesUnderTheHost()
        Dim p As New Post(C)
        ' Only codes that are keys of SmiliesConfig become image tags under the host's
        ' common/smilies folder; "[unknown]" stays as plain text.
        p.Content = "hi [smile] and [unknown]"
        Assert.Equal("hi <img src=""http://blog.test/common/smilies/smile.gif"" border=""0"" alt="""" /> and [unknown]", p.Content)
    End Sub
End Class

Public Class SiteTests
    Private ReadOnly C As New TestContainer

    <Fact>
    Public Sub ConfigSetOverwritesGetMissesAndDelRemovesFromSetting()
        Dim s As New TestSite(C)
        ' A new site has no settings, so Setting is empty.
        Assert.Equal(String.Empty, s.Setting)
        ' SetConfig returns True, and setting the same key again overwrites the old value instead
        ' of adding a second entry.
        Assert.True(s.SetConfig("A", "1"))
        s.SetConfig("A", "2")
        s.SetConfig("B", "3")
        Assert.Equal("2", s.GetConfig("A"))
        ' An absent key gives Nothing, not an empty string.
        Assert.Null(s.GetConfig("Z"))
        Assert.True(s.DelConfig("A"))
        ' The second delete fails because the key is already gone.
        Assert.False(s.DelConfig("A"))
        Dim copy As New TestSite(C)
        ' Setting is the serialized Config, so a second site parsing it gets only the remaining
        ' key B.
        copy.Setting = s.Setting
        Assert.Equal(1, copy.Config.Count)
        Assert.Equal("3", copy.GetConfig("B"))
        ' Assigning an empty Setting leaves the parsed Config as it was; it does not clear it.
        copy.Setting = String.Empty
        Assert.Equal("3", copy.GetConfig("B"))
    End Sub

    <Fact>
    Public Sub SlugNameIsLowerCase()
        Dim s As New TestSite(C)
        s.SlugName = "MyBlog"
        Assert.Equal("myblog", s.SlugName)
    End Sub
End Class

Public Class UserTests
    Private ReadOnly C As New TestContainer

    ''' <summary>
    ''' The user goes straight into the container's list, which is where Container.Verify looks
    ''' users up by name.
    ''' </summary>
    Private Function AddUser() As TestUser
        Dim u As New TestUser(C)
        u.Name = "admin"
        u.Password = "Secret"
        C.UserStore.Add(u)
        Return u
    End Function

    <Fact>
    Public Sub PasswordIsLowerCasedAndHashedAsLowerHex()
        Dim u As TestUser = AddUser()
        ' Password is stored lower-cased, and the digest properties are compared as fixed
        ' lowercase hex strings.
        Assert.Equal("secret", u.Password)
        Assert.Equal("2bb1b87d13acad6621975845e70f331de99e587ba9d7a8235e210fccde5a0411", u.PassWord_SHA256)
        Assert.Equal("5eb65d433a752f20d1da4eb86c784c8a", u.PassWord_MD5)
        ' DisplayName falls back to Name until a NickName is set.
        Assert.Equal("admin", u.DisplayName)
        u.NickName = "Boss"
        Assert.Equal("Boss", u.DisplayName)
    End Sub

    <Fact>
    Public Sub VerifyChecksEachFormAndItsAliases()
        Dim u As TestUser = AddUser()
        ' Without a type, the plain password is matched regardless of case, so "SECRET" passes.
        Assert.True(C.Verify("admin", "SECRET"))
        Assert.True(C.Verify("admin", "secret", VerifyType.Password))
        Assert.True(C.Verify("admin", u.PassWord_MD5, VerifyType.MD5))
        Assert.True(C.Verify("admin", u.PassWord_SHA1, VerifyType.SHA1))
        ' Hex digests are compared without regard to case, so the upper-cased SHA256 value still
        ' matches.
        Assert.True(C.Verify("admin", u.PassWord_SHA256.ToUpper, VerifyType.SHA256))
        ' The UserNamePasswordGUID form accepts the SHA256 digest.
        Assert.True(C.Verify("admin", u.PassWord_SHA256, VerifyType.UserNamePasswordGUID))
        Assert.True(C.Verify("admin", u.PassWord_SHA512, VerifyType.SHA512))
        ' A plain password given under a digest type fails, as do an unknown user, an empty name
        ' and an empty password.
        Assert.False(C.Verify("admin", "secret", VerifyType.SHA256))
        Assert.False(C.Verify("admin", "other"))
        Assert.False(C.Verify("nobody", "secret"))
        Assert.False(C.Verify("", "secret"))
        Assert.False(C.Verify("admin", ""))
    End Sub
End Class

Public Class BaseListTests
    ''' <summary>
    ''' RecordingList keeps the dictionary that List receives and returns True only when it has
    ''' entries; its other members are inert.
    ''' </summary>
    Private Class RecordingList : Inherits BaseList(Of String)
        Public Got As Dictionary(Of String, Object)
        Public Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
            Got = Params
            Return Params.Count > 0
        End Function
        Public Overrides Function Load(ByVal ID As Integer) As String
            Return Nothing
        End Function
        Public Overrides Function Load(ByVal ID As Integer, ByRef Entry As String) As Boolean
            Return False
        End Function
        Public Overrides Function Load(ByVal GUID As Guid) As String
            Return Nothing
        End Function
        Public Overrides Function Load(ByVal GUID As Guid, ByRef Entry As String) As Boolean
            Return False
        End Function
        Public Overrides Function Del(ByVal ID As Integer) As Boolean
            Return False
        End Function
        Public Overrides Function Del(ByVal GUID As Guid) As Boolean
            Return False
        End Function
        Public Overrides Function Insert(ByVal Entry As String) As Boolean
            Return False
        End Function
        Public Overrides Function Update(ByVal ID As Integer, ByVal Entry As String) As Boolean
            Return False
        End Function
        Public Overrides Function Update(ByVal GUID As Guid, ByVal Entry As String) As Boolean
            Return False
        End Function
        Public Overrides Function InsertorUpdate(ByVal Entry As String) As Boolean
            Return False
        End Function
    End Class

    <Fact>
    Public Sub NamesAndValuesArePairedAndNoArgumentsMeansNoFilter()
        Dim l As New RecordingList
        ' The two arrays are paired by position into one dictionary, and a Nothing value is kept
        ' under its name.
        Assert.True(l.List(New String() {"Page", "Status"}, New Object() {Nothing, PostStatus.[Public]}))
        Assert.Equal(2, l.Got.Count)
        Assert.Null(l.Got("Page"))
        Assert.Equal(PostStatus.Public, l.Got("Status"))
        ' Calling List with no arguments passes an empty dictionary, so the recorder returns
        ' False.
        Assert.False(l.List())
        Assert.Empty(l.Got)
        ' Items and PageBar are set even when no list was ever filled.
        Assert.Empty(l.Items)
        Assert.NotNull(l.PageBar)
    End Sub
End Class
