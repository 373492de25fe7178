Partial Public NotInheritable Class FormOMRSymbolPicker
    Inherits Form

    Private ReadOnly _tabs As New TabControl
    Private ReadOnly _search As New TextBox
    Private ReadOnly _selected As New TextBox
    Private ReadOnly _fontChooser As New ComboBox
    Private ReadOnly _sizeChooser As New NumericUpDown
    Private ReadOnly _insert As New Button
    Private ReadOnly _clear As New Button
    Private ReadOnly _backspace As New Button
    Private ReadOnly _copy As New Button
    Private ReadOnly _tip As New ToolTip

End Class
