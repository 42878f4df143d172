''' <summary>
''' Core's entities as they are, made by this container.
''' </summary>
Public Class Article
    Inherits Core.Article

    ''' <summary>
    ''' Only forwards the container to Core.Article. ArticleList builds these through its factory
    ''' lambda, and NewArticle stamps GUID, times, site and author on them through Init.
    ''' </summary>
    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class Catalog
    Inherits Core.Catalog

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class Comment
    Inherits Core.Comment

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class Gallery
    Inherits Core.Gallery

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class Link
    Inherits Core.Link

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

''' <summary>
''' Bracketed because Module is a Visual Basic keyword; ModuleList and NewModule both build this
''' type.
''' </summary>
Public Class [Module]
    Inherits Core.Module

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class Page
    Inherits Core.Page

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

''' <summary>
''' NewSite in Initialize builds one of these while no site is chosen yet, so it gets a GUID and
''' times but no SiteGUID.
''' </summary>
Public Class Site
    Inherits Core.Site

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class Tag
    Inherits Core.Tag

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

Public Class Upload
    Inherits Core.Upload

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class

''' <summary>
''' UserList and NewUser build this type; Verify and InitializeDB put one into the container's
''' current user.
''' </summary>
Public Class User
    Inherits Core.User

    Public Sub New(ByVal Container As Core.Container)
        MyBase.New(Container)
    End Sub
End Class
