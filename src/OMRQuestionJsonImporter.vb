' Reads a question JSON document, validates every question into in-memory candidates, shows a
' review grid, and saves the rows the user keeps. ImportFromFile checks the subject and score and
' takes its text from the jsonText argument or from a file chosen in an OpenFileDialog. It checks
' the root fields and hands each element of questions to ParseQuestion. ParseQuestion builds
' options and parts per question kind through the PropertyRequired, StringRequired and
' ArrayRequired helpers, which throw InvalidDataException on bad input. ReviewAndImport then runs
' a modal grid whose checked rows go to the essay store or the reusable item store, and returns
' the counts as an ImportResult, or Nothing when nothing was saved.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms

''' <summary>
''' Shared-only class; the private constructor prevents instances, and ImportFromFile is the only
''' public entry point.
''' </summary>
Public NotInheritable Class OMRQuestionJsonImporter
    ' ====================== [PUBLIC RESULT TYPE] ======================

    Public NotInheritable Class ImportResult
        ''' <summary>
        ''' Number of reviewed rows the user confirmed, not the number of new items stored;
        ''' SavedReusableParts holds that.
        ''' </summary>
        Public Property Imported As Integer
        ''' <summary>
        ''' Count the save store reported as not added; the summary dialog labels it as duplicate or
        ''' invalid items.
        ''' </summary>
        Public Property Duplicates As Integer
        ''' <summary>
        ''' Essay for essay files, otherwise the QuestionTypeCode of the first selected row, which
        ''' every row shares because one file carries one dataType.
        ''' </summary>
        Public Property TypeCode As String = String.Empty
        ''' <summary>
        ''' Count of items the save store reported as added.
        ''' </summary>
        Public Property SavedReusableParts As Integer
        Public Property ReusableWarnings As Integer
    End Class

    ' ====================== [PRIVATE CANDIDATE TYPE] ======================

    Private NotInheritable Class Candidate
        ''' <summary>
        ''' Question data for the repository; ParseQuestion fills its Options and Parts per kind,
        ''' and the essay branch leaves both empty.
        ''' </summary>
        Public Property Data As QuestionBankRepository.QuestionEditData
        ''' <summary>
        ''' Display text for the grid's Options / Matching column only.
        ''' </summary>
        Public Property OptionsDescription As String = String.Empty
        ''' <summary>
        ''' Display text for the grid's Correct Answer column only.
        ''' </summary>
        Public Property CorrectDescription As String = String.Empty
        ''' <summary>
        ''' Set only for essay candidates, validated to 1 through 1000 and passed on to the essay
        ''' store.
        ''' </summary>
        Public Property EssayMaxScore As Integer
        ''' <summary>
        ''' Trimmed essay model answer; empty when the file omits it.
        ''' </summary>
        Public Property EssayModelAnswer As String = String.Empty
    End Class

    ' ====================== [PRIVATE CONSTRUCTOR] ======================

    Private Sub New()
    End Sub

    ' ====================== [PUBLIC IMPORT METHOD] ======================

    ''' <summary>jsonText, such as the AI import wizard's reviewed JSON, stands in for a chosen file.</summary>
    Public Shared Function ImportFromFile(owner As Form, subjectUid As String, defaultScore As Decimal, Optional jsonText As String = Nothing) As ImportResult
        ' Arguments are checked before any dialog appears, so a missing subject or a zero or
        ' negative score raises an exception instead of showing UI. The method returns Nothing
        ' when the picker is cancelled, when reading fails or when review saves nothing.
        If String.IsNullOrWhiteSpace(subjectUid) Then Throw New InvalidOperationException("Select a subject first.")
        If defaultScore <= 0D Then Throw New InvalidOperationException("Enter a score greater than zero.")

        ' The dialog is always created but shown only when jsonText is Nothing; with jsonText
        ' given, If(jsonText, ...) never evaluates the file read, so FileName is not used.
        Using dialog As New OpenFileDialog With {
            .Title = "Select Questions JSON File",
            .Filter = "JSON Files (*.json)|*.json",
            .CheckFileExists = True,
            .Multiselect = False
        }
            ' Cancelling the picker returns Nothing without any message.
            If jsonText Is Nothing AndAlso dialog.ShowDialog(owner) <> DialogResult.OK Then Return Nothing

            ' Declared outside the Try so both can reach ReviewAndImport after the JsonDocument
            ' has been disposed.
            Dim kind As String = String.Empty
            Dim candidates As List(Of Candidate)
            ' Any failure here (I/O, malformed JSON, wrong schema or a bad question) produces one
            ' warning box and returns Nothing, so no candidate reaches review unless the whole
            ' file parses.
            Try
                ' The file is read as UTF-8. Candidates keep only strings and numbers taken out of
                ' the document, not JsonElements, so disposing the document at End Using leaves
                ' them usable.
                Using doc = JsonDocument.Parse(If(jsonText, File.ReadAllText(dialog.FileName, Encoding.UTF8)))
                    Dim root = doc.RootElement
                    If root.ValueKind <> JsonValueKind.Object Then Throw New InvalidDataException("JSON root must be an object.")

                    ' schemaVersion must be the number 1; a non-integer such as 1.5 makes GetInt32
                    ' throw FormatException, which the outer Catch also reports.
                    Dim schemaVersion = PropertyRequired(root, "schemaVersion")
                    If schemaVersion.ValueKind <> JsonValueKind.Number OrElse schemaVersion.GetInt32() <> 1 Then
                        Throw New InvalidDataException("Only schemaVersion 1 is supported.")
                    End If

                    ' dataType is trimmed and limited to 40 characters before it is mapped.
                    kind = StringRequired(root, "dataType", 40)
                    Dim typeCode = TypeFromJson(kind)
                    ' An empty type code means TypeFromJson did not recognise the dataType.
                    If typeCode.Length = 0 Then Throw New InvalidDataException("Unsupported JSON type in the Question Bank: " & kind)

                    ' At most 1000 questions; an empty array passes ArrayRequired and is rejected
                    ' on the next line.
                    Dim questions = ArrayRequired(root, "questions", 1000)
                    If questions.GetArrayLength() = 0 Then Throw New InvalidDataException("The file contains no questions.")

                    candidates = New List(Of Candidate)()
                    Dim i As Integer
                    For Each item In questions.EnumerateArray()
                        ' i is the 1-based position used only in error messages, so a bad third
                        ' element gives "Question 3: text must be a string."
                        i += 1
                        Try
                            candidates.Add(ParseQuestion(item, kind, typeCode, subjectUid, defaultScore))
                        Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException
                            ' Only the three validation exception types get the position prefix;
                            ' any other exception reaches the outer Catch unwrapped. Either way
                            ' the first bad question aborts the whole file.
                            Throw New InvalidDataException("Question " & i.ToString(CultureInfo.CurrentCulture) & ": " & ex.Message, ex)
                        End Try
                    Next
                End Using
            Catch ex As Exception
                MessageBox.Show(
                    owner,
                    "Unable to read the JSON file:" & Environment.NewLine & ex.Message,
                    "Import JSON",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
                Return Nothing
            End Try

            ' Reached only when every question parsed; whatever the review form produces,
            ' including Nothing on cancel, is returned unchanged.
            Return ReviewAndImport(owner, candidates, kind, subjectUid)
        End Using
    End Function

    ' ====================== [TYPE AND PARSING HELPERS] ======================

    Private Shared Function TypeFromJson(kind As String) As String
        ' fill_blank and word_bank both map to WordBank; ParseQuestion builds fill_blank as a
        ' one-option word bank. An unknown value gives an empty string, which ImportFromFile
        ' rejects.
        Select Case kind
            Case "true_false" : Return "TrueFalse"
            Case "multiple_choice" : Return "MultipleChoice"
            Case "matching" : Return "Matching"
            Case "word_bank" : Return "WordBank"
            Case "essay" : Return "Essay"
            Case "fill_blank" : Return "WordBank"
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Turns one JSON question into a Candidate: the common fields first, then options, parts and
    ''' review text for the kind. Every validation failure throws InvalidDataException, which the
    ''' caller prefixes with the question's position.
    ''' </summary>
    Private Shared Function ParseQuestion(
        record As JsonElement,
        kind As String,
        typeCode As String,
        subjectUid As String,
        score As Decimal) As Candidate

        If record.ValueKind <> JsonValueKind.Object Then
            Throw New InvalidDataException("Expected a question object.")
        End If

        ' text is required for every kind and must be 1 to 4000 characters after trimming.
        Dim text = StringRequired(record, "text", 4000)
        ' Difficulty 3, Ready status and AlwaysAllowed policy are fixed for every import; only
        ' subject, type, text and score vary.
        Dim data = New QuestionBankRepository.QuestionEditData With {
            .SubjectUid = subjectUid,
            .QuestionTypeCode = typeCode,
            .QuestionText = text,
            .DefaultScore = score,
            .DifficultyLevel = 3,
            .QuestionStatus = "Ready",
            .UsagePolicy = "AlwaysAllowed"
        }
        Dim result As New Candidate With {.Data = data}

        ' Branches on the raw dataType, not on typeCode, so fill_blank and word_bank take
        ' different paths even though both become WordBank.
        Select Case kind
            Case "essay"
                ' maxScore must be a JSON number that fits Int32 exactly and lies in 1 to 1000, so
                ' 2.5 or 5000 is rejected. The essay branch adds no options or parts; the score
                ' lives only in EssayMaxScore.
                Dim maxScoreElement = PropertyRequired(record, "maxScore")
                Dim maxScore As Integer
                If maxScoreElement.ValueKind <> JsonValueKind.Number OrElse
                   Not maxScoreElement.TryGetInt32(maxScore) OrElse
                   maxScore < 1 OrElse maxScore > 1000 Then
                    Throw New InvalidDataException("maxScore must be a positive integer between 1 and 1000.")
                End If

                Dim modelAnswer = String.Empty
                Dim modelAnswerElement As JsonElement
                ' modelAnswer is optional. When present it must be a string, is trimmed and may
                ' end up empty, in which case the grid shows (Optional).
                If record.TryGetProperty("modelAnswer", modelAnswerElement) Then
                    If modelAnswerElement.ValueKind <> JsonValueKind.String Then
                        Throw New InvalidDataException("modelAnswer must be a string.")
                    End If
                    modelAnswer = If(modelAnswerElement.GetString(), String.Empty).Trim()
                    If modelAnswer.Length > 8000 Then Throw New InvalidDataException("modelAnswer exceeds 8000 characters.")
                End If

                result.EssayMaxScore = maxScore
                result.EssayModelAnswer = modelAnswer
                result.OptionsDescription = "Maximum score: " & maxScore.ToString(CultureInfo.InvariantCulture)
                result.CorrectDescription = If(modelAnswer.Length = 0, "(Optional)", modelAnswer)

            Case "multiple_choice"
                ' Two to eight options, each an object with code and text. Codes and texts are
                ' checked for duplicates ignoring case, so codes A and a collide.
                Dim options = ArrayRequired(record, "options", 8)
                If options.GetArrayLength() < 2 Then Throw New InvalidDataException("At least two options are required.")
                Dim codes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim texts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' correctAnswer is matched to an option code ignoring case. For options A, B and C
                ' with correctAnswer "b", correctNumber becomes 2 and Options(1), the B option,
                ' becomes the answer of the single part.
                Dim correct = StringRequired(record, "correctAnswer", 20)
                Dim correctNumber = 0
                For Each optionElement In options.EnumerateArray()
                    If optionElement.ValueKind <> JsonValueKind.Object Then Throw New InvalidDataException("Each option must be an object containing code and text.")
                    Dim code = StringRequired(optionElement, "code", 20)
                    Dim optionText = StringRequired(optionElement, "text", 2000)
                    If Not codes.Add(code) OrElse Not texts.Add(optionText) Then Throw New InvalidDataException("Option codes and texts must not be duplicated.")
                    ' Option numbers are 1-based positions in the order the file lists the
                    ' options.
                    Dim number = data.Options.Count + 1
                    data.Options.Add(New QuestionBankRepository.QuestionOptionData With {.OptionNumber = number, .OptionCode = code, .OptionText = optionText})
                    If String.Equals(code, correct, StringComparison.OrdinalIgnoreCase) Then correctNumber = number
                Next
                ' Zero means no code matched, because option numbers start at 1.
                If correctNumber = 0 Then Throw New InvalidDataException("correctAnswer does not match any option code.")
                Dim correctOption = data.Options(correctNumber - 1)
                ' Multiple choice gets one part, numbered 1, that reuses the question text and
                ' carries the full score.
                Dim part = MakeOptionPart(1, text, correctOption, score)
                data.Parts.Add(part)
                result.OptionsDescription = String.Join(Environment.NewLine, data.Options.Select(Function(o) o.OptionCode & " - " & o.OptionText))
                result.CorrectDescription = correctOption.OptionCode & " - " & correctOption.OptionText

            Case "true_false"
                ' correctAnswer must be a JSON boolean; a string such as "true" is rejected.
                Dim correctElement = PropertyRequired(record, "correctAnswer")
                If correctElement.ValueKind <> JsonValueKind.True AndAlso correctElement.ValueKind <> JsonValueKind.False Then
                    Throw New InvalidDataException("correctAnswer must be true or false.")
                End If
                Dim letter = If(correctElement.ValueKind = JsonValueKind.True, "T", "F")
                ' Always creates T as option 1 and F as option 2, each with its letter as text,
                ' then picks the one that matches the boolean.
                For Each code In {"T", "F"}
                    data.Options.Add(New QuestionBankRepository.QuestionOptionData With {.OptionNumber = data.Options.Count + 1, .OptionCode = code, .OptionText = code})
                Next
                Dim correctOption = data.Options.First(Function(x) x.OptionCode = letter)
                data.Parts.Add(MakeOptionPart(1, text, correctOption, score))
                result.OptionsDescription = "True / False"
                result.CorrectDescription = letter

            Case "matching"
                ' Two to twenty pairs. Pair N becomes option N, whose code is the digit N and
                ' whose text is the right side, plus part N, whose text is the left side and whose
                ' answer is that option. Three pairs give options 1 to 3 and parts 1 to 3, and
                ' each part carries the full score.
                Dim pairs = ArrayRequired(record, "pairs", 20)
                If pairs.GetArrayLength() < 2 Then
                    Throw New InvalidDataException("Matching requires at least two pairs.")
                End If

                Dim lefts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim rights As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each pair In pairs.EnumerateArray()
                    If pair.ValueKind <> JsonValueKind.Object Then
                        Throw New InvalidDataException("Each pair must contain left and right.")
                    End If

                    Dim leftText = StringRequired(pair, "left", 1000)
                    Dim rightText = StringRequired(pair, "right", 1000)

                    ' Left texts must be unique among themselves, and so must right texts,
                    ' ignoring case; the same text may still appear once on each side.
                    If Not lefts.Add(leftText) OrElse Not rights.Add(rightText) Then
                        Throw New InvalidDataException("Matching entries must not be duplicated.")
                    End If

                    Dim optionNumber = data.Options.Count + 1
                    Dim optionEntry As New QuestionBankRepository.QuestionOptionData With {
                        .OptionNumber = optionNumber,
                        .OptionCode = optionNumber.ToString(CultureInfo.InvariantCulture),
                        .OptionText = rightText
                    }

                    data.Options.Add(optionEntry)
                    data.Parts.Add(MakeOptionPart(optionNumber, leftText, optionEntry, score))
                Next

                ' Review shows each left text next to its right answer, one pair per line.
                result.OptionsDescription = String.Join(Environment.NewLine, data.Parts.Select(Function(x) x.PartText & " ← " & x.CorrectAnswerText))
                result.CorrectDescription = "All pairs matched: " & data.Parts.Count.ToString(CultureInfo.CurrentCulture)

            Case "fill_blank"
                ' fill_blank stores only its answer, up to 1000 characters, as option WB1 with no
                ' other words.
                Dim answerText = StringRequired(record, "correctAnswer", 1000)
                Dim answerOption = New QuestionBankRepository.QuestionOptionData With {.OptionNumber = 1, .OptionCode = "WB1", .OptionText = answerText}
                data.Options.Add(answerOption)
                data.Parts.Add(MakeOptionPart(1, text, answerOption, score))
                result.OptionsDescription = answerText
                result.CorrectDescription = answerText

            Case "word_bank"
                ' Two to twenty words. Each must be a string of 1 to 1000 characters after
                ' trimming and unique ignoring case. Codes follow position, so ["cat","dog"] gives
                ' WB1 and WB2.
                Dim words = ArrayRequired(record, "words", 20)
                If words.GetArrayLength() < 2 Then Throw New InvalidDataException("The word bank requires at least two words.")
                Dim wordSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim correct = StringRequired(record, "correctAnswer", 1000)
                Dim correctOption As QuestionBankRepository.QuestionOptionData = Nothing
                For Each word In words.EnumerateArray()
                    If word.ValueKind <> JsonValueKind.String Then Throw New InvalidDataException("words must contain strings.")
                    Dim wordText = If(word.GetString(), String.Empty).Trim()
                    If wordText.Length = 0 OrElse wordText.Length > 1000 OrElse Not wordSet.Add(wordText) Then Throw New InvalidDataException("Words must be nonempty and unique.")
                    Dim number = data.Options.Count + 1
                    Dim wordOption = New QuestionBankRepository.QuestionOptionData With {.OptionNumber = number, .OptionCode = "WB" & number.ToString(CultureInfo.InvariantCulture), .OptionText = wordText}
                    data.Options.Add(wordOption)
                    ' correctAnswer must equal one of the words ignoring case; since the words are
                    ' unique, at most one can match.
                    If String.Equals(wordText, correct, StringComparison.OrdinalIgnoreCase) Then correctOption = wordOption
                Next
                If correctOption Is Nothing Then Throw New InvalidDataException("correctAnswer was not found in words.")
                data.Parts.Add(MakeOptionPart(1, text, correctOption, score))
                result.OptionsDescription = String.Join(" / ", data.Options.Select(Function(o) o.OptionText))
                result.CorrectDescription = correctOption.OptionText

            ' Every kind that TypeFromJson accepts has its own branch, so this is reached only if
            ' ParseQuestion gets some other kind.
            Case Else
                Throw New InvalidDataException("Unsupported question type.")
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Builds a part with one correct option. CorrectAnswerCode and CorrectText both hold the
    ''' option code, and CorrectAnswerText holds the option text.
    ''' </summary>
    Private Shared Function MakeOptionPart(
        number As Integer,
        textValue As String,
        correct As QuestionBankRepository.QuestionOptionData,
        score As Decimal) As QuestionBankRepository.QuestionPartData

        Dim part As New QuestionBankRepository.QuestionPartData With {
            .PartNumber = number,
            .PartText = textValue,
            .ScoreValue = score,
            .CorrectAnswerCode = correct.OptionCode,
            .CorrectAnswerText = correct.OptionText,
            .CorrectText = correct.OptionCode
        }
        ' Also stores the option's 1-based number, so the part points to its answer by position as
        ' well as by code.
        part.CorrectOptionNumbers.Add(correct.OptionNumber)
        Return part
    End Function

    ''' <summary>
    ''' Returns the named property or throws InvalidDataException naming the field. A non-object
    ''' element counts as missing, so TryGetProperty is never called on it.
    ''' </summary>
    Private Shared Function PropertyRequired(root As JsonElement, field As String) As JsonElement
        Dim value As JsonElement
        If root.ValueKind <> JsonValueKind.Object OrElse Not root.TryGetProperty(field, value) Then
            Throw New InvalidDataException("Missing field: " & field)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Requires a JSON string and accepts 1 to maxLength characters after trimming, so a
    ''' whitespace-only value fails the length check.
    ''' </summary>
    Private Shared Function StringRequired(root As JsonElement, field As String, maxLength As Integer) As String
        Dim value = PropertyRequired(root, field)
        If value.ValueKind <> JsonValueKind.String Then Throw New InvalidDataException(field & " must be a string.")
        Dim text = If(value.GetString(), String.Empty).Trim()
        If text.Length = 0 OrElse text.Length > maxLength Then Throw New InvalidDataException(field & " has invalid length (1-" & maxLength.ToString(CultureInfo.InvariantCulture) & ").")
        Return text
    End Function

    ''' <summary>
    ''' Requires a JSON array of no more than maxItems elements. An empty array passes, so each
    ''' caller enforces its own minimum.
    ''' </summary>
    Private Shared Function ArrayRequired(root As JsonElement, field As String, maxItems As Integer) As JsonElement
        Dim value = PropertyRequired(root, field)
        If value.ValueKind <> JsonValueKind.Array OrElse value.GetArrayLength() > maxItems Then
            Throw New InvalidDataException(field & " must be an array of at most " & maxItems.ToString(CultureInfo.InvariantCulture) & " items.")
        End If
        Return value
    End Function

    ' ====================== [UI WORKFLOW] ======================

    Private Shared Function ReviewAndImport(owner As Form, candidates As List(Of Candidate), kind As String, subjectUid As String) As ImportResult
        ' results stays Nothing unless the confirm handler finishes a save, so closing or
        ' cancelling the form returns Nothing to ImportFromFile.
        Dim results As ImportResult = Nothing

        ' Local copies that the click handlers below capture.
        Dim reviewKind = kind
        Dim reviewSubjectUid = subjectUid

        ' The form and the grid both use right-to-left layout.
        Using reviewForm As New Form With {
            .Text = "Review JSON Import - " & reviewKind,
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(1100, 670),
            .MinimumSize = New Size(770, 450),
            .RightToLeft = RightToLeft.Yes,
            .RightToLeftLayout = True
        }
            ' Three rows: a fixed-height summary, the grid filling the remaining height, and a
            ' fixed-height button strip.
            Dim root As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(10)
            }
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 51))

            Dim summary As New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = "Subject: " & reviewSubjectUid & "  |  Type: " & reviewKind &
                        "  |  Groups: " & candidates.Count.ToString(CultureInfo.CurrentCulture) & Environment.NewLine &
                        "Review the items and answers. Content will be saved to the Item Bank only; no final questions will be created.",
                .TextAlign = ContentAlignment.MiddleRight
            }

            Dim grid As New DataGridView With {
                .Dock = DockStyle.Fill,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells,
                .RowHeadersVisible = False,
                .RightToLeft = RightToLeft.Yes,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = True
            }
            grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Use", .HeaderText = "Import", .Width = 70})
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Question", .HeaderText = "Question", .Width = 320, .ReadOnly = True, .DefaultCellStyle = New DataGridViewCellStyle With {.WrapMode = DataGridViewTriState.True}})
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Choices", .HeaderText = "Options / Matching", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .ReadOnly = True, .DefaultCellStyle = New DataGridViewCellStyle With {.WrapMode = DataGridViewTriState.True}})
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Answer", .HeaderText = "Correct Answer", .Width = 190, .ReadOnly = True, .DefaultCellStyle = New DataGridViewCellStyle With {.WrapMode = DataGridViewTriState.True}})
            For Each candidateItem In candidates
                ' Every row starts checked. The Tag keeps the Candidate, so confirmation reads the
                ' parsed data instead of grid text; only the Import column is editable.
                Dim row = grid.Rows.Add(True, candidateItem.Data.QuestionText, candidateItem.OptionsDescription, candidateItem.CorrectDescription)
                grid.Rows(row).Tag = candidateItem
            Next

            ' Buttons flow right to left in the order they are added, with Confirm first.
            Dim buttons As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False
            }
            Dim confirmButton As New Button With {.Text = "Confirm and Save Selected", .Width = 190, .Height = 36}
            Dim cancelButton As New Button With {.Text = "Cancel", .Width = 100, .Height = 36, .DialogResult = DialogResult.Cancel}
            Dim selectAllButton As New Button With {.Text = "Select All", .Width = 115, .Height = 36}
            Dim clearButton As New Button With {.Text = "Clear Selection", .Width = 125, .Height = 36}
            buttons.Controls.Add(confirmButton)
            buttons.Controls.Add(cancelButton)
            buttons.Controls.Add(selectAllButton)
            buttons.Controls.Add(clearButton)

            root.Controls.Add(summary, 0, 0)
            root.Controls.Add(grid, 0, 1)
            root.Controls.Add(buttons, 0, 2)
            reviewForm.Controls.Add(root)
            ' Escape triggers Cancel, whose DialogResult closes the modal form.
            reviewForm.CancelButton = cancelButton

            ' Select All and Clear Selection set the Import check on every row.
            AddHandler selectAllButton.Click,
                Sub()
                    For Each row As DataGridViewRow In grid.Rows
                        row.Cells("Use").Value = True
                    Next
                End Sub
            AddHandler clearButton.Click,
                Sub()
                    For Each row As DataGridViewRow In grid.Rows
                        row.Cells("Use").Value = False
                    Next
                End Sub
            ' Collects the checked rows, asks for confirmation, saves through the store for the
            ' file's kind and closes with OK. Any error is shown and the form stays open so the
            ' user can adjust or cancel.
            AddHandler confirmButton.Click,
                Sub()
                    Try
                        ' EndEdit commits a checkbox still in edit mode, so its latest state is
                        ' read.
                        If Not grid.EndEdit() Then Throw New InvalidOperationException("Finish editing the selection first.")
                        Dim selected As New List(Of QuestionBankRepository.QuestionEditData)()
                        Dim essay As New List(Of OMREssayItemStore.EssayItem)()
                        For Each row As DataGridViewRow In grid.Rows
                            ' An empty cell counts as unchecked.
                            If Convert.ToBoolean(If(row.Cells("Use").Value, False), CultureInfo.InvariantCulture) Then
                                Dim reviewCandidate = TryCast(row.Tag, Candidate)
                                If reviewCandidate Is Nothing Then Throw New InvalidOperationException("Invalid review row.")
                                selected.Add(reviewCandidate.Data)
                                ' Essay rows are also turned into EssayItem objects, because
                                ' essays go to a different store than the other kinds.
                                If reviewKind = "essay" Then
                                    essay.Add(New OMREssayItemStore.EssayItem() With {.SubjectUid = reviewSubjectUid, .Text = reviewCandidate.Data.QuestionText, .ModelAnswer = reviewCandidate.EssayModelAnswer, .MaxScore = reviewCandidate.EssayMaxScore})
                                End If
                            End If
                        Next
                        ' With nothing checked, the user is told and the form stays open.
                        If selected.Count = 0 Then
                            MessageBox.Show(reviewForm, "Select at least one question.", "Import JSON", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return
                        End If
                        ' Answering No keeps the form open and saves nothing.
                        If MessageBox.Show(
                            reviewForm,
                            "Items from " & selected.Count.ToString(CultureInfo.CurrentCulture) & " groups will be imported into the Item Bank only." &
                            Environment.NewLine & "No final questions or question numbers will be created. Save these items?",
                            "Confirm JSON Import",
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question) <> DialogResult.Yes Then
                            Return
                        End If

                        Dim outcome = New ImportResult()
                        If reviewKind = "essay" Then
                            ' Imported counts the confirmed rows; Duplicates and
                            ' SavedReusableParts come from the store's reported Duplicates and
                            ' Added.
                            Dim op = OMREssayItemStore.SaveBatch(essay)
                            outcome.TypeCode = "Essay"
                            outcome.Imported = selected.Count
                            outcome.Duplicates = op.Duplicates
                            outcome.SavedReusableParts = op.Added
                        Else
                            Dim op = OMRReusableQuestionItemStore.CaptureJsonBatch(selected)
                            ' selected is non-empty here, so the first row's type code stands for
                            ' the whole batch.
                            outcome.TypeCode = selected(0).QuestionTypeCode
                            outcome.Imported = selected.Count
                            outcome.Duplicates = op.Duplicates
                            outcome.SavedReusableParts = op.Added
                        End If
                        ' Set before the summary box, so the outcome is returned once the form
                        ' closes.
                        results = outcome
                        MessageBox.Show(reviewForm,
                            "Reviewed groups: " & outcome.Imported.ToString(CultureInfo.CurrentCulture) & Environment.NewLine &
                            "New items in Item Bank: " & outcome.SavedReusableParts.ToString(CultureInfo.CurrentCulture) & Environment.NewLine &
                            "Duplicate or invalid items: " & outcome.Duplicates.ToString(CultureInfo.CurrentCulture) & Environment.NewLine &
                            "No questions were added to the final Question Bank.",
                            "JSON Import Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Setting DialogResult and then closing ends the ShowDialog call below.
                        reviewForm.DialogResult = DialogResult.OK
                        reviewForm.Close()
                    Catch ex As Exception
                        MessageBox.Show(reviewForm, "The batch was not saved because of an error:" & Environment.NewLine & ex.Message,
                                        "Import JSON", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End Sub

            ' Blocks until the form closes; the click handlers run during this call.
            reviewForm.ShowDialog(owner)
        End Using

        Return results
    End Function
End Class
