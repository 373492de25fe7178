' Turns question-bank questions into read-only HTML snapshots for an OMR answer sheet, and marks
' answer keys into that HTML. A raw type code is folded into a visual group key. The next display
' number for that group comes from counting the snapshots already stored as layout images whose
' file name starts with "OMRQB:<group>:". The snapshot builder renders the question, turns off
' editing, renumbers the question-number spans and puts CSS in front. Each Materialize function
' takes a rendered block and the same question data, then rewrites the matching spans or cells
' with correct-answer markup. The nth part goes to the nth slot.
Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    Private Shared Function GetQuestionBankAnswerSheetVisualGroupKey(ByVal rawTypeCode As String) As String
        ' Lower-casing and removing hyphens, underscores and spaces makes "Multiple-Choice",
        ' "multiple_choice" and "Multiple Choice" all become "multiplechoice". Slashes are kept,
        ' which is why "true/false" needs its own case.
        Dim typeCode As String = (If(rawTypeCode, String.Empty)).Trim().ToLowerInvariant().Replace("-", String.Empty).Replace("_", String.Empty).Replace(" ", String.Empty)

        Select Case typeCode
            Case "truefalse", "true/false"
                Return "truefalse"
            Case "multiplechoice"
                Return "multiplechoice"
            Case "multipleresponse", "multipleselect"
                Return "multipleresponse"
            Case "matching", "match"
                Return "matching"
            Case "fillblank"
                Return "fillblank"
            Case "wordbank"
                Return "wordbank"
            Case "shortanswer"
                Return "shortanswer"
            Case "essay"
                Return "essay"
            ' Unknown, empty or null codes all share the generic "question" group, so they share
            ' one numbering sequence.
            Case Else
                Return "question"
        End Select
    End Function

    ''' <summary>
    ''' Returns 1 when there is no layout or no image list, so the first snapshot of any group is
    ''' numbered 1.
    ''' </summary>
    Private Shared Function GetNextQuestionBankAnswerSheetDisplayNumber(ByVal layout As OMRTemplateLayoutDefinition, ByVal visualGroupKey As String) As Integer
        If layout Is Nothing OrElse layout.Images Is Nothing Then
            Return 1
        End If

        ' The trailing colon keeps group prefixes distinct from one another. A null key counts
        ' against the "question" group.
        Dim prefix As String = "OMRQB:" & (If(visualGroupKey, "question")) & ":"
        Dim totalQuestionCount As Integer = 0

        For Each imageItem As OMRImageLayoutItem In layout.Images
            If imageItem Is Nothing Then
                Continue For
            End If

            ' An image counts only if its MIME type, trimmed and compared without case, equals the
            ' snapshot MIME type. Ordinary images never affect the numbering.
            If Not String.Equals((If(imageItem.MimeType, String.Empty)).Trim(), QuestionBankAnswerHtmlMimeType, System.StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            If Not (If(imageItem.OriginalFileName, String.Empty)).StartsWith(prefix, System.StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' Most groups count one number per stored snapshot. True/false and multiple-choice
            ' snapshots can hold several numbered parts, so their decoded HTML is scanned for the
            ' data-source-part-number attribute.
            Dim visualQuestionCount As Integer = 1
            If String.Equals(visualGroupKey, "truefalse", System.StringComparison.OrdinalIgnoreCase) OrElse String.Equals(visualGroupKey, "multiplechoice", System.StringComparison.OrdinalIgnoreCase) Then
                If Not String.IsNullOrWhiteSpace(imageItem.ImageDataBase64) Then
                    Try
                        Dim htmlText As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(imageItem.ImageDataBase64))
                        ' Example: two stored true/false snapshots, one with three part attributes
                        ' and one with none, add 3 + 1 = 4. The Math.Max keeps a snapshot with no
                        ' parts at 1.
                        visualQuestionCount = Math.Max(1, System.Text.RegularExpressions.Regex.Matches(htmlText, "data-source-part-number=""", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Count)
                    Catch ex As System.FormatException
                        visualQuestionCount = 1
                    End Try
                End If
            End If

            totalQuestionCount += visualQuestionCount
        Next

        ' Example: an empty group gives 0 + 1 = 1, and four counted questions give 5.
        Return totalQuestionCount + 1
    End Function

    ''' <summary>
    ''' Returns an empty string for null data or an empty render. On success the result is a style
    ''' block followed by the question markup, with numbers starting at displayQuestionNumber.
    ''' </summary>
    Private Shared Function BuildQuestionBankAnswerSheetHtmlSnapshot(ByVal questionData As QuestionBankRepository.QuestionEditData, ByVal displayQuestionNumber As Integer) As String
        If questionData Is Nothing Then
            Return String.Empty
        End If

        Dim questionDirection As String = DetectQuestionBankAnswerSheetTextDirection(questionData)
        Dim normalizedType As String = NormalizeQuestionBankAnswerSheetQuestionType(questionData.QuestionTypeCode)
        Dim fullHtml As String
        ' Word-bank questions, and fill-in questions that have options, take the word-bank path.
        ' That path gives every question number span the same number.
        If QuestionBankAnswerSheetUsesWordBankLayout(questionData, normalizedType) Then
            fullHtml = BuildQuestionBankAnswerSheetWordBankHtml(questionData, displayQuestionNumber, questionDirection)
        Else
            ' The last argument is True only when the normalized type is "TrueFalse". The
            ' word-bank builder always passes False.
            fullHtml = QuestionPaperQuestionBankHtmlRenderer.BuildHtml(
                questionData,
                True,
                False,
                String.Empty,
                questionDirection,
                String.Equals(normalizedType, "TrueFalse", System.StringComparison.OrdinalIgnoreCase))

            If Not String.IsNullOrWhiteSpace(fullHtml) Then
                ' Every editable flag the renderer emitted is switched off, so the snapshot cannot
                ' be edited where it is shown.
                fullHtml = fullHtml.Replace("contenteditable=""true""", "contenteditable=""false""")

                ' The lazy match with Singleline finds each number span on its own, even when the
                ' span's content crosses line breaks.
                Dim questionNumberPattern As String = "<span\s+class=""qp-question-bank-number""[^>]*>.*?</span>"
                Dim renderedQuestionNumbers As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(fullHtml, questionNumberPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                ' When this is true, each rendered number span gets its own consecutive number.
                ' When false, all spans show the same display number.
                Dim usesVisualPartNumbers As Boolean = (String.Equals(normalizedType, "TrueFalse", System.StringComparison.OrdinalIgnoreCase) AndAlso GetQuestionBankAnswerSheetParts(questionData).Count > 0) OrElse HasQuestionBankIndependentMultipleChoiceParts(questionData)

                ' The loop walks backwards because each replacement changes the string's length.
                ' Splicing from the end keeps the Index of earlier matches valid. Example: display
                ' number 4 with three spans and visual part numbers gives 4., 5. and 6. Without
                ' them all three read 4. A display number of 0 or less is treated as 1.
                For index As Integer = renderedQuestionNumbers.Count - 1 To 0 Step -1
                    Dim questionNumberMatch As System.Text.RegularExpressions.Match = renderedQuestionNumbers(index)
                    Dim visualQuestionNumber As Integer = Math.Max(1, displayQuestionNumber) + If(usesVisualPartNumbers, index, 0)
                    Dim replacement As String = "<span class=""qp-question-bank-number"" dir=""ltr"" contenteditable=""false"">" & visualQuestionNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".</span>"
                    fullHtml = fullHtml.Substring(0, questionNumberMatch.Index) & replacement & fullHtml.Substring(questionNumberMatch.Index + questionNumberMatch.Length)
                Next
            End If
        End If

        ' This check covers both render paths, including a renderer result that became empty.
        If String.IsNullOrWhiteSpace(fullHtml) Then
            Return String.Empty
        End If

        Dim snapshotCss As String = BuildQuestionBankAnswerSheetSnapshotCss()
        ' The CSS is placed inline in front of the markup, so the snapshot string renders with its
        ' own styles.
        Return "<style>" & snapshotCss & "</style>" & fullHtml
    End Function

    ''' <summary>
    ''' Every question-number span found by Regex.Replace gets the same display number, clamped to
    ''' at least 1, whatever the number of parts.
    ''' </summary>
    Private Shared Function BuildQuestionBankAnswerSheetWordBankHtml(ByVal questionData As QuestionBankRepository.QuestionEditData, ByVal displayQuestionNumber As Integer, ByVal questionDirection As String) As String
        If questionData Is Nothing Then
            Return String.Empty
        End If

        Dim questionBankHtml As String = QuestionPaperQuestionBankHtmlRenderer.BuildHtml(
            questionData,
            True,
            False,
            String.Empty,
            questionDirection,
            False)

        If String.IsNullOrWhiteSpace(questionBankHtml) Then
            Return String.Empty
        End If

        questionBankHtml = questionBankHtml.Replace("contenteditable=""true""", "contenteditable=""false""")
        questionBankHtml = System.Text.RegularExpressions.Regex.Replace(questionBankHtml, "<span\s+class=""qp-question-bank-number""[^>]*>.*?</span>", "<span class=""qp-question-bank-number"" dir=""ltr"" contenteditable=""false"">" & Math.Max(1, displayQuestionNumber).ToString(System.Globalization.CultureInfo.InvariantCulture) & ".</span>", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        Return questionBankHtml
    End Function

    ''' <summary>
    ''' A fill-in question is laid out as a word bank only if it has at least one option. Without
    ''' options it takes the normal renderer path.
    ''' </summary>
    Private Shared Function QuestionBankAnswerSheetUsesWordBankLayout(ByVal questionData As QuestionBankRepository.QuestionEditData, ByVal normalizedType As String) As Boolean
        If String.Equals(normalizedType, "WordBank", System.StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(normalizedType, "FillBlank", System.StringComparison.OrdinalIgnoreCase) AndAlso GetQuestionBankAnswerSheetOptions(questionData).Count > 0
    End Function

    Private Shared Function GetQuestionBankAnswerSheetWordBankStemText(ByVal questionData As QuestionBankRepository.QuestionEditData, ByVal displayQuestionNumber As Integer) As String
        If questionData Is Nothing Then
            Return String.Empty
        End If

        Dim stemText As String = (If(questionData.QuestionText, String.Empty)).Trim()
        If stemText.Length = 0 Then
            Return stemText
        End If

        ' The pattern removes one leading number, written in ASCII digits or the other listed
        ' digit ranges, plus an optional separator and the spaces after it. Example: "  7- What
        ' is" becomes "What is". Text without a leading number comes back trimmed but otherwise
        ' unchanged.
        Return System.Text.RegularExpressions.Regex.Replace(stemText, "^\s*[0-9٠-٩۰-۹]+\s*[\.\)\-:،]?\s*", String.Empty, System.Text.RegularExpressions.RegexOptions.CultureInvariant).TrimStart()
    End Function

    Private Shared Function BuildQuestionBankAnswerSheetArabicQuestionTitle(ByVal questionNumber As Integer) As String
        ' Numbers below 1 are clamped, so 0 gives "Question 1" and 12 gives "Question 12".
        Dim safeQuestionNumber As Integer = Math.Max(1, questionNumber)
        Dim renderedNumber As String = safeQuestionNumber.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Select Case safeQuestionNumber
            Case 1 : renderedNumber = "1"
            Case 2 : renderedNumber = "2"
            Case 3 : renderedNumber = "3"
            Case 4 : renderedNumber = "4"
            Case 5 : renderedNumber = "5"
            Case 6 : renderedNumber = "6"
            Case 7 : renderedNumber = "7"
            Case 8 : renderedNumber = "8"
            Case 9 : renderedNumber = "9"
            Case 10 : renderedNumber = "10"
        End Select

        Return "Question " & renderedNumber
    End Function

    Private Shared Function EncodeQuestionBankAnswerSheetHtmlText(ByVal value As String) As String
        ' Encoding comes first so the inserted <br> tags are not escaped. CrLf is replaced before
        ' a lone Cr or Lf, so one Windows line break gives one <br>, not two.
        Return System.Net.WebUtility.HtmlEncode(If(value, String.Empty)).Replace(vbCrLf, "<br>").Replace(vbCr, "<br>").Replace(vbLf, "<br>")
    End Function

    Private Shared Function EncodeQuestionBankAnswerSheetHtmlAttribute(ByVal value As String) As String
        ' Unlike the text encoder, this keeps line breaks as they are. HtmlEncode also escapes
        ' double quotes, so the value cannot end a double-quoted attribute.
        Return System.Net.WebUtility.HtmlEncode(If(value, String.Empty))
    End Function

    ''' <summary>
    ''' The question text is checked first, then each part, then each option. The first one with a
    ''' letter decides the direction. Null data, or text with no letters anywhere, falls back to
    ''' "rtl".
    ''' </summary>
    Private Shared Function DetectQuestionBankAnswerSheetTextDirection(ByVal questionData As QuestionBankRepository.QuestionEditData) As String
        If questionData Is Nothing Then
            Return "rtl"
        End If

        Dim detectedDirection As String = DetectQuestionBankAnswerSheetStrongTextDirection(questionData.QuestionText)
        If Not String.IsNullOrWhiteSpace(detectedDirection) Then
            Return detectedDirection
        End If

        For Each part As QuestionBankRepository.QuestionPartData In GetQuestionBankAnswerSheetParts(questionData)
            detectedDirection = DetectQuestionBankAnswerSheetStrongTextDirection(part.PartText)
            If Not String.IsNullOrWhiteSpace(detectedDirection) Then
                Return detectedDirection
            End If
        Next

        For Each optionItem As QuestionBankRepository.QuestionOptionData In GetQuestionBankAnswerSheetOptions(questionData)
            detectedDirection = DetectQuestionBankAnswerSheetStrongTextDirection(optionItem.OptionText)
            If Not String.IsNullOrWhiteSpace(detectedDirection) Then
                Return detectedDirection
            End If
        Next

        Return "rtl"
    End Function

    ''' <summary>
    ''' Only the first letter decides. Digits, spaces and punctuation are skipped, so "12) abc"
    ''' gives "ltr". A string with no letters gives an empty string, which tells the caller to keep
    ''' looking.
    ''' </summary>
    Private Shared Function DetectQuestionBankAnswerSheetStrongTextDirection(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        For Each charItem As Char In value
            If Char.IsLetter(charItem) Then
                Dim codePoint As Integer = Convert.ToInt32(charItem)
                ' In VB AndAlso binds tighter than OrElse, so this tests three separate code-point
                ' ranges. A first letter in any of them means "rtl", and any other letter means
                ' "ltr".
                If codePoint >= &H590 AndAlso codePoint <= &H8FF OrElse codePoint >= &HFB1D AndAlso codePoint <= &HFDFF OrElse codePoint >= &HFE70 AndAlso codePoint <= &HFEFF Then
                    Return "rtl"
                End If

                Return "ltr"
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Only the first part is read. Its CorrectAnswerCode is used before its CorrectText. A missing
    ''' or unparsable answer leaves three non-breaking spaces inside the parentheses.
    ''' </summary>
    Private Shared Function MaterializeQuestionBankTrueFalseCorrection(ByVal blockHtml As String, ByVal questionData As QuestionBankRepository.QuestionEditData) As String
        Dim answerParts As System.Collections.Generic.List(Of QuestionBankRepository.QuestionPartData) = GetQuestionBankAnswerSheetParts(questionData)
        Dim correctAnswer As String = String.Empty
        If answerParts.Count > 0 Then
            If Not String.IsNullOrWhiteSpace(answerParts(0).CorrectAnswerCode) Then
                correctAnswer = answerParts(0).CorrectAnswerCode.Trim()
            Else
                correctAnswer = (If(answerParts(0).CorrectText, String.Empty)).Trim()
            End If
        End If

        Dim parsedAnswer As System.Nullable(Of Boolean) = ParseQuestionBankTrueFalseAnswer(correctAnswer)
        Dim correctionText As String = "&nbsp;&nbsp;&nbsp;"
        If parsedAnswer.HasValue Then
            If parsedAnswer.Value Then
                correctionText = "<span class=""qp-question-bank-true-false-correct-mark"">✓</span>"
            Else
                correctionText = "<span class=""qp-question-bank-true-false-incorrect-mark"">✗</span>"
            End If
        End If

        Dim replacement As String = "<span class=""qp-question-bank-true-false-answer"" dir=""ltr"">(" & correctionText & ")</span>"
        ' Regex.Replace changes every true/false answer span in the block, so all of them show the
        ' same mark taken from the first part.
        Return System.Text.RegularExpressions.Regex.Replace(blockHtml, "<span\s+class=""qp-question-bank-true-false-answer""[^>]*>.*?</span>", replacement, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
    End Function

    ''' <summary>
    ''' Adds a correct or incorrect class to each option's choice element, using the option numbers
    ''' judged correct. If no correct numbers are found, the block is returned untouched so no
    ''' option is marked.
    ''' </summary>
    Private Shared Function MaterializeQuestionBankChoiceCorrection(ByVal blockHtml As String, ByVal questionData As QuestionBankRepository.QuestionEditData) As String
        Dim options As System.Collections.Generic.List(Of QuestionBankRepository.QuestionOptionData) = GetQuestionBankAnswerSheetOptions(questionData)
        Dim answerParts As System.Collections.Generic.List(Of QuestionBankRepository.QuestionPartData) = GetQuestionBankAnswerSheetParts(questionData)
        Dim correctNumbers As System.Collections.Generic.HashSet(Of Integer) = GetQuestionBankCorrectOptionNumbers(answerParts, options)
        If correctNumbers.Count = 0 Then
            Return blockHtml
        End If

        Dim updatedHtml As String = blockHtml
        For Each optionItem As QuestionBankRepository.QuestionOptionData In options
            If optionItem Is Nothing Then
                Continue For
            End If

            Dim optionNumberText As String = optionItem.OptionNumber.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' The exact quoted value after data-option-number, with the word boundary before it,
            ' keeps option 1 from matching a cell for option 10. Only the first matching cell for
            ' each option is changed.
            Dim optionCellPattern As String = "(<td\s+class=""qp-question-bank-choice-cell""[^>]*\bdata-option-number=""" & System.Text.RegularExpressions.Regex.Escape(optionNumberText) & """[^>]*>)(?<body>.*?)(</td>)"
            Dim optionCellMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(updatedHtml, optionCellPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not optionCellMatch.Success Then
                Continue For
            End If

            Dim correctionClass As String = If(correctNumbers.Contains(optionItem.OptionNumber), "qp-question-bank-choice-correct-answer", "qp-question-bank-choice-incorrect-answer")
            ' Only the inner class value that is exactly "qp-question-bank-choice" is extended.
            ' The surrounding td tag is rebuilt from the captured open and close groups.
            Dim optionBody As String = optionCellMatch.Groups("body").Value.Replace("class=""qp-question-bank-choice""", "class=""qp-question-bank-choice " & correctionClass & """")
            Dim updatedCell As String = optionCellMatch.Groups(1).Value & optionBody & optionCellMatch.Groups(2).Value
            ' The regex runs again on updatedHtml for each option, so match indexes always point
            ' into the current string.
            updatedHtml = updatedHtml.Substring(0, optionCellMatch.Index) & updatedCell & updatedHtml.Substring(optionCellMatch.Index + optionCellMatch.Length)
        Next

        Return updatedHtml
    End Function

    ''' <summary>
    ''' Pairs parts with answer cells in document order: the first part fills the first cell, and so
    ''' on. If there are more parts than cells the loop stops. Cells left over after the last part
    ''' stay unchanged.
    ''' </summary>
    Private Shared Function MaterializeQuestionBankMatchingCorrection(ByVal blockHtml As String, ByVal questionData As QuestionBankRepository.QuestionEditData) As String
        Dim answerParts As System.Collections.Generic.List(Of QuestionBankRepository.QuestionPartData) = GetQuestionBankAnswerSheetParts(questionData)
        Dim updatedHtml As String = blockHtml
        Dim nextSearchIndex As Integer = 0

        For Each part As QuestionBankRepository.QuestionPartData In answerParts
            Dim nextAnswerCellPattern As String = "<td\s+class=""qp-question-bank-matching-answer""[^>]*>.*?</td>"
            Dim answerCellMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(updatedHtml, nextAnswerCellPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            ' Matches that start before the end of the last inserted cell are skipped, so each
            ' part moves forward to a new cell.
            While answerCellMatch.Success AndAlso answerCellMatch.Index < nextSearchIndex
                answerCellMatch = answerCellMatch.NextMatch()
            End While

            If Not answerCellMatch.Success Then
                Exit For
            End If

            ' The answer text is picked in this order: CorrectAnswerCode, then CorrectText, then
            ' CorrectAnswerText. The fill-in version uses the reverse order.
            Dim correctAnswer As String = (If(part.CorrectAnswerCode, String.Empty)).Trim()
            If correctAnswer.Length = 0 Then
                correctAnswer = (If(part.CorrectText, String.Empty)).Trim()
            End If

            If correctAnswer.Length = 0 Then
                correctAnswer = (If(part.CorrectAnswerText, String.Empty)).Trim()
            End If

            ' The answer is HTML-encoded before insertion. An empty answer still replaces the
            ' cell, with an empty span.
            Dim correctionCell As String = "<td class=""qp-question-bank-matching-answer qp-question-bank-correction-visible""><span class=""qp-question-bank-matching-correct-answer"" contenteditable=""false"">" & System.Net.WebUtility.HtmlEncode(correctAnswer) & "</span></td>"
            updatedHtml = updatedHtml.Substring(0, answerCellMatch.Index) & correctionCell & updatedHtml.Substring(answerCellMatch.Index + answerCellMatch.Length)
            ' Example: a match at index 100 replaced by a 150-character cell sets the next search
            ' start to 250.
            nextSearchIndex = answerCellMatch.Index + correctionCell.Length
        Next

        Return updatedHtml
    End Function

    ''' <summary>
    ''' Fills blank slots one by one in order, with the same forward-only search as the matching
    ''' version. It then passes the result on, so fill-in blocks that show word chips also get chip
    ''' classes.
    ''' </summary>
    Private Shared Function MaterializeQuestionBankFillCorrection(ByVal blockHtml As String, ByVal questionData As QuestionBankRepository.QuestionEditData) As String
        Dim answerParts As System.Collections.Generic.List(Of QuestionBankRepository.QuestionPartData) = GetQuestionBankAnswerSheetParts(questionData)
        Dim updatedHtml As String = blockHtml
        Dim searchStartIndex As Integer = 0

        For Each answerPart As QuestionBankRepository.QuestionPartData In answerParts
            Dim slotPattern As String = "<span\s+class=""qp-question-bank-fill-slot""[^>]*>.*?</span>"
            Dim slotMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(updatedHtml, slotPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            While slotMatch.Success AndAlso slotMatch.Index < searchStartIndex
                slotMatch = slotMatch.NextMatch()
            End While

            If Not slotMatch.Success Then
                Exit For
            End If

            ' A fill slot prefers the full answer text and uses CorrectAnswerCode only as a last
            ' resort.
            Dim correctAnswer As String = (If(answerPart.CorrectAnswerText, String.Empty)).Trim()
            If correctAnswer.Length = 0 Then
                correctAnswer = (If(answerPart.CorrectText, String.Empty)).Trim()
            End If

            If correctAnswer.Length = 0 Then
                correctAnswer = (If(answerPart.CorrectAnswerCode, String.Empty)).Trim()
            End If

            Dim correctionSlot As String = "<span class=""qp-question-bank-fill-slot qp-question-bank-correction-visible""><span class=""qp-question-bank-fill-correct-answer"">" & System.Net.WebUtility.HtmlEncode(correctAnswer) & "</span></span>"
            updatedHtml = updatedHtml.Substring(0, slotMatch.Index) & correctionSlot & updatedHtml.Substring(slotMatch.Index + slotMatch.Length)
            searchStartIndex = slotMatch.Index + correctionSlot.Length
        Next

        Return MaterializeQuestionBankWordBankCorrection(updatedHtml, questionData)
    End Function

    ''' <summary>
    ''' Word chips are matched by data-word-index against each option's number. The chip's opening
    ''' tag gets a correct or incorrect class. Chip content and closing tags are left as they are.
    ''' </summary>
    Private Shared Function MaterializeQuestionBankWordBankCorrection(ByVal blockHtml As String, ByVal questionData As QuestionBankRepository.QuestionEditData) As String
        Dim options As System.Collections.Generic.List(Of QuestionBankRepository.QuestionOptionData) = GetQuestionBankAnswerSheetOptions(questionData)
        Dim answerParts As System.Collections.Generic.List(Of QuestionBankRepository.QuestionPartData) = GetQuestionBankAnswerSheetParts(questionData)
        Dim correctNumbers As System.Collections.Generic.HashSet(Of Integer) = GetQuestionBankCorrectOptionNumbers(answerParts, options)
        If correctNumbers.Count = 0 Then
            Return blockHtml
        End If

        Dim updatedHtml As String = blockHtml
        For Each optionItem As QuestionBankRepository.QuestionOptionData In options
            If optionItem Is Nothing Then
                Continue For
            End If

            Dim optionNumberText As String = optionItem.OptionNumber.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' The named groups take in any attributes around data-word-index, so the index can
            ' appear anywhere in the tag after the class attribute.
            Dim chipPattern As String = "<span\s+class=""qp-question-bank-word-chip""(?<attrs>[^>]*)\bdata-word-index=""" & System.Text.RegularExpressions.Regex.Escape(optionNumberText) & """(?<tail>[^>]*)>"
            Dim chipMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(updatedHtml, chipPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not chipMatch.Success Then
                Continue For
            End If

            Dim correctionClass As String = If(correctNumbers.Contains(optionItem.OptionNumber), "qp-question-bank-fill-correct-answer", "qp-question-bank-fill-incorrect-answer")
            ' Replace works only on the matched opening tag, so other chips with the same class
            ' are not changed in this step.
            Dim updatedChip As String = chipMatch.Value.Replace("class=""qp-question-bank-word-chip""", "class=""qp-question-bank-word-chip " & correctionClass & """")
            updatedHtml = updatedHtml.Substring(0, chipMatch.Index) & updatedChip & updatedHtml.Substring(chipMatch.Index + chipMatch.Length)
        Next

        Return updatedHtml
    End Function

    ''' <summary>
    ''' The correct-answer block goes just before the last closing div in the block. If there is no
    ''' answer text or no closing div, the block is returned unchanged.
    ''' </summary>
    Private Shared Function MaterializeQuestionBankOpenAnswerCorrection(ByVal blockHtml As String, ByVal questionData As QuestionBankRepository.QuestionEditData) As String
        Dim correctionText As String = BuildQuestionBankCorrectAnswerDisplayText(questionData)
        If String.IsNullOrWhiteSpace(correctionText) Then
            Return blockHtml
        End If

        Dim closeDivIndex As Integer = blockHtml.LastIndexOf("</div>", System.StringComparison.OrdinalIgnoreCase)
        If closeDivIndex < 0 Then
            Return blockHtml
        End If

        Dim correctionBlock As String = "<div class=""qp-question-bank-open-correct-answer"">Correct answer: " & System.Net.WebUtility.HtmlEncode(correctionText) & "</div>"
        ' Insert puts the block in front of the final "</div>", so it ends up inside that last div
        ' rather than after it.
        Return blockHtml.Insert(closeDivIndex, correctionBlock)
    End Function
End Class
