' Loads interface translations from INI files and applies them to WinForms forms, controls, grid
' and list columns, and menu items. It keeps two shared tables: English is always loaded as the
' base, and the active table holds the chosen non-English language. Every lookup tries the active
' table, then English, then a fallback. Load clears and refills both tables, records the code in
' effect, raises LanguageChanged and reapplies text to the open forms. Any lookup or apply made
' before the first Load first loads the language saved in the program INI. Keys take the form
' "Section.Name", where the section is a form or user-control name.
Imports System.IO
Imports System.Text

Public NotInheritable Class OMRLanguageBridge
    ''' <summary>
    ''' The section and key under which the chosen language code is stored in the program INI.
    ''' </summary>
    Private Const LanguageSettingsSection As String = "Language"
    Private Const LanguageSettingsKey As String = "Code"
    ''' <summary>
    ''' The English base table, filled on every Load and consulted whenever the active table lacks a
    ''' key. Keys ignore case.
    ''' </summary>
    Private Shared ReadOnly EnglishTranslations As Dictionary(Of String, String) = New Dictionary(Of String, String)(
        StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Stays empty when English is chosen or when the requested language has no file in either
    ''' folder.
    ''' </summary>
    Private Shared ReadOnly ActiveTranslations As Dictionary(Of String, String) = New Dictionary(Of String, String)(
        StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Utf8NoBom As System.Text.Encoding = New UTF8Encoding(False)
    ''' <summary>
    ''' Set only by Load. EnsureLoaded checks it to perform the lazy first load.
    ''' </summary>
    Private Shared _isLoaded As Boolean = False
    ''' <summary>
    ''' The code actually in effect, which falls back to EN when the requested language could not be
    ''' loaded.
    ''' </summary>
    Private Shared _languageCode As String = "EN"
    ''' <summary>
    ''' Raised with a null sender after the tables are rebuilt and before the open forms are
    ''' refreshed.
    ''' </summary>
    Public Shared Event LanguageChanged As EventHandler

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property ProgramSettingsFilePath As String
        Get
            Return OMRUserStorage.IniPath("OMRSheetDesigner.ini")
        End Get
    End Property

    Public Shared ReadOnly Property LanguageFolderPath As String
        Get
            ' Built-in language files live under the application's startup folder. Files in the
            ' user language folder are layered on top of them.
            Return Path.Combine(Application.StartupPath, "resources", "Lang")
        End Get
    End Property

    Public Shared ReadOnly Property CurrentLanguageCode As String
        Get
            Return _languageCode
        End Get
    End Property

    Public Shared ReadOnly Property IsLoaded As Boolean
        Get
            Return _isLoaded
        End Get
    End Property

    ''' <summary>
    ''' Any failure to read the INI yields "EN". The stored value is normalized, so a saved code
    ''' with disallowed characters also becomes "EN".
    ''' </summary>
    Public Shared Function GetSavedLanguageCode() As String
        Dim ini As SimpleIniFile

        Try
            ini = New SimpleIniFile(ProgramSettingsFilePath)
            ini.Load()
            Return NormalizeLanguageCode(ini.GetString(LanguageSettingsSection, LanguageSettingsKey, "EN"))
        Catch ex As Exception
            Return "EN"
        End Try
    End Function

    ''' <summary>
    ''' The code is normalized before it is written, so invalid input is stored as "EN". A failure
    ''' to read or write the INI is not reported to the caller.
    ''' </summary>
    Public Shared Sub SaveSelectedLanguage(languageCode As String)
        Dim ini As SimpleIniFile
        Dim normalizedCode As String

        normalizedCode = NormalizeLanguageCode(languageCode)

        Try
            ini = New SimpleIniFile(ProgramSettingsFilePath)
            ini.Load()
            ini.SetString(LanguageSettingsSection, LanguageSettingsKey, normalizedCode)
            ini.Save()
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub LoadSavedLanguage()
        Load(GetSavedLanguageCode())
    End Sub

    Public Shared Sub LoadEnglish()
        Load("EN")
    End Sub

    ''' <summary>
    ''' Both tables are rebuilt from scratch on every call. For example, Load("fr") with no fr.ini
    ''' in either folder leaves the active table empty and sets the code to EN. Load("EN") never
    ''' fills the active table, so every lookup falls through to English.
    ''' </summary>
    Public Shared Sub Load(languageCode As String)
        Dim normalizedCode As String

        normalizedCode = NormalizeLanguageCode(languageCode)
        EnglishTranslations.Clear()
        ActiveTranslations.Clear()
        LoadLanguageWithUserOverrides("EN", EnglishTranslations)

        If Not String.Equals(normalizedCode, "EN", StringComparison.OrdinalIgnoreCase) AndAlso
           Not LoadLanguageWithUserOverrides(normalizedCode, ActiveTranslations) Then
            normalizedCode = "EN"
        End If

        _languageCode = normalizedCode
        _isLoaded = True
        RaiseEvent LanguageChanged(Nothing, EventArgs.Empty)
        RefreshAllOpenForms()
    End Sub

    ''' <summary>
    ''' The open forms are copied into a list first, so the loop does not enumerate the live
    ''' OpenForms collection while text changes run. Disposed forms and forms without a handle are
    ''' skipped, and an error on one form does not stop the rest.
    ''' </summary>
    Private Shared Sub RefreshAllOpenForms()
        Dim openForms As List(Of Form) = New List(Of Form)()

        For Each currentFormObject In Application.OpenForms
            Dim currentForm = DirectCast(currentFormObject, Form)
            openForms.Add(currentForm)
        Next

        For Each currentForm In openForms

            If currentForm IsNot Nothing AndAlso Not currentForm.IsDisposed AndAlso currentForm.IsHandleCreated Then

                Try
                    ApplyLanguage(currentForm)
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' The built-in file loads first, then the user file overwrites any matching keys. For example,
    ''' a built-in "[Main] Save=Save" plus a user "[Main] Save=Store" gives "Main.Save" = "Store".
    ''' Returns True if either file was found.
    ''' </summary>
    Private Shared Function LoadLanguageWithUserOverrides(languageCode As String, destination As Dictionary(Of String, String)) As Boolean
        Dim builtInPath As String = FindLanguageFile(LanguageFolderPath, languageCode)
        Dim userPath As String = FindLanguageFile(OMRUserStorage.UserLanguageFolder, languageCode)
        Dim loaded As Boolean = False

        If builtInPath.Length > 0 Then
            LoadIniFile(builtInPath, destination)
            loaded = True
        End If

        If userPath.Length > 0 AndAlso Not String.Equals(userPath, builtInPath, StringComparison.OrdinalIgnoreCase) Then
            LoadIniFile(userPath, destination)
            loaded = True
        End If

        Return loaded
    End Function

    ''' <summary>
    ''' Tries "&lt;code&gt;.ini" first, then scans the top-level INI files for a name that matches
    ''' ignoring case. Returns an empty string when the folder is missing or nothing matches, and
    ''' callers test for that with Length.
    ''' </summary>
    Private Shared Function FindLanguageFile(folder As String, languageCode As String) As String
        Dim candidate As String
        Dim files() As String

        If Not Directory.Exists(folder) Then Return String.Empty
        candidate = Path.Combine(folder, languageCode & ".ini")
        If File.Exists(candidate) Then Return candidate
        files = Directory.GetFiles(folder, "*.ini", SearchOption.TopDirectoryOnly)

        For Each item In files

            If String.Equals(Path.GetFileNameWithoutExtension(item), languageCode, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Triggers the first load if needed, then returns the active value, else the English value,
    ''' else the fallback, which defaults to an empty string.
    ''' </summary>
    Public Shared Function GetTranslation(fullKey As String,
                                          Optional fallbackValue As String = "") As String
        EnsureLoaded()
        Dim value As String = Nothing

        If ActiveTranslations.TryGetValue(fullKey, value) Then Return value
        If EnglishTranslations.TryGetValue(fullKey, value) Then Return value

        Return fallbackValue
    End Function

    Public Shared Function T(fullKey As String, Optional fallbackValue As String = "") As String
        Return GetTranslation(fullKey, fallbackValue)
    End Function

    ''' <summary>
    ''' The form's own name becomes the section, or its type name when the Name is blank.
    ''' </summary>
    Public Shared Sub ApplyLanguage(targetForm As Form)
        If targetForm Is Nothing Then Return
        EnsureLoaded()
        Dim sectionName = targetForm.Name

        If String.IsNullOrWhiteSpace(sectionName) Then sectionName = targetForm.GetType().Name

        ApplyLanguageToControl(targetForm, sectionName)
    End Sub

    Public Shared Sub ApplyLanguage(targetControl As Control)
        If targetControl Is Nothing Then Return
        EnsureLoaded()
        Dim sectionName = targetControl.Name

        If String.IsNullOrWhiteSpace(sectionName) Then sectionName = targetControl.GetType().Name

        ApplyLanguageToControl(targetControl, sectionName)
    End Sub

    Private Shared Sub EnsureLoaded()
        If _isLoaded Then Return

        LoadSavedLanguage()
    End Sub

    ''' <summary>
    ''' Children inherit their parent's section, except that a UserControl starts a new section
    ''' named after its type. A button "btnOk" on form "MainForm" uses "MainForm.btnOk", but inside
    ''' a user control of type "PrintPanel" it uses "PrintPanel.btnOk". Context menus and tool
    ''' strips are translated at every level of the recursion.
    ''' </summary>
    Private Shared Sub ApplyLanguageToControl(targetControl As Control, sectionName As String)
        ApplyControlText(targetControl, sectionName)

        If TypeOf targetControl Is DataGridView Then
            ApplyDataGridViewHeaders(DirectCast(targetControl, DataGridView), sectionName)
        End If

        If TypeOf targetControl Is ListView Then
            ApplyListViewHeaders(DirectCast(targetControl, ListView), sectionName)
        End If

        If targetControl.ContextMenuStrip IsNot Nothing Then
            ApplyToolStripItems(targetControl.ContextMenuStrip.Items, sectionName)
        End If

        If TypeOf targetControl Is ToolStrip Then
            ApplyToolStripItems(DirectCast(targetControl, ToolStrip).Items, sectionName)
        End If


        For Each childControl As Control In targetControl.Controls
            Dim childSectionName = sectionName

            If TypeOf childControl Is UserControl Then childSectionName = childControl.GetType().Name
            ApplyLanguageToControl(childControl, childSectionName)
        Next
    End Sub

    ''' <summary>
    ''' Forms and user controls take their caption from "&lt;section&gt;.Text". A form stops there,
    ''' while a user control also tries a key built from its own Name. Text boxes, combo boxes and
    ''' up-down controls are skipped so their input text is not overwritten, and unnamed controls
    ''' have no key.
    ''' </summary>
    Private Shared Sub ApplyControlText(targetControl As Control, sectionName As String)
        Dim translatedValue As String = Nothing

        If TypeOf targetControl Is Form OrElse TypeOf targetControl Is UserControl Then

            If TryGetTranslation(sectionName & ".Text", translatedValue) Then targetControl.Text = translatedValue
            If TypeOf targetControl Is Form Then Return
        End If

        If TypeOf targetControl Is TextBoxBase OrElse TypeOf targetControl Is ComboBox OrElse
           TypeOf targetControl Is UpDownBase Then Return
        If String.IsNullOrWhiteSpace(targetControl.Name) Then Return

        If TryGetTranslation(sectionName & "." & targetControl.Name, translatedValue) Then targetControl.Text = translatedValue
    End Sub

    ''' <summary>
    ''' Each named column's Name forms the key, and the translation replaces only HeaderText.
    ''' </summary>
    Private Shared Sub ApplyDataGridViewHeaders(grid As DataGridView, sectionName As String)

        For Each currentColumn As DataGridViewColumn In grid.Columns

            If String.IsNullOrWhiteSpace(currentColumn.Name) Then Continue For
            Dim translatedValue As String = Nothing

            If TryGetTranslation(sectionName & "." & currentColumn.Name, translatedValue) Then _
                currentColumn.HeaderText = translatedValue
        Next
    End Sub

    Private Shared Sub ApplyListViewHeaders(targetListView As ListView, sectionName As String)

        For Each currentColumn As ColumnHeader In targetListView.Columns
            If String.IsNullOrWhiteSpace(currentColumn.Name) Then Continue For
            Dim translatedValue As String = Nothing

            If TryGetTranslation(sectionName & "." & currentColumn.Name, translatedValue) Then currentColumn.Text = translatedValue
        Next
    End Sub

    ''' <summary>
    ''' Drop-down children are visited with the same section, so nested menu items share their
    ''' parent's key space. Children of unnamed items are still translated.
    ''' </summary>
    Private Shared Sub ApplyToolStripItems(items As ToolStripItemCollection, sectionName As String)

        For Each item As ToolStripItem In items
            If String.IsNullOrWhiteSpace(item.Name) = False Then
                Dim translatedValue As String = Nothing

                If TryGetTranslation(sectionName & "." & item.Name, translatedValue) Then _
                    item.Text = translatedValue
            End If

            If TypeOf item Is ToolStripDropDownItem Then
                ApplyToolStripItems(DirectCast(item, ToolStripDropDownItem).DropDownItems,
                                 sectionName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same order as GetTranslation but without the lazy load or a fallback. Callers
    ''' assign the value only when this returns True.
    ''' </summary>
    Private Shared Function TryGetTranslation(fullKey As String, ByRef translatedValue As String) As Boolean
        If ActiveTranslations.TryGetValue(fullKey, translatedValue) Then Return True

        If EnglishTranslations.TryGetValue(fullKey, translatedValue) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Lines are trimmed, and blank lines and those starting with ";" or "#" are skipped. "[Name]"
    ''' sets the section. Pairs before any section, or with "=" at position 0, are ignored. The
    ''' split is at the first "=", literal \n becomes a newline, and later duplicates overwrite
    ''' earlier ones. For example, "[Main]" followed by "Title = A = B" gives "Main.Title" = "A =
    ''' B".
    ''' </summary>
    Private Shared Sub LoadIniFile(filePath As String, destination As Dictionary(Of String, String))
        Dim currentSection = String.Empty
        Dim lines() As String

        Try
            lines = File.ReadAllLines(filePath, Utf8NoBom)

            For Each currentLine In lines
                Dim trimmedLine = currentLine.Trim()

                If trimmedLine.Length = 0 Then Continue For

                If trimmedLine.StartsWith(";", StringComparison.Ordinal) OrElse
                   trimmedLine.StartsWith("#", StringComparison.Ordinal) Then Continue For

                If trimmedLine.StartsWith("[", StringComparison.Ordinal) AndAlso
                   trimmedLine.EndsWith("]", StringComparison.Ordinal) Then
                    currentSection = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
                    Continue For
                End If

                Dim separatorIndex = trimmedLine.IndexOf("="c)

                If separatorIndex <= 0 OrElse String.IsNullOrWhiteSpace(currentSection) Then Continue For
                Dim key = trimmedLine.Substring(0, separatorIndex).Trim()
                Dim value = trimmedLine.Substring(separatorIndex + 1).Trim()

                If key.Length = 0 Then Continue For
                value = value.Replace("\n", Environment.NewLine)
                destination(currentSection & "." & key) = value
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function ResolveLanguageFilePath(languageCode As String) As String
        Dim filePath = OMRUserStorage.ResolveLanguagePath(languageCode)

        If File.Exists(filePath) Then Return filePath
        If Not Directory.Exists(LanguageFolderPath) Then Return String.Empty
        Dim files() As String = Directory.GetFiles(LanguageFolderPath, "*.ini", SearchOption.TopDirectoryOnly)

        For Each currentFilePath In files

            If String.Equals(Path.GetFileNameWithoutExtension(currentFilePath), languageCode, StringComparison.OrdinalIgnoreCase) Then Return currentFilePath

        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' A null or blank code gives "EN", and so does any character other than a letter, digit, "_"
    ''' or "-". This keeps dots and path separators out of the file name built from the code.
    ''' "pt-BR" passes unchanged, case included, while "../x" becomes "EN".
    ''' </summary>
    Private Shared Function NormalizeLanguageCode(languageCode As String) As String
        Dim trimmedCode = (If(languageCode, String.Empty)).Trim()

        If trimmedCode.Length = 0 Then Return "EN"

        For Each currentCharacter In trimmedCode
            If Not Char.IsLetterOrDigit(currentCharacter) AndAlso currentCharacter <> "_"c AndAlso currentCharacter <> "-"c Then Return "EN"
        Next

        Return trimmedCode
    End Function

End Class
