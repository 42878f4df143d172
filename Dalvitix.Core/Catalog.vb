Imports Dalvitix.Common
Imports Dalvitix.Common.ExtensionMethods

Partial Public MustInherit Class Catalog
    Inherits BaseCategory

#Region "Construct"
    ''' <summary>
    ''' Keeps the container because Url reaches through it for the site name, the host and both URL
    ''' configs. Nothing else is set here.
    ''' </summary>
    Public Sub New(ByVal Container As Container)
        Me.Container = Container
    End Sub

#End Region

#Region "Properties"

    Public Overridable Property Container As Container

    Public Overrides ReadOnly Property Type As CategoryType
        Get
            Return CategoryType.Catalog
        End Get
    End Property

    Public Overridable ReadOnly Property HrefName() As String
        Get
            ' Only the name is XML-encoded, so characters such as < or & in a catalog name are
            ' escaped. Url goes in as built.
            Return String.Copy("<a href=""" & Me.Url & """>" & Functions.Current.XmlEncode(Me.Name) & "</a>")
        End Get
    End Property

    Public Overrides ReadOnly Property Url() As String
        Get
            ' The clone receives the token values set below. The shared ActionSplitConfig is left
            ' as it was for every other URL built from it.
            Dim c As ItemConfig(Of Item) = Me.Container.ActionSplitConfig.Clone()
            c("{%SiteName%}").Value = Me.Container.Site.Name
            c("{%CategoryID%}").Value = Me.ID.ToString
            c("{%HostDirectory%}").Value = Me.Container.Site.Host
            ' Expands the "blog_catalog_list" action template with the filled tokens. For example,
            ' ID 5 puts "5" wherever {%CategoryID%} appears.
            Return Functions.Current.GetUrlbyRegex(Me.Container.ActionConfig("blog_catalog_list").Value, c)
        End Get
    End Property

    ''' <summary>
    ''' CatalogName and the three properties after it only alias the inherited Name, Description,
    ''' Image and Content. They read and write those properties directly.
    ''' </summary>
    Public Overridable Property CatalogName As String
        Get
            Return Name
        End Get
        Set(ByVal value As String)
            Me.Name = value
        End Set
    End Property
    Public Overridable Property CatalogDescription As String
        Get
            Return Description
        End Get
        Set(ByVal value As String)
            Me.Description = value
        End Set
    End Property
    Public Overridable Property CatalogImage As String
        Get
            Return Image
        End Get
        Set(ByVal value As String)
            Me.Image = value
        End Set
    End Property

    Public Overridable Property CatalogContent As String
        Get
            Return Content
        End Get
        Set(ByVal value As String)
            Me.Content = value
        End Set
    End Property

#End Region

End Class
