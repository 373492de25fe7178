Partial Public Class FormOMRAutoSaveRecovery
    Inherits Form

    Private ReadOnly _listView As New ListView()
    Private ReadOnly _buttonRecover As New Button()
    Private ReadOnly _buttonDelete As New Button()
    Private ReadOnly _buttonCancel As New Button()
    Private ReadOnly _thumbnailList As New ImageList()

End Class
