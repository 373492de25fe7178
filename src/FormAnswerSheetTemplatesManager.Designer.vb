<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAnswerSheetTemplatesManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FormAnswerSheetTemplatesManager"
    End Sub

    Private ReadOnly TableLayoutPanelMain As New TableLayoutPanel()

    Private ReadOnly PanelHeader As New Panel()
    Private ReadOnly LabelWindowTitle As New Label()
    Private ReadOnly LabelWindowDescription As New Label()

    Private ReadOnly PanelEditorHost As New Panel()
    Private ReadOnly TableLayoutPanelEditor As New TableLayoutPanel()

    Private ReadOnly LabelTemplateNameCaption As New Label()
    Private ReadOnly TextBoxTemplateName As New TextBox()

    Private ReadOnly LabelPageProfileCaption As New Label()
    Private ReadOnly ComboBoxPageProfile As New ComboBox()

    Private ReadOnly LabelLogicalWidthCaption As New Label()
    Private ReadOnly TextBoxLogicalWidthMm As New TextBox()

    Private ReadOnly LabelLogicalHeightCaption As New Label()
    Private ReadOnly TextBoxLogicalHeightMm As New TextBox()

    Private ReadOnly LabelTemplateStatusCaption As New Label()
    Private ReadOnly ComboBoxTemplateStatus As New ComboBox()

    Private ReadOnly LabelIsLockedCaption As New Label()
    Private ReadOnly CheckBoxIsLocked As New CheckBox()

    Private ReadOnly LabelLayoutJsonCaption As New Label()
    Private ReadOnly TextBoxLayoutDefinitionJson As New TextBox()

    Private ReadOnly FlowLayoutPanelCommands As New FlowLayoutPanel()
    Private ReadOnly ButtonAdd As New Button()
    Private ReadOnly ButtonUpdate As New Button()
    Private ReadOnly ButtonDeactivate As New Button()
    Private ReadOnly ButtonClear As New Button()
    Private ReadOnly ButtonClose As New Button()

    Private ReadOnly DataGridViewTemplates As New DataGridView()
    Private ReadOnly BindingSourceTemplates As New BindingSource()
    Private ReadOnly TableLayoutPanelFooter As New TableLayoutPanel()
    Private ReadOnly LabelTemplateCount As New Label()
    Private ReadOnly LabelStatusMessage As New Label()
End Class
