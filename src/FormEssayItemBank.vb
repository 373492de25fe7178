''' <summary>
''' Shows the reusable essay items for one subject in a grid. It works in either a read-only browse
''' mode or a selection mode with a checkbox column. Items are loaded from OMREssayItemStore when
''' the form is first shown, not in the constructor. In selection mode, the insert button copies the
''' checked rows' items into SelectedEssayItems and closes with DialogResult.OK, so callers should
''' read that list only after that result. The delete-all button appears in both modes and, after
''' confirmation, removes stored items for every subject. The grid, the items list and the mode flag
''' are constructor locals shared by the handlers through closures.
''' </summary>
Public NotInheritable Class FormEssayItemBank
    Inherits Form

    ''' <summary>
    ''' This one list instance is kept for the form's life; the insert handler clears and refills
    ''' it, and the delete handler clears it.
    ''' </summary>
    Private _SelectedEssayItems As New List(Of OMREssayItemStore.EssayItem)()

    ''' <summary>
    ''' Returns the field's own list, so any change a caller makes shows up here.
    ''' </summary>
    Public ReadOnly Property SelectedEssayItems As List(Of OMREssayItemStore.EssayItem)
        Get
            Return _SelectedEssayItems
        End Get
    End Property

    ''' <summary>
    ''' The selectionMode argument decides whether the form has the checkbox column, the insert
    ''' button and row Tags, and whether the grid can be edited; subjectUid is used only when
    ''' loading in Shown.
    ''' </summary>
    Public Sub New(subjectUid As String, Optional selectionMode As Boolean = False)
        Name = "FormEssayItemBank"
        Text = "Essay Item Bank"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(900, 570)
        MinimumSize = New Size(600, 400)

        ' The grid is editable only in selection mode so the checkboxes can be toggled; the lines
        ' further down then lock the three data columns, which leaves Choose as the only editable
        ' column.
        Dim grid As New DataGridView() With {
            .Name = "GridEssayItems",
            .Dock = DockStyle.Fill,
            .ReadOnly = Not selectionMode,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells,
            .RowHeadersVisible = False
        }
        If selectionMode Then
            ' The column is added before the others, so it is the first cell, matching the leading
            ' False in the Rows.Add call for selection mode.
            grid.Columns.Add(New DataGridViewCheckBoxColumn() With {
                .Name = "Choose",
                .HeaderText = "Select",
                .Width = 60
            })
        End If
        grid.Columns.Add("Essay", "Essay prompt")
        grid.Columns.Add("Model", "Optional model answer")
        grid.Columns.Add("Score", "Max score")
        grid.Columns("Essay").Width = 340
        grid.Columns("Model").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        grid.Columns("Score").Width = 90
        If selectionMode Then
            grid.Columns("Essay").ReadOnly = True
            grid.Columns("Model").ReadOnly = True
            grid.Columns("Score").ReadOnly = True
        End If
        For Each column As DataGridViewColumn In grid.Columns
            column.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        Next

        Dim items As New List(Of OMREssayItemStore.EssayItem)()
        Dim labelHelp As New Label() With {
            .Name = If(selectionMode, "LabelSelectionHelp", "LabelBrowseHelp"),
            .Dock = DockStyle.Top,
            .Height = 54,
            .Padding = New Padding(10),
            .Text = "Reusable essay items for the selected subject." & Environment.NewLine &
                    If(selectionMode, "Select essay items to add to the final Question Bank question.", "Import JSON to add reusable items.")
        }
        Dim buttonClose As Button = New Button() With {.Name = "ButtonClose", .Text = "Close", .Dock = DockStyle.Bottom, .Height = 38}
        ' This button closes without setting DialogResult, so it is not read as an OK.
        AddHandler buttonClose.Click, Sub(sender, e) Close()
        If selectionMode Then
            Dim buttonInsertSelected As Button = New Button() With {.Name = "ButtonInsertSelected", .Text = "Insert Selected", .Dock = DockStyle.Bottom, .Height = 38}
            AddHandler buttonInsertSelected.Click, Sub()
                ' Commits a checkbox that is still being edited; without this, the last click
                ' might not be in the cell's Value yet.
                grid.EndEdit()
                SelectedEssayItems.Clear()
                For rowIndex As Integer = 0 To grid.Rows.Count - 1
                    ' Each row's Tag holds the essay item it was built from, so sorting the
                    ' grid does not change which item a row returns.
                    Dim isSelected As Boolean = Convert.ToBoolean(If(grid.Rows(rowIndex).Cells("Choose").Value, False))
                    If isSelected Then SelectedEssayItems.Add(CType(grid.Rows(rowIndex).Tag, OMREssayItemStore.EssayItem))
                Next
                ' An empty selection keeps the dialog open with an empty list. For example,
                ' checking rows 0 and 2 of three gives two items, in grid order.
                If SelectedEssayItems.Count = 0 Then
                    MessageBox.Show(Me, OMRLanguageBridge.T("FormEssayItemBank.SelectAtLeastOne", "Select at least one essay item."), OMRLanguageBridge.T("FormEssayItemBank.MessageTitle", "Essay Items"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                DialogResult = DialogResult.OK
                Close()
            End Sub
            Controls.Add(buttonInsertSelected)
        End If
        Dim buttonDeleteAllEssayItems As Button = New Button() With {
            .Name = "ButtonDeleteAllEssayItems",
            .Text = "Delete All Essay Items",
            .Dock = DockStyle.Bottom,
            .Height = 38,
            .ForeColor = Color.FromArgb(155, 32, 32)
        }
        AddHandler buttonDeleteAllEssayItems.Click, Sub()
            Dim caption As String = OMRLanguageBridge.T("FormEssayItemBank.ButtonDeleteAllEssayItems", "Delete All Essay Items")
            Try
                ' The count covers all subjects; at zero the user gets a notice and no
                ' confirmation is asked.
                Dim totalItems As Long = OMREssayItemStore.CountAllItems()
                If totalItems = 0 Then
                    MessageBox.Show(Me, OMRLanguageBridge.T("FormEssayItemBank.NoEssayItemsToDelete", "The Essay Item Bank is already empty."), caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' In the translated text, {0} receives the total and {1} a line break, so
                ' translations must keep both placeholders.
                Dim message As String = String.Format(
                    Globalization.CultureInfo.CurrentCulture,
                    OMRLanguageBridge.T(
                        "FormEssayItemBank.ConfirmDeleteAllEssayItems",
                        "Delete ALL {0} reusable essay items from ALL subjects?{1}This includes imported JSON essay items and manually saved essay items.{1}Final questions and their grades will NOT be deleted.{1}A verified database backup will be made first.{1}This action cannot be undone from the editor."
                    ),
                    totalItems,
                    Environment.NewLine
                )
                ' Button2 (No) is the default, so pressing Enter does not delete.
                Dim answer As DialogResult = MessageBox.Show(Me, message, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
                If answer <> DialogResult.Yes Then Return

                ' The local clearing below runs only if DeleteAllItems returns; if it throws, the
                ' Catch shows the message and the grid and lists stay as they were.
                Dim receipt As OMREssayItemStore.BulkItemDeletionReceipt = OMREssayItemStore.DeleteAllItems()
                items.Clear()
                SelectedEssayItems.Clear()
                ' Clears every row because the store delete covers all subjects, not just the one
                ' shown here.
                grid.Rows.Clear()
                Dim completedMessage As String = String.Format(
                    Globalization.CultureInfo.CurrentCulture,
                    OMRLanguageBridge.T("FormEssayItemBank.AllEssayItemsDeleted", "Deleted {0} reusable essay items. Backup: {1}"),
                    receipt.Count,
                    receipt.BackupPath
                )
                MessageBox.Show(Me, completedMessage, caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub
        Controls.Add(buttonDeleteAllEssayItems)
        Controls.Add(grid)
        Controls.Add(buttonClose)
        Controls.Add(labelHelp)
        OMRLanguageBridge.ApplyLanguage(Me)
        ' Loading waits until the form is shown, so errors appear over a visible window. If the
        ' loop throws partway, the rows already added stay in the grid.
        AddHandler Shown, Sub()
            Try
                ' This reassigns the captured local, so the delete handler sees the loaded
                ' list. Until Shown runs, items is empty and the grid has no rows.
                items = OMREssayItemStore.GetItems(subjectUid)
                For Each item As OMREssayItemStore.EssayItem In items
                    If selectionMode Then
                        ' Only selection-mode rows get a Tag; browse rows need none, because the
                        ' insert handler that reads Tag exists only in selection mode.
                        Dim addedRowIndex As Integer = grid.Rows.Add(False, item.Text, item.ModelAnswer, item.MaxScore)
                        grid.Rows(addedRowIndex).Tag = item
                    Else
                        grid.Rows.Add(item.Text, item.ModelAnswer, item.MaxScore)
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, OMRLanguageBridge.T("FormEssayItemBank.Text", "Essay Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub
    End Sub

End Class
