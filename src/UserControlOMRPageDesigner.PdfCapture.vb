' Drives WebView2 surfaces for PDF and PNG export, and installs a script bridge that forwards
' context-menu, pointer and clipboard keystrokes from the designer page to the host. For PDF
' export a separate WebView2 is navigated to an HTML file and polled until the document, fonts and
' images are ready. The page is then stripped of screen-only elements and its SVG is stretched to
' the full viewport. PreparePdfCaptureDomAsync fails when the omrSvg element is absent, so it only
' works after the page has loaded. After every successful navigation of the main view, the
' navigation handler re-runs the bridge script, and a window flag keeps it to one install per
' loaded document.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Runs a script that leaves only printable content in the loaded page and makes the SVG fill
    ''' the viewport exactly, throwing if the SVG is missing.
    ''' </summary>
    Private Async Function PreparePdfCaptureDomAsync(pdfWebView As WebView2) As Task
        If pdfWebView Is Nothing OrElse pdfWebView.CoreWebView2 Is Nothing Then
            Throw New InvalidOperationException("The PDF WebView2 surface is not initialized.")
        End If

        ' Removes screen-only and design-background elements and every shape whose object id
        ' starts with bubblehighlight_ in any letter case, then zeroes margins and sizes the SVG
        ' to 100vw by 100vh. preserveAspectRatio none stretches the viewBox to the viewport even
        ' when their aspect ratios differ.
        Dim preparePdfCaptureScript As String =
            "(() => {" &
            "const svg=document.getElementById('omrSvg');" &
            "if(!svg){return false;}" &
            "svg.querySelectorAll('.screen-only,.design-only-page-background').forEach(e=>e.remove());" &
            "svg.querySelectorAll('[data-runtime-object=""shape""][data-object-id]').forEach(e=>{const id=(e.getAttribute('data-object-id')||'').toLowerCase();if(id.startsWith('bubblehighlight_')){e.remove();}});" &
            "document.documentElement.style.margin='0';" &
            "document.documentElement.style.padding='0';" &
            "document.documentElement.style.width='100%';" &
            "document.documentElement.style.height='100%';" &
            "document.body.style.margin='0';" &
            "document.body.style.padding='0';" &
            "document.body.style.width='100%';" &
            "document.body.style.height='100%';" &
            "document.body.style.overflow='hidden';" &
            "document.body.style.background='#ffffff';" &
            "svg.style.display='block';" &
            "svg.style.width='100vw';" &
            "svg.style.height='100vh';" &
            "svg.style.margin='0';" &
            "svg.style.padding='0';" &
            "svg.style.background='#ffffff';" &
            "svg.setAttribute('preserveAspectRatio','none');" &
            "return true;" &
            "})();"

        Dim result = Await pdfWebView.CoreWebView2.ExecuteScriptAsync(preparePdfCaptureScript)
        ' ExecuteScriptAsync returns the result serialized as JSON, so a boolean true arrives as
        ' the text "true"; a missing SVG yields "false" and throws here.
        If Not String.Equals(result, "true", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("The clean A4 SVG could not be prepared for PDF capture.")
        End If
    End Function

    Private Async Function NavigatePdfExportSurfaceAsync(pdfWebView As WebView2, htmlFilePath As String) As Task
        If pdfWebView Is Nothing OrElse pdfWebView.CoreWebView2 Is Nothing Then
            Throw New InvalidOperationException("The PDF WebView2 surface is not initialized.")
        End If

        ' RunContinuationsAsynchronously keeps the awaiting code from running inline inside the
        ' NavigationCompleted event handler.
        Dim navigationCompleted As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' Declared first so the lambda and the Finally block both refer to the same delegate
        ' instance, which RemoveHandler needs.
        Dim handler As EventHandler(Of CoreWebView2NavigationCompletedEventArgs) = Nothing

        handler =
            Sub(sender, e)
                ' A null argument or a failed navigation resolves to False; TrySetResult ignores
                ' any later completion events.
                navigationCompleted.TrySetResult(e IsNot Nothing AndAlso e.IsSuccess)
            End Sub

        ' Subscribing before Navigate ensures a fast completion cannot fire before the handler is
        ' attached.
        AddHandler pdfWebView.NavigationCompleted, handler

        Try
            ' The file path becomes a file URI with any needed characters escaped; the Uri
            ' constructor needs an absolute path here.
            Dim navigationUri As String = New Uri(htmlFilePath).AbsoluteUri
            pdfWebView.CoreWebView2.Navigate(navigationUri)

            ' Waits with no timeout until a NavigationCompleted event arrives.
            If Not Await navigationCompleted.Task Then
                Throw New InvalidOperationException("The clean A4 PDF document could not be rendered.")
            End If
        Finally
            ' Unsubscribing on every path stops repeated exports from stacking handlers that point
            ' at stale task sources.
            RemoveHandler pdfWebView.NavigationCompleted, handler
        End Try
    End Function

    Private Async Function WaitForPdfExportDocumentReadyAsync(pdfWebView As WebView2) As Task
        If pdfWebView Is Nothing OrElse pdfWebView.CoreWebView2 Is Nothing Then
            Throw New InvalidOperationException("The PDF WebView2 surface is not initialized.")
        End If

        ' Reports ready only when readyState is complete, omrSvg exists, fonts have finished
        ' loading (this check is skipped where document.fonts is absent), and every img element is
        ' complete.
        Dim waitForPdfReadyScript As String =
            "(function(){" &
            "if(document.readyState!=='complete'){return false;}" &
            "const svg=document.getElementById('omrSvg');" &
            "if(!svg){return false;}" &
            "if(document.fonts&&document.fonts.status!=='loaded'){return false;}" &
            "const htmlImages=Array.from(document.images||[]);" &
            "if(htmlImages.some(function(img){return !img.complete;})){return false;}" &
            "return true;" &
            "})();"

        ' Up to 80 polls with 25 ms between them, which is about 2 seconds of delay plus script
        ' round trips before the timeout.
        For attempt As Integer = 1 To 80
            Dim result = Await pdfWebView.CoreWebView2.ExecuteScriptAsync(waitForPdfReadyScript)
            If String.Equals(result, "true", StringComparison.OrdinalIgnoreCase) Then
                ' A short extra pause after the checks pass, before returning to the caller.
                Await Task.Delay(50)
                Exit Function
            End If

            Await Task.Delay(25)
        Next

        Throw New TimeoutException("The clean A4 PDF document did not finish rendering in time.")
    End Function

    ''' <summary>
    ''' Writes a PNG snapshot of the main designer WebView to filePath, creating the folder when
    ''' needed.
    ''' </summary>
    Friend Async Function CapturePreviewPngAsync(filePath As String) As Task
        ' The license check runs first, so a blocked operation throws its explanation before the
        ' path is validated or any file is touched.
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.DesignerHostPng") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("The PNG output path is required.", NameOf(filePath))
        End If

        If Not IsWebViewReady Then
            Throw New InvalidOperationException("WebView2 is not ready for PNG capture.")
        End If

        ' GetFullPath resolves a relative path against the current directory; a bare root gives no
        ' directory name, so nothing is created.
        Dim outputPath As String = Path.GetFullPath(filePath)
        Dim directoryPath = Path.GetDirectoryName(outputPath)

        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        ' FileMode.Create overwrites any existing file, and FileShare.None keeps others from
        ' opening it until the capture completes and the stream is disposed.
        Using pngStream As New FileStream(outputPath, FileMode.Create, FileAccess.Write, FileShare.None)
            Await _webView.CoreWebView2.CapturePreviewAsync(CoreWebView2CapturePreviewImageFormat.Png, pngStream)
        End Using
    End Function


    ''' <summary>
    ''' Ignores failed navigations; after a successful one it ensures the runtime hooks and injects
    ''' the bridge into the newly loaded document.
    ''' </summary>
    Private Async Sub ClassicClipboard_WebViewNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e Is Nothing OrElse Not e.IsSuccess Then
            Exit Sub
        End If

        EnsureClassicClipboardRuntimeHooks()
        Await ApplyClassicClipboardBridgeToDocumentAsync()
    End Sub

    ''' <summary>
    ''' Returns quietly when the view is missing, disposed or not yet initialized.
    ''' </summary>
    Private Async Function ApplyClassicClipboardBridgeToDocumentAsync() As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Exit Function
        End If

        Dim script As New StringBuilder(12000)
        script.AppendLine("(() => {")
        ' The flag lives on window, which a new document replaces, so the bridge installs once per
        ' page even though this runs after every navigation.
        script.AppendLine("if(window.__omrClassicClipboardBridgeV1Installed){return;}")
        script.AppendLine("window.__omrClassicClipboardBridgeV1Installed=true;")
        script.AppendLine("function findSvg(){return document.getElementById('omrSvg')||document.querySelector('.omr-page svg')||document.querySelector('svg');}")
        ' A nonzero measurement mode means the measurement tools own mouse and keyboard input, so
        ' the bridge stands aside.
        script.AppendLine("function measurementOwnsInput(){const s=window.__omrMeasurementToolsStateV1;return !!(s&&s.settings&&Number(s.settings.mode||0)!==0);}")
        script.AppendLine("function isTextEditingTarget(t){const tag=t&&t.tagName?String(t.tagName).toUpperCase():'';return !!(t&&(t.isContentEditable||tag==='INPUT'||tag==='TEXTAREA'||tag==='SELECT'));}")
        script.AppendLine("function pointInSvg(evt,svg){")
        script.AppendLine("  if(!evt||!svg)return null;")
        script.AppendLine("  try{")
        ' The inverse screen CTM maps client pixels into SVG user units, including any transforms.
        ' The fallback below maps linearly through the viewBox, e.g. left 100, width 420, viewBox
        ' x 0 width 210, clientX 310 gives 0+(210/420)*210=105.
        script.AppendLine("    if(svg.createSVGPoint&&svg.getScreenCTM){const p=svg.createSVGPoint();p.x=evt.clientX;p.y=evt.clientY;const m=svg.getScreenCTM();if(m){const q=p.matrixTransform(m.inverse());return {x:q.x,y:q.y};}}")
        script.AppendLine("  }catch(_e){}")
        script.AppendLine("  const r=svg.getBoundingClientRect();const vb=svg.viewBox&&svg.viewBox.baseVal;")
        script.AppendLine("  if(!r||r.width<=0||r.height<=0||!vb||vb.width<=0||vb.height<=0)return null;")
        script.AppendLine("  return {x:vb.x+((evt.clientX-r.left)/r.width)*vb.width,y:vb.y+((evt.clientY-r.top)/r.height)*vb.height};")
        script.AppendLine("}")
        script.AppendLine("function insideSvg(evt,svg){const r=svg&&svg.getBoundingClientRect?svg.getBoundingClientRect():null;return !!(evt&&r&&evt.clientX>=r.left&&evt.clientX<=r.right&&evt.clientY>=r.top&&evt.clientY<=r.bottom);}")
        ' elementsFromPoint lists hits topmost first. Each hit's data-owner-id wins over its
        ' data-object-id, then the nearest data-object-id ancestor inside the SVG, and the first
        ' id found is returned.
        script.AppendLine("function runtimeObjectIdAt(evt,svg){")
        script.AppendLine("  if(!evt||!svg||!document.elementsFromPoint)return '';")
        script.AppendLine("  const elements=document.elementsFromPoint(evt.clientX,evt.clientY)||[];")
        script.AppendLine("  for(const el of elements){")
        script.AppendLine("    if(!el||el===svg)continue;")
        script.AppendLine("    let id='';")
        script.AppendLine("    if(el.getAttribute){id=el.getAttribute('data-owner-id')||el.getAttribute('data-object-id')||'';}")
        script.AppendLine("    if(!id&&el.closest){const owner=el.closest('[data-object-id]');if(owner&&svg.contains(owner)){id=owner.getAttribute('data-object-id')||'';}}")
        script.AppendLine("    if(id)return id;")
        script.AppendLine("  }")
        script.AppendLine("  return '';")
        script.AppendLine("}")
        ' The first node carrying the id decides; only a data-locked value of true in any case
        ' counts as locked.
        script.AppendLine("function selectedObjectIsLocked(id,svg){")
        script.AppendLine("  if(!id||!svg)return false;")
        script.AppendLine("  const nodes=svg.querySelectorAll('[data-object-id]');")
        script.AppendLine("  for(const node of nodes){if((node.getAttribute('data-object-id')||'')===id){return String(node.getAttribute('data-locked')||'').toLowerCase()==='true';}}")
        script.AppendLine("  return false;")
        script.AppendLine("}")
        ' Listens in the capture phase. The browser menu is suppressed only when the click is
        ' inside the SVG and maps to a point, and an empty objectId is sent for clicks on bare
        ' page.
        script.AppendLine("window.addEventListener('contextmenu',function(evt){")
        script.AppendLine("  if(measurementOwnsInput())return;")
        script.AppendLine("  const svg=findSvg();if(!svg||!insideSvg(evt,svg))return;")
        script.AppendLine("  const p=pointInSvg(evt,svg);if(!p)return;")
        script.AppendLine("  const objectId=runtimeObjectIdAt(evt,svg);")
        script.AppendLine("  evt.preventDefault();evt.stopPropagation();if(evt.stopImmediatePropagation)evt.stopImmediatePropagation();")
        script.AppendLine("  if(window.chrome&&window.chrome.webview){window.chrome.webview.postMessage({type:'runtimeDesignerContextMenu',objectId:objectId,pageXmm:p.x,pageYmm:p.y,classicBridge:true});}")
        script.AppendLine("},true);")
        ' Every primary-button press anywhere in the window is reported, without checking the SVG.
        script.AppendLine("window.addEventListener('pointerdown',function(evt){")
        script.AppendLine("  if(!evt||evt.button!==0)return;")
        script.AppendLine("  if(window.chrome&&window.chrome.webview){window.chrome.webview.postMessage({type:'classicCanvasLeftPointerDown'});}")
        script.AppendLine("},true);")
        ' Ctrl or Cmd with C copies even a locked selection, X and Delete skip locked ones, and V
        ' pastes without a selection. Any other key passes through untouched.
        script.AppendLine("window.addEventListener('keydown',function(evt){")
        script.AppendLine("  if(!evt||evt.altKey||isTextEditingTarget(evt.target)||measurementOwnsInput())return;")
        script.AppendLine("  const key=evt.key?String(evt.key).toLowerCase():'';const modifier=!!((evt.ctrlKey||evt.metaKey)&&!evt.altKey);")
        script.AppendLine("  const selectedId=window.__omrRuntimeDesignerSelectedObjectId||'';const svg=findSvg();const locked=selectedObjectIsLocked(selectedId,svg);")
        script.AppendLine("  let command='';")
        script.AppendLine("  if(modifier&&key==='c'&&selectedId){command='copy-selected';}")
        script.AppendLine("  else if(modifier&&key==='x'&&selectedId&&!locked){command='cut-selected';}")
        script.AppendLine("  else if(modifier&&key==='v'){command='paste';}")
        script.AppendLine("  else if((key==='delete'||key==='del')&&selectedId&&!locked){command='delete-selected';}")
        script.AppendLine("  if(!command)return;")
        script.AppendLine("  evt.preventDefault();evt.stopPropagation();if(evt.stopImmediatePropagation)evt.stopImmediatePropagation();")
        script.AppendLine("  if(window.chrome&&window.chrome.webview){window.chrome.webview.postMessage({type:'runtimeDesignerCommand',commandName:command,objectId:selectedId,classicBridge:true});}")
        script.AppendLine("},true);")
        script.AppendLine("})();")

        ' If the view is disposed or its core becomes unavailable after the check above, injection
        ' is skipped without error.
        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(script.ToString())
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

End Class
