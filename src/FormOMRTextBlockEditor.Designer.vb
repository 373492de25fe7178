Option Explicit On
Option Infer Off
Option Strict On
Partial Public NotInheritable Class FormOMRTextBlockEditor
    Inherits Form

    Private ReadOnly Editor As New RichTextBox
    Private ReadOnly FontChooser As New ComboBox
    Private ReadOnly FontSizeValue As New NumericUpDown
    Private ReadOnly WidthValue As New NumericUpDown
    Private ReadOnly BoldToggle As New CheckBox
    Private ReadOnly ItalicToggle As New CheckBox
    Private ReadOnly UnderlineToggle As New CheckBox
    Private ReadOnly StrikeToggle As New CheckBox
    Private ReadOnly DirectionChooser As New ComboBox
    Private ReadOnly AlignChooser As New ComboBox
    Private ReadOnly BulletsButton As New Button
    Private ReadOnly ColorButton As New Button
    Private ReadOnly CopyButton As New Button
    Private ReadOnly CutButton As New Button
    Private ReadOnly PasteButton As New Button
    Private ReadOnly AddButton As New Button
    Private ReadOnly DismissButton As New Button

End Class
