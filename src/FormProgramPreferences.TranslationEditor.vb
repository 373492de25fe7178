' Builds and runs two parts of the preferences form: a translation editor on the Language tab and
' an Updates tab that is built once, on demand. RefreshTranslationRows fills the editor from the
' merged EN and selected-language INI files. Selecting a row opens an input box, and each edit is
' stored in _pendingTranslations under its "Section.Key" name and enables the save button.
' SaveTranslationChanges writes those edits into the file held in _selectedLanguageFilePath,
' reloads the language and reapplies it to every open form. Changing the language combo discards
' pending edits, recomputes that path and reapplies the language to this form and to one other
' form.
Imports System.IO
Imports System.Text

Partial Public Class FormProgramPreferences
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Gets the fully qualified path of the language file associated with the current selection.
    ''' </summary>
    ''' <returns>A string containing the file path if a valid language is selected and the file exists. Returns an empty string if the selection is invalid or the file cannot be found.</returns>
    Private Function GetSelectedLanguageFilePath() As String
        ' With no selection there is no file to edit, so an empty path is returned and saving is
        ' later refused.
        If ComboBoxLanguage.SelectedItem Is Nothing Then
            Return String.Empty
        End If

        Dim selectedLanguage As String = ComboBoxLanguage.SelectedItem.ToString().Trim()

        If String.IsNullOrWhiteSpace(selectedLanguage) Then
            Return String.Empty
        End If

        Dim languageDirectory As String = OMRLanguageBridge.LanguageFolderPath
        ' The path returned by EnsureEditableLanguageCopy, not the base language folder, is the
        ' file that SaveTranslationChanges writes to.
        Dim selectedFilePath As String = OMRUserStorage.EnsureEditableLanguageCopy(selectedLanguage)

        ' A path that does not exist on disk is reported as empty, so SaveTranslationChanges shows
        ' its "file does not exist" message instead of writing.
        If Not File.Exists(selectedFilePath) Then
            Return String.Empty
        End If

        Return selectedFilePath
    End Function

    ''' <summary>
    ''' Gets the file path for the currently selected language.
    ''' </summary>
    Public ReadOnly Property SelectedLanguageFilePath As String
        Get
            ' This cached value is recomputed only when the language selection changes, not on
            ' each read, and stays empty until the first change.
            Return _selectedLanguageFilePath
        End Get
    End Property

    ''' <summary>
    ''' Applies the newly selected language to this form and to the owner form.
    ''' </summary>
    Private Sub ComboBoxLanguage_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Keys are the same in every language, so edits left over from the previous language would
        ' otherwise be saved into the newly selected file.
        _pendingTranslations.Clear()
        ' The path is captured before reloading so that a later save targets the newly selected
        ' language's file.
        _selectedLanguageFilePath = GetSelectedLanguageFilePath()

        If ComboBoxLanguage.SelectedItem IsNot Nothing Then
            Dim selectedLanguage As String = ComboBoxLanguage.SelectedItem.ToString().Trim()

            ' The selection is saved and loaded before any refresh below, because the refreshed
            ' captions come from the loaded translations.
            OMRLanguageBridge.SaveSelectedLanguage(selectedLanguage)
            OMRLanguageBridge.Load(selectedLanguage)
            ' The rows are re-read from the INI files; this also clears pending edits again and
            ' disables the save button.
            RefreshTranslationRows()
            OMRLanguageBridge.ApplyLanguage(Me)
            RefreshTranslationEditorChrome()
            RefreshAboutTabLanguage()
            RefreshUpdatesTabLanguage()
            RefreshMobileTabLanguage()
            RefreshSubscriptionTabLanguage()
            RefreshDatabaseMaintenanceLanguage()

            ' The owner form is preferred; otherwise the first other form in Application.OpenForms
            ' is used. Only that one form is updated here, whereas a save updates every open form.
            Dim targetForm As Form = Me.Owner

            If targetForm Is Nothing Then
                For Each openForm As Form In Application.OpenForms
                    If Not Object.ReferenceEquals(openForm, Me) Then
                        targetForm = openForm
                        Exit For
                    End If
                Next
            End If

            If targetForm IsNot Nothing Then
                OMRLanguageBridge.ApplyLanguage(targetForm)
                ' This runs after ApplyLanguage so that any text left on these buttons is cleared
                ' again and they stay icon-only.
                ClearIconOnlyButtonTexts(targetForm)
                RefreshLocalizedToolTips(targetForm)
            End If
        End If
    End Sub

    ''' <summary>
    ''' ClearIconOnlyButtonTexts
    ''' </summary>
    Private Sub ClearIconOnlyButtonTexts(targetForm As Form)
        ' Controls.Find with True also searches nested containers. A name that is not found gives
        ' an empty array and is skipped, and every control with a matching name is cleared.
        Dim iconOnlyButtonNames() As String = {"ButtonProgramPreferences", "ButtonReports"}

        For Each buttonName In iconOnlyButtonNames
            Dim matches() As Control = targetForm.Controls.Find(buttonName, True)

            For Each control In matches
                control.Text = String.Empty
            Next
        Next
    End Sub
    ''' <summary>
    ''' RefreshLocalizedToolTips
    ''' </summary>
    Private Sub RefreshLocalizedToolTips(targetForm As Form)
        Try
            ' The method is looked up by name on the form's runtime type, public or not, and is
            ' invoked only when it takes no parameters. Lookup failures, such as an ambiguous
            ' overload, and exceptions from the invoked method land in the Catch and are ignored.
            Dim methodInfo = targetForm.GetType().GetMethod("ApplyLocalizedToolTips", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)

            If methodInfo IsNot Nothing AndAlso methodInfo.GetParameters().Length = 0 Then
                methodInfo.Invoke(targetForm, Nothing)
            End If
        Catch ex As Exception
            ' ignore tooltip refresh failures after language changes
        End Try
    End Sub

    ''' <summary>
    ''' Creates the interactive language translation list displayed on the Language tab.
    ''' </summary>
    Private Sub InitializeTranslationEditor()
        ' Layout is suspended while the panel is reshaped; the Finally block resumes it even if a
        ' step throws.
        TableLayoutPanel4.SuspendLayout()

        Try
            ' Row 0 is a fixed 48 px band for the language combo and the save button, and row 1
            ' takes the remaining height for the list.
            TableLayoutPanel4.RowCount = 2
            TableLayoutPanel4.RowStyles.Clear()
            TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
            TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            TableLayoutPanel4.Padding = New Padding(0)
            TableLayoutPanel4.Margin = New Padding(0)
            ComboBoxLanguage.Margin = New Padding(3, 3, 3, 3)

            _translationList.Name = "ListViewLanguageTranslations"
            _translationList.View = View.Details
            _translationList.FullRowSelect = True
            _translationList.MultiSelect = False
            _translationList.HideSelection = False
            _translationList.GridLines = True
            _translationList.RightToLeft = RightToLeft.No
            _translationList.RightToLeftLayout = False
            _translationList.UseCompatibleStateImageBehavior = False
            _translationList.Dock = DockStyle.Fill
            _translationList.Margin = New Padding(3, 0, 3, 3)
            ' These header texts are defaults only; RefreshTranslationEditorChrome replaces them
            ' with translated captions.
            _translationList.Columns.Add("English text", 320)
            _translationList.Columns.Add("Selected language", 320)

            ' Selecting a row is what opens the edit dialog, so TranslationRowSelected must ignore
            ' the selection changes caused by repopulating the list.
            AddHandler _translationList.SelectedIndexChanged, AddressOf TranslationRowSelected
            AddHandler _translationList.Resize, AddressOf ResizeTranslationColumns
            TableLayoutPanel4.Controls.Add(_translationList, 0, 1)
            TableLayoutPanel4.SetColumnSpan(_translationList, 4)

            _saveTranslationsButton.Name = "ButtonSaveTranslationChanges"
            _saveTranslationsButton.Text = "Save translations"
            _saveTranslationsButton.Dock = DockStyle.Fill
            _saveTranslationsButton.Margin = New Padding(3, 3, 3, 3)
            ' The button stays disabled until TranslationRowSelected records at least one changed
            ' translation.
            _saveTranslationsButton.Enabled = False
            AddHandler _saveTranslationsButton.Click, AddressOf SaveTranslationChanges
            TableLayoutPanel4.Controls.Add(_saveTranslationsButton, 1, 0)
            TableLayoutPanel4.SetColumnSpan(_saveTranslationsButton, 1)
        Finally
            TableLayoutPanel4.ResumeLayout(True)
        End Try

        ' The captions are translated before the rows are filled; both read the language already
        ' loaded or selected.
        RefreshTranslationEditorChrome()
        RefreshTranslationRows()
    End Sub

    ''' <summary>
    ''' Applies translated captions to permanent translation editor controls after language changes.
    ''' </summary>
    Private Sub RefreshTranslationEditorChrome()
        ' The guard allows a call before the editor exists or after it is disposed, and the column
        ' count check protects the indexes 0 and 1.
        If _translationList IsNot Nothing AndAlso Not _translationList.IsDisposed AndAlso _translationList.Columns.Count >= 2 Then
            _translationList.Columns(0).Text = OMRLanguageBridge.GetTranslation("FormProgramPreferences.TranslationEnglishColumn", "English text")
            _translationList.Columns(1).Text = OMRLanguageBridge.GetTranslation("FormProgramPreferences.TranslationSelectedColumn", "Selected language")
        End If

        If _saveTranslationsButton IsNot Nothing AndAlso Not _saveTranslationsButton.IsDisposed Then
            _saveTranslationsButton.Text = OMRLanguageBridge.GetTranslation("FormProgramPreferences.ButtonSaveTranslationChanges", "Save translations")
        End If
    End Sub

    ''' <summary>
    ''' Keeps the translation list columns balanced whenever the visible area changes.
    ''' </summary>
    Private Sub ResizeTranslationColumns(sender As Object, e As EventArgs)
        ' Resizing is done only for the expected two-column layout.
        If _translationList.Columns.Count <> 2 Then
            Return
        End If

        ' Five pixels are kept back and the total never goes below 100. For example, a width of
        ' 646 gives 641, split into 320 and 321, because the second column takes the remainder of
        ' the integer division. A width of 50 still gives 100, split 50 and 50.
        Dim availableWidth As Integer = Math.Max(100, _translationList.ClientSize.Width - 5)
        _translationList.Columns(0).Width = availableWidth \ 2
        _translationList.Columns(1).Width = availableWidth - _translationList.Columns(0).Width
    End Sub

    ''' <summary>
    ''' Reads translation entries from a language INI file.
    ''' </summary>
    Private Function ReadTranslationEntries(filePath As String) As Dictionary(Of String, String)
        ' Keys compare case-insensitively, so "Main.Title" and "main.title" are the same entry,
        ' and a later line overwrites an earlier one.
        Dim retval As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Return retval
        End If

        ' Entries that appear before any section header are stored under "General";
        ' SaveTranslationChanges uses the same default so that keys match.
        Dim currentSection As String = "General"

        For Each line In File.ReadAllLines(filePath, Encoding.UTF8)
            Dim trimmed As String = line.Trim()

            ' A line is skipped as a comment only when it starts with ';' or '#'. A ';' later in a
            ' line stays part of the value.
            If trimmed.Length = 0 OrElse trimmed.StartsWith(";") OrElse trimmed.StartsWith("#") Then
                Continue For
            End If

            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                currentSection = trimmed.Substring(1, trimmed.Length - 2).Trim()
                Continue For
            End If

            ' The line splits at the first '=', so a value may itself contain '='. For example,
            ' "Title = Save = ok" under [Main] becomes key "Main.Title" with value "Save = ok".
            ' Lines with no '=' or that start with '=' are skipped.
            Dim separatorIndex As Integer = trimmed.IndexOf("="c)
            If separatorIndex <= 0 Then
                Continue For
            End If

            Dim key As String = trimmed.Substring(0, separatorIndex).Trim()
            If key.Length = 0 Then
                Continue For
            End If

            ' The full key is "Section.Key", the same form that is stored in _pendingTranslations
            ' and ListViewItem.Tag.
            retval(currentSection & "." & key) = trimmed.Substring(separatorIndex + 1).Trim()
        Next

        Return retval
    End Function

    ''' <summary>
    ''' Reads translation entries from the base language file, overlaid by the editable user copy.
    ''' </summary>
    Private Function ReadMergedTranslationEntries(languageCode As String) As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The same file name is looked up in two folders: the shipped language folder and the
        ' user's editable folder.
        Dim baseLanguagePath As String = Path.Combine(OMRLanguageBridge.LanguageFolderPath, languageCode & ".ini")
        Dim editableLanguagePath As String = Path.Combine(OMRUserStorage.UserLanguageFolder, languageCode & ".ini")

        For Each entry In ReadTranslationEntries(baseLanguagePath)
            retval(entry.Key) = entry.Value
        Next

        ' Only the path strings are compared. When both point to the same file, it is read just
        ' once.
        If Not String.Equals(baseLanguagePath, editableLanguagePath, StringComparison.OrdinalIgnoreCase) Then
            ' Values from the user copy overwrite base values for the same key, and keys found
            ' only in the user copy are added.
            For Each entry In ReadTranslationEntries(editableLanguagePath)
                retval(entry.Key) = entry.Value
            Next
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Refreshes the interactive translation editor with the selected language entries.
    ''' </summary>
    Private Sub RefreshTranslationRows()
        If _translationList Is Nothing OrElse _translationList.IsDisposed Then
            Return
        End If

        ' This flag makes TranslationRowSelected ignore the selection events raised while the list
        ' is cleared and refilled.
        _loadingTranslationRows = True

        Try
            _translationList.BeginUpdate()
            _translationList.Items.Clear()
            ' Refreshing always discards unsaved edits and disables saving.
            _pendingTranslations.Clear()
            _saveTranslationsButton.Enabled = False

            ' EN supplies the reference column, and the union of its keys with the selected
            ' language's keys forms the row set.
            Dim baseLanguageEntries As Dictionary(Of String, String) = ReadMergedTranslationEntries("EN")
            ' With nothing selected, EN is compared with itself, so both columns show the same
            ' text.
            Dim selectedLanguageCode As String = "EN"

            If ComboBoxLanguage.SelectedItem IsNot Nothing Then
                selectedLanguageCode = ComboBoxLanguage.SelectedItem.ToString().Trim()
            End If

            Dim selectedLanguageEntries As Dictionary(Of String, String) = ReadMergedTranslationEntries(selectedLanguageCode)
            Dim translationKeys As New List(Of String)(baseLanguageEntries.Keys)

            For Each key In selectedLanguageEntries.Keys
                If Not baseLanguageEntries.ContainsKey(key) Then
                    translationKeys.Add(key)
                End If
            Next

            ' Rows are sorted by their full "Section.Key" name, ignoring case.
            translationKeys.Sort(StringComparer.OrdinalIgnoreCase)

            Dim rowIndex As Integer = 0
            For Each key As String In translationKeys
                Dim englishText As String = ""
                Dim selectedText As String = ""

                ' A key that exists only in the selected language has no English text, so its
                ' first column is blank.
                baseLanguageEntries.TryGetValue(key, englishText)
                ' Untranslated keys fall back to the English text, so the row shows English in
                ' both columns until it is edited.
                If Not selectedLanguageEntries.TryGetValue(key, selectedText) Then
                    selectedText = englishText
                End If

                Dim item As New ListViewItem(englishText)
                ' The key is kept on the item because TranslationRowSelected reads it from Tag to
                ' record the edit.
                item.Name = key
                item.Tag = key
                item.SubItems.Add(selectedText)
                ' The row colours alternate by position: even rows get the first colour and odd
                ' rows the second.
                item.BackColor = If(rowIndex Mod 2 = 0, Color.FromArgb(255, 229, 237), Color.FromArgb(239, 239, 239))

                _translationList.Items.Add(item)
                rowIndex += 1
            Next
        Catch ex As Exception
            ' On error, the rows already added stay in the list; the Finally block still ends the
            ' update and clears the loading flag.
            MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M084", "Translation list"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _translationList.EndUpdate()
            _loadingTranslationRows = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens an edit box when a translation row is selected.
    ''' </summary>
    Private Sub TranslationRowSelected(sender As Object, e As EventArgs)
        ' Selection changes caused by RefreshTranslationRows are ignored, and so are events that
        ' leave nothing selected.
        If _loadingTranslationRows OrElse _translationList.SelectedItems.Count = 0 Then
            Return
        End If

        Dim item As ListViewItem = _translationList.SelectedItems(0)
        Dim currentTranslation As String = item.SubItems(1).Text
        ' The prompt shows the English text beneath the instruction. Passing -1 for both positions
        ' lets InputBox use its default placement.
        Dim editedTranslation As String = InputBox(OMRLanguageBridge.GetTranslation("FormProgramPreferences.TranslationEditPrompt", "Edit the translation below and click OK:") & Environment.NewLine & item.Text, OMRLanguageBridge.GetTranslation("FormProgramPreferences.TranslationEditTitle", "Edit translation"), currentTranslation, -1, -1)

        ' InputBox returns an empty string on Cancel, so an empty result is treated as no change.
        ' As a result, this dialog cannot set a translation to empty. Text identical to the
        ' current translation is also ignored.
        If editedTranslation.Length = 0 OrElse String.Equals(editedTranslation, currentTranslation, StringComparison.Ordinal) Then
            Return
        End If

        item.SubItems(1).Text = editedTranslation
        ' Repeated edits to the same key overwrite each other, so only the last value is saved.
        _pendingTranslations(CStr(item.Tag)) = editedTranslation
        ' The highlight marks rows with unsaved edits; the next RefreshTranslationRows restores
        ' the alternating colours.
        item.BackColor = Color.FromArgb(184, 230, 255)
        _saveTranslationsButton.Enabled = True
    End Sub

    ''' <summary>
    ''' Saves changed translations into the selected language file.
    ''' </summary>
    Private Sub SaveTranslationChanges(sender As Object, e As EventArgs)
        If _pendingTranslations.Count = 0 Then
            Return
        End If

        ' The path was fixed when the language was selected. Without an existing file, nothing is
        ' written and pending edits are kept.
        If String.IsNullOrWhiteSpace(_selectedLanguageFilePath) OrElse Not File.Exists(_selectedLanguageFilePath) Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M085", "The selected language file does not exist."))
            Return
        End If

        Try
            ' The copy overwrites any earlier .bak file, so the backup holds only the state from
            ' just before the latest save.
            Dim backupFile As String = _selectedLanguageFilePath & ".bak"
            File.Copy(_selectedLanguageFilePath, backupFile, True)

            Dim lines As New List(Of String)(File.ReadAllLines(_selectedLanguageFilePath, Encoding.UTF8))
            Dim handledKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Section tracking matches ReadTranslationEntries so that each "Section.Key" name
            ' lines up with the keys the list rows were built from.
            Dim currentSection As String = "General"

            ' The first pass rewrites existing entries in place. Every occurrence of a pending key
            ' in its section is replaced, and each found key is recorded.
            For i As Integer = 0 To lines.Count - 1
                Dim trimmed As String = lines(i).Trim()

                If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                    currentSection = trimmed.Substring(1, trimmed.Length - 2).Trim()
                    Continue For
                End If

                If trimmed.Length = 0 OrElse trimmed.StartsWith(";") OrElse trimmed.StartsWith("#") Then
                    Continue For
                End If

                Dim separatorIndex As Integer = trimmed.IndexOf("="c)
                If separatorIndex <= 0 Then
                    Continue For
                End If

                Dim key As String = trimmed.Substring(0, separatorIndex).Trim()
                Dim fullKey As String = currentSection & "." & key

                If _pendingTranslations.ContainsKey(fullKey) Then
                    ' The rewritten line is rebuilt as key=value, so the original indentation and
                    ' any spaces around '=' on that line are dropped.
                    lines(i) = key & "=" & _pendingTranslations(fullKey)
                    handledKeys.Add(fullKey)
                End If
            Next

            ' The second pass handles pending keys not found in the file, such as rows that showed
            ' the English fallback.
            For Each pendingTranslation In _pendingTranslations
                If handledKeys.Contains(pendingTranslation.Key) Then
                    Continue For
                End If

                ' The name splits at its first '.'. For example,
                ' "FormProgramPreferences.TranslationEditTitle" gives section
                ' "FormProgramPreferences" and key "TranslationEditTitle".
                Dim separatorIndex As Integer = pendingTranslation.Key.IndexOf("."c)

                If separatorIndex <= 0 Then
                    Continue For
                End If

                Dim section As String = pendingTranslation.Key.Substring(0, separatorIndex)
                Dim key As String = pendingTranslation.Key.Substring(separatorIndex + 1)
                Dim sectionIndex As Integer = -1

                ' The first matching header is located, and the scan then moves to the next header
                ' or to the end of the file. The new entry therefore goes at the end of that
                ' section, after any trailing blank lines.
                For i As Integer = 0 To lines.Count - 1
                    If String.Equals(lines(i).Trim(), "[" & section & "]", StringComparison.OrdinalIgnoreCase) Then
                        sectionIndex = i + 1

                        While sectionIndex < lines.Count AndAlso Not lines(sectionIndex).Trim().StartsWith("[")
                            sectionIndex += 1
                        End While

                        Exit For
                    End If
                Next

                ' When the section is absent, a blank line and a new header are appended, and the
                ' entry goes at the very end.
                If sectionIndex < 0 Then
                    lines.Add("")
                    lines.Add("[" & section & "]")
                    sectionIndex = lines.Count
                End If

                ' When sectionIndex equals lines.Count, Insert appends to the end of the list.
                lines.Insert(sectionIndex, key & "=" & pendingTranslation.Value)
            Next

            ' The file is written as UTF-8 without a byte order mark and is read back with
            ' Encoding.UTF8, as on load.
            File.WriteAllLines(_selectedLanguageFilePath, lines, New UTF8Encoding(False))
            _pendingTranslations.Clear()
            _saveTranslationsButton.Enabled = False

            ' The saved file is reloaded so the new texts take effect. Unlike a language change,
            ' this applies them to every other open form, not just one.
            OMRLanguageBridge.Load(ComboBoxLanguage.SelectedItem.ToString())
            OMRLanguageBridge.ApplyLanguage(Me)
            RefreshTranslationEditorChrome()
            RefreshAboutTabLanguage()
            RefreshUpdatesTabLanguage()
            RefreshMobileTabLanguage()
            RefreshSubscriptionTabLanguage()
            RefreshDatabaseMaintenanceLanguage()

            For Each openForm As Form In Application.OpenForms
                If Not Object.ReferenceEquals(openForm, Me) Then
                    OMRLanguageBridge.ApplyLanguage(openForm)
                    ClearIconOnlyButtonTexts(openForm)
                    RefreshLocalizedToolTips(openForm)
                End If
            Next

            ' The rows are rebuilt from disk, which clears the edit highlights and shows the
            ' merged saved values.
            RefreshTranslationRows()
            MessageBox.Show(Me, OMRMessageBoxText.T("M086", "Translations were saved to the language file successfully."), OMRMessageBoxText.T("M087", "Translation saved"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, OMRMessageBoxText.F("M088", "Unable to save translations: {0}", ex.Message), OMRMessageBoxText.T("M089", "Translation"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the interactive updates console on the Updates tab.
    ''' </summary>
    Private Sub InitializeUpdatesTab()
        ' The tab is built at most once. It is also skipped when TabPage2 or Button2 is missing,
        ' or when the page already holds controls.
        If _updatesInitialized OrElse TabPage2 Is Nothing OrElse Button2 Is Nothing OrElse TabPage2.Controls.Count <> 0 Then
            Return
        End If

        ' The grid is docked at the top and sizes itself to its rows inside this scrolling host,
        ' so the host scrolls when the tab is shorter than the grid.
        Dim host As New Panel() With {
            .Name = "PanelUpdatesHost",
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White
        }

        Dim grid As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelSoftwareUpdates",
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(16, 8, 16, 8),
            .Margin = New Padding(0),
            .BackColor = Color.White
        }
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' There are six fixed row heights, in order: title, version pair, status, release notes,
        ' command buttons and the footer line.
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 60.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))

        ' The labels are created without text; RefreshUpdatesTabLanguage is called only after all
        ' of them exist and the initialized flag is set.
        _updatesTitleLabel = CreateUpdatesLabel("LabelSoftwareUpdatesTitle", 16, True)
        grid.Controls.Add(_updatesTitleLabel, 0, 0)

        Dim versionGrid As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelUpdateVersions",
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .BackColor = Color.White
        }
        versionGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        versionGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        versionGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        _updatesInstalledVersionLabel = CreateUpdatesLabel("LabelInstalledUpdateVersion", 10, True)
        _updatesServerVersionLabel = CreateUpdatesLabel("LabelServerUpdateVersion", 10, False)
        versionGrid.Controls.Add(_updatesInstalledVersionLabel, 0, 0)
        versionGrid.Controls.Add(_updatesServerVersionLabel, 1, 0)
        grid.Controls.Add(versionGrid, 0, 1)

        _updatesStatusLabel = CreateUpdatesLabel("LabelUpdateCheckStatus", 10, True)
        _updatesStatusLabel.ForeColor = Color.FromArgb(66, 79, 96)
        grid.Controls.Add(_updatesStatusLabel, 0, 2)

        _updatesNotesLabel = CreateUpdatesLabel("LabelUpdateReleaseNotes", 9, False)
        _updatesNotesLabel.ForeColor = Color.FromArgb(82, 90, 104)
        grid.Controls.Add(_updatesNotesLabel, 0, 3)

        Dim commandPanel As New FlowLayoutPanel() With {
            .Name = "FlowLayoutPanelUpdatesCommands",
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0),
            .BackColor = Color.White
        }
        _updatesCheckButton = New Button() With {
            .Name = "ButtonCheckForUpdates",
            .Size = New Size(180, 36),
            .AutoSize = False,
            .UseVisualStyleBackColor = True,
            .Margin = New Padding(0, 2, 0, 2)
        }
        AddHandler _updatesCheckButton.Click, AddressOf CheckForUpdates_Click
        commandPanel.Controls.Add(_updatesCheckButton)
        ' This button is not kept in a field, and its caption is translated once here, at build
        ' time.
        Dim svgQualityTestButton As New Button() With {.Name = "ButtonSvgQualityTest", .Size = New Size(180, 36), .UseVisualStyleBackColor = True, .Margin = New Padding(8, 2, 0, 2),
            .Text = OMRLanguageBridge.GetTranslation("FormProgramPreferences.ButtonSvgQualityTest", "SVG quality test")}
        ' The test form opens modally with this form as its owner, and Using disposes it once the
        ' dialog closes.
        AddHandler svgQualityTestButton.Click, Sub()
                                                   Using qualityTest As New FormSvgQualityTest()
                                                       qualityTest.ShowDialog(Me)
                                                   End Using
                                               End Sub
        commandPanel.Controls.Add(svgQualityTestButton)
        grid.Controls.Add(commandPanel, 0, 4)

        _updatesFooterLabel = CreateUpdatesLabel("LabelUpdateDownloadPolicy", 8.2F, False)
        _updatesFooterLabel.ForeColor = Color.DimGray
        grid.Controls.Add(_updatesFooterLabel, 0, 5)

        host.Controls.Add(grid)
        TabPage2.Controls.Add(host)
        _updatesInitialized = True
        RefreshUpdatesTabLanguage()
    End Sub

    ''' <summary>
    ''' Creates a shared updates-tab label with the interactive visual style.
    ''' </summary>
    Private Shared Function CreateUpdatesLabel(controlName As String, pointSize As Single, isBold As Boolean) As Label
        ' Each label gets its own new Segoe UI font at the requested size and weight. AutoEllipsis
        ' is off, so long text is not shortened with an ellipsis.
        Return New Label() With {
            .Name = controlName,
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .AutoEllipsis = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", pointSize, If(isBold, FontStyle.Bold, FontStyle.Regular)),
            .ForeColor = Color.FromArgb(39, 49, 66),
            .Margin = New Padding(2, 1, 2, 1)
        }
    End Function

    ''' <summary>
    ''' Opens the Updates tab from the preferences command bar.
    ''' </summary>
    Private Sub Button2_OpenSoftwareUpdates(sender As Object, e As EventArgs) Handles Button2.Click
        ' The button does nothing until InitializeUpdatesTab has built the tab.
        If Not _updatesInitialized Then
            Return
        End If

        TabControl1.SelectedTab = TabPage2
        RefreshUpdatesTabLanguage()
    End Sub

End Class
