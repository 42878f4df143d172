Imports Dalvitix.Common
Imports Dalvitix.Common.ExtensionMethods.StringExtensionMethods

Partial Public MustInherit Class Article
    Inherits BasePost

#Region "Construct"
    Public Sub New(ByVal Container As Container)

        Me.Container = Container
    End Sub
#End Region

#Region "Properties"
    Public Overridable Property Container As Container


#End Region

End Class
