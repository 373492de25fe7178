Option Strict On
Option Explicit On

Partial Friend NotInheritable Class FormQuestionPaperBorderSettings
    Inherits Form

    Private ReadOnly ComboBoxStyle As ComboBox
    Private ReadOnly NumericLineThickness As NumericUpDown
    Private ReadOnly NumericBorderGap As NumericUpDown
    Private ReadOnly NumericPageEdgeDistance As NumericUpDown
    Private ReadOnly NumericContentPadding As NumericUpDown
    Private ReadOnly NumericMarginTop As NumericUpDown
    Private ReadOnly NumericMarginRight As NumericUpDown
    Private ReadOnly NumericMarginBottom As NumericUpDown
    Private ReadOnly NumericMarginLeft As NumericUpDown
    Private ReadOnly ButtonColor As Button
    Private ReadOnly PreviewControl As QuestionPaperBorderPreviewControl
    Private ReadOnly ButtonOK As Button
    Private ReadOnly ButtonCancelValue As Button
End Class
