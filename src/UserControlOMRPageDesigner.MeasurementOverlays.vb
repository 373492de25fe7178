' Runs short JavaScript snippets in the hosted WebView2 page to drive its measurement overlays,
' the bubble highlighter and the object-snap modifier. Each browser call first checks that the web
' view exists, is not disposed and has a CoreWebView2, and otherwise does nothing. After each
' successful navigation, the current measurement settings are serialized to JSON and the tools
' script is injected again. The clear and snap snippets call their window function only if the
' page defines it.
Option Strict On
Option Explicit On
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    Public Async Sub ClearLastRuntimeMeasurementOverlay()
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Exit Sub
        End If

        Try
            ' The script checks for the function first, so calling this before the tools script is
            ' loaded does nothing instead of raising a page error.
            Await _webView.CoreWebView2.ExecuteScriptAsync(
"if(window.__omrMeasurementToolsClearLastV1)window.__omrMeasurementToolsClearLastV1();")
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Public Async Sub ClearAllRuntimeMeasurementOverlays()
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Exit Sub
        End If

        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(
"if(window.__omrMeasurementToolsClearAllV1)window.__omrMeasurementToolsClearAllV1();")
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Async Sub RuntimeMeasurementTools_WebViewNavigationCompleted(sender As Object,
                                                                     e As CoreWebView2NavigationCompletedEventArgs)
        ' A failed or cancelled navigation leaves no new document to inject into, so the tools are
        ' applied only on success.
        If e Is Nothing OrElse Not e.IsSuccess Then
            Exit Sub
        End If

        Await ApplyRuntimeMeasurementToolsToDocumentAsync()
    End Sub

    Private Async Function ApplyRuntimeMeasurementToolsToDocumentAsync() As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' The enum settings go out as integers and the color as a CSS string, so the page receives
        ' one flat object with mode, hCenter, vCenter, display and color.
        Dim optionsJson = JsonSerializer.Serialize(New With {
            .mode = CInt(_runtimeMeasurementToolMode),
            .hCenter = _runtimeMeasurementShowHorizontalCenter,
            .vCenter = _runtimeMeasurementShowVerticalCenter,
            .display = CInt(_runtimeMeasurementDisplayMode),
            .color = RuntimeMeasurementColorToCss(_runtimeMeasurementColor)
        })
        Dim scriptSource = BuildRuntimeMeasurementToolsJavaScript(optionsJson)

        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(scriptSource)
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

    Public Async Sub ActivateBubbleHighlighterTool(cursorCss As String)
        ' A null or blank cursor falls back to "crosshair"; otherwise whitespace is trimmed, so "
        ' pointer " becomes "pointer".
        _bubbleHighlighterCursorCss = If(String.IsNullOrWhiteSpace(cursorCss), "crosshair", cursorCss.Trim())
        ' Both activation and deactivation bump the epoch, so each state change gets a distinct
        ' value.
        _bubbleHighlighterStateEpoch += 1
        _runtimeDesignerToolName = BubbleHighlighterToolName
        ClearRuntimeDesignerObjectSelection()
        EnsureBubbleHighlighterHostHandlers()
        ' The tool name, selection and host handlers are already updated, so when the browser is
        ' not ready the activation is only marked pending.
        If Not IsWebViewReady OrElse _webView Is Nothing OrElse _webView.CoreWebView2 Is Nothing Then
            _bubbleHighlighterActivationPending = True
            Exit Sub
        End If

        _bubbleHighlighterActivationPending = False
        Await ApplyBubbleHighlighterBrowserStateAsync(True)
    End Sub

    Public Async Sub DeactivateBubbleHighlighterTool()
        _bubbleHighlighterStateEpoch += 1
        _runtimeDesignerToolName = "Select"
        ' Any pending activation is cleared even when the browser is not ready.
        _bubbleHighlighterActivationPending = False
        If Not IsWebViewReady Then
            Exit Sub
        End If

        SetRuntimeDesignerTool("Select")
        Await ApplyBubbleHighlighterBrowserStateAsync(False)
    End Sub

    Private Async Function ApplyRuntimeObjectSnapModifierStateAsync(isActive As Boolean) As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' The Boolean is written as a JavaScript literal, so the call becomes
        ' __omrSetObjectSnapAltDown(true) or (false).
        Dim flagValue = If(isActive, "true", "false")
        Dim bypassSource =
            "if (window.__omrSetObjectSnapAltDown) { window.__omrSetObjectSnapAltDown(" & flagValue & "); }"

        ' Any exception is swallowed here, not only disposal or invalid-operation errors.
        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(bypassSource)
        Catch ex As Exception
        End Try
    End Function

End Class
