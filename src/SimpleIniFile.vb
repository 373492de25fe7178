' Keeps INI-style settings in memory as case-insensitive sections of case-insensitive key/value
' strings. Load replaces the contents from disk, tolerating a missing or unreadable file by ending
' up empty. The typed getters all go through GetString and fall back to a caller default when a
' value is absent or unparsable. The setters change memory only, so Save must be called to
' persist. Save rewrites the entire file, with four named sections first.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.IO
Imports System.Text

Friend Class SimpleIniFile

    Private ReadOnly IniFilePath As String
    ''' <summary>
    ''' Both the outer and inner dictionaries ignore case, so "window" and "Window" address the same
    ''' section, and keys behave the same way.
    ''' </summary>
    Private ReadOnly Sections As Dictionary(Of String, Dictionary(Of String, String))

    Public Sub New(ByVal filePath As String)
        IniFilePath = filePath
        Sections = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public Sub Load()
        ' Clearing first means a reload drops anything set in memory since the last load. A
        ' missing file leaves no settings at all.
        Sections.Clear()

        If Not File.Exists(IniFilePath) Then
            Return
        End If

        ' Keys that appear before any section header are stored under General.
        Dim currentSectionName As String = "General"

        Try
            Dim lines As String() = File.ReadAllLines(IniFilePath)
            For i As Integer = 0 To lines.Length - 1
                Dim line As String = lines(i).Trim()
                If line.Length = 0 Then
                    Continue For
                End If
                If line.StartsWith(";", StringComparison.Ordinal) OrElse
                   line.StartsWith("#", StringComparison.Ordinal) Then
                    Continue For
                End If

                ' Length > 2 rejects "[]". A header like "[ ]" trims to empty, which
                ' GetOrCreateSection maps to General.
                If line.StartsWith("[", StringComparison.Ordinal) AndAlso
                   line.EndsWith("]", StringComparison.Ordinal) AndAlso
                   line.Length > 2 Then
                    currentSectionName = line.Substring(1, line.Length - 2).Trim()
                    ' Creates the section even if it has no keys, so an empty header survives a
                    ' Save.
                    GetOrCreateSection(currentSectionName)
                    Continue For
                End If

                Dim equalsIndex As Integer = line.IndexOf("="c)
                ' Skips lines with no '=' or with '=' first. Only the first '=' splits, so "a=b=c"
                ' stores key "a" with value "b=c".
                If equalsIndex <= 0 Then
                    Continue For
                End If

                Dim keyName As String = line.Substring(0, equalsIndex).Trim()
                Dim valueText As String = line.Substring(equalsIndex + 1).Trim()
                If keyName.Length = 0 Then
                    Continue For
                End If

                ' A repeated key overwrites the earlier one, so the last occurrence in the file
                ' wins.
                GetOrCreateSection(currentSectionName)(keyName) = valueText
            Next
        Catch
            Sections.Clear()
        End Try
    End Sub

    Public Function ContainsKey(ByVal sectionName As String, ByVal keyName As String) As Boolean
        Dim section As Dictionary(Of String, String) = Nothing
        ' Unlike GetOrCreateSection, the section name is used as given, without trimming or
        ' mapping blank to General.
        If Not Sections.TryGetValue(sectionName, section) Then
            Return False
        End If
        Return section.ContainsKey(keyName)
    End Function

    Public Function GetString(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As String) As String
        Dim section As Dictionary(Of String, String) = Nothing
        If Not Sections.TryGetValue(sectionName, section) Then
            Return defaultValue
        End If

        Dim value As String = Nothing
        If Not section.TryGetValue(keyName, value) Then
            Return defaultValue
        End If

        Return value
    End Function

    Public Function GetInteger(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Integer) As Integer
        Dim parsedValue As Integer
        ' A missing key yields an empty string, which fails to parse and returns the default.
        ' Parsing uses the invariant culture, so an optional sign and surrounding whitespace are
        ' accepted.
        If Integer.TryParse(GetString(sectionName, keyName, String.Empty), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If
        Return defaultValue
    End Function

    Public Function GetBoolean(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Boolean) As Boolean
        Dim text As String = GetString(sectionName, keyName, String.Empty)
        Dim parsedValue As Boolean
        ' Accepts "true"/"false" in any case, and also "1" and "0". Anything else returns the
        ' default.
        If Boolean.TryParse(text, parsedValue) Then
            Return parsedValue
        End If
        If text = "1" Then
            Return True
        End If
        If text = "0" Then
            Return False
        End If
        Return defaultValue
    End Function

    Public Sub SetString(ByVal sectionName As String, ByVal keyName As String, ByVal value As String)
        ' Nothing is stored as an empty string, so Save never writes a null value.
        GetOrCreateSection(sectionName)(keyName) = If(value, String.Empty)
    End Sub

    Public Sub SetInteger(ByVal sectionName As String, ByVal keyName As String, ByVal value As Integer)
        SetString(sectionName, keyName, value.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetBoolean(ByVal sectionName As String, ByVal keyName As String, ByVal value As Boolean)
        ' Boolean.ToString writes "True" or "False", which GetBoolean reads back through
        ' Boolean.TryParse.
        SetString(sectionName, keyName, value.ToString())
    End Sub

    Public Sub Save()
        ' For a bare file name the directory is empty, and no directory is created.
        Dim directoryPath As String = Path.GetDirectoryName(IniFilePath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        Dim utf8WithoutBom As New UTF8Encoding(False)
        ' False means overwrite: the file is rebuilt from memory each time, in UTF-8 without a
        ' byte order mark.
        Using writer As New StreamWriter(IniFilePath, False, utf8WithoutBom)
            writer.WriteLine("; OMR Sheet Designer settings")
            writer.WriteLine("; This file is updated automatically by the application.")
            writer.WriteLine()

            ' These four sections always come first, in this order, and only if they exist in
            ' memory.
            WriteSectionIfExists(writer, "Window")
            WriteSectionIfExists(writer, "Panels")
            WriteSectionIfExists(writer, "Workspace")
            WriteSectionIfExists(writer, "FloatingButton")

            ' The remaining sections follow in dictionary enumeration order. Preferred ones are
            ' skipped so they are not written twice.
            For Each section As KeyValuePair(Of String, Dictionary(Of String, String)) In Sections
                If IsPreferredSection(section.Key) Then
                    Continue For
                End If
                WriteSection(writer, section.Key, section.Value)
            Next
        End Using
    End Sub

    Private Function GetOrCreateSection(ByVal sectionName As String) As Dictionary(Of String, String)
        ' A null or blank name maps to General and other names are trimmed, so Load and SetString
        ' agree on section identity.
        Dim normalizedSectionName As String = If(String.IsNullOrWhiteSpace(sectionName), "General", sectionName.Trim())
        Dim section As Dictionary(Of String, String) = Nothing

        If Sections.TryGetValue(normalizedSectionName, section) Then
            Return section
        End If

        section = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Sections.Add(normalizedSectionName, section)
        Return section
    End Function

    Private Sub WriteSectionIfExists(ByVal writer As StreamWriter, ByVal sectionName As String)
        Dim section As Dictionary(Of String, String) = Nothing
        If Sections.TryGetValue(sectionName, section) Then
            WriteSection(writer, sectionName, section)
        End If
    End Sub

    Private Sub WriteSection(ByVal writer As StreamWriter, ByVal sectionName As String, ByVal sectionValues As Dictionary(Of String, String))
        ' Keys and values are written exactly as stored. Load trims them when reading back.
        writer.WriteLine("[" & sectionName & "]")
        For Each entry As KeyValuePair(Of String, String) In sectionValues
            writer.WriteLine(entry.Key & "=" & entry.Value)
        Next
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' The check ignores case to match the Sections comparer, so a section stored as "window" is
    ''' still treated as preferred.
    ''' </summary>
    Private Function IsPreferredSection(ByVal sectionName As String) As Boolean
        Return String.Equals(sectionName, "Window", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(sectionName, "Panels", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(sectionName, "Workspace", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(sectionName, "FloatingButton", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
