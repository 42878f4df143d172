' Defines an abstract module entity tied to a Container, plus the abstract storage contract for
' module collections. Content is stored with the site host swapped for the {%HostDirectory%} token
' and read back with the token expanded. Widget placement is kept as a ModuleWidget flag set,
' written by SetWidgets and read by the IsWidget properties. GetLinks refills Links from the
' container's link list, filtered on this module's GUID.
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports Dalvitix.Common

Public MustInherit Class [Module]
    Inherits BaseModule

    Public Links As New List(Of Link)()

    ''' <summary>
    ''' Content reads the site host through this field and GetLinks gets its link list through it,
    ''' so it must be set before either is used.
    ''' </summary>
    Public Container As Container

    Public Sub New(ByVal Container As Container)
        Me.Container = Container
    End Sub

    ''' <summary>
    ''' True only for ModuleType.List; Return Nothing in a Boolean property yields False, which is
    ''' what the other Is properties here rely on too.
    ''' </summary>
    Public Overridable ReadOnly Property IsList() As Boolean
        Get
            If Me.Type = ModuleType.List Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IsHtmlArea() As Boolean
        Get
            If Me.Type = ModuleType.HtmlArea Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Round trip with host "/site/": setting "img /site/a.png" stores "img
    ''' {%HostDirectory%}a.png", and reading turns it back into "img /site/a.png". Neither direction
    ''' rewrites anything when the text or the host is empty; And evaluates both checks every time.
    ''' </summary>
    Public Overrides Property Content() As String
        Get
            Dim s As String = MyBase.Content
            If Not System.String.IsNullOrEmpty(s) And Not System.String.IsNullOrEmpty(Me.Container.Site.Host) Then
                s = s.Replace("{%HostDirectory%}", Me.Container.Site.Host)
            End If
            Return s
        End Get
        Set(ByVal Value As String)
            Dim s As String = Value
            If Not System.String.IsNullOrEmpty(s) And Not System.String.IsNullOrEmpty(Me.Container.Site.Host) Then
                s = s.Replace(Me.Container.Site.Host, "{%HostDirectory%}")
            End If
            MyBase.Content = s
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the whole flag set, so any flag not passed as True is cleared. Each flag is Xor-ed
    ''' at most once onto ModuleWidget.None, so with distinct bits it acts like Or: True, False,
    ''' True, False, False sets Widget and Widget3.
    ''' </summary>
    Public Overridable Sub SetWidgets(ByVal Widget As Boolean, ByVal Widget2 As Boolean, ByVal Widget3 As Boolean, ByVal Widget4 As Boolean, ByVal Widget5 As Boolean)
        Dim w As ModuleWidget = Nothing
        w = ModuleWidget.None
        If Widget Then
            w = w Xor ModuleWidget.Widget
        End If
        If Widget2 Then
            w = w Xor ModuleWidget.Widget2
        End If
        If Widget3 Then
            w = w Xor ModuleWidget.Widget3
        End If
        If Widget4 Then
            w = w Xor ModuleWidget.Widget4
        End If
        If Widget5 Then
            w = w Xor ModuleWidget.Widget5
        End If
        Me.Widget = w
    End Sub

    Public Overridable ReadOnly Property IsWidget() As Boolean
        Get
            Dim w As ModuleWidget = Widget
            ' Not binds tighter than And, so (Not w) And flag is zero only when every bit of the
            ' flag is set in w; IsWidget2 to IsWidget5 repeat this test for their own flag.
            If (Not w And ModuleWidget.Widget) = 0 Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IsWidget2() As Boolean
        Get
            Dim w As ModuleWidget = Widget
            If (Not w And ModuleWidget.Widget2) = 0 Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IsWidget3() As Boolean
        Get
            Dim w As ModuleWidget = Widget
            If (Not w And ModuleWidget.Widget3) = 0 Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IsWidget4() As Boolean
        Get
            Dim w As ModuleWidget = Widget
            If (Not w And ModuleWidget.Widget4) = 0 Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IsWidget5() As Boolean
        Get
            Dim w As ModuleWidget = Widget
            If (Not w And ModuleWidget.Widget5) = 0 Then
                Return True
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Clears Links first, then copies in whatever the container's link list holds after listing on
    ''' ModuleGUID equal to this module's GUID.
    ''' </summary>
    Public Overridable Sub GetLinks(Optional ByVal Full As Boolean = True)
        Me.Links.Clear()
        Dim source As LinkList = Me.Container.GetLinkList
        source.List(New String() {"ModuleGUID"}, New Object() {GUID})
        For Each l As Link In source.Items
            Me.Links.Add(l)
        Next
    End Sub

End Class

''' <summary>
''' Storage contract for modules: every create, read, update, delete and listing member is abstract,
''' so a concrete data layer supplies each one, by ID and by GUID where both overloads exist.
''' </summary>
Public MustInherit Class ModuleList
    Inherits BaseList(Of Core.Module)

    Public Container As Container

    Public MustOverride Overrides Function Del(ByVal ID As Int32) As Boolean

    Public MustOverride Overrides Function Del(ByVal GUID As System.Guid) As Boolean

    Public MustOverride Overrides Function Insert(ByVal Entry As Core.Module) As Boolean

    Public MustOverride Overrides Function InsertorUpdate(ByVal Entry As Core.Module) As Boolean

    Public MustOverride Overrides Function List(ByVal Params As Dictionary(Of String, Object)) As Boolean

    Public MustOverride Overrides Function Load(ByVal ID As Int32) As Core.Module

    Public MustOverride Overrides Function Load(ByVal ID As Int32, ByRef Entry As Core.Module) As Boolean

    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid) As Core.Module

    Public MustOverride Overrides Function Load(ByVal GUID As System.Guid, ByRef Entry As Core.Module) As Boolean

    Public MustOverride Overrides Function Update(ByVal ID As Int32, ByVal Entry As Core.Module) As Boolean

    Public MustOverride Overrides Function Update(ByVal GUID As System.Guid, ByVal Entry As Core.Module) As Boolean

End Class
