' Handles pan-hand cursors and drag-to-scroll panning in the designer's WebView2 page, and
' refreshes the bubble highlighter's browser state. The navigation-completed handlers call their
' async apply methods only when navigation succeeded. The cursor bridge also needs a live
' CoreWebView2 and both hand-cursor data URIs before it injects anything. The injected script
' rewrites its style element on every call but adds its listeners only once per page, using a
' window flag. While a drag is active, the page posts omrScenePanHandState messages to the host
' with closed set to true, then false.
Option Strict Off

Imports System
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Resources
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode
Imports ZXing.QrCode.Internal
Imports ZXing.Rendering

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl


#Region "Viewport navigation and tool modes"

    ''' <summary>
    ''' A new document has none of the injected style or listeners, so every successful navigation
    ''' applies them again.
    ''' </summary>
    Private Async Sub ViewportScenePanHand_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e IsNot Nothing AndAlso e.IsSuccess Then
            Await ApplyViewportScenePanHandCursorBridgeAsync()
        End If
    End Sub

#End Region

#Region "Bubble highlighter tool"

    ''' <summary>
    ''' The pending flag is cleared before the await, so the queued activation runs only once. The
    ''' tool name is set before the browser state is applied with True; otherwise the state is
    ''' applied as inactive.
    ''' </summary>
    Private Async Sub BubbleHighlighter_WebViewReady(sender As Object, e As EventArgs)
        EnsureBubbleHighlighterHostHandlers()

        If _bubbleHighlighterActivationPending Then
            _bubbleHighlighterActivationPending = False
            _runtimeDesignerToolName = BubbleHighlighterToolName
            Await ApplyBubbleHighlighterBrowserStateAsync(True)
        Else
            Await ApplyBubbleHighlighterBrowserStateAsync(False)
        End If
    End Sub

    ''' <summary>
    ''' Builds a CSS block and a self-invoking script, then runs them in the current page. Calling
    ''' this again is harmless: the style is replaced and the listeners are not duplicated.
    ''' </summary>
    Private Async Function ApplyViewportScenePanHandCursorBridgeAsync() As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' Hooks are ensured before the cursor check, so they are set up even when no custom
        ' cursors are available.
        EnsureViewportScenePanHandHooks()

        ' If either data URI is blank, nothing is injected at all: no style and no pan listeners.
        If String.IsNullOrWhiteSpace(_viewportScenePanOpenHandCursorDataUri) OrElse String.IsNullOrWhiteSpace(_viewportScenePanClosedHandCursorDataUri) Then
            Return
        End If

        ' The 24 24 pair sets the cursor hotspot, and grab or grabbing is the fallback when the
        ' image cannot be used.
        Dim openCursor As String = "url(""" & _viewportScenePanOpenHandCursorDataUri & """) 24 24, grab"
        Dim closedCursor As String = "url(""" & _viewportScenePanClosedHandCursorDataUri & """) 24 24, grabbing"

        ' The pan-mode class shows the open hand, and the panning class that pointerdown adds
        ' shows the closed hand. !important overrides any cursor set on descendant elements or on
        ' the pan shield.
        Dim css As String = "html body.__omrViewportPanMode,html body.__omrViewportPanMode *{cursor:" & openCursor & "!important;}" &
                            "html body.__omrViewportPanning,html body.__omrViewportPanning *{cursor:" & closedCursor & "!important;}" &
                            "#__omrViewportNavigationV1_1PanShield{cursor:" & openCursor & "!important;}" &
                            "html body.__omrViewportPanning #__omrViewportNavigationV1_1PanShield{cursor:" & closedCursor & "!important;}"

        Dim sb As New StringBuilder(7600)
        sb.Append("(function(){").AppendLine()
        ' Serializing produces a quoted, escaped JavaScript string literal.
        sb.Append("const styleId=").Append(JsonSerializer.Serialize("__omrScenePanCustomHandCursorStyle")).Append(";").AppendLine()
        sb.Append("let style=document.getElementById(styleId);").AppendLine()
        sb.Append("if(!style){style=document.createElement('style');")
        sb.Append("style.id=styleId;document.head.appendChild(style);}").AppendLine()
        ' The CSS goes through the serializer so that quotes inside the data URIs cannot break the
        ' script.
        sb.Append("style.textContent=").Append(JsonSerializer.Serialize(css)).Append(";").AppendLine()
        ' Only this block is guarded, so repeated injections update the cursor style without
        ' stacking duplicate listeners.
        sb.Append("if(!window.__omrProtectedScenePanCaptureInstalled){").AppendLine()
        sb.Append("window.__omrProtectedScenePanCaptureInstalled=true;").AppendLine()
        sb.Append("const state={active:false,pointerId:null,lastX:0,lastY:0,captureTarget:null};").AppendLine()
        sb.Append("window.__omrProtectedScenePanCaptureState=state;").AppendLine()
        ' The setting is read on every event, so turning pan on or off takes effect without
        ' reinstalling anything.
        sb.Append("const panEnabled=function(){")
        sb.Append("const cfg=window.__omrViewportNavigationSettings;")
        sb.Append("return !!(cfg&&cfg.pan);")
        sb.Append("};").AppendLine()
        sb.Append("const sendHand=function(closed){")
        sb.Append("try{if(window.chrome&&chrome.webview){chrome.webview.postMessage({type:'omrScenePanHandState',closed:!!closed});}}")
        sb.Append("catch(ex){}")
        sb.Append("};").AppendLine()
        sb.Append("const stopEvent=function(evt){")
        sb.Append("if(!evt)return;")
        sb.Append("try{evt.preventDefault();}catch(ex){}")
        sb.Append("try{evt.stopPropagation();}catch(ex){}")
        sb.Append("try{evt.stopImmediatePropagation();}catch(ex){}")
        sb.Append("};").AppendLine()
        sb.Append("const finish=function(evt){").AppendLine()
        ' When no drag is active, events are still swallowed while pan is enabled, so clicks never
        ' reach the page in pan mode.
        sb.Append(" if(!state.active){if(evt&&panEnabled())stopEvent(evt);return;}").AppendLine()
        ' The pointer id and capture target are copied first because the shared state is reset
        ' before capture is released.
        sb.Append(" const oldPointerId=state.pointerId;").AppendLine()
        sb.Append(" const target=state.captureTarget;").AppendLine()
        sb.Append(" state.active=false;state.pointerId=null;state.captureTarget=null;").AppendLine()
        sb.Append(" if(document.body){document.body.classList.remove('__omrViewportPanning');}").AppendLine()
        sb.Append(" try{if(target&&oldPointerId!==null&&target.hasPointerCapture&&target.hasPointerCapture(oldPointerId)){target.releasePointerCapture(oldPointerId);}}catch(ex){}").AppendLine()
        sb.Append(" sendHand(false);").AppendLine()
        sb.Append(" if(evt)stopEvent(evt);").AppendLine()
        sb.Append("};").AppendLine()
        ' Listeners use the capture phase, so they run before page handlers; only the primary
        ' button starts a drag.
        sb.Append("window.addEventListener('pointerdown',function(evt){").AppendLine()
        sb.Append(" if(!panEnabled()||evt.button!==0)return;").AppendLine()
        sb.Append(" state.active=true;state.pointerId=evt.pointerId;state.lastX=evt.clientX;state.lastY=evt.clientY;state.captureTarget=evt.target||null;").AppendLine()
        sb.Append(" if(document.body){document.body.classList.add('__omrViewportPanning');}").AppendLine()
        sb.Append(" try{if(state.captureTarget&&state.captureTarget.setPointerCapture){state.captureTarget.setPointerCapture(evt.pointerId);}}catch(ex){}").AppendLine()
        sb.Append(" sendHand(true);").AppendLine()
        sb.Append(" stopEvent(evt);").AppendLine()
        sb.Append("},true);").AppendLine()
        sb.Append("window.addEventListener('pointermove',function(evt){").AppendLine()
        sb.Append(" if(!state.active||state.pointerId!==evt.pointerId)return;").AppendLine()
        ' The scroll moves opposite to the pointer delta. For example, moving from clientX 100 to
        ' 130 gives dx=30 and decreases scrollLeft by 30, so the content follows the hand.
        sb.Append(" const dx=evt.clientX-state.lastX;const dy=evt.clientY-state.lastY;").AppendLine()
        sb.Append(" state.lastX=evt.clientX;state.lastY=evt.clientY;").AppendLine()
        sb.Append(" if(dx!==0||dy!==0){const s=document.scrollingElement||document.documentElement;s.scrollLeft-=dx;s.scrollTop-=dy;}").AppendLine()
        sb.Append(" stopEvent(evt);").AppendLine()
        sb.Append("},true);").AppendLine()
        sb.Append("window.addEventListener('pointerup',function(evt){")
        ' A pointerup from a different pointer does not end the drag, but it is still swallowed
        ' while pan is enabled.
        sb.Append("if(state.active&&state.pointerId===evt.pointerId){finish(evt);}")
        sb.Append("else if(panEnabled()){stopEvent(evt);}")
        sb.Append("},true);").AppendLine()
        sb.Append("window.addEventListener('pointercancel',function(evt){")
        ' Unlike pointerup, a cancel ends the drag whatever its pointer id.
        sb.Append("if(state.active){finish(evt);}")
        sb.Append("else if(panEnabled()){stopEvent(evt);}")
        sb.Append("},true);").AppendLine()
        sb.Append("window.addEventListener('click',function(evt){if(panEnabled())stopEvent(evt);},true);").AppendLine()
        sb.Append("window.addEventListener('dblclick',function(evt){if(panEnabled())stopEvent(evt);},true);").AppendLine()
        ' On focus loss there is no event to stop, so finish(null) only resets state, drops the
        ' panning class and reports an open hand.
        sb.Append("window.addEventListener('blur',function(){if(state.active)finish(null);},true);").AppendLine()
        sb.Append("}").AppendLine()
        sb.Append("return true;").AppendLine()
        sb.Append("})();")

        ' Only disposal and invalid-state errors are ignored; any other exception from the script
        ' call propagates to the awaiting caller.
        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(sb.ToString())
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

    ''' <summary>
    ''' Unlike the ready handler, this reapplies whatever tool state is currently active instead of
    ''' consuming a pending activation.
    ''' </summary>
    Private Async Sub BubbleHighlighter_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e IsNot Nothing AndAlso e.IsSuccess Then
            EnsureBubbleHighlighterHostHandlers()
            Await ApplyBubbleHighlighterBrowserStateAsync(IsBubbleHighlighterToolActive)
        End If
    End Sub

#End Region

End Class
