Partial Class FormSaveAsTemplate
    Inherits Form

    Private ReadOnly TextBoxTemplateName As TextBox
    Private ReadOnly ButtonSave As Button
    Private ReadOnly ButtonCancel As Button
End Class
