Imports System.Web
Imports System.Collections.Generic
Imports Dalvitix.Common
Imports Dalvitix.Core

Namespace Admin
    ''' <summary>
    ''' Renders the question text and its answer choices through the "admin_comment_qa" template,
    ''' and hands the template a query string for Comment_QA_IMAGE.
    ''' </summary>
    Public Class Comment_QA
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            Call System_Initialize()
            Call CompressionPage()

            Dim question As String = ""
            Dim questionId As Integer = 0
            Dim answer As New List(Of String)

            ' Here -1 is passed as the id, while Comment_QA_IMAGE passes the id it receives back
            ' in qurl; the question, questionId and answer values used below come from the
            ' variables passed to this call.
            Call Functions.Current.GetQuestionAnswer(Container.QuestionConfig, question, questionId, answer, -1)

            Dim quest As Antlr.StringTemplate.StringTemplate = AdminSTG.GetTemplateDefinition("admin_comment_qa")
            quest.SetAttribute("q", question)
            quest.SetAttribute("qid", questionId)
            quest.SetAttribute("a", answer)
            ' qurl carries id and a1 to a5 under exactly the keys Comment_QA_IMAGE reads; indexing
            ' 0 to 4 needs answer to hold at least five items, otherwise Item throws
            ' ArgumentOutOfRangeException.
            quest.SetAttribute("qurl", "id=" & questionId.ToString & "&a1=" & answer.Item(0).ToString & "&a2=" & answer.Item(1).ToString & "&a3=" & answer.Item(2).ToString & "&a4=" & answer.Item(3).ToString & "&a5=" & answer.Item(4).ToString)
            quest.SetAttribute("a1", answer.Item(0))
            quest.SetAttribute("a2", answer.Item(1))
            quest.SetAttribute("a3", answer.Item(2))
            quest.SetAttribute("a4", answer.Item(3))
            quest.SetAttribute("a5", answer.Item(4))
            quest.SetAttribute("admin", Me.Admin)
            quest.SetAttribute("blog", Blog)
            quest.SetAttribute("container", Container)
            context.Response.Write(quest.ToString)
            Call System_Terminate()
        End Sub
    End Class

    ''' <summary>
    ''' Draws the question and five labelled answer boxes as a 290x190 GIF, written directly to the
    ''' response instead of through a template.
    ''' </summary>
    Public Class Comment_QA_IMAGE
        Inherits BasePage

        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            Call System_Initialize()

            Dim question As String = ""
            Dim questionId As Integer = 0
            Dim answer As New List(Of String)
            Dim useranswer As New List(Of String)
            ' The id from the query string selects the question; the box labels are taken from the
            ' a1 to a5 query values, not from the answer list.
            Call Functions.Current.GetQuestionAnswer(Container.QuestionConfig, question, questionId, answer, CInt(context.Request.QueryString("id")))

            useranswer.Add(context.Request.QueryString("a1"))
            useranswer.Add(context.Request.QueryString("a2"))
            useranswer.Add(context.Request.QueryString("a3"))
            useranswer.Add(context.Request.QueryString("a4"))
            useranswer.Add(context.Request.QueryString("a5"))

            context.Response.ContentType = "image/gif"

            ' Layout: the question is drawn in 70pt at y 10 and the prompt in 14pt at y 110, then
            ' five 50x30 boxes run along y 150, 60 pixels apart; the last box sits at 239 so that
            ' its edge, 239+50=289, stays inside the 290-pixel width.
            Using img As New System.Drawing.Bitmap(290, 190, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Using graph As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(img)
                Using large As New Drawing.Font("Arial", 70), small As New Drawing.Font("Arial", 14)

                    graph.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
                    graph.Clear(Drawing.Color.White)
                    graph.DrawString(question, large, Drawing.Brushes.Black, 0, 10)
                    graph.DrawString("请选择正确的答案", small, Drawing.Brushes.Black, 10, 110)
                    graph.DrawRectangle(Drawing.Pens.Black, 0, 150, 50, 30)
                    graph.DrawRectangle(Drawing.Pens.Black, 60, 150, 50, 30)
                    graph.DrawRectangle(Drawing.Pens.Black, 120, 150, 50, 30)
                    graph.DrawRectangle(Drawing.Pens.Black, 180, 150, 50, 30)
                    graph.DrawRectangle(Drawing.Pens.Black, 239, 150, 50, 30)
                    ' Each label is drawn 14 pixels right of and 4 pixels below its box's corner,
                    ' e.g. the box at x 60 gets its text at (74, 154).
                    graph.DrawString(useranswer.Item(0), small, Drawing.Brushes.Black, 14, 154)
                    graph.DrawString(useranswer.Item(1), small, Drawing.Brushes.Black, 74, 154)
                    graph.DrawString(useranswer.Item(2), small, Drawing.Brushes.Black, 134, 154)
                    graph.DrawString(useranswer.Item(3), small, Drawing.Brushes.Black, 194, 154)
                    graph.DrawString(useranswer.Item(4), small, Drawing.Brushes.Black, 254, 154)
                    ' The GIF is saved inside the Using blocks, while the bitmap and graphics are
                    ' still alive, and goes straight out as the response body to match the
                    ' image/gif ContentType.
                    img.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Gif)

                End Using
                End Using
            End Using
            ' Response.End ends the thread, so the storage is released before it.
            Call System_Terminate()
            context.Response.End()
        End Sub


    End Class

End Namespace
