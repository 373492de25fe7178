' Frames a chosen target in the designer's embedded web view: the page, an empty slot, or a
' runtime object, each found in the rendered document by its data attributes. Zoom is set on the
' designer control, then after a short delay a script scrolls the target to the center of the
' view. The web view is checked again after every delay, because it may have been disposed while
' waiting. One path zooms to a given percent, and another derives the zoom from the target's
' on-screen size and a margin. A restore path reapplies a zoom and scroll position saved in form
' fields, and a toast shows a brief message overlay.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Text.Json
Imports System.Globalization
Imports OMRSheetDesigner.FormOMRDesigner


Partial Public Class FormOMRDesigner

    ''' <summary>
    ''' Zooms to a fixed percent and centers the target. It returns False if the web view is
    ''' unavailable, the target is absent, or the scroll script does not report success. Existence
    ''' is checked before zooming, so a missing target leaves the zoom unchanged.
    ''' </summary>
    Private Async Function OMREMPTY_FocusFrameTargetAtZoomAsync(targetKind As String, targetId As String, requestedZoomPercent As Integer) As Task(Of Boolean)
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return False
        End If

        ' Serializing to JSON yields a quoted and escaped JavaScript string literal, so quotes in
        ' the id cannot break the injected script. Null becomes an empty string.
        Dim kindLiteral As String = JsonSerializer.Serialize(If(targetKind, String.Empty))
        Dim idLiteral As String = JsonSerializer.Serialize(If(targetId, String.Empty))
        ' Kind 'page' ignores the id and falls back through '.omr-page', then 'svg.omr-page', then
        ' the first svg. Any kind other than 'page' or 'empty' is looked up as a runtime object by
        ' data-object-id.
        Dim hasTargetScript As String =
            "(() => {" &
            "const kind=" & kindLiteral & ";" &
            "const id=" & idLiteral & ";" &
            "let el=null;" &
            "if(kind==='page'){el=document.querySelector('.omr-page')||document.querySelector('svg.omr-page')||document.querySelector('svg');}" &
            "else if(kind==='empty'){el=Array.from(document.querySelectorAll('[data-omr-empty-id]')).find(n=>String(n.getAttribute('data-omr-empty-id')||'')===id)||null;}" &
            "else{el=Array.from(document.querySelectorAll('[data-runtime-object][data-object-id]')).find(n=>String(n.getAttribute('data-object-id')||'')===id)||null;}" &
            "return !!el;" &
            "})()"
        Dim hasTargetResult As String = Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(hasTargetScript)
        ' ExecuteScriptAsync returns the script's result as JSON text, so a boolean arrives as the
        ' string "true" or "false".
        If String.IsNullOrWhiteSpace(hasTargetResult) OrElse Not String.Equals(hasTargetResult.Trim(), "true", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' Requests below 1 are raised to 1, so 0 or -5 both become 1 percent.
        UserControlomrPageDesigner1.ZoomPercent = Math.Max(1, requestedZoomPercent)
        ' Waits a fixed 55 ms so the designer can re-render at the new zoom before the target is
        ' scrolled into place.
        Await Task.Delay(55)
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing Then
            Return False
        End If

        Dim scrollToTargetScript As String =
            "(() => {" &
            "const kind=" & kindLiteral & ";" &
            "const id=" & idLiteral & ";" &
            "let el=null;" &
            "if(kind==='page'){el=document.querySelector('.omr-page')||document.querySelector('svg.omr-page')||document.querySelector('svg');}" &
            "else if(kind==='empty'){el=Array.from(document.querySelectorAll('[data-omr-empty-id]')).find(n=>String(n.getAttribute('data-omr-empty-id')||'')===id)||null;}" &
            "else{el=Array.from(document.querySelectorAll('[data-runtime-object][data-object-id]')).find(n=>String(n.getAttribute('data-object-id')||'')===id)||null;}" &
            "if(!el){return false;}" &
            "el.scrollIntoView({behavior:'auto',block:'center',inline:'center'});" &
            "return true;" &
            "})()"
        Dim result As String = Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(scrollToTargetScript)
        If String.IsNullOrWhiteSpace(result) Then Return False
        Return String.Equals(result.Trim(), "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Sets the zoom so the target fits the viewport with a margin on each side, then centers it.
    ''' It returns True once the zoom has been applied, even if the later scroll finds nothing.
    ''' </summary>
    Private Async Function OMREMPTY_FocusFrameTargetAsync(targetKind As String, targetId As String, marginRatio As Double) As Task(Of Boolean)
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return False
        End If

        Dim kindLiteral As String = JsonSerializer.Serialize(If(targetKind, String.Empty))
        Dim idLiteral As String = JsonSerializer.Serialize(If(targetId, String.Empty))
        ' The margin is clamped to between 0 and 0.25 and applied to both sides.
        Dim clampedMargin As Double = Math.Max(0.0R, Math.Min(0.25R, marginRatio))
        ' Invariant culture keeps the decimal point a dot, so 0.1 is emitted as 0.1 rather than
        ' 0,1, which JavaScript would misread.
        Dim marginLiteral As String = clampedMargin.ToString(CultureInfo.InvariantCulture)
        ' The ratio is the available size divided by the target's current size, taking the smaller
        ' of the width and height ratios. For example, a 1000x800 viewport with m=0.1 gives
        ' 800x640. A 400x160 target then gives min(2, 4) = 2. Target sizes are floored at 24 px so
        ' tiny elements cannot produce extreme ratios. Because the size is measured at the current
        ' zoom, the ratio is relative to that zoom.
        Dim fitRatioScript As String =
            "(() => {" &
            "const kind=" & kindLiteral & ";" &
            "const id=" & idLiteral & ";" &
            "function target(){" &
            "if(kind==='page'){return document.querySelector('.omr-page')||document.querySelector('svg.omr-page')||document.querySelector('svg');}" &
            "if(kind==='empty'){const nodes=Array.from(document.querySelectorAll('[data-omr-empty-id]'));return nodes.find(n=>String(n.getAttribute('data-omr-empty-id')||'')===id)||null;}" &
            "const nodes=Array.from(document.querySelectorAll('[data-runtime-object][data-object-id]'));return nodes.find(n=>String(n.getAttribute('data-object-id')||'')===id)||null;" &
            "}" &
            "const el=target();" &
            "if(!el){return {ok:false,ratio:1};}" &
            "const r=el.getBoundingClientRect();" &
            "const vw=Math.max(1,window.innerWidth||1),vh=Math.max(1,window.innerHeight||1);" &
            "const m=" & marginLiteral & ";" &
            "const aw=Math.max(1,vw*(1-(m*2))),ah=Math.max(1,vh*(1-(m*2)));" &
            "const rw=Math.max(24,Math.abs(r.width)),rh=Math.max(24,Math.abs(r.height));" &
            "return {ok:true,ratio:Math.min(aw/rw,ah/rh)};" &
            "})()"
        Dim raw As String = Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(fitRatioScript)
        Dim ratio As Double = 1.0R
        Dim hasTarget As Boolean = False
        Using doc As JsonDocument = JsonDocument.Parse(raw)
            Dim root As JsonElement = doc.RootElement
            Dim okValue As JsonElement
            ' 'ok' is only trusted when it is a JSON boolean, so any other shape leaves hasTarget
            ' False.
            If root.TryGetProperty("ok", okValue) Then
                If okValue.ValueKind = JsonValueKind.True OrElse okValue.ValueKind = JsonValueKind.False Then
                    hasTarget = okValue.GetBoolean()
                End If
            End If
            ' 1.0 is passed as the fallback value when the ratio cannot be read.
            ratio = OMREMPTY_ReadJsonDouble(root, "ratio", 1.0R)
        End Using
        ' A non-finite or non-positive ratio would give a meaningless zoom, so the call stops here
        ' without touching the zoom.
        If Not hasTarget OrElse Double.IsNaN(ratio) OrElse Double.IsInfinity(ratio) OrElse ratio <= 0.0R Then
            Return False
        End If

        ' The current zoom is scaled by the ratio and rounded. For example, 100 × 2 = 200, and 150
        ' × 0.333 = 49.95, which rounds to 50.
        Dim newZoom As Integer = CInt(Math.Round(UserControlomrPageDesigner1.ZoomPercent * ratio, MidpointRounding.AwayFromZero))
        UserControlomrPageDesigner1.ZoomPercent = newZoom
        Await Task.Delay(45)
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing Then
            Return False
        End If

        Dim scrollToTargetScript As String =
            "(() => {" &
            "const kind=" & kindLiteral & ";" &
            "const id=" & idLiteral & ";" &
            "let el=null;" &
            "if(kind==='page'){el=document.querySelector('.omr-page')||document.querySelector('svg.omr-page')||document.querySelector('svg');}" &
            "else if(kind==='empty'){el=Array.from(document.querySelectorAll('[data-omr-empty-id]')).find(n=>String(n.getAttribute('data-omr-empty-id')||'')===id)||null;}" &
            "else{el=Array.from(document.querySelectorAll('[data-runtime-object][data-object-id]')).find(n=>String(n.getAttribute('data-object-id')||'')===id)||null;}" &
            "if(!el){return false;}" &
            "el.scrollIntoView({behavior:'auto',block:'center',inline:'center'});" &
            "return true;" &
            "})()"
        ' The scroll result is ignored, so success depends only on the ratio step above.
        Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(scrollToTargetScript)
        Return True
    End Function

    ''' <summary>
    ''' Applies the zoom first and the scroll afterwards, so the saved offsets land on the layout
    ''' re-rendered at the restored zoom. It does nothing unless
    ''' OMREMPTY_FrameSelectedHasRestoreState is set, and it leaves that flag as it is.
    ''' </summary>
    Private Async Function OMREMPTY_RestoreFrameSelectedViewAsync() As Task
        If Not OMREMPTY_FrameSelectedHasRestoreState OrElse UserControlomrPageDesigner1 Is Nothing Then Return

        UserControlomrPageDesigner1.ZoomPercent = OMREMPTY_FrameSelectedRestoreZoomPercent
        Await Task.Delay(45)
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing Then Return

        ' Invariant culture keeps fractional offsets valid as JavaScript numbers.
        Dim scrollXLiteral As String = OMREMPTY_FrameSelectedRestoreScrollX.ToString(CultureInfo.InvariantCulture)
        Dim scrollYLiteral As String = OMREMPTY_FrameSelectedRestoreScrollY.ToString(CultureInfo.InvariantCulture)
        ' Uses scrollingElement, falling back to documentElement and then body, to find whichever
        ' element scrolls the page.
        Dim restoreScrollScript As String =
            "(() => {" &
            "const s=document.scrollingElement||document.documentElement||document.body;" &
            "if(!s){return false;}" &
            "s.scrollLeft=" & scrollXLiteral & ";" &
            "s.scrollTop=" & scrollYLiteral & ";" &
            "return true;" &
            "})()"
        Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(restoreScrollScript)
    End Function

    Private Async Function OMREMPTY_ShowFrameSelectedToastAsync(message As String) As Task
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing Then Return

        Dim messageLiteral As String = JsonSerializer.Serialize(If(message, String.Empty))
        ' Reuses a single div looked up by id, so repeated calls replace the text instead of
        ' stacking toasts. The timer handle is kept on window, so each call cancels the pending
        ' hide and the toast stays visible for 850 ms after the latest message. pointerEvents none
        ' keeps it from intercepting clicks, and the 'screen-only' class is applied to it.
        Dim script As String =
            "(() => {" &
            "let t=document.getElementById('__omrFrameSelectedToast');" &
            "if(!t){t=document.createElement('div');t.id='__omrFrameSelectedToast';t.className='screen-only';" &
            "Object.assign(t.style,{position:'fixed',left:'50%',top:'18px',transform:'translateX(-50%)',zIndex:'2147483647',padding:'6px 12px',borderRadius:'6px',background:'rgba(32,33,36,.92)',color:'#fff',font:'600 12px Segoe UI,Arial,sans-serif',pointerEvents:'none',boxShadow:'0 2px 8px rgba(0,0,0,.25)'});" &
            "document.body.appendChild(t);}" &
            "t.textContent=" & messageLiteral & ";" &
            "t.style.display='block';" &
            "clearTimeout(window.__omrFrameSelectedToastTimer);" &
            "window.__omrFrameSelectedToastTimer=setTimeout(()=>{if(t){t.style.display='none';}},850);" &
            "return true;" &
            "})()"
        ' The script result is not inspected, so the method completes the same way whether or not
        ' the toast was shown.
        Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

End Class
