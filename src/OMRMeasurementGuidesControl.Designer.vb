Partial Public NotInheritable Class OMRMeasurementGuidesControl
    Inherits UserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRLanguageBridge_LanguageChanged
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly LabelTitle As Label
    Private ReadOnly CheckBoxHorizontalRuler As CheckBox
    Private ReadOnly CheckBoxVerticalRuler As CheckBox
    Private ReadOnly CheckBoxMouseCrosshair As CheckBox
    Private ReadOnly LabelXAxisColor As Label
    Private ReadOnly ComboBoxXAxisColor As ComboBox
    Private ReadOnly LabelYAxisColor As Label
    Private ReadOnly ComboBoxYAxisColor As ComboBox
    Private ReadOnly TableLayoutRoot As TableLayoutPanel

End Class
