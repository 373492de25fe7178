' Builds the HTML that the print-preview form loads into WebView2, and the WebView2 print settings
' used for direct printing. BuildBatchPrintHtml chooses content by print mode. For per-student
' sheets it renders each student's document, cuts out its page block with ExtractOmrPageMarkup,
' and joins all pages under the first document's head with an injected A4 style.
' CreateDirectPrintSettings turns the printer, copies, colour and duplex controls into settings
' with zero margins and an exact A4 custom page that matches that CSS. The Shown handler fills the
' printer and student lists before awaiting InitializeVectorPreviewAsync, which sets _previewReady
' that later control toggling depends on.
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A4 width in inches, 210 mm / 25.4 = 8.2677, so the custom WebView2 page matches the 210mm
    ''' width forced by the batch print CSS.
    ''' </summary>
    Private Const A4WidthInches As Double = 8.267716535433072
    ''' <summary>
    ''' A4 height in inches, 297 mm / 25.4 = 11.6929, matching the 297mm page height in the batch
    ''' CSS.
    ''' </summary>
    Private Const A4HeightInches As Double = 11.692913385826772


    ''' <summary>
    ''' The order of checks matters: question-paper-only returns the stored HTML without looking at
    ''' students. Complete-exam mode needs non-blank question paper HTML, otherwise it falls through
    ''' to the sheet path. With no factory the static _printHtml is returned, and only then is a
    ''' student list required.
    ''' </summary>
    Private Function BuildBatchPrintHtml(students As IList(Of StudentRecord)) As String
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then
            Return _questionPaperHtml
        End If
        If _printContentMode = PrintContentMode.CompleteExam AndAlso Not String.IsNullOrWhiteSpace(_questionPaperHtml) Then
            Return BuildCompleteExamBatchPrintHtml(students)
        End If
        If _printHtmlFactory Is Nothing Then
            Return _printHtml
        End If
        If students Is Nothing OrElse students.Count = 0 Then
            Throw New InvalidOperationException("No students are selected for batch printing.")
        End If
        Dim pageMarkups As New List(Of String)()
        Dim firstDocument As String = String.Empty
        ' Null entries are skipped. The first non-null student's full document becomes
        ' firstDocument, and its head (styles and scripts) is reused for the whole batch;
        ' grading-session mode renders with its own builder instead of the factory.
        For studentIndex As Integer = 0 To students.Count - 1
            Dim student As StudentRecord = students(studentIndex)
            If student IsNot Nothing Then
                Dim studentHtml As String = If(IsGradingSessionPrintMode, BuildGradingSessionStudentHtml(student), _printHtmlFactory.Invoke(CreateStudentBindingContext(student)))
                If firstDocument.Length = 0 Then
                    firstDocument = studentHtml
                End If
                pageMarkups.Add(ExtractOmrPageMarkup(studentHtml))
            End If
        Next
        ' For example, a list holding only Nothing leaves pageMarkups empty and ends here instead
        ' of printing a blank document.
        If pageMarkups.Count = 0 OrElse String.IsNullOrWhiteSpace(firstDocument) Then
            Throw New InvalidOperationException("The selected students did not produce printable OMR sheets.")
        End If
        ' Everything before the first document's closing head tag is copied, and the tag is
        ' re-emitted after the batch style. That makes the batch style the last rule set in the
        ' head, so its important rules win.
        Dim headEndIndex As Integer = firstDocument.IndexOf("</head>", StringComparison.OrdinalIgnoreCase)
        If headEndIndex < 0 Then
            Throw New InvalidOperationException("The OMR print document does not contain a valid HEAD element.")
        End If
        ' Capacity is a size estimate only: a 20,000-character document for 30 students reserves
        ' 600,000 characters, with 65,536 as the floor.
        Dim builder As New StringBuilder(Math.Max(65536, firstDocument.Length * pageMarkups.Count))
        builder.Append(firstDocument.Substring(0, headEndIndex))
        builder.AppendLine()
        ' On screen, pages scroll with 28px gaps. In print, each page is forced to exactly
        ' 210×297mm with no margins and a break after every page except the last, so no trailing
        ' blank sheet is emitted.
        builder.AppendLine("<style id=""__omrBatchPrint"">@media screen{html,body{height:auto!important;min-height:100%!important;overflow:auto!important;}body{display:block!important;padding:28px!important;}.omr-page{margin:0 auto 28px auto!important;}}@media print{@page{size:A4 portrait;margin:0;}html,body{width:210mm!important;height:auto!important;min-height:0!important;margin:0!important;padding:0!important;overflow:visible!important;background:#fff!important;}body{display:block!important;}.omr-page{width:210mm!important;height:297mm!important;min-width:210mm!important;min-height:297mm!important;margin:0!important;box-shadow:none!important;page-break-after:always!important;break-after:page!important;}.omr-page:last-child{page-break-after:auto!important;break-after:auto!important;}svg{width:210mm!important;height:297mm!important;}}</style>")
        builder.AppendLine("</head>")
        ' The body of the first document is dropped; the new body holds only the extracted page
        ' blocks, in student order.
        builder.AppendLine("<body class=""omr-batch-print"">")
        For Each pageMarkup As String In pageMarkups
            builder.AppendLine(pageMarkup)
        Next
        builder.AppendLine("</body>")
        builder.AppendLine("</html>")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Returns the text from the first div whose markup is exactly class="omr-page"
    ''' (case-insensitive) through the first closing div after the first closing svg that follows
    ''' it. Only one page per document is taken, and each missing marker throws its own message.
    ''' </summary>
    Private Shared Function ExtractOmrPageMarkup(htmlDocument As String) As String
        If String.IsNullOrWhiteSpace(htmlDocument) Then
            Throw New InvalidOperationException("A personalized OMR document is empty.")
        End If
        Dim startIndex As Integer = htmlDocument.IndexOf("<div class=""omr-page"">", StringComparison.OrdinalIgnoreCase)
        If startIndex < 0 Then
            Throw New InvalidOperationException("The personalized OMR document does not contain .omr-page.")
        End If
        Dim svgEndIndex As Integer = htmlDocument.IndexOf("</svg>", startIndex, StringComparison.OrdinalIgnoreCase)
        If svgEndIndex < 0 Then
            Throw New InvalidOperationException("The personalized OMR document does not contain a complete SVG.")
        End If
        Dim endIndex As Integer = htmlDocument.IndexOf("</div>", svgEndIndex, StringComparison.OrdinalIgnoreCase)
        If endIndex < 0 Then
            Throw New InvalidOperationException("The personalized OMR page is incomplete.")
        End If
        ' Makes the substring include the closing tag: if the closing div starts at index 500,
        ' endIndex becomes 506.
        endIndex = endIndex + "</div>".Length
        Return htmlDocument.Substring(startIndex, endIndex - startIndex)
    End Function

    ''' <summary>
    ''' Throws before creating anything unless the WebView2 core exists and a printer is selected.
    ''' </summary>
    Private Function CreateDirectPrintSettings() As CoreWebView2PrintSettings
        If WebViewPrintPreview.CoreWebView2 Is Nothing Then
            Throw New InvalidOperationException("The print engine is not ready.")
        End If
        If ComboBoxPrinter.SelectedItem Is Nothing Then
            Throw New InvalidOperationException("Select a printer before printing.")
        End If
        Dim settings As CoreWebView2PrintSettings = WebViewPrintPreview.CoreWebView2.Environment.CreatePrintSettings()
        settings.PrinterName = ComboBoxPrinter.SelectedItem.ToString()
        settings.Orientation = CoreWebView2PrintOrientation.Portrait
        ' A custom A4 page with zero margins, scale 1.0 and no header or footer lets the
        ' millimetre CSS layout print one-to-one without extra text on the sheet.
        settings.MediaSize = CoreWebView2PrintMediaSize.Custom
        settings.PageWidth = A4WidthInches
        settings.PageHeight = A4HeightInches
        settings.MarginTop = 0.0
        settings.MarginBottom = 0.0
        settings.MarginLeft = 0.0
        settings.MarginRight = 0.0
        settings.ScaleFactor = 1.0
        settings.ShouldPrintBackgrounds = True
        settings.ShouldPrintHeaderAndFooter = False
        settings.ShouldPrintSelectionOnly = False
        settings.PagesPerSide = 1
        ' An empty range string means every page of the document is printed.
        settings.PageRanges = String.Empty
        ' Decimal.ToInt32 drops any fraction toward zero.
        settings.Copies = Decimal.ToInt32(NumericCopies.Value)
        ' Combo index 1 maps to colour and 2 to grayscale; 0, -1 (nothing selected) or any other
        ' index keeps the printer default.
        Dim colorIndex As Integer = ComboBoxColorMode.SelectedIndex
        Select Case colorIndex
            Case 1
                settings.ColorMode = CoreWebView2PrintColorMode.Color
            Case 2
                settings.ColorMode = CoreWebView2PrintColorMode.Grayscale
            Case Else
                settings.ColorMode = CoreWebView2PrintColorMode.Default
        End Select
        ' Index 1 keeps the printer's duplex default, 2 flips on the long edge and 3 on the short
        ' edge; 0, -1 or any other index prints one-sided.
        Select Case ComboBoxDuplex.SelectedIndex
            Case 1
                settings.Duplex = CoreWebView2PrintDuplex.Default
            Case 2
                settings.Duplex = CoreWebView2PrintDuplex.TwoSidedLongEdge
            Case 3
                settings.Duplex = CoreWebView2PrintDuplex.TwoSidedShortEdge
            Case Else
                settings.Duplex = CoreWebView2PrintDuplex.OneSided
        End Select
        Return settings
    End Function

    ''' <summary>
    ''' Combo box item for a print-content mode. Caption starts equal to DefaultCaption and is the
    ''' only writable property; ToString returns it, so it is the text the combo box shows.
    ''' </summary>
    Private NotInheritable Class PrintContentChoice
        Public Sub New(modeValue As PrintContentMode, translationKeyValue As String, captionValue As String)
            Mode = modeValue
            TranslationKey = translationKeyValue
            DefaultCaption = captionValue
            Caption = captionValue
        End Sub

        Public ReadOnly Property Mode As PrintContentMode

        Public ReadOnly Property TranslationKey As String

        Public ReadOnly Property DefaultCaption As String

        Public Property Caption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>
    ''' A bounding box in millimetres: the smallest left and top and largest right and bottom edges,
    ''' plus how many marks were counted.
    ''' </summary>
    Private NotInheritable Class RegistrationMarkBoundsInfo
        Public Property MarkCount As Integer
        Public Property MinimumLeftMm As Double
        Public Property MinimumTopMm As Double
        Public Property MaximumRightMm As Double
        Public Property MaximumBottomMm As Double
    End Class

    ''' <summary>
    ''' Result holder for a placement check; FailureReason starts as an empty string rather than
    ''' Nothing.
    ''' </summary>
    Private NotInheritable Class ExactPrinterSafePlacementInfo
        Public Property IsValid As Boolean
        Public Property FailureReason As String = String.Empty
        Public Property MarkCount As Integer
        Public Property CanFitHorizontally As Boolean
        Public Property CanFitVertically As Boolean
        Public Property PreviewOffsetXInches As Double
        Public Property PreviewOffsetYInches As Double
        Public Property DirectOffsetXInches As Double
        Public Property DirectOffsetYInches As Double
        Public Property LeftHardMarginInches As Double
        Public Property RightHardMarginInches As Double
        Public Property TopHardMarginInches As Double
        Public Property BottomHardMarginInches As Double
    End Class

    ''' <summary>
    ''' ScaleFactor defaults to 1.0 (no scaling), while margins, offsets and IsBorderless start at
    ''' zero and False.
    ''' </summary>
    Private NotInheritable Class PrinterGeometryInfo
        Public Property LeftHardMarginInches As Double
        Public Property RightHardMarginInches As Double
        Public Property TopHardMarginInches As Double
        Public Property BottomHardMarginInches As Double
        Public Property ScaleFactor As Double = 1.0
        Public Property OffsetXInches As Double
        Public Property OffsetYInches As Double
        Public Property IsBorderless As Boolean
    End Class

    Private NotInheritable Class StudentPrintChoice
        Public Sub New(studentValue As StudentRecord)
            Student = studentValue
        End Sub

        Public ReadOnly Property Student As StudentRecord

        ''' <summary>
        ''' Null name or number counts as empty. A name " Ana " with number "12" shows as "Ana
        ''' [12]" with two spaces; a blank number shows the name alone.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Student Is Nothing Then Return String.Empty
            Dim BaseName = If(Student.StudentName, String.Empty).Trim()
            Dim StudentNumber = If(Student.StudentNumber, String.Empty).Trim()
            If StudentNumber.Length > 0 Then
                Return BaseName & "  [" & StudentNumber & "]"
            Else
                Return BaseName
            End If
        End Function
    End Class

    ''' <summary>
    ''' Printers, the student selection and the content UI are set up before the preview is awaited.
    ''' Errors inside the preview setup are caught there, so none reach this Async Sub.
    ''' </summary>
    Private Async Sub FormOMRPrintPreview_Shown(sender As Object, e As EventArgs)
        RefreshInstalledPrinters()
        LoadStudentPrintSelection()
        ApplyPrintContentUi()
        Await InitializeVectorPreviewAsync()
    End Sub

    ''' <summary>
    ''' Closing is ignored while a print job is running.
    ''' </summary>
    Private Sub ButtonClose_Click(sender As Object, e As EventArgs)
        If _isPrinting Then
            Return
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Some controls have extra conditions. The content combo stays off in grading-session mode and
    ''' the geometry combo is off for question-paper-only. Advanced print and auto-repair also need
    ''' a ready preview. When enabling, the student bar and print button follow their own state
    ''' rules; when disabling, both are forced off.
    ''' </summary>
    Private Sub SetPrintUiEnabled(enabledValue As Boolean)
        ComboBoxPrintContent.Enabled = enabledValue AndAlso Not IsGradingSessionPrintMode
        ComboBoxPrinter.Enabled = enabledValue
        ButtonRefreshPrinters.Enabled = enabledValue
        NumericCopies.Enabled = enabledValue
        ComboBoxColorMode.Enabled = enabledValue
        ComboBoxDuplex.Enabled = enabledValue
        ComboBoxGeometryMode.Enabled = enabledValue AndAlso _printContentMode <> PrintContentMode.QuestionPaperOnly
        ButtonAdvancedPrint.Enabled = enabledValue AndAlso _previewReady
        ButtonAutoRepairMarks.Enabled = enabledValue AndAlso _previewReady AndAlso Not IsGradingSessionPrintMode AndAlso _autoRepairMarks IsNot Nothing AndAlso _printContentMode <> PrintContentMode.QuestionPaperOnly
        ButtonClose.Enabled = enabledValue
        If enabledValue Then
            UpdateStudentSelectionControlState()
            UpdatePrintButtonState()
        Else
            PanelStudentPrintBar.Enabled = False
            ButtonPrint.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' _previewReady is set only after the document has navigated. Geometry and fit are applied
    ''' after that, since they act on the loaded page. Any failure resets the preview buttons and
    ''' shows a message without rethrowing.
    ''' </summary>
    Private Async Function InitializeVectorPreviewAsync() As Task
        Try
            Await OMRWebView2Runtime.EnsureReadyAsync(WebViewPrintPreview)
            If WebViewPrintPreview.CoreWebView2 Is Nothing Then
                Throw New InvalidOperationException("WebView2 could not initialize the print preview.")
            End If
            ' Turns off context menus, dev tools, zoom and the status bar in the preview.
            WebViewPrintPreview.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
            WebViewPrintPreview.CoreWebView2.Settings.AreDevToolsEnabled = False
            WebViewPrintPreview.CoreWebView2.Settings.IsZoomControlEnabled = False
            WebViewPrintPreview.CoreWebView2.Settings.IsStatusBarEnabled = False
            Await NavigatePrintDocumentAsync(GetCurrentPreviewHtml())
            _previewReady = True
            UpdatePrintButtonState()
            ButtonAdvancedPrint.Enabled = True
            ' Uses the same conditions as SetPrintUiEnabled, apart from the enabled flag.
            ButtonAutoRepairMarks.Enabled = _autoRepairMarks IsNot Nothing AndAlso Not IsGradingSessionPrintMode AndAlso _printContentMode <> PrintContentMode.QuestionPaperOnly
            ButtonFit.Enabled = True
            ButtonZoomOut.Enabled = True
            ButtonZoomIn.Enabled = True
            Await ApplySelectedPrintGeometryAsync()
            Await FitPageAsync()
            UpdateStudentSelectionSummary()
            UpdatePrinterStatus()
        Catch ex As Exception
            _previewReady = False
            ButtonPrint.Enabled = False
            ButtonAdvancedPrint.Enabled = False
            ButtonAutoRepairMarks.Enabled = False
            ButtonFit.Enabled = False
            ButtonZoomOut.Enabled = False
            ButtonZoomIn.Enabled = False
            LabelStatus.Text = "Print preview failed: " & ex.Message
            MessageBox.Show(Me, OMRMessageBoxText.F("M066", "The OMR print preview could not be prepared:\n\n{0}", ex.Message), OMRMessageBoxText.T("M067", "OMR Print Preview"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

End Class
