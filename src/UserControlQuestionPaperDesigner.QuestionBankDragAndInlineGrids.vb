' Turns question bank entries into button captions, colors and short previews, and runs the drag
' of a question from the bank onto the WebView2 paper. A left mouse press on a bank button records
' the question id and start point and starts QuestionBankDragTimer. StopQuestionBankDrag clears
' that shared state. On the WebView side, drag data is accepted only when a question id can be
' read from it. The Control key picks the automation mode, which is stamped into the question
' HTML. Parsed question data is then turned into an inline OMR bubble grid, with one row per
' Matching part and one row for other supported types, inserted before the question's last closing
' div.
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Custom clipboard format holding the bare question id. It is checked before the text formats
    ''' in TryGetQuestionBankIdFromDragData.
    ''' </summary>
    Private Const QuestionBankDragFormat As String = "OMRSheetDesigner.QuestionBankQuestionId"
    ''' <summary>
    ''' Text-payload form of the id, where the id follows this prefix, for targets that only carry
    ''' plain text.
    ''' </summary>
    Private Const QuestionBankDragTextPrefix As String = "OMRSheetDesigner.QuestionBankQuestionId:"
    Private ReadOnly WebViewDocument As WebView2
    ''' <summary>
    ''' These drag fields are set together in QuestionBankDragButton_MouseDown and cleared together
    ''' in StopQuestionBankDrag. An id of 0 means no question is being dragged.
    ''' </summary>
    Private QuestionBankDragActiveValue As Boolean
    Private QuestionBankDragStartedValue As Boolean
    Private QuestionBankDragQuestionIdValue As Integer
    ''' <summary>
    ''' Screen coordinates from Cursor.Position, not coordinates of the button, so they compare
    ''' directly with IsScreenPointInsideQuestionPaper input.
    ''' </summary>
    Private QuestionBankDragStartScreenPoint As Point

    ''' <summary>
    ''' Maps a fixed set of type codes to localized captions, matched after trimming and
    ''' case-sensitively. Any other code falls back to the given display name, then the trimmed
    ''' code, then "Question", as the default text for one shared translation key.
    ''' </summary>
    Private Shared Function GetQuestionBankTypeButtonCaption(typeCode As String, Optional fallbackDisplayName As String = Nothing) As String
        Select Case (If(typeCode, String.Empty)).Trim()
            Case "TrueFalse"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.TrueFalse", "True / False")
            Case "MultipleChoice"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.MultipleChoice", "Multiple Choice")
            Case "MultipleResponse"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.MultipleResponse", "Multiple Response")
            Case "FillBlank"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.FillBlank", "Fill in the Blank")
            Case "WordBank"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.WordBank", "Word Bank")
            Case "Matching"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.Matching", "Matching")
            Case "ShortAnswer"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.ShortAnswer", "Short Answer")
            Case "Essay"
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.Essay", "Essay")
            Case Else
                ' Example: typeCode " Ranking ", no fallback name, gives the default text
                ' "Ranking".
                Dim fallback As String = If(String.IsNullOrWhiteSpace(fallbackDisplayName), If(String.IsNullOrWhiteSpace(typeCode), "Question", typeCode.Trim()), fallbackDisplayName)
                Return OMRLanguageBridge.T("QuestionPaper.QuestionType.Question", fallback)
        End Select
    End Function

    ''' <summary>
    ''' Picks a color from an eight-entry palette by key modulo 8. A nonzero question id wins, so
    ''' each question keeps the same color; only id 0 uses the hash of the trimmed type code.
    ''' Example: id 13 gives 13 Mod 8 = 5, the sixth color.
    ''' </summary>
    Private Shared Function GetQuestionBankTypeColor(typeCode As String, Optional questionId As Integer = 0) As Color
        Dim palette As Color() = {
            Color.FromArgb(255, 183, 77),
            Color.FromArgb(255, 138, 128),
            Color.FromArgb(255, 213, 79),
            Color.FromArgb(129, 212, 250),
            Color.FromArgb(165, 214, 167),
            Color.FromArgb(206, 147, 216),
            Color.FromArgb(128, 203, 196),
            Color.FromArgb(244, 143, 177)
        }

        Dim key As Integer = Math.Abs(questionId)
        ' With id 0 and a blank type code, the key stays 0 and the first palette color is
        ' returned.
        If key = 0 AndAlso Not String.IsNullOrWhiteSpace(typeCode) Then
            key = Math.Abs(typeCode.Trim().GetHashCode())
        End If

        Dim index As Integer = key Mod palette.Length
        Return palette(index)
    End Function

    ''' <summary>
    ''' Builds a one-line preview of at most maximumWords words, adding " ..." when words were cut.
    ''' Example: "What is\r\n  2 + 2?" with 3 words gives "What is 2 ...".
    ''' </summary>
    Private Shared Function BuildQuestionBankQuestionPreview(questionText As String, maximumWords As Integer) As String
        Dim normalizedText As String = NormalizeQuestionBankQuestionPreviewText(questionText)
        If String.IsNullOrWhiteSpace(normalizedText) Then
            Return OMRLanguageBridge.T("QuestionPaper.QuestionBankQuestionPreviewEmpty", "No question text")
        End If

        Dim words As String() = normalizedText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' Text that fits is still rejoined, so it comes back with single spaces exactly as
        ' normalized.
        If words.Length <= maximumWords Then
            Return String.Join(" ", words)
        End If

        ' Math.Max keeps at least one word when maximumWords is zero or negative, so the preview
        ' is never just " ...".
        Return String.Join(" ", words.Take(Math.Max(1, maximumWords))) & " ..."
    End Function

    ''' <summary>
    ''' Collapses all line breaks, tabs and whitespace runs to single spaces and trims. Null or
    ''' blank input gives an empty string, which the caller treats as no text.
    ''' </summary>
    Private Shared Function NormalizeQuestionBankQuestionPreviewText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Dim text As String = value.Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(ChrW(9), " ")
        Return Regex.Replace(text, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Only arms a drag and does not start one. QuestionBankDragStartedValue stays False here, and
    ''' the timer started at the end carries the drag further.
    ''' </summary>
    Private Sub QuestionBankDragButton_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim clickedButton As Button = TryCast(sender, Button)
        ' The question comes from the button's Tag, so a button without a QuestionListItem tag is
        ' ignored.
        Dim questionItem As QuestionBankRepository.QuestionListItem = If(clickedButton Is Nothing, Nothing, TryCast(clickedButton.Tag, QuestionBankRepository.QuestionListItem))
        If questionItem Is Nothing Then
            Return
        End If

        QuestionBankDragActiveValue = True
        QuestionBankDragStartedValue = False
        QuestionBankDragQuestionIdValue = questionItem.QuestionId
        QuestionBankDragStartScreenPoint = Cursor.Position

        ' Releasing the mouse capture stops the button from keeping the mouse messages after the
        ' press.
        clickedButton.Capture = False
        QuestionBankDragTimer.Start()
    End Sub

    ''' <summary>
    ''' Converts a screen point into the WebView's client coordinates and tests it against its
    ''' client rectangle. A missing, disposed or hidden WebView always counts as outside.
    ''' </summary>
    Private Function IsScreenPointInsideQuestionPaper(screenPoint As Point) As Boolean
        If WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse Not WebViewDocument.Visible Then
            Return False
        End If

        Dim clientPoint As Point = WebViewDocument.PointToClient(screenPoint)
        Return WebViewDocument.ClientRectangle.Contains(clientPoint)
    End Function

    ''' <summary>
    ''' Resets every drag field and stops the timer, so a later press starts from a clean state. It
    ''' also resets the cursor that may have been changed during the drag.
    ''' </summary>
    Private Sub StopQuestionBankDrag()
        QuestionBankDragActiveValue = False
        QuestionBankDragStartedValue = False
        QuestionBankDragQuestionIdValue = 0
        QuestionBankDragTimer.Stop()
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Holding Control at drop time asks for answer-sheet automation. Without it the question is
    ''' inserted alone.
    ''' </summary>
    Private Shared Function GetQuestionBankDropAutomationMode(modifierKeys As Keys) As QuestionBankDropAutomationMode
        If (modifierKeys And Keys.Control) = Keys.Control Then
            Return QuestionBankDropAutomationMode.AnswerSheet
        End If

        Return QuestionBankDropAutomationMode.QuestionOnly
    End Function

    ''' <summary>
    ''' Same choice as above, but from DragEventArgs.KeyState, where bit value 8 is the Control key
    ''' in the Windows drag key-state flags.
    ''' </summary>
    Private Shared Function GetQuestionBankDropAutomationModeFromKeyState(keyState As Integer) As QuestionBankDropAutomationMode
        If (keyState And 8) = 8 Then
            Return QuestionBankDropAutomationMode.AnswerSheet
        End If

        Return QuestionBankDropAutomationMode.QuestionOnly
    End Function

    ''' <summary>
    ''' Reads a question id from drag data and returns True on success. It tries the custom format
    ''' first, then Unicode text, then plain text. questionId is 0 whenever the result is False.
    ''' </summary>
    Private Shared Function TryGetQuestionBankIdFromDragData(data As IDataObject, ByRef questionId As Integer) As Boolean
        questionId = 0
        If data Is Nothing Then
            Return False
        End If

        If data.GetDataPresent(QuestionBankDragFormat) Then
            Dim rawPayload As Object = data.GetData(QuestionBankDragFormat)
            If rawPayload IsNot Nothing Then
                ' The payload may be a boxed number or a string, so it is converted to invariant
                ' text before parsing.
                Dim payloadText As String = Convert.ToString(rawPayload, Globalization.CultureInfo.InvariantCulture)
                If Integer.TryParse(payloadText, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, questionId) Then
                    Return True
                End If
            End If
        End If

        For Each formatName As String In {DataFormats.UnicodeText, DataFormats.Text}
            If Not data.GetDataPresent(formatName) Then
                Continue For
            End If

            ' Text is accepted only with the exact, case-sensitive prefix. Example:
            ' "OMRSheetDesigner.QuestionBankQuestionId: 17" yields 17 after the space is trimmed.
            Dim textPayload As String = TryCast(data.GetData(formatName), String)
            If String.IsNullOrWhiteSpace(textPayload) Then
                Continue For
            End If

            If textPayload.StartsWith(QuestionBankDragTextPrefix, StringComparison.Ordinal) Then
                Dim suffix As String = textPayload.Substring(QuestionBankDragTextPrefix.Length).Trim()
                If Integer.TryParse(suffix, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, questionId) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Shows the copy cursor only for drags that carry a readable question id. Any other drop onto
    ''' the WebView is refused.
    ''' </summary>
    Private Sub WebViewDocument_DragEnter(sender As Object, e As DragEventArgs)
        Dim questionId As Integer
        If TryGetQuestionBankIdFromDragData(e.Data, questionId) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Repeats the DragEnter check on every move, so the effect stays correct for the whole time
    ''' the pointer is over the control.
    ''' </summary>
    Private Sub WebViewDocument_DragOver(sender As Object, e As DragEventArgs)
        Dim questionId As Integer
        If TryGetQuestionBankIdFromDragData(e.Data, questionId) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Stamps data-omr-auto-target with "answer-sheet", "question-paper" or "none" into the
    ''' question HTML. Blank HTML is returned unchanged.
    ''' </summary>
    Private Shared Function ApplyQuestionBankAutomationTarget(questionHtml As String, automationMode As QuestionBankDropAutomationMode) As String
        If String.IsNullOrWhiteSpace(questionHtml) Then
            Return questionHtml
        End If

        Dim targetValue As String = "none"
        If automationMode = QuestionBankDropAutomationMode.AnswerSheet Then
            targetValue = "answer-sheet"
        ElseIf automationMode = QuestionBankDropAutomationMode.QuestionPaper Then
            targetValue = "question-paper"
        End If

        Dim questionWrapperOpen As String = "<div class=""qp-question-bank-block"""
        Dim replacement As String = questionWrapperOpen & " data-omr-auto-target=""" & targetValue & """"
        ' When the known wrapper div is present, every occurrence of its opening text gets the
        ' attribute.
        If questionHtml.Contains(questionWrapperOpen) Then
            Return questionHtml.Replace(questionWrapperOpen, replacement)
        End If

        ' Fallback: the attribute goes just before the first '>'. Example: "<p>x</p>" becomes "<p
        ' data-omr-auto-target=\"none\">x</p>". HTML without any '>' is returned as is.
        Dim startTagEnd As Integer = questionHtml.IndexOf(">"c)
        If startTagEnd < 0 Then
            Return questionHtml
        End If

        Return questionHtml.Insert(startTagEnd, " data-omr-auto-target=""" & targetValue & """")
    End Function

    ''' <summary>
    ''' Puts the grid before the last "&lt;/div&gt;" so it lands inside the closing wrapper. If
    ''' there is no closing div, the grid is appended at the end. When no grid applies, the HTML
    ''' comes back unchanged.
    ''' </summary>
    Private Shared Function AppendInlineQuestionPaperOmrGrid(questionHtml As String, data As QuestionBankRepository.QuestionEditData) As String
        Dim omrGridHtml As String = BuildInlineQuestionPaperOmrGridHtml(data)
        If String.IsNullOrWhiteSpace(omrGridHtml) Then
            Return questionHtml
        End If

        Dim insertIndex As Integer = questionHtml.LastIndexOf("</div>", StringComparison.OrdinalIgnoreCase)
        If insertIndex < 0 Then
            Return questionHtml & omrGridHtml
        End If

        Return questionHtml.Insert(insertIndex, omrGridHtml)
    End Function

    ''' <summary>
    ''' Only TrueFalse, MultipleChoice, MultipleResponse and Matching get a grid. Other types and
    ''' null data give an empty string, which AppendInlineQuestionPaperOmrGrid treats as no grid.
    ''' </summary>
    Private Shared Function BuildInlineQuestionPaperOmrGridHtml(data As QuestionBankRepository.QuestionEditData) As String
        If data Is Nothing Then
            Return String.Empty
        End If

        Dim typeCode As String = If(data.QuestionTypeCode, String.Empty).Trim()
        Select Case typeCode
            Case "TrueFalse"
                Return BuildInlineTrueFalseOmrGridHtml(data)
            Case "MultipleChoice", "MultipleResponse"
                Return BuildInlineChoiceOmrGridHtml(data)
            Case "Matching"
                Return BuildInlineMatchingOmrGridHtml(data)
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Always two bubbles in row 1, True then False. Each is marked correct from the first part's
    ''' answer value.
    ''' </summary>
    Private Shared Function BuildInlineTrueFalseOmrGridHtml(data As QuestionBankRepository.QuestionEditData) As String
        Dim correctAnswer As String = GetInlineQuestionCorrectAnswerValue(data)
        Dim builder As New Text.StringBuilder()
        builder.Append("<div class=""qp-inline-omr-grid"" contenteditable=""false"" data-question-type=""TrueFalse"" data-source-question-id=""")
        builder.Append(data.QuestionId.ToString(Globalization.CultureInfo.InvariantCulture))
        builder.Append(""">")
        builder.Append("<div class=""qp-inline-omr-row"" data-row-number=""1"">")
        AppendInlineOmrBubble(builder, data.QuestionId, 1, 1, "True", IsInlineTrueFalseCorrect(correctAnswer, True))
        AppendInlineOmrBubble(builder, data.QuestionId, 1, 2, "False", IsInlineTrueFalseCorrect(correctAnswer, False))
        builder.Append("</div></div>")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' One row with one bubble per non-null option, ordered by OptionNumber. Bubble numbers are
    ''' positions, not option numbers. Example: options numbered 2 and 5 become bubbles 1 and 2, and
    ''' a correct set {5} marks bubble 2.
    ''' </summary>
    Private Shared Function BuildInlineChoiceOmrGridHtml(data As QuestionBankRepository.QuestionEditData) As String
        Dim options As List(Of QuestionBankRepository.QuestionOptionData) = If(data.Options, New List(Of QuestionBankRepository.QuestionOptionData)())
        Dim sortedOptions As List(Of QuestionBankRepository.QuestionOptionData) = options.Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.OptionNumber).ToList()
        If sortedOptions.Count = 0 Then
            Return String.Empty
        End If

        Dim correctValues As HashSet(Of Integer) = GetInlineCorrectOptionNumbers(data, sortedOptions)
        Dim builder As New Text.StringBuilder()
        builder.Append("<div class=""qp-inline-omr-grid"" contenteditable=""false"" data-question-type=""")
        builder.Append(EncodeInlineOmr(data.QuestionTypeCode))
        builder.Append(""" data-source-question-id=""")
        builder.Append(data.QuestionId.ToString(Globalization.CultureInfo.InvariantCulture))
        builder.Append(""">")
        builder.Append("<div class=""qp-inline-omr-row"" data-row-number=""1"">")
        For index As Integer = 0 To sortedOptions.Count - 1
            Dim optionItem As QuestionBankRepository.QuestionOptionData = sortedOptions(index)
            Dim optionLabel As String = GetInlineOptionLabel(optionItem)
            AppendInlineOmrBubble(builder, data.QuestionId, 1, index + 1, optionLabel, correctValues.Contains(optionItem.OptionNumber))
        Next
        builder.Append("</div></div>")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Builds one row per part, in PartNumber order, each with a numbered label and one bubble per
    ''' option. Correct marks come from that part alone. With no parts or no options there is no
    ''' grid.
    ''' </summary>
    Private Shared Function BuildInlineMatchingOmrGridHtml(data As QuestionBankRepository.QuestionEditData) As String
        Dim parts As List(Of QuestionBankRepository.QuestionPartData) = If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)()).Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.PartNumber).ToList()
        Dim options As List(Of QuestionBankRepository.QuestionOptionData) = If(data.Options, New List(Of QuestionBankRepository.QuestionOptionData)()).Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.OptionNumber).ToList()
        If parts.Count = 0 OrElse options.Count = 0 Then
            Return String.Empty
        End If

        Dim builder As New Text.StringBuilder()
        builder.Append("<div class=""qp-inline-omr-grid"" contenteditable=""false"" data-question-type=""Matching"" data-source-question-id=""")
        builder.Append(data.QuestionId.ToString(Globalization.CultureInfo.InvariantCulture))
        builder.Append(""">")
        For rowIndex As Integer = 0 To parts.Count - 1
            Dim correctValues As HashSet(Of Integer) = GetInlineMatchingCorrectOptionNumbers(parts(rowIndex), options)
            builder.Append("<div class=""qp-inline-omr-row"" data-row-number=""")
            builder.Append((rowIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture))
            builder.Append(""">")
            builder.Append("<span class=""qp-inline-omr-row-label"">")
            builder.Append((rowIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture))
            builder.Append("</span>")
            For optionIndex As Integer = 0 To options.Count - 1
                Dim optionItem As QuestionBankRepository.QuestionOptionData = options(optionIndex)
                Dim optionLabel As String = GetInlineOptionLabel(optionItem)
                AppendInlineOmrBubble(builder, data.QuestionId, rowIndex + 1, optionIndex + 1, optionLabel, correctValues.Contains(optionItem.OptionNumber))
            Next
            builder.Append("</div>")
        Next
        builder.Append("</div>")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Writes one option span holding the bubble, plus the label. Bubble ids follow
    ''' QPQ{question}_R{row}_B{bubble}, for example "QPQ42_R2_B3". A correct bubble gets a pink
    ''' marker span pointing back to its own id.
    ''' </summary>
    Private Shared Sub AppendInlineOmrBubble(builder As Text.StringBuilder, questionId As Integer, rowNumber As Integer, bubbleNumber As Integer, label As String, isCorrect As Boolean)
        Dim bubbleId As String = "QPQ" & questionId.ToString(Globalization.CultureInfo.InvariantCulture) & "_R" & rowNumber.ToString(Globalization.CultureInfo.InvariantCulture) & "_B" & bubbleNumber.ToString(Globalization.CultureInfo.InvariantCulture)
        builder.Append("<span class=""qp-inline-omr-option"" data-option-code=""")
        builder.Append(EncodeInlineOmr(label))
        builder.Append(""">")
        builder.Append("<span class=""qp-inline-omr-bubble"" data-inline-bubble-id=""")
        builder.Append(EncodeInlineOmr(bubbleId))
        builder.Append(""" data-row-number=""")
        builder.Append(rowNumber.ToString(Globalization.CultureInfo.InvariantCulture))
        builder.Append(""" data-bubble-number=""")
        builder.Append(bubbleNumber.ToString(Globalization.CultureInfo.InvariantCulture))
        builder.Append(""">")
        If isCorrect Then
            builder.Append("<span class=""qp-inline-omr-pink-marker"" data-correction-source-bubble-id=""")
            builder.Append(EncodeInlineOmr(bubbleId))
            builder.Append("""></span>")
        End If
        builder.Append("</span>")
        builder.Append("<span class=""qp-inline-omr-option-label"">")
        builder.Append(EncodeInlineOmr(label))
        builder.Append("</span>")
        builder.Append("</span>")
    End Sub

    ''' <summary>
    ''' Uses the part with the lowest PartNumber. It prefers CorrectAnswerCode, then
    ''' CorrectAnswerText, then CorrectText, all trimmed. Null data, null parts or only null parts
    ''' give an empty string.
    ''' </summary>
    Private Shared Function GetInlineQuestionCorrectAnswerValue(data As QuestionBankRepository.QuestionEditData) As String
        If data Is Nothing OrElse data.Parts Is Nothing Then
            Return String.Empty
        End If

        Dim firstPart As QuestionBankRepository.QuestionPartData = data.Parts.Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.PartNumber).FirstOrDefault()
        If firstPart Is Nothing Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(firstPart.CorrectAnswerCode) Then
            Return firstPart.CorrectAnswerCode.Trim()
        End If

        If Not String.IsNullOrWhiteSpace(firstPart.CorrectAnswerText) Then
            Return firstPart.CorrectAnswerText.Trim()
        End If

        Return If(firstPart.CorrectText, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Case-insensitive after trimming. "true", "t" and "1" mean True; "false", "f", "0" and "2"
    ''' mean False; each side also accepts two Arabic words. An empty value marks neither bubble.
    ''' </summary>
    Private Shared Function IsInlineTrueFalseCorrect(rawValue As String, trueChoice As Boolean) As Boolean
        Dim normalizedValue As String = If(rawValue, String.Empty).Trim().ToLowerInvariant()
        If trueChoice Then
            Return normalizedValue = "true" OrElse normalizedValue = "t" OrElse normalizedValue = "1" OrElse normalizedValue = "صح" OrElse normalizedValue = "صحيح"
        End If

        Return normalizedValue = "false" OrElse normalizedValue = "f" OrElse normalizedValue = "0" OrElse normalizedValue = "2" OrElse normalizedValue = "خطأ" OrElse normalizedValue = "خاطئ"
    End Function

    ''' <summary>
    ''' Unites correct option numbers from every part, so a question with several parts marks all of
    ''' them in its single row. Numbers of zero or less are dropped, and answer codes are resolved
    ''' against the given options.
    ''' </summary>
    Private Shared Function GetInlineCorrectOptionNumbers(data As QuestionBankRepository.QuestionEditData, options As IList(Of QuestionBankRepository.QuestionOptionData)) As HashSet(Of Integer)
        Dim correctValues As New HashSet(Of Integer)()
        If data Is Nothing OrElse data.Parts Is Nothing Then
            Return correctValues
        End If

        For Each partItem As QuestionBankRepository.QuestionPartData In data.Parts
            If partItem Is Nothing Then
                Continue For
            End If

            If partItem.CorrectOptionNumbers IsNot Nothing Then
                For Each optionNumber As Integer In partItem.CorrectOptionNumbers
                    If optionNumber > 0 Then
                        correctValues.Add(optionNumber)
                    End If
                Next
            End If

            AddInlineCorrectOptionNumbersFromAnswerCode(correctValues, partItem.CorrectAnswerCode, options)
        Next

        Return correctValues
    End Function

    ''' <summary>
    ''' Same as the method above but for one Matching part, so each row marks only its own answers.
    ''' </summary>
    Private Shared Function GetInlineMatchingCorrectOptionNumbers(part As QuestionBankRepository.QuestionPartData, options As IList(Of QuestionBankRepository.QuestionOptionData)) As HashSet(Of Integer)
        Dim correctValues As New HashSet(Of Integer)()
        If part Is Nothing Then
            Return correctValues
        End If

        If part.CorrectOptionNumbers IsNot Nothing Then
            For Each optionNumber As Integer In part.CorrectOptionNumbers
                If optionNumber > 0 Then
                    correctValues.Add(optionNumber)
                End If
            Next
        End If

        AddInlineCorrectOptionNumbersFromAnswerCode(correctValues, part.CorrectAnswerCode, options)
        Return correctValues
    End Function

End Class
