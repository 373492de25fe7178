' Keeps named values for data binding in a dictionary whose keys ignore letter case, and turns
' them into display text on request. Every member trims the key first, so " Student.ID " and
' "student.id" reach the same entry. A blank or Nothing key is refused: SetValue throws, and the
' lookup and remove members report False. TryGetText builds on TryGetValue and treats a stored
' Nothing as missing.
Imports System
Imports System.Collections.Generic
Imports System.Globalization

Public NotInheritable Class OMRDataBindingContext
    ''' <summary>
    ''' Keys are stored trimmed, and the OrdinalIgnoreCase comparer makes lookups ignore letter
    ''' case.
    ''' </summary>
    Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Sub SetValue(ByVal key As String, ByVal value As Object)
        Dim normalizedKey As String = (If(key, String.Empty)).Trim()
        If normalizedKey.Length = 0 Then
            Throw New ArgumentException("A data-binding key is required.", NameOf(key))
        End If

        ' The indexer adds a new entry or overwrites an existing one, so setting the same key
        ' twice keeps the last value.
        _values(normalizedKey) = value
    End Sub

    Public Function RemoveValue(ByVal key As String) As Boolean
        Dim normalizedKey As String = (If(key, String.Empty)).Trim()
        If normalizedKey.Length = 0 Then
            Return False
        End If

        Return _values.Remove(normalizedKey)
    End Function

    Public Sub Clear()
        _values.Clear()
    End Sub

    Public Function ContainsKey(ByVal key As String) As Boolean
        Dim normalizedKey As String = (If(key, String.Empty)).Trim()
        Return normalizedKey.Length > 0 AndAlso _values.ContainsKey(normalizedKey)
    End Function

    Public Function TryGetValue(ByVal key As String, ByRef value As Object) As Boolean
        ' The out value is cleared first, so a blank key leaves it as Nothing.
        value = Nothing

        Dim normalizedKey As String = (If(key, String.Empty)).Trim()
        If normalizedKey.Length = 0 Then
            Return False
        End If

        Return _values.TryGetValue(normalizedKey, value)
    End Function

    ''' <summary>
    ''' Returns False when the key is missing or its value is Nothing, so callers can fall back to
    ''' other text; a value that formats to an empty string still returns True.
    ''' </summary>
    Public Function TryGetText(ByVal key As String, ByRef textValue As String, Optional ByVal culture As CultureInfo = Nothing) As Boolean
        textValue = String.Empty

        Dim rawValue As Object = Nothing
        If Not TryGetValue(key, rawValue) OrElse rawValue Is Nothing Then
            Return False
        End If

        ' Without an explicit culture the current culture is used, so the decimal 1.5 gives "1,5"
        ' under de-DE and "1.5" under en-US.
        Dim effectiveCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)
        If TypeOf rawValue Is IFormattable Then
            ' IFormattable values get the general format with the chosen culture; other values go
            ' through Convert.ToString with the same culture.
            textValue = CType(rawValue, IFormattable).ToString(Nothing, effectiveCulture)
        Else
            textValue = Convert.ToString(rawValue, effectiveCulture)
        End If

        If textValue Is Nothing Then
            textValue = String.Empty
        End If

        Return True
    End Function
End Class
