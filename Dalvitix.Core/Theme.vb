' Moves a theme between a folder under ~/themes/ and a single package. Xml writes the metadata,
' Export adds every file in the folder as a base64 "file" element with a folder-relative path, and
' ExportBinary gzips that text. Importing runs the other way through chained Load overloads:
' stream to bytes, bytes gunzipped to UTF-8 text, text parsed to an XmlDocument whose fields are
' read and whose files are optionally written under the theme folder. Load(DirectoryInfo) reads an
' installed folder's theme.xml, which SaveInfo writes, and GetTemplates fills TemplateFiles for
' WidgetsCount.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Dalvitix.Common


Public NotInheritable Class Theme : Inherits BaseTheme

    Public Container As Container
    ''' <summary>
    ''' 当前主题目录,如:d:\themes\1
    ''' </summary>
    ''' <remarks></remarks>
    Public FullDirectory As String = String.Empty


    ''' <summary>
    ''' 需要在前台读取的模板文件
    ''' </summary>
    ''' <remarks></remarks>
    Public TemplateFiles As New Dictionary(Of String, String)

    ''' <summary>
    ''' 需要在前台读取的样式文件
    ''' </summary>
    ''' <remarks></remarks>
    Public StyleFiles As New Dictionary(Of String, String)

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
        ' Both times start at construction; Load(XmlDocument) replaces them when the package has
        ' pubdate or modified.
        Me.CreateTime = DateTime.Now
        Me.ModifiTime = DateTime.Now


    End Sub


#Region "载入主题"
    ''' <summary>
    ''' 载入主题
    ''' </summary>
    ''' <param name="d"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Load(ByVal d As System.IO.Stream, ByVal WriteFile As Boolean) As Boolean
        Dim l As Integer = d.Length
        ' The stream is read from its start whatever position the caller left it at; the bound l -
        ' 1 gives exactly l bytes, e.g. a length of 5 makes b(0) to b(4).
        d.Seek(0, SeekOrigin.Begin)
        Dim b(l - 1) As Byte
        d.Read(b, 0, l)
        Return Me.Load(b, WriteFile)
    End Function
    Public ReadOnly Property HrefName() As String
        Get
            Return String.Copy("<a href=""" & Functions.Current.XmlEncode(Me.Url) & """>" & Functions.Current.XmlEncode(Me.Name) & "</a>")
        End Get
    End Property


    ''' <summary>
    ''' 导入主题
    ''' </summary>
    ''' <param name="b"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Load(ByVal b() As Byte, ByVal WriteFile As Boolean) As Boolean

        Dim InputStream As New MemoryStream(b)
        Dim decompressed() As Byte = Nothing
        Dim zipStream As New System.IO.Compression.GZipStream(InputStream, IO.Compression.CompressionMode.Decompress)
        Dim outputStream As New System.IO.MemoryStream
        ' bytes(1000) holds 1001 bytes, the chunk size for each Read; a Read returning 0 marks the
        ' end of the decompressed data.
        Dim bytes(1000) As Byte
        Dim len As Integer
        ' The nested Using blocks dispose the output, gzip and input streams in that order;
        ' decompressed is taken before the output stream goes.
        Using InputStream
            Using zipStream
                Using outputStream
                    Do
                        len = zipStream.Read(bytes, 0, bytes.Length)
                        If len <= 0 Then Exit Do
                        outputStream.Write(bytes, 0, len)
                    Loop
                    decompressed = outputStream.ToArray()
                End Using
            End Using
        End Using

        ' UTF-8 matches the encoding ExportBinary uses before compressing, so an exported package
        ' reads back as the same text.
        Dim s As String = System.Text.Encoding.UTF8.GetString(decompressed)

        Return Me.Load(s, WriteFile)

    End Function
    ''' <summary>
    ''' 导入主题
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Load(ByVal s As String, ByVal WriteFile As Boolean) As Boolean
        Dim doc As New XmlDocument
        ' Clearing XmlResolver stops LoadXml from fetching external DTDs or entities the package
        ' text refers to.
        doc.XmlResolver = Nothing
        doc.LoadXml(s)
        Return Me.Load(doc, WriteFile)
    End Function

    ''' <summary>
    ''' 导入主题
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Load(ByVal doc As XmlDocument, ByVal WriteFile As Boolean) As Boolean
        ' Every element is optional and only those present overwrite a field; id is used only
        ' while SlugName is empty, so a slug already set, e.g. by Load(DirectoryInfo) from the
        ' folder name, wins over the package's id.
        If doc.DocumentElement.SelectNodes("id").Count > 0 AndAlso String.IsNullOrEmpty(SlugName) Then Me.SlugName = doc.DocumentElement.SelectSingleNode("id").InnerText
        If doc.DocumentElement.SelectNodes("name").Count > 0 Then Me.Name = doc.DocumentElement.SelectSingleNode("name").InnerText
        If doc.DocumentElement.SelectNodes("url").Count > 0 Then Me.Publish = doc.DocumentElement.SelectSingleNode("url").InnerText
        If doc.DocumentElement.SelectNodes("version").Count > 0 Then Me.Version = doc.DocumentElement.SelectSingleNode("version").InnerText
        If doc.DocumentElement.SelectNodes("description").Count > 0 Then Me.Intro = doc.DocumentElement.SelectSingleNode("description").InnerText

        If doc.DocumentElement.SelectNodes("author/name").Count > 0 Then Me.Author = doc.DocumentElement.SelectSingleNode("author/name").InnerText
        If doc.DocumentElement.SelectNodes("author/url").Count > 0 Then Me.AuthorUrl = doc.DocumentElement.SelectSingleNode("author/url").InnerText
        If doc.DocumentElement.SelectNodes("author/email").Count > 0 Then Me.AuthorEmail = doc.DocumentElement.SelectSingleNode("author/email").InnerText

        If doc.DocumentElement.SelectNodes("source/name").Count > 0 Then Me.Source = doc.DocumentElement.SelectSingleNode("source/name").InnerText
        If doc.DocumentElement.SelectNodes("source/url").Count > 0 Then Me.SourceUrl = doc.DocumentElement.SelectSingleNode("source/url").InnerText

        ' DateTime.Parse reads back the RFC 1123 text that Xml writes; text it cannot parse throws
        ' FormatException out of Load before any file is written.
        If doc.DocumentElement.SelectNodes("pubdate").Count > 0 Then Me.CreateTime = DateTime.Parse(doc.DocumentElement.SelectSingleNode("pubdate").InnerText)
        If doc.DocumentElement.SelectNodes("modified").Count > 0 Then Me.ModifiTime = DateTime.Parse(doc.DocumentElement.SelectSingleNode("modified").InnerText)
        If WriteFile Then
            ' E.g. MapPath giving "d:\themes\" and SlugName "blue" make "d:\themes\blue"; the slug
            ' is appended as it stands.
            Me.FullDirectory = Me.Container.MapPath("~/themes/") & Me.SlugName

            Dim folders As New List(Of String)
            Dim uniqueFolders As New Dictionary(Of String, String)
            Dim filePaths As New List(Of String)
            Dim fileBytes As New List(Of Byte())

            ' The theme folder itself must resolve to a folder inside ~/themes/; a missing id,
            ' or one such as "..\x" or ".", makes every file skipped and the load fail.
            Dim InThemes As Boolean = IsWithin(Me.FullDirectory, Me.Container.MapPath("~/themes/")) AndAlso Not IsWithin(Me.Container.MapPath("~/themes/"), Me.FullDirectory)
            Dim Written As Boolean = InThemes

            For Each n As XmlNode In doc.DocumentElement.SelectNodes("file")
                ' The path attribute is appended to the folder; Export writes it with a leading
                ' separator, e.g. "d:\themes\blue" and "\template\index.html" give
                ' "d:\themes\blue\template\index.html". Either separator in it becomes this
                ' system's, since a package exported on Linux has "/" where Windows has "\".
                Dim p As String = Me.FullDirectory & n.Attributes("path").Value.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
                ' Entries without a separator, or resolving outside the theme folder, are
                ' skipped silently.
                If InStr(p, Path.DirectorySeparatorChar) > 0 AndAlso InThemes AndAlso IsWithin(p, Me.FullDirectory) Then
                    ' InStrRev gives the 1-based position of the last separator, e.g. 24 in
                    ' "d:\themes\blue\template\index.html".
                    Dim i As Integer = InStrRev(p, Path.DirectorySeparatorChar)

                    ' Left keeps the trailing separator, e.g. "d:\themes\blue\template\".
                    folders.Add(Left(p, i))
                    filePaths.Add(p)
                    ' Base64 is decoded during the scan, so malformed content throws
                    ' FormatException before any folder is created or file written.
                    fileBytes.Add(Convert.FromBase64String(n.InnerText))
                End If
            Next

            For Each s As String In folders
                ' The Dictionary keeps each folder once so it is created once; its default
                ' comparison is case-sensitive, so paths differing only in case count as two.
                If Not uniqueFolders.ContainsKey(s) Then
                    uniqueFolders.Add(s, s)
                End If

            Next

            For Each s As String In uniqueFolders.Values
                ' CreateDirectory also creates missing parent folders and does nothing for one
                ' that already exists.
                My.Computer.FileSystem.CreateDirectory(s)
            Next

            ' filePaths and fileBytes are parallel lists; index i pairs a path with its bytes.
            For i As Integer = 0 To filePaths.Count - 1
                Try
                    ' Overwrites existing files; after a failed write the rest are still
                    ' written, and the method returns False.
                    My.Computer.FileSystem.WriteAllBytes(filePaths(i), fileBytes(i), False)
                Catch ex As Exception
                    Written = False
                End Try

            Next

            Return Written
        End If
        ' Without WriteFile only the metadata fields are set.
        Return True

    End Function

    ''' <summary>
    ''' Tells whether fullPath is root or lies beneath it. GetFullPath first resolves "." and ".."
    ''' segments, and a separator is added to both so a sibling with a longer name fails:
    ''' "d:\themes\bluex\" does not start with "d:\themes\blue\". Case is ignored, and any
    ''' exception, such as from an invalid path, gives False.
    ''' </summary>
    Private Shared Function IsWithin(ByVal fullPath As String, ByVal root As String) As Boolean
        Try
            Dim sep As Char = System.IO.Path.DirectorySeparatorChar
            Dim r As String = System.IO.Path.GetFullPath(root).TrimEnd(sep) & sep
            Dim f As String = System.IO.Path.GetFullPath(fullPath).TrimEnd(sep) & sep
            Return f.StartsWith(r, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 导入主题
    ''' </summary>
    ''' <param name="DirectoryInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Load(ByVal DirectoryInfo As System.IO.DirectoryInfo) As Boolean
        If DirectoryInfo.Exists Then
            ' SlugName is set before Load(doc, False) runs, so the id in theme.xml does not
            ' replace the folder name.
            Me.SlugName = String.Copy(DirectoryInfo.Name)
            Me.FullDirectory = String.Copy(DirectoryInfo.FullName)
            If My.Computer.FileSystem.FileExists(Me.FullDirectory & "\theme.xml") Then
                ' If theme.xml cannot be read or parsed the error is swallowed and True is still
                ' returned, keeping the folder-derived values and any fields set before the
                ' failure.
                Try
                    Dim doc As New XmlDocument
                    doc.XmlResolver = Nothing
                    doc.Load(Me.FullDirectory & "\theme.xml")
                    Return Me.Load(doc, False)
                Catch ex As Exception

                End Try
            Else
                Me.Name = String.Copy(Me.SlugName)
            End If
            Return True
        Else
            Return False
        End If
    End Function
    Public Function SaveInfo() As Boolean
        ' Only the metadata from Xml is written, overwriting any existing theme.xml; the theme's
        ' other files are left alone.
        My.Computer.FileSystem.WriteAllText(Me.FullDirectory & "\theme.xml", Me.Xml, False)
        Return True
    End Function
#End Region

#Region "主题导出为string"
    Public Overrides ReadOnly Property Url() As String
        Get
            Return Me.Publish
        End Get
    End Property
    Public ReadOnly Property FileName() As String
        Get
            Return Me.SlugName & ".dti"
        End Get
    End Property
    ''' <summary>
    ''' 导出文本
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Xml() As String
        Get
            Dim x As String = String.Empty
            Dim d As New MemoryStream
            ' UTF8Encoding(False) writes no byte-order mark, so the decoded string starts with the
            ' XML declaration itself and Export can pass it straight to LoadXml.
            Dim wr As New XmlTextWriter(d, New UTF8Encoding(False))
            wr.Formatting = Formatting.Indented

            Using d

                ' Standalone is declared; the root's version attribute comes from the container's
                ' APPLICATION_PRODUCT_VERSION item, while the version element carries the theme's
                ' own.
                wr.WriteStartDocument(True)
                wr.WriteStartElement("theme")
                wr.WriteAttributeString("version", Me.Container.Config.Item("APPLICATION_PRODUCT_VERSION").Value)

                wr.WriteElementString("id", Me.SlugName)
                wr.WriteElementString("name", Me.Name)
                wr.WriteElementString("url", Me.Publish)

                wr.WriteStartElement("author")
                wr.WriteElementString("name", Me.Author)
                wr.WriteElementString("email", Me.AuthorEmail)
                wr.WriteElementString("url", Me.AuthorUrl)
                wr.WriteEndElement()

                wr.WriteStartElement("source")
                wr.WriteElementString("name", Me.Source)
                wr.WriteElementString("email", "")
                wr.WriteElementString("url", Me.SourceUrl)
                wr.WriteEndElement()

                wr.WriteElementString("version", Me.Version)
                wr.WriteElementString("description", Me.Intro)

                ' Times are written in UTC with the "R" (RFC 1123) pattern, which
                ' Load(XmlDocument) parses back.
                wr.WriteElementString("pubdate", Me.CreateTime.ToUniversalTime.ToString("R"))
                wr.WriteElementString("modified", Me.ModifiTime.ToUniversalTime.ToString("R"))
                wr.WriteEndElement()
                ' Close flushes the writer's buffered output into d before ToArray reads it;
                ' MemoryStream.ToArray still works on a closed stream.
                wr.Close()
                x = Encoding.UTF8.GetString(d.ToArray)
            End Using
            Return x

        End Get
    End Property

    Public Overrides Property Name() As String
        Get
            ' An empty name falls back to the slug and is stored in the base, so it keeps that
            ' value even if SlugName changes later.
            If String.IsNullOrEmpty(MyBase.Name) Then
                MyBase.Name = Me.SlugName
            End If
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property
    ''' <summary>
    ''' 导出xml
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Export() As String
        ' Every file in the folder and its subfolders, theme.xml included, is embedded, each read
        ' whole into memory as base64.
        Dim l As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Me.FullDirectory, FileIO.SearchOption.SearchAllSubDirectories, "*.*")

        Dim xml As New XmlDocument
        xml.LoadXml(Me.Xml)
        For Each s As String In l
            Dim e As XmlNode = xml.CreateElement("file")
            e.InnerText = Convert.ToBase64String(My.Computer.FileSystem.ReadAllBytes(s))
            Dim a As XmlAttribute = xml.CreateAttribute("path")
            ' Only the first occurrence of FullDirectory is cut, e.g.
            ' "d:\themes\blue\template\index.html" gives "\template\index.html", the
            ' leading-separator form Load(XmlDocument) appends to its folder.
            a.Value = Replace(s, Me.FullDirectory, String.Empty, 1, 1)
            e.Attributes.Append(a)
            xml.DocumentElement.AppendChild(e)

        Next
        Dim sw As New StringWriter
        xml.WriteTo(New XmlTextWriter(sw))
        Return sw.ToString

    End Function

    Public Function ExportBinary() As Byte()
        Dim s As String = Me.Export
        Dim b() As Byte = Text.Encoding.UTF8.GetBytes(s)
        Dim c() As Byte = Nothing
        Dim d As New MemoryStream
        ' The last argument leaves d open, so closing the gzip stream writes its final block while
        ' d stays readable; the result is what Load(Byte()) decompresses.
        Dim e As Stream = New System.IO.Compression.GZipStream(d, IO.Compression.CompressionMode.Compress, True)
        Using d
            Using e

                e.Write(b, 0, b.Length)
                e.Close()
                c = d.ToArray
            End Using
        End Using
        Return c
    End Function

#End Region

    Public Function [Del]() As Boolean
        ' The folder and everything in it are deleted; a missing folder ends the function without
        ' a Return, giving False.
        If My.Computer.FileSystem.DirectoryExists(Me.FullDirectory) Then
            My.Computer.FileSystem.DeleteDirectory(Me.FullDirectory, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Return True
        End If
    End Function
    Public Function GetTemplates() As Boolean
        ' FullDirectory is rebuilt from the slug, so templates come from ~/themes/<slug>/template/
        ' even when the theme was loaded from another folder.
        Me.FullDirectory = Me.Container.MapPath("~/themes/") & Me.SlugName
        Dim filePath As String
        Dim folder As String = Me.FullDirectory & "\template\"
        If My.Computer.FileSystem.DirectoryExists(folder) Then
            For Each filePath In My.Computer.FileSystem.GetFiles(folder)
                Dim f As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(filePath)
                ' Only files directly in the folder with the exact extension ".html" count; the
                ' key is the name with that text removed, e.g. "index.html" becomes "index".
                ' TemplateFiles is not cleared first, so a second call on one instance throws on
                ' the first repeated key.
                If f.Extension = ".html" Then
                    Me.TemplateFiles.Add(f.Name.Replace(f.Extension, ""), My.Computer.FileSystem.ReadAllText(f.ToString))
                End If
            Next
        End If
    End Function

    Public ReadOnly Property WidgetsCount() As Integer
        Get
            ' Gives the highest-numbered widget template present, not how many exist: with only
            ' "widget" and "widget3" loaded the result is 3.
            Dim i As Integer = 0
            If Me.TemplateFiles.ContainsKey("widget") Then i = 1
            If Me.TemplateFiles.ContainsKey("widget2") Then i = 2

            If Me.TemplateFiles.ContainsKey("widget3") Then i = 3
            If Me.TemplateFiles.ContainsKey("widget4") Then i = 4
            If Me.TemplateFiles.ContainsKey("widget5") Then i = 5
            Return i
        End Get
    End Property
End Class
