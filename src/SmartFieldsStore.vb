' Persists a list of reserved text entries, each optionally marked favorite, as a versioned JSON
' file under local application data. Loading is lenient: it drops blanks and case-insensitive
' duplicates and quietly caps favorites at MaxFavorites. Saving is strict: duplicates, over-long
' or multi-line text, and too many favorites raise InvalidDataException before anything is
' written. A save writes a uniquely named temp file, then swaps it into place and keeps a .bak
' copy of the previous file.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public NotInheritable Class SmartFieldEntry

    <JsonPropertyName("text")>
    Public Property Text As String = String.Empty

    <JsonPropertyName("favorite")>
    Public Property Favorite As Boolean
End Class

Public NotInheritable Class SmartFieldsDocument
    <JsonPropertyName("schemaVersion")>
    Public Property SchemaVersion As Integer = 1

    <JsonPropertyName("entries")>
    Public Property Entries As New List(Of SmartFieldEntry)()
End Class

Public NotInheritable Class SmartFieldsStore
    ''' <summary>
    ''' Both load and save enforce this cap. The save error text states the number 20 literally
    ''' rather than reading this constant.
    ''' </summary>
    Public Const MaxFavorites As Integer = 20

    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property FilePath As String
        Get
            Return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "OMRSheetDesigner",
                "SmartFields.json")
        End Get
    End Property

    Public Shared Function LoadEntries() As List(Of SmartFieldEntry)
        Dim storePath = SmartFieldsStore.FilePath
        If Not File.Exists(storePath) Then
            Return New List(Of SmartFieldEntry)()
        End If

        Dim document = JsonSerializer.Deserialize(Of SmartFieldsDocument)(File.ReadAllText(storePath, Encoding.UTF8))
        ' Only schema version 1 is accepted. A file holding JSON null, or one with no entries
        ' array, is rejected rather than read as empty.
        If document Is Nothing OrElse document.SchemaVersion <> 1 OrElse document.Entries Is Nothing Then
            Throw New InvalidDataException("Unsupported or incomplete SmartFields.json file.")
        End If

        Dim entries As New List(Of SmartFieldEntry)()
        Dim favoriteCount = 0
        For Each sourceEntry In document.Entries
            Dim text = (If(sourceEntry?.Text, String.Empty)).Trim()
            ' The duplicate check scans the list each time, and the first occurrence's casing is
            ' the one kept.
            If text.Length = 0 OrElse entries.Exists(Function(existing) String.Equals(existing.Text, text, StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If

            ' Favorites beyond the cap keep their entry but lose the flag. For example, 25
            ' favorites load as 20 flagged followed by 5 unflagged.
            Dim favorite = sourceEntry.Favorite AndAlso favoriteCount < MaxFavorites
            If favorite Then favoriteCount += 1
            entries.Add(New SmartFieldEntry() With {.Text = text, .Favorite = favorite})
        Next

        Return entries
    End Function

    Public Shared Sub SaveEntries(entries As IList(Of SmartFieldEntry))
        If entries Is Nothing Then Throw New ArgumentNullException(NameOf(entries))

        Dim toSave As New List(Of SmartFieldEntry)()
        Dim favoriteCount = 0
        For Each sourceEntry In entries
            Dim text = (If(sourceEntry?.Text, String.Empty)).Trim()
            ' Blank entries are skipped silently, while every other problem below throws.
            If text.Length = 0 Then Continue For
            If text.Length > 250 OrElse text.Contains(vbCr) OrElse text.Contains(vbLf) Then
                Throw New InvalidDataException("Reserved text must be a single line (up to 250 characters).")
            End If
            If toSave.Exists(Function(existing) String.Equals(existing.Text, text, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidDataException("A reserved word is listed more than once.")
            End If
            If sourceEntry.Favorite Then favoriteCount += 1
            toSave.Add(New SmartFieldEntry() With {.Text = text, .Favorite = sourceEntry.Favorite})
        Next

        ' The total is checked after the loop, so a list with too many favorites throws before any
        ' file is touched.
        If favoriteCount > MaxFavorites Then
            Throw New InvalidDataException("Only 20 favorite reserved words are allowed.")
        End If

        Dim storePath = SmartFieldsStore.FilePath
        Directory.CreateDirectory(Path.GetDirectoryName(storePath))
        Dim json = JsonSerializer.Serialize(New SmartFieldsDocument() With {.Entries = toSave}, New JsonSerializerOptions() With {.WriteIndented = True})
        ' The GUID gives each save its own temp name, so two saves never write the same temp file.
        Dim tempPath = storePath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(tempPath, json, New UTF8Encoding(False))
            If File.Exists(storePath) Then
                ' The backup is overwritten on each save, so it holds only the version just before
                ' this save.
                File.Copy(storePath, storePath & ".bak", True)
            End If
            ' File.Replace needs an existing destination, so a first save moves the temp file into
            ' place instead.
            If File.Exists(storePath) Then File.Replace(tempPath, storePath, Nothing) Else File.Move(tempPath, storePath)
        Finally
            ' After a successful swap the temp file no longer exists. This only removes a leftover
            ' when an earlier step failed.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        End Try
    End Sub
End Class
