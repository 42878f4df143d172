Imports System.Web

Partial Public MustInherit Class Container

#Region "Functions"
    ''' <summary>
    ''' NewArticle creates an unsaved article, and GetArticleList returns the list that stores
    ''' articles.
    ''' </summary>
    Public MustOverride Function NewArticle() As Article

    Public MustOverride Function GetArticleList() As ArticleList
#End Region

End Class
