' Normalizes a matching-question table stored inside a question block's HTML, and pulls
' identifying values out of that HTML, all by regular-expression matching.
' TryRebuildMatchingTableFromStoredHtml finds the marked table and reads each row's two text cells
' and selected data attributes. It then splices a freshly generated three-column table back into
' the block. Cell and element text goes through LegacyMatchingCellText; stored attributes are
' HTML-decoded by GetStoredHtmlAttribute and re-encoded by AppendStoredMatchingAttribute, so
' values round-trip. The remaining functions read the source question id, the bank question number
' and the stem text from the same block HTML.
Imports System.Text.RegularExpressions

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns False, with rebuiltBlock left Nothing, when there is no marked table, no closing
    ''' tag, no usable row, or only rows whose text is empty. On success rebuiltBlock holds the
    ''' whole block with only the table span replaced.
    ''' </summary>
    Private Shared Function TryRebuildMatchingTableFromStoredHtml(blockHtml As String, ByRef rebuiltBlock As String) As Boolean
        rebuiltBlock = Nothing

        Dim tableOpenMatch As Match = Regex.Match(blockHtml, "<table\b[^>]*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' Only the first opening table tag in the block is examined; if it lacks the
        ' matching-table class the function returns False even when a later table carries it. The
        ' quote class accepts single or double quotes.
        If Not tableOpenMatch.Success OrElse Not Regex.IsMatch(tableOpenMatch.Value, "\bclass\s*=\s*['""'][^'""']*\bqp-question-bank-matching-table\b[^'""']*['""']", RegexOptions.IgnoreCase) Then
            Return False
        End If

        ' The close tag is searched only after the opening tag, so its Index is relative to that
        ' substring and has to be offset when computing tableEnd.
        Dim tableCloseMatch As Match = Regex.Match(blockHtml.Substring(tableOpenMatch.Index + tableOpenMatch.Length), "</table\s*>", RegexOptions.IgnoreCase)
        If Not tableCloseMatch.Success Then Return False

        Dim tableStart As Integer = tableOpenMatch.Index
        ' Example: an opening tag at 10 with length 50, and a closing tag found at 200 in the
        ' substring with length 8, give tableEnd 10 + 50 + 200 + 8 = 268, the index just past the
        ' closing tag.
        Dim tableEnd As Integer = tableOpenMatch.Index + tableOpenMatch.Length + tableCloseMatch.Index + tableCloseMatch.Length
        Dim tableHtml As String = blockHtml.Substring(tableStart, tableEnd - tableStart)
        ' Each row is matched lazily, ending at the first closing tr after its opening tag.
        Dim rows As MatchCollection = Regex.Matches(tableHtml, "<tr\b[^>]*>(?<row>.*?)</tr\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If rows.Count = 0 Then Return False

        Dim rebuilt As New System.Text.StringBuilder(2048)
        ' The output always uses one layout whatever the source order: the B column first, then a
        ' blank answer column, then the A column, with headers numbered 3, 2, 1 from left to right
        ' under an explicit left-to-right direction.
        rebuilt.AppendLine("<table class=""qp-question-bank-matching-table"" dir=""ltr"">")
        rebuilt.AppendLine("<colgroup><col class=""qp-question-bank-matching-col-b""/><col class=""qp-question-bank-matching-col-answer""/><col class=""qp-question-bank-matching-col-a""/></colgroup>")
        rebuilt.AppendLine("<thead><tr><th scope=""col""><span dir=""ltr"" class=""qp-question-bank-matching-column-number"" data-column-number=""3"">3</span></th><th scope=""col""><span dir=""ltr"" class=""qp-question-bank-matching-column-number"" data-column-number=""2"">2</span></th><th scope=""col""><span dir=""ltr"" class=""qp-question-bank-matching-column-number"" data-column-number=""1"">1</span></th></tr></thead><tbody>")

        Dim normalizedRowCount As Integer = 0
        Dim hasVisibleMatchingText As Boolean = False
        For Each rowMatch As Match In rows
            Dim rowHtml As String = rowMatch.Groups("row").Value
            ' Header rows are dropped because the header above is generated anew.
            If Regex.IsMatch(rowHtml, "<th\b", RegexOptions.IgnoreCase) Then Continue For

            Dim cells As MatchCollection = Regex.Matches(rowHtml, "<td\b(?<attributes>[^>]*)>(?<content>.*?)</td\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If cells.Count = 0 Then Continue For

            ' Cells are identified by marker classes first. The tests look at the whole attribute
            ' text, and the word boundaries keep matching-a from matching inside matching-answer.
            Dim aCellIndex As Integer = -1
            Dim answerCellIndex As Integer = -1
            Dim bCellIndex As Integer = -1
            For cellIndex As Integer = 0 To cells.Count - 1
                Dim cellAttributes As String = cells(cellIndex).Groups("attributes").Value
                If Regex.IsMatch(cellAttributes, "\bqp-question-bank-matching-a\b", RegexOptions.IgnoreCase) Then
                    aCellIndex = cellIndex
                ElseIf Regex.IsMatch(cellAttributes, "\bqp-question-bank-matching-answer\b", RegexOptions.IgnoreCase) Then
                    answerCellIndex = cellIndex
                ElseIf Regex.IsMatch(cellAttributes, "\bqp-question-bank-matching-b\b", RegexOptions.IgnoreCase) Then
                    bCellIndex = cellIndex
                End If
            Next

            ' Fallback when markers are absent: B is the first cell, and A is the third cell when
            ' there are three or more, or the second when there are two. A single unmarked cell
            ' leaves A unresolved, and the next check skips the row.
            If bCellIndex < 0 Then bCellIndex = 0
            If aCellIndex < 0 Then
                If cells.Count >= 3 Then
                    aCellIndex = 2
                    If answerCellIndex < 0 Then answerCellIndex = 1
                ElseIf cells.Count >= 2 Then
                    aCellIndex = 1
                End If
            End If
            If aCellIndex < 0 OrElse bCellIndex < 0 OrElse aCellIndex >= cells.Count OrElse bCellIndex >= cells.Count Then Continue For

            Dim aText As String = LegacyMatchingCellText(cells(aCellIndex).Groups("content").Value)
            Dim bText As String = LegacyMatchingCellText(cells(bCellIndex).Groups("content").Value)
            ' One non-empty A or B cell in any row is enough for the table to count as having
            ' visible text.
            If aText.Length > 0 OrElse bText.Length > 0 Then hasVisibleMatchingText = True

            ' Only the part number and correct-answer attributes are carried over from the B cell,
            ' and only the option number and code from the A cell; all other attributes and the
            ' original answer cell's content are discarded.
            rebuilt.Append("<tr><td class=""qp-question-bank-matching-b""")
            AppendStoredMatchingAttribute(rebuilt, "data-part-number", GetStoredHtmlAttribute(cells(bCellIndex).Groups("attributes").Value, "data-part-number"))
            AppendStoredMatchingAttribute(rebuilt, "data-correct-answer-code", GetStoredHtmlAttribute(cells(bCellIndex).Groups("attributes").Value, "data-correct-answer-code"))
            AppendStoredMatchingAttribute(rebuilt, "data-correct-answer-text", GetStoredHtmlAttribute(cells(bCellIndex).Groups("attributes").Value, "data-correct-answer-text"))
            rebuilt.Append(">")
            rebuilt.Append(EncodeMatchingCellText(bText))
            rebuilt.Append("</td><td class=""qp-question-bank-matching-answer"" aria-label=""Student answer"">&nbsp;</td><td class=""qp-question-bank-matching-a""")
            AppendStoredMatchingAttribute(rebuilt, "data-option-number", GetStoredHtmlAttribute(cells(aCellIndex).Groups("attributes").Value, "data-option-number"))
            AppendStoredMatchingAttribute(rebuilt, "data-option-code", GetStoredHtmlAttribute(cells(aCellIndex).Groups("attributes").Value, "data-option-code"))
            rebuilt.Append(">")
            rebuilt.Append(EncodeMatchingCellText(aText))
            rebuilt.AppendLine("</td></tr>")
            normalizedRowCount += 1
        Next

        ' Returning here leaves rebuiltBlock as Nothing, so the caller gets no replacement HTML.
        If normalizedRowCount = 0 OrElse Not hasVisibleMatchingText Then Return False

        rebuilt.AppendLine("</tbody></table>")
        ' Text before and after the table is kept unchanged.
        rebuiltBlock = blockHtml.Substring(0, tableStart) & rebuilt.ToString() & blockHtml.Substring(tableEnd)
        Return True
    End Function

    ''' <summary>
    ''' Returns the decoded value of the first occurrence of the attribute, or an empty string for
    ''' blank inputs or no match. The value ends at the first quote of either kind. When a whole
    ''' block is passed in, the first match anywhere in it wins.
    ''' </summary>
    Private Shared Function GetStoredHtmlAttribute(attributes As String, attributeName As String) As String
        If String.IsNullOrWhiteSpace(attributes) OrElse String.IsNullOrWhiteSpace(attributeName) Then Return String.Empty

        Dim attributeMatch As Match = Regex.Match(attributes, "\b" & Regex.Escape(attributeName) & "\s*=\s*['""](?<value>[^'""']*)['""]", RegexOptions.IgnoreCase)
        If Not attributeMatch.Success Then Return String.Empty

        Return Net.WebUtility.HtmlDecode(attributeMatch.Groups("value").Value)
    End Function

    Private Shared Sub AppendStoredMatchingAttribute(result As System.Text.StringBuilder, attributeName As String, attributeValue As String)
        ' Blank or whitespace-only values produce no attribute at all, so empty source attributes
        ' vanish from the rebuilt cell.
        If String.IsNullOrWhiteSpace(attributeValue) Then Return

        result.Append(" ")
        result.Append(attributeName)
        result.Append("=")
        result.Append(""""c)
        result.Append(Net.WebUtility.HtmlEncode(attributeValue))
        result.Append(""""c)
    End Sub

    ''' <summary>
    ''' Converts cell HTML to plain text: br tags become newlines, closing span, div, p and li tags
    ''' become spaces so adjacent blocks don't run together, and other tags are removed. Entities
    ''' are decoded only after tag removal, so encoded angle brackets survive as text. Non-breaking
    ''' spaces become ordinary spaces before trimming; e.g. "A&lt;br/&gt;B&amp;nbsp;&lt;/p&gt;"
    ''' yields "A", a newline, "B".
    ''' </summary>
    Private Shared Function LegacyMatchingCellText(cellHtml As String) As String
        Return Net.WebUtility.HtmlDecode(
            Regex.Replace(
                Regex.Replace(
                    Regex.Replace(If(cellHtml, String.Empty), "<br\s*/?>", Environment.NewLine, RegexOptions.IgnoreCase),
                    "</(span|div|p|li)\s*>", " ", RegexOptions.IgnoreCase),
                "<[^>]+>", String.Empty)) _
            .Replace(ChrW(160), " "c) _
            .Trim()
    End Function

    ''' <summary>
    ''' Reverses the text extraction: encodes the text, then turns each line break into br. CRLF is
    ''' replaced first so a Windows line break yields one br rather than two.
    ''' </summary>
    Private Shared Function EncodeMatchingCellText(value As String) As String
        Return Net.WebUtility.HtmlEncode(If(value, String.Empty)) _
            .Replace(vbCrLf, "<br>") _
            .Replace(vbLf, "<br>") _
            .Replace(vbCr, "<br>")
    End Function

    ''' <summary>
    ''' Reads the first data-source-question-id whose quoted value is all digits; a digit run too
    ''' large for Integer fails the parse and returns False.
    ''' </summary>
    Private Shared Function TryGetQuestionBankIdFromMatchingBlock(blockHtml As String, ByRef questionId As Integer) As Boolean
        questionId = 0
        Dim match As Match = Regex.Match(blockHtml, "data-source-question-id\s*=\s*[""'](?<id>\d+)[""']", RegexOptions.IgnoreCase)
        If Not match.Success Then Return False

        Return Integer.TryParse(match.Groups("id").Value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, questionId)
    End Function

    Private Shared Function TryGetQuestionBankNumberFromMatchingBlock(blockHtml As String, ByRef bankQuestionNumber As Integer) As Boolean
        bankQuestionNumber = 0

        ' The explicit attribute wins when it parses to a positive number; otherwise the visible
        ' number element is tried.
        If Integer.TryParse(GetStoredHtmlAttribute(blockHtml, "data-bank-question-number"), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, bankQuestionNumber) AndAlso bankQuestionNumber > 0 Then
            Return True
        End If

        ' The element's content is taken only up to the first closing tag of any kind after its
        ' opening tag.
        Dim numberMatch As Match = Regex.Match(blockHtml,
                                               "<[^>]*\bclass\s*=\s*['""'][^'""']*\bqp-question-bank-number\b[^'""']*['""'][^>]*>(?<content>.*?)</[^>]+>",
                                               RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If numberMatch.Success Then
            ' Takes the first run of digits from the element's text, e.g. "Q 12." yields 12; a
            ' value of zero returns False.
            Dim numberText As Match = Regex.Match(LegacyMatchingCellText(numberMatch.Groups("content").Value), "\d+")
            If numberText.Success AndAlso Integer.TryParse(numberText.Value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, bankQuestionNumber) Then
                Return bankQuestionNumber > 0
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the plain text of the first element with the stem class, up to the first closing tag
    ''' after it, or an empty string when there is none.
    ''' </summary>
    Private Shared Function GetStoredMatchingQuestionText(blockHtml As String) As String
        Dim questionMatch As Match = Regex.Match(blockHtml,
                                                 "<[^>]*\bclass\s*=\s*['""'][^'""']*\bqp-question-bank-stem\b[^'""']*['""'][^>]*>(?<content>.*?)</[^>]+>",
                                                 RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not questionMatch.Success Then Return String.Empty

        Return LegacyMatchingCellText(questionMatch.Groups("content").Value)
    End Function

End Class
