' Handles the clicks that switch the designer's edit tools (move, resize, bubble selection and
' pink fill) and the designer events that bubble selection depends on. Tool modes are kept
' mutually exclusive: each click that turns a tool on first turns off the conflicting modes, and a
' click on an already active tool turns it off and usually returns to cursor mode. Bubble
' selection state lives in _omrBubbleSelectionModeEnabled and its button.
' ApplyOMRBubbleSelectionModeAsync pushes that state out after every change, and again when the
' designer reports a completed navigation or a ready web view. Selecting a bubble while selection
' mode is on tries to create a pink correction automatically.
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.Json
Imports ZXing
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.VisualBasic.Logging
Imports SkiaSharp.Views.Desktop
Imports SkiaSharp
Imports Microsoft.Win32
Imports OMRSheetDesigner.UserControlomrPageDesigner

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set while an automatic pink fill is running, including across its awaits. Selections that
    ''' arrive meanwhile only record their owner id and start no second fill. The Finally block
    ''' always clears it.
    ''' </summary>
    Private _omrAutomaticPinkFillInProgress As Boolean

    ''' <summary>
    ''' Toggles move mode. When move mode is already on, it is switched off; otherwise every other
    ''' conflicting mode is cleared and move mode is switched on.
    ''' </summary>
    Private Async Sub OMRMoveButton_Click(sender As Object, e As EventArgs)
        DeactivateRuntimeMeasurementInteractionForExternalTool()

        ' Deactivating the highlighter also drops move mode. The next check then finds move mode
        ' off, so a click while the highlighter is active always ends with move mode switched on
        ' rather than toggled off.
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed AndAlso UserControlomrPageDesigner1.IsBubbleHighlighterToolActive Then
            UserControlomrPageDesigner1.DeactivateBubbleHighlighterTool()
            RestoreBubbleHighlighterInactiveButtonVisual()

            If _omrMoveModeEnabled Then
                SetOMRMoveMode(False)
            End If
        End If

        If _omrMoveModeEnabled Then
            ' Read before leaving move mode. Cursor mode is restored only when the line creation
            ' tool is not active.
            Dim lineToolWasActive As Boolean = UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.RuntimeLineCreationToolActive
            SetOMRMoveMode(False)
            If Not lineToolWasActive Then
                SetOMRCursorMode(True)
            End If
            Return
        End If

        SetOMRCursorMode(False)

        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If

        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        If _omrResizeModeEnabled Then
            SetOMRResizeMode(False)
        End If

        If _omrBubbleSelectionModeEnabled Then
            ' The flag and button are cleared before applying, so the apply call sees selection
            ' mode as off.
            _omrBubbleSelectionModeEnabled = False
            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If
            Await ApplyOMRBubbleSelectionModeAsync()
        End If

        ' Cursor resources are loaded before move mode is enabled.
        Await ApplyOMRMoveCursorResourcesAsync()
        SetOMRMoveMode(True)
    End Sub

    ''' <summary>
    ''' Toggles bubble selection. Unlike move and resize, this also clears object multi-select
    ''' before enabling.
    ''' </summary>
    Private Async Sub OMRBubbleSelectionButton_Click(sender As Object, e As EventArgs)
        DeactivateRuntimeMeasurementInteractionForExternalTool()

        If _omrBubbleSelectionModeEnabled Then
            _omrBubbleSelectionModeEnabled = False
            SetOMRBubblePinkFillButtonEnabled(False)
            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If
            Await ApplyOMRBubbleSelectionModeAsync()
            SetOMRCursorMode(True)
            Return
        End If

        SetOMRCursorMode(False)

        If _omrObjectMultiSelectModeEnabled Then
            SetOMRObjectMultiSelectMode(False)
        End If

        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If

        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        If _omrResizeModeEnabled Then
            SetOMRResizeMode(False)
        End If

        If _omrMoveModeEnabled Then
            SetOMRMoveMode(False)
        End If

        _omrBubbleSelectionModeEnabled = True
        SetOMRBubblePinkFillButtonEnabled(False)
        If _omrBubbleSelectionButton IsNot Nothing Then
            _omrBubbleSelectionButton.IsActive = True
        End If
        Await ApplyOMRBubbleSelectionModeAsync()
    End Sub

    ''' <summary>
    ''' Does nothing outside bubble selection mode or without the button. On success it leaves
    ''' selection mode and returns to cursor mode. On failure it forgets the selected owner and
    ''' resets the button state with 0.
    ''' </summary>
    Private Async Sub OMRBubblePinkFillButton_Click(sender As Object, e As EventArgs)
        If Not _omrBubbleSelectionModeEnabled OrElse _omrBubblePinkFillButton Is Nothing Then
            Return
        End If

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.CreatePersistentPinkCorrectionFromSelectedBubbleGeometry() Then
            _omrBubbleSelectionModeEnabled = False
            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If
            Await ApplyOMRBubbleSelectionModeAsync()
            SetOMRCursorMode(True)
            Return
        End If

        _omrSelectedBubbleOwnerId = String.Empty
        UpdateOMRPinkFillButtonState(0)
    End Sub

    Private Async Sub OMRPageDesigner_RuntimeObjectSelected(sender As Object, e As OMRDesignerObjectSelectionChangedEventArgs)
        If Not _omrBubbleSelectionModeEnabled OrElse e Is Nothing OrElse Not String.Equals(e.ObjectType, "Bubble", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' A null or whitespace-only ObjectId trims to "" and is ignored.
        Dim selectedBubbleOwnerId As String = If(e.ObjectId, String.Empty).Trim()
        If selectedBubbleOwnerId.Length = 0 Then
            Return
        End If

        ' Recorded before the reentrancy check, so the latest selection is kept even while an
        ' earlier fill is still running.
        _omrSelectedBubbleOwnerId = selectedBubbleOwnerId

        If _omrAutomaticPinkFillInProgress Then
            Return
        End If

        _omrAutomaticPinkFillInProgress = True

        Try
            ' On success, unlike the manual button, selection mode stays on. After a 40 ms delay,
            ' the page's clear-selection hook runs if it exists, and the mode is then reapplied.
            ' Mode and disposal are rechecked after each await because the user may leave the mode
            ' meanwhile.
            If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.CreatePersistentPinkCorrectionFromSelectedBubbleGeometry() Then
                _omrSelectedBubbleOwnerId = String.Empty
                UpdateOMRPinkFillButtonStateOnUiThread(0)

                If _omrBubbleSelectionModeEnabled AndAlso Not IsDisposed Then
                    Await Task.Delay(40)
                    Await ExecuteOMRWebViewScriptAsync("if(window.__omrClearBubbleSelectionAfterPink){window.__omrClearBubbleSelectionAfterPink();}")

                    If _omrBubbleSelectionModeEnabled AndAlso Not IsDisposed Then
                        Await ApplyOMRBubbleSelectionModeAsync()
                    End If
                End If

                Return
            End If

            ' The correction could not be created, so the button state is updated with 1.
            UpdateOMRPinkFillButtonStateOnUiThread(1)
        Finally
            _omrAutomaticPinkFillInProgress = False
        End Try
    End Sub

    Private Async Sub OMRPageDesigner_RuntimeDocumentNavigationCompleted(sender As Object, e As EventArgs)
        If IsDisposed Then
            Return
        End If

        ' Reapplied so a newly loaded document picks up the active selection mode.
        If _omrBubbleSelectionModeEnabled Then
            Await ApplyOMRBubbleSelectionModeAsync()
        End If
    End Sub

    Private Async Sub OMRPageDesigner_WebViewReady(sender As Object, e As EventArgs)
        ' The message handler is ensured before the mode is reapplied to the new web view.
        EnsureOMRBubbleSelectionWebMessageHandler()

        If _omrBubbleSelectionModeEnabled Then
            Await ApplyOMRBubbleSelectionModeAsync()
        End If
    End Sub

    ''' <summary>
    ''' Same toggle pattern as move, but resize mode is enabled before bubble selection is turned
    ''' off, and the highlighter tool is not checked here.
    ''' </summary>
    Private Async Sub OMRResizeButton_Click(sender As Object, e As EventArgs)
        DeactivateRuntimeMeasurementInteractionForExternalTool()

        If _omrResizeModeEnabled Then
            Dim lineToolWasActive As Boolean = UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.RuntimeLineCreationToolActive
            SetOMRResizeMode(False)
            If Not lineToolWasActive Then
                SetOMRCursorMode(True)
            End If
            Return
        End If

        SetOMRCursorMode(False)

        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If

        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        If _omrMoveModeEnabled Then
            SetOMRMoveMode(False)
        End If

        SetOMRResizeMode(True)

        If _omrBubbleSelectionModeEnabled Then
            _omrBubbleSelectionModeEnabled = False
            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If
            Await ApplyOMRBubbleSelectionModeAsync()
        End If
    End Sub

End Class
