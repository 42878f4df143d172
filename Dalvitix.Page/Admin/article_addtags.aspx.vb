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

            Dim STG As StringTemplate
            Dim str_tags As String

            Dim my_tags As New List(Of Tag)
            For Each tag As Tag In Container.Tags
                my_tags.Add(tag)
            Next

            my_tags.Sort(AddressOf CompareTagbyPostCount)
            str_tags = String.Empty
            For index As Integer = 0 To my_tags.Count - 1
                If index > 100 Then
                    Exit For
                Else
                    str_tags = str_tags & "<span style='padding:5px;'><a href='#' class='addtags' onclick='AddTags(jQuery(this).html())'>" & context.Server.HtmlEncode(my_tags(index).Name) & "</a></span>"
                End If
            Next

            STG = AdminSTG.GetTemplateDefinition("admin_article_addtags")
            STG.SetAttribute("tags", str_tags)

            context.Response.Write(STG.ToString())

            System_Terminate()
        End Sub
#End Region

    End Class
End Namespace
