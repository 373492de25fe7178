' Pushes page-border, content-inset and background-colour changes from the document model into the
' WebView2-hosted editor by running page scripts, and sets up that WebView2 control. Each script
' call first checks that the control and its CoreWebView2 are alive and that IsWebViewReadyValue
' is set; InitializeWebViewAsync sets that flag once the core exists and the message handler is
' attached. Scripts answer with JSON text: the literal true for the in-place, check and background
' calls, and an object with ok and per-page HTML for the inset adaptation, whose HTML is written
' back into the model's pages. When the editor cannot be reached, the methods answer differently:
' some return False, some return True, and the background setter requests a document reload.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Text.Json
Imports System.Windows.Forms.Design
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

#Region "Page Border"
    ''' <summary>
    ''' Returns True only when the page script exists and reports success. The &amp;&amp; guard
    ''' turns a missing function into a non-true result rather than a script error.
    ''' </summary>
    Private Async Function TryApplyPageBorderInPlaceAsync() As Task(Of Boolean)
        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse
            WebViewDocument.CoreWebView2 Is Nothing Then
            Return False
        End If

        Dim settings = DocumentModelValue.PageBorderSettings
        Dim outerStrokeOverflowMm As Double = 0.0

        If settings.IsVisible Then
            Dim lineWidths = settings.GetLineWidthsMm()
            If lineWidths IsNot Nothing AndAlso lineWidths.Count > 0 Then
                ' The last width entry is treated as the outer stroke, and half of it spills past
                ' the stroke's path. For example, widths ending in 0.8 mm give 0.4 mm of overflow.
                ' Negative widths clamp to 0.
                outerStrokeOverflowMm = Math.Max(0.0, lineWidths(lineWidths.Count - 1)) / 2.0
            End If
        End If

        ' For example, 3 mm padding plus that 0.4 mm gives a reach of 3.4 mm. A hidden border
        ' gives 0.
        Dim lineBorderReachMm = If(settings.IsVisible,
                                   Math.Max(0.0, settings.ContentPaddingMm) + outerStrokeOverflowMm,
                                   0.0)

        Dim payloadObject As New Dictionary(Of String, Object) From {
            {"contentInsetCss", PageBorderContentInsetToCss(settings)},
            {"pageBorderHtml", BuildPageBorderHtml(settings)},
            {"pageBorderVisible", settings.IsVisible},
            {"lineBorderReachMm", lineBorderReachMm},
            {"pageCount", DocumentModelValue.Pages.Count}
        }

        ' The payload is serialized into a JSON object literal and inlined as the call argument,
        ' so the border HTML and CSS strings arrive escaped for JavaScript.
        Dim script As String = "window.questionPaperApplyPageBorderInPlace&&window.questionPaperApplyPageBorderInPlace(" &
                               JsonSerializer.Serialize(payloadObject) &
                               ");"

        Try
            Dim resultText = Await WebViewDocument.CoreWebView2.ExecuteScriptAsync(script)
            If resultText Is Nothing Then
                resultText = String.Empty
            End If
            ' ExecuteScriptAsync returns the script result as JSON text, so a JavaScript true
            ' arrives as the string "true".
            Return String.Equals(resultText.Trim(), "true", StringComparison.OrdinalIgnoreCase)
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As InvalidOperationException
            Return False
        Catch ex As Runtime.InteropServices.COMException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when there is no live editor to adapt, leaving the model's page HTML untouched.
    ''' </summary>
    Private Async Function AdaptExistingContentToPageBorderAsync(settings As QuestionPaperPageBorderSettings) As Task(Of Boolean)
        If settings Is Nothing Then Return False
        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse
           WebViewDocument.CoreWebView2 Is Nothing Then
            Return True
        End If

        Try
            Dim insetCssLiteral = JsonSerializer.Serialize(PageBorderContentInsetToCss(settings))
            Dim resultText = Await WebViewDocument.CoreWebView2.ExecuteScriptAsync(
                $"window.questionPaperAdaptContentInset&&window.questionPaperAdaptContentInset({insetCssLiteral});")
            ' A missing function yields a null result through the && guard, and the script itself
            ' may answer false. Both count as failure before any parsing happens.
            If String.IsNullOrWhiteSpace(resultText) OrElse
               String.Equals(resultText.Trim(), "null", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(resultText.Trim(), "false", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Using document = JsonDocument.Parse(resultText)
                Dim root = document.RootElement
                If root.ValueKind <> JsonValueKind.Object Then Return False

                Dim okElement As JsonElement
                If Not root.TryGetProperty("ok", okElement) OrElse okElement.ValueKind <> JsonValueKind.True Then
                    Return False
                End If

                Dim pagesElement As JsonElement
                If root.TryGetProperty("pages", pagesElement) AndAlso pagesElement.ValueKind = JsonValueKind.Array Then
                    For Each pageElement In pagesElement.EnumerateArray()
                        Dim pageIndexElement As JsonElement
                        Dim htmlElement As JsonElement
                        If pageElement.ValueKind = JsonValueKind.Object AndAlso
                           pageElement.TryGetProperty("pageIndex", pageIndexElement) AndAlso
                           pageElement.TryGetProperty("html", htmlElement) AndAlso
                           pageIndexElement.ValueKind = JsonValueKind.Number AndAlso
                           htmlElement.ValueKind = JsonValueKind.String Then
                            Dim index = pageIndexElement.GetInt32()
                            ' Page indexes outside the model's page list are skipped silently, so
                            ' a mismatched page count cannot overwrite the wrong page.
                            If index >= 0 AndAlso index < DocumentModelValue.Pages.Count Then
                                DocumentModelValue.Pages(index).EditorHtml = If(htmlElement.GetString(), String.Empty)
                            End If
                        End If
                    Next
                End If
                ' An ok:true answer with no usable pages array still counts as success and leaves
                ' the model unchanged.
                Return True
            End Using
        Catch ex As InvalidOperationException
            ' Interop or state failures are treated as success, matching the not-ready path. Only
            ' unparsable JSON returns False.
            Return True
        Catch ex As Runtime.InteropServices.COMException
            Return True
        Catch ex As JsonException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Answers whether the editor would accept the inset. It returns True when the editor is
    ''' unavailable or the call fails with an interop or state error; otherwise only a literal true
    ''' passes.
    ''' </summary>
    Private Async Function CanApplyPageBorderSettingsAsync(settings As QuestionPaperPageBorderSettings) As Task(Of Boolean)
        If settings Is Nothing Then Return False
        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse
           WebViewDocument.CoreWebView2 Is Nothing Then
            Return True
        End If

        Try
            Dim insetCssLiteral = JsonSerializer.Serialize(PageBorderContentInsetToCss(settings))
            Dim resultText = Await WebViewDocument.CoreWebView2.ExecuteScriptAsync(
                $"window.questionPaperCanApplyContentInset({insetCssLiteral});")
            If resultText Is Nothing Then
                resultText = String.Empty
            End If
            Return String.Equals(resultText.Trim(), "true", StringComparison.OrdinalIgnoreCase)
        Catch ex As InvalidOperationException
            Return True
        Catch ex As Runtime.InteropServices.COMException
            Return True
        End Try
    End Function

    Private Async Function ApplyPageBackgroundColorToWebViewAsync() As Task
        ' The literal is built before the readiness check, but it is used only on the script path.
        Dim backgroundLiteral = JsonSerializer.Serialize(PageBorderColorToCss(DocumentModelValue.PageBackgroundColor))
        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse
           WebViewDocument.CoreWebView2 Is Nothing Then
            RequestDocumentReload(False)
            Return
        End If

        Try
            Dim resultText = Await WebViewDocument.CoreWebView2.ExecuteScriptAsync(
                $"window.questionPaperSetPageBackgroundColor&&window.questionPaperSetPageBackgroundColor({backgroundLiteral});")
            If resultText Is Nothing Then
                resultText = String.Empty
            End If

            ' Any answer other than true, including a missing function, falls back to a full
            ' document reload.
            If Not String.Equals(resultText.Trim(), "true", StringComparison.OrdinalIgnoreCase) Then
                RequestDocumentReload(False)
            End If
        Catch ex As ObjectDisposedException
            RequestDocumentReload(False)
        Catch ex As InvalidOperationException
            RequestDocumentReload(False)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Does nothing if the control or the WebView is already disposed. Otherwise it readies the
    ''' runtime, locks down browser features, and marks the view ready.
    ''' </summary>
    Private Async Function InitializeWebViewAsync() As Task
        If WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse Me.IsDisposed Then
            Return
        End If

        Try
            Await OMRWebView2Runtime.EnsureReadyAsync(WebViewDocument)
            If WebViewDocument.CoreWebView2 Is Nothing Then
                Throw New InvalidOperationException("CoreWebView2 could not be initialized.")
            End If

            ' Disabling these settings keeps browser menus, dev tools, zoom controls and
            ' accelerator keys out of the editor surface.
            With WebViewDocument.CoreWebView2.Settings
                .AreDefaultContextMenusEnabled = False
                .AreDevToolsEnabled = False
                .IsStatusBarEnabled = False
                .IsZoomControlEnabled = False
                .AreBrowserAcceleratorKeysEnabled = False
            End With

            ' The message handler is attached before the ready flag is set, so the view is marked
            ' ready only with the handler in place.
            AddHandler WebViewDocument.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived
            IsWebViewReadyValue = True
            ApplyCurrentZoom()

            ' A reload deferred through PendingDocumentReload is carried out now that the view is
            ' ready.
            If PendingDocumentReload Then
                LoadCurrentDocument()
            End If
        Catch ex As Exception
            ' Any failure, including the missing-core case thrown above, leaves the view marked
            ' not ready. The border and background methods then take their not-ready paths.
            IsWebViewReadyValue = False
            ShowWebViewInitializationError(ex)
        End Try
    End Function

End Class
