' Pushes the question-paper designer's state into the hosted web page by building JavaScript calls
' and running them through ExecuteScriptSafelyAsync. Bubble data from the answer-sheet page
' designer is flattened into anonymous objects and serialized to JSON. Line snap state and text
' frame inspector choices are sent to the page in the same way. Every script checks that its page
' function exists (with && or if) before calling it, so a page without that function skips the
' call. The inspector handlers keep their own color and no-fill fields, so later calls can resend
' the last chosen color.
Imports System.Data.Common
Imports System.Drawing.Drawing2D

Imports System.Text.Json

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns before doing anything until the web view is ready. If no page designer resolves, an
    ''' empty list is still sent to the page.
    ''' </summary>
    Private Async Function RefreshTrueFalseBubblePickerInWebViewAsync() As Task
        If Not IsWebViewReadyValue Then Exit Function
        EnsureAnswerSheetPageSurfaceLayoutHooked()

        Dim questionItems As New List(Of Object)
        Dim pageDesigner = ResolveAnswerSheetPageDesigner()
        If pageDesigner IsNot Nothing Then
            ' Runs before the bubble lists are read, so any grids it adds can appear in the lists
            ' below.
            Dim automaticQuestionBubbleGridRequirements = BuildAutomaticQuestionBubbleGridRequirements()
            If automaticQuestionBubbleGridRequirements.Count > 0 Then
                pageDesigner.EnsureAutomaticQuestionBubbleGrids(automaticQuestionBubbleGridRequirements)
            End If

            ' Maps each paragraph order to one selected bubble id. A bubble is marked selected
            ' only when its id equals that entry, ignoring case. For example, if paragraph 3 maps
            ' to "tf-3b", then of paragraph 3's bubbles only "tf-3b" gets selected = true.
            Dim persistentTrueFalseSelectionByParagraph = pageDesigner.GetPersistentTrueFalseSelectionByParagraph()
            For Each bubbleItem In pageDesigner.GetTrueFalseBubbleObjects()
                ' Bubbles with no id are skipped, so every item sent carries a usable id.
                If bubbleItem Is Nothing OrElse String.IsNullOrWhiteSpace(bubbleItem.Id) Then Continue For
                Dim persistentSelectedId As String = String.Empty
                If persistentTrueFalseSelectionByParagraph.ContainsKey(bubbleItem.ParagraphOrder) Then
                    persistentSelectedId = persistentTrueFalseSelectionByParagraph(bubbleItem.ParagraphOrder)
                End If
                questionItems.Add(New With {
                    .id = bubbleItem.Id,
                    .name = bubbleItem.Name,
                    .parentLabelId = bubbleItem.ParentLabelId,
                    .questionType = bubbleItem.QuestionType,
                    .questionOrder = bubbleItem.QuestionOrder,
                    .paragraphOrder = bubbleItem.ParagraphOrder,
                    .bubbleOrderIndex = bubbleItem.BubbleOrderIndex,
                    .bubbleOrder = bubbleItem.BubbleOrder,
                    .selected = String.Equals(persistentSelectedId, bubbleItem.Id, StringComparison.OrdinalIgnoreCase)
                })
            Next

            ' Multiple-choice bubbles use the same object shape as true/false ones, but they are
            ' always sent with selected = False.
            For Each bubbleItem In pageDesigner.GetMultipleChoiceBubbleObjects()
                If bubbleItem Is Nothing OrElse String.IsNullOrWhiteSpace(bubbleItem.Id) Then Continue For
                questionItems.Add(New With {
                    .id = bubbleItem.Id,
                    .name = bubbleItem.Name,
                    .parentLabelId = bubbleItem.ParentLabelId,
                    .questionType = bubbleItem.QuestionType,
                    .questionOrder = bubbleItem.QuestionOrder,
                    .paragraphOrder = bubbleItem.ParagraphOrder,
                    .bubbleOrderIndex = bubbleItem.BubbleOrderIndex,
                    .bubbleOrder = bubbleItem.BubbleOrder,
                    .selected = False
                })
            Next
        End If

        ' An empty list serializes to [], so the page function always receives an array.
        Dim optionsJson As String = JsonSerializer.Serialize(questionItems)
        Await ExecuteScriptSafelyAsync("window.setTrueFalseBubbleOptions&&window.setTrueFalseBubbleOptions(" & optionsJson & ");")
    End Function

    Private Async Function SyncQuestionPaperLineSnapStateAsync() As Task
        ' These are written as JavaScript boolean literals so they can be spliced straight into
        ' the script text.
        Dim snapEnabledJsValue As String = If(LineSnapEnabledValue, "true", "false")
        Dim altPressedJsValue As String = If(LineSnapAltPhysicalDown, "true", "false")

        ' Prefers the combined setter. When the page lacks it, the script falls back to two
        ' separate setters, and each one is guarded on its own.
        Await ExecuteScriptSafelyAsync(
            "if(window.questionPaperLineSetSnapState){window.questionPaperLineSetSnapState(" & snapEnabledJsValue & "," & altPressedJsValue & ");}" &
            "else{window.questionPaperLineSetSnapEnabled&&window.questionPaperLineSetSnapEnabled(" & snapEnabledJsValue & ");window.questionPaperLineSetSnapAltDown&&window.questionPaperLineSetSnapAltDown(" & altPressedJsValue & ");}")
    End Function

    ''' <summary>
    ''' Serializing both the name and the value turns them into quoted, escaped JavaScript literals.
    ''' checkOverflow is passed to the page as the third argument.
    ''' </summary>
    Private Async Function ApplySelectedTextFramePropertyAsync(propertyName As String, value As Object, Optional checkOverflow As Boolean = False) As Task
        Dim payload = "window.questionPaperTextFrameSetProperty&&window.questionPaperTextFrameSetProperty(" & JsonSerializer.Serialize(propertyName) & "," & JsonSerializer.Serialize(value) & "," & If(checkOverflow, "true", "false") & ");"
        Await ExecuteScriptSafelyAsync(payload)
    End Function

    Private Async Sub TextFrameInspectorFillButton_Click(sender As Object, e As EventArgs)
        Using colorDialog As New ColorDialog() With {
            .Color = TextFrameInspectorFillColorValue,
            .FullOpen = True
        }
            ' Cancelling the dialog leaves the stored fill state, the buttons and the page
            ' unchanged.
            If colorDialog.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub

            TextFrameInspectorFillColorValue = colorDialog.Color
            ' Choosing a fill color also turns off no-fill, in both the field and the button, so
            ' the page receives false with the new color.
            TextFrameInspectorNoFillValue = False
            TextFrameInspectorFillButton.ForeColor = colorDialog.Color
            TextFrameInspectorNoFillButton.Checked = False
            Await ExecuteScriptSafelyAsync("window.questionPaperTextFrameSetFill&&window.questionPaperTextFrameSetFill(" & JsonSerializer.Serialize(InspectorColorToHtml(colorDialog.Color)) & ",false);")
        End Using
    End Sub

    Private Async Sub TextFrameInspectorNoFillButton_Click(sender As Object, e As EventArgs)
        ' Toggles no-fill and resends the stored fill color along with the flag. For example,
        ' after picking red and toggling twice, the page receives red with true and then red with
        ' false, which restores the red fill.
        TextFrameInspectorNoFillValue = Not TextFrameInspectorNoFillValue
        TextFrameInspectorNoFillButton.Checked = TextFrameInspectorNoFillValue
        Await ExecuteScriptSafelyAsync("window.questionPaperTextFrameSetFill&&window.questionPaperTextFrameSetFill(" & JsonSerializer.Serialize(InspectorColorToHtml(TextFrameInspectorFillColorValue)) & "," & If(TextFrameInspectorNoFillValue, "true", "false") & ");")
    End Sub

    Private Async Sub TextFrameInspectorBorderButton_Click(sender As Object, e As EventArgs)
        Using colorDialog As New ColorDialog() With {
            .Color = TextFrameInspectorBorderColorValue,
            .FullOpen = True
        }
            If colorDialog.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub

            ' The border has no no-fill flag, so only the chosen color is stored and sent.
            TextFrameInspectorBorderColorValue = colorDialog.Color
            TextFrameInspectorBorderButton.ForeColor = colorDialog.Color
            Await ExecuteScriptSafelyAsync("window.questionPaperTextFrameSetBorderColor&&window.questionPaperTextFrameSetBorderColor(" & JsonSerializer.Serialize(InspectorColorToHtml(colorDialog.Color)) & ");")
        End Using
    End Sub

    Private Async Sub TextFrameInspectorFrontButton_Click(sender As Object, e As EventArgs)
        ' Front and back ordering keeps no state here and acts on whatever frame the page
        ' currently has selected.
        Await ExecuteScriptSafelyAsync("window.questionPaperTextFrameBringToFront&&window.questionPaperTextFrameBringToFront();")
    End Sub

    Private Async Sub TextFrameInspectorBackButton_Click(sender As Object, e As EventArgs)
        Await ExecuteScriptSafelyAsync("window.questionPaperTextFrameSendToBack&&window.questionPaperTextFrameSendToBack();")
    End Sub

End Class
