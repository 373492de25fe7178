Option Strict On
Option Explicit On

Partial Public NotInheritable Class OMRMeasurementToolsControl

    Private ReadOnly LabelTitle As New Label()
    Private ReadOnly ButtonDistance As New Button()
    Private ReadOnly ButtonReferencePoint As New Button()
    Private ReadOnly CheckBoxHorizontalCenter As New CheckBox()
    Private ReadOnly CheckBoxVerticalCenter As New CheckBox()
    Private ReadOnly ButtonHorizontalSymmetry As New Button()
    Private ReadOnly ButtonVerticalSymmetry As New Button()
    Private ReadOnly LabelDisplayMode As New Label()
    Private ReadOnly ComboBoxDisplayMode As New ComboBox()
    Private ReadOnly LabelMeasurementColor As New Label()
    Private ReadOnly ComboBoxMeasurementColor As New ComboBox()
    Private ReadOnly ButtonClearLast As New Button()
    Private ReadOnly ButtonClearAll As New Button()

    Private ReadOnly RootLayout As New TableLayoutPanel()
    Private ReadOnly ToolTipMain As New ToolTip()

End Class
