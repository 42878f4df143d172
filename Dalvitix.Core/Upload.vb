Imports System
Imports System.IO

''' <summary>
''' Adds disk storage and HTML rendering to BaseUpload. File paths are derived from CreateTime, GUID
''' and OriginalName, file data is cached in Bytes, and related uploads are found through Container.
''' </summary>
Public MustInherit Class Upload
	Inherits Dalvitix.Core.BaseUpload
	''' <summary>
	''' FullDirectory is computed once here from the SITE_UPLOAD_DIRECTORY setting, so a later
	''' change to that setting does not move this instance's files.
	''' </summary>
	Sub New(ByVal Container As Container)
		Me.Container = Container
		Me.FullDirectory = Me.Container.MapPath("~/" & Me.Container.Config("SITE_UPLOAD_DIRECTORY").Value)
	End Sub
	Public Container As Container
	Public FullDirectory As String = String.Empty
	''' <summary>
	''' Holds the bytes last saved or loaded; LoadFile treats any non-Nothing value as already
	''' loaded and does not read the disk.
	''' </summary>
	Public Bytes As Byte() = Nothing
	''' <summary>
	''' Builds embeddable HTML from Type, which SelectType sets. Unknown, Zip, Audio and Document
	''' types all get the plain titled anchor of Case Else, while Movie markup is chosen by
	''' extension: mov, then rm/ra/rma, then a default player.
	''' </summary>
	Public Overridable ReadOnly Property Link() As String
		Get
			Select Case Me.Type
				Case UploadType.Movie
					Select Case Me.Extension.Replace(".", "")
						Case "mov"
							Return "<object classid=""clsid:02bf25d5-8c17-4b23-bc80-d3488abddc6b"" width=""100"" height=""100"" codebase=""http://www.apple.com/qtactivex/qtplugin.cab#version=6,0,2,0""><param name=""src"" value=""" & Me.Url & """ /><embed type=""video/quicktime"" width=""100"" height=""100"" src=""" & Me.Url & """></embed></object>"
						Case "rm", "ra", "rma"
							Return "<object classid=""clsid:cfcdaa03-8be4-11cf-b84b-0020afbbccfa"" width=""100"" height=""100"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,40,0""><param name=""src"" value=""" & Me.Url & """ /><embed type=""audio/x-pn-realaudio-plugin"" width=""100"" height=""100"" src=""" & Me.Url & """></embed></object>"
						Case Else
							Return "<object classid=""clsid:6bf52a52-394a-11d3-b153-00c04f79faa6"" width=""100"" height=""100"" codebase=""http://activex.microsoft.com/activex/controls/mplayer/en/nsmp2inf.cab#Version=5,1,52,701""><param name=""url"" value=""" & Me.Url & """ /><embed type=""application/x-mplayer2"" width=""100"" height=""100"" url=""" & Me.Url & """></embed></object>"
					End Select
				Case UploadType.Flash
					Return "<object classid=""clsid:d27cdb6e-ae6d-11cf-96b8-444553540000"" width=""100"" height=""100"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,40,0""><param name=""src"" value=""" & Me.Url & """ /><embed type=""application/x-shockwave-flash"" width=""100"" height=""100"" src=""" & Me.Url & """></embed></object>"
				Case UploadType.Image
					' A thumbnail shows its own image but links to its parent's URL. If the parent
					' is not found, OriginalUrl is empty and the href is empty too.
					If Me.IsThumb Then
						Return "<a href=""" & Me.OriginalUrl & """ target=""_blank""><img src=""" & Me.Url & """ alt=""" & Dalvitix.Common.Functions.Current.XmlEncode(Me.Title) & """/></a>"
					Else
						Return "<a href=""" & Me.Url & """ target=""_blank""><img src=""" & Me.Url & """ alt=""" & Dalvitix.Common.Functions.Current.XmlEncode(Me.Title) & """/></a>"
					End If
				Case Else
					Return "<a href=""" & Me.Url & """ target=""_blank"">" & Dalvitix.Common.Functions.Current.XmlEncode(Me.Title) & "</a>"
			End Select
		End Get
	End Property
	Public Overridable ReadOnly Property OriginalLink() As String
		Get
			' Only a thumbnail with no ThumbGUID of its own looks up its parent by ParentGUID, and
			' each read runs a fresh Load. Any other upload, or a parent that is not found, yields
			' an empty string.
			If (Me.IsThumb And Me.ThumbGUID = Guid.Empty) Then
				Dim item As Upload = Me.Container.GetUploadList.Load(Me.ParentGUID)
				If (Not IsNothing(item)) Then
					Return item.Link
				End If
			End If
			Return String.Empty
		End Get
	End Property
	Public Overridable ReadOnly Property ThumbLink() As String
		Get
			' Mirror of OriginalLink: a non-thumbnail that points to a thumbnail through ThumbGUID
			' returns that thumbnail's Link.
			If (Not Me.IsThumb And Me.ThumbGUID <> Guid.Empty) Then
				Dim item As Upload = Me.Container.GetUploadList.Load(Me.ThumbGUID)
				If (Not IsNothing(item)) Then
					Return item.Link
				End If
			End If
			Return String.Empty
		End Get
	End Property
	''' <summary>
	''' Same conditions and lookup as OriginalLink, but returns the parent's Url instead of its
	''' markup.
	''' </summary>
	Public Overridable ReadOnly Property OriginalUrl() As String
		Get
			If (Me.IsThumb And Me.ThumbGUID = Guid.Empty) Then
				Dim item As Upload = Me.Container.GetUploadList.Load(Me.ParentGUID)
				If (Not IsNothing(item)) Then
					Return item.Url
				End If
			End If
			Return String.Empty
		End Get
	End Property
	Public Overridable ReadOnly Property ThumbUrl() As String
		Get
			If (Not Me.IsThumb And Me.ThumbGUID <> Guid.Empty) Then
				Dim item As Upload = Me.Container.GetUploadList.Load(Me.ThumbGUID)
				If (Not IsNothing(item)) Then
					Return item.Url
				End If
			End If
			Return String.Empty
		End Get
	End Property
	Public Overridable ReadOnly Property FullFileName() As String
		Get
			Return (Me.FullDirectory & Me.FileName).Replace("/", "\")
		End Get
	End Property
	Public Overridable ReadOnly Property FileName() As String
		Get
			' Nothing here is stored. The path is built from CreateTime's year and two-digit
			' month, the 32 hex digits of GUID, and Extension, so changing any of these after
			' SaveFile points LoadFile and DelFile at a different file. OriginalName and IsThumb
			' count too, because they drive Extension.
			Return "/" & Me.CreateTime.ToString("yyyy") & "/" & Me.CreateTime.ToString("MM") & "/" & Me.GUID.ToString.Replace("-", "") & Me.Extension
		End Get
	End Property
	Public Overridable ReadOnly Property Title() As String
		Get
			If String.IsNullOrEmpty(Me.Name) Then
				Return Me.OriginalName
			End If
			Return Me.Name
		End Get
	End Property
	Public Overrides ReadOnly Property Url() As String
		Get
			' The extension comes from the uploaded name, so the address is escaped.
			Return Uri.EscapeUriString(Me.Container.Site.Host & Me.Container.Config("SITE_UPLOAD_DIRECTORY").Value & Me.FileName)
		End Get
	End Property
	''' <summary>
	''' Uses binary multiples with one decimal place; for example, Size 1536 gives 1536 / 1024 =
	''' 1.5, shown as 1.5KB. A Size of zero or less returns "0" with no unit.
	''' </summary>
	Public Overridable ReadOnly Property SizeText() As String
		Get
			If (Me.Size >= 1073741824) Then
				Return (Me.Size / 1073741824).ToString("#.0") & "GB"
			End If
			If (Me.Size >= 1048576) Then
				Return (Me.Size / 1048576).ToString("#.0") & "MB"
			End If
			If (Me.Size >= 1024) Then
				Return (Me.Size / 1024).ToString("#.0") & "KB"
			End If
			If (Me.Size > 0) Then
				Return Me.Size.ToString & "B"
			End If
			Return "0"
		End Get
	End Property
	''' <summary>
	''' Returns the lowercase text from the last dot onward, dot included. For Photo.Final.PNG,
	''' length 15 and the last dot at position 12 give Right(..., 4) = .png. A name with no dot, or
	''' an empty name, gives an empty string, and a thumbnail is always .jpg.
	''' </summary>
	Public Overridable ReadOnly Property Extension() As String
		Get
			If Me.IsThumb Then
				Return ".jpg"
			End If
			If Not String.IsNullOrEmpty(Me.OriginalName) Then
				If (InStr(Me.OriginalName.ToLower, ".") > 0) Then
					Return Microsoft.VisualBasic.Right(Me.OriginalName.ToLower, (Me.OriginalName.Length - InStrRev(Me.OriginalName, ".") + 1))
				Else
					Return String.Empty
				End If
			End If
			Return String.Empty
		End Get
	End Property

	''' <summary>
	''' Requires a stream that supports Length and Seek and whose length fits in an Integer. It
	''' rewinds to the start, reads into a single buffer and hands that buffer to the byte overload.
	''' </summary>
	Public Overridable Function SaveFile(ByVal input As IO.Stream) As Boolean
		Dim size As Integer = CInt(input.Length)
		input.Seek(0, IO.SeekOrigin.Begin)
		Dim buffer As Byte() = New Byte(size - 1) {}
		input.Read(buffer, 0, size)
		Return SaveFile(buffer)
	End Function
	''' <summary>
	''' Convert.FromBase64String throws FormatException on text that is not valid Base64, so nothing
	''' is cached or written in that case.
	''' </summary>
	Public Overridable Function SaveFile(ByVal base64 As String) As Boolean
		Return Me.SaveFile(Convert.FromBase64String(base64))
	End Function
	''' <summary>
	''' Bytes is set before the directory check, so a False return still leaves the data cached. The
	''' folder is everything up to the last backslash of FullFileName and is created if it is
	''' absent; an existing file is overwritten because append is False.
	''' </summary>
	Public Overridable Function SaveFile(ByVal b() As Byte) As Boolean
		Me.Bytes = b
		If String.IsNullOrEmpty(Me.FullDirectory) Then
			Return False
		End If
		Dim i As Integer = InStrRev(Me.FullFileName, "\")
		Dim dir As String = Left(Me.FullFileName, i)
		If Not My.Computer.FileSystem.DirectoryExists(dir) Then
			My.Computer.FileSystem.CreateDirectory(dir)
		End If
		My.Computer.FileSystem.WriteAllBytes(Me.FullFileName, Me.Bytes, False)
		Return True
	End Function
	''' <summary>
	''' Cached Bytes count as loaded without touching the disk. If nothing is cached and the file is
	''' missing, the function ends without a Return and yields the Boolean default, False.
	''' </summary>
	Public Overridable Function LoadFile() As Boolean
		If IsNothing(Me.Bytes) Then
			If My.Computer.FileSystem.FileExists(Me.FullFileName) Then
				Me.Bytes = My.Computer.FileSystem.ReadAllBytes(Me.FullFileName)
				Return True
			End If
		Else
			Return True
		End If
	End Function
	''' <summary>
	''' Returns False when the file is absent, and leaves Bytes as it is either way.
	''' </summary>
	Public Overridable Function DelFile() As Boolean
		If My.Computer.FileSystem.FileExists(Me.FullFileName) Then
			My.Computer.FileSystem.DeleteFile(Me.FullFileName)
			Return True
		End If
	End Function

	''' <summary>
	''' Maps the dot-less lowercase extension to an UploadType, stores it in Type and also returns
	''' it. Call it after OriginalName is set, since Link reads Type; a thumbnail always becomes
	''' Image through .jpg.
	''' </summary>
	Public Overridable Function SelectType() As UploadType
		Dim ext As String = Me.Extension.Replace(".", "")
		Select Case ext
			Case "swf"
				Me.Type = UploadType.Flash
			Case "zip", "rar", "7z", "cab", "arj", "ace", "tar", "gzip", "z", "gz"
				Me.Type = UploadType.Zip
			Case "mp3", "wma", "ra", "wav", "ram", "au"
				Me.Type = UploadType.Audio
			Case "mov", "wmv", "asf", "mpeg", "avi", "rm"
				Me.Type = UploadType.Movie
			Case "doc", "pdf", "wps", "ppt", "xls", "xml", "html", "htm", "txt", "rtf", "wri", "chm", "pdg", "vb", "js", "vbs", "cs", "php", "java", "asp"
				Me.Type = UploadType.Document
			Case "gif", "jpg", "jpeg", "bmp", "png"
				Me.Type = UploadType.Image
			Case Else
				Me.Type = UploadType.Unknown
		End Select
		Return Me.Type
	End Function
	''' <summary>
	''' Keeps only the final path segment: slashes become backslashes and only the text after the
	''' last one is stored. For example, C:\docs\a.txt becomes a.txt and folder/b.png becomes b.png,
	''' while Nothing or an empty value passes through unchanged.
	''' </summary>
	Public Overrides Property OriginalName() As String
		Get
			Return MyBase.OriginalName
		End Get
		Set(ByVal value As String)
			If Not String.IsNullOrEmpty(value) Then
				value = Replace(value, "/", "\")
				If InStr(value, "\") > 0 Then
					Dim parts As String() = Split(value, "\")
					If parts.Length > 0 Then
						value = parts(parts.Length - 1)
					End If
				End If
			End If
			MyBase.OriginalName = value
		End Set
	End Property
End Class
