Imports System.Collections.Generic
Imports Antlr.StringTemplate
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    Public Class Article_Addtags
        Inherits BasePage

#Region "Method - Public"
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            System_Initialize()

            CheckLogin(True)

            Dim template As StringTemplate
            Dim tagLinks As String

            Dim tags As New List(Of Tag)
            For Each tag As Tag In Container.Tags
                tags.Add(tag)
            Next

            ' Sort reorders only this local copy, and the order comes from CompareTagbyPostCount;
            ' the loop below keeps the front of that order.
            tags.Sort(AddressOf CompareTagbyPostCount)
            tagLinks = String.Empty
            For index As Integer = 0 To tags.Count - 1
                ' The loop exits only once index passes 100, so indexes 0 through 100 are emitted:
                ' 150 tags produce 101 links, and 40 tags produce all 40.
                If index > 100 Then
                    Exit For
                Else
                    ' The name is HTML-encoded before it goes into the anchor, and the onclick
                    ' passes that anchor's inner HTML to the client-side AddTags function.
                    tagLinks = tagLinks & "<span style='padding:5px;'><a href='#' class='addtags' onclick='AddTags(jQuery(this).html())'>" & context.Server.HtmlEncode(tags(index).Name) & "</a></span>"
                End If
            Next

            template = AdminSTG.GetTemplateDefinition("admin_article_addtags")
            template.SetAttribute("tags", tagLinks)

            context.Response.Write(template.ToString())

            System_Terminate()
        End Sub
#End Region

    End Class
End Namespace
