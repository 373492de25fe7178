Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports SkiaSharp.Views.Desktop
Imports SkiaSharp
Imports ZXing
Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class OMRShellForm

#Region "Ribbon Tab Bars"

#End Region

End Class
