<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormExamQuestionBlocksManager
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
        components = New System.ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FormExamQuestionBlocksManager"
    End Sub

    Private ReadOnly TableLayoutPanelMain As New TableLayoutPanel()

    Private ReadOnly PanelHeader As New Panel()
    Private ReadOnly LabelWindowTitle As New Label()
    Private ReadOnly LabelWindowDescription As New Label()

    Private ReadOnly PanelVersionSelectionHost As New Panel()
    Private ReadOnly TableLayoutPanelVersionSelection As New TableLayoutPanel()
    Private ReadOnly LabelExamSheetVersionCaption As New Label()
    Private ReadOnly ComboBoxExamSheetVersion As New ComboBox()
    Private ReadOnly LabelSelectedVersionPageSizeCaption As New Label()
    Private ReadOnly TextBoxSelectedVersionPageSize As New TextBox()
    Private ReadOnly LabelSelectedVersionState As New Label()

    Private ReadOnly PanelEditorHost As New Panel()
    Private ReadOnly TableLayoutPanelEditor As New TableLayoutPanel()
    Private ReadOnly LabelBlockOrderCaption As New Label()
    Private ReadOnly TextBoxBlockOrder As New TextBox()
    Private ReadOnly LabelBlockTitleCaption As New Label()
    Private ReadOnly TextBoxBlockTitle As New TextBox()
    Private ReadOnly LabelQuestionTypeCaption As New Label()
    Private ReadOnly ComboBoxQuestionType As New ComboBox()
    Private ReadOnly LabelStartQuestionNumberCaption As New Label()
    Private ReadOnly TextBoxStartQuestionNumber As New TextBox()
    Private ReadOnly LabelQuestionCountCaption As New Label()
    Private ReadOnly TextBoxQuestionCount As New TextBox()
    Private ReadOnly LabelOptionCountCaption As New Label()
    Private ReadOnly TextBoxOptionCount As New TextBox()
    Private ReadOnly LabelItemsPerColumnCaption As New Label()
    Private ReadOnly TextBoxItemsPerColumn As New TextBox()
    Private ReadOnly LabelPositionXCaption As New Label()
    Private ReadOnly TextBoxPositionXmm As New TextBox()
    Private ReadOnly LabelPositionYCaption As New Label()
    Private ReadOnly TextBoxPositionYmm As New TextBox()
    Private ReadOnly LabelWidthCaption As New Label()
    Private ReadOnly TextBoxWidthMm As New TextBox()
    Private ReadOnly LabelHeightCaption As New Label()
    Private ReadOnly TextBoxHeightMm As New TextBox()
    Private ReadOnly LabelBlockDefinitionJsonCaption As New Label()
    Private ReadOnly TextBoxBlockDefinitionJson As New TextBox()

    Private ReadOnly FlowLayoutPanelCommands As New FlowLayoutPanel()
    Private ReadOnly ButtonAdd As New Button()
    Private ReadOnly ButtonUpdate As New Button()
    Private ReadOnly ButtonDelete As New Button()
    Private ReadOnly ButtonClear As New Button()
    Private ReadOnly ButtonClose As New Button()

    Private ReadOnly DataGridViewBlocks As New DataGridView()
    Private ReadOnly BindingSourceBlocks As New BindingSource()

    Private ReadOnly TableLayoutPanelFooter As New TableLayoutPanel()
    Private ReadOnly LabelBlockCount As New Label()
    Private ReadOnly LabelStatusMessage As New Label()
End Class
