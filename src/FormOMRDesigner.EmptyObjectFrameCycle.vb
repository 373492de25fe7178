' Cycles the page designer's view through four steps for the selected element on repeated calls:
' fit the page, frame its context at the 175 relative zoom, frame the element at 300, then restore
' the zoom and scroll captured before the cycle began. The step counter and target id persist in
' fields between calls, and choosing a different target restarts at the page step. A busy flag
' stops overlapping runs. A step only advances when its focus call succeeds, so a failed step is
' retried on the next call.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class FormOMRDesigner

    ''' <summary>
    ''' These are the percents passed to OMREMPTY_GetFrameSelectedRelativeZoomPercent for stages 2
    ''' and 3; the toast texts repeat them as fixed strings.
    ''' </summary>
    Private Const OMREMPTY_FrameSelectedContextRelativePercent As Integer = 175
    Private Const OMREMPTY_FrameSelectedObjectRelativePercent As Integer = 300
    Private OMREMPTY_FrameSelectedTargetId As String = String.Empty
    ''' <summary>
    ''' The stage values are: 0 for nothing framed yet, 1 for page framed, 2 for context framed and
    ''' 3 for element framed. The call after stage 3 restores the view.
    ''' </summary>
    Private OMREMPTY_FrameSelectedStage As Integer
    ''' <summary>
    ''' The restore fields below hold the zoom and scroll taken before stage 1 and are meaningful
    ''' only while this is True.
    ''' </summary>
    Private OMREMPTY_FrameSelectedHasRestoreState As Boolean
    Private OMREMPTY_FrameSelectedRestoreZoomPercent As Integer
    Private OMREMPTY_FrameSelectedRestoreScrollX As Double
    Private OMREMPTY_FrameSelectedRestoreScrollY As Double
    Private Async Function OMREMPTY_CycleFrameSelectedAsync() As Task
        If OMREMPTY_FrameSelectedBusy Then Exit Function
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Exit Function

        Dim targetElementId As String = String.Empty
        Dim targetIsObject As Boolean = False
        If Not OMREMPTY_TryGetFrameSelectedTarget(targetElementId, targetIsObject) Then
            Await OMREMPTY_ShowFrameSelectedToastAsync("Select an object first")
            Exit Function
        End If

        OMREMPTY_FrameSelectedBusy = True
        Try
            ' Target ids compare case-insensitively. A new target discards the old restore state,
            ' so the view in place now becomes the one restored.
            If Not String.Equals(OMREMPTY_FrameSelectedTargetId, targetElementId, StringComparison.OrdinalIgnoreCase) Then
                OMREMPTY_FrameSelectedTargetId = targetElementId
                OMREMPTY_FrameSelectedStage = 0
                OMREMPTY_FrameSelectedHasRestoreState = False
                OMREMPTY_FrameSelectedPageZoomPercent = 100
            End If

            ' Restore state is captured once per cycle; if capture fails, the cycle does not
            ' start.
            If OMREMPTY_FrameSelectedStage = 0 AndAlso Not OMREMPTY_FrameSelectedHasRestoreState Then
                If Not Await OMREMPTY_CaptureFrameSelectedRestoreStateAsync() Then
                    Exit Function
                End If
            End If

            Dim parentEmptyId = OMREMPTY_GetSelectedObjectParentEmptyId(targetElementId, targetIsObject)
            Dim hasParentEmpty As Boolean = Not String.IsNullOrWhiteSpace(parentEmptyId)

            If OMREMPTY_FrameSelectedStage = 0 Then
                If Await OMREMPTY_FocusFrameTargetAsync("page", String.Empty, 0.025) Then
                    OMREMPTY_FrameSelectedPageZoomPercent = Math.Max(1, UserControlomrPageDesigner1.ZoomPercent)
                    OMREMPTY_FrameSelectedStage = 1
                    Await OMREMPTY_ShowFrameSelectedToastAsync("Frame Selected: Page 100%")
                End If
                Exit Function
            End If

            If OMREMPTY_FrameSelectedStage = 1 Then
                ' With a parent empty, stage 2 frames that empty. Otherwise it frames the element
                ' itself, passing the kind "empty" for an object target and "object" otherwise.
                Dim level2TargetKind = If(hasParentEmpty, "empty", If(targetIsObject, "empty", "object"))
                Dim level2TargetId = If(hasParentEmpty, parentEmptyId, targetElementId)
                Dim level2RelativeZoomPercent = OMREMPTY_GetFrameSelectedRelativeZoomPercent(OMREMPTY_FrameSelectedContextRelativePercent)
                If Await OMREMPTY_FocusFrameTargetAtZoomAsync(level2TargetKind, level2TargetId, level2RelativeZoomPercent) Then
                    OMREMPTY_FrameSelectedStage = 2
                    Await OMREMPTY_ShowFrameSelectedToastAsync(If(hasParentEmpty, "Frame Selected: Empty 175%", "Frame Selected: Context 175%"))
                End If
                Exit Function
            End If

            If OMREMPTY_FrameSelectedStage = 2 Then
                Dim level3RelativeZoomPercent = OMREMPTY_GetFrameSelectedRelativeZoomPercent(OMREMPTY_FrameSelectedObjectRelativePercent)
                If Await OMREMPTY_FocusFrameTargetAtZoomAsync(If(targetIsObject, "empty", "object"), targetElementId, level3RelativeZoomPercent) Then
                    OMREMPTY_FrameSelectedStage = 3
                    Await OMREMPTY_ShowFrameSelectedToastAsync("Frame Selected: Object 300%")
                End If
                Exit Function
            End If

            ' This is reached only from stage 3. It restores the view and resets every cycle
            ' field, so the next call starts again from the page.
            Await OMREMPTY_RestoreFrameSelectedViewAsync()
            Await OMREMPTY_ShowFrameSelectedToastAsync("Frame Selected: Restored")
            OMREMPTY_FrameSelectedTargetId = String.Empty
            OMREMPTY_FrameSelectedStage = 0
            OMREMPTY_FrameSelectedHasRestoreState = False
            OMREMPTY_FrameSelectedPageZoomPercent = 100
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        Catch ex As JsonException
        Finally
            ' This runs on every exit, including the early Exit Function paths, so the busy flag
            ' is always cleared.
            OMREMPTY_FrameSelectedBusy = False
        End Try
    End Function


    ''' <summary>
    ''' Records the designer zoom and the WebView document's scroll offsets, and returns False
    ''' without recording anything when the WebView or designer is missing.
    ''' </summary>
    Private Async Function OMREMPTY_CaptureFrameSelectedRestoreStateAsync() As Task(Of Boolean)
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return False
        End If

        OMREMPTY_FrameSelectedRestoreZoomPercent = UserControlomrPageDesigner1.ZoomPercent
        Dim json = Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(
            "(() => {" &
            "const s=document.scrollingElement||document.documentElement||document.body;" &
            "return {x:s?(s.scrollLeft||0):0,y:s?(s.scrollTop||0):0};" &
            "})()")
        ' The script result arrives as JSON text and is read with 0.0 as the fallback. A parse
        ' failure surfaces as a JsonException, which the caller catches.
        Using document = JsonDocument.Parse(json)
            Dim root = document.RootElement
            OMREMPTY_FrameSelectedRestoreScrollX = OMREMPTY_ReadJsonDouble(root, "x", 0.0R)
            OMREMPTY_FrameSelectedRestoreScrollY = OMREMPTY_ReadJsonDouble(root, "y", 0.0R)
        End Using
        OMREMPTY_FrameSelectedHasRestoreState = True
        Return True
    End Function


End Class
