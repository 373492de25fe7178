' Shows grading results received from mobile devices as a grid, with a detail pane for the
' selected row and a toolbar to refresh, open exam reports or close. When the form loads,
' LoadResults reads rows from OMRMobileGradingResultRepository, fills the grid and keeps each
' source object in its row's Tag. It then selects the first row so that ShowSelectedResult renders
' that object; later selection changes re-render the pane from the Tag. After the form is first
' shown, ConfigureContentSplit sizes the splitter from the real height. The reports button reuses
' or creates a FormReports window, which this form closes on exit only if it is the owner.
Imports System.Globalization
Imports System.Text
Imports System.Text.Json

Public Class FormMobileGradingResults

    ''' <summary>
    ''' Starts as an empty list rather than Nothing. A successful LoadResults replaces it; if the
    ''' repository call throws, the previous list is kept even though the grid is cleared.
    ''' </summary>
    Private _results As List(Of MobileGradingResultInboxRow) = New List(Of MobileGradingResultInboxRow)()
    ''' <summary>
    ''' May point to a FormReports found among the application's open forms rather than one created
    ''' here, so this form is not necessarily its owner.
    ''' </summary>
    Private _reportsForm As FormReports

    Public Sub New()
        ' Double buffering plus ResizeRedraw repaints the whole client area on resize without
        ' flicker.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)
        ' The controls are built before the Load handler is attached, so LoadResults can rely on
        ' _resultsGrid, _detailsBox and _statusLabel existing.
        BuildResultsWindow()
        AddHandler Load, AddressOf FormMobileGradingResults_Load
        AddHandler Shown, AddressOf FormMobileGradingResults_Shown
        AddHandler FormClosed, AddressOf FormMobileGradingResults_FormClosed
    End Sub

    Private Sub BuildResultsWindow()
        Name = "FormMobileGradingResults"
        Text = "Mobile grading results"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(1180, 760)
        MinimumSize = New Size(900, 580)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        AutoScaleMode = AutoScaleMode.Dpi

        Dim toolbarPanel As Panel = New Panel()
        toolbarPanel.Name = "PanelMobileResultsToolbar"
        toolbarPanel.Dock = DockStyle.Top
        toolbarPanel.Height = 52
        toolbarPanel.Padding = New Padding(12, 9, 12, 8)
        toolbarPanel.BackColor = Color.FromArgb(245, 247, 250)

        Dim flow As FlowLayoutPanel = New FlowLayoutPanel()
        flow.Name = "FlowLayoutMobileResultsToolbar"
        flow.Dock = DockStyle.Fill
        ' With wrapping off and AutoScroll on, the buttons stay in one row and scroll sideways
        ' when the window is too narrow.
        flow.WrapContents = False
        flow.AutoScroll = True
        flow.Margin = New Padding(0)
        flow.Padding = New Padding(0)
        flow.BackColor = Color.Transparent

        _refreshButton = New Button()
        _refreshButton.Name = "ButtonRefreshMobileResults"
        _refreshButton.Text = "Refresh"
        _refreshButton.Width = 100
        _refreshButton.Height = 30
        _refreshButton.AutoSize = False
        _refreshButton.FlatStyle = FlatStyle.System
        _refreshButton.Margin = New Padding(0, 0, 8, 0)

        _reportsButton = New Button()
        _reportsButton.Name = "ButtonExamReports"
        _reportsButton.Text = "Exam reports"
        _reportsButton.Width = 120
        _reportsButton.Height = 30
        _reportsButton.AutoSize = False
        _reportsButton.FlatStyle = FlatStyle.System
        _reportsButton.Margin = New Padding(0, 0, 8, 0)

        _closeButton = New Button()
        _closeButton.Name = "ButtonCloseMobileResults"
        _closeButton.Text = "Close"
        _closeButton.Width = 92
        _closeButton.Height = 30
        _closeButton.AutoSize = False
        _closeButton.FlatStyle = FlatStyle.System
        _closeButton.Margin = New Padding(0, 0, 8, 0)

        flow.Controls.Add(_refreshButton)
        flow.Controls.Add(_reportsButton)
        flow.Controls.Add(_closeButton)
        toolbarPanel.Controls.Add(flow)
        Controls.Add(toolbarPanel)

        Dim statusPanel As Panel = New Panel()
        statusPanel.Name = "PanelMobileResultsStatus"
        statusPanel.Dock = DockStyle.Bottom
        statusPanel.Height = 30
        statusPanel.Padding = New Padding(12, 5, 12, 5)
        statusPanel.BackColor = Color.FromArgb(248, 248, 248)

        _statusLabel = New Label()
        _statusLabel.Name = "LabelMobileResultsStatus"
        _statusLabel.Text = ""
        _statusLabel.Dock = DockStyle.Fill
        _statusLabel.AutoEllipsis = True
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        statusPanel.Controls.Add(_statusLabel)
        Controls.Add(statusPanel)

        _contentSplit = New SplitContainer()
        _contentSplit.Name = "SplitContainerMobileResults"
        _contentSplit.Dock = DockStyle.Fill
        ' Horizontal orientation stacks the panels, with the grid in Panel1 above the details in
        ' Panel2, so SplitterDistance is the height of the grid panel.
        _contentSplit.Orientation = Orientation.Horizontal
        _contentSplit.SplitterWidth = 6

        Dim resultsGroup As GroupBox = New GroupBox()
        resultsGroup.Name = "GroupBoxReceivedResults"
        resultsGroup.Text = "Received results"
        resultsGroup.Dock = DockStyle.Fill
        resultsGroup.Padding = New Padding(8)

        _resultsGrid = CreateResultsGrid()
        resultsGroup.Controls.Add(_resultsGrid)
        _contentSplit.Panel1.Controls.Add(resultsGroup)

        Dim detailsGroup As GroupBox = New GroupBox()
        detailsGroup.Name = "GroupBoxSelectedResult"
        detailsGroup.Text = "Selected result"
        detailsGroup.Dock = DockStyle.Fill
        detailsGroup.Padding = New Padding(8)

        _detailsBox = New RichTextBox()
        _detailsBox.Name = "RichTextBoxSelectedResult"
        _detailsBox.Dock = DockStyle.Fill
        _detailsBox.ReadOnly = True
        _detailsBox.BackColor = Color.White
        _detailsBox.BorderStyle = BorderStyle.FixedSingle
        _detailsBox.DetectUrls = True
        _detailsBox.Font = New Font("Consolas", 9.0F, FontStyle.Regular)
        _detailsBox.WordWrap = False
        detailsGroup.Controls.Add(_detailsBox)
        _contentSplit.Panel2.Controls.Add(detailsGroup)

        Controls.Add(_contentSplit)
        ' Docking follows z-order, so bringing the Fill container to the front makes it lay out
        ' after the Top and Bottom panels and take only the space between them.
        _contentSplit.BringToFront()

        AddHandler _refreshButton.Click, AddressOf RefreshButton_Click
        AddHandler _reportsButton.Click, AddressOf ReportsButton_Click
        AddHandler _closeButton.Click, AddressOf CloseButton_Click
        ' SelectionChanged also fires while rows are added or cleared, before a row has its Tag,
        ' so ShowSelectedResult must tolerate a missing or empty selection.
        AddHandler _resultsGrid.SelectionChanged, AddressOf ResultsGrid_SelectionChanged
    End Sub

    ''' <summary>
    ''' Columns are added by hand and AutoGenerateColumns is off. The order of the eight columns
    ''' must match the eight values LoadResults passes to Rows.Add.
    ''' </summary>
    Private Function CreateResultsGrid() As DataGridView
        Dim grid As DataGridView = New DataGridView()
        grid.Name = "DataGridViewMobileResults"
        grid.Dock = DockStyle.Fill
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        grid.ReadOnly = True
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoGenerateColumns = False
        grid.RowHeadersVisible = False
        grid.BackgroundColor = Color.White
        grid.BorderStyle = BorderStyle.FixedSingle
        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
        grid.ColumnHeadersHeight = 34
        grid.EnableHeadersVisualStyles = True
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnReceivedAt", .HeaderText = "Received", .Width = 150})
        ' Only the student column fills the width left over by the fixed-width columns.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnStudentName", .HeaderText = "Student", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .FillWeight = 34.0F})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnScore", .HeaderText = "Score", .Width = 90})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnCorrect", .HeaderText = "Correct", .Width = 72})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnIncorrect", .HeaderText = "Wrong", .Width = 68})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnBlank", .HeaderText = "Blank", .Width = 68})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnReview", .HeaderText = "Review", .Width = 68})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColumnStatus", .HeaderText = "Status", .Width = 100})
        Return grid
    End Function

    Private Sub FormMobileGradingResults_Load(sender As Object, e As EventArgs)
        LoadResults()
    End Sub

    Private Sub FormMobileGradingResults_Shown(sender As Object, e As EventArgs)
        ' Runs on Shown rather than Load so the split container's ClientSize reflects its docked
        ' size.
        ConfigureContentSplit()
    End Sub

    Private Sub FormMobileGradingResults_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Only a reports form owned by this window is closed and disposed; one borrowed from
        ' elsewhere is left open, but the reference is dropped in either case.
        If _reportsForm IsNot Nothing AndAlso Not _reportsForm.IsDisposed AndAlso ReferenceEquals(_reportsForm.Owner, Me) Then
            _reportsForm.Close()
            _reportsForm.Dispose()
        End If

        _reportsForm = Nothing
    End Sub

    ''' <summary>
    ''' Example with 600 px and a 6 px splitter: both minimums are Min(180, Max(20, 414)) = 180, and
    ''' the distance is Max(180, Min(330, 414)) = 330. With 200 px, Panel1 gets 20 and Panel2 gets
    ''' 174, and the distance is 20.
    ''' </summary>
    Private Sub ConfigureContentSplit()
        If _contentSplit Is Nothing OrElse _contentSplit.IsDisposed Then
            Return
        End If

        Dim availableHeight As Integer = _contentSplit.ClientSize.Height
        ' Skips heights too small to hold the splitter, such as a minimized window.
        If availableHeight <= _contentSplit.SplitterWidth + 2 Then
            Return
        End If

        Dim detailsMinimum As Integer = Math.Min(180, Math.Max(20, availableHeight - 180 - _contentSplit.SplitterWidth))
        Dim gridMinimum As Integer = Math.Min(180, Math.Max(20, availableHeight - detailsMinimum - _contentSplit.SplitterWidth))
        ' Gives up rather than set minimums that cannot fit together in the available height.
        If detailsMinimum + gridMinimum + _contentSplit.SplitterWidth > availableHeight Then
            Return
        End If

        Dim maximumGridDistance As Integer = availableHeight - gridMinimum - _contentSplit.SplitterWidth
        ' Minimums are zeroed before the distance is set and reapplied afterwards, so the new
        ' distance is not checked against stale minimums.
        _contentSplit.Panel1MinSize = 0
        _contentSplit.Panel2MinSize = 0
        _contentSplit.SplitterDistance = Math.Max(detailsMinimum, Math.Min(330, maximumGridDistance))
        _contentSplit.Panel1MinSize = detailsMinimum
        _contentSplit.Panel2MinSize = gridMinimum
    End Sub

    Private Sub LoadResults()
        Try
            ' Any exception from the repository, or while filling the grid, is caught below and
            ' reported in the status bar.
            _results = OMRMobileGradingResultRepository.GetReceivedResults()
            ' Cleared before refilling so that Refresh does not duplicate rows.
            _resultsGrid.Rows.Clear()

            For Each result As MobileGradingResultInboxRow In _results
                ' Blank values fall back: received time to UpdatedAt, student name to StudentId,
                ' and status to "Received".
                Dim rowIndex As Integer = _resultsGrid.Rows.Add(New Object() {
                    If(String.IsNullOrWhiteSpace(result.ReceivedAt), result.UpdatedAt, result.ReceivedAt),
                    If(String.IsNullOrWhiteSpace(result.StudentName), result.StudentId, result.StudentName),
                    FormatScore(result),
                    FormatInteger(result.CorrectCount),
                    FormatInteger(result.IncorrectCount),
                    FormatInteger(result.BlankCount),
                    FormatInteger(result.ReviewCount),
                    If(String.IsNullOrWhiteSpace(result.ResultStatus), "Received", result.ResultStatus)
                })
                ' The details pane reads from this object, not from the cells, which gives it
                ' fields the grid does not show, such as device and answers.
                _resultsGrid.Rows(rowIndex).Tag = result
            Next

            If _resultsGrid.Rows.Count > 0 Then
                ' The first row is selected explicitly and ShowSelectedResult is called directly,
                ' so the pane is filled whether or not the selection events already rendered it.
                _resultsGrid.ClearSelection()
                _resultsGrid.Rows(0).Selected = True
                ShowSelectedResult()
                ' N0 groups thousands in the current culture, for example 1234 becomes "1,234"
                ' under en-US.
                _statusLabel.Text = _results.Count.ToString("N0", CultureInfo.CurrentCulture) & " result(s) received from mobile."
            Else
                _detailsBox.Clear()
                _statusLabel.Text = "No mobile grading results have been received yet."
            End If
        Catch ex As Exception
            ' On failure the grid and pane are emptied and the exception message is appended to
            ' the status text.
            _resultsGrid.Rows.Clear()
            _detailsBox.Clear()
            _statusLabel.Text = "Could not read mobile grading results. " & ex.Message
        End Try
    End Sub

    Private Sub ResultsGrid_SelectionChanged(sender As Object, e As EventArgs)
        ShowSelectedResult()
    End Sub

    Private Sub ShowSelectedResult()
        ' Returns when there is no grid, pane or selection; MultiSelect is off, so SelectedRows(0)
        ' is the only selected row.
        If _detailsBox Is Nothing OrElse _resultsGrid Is Nothing OrElse _resultsGrid.SelectedRows.Count = 0 Then
            Return
        End If

        ' The Tag is Nothing while a row is being added, before LoadResults assigns it, so this
        ' returns early in that case.
        Dim result As MobileGradingResultInboxRow = TryCast(_resultsGrid.SelectedRows(0).Tag, MobileGradingResultInboxRow)
        If result Is Nothing Then
            Return
        End If

        Dim builder As StringBuilder = New StringBuilder()
        ' If(x, String.Empty) shows a null field as blank instead of failing the concatenation.
        builder.AppendLine("Student: " & If(result.StudentName, String.Empty))
        builder.AppendLine("Student ID: " & If(result.StudentId, String.Empty))
        builder.AppendLine("Score: " & FormatScore(result))
        builder.AppendLine("Correct: " & FormatInteger(result.CorrectCount))
        builder.AppendLine("Wrong: " & FormatInteger(result.IncorrectCount))
        builder.AppendLine("Blank: " & FormatInteger(result.BlankCount))
        builder.AppendLine("Multiple marks: " & FormatInteger(result.MultipleMarkCount))
        builder.AppendLine("Review: " & FormatInteger(result.ReviewCount))
        builder.AppendLine("Total questions: " & FormatInteger(result.TotalQuestions))
        ' Shows ReceivedAt as stored, without the UpdatedAt fallback the grid uses.
        builder.AppendLine("Received: " & If(result.ReceivedAt, String.Empty))
        builder.AppendLine("Result UID: " & If(result.ResultUid, String.Empty))
        builder.AppendLine("Package: " & If(result.PackageId, String.Empty))
        builder.AppendLine("Device: " & If(result.DeviceId, String.Empty))
        builder.AppendLine("App version: " & If(result.AppVersion, String.Empty))
        builder.AppendLine("Algorithm: " & If(result.AlgorithmVersion, String.Empty))
        builder.AppendLine()
        builder.AppendLine("Answers:")
        builder.AppendLine(FormatJson(result.AnswersJson))

        _detailsBox.Text = builder.ToString()
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As EventArgs)
        LoadResults()
    End Sub

    Private Sub ReportsButton_Click(sender As Object, e As EventArgs)
        ' The license check runs before any window is looked up or created; if the operation is
        ' blocked, a notice is shown and nothing opens.
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.ViewExistingReports, "Reports.OpenFromMobileResults") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If

        ' Lookup order is the cached field, then any undisposed FormReports in
        ' Application.OpenForms, and only then a new instance.
        If _reportsForm Is Nothing OrElse _reportsForm.IsDisposed Then
            _reportsForm = Nothing

            For Each openForm As Form In Application.OpenForms
                Dim existingReports As FormReports = TryCast(openForm, FormReports)
                If existingReports IsNot Nothing AndAlso Not existingReports.IsDisposed Then
                    _reportsForm = existingReports
                    Exit For
                End If
            Next

            If _reportsForm Is Nothing Then
                _reportsForm = New FormReports()
            End If
        End If

        ' A visible form is just raised. A hidden form with no owner is shown owned by this
        ' window, which lets FormClosed close it; otherwise it is shown keeping its existing
        ' owner.
        If _reportsForm.Visible Then
            _reportsForm.BringToFront()
            _reportsForm.Activate()
        ElseIf _reportsForm.Owner Is Nothing Then
            _reportsForm.Show(Me)
        Else
            _reportsForm.Show()
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' The percentage comes from the stored ScorePercentage when present, otherwise from correct
    ''' over total. For example, 17 correct of 20 gives 85, and 8.5 of 10 points prints as "8.5 / 10
    ''' (85%)".
    ''' </summary>
    Private Shared Function FormatScore(result As MobileGradingResultInboxRow) As String
        Dim percentage As Double
        If result.ScorePercentage.HasValue Then
            percentage = result.ScorePercentage.Value
        ElseIf result.TotalQuestions > 0 Then
            ' Multiplying by 100.0 makes the division floating-point, so 2 of 3 gives 66.67 rather
            ' than a truncated whole number.
            percentage = result.CorrectCount * 100.0 / result.TotalQuestions
        Else
            ' A result with no questions and no stored percentage shows 0% instead of dividing by
            ' zero.
            percentage = 0.0
        End If

        ' "0.##" keeps at most two decimals and drops trailing zeros, so 10 prints as "10" and
        ' 7.125 prints as "7.13".
        Return result.ObtainedScore.ToString("0.##", CultureInfo.CurrentCulture) & " / " &
               result.MaximumScore.ToString("0.##", CultureInfo.CurrentCulture) & " (" &
               percentage.ToString("0.##", CultureInfo.CurrentCulture) & "%)"
    End Function

    Private Shared Function FormatInteger(value As Long) As String
        Return value.ToString("N0", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' A null or blank input returns "[]". Valid JSON is re-serialized with indentation, and text
    ''' that fails to parse is returned trimmed but otherwise unchanged; exceptions other than
    ''' JsonException are not caught.
    ''' </summary>
    Private Shared Function FormatJson(rawJson As String) As String
        Dim json As String = If(rawJson, String.Empty).Trim()
        If json.Length = 0 Then
            Return "[]"
        End If

        Try
            Using document As JsonDocument = JsonDocument.Parse(json)
                Return JsonSerializer.Serialize(document.RootElement, New JsonSerializerOptions() With {.WriteIndented = True})
            End Using
        Catch ex As JsonException
            Return json
        End Try
    End Function
End Class
