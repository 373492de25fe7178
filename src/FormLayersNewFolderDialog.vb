' A modal WinForms dialog that lets the user pick a folder object type and enter a folder name.
' The option class is an immutable holder of display text, type key, suggested name and icon. The
' dialog copies the non-null options into its own list, fills a drop-down list with them and
' preselects one by key. Choosing a type shows its icon and, until the user has typed a name,
' fills the name box with the type's suggested name. The Create button is enabled only while a
' type is selected and the name is not blank, and the caller reads FolderName and
' SelectedObjectTypeKey after an OK result.
Option Strict On

Imports System
Imports System.Windows.Forms

''' <summary>
''' Describes one choosable folder type. Null strings are stored as empty strings, so readers of the
''' properties never get Nothing for the text values.
''' </summary>
Friend NotInheritable Class OMRLayersFolderTypeOption
  Private _DisplayName As String
  Private _ObjectTypeKey As String
  Private _SuggestedName As String
  Private _IconImage As Image

  Public Sub New(displayName As String, objectTypeKey As String, suggestedName As String, iconImage As Image)
    _DisplayName = If(displayName, String.Empty)
    _ObjectTypeKey = If(objectTypeKey, String.Empty)
    _SuggestedName = If(suggestedName, String.Empty)
    _IconImage = iconImage
  End Sub

  Public ReadOnly Property DisplayName As String
    Get
      Return _DisplayName
    End Get
  End Property

  Public ReadOnly Property ObjectTypeKey As String
    Get
      Return _ObjectTypeKey
    End Get
  End Property

  Public ReadOnly Property SuggestedName As String
    Get
      Return _SuggestedName
    End Get
  End Property

  Public ReadOnly Property IconImage As Image
    Get
      Return _IconImage
    End Get
  End Property

  ''' <summary>
  ''' The combo box lists its items through ToString, so each option appears under its display name.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return DisplayName
  End Function
End Class

Partial Friend NotInheritable Class FormLayersNewFolderDialog

  Private ReadOnly _options As System.Collections.Generic.List(Of OMRLayersFolderTypeOption)
  ''' <summary>
  ''' True only while the dialog itself writes the suggested name, so the TextChanged event that
  ''' this raises is not counted as a user edit.
  ''' </summary>
  Private _updatingSuggestedName As Boolean
  ''' <summary>
  ''' Never reset once set, so after the first user edit, later type changes keep whatever name the
  ''' user entered.
  ''' </summary>
  Private _nameEditedByUser As Boolean
  Private ReadOnly _initialObjectTypeKey As String

  ''' <summary>
  ''' Controls must be configured before PopulateObjectTypes runs, because selecting an item there
  ''' fires SelectedIndexChanged, which writes into the name box and the picture. A null sequence
  ''' yields an empty list, and null entries are skipped.
  ''' </summary>
  Public Sub New(options As System.Collections.Generic.IEnumerable(Of OMRLayersFolderTypeOption),
                 Optional initialObjectTypeKey As String = "")

    _options = New System.Collections.Generic.List(Of OMRLayersFolderTypeOption)
    ' Trimmed here and matched case-insensitively in PopulateObjectTypes.
    _initialObjectTypeKey = If(initialObjectTypeKey, String.Empty).Trim()

    If options IsNot Nothing Then
      For Each typeOption As OMRLayersFolderTypeOption In options
        If typeOption IsNot Nothing Then
          _options.Add(typeOption)
        End If
      Next
    End If

    Me.ConfigureForm()
    Me.CreateControls()
    Me.PopulateObjectTypes()
  End Sub

  ''' <summary>
  ''' Trimmed, so a typed " Roads " is returned as "Roads".
  ''' </summary>
  Public ReadOnly Property FolderName As String
    Get
      Return Me.TextFolderName.Text.Trim()
    End Get
  End Property

  ''' <summary>
  ''' Returns an empty string when nothing is selected, for example when no options were supplied.
  ''' </summary>
  Public ReadOnly Property SelectedObjectTypeKey As String
    Get
      Dim typeOption As OMRLayersFolderTypeOption = TryCast(Me.ComboObjectType.SelectedItem, OMRLayersFolderTypeOption)
      If typeOption Is Nothing Then
        Return String.Empty
      Else
        Return typeOption.ObjectTypeKey
      End If
    End Get
  End Property

  Private Sub ConfigureForm()
    Me.Text = "New Folder"
    Me.StartPosition = FormStartPosition.CenterParent
    Me.FormBorderStyle = FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.ShowInTaskbar = False
    Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Font
    Me.Font = New Drawing.Font("Segoe UI", 9.0F, FontStyle.Regular)
    Me.ClientSize = New Drawing.Size(420, 194)
    Me.Padding = New Padding(14)
    Me.BackColor = SystemColors.Window
  End Sub

  Private Sub CreateControls()
    Me.PictureObjectType.Name = "PictureObjectType"
    Me.PictureObjectType.Location = New Drawing.Point(20, 39)
    Me.PictureObjectType.Size = New Drawing.Size(68, 68)
    Me.PictureObjectType.SizeMode = PictureBoxSizeMode.CenterImage
    Me.PictureObjectType.BackColor = Drawing.Color.FromArgb(248, 248, 248)
    Me.PictureObjectType.BorderStyle = BorderStyle.FixedSingle

    Me.LabelObjectType.Name = "LabelObjectType"
    Me.LabelObjectType.AutoSize = True
    Me.LabelObjectType.Location = New Drawing.Point(108, 20)
    Me.LabelObjectType.Text = "Object Type"

    Me.ComboObjectType.Name = "ComboObjectType"
    Me.ComboObjectType.DropDownStyle = ComboBoxStyle.DropDownList
    Me.ComboObjectType.Location = New Drawing.Point(108, 42)
    Me.ComboObjectType.Size = New Drawing.Size(286, 27)
    Me.ComboObjectType.IntegralHeight = True
    AddHandler Me.ComboObjectType.SelectedIndexChanged, AddressOf ComboObjectType_SelectedIndexChanged

    Me.LabelFolderName.Name = "LabelFolderName"
    Me.LabelFolderName.AutoSize = True
    Me.LabelFolderName.Location = New Drawing.Point(108, 82)
    Me.LabelFolderName.Text = "Folder Name"

    Me.TextFolderName.Name = "TextFolderName"
    Me.TextFolderName.Location = New Drawing.Point(108, 104)
    Me.TextFolderName.Size = New Drawing.Size(286, 27)
    AddHandler Me.TextFolderName.TextChanged, AddressOf TextFolderName_TextChanged

    Me.ButtonCreate.Name = "ButtonCreate"
    Me.ButtonCreate.Text = "Create"
    Me.ButtonCreate.Size = New Drawing.Size(86, 31)
    Me.ButtonCreate.Location = New Drawing.Point(218, 149)
    ' None keeps a click from closing the dialog on its own. ButtonCreate_Click validates the
    ' input first and then sets OK itself.
    Me.ButtonCreate.DialogResult = DialogResult.None
    AddHandler Me.ButtonCreate.Click, AddressOf ButtonCreate_Click

    Me.ButtonCancelDialog.Name = "ButtonCancel"
    Me.ButtonCancelDialog.Text = "Cancel"
    Me.ButtonCancelDialog.Size = New Drawing.Size(86, 31)
    Me.ButtonCancelDialog.Location = New Drawing.Point(308, 149)
    Me.ButtonCancelDialog.DialogResult = DialogResult.Cancel

    Me.Controls.Add(Me.PictureObjectType)
    Me.Controls.Add(Me.LabelObjectType)
    Me.Controls.Add(Me.ComboObjectType)
    Me.Controls.Add(Me.LabelFolderName)
    Me.Controls.Add(Me.TextFolderName)
    Me.Controls.Add(Me.ButtonCreate)
    Me.Controls.Add(Me.ButtonCancelDialog)
    ' Enter routes to Create, which still validates the input, and Escape routes to Cancel.
    Me.AcceptButton = Me.ButtonCreate
    Me.CancelButton = Me.ButtonCancelDialog
  End Sub

  Private Sub PopulateObjectTypes()
    Me.ComboObjectType.BeginUpdate()
    Try
      Me.ComboObjectType.Items.Clear()
      For Each typeOption As OMRLayersFolderTypeOption In _options
        Me.ComboObjectType.Items.Add(typeOption)
      Next
    Finally
      Me.ComboObjectType.EndUpdate()
    End Try

    ' The selection uses the item whose key matches the initial key ignoring case, otherwise the
    ' first item, otherwise nothing. For example, with keys "rivers" and "roads", the initial key
    ' "ROADS" selects index 1, while "lakes" or an empty key selects index 0.
    Dim SelectedIndex As Integer = -1

    If _initialObjectTypeKey.Length > 0 Then
      For itemIndex As Integer = 0 To Me.ComboObjectType.Items.Count - 1
        Dim typeOption As OMRLayersFolderTypeOption = TryCast(Me.ComboObjectType.Items(itemIndex), OMRLayersFolderTypeOption)
        If typeOption IsNot Nothing AndAlso
           String.Equals(typeOption.ObjectTypeKey, _initialObjectTypeKey, StringComparison.OrdinalIgnoreCase) Then
          SelectedIndex = itemIndex
          Exit For
        End If
      Next
    End If

    If SelectedIndex < 0 AndAlso Me.ComboObjectType.Items.Count > 0 Then
      SelectedIndex = 0
    End If

    If SelectedIndex >= 0 Then
      ' Assigning the index raises SelectedIndexChanged, which sets the icon and the suggested
      ' name. The user cannot have edited the name yet at this point.
      Me.ComboObjectType.SelectedIndex = SelectedIndex
    End If

    ' Called explicitly because an empty list raises no selection event, and the button state
    ' still has to be set (disabled).
    Me.UpdateCreateButtonState()
  End Sub

  Private Sub ComboObjectType_SelectedIndexChanged(sender As Object, e As EventArgs)
    Dim typeOption As OMRLayersFolderTypeOption = TryCast(Me.ComboObjectType.SelectedItem, OMRLayersFolderTypeOption)

    Me.PictureObjectType.Image = If(typeOption Is Nothing, Nothing, typeOption.IconImage)

    ' The suggested name overwrites the box only while the user has not edited it. SelectAll lets
    ' typing replace the suggestion at once.
    If typeOption IsNot Nothing AndAlso Not _nameEditedByUser Then
      _updatingSuggestedName = True
      Try
        Me.TextFolderName.Text = typeOption.SuggestedName
        Me.TextFolderName.SelectAll()
      Finally
        _updatingSuggestedName = False
      End Try
    End If

    Me.UpdateCreateButtonState()
  End Sub

  Private Sub TextFolderName_TextChanged(sender As Object, e As EventArgs)
    ' Any change not made by the suggestion code, including clearing the box, marks the name as
    ' the user's own.
    If Not _updatingSuggestedName Then
      _nameEditedByUser = True
    End If

    Me.UpdateCreateButtonState()
  End Sub

  Private Sub UpdateCreateButtonState()
    ' A whitespace-only name such as "   " keeps Create disabled.
    Me.ButtonCreate.Enabled = (Me.ComboObjectType.SelectedItem IsNot Nothing) AndAlso
                              (Not String.IsNullOrWhiteSpace(Me.TextFolderName.Text))
  End Sub

  Private Sub ButtonCreate_Click(sender As Object, e As EventArgs)
    ' Checks the same conditions as UpdateCreateButtonState. On failure it beeps and focuses the
    ' control that needs input, and the dialog stays open.
    If Me.ComboObjectType.SelectedItem Is Nothing Then
      System.Media.SystemSounds.Beep.Play()
      Me.ComboObjectType.Focus()
      Return
    End If

    If String.IsNullOrWhiteSpace(Me.TextFolderName.Text) Then
      System.Media.SystemSounds.Beep.Play()
      Me.TextFolderName.Focus()
      Return
    End If

    ' The caller reads FolderName and SelectedObjectTypeKey after ShowDialog returns OK.
    Me.DialogResult = DialogResult.OK
    Me.Close()
  End Sub
End Class
