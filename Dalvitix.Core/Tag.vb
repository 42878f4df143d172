' Represents a tag category and builds its link. Url fills the site name, tag ID and host into a
' clone of the container's URL placeholder settings, then applies them to the "blog_tags_list"
' action pattern. HrefName wraps that URL in an anchor. TagList declares storage operations that
' every subclass must provide.
Imports Dalvitix.Common

Public MustInherit Class Tag : Inherits BaseCategory
    Public Container As Container

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
    End Sub
    Public Overrides ReadOnly Property Type() As CategoryType
        Get
            Return CategoryType.Tag
        End Get
    End Property

    Public Overridable ReadOnly Property HrefName() As String
        Get
            ' Only the name is XML-encoded; the URL is inserted exactly as Url returns it.
            Return String.Copy("<a href=""" & Me.Url & """>" & Functions.Current.XmlEncode(Me.Name) & "</a>")
        End Get
    End Property


    Public Overrides ReadOnly Property Url() As String
        Get
            ' The placeholders are written into the object Clone returns rather than into
            ' ActionSplitConfig itself, and the ID goes in as its decimal text, e.g. 42 becomes
            ' "42".
            Dim c As ItemConfig(Of Item) = Me.Container.ActionSplitConfig.Clone()
            c("{%SiteName%}").Value = Me.Container.Site.Name
            c("{%TagID%}").Value = Me.ID.ToString
            c("{%HostDirectory%}").Value = Me.Container.Site.Host


            Return Functions.Current.GetUrlbyRegex(Me.Container.ActionConfig("blog_tags_list").Value, c)

        End Get
    End Property
End Class

Public MustInherit Class TagList : Inherits BaseList(Of Tag)
    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Integer) As Boolean
    Public MustOverride Overrides Function Del(ByVal GUID As System.Guid) As Boolean
    Public MustOverride Overrides Function Insert(ByVal Entry As Tag) As Boolean
    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Tag) As Boolean
    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean
    Public MustOverride Overrides Function Load(ByVal ID As Integer) As Tag
    Public MustOverride Overrides Function Load(ByVal ID As Integer, ByRef Entry As Tag) As Boolean
    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid) As Tag
    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid, ByRef Entry As Tag) As Boolean
    Public MustOverride Overrides Function Update(ByVal ID As Integer, ByVal Entry As Tag) As Boolean
    Public MustOverride Overrides Function Update(ByVal GUID As System.Guid, ByVal Entry As Tag) As Boolean
End Class
