Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits Form

    ''' <summary>
    ''' In grading-session print mode this plan alone decides which active students become
    ''' candidates, and it supplies the model name appended to the summary. While that mode is on
    ''' and the plan is Nothing, no student qualifies and Print stays disabled.
    ''' </summary>
    Private _gradingSessionPrintPlan As OMRGradingSessionPrintPlan
    ''' <summary>
    ''' Converts between inches and millimetres in both directions: InchesToMillimeters multiplies
    ''' by it, and millimetre tolerances are divided by it, e.g. 0.35 mm / 25.4 ≈ 0.0138 in.
    ''' </summary>
    Private Const MillimetersPerInch As Double = 25.4R
    ''' <summary>
    ''' Divisor that turns the hundredths-of-an-inch values from PaperSize and PrintableArea into
    ''' inches, e.g. a PrintableArea.Left of 16 becomes 0.16 in.
    ''' </summary>
    Private Const HundredthsOfInchPerInch As Double = 100.0R

    ''' <summary>
    ''' Static sheet HTML that GetCurrentPreviewHtml falls back to in bubble-sheet-only mode when
    ''' there is no per-student factory or no current student.
    ''' </summary>
    Private _printHtml As String
    ''' <summary>
    ''' Builds per-student HTML from a binding context. When it is Nothing the student bar is
    ''' disabled, the summary reads "Template sheet", and UpdatePrintButtonState skips its
    ''' student-count check.
    ''' </summary>
    Private ReadOnly _printHtmlFactory As Func(Of OMRDataBindingContext, String)
    ''' <summary>
    ''' Both "All" captions are compared case-insensitively by the filter getters and mapped to an
    ''' empty filter, so a real grade or class with exactly this text cannot act as a filter.
    ''' </summary>
    Private Const AllGradesCaption As String = "All grades"
    Private Const AllClassesCaption As String = "All classes"


    ''' <summary>
    ''' Rebuilds the class list from the distinct class names of active students in the selected
    ''' grade. The earlier selection is captured as text before clearing, so it can be restored if
    ''' that class is still listed.
    ''' </summary>
    Private Sub PopulateClassItems()
        ' If(..., String.Empty) avoids calling ToString on Nothing when no class is selected.
        ' SelectComboItemByText ignores the resulting blank text.
        Dim previousClass As String = If(ComboBoxClass.SelectedItem, String.Empty).ToString()

        ComboBoxClass.Items.Clear()

        ' Scope index 2 ignores classes entirely. Only the "All classes" entry is offered,
        ' RebuildStudentCandidates skips the class filter in this scope, and the class combo is
        ' disabled.
        If ComboBoxPrintScope.SelectedIndex = 2 Then
            ComboBoxClass.Items.Add(AllClassesCaption)
            ComboBoxClass.SelectedIndex = 0
            Exit Sub
        End If

        Dim selectedGrade As String = GetSelectedGradeFilter()
        Dim classNames As New List(Of String)()

        ' A blank grade filter admits every grade, and grades are compared after trimming and
        ' without regard to case. Class names are trimmed, blanks are dropped, and names that
        ' differ only in case collapse to the first spelling met, e.g. "7a" and "7A" give one
        ' entry.
        For Each student As StudentRecord In _activeStudents
            If student Is Nothing Then Continue For

            If selectedGrade.Length > 0 AndAlso
                    Not String.Equals(If(student.GradeName, String.Empty).Trim(), selectedGrade, StringComparison.CurrentCultureIgnoreCase) Then
                Continue For

            End If

            Dim className As String = (If(student.ClassName, String.Empty)).Trim()
            If className.Length = 0 OrElse ContainsTextValue(classNames, className) Then Continue For

            classNames.Add(className)
        Next

        ' Sorting happens before the "All classes" entry is added, so that entry stays at index 0
        ' instead of being sorted among the real names.
        classNames.Sort(StringComparer.CurrentCultureIgnoreCase)

        ' Only scope 0 offers "All classes". In scope 1 a previous "All classes" choice is not
        ' found again, so the first real class is selected. If no classes exist, nothing is
        ' selected and GetSelectedClassFilter returns an empty filter.
        If ComboBoxPrintScope.SelectedIndex = 0 Then ComboBoxClass.Items.Add(AllClassesCaption)

        For Each className As String In classNames
            ComboBoxClass.Items.Add(className)
        Next

        SelectComboItemByText(ComboBoxClass, previousClass)

        ' SelectComboItemByText leaves the selection untouched when there is no match, so the
        ' first entry is chosen here rather than leaving the combo blank.
        If ComboBoxClass.SelectedIndex < 0 AndAlso ComboBoxClass.Items.Count > 0 Then
            ComboBoxClass.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Recomputes _candidateStudents from the active students, refills the student combo in the
    ''' same order, keeps the student shown before if their StudentID is still a candidate, and then
    ''' rebuilds the print list. It reads the grade and class combos, so those should already
    ''' reflect the current filters.
    ''' </summary>
    Private Sub RebuildStudentCandidates()
        ' Zero stands for "no previous student". Only IDs greater than 0 are searched for later,
        ' so a student whose ID is 0 or negative is never reselected by ID.
        Dim previousStudentID As Integer = 0
        Dim previousStudent As StudentRecord = GetCurrentStudent()

        If previousStudent IsNot Nothing Then previousStudentID = previousStudent.StudentID

        _candidateStudents.Clear()

        Dim selectedGrade As String = GetSelectedGradeFilter()
        Dim selectedClass As String = GetSelectedClassFilter()

        For Each student As StudentRecord In _activeStudents
            If student Is Nothing Then Continue For

            ' In grading-session mode membership in the plan replaces the grade test. A student
            ' outside the plan, or any student when the plan is Nothing, is skipped.
            If IsGradingSessionPrintMode Then
                If _gradingSessionPrintPlan Is Nothing OrElse Not _gradingSessionPrintPlan.ContainsStudent(student.StudentID) Then
                    Continue For

                End If
            ElseIf selectedGrade.Length > 0 AndAlso
                    Not String.Equals(If(student.GradeName, String.Empty).Trim(), selectedGrade, StringComparison.CurrentCultureIgnoreCase) Then
                Continue For

            End If

            ' The class filter applies only outside grading-session mode and outside scope 2. An
            ' empty filter, meaning nothing selected or "All classes", lets every student through.
            If Not IsGradingSessionPrintMode AndAlso
                    ComboBoxPrintScope.SelectedIndex <> 2 AndAlso
                    selectedClass.Length > 0 AndAlso
                    Not String.Equals(If(student.ClassName, String.Empty).Trim(), selectedClass, StringComparison.CurrentCultureIgnoreCase) Then
                Continue For

            End If

            _candidateStudents.Add(student)
        Next

        ' Each combo item wraps the candidate at the same position, so the combo index equals the
        ' index into _candidateStudents. GetCurrentStudent and the Previous/Next buttons rely on
        ' this.
        ComboBoxStudent.Items.Clear()

        For Each student As StudentRecord In _candidateStudents
            ComboBoxStudent.Items.Add(New StudentPrintChoice(student))
        Next

        Dim selectedCandidateIndex As Integer = -1

        ' Example: if the previous student had ID 42 and is now fourth among the candidates, index
        ' 3 is chosen. If that student was filtered out, the first candidate is chosen. If there
        ' are no candidates, the index stays -1.
        If previousStudentID > 0 Then
            For candidateIndex As Integer = 0 To _candidateStudents.Count - 1
                If _candidateStudents(candidateIndex).StudentID = previousStudentID Then
                    selectedCandidateIndex = candidateIndex
                    Exit For

                End If
            Next
        End If

        If selectedCandidateIndex < 0 AndAlso _candidateStudents.Count > 0 Then selectedCandidateIndex = 0

        ' The index is assigned here directly, so it is -1 for an empty list even though the combo
        ' then has no item to select.
        _currentStudentIndex = selectedCandidateIndex

        If selectedCandidateIndex >= 0 Then ComboBoxStudent.SelectedIndex = selectedCandidateIndex

        RebuildPrintStudentList()
    End Sub

    ''' <summary>
    ''' Scope 0 prints only the current student. Every other scope, including grading-session mode,
    ''' prints all candidates.
    ''' </summary>
    Private Sub RebuildPrintStudentList()
        _printStudents.Clear()

        If ComboBoxPrintScope.SelectedIndex = 0 Then
            Dim currentStudent As StudentRecord = GetCurrentStudent()

            If currentStudent IsNot Nothing Then _printStudents.Add(currentStudent)
        Else
            _printStudents.AddRange(_candidateStudents)
        End If

        ' The summary, control state and Print button all read _printStudents, so the list is
        ' filled before they are refreshed.
        UpdateStudentSelectionSummary()
        UpdateStudentSelectionControlState()
        UpdatePrintButtonState()
    End Sub

    ''' <summary>
    ''' Returns the trimmed grade text, or an empty string meaning no grade filter when nothing is
    ''' selected or "All grades" is chosen.
    ''' </summary>
    Private Function GetSelectedGradeFilter() As String
        If ComboBoxGrade.SelectedItem Is Nothing Then Return String.Empty

        Dim selectedGrade As String = ComboBoxGrade.SelectedItem.ToString().Trim()

        If String.Equals(selectedGrade, AllGradesCaption, StringComparison.CurrentCultureIgnoreCase) Then Return String.Empty

        Return selectedGrade
    End Function

    ''' <summary>
    ''' Same contract as GetSelectedGradeFilter, applied to the class combo and its "All classes"
    ''' caption.
    ''' </summary>
    Private Function GetSelectedClassFilter() As String
        If ComboBoxClass.SelectedItem Is Nothing Then Return String.Empty

        Dim selectedClass As String = ComboBoxClass.SelectedItem.ToString().Trim()

        If String.Equals(selectedClass, AllClassesCaption, StringComparison.CurrentCultureIgnoreCase) Then Return String.Empty

        Return selectedClass
    End Function

    ''' <summary>
    ''' Performs a case-insensitive linear search. PopulateClassItems uses it to drop class names
    ''' that differ only in letter case.
    ''' </summary>
    Private Shared Function ContainsTextValue(values As List(Of String), requestedValue As String) As Boolean
        For Each item As String In values
            If String.Equals(item, requestedValue, StringComparison.CurrentCultureIgnoreCase) Then Return True

        Next

        Return False
    End Function

    ''' <summary>
    ''' Selects the first item whose text matches without regard to case. A blank value or no match
    ''' leaves the current selection as it was, so callers check SelectedIndex afterwards.
    ''' </summary>
    Private Shared Sub SelectComboItemByText(combo As ComboBox, requestedValue As String)
        If combo Is Nothing OrElse String.IsNullOrWhiteSpace(requestedValue) Then Exit Sub

        For itemIndex As Integer = 0 To combo.Items.Count - 1
            If String.Equals(combo.Items(itemIndex).ToString(), requestedValue, StringComparison.CurrentCultureIgnoreCase) Then
                combo.SelectedIndex = itemIndex
                Exit For

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for -1 and for an index left out of range after the candidate list shrank,
    ''' so callers must handle Nothing.
    ''' </summary>
    Private Function GetCurrentStudent() As StudentRecord
        If _currentStudentIndex < 0 OrElse _currentStudentIndex >= _candidateStudents.Count Then Return Nothing

        Return _candidateStudents(_currentStudentIndex)
    End Function

    ''' <summary>
    ''' Maps the student's fields onto "Student.*" keys for the HTML factory. Null fields become
    ''' empty strings, and a null student yields an empty context.
    ''' </summary>
    Private Shared Function CreateStudentBindingContext(student As StudentRecord) As OMRDataBindingContext
        Dim studentContext As New OMRDataBindingContext()

        If student Is Nothing Then Return studentContext

        studentContext.SetValue("Student.FullName", If(student.StudentName, String.Empty))

        Dim studentNumber As String = (If(student.StudentNumber, String.Empty)).Trim()
        ' Example: a blank StudentNumber with StudentID 1507 gives "1507", formatted with the
        ' invariant culture so no group separator appears. With ID 0 the value stays empty.
        If studentNumber.Length = 0 AndAlso student.StudentID > 0 Then studentNumber = student.StudentID.ToString(Globalization.CultureInfo.InvariantCulture)

        studentContext.SetValue("Student.ID", studentNumber)
        studentContext.SetValue("Student.Class", If(student.ClassName, String.Empty))
        ' Student.Section receives the same ClassName value as Student.Class.
        studentContext.SetValue("Student.Section", If(student.ClassName, String.Empty))
        studentContext.SetValue("Student.Grade", If(student.GradeName, String.Empty))
        studentContext.SetValue("Student.SeatNumber", If(student.SeatNumber, String.Empty))
        studentContext.SetValue("Student.School", If(student.SchoolName, String.Empty))

        Return studentContext
    End Function

    ''' <summary>
    ''' The preview source is chosen in priority order: grading-session mode first, then any content
    ''' mode other than bubble-sheet-only uses the whole-document builder, then the per-student
    ''' factory, and finally the static _printHtml.
    ''' </summary>
    Private Function GetCurrentPreviewHtml() As String
        If IsGradingSessionPrintMode Then
            Return BuildGradingSessionStudentHtml(GetCurrentStudent())
        End If

        If _printContentMode <> PrintContentMode.BubbleAnswerSheetOnly Then
            Return BuildCurrentPrintDocumentHtml()
        End If

        Dim currentStudent As StudentRecord = GetCurrentStudent()

        If _printHtmlFactory IsNot Nothing AndAlso currentStudent IsNot Nothing Then
            Return _printHtmlFactory.Invoke(CreateStudentBindingContext(currentStudent))
        End If

        Return _printHtml
    End Function

    Private Function CreateTemporaryPrintHtmlFile(htmlDocument As String) As String
        ' Each file gets a Guid in "N" format, which is 32 hex digits with no hyphens, so repeated
        ' previews never overwrite one another. CreateDirectory does nothing when the folder
        ' already exists.
        Dim printDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "OMRSheetDesigner", "PrintPreview")
        Dim temporaryFile As String

        IO.Directory.CreateDirectory(printDirectory)
        temporaryFile = IO.Path.Combine(printDirectory, "OMRPrint_" & Guid.NewGuid().ToString("N") & ".html")
        ' Text is written as UTF-8 without a byte order mark. If the write throws, the exception
        ' reaches the caller and the path is never recorded for cleanup.
        IO.File.WriteAllText(temporaryFile, htmlDocument, New Text.UTF8Encoding(False))
        _temporaryPrintHtmlFiles.Add(temporaryFile)

        Return temporaryFile
    End Function

    ''' <summary>
    ''' Deletes every recorded temporary file and swallows errors per file, so one locked file does
    ''' not stop the rest. The list is cleared anyway, so files that failed to delete are not
    ''' retried.
    ''' </summary>
    Private Sub CleanupTemporaryPrintHtmlFiles()
        For Each temporaryFile As String In _temporaryPrintHtmlFiles
            If String.IsNullOrWhiteSpace(temporaryFile) Then Continue For

            Try
                If IO.File.Exists(temporaryFile) Then IO.File.Delete(temporaryFile)
            Catch
            End Try
        Next

        _temporaryPrintHtmlFiles.Clear()
    End Sub

    Private Sub UpdateStudentSelectionControlState()
        ' Student-driven choices need a factory, student data, at least one active student, and no
        ' print job running. Every student combo and button below depends on this flag.
        Dim hasStudentSelection As Boolean = _printHtmlFactory IsNot Nothing AndAlso _studentDatabaseAvailable AndAlso _activeStudents.Count > 0 AndAlso Not _isPrinting

        ' The bar is hidden only for question papers. Otherwise it stays visible but disabled
        ' while printing or when no factory exists.
        PanelStudentPrintBar.Visible = _printContentMode <> PrintContentMode.QuestionPaperOnly
        PanelStudentPrintBar.Enabled = _printContentMode <> PrintContentMode.QuestionPaperOnly AndAlso _printHtmlFactory IsNot Nothing AndAlso Not _isPrinting

        ComboBoxPrintScope.Enabled = hasStudentSelection

        ' Grade and class filters are locked in grading-session mode because the plan alone picks
        ' the students.
        ComboBoxGrade.Enabled = hasStudentSelection AndAlso
                Not IsGradingSessionPrintMode AndAlso
                ComboBoxGrade.Items.Count > 0

        ComboBoxClass.Enabled = hasStudentSelection AndAlso
                Not IsGradingSessionPrintMode AndAlso
                ComboBoxPrintScope.SelectedIndex <> 2 AndAlso
                ComboBoxClass.Items.Count > 0

        ComboBoxStudent.Enabled = hasStudentSelection AndAlso _candidateStudents.Count > 0
        ' Previous and Next need at least two candidates, since with one there is nowhere to move.
        ButtonPreviousStudent.Enabled = ComboBoxStudent.Enabled AndAlso _candidateStudents.Count > 1
        ButtonNextStudent.Enabled = ComboBoxStudent.Enabled AndAlso _candidateStudents.Count > 1
        ' In scope 0 the combo picks the student to print. In other scopes every candidate prints
        ' and the combo only picks which sheet is previewed, hence the "Preview" label.
        LabelStudent.Text = If(ComboBoxPrintScope.SelectedIndex = 0, PrintText("LabelStudent", "Student"), PrintText("LabelPreview", "Preview"))

        If _printContentMode = PrintContentMode.QuestionPaperOnly Then
            ButtonPrint.Text = PrintText("ButtonPrint", "Print")
        Else
            ' "Print All" appears only when more than one sheet will be printed, judged by
            ' _printStudents rather than by the candidates.
            ButtonPrint.Text = If(_printStudents.Count > 1,
                PrintText("ButtonPrintAll", "Print All"),
                PrintText("ButtonPrint", "Print"))
        End If
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order, and the first reason that applies sets both labels and ends
    ''' the method.
    ''' </summary>
    Private Sub UpdateStudentSelectionSummary()
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then
            LabelStudentSelectionSummary.Text = PrintText("SummaryQuestionPaper", "Question paper document")
            LabelStudentPosition.Text = PrintText("PositionNotApplicable", "N/A")
            Exit Sub
        End If

        If _printHtmlFactory Is Nothing Then
            LabelStudentSelectionSummary.Text = PrintText("SummaryTemplate", "Template sheet")
            LabelStudentPosition.Text = PrintText("PositionZero", "0 of 0")
            Exit Sub
        End If

        If Not _studentDatabaseAvailable Then
            LabelStudentSelectionSummary.Text = PrintText("SummaryStudentDataUnavailable", "Student data unavailable • template only")
            LabelStudentPosition.Text = PrintText("PositionZero", "0 of 0")
            Exit Sub
        End If

        If _activeStudents.Count = 0 Then
            LabelStudentSelectionSummary.Text = PrintText("SummaryNoActiveStudents", "No active students • template only")
            LabelStudentPosition.Text = PrintText("PositionZero", "0 of 0")
            Exit Sub
        End If

        If _printStudents.Count = 0 Then
            LabelStudentSelectionSummary.Text = PrintText("SummaryNoStudentsMatch", "No students match this selection")
        ElseIf _printStudents.Count = 1 Then
            LabelStudentSelectionSummary.Text = PrintText("SummaryOneStudent", "1 student • 1 sheet")
        Else
            ' {0} is used twice because one sheet prints per student, e.g. 12 gives "12 students •
            ' 12 sheets".
            LabelStudentSelectionSummary.Text = FormatPrintText(
            "SummaryManyStudents",
            "{0} students • {0} sheets",
            _printStudents.Count.ToString(Globalization.CultureInfo.InvariantCulture))
        End If

        If IsGradingSessionPrintMode AndAlso _gradingSessionPrintPlan IsNot Nothing Then
            Dim currentStudent As StudentRecord = GetCurrentStudent()
            If currentStudent IsNot Nothing Then
                ' Appends the current student's model name from the plan, which is shown only in
                ' grading-session mode.
                LabelStudentSelectionSummary.Text &= "  •  " & _gradingSessionPrintPlan.ModelNameForStudent(currentStudent.StudentID)
            End If
        End If

        ' The position counts candidates, 1-based, not print students. Index 2 of 5 shows "3 of
        ' 5", and this holds even in scope 0 where only one sheet prints.
        If _currentStudentIndex >= 0 AndAlso _candidateStudents.Count > 0 Then
            LabelStudentPosition.Text = FormatPrintText(
            "PositionFormat",
            "{0} of {1}",
            (_currentStudentIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture),
            _candidateStudents.Count.ToString(Globalization.CultureInfo.InvariantCulture))
        Else
            LabelStudentPosition.Text = PrintText("PositionZero", "0 of 0")
        End If
    End Sub

    Private Sub UpdatePrintButtonState()
        ' Starts as True so the template sheet can still print when the factory, student data or
        ' active students are absent. Only when student data is actually in use does the print
        ' list have to be non-empty.
        Dim hasStudentsForCurrentScope As Boolean = True

        If _printHtmlFactory IsNot Nothing AndAlso _studentDatabaseAvailable AndAlso _activeStudents.Count > 0 Then
            hasStudentsForCurrentScope = _printStudents.Count > 0
        End If

        ' Printing also needs a finished preview and at least one listed printer. Grading-session
        ' mode additionally demands a plan and at least one student to print.
        ButtonPrint.Enabled = Not _isPrinting AndAlso
                _previewReady AndAlso
                ComboBoxPrinter.Items.Count > 0 AndAlso
                hasStudentsForCurrentScope AndAlso
                (Not IsGradingSessionPrintMode OrElse
                (_gradingSessionPrintPlan IsNot Nothing AndAlso _printStudents.Count > 0))
    End Sub

    Private Sub ButtonPreviousStudent_Click(sender As Object, e As EventArgs)
        If _candidateStudents.Count <= 0 Then Exit Sub

        ' Only the combo selection moves here, and _currentStudentIndex is not changed in this
        ' handler. The lower bound is clamped, so index 0, and even -1, lands on 0.
        Dim targetIndex As Integer = Math.Max(0, _currentStudentIndex - 1)
        ComboBoxStudent.SelectedIndex = targetIndex
    End Sub

    Private Sub ButtonNextStudent_Click(sender As Object, e As EventArgs)
        If _candidateStudents.Count <= 0 Then Exit Sub

        ' Clamped at the last candidate, e.g. with 5 candidates, index 4 stays 4.
        Dim targetIndex As Integer = Math.Min(_candidateStudents.Count - 1, _currentStudentIndex + 1)
        ComboBoxStudent.SelectedIndex = targetIndex
    End Sub

    ''' <summary>
    ''' Relists the installed printers. It keeps the previous choice if that printer is still
    ''' installed, otherwise uses the system default, otherwise the first printer.
    ''' </summary>
    Private Sub RefreshInstalledPrinters()
        Dim previousPrinter As String = If(ComboBoxPrinter.SelectedItem, String.Empty).ToString()

        ' BeginUpdate and EndUpdate are paired through Finally, so the combo resumes drawing even
        ' if printer enumeration throws.
        ComboBoxPrinter.BeginUpdate()

        Try
            ComboBoxPrinter.Items.Clear()

            For Each installedPrinter As String In Printing.PrinterSettings.InstalledPrinters
                ComboBoxPrinter.Items.Add(installedPrinter)
            Next

            Dim defaultPrinter As String = String.Empty

            Try
                ' Reading the default printer can throw. That case is treated as having no
                ' default.
                defaultPrinter = New Printing.PrinterSettings().PrinterName
            Catch
                defaultPrinter = String.Empty
            End Try

            Dim selectedPrinter As String

            If Not String.IsNullOrWhiteSpace(previousPrinter) Then
                selectedPrinter = previousPrinter
            Else
                selectedPrinter = defaultPrinter
            End If

            Dim selectedPrinterIndex As Integer = -1

            For itemIndex As Integer = 0 To ComboBoxPrinter.Items.Count - 1
                ' Printer names are matched ordinally without regard to case, unlike the
                ' culture-aware comparisons used for grades and classes.
                If String.Equals(ComboBoxPrinter.Items(itemIndex).ToString(), selectedPrinter, StringComparison.OrdinalIgnoreCase) Then
                    selectedPrinterIndex = itemIndex
                    Exit For
                End If
            Next

            ' Falls back to the first printer when neither the previous printer nor the default is
            ' listed.
            If selectedPrinterIndex < 0 AndAlso ComboBoxPrinter.Items.Count > 0 Then selectedPrinterIndex = 0

            If selectedPrinterIndex >= 0 Then ComboBoxPrinter.SelectedIndex = selectedPrinterIndex

        Finally
            ComboBoxPrinter.EndUpdate()
        End Try

        UpdatePrintButtonState()
        UpdatePrinterStatus()
    End Sub

    Private Sub ButtonRefreshPrinters_Click(sender As Object, e As EventArgs)
        RefreshInstalledPrinters()
    End Sub

    ''' <summary>
    ''' Returns True when the driver lists a paper of kind A4, or a size within 3 hundredths of an
    ''' inch of 827 × 1169 in either orientation. This tolerance is tighter than the 4 used in
    ''' TryGetSelectedPrinterGeometry. An invalid printer or any exception gives False.
    ''' </summary>
    Private Function SelectedPrinterSupportsA4() As Boolean
        If ComboBoxPrinter.SelectedItem Is Nothing Then Return False

        Dim printerName As String = ComboBoxPrinter.SelectedItem.ToString()

        Try
            Dim selectedPrinterSettings As New Printing.PrinterSettings() With {
                .PrinterName = printerName
        }

            If Not selectedPrinterSettings.IsValid Then Return False

            For Each candidatePaper As Printing.PaperSize In selectedPrinterSettings.PaperSizes
                If candidatePaper.Kind = Printing.PaperKind.A4 Then Return True

                ' Example: a driver entry of 826 × 1170 with an unnamed kind still counts as
                ' portrait A4.
                Dim portraitA4 As Boolean = Math.Abs(candidatePaper.Width - 827) <= 3 AndAlso Math.Abs(candidatePaper.Height - 1169) <= 3
                Dim landscapeA4 As Boolean = Math.Abs(candidatePaper.Width - 1169) <= 3 AndAlso Math.Abs(candidatePaper.Height - 827) <= 3

                If portraitA4 OrElse landscapeA4 Then Return True
            Next

            Return False
        Catch
            Return False
        End Try
    End Function

    Private Sub UpdatePrinterStatus()
        ' Nothing is reported until the preview is ready. After that, each branch below sets the
        ' status text and ends the method, checking in this order: printer, content mode, A4
        ' support, then geometry mode.
        If Not _previewReady Then Exit Sub

        If ComboBoxPrinter.SelectedItem Is Nothing Then
            LabelStatus.Text = PrintText("StatusNoPrinter", "No Windows printer is installed or available.")
            Exit Sub
        End If

        Dim printerName As String = ComboBoxPrinter.SelectedItem.ToString()

        If _printContentMode = PrintContentMode.QuestionPaperOnly Then
            LabelStatus.Text = FormatPrintText(
                "StatusQuestionPaper",
                "Question paper • {0} • standard A4 100% • OMR geometry is not applied.",
                printerName)
            Exit Sub
        End If

        ' A missing A4 report overrides every geometry mode, so the warning shows regardless of
        ' the selected mode.
        If Not SelectedPrinterSupportsA4() Then
            LabelStatus.Text = FormatPrintText(
            "StatusA4Warning",
            "Attention • {0} does not report A4 through the Windows driver. Direct Print will still request exact custom 210 × 297 mm; use Advanced... if the driver rejects it.",
            printerName)
            Exit Sub
        End If

        ' Geometry mode 2 is exact borderless output, and its status text needs no margin readout.
        If ComboBoxGeometryMode.SelectedIndex = 2 Then
            LabelStatus.Text = FormatPrintText(
            "StatusExactBorderless",
            "Exact 100% borderless • {0} • No scaling and no printer-safe translation.",
            printerName)
            Exit Sub
        End If

        Dim geometry As PrinterGeometryInfo = Nothing
        Dim geometryFailureReason As String = String.Empty

        ' Mode 0 keeps the scale at 100%. Printer margins are read here only to display them, and
        ' a failed read produces the blocking message instead.
        If ComboBoxGeometryMode.SelectedIndex = 0 Then
            If TryGetSelectedPrinterGeometry(geometry, geometryFailureReason) Then
                LabelStatus.Text = FormatPrintText(
                "StatusExactPrinterSafe",
                "OMR Exact 100% • {0} • scale locked at 100% • only Registration-Mark-safe translation is allowed • printer edges L/R/T/B {1}/{2}/{3}/{4} mm.",
                printerName,
                InchesToMillimeters(geometry.LeftHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture),
                InchesToMillimeters(geometry.RightHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture),
                InchesToMillimeters(geometry.TopHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture),
                InchesToMillimeters(geometry.BottomHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture))
            Else
                LabelStatus.Text = FormatPrintText(
                    "StatusExactUnavailable",
                    "OMR Exact 100% • {0} • printer hard margins could not be read; direct printing will be blocked rather than changing OMR scale.",
                    printerName)
            End If
            Exit Sub
        End If

        ' Every other mode shows the computed scale, e.g. a ScaleFactor of 0.9634 is displayed as
        ' "96.3%".
        If TryGetSelectedPrinterGeometry(geometry, geometryFailureReason) Then
            Dim scalePercent As Double = geometry.ScaleFactor * 100.0R
            LabelStatus.Text = FormatPrintText(
            "StatusLegacy",
            "Legacy OMR Safe • {0} • centered scale {1}% • printer edges L/R/T/B {2}/{3}/{4}/{5} mm.",
            printerName,
            scalePercent.ToString("0.0", Globalization.CultureInfo.InvariantCulture),
            InchesToMillimeters(geometry.LeftHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture),
            InchesToMillimeters(geometry.RightHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture),
            InchesToMillimeters(geometry.TopHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture),
            InchesToMillimeters(geometry.BottomHardMarginInches).ToString("0.0", Globalization.CultureInfo.InvariantCulture))
        Else
            LabelStatus.Text = FormatPrintText(
            "StatusLegacyUnavailable",
            "Legacy OMR Safe • {0} • printer hard margins could not be read; a conservative centered safety scale will be used.",
            printerName)
        End If
    End Sub

    ''' <summary>
    ''' Example: 0.25 in × 25.4 = 6.35 mm.
    ''' </summary>
    Private Shared Function InchesToMillimeters(valueInches As Double) As Double
        Return valueInches * MillimetersPerInch
    End Function

    ''' <summary>
    ''' Finds an A4 paper, reads the printable area for portrait A4 with zero margins, and derives
    ''' hard margins in inches. It then clamps them, decides whether the driver is borderless, and
    ''' computes a centred scale of at most 1. On failure it returns False with a localized reason
    ''' or the exception message, and geometry is Nothing.
    ''' </summary>
    Private Function TryGetSelectedPrinterGeometry(ByRef geometry As PrinterGeometryInfo, ByRef failureReason As String) As Boolean
        geometry = Nothing
        failureReason = String.Empty

        If ComboBoxPrinter.SelectedItem Is Nothing Then
            failureReason = OMRMessageBoxText.T("M149", "No printer is selected.")
            Return False
        End If

        Dim printerName As String = ComboBoxPrinter.SelectedItem.ToString()

        Try
            Dim selectedPrinterSettings As New Printing.PrinterSettings() With {
                .PrinterName = printerName
        }

            If Not selectedPrinterSettings.IsValid Then
                failureReason = OMRMessageBoxText.T("M150", "The selected printer is not valid.")
                Return False
            End If

            Dim a4PageSize As Printing.PaperSize = Nothing

            ' The first A4 match wins, in the order the driver lists its papers, using a tolerance
            ' of 4 hundredths of an inch.
            For Each candidatePaper As Printing.PaperSize In selectedPrinterSettings.PaperSizes
                Dim isNamedA4 As Boolean = candidatePaper.Kind = Printing.PaperKind.A4
                Dim isPortraitA4 As Boolean = Math.Abs(candidatePaper.Width - 827) <= 4 AndAlso Math.Abs(candidatePaper.Height - 1169) <= 4
                Dim isLandscapeA4 As Boolean = Math.Abs(candidatePaper.Width - 1169) <= 4 AndAlso Math.Abs(candidatePaper.Height - 827) <= 4

                If isNamedA4 OrElse isPortraitA4 OrElse isLandscapeA4 Then
                    a4PageSize = candidatePaper
                    Exit For
                End If
            Next

            If a4PageSize Is Nothing Then
                failureReason = OMRMessageBoxText.T("M151", "A4 is not exposed by this printer driver.")
                Return False
            End If

            ' Portrait orientation and zero margins are set before PrintableArea is read, so the
            ' rectangle describes a portrait A4 sheet.
            Dim a4PageSettings As Printing.PageSettings = selectedPrinterSettings.DefaultPageSettings
            a4PageSettings.Landscape = False
            a4PageSettings.PaperSize = a4PageSize
            a4PageSettings.Margins = New Printing.Margins(0, 0, 0, 0)

            Dim printableArea As RectangleF = a4PageSettings.PrintableArea

            ' PaperSize width/height are in hundredths of an inch.
            ' .NET PrintableArea is a printer-reported rectangle in the same unit.
            Dim physicalPageWidthHundredths As Double = Math.Min(a4PageSize.Width, a4PageSize.Height)
            Dim physicalPageHeightHundredths As Double = Math.Max(a4PageSize.Width, a4PageSize.Height)
            ' Left and top are the offsets of the printable area. Right and bottom are the page
            ' size minus the printable edge, and negative results become 0. Example: Left 16 and
            ' Right 811 on width 827 give 0.16 in on both sides.
            Dim hardLeft As Double = Math.Max(0.0R, CDbl(printableArea.Left)) / HundredthsOfInchPerInch
            Dim hardTop As Double = Math.Max(0.0R, CDbl(printableArea.Top)) / HundredthsOfInchPerInch
            Dim hardRight As Double = Math.Max(0.0R, physicalPageWidthHundredths - CDbl(printableArea.Right)) / HundredthsOfInchPerInch
            Dim hardBottom As Double = Math.Max(0.0R, physicalPageHeightHundredths - CDbl(printableArea.Bottom)) / HundredthsOfInchPerInch

            ' Some borderless drivers may expose a physical-page rectangle instead of a protected rectangle.
            ' Practical safety clamp: ignore absurd values (more than 70 mm at the sides or 99 mm at top and bottom).
            hardLeft = Math.Min(hardLeft, 2.755905511811024R)
            hardRight = Math.Min(hardRight, 2.755905511811024R)
            hardTop = Math.Min(hardTop, 3.8976377952755907R)
            hardBottom = Math.Min(hardBottom, 3.8976377952755907R)

            ' Hard margins of at most 0.35 mm on every edge are treated as a borderless-capable driver.
            Dim borderlessToleranceInches As Double = 0.35R / MillimetersPerInch
            ' The driver counts as borderless only if all four margins are within about 0.0138 in.
            Dim isBorderlessCapable As Boolean = hardLeft <= borderlessToleranceInches AndAlso
                hardRight <= borderlessToleranceInches AndAlso
                hardTop <= borderlessToleranceInches AndAlso
                hardBottom <= borderlessToleranceInches

            ' For non-borderless drivers, add a small conservative edge beyond the hard margin.
            Dim conservativeEdgeInches As Double = If(isBorderlessCapable, 0.0R, PrinterSafetyPaddingMillimeters / MillimetersPerInch)
            ' The larger of each pair of opposite margins is applied to both sides, so the scaled
            ' sheet stays centred.
            Dim horizontalInset As Double = Math.Max(hardLeft, hardRight) + conservativeEdgeInches
            Dim verticalInset As Double = Math.Max(hardTop, hardBottom) + conservativeEdgeInches

            ' The 0.1-inch floor keeps the ratios positive. The scale is the smaller of the width
            ' and height ratios, capped at 1: if the insets remove 4% of the width and 3% of the
            ' height, the scale is 0.96.
            Dim availableWidth As Double = Math.Max(0.1R, A4WidthInches - horizontalInset * 2.0R)
            Dim availableHeight As Double = Math.Max(0.1R, A4HeightInches - verticalInset * 2.0R)
            ' Never enlarge the OMR sheet. Real printers have hard margins, and a bubble sheet looks too large
            ' when its content is stretched to an A4 safe rectangle. 100% is kept as the visual/alignment master.
            Dim sheetScale As Double = Math.Min(1.0R, Math.Min(availableWidth / A4WidthInches, availableHeight / A4HeightInches))

            ' A scale below 0.8 is rejected, so this path never shrinks a sheet by more than 20%.
            If Double.IsNaN(sheetScale) OrElse Double.IsInfinity(sheetScale) OrElse sheetScale < 0.8R Then
                failureReason = OMRMessageBoxText.T("M152", "The printer returned an invalid printable area.")
                Return False
            End If

            ' Each offset is (1 − scale) × size / 2, e.g. a scale of 0.96 leaves 2% of the page
            ' size on each side.
            geometry = New PrinterGeometryInfo With {
            .LeftHardMarginInches = hardLeft,
            .RightHardMarginInches = hardRight,
            .TopHardMarginInches = hardTop,
            .BottomHardMarginInches = hardBottom,
            .ScaleFactor = sheetScale,
            .OffsetXInches = (A4WidthInches - A4WidthInches * sheetScale) / 2.0R,
            .OffsetYInches = (A4HeightInches - A4HeightInches * sheetScale) / 2.0R,
            .IsBorderless = isBorderlessCapable
        }
            Return True
        Catch ex As Exception
            ' Any exception, including driver errors from PrinterSettings, is reported through its
            ' message instead of being thrown.
            failureReason = ex.Message
            geometry = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds geometry from an assumed 6 mm margin on every edge, with no extra padding and no
    ''' borderless flag. It uses the same smaller-ratio scale and centring formula as
    ''' TryGetSelectedPrinterGeometry.
    ''' </summary>
    Private Shared Function CreateFallbackSafeGeometry() As PrinterGeometryInfo
        Dim hardMargin As Double = 6.0R / MillimetersPerInch
        Dim availableWidth As Double = A4WidthInches - hardMargin * 2.0R
        Dim availableHeight As Double = A4HeightInches - hardMargin * 2.0R
        Dim sheetScale As Double = Math.Min(availableWidth / A4WidthInches, availableHeight / A4HeightInches)

        Return New PrinterGeometryInfo With {
        .LeftHardMarginInches = hardMargin,
        .RightHardMarginInches = hardMargin,
        .TopHardMarginInches = hardMargin,
        .BottomHardMarginInches = hardMargin,
        .ScaleFactor = sheetScale,
        .OffsetXInches = (A4WidthInches - A4WidthInches * sheetScale) / 2.0R,
        .OffsetYInches = (A4HeightInches - A4HeightInches * sheetScale) / 2.0R,
        .IsBorderless = False
    }
    End Function

    Private Sub ButtonZoomOut_Click(sender As Object, e As EventArgs)
        ChangePreviewZoom(-0.1R)

    End Sub

    Private Sub ButtonZoomIn_Click(sender As Object, e As EventArgs)
        ChangePreviewZoom(0.1R)

    End Sub

    Private Sub ChangePreviewZoom(delta As Double)
        If Not _previewReady Then
            Exit Sub
        End If

        ' Each click moves the zoom by 0.1, clamped to the range 0.1–2.0 (10% to 200%). Clicks are
        ' ignored until the preview is ready.
        WebViewPrintPreview.ZoomFactor = Math.Max(0.1R, Math.Min(2.0R, WebViewPrintPreview.ZoomFactor + delta))
        UpdateZoomLabel()

    End Sub

    Private Sub UpdateZoomLabel()
        ' CInt rounds rather than truncates, so floating drift such as 0.7 + 0.1 = 0.7999… still
        ' shows "80%".
        LabelZoom.Text = CInt(WebViewPrintPreview.ZoomFactor * 100.0R).ToString(Globalization.CultureInfo.InvariantCulture) & "%"
    End Sub

    Private ReadOnly ComboBoxPrinter As ComboBox

    ''' <summary>
    ''' Index 0 selects exact 100% with registration-mark-safe translation and index 2 selects exact
    ''' borderless. Any other index uses the legacy centred scale, as UpdatePrinterStatus describes.
    ''' </summary>
    Private ReadOnly ComboBoxGeometryMode As ComboBox

    Private ReadOnly ButtonPrint As Button

    Private ReadOnly LabelZoom As Label

    Private ReadOnly PanelStudentPrintBar As Panel
    ''' <summary>
    ''' Index 0 prints only the current student, index 2 ignores classes, and any other index prints
    ''' every candidate.
    ''' </summary>
    Private ReadOnly ComboBoxPrintScope As ComboBox
    Private ReadOnly ComboBoxGrade As ComboBox
    Private ReadOnly ComboBoxClass As ComboBox
    Private ReadOnly LabelStudent As Label
    Private ReadOnly ComboBoxStudent As ComboBox
    Private ReadOnly ButtonPreviousStudent As Button
    Private ReadOnly LabelStudentPosition As Label
    Private ReadOnly ButtonNextStudent As Button
    Private ReadOnly LabelStudentSelectionSummary As Label
    ''' <summary>
    ''' The preview's ZoomFactor is read and written by the zoom handlers, and its value is shown in
    ''' LabelZoom.
    ''' </summary>
    Private ReadOnly WebViewPrintPreview As Microsoft.Web.WebView2.WinForms.WebView2

    Private ReadOnly LabelStatus As Label

End Class
