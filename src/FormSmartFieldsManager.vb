' A dialog for editing a list of reserved words, each with a favorite flag, working on copies of
' the entries passed to the constructor. The constructor builds every control in code, wires the
' handlers and fills an owner-drawn list box whose row indexes match positions in the private
' entry list, so handlers read the selection straight from that list. Adding, deleting or toggling
' sets a changed flag. Save, Draw on page and the close prompt all go through CommitChanges, which
' clears the flag only when SmartFieldsStore accepts the list. Draw on page also returns the
' selected text through WordToDraw and closes with an OK result.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public NotInheritable Class FormSmartFieldsManager

    ''' <summary>
    ''' The list box holds these same objects in the same order, so a list index is always a valid
    ''' index here.
    ''' </summary>
    Private ReadOnly _entries As New List(Of SmartFieldEntry)
    ''' <summary>
    ''' Loaded once and shared by the favorite button and every favorite row; it is Nothing when the
    ''' file is missing or unreadable, and rows then fall back to a text glyph.
    ''' </summary>
    Private ReadOnly _starImage As Image
    ''' <summary>
    ''' True after any add, delete or toggle until a save succeeds; it drives the close prompt and
    ''' decides whether Draw on page saves first.
    ''' </summary>
    Private _changed As Boolean
    ''' <summary>
    ''' Assigned only in DrawAndClose, immediately before the dialog closes with OK.
    ''' </summary>
    Public Property WordToDraw As String = String.Empty

    Public Sub New(entries As IEnumerable(Of SmartFieldEntry))
        Text = "Smart Fields - Reserved Words"
        Name = "FormSmartFieldsManager"
        Font = New Font("Segoe UI", 9.0F)
        ClientSize = New Size(635, 535)
        MinimumSize = New Size(525, 440)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = False
        BackColor = Color.WhiteSmoke
        RightToLeft = RightToLeft.No
        ShowIcon = False

        ' Each entry is copied, so toggling favorites never touches the caller's objects, and
        ' edits are discarded if the dialog closes without saving; Nothing items are skipped, but
        ' the sequence itself must not be Nothing.
        For Each entry In entries
            If entry IsNot Nothing Then _entries.Add(New SmartFieldEntry With {.Text = entry.Text, .Favorite = entry.Favorite})
        Next

        _starImage = LoadStarImage()

        Dim listLabel = New Label With {.Name = "LabelSmartFieldWord", .Text = "Reserved word / text", .Location = New Point(15, 12), .Size = New Size(290, 24), .ForeColor = Color.FromArgb(52, 52, 52)}
        _wordInput = New TextBox With {.Name = "TextBoxSmartFieldWord", .Location = New Point(15, 40), .Size = New Size(475, 30), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .MaxLength = 250, .RightToLeft = RightToLeft.No}
        _addButton = New Button With {.Name = "ButtonSmartFieldAdd", .Text = "Add", .Location = New Point(500, 38), .Size = New Size(120, 33), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Rows are painted by DrawWordRow; the 36-pixel height fits the 21-pixel star drawn 7
        ' pixels below the row top.
        _wordsList = New ListBox With {.Name = "ListBoxSmartFieldWords", .DrawMode = DrawMode.OwnerDrawFixed, .ItemHeight = 36, .IntegralHeight = False, .Location = New Point(15, 88), .Size = New Size(605, 369), .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, .BorderStyle = BorderStyle.FixedSingle, .Font = New Font("Segoe UI", 10.0F)}
        _deleteButton = New Button With {.Name = "ButtonSmartFieldDelete", .Text = "Delete selected", .Location = New Point(15, 472), .Size = New Size(120, 36), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        _favoriteButton = New Button With {.Name = "ButtonSmartFieldFavorite", .Text = "Favorite", .Location = New Point(146, 472), .Size = New Size(140, 36), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left, .TextImageRelation = TextImageRelation.ImageBeforeText, .ImageAlign = ContentAlignment.MiddleLeft}
        If _starImage IsNot Nothing Then _favoriteButton.Image = _starImage
        _saveButton = New Button With {.Name = "ButtonSmartFieldSave", .Text = "Save", .Location = New Point(372, 472), .Size = New Size(112, 36), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        _drawButton = New Button With {.Name = "ButtonSmartFieldDraw", .Text = "Draw on page", .Location = New Point(496, 472), .Size = New Size(124, 36), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

        Controls.AddRange(New Control() {listLabel, _wordInput, _addButton, _wordsList, _deleteButton, _favoriteButton, _saveButton, _drawButton})
        AddHandler _wordsList.DrawItem, AddressOf DrawWordRow
        AddHandler _wordsList.SelectedIndexChanged, AddressOf UpdateButtons
        AddHandler _addButton.Click, AddressOf AddWord
        AddHandler _deleteButton.Click, AddressOf DeleteWord
        AddHandler _favoriteButton.Click, AddressOf ToggleFavorite
        AddHandler _saveButton.Click, AddressOf SaveAndClose
        AddHandler _drawButton.Click, AddressOf DrawAndClose
        ' FormClosing also runs for the Close calls made by the Save and Draw buttons;
        ' ConfirmClose lets those through because they set DialogResult first.
        AddHandler FormClosing, AddressOf ConfirmClose
        ' Pressing Enter in the text box triggers Add.
        AcceptButton = _addButton
        OMRLanguageBridge.ApplyLanguage(Me)
        ' The favorite caption is computed in code from the selection, so it is recomputed through
        ' UpdateButtons whenever the language changes.
        AddHandler OMRLanguageBridge.LanguageChanged, AddressOf SmartFieldsLanguageChanged
        ' With the default argument of -1, the first row is selected if any exist.
        RefreshWords()
    End Sub

    ''' <summary>
    ''' The Bitmap copy lets the image loaded from the file be disposed, so the file is not held
    ''' open; any load error yields Nothing.
    ''' </summary>
    Private Shared Function LoadStarImage() As Image
        Dim iconPath = IO.Path.Combine(AppContext.BaseDirectory, "Icons", "star.png")
        If Not IO.File.Exists(iconPath) Then Return Nothing
        Try
            Using loaded = Image.FromFile(iconPath)
                Return New Bitmap(loaded)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub SmartFieldsLanguageChanged(sender As Object, e As EventArgs)
        ' The event can arrive after the form is gone, and its controls must not be touched then.
        If IsDisposed OrElse Disposing Then Exit Sub
        UpdateButtons(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Function L(key As String, fallback As String) As String
        Return OMRLanguageBridge.T("FormSmartFieldsManager." & key, fallback)
    End Function

    Private Shared ReadOnly Property DialogCaption As String
        Get
            Return OMRLanguageBridge.T("SmartFieldsCommon.DialogTitle", "Smart Fields")
        End Get
    End Property

    ''' <summary>
    ''' The requested index is clamped: with 3 rows, 5 selects index 2 and -1 selects index 0. An
    ''' empty list leaves nothing selected.
    ''' </summary>
    Private Sub RefreshWords(Optional selected As Integer = -1)
        _wordsList.BeginUpdate()
        Try
            _wordsList.Items.Clear()
            For Each entry In _entries
                _wordsList.Items.Add(entry)
            Next
        Finally
            _wordsList.EndUpdate()
        End Try
        ' Setting SelectedIndex may already raise UpdateButtons; the explicit call below also
        ' covers an empty list, where no selection change fires.
        If _wordsList.Items.Count > 0 Then _wordsList.SelectedIndex = Math.Max(0, Math.Min(selected, _wordsList.Items.Count - 1))
        UpdateButtons(Nothing, EventArgs.Empty)
    End Sub

    Private Function SelectedWord() As SmartFieldEntry
        Dim index = _wordsList.SelectedIndex
        ' SelectedIndex is -1 when nothing is selected, which returns Nothing.
        Return If(index >= 0 AndAlso index < _entries.Count, _entries(index), Nothing)
    End Function

    Private Sub UpdateButtons(sender As Object, e As EventArgs)
        Dim selected = SelectedWord()
        _deleteButton.Enabled = selected IsNot Nothing
        _favoriteButton.Enabled = selected IsNot Nothing
        _drawButton.Enabled = selected IsNot Nothing
        _favoriteButton.Text = If(selected IsNot Nothing AndAlso selected.Favorite, L("ButtonSmartFieldFavoriteRemove", "Remove favorite"), L("ButtonSmartFieldFavoriteAdd", "Add favorite"))
    End Sub

    Private Sub DrawWordRow(sender As Object, e As DrawItemEventArgs)
        ' DrawItem can arrive with index -1, for example when the list is empty.
        If e.Index < 0 OrElse e.Index >= _entries.Count Then Exit Sub

        Dim entry = _entries(e.Index)
        ' Even rows get the lighter fill and odd rows the darker one, giving banded rows.
        Dim fill = If(e.Index Mod 2 = 0, Color.FromArgb(255, 209, 150), Color.FromArgb(238, 164, 74))
        Using brush As New SolidBrush(fill)
            e.Graphics.FillRectangle(brush, e.Bounds)
        End Using
        If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
            Using pen As New Pen(Color.FromArgb(86, 47, 11), 2.0F)
                Dim selectionRectangle = e.Bounds
                ' Shrinking by one pixel keeps the 2-pixel pen inside the row, so the next row's
                ' fill does not paint over it.
                selectionRectangle.Inflate(-1, -1)
                e.Graphics.DrawRectangle(pen, selectionRectangle)
            End Using
        End If

        ' Text runs from Left+12 to Right-45, clear of the star at Right-32 to Right-11; Math.Max
        ' keeps the width at 10 or more on very narrow lists.
        Dim textRectangle = New Rectangle(e.Bounds.Left + 12, e.Bounds.Top + 2, Math.Max(10, e.Bounds.Width - 57), e.Bounds.Height - 4)
        TextRenderer.DrawText(e.Graphics, entry.Text, _wordsList.Font, textRectangle, Color.FromArgb(30, 30, 30), TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)

        If entry.Favorite Then
            Dim starRectangle = New Rectangle(e.Bounds.Right - 32, e.Bounds.Top + 7, 21, 21)
            If _starImage IsNot Nothing Then
                e.Graphics.DrawImage(_starImage, starRectangle)
            Else
                TextRenderer.DrawText(e.Graphics, "★", _wordsList.Font, starRectangle, Color.Goldenrod)
            End If
        End If
    End Sub

    Private Sub AddWord(sender As Object, e As EventArgs)
        ' Line breaks become spaces, so "a" CR LF "b" becomes "a  b" with two spaces.
        Dim text = _wordInput.Text.Trim().Replace(vbCr, " ").Replace(vbLf, " ")
        If text.Length = 0 Then
            MessageBox.Show(Me, L("MsgEnterWord", "Enter the reserved word or text first."), DialogCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The duplicate check ignores case, so "Name" blocks adding "NAME".
        If _entries.Exists(Function(item) String.Equals(item.Text, text, StringComparison.OrdinalIgnoreCase)) Then
            MessageBox.Show(Me, L("MsgDuplicateWord", "This text is already in the list."), DialogCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        _entries.Add(New SmartFieldEntry With {.Text = text, .Favorite = False})
        _changed = True
        ' Selects the newly appended last row.
        RefreshWords(_entries.Count - 1)
        _wordInput.Clear()
        _wordInput.Focus()
    End Sub

    Private Sub DeleteWord(sender As Object, e As EventArgs)
        Dim index = _wordsList.SelectedIndex
        If index < 0 OrElse index >= _entries.Count Then Exit Sub
        ' Only an explicit Yes deletes.
        If MessageBox.Show(Me, L("MsgDeleteWordQuestion", "Delete the selected word from the saved list?") & Environment.NewLine & L("MsgDeleteWordNote", "Previously placed text remains on the page."), DialogCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        _entries.RemoveAt(index)
        _changed = True
        ' Reusing the deleted index selects the row that moved into that slot, or the new last row
        ' when the last one was removed.
        RefreshWords(index)
    End Sub

    Private Sub ToggleFavorite(sender As Object, e As EventArgs)
        Dim selected = SelectedWord()
        If selected Is Nothing Then Exit Sub
        ' The 20-favorite cap is checked only when turning a favorite on; removing one is always
        ' allowed.
        If Not selected.Favorite AndAlso _entries.FindAll(Function(entry) entry.Favorite).Count >= 20 Then
            MessageBox.Show(Me, L("MsgMaxFavorites", "The quick-access list can contain at most 20 favorites."), DialogCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        selected.Favorite = Not selected.Favorite
        _changed = True
        ' The order is unchanged, so a repaint is enough to show or hide the star.
        _wordsList.Invalidate()
        UpdateButtons(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The flag is cleared only on success; on failure the exception message is shown and False
    ''' keeps every caller's dialog open.
    ''' </summary>
    Private Function CommitChanges() As Boolean
        Try
            SmartFieldsStore.SaveEntries(_entries)
            _changed = False
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, L("MsgSaveFailed", "Could not save SmartFields.json:") & Environment.NewLine & ex.Message, DialogCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub SaveAndClose(sender As Object, e As EventArgs)
        If Not CommitChanges() Then Exit Sub
        ' DialogResult is set before Close so ConfirmClose skips the save prompt.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub DrawAndClose(sender As Object, e As EventArgs)
        Dim selected = SelectedWord()
        If selected Is Nothing Then Exit Sub
        ' The list is written only when it has unsaved edits; a failed save aborts drawing.
        If _changed AndAlso Not CommitChanges() Then Exit Sub
        WordToDraw = selected.Text
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub ConfirmClose(sender As Object, e As FormClosingEventArgs)
        ' No prompt when nothing changed or when an OK path is closing the form.
        If Not _changed OrElse DialogResult = DialogResult.OK Then Exit Sub
        Dim answer = MessageBox.Show(Me, L("MsgSaveBeforeClose", "Save the reserved-word list before closing?"), DialogCaption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If answer = DialogResult.Cancel Then
            e.Cancel = True
        ElseIf answer = DialogResult.Yes Then
            ' If the save fails, closing is cancelled; if it succeeds, the result is OK. Answering
            ' No closes the dialog and drops the edits.
            If Not CommitChanges() Then e.Cancel = True Else DialogResult = DialogResult.OK
        End If
    End Sub
End Class
