Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing.Text
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Windows.Forms

Partial Public Class UpdateForm

End Class
