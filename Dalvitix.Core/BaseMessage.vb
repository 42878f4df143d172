''' <summary>
''' Base for comments and other messages: the stored columns of a message.
''' </summary>
Public MustInherit Class BaseMessage
    Inherits BaseEntry

    Public Overridable Property ID As Integer
    Public Overridable Property GUID As Guid
    Public Overridable Property Name As String
    Public Overridable Property Content As String
    Public Overridable Property CreateTime As Date
    Public Overridable Property ModifiTime As Date
    Public Overridable Property SiteGUID As Guid
    Public Overridable Property UserGUID As Guid
    Public Overridable Property PostGUID As Guid
    Public Overridable Property Email As String
    Public Overridable Property HomePage As String
    Public Overridable Property Replay As String
    Public Overridable Property IsSpam As Boolean
    Public Overridable Property IP As String
    Public Overridable Property Agent As String

    ''' <summary>
    ''' Strings start empty; the backing fields are set directly, so no override runs here.
    ''' </summary>
    Public Sub New()
        _Name = String.Empty
        _Content = String.Empty
        _Email = String.Empty
        _HomePage = String.Empty
        _Replay = String.Empty
        _IP = String.Empty
        _Agent = String.Empty
    End Sub

    Public Overridable ReadOnly Property Type As MessageType
        Get
            Return MessageType.Unknown
        End Get
    End Property
End Class
