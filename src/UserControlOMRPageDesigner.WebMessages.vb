' Routes JSON messages posted by the WebView2 page to the designer's handlers, sends answer-key
' and interaction-mode changes back to the page as script calls, and reads and edits bubble and
' pink-correction items in `_pageSurface.CurrentLayout`. `CoreWebView2_WebMessageReceived` tests
' each message kind in a fixed order, and the first match handles it. Outbound calls all go
' through `ExecuteScriptSafely`, which drops them while the view is not ready. The bubble getters
' and the pink-correction code may call `RebuildPersistentBubbleObjectHierarchy` before reading
' the layout. `_deferPersistentPinkCorrectionRefresh` lets callers postpone the commit and
' selection event, leaving `_pendingPersistentPinkCorrectionRefresh` set instead.
Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' True only when the text parses as JSON, its "eventName" equals "select" in any case, and its
    ''' "type" is one of the nine listed runtime designer types. For example,
    ''' {"type":"runtimeDesignerLine","eventName":"SELECT"} gives True, while the same type with
    ''' eventName "move" gives False.
    ''' </summary>
    Private Function IsRuntimeDesignerLegacySingleSelectionMessage(jsonMessage As String) As Boolean
        ' Null, empty or whitespace text is rejected before parsing, so `JsonDocument.Parse` never
        ' sees it.
        If String.IsNullOrWhiteSpace(jsonMessage) Then
            Return False
        End If

        ' A `JsonException` from malformed text is swallowed and falls through to the final False,
        ' so bad input never throws out of this check.
        Try
            Using jsonDocument As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim jsonRoot As JsonElement = jsonDocument.RootElement
                Dim messageType As String = ReadJsonString(jsonRoot, "type")

                ' The event name is tested first, so a non-select message returns False whatever
                ' its type.
                If Not String.Equals(ReadJsonString(jsonRoot, "eventName"), "select", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                ' Any type outside this list leaves the Select without returning, and the method
                ' ends with False.
                Select Case messageType
                    Case "runtimeDesignerFrame",
                         "runtimeDesignerLine",
                         "runtimeDesignerShape",
                         "runtimeDesignerText",
                         "runtimeDesignerBubbleGrid",
                         "runtimeDesignerRegistrationMark",
                         "runtimeDesignerTable",
                         "runtimeDesignerImage",
                         "runtimeDesignerMachineCode"
                        Return True
                End Select
            End Using
        Catch ex As JsonException
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Order matters here: each predicate is tried in turn, and the first match handles the message
    ''' and returns. Selection, probe, context-menu, command and move/resize-axis messages are
    ''' handled before the lock check, so they get through even when
    ''' `ShouldRejectLockedRuntimeDesignerMutation` would reject them. Every kind after that check
    ''' is subject to it.
    ''' </summary>
    Private Sub CoreWebView2_WebMessageReceived(sender As System.Object, e As CoreWebView2WebMessageReceivedEventArgs)
        If e Is Nothing Then
            Return
        End If

        ' `WebMessageAsJson` gives the posted message as JSON text, and each predicate below
        ' parses that text again on its own.
        Dim jsonMessage As String = e.WebMessageAsJson
        If IsZoomMouseWheelMessage(jsonMessage) Then
            HandleZoomMouseWheelMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerMultiSelectionMessage(jsonMessage) Then
            HandleRuntimeDesignerMultiSelectionMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerSelectionClearedMessage(jsonMessage) Then
            HandleRuntimeDesignerSelectionClearedMessage()
            Return
        End If

        If IsRuntimeDesignerPinkProbeMessage(jsonMessage) Then
            HandleRuntimeDesignerPinkProbeMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerContextMenuMessage(jsonMessage) Then
            HandleRuntimeDesignerContextMenuMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerCommandMessage(jsonMessage) Then
            HandleRuntimeDesignerCommandMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerMoveAxisMessage(jsonMessage) Then
            HandleRuntimeDesignerMoveAxisMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerResizeAxisMessage(jsonMessage) Then
            HandleRuntimeDesignerResizeAxisMessage(jsonMessage)
            Return
        End If

        ' A rejected mutation is dropped here, so none of the object-specific handlers below, nor
        ' the surface fallback, sees it.
        If ShouldRejectLockedRuntimeDesignerMutation(jsonMessage) Then
            Return
        End If

        If IsRuntimeDesignerMachineCodeMessage(jsonMessage) Then
            HandleRuntimeDesignerMachineCodeMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerImageMessage(jsonMessage) Then
            HandleRuntimeDesignerImageMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerTableMessage(jsonMessage) Then
            HandleRuntimeDesignerTableMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerRegistrationMarkMessage(jsonMessage) Then
            HandleRuntimeDesignerRegistrationMarkMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerBubbleGridMessage(jsonMessage) Then
            HandleRuntimeDesignerBubbleGridMessage(jsonMessage)
            Return
        End If

        ' Rich text block edits are tested before the general text message, so a message matching
        ' both goes to the rich-text handler.
        If IsRichTextBlockEditMessage(jsonMessage) Then
            HandleRichTextBlockEditMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerTextMessage(jsonMessage) Then
            HandleRuntimeDesignerTextMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerShapeMessage(jsonMessage) Then
            HandleRuntimeDesignerShapeMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerFrameMessage(jsonMessage) Then
            HandleRuntimeDesignerFrameMessage(jsonMessage)
            Return
        End If

        If IsRuntimeDesignerLineMessage(jsonMessage) Then
            HandleRuntimeDesignerLineMessage(jsonMessage)
            Return
        End If

        ' Anything no predicate claimed is passed to the page surface's own message handling.
        _pageSurface.HandleWebMessage(jsonMessage)
    End Sub

    ''' <summary>
    ''' The enum is sent as its integer value, formatted with the invariant culture so the script
    ''' gets plain digits; a mode whose value is 2 produces "setInteractionMode(2);".
    ''' </summary>
    Friend Sub ApplyInteractionModeToDocument(mode As OMRPageInteractionMode)
        ExecuteScriptSafely(
            "setInteractionMode(" & CInt(mode).ToString(CultureInfo.InvariantCulture) & ");"
        )
    End Sub

    ''' <summary>
    ''' Both numbers are formatted with the invariant culture, so question 5, option 3 becomes
    ''' "setSelectedAnswer(5,3);" whatever the current culture is.
    ''' </summary>
    Friend Sub ApplySelectedAnswerToDocument(questionNumber As Integer, optionNumber As Integer)
        ExecuteScriptSafely(
            "setSelectedAnswer(" &
            questionNumber.ToString(CultureInfo.InvariantCulture) & "," &
            optionNumber.ToString(CultureInfo.InvariantCulture) & ");"
        )
    End Sub

    Friend Sub ClearAnswerInDocument(questionNumber As Integer)
        ExecuteScriptSafely(
            "clearAnswer(" & questionNumber.ToString(CultureInfo.InvariantCulture) & ");"
        )
    End Sub

    Friend Sub ClearAnswerKeyInDocument()
        ExecuteScriptSafely("clearAnswerKey();")
    End Sub

    ''' <summary>
    ''' Fire-and-forget: the call is dropped when the view is not ready or the script is blank. The
    ''' returned task is never awaited, so script results and script errors are not observed here.
    ''' </summary>
    Private Sub ExecuteScriptSafely(script As String)
        If Not IsWebViewReady OrElse String.IsNullOrWhiteSpace(script) Then
            Return
        End If

        Try
            ' The task is kept in a discard variable only; disposal or invalid-state failures
            ' raised synchronously by the call are swallowed by the two Catch blocks below.
            Dim unusedTask = _webView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Public Sub EnsureBubbleHighlighterMessagePipeline()
    End Sub

    Private Shared Function IsPersistentTrueFalseBubbleGrid(bubbleGrid As OMRBubbleGridLayoutItem) As Boolean
        If bubbleGrid Is Nothing Then
            Return False
        End If

        If bubbleGrid.AutoGenerated AndAlso Not String.IsNullOrWhiteSpace(bubbleGrid.AutoGenerationQuestionType) Then
            Return String.Equals(bubbleGrid.AutoGenerationQuestionType.Trim(), "TrueFalse", StringComparison.OrdinalIgnoreCase)
        End If

        Return bubbleGrid.ColumnCount = 2
    End Function

    ''' <summary>
    ''' Works in two passes over the grids. The first decides whether the persistent bubble
    ''' hierarchy must be rebuilt. The second collects every item in true/false grids, plus any item
    ''' elsewhere whose own QuestionType is "TrueFalse". The result is sorted by question,
    ''' paragraph, bubble order and then name, and comes back as a read-only list that is empty when
    ''' the surface or layout is missing.
    ''' </summary>
    Public Function GetTrueFalseBubbleObjects() As IReadOnlyList(Of OMRBubbleLayoutItem)
        Dim persistentTrueFalseBubbles As New List(Of OMRBubbleLayoutItem)

        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse _pageSurface.CurrentLayout.BubbleGrids Is Nothing Then
            Return persistentTrueFalseBubbles.AsReadOnly()
        End If

        Dim hasPersistentBubbleItems As Boolean = False
        Dim needsPersistentBubbleTransform As Boolean = False

        For Each bubbleGrid As OMRBubbleGridLayoutItem In _pageSurface.CurrentLayout.BubbleGrids
            ' Grids with no items take no part in the rebuild decision.
            If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleItems Is Nothing OrElse bubbleGrid.BubbleItems.Count <= 0 Then
                Continue For
            End If

            ' Set by any non-empty grid, true/false or not, so the rebuild for "no items at all"
            ' happens only when every grid is empty.
            hasPersistentBubbleItems = True

            If Not IsPersistentTrueFalseBubbleGrid(bubbleGrid) Then
                Continue For
            End If

            Dim visibleQuestionBoxCount As Integer = 0
            Dim distinctParentLabelIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim hasSingleParagraphOrder As Boolean = True

            For Each bubbleItem As OMRBubbleLayoutItem In bubbleGrid.BubbleItems
                If bubbleItem Is Nothing Then
                    Continue For
                End If

                visibleQuestionBoxCount += 1
                Dim effectiveName As String = If(bubbleItem.Name, String.Empty)
                ' An item outside question 1, or one whose name does not start with "Q001-", shows
                ' that the grid is not yet laid out as one true/false question, so a rebuild is
                ' requested.
                If bubbleItem.QuestionOrder <> 1 OrElse Not effectiveName.StartsWith("Q001-", StringComparison.OrdinalIgnoreCase) Then
                    needsPersistentBubbleTransform = True
                End If

                If bubbleItem.ParagraphOrder <> 1 Then
                    hasSingleParagraphOrder = False
                End If

                If Not String.IsNullOrWhiteSpace(bubbleItem.ParentLabelId) Then
                    distinctParentLabelIds.Add(bubbleItem.ParentLabelId)
                End If
            Next

            ' More than two items spread over several parent labels, all still in paragraph 1,
            ' also force a rebuild. For example, four items under labels A, A, B, B with
            ' ParagraphOrder 1 trigger it.
            If visibleQuestionBoxCount > 2 AndAlso distinctParentLabelIds.Count > 1 Then
                If hasSingleParagraphOrder Then
                    needsPersistentBubbleTransform = True
                End If
            End If
        Next

        ' The rebuild changes `CurrentLayout`, so it must run before the collecting pass below
        ' reads the grids again.
        If Not hasPersistentBubbleItems OrElse needsPersistentBubbleTransform Then
            _pageSurface.RebuildPersistentBubbleObjectHierarchy()
        End If

        ' The grid check is repeated after the rebuild, because classification is what decides
        ' which items are collected.
        For Each bubbleGrid As OMRBubbleGridLayoutItem In _pageSurface.CurrentLayout.BubbleGrids
            If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleItems Is Nothing Then
                Continue For
            End If

            Dim hasTrueFalseItems As Boolean = IsPersistentTrueFalseBubbleGrid(bubbleGrid)

            For Each bubbleItem As OMRBubbleLayoutItem In bubbleGrid.BubbleItems
                If bubbleItem Is Nothing Then
                    Continue For
                End If

                ' Items in non-true/false grids are still taken when they carry the "TrueFalse"
                ' question type themselves.
                If hasTrueFalseItems OrElse String.Equals(bubbleItem.QuestionType, "TrueFalse", StringComparison.OrdinalIgnoreCase) Then
                    persistentTrueFalseBubbles.Add(bubbleItem)
                End If
            Next
        Next

        ' Nulls sort last, though none reach the list. Example: items with (QuestionOrder,
        ' ParagraphOrder, BubbleOrderIndex) of (1,2,0) and (1,1,5) sort with (1,1,5) first, and
        ' full ties fall back to a case-insensitive name comparison.
        persistentTrueFalseBubbles.Sort(
            Function(leftItem As OMRBubbleLayoutItem, rightItem As OMRBubbleLayoutItem) As Integer
                If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                    Return 0
                End If

                If leftItem Is Nothing Then
                    Return 1
                End If

                If rightItem Is Nothing Then
                    Return -1
                End If

                Dim comparisonValue As Integer = leftItem.QuestionOrder.CompareTo(rightItem.QuestionOrder)
                If comparisonValue <> 0 Then
                    Return comparisonValue
                End If

                comparisonValue = leftItem.ParagraphOrder.CompareTo(rightItem.ParagraphOrder)
                If comparisonValue <> 0 Then
                    Return comparisonValue
                End If

                comparisonValue = leftItem.BubbleOrderIndex.CompareTo(rightItem.BubbleOrderIndex)
                If comparisonValue <> 0 Then
                    Return comparisonValue
                End If

                Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
            End Function)

        Return persistentTrueFalseBubbles.AsReadOnly()
    End Function

    ''' <summary>
    ''' Rebuilds the hierarchy only when no grid has items, then takes every non-null item from each
    ''' grid not classified as true/false, whatever each item's own QuestionType. Because of this,
    ''' an item marked "TrueFalse" inside such a grid can appear in both this list and the
    ''' true/false list.
    ''' </summary>
    Public Function GetMultipleChoiceBubbleObjects() As IReadOnlyList(Of OMRBubbleLayoutItem)
        Dim persistentMultipleChoiceBubbles As New List(Of OMRBubbleLayoutItem)

        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse _pageSurface.CurrentLayout.BubbleGrids Is Nothing Then
            Return persistentMultipleChoiceBubbles.AsReadOnly()
        End If

        Dim hasPersistentBubbleItems As Boolean = False

        For Each bubbleGrid As OMRBubbleGridLayoutItem In _pageSurface.CurrentLayout.BubbleGrids
            If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleItems Is Nothing OrElse bubbleGrid.BubbleItems.Count <= 0 Then
                Continue For
            End If

            hasPersistentBubbleItems = True
            ' One non-empty grid is enough to skip the rebuild, so the scan stops at the first one
            ' found.
            Exit For
        Next

        If Not hasPersistentBubbleItems Then
            _pageSurface.RebuildPersistentBubbleObjectHierarchy()
        End If

        For Each bubbleGrid As OMRBubbleGridLayoutItem In _pageSurface.CurrentLayout.BubbleGrids
            If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleItems Is Nothing OrElse IsPersistentTrueFalseBubbleGrid(bubbleGrid) Then
                Continue For
            End If

            For Each bubbleItem As OMRBubbleLayoutItem In bubbleGrid.BubbleItems
                If bubbleItem Is Nothing Then
                    Continue For
                End If

                persistentMultipleChoiceBubbles.Add(bubbleItem)
            Next
        Next

        ' Same ordering as the true/false list: question, paragraph, bubble order index, then a
        ' case-insensitive name.
        persistentMultipleChoiceBubbles.Sort(
            Function(leftItem As OMRBubbleLayoutItem, rightItem As OMRBubbleLayoutItem) As Integer
                If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                    Return 0
                End If

                If leftItem Is Nothing Then
                    Return 1
                End If

                If rightItem Is Nothing Then
                    Return -1
                End If

                Dim comparisonValue As Integer = leftItem.QuestionOrder.CompareTo(rightItem.QuestionOrder)
                If comparisonValue <> 0 Then
                    Return comparisonValue
                End If

                comparisonValue = leftItem.ParagraphOrder.CompareTo(rightItem.ParagraphOrder)
                If comparisonValue <> 0 Then
                    Return comparisonValue
                End If

                comparisonValue = leftItem.BubbleOrderIndex.CompareTo(rightItem.BubbleOrderIndex)
                If comparisonValue <> 0 Then
                    Return comparisonValue
                End If

                Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
            End Function)

        Return persistentMultipleChoiceBubbles.AsReadOnly()
    End Function

    ''' <summary>
    ''' Maps each paragraph number to the id of the true/false bubble picked by a pink correction
    ''' shape. Shapes are visited in list order and the first one found wins for each paragraph. If
    ''' shapes point at bubbles X and then Y, both in paragraph 2, the result is {2: X}.
    ''' </summary>
    Public Function GetPersistentTrueFalseSelectionByParagraph() As IReadOnlyDictionary(Of Integer, String)
        Dim persistentSelectionsByParagraph As New Dictionary(Of Integer, String)()

        ' A layout with no shapes list returns an empty map without calling
        ' `GetTrueFalseBubbleObjects`, so no rebuild happens in that case.
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse _pageSurface.CurrentLayout.Shapes Is Nothing Then
            Return persistentSelectionsByParagraph
        End If

        ' This call can rebuild the bubble hierarchy as a side effect before the shapes are
        ' matched.
        Dim trueFalseBubbles As IReadOnlyList(Of OMRBubbleLayoutItem) = GetTrueFalseBubbleObjects()
        For Each pinkShape As OMRShapeLayoutItem In _pageSurface.CurrentLayout.Shapes
            If pinkShape Is Nothing OrElse String.IsNullOrWhiteSpace(pinkShape.BubbleCorrectionSourceBubbleId) Then
                Continue For
            End If

            Dim sourceBubble As OMRBubbleLayoutItem = Nothing
            ' Linear, case-insensitive id search. Shapes whose source bubble is not a true/false
            ' bubble find nothing and are skipped.
            For Each bubbleItem As OMRBubbleLayoutItem In trueFalseBubbles
                If bubbleItem IsNot Nothing AndAlso
                   String.Equals(bubbleItem.Id, pinkShape.BubbleCorrectionSourceBubbleId, StringComparison.OrdinalIgnoreCase) Then
                    sourceBubble = bubbleItem
                    Exit For
                End If
            Next

            ' Bubbles without a positive paragraph number cannot be keyed and are ignored.
            If sourceBubble Is Nothing OrElse sourceBubble.ParagraphOrder <= 0 Then
                Continue For
            End If

            ' A later shape in the same paragraph never replaces the first one found.
            If Not persistentSelectionsByParagraph.ContainsKey(sourceBubble.ParagraphOrder) Then
                persistentSelectionsByParagraph.Add(sourceBubble.ParagraphOrder, sourceBubble.Id)
            End If
        Next

        Return persistentSelectionsByParagraph
    End Function

    ''' <summary>
    ''' Out values are zeroed first, so a False result always leaves 0 in all four. Sizes are taken
    ''' as absolute values and must be finite and positive. A non-finite left or top is rebuilt from
    ''' the center: with width 5 and CenterXMm 20, left becomes 17.5.
    ''' </summary>
    Private Shared Function TryGetPersistentBubbleBounds(bubbleItem As OMRBubbleLayoutItem,
                                                         ByRef leftMm As Double,
                                                         ByRef topMm As Double,
                                                         ByRef widthMm As Double,
                                                         ByRef heightMm As Double) As Boolean
        leftMm = 0
        topMm = 0
        widthMm = 0
        heightMm = 0

        If bubbleItem Is Nothing Then
            Return False
        End If

        widthMm = Math.Abs(bubbleItem.WidthMm)
        heightMm = Math.Abs(bubbleItem.HeightMm)
        ' Checked after `Math.Abs`, so a size of -4 counts as 4 and only a zero or non-finite size
        ' fails here.
        If Double.IsNaN(widthMm) OrElse Double.IsInfinity(widthMm) OrElse widthMm <= 0 OrElse
           Double.IsNaN(heightMm) OrElse Double.IsInfinity(heightMm) OrElse heightMm <= 0 Then
            Return False
        End If

        leftMm = bubbleItem.LeftMm
        topMm = bubbleItem.TopMm

        If Double.IsNaN(leftMm) OrElse Double.IsInfinity(leftMm) Then
            If Double.IsNaN(bubbleItem.CenterXMm) OrElse Double.IsInfinity(bubbleItem.CenterXMm) Then
                Return False
            End If

            leftMm = bubbleItem.CenterXMm - (widthMm / 2.0)
        End If

        If Double.IsNaN(topMm) OrElse Double.IsInfinity(topMm) Then
            If Double.IsNaN(bubbleItem.CenterYMm) OrElse Double.IsInfinity(bubbleItem.CenterYMm) Then
                Return False
            End If

            topMm = bubbleItem.CenterYMm - (heightMm / 2.0)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Moves the grid that owns a bubble so the bubble lands on the selected rectangle, applying
    ''' the same offset to the whole grid. It acts only when the selected size matches the bubble
    ''' within 0.001 mm, so a selection of a different size leaves the grid alone. The new position
    ''' is clamped to the page range with the grid's visual margins.
    ''' </summary>
    Private Sub AlignPersistentBubbleGridWithSelectionGeometry(bubbleId As String,
                                                               gridId As String,
                                                               selectedLeftMm As Double,
                                                               selectedTopMm As Double,
                                                               selectedWidthMm As Double,
                                                               selectedHeightMm As Double)
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse
           String.IsNullOrWhiteSpace(bubbleId) OrElse
           Double.IsNaN(selectedLeftMm) OrElse Double.IsInfinity(selectedLeftMm) OrElse
           Double.IsNaN(selectedTopMm) OrElse Double.IsInfinity(selectedTopMm) OrElse
           Double.IsNaN(selectedWidthMm) OrElse Double.IsInfinity(selectedWidthMm) OrElse selectedWidthMm <= 0 OrElse
           Double.IsNaN(selectedHeightMm) OrElse Double.IsInfinity(selectedHeightMm) OrElse selectedHeightMm <= 0 Then
            Return
        End If

        ' The rebuild comes first, so the bubble positions read below match the grid's current
        ' placement.
        _pageSurface.RebuildPersistentBubbleObjectHierarchy()

        Dim ownerGridItem As OMRBubbleGridLayoutItem = Nothing
        ' The given grid id is trusted only if that grid really contains the bubble; otherwise
        ' every grid is searched in order.
        If Not String.IsNullOrWhiteSpace(gridId) Then
            ownerGridItem = FindPersistentBubbleGridById(_pageSurface.CurrentLayout, gridId)
            If ownerGridItem IsNot Nothing AndAlso
               OMRPageSurface.FindBubbleObjectById(ownerGridItem, bubbleId) Is Nothing Then
                ownerGridItem = Nothing
            End If
        End If

        If ownerGridItem Is Nothing AndAlso _pageSurface.CurrentLayout.BubbleGrids IsNot Nothing Then
            For Each bubbleGridItem As OMRBubbleGridLayoutItem In _pageSurface.CurrentLayout.BubbleGrids
                If bubbleGridItem Is Nothing Then
                    Continue For
                End If

                If OMRPageSurface.FindBubbleObjectById(bubbleGridItem, bubbleId) IsNot Nothing Then
                    ownerGridItem = bubbleGridItem
                    Exit For
                End If
            Next
        End If

        If ownerGridItem Is Nothing Then
            Return
        End If

        Dim sourceBubbleLeftMm As Double
        Dim sourceBubbleTopMm As Double
        Dim sourceBubbleWidthMm As Double
        Dim sourceBubbleHeightMm As Double
        ' Stops when the bubble has no usable bounds, or when the selected width or height differs
        ' from the bubble's by more than 0.001 mm.
        If Not TryGetPersistentBubbleBounds(
            OMRPageSurface.FindBubbleObjectById(ownerGridItem, bubbleId),
            sourceBubbleLeftMm,
            sourceBubbleTopMm,
            sourceBubbleWidthMm,
            sourceBubbleHeightMm) OrElse
           Math.Abs(sourceBubbleWidthMm - selectedWidthMm) > 0.001 OrElse
           Math.Abs(sourceBubbleHeightMm - selectedHeightMm) > 0.001 Then
            Return
        End If

        ' Example: a bubble at (30, 40) selected at (32, 41) gives a delta of (2, 1), so a grid at
        ' (25, 35) is requested at (27, 36).
        Dim requestedBubbleDeltaX As Double = selectedLeftMm - sourceBubbleLeftMm
        Dim requestedBubbleDeltaY As Double = selectedTopMm - sourceBubbleTopMm
        ' Offsets within a millionth of a millimetre count as no move, which avoids an extra
        ' rebuild.
        If Math.Abs(requestedBubbleDeltaX) <= 0.000001 AndAlso Math.Abs(requestedBubbleDeltaY) <= 0.000001 Then
            Return
        End If

        Dim requestedGridLeftMm As Double = ownerGridItem.LeftMm + requestedBubbleDeltaX
        Dim requestedGridTopMm As Double = ownerGridItem.TopMm + requestedBubbleDeltaY
        Dim gridWidthMm As Double = OMRPageSurface.GetBubbleGridWidthMillimeters(ownerGridItem)
        Dim gridHeightMm As Double = OMRPageSurface.GetBubbleGridHeightMillimeters(ownerGridItem)
        Dim leftVisualMarginMm As Double = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(ownerGridItem)
        Dim rightVisualMarginMm As Double = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(ownerGridItem)
        Dim topVisualMarginMm As Double = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(ownerGridItem)
        Dim bottomVisualMarginMm As Double = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(ownerGridItem)

        ' The left edge is clamped between the left margin and 210 minus grid width minus right
        ' margin. With width 100 and right margin 5, a requested 120 becomes 105; with left margin
        ' 3, a requested 1 becomes 3. If the upper bound falls below the margin, the margin wins.
        ' The top edge is handled the same way against 297.
        ownerGridItem.LeftMm = Math.Max(leftVisualMarginMm, Math.Min(210.0 - gridWidthMm - rightVisualMarginMm, requestedGridLeftMm))
        ownerGridItem.TopMm = Math.Max(topVisualMarginMm, Math.Min(297.0 - gridHeightMm - bottomVisualMarginMm, requestedGridTopMm))
        ' Rebuilt again so the bubbles take on the grid's new position.
        _pageSurface.RebuildPersistentBubbleObjectHierarchy()
    End Sub

    ''' <summary>
    ''' Keeps at most one pink correction shape per source bubble, and at most one per non-empty
    ''' parent label, reusing and realigning an existing shape when there is one. Otherwise it adds
    ''' a new circle on the bubble. Returns False only when the surface, the bubble or its bounds
    ''' are missing.
    ''' </summary>
    Public Function CreatePersistentPinkCorrectionFromBubbleId(bubbleId As String) As Boolean
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse String.IsNullOrWhiteSpace(bubbleId) Then
            Return False
        End If

        ' The rebuild runs before the lookup, so the bubble's id and bounds are current.
        _pageSurface.RebuildPersistentBubbleObjectHierarchy()

        Dim sourceBubble As OMRBubbleLayoutItem = FindPersistentBubbleObjectById(_pageSurface.CurrentLayout, bubbleId)
        If sourceBubble Is Nothing Then
            Return False
        End If

        Dim bubbleLeftMm As Double
        Dim bubbleTopMm As Double
        Dim bubbleWidthMm As Double
        Dim bubbleHeightMm As Double
        If Not TryGetPersistentBubbleBounds(sourceBubble, bubbleLeftMm, bubbleTopMm, bubbleWidthMm, bubbleHeightMm) Then
            Return False
        End If

        If _pageSurface.CurrentLayout.Shapes Is Nothing Then
            _pageSurface.CurrentLayout.Shapes = New List(Of OMRShapeLayoutItem)()
        End If

        Dim correctionShape As OMRShapeLayoutItem = Nothing
        Dim duplicateCorrectionShapes As New List(Of OMRShapeLayoutItem)()
        Dim sourceBubbleParentLabelId As String = If(sourceBubble.ParentLabelId, String.Empty).Trim()
        ' The first shape pointing at this bubble is kept. Later shapes for the same bubble, and
        ' shapes for other bubbles under the same parent label, are queued for removal. For
        ' example, if label L holds bubbles T and F and F already has a shape, asking for T
        ' removes F's shape and then creates one for T.
        For Each existingShape As OMRShapeLayoutItem In _pageSurface.CurrentLayout.Shapes
            If existingShape Is Nothing OrElse String.IsNullOrWhiteSpace(existingShape.BubbleCorrectionSourceBubbleId) Then
                Continue For
            End If

            If String.Equals(existingShape.BubbleCorrectionSourceBubbleId, sourceBubble.Id, StringComparison.OrdinalIgnoreCase) Then
                If correctionShape Is Nothing Then
                    correctionShape = existingShape
                Else
                    duplicateCorrectionShapes.Add(existingShape)
                End If
                Continue For
            End If

            Dim existingBubble As OMRBubbleLayoutItem =
                FindPersistentBubbleObjectById(_pageSurface.CurrentLayout, existingShape.BubbleCorrectionSourceBubbleId)
            ' An empty parent label on the source bubble turns off sibling removal; the other
            ' bubble's label is compared untrimmed against the trimmed source label.
            If existingBubble IsNot Nothing AndAlso
               sourceBubbleParentLabelId.Length > 0 AndAlso
               String.Equals(existingBubble.ParentLabelId, sourceBubbleParentLabelId, StringComparison.OrdinalIgnoreCase) Then
                duplicateCorrectionShapes.Add(existingShape)
            End If
        Next

        ' Removal happens after the loop, because changing `Shapes` during its own For Each would
        ' throw.
        For Each duplicateCorrectionShape As OMRShapeLayoutItem In duplicateCorrectionShapes
            _pageSurface.CurrentLayout.Shapes.Remove(duplicateCorrectionShape)
        Next

        If correctionShape IsNot Nothing Then
            ' True when any stored bound is non-finite or differs from the bubble's by more than a
            ' millionth of a millimetre.
            Dim requiresBoundsCorrection As Boolean =
                Double.IsNaN(correctionShape.LeftMm) OrElse Double.IsInfinity(correctionShape.LeftMm) OrElse
                Double.IsNaN(correctionShape.TopMm) OrElse Double.IsInfinity(correctionShape.TopMm) OrElse
                Double.IsNaN(correctionShape.WidthMm) OrElse Double.IsInfinity(correctionShape.WidthMm) OrElse
                Double.IsNaN(correctionShape.HeightMm) OrElse Double.IsInfinity(correctionShape.HeightMm) OrElse
                Math.Abs(correctionShape.LeftMm - bubbleLeftMm) > 0.000001 OrElse
                Math.Abs(correctionShape.TopMm - bubbleTopMm) > 0.000001 OrElse
                Math.Abs(correctionShape.WidthMm - bubbleWidthMm) > 0.000001 OrElse
                Math.Abs(correctionShape.HeightMm - bubbleHeightMm) > 0.000001

            ' Bounds are always rewritten, but only a real difference or a removed duplicate leads
            ' to a commit below.
            correctionShape.LeftMm = bubbleLeftMm
            correctionShape.TopMm = bubbleTopMm
            correctionShape.WidthMm = bubbleWidthMm
            correctionShape.HeightMm = bubbleHeightMm
            ' Half the smaller side makes the shape fully rounded: a 5 × 4 bubble gets a radius of
            ' 2.
            correctionShape.CornerRadiusMm = Math.Min(bubbleWidthMm, bubbleHeightMm) / 2.0
            correctionShape.BubbleCorrectionSourceBubbleName = sourceBubble.Name
            ' Selection is recorded even while refreshes are deferred.
            _selectedRuntimeDesignerObjectId = correctionShape.Id

            ' While deferred, the pending flag stays True so later code knows a commit is still
            ' owed. Otherwise it is cleared before committing, with the description naming the
            ' bounds fix ahead of duplicate removal.
            If duplicateCorrectionShapes.Count > 0 OrElse requiresBoundsCorrection Then
                _pendingPersistentPinkCorrectionRefresh = True
                If Not _deferPersistentPinkCorrectionRefresh Then
                    _pendingPersistentPinkCorrectionRefresh = False
                    CommitLayoutChangeAndRefreshPageInPlace(
                        If(requiresBoundsCorrection,
                           "Align answer bubble correction with source bubble",
                           "Remove duplicate answer bubble correction"))
                End If
            End If

            ' The selection event is also held back while deferred, so listeners are not told
            ' about a shape before the layout is committed.
            If Not _deferPersistentPinkCorrectionRefresh Then
                RaiseEvent RuntimeDesignerObjectSelected(
                    Me,
                    New OMRDesignerObjectSelectionChangedEventArgs(
                        correctionShape.Id,
                        "Pink Correction"))
            End If
            Return True
        End If

        ' The new shape takes the next z-index from the layout.
        Dim nextShapeZIndex As Integer = GetNextPersistentShapeZIndex(_pageSurface.CurrentLayout)
        ' The id is `BubbleHighlightIdPrefix` followed by a GUID in "N" format (32 hex digits, no
        ' hyphens). The source bubble id and name link the shape back to its bubble for the
        ' lookups above.
        Dim newCorrectionShape As New OMRShapeLayoutItem With {
            .Id = BubbleHighlightIdPrefix & Guid.NewGuid().ToString("N"),
            .Name = CreateNextPersistentPinkCorrectionName(_pageSurface.CurrentLayout),
            .ShapeType = OMRShapeType.Circle,
            .LeftMm = bubbleLeftMm,
            .TopMm = bubbleTopMm,
            .WidthMm = bubbleWidthMm,
            .HeightMm = bubbleHeightMm,
            .BorderColorArgb = Color.FromArgb(176, 79, 194).ToArgb(),
            .BorderWidthMm = 0.18,
            .BorderStyle = OMRLineStyle.Solid,
            .FillEnabled = True,
            .FillColorArgb = Color.FromArgb(226, 139, 239).ToArgb(),
            .CornerRadiusMm = Math.Min(bubbleWidthMm, bubbleHeightMm) / 2.0,
            .Opacity = 100,
            .IsVisible = True,
            .IsLocked = False,
            .ZIndex = nextShapeZIndex,
            .BubbleCorrectionSourceBubbleId = sourceBubble.Id,
            .BubbleCorrectionSourceBubbleName = sourceBubble.Name
        }

        ' Adding a shape always sets the pending flag; it is cleared and committed right away
        ' unless refreshes are deferred.
        _pageSurface.CurrentLayout.Shapes.Add(newCorrectionShape)
        _selectedRuntimeDesignerObjectId = newCorrectionShape.Id
        _pendingPersistentPinkCorrectionRefresh = True
        If Not _deferPersistentPinkCorrectionRefresh Then
            _pendingPersistentPinkCorrectionRefresh = False
            CommitLayoutChangeAndRefreshPageInPlace("Fill selected answer bubble pink")
        End If

        ' As with a reused shape, the selection event is raised only when refreshes are not
        ' deferred.
        If Not _deferPersistentPinkCorrectionRefresh Then
            RaiseEvent RuntimeDesignerObjectSelected(
                Me,
                New OMRDesignerObjectSelectionChangedEventArgs(
                    newCorrectionShape.Id,
                    "Pink Correction"))
        End If
        Return True
    End Function

End Class
