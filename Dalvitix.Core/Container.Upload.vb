Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    Public MustOverride Function NewUpload() As Upload

    ''' <summary>
    ''' Return a UploadList object.
    ''' </summary>
    Public MustOverride Function GetUploadList() As UploadList


#End Region

End Class
