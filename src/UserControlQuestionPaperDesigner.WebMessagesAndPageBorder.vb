' Handles JSON messages posted by the WebView2 page editor, builds page-border markup, and
' rewrites matching-question blocks in stored page HTML. CoreWebView2_WebMessageReceived reads the
' "type" string and sends each message to one branch. Each branch updates shared partial-class
' state: the current page index, page HTML in DocumentModelValue, undo history, the line,
' text-object and text-frame mode flags, line-snap state, and toolbox placement. The border
' helpers turn QuestionPaperPageBorderSettings into one absolutely inset div per border line.
' NormalizeLegacyMatchingQuestionBlocks finds each qp-question-bank-block div by depth-counting
' div tags, re-renders matching blocks from the question bank, and splices the result back in.
Imports System.Globalization
Imports System.Media
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' The three toolbox buttons whose active look follows the lineDrawMode, textObjectAddMode and
    ''' textFrameDrawMode messages from the page.
    ''' </summary>
    Private ReadOnly ToolboxTextFrameButton As Button
    Private ReadOnly ToolboxTextObjectButton As Button
    Private ReadOnly ToolboxLineButton As Button
    ''' <summary>
    ''' Zero-based index into DocumentModelValue.Pages. Both the selectPage and editorOverflow
    ''' branches keep it inside the page range when they set it.
    ''' </summary>
    Private CurrentPageIndexValue As Integer

    ' ── WebView2 message router ───────────────────────────────────────────────
    Private Sub CoreWebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' A Nothing argument is ignored. Every later step reads e.WebMessageAsJson.
        If e Is Nothing Then Return

        ' A JsonException from parsing, or an InvalidOperationException from GetString, GetInt32
        ' or GetBoolean on the wrong value kind, is caught below and the rest of the message is
        ' dropped. Anything a branch changed before the throw stays changed.
        Try
            ' The JsonDocument is disposed at End Using. root and every JsonElement handed to the
            ' helper methods must not be used after this block.
            Using doc = JsonDocument.Parse(e.WebMessageAsJson)
                Dim root = doc.RootElement

                Dim typeProp As JsonElement
                If Not root.TryGetProperty("type", typeProp) Then Return
                ' A JSON null "type" leaves msgType as Nothing. Nothing matches no branch, and the
                ' final Else also requires "toolbarPlacement", so the message does nothing.
                Dim msgType As String = Convert.ToString(typeProp.GetString(), CultureInfo.InvariantCulture)

                ' A page click only changes selection. An index outside the pages is ignored, so
                ' CurrentPageIndexValue stays valid.
                If String.Equals(msgType, "selectPage", StringComparison.Ordinal) Then
                    Dim pageIdxProp As JsonElement
                    If root.TryGetProperty("pageIndex", pageIdxProp) Then
                        Dim idx = pageIdxProp.GetInt32()
                        If idx >= 0 AndAlso idx < DocumentModelValue.Pages.Count Then
                            CurrentPageIndexValue = idx
                            RefreshPageSelection()
                            UpdatePageCommandStates()
                            UpdatePageStatus()
                            ' Called last, after the selection, command states and status already
                            ' reflect the new page.
                            UpdateQuestionPaperHistoryNavigationBaseline()
                        End If
                    End If

                ElseIf String.Equals(msgType, "editorChanged", StringComparison.Ordinal) Then
                    Dim pageIdxProp As JsonElement
                    Dim htmlProp As JsonElement
                    If root.TryGetProperty("pageIndex", pageIdxProp) AndAlso
                       root.TryGetProperty("html", htmlProp) Then
                        Dim idx = pageIdxProp.GetInt32()
                        If idx >= 0 AndAlso idx < DocumentModelValue.Pages.Count Then
                            ' The editor reports the full HTML of one page. A JSON null becomes an
                            ' empty page body rather than Nothing.
                            DocumentModelValue.Pages(idx).EditorHtml = If(htmlProp.GetString(), String.Empty)
                            ' The default label is replaced only when historyDescription is a JSON
                            ' string. A JSON null keeps the default.
                            Dim historyDescription = "Edit question paper"
                            Dim historyDescriptionProp As JsonElement
                            If root.TryGetProperty("historyDescription", historyDescriptionProp) AndAlso
                               historyDescriptionProp.ValueKind = JsonValueKind.String Then
                                historyDescription = If(historyDescriptionProp.GetString(), historyDescription)
                            End If
                            ' An empty key is passed when the page sends no string
                            ' historyMergeKey. RecordQuestionPaperHistory receives both values
                            ' together.
                            Dim historyMergeKey = String.Empty
                            Dim historyMergeProp As JsonElement
                            If root.TryGetProperty("historyMergeKey", historyMergeProp) AndAlso
                               historyMergeProp.ValueKind = JsonValueKind.String Then
                                historyMergeKey = If(historyMergeProp.GetString(), String.Empty)
                            End If
                            ' History is recorded only after the model holds the new HTML, and the
                            ' bubble-picker refresh is queued after that.
                            RecordQuestionPaperHistory(historyDescription, historyMergeKey, False)
                            QueueTrueFalseBubblePickerRefresh()
                        End If
                    End If

                ElseIf String.Equals(msgType, "editorOverflow", StringComparison.Ordinal) Then
                    ' Replace the entire pages array
                    Dim pagesProp As JsonElement
                    ' Overflow means the editor reflowed content across pages, so the whole pages
                    ' array replaces the document's pages.
                    If root.TryGetProperty("pages", pagesProp) AndAlso
                       pagesProp.ValueKind = JsonValueKind.Array Then

                        ' A non-string array entry becomes an empty page instead of being dropped,
                        ' so the page count always equals the array length.
                        Dim pageMarkup As New List(Of String)
                        For Each elem As JsonElement In pagesProp.EnumerateArray()
                            If elem.ValueKind = JsonValueKind.String Then
                                pageMarkup.Add(If(elem.GetString(), String.Empty))
                            Else
                                pageMarkup.Add(String.Empty)
                            End If
                        Next

                        ' An empty array is ignored, so this message can never clear every page.
                        If pageMarkup.Count > 0 Then
                            ' The current page is the fallback target. pageIndex is read only when
                            ' it is a JSON number.
                            Dim targetPage As Integer = CurrentPageIndexValue
                            Dim pageIdxProp As JsonElement
                            If root.TryGetProperty("pageIndex", pageIdxProp) AndAlso
                               pageIdxProp.ValueKind = JsonValueKind.Number Then
                                targetPage = pageIdxProp.GetInt32()
                            End If

                            DocumentModelValue.RestorePagesFromHistory(pageMarkup)
                            ' Clamps the target into the new page range. With 3 pages, a target of
                            ' 5 gives 2 and a target of -1 gives 0. With no pages, Min gives -1
                            ' and Max then gives 0.
                            CurrentPageIndexValue = Math.Max(0, Math.Min(targetPage, DocumentModelValue.Pages.Count - 1))
                            RefreshPageList()
                            UpdatePageCommandStates()
                            UpdatePageStatus()
                            ' Overflow history entries default to "Typing" rather than the "Edit
                            ' question paper" label used by editorChanged.
                            Dim historyDescription = "Typing"
                            Dim historyDescriptionProp As JsonElement
                            If root.TryGetProperty("historyDescription", historyDescriptionProp) AndAlso
                               historyDescriptionProp.ValueKind = JsonValueKind.String Then
                                historyDescription = If(historyDescriptionProp.GetString(), historyDescription)
                            End If
                            Dim historyMergeKey = String.Empty
                            Dim historyMergeProp As JsonElement
                            If root.TryGetProperty("historyMergeKey", historyMergeProp) AndAlso
                               historyMergeProp.ValueKind = JsonValueKind.String Then
                                historyMergeKey = If(historyMergeProp.GetString(), String.Empty)
                            End If
                            RecordQuestionPaperHistory(historyDescription, historyMergeKey, False)
                            QueueTrueFalseBubblePickerRefresh()
                        End If
                    End If

                ElseIf String.Equals(msgType, "historyCommand", StringComparison.Ordinal) Then
                    Dim commandProp As JsonElement
                    If root.TryGetProperty("command", commandProp) AndAlso
                       commandProp.ValueKind = JsonValueKind.String Then
                        ' Only "undo" and "redo" act, in any letter case, and each moves one step.
                        ' Any other command, or a non-string command, is ignored.
                        Dim command = If(commandProp.GetString(), String.Empty)
                        If String.Equals(command, "undo", StringComparison.OrdinalIgnoreCase) Then
                            Undo(1)
                        ElseIf String.Equals(command, "redo", StringComparison.OrdinalIgnoreCase) Then
                            Redo(1)
                        End If
                    End If

                ElseIf String.Equals(msgType, "toolbarState", StringComparison.Ordinal) Then
                    Dim dirProp As JsonElement
                    Dim alignProp As JsonElement
                    If root.TryGetProperty("direction", dirProp) AndAlso
                       root.TryGetProperty("alignment", alignProp) Then
                        ' Both values are lowercased, so "RTL" or "Center" still match. A JSON
                        ' null becomes an empty string and falls to the defaults below.
                        Dim dirStr = If(dirProp.GetString(), String.Empty).ToLowerInvariant()
                        Dim alignStr = If(alignProp.GetString(), String.Empty).ToLowerInvariant()
                        ' Any direction other than rtl or ltr maps to Auto.
                        Dim direction = QuestionPaperTextDirection.Auto
                        Select Case dirStr
                            Case "rtl"
                                direction = QuestionPaperTextDirection.Rtl
                            Case "ltr"
                                direction = QuestionPaperTextDirection.Ltr
                        End Select
                        ' Any alignment other than left, center or justify maps to Right.
                        Dim alignment = QuestionPaperTextAlignment.Right
                        Select Case alignStr
                            Case "left"
                                alignment = QuestionPaperTextAlignment.Left
                            Case "center"
                                alignment = QuestionPaperTextAlignment.Center
                            Case "justify"
                                alignment = QuestionPaperTextAlignment.Justify
                        End Select
                        UpdateFloatingTextToolboxVisualState(direction, alignment)
                    End If

                ElseIf String.Equals(msgType, "textSelectionContextMenu", StringComparison.Ordinal) Then
                    ' The helper receives root itself, so it can only read the message while this
                    ' Using block is still open.
                    ShowTextSelectionContextMenuFromMessage(root)

                ElseIf String.Equals(msgType, "textSelectionContextMenuDismiss", StringComparison.Ordinal) Then
                    ' Closes the native menu only when it exists, is not disposed and is currently
                    ' shown. Otherwise the dismiss message does nothing.
                    If TextSelectionContextMenu IsNot Nothing AndAlso
                       Not TextSelectionContextMenu.IsDisposed AndAlso
                       TextSelectionContextMenu.Visible Then
                        TextSelectionContextMenu.Close()
                    End If

                ElseIf String.Equals(msgType, "textFormatInspector", StringComparison.Ordinal) Then
                    UpdateNativeTextFormatInspectorFromMessage(root)

                ElseIf String.Equals(msgType, "textFrameInspector", StringComparison.Ordinal) Then
                    UpdateNativeTextFrameInspectorFromMessage(root)

                ElseIf String.Equals(msgType, "trueFalseBubbleSelected", StringComparison.Ordinal) OrElse
                       String.Equals(msgType, "trueFalseBubbleAutoSelected", StringComparison.Ordinal) Then
                    ' ── True/False Bubble toggle ──────────────────────────────────
                    Dim bubIdProp As JsonElement
                    ' An auto-selected bubble shares the manual path but never beeps.
                    Dim isAutoSelected As Boolean = String.Equals(msgType, "trueFalseBubbleAutoSelected", StringComparison.Ordinal)
                    If root.TryGetProperty("bubbleId", bubIdProp) AndAlso
                       bubIdProp.ValueKind = JsonValueKind.String Then
                        Dim omrPageDesigner As UserControlOMRPageDesigner = ResolveAnswerSheetPageDesigner()
                        Dim bubbleId As String = If(bubIdProp.GetString(), String.Empty)
                        ' Beeps when no answer-sheet designer is found or it reports no correction
                        ' was created, but only for a manual selection.
                        If (omrPageDesigner Is Nothing OrElse
                            Not omrPageDesigner.CreatePersistentPinkCorrectionFromBubbleId(bubbleId)) AndAlso
                           Not isAutoSelected Then
                            SystemSounds.Beep.Play()
                        End If
                    End If

                ElseIf String.Equals(msgType, "trueFalseBubbleAutoSelectedBatch", StringComparison.Ordinal) Then
                    Dim bubIdsProp As JsonElement
                    If root.TryGetProperty("bubbleIds", bubIdsProp) AndAlso
                       bubIdsProp.ValueKind = JsonValueKind.Array Then
                        ' Non-string entries and ids that are blank after trimming are skipped, so
                        ' only usable ids reach the designer.
                        Dim bubbleIds As New List(Of String)
                        For Each bubIdElement As JsonElement In bubIdsProp.EnumerateArray()
                            If bubIdElement.ValueKind = JsonValueKind.String Then
                                Dim bubbleId = If(bubIdElement.GetString(), String.Empty).Trim()
                                If bubbleId.Length > 0 Then
                                    bubbleIds.Add(bubbleId)
                                End If
                            End If
                        Next
                        ' When no answer-sheet designer is found, the whole batch is ignored.
                        ' Otherwise corrections are created first, then score rows are linked from
                        ' the same message.
                        Dim omrPageDesigner As UserControlOMRPageDesigner = ResolveAnswerSheetPageDesigner()
                        If omrPageDesigner IsNot Nothing Then
                            omrPageDesigner.CreatePersistentPinkCorrectionsFromBubbleIds(bubbleIds, Nothing)
                            omrPageDesigner.LinkQuestionBankScoreRowsFromAutomation(root)
                        End If
                    End If

                ElseIf String.Equals(msgType, "questionBankScoreLinks", StringComparison.Ordinal) Then
                    ' Score links reuse the same designer lookup and are skipped silently when
                    ' none is found.
                    Dim omrPageDesigner As UserControlOMRPageDesigner = ResolveAnswerSheetPageDesigner()
                    If omrPageDesigner IsNot Nothing Then
                        omrPageDesigner.LinkQuestionBankScoreRowsFromAutomation(root)
                    End If

                ElseIf String.Equals(msgType, "lineInspector", StringComparison.Ordinal) Then
                    UpdateNativeLineInspectorFromMessage(root)

                ElseIf String.Equals(msgType, "lineDrawMode", StringComparison.Ordinal) Then
                    ' ── Line drawing mode state ──────────────────────────────────
                    Dim lineModeProp As JsonElement
                    If root.TryGetProperty("active", lineModeProp) Then
                        ' A non-boolean "active" throws InvalidOperationException before
                        ' assignment, so the flag and the button keep their old state.
                        LineDrawModeActiveValue = lineModeProp.GetBoolean()
                        ApplyTextToolboxButtonActiveVisual(ToolboxLineButton, LineDrawModeActiveValue)
                    End If

                ElseIf String.Equals(msgType, "lineSnapState", StringComparison.Ordinal) Then
                    Dim snapEnabledProp As JsonElement
                    Dim snapAltDownProp As JsonElement
                    ' Either property may be missing. The snap button is repainted only when at
                    ' least one value actually changed.
                    Dim snapStateChanged As Boolean = False
                    If root.TryGetProperty("enabled", snapEnabledProp) Then
                        Dim enabledValue As Boolean = snapEnabledProp.GetBoolean()
                        If LineSnapEnabledValue <> enabledValue Then
                            LineSnapEnabledValue = enabledValue
                            snapStateChanged = True
                        End If
                    End If
                    If root.TryGetProperty("altDown", snapAltDownProp) Then
                        Dim altDownValue As Boolean = snapAltDownProp.GetBoolean()
                        If LineSnapAltPhysicalDown <> altDownValue Then
                            LineSnapAltPhysicalDown = altDownValue
                            snapStateChanged = True
                        End If
                    End If
                    If snapStateChanged Then
                        ApplyQuestionPaperLineSnapButtonVisual()
                    End If

                ElseIf String.Equals(msgType, "textObjectAddMode", StringComparison.Ordinal) Then
                    ' ── Text object add mode state ───────────────────────────────
                    Dim addModeProp As JsonElement
                    If root.TryGetProperty("active", addModeProp) Then
                        ' Mirrors the page's text-object add mode onto the toolbox button.
                        TextObjectAddModeActiveValue = addModeProp.GetBoolean()
                        ApplyTextToolboxButtonActiveVisual(ToolboxTextObjectButton, TextObjectAddModeActiveValue)
                    End If

                ElseIf String.Equals(msgType, "textFrameDrawMode", StringComparison.Ordinal) Then
                    ' ── Text frame drawing mode state ────────────────────────────
                    Dim drawModeProp As JsonElement
                    If root.TryGetProperty("active", drawModeProp) Then
                        ' Mirrors the page's text-frame draw mode onto the toolbox button.
                        TextFrameDrawModeActiveValue = drawModeProp.GetBoolean()
                        ApplyTextToolboxButtonActiveVisual(ToolboxTextFrameButton, TextFrameDrawModeActiveValue)
                    End If

                Else
                    Dim dockProp As JsonElement
                    Dim orientationProp As JsonElement
                    Dim leftProp As JsonElement
                    Dim topProp As JsonElement
                    ' Placement needs all four properties. If any is missing, or the type is
                    ' unknown, the message is ignored.
                    If String.Equals(msgType, "toolbarPlacement", StringComparison.Ordinal) AndAlso
                       root.TryGetProperty("dock", dockProp) AndAlso
                       root.TryGetProperty("orientation", orientationProp) AndAlso
                       root.TryGetProperty("left", leftProp) AndAlso
                       root.TryGetProperty("top", topProp) Then
                        Dim dockText = dockProp.GetString()
                        If dockText Is Nothing Then dockText = String.Empty
                        Dim orientationText = If(orientationProp.GetString(), String.Empty)

                        ' Dock names match in any case. Anything unrecognised, including an empty
                        ' value, means Floating.
                        Select Case dockText.ToLowerInvariant()
                            Case "top"
                                ToolboxDockStateValue = QuestionPaperToolboxDockState.Top
                            Case "bottom"
                                ToolboxDockStateValue = QuestionPaperToolboxDockState.Bottom
                            Case "left"
                                ToolboxDockStateValue = QuestionPaperToolboxDockState.Left
                            Case "right"
                                ToolboxDockStateValue = QuestionPaperToolboxDockState.Right
                            Case Else
                                ToolboxDockStateValue = QuestionPaperToolboxDockState.Floating
                        End Select

                        ' Only "vertical", in any case, gives a vertical toolbox. Every other
                        ' value is Horizontal.
                        If String.Equals(orientationText, "vertical", StringComparison.OrdinalIgnoreCase) Then
                            ToolboxOrientationValue = QuestionPaperToolboxOrientation.Vertical
                        Else
                            ToolboxOrientationValue = QuestionPaperToolboxOrientation.Horizontal
                        End If

                        ' Negative coordinates are clamped, so a left of -20 is stored as 0.
                        ToolboxLeftValue = Math.Max(0, leftProp.GetInt32())
                        ToolboxTopValue = Math.Max(0, topProp.GetInt32())
                        ' Set only after the dock, orientation and coordinates are all stored from
                        ' this message.
                        HasCustomToolboxPlacement = True
                    End If
                End If
            End Using
        Catch ex As JsonException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Negative values become 0. At most three decimals are kept, with an invariant decimal point,
    ''' so 12.34567 gives "12.346mm", 15 gives "15mm" and -2 gives "0mm".
    ''' </summary>
    Private Shared Function PageBorderMillimetresToCss(value As Double) As String
        Return Math.Max(0R, value).ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "mm"
    End Function

    ''' <summary>
    ''' Returns a CSS inset value. Null settings give 15mm on every side. A side list that is
    ''' missing or has fewer than four items collapses to the single GetContentInsetMm value. Four
    ''' items are written in list order, which CSS reads as top, right, bottom, left.
    ''' </summary>
    Private Shared Function PageBorderContentInsetToCss(settings As QuestionPaperPageBorderSettings) As String
        If settings Is Nothing Then
            Return PageBorderMillimetresToCss(15) & " " & PageBorderMillimetresToCss(15) & " " & PageBorderMillimetresToCss(15) & " " & PageBorderMillimetresToCss(15)
        End If

        Dim sides = settings.GetContentInsetSidesMm()
        If sides Is Nothing OrElse sides.Count < 4 Then
            Return PageBorderMillimetresToCss(settings.GetContentInsetMm())
        End If

        Return PageBorderMillimetresToCss(sides(0)) & " " & PageBorderMillimetresToCss(sides(1)) & " " &
               PageBorderMillimetresToCss(sides(2)) & " " & PageBorderMillimetresToCss(sides(3))
    End Function

    ''' <summary>
    ''' Alpha is dropped and each channel is written as two hex digits, so R=255, G=0, B=128 gives
    ''' "#FF0080".
    ''' </summary>
    Private Shared Function PageBorderColorToCss(value As Color) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B)
    End Function

    ''' <summary>
    ''' Returns an empty string when there are no settings or the border is hidden. Otherwise it
    ''' emits one div per line width, each inset further from the page edge than the one before.
    ''' </summary>
    Private Shared Function BuildPageBorderHtml(settings As QuestionPaperPageBorderSettings) As String
        If settings Is Nothing OrElse Not settings.IsVisible Then
            Return String.Empty
        End If

        ' Any style other than Dotted or Dashed is drawn as solid.
        Dim sideForCss = "solid"
        Select Case settings.Style
            Case QuestionPaperPageBorderStyle.Dotted
                sideForCss = "dotted"
            Case QuestionPaperPageBorderStyle.Dashed
                sideForCss = "dashed"
        End Select

        Dim borderColorText = PageBorderColorToCss(settings.BorderColor)
        Dim distanceFromPageEdgeMm = settings.GetSafePageBorderDistanceMm()
        Dim widths = settings.GetLineWidthsMm()
        Dim html As New StringBuilder(512)

        ' Example: a distance of 10, widths [0.5, 0.25] and a gap of 1 give an inset of 10mm for
        ' the first line and 10+0.5+1 = 11.5mm for the second.
        For index = 0 To widths.Count - 1
            ' Zero or negative widths are raised to 0.05mm, so every listed line still draws.
            Dim widthMm = Math.Max(0.05R, widths(index))
            html.Append("<div class=""question-page-border-line"" aria-hidden=""true"" style=""inset:")
            html.Append(PageBorderMillimetresToCss(distanceFromPageEdgeMm))
            html.Append(";border:")
            html.Append(PageBorderMillimetresToCss(widthMm))
            html.Append(" ")
            html.Append(sideForCss)
            html.Append(" ")
            html.Append(borderColorText)
            html.AppendLine(";""></div>")
            distanceFromPageEdgeMm += widthMm
            ' The gap is added only between lines, never after the last one.
            If index < widths.Count - 1 Then
                distanceFromPageEdgeMm += Math.Max(0R, settings.BorderGapMm)
            End If
        Next

        Return html.ToString()
    End Function

    ''' <summary>
    ''' Returns the input unchanged when it is blank, has no question-bank block class text, fails
    ''' to match, or needs no replacement.
    ''' </summary>
    Private Shared Function NormalizeLegacyMatchingQuestionBlocks(html As String) As String
        If String.IsNullOrWhiteSpace(html) Then
            Return html
        End If

        If html.IndexOf("qp-question-bank-block", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return html
        End If

        Dim divMatches As MatchCollection
        Try
            ' Collects opening and closing div tags in document order. Tag pairing is later worked
            ' out from this flat list by depth counting.
            divMatches = Regex.Matches(
                html,
                "</?div\b[^>]*>",
                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Catch ex As ArgumentException
            Return html
        End Try

        If divMatches.Count = 0 Then
            Return html
        End If

        ' copyIndex marks the start of source text not yet copied. replaced lets the original
        ' string be returned when nothing was rewritten.
        Dim output As New StringBuilder(html.Length)
        Dim copyIndex As Integer = 0
        Dim divIndex = 0
        Dim replaced As Boolean = False
        Dim index As Integer
        Dim sourceQuestionBankId As Integer

        While divIndex < divMatches.Count
            Dim openingMatch = divMatches(divIndex)
            ' Skips closing tags and divs that lack the whole qp-question-bank-block class token.
            If Not IsOpeningDivTag(openingMatch.Value) OrElse
               Not IsMatchingQuestionBlockOpeningTag(openingMatch.Value) Then
                divIndex += 1
                Continue While
            End If

            Dim closingIndex = FindMatchingDivEndTagIndex(divMatches, divIndex)
            ' An unbalanced block is skipped one tag at a time, so its inner divs are still
            ' checked.
            If closingIndex < 0 Then
                divIndex += 1
                Continue While
            End If

            Dim closingMatch = divMatches(closingIndex)
            Dim blockStart = openingMatch.Index
            Dim blockEnd = closingMatch.Index + closingMatch.Length
            Dim blockHtml = html.Substring(blockStart, blockEnd - blockStart)
            Dim replacementHtml As String = Nothing
            ' Only blocks that contain a matching table are rewritten. Other question-bank blocks
            ' are copied as they are.
            If blockHtml.IndexOf("qp-question-bank-matching-table", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim sourceQuestionUid As String = GetStoredHtmlAttribute(blockHtml, "data-source-question-uid")
                Dim questionText As String = GetStoredMatchingQuestionText(blockHtml)
                Dim reversedText As String = GetStoredHtmlAttribute(blockHtml, "data-matching-reversed")
                ' A missing or blank data-matching-reversed attribute counts as reversed. Only an
                ' explicit non-"true" value turns it off.
                Dim reversed As Boolean = String.IsNullOrWhiteSpace(reversedText) OrElse
                                          String.Equals(reversedText, "true", StringComparison.OrdinalIgnoreCase)
                ' The border is shown only when data-question-border is "true", in any case.
                Dim showBorder As Boolean = String.Equals(GetStoredHtmlAttribute(blockHtml, "data-question-border"), "true", StringComparison.OrdinalIgnoreCase)
                Dim borderColorText As String = GetStoredHtmlAttribute(blockHtml, "data-question-border-color")
                Dim directionText As String = GetStoredHtmlAttribute(blockHtml, "data-question-direction")
                TryGetQuestionBankIdFromMatchingBlock(blockHtml, sourceQuestionBankId)
                TryGetQuestionBankNumberFromMatchingBlock(blockHtml, index)

                ' The repository is queried only when at least one identifying value is present: a
                ' positive id, a uid, a positive number or question text.
                If sourceQuestionBankId > 0 OrElse
                   Not String.IsNullOrWhiteSpace(sourceQuestionUid) OrElse
                   index > 0 OrElse
                   Not String.IsNullOrWhiteSpace(questionText) Then
                    ' Any exception from loading or rendering is swallowed, and replacementHtml
                    ' stays Nothing so the stored-markup rebuild below can run.
                    Try
                        Dim data As QuestionBankRepository.QuestionEditData =
                            QuestionBankRepository.LoadQuestionForDocument(sourceQuestionBankId, sourceQuestionUid, index, questionText)
                        ' A loaded question is used only if its trimmed type code is "Matching"
                        ' and it has at least one option and one non-blank part.
                        If data IsNot Nothing AndAlso
                           String.Equals(If(data.QuestionTypeCode, String.Empty).Trim(), "Matching", StringComparison.OrdinalIgnoreCase) AndAlso
                           HasVisibleMatchingSourceData(data) Then
                            replacementHtml = QuestionPaperQuestionBankHtmlRenderer.BuildHtml(
                                data,
                                reversed,
                                showBorder,
                                borderColorText,
                                directionText,
                                False)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                ' Falls back to rebuilding from the block's own markup only when no fresh render
                ' exists and the block is not already in the current layout. Blocks in the current
                ' layout are left as they are.
                If String.IsNullOrWhiteSpace(replacementHtml) AndAlso
                   Not IsCurrentMatchingQuestionBlock(blockHtml) Then
                    TryRebuildMatchingTableFromStoredHtml(blockHtml, replacementHtml)
                End If
            End If

            If Not String.IsNullOrWhiteSpace(replacementHtml) Then
                ' Copies the untouched text before the block, then the replacement, and moves
                ' copyIndex past the old block.
                output.Append(html.Substring(copyIndex, blockStart - copyIndex))
                output.Append(replacementHtml)
                copyIndex = blockEnd
                replaced = True
            End If

            ' Scanning resumes after the block's closing tag, so divs nested inside a handled
            ' block are never examined.
            divIndex = closingIndex + 1
        End While

        If Not replaced Then
            Return html
        End If

        output.Append(html.Substring(copyIndex))
        Return output.ToString()
    End Function

    Private Shared Function IsOpeningDivTag(tagHtml As String) As Boolean
        ' Anything not starting with "</" counts as opening, including a self-closing "<div/>",
        ' which raises the depth count.
        Return Not tagHtml.TrimStart().StartsWith("</", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Accepts single- or double-quoted class values and needs the whole token. class="x
    ''' qp-question-bank-block" matches, but "qp-question-bank-block-old" does not.
    ''' </summary>
    Private Shared Function IsMatchingQuestionBlockOpeningTag(tagHtml As String) As Boolean
        Dim classMatch = Regex.Match(
            tagHtml,
            "\bclass\s*=\s*['""](?<value>[^'""]*)['""]",
            RegexOptions.IgnoreCase)
        If Not classMatch.Success OrElse
           Not Regex.IsMatch(
                classMatch.Groups("value").Value,
                "(^|\s)qp-question-bank-block(\s|$)",
                RegexOptions.IgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Counts depth from the opening tag. For tags [&lt;div A&gt;, &lt;div&gt;, &lt;/div&gt;,
    ''' &lt;/div&gt;], depth runs 1, 2, 1, 0 and the result is 3. It returns -1 when the block never
    ''' closes.
    ''' </summary>
    Private Shared Function FindMatchingDivEndTagIndex(divTags As MatchCollection, openingTagIndex As Integer) As Integer
        Dim depth As Integer = 0
        For index = openingTagIndex To divTags.Count - 1
            If IsOpeningDivTag(divTags(index).Value) Then
                depth += 1
            Else
                depth -= 1
                If depth = 0 Then
                    Return index
                End If
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' A block is current only if it has all three matching cell classes and dir="ltr", every row
    ''' with td cells has exactly three of them, and at least one answer cell exists. Every answer
    ''' cell must be empty, and at least one A cell and one B cell must hold text.
    ''' </summary>
    Private Shared Function IsCurrentMatchingQuestionBlock(blockHtml As String) As Boolean
        If blockHtml.IndexOf("class=""qp-question-bank-matching-a""", StringComparison.OrdinalIgnoreCase) < 0 OrElse
           blockHtml.IndexOf("class=""qp-question-bank-matching-answer""", StringComparison.OrdinalIgnoreCase) < 0 OrElse
           blockHtml.IndexOf("class=""qp-question-bank-matching-b""", StringComparison.OrdinalIgnoreCase) < 0 OrElse
           blockHtml.IndexOf("dir=""ltr""", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        Dim rowPattern = "<tr\b[^>]*>(?<row>.*?)</tr>"
        For Each rowMatch As Match In Regex.Matches(
            blockHtml,
            rowPattern,
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim cellCount = Regex.Matches(
                rowMatch.Groups("row").Value,
                "<td\b",
                RegexOptions.IgnoreCase).Count
            ' Rows without td cells, such as th-only header rows, are not counted.
            If cellCount > 0 AndAlso cellCount <> 3 Then
                Return False
            End If
        Next

        ' Only double-quoted class attributes are recognised here.
        Dim answerCellPattern = "<td\b[^>]*class=""[^""]*\bqp-question-bank-matching-answer\b[^""]*""[^>]*>(?<content>.*?)</td>"
        Dim answerCellMatches = Regex.Matches(
            blockHtml,
            answerCellPattern,
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If answerCellMatches.Count = 0 Then
            Return False
        End If

        For Each answerMatch As Match In answerCellMatches
            ' Tags are stripped, entities decoded and non-breaking spaces turned into spaces,
            ' so a cell holding only &nbsp; counts as empty. Any answer cell with text marks
            ' the block as not current.
            Dim answerCellText = System.Net.WebUtility.HtmlDecode(
                Regex.Replace(answerMatch.Groups("content").Value, "<[^>]+>", String.Empty)).
                Replace(ChrW(160), " "c).
                Trim()
            If answerCellText.Length > 0 Then
                Return False
            End If
        Next

        Dim hasSourceACell = False
        Dim hasSourceBCell = False
        For Each rowMatch As Match In Regex.Matches(
            blockHtml,
            rowPattern,
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' The class capture allows no spaces, so a cell with several classes does not match
            ' this pattern and cannot mark A or B as present.
            For Each cellMatch As Match In Regex.Matches(
                rowMatch.Groups("row").Value,
                "<td\b[^>]*class=""(?<class>[^"" ]*)""[^>]*>(?<content>.*?)</td>",
                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim classText = cellMatch.Groups("class").Value
                If Regex.IsMatch(classText, "(^|\s)qp-question-bank-matching-answer(\s|$)", RegexOptions.IgnoreCase) Then
                    Continue For
                End If

                Dim cellText = System.Net.WebUtility.HtmlDecode(
                    Regex.Replace(cellMatch.Groups("content").Value, "<[^>]+>", String.Empty)).
                    Replace(ChrW(160), " "c).
                    Trim()
                ' Cells that are empty after tags, entities and non-breaking spaces are removed do
                ' not count as source data.
                If cellText.Length = 0 Then
                    Continue For
                End If

                If Regex.IsMatch(classText, "(^|\s)qp-question-bank-matching-a(\s|$)", RegexOptions.IgnoreCase) Then
                    hasSourceACell = True
                ElseIf Regex.IsMatch(classText, "(^|\s)qp-question-bank-matching-b(\s|$)", RegexOptions.IgnoreCase) Then
                    hasSourceBCell = True
                End If
            Next
        Next

        Return hasSourceACell AndAlso hasSourceBCell
    End Function

    ''' <summary>
    ''' Needs at least one non-null option with text or a code, and at least one non-null part with
    ''' non-blank text. A Nothing list counts as having none.
    ''' </summary>
    Private Shared Function HasVisibleMatchingSourceData(data As QuestionBankRepository.QuestionEditData) As Boolean
        If data Is Nothing Then
            Return False
        End If

        Dim hasAnswerOption = False
        If data.Options IsNot Nothing Then
            For Each optionData As QuestionBankRepository.QuestionOptionData In data.Options
                If optionData Is Nothing Then
                    Continue For
                End If

                If Not String.IsNullOrWhiteSpace(optionData.OptionText) OrElse
                   Not String.IsNullOrWhiteSpace(optionData.OptionCode) Then
                    hasAnswerOption = True
                    Exit For
                End If
            Next
        End If

        Dim hasVisibleSourceData = False
        If data.Parts IsNot Nothing Then
            For Each part As QuestionBankRepository.QuestionPartData In data.Parts
                If part IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(part.PartText) Then
                    hasVisibleSourceData = True
                    Exit For
                End If
            Next
        End If

        Return hasAnswerOption AndAlso hasVisibleSourceData
    End Function

End Class
