Imports System.Windows.Forms

Partial Public Class FormHelpers
    End Class
