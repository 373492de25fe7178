' Builds pipe-separated answer-map tags and maps option keys to 1-based option numbers. BuildTag
' clamps the question, paragraph and option numbers to at least 1. It adds a bank segment only for
' a positive id and ends with the key's token from BuildUnicodeToken. All numbers are formatted
' with the invariant culture, so tags do not vary with the machine locale.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization

Public NotInheritable Class OMRAnswerMapTagCodec

    ''' <summary>
    ''' A private constructor stops instantiation, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: BuildTag(0, 3, 0, 2, "A") gives "AM1|Q003|P001|O02|U0041". The bank segment is
    ''' skipped, and paragraph 0 becomes 1. Padding only sets a minimum width, so question 1234
    ''' yields Q1234.
    ''' </summary>
    Public Shared Function BuildTag(bankQuestionId As Long, sheetQuestionNumber As Integer, paragraphNumber As Integer, optionIndex As Integer, optionKey As String) As String
        Dim questionNumber As Integer = Math.Max(1, sheetQuestionNumber)
        Dim paragraph As Integer = Math.Max(1, paragraphNumber)
        Dim optionNumber As Integer = Math.Max(1, optionIndex)
        Dim parts As New List(Of String) From {"AM1"}

        If bankQuestionId > 0L Then
            parts.Add("B" & bankQuestionId.ToString(CultureInfo.InvariantCulture))
        End If

        parts.Add("Q" & questionNumber.ToString("000", CultureInfo.InvariantCulture))
        parts.Add("P" & paragraph.ToString("000", CultureInfo.InvariantCulture))
        parts.Add("O" & optionNumber.ToString("00", CultureInfo.InvariantCulture))
        parts.Add(BuildUnicodeToken(optionKey))

        Return String.Join("|", parts)
    End Function

    ''' <summary>
    ''' A null or blank key gives "U0000". Otherwise each code point becomes U plus uppercase hex,
    ''' four digits inside the BMP and six beyond it, joined by hyphens, so "AB" gives
    ''' "U0041-U0042".
    ''' </summary>
    Public Shared Function BuildUnicodeToken(optionKey As String) As String
        Dim key As String = If(optionKey, String.Empty).Trim()
        If key.Length = 0 Then
            Return "U0000"
        End If

        Dim tokens As New List(Of String)()
        Dim index As Integer = 0
        While index < key.Length
            Dim codePoint As Integer = Char.ConvertToUtf32(key, index)
            tokens.Add("U" & codePoint.ToString(If(codePoint <= 65535, "X4", "X6"), CultureInfo.InvariantCulture))
            ' A surrogate pair was read as one code point, so both UTF-16 units are skipped.
            If Char.IsHighSurrogate(key(index)) Then
                index += 2
            Else
                index += 1
            End If
        End While

        Return String.Join("-", tokens)
    End Function

    ''' <summary>
    ''' Keys are trimmed and compared ordinally. The two True / False words are checked only for
    ''' that question type, and then the ten-letter list maps to positions 1 to 10.
    ''' </summary>
    Public Shared Function InferOptionIndex(optionKey As String, questionType As String) As Integer
        Dim key As String = If(optionKey, String.Empty).Trim()

        If String.Equals(questionType, "True / False", StringComparison.OrdinalIgnoreCase) Then
            If String.Equals(key, "صح", StringComparison.Ordinal) Then
                Return 1
            End If
            If String.Equals(key, "خطأ", StringComparison.Ordinal) Then
                Return 2
            End If
        End If

        Dim letters As String() = {"أ", "ب", "ج", "د", "هـ", "و", "ز", "ح", "ط", "ي"}
        For i As Integer = 0 To letters.Length - 1
            If String.Equals(key, letters(i), StringComparison.Ordinal) Then
                Return i + 1
            End If
        Next

        ' Any key that is not recognised, including an empty one, falls back to option 1.
        Return 1
    End Function

End Class
