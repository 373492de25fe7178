Imports System.Windows.Forms

Partial Class ThemedButton
End Class
