Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports Dalvitix.Common
Imports Dalvitix.Common.ExtensionMethods.StringExtensionMethods
Imports System.Xml.XPath

Partial Public MustInherit Class Container

#Region "Config Properties"

    ''' <summary>
    ''' Config holds site settings read by key, such as APPLICATION_DIRECTORY,
    ''' APPLICATION_SUBDIRECTORY and SITE_BLOG_LIST_COUNT.
    ''' </summary>
    Public Config As New ItemConfig(Of Dalvitix.Common.Item)
    ''' <summary>
    ''' ActionConfig maps action keys, such as "blog_catalog_list", to URL templates.
    ''' </summary>
    Public ActionConfig As New ItemConfig(Of Dalvitix.Common.Item)
    ''' <summary>
    ''' ActionSplitConfig holds the {%...%} tokens. Each entity's Url clones it, fills in the tokens
    ''' and expands an ActionConfig template.
    ''' </summary>
    Public ActionSplitConfig As New ItemConfig(Of Dalvitix.Common.Item)
    Protected LanguageConfig As New ItemConfig(Of Dalvitix.Common.Item)
    Protected GlobalConfig As New ItemConfig(Of Dalvitix.Common.Item)
    Protected SiteConfig As New ItemConfig(Of Dalvitix.Common.Item)
    Public SmiliesConfig As New ItemConfig(Of Dalvitix.Common.Item)
    Public QuestionConfig As New ItemConfig(Of Dalvitix.Common.Item)
    Public RewriteConfig As New ItemConfig(Of Dalvitix.Common.Item)
#End Region

#Region "Abstract Methods"
    ''' <summary>
    ''' The concrete container supplies these lifecycle and transaction hooks.
    ''' </summary>
    Public MustOverride Sub Initialize()
    Public MustOverride Sub Terminate()
    Public MustOverride Sub BeginTransaction()
    Public MustOverride Sub EndTransaction()
#End Region

#Region "Functions"

    Public Overridable Function Verify(ByVal Username As String, ByVal Password As String, Optional ByVal Type As VerifyType = Core.VerifyType.Original) As Boolean

        ' An empty username or password fails at once, before any user lookup.
        If Username = String.Empty Then Return False
        If Password = String.Empty Then Return False

        Select Case Type
            ' Original compares the stored password with the input case-insensitively, by lowering
            ' both.
            Case VerifyType.Original
                If Not IsNothing(Users(Username)) Then
                    If String.Compare(Users(Username).Password.ToLower, Password.ToLower) = 0 Then
                        Return True
                    End If
                End If
            ' Each hash case compares the stored hash with the lowercased input. The caller passes
            ' a hex digest, and only a stored hash already in lowercase can match.
            Case VerifyType.MD5
                If Not IsNothing(Users(Username)) Then
                    If String.Compare(Users(Username).PassWord_MD5, Password.ToLower) = 0 Then
                        Return True
                    End If
                End If
            Case VerifyType.SHA1
                If Not IsNothing(Users(Username)) Then
                    If String.Compare(Users(Username).PassWord_SHA1, Password.ToLower) = 0 Then
                        Return True
                    End If
                End If
            Case VerifyType.SHA256
                If Not IsNothing(Users(Username)) Then
                    If String.Compare(Users(Username).PassWord_SHA256, Password.ToLower) = 0 Then
                        Return True
                    End If
                End If
            Case VerifyType.SHA512
                If Not IsNothing(Users(Username)) Then
                    If String.Compare(Users(Username).PassWord_SHA512, Password.ToLower) = 0 Then
                        Return True
                    End If
                End If
        End Select

        ' An unknown user, a mismatch or a type with no case all end here with False.
        Return False
    End Function

    Public Overridable Function LoadCache(ByVal key As String) As Object

        ' The key is prefixed with the site GUID and the application directory. Sites or installs
        ' that share one cache therefore keep separate entries.
        Return Dalvitix.Common.Utility.Current.LoadCache(Me.Site.GUID.ToString + Config("APPLICATION_DIRECTORY").Value + key)
    End Function

    Public Overridable Sub SaveCache(ByVal key As String, ByVal value As Object)
        ' Uses the same prefix as LoadCache, so a saved value is found again only from the same
        ' site and directory.
        Dalvitix.Common.Utility.Current.SaveCache(Me.Site.GUID.ToString + Config("APPLICATION_DIRECTORY").Value + key, value)
    End Sub
    Public Overridable Function MapPath(ByVal virtualPath As String) As String
        Dim SubDir As String = Config("APPLICATION_SUBDIRECTORY").Value
        If String.IsNullOrEmpty(SubDir) = False Then
            ' With subdirectory "blog", "~/images/a.png" becomes "~/blog/images/a.png". Both slash
            ' styles are handled, and every occurrence in the path is rewritten.
            virtualPath = virtualPath.Replace("~/", "~/" & SubDir & "/")
            virtualPath = virtualPath.Replace("~\", "~\" & SubDir & "\")
        End If
        Return Dalvitix.Common.Utility.Current.MapPath(virtualPath)
    End Function

    Public Overridable Function GetHash(ByVal value As String) As String
        Dim sKey As String = String.Empty
        ' The hash input is the machine name and memory totals, then the site and user GUIDs when
        ' present, then value. The same value therefore hashes differently per machine, site and
        ' user.
        sKey = My.Computer.Name
        sKey += My.Computer.Info.TotalPhysicalMemory.ToString()
        sKey += My.Computer.Info.TotalVirtualMemory.ToString()
        If IsNothing(Me.Site) = False Then
            sKey += Me.Site.GUID.ToString()
        End If
        If IsNothing(Me.User) = False Then
            sKey += Me.User.GUID.ToString()
        End If
        sKey += value

        sKey = Dalvitix.Common.Functions.Current.SHA1(sKey)
        Return sKey
    End Function
#End Region

End Class
