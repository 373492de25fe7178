' Hosts the page designer's WebView2 browser and measures question-bank HTML by rendering it
' off-screen inside that browser. InitializeWebViewAsync waits for the runtime, turns off browser
' chrome, hooks web messages, marks the control ready and replays any document load that was
' requested earlier. After each successful navigation, WebView_NavigationCompleted pushes the
' interaction mode, bridge scripts, tool, resize and selection state into the page. It then
' reapplies the stored zoom or fits the page, centers the page and raises the public event. The
' measurement functions depend on the ready flag set during initialization and return
' caller-supplied fallbacks whenever the browser is unusable or a result is out of range.
Imports System.Drawing.Imaging
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    Private Async Function InitializeWebViewAsync() As Task
        ' Stops initialization from starting once the control has begun tearing down.
        If _webView Is Nothing OrElse IsDisposed OrElse _isControlDisposing Then
            Return
        End If

        Try
            Await OMRWebView2Runtime.EnsureReadyAsync(_webView)
            ' The await can outlast the control, so disposal is checked again before CoreWebView2
            ' is touched.
            If _isControlDisposing OrElse IsDisposed OrElse Disposing _
                OrElse _webView Is Nothing OrElse _webView.IsDisposed Then
                Return
            End If
            If _webView.CoreWebView2 Is Nothing Then
                ' Throwing sends this case through the catch block, which clears the ready flag
                ' and shows the error.
                Throw New InvalidOperationException("CoreWebView2 could not be initialized.")
            End If

            Dim coreWebView2Settings = _webView.CoreWebView2.Settings
            ' Context menus, dev tools, status bar, zoom control and accelerator keys are all
            ' disabled, so only the designer's own scripts handle input.
            coreWebView2Settings.AreDefaultContextMenusEnabled = False
            coreWebView2Settings.AreDevToolsEnabled = False
            coreWebView2Settings.IsStatusBarEnabled = False
            coreWebView2Settings.IsZoomControlEnabled = False
            coreWebView2Settings.AreBrowserAcceleratorKeysEnabled = False
            AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived
            ' From here on, IsWebViewReady is true, so the measurement functions below stop
            ' returning their fallbacks.
            _isWebViewReady = True
            ApplyCurrentZoom()
            ' A document load requested while the browser was not ready is replayed here.
            If _pendingDocumentReload Then
                LoadCurrentSvgDocument()
            End If
            RaiseEvent WebViewReady(Me, EventArgs.Empty)
        Catch ex As Exception
            ' Any failure, including the explicit throw above, leaves the control not ready.
            _isWebViewReady = False
            ShowWebViewInitializationError(ex)
        End Try
    End Function

    ' Raise the public navigation event only after the editor scripts and the viewport have been
    ' initialized inside the WebView document.
    Private Async Sub WebView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' Failed navigations change no state and raise no event.
        If e Is Nothing OrElse Not e.IsSuccess Then Return
        If _isControlDisposing OrElse IsDisposed OrElse Disposing _
            OrElse _webView Is Nothing OrElse _webView.IsDisposed Then Return
        ApplyInteractionModeToDocument(_pageSurface.InteractionMode)
        InstallRuntimeDesignerMouseBridgeScript()
        InstallZoomMouseWheelBridgeScript()
        ApplyRuntimeDesignerToolToDocument()
        ApplyRuntimeResizeToolStateToDocument()
        ApplyRuntimeDesignerSelectionToDocument()
        Await ApplyViewportNavigationFeaturesToDocumentAsync()
        ' The viewport await gives disposal another chance to happen, so the checks are repeated.
        If _isControlDisposing OrElse IsDisposed OrElse Disposing _
            OrElse _webView Is Nothing OrElse _webView.IsDisposed Then Return
        ' The preserve flag is one-shot: it is read and then cleared, so only this navigation
        ' honours it.
        Dim shouldPreserveZoom = _preserveZoomOnNextNavigation
        _preserveZoomOnNextNavigation = False
        Dim isInitialDocumentLoad = Not _hasCompletedInitialDocumentNavigation
        _hasCompletedInitialDocumentNavigation = True
        ' Fit-to-viewport runs only on the first load when the user has chosen no zoom and no
        ' preserve was requested; every later navigation reapplies the current zoom instead.
        If Not isInitialDocumentLoad OrElse _hasUserSelectedZoom OrElse shouldPreserveZoom Then
            ApplyCurrentZoom()
        Else
            Await FitPageToViewportAsync()
        End If
        Await CenterViewportPageAfterLayoutAsync()
        If Not _isControlDisposing AndAlso Not IsDisposed AndAlso Not Disposing _
            AndAlso _webView IsNot Nothing AndAlso Not _webView.IsDisposed Then
            ' The WebView is made visible only once the first document has been laid out and
            ' centered.
            If isInitialDocumentLoad Then
                _webView.Visible = True
                _webView.BringToFront()
            End If
            RaiseEvent RuntimeDocumentNavigationCompleted(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Returns the rendered height of the HTML in a hidden 680px-wide box, or fallbackHeight when
    ''' the HTML is blank or the browser is not ready.
    ''' </summary>
    Private Async Function MeasureQuestionBankAnswerSheetHtmlHeightAsync(questionHtml As String, fallbackHeight As Integer) As Task(Of Integer)
        If String.IsNullOrWhiteSpace(questionHtml) OrElse
           Not IsWebViewReady OrElse
           _webView Is Nothing OrElse
           _webView.IsDisposed OrElse
           _webView.CoreWebView2 Is Nothing Then
            Return fallbackHeight
        End If

        ' JSON serialization produces a quoted, escaped JavaScript string literal, so quotes or
        ' newlines in the HTML cannot break the script text.
        Dim htmlJson = JsonSerializer.Serialize(questionHtml)
        ' The box sits 100000px off-screen with no margin, padding or border, so only content
        ' height is measured. Eight pixels are added to that height, and the finally block removes
        ' the box even if measuring throws.
        Dim script = "(function(){if(!document.body){return null;}" &
            "const box=document.createElement('div');" &
            "box.style.cssText='position:fixed;left:-100000px;top:0;' +" &
            "'width:680px;height:auto;max-height:none;display:flow-root;' +" &
            "'visibility:hidden;pointer-events:none;box-sizing:border-box;' +" &
            "'overflow:visible;margin:0;padding:0;border:0;';" &
            "box.innerHTML=" & htmlJson & ";" &
            "document.body.appendChild(box);" &
            "try{return Math.ceil(Math.max(box.scrollHeight,box.getBoundingClientRect().height))+8;}" &
            "finally{box.remove();}})()"

        Try
            Dim resultJson = Await _webView.CoreWebView2.ExecuteScriptAsync(script)
            Dim measuredHeight As Integer
            ' ExecuteScriptAsync returns JSON. A number arrives as digits and null arrives as
            ' "null", which fails TryParse. Only heights from 16 to 10000 are accepted.
            If Integer.TryParse(resultJson, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, measuredHeight) AndAlso
               measuredHeight >= 16 AndAlso measuredHeight <= 10000 Then
                Return measuredHeight
            End If
        Catch ex As InvalidOperationException
        End Try

        ' Parse failures, out-of-range values and swallowed InvalidOperationException all end
        ' here.
        Return fallbackHeight
    End Function

    ''' <summary>
    ''' Sizes true/false question blocks by laying them out unwrapped. It falls back to a fixed
    ''' width with a measured height.
    ''' </summary>
    Private Async Function MeasureQuestionBankTrueFalseSnapshotSizeAsync(questionHtml As String, fallbackHeight As Integer, maximumPixelWidth As Integer) As Task(Of Size)
        ' The width cap never drops below QuestionBankAnswerSnapshotPixelWidth.
        Dim maxWidth = Math.Max(QuestionBankAnswerSnapshotPixelWidth, maximumPixelWidth)
        If Not (String.IsNullOrWhiteSpace(questionHtml) OrElse
           Not IsWebViewReady OrElse
           _webView Is Nothing OrElse
           _webView.IsDisposed OrElse
           _webView.CoreWebView2 Is Nothing) Then

            Dim htmlJson = JsonSerializer.Serialize(questionHtml)
            Dim fallbackWidthText = maxWidth.ToString(Globalization.CultureInfo.InvariantCulture)
            ' The script works in two passes. First, every block and its lines are forced to
            ' nowrap max-content, and the widest block is taken as needed. Next, w is set to
            ' needed plus 12, rounded up and clamped to between 88 and maxWidth. The original HTML
            ' is then re-rendered at w and widened once if it still overflows. For example, needed
            ' 300.4 gives w=313; a scrollWidth of 320 exceeds 314, so w becomes 324.
            Dim script = "(function(){if(!document.body){return null;}" &
                "const maxWidth=" & fallbackWidthText & ";" &
                "const html=" & htmlJson & ";" &
                "const host=document.createElement('div');" &
                "host.style.cssText='position:fixed;left:-100000px;top:0;' +" &
                "'width:'+maxWidth+'px;height:auto;max-height:none;display:flow-root;' +" &
                "'visibility:hidden;pointer-events:none;box-sizing:border-box;' +" &
                "'overflow:visible;margin:0;padding:0;border:0;';" &
                "host.innerHTML=html;document.body.appendChild(host);" &
                "try{const blocks=Array.from(host.querySelectorAll('.qp-question-bank-block'));" &
                "if(blocks.length===0){return null;}" &
                "let needed=0;" &
                "for(const block of blocks){" &
                  "block.style.setProperty('width','max-content','important');" &
                  "block.style.setProperty('max-width','none','important');" &
                  "block.style.setProperty('white-space','nowrap','important');" &
                  "block.querySelectorAll('p,.qp-question-bank-true-false-stem,' +" &
                    "'.qp-question-bank-answer-line').forEach(function(line){" &
                    "line.style.setProperty('width','max-content','important');" &
                    "line.style.setProperty('max-width','none','important');" &
                    "line.style.setProperty('white-space','nowrap','important');" &
                    "line.style.setProperty('flex-wrap','nowrap','important');});" &
                  "needed=Math.max(needed,block.scrollWidth,block.getBoundingClientRect().width);}" &
                "if(!Number.isFinite(needed)||needed<1){return null;}" &
                "let w=Math.max(88,Math.min(maxWidth,Math.ceil(needed+12)));" &
                "host.innerHTML=html;host.style.width=w+'px';" &
                "if(host.scrollWidth>w+1&&w<maxWidth){w=Math.min(maxWidth,Math.ceil(host.scrollWidth+4));" &
                  "host.style.width=w+'px';}" &
                "const h=Math.ceil(Math.max(host.scrollHeight,host.getBoundingClientRect().height))+8;" &
                "if(!Number.isFinite(h)||h<16||h>10000){return null;}" &
                "return {w:w,h:h};}" &
                "finally{host.remove();}})()"
            Try
                Dim resultJson = Await _webView.CoreWebView2.ExecuteScriptAsync(script)
                ' The script yields null when there are no blocks or a value is invalid, and that
                ' skips straight to the fallback.
                If Not String.IsNullOrWhiteSpace(resultJson) AndAlso
                   Not String.Equals(resultJson.Trim(), "null", StringComparison.OrdinalIgnoreCase) Then
                    Using document = JsonDocument.Parse(resultJson)
                        Dim root = document.RootElement
                        Dim widthElement As JsonElement
                        Dim heightElement As JsonElement
                        Dim measuredWidth As Integer
                        Dim measuredHeight As Integer
                        ' The script's ranges are checked again on the .NET side, so a malformed
                        ' object also falls back.
                        If root.ValueKind = JsonValueKind.Object AndAlso
                           root.TryGetProperty("w", widthElement) AndAlso
                           root.TryGetProperty("h", heightElement) AndAlso
                           widthElement.TryGetInt32(measuredWidth) AndAlso
                           heightElement.TryGetInt32(measuredHeight) AndAlso
                           measuredWidth >= 88 AndAlso
                           measuredWidth <= maxWidth AndAlso
                           measuredHeight >= 16 AndAlso
                           measuredHeight <= 10000 Then
                            Return New Size(measuredWidth, measuredHeight)
                        End If
                    End Using
                End If
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            Catch ex As JsonException
            End Try
        End If

        ' The fallback width is fixed at QuestionBankAnswerSnapshotPixelWidth. The height comes
        ' from the 680px measurement or from fallbackHeight, and is raised to at least 16.
        Dim articleHeight = Await MeasureQuestionBankAnswerSheetHtmlHeightAsync(questionHtml, fallbackHeight)
        Return New Size(QuestionBankAnswerSnapshotPixelWidth,
                        Math.Max(16, articleHeight))
    End Function

End Class
