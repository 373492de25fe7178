' Pairs a character Position, defaulting to 1, with an ARGB colour that defaults to red.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text.Json.Serialization

Public Class OMRTextCharacterColorOverride
    Public Property Position As Integer = 1
    Public Property ColorArgb As Integer = System.Drawing.Color.Red.ToArgb()

End Class
