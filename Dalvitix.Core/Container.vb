Imports System.Web.HttpContext
Imports Dalvitix.Common

Partial Public MustInherit Class Container
    Inherits BaseContainer

#Region "Properties"
    ''' <summary>
    ''' Each container instance gets its own StopWatch.
    ''' </summary>
    Public StopWatch As New Dalvitix.Common.Utility.StopWatchs

    ''' <summary>
    ''' The concrete container supplies Site, User and Theme. Site provides the Name, Host and GUID
    ''' used in URLs and cache keys.
    ''' </summary>
    Public MustOverride ReadOnly Property Site As Site

    Public MustOverride ReadOnly Property User As User

    Public MustOverride ReadOnly Property Theme As Theme


#End Region


End Class
