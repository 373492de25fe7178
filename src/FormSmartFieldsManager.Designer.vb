Imports System.Windows.Forms

Partial Public NotInheritable Class FormSmartFieldsManager
    Inherits Form

    Private ReadOnly _wordInput As TextBox
    Private ReadOnly _wordsList As ListBox
    Private ReadOnly _addButton As Button
    Private ReadOnly _deleteButton As Button
    Private ReadOnly _favoriteButton As Button
    Private ReadOnly _saveButton As Button
    Private ReadOnly _drawButton As Button

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf SmartFieldsLanguageChanged
            If _starImage IsNot Nothing Then _starImage.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
