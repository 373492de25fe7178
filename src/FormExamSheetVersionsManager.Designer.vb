<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormExamSheetVersionsManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FormExamSheetVersionsManager"
    End Sub

    Private ReadOnly TableLayoutPanelMain As New TableLayoutPanel()
    Private ReadOnly PanelHeader As New Panel()
    Private ReadOnly LabelWindowTitle As New Label()
    Private ReadOnly LabelWindowDescription As New Label()

    Private ReadOnly PanelEditorHost As New Panel()
    Private ReadOnly TableLayoutPanelEditor As New TableLayoutPanel()
    Private ReadOnly LabelExamCaption As New Label()
    Private ReadOnly ComboBoxExam As New ComboBox()
    Private ReadOnly LabelSourceTemplateCaption As New Label()
    Private ReadOnly ComboBoxSourceTemplate As New ComboBox()
    Private ReadOnly LabelVersionNameCaption As New Label()
    Private ReadOnly TextBoxVersionName As New TextBox()
    Private ReadOnly LabelVersionStatusCaption As New Label()
    Private ReadOnly ComboBoxVersionStatus As New ComboBox()
    Private ReadOnly LabelIsCurrentCaption As New Label()
    Private ReadOnly CheckBoxIsCurrent As New CheckBox()
    Private ReadOnly LabelIsLockedCaption As New Label()
    Private ReadOnly CheckBoxIsLocked As New CheckBox()

    Private ReadOnly PanelSnapshotHost As New Panel()
    Private ReadOnly TableLayoutPanelSnapshot As New TableLayoutPanel()
    Private ReadOnly LabelSnapshotTitle As New Label()
    Private ReadOnly LabelSnapshotPageProfileCaption As New Label()
    Private ReadOnly TextBoxSnapshotPageProfile As New TextBox()
    Private ReadOnly LabelSnapshotWidthCaption As New Label()
    Private ReadOnly TextBoxSnapshotWidthMm As New TextBox()
    Private ReadOnly LabelSnapshotHeightCaption As New Label()
    Private ReadOnly TextBoxSnapshotHeightMm As New TextBox()
    Private ReadOnly LabelSnapshotJsonCaption As New Label()
    Private ReadOnly TextBoxSnapshotJson As New TextBox()

    Private ReadOnly FlowLayoutPanelCommands As New FlowLayoutPanel()
    Private ReadOnly ButtonAddVersion As New Button()
    Private ReadOnly ButtonUpdateVersion As New Button()
    Private ReadOnly ButtonArchiveVersion As New Button()
    Private ReadOnly ButtonClear As New Button()
    Private ReadOnly ButtonTemplates As New Button()
    Private ReadOnly ButtonClose As New Button()

    Private ReadOnly DataGridViewVersions As New DataGridView()
    Private ReadOnly BindingSourceVersions As New BindingSource()

    Private ReadOnly TableLayoutPanelFooter As New TableLayoutPanel()
    Private ReadOnly LabelVersionCount As New Label()
    Private ReadOnly LabelStatusMessage As New Label()
End Class
