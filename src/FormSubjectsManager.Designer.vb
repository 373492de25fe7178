<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormSubjectsManager
    Inherits Form

    Private components As System.ComponentModel.IContainer

    Private TableLayoutPanelSubjectsMain As TableLayoutPanel
    Private GroupBoxSubjectDetails As GroupBox
    Private TableLayoutPanelSubjectDetails As TableLayoutPanel

    Private LabelSubjectName As Label
    Private TextBoxSubjectName As TextBox
    Private LabelSubjectCode As Label
    Private TextBoxSubjectCode As TextBox
    Private LabelSubjectDescription As Label
    Private TextBoxSubjectDescription As TextBox

    Private DataGridViewSubjects As DataGridView
    Private LabelSubjectsStatus As Label

    Private FlowLayoutPanelSubjectButtons As FlowLayoutPanel
    Private ButtonAddSubject As Button
    Private ButtonUpdateSubject As Button
    Private ButtonDeactivateSubject As Button
    Private ButtonClearSubject As Button
    Private ButtonClose As Button

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)

        Try

            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If

        Finally

            MyBase.Dispose(disposing)

        End Try

    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

        SuspendLayout()
        AutoScaleDimensions = New SizeF(336.0F, 336.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.WhiteSmoke
        ClientSize = New Size(1708, 1400)
        KeyPreview = True
        MaximumSize = New Size(1750, 1520)
        MinimizeBox = False
        MinimumSize = New Size(750, 520)
        Name = "FormSubjectsManager"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Subjects Manager"
        ResumeLayout(False)

    End Sub

End Class
