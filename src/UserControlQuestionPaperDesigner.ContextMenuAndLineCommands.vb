' Handlers for the editor's context menu, line inspector and toolbox pass each action to the
' hosted editor page as a script string run through ExecuteScriptSafelyAsync. Each script calls
' its window function only when the page has defined it, so an action sent before the page is
' ready does nothing rather than raising a script error. Line property edits go through
' ApplySelectedLinePropertyAsync, which turns the name and value into JSON literals. A retry timer
' keeps refreshing the true/false bubble picker until the answer sheet has bubbles or the tries
' run out.
Imports System.Text.Json

Partial Public Class UserControlQuestionPaperDesigner
    Inherits System.Windows.Forms.UserControl

    Private Async Sub TextFormatInspectorPasteFormattedMenuItem_Click(sender As Object, e As EventArgs)
        Await PasteQuestionPaperClipboardAsync(True)
    End Sub

    Private Async Sub TextFormatInspectorPastePlainMenuItem_Click(sender As Object, e As EventArgs)
        Await PasteQuestionPaperClipboardAsync(False)
    End Sub

    Private Async Sub TextFormatInspectorSelectAllMenuItem_Click(sender As Object, e As EventArgs)
        Await ExecuteScriptSafelyAsync("window.questionPaperSelectAllText&&window.questionPaperSelectAllText();")
        ' Runs only after the script has finished, so keyboard focus returns to the editor once
        ' the selection has changed.
        RestoreQuestionPaperEditorKeyboardFocus()
    End Sub

    Private Async Sub TextFormatInspectorClearAllMenuItem_Click(sender As Object, e As EventArgs)
        Await ExecuteScriptSafelyAsync("window.questionPaperClearAllText&&window.questionPaperClearAllText();")
        RestoreQuestionPaperEditorKeyboardFocus()
    End Sub

    Private Async Function ApplySelectedLinePropertyAsync(propertyName As String, value As Object) As Task
        ' A blank name is dropped before any script is built, so the page never receives an empty
        ' property name.
        If String.IsNullOrWhiteSpace(propertyName) Then
            Return
        End If

        ' Serializing gives quoted, escaped literals that can be placed directly in the script,
        ' e.g. strokeColor becomes "strokeColor" with its quotes, while a number stays bare, like
        ' 2.
        Dim propertyNameJson As String = JsonSerializer.Serialize(propertyName)
        Dim valueJson As String = JsonSerializer.Serialize(value)
        Await ExecuteScriptSafelyAsync("window.questionPaperLineSetProperty&&window.questionPaperLineSetProperty(" & propertyNameJson & "," & valueJson & ");")
    End Function

    Private Async Sub LineInspectorColorButton_Click(sender As Object, e As EventArgs)
        Using colorDialog As New ColorDialog With {.Color = LineInspectorColorValue, .FullOpen = True}
            If colorDialog.ShowDialog(FindForm()) <> DialogResult.OK Then
                Return
            End If

            LineInspectorColorValue = colorDialog.Color
            LineInspectorColorButton.ForeColor = colorDialog.Color
            Await ApplySelectedLinePropertyAsync("strokeColor", InspectorColorToHtml(colorDialog.Color))
        End Using
    End Sub

    Private Async Sub LineInspectorFrontButton_Click(sender As Object, e As EventArgs)
        Await ExecuteScriptSafelyAsync("window.questionPaperLineBringToFront&&window.questionPaperLineBringToFront();")
    End Sub

    Private Async Sub LineInspectorBackButton_Click(sender As Object, e As EventArgs)
        Await ExecuteScriptSafelyAsync("window.questionPaperLineSendToBack&&window.questionPaperLineSendToBack();")
    End Sub

    Private Async Sub ToolboxObjectSnapButton_Click(sender As Object, e As EventArgs)
        ' Turning snap off also clears LineSnapAltPhysicalDown, so that flag is never left set
        ' while snapping is disabled.
        LineSnapEnabledValue = Not LineSnapEnabledValue
        If Not LineSnapEnabledValue Then
            LineSnapAltPhysicalDown = False
        End If
        ApplyQuestionPaperLineSnapButtonVisual()
        ' The button visual is updated first, then the new state is sent to the page.
        Await SyncQuestionPaperLineSnapStateAsync()
    End Sub

    Private Async Sub TrueFalseBubblePickerRetryTimer_Tick(sender As Object, e As EventArgs)
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' The count goes up before the refresh, so the limit of 16 below includes this tick.
        TrueFalseBubblePickerRetryCount += 1
        EnsureAnswerSheetPageSurfaceLayoutHooked()
        Await RefreshTrueFalseBubblePickerInWebViewAsync()

        Dim pageDesigner As UserControlOMRPageDesigner = ResolveAnswerSheetPageDesigner()
        ' Stops once the page designer holds any true/false or multiple-choice bubbles, or
        ' once the retry count reaches 16, so the timer cannot tick
        ' forever.
        If (pageDesigner IsNot Nothing AndAlso (pageDesigner.GetTrueFalseBubbleObjects().Count > 0 OrElse pageDesigner.GetMultipleChoiceBubbleObjects().Count > 0)) OrElse TrueFalseBubblePickerRetryCount >= 16 Then
            TrueFalseBubblePickerRetryTimer.Stop()
        End If
    End Sub

End Class
