Partial Class OMRAnswerSheetQuestionBankWindow
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf FloatingQuestionBank_LanguageChanged
            StopQuestionDrag()
            RemoveHandler QuestionDragTimer.Tick, AddressOf QuestionDragTimer_Tick
            QuestionDragTimer.Dispose()
            QuestionToolTip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly HeaderPanel As New Panel()
    Private ReadOnly HeaderLabel As New Label()
    Private ReadOnly ComboBoxQuestionType As New ComboBox()
    Private ReadOnly TextBoxSearch As New TextBox()
    Private ReadOnly PanelSearchAndFontSize As New Panel()
    Private ReadOnly ComboBoxQuestionFontSize As New ComboBox()
    Private ReadOnly QuestionCardsHost As New FlowLayoutPanel()
    Private ReadOnly LabelQuestionCount As New Label()
    Private ReadOnly LabelEmptyState As New Label()
    Private ReadOnly QuestionToolTip As New ToolTip()
    Private ReadOnly QuestionDragTimer As New Timer()
End Class
