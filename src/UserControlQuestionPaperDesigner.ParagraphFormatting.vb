' Pushes editor state and paragraph formatting from this control into the WebView2 page by
' building short JavaScript calls and running them through ExecuteScriptSafelyAsync. When
' navigation succeeds, the handler restores the z-order of the floating hosts, re-applies the
' viewport and syncs the inspectors, line snapping, the current page and the true/false bubble
' picker. It then either queues the first full-sheet fit or brings the current page into view.
' Each apply method turns an enum or list into a JSON literal and wraps the call in an existence
' check, so the script does nothing if the page lacks that function.
Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    Private Async Sub WebViewDocument_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' A null argument or a failed navigation skips every step below.
        If e IsNot Nothing AndAlso e.IsSuccess Then
            ' The toolbox comes forward first, so the visible inspector hosts brought forward
            ' afterwards end up above it. Disposed or hidden hosts are left alone.
            FloatingTextToolbox.BringToFront()
            If TextFrameInspectorHost IsNot Nothing AndAlso Not TextFrameInspectorHost.IsDisposed AndAlso TextFrameInspectorHost.Visible Then
                TextFrameInspectorHost.BringToFront()
            End If
            If LineInspectorHost IsNot Nothing AndAlso Not LineInspectorHost.IsDisposed AndAlso LineInspectorHost.Visible Then
                LineInspectorHost.BringToFront()
            End If

            ' Re-apply the live document viewport after the initial WebView2 load.
            Await ApplyViewportStateToDocumentAsync()
            ' Each `&&` guard skips a sync function the page does not define.
            Await ExecuteScriptSafelyAsync("window.questionPaperSyncTextFrameInspectorHost&&window.questionPaperSyncTextFrameInspectorHost();window.questionPaperSyncLineInspectorHost&&window.questionPaperSyncLineInspectorHost();")
            Await SyncQuestionPaperLineSnapStateAsync()

            Await SelectPageInDocumentAsync(CurrentPageIndexValue, False)
            Await RefreshTrueFalseBubblePickerInWebViewAsync()
            QueueTrueFalseBubblePickerRefresh()

            ' On the first load, before the user has moved the viewport, the fit is queued. The
            ' early return then skips the page-visibility and reveal steps, which run only on
            ' later navigations.
            If Not HasAppliedInitialAnswerSheetViewportFit AndAlso
               Not HasUserAdjustedViewportPosition Then
                ' A fresh editor session should always open fitted to the
                ' full sheet, so do not override the single-page fit
                ' that users expect on the first open.
                QueueInitialAnswerSheetViewportFit()
                Return
            End If

            Await EnsureCurrentPageVisibleAsync(True)
            Await RevealPositionedQuestionPaperAsync()
        End If
    End Sub

    Private Async Function ApplyDocumentTextDefaultsToWebViewAsync() As Task
        Dim directionValue As String = TextDirectionToHtmlValue(DocumentModelValue.DefaultTextDirection)
        Dim alignmentValue As String = TextAlignmentToCssValue(DocumentModelValue.DefaultTextAlignment)
        ' Serializing each string gives a double-quoted JavaScript literal, and any quote or
        ' backslash in the value is escaped, so the value cannot break the surrounding script.
        Dim script As String = "if(window.questionPaperSetDocumentTextDefaults){window.questionPaperSetDocumentTextDefaults(" &
                               JsonSerializer.Serialize(directionValue) & "," &
                               JsonSerializer.Serialize(alignmentValue) & ");}"

        Await ExecuteScriptSafelyAsync(script)
    End Function

    Private Async Function ApplyCurrentParagraphDirectionAsync(direction As QuestionPaperTextDirection) As Task
        Dim directionValue As String = TextDirectionToHtmlValue(direction)
        Dim script As String = "if(window.questionPaperApplyTextDirection){window.questionPaperApplyTextDirection(" &
                               JsonSerializer.Serialize(directionValue) & ");}"

        Await ExecuteScriptSafelyAsync(script)
    End Function

    Private Async Function ApplyCurrentParagraphAlignmentAsync(alignment As QuestionPaperTextAlignment) As Task
        Dim alignmentValue As String = TextAlignmentToCssValue(alignment)
        Dim script As String = "if(window.questionPaperApplyTextAlignment){window.questionPaperApplyTextAlignment(" &
                               JsonSerializer.Serialize(alignmentValue) & ");}"

        Await ExecuteScriptSafelyAsync(script)
    End Function

    Private Async Function ApplyCurrentParagraphNumberingAsync(numberingStyle As QuestionPaperNumberingStyle) As Task
        Dim numberingValue As String = NumberingStyleToJavascriptValue(numberingStyle)
        Dim script As String = "if(window.questionPaperApplyNumbering){window.questionPaperApplyNumbering(" &
                               JsonSerializer.Serialize(numberingValue) & ");}"

        Await ExecuteScriptSafelyAsync(script)
    End Function

    Private Async Function ApplyCurrentParagraphCustomNumberingAsync(markerValues As IReadOnlyList(Of String)) As Task
        ' A null or empty list returns without running any script, which leaves the page's
        ' numbering unchanged.
        If markerValues Is Nothing OrElse markerValues.Count = 0 Then
            Exit Function
        End If

        ' The list serializes to a JSON array, which is also a valid JavaScript array literal and
        ' is passed as-is, for example ["a","b"].
        Dim markerValuesJson As String = JsonSerializer.Serialize(markerValues)
        Dim script As String = "if(window.questionPaperApplyCustomNumbering){window.questionPaperApplyCustomNumbering(" &
                               markerValuesJson & ");}"

        Await ExecuteScriptSafelyAsync(script)
    End Function

    Private Async Function ApplyFixedToolboxScreenScaleAsync(browserZoomFactor As Double) As Task
        ' A zero or negative zoom falls back to 1.
        If browserZoomFactor <= 0R Then
            browserZoomFactor = 1R
        End If

        ' The invariant culture always writes a decimal point. In a comma-decimal culture, 1.25
        ' would otherwise become "1,25", which JavaScript would read as two arguments.
        Dim browserZoomFactorValue As String = browserZoomFactor.ToString(CultureInfo.InvariantCulture)
        Dim script As String = "window.questionPaperSetToolboxBrowserZoom&&window.questionPaperSetToolboxBrowserZoom(" &
                               browserZoomFactorValue & ");"

        Await ExecuteScriptSafelyAsync(script)
    End Function

End Class
