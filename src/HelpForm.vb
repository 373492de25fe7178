Imports System.Windows.Forms

Partial Public Class HelpForm

End Class
