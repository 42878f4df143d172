Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    ''' <summary>
    ''' NewSite creates an unsaved site, and GetSiteList returns the list that stores sites.
    ''' </summary>
    Public MustOverride Function NewSite() As Site

    Public MustOverride Function GetSiteList() As SiteList
#End Region

End Class
