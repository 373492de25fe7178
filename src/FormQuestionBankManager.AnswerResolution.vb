' Turns the correct-answer strings typed in the question editor into sorted option numbers, and
' turns option numbers back into codes or texts for display. The same resolution feeds the live
' answer-key preview, which reads the parts and options grids on every refresh. On save, the
' editor data is collected and, for new WordBank or Matching questions, its option texts are
' shuffled so each part's answer moves to a different option. The result is then persisted, the
' list and editor are reloaded, and the question is finally captured into the reusable item store,
' whose failure only changes the status text.
Imports System.Globalization
Imports System.Security.Cryptography

Partial Public Class FormQuestionBankManager
    Inherits Form

    ''' <summary>
    ''' Numeric tokens match by OptionNumber and other tokens match OptionCode ignoring case.
    ''' Unknown tokens throw, and duplicates are dropped. Example with options 1:A, 2:B, 3:C and raw
    ''' "c; 1, A": the tokens give 3 and 1, then A resolves to 1 again and is skipped, so the result
    ''' is [1, 3].
    ''' </summary>
    Private Shared Function ResolveCorrectOptionNumbers(options As List(Of QuestionBankRepository.QuestionOptionData), raw As String) As List(Of Integer)
        Dim result = New List(Of Integer)
        ' Blank input or no options yields an empty list rather than an error, so callers treat
        ' "no answer" as zero correct options.
        If String.IsNullOrWhiteSpace(raw) OrElse options Is Nothing Then
            Return result
        End If

        Dim used = New HashSet(Of Integer)
        Dim tokens = SplitAnswerTokens(raw)

        For Each token In tokens
            Dim valueToCheck As Integer
            ' The number check runs first, so an option whose code is all digits can only be
            ' reached through its option number, never through its code.
            If Integer.TryParse(token, NumberStyles.Integer, CultureInfo.InvariantCulture, valueToCheck) Then
                Dim matched = options.FirstOrDefault(Function(item) item.OptionNumber = valueToCheck)
                If matched Is Nothing Then
                    Throw New InvalidOperationException(
                        String.Format(QbText("ErrorCorrectOptionMissing", "The correct answer refers to a missing option: {0}"), token))
                End If
                ' HashSet.Add returns False for a repeat, which keeps only the first occurrence of
                ' each option number.
                If used.Add(valueToCheck) Then
                    result.Add(valueToCheck)
                End If
                Continue For
            End If

            Dim exactCode = options.FirstOrDefault(
                Function(item)
                    ' A null code compares as empty, and tokens are never empty, so options
                    ' without a code can only be selected by number.
                    Return String.Equals(If(item.OptionCode, String.Empty),
                                         token,
                                         StringComparison.CurrentCultureIgnoreCase)
                End Function)
            If exactCode Is Nothing Then
                Throw New InvalidOperationException(
                    String.Format(QbText("ErrorCorrectOptionCodeMismatch", "The correct answer does not match an option code: {0}"), token))
            End If

            If used.Add(exactCode.OptionNumber) Then
                result.Add(exactCode.OptionNumber)
            End If
        Next

        ' Sorting makes the output independent of the order the answer was typed in.
        result.Sort()
        Return result
    End Function

    ''' <summary>
    ''' Output follows the order of optionNumbers. Numbers with no matching option are skipped
    ''' silently, and a blank code falls back to the number, e.g. option 4 with code "  " gives "4".
    ''' </summary>
    Private Shared Function ResolveOptionCodes(options As List(Of QuestionBankRepository.QuestionOptionData),
                                               optionNumbers As IEnumerable(Of Integer)) As List(Of String)
        Dim result = New List(Of String)
        If options Is Nothing OrElse optionNumbers Is Nothing Then
            Return result
        End If

        For Each optionNumber In optionNumbers
            Dim matched = options.FirstOrDefault(Function(item) item.OptionNumber = optionNumber)
            If matched IsNot Nothing Then
                Dim code = (If(matched.OptionCode, String.Empty)).Trim()
                If String.IsNullOrWhiteSpace(code) Then
                    code = optionNumber.ToString(CultureInfo.InvariantCulture)
                End If
                result.Add(code)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Uses the fallback chain text, then code, then number, trimming each, so every matched option
    ''' yields a non-blank string.
    ''' </summary>
    Private Shared Function ResolveOptionTexts(options As List(Of QuestionBankRepository.QuestionOptionData),
                                               optionNumbers As IEnumerable(Of Integer)) As List(Of String)
        Dim result = New List(Of String)
        If options Is Nothing OrElse optionNumbers Is Nothing Then
            Return result
        End If

        For Each optionNumber In optionNumbers
            Dim matched = options.FirstOrDefault(Function(item) item.OptionNumber = optionNumber)
            If matched IsNot Nothing Then
                Dim optionText = (If(matched.OptionText, String.Empty)).Trim()
                If String.IsNullOrWhiteSpace(optionText) Then
                    optionText = (If(matched.OptionCode, String.Empty)).Trim()
                End If
                If String.IsNullOrWhiteSpace(optionText) Then
                    optionText = optionNumber.ToString(CultureInfo.InvariantCulture)
                End If
                result.Add(optionText)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Choice-type questions keep their answer in the CorrectAnswerChoice column and all other
    ''' types in CorrectAnswerText.
    ''' </summary>
    Private Function GetEditorCorrectAnswer(row As DataGridViewRow, questionTypeCode As String) As String
        If IsChoiceSelectionType(questionTypeCode) Then
            Return CellText(row, "CorrectAnswerChoice")
        End If

        Return CellText(row, "CorrectAnswerText")
    End Function

    ''' <summary>
    ''' Input is trimmed and upper-cased invariantly before matching, so "true" and " t " both give
    ''' "T". Any unlisted value gives an empty string, which callers treat as "not recognised".
    ''' </summary>
    Private Shared Function NormalizeTrueFalseToken(value As String) As String
        Select Case (If(value, String.Empty)).Trim().ToUpperInvariant()
            Case "T", "TRUE", "صح", "صواب", "صحيح", "✔", "✓", "✅"
                Return "T"
            Case "F", "FALSE", "خطأ", "خطا", "خاطئ", "✖", "✕", "×", "❌"
                Return "F"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' The code wins when both sides are recognised and agree; only two recognised but different
    ''' values throw. Example: code "X" with text "✓" gives "T", while code "T" with text "❌"
    ''' throws.
    ''' </summary>
    Private Shared Function NormalizeTrueFalseOptionValue(code As String, optionText As String) As String
        Dim fromCode = NormalizeTrueFalseToken(code)
        Dim fromText = NormalizeTrueFalseToken(optionText)

        If fromCode.Length > 0 AndAlso fromText.Length > 0 AndAlso Not String.Equals(fromCode, fromText, StringComparison.Ordinal) Then
            Throw New InvalidOperationException("A legacy True/False option contains conflicting code and text.")
        End If
        If fromCode.Length > 0 Then
            Return fromCode
        End If
        Return fromText
    End Function

    ''' <summary>
    ''' Arabic commas and semicolons are first turned into commas, then pieces are trimmed and
    ''' blanks dropped. Example: "A، B;;C" gives A, B, C. The sequence is lazy and is enumerated by
    ''' the caller.
    ''' </summary>
    Private Shared Function SplitAnswerTokens(raw As String) As IEnumerable(Of String)
        If String.IsNullOrWhiteSpace(raw) Then
            Return Enumerable.Empty(Of String)()
        End If

        Return raw _
            .Replace("،", ",") _
            .Replace(";", ",").Split(","c) _
            .Select(Function(token) token.Trim()) _
            .Where(Function(token) Not String.IsNullOrWhiteSpace(token))
    End Function

    ''' <summary>
    ''' Options are rebuilt from the grid's current, unsaved rows. Rows whose OptionNumber does not
    ''' parse are left out, so an answer naming them throws as a missing option.
    ''' </summary>
    Private Function ResolveCorrectOptionNumbersFromEditor(raw As String) As List(Of Integer)
        Dim editorOptions = New List(Of QuestionBankRepository.QuestionOptionData)()
        For Each row As DataGridViewRow In DataGridViewOptions.Rows
            If row.IsNewRow Then Continue For
            Dim optionNumber As Integer
            If Integer.TryParse(CellText(row, "OptionNumber"), NumberStyles.Integer, CultureInfo.InvariantCulture, optionNumber) Then
                editorOptions.Add(New QuestionBankRepository.QuestionOptionData() With {
                    .OptionNumber = optionNumber,
                    .OptionCode = CellText(row, "OptionCode"),
                    .OptionText = CellText(row, "OptionText")
                })
            End If
        Next

        Return ResolveCorrectOptionNumbers(editorOptions, raw)
    End Function

    ''' <summary>
    ''' Blank input means "no score" and returns Nothing.
    ''' </summary>
    Private Shared Function ParseNullableDecimal(raw As String) As Decimal?
        If String.IsNullOrWhiteSpace(raw) Then
            Return Nothing
        End If

        Dim value As Decimal
        ' Invariant culture is tried first with thousands separators disallowed, so "1,5" is not
        ' read as 15. The current culture is tried next, which under a comma-decimal culture reads
        ' "1,5" as 1.5.
        If Not Decimal.TryParse(raw, NumberStyles.Number And Not NumberStyles.AllowThousands, CultureInfo.InvariantCulture, value) AndAlso
           Not Decimal.TryParse(raw, NumberStyles.Number, CultureInfo.CurrentCulture, value) Then
            Throw New InvalidOperationException(QbText("ErrorInvalidPartScore", "A part score is invalid."))
        End If

        ' Zero and negative scores are rejected after parsing, so a valid result is always
        ' strictly positive.
        If value <= 0D Then
            Throw New InvalidOperationException(QbText("ErrorPartScoreMustBePositive", "A part score must be greater than zero."))
        End If

        Return value
    End Function

    ''' <summary>
    ''' Skipped while the editor is being loaded, so a half-filled grid does not produce a preview
    ''' or errors.
    ''' </summary>
    Private Sub UpdateAnswerMapTagPreview()
        If _loadingEditor Then Return

        Try
            Dim questionNumber = Decimal.ToInt32(NumericBankQuestionNumber.Value)
            ' This count includes rows whose part number later fails to parse, and it decides
            ' whether part suffixes are shown.
            Dim parts = DataGridViewParts.Rows.Cast(Of DataGridViewRow)().Where(Function(row As DataGridViewRow) Not row.IsNewRow).ToList()

            Dim shortKeyLines As New List(Of String)()
            Dim correctionTagLines As New List(Of String)()

            For Each partRow In parts
                Dim partNumber As Integer
                If Not Integer.TryParse(CellText(partRow, "PartNumber"), partNumber) Then
                    Continue For
                End If
                Dim correctAnswer = GetEditorCorrectAnswer(partRow, GetSelectedLookupValue(ComboBoxQuestionType))

                Dim correctOptions As List(Of Integer)
                ' A part whose answer cannot be resolved is left out of both sections rather than
                ' aborting the whole preview.
                Try
                    correctOptions = ResolveCorrectOptionNumbersFromEditor(correctAnswer)
                Catch
                    Continue For
                End Try

                ' When no option resolved, as for free-text answers, the raw answer is shown
                ' unchanged.
                Dim displayAnswer = correctAnswer
                If correctOptions.Count > 0 Then
                    Dim currentOptions = New List(Of QuestionBankRepository.QuestionOptionData)()
                    For Each optionRow As DataGridViewRow In DataGridViewOptions.Rows
                        If optionRow.IsNewRow Then Continue For
                        Dim optionNumber As Integer
                        If Integer.TryParse(CellText(optionRow, "OptionNumber"), optionNumber) Then
                            currentOptions.Add(New QuestionBankRepository.QuestionOptionData() With {
                                .OptionNumber = optionNumber,
                                .OptionCode = CellText(optionRow, "OptionCode")
                            })
                        End If
                    Next

                    ' Resolved numbers are shown as option codes. Example: correct options [1, 3]
                    ' with codes A and C display as "A,C".
                    Dim displayCodes = ResolveOptionCodes(currentOptions, correctOptions)
                    displayAnswer = String.Join(",", displayCodes)
                End If

                If Not String.IsNullOrWhiteSpace(displayAnswer) Then
                    Dim questionPart = questionNumber.ToString(CultureInfo.InvariantCulture)
                    ' The ".part" suffix appears only for multi-part questions. Example: question
                    ' 7, part 2 gives "7.2A,C", while a single-part question 7 gives "7A,C".
                    If parts.Count > 1 Then
                        questionPart &= "." & partNumber.ToString(CultureInfo.InvariantCulture)
                    End If
                    shortKeyLines.Add(questionPart & displayAnswer)
                End If

                ' One tag is added per correct option, zero-padded to 3, 3 and 2 digits. Example:
                ' question 7, part 2, option 3 gives "AM1|Q007|P002|O03". Wider numbers simply
                ' print more digits.
                For Each optionNumber In correctOptions
                    correctionTagLines.Add(
                        "AM1|Q" & questionNumber.ToString("000", CultureInfo.InvariantCulture) &
                        "|P" & partNumber.ToString("000", CultureInfo.InvariantCulture) &
                        "|O" & optionNumber.ToString("00", CultureInfo.InvariantCulture))
                Next
            Next

            ' Each section gets its title only when it has lines, and a blank line separates the
            ' two sections.
            Dim preview = New List(Of String)()
            If shortKeyLines.Count > 0 Then
                preview.Add(QbText("AnswerKeyShortTitle", "Short Answer Key"))
                preview.AddRange(shortKeyLines)
            End If
            If correctionTagLines.Count > 0 Then
                If preview.Count > 0 Then
                    preview.Add(String.Empty)
                End If
                preview.Add(QbText("CompatibleCorrectionTagsTitle", "Compatible Correction Tags"))
                preview.AddRange(correctionTagLines)
            End If

            TextBoxAnswerMapTagPreview.Lines = preview.ToArray()
        Catch
            TextBoxAnswerMapTagPreview.Clear()
        End Try
    End Sub

    Private Sub ButtonNewQuestion_Click(sender As Object, e As EventArgs)
        PrepareNewQuestion()
    End Sub

    ''' <summary>
    ''' Applies only to unsaved questions (QuestionId not above zero) of type WordBank or Matching.
    ''' It needs at least two options and two parts, non-blank option texts that are distinct after
    ''' trimming, unique option numbers, and exactly one valid correct option per part. Any breach
    ''' returns with the data untouched.
    ''' </summary>
    Private Shared Sub ShuffleSharedOptionsForNewQuestion(data As QuestionBankRepository.QuestionEditData)
        If data Is Nothing OrElse data.QuestionId > 0 Then
            Return
        End If
        If Not String.Equals(data.QuestionTypeCode, "WordBank", StringComparison.Ordinal) AndAlso
           Not String.Equals(data.QuestionTypeCode, "Matching", StringComparison.Ordinal) Then
            Return
        End If

        Dim options = data.Options _
            .Where(Function(item) item IsNot Nothing) _
            .OrderBy(Function(item) item.OptionNumber) _
            .ToList()
        Dim parts = data.Parts _
            .Where(Function(item) item IsNot Nothing) _
            .OrderBy(Function(item) item.PartNumber) _
            .ToList()

        If options.Count < 2 OrElse parts.Count < 2 Then
            Return
        End If

        Dim originalTextByNumber = New Dictionary(Of Integer, String)()
        Dim seenOptionText = New HashSet(Of String)(StringComparer.Ordinal)
        For Each [option] In options
            Dim optionText = If([option].OptionText, String.Empty)
            If String.IsNullOrWhiteSpace(optionText) OrElse
               originalTextByNumber.ContainsKey([option].OptionNumber) OrElse
               Not seenOptionText.Add(optionText.Trim()) Then
                Return
            End If
            originalTextByNumber.Add([option].OptionNumber, optionText)
        Next

        For Each part In parts
            If part.CorrectOptionNumbers Is Nothing OrElse
               part.CorrectOptionNumbers.Count <> 1 OrElse
               Not originalTextByNumber.ContainsKey(part.CorrectOptionNumbers(0)) Then
                Return
            End If
        Next

        ' Up to 200 random permutations are scored. The winner first minimises the parts whose new
        ' answer number equals their part number, and then minimises the answers that stay on
        ' their original option.
        Dim bestPermutation As Integer() = Nothing
        Dim bestSelfMappedParts = Integer.MaxValue
        Dim bestSelfMappedOptions = Integer.MaxValue
        For attemptIndex = 1 To 200
            Dim permutation = Enumerable.Range(0, options.Count).ToArray()
            For index = permutation.Length - 1 To 1 Step -1
                ' Four random bytes modulo index + 1 put swapIndex in 0..index for this
                ' Fisher-Yates pass.
                Dim randomBytes(3) As Byte
                RandomNumberGenerator.Create().GetBytes(randomBytes)
                Dim swapIndex = CInt(BitConverter.ToUInt32(randomBytes, 0) Mod CUInt(index + 1))
                Dim temp = permutation(index)
                permutation(index) = permutation(swapIndex)
                permutation(swapIndex) = temp
            Next

            ' The text from options(permutation(index)) lands in slot options(index). The map goes
            ' from original option number to the option number now holding that text. Example:
            ' options 1, 2, 3 with permutation [2, 0, 1] give 3→1, 1→2 and 2→3.
            Dim selectedByPartNumber = New Dictionary(Of Integer, Integer)()
            For index = 0 To permutation.Length - 1
                selectedByPartNumber(options(permutation(index)).OptionNumber) = options(index).OptionNumber
            Next

            Dim selfMappedParts = 0
            Dim selfMappedOptions = 0
            For Each part In parts
                Dim originalNumber = part.CorrectOptionNumbers(0)
                Dim selectedNumber = selectedByPartNumber(originalNumber)
                If selectedNumber = part.PartNumber Then
                    selfMappedParts += 1
                End If
                If selectedNumber = originalNumber Then
                    selfMappedOptions += 1
                End If
            Next

            ' Strict comparisons keep the earliest permutation on a tie.
            If selfMappedParts < bestSelfMappedParts OrElse
               (selfMappedParts = bestSelfMappedParts AndAlso selfMappedOptions < bestSelfMappedOptions) Then
                bestSelfMappedParts = selfMappedParts
                bestSelfMappedOptions = selfMappedOptions
                bestPermutation = permutation
            End If
            ' A permutation with no self-mapped parts or options cannot be beaten, so the search
            ' stops early.
            If selfMappedParts = 0 AndAlso selfMappedOptions = 0 Then
                Exit For
            End If
        Next

        ' An identity permutation would change nothing, so the data is left as is.
        If bestPermutation Is Nothing OrElse
           bestPermutation.SequenceEqual(Enumerable.Range(0, options.Count)) Then
            Return
        End If

        ' Texts are copied before the loop overwrites OptionText in the same list, otherwise later
        ' reads would see already-moved texts.
        Dim shuffledOptionTexts = options.Select(Function(item) item.OptionText).ToArray()
        Dim shuffledOptionByPartNumber = New Dictionary(Of Integer, Integer)()
        For position = 0 To bestPermutation.Length - 1
            Dim originalOptionIndex = bestPermutation(position)
            shuffledOptionByPartNumber(options(originalOptionIndex).OptionNumber) = options(position).OptionNumber
            options(position).OptionText = shuffledOptionTexts(originalOptionIndex)
        Next

        ' Each part is pointed at the option that now holds its original text. Code and
        ' CorrectText use the option code, or the number when the code is blank, and
        ' CorrectAnswerText keeps the original text.
        For Each part In parts
            Dim originalNumber = part.CorrectOptionNumbers(0)
            Dim shuffledNumber = shuffledOptionByPartNumber(originalNumber)
            Dim shuffledCode = If(options.First(Function(item) item.OptionNumber = shuffledNumber).OptionCode, String.Empty).Trim()
            If shuffledCode.Length = 0 Then
                shuffledCode = shuffledNumber.ToString(CultureInfo.InvariantCulture)
            End If

            ' The existing list is updated in place, so the same data object carries the shuffled
            ' answers on to saving.
            part.CorrectOptionNumbers.Clear()
            part.CorrectOptionNumbers.Add(shuffledNumber)
            part.CorrectAnswerCode = shuffledCode
            part.CorrectText = shuffledCode
            part.CorrectAnswerText = originalTextByNumber(originalNumber)
        Next
    End Sub

    ''' <summary>
    ''' Shuffling happens before SaveQuestion, so the stored question already has the shuffled
    ''' layout. The reload uses the returned id, which makes the editor show what was actually
    ''' saved.
    ''' </summary>
    Private Sub ButtonSaveQuestion_Click(sender As Object, e As EventArgs)
        Try
            Dim data = CollectEditorData()
            ShuffleSharedOptionsForNewQuestion(data)
            Dim questionId = QuestionBankRepository.SaveQuestion(data)
            _currentQuestionId = questionId
            RefreshQuestionList(questionId)
            LoadQuestionIntoEditor(questionId)

            Dim compatibilityError = String.Empty
            ' A capture failure does not undo the save; its message is only added to the status
            ' line.
            Try
                OMRReusableQuestionItemStore.CaptureQuestion(data)
                RefreshSavedItems()
            Catch captureError As Exception
                compatibilityError = captureError.Message
            End Try

            If compatibilityError.Length > 0 Then
                SetStatus("Question saved. Item library: " & compatibilityError)
            Else
                SetStatus(QbText("StatusQuestionSaved", "Question saved successfully."))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, QbText("SaveQuestionErrorTitle", "Save Question"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            SetStatus(ex.Message)
        End Try
    End Sub

End Class
