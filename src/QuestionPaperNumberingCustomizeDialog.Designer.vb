Partial Friend NotInheritable Class QuestionPaperNumberingCustomizeDialog
    Inherits Form

    Private ReadOnly ButtonCharactersMode As Button
    Private ReadOnly ButtonSymbolEmojiMode As Button
    Private ReadOnly LabelCharacters As Label
    Private ReadOnly TextBoxMarkers As TextBox
    Private ReadOnly LabelCharactersHint As Label
    Private ReadOnly LabelQuickSymbols As Label
    Private ReadOnly ComboBoxQuickSymbols As ComboBox
    Private ReadOnly LabelSymbolHint As Label
    Private ReadOnly ButtonSaveCharacters As Button
    Private ReadOnly ButtonRemoveNumbering As Button

End Class
