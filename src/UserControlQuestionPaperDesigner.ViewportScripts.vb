' Sends designer state (grid, scrollbars, pan mode, selected page, page position and mouse
' panning) to the hosted WebView2 page as small JavaScript calls built from invariant-culture
' text. All of them go through ExecuteScriptSafelyAsync, which skips the call when the view isn't
' ready or is disposed and swallows disposal and invalid-operation errors. Most scripts check that
' the page-defined function exists before calling it. A one-shot timer tick runs the startup fit
' once the control is visible and large enough.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Text.Json

Partial Public Class UserControlQuestionPaperDesigner
    Inherits System.Windows.Forms.UserControl

    Private Async Function ApplyViewportStateToDocumentAsync() As Task

        If Not Me.IsWebViewReadyValue OrElse Me.WebViewDocument.CoreWebView2 Is Nothing Then
            Exit Function
        End If

        ' Percent becomes a fraction (40 gives 0.4). Invariant culture keeps the decimal point as
        ' ".", because a "," would split the value into two JavaScript arguments.
        Dim scriptOpacity As Double = Me.ViewportPageGridOpacityPercentValue / 100.0R
        Dim opacityText As String = scriptOpacity.ToString(CultureInfo.InvariantCulture)
        ' VB's Boolean.ToString gives "True", which JavaScript doesn't accept, so lowercase
        ' literals are written out.
        Dim gridVisibleText As String = If(Me.ViewportPageGridVisibleValue, "true", "false")
        Dim scrollbarVisibleText As String = If(Me.ViewportScrollbarsVisibleValue, "true", "false")
        Dim scenePanModeText As String = If(Me.ViewportScenePanModeValue, "true", "false")
        ' The && guard turns the call into a no-op while the page hasn't defined the function yet.
        Await Me.ExecuteScriptSafelyAsync("window.questionPaperApplyViewportState&&window.questionPaperApplyViewportState(" & gridVisibleText & "," & opacityText & "," & scrollbarVisibleText & "," & scenePanModeText & ");")

    End Function

    Private Async Function SelectPageInDocumentAsync(ByVal pageIndex As Integer, ByVal scrollToPage As Boolean) As Task

        If Not Me.IsWebViewReadyValue Then
            Exit Function
        End If

        Dim pageIndexText As String = pageIndex.ToString(CultureInfo.InvariantCulture)
        Dim scrollText As String = If(scrollToPage, "true", "false")
        Await Me.ExecuteScriptSafelyAsync("window.questionPaperSetSelectedPage&&window.questionPaperSetSelectedPage(" & pageIndexText & "," & scrollText & ");")

    End Function

    Private Async Function RevealPositionedQuestionPaperAsync() As Task

        ' The reveal runs only once, because the flag is cleared after the script.
        If Not Me.HideFirstQuestionPaperFrameValue Then
            Exit Function
        End If

        Await Me.ExecuteScriptSafelyAsync("var stage=document.getElementById('questionDocumentStage');if(stage){stage.classList.remove('qp-position-pending');}")
        Me.HideFirstQuestionPaperFrameValue = False

    End Function

    Private Async Function EnsureCurrentPageVisibleAsync(Optional ByVal forceHorizontalCenter As Boolean = False) As Task

        ' The index is sent only when it falls inside the page list, so the script never gets an
        ' index for a page that doesn't exist.
        If Me.IsWebViewReadyValue AndAlso Me.CurrentPageIndexValue >= 0 AndAlso Me.CurrentPageIndexValue < Me.DocumentModelValue.Pages.Count Then
            Dim pageIndexText As String = Me.CurrentPageIndexValue.ToString(CultureInfo.InvariantCulture)
            Await Me.ExecuteScriptSafelyAsync("window.questionPaperPositionPage&&window.questionPaperPositionPage(" & pageIndexText & ");")
        End If

    End Function

    Private Async Function PanViewportByMouseDeltaAsync(ByVal deltaX As Integer, ByVal deltaY As Integer) As Task

        Dim deltaXText As String = deltaX.ToString(CultureInfo.InvariantCulture)
        Dim deltaYText As String = deltaY.ToString(CultureInfo.InvariantCulture)
        ' The delta is subtracted so the content follows the mouse: dragging right by 10 scrolls
        ' left by 10.
        Dim script As String = "(function(){const s=document.scrollingElement||document.documentElement;if(!s){return false;}s.scrollLeft-=" & deltaXText & ";s.scrollTop-=" & deltaYText & ";return true;})();"
        Await Me.ExecuteScriptSafelyAsync(script)

    End Function

    Private Async Function ExecuteScriptSafelyAsync(ByVal script As String) As Task

        If String.IsNullOrWhiteSpace(script) OrElse Not Me.IsWebViewReadyValue OrElse Me.WebViewDocument Is Nothing OrElse Me.WebViewDocument.IsDisposed OrElse Me.WebViewDocument.CoreWebView2 Is Nothing Then
            Exit Function
        End If

        Try

            ' Disposal or invalid-operation errors from a closing view are ignored, so callers
            ' never see them.
            Await Me.WebViewDocument.CoreWebView2.ExecuteScriptAsync(script)

        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try

    End Function

    Private Async Sub InitialViewportFitTimer_Tick(sender As Object, e As EventArgs)

        ' The timer is stopped first, so each start yields at most one fit attempt.
        Me.InitialViewportFitTimer.Stop()

        If Me.HasAppliedInitialAnswerSheetViewportFit OrElse Me.HasUserAdjustedViewportPosition Then
            Exit Sub
        End If

        ' IsInitialFitRunning stops a second tick from starting a fit while the awaited one is
        ' still in progress.
        If Not Me.Visible OrElse Not Me.IsWebViewReadyValue OrElse Me.PanelWorkspace.ClientSize.Width < 300 OrElse Me.PanelWorkspace.ClientSize.Height < 300 OrElse Me.IsInitialFitRunning Then
            Exit Sub
        End If

        Me.IsInitialFitRunning = True

        Try

            Await Me.ApplyAnswerSheetStartupFitPageAsync()

        Finally

            ' Finally clears the flag even if the fit throws.
            Me.IsInitialFitRunning = False

        End Try

    End Sub

End Class
