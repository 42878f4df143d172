Imports System.Configuration
Imports System.Text.RegularExpressions

''' <summary>
''' Rewrites a request whose application-relative path matches a rule of the rewrite file
''' (appSettings Dalvitix_RewriteConfig_FileName, written by Admin.BasePage.MakeRewriteFile): each
''' rule is a regular expression over the whole path, without its leading "~/", and the handler
''' URL it maps to, where $1... are the groups. The request's own query string is kept.
''' </summary>
Public Class RewriteModule
    Implements IHttpModule

    ' The rules as last read, and the file's write time then; each application instance keeps its own.
    Private Rules As ItemConfig(Of Item)
    Private RulesTime As Date

    Public Sub Init(ByVal application As HttpApplication) Implements IHttpModule.Init
        AddHandler application.BeginRequest, AddressOf BeginRequest
        AddHandler application.EndRequest, AddressOf EndRequest
    End Sub

    Private Sub BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        Dim context As HttpContext = CType(sender, HttpApplication).Context
        Dim fileName As String = Utility.Current.MapPath(ConfigurationManager.AppSettings("Dalvitix_RewriteConfig_FileName"))
        If Not IO.File.Exists(fileName) Then Return
        If IO.File.GetLastWriteTimeUtc(fileName) <> RulesTime Then
            RulesTime = IO.File.GetLastWriteTimeUtc(fileName)
            Rules = New ItemConfig(Of Item)().LoadFile(fileName)
        End If

        Dim path As String = context.Request.AppRelativeCurrentExecutionFilePath.Substring(2)
        For Each rule As Item In Rules
            Dim pattern As New Regex("^" & rule.Name & "$", RegexOptions.IgnoreCase)
            If pattern.IsMatch(path) Then
                Dim target As String = pattern.Replace(path, rule.Value)
                If context.Request.Url.Query.Length > 1 Then
                    target &= If(target.Contains("?"), "&", "?") & context.Request.Url.Query.Substring(1)
                End If
                context.RewritePath(target)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Closes each storage container that the request opened, with its open transaction rolled
    ''' back, when a handler threw before its own Terminate.
    ''' </summary>
    Private Sub EndRequest(ByVal sender As Object, ByVal e As EventArgs)
        For Each opened In CType(sender, HttpApplication).Context.Items.Keys.OfType(Of Core.Container)().ToList
            opened.Dispose()
        Next
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
