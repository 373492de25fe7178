Partial Public NotInheritable Class QuestionPaperQuestionBankInsertDialog
    Inherits Form

    Private ReadOnly ComboBoxQuestionType As New ComboBox()
    Private ReadOnly TextBoxSearch As New TextBox()
    Private ReadOnly ListViewQuestions As New ListView()
    Private ReadOnly TextBoxPreview As New TextBox()
    Private ReadOnly LabelStatus As New Label()
    Private ReadOnly ButtonInsert As New Button()
    Private ReadOnly ButtonCancel As New Button()

End Class
