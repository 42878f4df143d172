Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Requests pages of the site with its own cookies, sending a browser's name, and the page it was last on as the
''' referrer, as a browser does; redirects are answered, not followed.
''' </summary>
Public Class Browser
    Public Structure Answer
        Public Status As Integer
        Public Location As String
        Public Body As String
        ''' <summary>The body as sent, for files.</summary>
        Public Bytes() As Byte
    End Structure

    Private ReadOnly Site As Site
    Private ReadOnly Cookies As New CookieContainer
    Private Referrer As String

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    Public Function [Get](ByVal path As String) As Answer
        Return Send(path, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Posts the form fields, given as "name=value&amp;..." with the values not yet encoded; an "&amp;" that
    ''' no "name=" follows stays in its value.
    ''' </summary>
    Public Function Post(ByVal path As String, ByVal fields As String) As Answer
        Dim encoded As New List(Of String)
        For Each pair As String In Regex.Split(fields, "&(?=\w+=)")
            Dim parts() As String = pair.Split(New Char() {"="c}, 2)
            encoded.Add(Uri.EscapeDataString(parts(0)) & "=" & Uri.EscapeDataString(parts(1)))
        Next
        Return Send(path, Encoding.UTF8.GetBytes(String.Join("&", encoded)), "application/x-www-form-urlencoded")
    End Function

    ''' <summary>Posts a file as the form field, with the other fields ("name=value&amp;..."), as a multipart form.</summary>
    Public Function Upload(ByVal path As String, ByVal field As String, ByVal fileName As String, ByVal content() As Byte, Optional ByVal fields As String = "") As Answer
        Dim boundary As String = "----" & Guid.NewGuid.ToString("N")
        Dim form As New MemoryStream
        Dim write = Sub(text As String) form.Write(Encoding.UTF8.GetBytes(text), 0, Encoding.UTF8.GetByteCount(text))
        For Each pair As String In fields.Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts() As String = pair.Split(New Char() {"="c}, 2)
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & parts(0) & """" & vbCrLf & vbCrLf & parts(1) & vbCrLf)
        Next
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & field & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        form.Write(content, 0, content.Length)
        write(vbCrLf & "--" & boundary & "--" & vbCrLf)
        Return Send(path, form.ToArray(), "multipart/form-data; boundary=" & boundary)
    End Function

    Private Function Send(ByVal path As String, ByVal form() As Byte, ByVal type As String) As Answer
        Dim request As HttpWebRequest = CType(WebRequest.Create(Site.Url & path), HttpWebRequest)
        request.CookieContainer = Cookies
        request.AllowAutoRedirect = False
        request.UserAgent = "SiteTests"
        If Referrer IsNot Nothing Then request.Referer = Referrer
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = type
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
            Using body As New MemoryStream
                response.GetResponseStream().CopyTo(body)
                Return New Answer With {.Status = CInt(response.StatusCode), .Location = response.Headers("Location"), .Body = Encoding.UTF8.GetString(body.ToArray()), .Bytes = body.ToArray()}
            End Using
        End Using
    End Function
End Class
