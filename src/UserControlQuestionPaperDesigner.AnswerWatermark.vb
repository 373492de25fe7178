' Sets the first zoom of the WebView-hosted question paper and handles the answer and watermark
' settings dialog. The startup fit resets the zoom to 1, measures the first page in page script,
' converts the fit ratio into a clamped zoom percent, then applies it, brings the current page
' into view and reveals the paper. The toolbox button opens the settings dialog; on OK it stores
' the result, pushes it into the live document by script, and updates the button's active look.
' The live update reads the stored settings fields, toggles design-time answer visibility and
' calls the page's watermark function.
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Text.Json
Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    Private Async Function ApplyAnswerSheetStartupFitPageAsync() As Task
        ' Runs only once. The flag is set only after a zoom has been computed, so an exception
        ' thrown earlier leaves it unset.
        If HasAppliedInitialAnswerSheetViewportFit OrElse Not IsWebViewReadyValue OrElse WebViewDocument.CoreWebView2 Is Nothing Then
            Return
        End If

        Try
            ' Resetting to zoom 1 makes the page's bounding rectangle come back in unzoomed
            ' pixels, and the short delay lets the view apply that zoom before measuring.
            WebViewDocument.ZoomFactor = 1.0R
            Await Task.Delay(35)
            ' The script returns the smaller of the width and height ratios, using the window
            ' minus a 56 px margin, or 1 if there is no page. For a 900×700 window and a 794×1123
            ' page: 844/794 ≈ 1.06 and 644/1123 ≈ 0.57, so it returns 0.57.
            Dim paperPageSizePx = Await WebViewDocument.CoreWebView2.ExecuteScriptAsync("(function(){const page=document.querySelector('.question-page');if(!page){return 1;}const r=page.getBoundingClientRect();const aw=Math.max(1,window.innerWidth-56);const ah=Math.max(1,window.innerHeight-56);return Math.min(aw/r.width,ah/r.height);})();")
            Dim parsedPageFitZoom = 1.0R
            ' ExecuteScriptAsync returns JSON text; any non-numeric result falls back to a ratio
            ' of 1.
            If Not Double.TryParse(paperPageSizePx, NumberStyles.Float, CultureInfo.InvariantCulture, parsedPageFitZoom) Then
                parsedPageFitZoom = 1.0R
            End If
            ' The ratio times the display scale times 100 is clamped to the zoom limits and then
            ' floored. With a scale of 1, 0.57 becomes 57 unless the minimum is higher.
            Dim nextZoomPercent = CInt(Math.Floor(Math.Max(MinimumViewportZoomPercent, Math.Min(MaximumViewportZoomPercent, parsedPageFitZoom * QuestionPaperStartupDisplayScale * 100.0R))))
            ViewportZoomPercentValue = nextZoomPercent
            HasAppliedInitialAnswerSheetViewportFit = True
            ApplyCurrentZoom()
            ' OMRBridge:key=تثبيت أول عرض لـ رقة الأسئلة عند أول فتح أو إعادة فتح على حجم الصفحة الكامل داخل نافذة العرض
            Await Task.Delay(35)
            Await EnsureCurrentPageVisibleAsync(True)
            Await RevealPositionedQuestionPaperAsync()
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

    Private Async Sub ToolboxAnswerWatermarkButton_Click(sender As Object, e As EventArgs)
        ' OMRBridge:key=فتح نافذة علامة رقة الأسئلة المائية المحلية من زر الشريط
        Using dialogForm As New FormQuestionPaperAnswerWatermarkSettings(GetQuestionPaperAnswerWatermarkSettings())
            ' The dialog is owned by the containing form when there is one, otherwise by this
            ' control.
            Dim ownerWindow As IWin32Window = Me
            Dim parentForm = FindForm()
            If parentForm IsNot Nothing Then
                ownerWindow = parentForm
            End If

            If dialogForm.ShowDialog(ownerWindow) <> System.Windows.Forms.DialogResult.OK Then
                Return
            End If

            ApplyQuestionPaperAnswerWatermarkSettings(dialogForm.ResultSettings)
            Await ApplyAnswerWatermarkSettingsToLiveDocumentAsync()
            ' The button shows as active when the watermark is on, answers print, or answers are
            ' hidden in design view.
            ApplyTextToolboxButtonActiveVisual(ToolboxAnswerWatermarkButton, QuestionPaperWatermarkEnabledValue OrElse QuestionPaperShowAnswersWhenPrintingValue OrElse Not QuestionPaperShowAnswersInDesignValue)
        End Using
    End Sub

    Private Async Function ApplyAnswerWatermarkSettingsToLiveDocumentAsync() As Task
        ' Does nothing until the WebView is ready; the stored settings are left unchanged.
        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse WebViewDocument.CoreWebView2 Is Nothing Then
            Return
        End If

        Dim watermarkPlacementJavascriptValue = WatermarkPlacementToJavascriptValue(QuestionPaperWatermarkPlacementValue)
        ' The text and placement are JSON-serialized so quotes and backslashes remain valid
        ' JavaScript literals. The font size is formatted with the invariant culture so it uses a
        ' dot decimal separator. Every bank block's showCorrectAnswer is set to true, and the
        ' design-time hiding comes from the body class instead. The watermark call is skipped if
        ' the page doesn't define that function.
        Dim updateScript = "(function(){document.body&&document.body.classList.toggle('qp-hide-design-answers'," & If(QuestionPaperShowAnswersInDesignValue, "false", "true") & ");document.querySelectorAll('.qp-question-bank-block').forEach(function(block){block.dataset.showCorrectAnswer='true';if(typeof renderQuestionBankAnswerVisibility==='function'){renderQuestionBankAnswerVisibility(block);}});if(typeof window.questionPaperApplyDocumentWatermark==='function'){window.questionPaperApplyDocumentWatermark(" & If(QuestionPaperWatermarkEnabledValue, "true", "false") & "," & JsonSerializer.Serialize(QuestionPaperWatermarkTextValue) & "," & JsonSerializer.Serialize(watermarkPlacementJavascriptValue) & "," & QuestionPaperWatermarkFontSizePtValue.ToString("0.##", CultureInfo.InvariantCulture) & "," & QuestionPaperWatermarkOpacityPercentValue.ToString(CultureInfo.InvariantCulture) & ");}return true;})()"
        Await ExecuteScriptSafelyAsync(updateScript)
    End Function

    Private Enum QuestionBankDropAutomationMode As Integer
        QuestionOnly = 0
        AnswerSheet = 1
        QuestionPaper = 2
    End Enum

End Class
