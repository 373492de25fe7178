' Describes one formatted run of text by StartIndex and Length, with its own font family, point
' size, ARGB colour and bold, italic, underline and strike-through flags.
Option Strict On
Option Explicit On
Option Infer Off

Public Class OMRTextBlockSpan
    ''' <summary>
    ''' With both defaults at 0, a new span covers no characters until they are set.
    ''' </summary>
    Public Property StartIndex As Integer = 0
    Public Property Length As Integer = 0
    Public Property FontFamily As String = "Segoe UI"
    Public Property FontSizePt As Double = 12
    Public Property ColorArgb As Integer = System.Drawing.Color.Black.ToArgb()
    Public Property IsBold As Boolean = False
    Public Property IsItalic As Boolean = False
    Public Property IsUnderline As Boolean = False
    Public Property IsStrikeThrough As Boolean = False

End Class
