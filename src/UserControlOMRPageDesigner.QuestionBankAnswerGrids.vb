' Builds a question-bank answer-sheet snapshot and adds OMR bubble grids to a page layout.
' Snapshot work turns question edit data into a CSS sheet, a pixel height estimated from character
' counts, and a two-line "Question/Answer" text. The height estimate and answer text share text
' normalization and the repository's option and part lists. Grid work normalizes the question type
' code: essays get one single-row score grid per part, fill-blank and word-bank questions get
' their own grid each, and every other type extends one shared grid per type. All grid paths add
' to or change `layout.BubbleGrids`, so group orders and row numbers depend on what earlier calls
' already added.
Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns one CSS string that styles every snapshot element through `qp-question-bank-`
    ''' classes. Rules are appended in order, so a later rule of equal specificity wins. The
    ''' `data-question-direction` rules near the end use `!important` and a more specific selector,
    ''' so they override the right-to-left defaults set first.
    ''' </summary>
    Private Shared Function BuildQuestionBankAnswerSheetSnapshotCss() As String
        Dim cssBuilder As New System.Text.StringBuilder()

        ' The base block is right-to-left with `unicode-bidi:plaintext`. Each paragraph therefore
        ' takes its direction from its first strong character unless a `data-question-direction`
        ' rule below forces one.
        cssBuilder.Append(".qp-question-bank-block" &
            "{display:block;box-sizing:border-box;width:100%;margin:0;padding:1px 2px;border:0;direction:rtl;unicode-bidi:plaintext;color:#111;background:#fff;font-family:'Segoe UI',Tahoma,Arial,sans-serif;font-size:9pt;line-height:1.22;}")
        ' The question number is isolated left-to-right so its digits and dot keep their order
        ' inside right-to-left text.
        cssBuilder.Append(
            ".qp-question-bank-number{display:inline-block;direction:ltr;unicode-bidi:isolate;margin:0 .12em 0 0;font-weight:700;line-height:inherit;white-space:nowrap;vertical-align:baseline;}")
        cssBuilder.Append(
            ".qp-question-bank-number-value,.qp-question-bank-number-dot{display:inline-block;direction:ltr;unicode-bidi:isolate;}")
        cssBuilder.Append(".qp-question-bank-stem{margin:0 0 2px 0;font-weight:600;}")
        cssBuilder.Append(".qp-question-bank-answer-line{display:flex;flex-wrap:wrap;align-items:center;gap:5px;margin:1px 0 2px 0;}")
        cssBuilder.Append(".qp-question-bank-inline-choice{display:inline-block;margin-left:5px;}")
        cssBuilder.Append(
            ".qp-question-bank-choice{display:inline-flex;align-items:center;gap:2px;min-width:26px;vertical-align:middle;}")
        ' Bubbles are hidden with `!important`, so the snapshot shows only choice codes and texts
        ' even if markup sets a display value inline.
        cssBuilder.Append(".qp-question-bank-bubble{display:none!important;}")
        cssBuilder.Append(".qp-question-bank-choice-code{font-weight:600;white-space:nowrap;}")
        cssBuilder.Append(".qp-question-bank-choice-text{white-space:normal;}")
        ' A choice marked correct, together with its code and text children, is shown bold and
        ' italic. The next rule strikes incorrect choices through in the text colour.
        cssBuilder.Append(
            ".qp-question-bank-choice.qp-question-bank-choice-correct-answer,.qp-question-bank-choice.qp-question-bank-choice-correct-answer .qp-question-bank-choice-code,.qp-question-bank-choice.qp-question-bank-choice-correct-answer .qp-question-bank-choice-text{font-weight:700;font-style:italic;}")
        cssBuilder.Append(
            ".qp-question-bank-choice.qp-question-bank-choice-incorrect-answer,.qp-question-bank-choice.qp-question-bank-choice-incorrect-answer .qp-question-bank-choice-code,.qp-question-bank-choice.qp-question-bank-choice-incorrect-answer .qp-question-bank-choice-text{text-decoration-line:line-through;text-decoration-thickness:1px;text-decoration-color:currentColor;}")
        ' With `table-layout:fixed` and 100% width, column widths come from the column classes
        ' below rather than from cell content.
        cssBuilder.Append(
            ".qp-question-bank-choice-table,.qp-question-bank-matching-table{width:100%;border-collapse:collapse;table-layout:fixed;margin:2px 0 3px 0;line-height:1.18;}")
        cssBuilder.Append(".qp-question-bank-choice-table{direction:rtl;}")
        ' The matching table runs left-to-right so its column order stays fixed. The cells
        ' themselves switch back to right-to-left further down.
        cssBuilder.Append(".qp-question-bank-matching-table{direction:ltr;}")
        cssBuilder.Append(
            ".qp-question-bank-choice-table td,.qp-question-bank-matching-table td,.qp-question-bank-matching-table th{border:1px solid #777;padding:2px 4px;vertical-align:middle;}")
        cssBuilder.Append(".qp-question-bank-table-question{font-weight:600;text-align:right;}")
        cssBuilder.Append(".qp-question-bank-choice-row td{text-align:center;}")
        cssBuilder.Append(".qp-question-bank-choice-row .qp-question-bank-choice{justify-content:center;}")
        cssBuilder.Append(
            ".qp-question-bank-matching-table th{background:#eeeeee;font-weight:700;text-align:center;direction:ltr;padding-top:2px;padding-bottom:2px;}")
        cssBuilder.Append(
            ".qp-question-bank-matching-column-number{display:inline-block;box-sizing:border-box;font-weight:700;line-height:1;}")
        cssBuilder.Append(
            ".qp-question-bank-true-false-answer{display:inline-block;min-width:50px;margin-inline-start:5px;white-space:nowrap;text-align:center;font-weight:600;}")
        cssBuilder.Append(".qp-question-bank-true-false-correct-mark{color:#198754;font-weight:800;}")
        cssBuilder.Append(".qp-question-bank-true-false-incorrect-mark{color:#dc3545;font-weight:800;}")
        ' The three matching columns add up to 100% (42 + 16 + 42), so the answer column sits
        ' centred between the two item columns.
        cssBuilder.Append(
            ".qp-question-bank-matching-col-a{width:42%;}.qp-question-bank-matching-col-answer{width:16%;}.qp-question-bank-matching-col-b{width:42%;}")
        ' The second cell of every matching row is the answer column and is always centred.
        cssBuilder.Append(
            ".qp-question-bank-matching-table th:nth-child(2),.qp-question-bank-matching-table td:nth-child(2){text-align:center;}")
        cssBuilder.Append(".qp-question-bank-matching-table td{direction:rtl;text-align:right;}")
        cssBuilder.Append(
            ".qp-question-bank-matching-answer{min-height:1.1em;text-align:center!important;}")
        cssBuilder.Append(".qp-question-bank-matching-answer.qp-question-bank-correction-visible{background:transparent!important;}")
        cssBuilder.Append(
            ".qp-question-bank-matching-correct-answer{display:inline-block;direction:ltr;unicode-bidi:isolate;font-weight:700;font-style:italic;white-space:nowrap;}")
        cssBuilder.Append(".qp-question-bank-matching-a,.qp-question-bank-matching-b{direction:rtl;text-align:right;}")
        cssBuilder.Append(
            ".qp-question-bank-matching-item-label{display:inline-block;white-space:nowrap;unicode-bidi:isolate;font-weight:600;}")
        ' `isolate-override` forces item numbers to render left-to-right regardless of the
        ' characters around them.
        cssBuilder.Append(
            ".qp-question-bank-matching-item-number{direction:ltr!important;unicode-bidi:isolate-override!important;}")
        cssBuilder.Append(
            ".qp-question-bank-word-bank{display:flex;flex-wrap:wrap;align-items:center;justify-content:flex-start;gap:3px;margin:1px 0 3px 0;padding:2px 3px;border:1px dashed #777;background:#fafafa;}")
        ' A word bank with no child nodes is removed from layout so an empty dashed box is not
        ' drawn.
        cssBuilder.Append(".qp-question-bank-word-bank:empty{display:none!important;}")
        cssBuilder.Append(".qp-question-bank-wordbank-title{margin:0 0 1px 0;font-weight:700;line-height:1.2;}")
        cssBuilder.Append(".qp-question-bank-wordbank-stem{margin-bottom:2px!important;}")
        cssBuilder.Append(
            ".qp-question-bank-word-chip{display:inline-flex;align-items:center;flex:0 0 auto;gap:2px;padding:1px 4px;border:1px solid #777;border-radius:3px;background:#fff;user-select:none;white-space:nowrap;}")
        cssBuilder.Append(
            ".qp-question-bank-word-chip-code{display:inline-block;font-weight:700;white-space:nowrap;unicode-bidi:isolate;}")
        cssBuilder.Append(".qp-question-bank-word-chip-separator{display:inline-block;font-weight:400;}")
        cssBuilder.Append(".qp-question-bank-word-chip-text{display:inline-block;white-space:normal;}")
        cssBuilder.Append(
            ".qp-question-bank-wordbank-part{display:flex;align-items:baseline;justify-content:flex-start;gap:4px;margin:1px 0 2px 0!important;}")
        cssBuilder.Append(
            ".qp-question-bank-wordbank-part-number{display:inline-block;flex:0 0 auto;font-weight:700;direction:ltr!important;unicode-bidi:isolate-override!important;white-space:nowrap;}")
        cssBuilder.Append(".qp-question-bank-wordbank-part-text{display:inline;min-width:0;}")
        cssBuilder.Append(
            ".qp-question-bank-word-chip.qp-question-bank-fill-correct-answer{font-weight:700;font-style:italic;}")
        cssBuilder.Append(
            ".qp-question-bank-word-chip.qp-question-bank-fill-incorrect-answer{text-decoration-line:line-through;text-decoration-thickness:1px;text-decoration-color:currentColor;}")
        cssBuilder.Append(".qp-question-bank-fill-statement{margin:1px 0 2px 0;}")
        cssBuilder.Append(
            ".qp-question-bank-fill-slot{display:inline-block;min-width:60px;padding:0 3px;border-bottom:1px solid #222;text-align:center;}")
        cssBuilder.Append(".qp-question-bank-fill-slot.qp-question-bank-correction-visible{background:transparent!important;}")
        cssBuilder.Append(
            ".qp-question-bank-fill-correct-answer{font-weight:700;font-style:italic;}")
        ' The per-question direction attribute overrides the base block. The following pairs apply
        ' the same rtl/ltr choice to paragraphs, stems, tables, word banks and fill slots.
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl']{direction:rtl!important;unicode-bidi:isolate!important;text-align:right;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr']{direction:ltr!important;unicode-bidi:isolate!important;text-align:left;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] > p{direction:rtl!important;text-align:right!important;margin-inline-start:0!important;margin-inline-end:0!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] > p{direction:ltr!important;text-align:left!important;margin-inline-start:0!important;margin-inline-end:0!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-stem,.qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-fill-statement{direction:rtl!important;unicode-bidi:isolate;text-align:right!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-stem,.qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-fill-statement{direction:ltr!important;unicode-bidi:isolate;text-align:left!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-choice-table{direction:rtl!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-choice-table{direction:ltr!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-choice-table .qp-question-bank-table-question{direction:rtl!important;text-align:right!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-choice-table .qp-question-bank-table-question{direction:ltr!important;text-align:left!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-matching-table .qp-question-bank-matching-a,.qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-matching-table .qp-question-bank-matching-b{direction:rtl!important;text-align:right!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-matching-table .qp-question-bank-matching-a,.qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-matching-table .qp-question-bank-matching-b{direction:ltr!important;text-align:left!important;}")
        ' `flex-direction:row` is forced so chip order follows the block's direction. The same
        ' applies to word-bank parts.
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-word-bank{direction:rtl!important;unicode-bidi:isolate;flex-direction:row!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-word-chip{direction:rtl!important;flex-direction:row!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-wordbank-part{direction:rtl!important;text-align:right!important;flex-direction:row!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-word-bank{direction:ltr!important;unicode-bidi:isolate;flex-direction:row!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-word-chip{direction:ltr!important;flex-direction:row!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-wordbank-part{direction:ltr!important;text-align:left!important;flex-direction:row!important;}")
        ' Fill slots take the question's direction but stay centred in both directions.
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='rtl'] .qp-question-bank-fill-slot{direction:rtl!important;unicode-bidi:isolate;text-align:center!important;}")
        cssBuilder.Append(
            ".qp-question-bank-block[data-question-direction='ltr'] .qp-question-bank-fill-slot{direction:ltr!important;unicode-bidi:isolate;text-align:center!important;}")
        cssBuilder.Append(".qp-question-bank-open-answer-lines{margin:0;}")
        ' Each open answer line is a 13px strip with a bottom border. This selector is more
        ' specific than the general answer-line rule, so it replaces that rule's flex gap and
        ' margins.
        cssBuilder.Append(
            ".qp-question-bank-open-answer-lines .qp-question-bank-answer-line{height:13px;border-bottom:1px solid #777;margin:0;}")
        cssBuilder.Append(".qp-question-bank-open-correct-answer{margin-top:3px;font-weight:700;font-style:italic;}")

        Return cssBuilder.ToString()
    End Function

    ''' <summary>
    ''' This is a rough pixel height built from character counts, not a measured layout. Question
    ''' text wraps every 88 characters, part text every 72, and option text every 28.
    ''' </summary>
    Private Shared Function EstimateQuestionBankAnswerSheetSnapshotHeightPixels(
        questionData As QuestionBankRepository.QuestionEditData) As Integer
        ' A missing question gets a fixed 72px.
        If questionData Is Nothing Then
            Return 72
        End If

        ' Cases below compare against the lowercase keys returned by
        ' `GetQuestionBankAnswerSheetVisualGroupKey`; any other key falls to `Case Else`.
        Dim visualGroupKey As String = GetQuestionBankAnswerSheetVisualGroupKey(questionData.QuestionTypeCode)
        Dim questionText As String = If(questionData.QuestionText, String.Empty)

        ' A choice question with blank main text is measured by its first part's text instead. An
        ' empty part list leaves the length at zero.
        If String.IsNullOrWhiteSpace(questionText) AndAlso
           (visualGroupKey = "multiplechoice" OrElse visualGroupKey = "multipleresponse") Then

            Dim loadedParts As List(Of QuestionBankRepository.QuestionPartData) =
                GetQuestionBankAnswerSheetParts(questionData)

            If loadedParts.Count > 0 Then
                questionText = If(loadedParts(index:=0).PartText, String.Empty)
            End If
        End If

        ' Length is taken after whitespace collapsing, so line breaks and runs of spaces count as
        ' one character.
        Dim normalizedQuestionText As String = NormalizeQuestionBankAnswerSheetText(questionText)
        Dim questionTextLength As Integer = normalizedQuestionText.Length

        ' Question text wraps at 88 characters with at least one line. For example, 200 characters
        ' gives ceiling(200/88) = 3 lines, and empty text gives 1.
        Dim questionLineCount As Integer = Math.Max(
            1,
            CInt(Math.Ceiling(questionTextLength / 88.0R))
        )

        Select Case visualGroupKey
            Case "truefalse"
                Dim partsHeight As Integer = 0

                Dim parts As List(Of QuestionBankRepository.QuestionPartData) =
                    GetQuestionBankAnswerSheetParts(questionData)

                ' Each true/false part adds 18 characters to its text before wrapping at 72. For
                ' example, a 100-character part gives ceiling(118/72) = 2 lines, which is 2*21 + 3
                ' = 45px.
                If parts.Count > 0 Then
                    For Each p As QuestionBankRepository.QuestionPartData In parts
                        Dim partTextLength As Integer =
                            NormalizeQuestionBankAnswerSheetText(p.PartText).Length

                        Dim partLineCount As Integer =
                            Math.Max(
                                1,
                                CInt(Math.Ceiling((partTextLength + 18) / 72.0R))
                            )

                        partsHeight +=
                            (partLineCount * 21) + 3
                    Next p

                    ' With one question line and two such parts, the height is 16 + 20 + 90 =
                    ' 126px. Anything smaller is raised to 76.
                    Return Math.Max(
                        76,
                        16 +
                        (questionLineCount * 20) +
                        partsHeight
                    )
                End If

                ' Without parts, only the question text counts. One line gives 14 + 19 = 33, which
                ' is raised to the 34px floor.
                Return Math.Max(
                    34,
                    14 +
                    (questionLineCount * 19)
                )

            Case "multiplechoice", "multipleresponse"
                ' When parts carry their own choices, each part is measured separately. A part
                ' with no options of its own uses the question-level options.
                If HasQuestionBankIndependentMultipleChoiceParts(questionData) Then
                    Dim totalHeight As Integer = 12

                    For Each partData As QuestionBankRepository.QuestionPartData In
                        GetQuestionBankAnswerSheetParts(questionData)

                        Dim itemText As String = NormalizeQuestionBankAnswerSheetText(partData.PartText)
                        Dim itemLineCount As Integer = Math.Max(
                            1,
                            CInt(Math.Ceiling(itemText.Length / 72.0R))
                        )

                        Dim choiceOptions As IList(Of QuestionBankRepository.QuestionOptionData) =
                            If(partData.ChoiceOptions IsNot Nothing AndAlso partData.ChoiceOptions.Count > 0,
                               partData.ChoiceOptions,
                               GetQuestionBankAnswerSheetOptions(questionData))

                        ' The line count starts at 1 because an empty option text gives ceiling(0)
                        ' = 0 lines.
                        Dim maxChoiceLines As Integer = 1

                        For Each optionData As QuestionBankRepository.QuestionOptionData In
                            choiceOptions

                            If optionData Is Nothing Then
                                Continue For
                            End If

                            Dim optionLength As Integer =
                                NormalizeQuestionBankAnswerSheetText(optionData.OptionText).Length

                            maxChoiceLines =
                                Math.Max(
                                    maxChoiceLines,
                                    CInt(Math.Ceiling(optionLength / 28.0R))
                                )
                        Next optionData

                        ' Each part adds 24px plus 19px per text line plus 20px per line of its
                        ' longest option. For example, a 150-character part (3 lines) whose
                        ' longest option is 40 characters (2 lines) adds 24 + 57 + 40 = 121px on
                        ' top of the 12px base.
                        totalHeight +=
                            24 +
                            (itemLineCount * 19) +
                            (maxChoiceLines * 20)
                    Next partData

                    Return Math.Max(62, totalHeight)
                End If

                ' Shared options only affect the height through the longest one, wrapped at 28
                ' characters.
                Dim longestChoiceLines As Integer = 1

                For Each optionData As QuestionBankRepository.QuestionOptionData In
                    GetQuestionBankAnswerSheetOptions(questionData)

                    Dim optionLength As Integer =
                        NormalizeQuestionBankAnswerSheetText(optionData.OptionText).Length

                    longestChoiceLines =
                        Math.Max(
                            longestChoiceLines,
                            CInt(Math.Ceiling(optionLength / 28.0R))
                        )
                Next optionData

                ' One question line with all options of 28 characters or fewer gives 30 + 17 + 18
                ' = 65px. The floor is 62.
                Return Math.Max(
                    62,
                    30 +
                    (questionLineCount * 17) +
                    (longestChoiceLines * 18)
                )

            Case "matching"
                ' Matching rows are whichever list is longer. For example, 4 parts and 5 options
                ' give 5 rows, and with one question line the height is 40 + 18 + 155 = 213px.
                Dim rowCount As Integer = Math.Max(
                    GetQuestionBankAnswerSheetParts(questionData).Count,
                    GetQuestionBankAnswerSheetOptions(questionData).Count
                )

                Return Math.Max(
                    94,
                    40 +
                    (questionLineCount * 18) +
                    (Math.Max(1, rowCount) * 31)
                )

            Case "fillblank"
                ' A question with no parts still counts one blank. Three parts and one question
                ' line give 48 + 18 + 72 = 138px.
                Dim blankCount As Integer = Math.Max(1, GetQuestionBankAnswerSheetParts(questionData).Count)

                Return Math.Max(
                    92,
                    48 +
                    (questionLineCount * 18) +
                    (blankCount * 24)
                )

            Case "wordbank"
                ' Same as fill-blank but with a 66px base that includes the word-bank box. Three
                ' parts and one question line give 156px.
                Dim blankCount As Integer = Math.Max(1, GetQuestionBankAnswerSheetParts(questionData).Count)

                Return Math.Max(
                    108,
                    66 +
                    (questionLineCount * 18) +
                    (blankCount * 24)
                )

            ' Essay and short-answer heights are fixed and ignore text length.
            Case "essay"
                Return 138

            Case "shortanswer"
                Return 92

            Case Else
                ' Other types get 32px plus 20px per question line, with a 68px floor. One line
                ' gives 52, which is raised to 68.
                Return Math.Max(68, 32 + (questionLineCount * 20))
        End Select
    End Function

    ''' <summary>
    ''' Produces "Question: …" and "Answer: …" on two lines. A null question yields empty text on
    ''' both lines, and empty text is replaced by an em dash.
    ''' </summary>
    Private Shared Function BuildQuestionBankAnswerSheetDisplayText(questionData As QuestionBankRepository.QuestionEditData) As String
        Dim questionText As String = NormalizeQuestionBankAnswerSheetText(If(questionData Is Nothing, String.Empty, questionData.QuestionText))
        Dim answerText As String = BuildQuestionBankCorrectAnswerDisplayText(questionData)

        If questionText.Length = 0 Then
            questionText = "—"
        End If

        If answerText.Length = 0 Then
            answerText = "—"
        End If

        Return "Question: " & questionText & Environment.NewLine &
               "Answer: " & answerText
    End Function

    ''' <summary>
    ''' Whitespace-only or null input returns an empty string. Otherwise every whitespace run
    ''' becomes one space and the ends are trimmed, so "A\r\n  B " becomes "A B".
    ''' </summary>
    Private Shared Function NormalizeQuestionBankAnswerSheetText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Dim normalizedText As String = value.
            Replace(ChrW(13), " ").
            Replace(ChrW(10), " ")

        Return System.Text.RegularExpressions.Regex.Replace(normalizedText, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Uses `NormalizeQuestionBankAnswerSheetQuestionType` and case-insensitive type names rather
    ''' than the visual group key used for heights. True/false always returns inside its own branch.
    ''' Multiple choice and matching fall through to the generic part loop when they find nothing,
    ''' and every other type goes straight to that loop.
    ''' </summary>
    Private Shared Function BuildQuestionBankCorrectAnswerDisplayText(questionData As QuestionBankRepository.QuestionEditData) As String
        If questionData Is Nothing Then
            Return String.Empty
        End If

        Dim questionType As String = NormalizeQuestionBankAnswerSheetQuestionType(questionData.QuestionTypeCode)
        Dim choiceOptions As List(Of QuestionBankRepository.QuestionOptionData) = GetQuestionBankAnswerSheetOptions(questionData)
        Dim parts As List(Of QuestionBankRepository.QuestionPartData) = GetQuestionBankAnswerSheetParts(questionData)

        ' Only the first part is read. Its answer code is preferred, and its correct text is used
        ' when the code is blank.
        If String.Equals(questionType, "TrueFalse", StringComparison.OrdinalIgnoreCase) Then
            Dim correctAnswerCode As String = String.Empty

            If parts.Count > 0 Then
                If Not String.IsNullOrWhiteSpace(parts(index:=0).CorrectAnswerCode) Then
                    correctAnswerCode = parts(index:=0).CorrectAnswerCode.Trim()
                Else
                    correctAnswerCode = If(parts(index:=0).CorrectText, String.Empty).Trim()
                End If
            End If

            ' A recognized answer becomes "T" or "F". Anything else is returned as the trimmed raw
            ' value, which is empty when there are no parts.
            Dim trueFalseAnswer As Boolean? = ParseQuestionBankTrueFalseAnswer(correctAnswerCode)

            If trueFalseAnswer.HasValue Then
                Return If(trueFalseAnswer.Value, "T", "F")
            End If

            Return correctAnswerCode
        End If

        If String.Equals(questionType, "MultipleChoice", StringComparison.OrdinalIgnoreCase) Then
            ' Correct answers are listed in the order of the option list, not the set's order, and
            ' joined with ", ".
            Dim correctOptionNumbers As HashSet(Of Integer) = GetQuestionBankCorrectOptionNumbers(parts, choiceOptions)
            Dim correctTexts As New List(Of String)()

            For Each optionData As QuestionBankRepository.QuestionOptionData In choiceOptions
                If correctOptionNumbers.Contains(optionData.OptionNumber) Then
                    correctTexts.Add(BuildQuestionBankOptionDisplayText(optionData))
                End If
            Next optionData

            If correctTexts.Count > 0 Then
                Return String.Join(", ", correctTexts)
            End If
        End If

        Dim matchingCorrectTexts As New List(Of String)()

        ' Each part lists its correct option labels joined by commas without spaces. For example,
        ' part 2 with options B and D correct gives "2→B,D". Parts are joined with "; ".
        If String.Equals(questionType, "Matching", StringComparison.OrdinalIgnoreCase) Then
            For Each partData As QuestionBankRepository.QuestionPartData In parts
                Dim correctOptionNumbers As HashSet(Of Integer) = GetQuestionBankPartCorrectOptionNumbers(partData, choiceOptions)
                Dim correctLabels As New List(Of String)()

                For Each optionData As QuestionBankRepository.QuestionOptionData In choiceOptions
                    If correctOptionNumbers.Contains(optionData.OptionNumber) Then
                        correctLabels.Add(GetQuestionBankOptionLabel(optionData))
                    End If
                Next optionData

                Dim answerText As String = String.Join(",", correctLabels)

                If answerText.Length = 0 Then
                    ' Unlike the generic loop below, the part's answer code is preferred here over
                    ' its correct text when no option matched.
                    answerText = If(String.IsNullOrWhiteSpace(partData.CorrectAnswerCode), (If(partData.CorrectText, String.Empty)).Trim(), partData.CorrectAnswerCode.Trim())
                End If

                ' A part with no answer at all is left out rather than shown with an empty right
                ' side.
                If answerText.Length > 0 Then
                    matchingCorrectTexts.Add(partData.PartNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) & "→" & answerText)
                End If
            Next partData

            If matchingCorrectTexts.Count > 0 Then
                Return String.Join("; ", matchingCorrectTexts)
            End If
        End If

        ' Generic fallback: each part's correct text, else its answer code. Empty parts are
        ' skipped, and no parts gives an empty string that the display text turns into an em dash.
        Dim texts As New List(Of String)()

        For Each partData As QuestionBankRepository.QuestionPartData In parts
            Dim partCorrectText As String = If(partData.CorrectText, String.Empty).Trim()

            If partCorrectText.Length = 0 Then
                partCorrectText = If(partData.CorrectAnswerCode, String.Empty).Trim()
            End If

            If partCorrectText.Length > 0 Then
                texts.Add(partCorrectText)
            End If
        Next partData

        Return String.Join("; ", texts)
    End Function

    ''' <summary>
    ''' Returns the grid that received the question's rows, or Nothing when no grid applies. The
    ''' ByRef outputs give the 1-based first row added and how many rows were added, and both are 0
    ''' whenever Nothing is returned.
    ''' </summary>
    Private Function CreateOrExtendQuestionBankAnswerGrid(layout As OMRTemplateLayoutDefinition,
                                                          questionData As QuestionBankRepository.QuestionEditData,
                                                          ByRef firstInsertedLogicalRow As Integer,
                                                          ByRef insertedRowCount As Integer) As OMRBubbleGridLayoutItem
        ' Outputs are reset first so every early return reports no rows.
        firstInsertedLogicalRow = 0
        insertedRowCount = 0

        If layout Is Nothing OrElse questionData Is Nothing Then
            Return Nothing
        End If

        ' The list is created before any branch, because both the essay path and the shared path
        ' add to it.
        If layout.BubbleGrids Is Nothing Then
            layout.BubbleGrids = New List(Of OMRBubbleGridLayoutItem)()
        End If

        Dim questionType As String = NormalizeQuestionBankAnswerSheetQuestionType(questionData.QuestionTypeCode)

        ' An unrecognized type code normalizes to empty and gets no grid.
        If questionType.Length = 0 Then
            Return Nothing
        End If

        If String.Equals(questionType, "Essay", StringComparison.OrdinalIgnoreCase) Then
            ' Essays return their own first grid. Their ByRef outputs stay 0 because score grids
            ' are not counted as answer rows.
            Return CreateEssayScoreGrids(layout, questionData, firstInsertedLogicalRow, insertedRowCount)
        End If

        Dim optionLabels As List(Of String) = BuildQuestionBankAnswerSheetOptionLabels(questionData, questionType)

        ' A type with no option labels has nothing to bubble, so no grid is made.
        If optionLabels.Count = 0 Then
            Return Nothing
        End If

        insertedRowCount = GetQuestionBankAnswerSheetRowCount(questionData, questionType)

        If insertedRowCount <= 0 Then
            Return Nothing
        End If

        ' Fill-blank and word-bank questions each get their own grid. Every other type appends its
        ' rows to one shared grid per type.
        Dim useUniqueGroupKey As Boolean =
            String.Equals(questionType, "FillBlank", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(questionType, "WordBank", StringComparison.OrdinalIgnoreCase)

        Dim automaticGroupKey As String
        Dim groupOrder As Integer
        Dim automaticGroup As OMRBubbleGridLayoutItem = Nothing
        Dim existingRowCount As Integer = 0

        If useUniqueGroupKey Then
            groupOrder = GetNextQuestionBankAnswerSheetAutomaticGroupOrder(layout)
            ' The unique key combines the lowercased type, the question id and a fresh group
            ' order, for example "answer-sheet-bank:fillblank:42:3".
            automaticGroupKey = "answer-sheet-bank:" &
                questionType.ToLowerInvariant() & ":" &
                questionData.QuestionId.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" &
                groupOrder.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            ' The shared key holds only the type, for example "answer-sheet-bank:multiplechoice",
            ' so later questions of that type find and extend the same grid.
            automaticGroupKey = "answer-sheet-bank:" & questionType.ToLowerInvariant()
            automaticGroup = FindAutomaticBubbleGridByKey(layout, automaticGroupKey)
            ' A negative stored row count is treated as 0 so the first new row is still row 1.
            existingRowCount = If(automaticGroup Is Nothing, 0, Math.Max(0, automaticGroup.RowCount))

            If automaticGroup IsNot Nothing Then
                ' An existing shared grid keeps its order, raised to at least 1. A new grid takes
                ' the next order from the layout.
                groupOrder = Math.Max(1, automaticGroup.AutoGenerationOrder)
            Else
                groupOrder = GetNextQuestionBankAnswerSheetAutomaticGroupOrder(layout)
            End If
        End If

        ' New rows follow the existing ones. For example, a grid with 5 rows receiving 2 more
        ' gives first row 6 and a requirement of 7 rows.
        firstInsertedLogicalRow = existingRowCount + 1

        ' The requirement describes the whole grid after the addition: the combined row count and
        ' this question's option labels.
        Dim requirement As OMRQuestionBubbleGridRequirement = NormalizeAutomaticQuestionBubbleGridRequirement(
            New OMRQuestionBubbleGridRequirement() With {
                .Key = automaticGroupKey,
                .QuestionTypeCode = questionType,
                .GroupOrder = groupOrder,
                .RowCount = existingRowCount + insertedRowCount,
                .OptionLabels = optionLabels
            }
        )

        ' If normalization rejects the requirement, nothing is added to the grid list and the
        ' outputs are cleared again.
        If requirement Is Nothing Then
            firstInsertedLogicalRow = 0
            insertedRowCount = 0
            Return Nothing
        End If

        ' A new grid is added to the layout. An existing grid is updated in place through
        ' `ApplyAutomaticQuestionBubbleGridRequirement`.
        If automaticGroup Is Nothing Then
            automaticGroup = CreateAutomaticQuestionBubbleGrid(layout, requirement)
            layout.BubbleGrids.Add(automaticGroup)
        Else
            ApplyAutomaticQuestionBubbleGridRequirement(automaticGroup, requirement, layout)
        End If

        Return automaticGroup
    End Function

    ''' <summary>
    ''' Adds one single-row score grid per essay part, with bubbles labelled from 0 up to that
    ''' part's maximum score. Returns the first grid added, and leaves both ByRef outputs at 0.
    ''' </summary>
    Private Shared Function CreateEssayScoreGrids(layout As OMRTemplateLayoutDefinition,
                                                  questionData As QuestionBankRepository.QuestionEditData,
                                                  ByRef firstInsertedLogicalRow As Integer,
                                                  ByRef insertedRowCount As Integer) As OMRBubbleGridLayoutItem
        firstInsertedLogicalRow = 0
        insertedRowCount = 0

        Dim parts As List(Of QuestionBankRepository.QuestionPartData) = GetQuestionBankAnswerSheetParts(questionData)
        Dim essayBubbleMaximumScores As List(Of Integer) = New List(Of Integer)()

        ' An essay with no parts gets one grid scored from the question's default score.
        If parts Is Nothing OrElse parts.Count = 0 Then
            essayBubbleMaximumScores.Add(ValidateEssayBubbleMaximum(questionData.DefaultScore))
        Else
            For Each partData As QuestionBankRepository.QuestionPartData In parts
                ' A null part, or a part without its own score, falls back to the question's
                ' default score.
                Dim partDefaultScore As Decimal =
                    If(partData Is Nothing OrElse
                       Not partData.ScoreValue.HasValue,
                       questionData.DefaultScore,
                       partData.ScoreValue.Value)

                essayBubbleMaximumScores.Add(ValidateEssayBubbleMaximum(partDefaultScore))
            Next partData
        End If

        Dim firstCreatedGrid As OMRBubbleGridLayoutItem = Nothing

        For partIndex As Integer = 0 To essayBubbleMaximumScores.Count - 1
            ' The group order is fetched inside the loop, after the previous grid has been added
            ' to the layout, so each call sees every grid added so far.
            Dim groupOrder As Integer = GetNextQuestionBankAnswerSheetAutomaticGroupOrder(layout)
            Dim essayOptionLabels As New List(Of String)()
            Dim essayBubbleMaximumScore As Integer = essayBubbleMaximumScores(partIndex)

            ' A maximum of 5 gives the labels "0" through "5", which is six bubbles. A maximum of
            ' 0 gives the single label "0".
            For scoreValue As Integer = 0 To essayBubbleMaximumScore
                essayOptionLabels.Add(scoreValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Next scoreValue

            ' Each key includes the question id, the 1-based part number and the group order, for
            ' example "answer-sheet-bank:essay-score:42:2:7".
            Dim automaticGroupKey As String = "answer-sheet-bank:essay-score:" &
                questionData.QuestionId.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" &
                (partIndex + 1).ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" &
                groupOrder.ToString(System.Globalization.CultureInfo.InvariantCulture)

            Dim requirement As OMRQuestionBubbleGridRequirement = NormalizeAutomaticQuestionBubbleGridRequirement(
                New OMRQuestionBubbleGridRequirement() With {
                    .Key = automaticGroupKey,
                    .QuestionTypeCode = "Essay",
                    .GroupOrder = groupOrder,
                    .RowCount = 1,
                    .OptionLabels = essayOptionLabels
                }
            )

            If requirement Is Nothing Then
                ' Unlike the shared path, this path throws instead of returning Nothing. Grids
                ' added for earlier parts stay in the layout.
                Throw New InvalidOperationException("Invalid essay score grid.")
            End If

            Dim scoreGrid As OMRBubbleGridLayoutItem = CreateAutomaticQuestionBubbleGrid(layout, requirement)
            ' The name combines question id and part number, for example "EssayScore_Q42_P2".
            ' Colours are fixed to black on white.
            scoreGrid.Name = "EssayScore_Q" & questionData.QuestionId.ToString(System.Globalization.CultureInfo.InvariantCulture) & "_P" & (partIndex + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
            scoreGrid.BorderColorArgb = Color.Black.ToArgb()
            scoreGrid.FillColorArgb = Color.White.ToArgb()
            scoreGrid.LabelColorArgb = Color.Black.ToArgb()
            ' The grid's only row is labelled with the part number rather than a running question
            ' number.
            scoreGrid.RowLabelCustomSequence = (partIndex + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)

            ' A maximum of 12 or more means 13 or more bubbles in one row, so centre spacing is
            ' set to 4.5 mm.
            If essayBubbleMaximumScores(partIndex) >= 12 Then
                scoreGrid.HorizontalCenterSpacingMm = 4.5
            End If

            layout.BubbleGrids.Add(scoreGrid)

            ' Only the first grid is returned, so a caller that needs every part's grid has to
            ' read them from `layout.BubbleGrids`.
            If firstCreatedGrid Is Nothing Then
                firstCreatedGrid = scoreGrid
            End If
        Next partIndex

        Return firstCreatedGrid
    End Function

End Class
