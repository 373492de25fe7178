' Connects the designer's hosted WebView2 page to two host-side tools: an eyedropper that samples
' a color from the rendered page and a viewport-focus mode driven by the mouse wheel. For the
' eyedropper, the page posts a sample message with click coordinates and viewport size. The host
' captures a PNG preview, maps the point onto it, and stores the pixel as the primary or secondary
' palette color. For viewport focus, a successful navigation clears the focus state and injects a
' script that sets the cursor, blocks clicks and posts wheel messages back to the host. Both
' injected behaviors are controlled by flags that are re-applied after each navigation.
Imports System.Drawing.Drawing2D
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports System.IO
Imports System.Net.Sockets
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports System.Threading.Tasks
Imports System.Text
Imports System.Text.Json
Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    Private Async Function OMREYE_EnsureBridgeInstalledAsync() As Task

        ' The flag is set only once the handlers are attached, so a call made before CoreWebView2
        ' exists leaves it false and a later call tries again.
        If _omrEyedropperBridgeInstalled Then Return
        If IsDisposed OrElse Disposing OrElse _webView Is Nothing OrElse _webView.IsDisposed Then Return

        ' Disposal or an invalid WebView state during the await is swallowed, which leaves the
        ' bridge uninstalled.
        Try
            Await OMRWebView2Runtime.EnsureReadyAsync(_webView)

            If _webView.CoreWebView2 IsNot Nothing Then
                AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf OMREYE_CoreWebView2_WebMessageReceived
                AddHandler _webView.NavigationCompleted, AddressOf OMREYE_WebView_NavigationCompleted
                _omrEyedropperBridgeInstalled = True
            End If

        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try

    End Function

    Private Async Sub OMREYE_WebView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e IsNot Nothing AndAlso e.IsSuccess Then
            ' The short delay gives the new document time to settle before the eyedropper mode is
            ' pushed into it again, because a navigation discards earlier page state.
            Await Task.Delay(20)
            If _omrEyedropperModeEnabled Then
                OMREYE_ApplyModeToDocument()
            End If
        End If
    End Sub

    Private Async Sub OMREYE_CoreWebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' Messages are ignored while the mode is off, so a late sample from the page cannot change
        ' the palette.
        If Not _omrEyedropperModeEnabled OrElse e Is Nothing Then Return

        Try
            Using messageDoc = System.Text.Json.JsonDocument.Parse(e.WebMessageAsJson)
                Dim root = messageDoc.RootElement

                Dim messageType As JsonElement
                If Not root.TryGetProperty("type", messageType) OrElse
           Not String.Equals(messageType.GetString(), "omrEyedropperSample", StringComparison.Ordinal) Then
                    Return
                End If

                Dim clientX As Double = OMREYE_ReadDouble(root, "clientX")
                Dim clientY As Double = OMREYE_ReadDouble(root, "clientY")
                ' Clamping to at least 1 keeps the later division safe when the message has no
                ' viewport size or a zero size.
                Dim viewportWidth As Double = Math.Max(1.0, OMREYE_ReadDouble(root, "viewportWidth"))
                Dim viewportHeight As Double = Math.Max(1.0, OMREYE_ReadDouble(root, "viewportHeight"))
                Dim buttonName As String = OMREYE_ReadString(root, "button")
                Dim saveToSwatch As Boolean = OMREYE_ReadBoolean(root, "saveToSwatch")

                Dim sampledColor = Await OMREYE_CaptureRenderedPixelAsync(clientX, clientY, viewportWidth, viewportHeight)

                If sampledColor.HasValue Then

                    ' A right-button sample updates the secondary color and can also save it to a
                    ' swatch; any other button value, including a missing one, sets only the
                    ' primary color.
                    If String.Equals(buttonName, "right", StringComparison.OrdinalIgnoreCase) Then
                        OMRDesignerColorPaletteStore.SetSecondaryColor(sampledColor.Value)
                        If saveToSwatch Then
                            OMRDesignerColorPaletteStore.SaveSecondaryColorToNextSwatch()
                        End If
                    Else
                        OMRDesignerColorPaletteStore.SetPrimaryColor(sampledColor.Value)
                    End If

                End If
            End Using

        Catch ex As System.Text.Json.JsonException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Async Function OMREYE_CaptureRenderedPixelAsync(clientX As Double, clientY As Double, viewportWidth As Double, viewportHeight As Double) As Task(Of Color?)
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return Nothing
        End If

        Using ms As New IO.MemoryStream()
            ' The preview may be larger than the CSS viewport, for example on a scaled display, so
            ' the point is mapped by ratio instead of being used directly.
            Await _webView.CoreWebView2.CapturePreviewAsync(CoreWebView2CapturePreviewImageFormat.Png, ms)
            ms.Position = 0

            Using bmp As New Bitmap(ms)
                If bmp.Width <= 0 OrElse bmp.Height <= 0 Then
                    Return Nothing
                End If

                ' The ratio is clamped to 0 to 1, so a point outside the viewport samples the
                ' nearest edge pixel.
                Dim xRatio As Double = Math.Max(0.0, Math.Min(1.0, clientX / viewportWidth))
                Dim yRatio As Double = Math.Max(0.0, Math.Min(1.0, clientY / viewportHeight))

                ' Example: clientX 300 with viewportWidth 600 gives ratio 0.5; on a
                ' 1200-pixel-wide capture, that becomes imageX 600. A ratio of 1 gives 1200, which
                ' is clamped to 1199.
                Dim imageX As Integer = Math.Max(0, Math.Min(bmp.Width - 1, CInt(Math.Floor(xRatio * bmp.Width))))
                Dim imageY As Integer = Math.Max(0, Math.Min(bmp.Height - 1, CInt(Math.Floor(yRatio * bmp.Height))))

                Dim pixel = bmp.GetPixel(imageX, imageY)
                ' Alpha is forced to 255, so the stored color is always opaque.
                Return Color.FromArgb(255, pixel.R, pixel.G, pixel.B)
            End Using
        End Using
    End Function

    Private Async Sub ViewportFocus_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e Is Nothing OrElse Not e.IsSuccess Then Return

        ' A new document makes stored anchors and scroll history meaningless, so they are reset
        ' before the bridge is applied again.
        _viewportFocusHistory.Clear()
        _viewportFocusAnchorValid = False
        _viewportFocusWheelBusy = False
        Await ApplyViewportFocusBridgeAsync()
    End Sub

    Private Async Function ApplyViewportFocusBridgeAsync() As Task
        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then Return

        EnsureViewportFocusHooks()

        ' The custom cursor uses hotspot 24,24 and falls back to zoom-in. With no data URI, only
        ' zoom-in is used.
        Dim cursorCss As String = If(String.IsNullOrWhiteSpace(_viewportFocusCursorDataUri),
                                 "zoom-in",
                                 "url(""" & _viewportFocusCursorDataUri & """) 24 24, zoom-in")

        ' The rule covers the body and every element inside it, and !important overrides cursors
        ' set by the page itself.
        Dim styleCss As String = "html body.__omrViewportFocusMode,html body.__omrViewportFocusMode *{cursor:" & cursorCss & "!important;}"

        Dim enabledText As String = If(_viewportFocusModeEnabled, "true", "false")
        Dim script As New System.Text.StringBuilder(6200)

        script.Append("(function(){").AppendLine()

        ' Serializing through JSON turns the values into escaped JavaScript string literals, so
        ' quotes in the CSS or data URI cannot break the script.
        script.Append("const styleId=").Append(System.Text.Json.JsonSerializer.Serialize("__omrViewportFocusCursorStyle")).Append(";").AppendLine()
        script.Append("let style=document.getElementById(styleId);").AppendLine()
        script.Append("if(!style){style=document.createElement('style');style.id=styleId;document.head.appendChild(style);}").AppendLine()
        script.Append("style.textContent=").Append(System.Text.Json.JsonSerializer.Serialize(styleCss)).Append(";").AppendLine()

        script.Append("window.__omrViewportFocusModeEnabled=").Append(enabledText).Append(";").AppendLine()
        ' Each run updates the style and the enabled flag. The body class is toggled only if a
        ' body already exists.
        script.Append("if(document.body){document.body.classList.toggle('__omrViewportFocusMode',window.__omrViewportFocusModeEnabled);}").AppendLine()

        ' The window flag lasts for the life of the document, so listeners are added only once per
        ' page. Each listener checks the enabled flag when an event fires, which lets the mode be
        ' switched off without removing listeners.
        script.Append("if(!window.__omrViewportFocusCaptureInstalled){").AppendLine()
        script.Append("window.__omrViewportFocusCaptureInstalled=true;").AppendLine()

        script.Append("const stopEvent=function(evt){").
        Append("if(!evt)return;").
        Append("try{evt.preventDefault();}catch(ex){}").
        Append("try{evt.stopPropagation();}catch(ex){}").
        Append("try{evt.stopImmediatePropagation();}catch(ex){}").
        Append("};").
        AppendLine()

        ' Capture-phase listeners on window run before the page's own handlers, so clicks are
        ' blocked while focus mode is on.
        script.Append("window.addEventListener('pointerdown',function(evt){if(window.__omrViewportFocusModeEnabled)stopEvent(evt);},true);").AppendLine()
        script.Append("window.addEventListener('click',function(evt){if(window.__omrViewportFocusModeEnabled)stopEvent(evt);},true);").AppendLine()
        script.Append("window.addEventListener('dblclick',function(evt){if(window.__omrViewportFocusModeEnabled)stopEvent(evt);},true);").AppendLine()

        script.Append("window.addEventListener('wheel',function(evt){").AppendLine()
        script.Append(" if(!window.__omrViewportFocusModeEnabled)return;").AppendLine()
        script.Append(" const s=document.scrollingElement||document.documentElement;").AppendLine()
        ' Wheel up (negative deltaY) gives direction 1, wheel down gives -1, and no vertical
        ' movement gives 0.
        script.Append(" const direction=evt.deltaY<0?1:(evt.deltaY>0?-1:0);").AppendLine()
        ' The anchor is the pointer position in document coordinates, which is the viewport
        ' position plus the current scroll offset.
        script.Append(" const msg={type:'omrViewportFocusWheel',direction:direction,anchorDocumentX:s.scrollLeft+evt.clientX,anchorDocumentY:s.scrollTop+evt.clientY,scrollLeft:s.scrollLeft,scrollTop:s.scrollTop};").AppendLine()
        script.Append(" stopEvent(evt);").AppendLine()
        script.Append(" try{if(window.chrome&&chrome.webview){chrome.webview.postMessage(msg);}}catch(ex){}").AppendLine()
        ' passive:false is required for preventDefault to actually stop the browser from
        ' scrolling.
        script.Append("},{capture:true,passive:false});").AppendLine()

        script.Append("}").AppendLine()
        script.Append("return true;").AppendLine()
        script.Append("})();")

        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(script.ToString())

        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function
End Class
