' Provides the designer form's template save commands, the localization of property-grid labels
' and object type names, and the deferred setup of a selection-appearance tool button. Save and
' Save As attach to buttons found by name or caption. If no Save button exists, one is built into
' the top layout at runtime. Both commands export the page surface layout to JSON and store it in
' the current template project. They pass a license check, write a temporary file beside the
' target and then move or replace it into place. Property-grid localization keeps at most one
' per-instance TypeDescriptionProvider registered, tracked by the two OMRTR fields.
Imports System.ComponentModel
Imports System.IO
Imports System.Text

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The object that currently has the localized provider attached. It is paired with the next
    ''' field, and both are set or cleared together.
    ''' </summary>
    Private OMRTR_PropertyGridLanguageObject As Object
    Private OMRTR_PropertyGridLanguageProvider As TypeDescriptionProvider
    ''' <summary>
    ''' The selection-appearance tool button, once installed. While it is non-null, further install
    ''' attempts do nothing.
    ''' </summary>
    Private _omrSelectionAppearanceButton As OMRDockableToolButton
    ''' <summary>
    ''' True while a deferred install call is queued on the message loop, so that at most one is
    ''' pending at a time.
    ''' </summary>
    Private _omrSelectionAppearanceInstallPending As Boolean

    ''' <summary>
    ''' Maps a layer type name to its localized display text. Input is trimmed and matched in lower
    ''' case; null becomes an empty string. A name with no matching case comes back trimmed but with
    ''' its original casing, e.g. " Custom " returns "Custom". "machine code" shares the Barcode
    ''' text.
    ''' </summary>
    Private Shared Function OMRTR_LocalizeObjectType(ByVal objectType As String) As String
        Dim normalizedObjectType As String = If(objectType, String.Empty).Trim()
        Select Case normalizedObjectType.ToLowerInvariant()
            Case "page"
                Return OMRLanguageBridge.T("LayerTypes.Page", "Page")
            Case "folder"
                Return OMRLanguageBridge.T("LayerTypes.Folder", "Folder")
            Case "general"
                Return OMRLanguageBridge.T("LayerTypes.General", "General")
            Case "empty"
                Return OMRLanguageBridge.T("LayerTypes.Empty", "Empty")
            Case "answer map"
                Return OMRLanguageBridge.T("LayerTypes.AnswerMap", "Answer Map")
            Case OMRLIST_TypeFrame
                Return OMRLanguageBridge.T("LayerTypes.Frame", "Frame")
            Case OMRLIST_TypeShape
                Return OMRLanguageBridge.T("LayerTypes.Shape", "Shape")
            Case "bubble grid"
                Return OMRLanguageBridge.T("LayerTypes.BubbleGrid", "Bubble Grid")
            Case "bubble"
                Return OMRLanguageBridge.T("LayerTypes.Bubble", "Bubble")
            Case OMRLIST_TypeText
                Return OMRLanguageBridge.T("LayerTypes.Text", "Text")
            Case OMRLIST_TypeLine
                Return OMRLanguageBridge.T("LayerTypes.Line", "Line")
            Case OMRLIST_TypeBarcode, "machine code"
                Return OMRLanguageBridge.T("LayerTypes.Barcode", "Barcode")
            Case OMRLIST_TypeImage
                Return OMRLanguageBridge.T("LayerTypes.Image", "Image")
            Case "registration mark"
                Return OMRLanguageBridge.T("LayerTypes.RegistrationMark", "Registration Mark")
            Case "pink correction"
                Return OMRLanguageBridge.T("LayerTypes.PinkCorrection", "Pink Correction")
            Case "any"
                Return OMRLanguageBridge.T("LayerTypes.Any", "Any")
            Case Else
                Return normalizedObjectType
        End Select
    End Function

    ''' <summary>
    ''' Attaches a localizing type description provider to one object instance and returns that same
    ''' object. The previous provider is removed first, so only the newest object ever carries one.
    ''' A null value just clears the old provider and returns Nothing.
    ''' </summary>
    Private Function OMRTR_PreparePropertyGridObject(ByVal value As Object) As Object
        OMRTR_RemovePropertyGridLanguageProvider()
        If value Is Nothing Then
            Return Nothing
        End If

        Dim provider As New OMRTR_LocalizedTypeDescriptionProvider(value)
        ' AddProvider with an instance affects only this object's descriptors, not every object of
        ' its type.
        TypeDescriptor.AddProvider(provider, value)
        OMRTR_PropertyGridLanguageObject = value
        OMRTR_PropertyGridLanguageProvider = provider

        Return value
    End Function

    ''' <summary>
    ''' Detaches the tracked provider if both halves are present. In every case it leaves both
    ''' fields cleared, so a half-set pair can never be passed to RemoveProvider.
    ''' </summary>
    Private Sub OMRTR_RemovePropertyGridLanguageProvider()
        If OMRTR_PropertyGridLanguageObject Is Nothing OrElse OMRTR_PropertyGridLanguageProvider Is Nothing Then
            OMRTR_PropertyGridLanguageObject = Nothing
            OMRTR_PropertyGridLanguageProvider = Nothing
            Return
        End If

        TypeDescriptor.RemoveProvider(OMRTR_PropertyGridLanguageProvider, OMRTR_PropertyGridLanguageObject)
        OMRTR_PropertyGridLanguageObject = Nothing
        OMRTR_PropertyGridLanguageProvider = Nothing
    End Sub

    ''' <summary>
    ''' Re-reads descriptors for the tracked object after a language change. TypeDescriptor.Refresh
    ''' discards cached property descriptions so the provider is queried again, and then the grid
    ''' redraws if it is still alive.
    ''' </summary>
    Private Sub OMRTR_RefreshPropertyGridLanguage()
        If OMRTR_PropertyGridLanguageObject Is Nothing Then Return
        TypeDescriptor.Refresh(OMRTR_PropertyGridLanguageObject)
        If OMRLIST_PropertyGrid IsNot Nothing AndAlso Not OMRLIST_PropertyGrid.IsDisposed Then
            OMRLIST_PropertyGrid.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Turns free text into a key of letters and digits joined by single underscores. Any run of
    ''' other characters collapses to one underscore, and only when it falls between two kept
    ''' characters. Example: "  Bubble Grid #2 " trims to "Bubble Grid #2". The space before G adds
    ''' "_", and the " #" run before 2 adds one "_", giving "Bubble_Grid_2". Char.IsLetterOrDigit
    ''' accepts Unicode letters, so accented characters are kept.
    ''' </summary>
    Private Shared Function OMRTR_NormalizeLabelKey(ByVal value As String) As String
        Dim normalized As New StringBuilder()
        Dim previousUnderscore As Boolean = False
        Dim inputValue As String = If(value, String.Empty).Trim()

        For Each current As Char In inputValue
            If Char.IsLetterOrDigit(current) Then
                ' The Length check stops leading punctuation from producing a leading underscore.
                If previousUnderscore AndAlso normalized.Length > 0 Then
                    normalized.Append("_"c)
                End If

                normalized.Append(current)
                previousUnderscore = False
            Else
                previousUnderscore = True
            End If
        Next

        Return normalized.ToString().Trim("_"c)
    End Function

#Region "OMR template save as"

    ''' <summary>
    ''' Full path of the file the open template was loaded from or last saved to. Save needs it, and
    ''' Save As replaces it after success.
    ''' </summary>
    Private OMRTP_CurrentTemplateFilePath As String
    Private OMRSAVEAS_CommandInstalled As Boolean

    ''' <summary>
    ''' Undo and redo icons scale to fit their buttons when the form loads.
    ''' </summary>
    Private Sub OMRSAVEAS_Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ButtonUndo.BackgroundImageLayout = ImageLayout.Zoom
        ButtonRedo.BackgroundImageLayout = ImageLayout.Zoom
    End Sub

    ''' <summary>
    ''' Wires Save As to the first button found by name "ButtonSaveAsTemplate", then
    ''' "ButtonSaveTemplateAs", then by the caption "save as". The installed flag is set only once a
    ''' button is found, so a failed attempt can be retried later.
    ''' </summary>
    Private Sub OMRSAVEAS_InstallCommand()
        If OMRSAVEAS_CommandInstalled Then Return
        Dim saveAsButton As Button = TryCast(OMRSAVEAS_FindControlRecursive(Me, "ButtonSaveAsTemplate"), Button)
        If saveAsButton Is Nothing Then saveAsButton = TryCast(OMRSAVEAS_FindControlRecursive(Me, "ButtonSaveTemplateAs"), Button)
        If saveAsButton Is Nothing Then saveAsButton = OMRSAVEAS_FindButtonByText(Me, "save as")
        If saveAsButton Is Nothing Then Return
        ' Removing before adding keeps the handler attached once, even if this runs against a
        ' button that already has it.
        RemoveHandler saveAsButton.Click, AddressOf OMRSAVEAS_ButtonSaveAs_Click
        AddHandler saveAsButton.Click, AddressOf OMRSAVEAS_ButtonSaveAs_Click
        saveAsButton.Text = "Save As" : saveAsButton.Tag = "Save Template As" : saveAsButton.Enabled = True : saveAsButton.Visible = True
        OMRSAVEAS_CommandInstalled = True
    End Sub

    ''' <summary>
    ''' Asks for a new name, checks it, and saves the current project to the path built from that
    ''' name. The user is asked before overwriting a different existing file.
    ''' </summary>
    Private Sub OMRSAVEAS_ButtonSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _currentTemplateProject Is Nothing Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M049", "Create or open a template before using Save As."), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim currentName As String = _currentTemplateProject.TemplateName
        If String.IsNullOrWhiteSpace(currentName) Then currentName = "OMR_Template"
        ' VB InputBox returns an empty string on Cancel, so Cancel and a blank entry both end at
        ' the length check below.
        Dim newName As String = InputBox("Enter the new template name:", "Save As", currentName)
        newName = If(newName, String.Empty).Trim()
        If newName.Length = 0 Then Return

        ' A name made only of characters that sanitizing removes would give an empty file name, so
        ' it is rejected here.
        If OMRTemplateStorage.SanitizeFileName(newName).Length = 0 Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M042", "The template name is invalid."), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim newFilePath As String = OMRTemplateStorage.BuildTemplateFilePath(newName)
        Dim currentFilePath As String = String.Empty
        ' Both paths are made full before comparing, so a relative stored path still matches the
        ' same file.
        If Not String.IsNullOrWhiteSpace(OMRTP_CurrentTemplateFilePath) Then currentFilePath = Path.GetFullPath(OMRTP_CurrentTemplateFilePath)
        Dim newFullPath As String = Path.GetFullPath(newFilePath)

        ' AndAlso binds tighter than OrElse. The save proceeds when the target is the current file
        ' (case-insensitive), or when the target does not exist, or when the user answers Yes. The
        ' prompt is shown only if both earlier tests fail, and it defaults to No.
        If currentFilePath.Length > 0 AndAlso String.Equals(currentFilePath, newFullPath, StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(newFullPath) OrElse
           MessageBox.Show(Me, OMRMessageBoxText.T("M050", "A template with this name already exists.\n\nDo you want to overwrite it?"), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            ' Name, path and modified time are captured so they can be restored if any later step
            ' throws.
            Dim originalName As String = _currentTemplateProject.TemplateName
            Dim originalFilePath As String = OMRTP_CurrentTemplateFilePath
            Dim originalModifiedAt As DateTime = _currentTemplateProject.ModifiedAtLocal
            Try
                Dim pageDesigner As UserControlOMRPageDesigner = UserControlomrPageDesigner1
                If pageDesigner Is Nothing OrElse pageDesigner.PageSurface Is Nothing Then Throw New InvalidOperationException("The OMR page designer is not available.")
                Dim layoutJson As String = pageDesigner.PageSurface.ExportLayoutToJson()
                ' An empty export is treated as a failure, so the file on disk is not overwritten
                ' with no layout.
                If String.IsNullOrWhiteSpace(layoutJson) Then Throw New InvalidDataException("The current OMR layout is empty.")
                _currentTemplateProject.ObjectsJson = layoutJson
                _currentTemplateProject.TemplateName = newName
                OMRSAVEAS_SaveTemplateSafely(_currentTemplateProject, newFullPath)
                ' The stored path changes only after the write succeeded, so later plain Saves go
                ' to the new file.
                OMRTP_CurrentTemplateFilePath = newFullPath
                OMRSAVEAS_UpdateWindowTitle()
                MessageBox.Show(Me, OMRMessageBoxText.F("M051", "Template saved successfully as:\n{0}", New Object() {newName}), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' Restoring these values puts the project's name, timestamp and path back to what
                ' they were before the attempt.
                _currentTemplateProject.TemplateName = originalName
                _currentTemplateProject.ModifiedAtLocal = originalModifiedAt
                OMRTP_CurrentTemplateFilePath = originalFilePath
                MessageBox.Show(Me, OMRMessageBoxText.F("M052", "Failed to save the template with the new name.\n\n{0}", New Object() {ex.Message}), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a project to disk through a temporary file in the target directory. The license
    ''' monitor is told of the operation and may block it; blocking throws before any file is
    ''' touched. The directory is created if missing. Any exception reaches the caller, which
    ''' reports it.
    ''' </summary>
    Private Sub OMRSAVEAS_SaveTemplateSafely(ByVal templateProject As OMRTemplateProject, ByVal destinationPath As String)
        If templateProject Is Nothing Then Throw New ArgumentNullException(NameOf(templateProject))
        If String.IsNullOrWhiteSpace(destinationPath) Then Throw New ArgumentException("Template path is empty.", NameOf(destinationPath))
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "Template.SaveAs")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "Template.SaveAs") Then Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)

        Dim fullPath As String = Path.GetFullPath(destinationPath)
        Dim directoryPath As String = Path.GetDirectoryName(fullPath)
        ' GetDirectoryName gives null or empty for a root path, which leaves no folder to hold the
        ' temporary file.
        If String.IsNullOrWhiteSpace(directoryPath) Then Throw New InvalidDataException("The template directory could not be resolved.")
        Directory.CreateDirectory(directoryPath)

        ' The temporary name is the target file name plus ".tmp." and a 32-hex-digit GUID, so
        ' concurrent saves do not collide. Keeping it in the same directory lets the final move or
        ' replace stay within one volume.
        Dim temporaryPath As String = Path.Combine(directoryPath, Path.GetFileName(fullPath) & ".tmp." & Guid.NewGuid().ToString("N"))
        Try
            OMRTemplateStorage.SaveTemplate(templateProject, temporaryPath)
            ' File.Replace swaps an existing template in one step. Readers see
            ' either the old file or the complete new one.
            If File.Exists(fullPath) Then File.Replace(temporaryPath, fullPath, Nothing) Else File.Move(temporaryPath, fullPath)
        Finally
            ' Reached only when the move or replace did not consume the temporary file, usually
            ' after a failure. Delete errors are swallowed so they cannot hide the original
            ' exception.
            If File.Exists(temporaryPath) Then
                Try
                    File.Delete(temporaryPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the template name and sheet size in the caption. Any sheet type other than HalfA4 is
    ''' shown as "Full A4".
    ''' </summary>
    Private Sub OMRSAVEAS_UpdateWindowTitle()
        If _currentTemplateProject Is Nothing Then Return
        Dim sheetText As String = If(_currentTemplateProject.SheetType = OMRTemplateSheetType.HalfA4, "Half A4", "Full A4")
        Text = "OMR Sheet Designer - " & _currentTemplateProject.TemplateName & " [" & sheetText & "]"
    End Sub

    ''' <summary>
    ''' Depth-first search, root included, for a control whose Name matches case-insensitively. It
    ''' returns the first match in child order, or Nothing for a null root or blank name.
    ''' </summary>
    Private Function OMRSAVEAS_FindControlRecursive(ByVal rootControl As Control, ByVal controlName As String) As Control
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(controlName) Then Return Nothing
        If String.Equals(rootControl.Name, controlName, StringComparison.OrdinalIgnoreCase) Then Return rootControl
        For Each child As Control In rootControl.Controls
            Dim found As Control = OMRSAVEAS_FindControlRecursive(child, controlName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search for a Button whose trimmed caption equals the trimmed request, ignoring
    ''' case. "Save As" matches "save as", but "Save As..." does not.
    ''' </summary>
    Private Function OMRSAVEAS_FindButtonByText(ByVal rootControl As Control, ByVal requestedText As String) As Button
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(requestedText) Then Return Nothing
        Dim currentButton As Button = TryCast(rootControl, Button)
        If currentButton IsNot Nothing AndAlso String.Equals(currentButton.Text.Trim(), requestedText.Trim(), StringComparison.OrdinalIgnoreCase) Then Return currentButton
        For Each child As Control In rootControl.Controls
            Dim foundButton As Button = OMRSAVEAS_FindButtonByText(child, requestedText)
            If foundButton IsNot Nothing Then Return foundButton
        Next
        Return Nothing
    End Function

#End Region

    Private Sub OMRSAVE_Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    End Sub

#Region "OMR template save"

    Private OMRSAVE_CommandInstalled As Boolean
    Private OMRSAVE_RuntimeSaveButton As Button
    Private OMRSAVE_RuntimeSaveHost As TableLayoutPanel

    ''' <summary>
    ''' Wires the plain Save command to the control named "ButtonSaveTemplate", creating one if none
    ''' exists. The Remove/Add pair and the installed flag work as in the Save As install, and the
    ''' flag stays false if no button could be produced.
    ''' </summary>
    Private Sub InstallSaveTemplateCommand()
        If OMRSAVE_CommandInstalled Then Return
        Dim saveTemplateButton As Button = TryCast(OMRSAVE_FindControlRecursive(Me, "ButtonSaveTemplate"), Button)
        If saveTemplateButton Is Nothing Then saveTemplateButton = OMRSAVE_CreateRuntimeSaveButton()
        If saveTemplateButton Is Nothing Then Return
        RemoveHandler saveTemplateButton.Click, AddressOf OMRSAVE_ButtonSaveTemplate_Click
        AddHandler saveTemplateButton.Click, AddressOf OMRSAVE_ButtonSaveTemplate_Click
        saveTemplateButton.Text = "Save"
        saveTemplateButton.Tag = "Save Template"
        saveTemplateButton.Enabled = True
        saveTemplateButton.Visible = True
        OMRSAVE_CommandInstalled = True
    End Sub

    ''' <summary>
    ''' Builds a Save button inside a new one-column, two-row panel of 50% rows. The panel goes into
    ''' the first free top-row cell of "TableLayoutPanel1", with the button in its upper row and the
    ''' lower row left empty. It returns Nothing when that layout or a free cell is missing.
    ''' </summary>
    Private Function OMRSAVE_CreateRuntimeSaveButton() As Button
        Dim topLayout As TableLayoutPanel = TryCast(OMRSAVE_FindControlRecursive(Me, "TableLayoutPanel1"), TableLayoutPanel)
        If topLayout Is Nothing Then Return Nothing

        Dim sourceColumn As Integer = OMRSAVE_FindFirstEmptyTopColumn(topLayout)
        If sourceColumn < 0 Then Return Nothing

        ' The fixed name lets later searches by name find this panel like any designer-made
        ' control.
        OMRSAVE_RuntimeSaveHost = New TableLayoutPanel With {
            .Name = "TableLayoutPanelSaveCommands",
            .ColumnCount = 1,
            .RowCount = 2,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        OMRSAVE_RuntimeSaveHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        OMRSAVE_RuntimeSaveHost.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        OMRSAVE_RuntimeSaveHost.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        ' Named "ButtonSaveTemplate" so a repeat install finds this button by name instead of
        ' building another.
        OMRSAVE_RuntimeSaveButton = New Button With {
            .Name = "ButtonSaveTemplate",
            .Text = "Save",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(30),
            .Padding = New Padding(10),
            .UseVisualStyleBackColor = True,
            .TabStop = False
            }

        OMRSAVE_RuntimeSaveHost.Controls.Add(OMRSAVE_RuntimeSaveButton, 0, 0)
        topLayout.Controls.Add(OMRSAVE_RuntimeSaveHost, sourceColumn, 0)
        OMRSAVE_RuntimeSaveHost.BringToFront()
        Return OMRSAVE_RuntimeSaveButton
    End Function

    ''' <summary>
    ''' Returns the first column from 1 upward whose row 0 cell is empty; column 0 is never chosen.
    ''' Example: four columns with controls at 0 and 1 give 2. One column or fewer, or a full row,
    ''' gives -1.
    ''' </summary>
    Private Function OMRSAVE_FindFirstEmptyTopColumn(ByVal topLayout As TableLayoutPanel) As Integer
        If topLayout Is Nothing OrElse topLayout.ColumnCount <= 1 Then Return -1
        For column As Integer = 1 To topLayout.ColumnCount - 1
            If topLayout.GetControlFromPosition(column, 0) Is Nothing Then Return column
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Saves the current project back to its existing path. It checks in order for a project, a
    ''' stored path and an available page designer, and shows a message and stops at the first one
    ''' missing.
    ''' </summary>
    Private Sub OMRSAVE_ButtonSaveTemplate_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _currentTemplateProject Is Nothing Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M053", "Create or open a template before saving."), OMRMessageBoxText.T("M041", "Save Template"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If String.IsNullOrWhiteSpace(OMRTP_CurrentTemplateFilePath) Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M054", "The active template does not have a valid file path."), OMRMessageBoxText.T("M041", "Save Template"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim pageDesigner As UserControlOMRPageDesigner = UserControlomrPageDesigner1
        ' Falls back to a search by name when the designer field is unset.
        If pageDesigner Is Nothing Then pageDesigner = TryCast(OMRSAVE_FindControlRecursive(Me, "UserControlomrPageDesigner1"), UserControlOMRPageDesigner)
        If pageDesigner Is Nothing OrElse pageDesigner.PageSurface Is Nothing Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M055", "The OMR page designer is not available."), OMRMessageBoxText.T("M041", "Save Template"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Dim layoutJson As String = pageDesigner.PageSurface.ExportLayoutToJson()
            If String.IsNullOrWhiteSpace(layoutJson) Then Throw New InvalidDataException("The current OMR layout is empty.")
            _currentTemplateProject.ObjectsJson = layoutJson
            ' Unlike Save As, there is no overwrite prompt and no project state to restore, since
            ' the name and path do not change.
            OMRSAVE_SaveCurrentTemplateSafely(_currentTemplateProject, OMRTP_CurrentTemplateFilePath)
            MessageBox.Show(Me, OMRMessageBoxText.T("M040", "Template saved successfully."), OMRMessageBoxText.T("M041", "Save Template"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, OMRMessageBoxText.F("M056", "Failed to save the template.\n\n{0}", New Object() {ex.Message}), OMRMessageBoxText.T("M041", "Save Template"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same temporary-file write as the Save As helper, with the license check labelled
    ''' "Template.Save".
    ''' </summary>
    Private Sub OMRSAVE_SaveCurrentTemplateSafely(ByVal templateProject As OMRTemplateProject, ByVal templatePath As String)
        If templateProject Is Nothing Then Throw New ArgumentNullException(NameOf(templateProject))
        If String.IsNullOrWhiteSpace(templatePath) Then Throw New ArgumentException("Template path is empty.", NameOf(templatePath))
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "Template.Save")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "Template.Save") Then Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)

        Dim fullPath As String = Path.GetFullPath(templatePath)
        Dim directoryPath As String = Path.GetDirectoryName(fullPath)
        If String.IsNullOrWhiteSpace(directoryPath) Then Throw New InvalidDataException("The template directory could not be resolved.")
        Directory.CreateDirectory(directoryPath)

        Dim temporaryPath As String = Path.Combine(directoryPath, Path.GetFileName(fullPath) & ".tmp." & Guid.NewGuid().ToString("N"))
        Try
            OMRTemplateStorage.SaveTemplate(templateProject, temporaryPath)
            If File.Exists(fullPath) Then File.Replace(temporaryPath, fullPath, Nothing) Else File.Move(temporaryPath, fullPath)
        Finally
            If File.Exists(temporaryPath) Then
                Try
                    File.Delete(temporaryPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same depth-first, case-insensitive name search as the Save As helper, root included.
    ''' </summary>
    Private Function OMRSAVE_FindControlRecursive(ByVal rootControl As Control, ByVal controlName As String) As Control
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(controlName) Then Return Nothing
        If String.Equals(rootControl.Name, controlName, StringComparison.OrdinalIgnoreCase) Then Return rootControl
        For Each child As Control In rootControl.Controls
            Dim found As Control = OMRSAVE_FindControlRecursive(child, controlName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

#End Region

#Region "OMR selected object appearance settings"

    ''' <summary>
    ''' Installation waits until the form has been shown, so its window handle exists for
    ''' BeginInvoke.
    ''' </summary>
    Private Sub OMRSEL_FormShown(sender As Object, e As EventArgs) Handles Me.Shown
        OMRSEL_ScheduleSelectionAppearanceInstallation()
    End Sub

    ''' <summary>
    ''' Queues one install call on the UI message loop. It does nothing if a call is already
    ''' pending, the form is disposed, or no handle exists yet. The pending flag is cleared when the
    ''' queued call runs, and also when BeginInvoke throws InvalidOperationException, so a later
    ''' call can schedule again.
    ''' </summary>
    Private Sub OMRSEL_ScheduleSelectionAppearanceInstallation()
        If _omrSelectionAppearanceInstallPending OrElse IsDisposed OrElse Not IsHandleCreated Then Return
        _omrSelectionAppearanceInstallPending = True
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              _omrSelectionAppearanceInstallPending = False
                                              If Not IsDisposed Then
                                                  OMRSEL_InstallSelectionAppearanceButton()
                                              End If
                                          End Sub))
        Catch ex As InvalidOperationException
            _omrSelectionAppearanceInstallPending = False
        End Try
    End Sub

    ''' <summary>
    ''' Adds the selection-appearance button to the dockable toolbar, then applies saved appearance
    ''' settings. If the toolbar does not exist yet, it reschedules itself through the message loop.
    ''' This repeats until the toolbar appears, the form is disposed, or the handle is lost.
    ''' </summary>
    Private Sub OMRSEL_InstallSelectionAppearanceButton()
        If _omrSelectionAppearanceButton IsNot Nothing Then Return
        If _omrDockableToolBar Is Nothing OrElse _omrDockableToolBar.IsDisposed Then
            OMRSEL_ScheduleSelectionAppearanceInstallation()
            Return
        End If

        _omrSelectionAppearanceButton = New OMRDockableToolButton With {
            .Name = "ButtonSelectionAppearance",
            .AccessibleName = "Selection Appearance",
            .AccessibleDescription = "Opens screen-only selection border and handle appearance settings."
        }
        _omrSelectionAppearanceButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath("select.png"))
        AddHandler _omrSelectionAppearanceButton.Click, AddressOf OMRSEL_SelectionAppearanceButton_Click
        ' The second argument is the text shown for the item on the toolbar.
        _omrDockableToolBar.AddToolItem(_omrSelectionAppearanceButton, "Selection Appearance - border style, thickness, animation and handles")
        ' Saved settings are applied only after the button exists, so this runs at most once per
        ' button.
        OMRSEL_ApplySavedSelectionAppearance()
    End Sub

#End Region

End Class
