''' <summary>
''' Builds a fixed-size name-entry dialog in code, pre-filled with a suggested name, and exposes the
''' entry trimmed through TemplateName. When the form is shown, that text is selected so typing
''' replaces it. Save closes with OK only when the box holds non-whitespace text, while Cancel or
''' Escape close with Cancel, so TemplateName is meaningful only after an OK result.
''' </summary>
Public Class FormSaveAsTemplate

    Public ReadOnly Property TemplateName As String
        Get
            ' The name is read live from the box, with Nothing treated as empty, so "  Draft 1 "
            ' yields "Draft 1".
            Return If(TextBoxTemplateName.Text, String.Empty).Trim()
        End Get
    End Property

    Public Sub New(defaultName As String)
        Name = "FormSaveAsTemplate"
        Text = "Save As"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(520, 232)
        BackColor = Color.FromArgb(245, 250, 255)
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)

        Dim titleLabel As New Label() With {
            .Name = "LabelSaveAsTitle",
            .AutoSize = False,
            .Text = "Save Template As",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(40, 50, 65),
            .Location = New Point(22, 16),
            .Size = New Size(470, 32)}
        Dim hintLabel As New Label() With {
            .Name = "LabelSaveAsHint",
            .AutoSize = False,
            .Text = "Enter a name for the template.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(90, 100, 110),
            .Location = New Point(24, 51),
            .Size = New Size(470, 24)}
        Dim nameLabel As New Label() With {
            .Name = "LabelTemplateName",
            .AutoSize = False,
            .Text = "Template name",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(40, 50, 65),
            .Location = New Point(24, 84),
            .Size = New Size(470, 24)}

        TextBoxTemplateName = New TextBox() With {.Name = "TextBoxTemplateName"}
        ' A Nothing defaultName becomes an empty box.
        TextBoxTemplateName.Text = If(defaultName, String.Empty)
        TextBoxTemplateName.Location = New Point(24, 111)
        TextBoxTemplateName.Size = New Size(470, 30)
        TextBoxTemplateName.BorderStyle = BorderStyle.FixedSingle

        ButtonSave = New Button() With {.Name = "ButtonSaveTemplateName", .Text = "Save", .Location = New Point(298, 174), .Size = New Size(92, 36)}
        ' Cancel needs no handler: its DialogResult sets the form's result to Cancel when clicked,
        ' which closes a form shown with ShowDialog.
        ButtonCancel = New Button() With {.Name = "ButtonCancelSaveAs", .Text = "Cancel", .Location = New Point(402, 174), .Size = New Size(92, 36), .DialogResult = DialogResult.Cancel}
        AddHandler ButtonSave.Click, AddressOf ButtonSave_Click
        AddHandler Shown, AddressOf FormSaveAsTemplate_Shown
        ' Enter clicks Save, so it passes the same empty-name check, and Escape clicks Cancel.
        AcceptButton = ButtonSave
        CancelButton = ButtonCancel

        Controls.Add(titleLabel)
        Controls.Add(hintLabel)
        Controls.Add(nameLabel)
        Controls.Add(TextBoxTemplateName)
        Controls.Add(ButtonSave)
        Controls.Add(ButtonCancel)
        ' Called once all six controls are in Controls, so whatever it applies to the form reaches
        ' every one of them.
        OMRLanguageBridge.ApplyLanguage(Me)
    End Sub

    ''' <summary>
    ''' Focus and selection wait for Shown because the box cannot take focus before the form is
    ''' visible.
    ''' </summary>
    Private Sub FormSaveAsTemplate_Shown(sender As Object, e As EventArgs)
        TextBoxTemplateName.Focus()
        TextBoxTemplateName.SelectAll()
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs)
        ' A blank or whitespace-only name keeps the dialog open with focus back in the box; the
        ' result is set to OK only past this check.
        If String.IsNullOrWhiteSpace(TextBoxTemplateName.Text) Then
            MessageBox.Show(
                Me,
                OMRMessageBoxText.T("M097", "Enter a template name."),
                OMRMessageBoxText.T("M043", "Save As"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            TextBoxTemplateName.Focus()
            Return
        End If

        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
