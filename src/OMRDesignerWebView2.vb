' Sends Ctrl+C, Ctrl+V, Ctrl+X and a Delete pressed without Control or Alt to
' DesignerShortcutPressed handlers first. It consumes the key only when a handler marks it handled
' or suppressed, while other keys and unclaimed shortcuts go on to the base WebView2 processing.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.Web.WebView2.WinForms

Friend NotInheritable Class OMRDesignerWebView2
    Inherits WebView2

    Public Event DesignerShortcutPressed As KeyEventHandler

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim key = keyData And Keys.KeyCode
        Dim modifiers = keyData And Keys.Modifiers
        Dim hasControl = (modifiers And Keys.Control) = Keys.Control
        Dim hasAlt = (modifiers And Keys.Alt) = Keys.Alt

        ' Shift is not checked, so Ctrl+Shift+C also qualifies, and likewise Shift+Delete below.
        Dim isClipboardShortcut = hasControl AndAlso Not hasAlt AndAlso (
            key = Keys.C OrElse
            key = Keys.V OrElse
            key = Keys.X)
        Dim isDeleteShortcut = Not hasControl AndAlso Not hasAlt AndAlso key = Keys.Delete

        If isClipboardShortcut OrElse isDeleteShortcut Then
            Dim eventArgs As New KeyEventArgs(keyData)
            RaiseEvent DesignerShortcutPressed(Me, eventArgs)
            ' Returning True ends command-key processing, so the key is not passed on.
            If eventArgs.Handled OrElse eventArgs.SuppressKeyPress Then
                Return True
            End If
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
