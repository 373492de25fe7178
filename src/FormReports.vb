' Builds a reports window in code: the user picks an exam, and the window shows six summary cards,
' a chart and a per-question analysis grid, all read through ReportsRepository. On Load the
' language handler is attached and ApplyReportLanguage fills the chart choice combos. LoadExamList
' then fills the exam combo and calls LoadSelectedReport once. That method stores the summary and
' question rows in two fields, which UpdateSummaryCards, UpdateQuestionGrid and UpdateChart all
' read. The _suppressEvents flag keeps the combo handlers from reloading while items are rebuilt
' in code. The window also offers bulk deletion of grading results, one shared mobile results
' window, and a modal session grades table with CSV export.
Imports System.Globalization
Imports System.Text

Public Class FormReports
    Inherits Form

    ''' <summary>
    ''' Created once in the constructor; every report query in this form goes through this instance.
    ''' </summary>
    Private ReadOnly _repository As ReportsRepository
    ''' <summary>
    ''' Set to True while combo items are rebuilt or selected in code, so the SelectedIndexChanged
    ''' handlers return without reloading; each setter resets it in a Finally block.
    ''' </summary>
    Private _suppressEvents As Boolean
    ''' <summary>
    ''' The LanguageChanged event is reached through the type name, so a handler left attached would
    ''' keep this form referenced after closing; the flag stops a second attach on Load and lets
    ''' FormClosed detach only what was attached.
    ''' </summary>
    Private _languageHandlerAttached As Boolean
    ''' <summary>
    ''' Replaced by ClearReportData with an empty instance rather than Nothing, so the update
    ''' methods can read it without a null check.
    ''' </summary>
    Private _currentSummary As New ExamReportSummary()
    ''' <summary>
    ''' Replaced with a new empty list rather than Nothing on clear or failure; UpdateQuestionGrid
    ''' and UpdateChart read it directly.
    ''' </summary>
    Private _currentQuestionRows As New List(Of QuestionReportRow)()
    ''' <summary>
    ''' Reused across clicks of the mobile results button; it may hold a window found in
    ''' Application.OpenForms that this form did not create.
    ''' </summary>
    Private _mobileResultsForm As FormMobileGradingResults

    Public Sub New()
        ' Double buffering plus repaint on resize reduces flicker when the window and its custom
        ' chart surface are resized.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        _repository = New ReportsRepository(Nothing)
        ' All controls and their handlers exist before the Load handler below runs and fills them.
        BuildReportWindow()

        AddHandler Load, AddressOf FormReports_Load
        AddHandler Shown, AddressOf FormReports_Shown
        AddHandler FormClosed, AddressOf FormReports_FormClosed
    End Sub

    ''' <summary>
    ''' WinForms docks controls from the last one added inward, so the Fill split is added first and
    ''' receives whatever space the Top and Bottom panels leave; the order of the two Top panels
    ''' decides which sits nearer the top edge.
    ''' </summary>
    Private Sub BuildReportWindow()
        Name = "FormReports"
        Text = "Reports"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(1180, 780)
        MinimumSize = New Size(920, 620)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        Controls.Add(CreateReportContentPanel())

        ' Fixed at 100 pixels so that, with the wrapping flow row inside, the filters and buttons
        ' can fall onto a second line in a narrow window.
        _filtersPanel = New Panel() With {
                       .Name = "PanelReportFilters",
                       .Dock = DockStyle.Top,
                       .Height = 100,
                       .Padding = New Padding(12, 10, 12, 8),
                       .BackColor = Color.FromArgb(245, 247, 250)
                   }
        Controls.Add(_filtersPanel)

        ' WrapContents with AutoScroll off means controls move to a new line instead of adding a
        ' horizontal scroll bar.
        Dim filtersRow As New FlowLayoutPanel() With {
                       .Name = "FlowLayoutReportFilters",
                       .Dock = DockStyle.Fill,
                       .WrapContents = True,
                       .AutoScroll = False,
                       .Padding = New Padding(0),
                       .Margin = New Padding(0),
                       .BackColor = Color.Transparent
                   }
        _filtersPanel.Controls.Add(filtersRow)
        filtersRow.Controls.Add(CreateFilterLabel("LabelExam", "Exam"))
        ' DropDownList lets the user choose only existing items, so SelectedItem is either one of
        ' the ReportExamItem objects added in LoadExamList or Nothing.
        _examCombo = New ComboBox() With {
                       .Name = "ComboBoxExam",
                       .Width = 280,
                       .Height = 28,
                       .DropDownStyle = ComboBoxStyle.DropDownList,
                       .Margin = New Padding(4, 4, 14, 4)
                   }
        filtersRow.Controls.Add(_examCombo)
        filtersRow.Controls.Add(CreateFilterLabel("LabelChartData", "Chart data"))
        _chartDataCombo = New ComboBox() With {
                       .Name = "ComboBoxChartData",
                       .Width = 170,
                       .Height = 28,
                       .DropDownStyle = ComboBoxStyle.DropDownList,
                       .Margin = New Padding(4, 4, 14, 4)
                   }
        filtersRow.Controls.Add(_chartDataCombo)
        filtersRow.Controls.Add(CreateFilterLabel("LabelChartType", "Chart type"))
        _chartTypeCombo = New ComboBox() With {
                       .Name = "ComboBoxChartType",
                       .Width = 150,
                       .Height = 28,
                       .DropDownStyle = ComboBoxStyle.DropDownList,
                       .Margin = New Padding(4, 4, 14, 4)
                   }
        filtersRow.Controls.Add(_chartTypeCombo)

        _refreshButton = New Button() With {
                       .Name = "ButtonRefresh",
                       .Text = "Refresh",
                       .AutoSize = False,
                       .Width = 92,
                       .Height = 30,
                       .FlatStyle = FlatStyle.System,
                       .Margin = New Padding(4, 2, 6, 2)
                   }
        filtersRow.Controls.Add(_refreshButton)

        _deleteAllResultsButton = New Button() With {
                       .Name = "ButtonDeleteAllResults",
                       .Text = "Delete All Results",
                       .Width = 150,
                       .Height = 30,
                       .FlatStyle = FlatStyle.System,
                       .Margin = New Padding(4, 2, 6, 2)
                   }
        filtersRow.Controls.Add(_deleteAllResultsButton)

        _mobileResultsButton = New Button() With {
                       .Name = "ButtonMobileResults",
                       .Text = "Mobile results",
                       .AutoSize = False,
                       .Width = 118,
                       .Height = 30,
                       .FlatStyle = FlatStyle.System,
                       .Margin = New Padding(4, 2, 6, 2)
                   }
        filtersRow.Controls.Add(_mobileResultsButton)

        ' Starts disabled; LoadSelectedReport enables it only when the repository reports the
        ' selected exam as a unified mobile session report.
        _sessionGradesButton = New Button() With {
                       .Name = "ButtonSessionStudentGrades",
                       .Text = "Session grades",
                       .Width = 130,
                       .Height = 30,
                       .FlatStyle = FlatStyle.System,
                       .Enabled = False,
                       .Margin = New Padding(4, 2, 6, 2)
                   }
        filtersRow.Controls.Add(_sessionGradesButton)

        _closeButton = New Button() With {
                       .Name = "ButtonClose",
                       .Text = "Close",
                       .AutoSize = False,
                       .Width = 92,
                       .Height = 30,
                       .FlatStyle = FlatStyle.System,
                       .Margin = New Padding(4, 2, 6, 2)
                   }
        filtersRow.Controls.Add(_closeButton)


        Controls.Add(CreateSummaryCardsPanel())

        Dim statusPanel As New Panel() With {
                       .Name = "PanelReportStatus",
                       .Dock = DockStyle.Bottom,
                       .Height = 28,
                       .Padding = New Padding(12, 4, 12, 4),
                       .BackColor = Color.FromArgb(248, 248, 248)
                   }
        ' AutoEllipsis matters because database error messages get the exception text appended and
        ' can exceed the status bar width.
        _statusLabel = New Label() With {
                       .Name = "LabelStatus",
                       .Text = "",
                       .Dock = DockStyle.Fill,
                       .AutoEllipsis = True,
                       .TextAlign = ContentAlignment.MiddleLeft
                   }
        statusPanel.Controls.Add(_statusLabel)
        Controls.Add(statusPanel)

        ' These handlers are attached while all combos are still empty, so no selection event
        ' fires during construction.
        AddHandler _examCombo.SelectedIndexChanged, AddressOf ExamCombo_SelectedIndexChanged
        AddHandler _chartDataCombo.SelectedIndexChanged, AddressOf ChartSettings_Changed
        AddHandler _chartTypeCombo.SelectedIndexChanged, AddressOf ChartSettings_Changed
        AddHandler _refreshButton.Click, AddressOf RefreshButton_Click
        AddHandler _deleteAllResultsButton.Click, AddressOf DeleteAllResultsButton_Click
        AddHandler _mobileResultsButton.Click, AddressOf MobileResultsButton_Click
        AddHandler _sessionGradesButton.Click, AddressOf SessionGradesButton_Click
        AddHandler _closeButton.Click, AddressOf CloseButton_Click
    End Sub

    ''' <summary>
    ''' Every filter label shares the same margins, and its Name is set along with its Text so the
    ''' label can be found by name when the whole form is later passed to ApplyLanguage.
    ''' </summary>
    Private Function CreateFilterLabel(ByVal controlName As String, ByVal fallbackText As String) As Label
        Return New Label() With {
            .Name = controlName,
            .Text = fallbackText,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Margin = New Padding(4, 8, 0, 4)
        }
    End Function


    Private Function CreateSummaryCardsPanel() As Control
        Dim panel As New TableLayoutPanel() With {
            .Name = "TableLayoutSummaryCards",
            .Dock = DockStyle.Top,
            .Height = 92,
            .ColumnCount = 6,
            .RowCount = 1,
            .Padding = New Padding(10, 8, 10, 8),
            .BackColor = Color.White
        }

        ' Six equal percentage columns, each 100 / 6 ≈ 16.67% of the width, so the cards share the
        ' row evenly at any window size.
        For columnIndex As Integer = 0 To panel.ColumnCount - 1
            panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / panel.ColumnCount))
        Next

        ' Each value-label field is passed ByRef, so CreateSummaryCard assigns the new label
        ' straight into the form's field, which UpdateSummaryCards later writes to.
        Dim questionCard As Panel = CreateSummaryCard("PanelQuestionCount", "LabelQuestionCountTitle", "Question count", "LabelQuestionCountValue", _questionCountValue)
        Dim sheetCard As Panel = CreateSummaryCard("PanelSheetCount", "LabelSheetCountTitle", "Sheets", "LabelSheetCountValue", _sheetCountValue)
        Dim resultCard As Panel = CreateSummaryCard("PanelResultCount", "LabelResultCountTitle", "Results", "LabelResultCountValue", _resultCountValue)
        Dim averageCard As Panel = CreateSummaryCard("PanelAverage", "LabelAverageTitle", "Average", "LabelAverageValue", _averageValue)
        Dim passCard As Panel = CreateSummaryCard("PanelPassRate", "LabelPassRateTitle", "Pass rate", "LabelPassRateValue", _passRateValue)
        Dim reviewCard As Panel = CreateSummaryCard("PanelReviewCount", "LabelReviewCountTitle", "Needs review", "LabelReviewCountValue", _reviewValue)

        panel.Controls.Add(questionCard, 0, 0)
        panel.Controls.Add(sheetCard, 1, 0)
        panel.Controls.Add(resultCard, 2, 0)
        panel.Controls.Add(averageCard, 3, 0)
        panel.Controls.Add(passCard, 4, 0)
        panel.Controls.Add(reviewCard, 5, 0)
        Return panel
    End Function

    ''' <summary>
    ''' Creates one bordered card with a title strip and a large bold number, and hands the number
    ''' label back through the ByRef parameter.
    ''' </summary>
    Private Function CreateSummaryCard(ByVal panelName As String, ByVal titleName As String, ByVal titleText As String, ByVal valueName As String, ByRef valueLabel As Label) As Panel
        Dim outerPanel As New Panel() With {
            .Name = panelName,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4),
            .Padding = New Padding(8),
            .BackColor = Color.FromArgb(245, 247, 250),
            .BorderStyle = BorderStyle.FixedSingle
        }

        Dim titleLabel As New Label() With {
            .Name = titleName,
            .Text = titleText,
            .Dock = DockStyle.Top,
            .Height = 24,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.FromArgb(80, 85, 95)
        }
        ' Starts as "0" so an empty card shows a number before any report is loaded.
        valueLabel = New Label() With {
            .Name = valueName,
            .Text = "0",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 14.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(45, 48, 55)
        }

        ' The Fill value label is added before the Top title so that, with docking processed from
        ' the last added control, the title takes its 24 pixels first and the value fills the
        ' rest.
        outerPanel.Controls.Add(valueLabel)
        outerPanel.Controls.Add(titleLabel)
        Return outerPanel
    End Function

    Private Function CreateReportContentPanel() As Control
        ' Horizontal orientation stacks the panels vertically: Panel1 (chart) above Panel2
        ' (question grid).
        Dim split As SplitContainer = New SplitContainer() With {
            .Name = "SplitContainerReportContent",
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .SplitterWidth = 6
        }
        ' Kept in a field so ConfigureReportContentSplit can size the panels once the real height
        ' is known.
        _reportContentSplit = split

        Dim chartPanel As New GroupBox() With {
            .Name = "GroupBoxChart",
            .Text = "Chart",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8)
        }
        _chartSurface = New ReportsChartSurface() With {
            .Name = "ReportChartSurface",
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }
        chartPanel.Controls.Add(_chartSurface)
        split.Panel1.Controls.Add(chartPanel)

        Dim gridPanel As New GroupBox() With {
            .Name = "GroupBoxQuestionAnalysis",
            .Text = "Question analysis",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8)
        }
        _questionGrid = CreateQuestionGrid()
        gridPanel.Controls.Add(_questionGrid)
        split.Panel2.Controls.Add(gridPanel)

        Return split
    End Function

    ''' <summary>
    ''' Columns are defined by hand and rows are added as preformatted strings by
    ''' UpdateQuestionGrid, so the order of these columns must match the order of values in that
    ''' method.
    ''' </summary>
    Private Function CreateQuestionGrid() As DataGridView
        Dim grid As New DataGridView() With {
            .Name = "DataGridViewQuestionAnalysis",
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .ReadOnly = True,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = False,
            .RowHeadersVisible = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells,
            .ColumnHeadersHeight = 34,
            .EnableHeadersVisualStyles = True
        }

        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ColumnQuestionNumber",
            .HeaderText = "Question",
            .Width = 78,
            .FillWeight = 10.0F
        })
        ' The only Fill column, so the question text absorbs extra width; the other columns keep
        ' their fixed Width.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ColumnQuestionText",
            .HeaderText = "Text",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .FillWeight = 42.0F
        })
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ColumnResponseCount",
            .HeaderText = "Responses",
            .Width = 82,
            .FillWeight = 12.0F
        })
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ColumnCorrectRate",
            .HeaderText = "Correct %",
            .Width = 82,
            .FillWeight = 12.0F
        })
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ColumnIncorrectCount",
            .HeaderText = "Incorrect",
            .Width = 82,
            .FillWeight = 12.0F
        })
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ColumnBlankCount",
            .HeaderText = "Blank",
            .Width = 70,
            .FillWeight = 10.0F
        })
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ColumnReviewCount",
            .HeaderText = "Review",
            .Width = 70,
            .FillWeight = 10.0F
        })
        ' Wrapping together with DisplayedCells row sizing lets long question text grow the row
        ' height instead of being cut off.
        grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        Return grid
    End Function

    ''' <summary>
    ''' Language is applied before the exam list loads, so the chart choice combos already hold
    ''' their selected codes when the first UpdateChart reads them.
    ''' </summary>
    Private Sub FormReports_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Not _languageHandlerAttached Then
            AddHandler OMRLanguageBridge.LanguageChanged, AddressOf ReportsLanguageChanged
            _languageHandlerAttached = True
        End If

        ApplyReportLanguage()
        LoadExamList()
    End Sub


    ''' <summary>
    ''' Detaches the shared language event so it no longer calls into a closed form.
    ''' </summary>
    Private Sub FormReports_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        If _languageHandlerAttached Then
            RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf ReportsLanguageChanged
            _languageHandlerAttached = False
        End If

        ' Do not leave an orphaned child window behind if mobile results was opened
        ' from this Reports window and is owned by it.
        If _mobileResultsForm IsNot Nothing AndAlso
           Not _mobileResultsForm.IsDisposed AndAlso
           ReferenceEquals(_mobileResultsForm.Owner, Me) Then
            ' Only a window owned by this form is closed; a shared instance with another owner
            ' stays open, and the reference is dropped in both cases.
            _mobileResultsForm.Close()
            _mobileResultsForm.Dispose()
        End If
        _mobileResultsForm = Nothing
    End Sub

    ''' <summary>
    ''' The split is sized in Shown rather than in the constructor, because its ClientSize reflects
    ''' the real window layout only once the form is displayed.
    ''' </summary>
    Private Sub FormReports_Shown(ByVal sender As Object, ByVal e As EventArgs)
        ConfigureReportContentSplit()
    End Sub

    ''' <summary>
    ''' Splits the available height between chart and grid. Example with height 500 and a splitter
    ''' of 6: chartMin = min(220, max(20, 334)) = 220, gridMin = min(160, max(20, 274)) = 160,
    ''' maxChart = 500 − 160 − 6 = 334, and the distance becomes max(220, min(350, 334)) = 334.
    ''' </summary>
    Private Sub ConfigureReportContentSplit()
        If _reportContentSplit Is Nothing OrElse _reportContentSplit.IsDisposed Then Return

        Dim availableHeight As Integer = _reportContentSplit.ClientSize.Height
        ' Returns when there is no room for the splitter itself, for example while the window is
        ' minimised or not yet laid out.
        If availableHeight <= _reportContentSplit.SplitterWidth + 2 Then Return

        ' At height 300 the same formulas give chartMin = 134 and gridMin = 160, which together
        ' with the 6-pixel splitter exactly fill 300, so the check below still passes.
        Dim chartMinimumHeight As Integer = Math.Min(220, Math.Max(20, availableHeight - 160 - _reportContentSplit.SplitterWidth))
        Dim gridMinimumHeight As Integer = Math.Min(160, Math.Max(20, availableHeight - chartMinimumHeight - _reportContentSplit.SplitterWidth))
        If chartMinimumHeight + gridMinimumHeight + _reportContentSplit.SplitterWidth > availableHeight Then
            Return
        End If

        Dim maximumChartHeight As Integer = availableHeight - gridMinimumHeight - _reportContentSplit.SplitterWidth
        Dim preferredChartHeight As Integer = Math.Max(chartMinimumHeight, Math.Min(350, maximumChartHeight))
        ' SplitContainer rejects a SplitterDistance or minimum size that conflicts with the other
        ' values already set, so the minimums are zeroed first, the distance is placed, and only
        ' then are the new minimums applied.
        _reportContentSplit.Panel1MinSize = 0
        _reportContentSplit.Panel2MinSize = 0
        _reportContentSplit.SplitterDistance = preferredChartHeight
        _reportContentSplit.Panel1MinSize = chartMinimumHeight
        _reportContentSplit.Panel2MinSize = gridMinimumHeight
        ' Applies the same computed height again after the minimums are in place, so the final
        ' distance respects them.
        _reportContentSplit.SplitterDistance = Math.Max(chartMinimumHeight, Math.Min(350, maximumChartHeight))
    End Sub

    ''' <summary>
    ''' The language event may be raised on another thread; BeginInvoke moves the work onto the UI
    ''' thread, and the caught InvalidOperationException covers a handle destroyed between the check
    ''' and the call.
    ''' </summary>
    Private Sub ReportsLanguageChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(AddressOf ApplyReportLanguage))
            Catch ex As InvalidOperationException
            End Try
        Else
            ApplyReportLanguage()
        End If
    End Sub

    ''' <summary>
    ''' Ignored while LoadExamList fills the combo; that method calls LoadSelectedReport itself
    ''' afterwards.
    ''' </summary>
    Private Sub ExamCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not _suppressEvents Then
            LoadSelectedReport()
        End If
    End Sub

    ''' <summary>
    ''' Both chart combos share this handler; it only redraws from the stored data and does not
    ''' query the repository again.
    ''' </summary>
    Private Sub ChartSettings_Changed(ByVal sender As Object, ByVal e As EventArgs)
        If Not _suppressEvents Then
            UpdateChart()
        End If
    End Sub

    Private Sub RefreshButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        LoadExamList()
    End Sub

    ''' <summary>
    ''' Counts first so an empty store only updates the status text. Otherwise it asks for
    ''' confirmation, runs the cleanup and reloads the exam list so cards, grid and chart show the
    ''' state after deletion. Any exception, including one from the count, shows an error box and
    ''' leaves the status label as it was.
    ''' </summary>
    Private Sub DeleteAllResultsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim totalResults As Long = OMRBulkDataCleanup.CountItems(OMRBulkDataCleanup.DataArea.GradingResults)
            If totalResults <= 0 Then
                _statusLabel.Text = OMRLanguageBridge.T("FormReports.BulkNoResults", "No grading results to remove.")
                Return
            End If

            Dim title As String = OMRLanguageBridge.T("FormReports.BulkResultsTitle", "Delete All Grading Results")
            Dim question As String = String.Format(
                OMRLanguageBridge.T("FormReports.BulkResultsConfirm", "Delete all {0} stored grading results and received mobile results? Exams, students and sheet designs will be preserved. A database backup is created first."),
                totalResults)
            ' Button2 is the default, so pressing Enter on the warning answers No rather than
            ' deleting.
            If MessageBox.Show(Me, question, title, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.Yes Then
                Return
            End If

            Dim receipt As OMRBulkDataCleanup.CleanupReceipt =
                OMRBulkDataCleanup.Execute(OMRBulkDataCleanup.DataArea.GradingResults)
            ' Reloaded before the message box is shown, so the window behind the confirmation
            ' already reflects the deletion.
            LoadExamList()
            Dim message As String = String.Format(
                OMRLanguageBridge.T("FormReports.BulkResultsDone", "Deleted {0} grading results. Backup: {1}"),
                receipt.Count,
                receipt.BackupPath)
            _statusLabel.Text = message
            MessageBox.Show(Me, message, title, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message,
                            OMRLanguageBridge.T("FormReports.BulkResultsTitle", "Delete All Grading Results"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses a live Mobile Results window wherever it was opened, or creates one. A window that is
    ''' already visible is brought forward instead of shown again.
    ''' </summary>
    Private Sub MobileResultsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Keep one shared Mobile Results window instead of opening duplicate child
        ' forms when the button is clicked more than once.
        If _mobileResultsForm Is Nothing OrElse _mobileResultsForm.IsDisposed Then
            _mobileResultsForm = Nothing
            ' Searches every open form so that a Mobile Results window opened from elsewhere in
            ' the application is reused.
            For Each existingForm As Form In Application.OpenForms
                Dim results As FormMobileGradingResults = TryCast(existingForm, FormMobileGradingResults)
                If results IsNot Nothing AndAlso Not results.IsDisposed Then
                    _mobileResultsForm = results
                    Exit For
                End If
            Next

            If _mobileResultsForm Is Nothing Then
                _mobileResultsForm = New FormMobileGradingResults()
            End If
        End If

        If Not _mobileResultsForm.Visible Then
            ' Show(Me) makes this form the owner only when the window has none; a window already
            ' owned by another form keeps that owner, so FormClosed above will not close it.
            If _mobileResultsForm.Owner Is Nothing Then
                _mobileResultsForm.Show(Me)
            Else
                _mobileResultsForm.Show()
            End If
        Else
            _mobileResultsForm.BringToFront()
            _mobileResultsForm.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Checks the selected exam again because the button state can be stale. It then shows a modal
    ''' table of per-student session results, with a button that writes the displayed rows to CSV.
    ''' </summary>
    Private Sub SessionGradesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim exam As ReportExamItem = TryCast(_examCombo.SelectedItem, ReportExamItem)
        If exam Is Nothing OrElse Not _repository.IsUnifiedMobileSessionReport(exam.ExamId) Then Return

        Dim rows = _repository.GetUnifiedStudentResults(exam.ExamId)
        ' Forms shown with ShowDialog are not disposed when closed, so Using disposes the dialog
        ' and its controls once ShowDialog returns.
        Using gradesForm As New Form() With {
            .Text = "Session student grades — " & exam.Title,
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(980, 620),
            .MinimumSize = New Size(700, 450),
            .Font = New Font("Segoe UI", 9.0F)
        }
            Dim exportButton As New Button() With {
                .Text = "Export CSV",
                .Dock = DockStyle.Top,
                .Height = 38
            }
            Dim table As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .RowHeadersVisible = False,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            }
            table.Columns.Add("StudentName", "Student name")
            table.Columns.Add("StudentId", "Student ID")
            table.Columns.Add("Model", "Model")
            table.Columns.Add("Score", "Score")
            table.Columns.Add("Percent", "Percent")
            table.Columns.Add("Correct", "Correct")
            table.Columns.Add("Incorrect", "Incorrect")
            table.Columns.Add("Blank", "Blank")
            table.Columns.Add("Received", "Received")
            For Each row In rows
                ' Uses the stored percentage when present, otherwise obtained × 100 / maximum; for
                ' example 18 of 24 gives 75. A maximum of 0 yields 0 instead of dividing by zero.
                Dim percent = If(row.ScorePercentage.HasValue, row.ScorePercentage.Value, If(row.MaximumScore > 0, row.ObtainedScore * 100.0 / row.MaximumScore, 0.0))
                ' Scores use the invariant "0.##" format, so 17.5 of 20 shows as "17.5 / 20" in
                ' every locale, while Received is stored as its raw value.
                table.Rows.Add(row.StudentName, row.StudentId, OMRMobileSessionReportRepository.GetResultModelName(row.RawResultJson), row.ObtainedScore.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " / " & row.MaximumScore.ToString("0.##", Globalization.CultureInfo.InvariantCulture), percent.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & "%", row.CorrectCount, row.IncorrectCount, row.BlankCount, row.ReceivedAt)
            Next
            ' The handler exports the grid cells, not the repository rows, so the file holds
            ' exactly the displayed strings such as "75%" and "17.5 / 20".
            AddHandler exportButton.Click, Sub(senderButton As Object, args As EventArgs)
                                               Using dialog As New SaveFileDialog() With {
                                                   .Filter = "CSV files (*.csv)|*.csv",
                                                   .FileName = "OMR_Session_Grades.csv",
                                                   .DefaultExt = "csv",
                                                   .AddExtension = True
                                               }
                                                   If dialog.ShowDialog(gradesForm) <> DialogResult.OK Then Return
                                                   Try
                                                       Dim builder As New List(Of String)()
                                                       ' The first line is the header row, built from the
                                                       ' column header texts.
                                                       builder.Add(String.Join(",", table.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) CsvCell(c.HeaderText))))
                                                       For Each tableRow As DataGridViewRow In table.Rows
                                                           ' Skips the placeholder row a DataGridView keeps
                                                           ' when adding rows is allowed.
                                                           If tableRow.IsNewRow Then Continue For
                                                           ' Values are turned into text with the current
                                                           ' culture, so the Received value appears as the
                                                           ' user's locale formats it.
                                                           builder.Add(String.Join(",", tableRow.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CsvCell(Convert.ToString(c.Value, Globalization.CultureInfo.CurrentCulture)))))
                                                       Next
                                                       ' U+FEFF is written by hand while
                                                       ' UTF8Encoding(False) emits no preamble itself, so
                                                       ' the file starts with exactly one UTF-8 byte order
                                                       ' mark, which spreadsheet programs use to detect the
                                                       ' encoding. Lines are joined without a trailing
                                                       ' newline.
                                                       IO.File.WriteAllText(dialog.FileName, ChrW(&HFEFF) & String.Join(Environment.NewLine, builder), New UTF8Encoding(False))
                                                       MessageBox.Show(gradesForm, "Session report exported.", "OMR Sheet Designer", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                   Catch exportError As Exception
                                                       MessageBox.Show(gradesForm, exportError.Message, "Export failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                   End Try
                                               End Using
                                           End Sub
            ' The table is added before the Top button so the button docks first and the table
            ' fills the space below it.
            gradesForm.Controls.Add(table)
            gradesForm.Controls.Add(exportButton)
            gradesForm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Quotes every field and doubles embedded quotes, so He said "hi" becomes "He said ""hi""" and
    ''' Nothing becomes "".
    ''' </summary>
    Private Shared Function CsvCell(value As String) As String
        Return """" & (If(value, String.Empty)).Replace("""", """""") & """"
    End Function

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Translates the form's controls, then mirrors the layout for right-to-left languages and
    ''' rebuilds the chart choices in the new language.
    ''' </summary>
    Private Sub ApplyReportLanguage()
        OMRLanguageBridge.ApplyLanguage(Me)

        _deleteAllResultsButton.Text = OMRLanguageBridge.T(
            "FormReports.ButtonDeleteAllResults",
            If(OMRLanguageBridge.CurrentLanguageCode.StartsWith("AR", StringComparison.OrdinalIgnoreCase),
               "Delete All Results",
               "Delete All Results"))

        ' Mirror the layout for right-to-left languages.
        Dim isRightToLeft = OMRLanguageBridge.CurrentLanguageCode.ToUpperInvariant() = "AR" OrElse
                            OMRLanguageBridge.CurrentLanguageCode.ToUpperInvariant() = "FA" OrElse
                            OMRLanguageBridge.CurrentLanguageCode.ToUpperInvariant() = "HE" OrElse
                            OMRLanguageBridge.CurrentLanguageCode.ToUpperInvariant() = "UR"
        RightToLeft = If(isRightToLeft, RightToLeft.Yes, RightToLeft.No)
        RightToLeftLayout = isRightToLeft
        If _filtersPanel IsNot Nothing Then
            ' The filters panel receives the form's RightToLeft value explicitly so its flow row
            ' also lays out right to left.
            _filtersPanel.RightToLeft = RightToLeft
        End If

        RefreshChartChoices()
        If _chartSurface IsNot Nothing Then
            ' Repaints so the chart picks up the new language and direction without reloading
            ' data.
            _chartSurface.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Saves the selected codes before clearing, because the visible texts change with the language
    ''' while the codes stay the same. On the first run both codes are "" and the defaults
    ''' QuestionAccuracy and Column are used.
    ''' </summary>
    Private Sub RefreshChartChoices()
        If _chartDataCombo Is Nothing OrElse _chartTypeCombo Is Nothing Then Return

        Dim currentDataCode As String = GetSelectedChoiceCode(_chartDataCombo)
        Dim currentTypeCode As String = GetSelectedChoiceCode(_chartTypeCombo)

        ' Suppressed so clearing and reselecting items does not trigger UpdateChart partway
        ' through; because the codes are restored, the chart settings stay the same.
        _suppressEvents = True
        Try
            _chartDataCombo.Items.Clear()
            _chartDataCombo.Items.Add(New ReportChoice("QuestionAccuracy", OMRLanguageBridge.T("FormReports.ChartDataQuestionAccuracy", "Question accuracy")))
            _chartDataCombo.Items.Add(New ReportChoice("AnswerStatus", OMRLanguageBridge.T("FormReports.ChartDataAnswerStatus", "Answer status")))

            _chartTypeCombo.Items.Clear()
            _chartTypeCombo.Items.Add(New ReportChoice("Column", OMRLanguageBridge.T("FormReports.ChartTypeColumn", "Columns")))
            _chartTypeCombo.Items.Add(New ReportChoice("Bar", OMRLanguageBridge.T("FormReports.ChartTypeBar", "Bars")))
            _chartTypeCombo.Items.Add(New ReportChoice("Line", OMRLanguageBridge.T("FormReports.ChartTypeLine", "Line")))
            _chartTypeCombo.Items.Add(New ReportChoice("Doughnut", OMRLanguageBridge.T("FormReports.ChartTypeDoughnut", "Doughnut")))

            SetChoiceSelection(_chartDataCombo, If(currentDataCode.Length = 0, "QuestionAccuracy", currentDataCode))
            SetChoiceSelection(_chartTypeCombo, If(currentTypeCode.Length = 0, "Column", currentTypeCode))
        Finally
            _suppressEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills the exam combo with events suppressed and selects the first exam, then loads that
    ''' report exactly once after the Finally. Refresh therefore always returns to the first exam,
    ''' not the previously selected one.
    ''' </summary>
    Private Sub LoadExamList()
        _suppressEvents = True
        Try
            _examCombo.Items.Clear()
            Dim exams = _repository.GetExams()

            For Each examItem As ReportExamItem In exams
                _examCombo.Items.Add(examItem)
            Next

            If _examCombo.Items.Count > 0 Then
                ' Selecting index 0 would normally fire ExamCombo_SelectedIndexChanged, but
                ' _suppressEvents is still True here, which prevents a second load.
                _examCombo.SelectedIndex = 0
                _statusLabel.Text = OMRLanguageBridge.T("FormReports.StatusReady", "Select an exam to view its report.")
            Else
                _statusLabel.Text = OMRLanguageBridge.T("FormReports.StatusNoExams", "No exams were found in the working database.")
                ClearReportData()
            End If
        Catch ex As Exception
            _statusLabel.Text = OMRLanguageBridge.T("FormReports.StatusDatabaseError", "Could not read the reports database.") & " " & ex.Message
            ' On failure, SelectedIndex was never set, so SelectedItem stays Nothing and the check
            ' below skips loading.
            ClearReportData()
        Finally
            _suppressEvents = False
        End Try

        If _examCombo.SelectedItem IsNot Nothing Then
            LoadSelectedReport()
        End If
    End Sub


    ''' <summary>
    ''' Reads the summary and question rows for the selected exam into the two shared fields, then
    ''' refreshes all three views from them. A failed read clears everything and shows the error in
    ''' the status bar.
    ''' </summary>
    Private Sub LoadSelectedReport()
        Dim exam As ReportExamItem = TryCast(_examCombo.SelectedItem, ReportExamItem)
        If exam Is Nothing Then
            ClearReportData()
            Return
        End If

        ' Sets the session grades button for each exam, so switching to a non-session exam
        ' disables it again.
        If _sessionGradesButton IsNot Nothing Then _sessionGradesButton.Enabled = _repository.IsUnifiedMobileSessionReport(exam.ExamId)

        Try
            ' If the second query throws after this one succeeded, ClearReportData resets both
            ' fields, so the views never show a summary from one state next to rows from another.
            _currentSummary = _repository.GetExamSummary(exam.ExamId)
            _currentQuestionRows = _repository.GetQuestionAnalysis(exam.ExamId)

            UpdateSummaryCards()
            UpdateQuestionGrid()
            UpdateChart()

            _statusLabel.Text = OMRLanguageBridge.T("FormReports.StatusLoaded", "Report loaded.")
        Catch ex As Exception
            _statusLabel.Text = OMRLanguageBridge.T("FormReports.StatusDatabaseError", "Could not read the reports database.") & " " & ex.Message
            ClearReportData()
        End Try
    End Sub

    ''' <summary>
    ''' Resets both fields to empty instances and redraws, so the cards show zeros and the grid and
    ''' chart show nothing.
    ''' </summary>
    Private Sub ClearReportData()
        If _sessionGradesButton IsNot Nothing Then _sessionGradesButton.Enabled = False
        _currentSummary = New ExamReportSummary()
        _currentQuestionRows = New List(Of QuestionReportRow)()
        UpdateSummaryCards()
        UpdateQuestionGrid()
        UpdateChart()
    End Sub

    ''' <summary>
    ''' Returns early when called before the cards exist. Percentages show up to two decimals, for
    ''' example 72.456 shows as "72.46%".
    ''' </summary>
    Private Sub UpdateSummaryCards()
        If _questionCountValue Is Nothing Then Return

        _questionCountValue.Text = FormatInteger(_currentSummary.QuestionCount)
        _sheetCountValue.Text = FormatInteger(_currentSummary.SheetCount)
        _resultCountValue.Text = FormatInteger(_currentSummary.ResultCount)
        _averageValue.Text = FormatNumber(_currentSummary.AveragePercentage) & "%"
        _passRateValue.Text = FormatNumber(_currentSummary.PassRate) & "%"
        _reviewValue.Text = FormatInteger(_currentSummary.ReviewResultCount)
    End Sub

    Private Sub UpdateQuestionGrid()
        If _questionGrid Is Nothing Then Return

        _questionGrid.Rows.Clear()
        For Each rowItem As QuestionReportRow In _currentQuestionRows
            ' Values are pushed as display strings in the column order of CreateQuestionGrid, with
            ' counts grouped and the correct rate suffixed with "%".
            _questionGrid.Rows.Add(New Object() {rowItem.QuestionNumber.ToString(CultureInfo.CurrentCulture), rowItem.QuestionText, FormatInteger(rowItem.ResponseCount), FormatNumber(rowItem.CorrectRate) & "%", FormatInteger(rowItem.IncorrectCount), FormatInteger(rowItem.BlankCount), FormatInteger(rowItem.ReviewCount)})
        Next
    End Sub

    ''' <summary>
    ''' Passes the chart type code before the data code; both are "" if no choice is selected.
    ''' </summary>
    Private Sub UpdateChart()
        If _chartSurface Is Nothing Then Return

        _chartSurface.SetReportData(
            _currentSummary,
            _currentQuestionRows,
            GetSelectedChoiceCode(_chartTypeCombo),
            GetSelectedChoiceCode(_chartDataCombo))
    End Sub

    ''' <summary>
    ''' Returns "" instead of Nothing so callers can test Length and compare codes without null
    ''' checks.
    ''' </summary>
    Private Shared Function GetSelectedChoiceCode(ByVal combo As ComboBox) As String
        If combo Is Nothing Then Return ""

        Dim choice As ReportChoice = TryCast(combo.SelectedItem, ReportChoice)
        If choice Is Nothing Then Return ""
        Return choice.Code
    End Function

    ''' <summary>
    ''' Matches codes ignoring case; when no item matches, for example a code left over from older
    ''' choices, it falls back to the first item.
    ''' </summary>
    Private Shared Sub SetChoiceSelection(ByVal combo As ComboBox, ByVal code As String)
        For index As Integer = 0 To combo.Items.Count - 1
            Dim choice As ReportChoice = TryCast(combo.Items(index), ReportChoice)
            If choice IsNot Nothing AndAlso String.Equals(choice.Code, code, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = index
                Exit Sub
            End If
        Next

        If combo.Items.Count > 0 Then
            combo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' "N0" adds the current culture's group separators with no decimals, for example 12345 shows
    ''' as "12,345" under en-US.
    ''' </summary>
    Private Shared Function FormatInteger(ByVal value As Long) As String
        Return value.ToString("N0", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' "0.##" drops trailing zeros: 66.666 shows as "66.67" and 50 as "50", with the current
    ''' culture's decimal separator.
    ''' </summary>
    Private Shared Function FormatNumber(ByVal value As Double) As String
        Return value.ToString("0.##", CultureInfo.CurrentCulture)
    End Function

End Class
