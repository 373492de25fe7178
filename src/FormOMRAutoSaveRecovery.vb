' Shows autosave recovery snapshots in a modal dialog and lets the user either pick one to recover
' or delete one. The constructor copies the incoming snapshots into a private list, builds the
' layout and fills the list view. Choosing a row sets `_selectedSnapshot`, which turns the Recover
' and Delete buttons on or off. The caller reads the choice through `SelectedSnapshot` after the
' dialog closes with OK. A delete removes the snapshot through the service and drops the session
' marker when that was the session's last snapshot. It then rebuilds the rows, which clears the
' selection.
Partial Public Class FormOMRAutoSaveRecovery

    ' Snapshot collections keep the UI synchronized with deletes and recovery selection.
    Private ReadOnly _snapshots As List(Of OMRAutoSaveRecoverySnapshotInfo)

    ' The selected snapshot is returned to the caller after the modal dialog closes.
    Private _selectedSnapshot As OMRAutoSaveRecoverySnapshotInfo

    ''' <summary>
    ''' Cancel does not clear this value, so it names a snapshot to recover only when the dialog
    ''' returned OK.
    ''' </summary>
    Public ReadOnly Property SelectedSnapshot As OMRAutoSaveRecoverySnapshotInfo
        Get
            Return _selectedSnapshot
        End Get
    End Property

    ''' <summary>
    ''' A null argument gives an empty list, and entries with no `Package` are dropped. `ToList`
    ''' makes a private copy, so the removals done by Delete never touch the caller's collection.
    ''' </summary>
    Public Sub New(snapshots As IEnumerable(Of OMRAutoSaveRecoverySnapshotInfo))
        _snapshots = If(snapshots, New List(Of OMRAutoSaveRecoverySnapshotInfo)()) _
            .Where(Function(item) item IsNot Nothing AndAlso item.Package IsNot Nothing) _
            .ToList()
        ' The layout has to exist before population, because `PopulateSnapshotList` writes into
        ' `_listView` and `_thumbnailList` and enables or disables the buttons.
        InitializeRecoveryWindow()
        PopulateSnapshotList()
    End Sub

    ' Compose the recovery window with a compact list-driven layout.
    Private Sub InitializeRecoveryWindow()
        Text = OMRLanguageBridge.T("FormOMRAutoSaveRecovery.Text", "Recover Unsaved Work")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimumSize = New Size(760, 460)
        Size = New Size(980, 620)
        ShowInTaskbar = False
        MaximizeBox = False
        MinimizeBox = False

        ' The layout has three rows: a 72-pixel header, the list taking all remaining height, and
        ' a 52-pixel command bar.
        Dim rootLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(14),
            .BackColor = Color.FromArgb(248, 251, 255)
        }
        With rootLayout
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 72.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        End With

        Dim titlePanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent
        }
        Dim labelTitle As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 16.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(38, 62, 92),
            .Location = New Point(0, 0),
            .Text = OMRLanguageBridge.T("FormOMRAutoSaveRecovery.LabelTitle", "Recover Unsaved Work")
        }
        Dim labelHint As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(82, 94, 110),
            .Location = New Point(2, 36),
            .Text = OMRLanguageBridge.T("FormOMRAutoSaveRecovery.LabelHint", "A previous session ended unexpectedly. Select a snapshot to continue.")
        }
        ' The labels are placed at fixed points inside the panel, with the hint at y=36 so it sits
        ' under the 16-point bold title.
        titlePanel.Controls.Add(labelHint)
        titlePanel.Controls.Add(labelTitle)

        ConfigureListView()

        ' With right-to-left flow the first control added ends up rightmost, so Cancel is on the
        ' right, then Delete, then Recover on the far left.
        Dim commandPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(0, 8, 0, 0),
            .BackColor = Color.Transparent
        }
        ConfigureCommandButton(_buttonCancel, OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ButtonCancel", "Cancel"), 92)
        ConfigureCommandButton(_buttonDelete, OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ButtonDelete", "Delete"), 92)
        ConfigureCommandButton(_buttonRecover, OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ButtonRecover", "Recover"), 112)
        AddHandler _buttonCancel.Click, AddressOf ButtonCancel_Click
        AddHandler _buttonDelete.Click, AddressOf ButtonDelete_Click
        AddHandler _buttonRecover.Click, AddressOf ButtonRecover_Click
        commandPanel.Controls.Add(_buttonCancel)
        commandPanel.Controls.Add(_buttonDelete)
        commandPanel.Controls.Add(_buttonRecover)

        rootLayout.Controls.Add(titlePanel, 0, 0)
        rootLayout.Controls.Add(_listView, 0, 1)
        rootLayout.Controls.Add(commandPanel, 0, 2)
        Controls.Add(rootLayout)
        ' Enter maps to Recover and Escape to Cancel. Recover returns without doing anything while
        ' nothing is selected.
        AcceptButton = _buttonRecover
        CancelButton = _buttonCancel
    End Sub

    ' Configure the snapshot list with detailed recovery metadata.
    Private Sub ConfigureListView()
        ' Every preview is scaled to exactly 58x76, which fits inside the 76-pixel Preview column.
        _thumbnailList.ColorDepth = ColorDepth.Depth32Bit
        _thumbnailList.ImageSize = New Size(58, 76)
        _listView.Dock = DockStyle.Fill
        _listView.View = View.Details
        _listView.FullRowSelect = True
        _listView.GridLines = True
        ' Keeping the highlight when focus moves to a button shows the user which row Delete or
        ' Recover will act on.
        _listView.HideSelection = False
        ' With single selection, `SelectedItems(0)` is the only possible choice in the selection
        ' handler.
        _listView.MultiSelect = False
        _listView.Scrollable = True
        _listView.ShowGroups = False
        _listView.SmallImageList = _thumbnailList
        ' Column order matches the order in which sub-items are added below. The first column has
        ' empty text and shows only the row image.
        _listView.Columns.Add(OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ColumnPreview", "Preview"), 76, HorizontalAlignment.Center)
        _listView.Columns.Add(OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ColumnTemplate", "Template"), 250, HorizontalAlignment.Left)
        _listView.Columns.Add(OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ColumnDocument", "Document"), 190, HorizontalAlignment.Left)
        _listView.Columns.Add(OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ColumnSavedAt", "Saved At"), 180, HorizontalAlignment.Left)
        _listView.Columns.Add(OMRLanguageBridge.T("FormOMRAutoSaveRecovery.ColumnProjectGroup", "Project Group"), 140, HorizontalAlignment.Left)
        AddHandler _listView.SelectedIndexChanged, AddressOf ListView_SelectedIndexChanged
        AddHandler _listView.DoubleClick, AddressOf ListView_DoubleClick
    End Sub

    ' Fill the snapshot table from the current backing list.
    Private Sub PopulateSnapshotList()
        ' `EndUpdate` and `UpdateCommandState` run in `Finally`, so drawing resumes and the
        ' buttons match the selection even if building a row throws.
        _listView.BeginUpdate()
        Try
            _listView.Items.Clear()
            _thumbnailList.Images.Clear()
            ' Every rebuild starts with no selection, so after a delete both commands stay off
            ' until the user picks another row.
            _selectedSnapshot = Nothing
            ' One fallback bitmap serves the whole pass. `AddPreviewImage` adds a copy of it for
            ' each row, and the original is disposed after the loop.
            Dim fallbackIcon As Image = SystemIcons.Application.ToBitmap()
            For Each snapshotInfo As OMRAutoSaveRecoverySnapshotInfo In _snapshots
                If snapshotInfo Is Nothing OrElse snapshotInfo.Package Is Nothing Then
                    Continue For
                End If

                Dim imageIndex As Integer = AddPreviewImage(snapshotInfo.ThumbnailPath, fallbackIcon)
                Dim snapshot As OMRAutoSaveRecoverySnapshot = snapshotInfo.Package
                ' The name comes from the snapshot, then from its template project, then from a
                ' fixed caption. For example, a snapshot name of "  " trims to empty, so the
                ' project's template name is used instead.
                Dim templateName As String = If(snapshot.TemplateName, String.Empty).Trim()
                If templateName.Length = 0 AndAlso snapshot.TemplateProject IsNot Nothing Then
                    templateName = If(snapshot.TemplateProject.TemplateName, String.Empty).Trim()
                End If
                If templateName.Length = 0 Then
                    templateName = "Untitled Template"
                End If
                Dim documentCaption As String = GetDocumentTypeCaption(snapshot.DocumentType)
                Dim projectCaption As String = GetProjectCaption(snapshot.ProjectId)

                Dim item As New ListViewItem(String.Empty, imageIndex)
                item.SubItems.Add(templateName)
                item.SubItems.Add(documentCaption)
                ' Saved times are shown in year-month-day order with a 24-hour clock, down to
                ' seconds.
                item.SubItems.Add(snapshot.SavedAtLocal.ToString("yyyy-MM-dd HH:mm:ss"))
                item.SubItems.Add(projectCaption)
                ' The row keeps the info object itself, so the selection handler can map a row
                ' back to it and Delete can remove it by reference.
                item.Tag = snapshotInfo
                _listView.Items.Add(item)
            Next

            fallbackIcon.Dispose()
        Finally
            _listView.EndUpdate()
            UpdateCommandState()
        End Try
    End Sub

    ' Register a saved thumbnail or a fallback icon for the list view.
    Private Function AddPreviewImage(thumbnailPath As String, fallbackIcon As Image) As Integer
        Try
            If Not String.IsNullOrWhiteSpace(thumbnailPath) AndAlso System.IO.File.Exists(thumbnailPath) Then
                Using sourceImage As Image = Image.FromFile(thumbnailPath)
                    ' The image is stretched to the list's image size whatever its aspect ratio. A
                    ' separate copy goes into the image list so that both temporary images can be
                    ' disposed, which also releases the file lock that `Image.FromFile` holds.
                    Using normalizedImage As New Bitmap(sourceImage, _thumbnailList.ImageSize)
                        _thumbnailList.Images.Add(New Bitmap(normalizedImage))
                    End Using
                End Using
                Return _thumbnailList.Images.Count - 1
            End If
        Catch
        End Try

        _thumbnailList.Images.Add(New Bitmap(fallbackIcon))
        Return _thumbnailList.Images.Count - 1
    End Function

    ' Track the selected snapshot and refresh the command state.
    Private Sub ListView_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _listView.SelectedItems.Count = 0 Then
            _selectedSnapshot = Nothing
        Else
            ' If the tag is not a snapshot info, the cast yields Nothing and both commands are
            ' disabled.
            _selectedSnapshot = TryCast(_listView.SelectedItems.Item(0).Tag, OMRAutoSaveRecoverySnapshotInfo)
        End If
        UpdateCommandState()
    End Sub

    ' Recover the selected snapshot immediately on double-click.
    Private Sub ListView_DoubleClick(sender As Object, e As EventArgs)
        If _selectedSnapshot Is Nothing Then
            Return
        End If

        ' Double-click takes the same path as the Recover button, including its DialogResult and
        ' close.
        ButtonRecover_Click(sender, e)
    End Sub

    ' Accept the selected snapshot for recovery.
    Private Sub ButtonRecover_Click(sender As Object, e As EventArgs)
        If _selectedSnapshot Is Nothing Then
            Return
        End If

        ' Setting DialogResult is what makes the caller see OK; `Close` then ends the modal loop.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ' Delete the selected snapshot after confirmation.
    Private Sub ButtonDelete_Click(sender As Object, e As EventArgs)
        If _selectedSnapshot Is Nothing Then
            Return
        End If

        ' "No" is the default button, so pressing Enter on the prompt does not delete.
        Dim confirm = MessageBox.Show(
            Me,
            OMRMessageBoxText.T("M016", "Delete the selected recovery snapshot?"),
            OMRMessageBoxText.T("M017", "Delete Recovery Snapshot"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)
        If confirm <> System.Windows.Forms.DialogResult.Yes Then
            Return
        End If

        OMRAutoSaveRecoveryService.DeleteSnapshot(_selectedSnapshot)
        ' The session id is read from the in-memory object, so it is still available after the
        ' service has deleted the snapshot.
        Dim sessionId As String = If(_selectedSnapshot.Package Is Nothing, String.Empty, _selectedSnapshot.Package.SessionId)
        _snapshots.Remove(_selectedSnapshot)
        ' The service is asked for its current snapshot list, matching the session id without
        ' regard to case. For example, if session "abc" had two snapshots, deleting one keeps the
        ' marker, and deleting the second removes it. A blank id never removes a marker.
        Dim sessionRemoved As Boolean = Not String.IsNullOrWhiteSpace(sessionId) _
            AndAlso Not OMRAutoSaveRecoveryService.GetAvailableSnapshots().Any(
                Function(item) item IsNot Nothing _
                    AndAlso item.Package IsNot Nothing _
                    AndAlso String.Equals(item.Package.SessionId, sessionId, StringComparison.OrdinalIgnoreCase))
        If sessionRemoved Then
            OMRAutoSaveRecoveryService.DeleteSessionMarker(sessionId)
        End If
        ' The rows are rebuilt from the trimmed private list, which also clears the selection and
        ' disables the commands.
        PopulateSnapshotList()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs)
        ' The stored selection is left unchanged. Only the DialogResult tells the caller that
        ' nothing was chosen.
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub UpdateCommandState()
        ' Recover and Delete share one rule: they are enabled exactly when a snapshot is selected.
        Dim commandsEnabled As Boolean = _selectedSnapshot IsNot Nothing
        _buttonRecover.Enabled = commandsEnabled
        _buttonDelete.Enabled = commandsEnabled
    End Sub

    Private Sub ConfigureCommandButton(button As Button, caption As String, width As Integer)
        button.AutoSize = False
        button.Width = width
        button.Height = 34
        button.Text = caption
        ' The 6-pixel left margin spaces the buttons within the right-to-left flow.
        button.Margin = New Padding(6, 0, 0, 0)
        button.UseVisualStyleBackColor = True
        button.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Blank ids show "Unassigned", and longer ids are trimmed and cut to 8 characters. For
    ''' example, " 1234567890 " shows as "12345678".
    ''' </summary>
    Private Shared Function GetProjectCaption(projectId As String) As String
        If String.IsNullOrWhiteSpace(projectId) Then
            Return "Unassigned"
        End If

        Dim normalized As String = projectId.Trim()
        If normalized.Length > 8 Then
            Return normalized.Substring(0, 8)
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Every value except `QuestionPaper`, including values this method does not recognize, is
    ''' shown as a bubble answer sheet.
    ''' </summary>
    Private Shared Function GetDocumentTypeCaption(documentType As OMRTemplateDocumentType) As String
        If documentType = OMRTemplateDocumentType.QuestionPaper Then
            Return "Question Paper"
        End If

        Return "Bubble Answer Sheet"
    End Function

End Class
