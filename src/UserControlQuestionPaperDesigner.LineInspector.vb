' Keeps a native line-style toolbar in step with the line selected inside the embedded web page,
' and derives the answer-sheet bubble grids that the question paper's pages call for. JSON
' messages from the page fill the toolbar controls while LineInspectorSyncing is set, so the
' change handlers do not echo those values back. User edits go out one property at a time through
' ApplySelectedLinePropertyAsync. The line's bounds arrive in page viewport units and are scaled
' to workspace pixels to place the floating host beside the line. A separate strand finds the
' answer-sheet page designer, listens for its surface layout changes and scans every page's
' question-bank blocks into merged bubble-grid requirements.
Imports System.Globalization
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

#Region "Fields"
    ''' <summary>
    ''' Supplies the pages whose EditorHtml is scanned for bubble-grid requirements; when it or its
    ''' Pages is Nothing, the scan returns an empty list.
    ''' </summary>
    Private ReadOnly DocumentModelValue As QuestionPaperDocumentModel
    Private Const TextToolboxGripThickness As Integer = 20
    ''' <summary>
    ''' Toolbar controls filled from page messages and read by the change handlers below; the
    ''' numeric controls' Minimum and Maximum bound every value copied in from a message.
    ''' </summary>
    Private ReadOnly LineInspectorColorButton As ToolStripButton
    Private ReadOnly LineInspectorWidthControl As NumericUpDown
    Private ReadOnly LineInspectorStyleCombo As ToolStripComboBox
    Private ReadOnly LineInspectorTypeCombo As ToolStripComboBox
    Private ReadOnly LineInspectorGapControl As NumericUpDown
    Private ReadOnly LineInspectorStartCapCombo As ToolStripComboBox
    Private ReadOnly LineInspectorEndCapCombo As ToolStripComboBox
    Private ReadOnly LineInspectorOpacityControl As NumericUpDown
#End Region

#Region "Line inspector and automatic bubble grids"
    ''' <summary>
    ''' Applies one inspector message: "visible": false hides the toolbar at once, otherwise present
    ''' properties are copied into the controls, the line bounds are rescaled, and the host is
    ''' positioned and shown.
    ''' </summary>
    Private Sub UpdateNativeLineInspectorFromMessage(root As JsonElement)
        ' The hide path runs before the disposal check, so a hide request is handled even when the
        ' inspector control no longer exists; a missing or true "visible" falls through to the
        ' update.
        If root.TryGetProperty("visible", Nothing) AndAlso Not root.GetProperty("visible").GetBoolean Then
            HideNativeLineInspector()
            Exit Sub
        End If

        If LineInspector Is Nothing OrElse LineInspector.IsDisposed Then Exit Sub

        ' Only one floating inspector is shown at a time, so the text inspectors are closed first.
        HideNativeTextFrameInspector()
        HideNativeTextFormatInspector()

        ' While this flag is True every handler below exits early; the Finally resets it even if a
        ' JSON value of the wrong kind makes GetDouble or GetString throw partway.
        LineInspectorSyncing = True
        Try
            Dim v As JsonElement
            Dim d As JsonElement
            ' An unparsable color keeps the current value, because the current color is passed as
            ' the fallback.
            If root.TryGetProperty("strokeColor", v) Then LineInspectorColorValue = ParseInspectorColor(v.GetString, LineInspectorColorValue)
            ' NumericUpDown.Value throws for values outside Minimum..Maximum, so each numeric
            ' value is passed through ClampDecimal with the control's own limits.
            If root.TryGetProperty("strokeWidth", d) Then LineInspectorWidthControl.Value = ClampDecimal(d.GetDouble, LineInspectorWidthControl.Minimum, LineInspectorWidthControl.Maximum)
            ' A JSON null string yields Nothing, so If() substitutes the default item text for
            ' that combo.
            If root.TryGetProperty("lineStyle", v) Then SetLineInspectorComboValue(LineInspectorStyleCombo, If(v.GetString, "Solid"))
            If root.TryGetProperty("lineType", v) Then SetLineInspectorComboValue(LineInspectorTypeCombo, If(v.GetString, "Single"))
            If root.TryGetProperty("doubleGap", d) Then LineInspectorGapControl.Value = ClampDecimal(d.GetDouble, LineInspectorGapControl.Minimum, LineInspectorGapControl.Maximum)
            If root.TryGetProperty("startCap", v) Then SetLineInspectorComboValue(LineInspectorStartCapCombo, If(v.GetString, "None"))
            If root.TryGetProperty("endCap", v) Then SetLineInspectorComboValue(LineInspectorEndCapCombo, If(v.GetString, "None"))
            If root.TryGetProperty("opacity", d) Then LineInspectorOpacityControl.Value = ClampDecimal(d.GetDouble, LineInspectorOpacityControl.Minimum, LineInspectorOpacityControl.Maximum)
            LineInspectorColorButton.ForeColor = LineInspectorColorValue
            Dim e As JsonElement
            Dim t As JsonElement
            Dim r As JsonElement
            Dim b As JsonElement
            Dim vw As JsonElement
            Dim vh As JsonElement
            ' The rectangle is replaced only when all six bounds arrive together; otherwise the
            ' previous rectangle and its HasLineRectangle flag stay as they were.
            If root.TryGetProperty("left", e) AndAlso root.TryGetProperty("top", t) AndAlso root.TryGetProperty("right", r) AndAlso root.TryGetProperty("bottom", b) AndAlso root.TryGetProperty("viewportWidth", vw) AndAlso root.TryGetProperty("viewportHeight", vh) Then
                ' Viewport sizes are floored at 1 so the scale factors never divide by zero.
                Dim w As Double = Math.Max(1R, vw.GetDouble)
                Dim h As Double = Math.Max(1R, vh.GetDouble)
                ' Example: viewport width 1000 and a WebView client width 1500 give sx = 1.5, so a
                ' line left of 200 maps to WebViewDocument.Left + 300; CInt rounds to the nearest
                ' integer.
                Dim sx As Double = Math.Max(1, WebViewDocument.ClientSize.Width) / w
                Dim sy As Double = Math.Max(1, WebViewDocument.ClientSize.Height) / h
                Dim l As Integer = WebViewDocument.Left + CInt(e.GetDouble * sx)
                Dim y1 As Integer = WebViewDocument.Top + CInt(t.GetDouble * sy)
                Dim rr As Integer = WebViewDocument.Left + CInt(r.GetDouble * sx)
                Dim bb As Integer = WebViewDocument.Top + CInt(b.GetDouble * sy)
                LineInspectorLineRectangle = Rectangle.FromLTRB(l, y1, rr, bb)
                LineInspectorHasLineRectangle = True
            End If
        Finally
            LineInspectorSyncing = False
        End Try

        ApplyQuestionPaperLineSnapButtonVisual()
        SetLineInspectorAlpha(255)
        ' Positioning runs before Show so the host first appears next to the line, not at a
        ' default location.
        PositionNativeLineInspector()
        If LineInspectorHost IsNot Nothing AndAlso Not LineInspectorHost.IsDisposed AndAlso Not LineInspectorHost.Visible Then
            Dim owner As Form = FindForm()
            ' Showing with the owning form keeps the host above that form; without a form it is
            ' shown unowned.
            If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
                LineInspectorHost.Show(owner)
            Else
                LineInspectorHost.Show()
            End If
        End If
        LineInspectorHost.BringToFront()
    End Sub

    ''' <summary>
    ''' Sizes the host to the toolbar's preferred width, capped at the workspace width minus 16,
    ''' with a fixed height of 20. It centres the host under the line with an 8 px gap, or moves it
    ''' above the line if it would pass the bottom margin. It then clamps it into an 8 px margin.
    ''' </summary>
    Private Sub PositionNativeLineInspector()
        If LineInspectorHost Is Nothing OrElse LineInspectorHost.IsDisposed OrElse LineInspector Is Nothing OrElse LineInspector.IsDisposed Then Exit Sub
        If Not LineInspectorHasLineRectangle OrElse PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then Exit Sub

        ' Layout is forced first so PreferredSize reflects the current item widths.
        LineInspector.PerformLayout()
        Dim width As Integer = Math.Min(Math.Max(1, PanelWorkspace.ClientSize.Width - 16), Math.Max(1, LineInspector.PreferredSize.Width))
        Dim height As Integer = 20
        LineInspectorHost.ClientSize = New Size(width, height)

        ' The rectangle was built from WebViewDocument.Left and Top, and is converted to screen
        ' coordinates through PanelWorkspace, so it is taken as PanelWorkspace client coordinates.
        Dim target As Rectangle = LineInspectorLineRectangle
        ' Example: line Left 100, Width 200, host width 400 gives x = 100 + (200 - 400) \ 2 = 0,
        ' which the clamp below raises to 8.
        Dim x As Integer = target.Left + (target.Width - width) \ 2
        Dim y As Integer = target.Bottom + 8
        ' Example: line Bottom 300 gives y = 308; with workspace height 320, 308 + 20 > 312, so y
        ' becomes line Top - 28.
        If y + height > PanelWorkspace.ClientSize.Height - 8 Then y = target.Top - height - 8

        ' The inner Max(8, …) keeps the upper bound at least 8, so a workspace narrower than the
        ' host still pins it at 8 rather than a negative offset.
        x = Math.Max(8, Math.Min(Math.Max(8, PanelWorkspace.ClientSize.Width - width - 8), x))
        y = Math.Max(8, Math.Min(Math.Max(8, PanelWorkspace.ClientSize.Height - height - 8), y))
        LineInspectorHost.Location = PanelWorkspace.PointToScreen(New Point(x, y))
    End Sub

    Private Sub RequestNativeLineInspectorSync()
        ' The && guard makes the script a no-op when the page has not defined the sync function;
        ' nothing is sent before the web view is ready.
        If IsWebViewReadyValue Then ExecuteScriptSafelyAsync("window.questionPaperSyncLineInspectorHost&&window.questionPaperSyncLineInspectorHost();")
    End Sub

    ''' <summary>
    ''' Each handler exits while LineInspectorSyncing is set, so values written from a page message
    ''' are not sent back as user edits.
    ''' </summary>
    Private Sub LineInspectorWidthControl_ValueChanged(sender As Object, e As EventArgs)
        If LineInspectorSyncing Then Exit Sub
        ApplySelectedLinePropertyAsync("strokeWidth", CDbl(LineInspectorWidthControl.Value))
    End Sub

    ''' <summary>
    ''' The combo handlers also ignore an empty selection and send the item text lower-cased with
    ''' invariant culture.
    ''' </summary>
    Private Sub LineInspectorStyleCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If LineInspectorSyncing OrElse LineInspectorStyleCombo.SelectedItem Is Nothing Then Exit Sub
        ApplySelectedLinePropertyAsync("lineStyle", Convert.ToString(LineInspectorStyleCombo.SelectedItem, CultureInfo.InvariantCulture).ToLowerInvariant)
    End Sub

    Private Sub LineInspectorTypeCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If LineInspectorSyncing OrElse LineInspectorTypeCombo.SelectedItem Is Nothing Then Exit Sub
        ApplySelectedLinePropertyAsync("lineType", Convert.ToString(LineInspectorTypeCombo.SelectedItem, CultureInfo.InvariantCulture).ToLowerInvariant)
    End Sub

    Private Sub LineInspectorGapControl_ValueChanged(sender As Object, e As EventArgs)
        If LineInspectorSyncing Then Exit Sub
        ApplySelectedLinePropertyAsync("doubleGap", CDbl(LineInspectorGapControl.Value))
    End Sub

    Private Sub LineInspectorStartCapCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If LineInspectorSyncing OrElse LineInspectorStartCapCombo.SelectedItem Is Nothing Then Exit Sub
        ApplySelectedLinePropertyAsync("startCap", Convert.ToString(LineInspectorStartCapCombo.SelectedItem, CultureInfo.InvariantCulture).ToLowerInvariant)
    End Sub

    Private Sub LineInspectorEndCapCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If LineInspectorSyncing OrElse LineInspectorEndCapCombo.SelectedItem Is Nothing Then Exit Sub
        ApplySelectedLinePropertyAsync("endCap", Convert.ToString(LineInspectorEndCapCombo.SelectedItem, CultureInfo.InvariantCulture).ToLowerInvariant)
    End Sub

    ''' <summary>
    ''' Opacity is sent as an integer, whereas width and gap are sent as doubles.
    ''' </summary>
    Private Sub LineInspectorOpacityControl_ValueChanged(sender As Object, e As EventArgs)
        If LineInspectorSyncing Then Exit Sub
        ApplySelectedLinePropertyAsync("opacity", CInt(LineInspectorOpacityControl.Value))
    End Sub

    ''' <summary>
    ''' Prefers the FormOMRDesigner that hosts this control, otherwise the first one in
    ''' Application.OpenForms. It reads the designer field and falls back to a name search when that
    ''' field is Nothing or disposed, returning Nothing if no live designer is found.
    ''' </summary>
    Private Function ResolveAnswerSheetPageDesigner() As UserControlOMRPageDesigner
        Dim sheetForm As FormOMRDesigner = TryCast(FindForm(), FormOMRDesigner)
        If sheetForm Is Nothing Then
            For Each openForm As Form In Application.OpenForms
                sheetForm = TryCast(openForm, FormOMRDesigner)
                If sheetForm IsNot Nothing Then Exit For
            Next
        End If

        If sheetForm Is Nothing Then Return Nothing

        Dim designer As UserControlOMRPageDesigner = sheetForm.UserControlomrPageDesigner1
        If designer Is Nothing OrElse designer.IsDisposed Then
            designer = FindControlRecursiveForAnswerSheet(sheetForm, "UserControlomrPageDesigner1")
        End If

        If designer Is Nothing OrElse designer.IsDisposed Then Return Nothing
        Return designer
    End Function

    ''' <summary>
    ''' Depth-first pre-order search with a case-insensitive name match. A control with the right
    ''' name but a different type returns Nothing for that branch, and the search then continues
    ''' with its siblings.
    ''' </summary>
    Private Shared Function FindControlRecursiveForAnswerSheet(rootControl As Control, controlName As String) As UserControlOMRPageDesigner
        If rootControl Is Nothing Then Return Nothing
        If String.Equals(rootControl.Name, controlName, StringComparison.OrdinalIgnoreCase) Then
            Return TryCast(rootControl, UserControlOMRPageDesigner)
        End If

        For Each child As Control In rootControl.Controls
            Dim result As UserControlOMRPageDesigner = FindControlRecursiveForAnswerSheet(child, controlName)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps at most one LayoutChanged subscription: the same surface instance is left alone, and a
    ''' different one or Nothing unhooks the old surface before hooking the new.
    ''' </summary>
    Private Sub EnsureAnswerSheetPageSurfaceLayoutHooked()
        Dim designer As UserControlOMRPageDesigner = ResolveAnswerSheetPageDesigner()
        Dim surface As OMRPageSurface = If(designer Is Nothing, Nothing, designer.PageSurface)
        If Object.ReferenceEquals(HookedAnswerSheetPageSurface, surface) Then Exit Sub

        If HookedAnswerSheetPageSurface IsNot Nothing Then
            RemoveHandler HookedAnswerSheetPageSurface.LayoutChanged, AddressOf AnswerSheetPageSurface_LayoutChanged
        End If

        HookedAnswerSheetPageSurface = surface

        If HookedAnswerSheetPageSurface IsNot Nothing Then
            AddHandler HookedAnswerSheetPageSurface.LayoutChanged, AddressOf AnswerSheetPageSurface_LayoutChanged
        End If
    End Sub

    Private Sub AnswerSheetPageSurface_LayoutChanged(sender As Object, e As EventArgs)
        ' Layout changes are ignored while this control is hidden.
        If Not Visible Then Exit Sub
        QueueTrueFalseBubblePickerRefresh()
    End Sub

    ''' <summary>
    ''' Creates the 250 ms retry timer once, on first use. Each call resets the retry count before
    ''' starting it, so every layout change gets a full set of retries from the tick handler.
    ''' </summary>
    Private Sub QueueTrueFalseBubblePickerRefresh()
        If IsDisposed OrElse Disposing Then Exit Sub

        If TrueFalseBubblePickerRetryTimer Is Nothing Then
            TrueFalseBubblePickerRetryTimer = New Timer With {.Interval = 250}
            AddHandler TrueFalseBubblePickerRetryTimer.Tick, AddressOf TrueFalseBubblePickerRetryTimer_Tick
        End If

        TrueFalseBubblePickerRetryCount = 0
        TrueFalseBubblePickerRetryTimer.Start()
    End Sub

    ''' <summary>
    ''' Scans every page's EditorHtml for question-bank blocks and turns them into requirements in
    ''' first-seen order, with GroupOrder set to the 1-based position when each one is created.
    ''' Matching, TrueFalse and MultipleChoice share one requirement per type. Word banks are
    ''' grouped per insertion id, or per block with same-question continuations on the next page.
    ''' Essays give one requirement per scored part.
    ''' </summary>
    Private Function BuildAutomaticQuestionBubbleGridRequirements() As IReadOnlyList(Of OMRQuestionBubbleGridRequirement)
        Dim requirements As New List(Of OMRQuestionBubbleGridRequirement)()
        If DocumentModelValue Is Nothing OrElse DocumentModelValue.Pages Is Nothing Then Return requirements.AsReadOnly()

        ' The patterns match only opening tags whose class attribute, in single or double quotes,
        ' contains the named class token.
        Dim questionBankBlockPattern As String = "<div\b[^>]*\bclass\s*=\s*['""][^'""]*\bqp-question-bank-block\b[^'""]*['""][^>]*>"
        Dim wordBankSlotPattern As String = "<span\b[^>]*\bclass\s*=\s*['""][^'""]*\bqp-question-bank-fill-slot\b[^'""]*['""][^>]*>"
        Dim matchingCellPattern As String = "<td\b[^>]*\bclass\s*=\s*['""][^'""]*\bqp-question-bank-matching-b\b[^'""]*['""][^>]*>"
        ' Word banks with an insertion id share one requirement across all pages through this map.
        Dim instancesByInsertionId As Dictionary(Of String, OMRQuestionBubbleGridRequirement) =
            New Dictionary(Of String, OMRQuestionBubbleGridRequirement)(StringComparer.OrdinalIgnoreCase)
        ' Holds the last word-bank requirement that had no insertion id, with its source question,
        ' page and part count. A block of the same question on the very next page can then join
        ' it; any other block type or an insertion-id word bank clears it.
        Dim pendingTrueFalseStem As OMRQuestionBubbleGridRequirement = Nothing
        Dim pendingTrueFalseSourceQuestionUid As String = String.Empty
        Dim pendingTrueFalsePageNumber As Integer = -1
        Dim pendingTrueFalsePartCount As Integer = 0
        ' Records essay part keys and TrueFalse/MultipleChoice part keys, so a part repeated on
        ' later pages adds no second grid or row.
        Dim seenMultipleChoiceQuestionParts As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each page As QuestionPaperPageModel In DocumentModelValue.Pages
            If page Is Nothing OrElse String.IsNullOrWhiteSpace(page.EditorHtml) Then Continue For

            Dim html As String = page.EditorHtml
            Dim openingMatches As MatchCollection = Regex.Matches(html, questionBankBlockPattern, RegexOptions.IgnoreCase)

            For index As Integer = 0 To openingMatches.Count - 1
                Dim openingMatch As Match = openingMatches(index)
                Dim blockStart As Integer = openingMatch.Index
                ' A block runs from its opening tag to the next block's opening tag, so the last
                ' block also takes in the rest of the page HTML.
                Dim blockEnd As Integer = html.Length
                If index < openingMatches.Count - 1 Then blockEnd = openingMatches(index + 1).Index
                If blockEnd <= blockStart Then Continue For

                Dim blockHtml As String = html.Substring(blockStart, blockEnd - blockStart)
                Dim automaticTarget As String = GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-omr-auto-target").Trim().ToLowerInvariant()
                ' A missing target counts as the answer sheet; blocks aimed anywhere else are
                ' skipped.
                If automaticTarget.Length = 0 Then automaticTarget = "answer-sheet"
                If Not String.Equals(automaticTarget, "answer-sheet", StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim questionTypeCode As String = NormalizeAutomaticQuestionTypeCode(GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-question-type"))
                ' Without a type attribute, the type is inferred from marker classes in this
                ' order: Matching, then TrueFalse, then MultipleChoice; a block with none of them
                ' is skipped.
                If questionTypeCode.Length = 0 AndAlso blockHtml.IndexOf("qp-question-bank-matching-table", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    questionTypeCode = "Matching"
                End If
                If questionTypeCode.Length = 0 AndAlso blockHtml.IndexOf("qp-question-bank-true-false-stem", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    questionTypeCode = "TrueFalse"
                End If
                If questionTypeCode.Length = 0 AndAlso blockHtml.IndexOf("qp-question-bank-choice-cell", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    questionTypeCode = "MultipleChoice"
                End If
                If questionTypeCode.Length = 0 Then Continue For

                ' Essays need an insertion id and a comma-separated list of per-part maximum
                ' scores. Example: "2,5" gives two single-row requirements with labels 0–2 and
                ' 0–5.
                If String.Equals(questionTypeCode, "Essay", StringComparison.OrdinalIgnoreCase) Then
                    Dim essayInsertionId As String = GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-omr-insertion-id")
                    Dim essayMaxScoresText As String = GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-omr-essay-max-scores")

                    If Not String.IsNullOrWhiteSpace(essayInsertionId) AndAlso Not String.IsNullOrWhiteSpace(essayMaxScoresText) Then
                        Dim tokens As String() = essayMaxScoresText.Split(","c)
                        Dim parsedMaxScores As List(Of Integer) = New List(Of Integer)()
                        Dim valid As Boolean = tokens.Length > 0

                        For Each token As String In tokens
                            Dim parsedMaxScore As Integer
                            ' NumberStyles.None rejects signs and spaces, so " 3" or any value
                            ' outside 1–20 discards the whole essay, not just that part.
                            If Not Integer.TryParse(token, NumberStyles.None, CultureInfo.InvariantCulture, parsedMaxScore) OrElse parsedMaxScore < 1 OrElse parsedMaxScore > 20 Then
                                valid = False
                                Exit For
                            End If

                            parsedMaxScores.Add(parsedMaxScore)
                        Next

                        If valid Then
                            For partIndex As Integer = 0 To parsedMaxScores.Count - 1
                                Dim essayInstanceKey As String = "question-paper:essay:instance:" & essayInsertionId & ":part:" & (partIndex + 1).ToString(CultureInfo.InvariantCulture)
                                ' A part key already recorded, as when the same essay block
                                ' appears again, adds nothing.
                                If Not seenMultipleChoiceQuestionParts.Add(essayInstanceKey) Then Continue For

                                Dim essayOptionLabels As New List(Of String)()
                                Dim maximumScore As Integer = parsedMaxScores(partIndex)
                                For scoreNumber As Integer = 0 To maximumScore
                                    essayOptionLabels.Add(scoreNumber.ToString(CultureInfo.InvariantCulture))
                                Next

                                requirements.Add(New OMRQuestionBubbleGridRequirement With {
                                    .Key = essayInstanceKey,
                                    .QuestionTypeCode = "Essay",
                                    .GroupOrder = requirements.Count + 1,
                                    .RowCount = 1,
                                    .OptionLabels = essayOptionLabels
                                })
                            Next
                        End If
                    End If
                    Continue For
                End If

                Dim requirement As OMRQuestionBubbleGridRequirement = Nothing
                Dim insertionId As String = GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-omr-insertion-id")
                ' minPartNumber starts at Integer.MaxValue, so a block without numbered slots
                ' passes the minimum test in the continuation check.
                Dim maxPartNumber As Integer = 0
                Dim minPartNumber As Integer = Integer.MaxValue
                Dim numberedSlotCount As Integer = 0
                If String.Equals(questionTypeCode, "WordBank", StringComparison.OrdinalIgnoreCase) Then
                    For Each slotMatch As Match In Regex.Matches(blockHtml, wordBankSlotPattern, RegexOptions.IgnoreCase)
                        numberedSlotCount += 1
                        Dim renderedPartNumber As Integer
                        If Integer.TryParse(
                    GetAutomaticBubbleGridHtmlAttribute(slotMatch.Value, "data-part-number"),
                    NumberStyles.Integer,
                    CultureInfo.InvariantCulture,
                    renderedPartNumber) AndAlso renderedPartNumber > 0 Then
                            maxPartNumber = Math.Max(maxPartNumber, renderedPartNumber)
                            minPartNumber = Math.Min(minPartNumber, renderedPartNumber)
                        End If
                    Next

                    ' The part count is at least the number of slots, even when slots carry no
                    ' usable part numbers.
                    maxPartNumber = Math.Max(maxPartNumber, numberedSlotCount)
                    ' Positional key from page number and 1-based block index, used when the block
                    ' has no insertion id.
                    Dim instanceKey As String = "question-paper:wordbank:" & page.PageNumber.ToString(CultureInfo.InvariantCulture) & ":" & (index + 1).ToString(CultureInfo.InvariantCulture)
                    Dim instanceInsertionKey As String = String.Empty
                    Dim sharesWordChips As Boolean = False

                    If Not String.IsNullOrWhiteSpace(insertionId) Then
                        instanceInsertionKey = "question-paper:wordbank:instance:" & insertionId
                        instancesByInsertionId.TryGetValue(instanceInsertionKey, requirement)

                        If requirement Is Nothing Then
                            requirement = New OMRQuestionBubbleGridRequirement With {
                        .Key = instanceInsertionKey,
                        .QuestionTypeCode = questionTypeCode,
                        .GroupOrder = requirements.Count + 1,
                        .RowCount = 0,
                        .OptionLabels = New List(Of String)()
                    }
                            instancesByInsertionId.Add(instanceInsertionKey, requirement)
                            requirements.Add(requirement)
                        End If

                        pendingTrueFalseStem = Nothing
                        pendingTrueFalseSourceQuestionUid = String.Empty
                    Else
                        ' Without a source question uid, the source question id is used, prefixed
                        ' with "id:"; with neither, the block can never continue a previous one.
                        Dim sourceQuestionUid As String = GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-source-question-uid")
                        If String.IsNullOrWhiteSpace(sourceQuestionUid) Then
                            Dim sourceQuestionId As String = GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-source-question-id")
                            If sourceQuestionId.Length > 0 Then sourceQuestionUid = "id:" & sourceQuestionId
                        End If
                        sharesWordChips = blockHtml.IndexOf("qp-question-bank-word-chip", StringComparison.OrdinalIgnoreCase) >= 0
                        Dim continuesPendingInstance As Boolean = False

                        ' Continuation requires a pending requirement with the same source
                        ' question on exactly the next page number.
                        If pendingTrueFalseStem IsNot Nothing AndAlso sourceQuestionUid.Length > 0 AndAlso
                    String.Equals(sourceQuestionUid, pendingTrueFalseSourceQuestionUid, StringComparison.OrdinalIgnoreCase) AndAlso
                    page.PageNumber = pendingTrueFalsePageNumber + 1 Then

                            ' If either side has no part information, the block continues.
                            ' Otherwise it continues only when its lowest part is at or above the
                            ' previous count; when its parts do not exceed that count, word chips
                            ' make it a new bank. Example: previous count 3, slots 3–5 continue;
                            ' slots 1–2 start a new requirement.
                            If pendingTrueFalsePartCount <> 0 AndAlso (maxPartNumber <> 0 OrElse sharesWordChips) Then
                                If minPartNumber >= pendingTrueFalsePartCount Then
                                    If maxPartNumber <= pendingTrueFalsePartCount Then
                                        continuesPendingInstance = Not sharesWordChips
                                    Else
                                        continuesPendingInstance = True
                                    End If
                                Else
                                    continuesPendingInstance = False
                                End If
                            Else
                                continuesPendingInstance = True
                            End If
                        End If

                        If continuesPendingInstance Then
                            requirement = pendingTrueFalseStem

                            ' The continuation's own positional key is added once to
                            ' SupersededAutoGenerationKeys, unless it is the key of the
                            ' requirement it joins.
                            Dim continuedWordBankKey As String = requirement.Key
                            If Not String.Equals(instanceKey, continuedWordBankKey, StringComparison.OrdinalIgnoreCase) AndAlso
                        Not requirement.SupersededAutoGenerationKeys.Contains(instanceKey) Then
                                requirement.SupersededAutoGenerationKeys.Add(instanceKey)
                            End If
                        Else
                            requirement = New OMRQuestionBubbleGridRequirement With {
                        .Key = instanceKey,
                        .QuestionTypeCode = questionTypeCode,
                        .GroupOrder = requirements.Count + 1,
                        .RowCount = 0,
                        .OptionLabels = New List(Of String)()
                    }
                            requirements.Add(requirement)
                        End If

                        pendingTrueFalseStem = requirement
                        pendingTrueFalseSourceQuestionUid = sourceQuestionUid
                        pendingTrueFalsePageNumber = page.PageNumber
                        ' A continuation keeps the larger of the old and new part counts; a new
                        ' instance resets the count to this block's value.
                        pendingTrueFalsePartCount = Math.Max(pendingTrueFalsePartCount, maxPartNumber)
                        If Not continuesPendingInstance Then pendingTrueFalsePartCount = maxPartNumber
                    End If
                Else
                    pendingTrueFalseStem = Nothing
                    pendingTrueFalseSourceQuestionUid = String.Empty
                    ' Non-word-bank types reuse the requirement that
                    ' FindAutomaticQuestionBubbleGridRequirement returns for the type, or create
                    ' one keyed "question-paper:" plus the lower-case type.
                    requirement = FindAutomaticQuestionBubbleGridRequirement(requirements, questionTypeCode)
                    If requirement Is Nothing Then
                        requirement = New OMRQuestionBubbleGridRequirement With {
                    .Key = "question-paper:" & questionTypeCode.ToLowerInvariant(),
                    .QuestionTypeCode = questionTypeCode,
                    .GroupOrder = requirements.Count + 1,
                    .RowCount = 0,
                    .OptionLabels = New List(Of String)()
                }
                        requirements.Add(requirement)
                    End If
                End If

                ' A TrueFalse or MultipleChoice part that has both an insertion id and a source
                ' part number counts as a row only the first time its key is seen; other blocks
                ' always count.
                Dim countsTrueFalseRow As Boolean = True
                If questionTypeCode = "TrueFalse" OrElse questionTypeCode = "MultipleChoice" Then
                    If insertionId.Length > 0 Then
                        Dim sourcePartNumber As String = GetAutomaticBubbleGridHtmlAttribute(openingMatch.Value, "data-source-part-number")
                        If sourcePartNumber.Length > 0 Then
                            countsTrueFalseRow = seenMultipleChoiceQuestionParts.Add(questionTypeCode & ":" & insertionId & ":" & sourcePartNumber)
                        End If
                    End If
                End If

                Select Case questionTypeCode
                    Case "TrueFalse"
                        ' A repeated TrueFalse part contributes nothing, whereas a repeated
                        ' MultipleChoice part still merges its option labels.
                        If Not countsTrueFalseRow Then Continue For
                        requirement.RowCount += 1
                    Case "MultipleChoice"
                        If countsTrueFalseRow Then requirement.RowCount += 1
                        AppendAutomaticBubbleGridOptionLabels(requirement, blockHtml, "qp-question-bank-choice-cell", "data-option-code", "data-option-number")
                    Case "WordBank"
                        ' Word-bank rows never shrink: they take the largest of the current rows,
                        ' the slot or answer part count, and 1.
                        Dim wordBankPartCount As Integer = Math.Max(maxPartNumber, GetAutomaticBubbleGridTotalPartCount(openingMatch.Value))
                        requirement.RowCount = Math.Max(requirement.RowCount, Math.Max(1, wordBankPartCount))
                        AppendAutomaticBubbleGridWordBankOptionLabels(requirement, blockHtml)
                    Case "Matching"
                        Dim matchingRowCount As Integer = 0

                        ' Rows are the highest numeric data-part-number, and each cell without a
                        ' number adds one. Example: parts 1 and 3 plus one unnumbered cell give 4
                        ' once the unnumbered cell comes after them.
                        For Each cellMatch As Match In Regex.Matches(blockHtml, matchingCellPattern, RegexOptions.IgnoreCase)
                            Dim renderedPartNumber As Integer
                            If Integer.TryParse(
                        GetAutomaticBubbleGridHtmlAttribute(cellMatch.Value, "data-part-number"),
                        NumberStyles.Integer,
                        CultureInfo.InvariantCulture,
                        renderedPartNumber) Then
                                matchingRowCount = Math.Max(matchingRowCount, renderedPartNumber)
                            Else
                                matchingRowCount += 1
                            End If
                        Next

                        ' A matching block with no right-hand cells still yields one row.
                        If matchingRowCount = 0 Then matchingRowCount = 1
                        requirement.RowCount = Math.Max(requirement.RowCount, Math.Max(matchingRowCount, GetAutomaticBubbleGridTotalPartCount(openingMatch.Value)))
                        AppendAutomaticBubbleGridOptionLabels(requirement, blockHtml, "qp-question-bank-matching-a", "data-option-code", "data-option-number")
                End Select
            Next
        Next

        ' Every requirement ends with at least one row, including word banks created with zero.
        For Each entry As OMRQuestionBubbleGridRequirement In requirements
            If entry IsNot Nothing Then entry.RowCount = Math.Max(1, entry.RowCount)
        Next

        Return requirements.AsReadOnly()
    End Function


    ''' <summary>
    ''' Returns the larger of a positive data-omr-total-part-count and the highest P&lt;n&gt;= part
    ''' in the correct-answer attributes, or 0. Example: total 2 with answer "P1=A|P3=C" gives 3.
    ''' </summary>
    Private Shared Function GetAutomaticBubbleGridTotalPartCount(openingTag As String) As Integer
        Dim totalPartCount As Integer = 0
        Dim explicitTotal As Integer
        If Integer.TryParse(
        GetAutomaticBubbleGridHtmlAttribute(openingTag, "data-omr-total-part-count"),
        NumberStyles.Integer,
        CultureInfo.InvariantCulture,
        explicitTotal) AndAlso explicitTotal > 0 Then
            totalPartCount = explicitTotal
        End If

        For Each answerAttribute As String In {"data-correct-answer-code", "data-correct-answer-text"}
            Dim answerText As String = GetAutomaticBubbleGridHtmlAttribute(openingTag, answerAttribute)
            ' Part tokens must start the text or follow a "|", so "xP2=" elsewhere in the text is
            ' not counted.
            For Each partMatch As Match In Regex.Matches(answerText, "(?:^|\|)P(?<number>\d+)\s*=", RegexOptions.IgnoreCase)
                Dim partNumber As Integer
                If Integer.TryParse(partMatch.Groups("number").Value, NumberStyles.Integer, CultureInfo.InvariantCulture, partNumber) AndAlso partNumber > 0 Then
                    totalPartCount = Math.Max(totalPartCount, partNumber)
                End If
            Next
        Next

        Return totalPartCount
    End Function

#End Region

End Class
