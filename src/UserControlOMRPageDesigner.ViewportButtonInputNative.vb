' Pushes viewport navigation changes into the WebView2-hosted page by building small JavaScript
' snippets and running them through ExecuteScriptAsync. Button pan deltas build up in shared
' pending fields guarded by _viewportButtonPanQueueSync, and one flush loop drains them. After
' each successful navigation, the current pan, scrollbar and grid settings are applied again to
' the new document. Each script call returns at once if the view or its core is unavailable, and
' ignores disposal and invalid-operation exceptions.
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Each pass takes and zeroes both totals under the lock, then awaits outside it, so deltas
    ''' added during the await are applied on the next pass instead of being lost.
    ''' </summary>
    Private Async Function FlushViewportButtonPanDeltasAsync() As Task
        Do
            Dim pendingDeltaX As Integer
            Dim pendingDeltaY As Integer
            SyncLock _viewportButtonPanQueueSync
                pendingDeltaX = _viewportButtonPanPendingDeltaX
                pendingDeltaY = _viewportButtonPanPendingDeltaY
                _viewportButtonPanPendingDeltaX = 0
                _viewportButtonPanPendingDeltaY = 0

                ' Clearing the dispatch flag in the same lock as the empty check keeps the two
                ' steps atomic; for example, pending (3, -2) is applied, and the next pass reads
                ' (0, 0) and exits.
                If pendingDeltaX = 0 AndAlso pendingDeltaY = 0 Then
                    _viewportButtonPanDispatchActive = False
                    Return
                End If
            End SyncLock

            Await ApplyViewportButtonPanDeltaAsync(pendingDeltaX, pendingDeltaY)
        Loop
    End Function

    Private Async Function ApplyViewportButtonPanDeltaAsync(ByVal deltaX As Integer, ByVal deltaY As Integer) As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' Serialization turns the integers into plain JavaScript numeric literals, such as -12
        ' becoming "-12".
        Dim deltaXLiteral As String = JsonSerializer.Serialize(deltaX)
        Dim deltaYLiteral As String = JsonSerializer.Serialize(deltaY)
        ' The deltas are subtracted, so with scrollLeft 100 and deltaX 30 the page scrolls to 70;
        ' the browser clamps results that fall outside the scroll range.
        Dim script As String = "(() => {" &
            "const s=document.scrollingElement||document.documentElement;" &
            "if(!s){return false;}" &
            "s.scrollLeft-=" & deltaXLiteral & ";" &
            "s.scrollTop-=" & deltaYLiteral & ";" &
            "return true;" &
            "})()"

        Try
            ' The script's true/false result is not read.
            Await _webView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

    Private Async Sub ViewportNavigation_WebViewNavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs)
        ' Failed navigations are skipped, so the flags are applied only to a document that loaded.
        If e Is Nothing OrElse Not e.IsSuccess Then Return

        Await ApplyViewportNavigationFeaturesToDocumentAsync()
    End Sub

    Private Async Function ApplyViewportNavigationFeaturesToDocumentAsync() As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' The opacity is sent as a fraction, so 40 percent becomes 0.4.
        Dim flagsJson As String = JsonSerializer.Serialize(New With {
            .pan = _viewportScenePanModeEnabled,
            .scrollbarsVisible = _viewportScrollbarsVisible,
            .gridVisible = _viewportPageGridVisible,
            .gridOpacity = _viewportPageGridOpacityPercent / 100.0R
        })
        Dim script As String = BuildViewportNavigationJavaScript(flagsJson)

        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

    Private Async Function CenterViewportPageAfterLayoutAsync() As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        Try
            ' Refreshes the stage, waits two animation frames so the layout has settled, and then
            ' uses the page's own centering helper if it exists. Otherwise it scrolls by the
            ' offset between the .omr-page centre and the window centre, floored at 0; for
            ' example, a page centre at x 700 in a window 1000 wide adds 200 to scrollLeft.
            Await _webView.CoreWebView2.ExecuteScriptAsync("(async()=>{" &
                "if(window.__omrViewportUpdateWorkspaceStage){window.__omrViewportUpdateWorkspaceStage();}" &
                "await new Promise(resolve=>requestAnimationFrame(()=>requestAnimationFrame(resolve)));" &
                "if(window.__omrViewportCenterPage){return window.__omrViewportCenterPage();}" &
                "const page=document.querySelector('.omr-page');" &
                "if(!page)return false;" &
                "const s=document.scrollingElement||document.documentElement;" &
                "const r=page.getBoundingClientRect();" &
                "s.scrollLeft=Math.max(0,s.scrollLeft+(r.left+r.width/2-window.innerWidth/2));" &
                "s.scrollTop=Math.max(0,s.scrollTop+(r.top+r.height/2-window.innerHeight/2));" &
                "return true;" &
                "})()")
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

End Class
