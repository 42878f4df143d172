Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Requests pages of the site with its own cookies, sending a browser's name, and the page it was last on as the
''' referrer, as a browser does; redirects are answered, not followed.
''' </summary>
Public Class Browser
    Public Structure Answer
        Public Status As Integer
        Public Location As String
        Public Body As String
    End Structure

    Private ReadOnly Site As Site
    Private ReadOnly Cookies As New CookieContainer
    Private Referrer As String

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    Public Function [Get](ByVal path As String) As Answer
        Return Send(path, Nothing)
    End Function

    ''' <summary>Posts the form fields, given as "name=value&amp;..." with the values not yet encoded.</summary>
    Public Function Post(ByVal path As String, ByVal fields As String) As Answer
        Dim encoded As New List(Of String)
        For Each pair As String In fields.Split("&"c)
            Dim parts() As String = pair.Split(New Char() {"="c}, 2)
            encoded.Add(Uri.EscapeDataString(parts(0)) & "=" & Uri.EscapeDataString(parts(1)))
        Next
        Return Send(path, Encoding.UTF8.GetBytes(String.Join("&", encoded)))
    End Function

    Private Function Send(ByVal path As String, ByVal form() As Byte) As Answer
        Dim request As HttpWebRequest = CType(WebRequest.Create(Site.Url & path), HttpWebRequest)
        request.CookieContainer = Cookies
        request.AllowAutoRedirect = False
        request.UserAgent = "SiteTests"
        If Referrer IsNot Nothing Then request.Referer = Referrer
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using stream As Stream = request.GetRequestStream()
                stream.Write(form, 0, form.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        Catch ex As WebException
            Return New Answer
        End Try
        Referrer = request.RequestUri.AbsoluteUri
        Using response
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return New Answer With {.Status = CInt(response.StatusCode), .Location = response.Headers("Location"), .Body = reader.ReadToEnd()}
            End Using
        End Using
    End Function
End Class
