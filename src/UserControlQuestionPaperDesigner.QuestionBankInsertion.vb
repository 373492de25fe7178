' Turns a question-bank entry into HTML, tags it with automation attributes, and injects it into
' the page hosted in the WebView2 editor. The insertion path renders the HTML and applies the
' automation target. It then adds attributes to the block's opening div tag by string replacement,
' base64-encodes the result, and calls a page function. If that call reports success, it triggers
' a refresh that depends on the mode. Text-format commands run one at a time through a shared
' semaphore, and every script call goes through helpers that turn an unusable view into an empty
' result or a no-op.
Option Strict On
Imports System.Net
Imports Microsoft.Data.Sqlite
Imports System.Globalization
Imports Microsoft.Web.WebView2.Core
Imports System.Text
Imports System.Text.Json

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns True only when the page function reports success. Each attribute step replaces the
    ''' opening tag with itself plus new text, so later replacements still find the tag. Every
    ''' occurrence of the tag in the HTML is changed.
    ''' </summary>
    Private Async Function InsertQuestionBankQuestionAsync(data As QuestionBankRepository.QuestionEditData,
                                                           Optional dropPoint As Point? = Nothing,
                                                           Optional automationMode As QuestionBankDropAutomationMode = QuestionBankDropAutomationMode.AnswerSheet) As Task(Of Boolean)
        If data Is Nothing OrElse Not IsWebViewReadyValue Then
            Return False
        End If

        Dim htmlData = QuestionPaperQuestionBankHtmlRenderer.BuildHtml(data, True, False, "", "", True)
        If String.IsNullOrWhiteSpace(htmlData) Then
            Return False
        End If

        htmlData = ApplyQuestionBankAutomationTarget(htmlData, automationMode)

        ' The instruction text comes from the first card in the flow panel whose QuestionId
        ' matches. If there is no panel, no matching card, or only blank text, no instruction
        ' attribute is added.
        If String.Equals(data.QuestionTypeCode, "TrueFalse", StringComparison.OrdinalIgnoreCase) Then
            Dim instructionText As String = String.Empty
            If FlowQuestionBankQuestions IsNot Nothing Then
                For Each button As QuestionBankDragCardButton In FlowQuestionBankQuestions.Controls.OfType(Of QuestionBankDragCardButton)()
                    Dim questionItem = TryCast(button.Tag, QuestionBankRepository.QuestionListItem)
                    If questionItem IsNot Nothing AndAlso questionItem.QuestionId = data.QuestionId Then
                        instructionText = If(questionItem.QuestionText, String.Empty)
                        Exit For
                    End If
                Next
            End If

            If Not String.IsNullOrWhiteSpace(instructionText) Then
                Dim anchorTag As String = "<div class=""qp-question-bank-block"""
                Dim encodedInstruction As String = WebUtility.HtmlEncode(instructionText)
                Dim replacement As String = anchorTag & " data-question-instruction=""" & encodedInstruction & """"
                htmlData = htmlData.Replace(anchorTag, replacement)
            End If
        End If

        ' The "N" format gives 32 hex digits with no hyphens. The same string is searched for
        ' again when essay scores are attached.
        Dim insertionId As String = Guid.NewGuid().ToString("N")
        Dim totalPartCount As Integer = 0
        Dim listedPartCount As Integer = 0

        ' Nothing entries are skipped. Part numbers below 1 count as 1. Example: parts numbered 0
        ' and 3 plus one Nothing give listed=2 and max=3, so the total is 3. Three parts all
        ' numbered 1 give max=1 and listed=3, so the total is 3.
        If data.Parts IsNot Nothing Then
            For Each partItem In data.Parts
                If partItem Is Nothing Then
                    Continue For
                End If

                listedPartCount += 1
                totalPartCount = Math.Max(totalPartCount, Math.Max(1, partItem.PartNumber))
            Next
        End If

        totalPartCount = Math.Max(totalPartCount, listedPartCount)

        Dim originalBlockTag As String = "<div class=""qp-question-bank-block"""
        Dim blockWithAutomation As String = originalBlockTag _
            & " data-omr-insertion-id=""" & insertionId & """" _
            & " data-omr-total-part-count=""" & Math.Max(1, totalPartCount).ToString(CultureInfo.InvariantCulture) & """"
        htmlData = htmlData.Replace(originalBlockTag, blockWithAutomation)

        ' Essay scores are checked only in AnswerSheet mode. A bad score shows a warning and
        ' returns False before any script runs.
        If String.Equals(data.QuestionTypeCode, "Essay", StringComparison.OrdinalIgnoreCase) AndAlso
           automationMode = QuestionBankDropAutomationMode.AnswerSheet Then
            Dim essayScores As New List(Of String)
            If data.Parts IsNot Nothing AndAlso data.Parts.Count > 0 Then
                For Each partItem In data.Parts.Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.PartNumber)
                    ' A part without its own ScoreValue falls back to DefaultScore. Example: 5
                    ' passes, but 2.5 fails because Truncate gives 2, and 0 fails the range check.
                    Dim partScore As Decimal = If(partItem.ScoreValue, data.DefaultScore)
                    If partScore < 1D OrElse partScore > 20D OrElse partScore <> Decimal.Truncate(partScore) Then
                        MessageBox.Show(FindForm(), "Essay paragraphs require integer maximum scores from 1 to 20.", "Essay score bubbles", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    End If
                    ' The value has already been checked as a whole number from 1 to 20, so the
                    ' Int32 conversion cannot overflow.
                    essayScores.Add(Convert.ToInt32(partScore).ToString(CultureInfo.InvariantCulture))
                Next
            Else
                Dim essayScore As Decimal = data.DefaultScore
                If essayScore < 1D OrElse essayScore > 20D OrElse essayScore <> Decimal.Truncate(essayScore) Then
                    MessageBox.Show(FindForm(), "Essay questions require an integer maximum score from 1 to 20.", "Essay score bubbles", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
                essayScores.Add(Convert.ToInt32(essayScore).ToString(CultureInfo.InvariantCulture))
            End If

            ' Scores are joined in PartNumber order after the insertion id. For example, parts
            ' scored 5 then 10 give "5,10".
            htmlData = htmlData.Replace(" data-omr-insertion-id=""" & insertionId & """",
                                       " data-omr-insertion-id=""" & insertionId & """ data-omr-essay-max-scores=""" & String.Join(",", essayScores) & """")
        End If

        ' Zero or a negative size skips this step. Other sizes are clamped, so 40 becomes 30 and 5
        ' becomes 8.
        If QuestionBankInsertionFontSizePt > 0 Then
            Dim safeInsertionPt As Integer = Math.Max(8, Math.Min(30, QuestionBankInsertionFontSizePt))
            Dim blockTagWithFont As String = "<div class=""qp-question-bank-block"""
            Dim fontStyleAttr = blockTagWithFont & " style=""font-size:" & safeInsertionPt.ToString(CultureInfo.InvariantCulture) & "pt;"""
            htmlData = htmlData.Replace(blockTagWithFont, fontStyleAttr)
        End If

        ' Base64 output holds only letters, digits, "+", "/" and "=". JSON serialization then
        ' wraps it as a JavaScript string literal, so the HTML needs no escaping inside the
        ' script.
        Dim htmlPayload = Convert.ToBase64String(Encoding.UTF8.GetBytes(htmlData))
        Dim script As String
        If dropPoint.HasValue Then
            ' Clamping to at least 1 means a zero-sized control still passes positive bounds along
            ' with the drop coordinates.
            Dim maxLeft As Integer = Math.Max(1, WebViewDocument.ClientSize.Width)
            Dim maxTop As Integer = Math.Max(1, WebViewDocument.ClientSize.Height)

            ' If the page function is missing the script returns false, and "!!" forces any other
            ' return value to a boolean.
            script =
                "(function(){" &
                "if(typeof window.questionPaperInsertQuestionBankHtmlAtPoint!=='function'){return false;}" &
                "return !!window.questionPaperInsertQuestionBankHtmlAtPoint(" &
                JsonSerializer.Serialize(htmlPayload) & "," &
                dropPoint.Value.X.ToString(CultureInfo.InvariantCulture) & "," &
                dropPoint.Value.Y.ToString(CultureInfo.InvariantCulture) & "," &
                maxLeft.ToString(CultureInfo.InvariantCulture) & "," &
                maxTop.ToString(CultureInfo.InvariantCulture) & ");})()"
        Else

            script =
                "(function(){" &
                "if(typeof window.questionPaperInsertQuestionBankHtml!=='function'){return false;}" &
                "return !!window.questionPaperInsertQuestionBankHtml(" &
                JsonSerializer.Serialize(htmlPayload) & ");})()"
        End If

        ' ExecuteScriptAsync returns the result encoded as JSON, so a boolean true arrives as the
        ' text "true".
        Dim insertResult = Await ExecuteQuestionPaperScriptForResultAsync(script)
        If insertResult Is Nothing Then
            insertResult = String.Empty
        End If

        ' Any other result counts as failure, including the empty string the helper returns when
        ' the view is unusable.
        If Not String.Equals(insertResult.Trim(), "true", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(FindForm(), OMRMessageBoxText.T("M147", "Could not insert the question on the current page."), OMRMessageBoxText.T("M145", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' Modes other than AnswerSheet and QuestionPaper skip the refresh.
        If automationMode = QuestionBankDropAutomationMode.AnswerSheet Then
            QueueTrueFalseBubblePickerRefresh()
        ElseIf automationMode = QuestionBankDropAutomationMode.QuestionPaper Then
            Await ExecuteScriptSafelyAsync("window.refreshQuestionPaperOmrGridObjects&&window.refreshQuestionPaperOmrGridObjects(true);")
        End If

        Return True
    End Function

    Private Async Sub ToolboxLineButton_Click(sender As Object, e As EventArgs)
        ' The guard means the call does nothing if the page does not define the toggle function.
        Await ExecuteScriptSafelyAsync("window.questionPaperToggleLineDrawMode&&window.questionPaperToggleLineDrawMode();")
    End Sub

    Private Async Function ApplySelectedTextFormatAsync(commandName As String, commandValue As Object) As Task
        If Not IsWebViewReadyValue Then
            Return
        End If

        ' Overlapping format requests wait here and run one at a time. The Finally block releases
        ' the semaphore even if the script call throws.
        Await TextFormatCommandSemaphore.WaitAsync()
        Try
            Dim commandNameScript As String = JsonSerializer.Serialize(commandName)
            ' JSON serialization turns Nothing into null and quotes strings, so the value becomes
            ' a valid JavaScript argument.
            Dim commandValueScript As String = JsonSerializer.Serialize(commandValue)

            Dim formatScript As String =
                "window.questionPaperApplySelectedTextFormat&&window.questionPaperApplySelectedTextFormat(" &
                commandNameScript & "," & commandValueScript & ");"

            ' Focus is restored before the command so it reaches the editor's selection.
            ' Task.Yield lets pending messages run first, and focus is restored again afterwards.
            RestoreQuestionPaperEditorKeyboardFocus()
            Await Task.Yield()
            Await ExecuteScriptSafelyAsync(formatScript)
            RestoreQuestionPaperEditorKeyboardFocus()
        Finally
            TextFormatCommandSemaphore.Release()
        End Try
    End Function

    Private Async Function ExecuteQuestionPaperScriptForResultAsync(script As String) As Task(Of String)
        ' Any unusable state returns an empty string instead of throwing, and callers treat that
        ' as failure.
        If String.IsNullOrWhiteSpace(script) OrElse Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse WebViewDocument.CoreWebView2 Is Nothing Then
            Return String.Empty
        End If

        Try
            Return Await WebViewDocument.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As ObjectDisposedException
            Return String.Empty
        Catch ex As InvalidOperationException
            Return String.Empty
        End Try
    End Function

End Class
