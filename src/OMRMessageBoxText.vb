' Builds message-box text from translations stored under the "OMRMessageBoxes." key prefix, keeps
' the English fallback's leading and trailing spaces, and turns literal \n sequences into line
' breaks.
Imports System.Globalization

Public NotInheritable Class OMRMessageBoxText
    Private Sub New()
    End Sub

    Public Shared Function T(key As String, englishFallback As String) As String
        Dim translated As String = OMRLanguageBridge.T("OMRMessageBoxes." & key, englishFallback)
        ' Only plain spaces are counted. For " Total: ", one leading space and one trailing space
        ' are restored if the translation dropped them.
        Dim leadingCount As Integer = englishFallback.Length - englishFallback.TrimStart(" "c).Length
        Dim trailingCount As Integer = englishFallback.Length - englishFallback.TrimEnd(" "c).Length

        If leadingCount > 0 AndAlso Not translated.StartsWith(" ", StringComparison.Ordinal) Then
            translated = New String(" "c, leadingCount) & translated
        End If

        If trailingCount > 0 AndAlso Not translated.EndsWith(" ", StringComparison.Ordinal) Then
            translated &= New String(" "c, trailingCount)
        End If

        Return translated.Replace("\n", Environment.NewLine)
    End Function

    Public Shared Function F(key As String, englishFallback As String, ParamArray values() As Object) As String
        Dim template As String = T(key, englishFallback)

        Try
            Return String.Format(CultureInfo.CurrentCulture, template, values)
        Catch ex As FormatException
            Return String.Format(CultureInfo.CurrentCulture, englishFallback.Replace("\n", Environment.NewLine), values)
        End Try
    End Function

End Class
