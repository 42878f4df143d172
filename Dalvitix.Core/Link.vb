Imports Dalvitix.Common
Imports Dalvitix.Common.ExtensionMethods

Partial Public MustInherit Class Link
    Inherits BaseLink

#Region "Construct"
    ''' <summary>
    ''' Keeps the container because the Href getter and setter need the site host.
    ''' </summary>
    Public Sub New(ByVal Container As Container)
        Me.Container = Container
    End Sub
#End Region

#Region "Properties"

    Public Container As Container

    Public Overrides Property Href As String
        Get
            ' Inside its own getter, assigning to Href sets the return value. The stored
            ' placeholder is expanded to the current host.
            Href = MyBase.Href
            If String.IsNullOrEmpty(Href) = False And String.IsNullOrEmpty(Container.Site.Host) = False Then
                Href = Href.Replace("{%HostDirectory%}", Container.Site.Host)
            End If
        End Get
        Set(ByVal value As String)
            Dim s = value
            ' Every occurrence of the site host becomes {%HostDirectory%}, so a link survives a
            ' host change. An empty host stores the value unchanged.
            If String.IsNullOrEmpty(s) = False And String.IsNullOrEmpty(Container.Site.Host) = False Then
                s = s.Replace(Container.Site.Host, "{%HostDirectory%}")
            End If

            MyBase.Href = s

        End Set
    End Property


    Public Overridable ReadOnly Property IsTarget As Boolean
        Get
            ' The getter has no other Return, so an empty Target yields False; IsImage below works
            ' the same way.
            If String.IsNullOrEmpty(Target) = False Then
                Return True
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property IsImage As Boolean
        Get
            If String.IsNullOrEmpty(Image) = False Then
                Return True
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property HrefName As String
        Get
            Dim Result As String
            Result = "<a"
            ' Url, Target and Name are each XML-encoded. The target attribute is written only when
            ' Target is set.
            Result += " href=""" + Functions.Current.XmlEncode(Url) + """"

            If String.IsNullOrEmpty(Target) = False Then
                Result += " target=""" + Functions.Current.XmlEncode(Target) + """"
            End If
            Result += ">"
            Result += Functions.Current.XmlEncode(Name)
            Result += "</a>"

            Return Result
        End Get
    End Property

    Public Overrides ReadOnly Property Url As String
        Get
            ' Returns the Href already expanded with the current host.
            Return Href
        End Get
    End Property

#End Region

End Class
