Partial Class FormNewTemplate
    Inherits System.Windows.Forms.Form

    Private ReadOnly LabelTitle As Label
    Private ReadOnly LabelTemplateName As Label
    Private ReadOnly TextBoxTemplateName As TextBox
    Private ReadOnly LabelCreatedAt As Label
    Private ReadOnly TextBoxCreatedAt As TextBox
    Private ReadOnly LabelChooseSheetType As Label
    Private ReadOnly PanelQuestionPaperType As Panel
    Private ReadOnly PictureBoxQuestionPaperType As PictureBox
    Private ReadOnly LabelQuestionPaperType As Label
    Private ReadOnly PanelAnswerSheetType As Panel
    Private ReadOnly PictureBoxAnswerSheetType As PictureBox
    Private ReadOnly LabelAnswerSheetType As Label
    Private ReadOnly ButtonSaveTemplate As Button
    Private ReadOnly ButtonCancelTemplate As Button

End Class
