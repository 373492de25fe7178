' Writes a PNG thumbnail of the current template to outputPath, sending question-paper documents
' to their own designer and all others to the page designer, and returns False instead of throwing
' when anything is missing.
Option Strict On
Option Explicit On

Imports System.Text.Json.Nodes
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class FormOMRDesigner
    Private Async Function OMRASR_CaptureThumbnailAsync(outputPath As String) As Task(Of Boolean)
        Try
            If _currentTemplateProject Is Nothing Then Return False

            If _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                Dim questionPaperDesigner = OMRTP_GetQuestionPaperDesigner()
                If questionPaperDesigner Is Nothing Then Return False
                Return Await questionPaperDesigner.CaptureTemplateThumbnailPngAsync(outputPath)
            End If

            If UserControlomrPageDesigner1 Is Nothing Then Return False
            Return Await UserControlomrPageDesigner1.CaptureTemplateThumbnailPngAsync(outputPath)
        Catch
            Return False
        End Try
    End Function


End Class
