' Turns one question-bank question into editable HTML blocks for a question paper, and also into a
' plain-text preview. BuildHtml decides whether the question becomes one block or one block per
' part. It makes one block per part for true/false questions when expansion is on, and for
' multiple choice questions whose parts carry their own options. BuildSingleBlockHtml opens each
' block's div and writes data-* attributes for source ids, answer keys and layout settings, then a
' Select Case hands the body to one Append routine per question type. Those routines share the
' small helpers at the end for stems, numbers, option codes and encoding, and each piece of
' question text passes through EncodeAttribute or EncodeMultiline before it reaches the markup.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Net
Imports System.Text

''' <summary>
''' Holds only shared members, and the private constructor prevents instances. The only state is the
''' StringBuilder that each method receives from its caller and appends to.
''' </summary>
Public NotInheritable Class QuestionPaperQuestionBankHtmlRenderer
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing and otherwise concatenates one or more block divs. There
    ''' are three paths: per-part true/false blocks (only when expandTrueFalseParts is set),
    ''' per-part multiple choice blocks, or a single block for everything else, including a
    ''' true/false question that is not expanded.
    ''' </summary>
    Public Shared Function BuildHtml(data As QuestionBankRepository.QuestionEditData,
                                     Optional matchingReversed As Boolean = True,
                                     Optional questionBorderEnabled As Boolean = False,
                                     Optional questionBorderColor As String = "",
                                     Optional questionDirection As String = "",
                                     Optional expandTrueFalseParts As Boolean = False) As String
        If data Is Nothing Then Return String.Empty

        ' The type code is trimmed and compared without regard to case here, so " truefalse "
        ' qualifies. The question must also have at least one entry in Parts.
        If expandTrueFalseParts _
           AndAlso String.Equals((If(data.QuestionTypeCode, String.Empty)).Trim(), "TrueFalse", StringComparison.OrdinalIgnoreCase) _
           AndAlso data.Parts IsNot Nothing AndAlso data.Parts.Count > 0 Then
            ' Null parts are dropped and the rest are sorted by PartNumber, so blocks come out in
            ' part-number order rather than list order.
            Dim trueFalseParts = data.Parts.
                Where(Function(part) part IsNot Nothing).
                OrderBy(Function(part) part.PartNumber).
                ToList()

            ' If every part was Nothing the list is empty and control falls through to the later
            ' checks, which end in a single block.
            If trueFalseParts.Count > 0 Then
                Dim resultParts = New StringBuilder()
                For partIndex = 0 To trueFalseParts.Count - 1
                    ' The instruction flag is True only for the first block, so the shared
                    ' question text appears once above the first part. For example, parts numbered
                    ' 2, 1, 3 give blocks for 1, 2, 3 with the instruction above part 1 only.
                    resultParts.Append(BuildSingleBlockHtml(data,
                                                            matchingReversed,
                                                            questionBorderEnabled,
                                                            questionBorderColor,
                                                            questionDirection,
                                                            trueFalsePart:=trueFalseParts(partIndex),
                                                            showTrueFalseInstruction:=(partIndex = 0)))
                Next
                Return resultParts.ToString()
            End If
        End If

        ' This check compares the raw type code without trimming, and it splits only if at least
        ' one non-null part has its own choice options. Once it splits, every non-null part gets a
        ' block, and a part without options falls back to data.Options inside AppendChoiceTable.
        If String.Equals(data.QuestionTypeCode, "MultipleChoice", StringComparison.OrdinalIgnoreCase) AndAlso data.Parts IsNot Nothing Then
            If data.Parts.Any(Function(part) part IsNot Nothing AndAlso part.ChoiceOptions.Count > 0) Then
                Dim resultParts = New StringBuilder()
                Dim orderedParts = data.Parts.
                    Where(Function(part) part IsNot Nothing).
                    OrderBy(Function(part) part.PartNumber).
                    ToList()

                For partIndex = 0 To orderedParts.Count - 1
                    resultParts.Append(BuildSingleBlockHtml(data,
                                                            matchingReversed,
                                                            questionBorderEnabled,
                                                            questionBorderColor,
                                                            questionDirection,
                                                            trueFalsePart:=Nothing,
                                                            showTrueFalseInstruction:=False,
                                                            choicePart:=orderedParts(partIndex),
                                                            showChoiceInstruction:=(partIndex = 0)))
                Next

                Return resultParts.ToString()
            End If
        End If

        ' In the single-block path no part is passed, so the answer-key attributes come from the
        ' whole-question summaries.
        Return BuildSingleBlockHtml(data, matchingReversed, questionBorderEnabled, questionBorderColor, questionDirection, Nothing, False)
    End Function

    ''' <summary>
    ''' Builds one block div. A non-null choicePart takes precedence over the type-based attribute
    ''' branches. The trueFalsePart and choicePart arguments decide whether the answer keys describe
    ''' one part or the whole question.
    ''' </summary>
    Private Shared Function BuildSingleBlockHtml(data As QuestionBankRepository.QuestionEditData,
                                                 matchingReversed As Boolean,
                                                 questionBorderEnabled As Boolean,
                                                 questionBorderColor As String,
                                                 questionDirection As String,
                                                 trueFalsePart As QuestionBankRepository.QuestionPartData,
                                                 showTrueFalseInstruction As Boolean,
                                                 Optional choicePart As QuestionBankRepository.QuestionPartData = Nothing,
                                                 Optional showChoiceInstruction As Boolean = False) As String
        If data Is Nothing Then Return String.Empty

        ' The trimmed code is used both for the data-question-type attribute and for the dispatch
        ' below.
        Dim questionTypeCode = (If(data.QuestionTypeCode, String.Empty)).Trim()
        Dim normalizedDirection = (If(questionDirection, String.Empty)).Trim().ToLowerInvariant()

        Dim result = New StringBuilder()
        ' The opening tag is deliberately left unclosed so the attribute calls that follow land
        ' inside it. The ">" is appended only after the last attribute, and anything appended
        ' earlier than that would end up inside the tag.
        result.Append("<div class=""qp-question-bank-block"" contenteditable=""true""")
        AppendDataAttribute(result, "data-question-source", "QuestionBank")
        AppendDataAttribute(result, "data-source-question-id", data.QuestionId.ToString(CultureInfo.InvariantCulture))
        AppendDataAttribute(result, "data-source-question-uid", data.QuestionUid)
        AppendDataAttribute(result, "data-bank-question-number", data.BankQuestionNumber.ToString(CultureInfo.InvariantCulture))
        AppendDataAttribute(result, "data-question-type", questionTypeCode)
        If choicePart IsNot Nothing Then
            Dim partNumberText = choicePart.PartNumber.ToString(CultureInfo.InvariantCulture)
            Dim correctCode = (If(choicePart.CorrectAnswerCode, String.Empty)).Trim()
            ' When a part has no answer code, its CorrectText stands in for the code.
            If String.IsNullOrWhiteSpace(correctCode) Then
                correctCode = (If(choicePart.CorrectText, String.Empty)).Trim()
            End If
            AppendDataAttribute(result, "data-source-part-number", partNumberText)
            ' Per-part keys take the form P<part>=<value>, for example "P3=B".
            AppendDataAttribute(result, "data-correct-answer-code", "P" & partNumberText & "=" & correctCode)
            AppendDataAttribute(result, "data-correct-answer-text", "P" & partNumberText & "=" & choicePart.CorrectAnswerText)
            ' The correction key is the bank number, a dot, then the part number and the code with
            ' no separator between them. For example, question 12, part 3 with code "B" gives
            ' "12.3B".
            AppendDataAttribute(result, "data-correction-keys", data.BankQuestionNumber.ToString(CultureInfo.InvariantCulture) & "." & partNumberText & correctCode)
        ElseIf String.Equals(questionTypeCode, "Essay", StringComparison.OrdinalIgnoreCase) Then
            ' Essay blocks carry only a scoring-mode marker and no answer-key attributes.
            AppendDataAttribute(result, "data-essay-scoring-mode", "teacher")
        Else
            If trueFalsePart Is Nothing Then
                ' With no single part given, the keys summarise every part of the question; see
                ' the summary builders below for the format.
                AppendDataAttribute(result, "data-correct-answer-code", BuildCorrectCodeSummary(data))
                AppendDataAttribute(result, "data-correct-answer-text", BuildCorrectTextSummary(data))
                AppendDataAttribute(result, "data-correction-keys", BuildCorrectionKeys(data))
            Else
                Dim partNumberText = trueFalsePart.PartNumber.ToString(CultureInfo.InvariantCulture)
                Dim correctCode = (If(trueFalsePart.CorrectAnswerCode, String.Empty)).Trim()
                If String.IsNullOrWhiteSpace(correctCode) Then
                    correctCode = (If(trueFalsePart.CorrectText, String.Empty)).Trim()
                End If
                ' The answer text falls back to CorrectText in the same way as the code, so both
                ' attributes are filled whenever CorrectText is.
                Dim correctText = (If(trueFalsePart.CorrectAnswerText, String.Empty)).Trim()
                If String.IsNullOrWhiteSpace(correctText) Then
                    correctText = (If(trueFalsePart.CorrectText, String.Empty)).Trim()
                End If
                AppendDataAttribute(result, "data-source-part-number", partNumberText)
                AppendDataAttribute(result, "data-correct-answer-code", "P" & partNumberText & "=" & correctCode)
                AppendDataAttribute(result, "data-correct-answer-text", "P" & partNumberText & "=" & correctText)
                AppendDataAttribute(result, "data-correction-keys", data.BankQuestionNumber.ToString(CultureInfo.InvariantCulture) & "." & partNumberText & correctCode)
            End If
        End If
        If questionBorderEnabled Then
            AppendDataAttribute(result, "data-question-border", "true")
        End If
        ' The colour is written only when it is non-blank, and it is trimmed but otherwise passed
        ' through unchanged.
        If Not String.IsNullOrWhiteSpace(questionBorderColor) Then
            AppendDataAttribute(result, "data-question-border-color", questionBorderColor.Trim())
        End If
        ' Only "rtl" and "ltr" are accepted after trimming and lowercasing, so " RTL " becomes
        ' "rtl". Any other value writes neither the dir attribute nor the data attribute, and the
        ' block then inherits its direction from its surroundings.
        If normalizedDirection = "rtl" OrElse normalizedDirection = "ltr" Then
            result.Append(" dir=""")
            result.Append(EncodeAttribute(normalizedDirection))
            result.Append("""")
            AppendDataAttribute(result, "data-question-direction", normalizedDirection)
        End If
        ' The reversed flag is recorded only on matching blocks, because only AppendMatching uses
        ' it.
        If String.Equals(questionTypeCode, "Matching", StringComparison.OrdinalIgnoreCase) Then
            AppendDataAttribute(result, "data-matching-reversed", If(matchingReversed, "true", "false"))
        End If
        result.Append(">")

        ' This maps a differently cased code onto its canonical spelling so that Select Case,
        ' which compares exactly, still matches. For example, "truefalse" becomes "TrueFalse". An
        ' unknown code stays as it is and reaches Case Else.
        Dim listedTypeCode = New String() {"TrueFalse", "MultipleChoice", "MultipleResponse", "FillBlank", "WordBank", "Matching", "ShortAnswer", "Essay"}.
            FirstOrDefault(Function(code) String.Equals(code, questionTypeCode, StringComparison.OrdinalIgnoreCase))
        Select Case If(listedTypeCode, questionTypeCode)
            Case "TrueFalse"
                ' For an expanded part, trueFalsePart carries that part's text; for the whole
                ' question it is Nothing.
                AppendTrueFalse(result, data, data.BankQuestionNumber, trueFalsePart, showTrueFalseInstruction)
            Case "MultipleChoice", "MultipleResponse"
                AppendChoiceTable(result, data, data.BankQuestionNumber, choicePart, showChoiceInstruction)
            Case "FillBlank"
                AppendFillBlank(result, data, data.BankQuestionNumber)
            Case "WordBank"
                AppendWordBank(result, data)
            Case "Matching"
                AppendMatching(result, data, matchingReversed, data.BankQuestionNumber)
            ' ShortAnswer and Essay share one routine, and AppendOpenAnswer tells them apart by
            ' the type code.
            Case "ShortAnswer", "Essay"
                AppendOpenAnswer(result, data, data.BankQuestionNumber)
            ' Unrecognised types still show the stem and part texts, so no question content is
            ' lost.
            Case Else
                AppendFallback(result, data, data.BankQuestionNumber)
        End Select

        result.Append("</div>")
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Produces a plain-text summary in the fixed order header, options, then parts with their
    ''' answers. A null typeName falls back to the raw type code.
    ''' </summary>
    Public Shared Function BuildPreviewText(data As QuestionBankRepository.QuestionEditData, typeName As String) As String
        If data Is Nothing Then Return String.Empty

        Dim result = New StringBuilder()
        result.AppendLine("Question number: " & data.BankQuestionNumber.ToString(CultureInfo.InvariantCulture))
        result.AppendLine("Type: " & If(typeName, data.QuestionTypeCode))
        result.AppendLine("Question text:")
        result.AppendLine(If(data.QuestionText, String.Empty))
        result.AppendLine()

        ' This is the same test as the per-part split in BuildHtml, but here the type code must
        ' match "MultipleChoice" exactly in case and without trimming.
        Dim isMultipleChoice As Boolean =
            (data.Parts IsNot Nothing AndAlso data.QuestionTypeCode = "MultipleChoice" AndAlso
             data.Parts.Any(Function(part) part.ChoiceOptions.Count > 0))

        ' For multiple choice questions with per-part options, the question-level option list is
        ' skipped because each item lists its own options below.
        If Not isMultipleChoice AndAlso data.Options IsNot Nothing AndAlso data.Options.Count > 0 Then
            result.AppendLine("Answers/options:")
            For Each item In data.Options.OrderBy(Function(entry) entry.OptionNumber)
                Dim code = (If(item.OptionCode, String.Empty)).Trim()
                ' A blank option code is replaced by the option number, so option 2 with no code
                ' prints as "2 - <text>".
                If String.IsNullOrWhiteSpace(code) Then code = item.OptionNumber.ToString(CultureInfo.InvariantCulture)
                result.AppendLine(code & " - " & If(item.OptionText, String.Empty))
            Next
            result.AppendLine()
        End If

        If data.Parts IsNot Nothing AndAlso data.Parts.Count > 0 Then
            result.AppendLine("Items and correct answers:")
            For Each part In data.Parts.OrderBy(Function(entry) entry.PartNumber)
                result.AppendLine("Item " & part.PartNumber.ToString(CultureInfo.InvariantCulture) & ": " & If(part.PartText, String.Empty))
                If isMultipleChoice AndAlso part.ChoiceOptions.Count > 0 Then
                    ' Per-part options are printed in OptionNumber order directly under their
                    ' item.
                    For Each [option] In part.ChoiceOptions.OrderBy(Function(entry) entry.OptionNumber)
                        result.AppendLine([option].OptionCode & " - " & [option].OptionText)
                    Next
                End If
                ' Prints "Correct answer: B - Paris" when answer text exists, and just "Correct
                ' answer: B" when it does not.
                result.AppendLine("Correct answer: " & If(String.IsNullOrWhiteSpace(part.CorrectAnswerText), part.CorrectAnswerCode, part.CorrectAnswerCode & " - " & part.CorrectAnswerText))
            Next
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Renders a true/false line with an empty parenthesised answer box. When a part is given, that
    ''' part's text replaces the question text, and the question text may appear once above it as an
    ''' instruction.
    ''' </summary>
    Private Shared Sub AppendTrueFalse(result As StringBuilder, data As QuestionBankRepository.QuestionEditData, questionNumber As Integer, Optional part As QuestionBankRepository.QuestionPartData = Nothing, Optional showInstruction As Boolean = False)
        If part IsNot Nothing Then
            ' The instruction is written only for the block flagged as first and only when the
            ' question text is not blank.
            If showInstruction AndAlso Not String.IsNullOrWhiteSpace(data.QuestionText) Then
                result.Append("<p class=""qp-question-bank-instruction"">")
                result.Append(EncodeMultiline(data.QuestionText))
                result.AppendLine("</p>")
            End If
        End If
        result.Append("<p class=""qp-question-bank-stem qp-question-bank-true-false-stem"">")
        ' The number span shows the bank question number even in a per-part block, so expanded
        ' parts all carry the same number.
        AppendQuestionNumber(result, questionNumber)
        result.Append("&nbsp;")
        result.Append(EncodeMultiline(If(part Is Nothing, data.QuestionText, part.PartText)))
        result.Append("&nbsp;&nbsp;")
        ' The answer box is fixed left-to-right so the parentheses and spaces keep their order
        ' inside right-to-left text.
        result.Append("<span class=""qp-question-bank-true-false-answer"" dir=""ltr"">(&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;)</span>")
        result.AppendLine("</p>")
    End Sub

    ''' <summary>
    ''' Renders a choice question as a right-to-left table with one header row holding the number
    ''' and text, and one row of option cells.
    ''' </summary>
    Private Shared Sub AppendChoiceTable(result As StringBuilder, data As QuestionBankRepository.QuestionEditData, questionNumber As Integer, Optional choicePart As QuestionBankRepository.QuestionPartData = Nothing, Optional showInstruction As Boolean = False)
        ' A part's own options are used only when it has at least one; otherwise the
        ' question-level options are used, and a null list becomes empty.
        Dim optionsSource = If(choicePart IsNot Nothing AndAlso choicePart.ChoiceOptions.Count > 0, choicePart.ChoiceOptions, data.Options)
        If optionsSource Is Nothing Then optionsSource = New List(Of QuestionBankRepository.QuestionOptionData)()
        Dim options = optionsSource.OrderBy(Function(item) item.OptionNumber).ToList()
        If choicePart IsNot Nothing Then
            If showInstruction AndAlso Not String.IsNullOrWhiteSpace(data.QuestionText) Then
                result.Append("<p class=""qp-question-bank-instruction"">")
                result.Append(EncodeMultiline(data.QuestionText))
                result.AppendLine("</p>")
            End If
        End If
        ' The header cell spans every option column; with zero options it still spans 1, which
        ' matches the single placeholder cell. For example, four options give colspan="4".
        Dim optionCount = Math.Max(1, options.Count)
        ' Because the table is right-to-left, the first option in OptionNumber order sits in the
        ' rightmost cell.
        result.Append("<table class=""qp-question-bank-choice-table"" dir=""rtl""><tbody>")
        result.Append("<tr><td class=""qp-question-bank-table-question"" colspan=""")
        result.Append(optionCount.ToString(CultureInfo.InvariantCulture))
        result.Append(""">")
        ' A per-part table is numbered with the part number, not the bank question number.
        AppendQuestionNumber(result, If(choicePart Is Nothing, questionNumber, choicePart.PartNumber))
        result.Append("&nbsp;")
        Dim questionTextSource = If(choicePart Is Nothing, If(data.QuestionText, String.Empty), choicePart.PartText)
        ' A whole-question table with blank text borrows the text of the lowest-numbered non-null
        ' part, so the header is not left empty.
        If choicePart Is Nothing AndAlso String.IsNullOrWhiteSpace(questionTextSource) AndAlso data.Parts IsNot Nothing Then
            Dim fallbackPart = data.Parts.
                Where(Function(part) part IsNot Nothing).
                OrderBy(Function(part) part.PartNumber).
                FirstOrDefault()
            If fallbackPart IsNot Nothing Then
                questionTextSource = If(fallbackPart.PartText, String.Empty)
            End If
        End If
        result.Append(EncodeMultiline(questionTextSource))
        result.Append("</td></tr><tr class=""qp-question-bank-choice-row"">")
        ' With no options, a single cell shows a "No options" bubble with an empty code.
        If options.Count = 0 Then
            result.Append("<td>")
            result.Append(ChoiceBubbleHtml(String.Empty, "No options"))
            result.Append("</td>")
        Else
            For Each optionItem In options
                ' Each cell records the option number and its effective code, which is the trimmed
                ' code or the number when the code is blank.
                result.Append("<td class=""qp-question-bank-choice-cell"" data-option-number=""")
                result.Append(optionItem.OptionNumber.ToString(CultureInfo.InvariantCulture))
                result.Append(""" data-option-code=""")
                result.Append(EncodeAttribute(GetOptionCode(optionItem)))
                result.Append(""">")
                result.Append(ChoiceBubbleHtml(GetOptionCode(optionItem), optionItem.OptionText))
                result.Append("</td>")
            Next
        End If
        result.AppendLine("</tr></tbody></table>")
    End Sub
    ''' <summary>
    ''' Renders the stem, then a row of draggable word chips from the question options, then one
    ''' statement with an empty slot per part.
    ''' </summary>
    Private Shared Sub AppendFillBlank(result As StringBuilder, data As QuestionBankRepository.QuestionEditData, questionNumber As Integer)
        AppendStem(result, data.QuestionText, questionNumber)
        result.AppendLine("<div class=""qp-question-bank-word-bank"" aria-label=""Word Bank"">")
        ' A null Options list becomes empty here, so the word bank div is still written but holds
        ' no chips.
        Dim optionsSource = If(data.Options, New List(Of QuestionBankRepository.QuestionOptionData)())
        Dim options = optionsSource.OrderBy(Function(item) item.OptionNumber).ToList()
        For Each optionItem In options
            result.Append("<span class=""qp-question-bank-word-chip"" draggable=""true"" data-word-index=""")
            result.Append(optionItem.OptionNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""" data-word-code=""")
            result.Append(EncodeAttribute(GetOptionCode(optionItem)))
            result.Append(""">")
            result.Append(EncodeMultiline(optionItem.OptionText))
            result.Append("</span>")
        Next
        result.AppendLine("</div>")

        Dim partsSource = If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)())
        Dim parts = partsSource.OrderBy(Function(item) item.PartNumber).ToList()
        ' With no parts, a single part 1 is made from the question text. In that case the text
        ' appears both in the stem and in the statement that holds the slot.
        If parts.Count = 0 Then
            parts.Add(New QuestionBankRepository.QuestionPartData With {.PartNumber = 1, .PartText = data.QuestionText})
        End If

        For Each part In parts
            result.Append("<p class=""qp-question-bank-fill-statement"">")
            result.Append(EncodeMultiline(part.PartText))
            result.Append(" <span class=""qp-question-bank-fill-slot"" data-part-number=""")
            result.Append(part.PartNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""" data-correct-answer-code=""")
            ' The slot carries the part's answer code and text exactly as stored, with no trimming
            ' and no fallback.
            result.Append(EncodeAttribute(part.CorrectAnswerCode))
            result.Append(""" data-correct-answer-text=""")
            result.Append(EncodeAttribute(part.CorrectAnswerText))
            result.Append(""">(                  )</span></p>")
        Next
    End Sub
    ''' <summary>
    ''' Renders a word bank: a stem without a number, chips that show code and text, and one
    ''' numbered statement with a slot per part. Unlike fill-blank, it drops null options and parts
    ''' and records the correct option number on each slot.
    ''' </summary>
    Private Shared Sub AppendWordBank(result As StringBuilder, data As QuestionBankRepository.QuestionEditData)
        If result Is Nothing OrElse data Is Nothing Then Return

        result.Append("<p class=""qp-question-bank-stem qp-question-bank-wordbank-stem"">")
        result.Append(EncodeMultiline(data.QuestionText))
        result.AppendLine("</p>")

        Dim optionsSource = If(data.Options, New List(Of QuestionBankRepository.QuestionOptionData)())
        Dim options = optionsSource.
            Where(Function(item) item IsNot Nothing).
            OrderBy(Function(item) item.OptionNumber).
            ToList()

        result.AppendLine("<div class=""qp-question-bank-word-bank"" aria-label=""Word Bank"">")
        For Each [option] In options
            ' The chip's code and separator spans are not editable, while its text span stays
            ' editable like the rest of the block.
            Dim wordCode = GetOptionCode([option])
            result.Append("<span class=""qp-question-bank-word-chip"" draggable=""true"" data-word-index=""")
            result.Append([option].OptionNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""" data-word-code=""")
            result.Append(EncodeAttribute(wordCode))
            result.Append(""" data-word-text=""")
            result.Append(EncodeAttribute(If([option].OptionText, String.Empty)))
            result.Append(""">")
            result.Append("<span class=""qp-question-bank-word-chip-code"" contenteditable=""false"">")
            result.Append(EncodeMultiline(wordCode))
            result.Append("</span>")
            result.Append("<span class=""qp-question-bank-word-chip-separator"" contenteditable=""false"">&nbsp;-&nbsp;</span>")
            result.Append("<span class=""qp-question-bank-word-chip-text"">")
            result.Append(EncodeMultiline([option].OptionText))
            result.Append("</span>")
            result.Append("</span>")
        Next
        result.AppendLine("</div>")

        Dim partsSource = If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)())
        Dim parts = partsSource.
            Where(Function(item) item IsNot Nothing).
            OrderBy(Function(item) item.PartNumber).
            ToList()
        ' With no parts, a single part 1 with empty text still gives the student one slot.
        If parts.Count = 0 Then
            parts.Add(New QuestionBankRepository.QuestionPartData With {.PartNumber = 1, .PartText = String.Empty})
        End If

        For Each partItem In parts
            ' Part numbers of zero or below are shown as 1, and the same clamped value goes into
            ' data-part-number.
            Dim partNumber = Math.Max(1, partItem.PartNumber)
            Dim correctOptionNumber = 0
            ' Only the first correct option number is recorded; 0 means the part lists none.
            If partItem.CorrectOptionNumbers IsNot Nothing AndAlso partItem.CorrectOptionNumbers.Count > 0 Then
                correctOptionNumber = partItem.CorrectOptionNumbers(0)
            End If

            result.Append("<p class=""qp-question-bank-fill-statement qp-question-bank-wordbank-part"" data-part-number=""")
            result.Append(partNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""">")
            result.Append("<span class=""qp-question-bank-wordbank-part-number"" dir=""ltr"" contenteditable=""false"">")
            result.Append(partNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(".</span>&nbsp;")
            result.Append("<span class=""qp-question-bank-wordbank-part-text"">")
            result.Append(EncodeMultiline(partItem.PartText))
            result.Append("</span> ")
            result.Append("<span class=""qp-question-bank-fill-slot"" data-part-number=""")
            result.Append(partNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""" data-correct-option-number=""")
            result.Append(correctOptionNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""" data-correct-answer-code=""")
            result.Append(EncodeAttribute(partItem.CorrectAnswerCode))
            result.Append(""" data-correct-answer-text=""")
            result.Append(EncodeAttribute(partItem.CorrectAnswerText))
            result.Append(""">(                  )</span></p>")
        Next
    End Sub
    ''' <summary>
    ''' Renders a three-column matching table with the option column, the answer column and the part
    ''' column, in an order set by matchingReversed.
    ''' </summary>
    Private Shared Sub AppendMatching(result As StringBuilder, data As QuestionBankRepository.QuestionEditData, Optional matchingReversed As Boolean = True, Optional questionNumber As Integer = 0)
        AppendStem(result, data.QuestionText, questionNumber)

        Dim partsSource = If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)())
        Dim parts = partsSource.
            Where(Function(item) item IsNot Nothing).
            OrderBy(Function(item) item.PartNumber).
            ToList()
        Dim optionsSource = If(data.Options, New List(Of QuestionBankRepository.QuestionOptionData)())
        Dim options = optionsSource.
            Where(Function(item) item IsNot Nothing).
            OrderBy(Function(item) item.OptionNumber).
            ToList()
        ' Rows are paired by position, not by correct answer, and the longer list sets the row
        ' count. For example, four parts and five options give five rows, and the fifth row has an
        ' empty part cell.
        Dim rowCount = Math.Max(parts.Count, options.Count)

        result.AppendLine("<table class=""qp-question-bank-matching-table"" dir=""ltr"">")
        result.AppendLine("<colgroup><col class=""qp-question-bank-matching-col-a""/><col class=""qp-question-bank-matching-col-answer""/><col class=""qp-question-bank-matching-col-b""/></colgroup>")
        ' The column numbers in the header are fixed as 3, 2, 1 from left to right whichever
        ' orientation the rows use.
        result.AppendLine("<thead><tr><th scope=""col""><span dir=""ltr"" class=""qp-question-bank-matching-column-number"" data-column-number=""3"">3</span></th><th scope=""col""><span dir=""ltr"" class=""qp-question-bank-matching-column-number"" data-column-number=""2"">2</span></th><th scope=""col""><span dir=""ltr"" class=""qp-question-bank-matching-column-number"" data-column-number=""1"">1</span></th></tr></thead><tbody>")
        For rowIndex = 0 To rowCount - 1
            Dim partItem = If(rowIndex < parts.Count, parts(rowIndex), Nothing)
            Dim optionItem = If(rowIndex < options.Count, options(rowIndex), Nothing)

            result.AppendLine("<tr>")
            ' When reversed, the options sit on the left and the parts on the right; otherwise the
            ' two are swapped and the answer column stays in the middle.
            If matchingReversed Then
                AppendMatchingRowCellA(result, optionItem)
                result.Append("<td class=""qp-question-bank-matching-answer"" aria-label=""Student answer"">&nbsp;</td>")
                AppendMatchingRowCellB(result, partItem, options)
            Else
                AppendMatchingRowCellB(result, partItem, options)
                result.Append("<td class=""qp-question-bank-matching-answer"" aria-label=""Student answer"">&nbsp;</td>")
                AppendMatchingRowCellA(result, optionItem)
            End If
            result.AppendLine("</tr>")
        Next
        result.AppendLine("</tbody></table>")
    End Sub
    ''' <summary>
    ''' Writes one option cell. A null option gives an empty cell with no data attributes, which
    ''' pads the shorter list.
    ''' </summary>
    Private Shared Sub AppendMatchingRowCellA(result As StringBuilder, optionItem As QuestionBankRepository.QuestionOptionData)
        result.Append("<td class=""qp-question-bank-matching-a""")
        If optionItem IsNot Nothing Then
            result.Append(" data-option-number=""")
            result.Append(optionItem.OptionNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""" data-option-code=""")
            result.Append(EncodeAttribute(GetOptionCode(optionItem)))
            result.Append("""")
        End If
        result.Append(">")

        If optionItem IsNot Nothing Then
            ' Blank option text is replaced by the code, so such a cell shows the code twice, as a
            ' label and as text.
            Dim optionText = (If(optionItem.OptionText, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(optionText) Then
                optionText = GetOptionCode(optionItem)
            End If
            Dim optionCode = GetOptionCode(optionItem)
            If Not String.IsNullOrWhiteSpace(optionCode) Then
                result.Append("<span class=""qp-question-bank-matching-item-label qp-question-bank-matching-item-code"" contenteditable=""false"">")
                result.Append(EncodeMultiline(optionCode))
                result.Append("</span>&nbsp;")
            End If
            result.Append(EncodeMultiline(optionText))
        End If

        result.Append("</td>")
    End Sub
    ''' <summary>
    ''' Writes one part cell, whose data attributes carry that part's correct answer. A null part
    ''' gives an empty cell.
    ''' </summary>
    Private Shared Sub AppendMatchingRowCellB(result As StringBuilder, part As QuestionBankRepository.QuestionPartData, options As List(Of QuestionBankRepository.QuestionOptionData))
        Dim correctAnswerCode = GetMatchingCorrectAnswerCode(part, options)
        Dim correctAnswerText = If(part Is Nothing, String.Empty, (If(part.CorrectAnswerText, String.Empty)).Trim())
        ' Blank answer text falls back to the text of the first option, in option order, whose
        ' number is listed in CorrectOptionNumbers.
        If String.IsNullOrWhiteSpace(correctAnswerText) AndAlso part IsNot Nothing AndAlso part.CorrectOptionNumbers IsNot Nothing AndAlso options IsNot Nothing Then
            Dim correctOption = options.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso part.CorrectOptionNumbers.Contains(candidate.OptionNumber))
            If correctOption IsNot Nothing Then
                correctAnswerText = (If(correctOption.OptionText, String.Empty)).Trim()
            End If
        End If

        result.Append("<td class=""qp-question-bank-matching-b""")
        If part IsNot Nothing Then
            result.Append(" data-part-number=""")
            result.Append(part.PartNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(""" data-correct-answer-code=""")
            result.Append(EncodeAttribute(correctAnswerCode))
            result.Append(""" data-correct-answer-text=""")
            result.Append(EncodeAttribute(correctAnswerText))
            result.Append("""")
        End If
        result.Append(">")
        If part IsNot Nothing Then
            result.Append("<span class=""qp-question-bank-matching-item-label qp-question-bank-matching-item-number"" dir=""ltr"" contenteditable=""false"">")
            result.Append(part.PartNumber.ToString(CultureInfo.InvariantCulture))
            result.Append(".</span>&nbsp;")
            result.Append(EncodeMultiline(part.PartText))
        End If
        result.Append("</td>")
    End Sub


    ''' <summary>
    ''' Renders the numbered stem plus ruled answer lines. An essay gets a numbered paragraph and
    ''' four lines per part, while any other type (ShortAnswer) gets two lines.
    ''' </summary>
    Private Shared Sub AppendOpenAnswer(result As StringBuilder, data As QuestionBankRepository.QuestionEditData, questionNumber As Integer)
        AppendStem(result, data.QuestionText, questionNumber)
        If String.Equals(data.QuestionTypeCode, "Essay", StringComparison.OrdinalIgnoreCase) Then
            Dim essayPartsSource = If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)())
            Dim essayParts = essayPartsSource.
                Where(Function(item) item IsNot Nothing).
                OrderBy(Function(item) item.PartNumber).
                ToList()

            ' An essay with no parts shows only the stem, with no answer lines.
            For Each part In essayParts
                result.Append("<p class=""qp-question-bank-fill-statement"">")
                result.Append(EncodeAttribute(part.PartNumber.ToString(CultureInfo.InvariantCulture)))
                result.Append(". &nbsp;")
                result.Append(EncodeMultiline(part.PartText))
                ' The score is printed without decimals, so a value of 7.4 shows as "(7 marks)".
                If part.ScoreValue.HasValue Then
                    result.Append(" <span class=""qp-essay-max-score"">(")
                    result.Append(EncodeAttribute(part.ScoreValue.Value.ToString("0", CultureInfo.InvariantCulture)))
                    result.Append(" marks)</span>")
                End If
                result.AppendLine("</p>")

                result.AppendLine("<div class=""qp-question-bank-open-answer-lines"">")
                For lineIndex = 1 To 4
                    result.AppendLine("<div class=""qp-question-bank-answer-line"">&nbsp;</div>")
                Next
                result.AppendLine("</div>")
            Next
        Else
            result.AppendLine("<div class=""qp-question-bank-open-answer-lines"">")
            For lineIndex = 1 To 2
                result.AppendLine("<div class=""qp-question-bank-answer-line"">&nbsp;</div>")
            Next
            result.AppendLine("</div>")
        End If
    End Sub
    ''' <summary>
    ''' Renders the stem and each part's text in PartNumber order, without answer slots or keys.
    ''' </summary>
    Private Shared Sub AppendFallback(result As StringBuilder, data As QuestionBankRepository.QuestionEditData, questionNumber As Integer)
        AppendStem(result, data.QuestionText, questionNumber)
        For Each part In (If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)())).OrderBy(Function(item) item.PartNumber)
            result.Append("<p class=""qp-question-bank-fill-statement"">")
            result.Append(EncodeMultiline(part.PartText))
            result.Append("</p>")
        Next
    End Sub

    ''' <summary>
    ''' A questionNumber of zero or below leaves out the number span. The word bank stem is written
    ''' separately and never shows a number.
    ''' </summary>
    Private Shared Sub AppendStem(result As StringBuilder, text As String, Optional questionNumber As Integer = 0)
        result.Append("<p class=""qp-question-bank-stem"">")
        If questionNumber > 0 Then
            AppendQuestionNumber(result, questionNumber)
            result.Append("&nbsp;")
        End If
        result.Append(EncodeMultiline(text))
        result.AppendLine("</p>")
    End Sub

    ''' <summary>
    ''' The number span is left-to-right and not editable, so "12." keeps its dot on the right in
    ''' right-to-left text and the number cannot be typed over.
    ''' </summary>
    Private Shared Sub AppendQuestionNumber(result As StringBuilder, questionNumber As Integer)
        result.Append("<span class=""qp-question-bank-number"" dir=""ltr"" contenteditable=""false"">")
        result.Append(questionNumber.ToString(CultureInfo.InvariantCulture))
        result.Append(".")
        result.Append("</span>")
    End Sub

    ''' <summary>
    ''' Wraps one option bubble in an inline span.
    ''' </summary>
    Private Shared Sub AppendChoiceInline(result As StringBuilder, optionItem As QuestionBankRepository.QuestionOptionData)
        result.Append("<span class=""qp-question-bank-inline-choice"">")
        result.Append(ChoiceBubbleHtml(GetOptionCode(optionItem), optionItem.OptionText))
        result.Append("</span>")
    End Sub

    ''' <summary>
    ''' Builds one option bubble as a code span followed by a text span, both encoded, with line
    ''' breaks in either turned into &lt;br&gt;.
    ''' </summary>
    Private Shared Function ChoiceBubbleHtml(code As String, text As String) As String
        Return "<span class=""qp-question-bank-choice"">" &
               "<span class=""qp-question-bank-choice-code"">" & EncodeMultiline(code) & "</span>" &
               "<span class=""qp-question-bank-choice-text"">" & EncodeMultiline(text) & "</span>" &
               "</span>"
    End Function

    ''' <summary>
    ''' Returns the question options in OptionNumber order. When there are none, it returns two
    ''' options numbered 1 and 2, whose code and text are firstText and secondText.
    ''' </summary>
    Private Shared Function GetOptionsOrDefault(data As QuestionBankRepository.QuestionEditData, firstText As String, secondText As String) As List(Of QuestionBankRepository.QuestionOptionData)
        Dim optionsSource = If(data.Options, New List(Of QuestionBankRepository.QuestionOptionData)())
        Dim options = optionsSource.OrderBy(Function(item) item.OptionNumber).ToList()
        If options.Count > 0 Then Return options

        Return New List(Of QuestionBankRepository.QuestionOptionData) From {
            New QuestionBankRepository.QuestionOptionData With {.OptionNumber = 1, .OptionCode = firstText, .OptionText = firstText},
            New QuestionBankRepository.QuestionOptionData With {.OptionNumber = 2, .OptionCode = secondText, .OptionText = secondText}
            }
    End Function

    ''' <summary>
    ''' Returns the trimmed option code, or the option number as text when the code is blank, for
    ''' example "3". A null option gives an empty string.
    ''' </summary>
    Private Shared Function GetOptionCode(optionItem As QuestionBankRepository.QuestionOptionData) As String
        If optionItem Is Nothing Then Return String.Empty
        Dim code = (If(optionItem.OptionCode, String.Empty)).Trim()
        If Not String.IsNullOrWhiteSpace(code) Then Return code
        Return optionItem.OptionNumber.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Resolves a matching part's answer code in order: its own trimmed code first, then the code
    ''' of the first option in list order whose number is in CorrectOptionNumbers, then the trimmed
    ''' CorrectText. For example, with no code and CorrectOptionNumbers {3}, an option 3 coded "C"
    ''' gives "C".
    ''' </summary>
    Private Shared Function GetMatchingCorrectAnswerCode(part As QuestionBankRepository.QuestionPartData, options As List(Of QuestionBankRepository.QuestionOptionData)) As String
        If part Is Nothing Then Return String.Empty
        Dim correctAnswerCode = (If(part.CorrectAnswerCode, String.Empty)).Trim()
        If Not String.IsNullOrWhiteSpace(correctAnswerCode) Then Return correctAnswerCode

        If options IsNot Nothing AndAlso part.CorrectOptionNumbers IsNot Nothing Then
            Dim correctOption = options.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso part.CorrectOptionNumbers.Contains(candidate.OptionNumber))
            If correctOption IsNot Nothing Then
                Return GetOptionCode(correctOption)
            End If
        End If

        Return (If(part.CorrectText, String.Empty)).Trim()
    End Function

    ''' <summary>
    ''' Joins per-part codes with "|" in PartNumber order, falling back to CorrectText and skipping
    ''' parts that have neither. For example, part 1 with code "A" and part 2 with only CorrectText
    ''' "True" give "P1=A|P2=True".
    ''' </summary>
    Private Shared Function BuildCorrectCodeSummary(data As QuestionBankRepository.QuestionEditData) As String
        Dim values = New List(Of String)()
        For Each part In (If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)())).OrderBy(Function(item) item.PartNumber)
            Dim value = (If(part.CorrectAnswerCode, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(value) Then
                value = (If(part.CorrectText, String.Empty)).Trim()
            End If
            If Not String.IsNullOrWhiteSpace(value) Then
                values.Add("P" & part.PartNumber.ToString(CultureInfo.InvariantCulture) & "=" & value)
            End If
        Next
        Return String.Join("|", values)
    End Function

    ''' <summary>
    ''' Works the same way as the code summary but uses CorrectAnswerText, so it gives "P1=Paris"
    ''' where the code summary gives "P1=A".
    ''' </summary>
    Private Shared Function BuildCorrectTextSummary(data As QuestionBankRepository.QuestionEditData) As String
        Dim values = New List(Of String)()
        For Each part In (If(data.Parts, New List(Of QuestionBankRepository.QuestionPartData)())).OrderBy(Function(item) item.PartNumber)
            Dim value = (If(part.CorrectAnswerText, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(value) Then
                value = (If(part.CorrectText, String.Empty)).Trim()
            End If
            If Not String.IsNullOrWhiteSpace(value) Then
                values.Add("P" & part.PartNumber.ToString(CultureInfo.InvariantCulture) & "=" & value)
            End If
        Next
        Return String.Join("|", values)
    End Function

    ''' <summary>
    ''' Joins the repository's answer keys with commas. Any exception from building them leaves the
    ''' attribute empty instead of failing the whole block.
    ''' </summary>
    Private Shared Function BuildCorrectionKeys(data As QuestionBankRepository.QuestionEditData) As String
        Try
            Return String.Join(",", QuestionBankRepository.BuildDirectAnswerKeys(data))
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Writes name="value" with a leading space. Only the value is encoded, so names must be fixed
    ''' literals.
    ''' </summary>
    Private Shared Sub AppendDataAttribute(result As StringBuilder, name As String, value As String)
        result.Append(" ")
        result.Append(name)
        result.Append("=")
        result.Append(ChrW(34))
        result.Append(EncodeAttribute(value))
        result.Append(ChrW(34))
    End Sub

    ''' <summary>
    ''' HTML-encodes the value and turns Nothing into an empty string, so callers can pass null
    ''' fields directly.
    ''' </summary>
    Private Shared Function EncodeAttribute(value As String) As String
        Return WebUtility.HtmlEncode(If(value, String.Empty))
    End Function

    ''' <summary>
    ''' Encodes first and only then inserts &lt;br&gt;, so the tags themselves are not escaped. CRLF
    ''' is replaced before the single characters, so "a\r\nb" gives "a&lt;br&gt;b" and not two
    ''' breaks.
    ''' </summary>
    Private Shared Function EncodeMultiline(value As String) As String
        Return EncodeAttribute(value).Replace(Chr(13) & Chr(10), "<br>").Replace(Chr(10), "<br>").Replace(Chr(13), "<br>")
    End Function
End Class
