' Turns the WebView2-hosted OMR page into page millimetres, a fitted zoom level and a PDF file. A
' drop point is sent as script into the live page and mapped from control pixels to SVG viewBox
' units. A timer tick runs the fit: zoom is reset to 100%, the page is measured by script, and the
' resulting percentage is written to both `_zoomSlider` and the WebView zoom factor. PDF export
' writes HTML from `BuildPdfExportSvgOnlyHtml` to a temp file, loads it into a second WebView2 on
' an off-screen form, and prints it to a custom A4 page.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns Nothing when the view is not ready, the script fails, the point falls outside the
    ''' SVG, or the script result lacks numeric `xMm` and `yMm`.
    ''' </summary>
    Private Async Function GetQuestionBankAnswerSheetDropPointAsync(screenPoint As Point) As Task(Of PointF?)
        If Not IsWebViewReady OrElse _webView Is Nothing OrElse _webView.IsDisposed OrElse
           _webView.ClientSize.Width <= 0 OrElse
           _webView.ClientSize.Height <= 0 Then
            Return Nothing
        End If

        Dim clientPoint = _webView.PointToClient(screenPoint)
        Dim width = Math.Max(1, _webView.ClientSize.Width)
        Dim height = Math.Max(1, _webView.ClientSize.Height)
        ' The script rescales control pixels to CSS pixels, then maps the offset inside the SVG
        ' rect onto the viewBox, falling back to 210 by 297 units. Example: control width 800,
        ' innerWidth 400, X 200 gives CSS x 100; with rect.left 20, rect width 160 and vw 210, xMm
        ' = 80*210/160 = 105.
        Dim script =
            "(function(){" &
            "const svg=document.getElementById('omrSvg');" &
            "if(!svg){return null;}" &
            "const r=svg.getBoundingClientRect();" &
            "if(!r||r.width<=0||r.height<=0){return null;}" &
            "const x=" & clientPoint.X.ToString(CultureInfo.InvariantCulture) & "*(Math.max(1,window.innerWidth)/" & width.ToString(CultureInfo.InvariantCulture) & ");" &
            "const y=" & clientPoint.Y.ToString(CultureInfo.InvariantCulture) & "*(Math.max(1,window.innerHeight)/" & height.ToString(CultureInfo.InvariantCulture) & ");" &
            "if(x<r.left||x>r.right||y<r.top||y>r.bottom){return null;}" &
            "const vb=svg.viewBox&&svg.viewBox.baseVal;" &
            "const vw=(vb&&vb.width>0)?vb.width:210;" &
            "const vh=(vb&&vb.height>0)?vb.height:297;" &
            "return{xMm:(x-r.left)*vw/r.width,yMm:(y-r.top)*vh/r.height};" &
            "})()"

        Dim resultJson As String
        Try
            ' ExecuteScriptAsync yields the result as JSON text; an InvalidOperationException from
            ' the call is treated as no drop point.
            resultJson = Await _webView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As InvalidOperationException
            Return Nothing
        End Try
        ' A script `return null` arrives as the JSON literal text null, not as an empty string.
        If String.IsNullOrWhiteSpace(resultJson) OrElse String.Equals(resultJson.Trim(), "null", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Try
            Using doc = JsonDocument.Parse(resultJson)
                Dim root = doc.RootElement
                Dim xElement As JsonElement
                Dim yElement As JsonElement
                If root.ValueKind <> JsonValueKind.Object OrElse
                   Not root.TryGetProperty("xMm", xElement) OrElse
                   Not root.TryGetProperty("yMm", yElement) OrElse
                   xElement.ValueKind <> JsonValueKind.Number OrElse
                   yElement.ValueKind <> JsonValueKind.Number Then
                    Return Nothing
                End If
                ' The millimetre values are narrowed from Double to Single.
                Return New PointF(CSng(xElement.GetDouble()), CSng(yElement.GetDouble()))
            End Using
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stopping the timer first means one fit runs per timer start, even though the fit itself is
    ''' awaited.
    ''' </summary>
    Private Async Sub FitPageResizeTimer_Tick(sender As Object, e As EventArgs)
        _fitPageResizeTimer?.Stop()
        Await FitPageToViewportAsync()
    End Sub

    Private Async Function FitPageToViewportAsync() As Task

        ' A fit requested while another is running is dropped, not queued.
        If Not IsWebViewReady OrElse _zoomSlider Is Nothing OrElse _isFitPageCalculationRunning OrElse _isControlDisposing Then
            Return
        End If

        _isFitPageCalculationRunning = True

        Try
            ' The local copy lets each check after an await notice that `_webView` was replaced or
            ' disposed meanwhile.
            Dim webView = _webView
            If webView Is Nothing OrElse webView.IsDisposed OrElse webView.CoreWebView2 Is Nothing Then
                Return
            End If

            ' Force a full layout cycle before measuring the page.
            webView.ZoomFactor = 1.0
            ' The short delay gives the zoom reset time to apply, so the page is measured at 100%
            ' rather than at the old zoom.
            Await Task.Delay(35)
            If _isControlDisposing OrElse webView.IsDisposed OrElse _webView IsNot webView Then
                Return
            End If

            Dim coreWebView = webView.CoreWebView2
            If coreWebView Is Nothing Then
                Return
            End If

            ' The script returns the smaller of the width and height ratios of free viewport space
            ' (minus body padding and FitPageSafetyPixels) to the page rect. It returns 1 when no
            ' .omr-page element exists.
            Dim fitScript As String =
                "(() => {" &
                "const page=document.querySelector('.omr-page');" &
                "if(!page){return 1;}" &
                "const rect=page.getBoundingClientRect();" &
                "const style=getComputedStyle(document.body);" &
                "const px=(parseFloat(style.paddingLeft)||0)+(parseFloat(style.paddingRight)||0)+" & FitPageSafetyPixels.ToString(CultureInfo.InvariantCulture) & ";" &
                "const py=(parseFloat(style.paddingTop)||0)+(parseFloat(style.paddingBottom)||0)+" & FitPageSafetyPixels.ToString(CultureInfo.InvariantCulture) & ";" &
                "const aw=Math.max(1,window.innerWidth-px);" &
                "const ah=Math.max(1,window.innerHeight-py);" &
                "return Math.min(aw/rect.width,ah/rect.height);})()"

            Dim fitRatioJson As String = Await coreWebView.ExecuteScriptAsync(fitScript)
            If _isControlDisposing OrElse webView.IsDisposed OrElse _webView IsNot webView OrElse _zoomSlider Is Nothing OrElse _zoomSlider.IsDisposed Then
                Return
            End If

            Dim fitRatio As Double
            ' An unparseable result falls back to 1.0, meaning 100%.
            If Not Double.TryParse(fitRatioJson, NumberStyles.Float, CultureInfo.InvariantCulture, fitRatio) Then fitRatio = 1.0

            ' Example: a ratio of 0.8734 gives 87.34, which is clamped to the zoom limits and
            ' floored to 87. Flooring keeps the page within the free space instead of rounding up
            ' past it.
            Dim zoomValue =
                CInt(Math.Floor(Math.Max(MinimumZoomPercent,
                                         Math.Min(MaximumZoomPercent,
                                                   fitRatio * 100.0))))

            ' The Finally block clears the flag even if setting the slider value throws.
            _isApplyingAutomaticZoom = True

            Try
                _zoomSlider.Value = zoomValue
            Finally
                _isApplyingAutomaticZoom = False
            End Try

            If Not webView.IsDisposed AndAlso webView.CoreWebView2 IsNot Nothing Then
                ' The same percentage goes to the WebView as a factor, so 87 becomes 0.87.
                webView.ZoomFactor = zoomValue / 100.0
            End If

        Catch ex As ObjectDisposedException

            Return

        Catch ex As InvalidOperationException

            Return

        Catch ex As NullReferenceException

            Return

        Finally
            ' Disposal, invalid-state and null errors end the fit silently; clearing the guard
            ' here lets the next timer tick run.
            _isFitPageCalculationRunning = False
        End Try

    End Function


    ''' <summary>
    ''' Returns False without touching any files when the license monitor blocks printing. Bad input
    ''' throws, and export failures are rethrown; otherwise it returns the PrintToPdfAsync result.
    ''' </summary>
    Friend Async Function ExportPdfAsync(filePath As String) As Task(Of Boolean)
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.DesignerHostPdf") Then Return False

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("The PDF output path is required.", NameOf(filePath))
        End If
        If _pageSurface Is Nothing Then
            Throw New InvalidOperationException("The OMR page surface is not available for PDF export.")
        End If

        ' Relative paths are resolved against the current directory, and the target folder is
        ' created if missing.
        Dim targetPath = IO.Path.GetFullPath(filePath)
        Dim targetDirectory = IO.Path.GetDirectoryName(targetPath)
        If Not String.IsNullOrWhiteSpace(targetDirectory) Then
            IO.Directory.CreateDirectory(targetDirectory)
        End If

        Dim exportHtml = BuildPdfExportSvgOnlyHtml()
        If String.IsNullOrWhiteSpace(exportHtml) Then
            Throw New InvalidOperationException("The OMR page did not produce printable SVG content.")
        End If

        Dim exportDirectory = IO.Path.Combine(IO.Path.GetTempPath(), "OMRSheetDesigner", "PdfExport")
        IO.Directory.CreateDirectory(exportDirectory)
        ' A GUID file name keeps concurrent exports from overwriting each other's temp HTML; it is
        ' written as UTF-8 without a byte-order mark.
        Dim exportHtmlPath = IO.Path.Combine(exportDirectory, Guid.NewGuid().ToString("N") & ".html")
        IO.File.WriteAllText(exportHtmlPath, exportHtml, New UTF8Encoding(False))

        ' Failures are held here so the temp HTML is deleted before the error is rethrown.
        Dim exportError As Exception = Nothing
        Dim exportResult = False
        Try
            Using exportHost As New Form()
                Using pdfWebView As New WebView2()
                    exportHost.Name = "OMRPdfExportHost"
                    exportHost.Text = String.Empty
                    exportHost.FormBorderStyle = FormBorderStyle.None
                    exportHost.ShowInTaskbar = False
                    exportHost.StartPosition = FormStartPosition.Manual
                    exportHost.Size = New Size(820, 1160)
                    ' The borderless form sits far off screen and stays out of the taskbar, so it
                    ' is shown without appearing to the user.
                    exportHost.Location = New Point(-20000, -20000)

                    pdfWebView.Name = "WebViewPdfExport"
                    pdfWebView.Dock = DockStyle.Fill
                    pdfWebView.DefaultBackgroundColor = Color.White
                    exportHost.Controls.Add(pdfWebView)
                    exportHost.Show()

                    Await OMRWebView2Runtime.EnsureReadyAsync(pdfWebView)
                    If pdfWebView.CoreWebView2 Is Nothing Then
                        Throw New InvalidOperationException("WebView2 could not initialize the PDF export surface.")
                    End If

                    pdfWebView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
                    pdfWebView.CoreWebView2.Settings.AreDevToolsEnabled = False
                    pdfWebView.CoreWebView2.Settings.IsZoomControlEnabled = False
                    pdfWebView.CoreWebView2.Settings.IsStatusBarEnabled = False

                    ' Printing waits until navigation finishes and the document reports ready, so
                    ' the SVG is laid out when the PDF is made.
                    Await NavigatePdfExportSurfaceAsync(pdfWebView, exportHtmlPath)
                    Await WaitForPdfExportDocumentReadyAsync(pdfWebView)

                    ' Keep the Windows print surface consistent with every preview: WebView2 SVG is the OMR geometry authority.
                    Dim printSettings = pdfWebView.CoreWebView2.Environment.CreatePrintSettings()
                    ' A4 is 210mm x 297mm. The SVG itself carries the exact OMR geometry.
                    printSettings.Orientation = CoreWebView2PrintOrientation.Portrait
                    printSettings.MediaSize = CoreWebView2PrintMediaSize.Custom
                    ' WebView2 page sizes are in inches: 210/25.4 is about 8.268 and 297/25.4
                    ' about 11.693, with zero margins and scale 1.
                    printSettings.PageWidth = 210.0 / 25.4
                    printSettings.PageHeight = 297.0 / 25.4
                    printSettings.MarginTop = 0
                    printSettings.MarginBottom = 0
                    printSettings.MarginLeft = 0
                    printSettings.MarginRight = 0
                    printSettings.ScaleFactor = 1.0
                    printSettings.ShouldPrintBackgrounds = True
                    printSettings.ShouldPrintHeaderAndFooter = False
                    printSettings.ShouldPrintSelectionOnly = False
                    printSettings.PagesPerSide = 1
                    printSettings.PageRanges = String.Empty

                    ' A True result alone is not trusted; the file must also exist and be longer
                    ' than zero bytes.
                    exportResult = Await pdfWebView.CoreWebView2.PrintToPdfAsync(targetPath, printSettings)
                    If Not exportResult Then
                        Throw New IO.IOException("WebView2 did not create the requested PDF file.")
                    End If
                    If Not IO.File.Exists(targetPath) Then
                        Throw New IO.IOException("The requested PDF file was not created.")
                    End If
                    Dim targetInfo = New IO.FileInfo(targetPath)
                    If targetInfo.Length <= 0 Then
                        Throw New IO.IOException("The exported PDF file is empty.")
                    End If

                    exportHost.Hide()
                End Using
            End Using
        Catch ex As Exception
            exportError = ex
        End Try

        Try
            ' A failed delete of the temp HTML is ignored, so it cannot hide the export result or
            ' the export error.
            If IO.File.Exists(exportHtmlPath) Then IO.File.Delete(exportHtmlPath)
        Catch
        End Try

        If exportError IsNot Nothing Then Throw exportError
        Return exportResult
    End Function


End Class
