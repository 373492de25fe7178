' Builds and localizes the print-content selector of the OMR print preview form, and turns the
' chosen mode into one HTML document for the preview and the printer. The mode held in
' _printContentMode drives BuildCurrentPrintDocumentHtml, the complete-exam builders, unit
' counting and the success message. A complete exam is made by cutting the question-paper pages
' and the OMR page out of separate HTML documents with plain string searches. These pages are then
' joined under the question paper's HEAD, with a print stylesheet added after it. Before printing,
' the grading-session checks and the student-name QR check must pass, and each one reports its
' problem in a warning box and returns False.
Option Strict On
Option Explicit On

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Drawing.Printing
Imports System.Text
Imports System.Text.Json

Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits Form

#Region "Localization"

    ''' <summary>
    ''' Created in InitializePrintContentSelector rather than during construction, which is why
    ''' these two are not ReadOnly like the other controls.
    ''' </summary>
    Private LabelPrintContent As Label
    Private ComboBoxPrintContent As ComboBox

#End Region

#Region "People printing"

#End Region

#Region "Real printing"

    ''' <summary>
    ''' Position of the grading-session item in ComboBoxPrintScope; it must stay in step with the
    ''' fourth scope caption filled in by ApplyPrintPreviewLocalizedText.
    ''' </summary>
    Private Const GradingSessionScopeIndex As Integer = 3
    ''' <summary>
    ''' Set through ConfigureStudentNameQrValidation; while it is Nothing,
    ''' ConfirmStudentNameQrBeforePrint blocks every answer-sheet print outside grading-session
    ''' mode.
    ''' </summary>
    Private _studentNameQrValidator As Func(Of Boolean)
    Private Const PrinterSafetyPaddingMillimeters As Double = 0.6R
    Private Const ExactRegistrationSafetyPaddingMillimeters As Double = 0.15R
    ''' <summary>
    ''' These three values are indices into ComboBoxGeometryMode, so the caption order in
    ''' ApplyPrintPreviewLocalizedText must match them: 0 exact printer-safe, 1 legacy safe scale, 2
    ''' exact borderless.
    ''' </summary>
    Private Const GeometryModeExactPrinterSafe As Integer = 0
    Private Const GeometryModeLegacySafeScale As Integer = 1
    Private Const GeometryModeExactBorderless As Integer = 2
    Private ReadOnly _autoRepairMarks As Func(Of Double, Double, Double, Double, Boolean)
    Private ReadOnly _freshPrintHtml As Func(Of String)

    Private Sub InitializePrintContentSelector()

        LabelPrintContent = CreateCaptionLabel("Content", 0, 0, 58)

        ComboBoxPrintContent = New ComboBox With {
            .Name = "ComboBoxPrintContent",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 218,
            .Height = 26,
            .Margin = New Padding(3, 1, 12, 3)
        }

        ComboBoxPrintContent.Items.Add(New PrintContentChoice(PrintContentMode.QuestionPaperOnly, "OptionQuestionPaperOnly", "Question paper only"))
        ComboBoxPrintContent.Items.Add(New PrintContentChoice(PrintContentMode.BubbleAnswerSheetOnly, "OptionBubbleAnswerSheetOnly", "Bubble answer sheet only"))
        ComboBoxPrintContent.Items.Add(New PrintContentChoice(PrintContentMode.CompleteExam, "OptionCompleteExam", "Complete exam (questions + bubbles)"))
        ' Index 1 is the bubble answer sheet, the same mode GetSelectedPrintContentMode falls back
        ' to. The selection is set before the handler is attached below, so this initial choice
        ' does not raise ComboBoxPrintContent_SelectedIndexChanged.
        ComboBoxPrintContent.SelectedIndex = 1

        ' The caption is added before the list so that it sits directly ahead of it in the command
        ' flow.
        FlowCommandControls.Controls.Add(LabelPrintContent)
        FlowCommandControls.Controls.Add(ComboBoxPrintContent)

        AddHandler ComboBoxPrintContent.SelectedIndexChanged, AddressOf ComboBoxPrintContent_SelectedIndexChanged
    End Sub

    Private Sub InstallPrintPreviewLanguageBridge()
        ' Removing first keeps repeated calls from subscribing the same handler twice, which would
        ' relabel the form twice per language change; the text is then applied once right away for
        ' the current language.
        RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf PrintPreviewLanguageChanged
        AddHandler OMRLanguageBridge.LanguageChanged, AddressOf PrintPreviewLanguageChanged
        ApplyPrintPreviewLocalizedText()
    End Sub

    ''' <summary>
    ''' Undoes InstallPrintPreviewLanguageBridge; until this runs, the bridge's event holds a
    ''' reference to this form through the handler.
    ''' </summary>
    Private Sub RemovePrintPreviewLanguageBridge()
        RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf PrintPreviewLanguageChanged
    End Sub

    Private Sub PrintPreviewLanguageChanged(sender As Object, e As EventArgs)
        ApplyPrintPreviewLocalizedText()
    End Sub

    ''' <summary>
    ''' Every key is prefixed with the form name, so "ButtonClose" is looked up as
    ''' "FormOMRPrintPreview.ButtonClose", and fallbackValue is passed along with it.
    ''' </summary>
    Private Shared Function PrintText(keyName As String, fallbackValue As String) As String
        Return OMRLanguageBridge.T("FormOMRPrintPreview." & keyName, fallbackValue)
    End Function

    ''' <summary>
    ''' Formats with the current culture, so a translated text must not use a placeholder beyond the
    ''' values supplied, or String.Format throws a FormatException.
    ''' </summary>
    Private Shared Function FormatPrintText(keyName As String, fallbackValue As String, ParamArray values() As Object) As String
        Return String.Format(CultureInfo.CurrentCulture, PrintText(keyName, fallbackValue), values)
    End Function

    Private Shared Sub ReplaceComboItemsPreservingIndex(combo As ComboBox, values() As String)
        If combo Is Nothing OrElse values Is Nothing Then Return
        ' Clearing the items resets the selection to -1, so the index is saved first. For example,
        ' index 2 survives a swap to three new captions, while -1, or an index past the new count,
        ' falls back to 0 when any item exists.
        Dim previousIndex As Integer = combo.SelectedIndex
        ' BeginUpdate and EndUpdate hold off repainting during the swap, and Finally keeps the
        ' control from staying frozen if AddRange throws.
        combo.BeginUpdate()
        Try
            combo.Items.Clear()
            combo.Items.AddRange(values)
            If previousIndex >= 0 AndAlso previousIndex < combo.Items.Count Then
                combo.SelectedIndex = previousIndex
            ElseIf combo.Items.Count > 0 Then
                combo.SelectedIndex = 0
            End If
        Finally
            combo.EndUpdate()
        End Try
    End Sub

    Private Sub ApplyPrintPreviewLocalizedText()
        ' Either control can still be Nothing if a language change arrives before the form is
        ' built, so nothing is relabeled until both exist.
        If ComboBoxPrintContent Is Nothing OrElse ComboBoxPrinter Is Nothing Then Return
        ' Guards against reentry, for example when a handler fired by the combo updates below
        ' leads back into a relabel.
        If _applyingPrintPreviewLocalization Then Return

        _applyingPrintPreviewLocalization = True
        ' Raised for the whole relabel so that code checking it can tell the selection changes
        ' made by ReplaceComboItemsPreservingIndex apart from user choices.
        _updatingStudentSelectionUi = True
        Try
            Text = PrintText("Text", "OMR Print Preview")
            LabelPrintContent.Text = PrintText("LabelPrintContent", "Content")
            LabelPrinter.Text = PrintText("LabelPrinter", "Printer")
            ButtonRefreshPrinters.Text = PrintText("ButtonRefreshPrinters", "Refresh")
            LabelCopies.Text = PrintText("LabelCopies", "Copies")
            LabelColor.Text = PrintText("LabelColor", "Color")
            LabelDuplex.Text = PrintText("LabelDuplex", "Sides")
            LabelGeometry.Text = PrintText("LabelGeometry", "Geometry")
            ButtonAdvancedPrint.Text = PrintText("ButtonAdvancedPrint", "Advanced...")
            ButtonClose.Text = PrintText("ButtonClose", "Close")
            ButtonFit.Text = PrintText("ButtonFit", "Fit Page")
            LabelPrintFor.Text = PrintText("LabelPrintFor", "Print for")
            LabelGrade.Text = PrintText("LabelGrade", "Grade")
            LabelClass.Text = PrintText("LabelClass", "Class")
            ' In question-paper-only mode this label heads a preview picker instead of a student
            ' picker.
            LabelStudent.Text = If(_printContentMode = PrintContentMode.QuestionPaperOnly,
                                   PrintText("LabelPreview", "Preview"),
                                   PrintText("LabelStudent", "Student"))

            ' The caption order in these lists carries meaning: the geometry list must match the
            ' GeometryMode constants, and the scope list must keep Grading session at
            ' GradingSessionScopeIndex.
            ReplaceComboItemsPreservingIndex(ComboBoxColorMode,
                {
                    PrintText("ColorPrinterDefault", "Printer default"),
                    PrintText("Color", "Color"),
                    PrintText("ColorGrayscale", "Grayscale")
                })
            ReplaceComboItemsPreservingIndex(ComboBoxDuplex,
                {
                    PrintText("DuplexOneSided", "One-sided"),
                    PrintText("DuplexPrinterDefault", "Printer default"),
                    PrintText("DuplexLongEdge", "Two-sided (long edge)"),
                    PrintText("DuplexShortEdge", "Two-sided (short edge)")
                })
            ReplaceComboItemsPreservingIndex(ComboBoxGeometryMode,
                {
                    PrintText("GeometryExactPrinterSafe", "OMR exact 100% (printer safe)"),
                    PrintText("GeometryLegacySafeScale", "OMR safe scale (legacy)"),
                    PrintText("GeometryExactBorderless", "Exact 100% (borderless only)")
                })
            ReplaceComboItemsPreservingIndex(ComboBoxPrintScope,
                {
                    PrintText("ScopeOneStudent", "One student"),
                    PrintText("ScopeClass", "Class"),
                    PrintText("ScopeGrade", "Grade"),
                    PrintText("ScopeGradingSession", "Grading session")
                })

            ' The content items are objects, not strings, so only their Caption changes while
            ' their Mode and the current selection stay put; Refresh then redraws the list.
            For Each item As Object In ComboBoxPrintContent.Items
                Dim choice As PrintContentChoice = TryCast(item, PrintContentChoice)
                If choice IsNot Nothing Then
                    choice.Caption = PrintText(choice.TranslationKey, choice.DefaultCaption)
                End If
            Next
            ComboBoxPrintContent.Refresh()

            ' The status is replaced only while the preview is still loading, so a status shown
            ' later is not overwritten by a language change.
            If Not _previewReady Then LabelStatus.Text = PrintText("StatusPreparingPreview", "Preparing vector print preview...")
        Finally
            _updatingStudentSelectionUi = False
            _applyingPrintPreviewLocalization = False
        End Try
        ' Called after the flags are cleared, so its updates run as ordinary UI updates.
        ApplyPrintContentUi()
    End Sub

    Private Sub ApplyPrintContentUi()
        ' The content mode is locked while printing and while the grading-session scope is
        ' selected.
        ComboBoxPrintContent.Enabled = Not IsGradingSessionPrintMode AndAlso Not _isPrinting
        Dim isQuestionPaperOnly As Boolean = _printContentMode = PrintContentMode.QuestionPaperOnly
        PanelStudentPrintBar.Visible = Not isQuestionPaperOnly
        ' The OMR geometry choice does not apply to the question paper alone,
        ' so it stays unavailable in that mode.
        ComboBoxGeometryMode.Enabled = Not isQuestionPaperOnly AndAlso Not _isPrinting

        Select Case _printContentMode
            Case PrintContentMode.QuestionPaperOnly
                LabelPrintContract.Text = PrintText("ContractQuestionPaper", "A4 portrait 210 × 297 mm  •  Question paper  •  Standard A4 100%  •  All question pages are kept in their original order")
                ButtonPrint.Text = PrintText("ButtonPrint", "Print")

            Case PrintContentMode.CompleteExam
                LabelPrintContract.Text = PrintText("ContractCompleteExam", "A4 portrait 210 × 297 mm  •  Complete exam  •  Question pages use standard A4  •  Bubble pages keep OMR geometry and Registration Marks")

            Case Else
                LabelPrintContract.Text = PrintText("ContractBubble", "A4 portrait 210 × 297 mm  •  Vector SVG  •  OMR Exact 100% keeps OMR scale fixed and moves only enough to protect Registration Marks  •  Pink correction marks excluded")
        End Select

        ' The student controls are hidden for the question paper, so their state is refreshed only
        ' when they can be seen.
        If Not isQuestionPaperOnly Then
            UpdateStudentSelectionControlState()
        End If

        UpdateStudentSelectionSummary()
        UpdatePrinterStatus()
    End Sub

    Private Function GetSelectedPrintContentMode() As PrintContentMode
        Dim choice As PrintContentChoice = TryCast(ComboBoxPrintContent.SelectedItem, PrintContentChoice)
        ' Falls back to the bubble answer sheet, the initial selection, when nothing is selected
        ' or the item is not a PrintContentChoice.
        Return If(choice Is Nothing, PrintContentMode.BubbleAnswerSheetOnly, choice.Mode)
    End Function

    Private Function BuildCurrentPrintDocumentHtml() As String
        Select Case _printContentMode
            Case PrintContentMode.QuestionPaperOnly
                ' Question-paper-only printing has no fallback, so a blank question paper is an
                ' error.
                If String.IsNullOrWhiteSpace(_questionPaperHtml) Then
                    Throw New InvalidOperationException("The question paper is not available for printing.")
                End If
                Return _questionPaperHtml

            Case PrintContentMode.CompleteExam
                ' For a specific student, prefer the student-specific answer
                ' sheet so the student's name is bound to the rendered values.
                Dim currentStudent As StudentRecord = GetCurrentStudent()

                Dim omrHtml As String = _printHtml
                ' Without a factory or a current student, the shared _printHtml is used unchanged.
                If _printHtmlFactory IsNot Nothing AndAlso currentStudent IsNot Nothing Then
                    omrHtml = _printHtmlFactory(CreateStudentBindingContext(currentStudent))
                End If

                ' With no question paper, the complete exam reduces to the answer sheet alone.
                If String.IsNullOrWhiteSpace(_questionPaperHtml) Then Return omrHtml

                Return BuildCombinedPrintDocument(_questionPaperHtml, omrHtml)

            Case Else
                Dim bubbleStudent As StudentRecord = GetCurrentStudent()

                If _printHtmlFactory IsNot Nothing AndAlso bubbleStudent IsNot Nothing Then
                    Return _printHtmlFactory(CreateStudentBindingContext(bubbleStudent))
                End If

                Return _printHtml
        End Select
    End Function

    ''' <summary>
    ''' Gives every question page in order, followed by one OMR page at the end. For example, a
    ''' three-page question paper yields four pages: Q1, Q2, Q3, OMR.
    ''' </summary>
    Private Function BuildCombinedPrintDocument(questionPaperHtml As String, omrHtml As String) As String
        Dim pageMarkups As New List(Of String)()
        pageMarkups.AddRange(ExtractQuestionPaperPageMarkups(questionPaperHtml))
        pageMarkups.Add(ExtractOmrPageMarkup(omrHtml))

        Return BuildCombinedPrintDocument(questionPaperHtml, pageMarkups)
    End Function

    Private Function BuildCombinedPrintDocument(questionPaperHtml As String, pageMarkups As IList(Of String)) As String
        If pageMarkups Is Nothing OrElse pageMarkups.Count = 0 Then
            Throw New InvalidOperationException("The complete exam does not contain printable pages.")
        End If

        ' The question paper's head supplies its styles and scripts; the preview stylesheet is
        ' appended after it so its rules, most of them marked !important, take precedence.
        Dim headContents As String = ExtractQuestionPaperHeadContents(questionPaperHtml)

        If String.IsNullOrWhiteSpace(headContents) Then
            Throw New InvalidOperationException("The question paper print document does not contain a valid HEAD element.")
        End If

        Dim builder As New StringBuilder(65536)

        builder.AppendLine("<!DOCTYPE html>")
        ' The combined document is always declared Arabic and right-to-left, whatever the source
        ' documents declare.
        builder.AppendLine("<html lang=""ar"" dir=""rtl"">")
        builder.AppendLine("<head>")
        builder.AppendLine(headContents)
        builder.AppendLine("<style id=""__completeExamPrintPreview"">")
        ' The last OMR page must not add an empty A4 page after itself. The
        ' screen rules keep each page visibly separate, while print rules give
        ' one A4 sheet per page with no trailing blank page.
        builder.AppendLine(".omr-page{position:relative;width:210mm;height:297mm;min-width:210mm;min-height:297mm;box-sizing:border-box;background:#fff;flex:0 0 auto;} .omr-page svg{display:block;width:210mm;height:297mm;} .omr-page .screen-only,.omr-page .design-only-page-background{display:none!important;} .omr-page [data-runtime-object=""shape""][data-object-id^=""bubblehighlight_""]{display:none!important;}")
        ' The screen rules lay the pages out as a grey column with gaps and shadows; the print
        ' rules below strip all of that away.
        builder.AppendLine("@media screen{html,body{background:#56595e!important;overflow:auto!important;}body{display:block!important;user-select:none!important;}.question-document-stage{display:flex!important;flex-direction:column!important;align-items:center!important;width:max-content!important;min-width:0!important;min-height:0!important;padding:28px!important;margin:0 auto!important;gap:28px!important;background:#56595e!important;}.question-page{outline:none!important;box-shadow:0 3px 18px rgba(0,0,0,.42)!important;}.question-page.current-page{outline:none!important;}.question-page::before{display:none!important;}.omr-page{margin:0 auto 28px auto!important;box-shadow:0 3px 18px rgba(0,0,0,.42)!important;}}")
        ' The page rule sets A4 with zero margins, so size and placement come only from the 210 ×
        ' 297 mm page boxes, and each page forces a break after itself.
        builder.AppendLine("@media print{@page{size:A4 portrait;margin:0;}html,body{width:210mm!important;min-width:210mm!important;height:auto!important;margin:0!important;padding:0!important;overflow:visible!important;background:#fff!important;}body{display:block!important;}.question-document-stage{display:block!important;width:auto!important;min-width:0!important;min-height:0!important;padding:0!important;margin:0!important;background:#fff!important;}.question-page{width:210mm!important;height:297mm!important;margin:0!important;outline:none!important;box-shadow:none!important;break-after:page!important;page-break-after:always!important;}.omr-page{width:210mm!important;height:297mm!important;min-width:210mm!important;min-height:297mm!important;margin:0!important;box-shadow:none!important;break-after:page!important;page-break-after:always!important;background:#fff!important;}.question-page::before{display:none!important;}.omr-page svg{width:210mm!important;height:297mm!important;}.omr-page:last-child{break-after:auto!important;page-break-after:auto!important;}}")
        builder.AppendLine("</style>")
        builder.AppendLine("</head>")
        builder.AppendLine("<body class=""complete-exam-print-preview"">")
        builder.AppendLine("<div id=""questionDocumentStage"" class=""question-document-stage"">")
        ' Pages are written in exactly the order of the list, with no separators, so callers
        ' control the sequence.
        For Each pageMarkup As String In pageMarkups
            builder.AppendLine(pageMarkup)
        Next
        builder.AppendLine("</div>")
        builder.AppendLine("</body>")
        builder.AppendLine("</html>")

        Return builder.ToString()
    End Function

    Private Function BuildCompleteExamBatchPrintHtml(students As IList(Of StudentRecord)) As String
        ' A blank question paper gives the plain bubble sheets, one per student, rather than an error.
        If String.IsNullOrWhiteSpace(_questionPaperHtml) Then Return BuildBatchPrintHtml(students)

        ' The question pages are extracted once and reused for every student.
        Dim questionPages As List(Of String) = ExtractQuestionPaperPageMarkups(_questionPaperHtml)
        If questionPages.Count = 0 Then Throw New InvalidOperationException("The question paper does not contain printable pages.")
        ' With no students, the packet is a single copy built from the shared answer sheet.
        If students Is Nothing OrElse students.Count = 0 Then Return BuildCombinedPrintDocument(_questionPaperHtml, _printHtml)

        Dim completeExamPageMarkups As New List(Of String)()

        ' Example: three question pages and two students give eight pages, Q1 Q2 Q3 OMR(first), Q1
        ' Q2 Q3 OMR(second). Nothing entries are skipped, so a list holding only Nothing leaves
        ' the page list empty and throws below.
        For Each student As StudentRecord In students
            If student Is Nothing Then Continue For

            ' The question paper supplies the common first pages; each
            ' student supplies a personalized final bubble page immediately
            ' after those pages.
            completeExamPageMarkups.AddRange(questionPages)

            Dim studentOmr As String = _printHtml
            If _printHtmlFactory IsNot Nothing Then
                studentOmr = _printHtmlFactory(CreateStudentBindingContext(student))
            End If

            completeExamPageMarkups.Add(ExtractOmrPageMarkup(studentOmr))
        Next

        If completeExamPageMarkups.Count = 0 Then
            Throw New InvalidOperationException("The selected students did not produce a printable exam packet.")
        End If

        Return BuildCombinedPrintDocument(_questionPaperHtml, completeExamPageMarkups)
    End Function

    Private Shared Function ExtractQuestionPaperHeadContents(htmlDocument As String) As String
        ' Only a bare "<head>" tag is recognized, without regard to case; a head tag that carries
        ' attributes, or a missing closing tag, yields an empty string, which
        ' BuildCombinedPrintDocument treats as an error.
        Dim headStart As Integer = htmlDocument.IndexOf("<head>", StringComparison.OrdinalIgnoreCase)
        If headStart < 0 Then Return String.Empty

        headStart += "<head>".Length
        Dim headEnd As Integer = htmlDocument.IndexOf("</head>", headStart, StringComparison.OrdinalIgnoreCase)

        If headEnd < 0 Then Return String.Empty

        Return htmlDocument.Substring(headStart, headEnd - headStart)
    End Function

    ''' <summary>
    ''' Scans for section elements whose class list includes question-page and returns each whole
    ''' element, from its opening tag to its closing tag, in document order; the list is empty when
    ''' none are found.
    ''' </summary>
    Private Shared Function ExtractQuestionPaperPageMarkups(htmlDocument As String) As List(Of String)
        Dim pages As New List(Of String)()
        Dim searchIndex As Integer = 0

        While True
            Dim sectionStart As Integer = htmlDocument.IndexOf("<section", searchIndex, StringComparison.OrdinalIgnoreCase)

            If sectionStart < 0 Then Exit While

            ' The opening tag is taken to end at the first '>' after "<section", so its attribute
            ' values must not contain '>'.
            Dim sectionTagEnd As Integer = htmlDocument.IndexOf(">", sectionStart)
            If sectionTagEnd < 0 Then Exit While

            Dim openingTag As String = htmlDocument.Substring(sectionStart, sectionTagEnd - sectionStart + 1)

            ' Other sections are skipped only past their opening tag, so question-page sections
            ' nested inside them are still found.
            If Not OpeningTagContainsCssClass(openingTag, "question-page") Then
                searchIndex = sectionTagEnd + 1
                Continue While
            End If

            ' A page ends at the first "</section>" after its opening tag, so a page must not
            ' contain nested section elements. If no closing tag is found, scanning stops and the
            ' pages found so far are returned.
            Dim sectionEnd As Integer = htmlDocument.IndexOf("</section>", sectionTagEnd + 1, StringComparison.OrdinalIgnoreCase)
            If sectionEnd < 0 Then Exit While

            sectionEnd += "</section>".Length
            pages.Add(htmlDocument.Substring(sectionStart, sectionEnd - sectionStart))
            searchIndex = sectionEnd
        End While

        Return pages
    End Function

    ''' <summary>
    ''' Example: class="question-page current-page" splits into two names and matches.
    ''' class=question-page, without quotes, returns False, because only values in single or double
    ''' quotes are read.
    ''' </summary>
    Private Shared Function OpeningTagContainsCssClass(openingTag As String, requestedClassName As String) As Boolean
        Dim classAttributeStart As Integer = openingTag.IndexOf("class=", StringComparison.OrdinalIgnoreCase)
        If classAttributeStart < 0 Then Return False

        Dim valueStart As Integer = classAttributeStart + "class=".Length
        While valueStart < openingTag.Length AndAlso Char.IsWhiteSpace(openingTag(valueStart))
            valueStart += 1
        End While

        If valueStart >= openingTag.Length Then Return False

        Dim quoteCharacter As Char = openingTag(valueStart)
        If quoteCharacter <> """"c AndAlso quoteCharacter <> "'"c Then Return False

        ' The value ends at the next quote of the same kind that opened it.
        Dim quotedValueEnd As Integer = openingTag.IndexOf(quoteCharacter, valueStart + 1)
        If quotedValueEnd < 0 Then Return False

        Dim classNames As String() = openingTag.Substring(valueStart + 1, quotedValueEnd - valueStart - 1).
            Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)

        For Each className As String In classNames
            If String.Equals(className, requestedClassName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function

    Private Function GetCurrentPrintUnitCount() As Integer
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then Return 1

        ' Question-paper-only printing is a single document.
        ' The complete-exam and bubble-answer-sheet modes follow
        ' the selected student scope.
        If _printHtmlFactory IsNot Nothing AndAlso _printStudents.Count > 0 Then Return _printStudents.Count
        Return 1
    End Function

    Private Function GetPrintUnitLabel(unitCount As Integer) As String
        Select Case _printContentMode
            Case PrintContentMode.QuestionPaperOnly
                ' Only exactly 1 takes the singular; 0 and every larger count use the plural.
                Return If(unitCount = 1, PrintText("UnitQuestionPaper", "question-paper document"), PrintText("UnitsQuestionPaper", "question-paper documents"))
            Case PrintContentMode.CompleteExam
                Return If(unitCount = 1, PrintText("UnitCompleteExam", "complete exam packet"), PrintText("UnitsCompleteExam", "complete exam packets"))
            Case Else
                Return If(unitCount = 1, PrintText("UnitBubble", "OMR answer sheet"), PrintText("UnitsBubble", "OMR answer sheets"))
        End Select
    End Function

    Private Function BuildPrintSuccessMessage(unitCount As Integer, printerName As String) As String
        Dim geometryCaption As String

        ' Index 1 and index -1 both fall through to the legacy caption, since only 0 and 2 are
        ' tested.
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then
            geometryCaption = PrintText("GeometryStandardA4", "Standard A4 100%")
        ElseIf ComboBoxGeometryMode.SelectedIndex = GeometryModeExactPrinterSafe Then
            geometryCaption = PrintText("GeometryExactPrinterSafeSuccess", "OMR Exact 100% (printer-safe translation only)")
        ElseIf ComboBoxGeometryMode.SelectedIndex = GeometryModeExactBorderless Then
            geometryCaption = PrintText("GeometryExactBorderlessSuccess", "Exact 100% (borderless)")
        Else
            geometryCaption = PrintText("GeometryLegacySuccess", "Legacy OMR Safe scale")
        End If

        ' The count is formatted with the invariant culture while the rest of the text follows the
        ' current culture. Example: three bubble units give "3 OMR answer sheets printed
        ' successfully.", then a blank line and the printer, paper, geometry and output lines.
        Return FormatPrintText("SuccessPrinted", "{0} {1} printed successfully.", unitCount.ToString(CultureInfo.InvariantCulture), GetPrintUnitLabel(unitCount)) & Environment.NewLine &
               Environment.NewLine &
               FormatPrintText("PrinterInfo", "Printer: {0}", printerName) & Environment.NewLine &
               PrintText("PaperInfo", "Paper: A4 portrait (210 × 297 mm)") & Environment.NewLine &
               FormatPrintText("GeometryInfo", "Geometry: {0}", geometryCaption) & Environment.NewLine &
               PrintText("OutputInfo", "Output: Vector HTML/SVG / printer-native resolution")
    End Function

#Region "Real printing"

    Private ReadOnly Property IsGradingSessionPrintMode As Boolean
        Get
            ' False until the scope list has been created.
            Return ComboBoxPrintScope IsNot Nothing AndAlso ComboBoxPrintScope.SelectedIndex = GradingSessionScopeIndex
        End Get
    End Property

    Private Function TryPrepareGradingSessionPrintPlan() As Boolean
        Try
            If Not _studentDatabaseAvailable Then Throw New InvalidDataException("Unable to load the student database.")
            ' Any failure, including a missing student database or an error from Create, clears
            ' the plan and shows the exception text in a warning, so callers only need the
            ' Boolean.
            _gradingSessionPrintPlan = OMRGradingSessionPrintPlan.Create(FormOMRMultiModelGradingSession.GetActiveSessionForPrinting(), _activeStudents)
            Return True
        Catch ex As Exception
            _gradingSessionPrintPlan = Nothing
            MessageBox.Show(Me, OMRMessageBoxText.F("M061", "Session-based printing cannot proceed until the following problem is resolved:\n\n{0}", ex.Message), OMRMessageBoxText.T("M062", "Grading Session Check"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires TryPrepareGradingSessionPrintPlan to have succeeded; the plan builds the sheet from
    ''' the student and that student's binding context.
    ''' </summary>
    Private Function BuildGradingSessionStudentHtml(student As StudentRecord) As String
        If _gradingSessionPrintPlan Is Nothing Then Throw New InvalidOperationException("The session print plan is not ready.")
        Return _gradingSessionPrintPlan.BuildStudentAnswerSheet(student, CreateStudentBindingContext(student))
    End Function

    Private Function ConfirmGradingSessionSourcesBeforePrint() As Boolean
        ' Non-session scopes pass unchecked. In session scope, a missing plan or an empty student
        ' list fails first, then the plan checks that its source files are unchanged; any
        ' exception becomes a warning and False.
        If Not IsGradingSessionPrintMode Then Return True
        Try
            If _gradingSessionPrintPlan Is Nothing OrElse _printStudents.Count = 0 Then Throw New InvalidDataException("The session has no students ready for printing.")
            _gradingSessionPrintPlan.VerifySourceFilesUnchanged()
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M063", "Session-based Printing"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stored as given; passing Nothing makes the QR check fail for every answer-sheet print
    ''' outside grading-session mode.
    ''' </summary>
    Friend Sub ConfigureStudentNameQrValidation(validator As Func(Of Boolean))
        _studentNameQrValidator = validator
    End Sub

    Private Function ConfirmStudentNameQrBeforePrint() As Boolean
        ' A4 print modes that do not print answer sheets are unaffected.
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then Return True

        Try
            If IsGradingSessionPrintMode Then
                ' The grading-session print path only requires a prepared plan.
                If _gradingSessionPrintPlan Is Nothing Then
                    Throw New InvalidDataException("The grading session is not ready to print answer sheets.")
                End If
                Return True
            End If

            ' The checks run in order: factory, database, selection, each student's name, then the
            ' validator. The first failure is shown in a single warning.
            If _printHtmlFactory Is Nothing OrElse Not _studentDatabaseAvailable OrElse _printStudents.Count = 0 Then
                ' Without a student record, the QR (DataSource = StudentName)
                ' has no reliable value.
                Throw New InvalidDataException("An answer sheet with a student-name QR code cannot be printed without selecting a student from the student database.")
            End If

            ' A single Nothing entry or blank-named student blocks the whole batch.
            For Each printableStudent As StudentRecord In _printStudents
                If printableStudent Is Nothing OrElse String.IsNullOrWhiteSpace(printableStudent.StudentName) Then
                    Throw New InvalidDataException("A student in the print list has no valid name.")
                End If
            Next

            ' The validator runs last, and only once, after the whole student list has passed.
            If _studentNameQrValidator Is Nothing OrElse Not _studentNameQrValidator() Then
                Throw New InvalidDataException("The answer sheet has no visible QR code linked to student (DataSource = StudentName)." & Environment.NewLine &
                                               "Add a QR code or set its DataSource to StudentName, then print again.")
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show(Me, OMRMessageBoxText.F("M064", "Answer sheet printing was blocked to protect the student-to-correction-map assignment.\n\n{0}", ex.Message), OMRMessageBoxText.T("M065", "Student QR Check Before Printing"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

#End Region

#Region "Browser shell and interaction"
    ''' <summary>
    ''' These controls are ReadOnly, so each is assigned only during construction;
    ''' ApplyPrintPreviewLocalizedText relabels them but never replaces them.
    ''' </summary>
    Private ReadOnly PanelCommandBar As Panel
    Private ReadOnly FlowCommandControls As FlowLayoutPanel
    Private ReadOnly LabelPrinter As Label
    Private ReadOnly LabelCopies As Label
    Private ReadOnly NumericCopies As NumericUpDown
    Private ReadOnly LabelColor As Label
    Private ReadOnly ComboBoxColorMode As ComboBox
    Private ReadOnly LabelDuplex As Label
    Private ReadOnly ComboBoxDuplex As ComboBox
    Private ReadOnly LabelGeometry As Label
    Private ReadOnly ButtonRefreshPrinters As Button
    Private ReadOnly ButtonAdvancedPrint As Button
    Private ReadOnly ButtonAutoRepairMarks As Button
    Private ReadOnly ButtonClose As Button

    Private ReadOnly PanelPreviewTools As Panel
    Private ReadOnly ButtonFit As Button
    Private ReadOnly ButtonZoomOut As Button
    Private ReadOnly ButtonZoomIn As Button
    Private ReadOnly LabelPrintContract As Label
    Private ReadOnly FlowStudentPrintControls As FlowLayoutPanel
    Private ReadOnly LabelPrintFor As Label
    Private ReadOnly LabelGrade As Label
    Private ReadOnly LabelClass As Label
    Private ReadOnly PanelPreviewHost As Panel

#End Region

#End Region

End Class
