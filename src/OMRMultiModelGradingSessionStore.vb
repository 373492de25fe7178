' Holds two things: an in-memory published grading package, and session files on disk. The
' published package is either a single correction-map snapshot or a combined multi-map session
' JSON, and all three publication fields sit behind one lock. On disk there is one current-session
' file plus one saved copy per session id. Publish checks every map with InspectSnapshot, checks
' that students are unique across maps, then builds one JSON document; PublishSingle and Publish
' each clear the other's slot. Save and SelectCurrent first call PreserveLegacySession, and
' ListSavedSessions merges both locations by session id, keeping the newest copy.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Public NotInheritable Class OMRMultiModelGradingSessionStore
    ''' <summary>
    ''' Used only for session files: indented output, and case-insensitive property matching on
    ''' read. Publish serializes with default options, so the published package keeps the camel-case
    ''' names written in its anonymous types.
    ''' </summary>
    Private Shared ReadOnly _jsonOptions As New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }
    ''' <summary>
    ''' A single lock covers all three fields below, so a reader never sees the id of one publish
    ''' paired with the JSON of another.
    ''' </summary>
    Private Shared ReadOnly _publicationLock As New Object()
    ''' <summary>
    ''' After any PublishSingle or Publish, at most one of this field and _publishedSingleJson is
    ''' non-empty.
    ''' </summary>
    Private Shared _publishedJson As String = String.Empty
    Private Shared _publishedSessionId As String = String.Empty
    Private Shared _publishedSingleJson As String = String.Empty

    Public Shared ReadOnly Property PublishedPackageJson As String
        Get
            SyncLock _publicationLock
                Return _publishedJson
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Prefers the multi-map package and falls back to the single snapshot; returns an empty string
    ''' when neither is set.
    ''' </summary>
    Public Shared ReadOnly Property ActivePackageJson As String
        Get
            SyncLock _publicationLock
                If _publishedJson.Length > 0 Then Return _publishedJson
                Return _publishedSingleJson
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property PublishedSinglePackageJson As String
        Get
            SyncLock _publicationLock
                Return _publishedSingleJson
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' True only for a multi-map package; a single snapshot published with PublishSingle does not
    ''' count.
    ''' </summary>
    Public Shared ReadOnly Property HasPublishedSession As Boolean
        Get
            SyncLock _publicationLock
                Return _publishedJson.Length > 0
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property PublishedSessionId As String
        Get
            SyncLock _publicationLock
                Return _publishedSessionId
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The snapshot is validated before the lock is taken, so a bad snapshot throws and leaves the
    ''' previous publication in place. The counts it returns are discarded here.
    ''' </summary>
    Public Shared Sub PublishSingle(snapshotJson As String)
        Dim items = 0
        Dim score = 0.0
        Dim message = String.Empty
        If Not InspectSnapshot(snapshotJson, items, score, message) Then Throw New InvalidDataException(message)
        SyncLock _publicationLock
            _publishedSingleJson = snapshotJson
            _publishedJson = String.Empty
            _publishedSessionId = String.Empty
        End SyncLock
    End Sub

    ''' <summary>
    ''' All checks and the JSON build finish before the lock is taken, so any failure throws without
    ''' touching the current publication.
    ''' </summary>
    Public Shared Sub Publish(session As OMRMultiModelSessionData)
        If session Is Nothing OrElse session.Maps Is Nothing OrElse session.Maps.Count = 0 Then Throw New InvalidDataException("The session contains no correction maps.")
        If String.IsNullOrWhiteSpace(session.SessionId) Then Throw New InvalidDataException("Invalid session ID.")
        Dim mapPayloads As New List(Of Object)()
        ' These sets span the whole session, not one map, so a student may appear in only one map.
        ' Names and numbers are compared ignoring case.
        Dim studentIds As New HashSet(Of Integer)()
        Dim studentNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim studentNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim mapIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' -1 marks that no map has been inspected yet; the first map's row count and score become
        ' the reference for the rest.
        Dim itemCount = -1
        Dim totalScore = -1.0
        Dim studentCount = 0
        For Each item In session.Maps
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.MapId) OrElse Not mapIds.Add(item.MapId) Then Throw New InvalidDataException("The session contains a map without a unique ID.")
            If item.Students Is Nothing OrElse item.Students.Count = 0 Then Throw New InvalidDataException($"Map {item.MapName} has no students.")
            Dim rows = 0
            Dim score = 0.0
            Dim message = String.Empty
            If Not InspectSnapshot(item.GradingPackageJson, rows, score, message) Then Throw New InvalidDataException($"{item.MapName}: {message}")
            ' Example: if the first map has 20 rows worth 25.0, a later map with 20 rows and
            ' 25.00005 passes the 0.0001 tolerance, but 19 rows or 24.5 throws.
            If itemCount = -1 Then
                itemCount = rows
                totalScore = score
            ElseIf rows <> itemCount OrElse Math.Abs(score - totalScore) > 0.0001 Then
                Throw New InvalidDataException("Session maps have inconsistent item counts or total scores.")
            End If
            Dim students As New List(Of Object)()
            Dim names As New List(Of String)()
            For Each student In item.Students
                ' StudentID must be positive and the name non-blank; StudentNumber may be null or
                ' blank, and is then stored as an empty string.
                If student Is Nothing OrElse student.StudentID <= 0 OrElse String.IsNullOrWhiteSpace(student.StudentName) Then Throw New InvalidDataException($"Student data is incomplete for {item.MapName}.")
                Dim name = student.StudentName.Trim()
                Dim number = (If(student.StudentNumber, String.Empty)).Trim()
                ' A student must be new by id and by trimmed name, and also by number when one is
                ' given; "Ann" in one map and "ann " in another collide. A blank number is never
                ' added, so many students may lack one.
                If Not studentIds.Add(student.StudentID) OrElse Not studentNames.Add(name) OrElse (number.Length > 0 AndAlso Not studentNumbers.Add(number)) Then Throw New InvalidDataException($"Student {name} is duplicated or ambiguous across session maps.")
                names.Add(name)
                students.Add(New With {.studentId = student.StudentID, .studentUid = If(student.StudentUID, String.Empty), .studentNumber = number, .studentName = name})
                studentCount += 1
            Next
            ' The snapshot is parsed again here, and Clone detaches the root from the document
            ' disposed at End Using. That lets it be serialized as an embedded JSON object rather
            ' than a quoted string.
            Using document = JsonDocument.Parse(item.GradingPackageJson)
                mapPayloads.Add(New With {.modelId = item.MapId, .modelName = item.MapName, .students = students, .studentNameMultipleCorrection = names, .gradingPackage = document.RootElement.Clone()})
            End Using
        Next
        ' Serialize(Of Object) writes the anonymous type's runtime properties. studentCount is the
        ' total across all maps, and modelId carries each map's MapId.
        Dim json = JsonSerializer.Serialize(Of Object)(New With {.success = True, .available = True, .schemaVersion = 2, .packageType = "multiModelSession", .sessionId = session.SessionId, .sessionName = session.SessionName, .modelCount = mapPayloads.Count, .studentCount = studentCount, .models = mapPayloads})
        SyncLock _publicationLock
            _publishedSingleJson = String.Empty
            _publishedJson = json
            _publishedSessionId = session.SessionId
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears only the multi-map slot; a snapshot published with PublishSingle stays available
    ''' through ActivePackageJson.
    ''' </summary>
    Public Shared Sub Unpublish()
        SyncLock _publicationLock
            _publishedJson = String.Empty
            _publishedSessionId = String.Empty
        End SyncLock
    End Sub

    ''' <summary>
    ''' Private so the type is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property SessionFilePath As String
        Get
            Return Path.Combine(OMRUserStorage.Root, "GradingSessions", "MultiModelCurrentSession.json")
        End Get
    End Property

    Public Shared Function NewSession() As OMRMultiModelSessionData
        ' The suffix comes from a second GUID, not from SessionId. SessionId uses the 32-digit "N"
        ' form that SavedSessionFilePath requires.
        Dim randomSuffix = Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
        Return New OMRMultiModelSessionData With {.SessionId = Guid.NewGuid().ToString("N"), .SessionName = "Session-" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & "-" & randomSuffix, .CreatedUtc = DateTime.UtcNow.ToString("O")}
    End Function

    ''' <summary>
    ''' Copies the existing current-session file into the saved folder under its own id, unless that
    ''' copy already exists, before the caller overwrites the current file. A current file that
    ''' cannot be read, or whose id is not an "N" GUID, throws and aborts the caller.
    ''' </summary>
    Private Shared Sub PreserveLegacySession()
        If Not File.Exists(SessionFilePath) Then Return
        Dim legacySession = ReadSessionFile(SessionFilePath)
        Dim savedPath = SavedSessionFilePath(legacySession.SessionId)
        If File.Exists(savedPath) Then Return
        WriteAtomically(savedPath, legacySession)
    End Sub

    Public Shared ReadOnly Property SavedSessionsFolder As String
        Get
            Return Path.Combine(OMRUserStorage.Root, "GradingSessions", "Saved")
        End Get
    End Property

    ''' <summary>
    ''' Only a 32-hex-digit "N" GUID is accepted, and it is re-formatted in lower case, so
    ''' upper-case input still maps to the same file name.
    ''' </summary>
    Private Shared Function SavedSessionFilePath(sessionId As String) As String
        Dim parsedId As Guid
        If Not Guid.TryParseExact(If(sessionId, String.Empty), "N", parsedId) Then Throw New InvalidDataException("Invalid session identifier.")
        Return Path.Combine(SavedSessionsFolder, parsedId.ToString("N") & ".json")
    End Function

    ''' <summary>
    ''' Null Maps and Students are replaced with empty lists so callers can iterate without null
    ''' checks; a null entry inside Maps throws instead.
    ''' </summary>
    Private Shared Function ReadSessionFile(filePath As String) As OMRMultiModelSessionData
        Dim session = JsonSerializer.Deserialize(Of OMRMultiModelSessionData)(File.ReadAllText(filePath, Encoding.UTF8), _jsonOptions)
        If session Is Nothing OrElse String.IsNullOrWhiteSpace(session.SessionId) Then Throw New InvalidDataException("Saved session is not valid: " & Path.GetFileName(filePath))
        If session.Maps Is Nothing Then session.Maps = New List(Of OMRMultiModelMapData)()
        For Each item In session.Maps
            If item Is Nothing Then Throw New InvalidDataException("Saved session contains an invalid map.")
            If item.Students Is Nothing Then item.Students = New List(Of OMRMultiModelStudentData)()
        Next
        Return session
    End Function

    ''' <summary>
    ''' Writes to a uniquely named temp file in the target folder, then replaces or moves it over
    ''' the destination. The Finally removes the temp file only if that step did not consume it.
    ''' </summary>
    Private Shared Sub WriteAtomically(filePath As String, session As OMRMultiModelSessionData)
        Dim folderPath = Path.GetDirectoryName(filePath)
        Directory.CreateDirectory(folderPath)
        Dim tempPath = Path.Combine(folderPath, ".omr-session-" & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' UTF8Encoding(False) writes no byte-order mark.
            File.WriteAllText(tempPath, JsonSerializer.Serialize(session, _jsonOptions), New UTF8Encoding(False))
            If File.Exists(filePath) Then File.Replace(tempPath, filePath, Nothing) Else File.Move(tempPath, filePath)
        Finally
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub

    Public Shared Function ReadSaved() As OMRMultiModelSessionData
        ' Returns Nothing only when the file is absent; an unreadable or invalid file throws.
        If Not File.Exists(SessionFilePath) Then Return Nothing
        Return ReadSessionFile(SessionFilePath)
    End Function

    Public Shared Function ListSavedSessions() As List(Of OMRMultiModelSessionData)
        Dim sessions As New Dictionary(Of String, OMRMultiModelSessionData)(StringComparer.OrdinalIgnoreCase)
        Dim candidateFiles As New List(Of String)()
        ' Saved-folder files are gathered before the current file, so on equal timestamps the
        ' saved copy, seen first, is kept.
        If Directory.Exists(SavedSessionsFolder) Then candidateFiles.AddRange(Directory.EnumerateFiles(SavedSessionsFolder, "*.json", SearchOption.TopDirectoryOnly))
        If File.Exists(SessionFilePath) Then candidateFiles.Add(SessionFilePath)
        For Each filePath In candidateFiles
            Try
                Dim session = ReadSessionFile(filePath)
                Dim existing As OMRMultiModelSessionData = Nothing
                ' A later file for the same id replaces the kept one only if its ModifiedUtc, or
                ' CreatedUtc when that is blank, is ordinally greater. Round-trip "O" strings from
                ' UtcNow share one fixed layout, so string order follows time order.
                If Not sessions.TryGetValue(session.SessionId, existing) OrElse String.CompareOrdinal(If(String.IsNullOrWhiteSpace(session.ModifiedUtc), session.CreatedUtc, session.ModifiedUtc), If(String.IsNullOrWhiteSpace(existing.ModifiedUtc), existing.CreatedUtc, existing.ModifiedUtc)) > 0 Then
                    sessions(session.SessionId) = session
                End If
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            Catch ex As JsonException
            Catch ex As InvalidDataException
            End Try
        Next
        ' Newest first, using the same timestamp choice as the merge above.
        Return sessions.Values.OrderByDescending(Function(item) If(String.IsNullOrWhiteSpace(item.ModifiedUtc), item.CreatedUtc, item.ModifiedUtc), StringComparer.Ordinal).ToList()
    End Function

    ''' <summary>
    ''' An id that is not an "N" GUID throws before any lookup. Otherwise the saved copy wins, and
    ''' the current file is used only when its id matches.
    ''' </summary>
    Public Shared Function ReadSavedById(sessionId As String) As OMRMultiModelSessionData
        Dim savedPath = SavedSessionFilePath(sessionId)
        If File.Exists(savedPath) Then Return ReadSessionFile(savedPath)
        Dim current = ReadSaved()
        If current IsNot Nothing AndAlso String.Equals(current.SessionId, sessionId, StringComparison.OrdinalIgnoreCase) Then Return current
        Return Nothing
    End Function

    ''' <summary>
    ''' Stamps ModifiedUtc on the caller's own object, then writes the per-id copy followed by the
    ''' current file; the preserve step must run first because the current file is about to be
    ''' overwritten.
    ''' </summary>
    Public Shared Sub Save(session As OMRMultiModelSessionData)
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        If String.IsNullOrWhiteSpace(session.SessionName) Then Throw New InvalidDataException("Enter a session name before saving.")
        PreserveLegacySession()
        session.ModifiedUtc = DateTime.UtcNow.ToString("O")
        WriteAtomically(SavedSessionFilePath(session.SessionId), session)
        WriteAtomically(SessionFilePath, session)
    End Sub

    ''' <summary>
    ''' Unlike Save, this neither stamps ModifiedUtc nor writes a per-id copy; it only makes the
    ''' session current.
    ''' </summary>
    Public Shared Sub SelectCurrent(session As OMRMultiModelSessionData)
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        PreserveLegacySession()
        WriteAtomically(SessionFilePath, session)
    End Sub

    ''' <summary>
    ''' The current session is read before the delete so the method can tell whether the deleted
    ''' session was current. The replacement is the newest remaining entry from ListSavedSessions;
    ''' the filter is needed because the current file, still holding the deleted session, is among
    ''' the listed files.
    ''' </summary>
    Public Shared Sub DeleteSavedSession(sessionId As String)
        Dim filePath = SavedSessionFilePath(sessionId)
        Dim current = ReadSaved()
        If File.Exists(filePath) Then File.Delete(filePath)
        If current IsNot Nothing AndAlso String.Equals(current.SessionId, sessionId, StringComparison.OrdinalIgnoreCase) Then
            Dim replacement = ListSavedSessions().FirstOrDefault(Function(item) Not String.Equals(item.SessionId, sessionId, StringComparison.OrdinalIgnoreCase))
            If replacement Is Nothing Then
                If File.Exists(SessionFilePath) Then File.Delete(SessionFilePath)
            Else
                WriteAtomically(SessionFilePath, replacement)
            End If
        End If
    End Sub

    ''' <summary>
    ''' If the session exists only in the current file, ReadSavedById returns it from there, and the
    ''' write below creates its per-id copy.
    ''' </summary>
    Public Shared Sub UpdateFavorite(sessionId As String, isFavorite As Boolean)
        Dim session = ReadSavedById(sessionId)
        If session Is Nothing Then Throw New FileNotFoundException("Saved session not found.")
        session.IsFavorite = isFavorite
        WriteAtomically(SavedSessionFilePath(session.SessionId), session)
        Dim current = ReadSaved()
        ' The current file is reread and patched separately so it stays consistent with the per-id
        ' copy when both hold this session.
        If current IsNot Nothing AndAlso String.Equals(current.SessionId, sessionId, StringComparison.OrdinalIgnoreCase) Then
            current.IsFavorite = isFavorite
            WriteAtomically(SessionFilePath, current)
        End If
    End Sub

    ''' <summary>
    ''' Removes only the current-session file; per-id saved copies remain.
    ''' </summary>
    Public Shared Sub DeleteSaved()
        If File.Exists(SessionFilePath) Then File.Delete(SessionFilePath)
    End Sub

    ''' <summary>
    ''' Returns 64 upper-case hex characters: the SHA-256 of the UTF-8 bytes with BitConverter's
    ''' dashes removed.
    ''' </summary>
    Public Shared Function Fingerprint(snapshotJson As String) As String
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(snapshotJson))).Replace("-", String.Empty)
    End Function

    ''' <summary>
    ''' On failure returns False with a message and leaves rowCount and maxScore at zero. On success
    ''' rowCount is the number of distinct grid rows and maxScore their summed point values.
    ''' </summary>
    Public Shared Function InspectSnapshot(snapshotJson As String, ByRef rowCount As Integer, ByRef maxScore As Double, ByRef message As String) As Boolean
        rowCount = 0
        maxScore = 0
        message = String.Empty
        If String.IsNullOrWhiteSpace(snapshotJson) Then
            message = "The open correction map is unavailable."
            Return False
        End If
        Try
            Using document = JsonDocument.Parse(snapshotJson)
                Dim root = document.RootElement
                Dim grids As JsonElement
                Dim corrections As JsonElement
                ' Both arrays must exist, and at least one pink correction must be present.
                If Not root.TryGetProperty("bubbleGrids", grids) OrElse grids.ValueKind <> JsonValueKind.Array OrElse Not root.TryGetProperty("pinkCorrections", corrections) OrElse corrections.ValueKind <> JsonValueKind.Array OrElse corrections.GetArrayLength() = 0 Then
                    message = "No complete pink correction bubble map was found on the current page."
                    Return False
                End If
                Dim rowKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each gridElement In grids.EnumerateArray()
                    Dim gridId As JsonElement
                    Dim bubbles As JsonElement
                    ' A grid needs an id and a bubbles array; other grids are skipped without
                    ' error.
                    If gridElement.TryGetProperty("id", gridId) AndAlso gridElement.TryGetProperty("bubbles", bubbles) AndAlso bubbles.ValueKind = JsonValueKind.Array Then
                        For Each bubble In bubbles.EnumerateArray()
                            Dim row As JsonElement
                            ' The key is gridId|row, so bubbles sharing a row count once: grid
                            ' "g1" with bubble rows 1, 1 and 2 yields two keys. A non-string id or
                            ' a non-integer row throws, and the Catch below turns that into a
                            ' failure message.
                            If bubble.TryGetProperty("row", row) AndAlso row.ValueKind = JsonValueKind.Number Then rowKeys.Add(gridId.GetString() & "|" & row.GetInt32().ToString())
                        Next
                    End If
                Next
                If rowKeys.Count = 0 Then
                    message = "No gradable bubble rows were found."
                    Return False
                End If
                Dim linkedCorrections = 0
                For Each correction In corrections.EnumerateArray()
                    Dim bubbleId As JsonElement
                    ' Only a correction with a non-blank string bubbleId counts; whether that id
                    ' matches a bubble in the grids is not checked.
                    If correction.TryGetProperty("bubbleId", bubbleId) AndAlso bubbleId.ValueKind = JsonValueKind.String AndAlso Not String.IsNullOrWhiteSpace(bubbleId.GetString()) Then linkedCorrections += 1
                Next
                If linkedCorrections = 0 Then
                    message = "Pink circles are not linked to bubbles in the answer map."
                    Return False
                End If
                rowCount = rowKeys.Count
                ' By default each row is worth one point.
                maxScore = rowCount
                Dim scoreElement As JsonElement
                ' rowScores may be an array of {gridId,row,score} objects or an object keyed
                ' "gridId|row"; later entries for the same key overwrite earlier ones.
                If root.TryGetProperty("rowScores", scoreElement) Then
                    Dim rowScores As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
                    If scoreElement.ValueKind = JsonValueKind.Array Then
                        For Each scoreItem In scoreElement.EnumerateArray()
                            Dim gridId As JsonElement
                            Dim row As JsonElement
                            Dim score As JsonElement
                            If scoreItem.TryGetProperty("gridId", gridId) AndAlso scoreItem.TryGetProperty("row", row) AndAlso scoreItem.TryGetProperty("score", score) AndAlso gridId.ValueKind = JsonValueKind.String AndAlso row.ValueKind = JsonValueKind.Number AndAlso score.ValueKind = JsonValueKind.Number Then rowScores(gridId.GetString() & "|" & row.GetInt32().ToString()) = score.GetDouble()
                        Next
                    ElseIf scoreElement.ValueKind = JsonValueKind.Object Then
                        For Each scoreProperty In scoreElement.EnumerateObject()
                            If scoreProperty.Value.ValueKind = JsonValueKind.Number Then rowScores(scoreProperty.Name) = scoreProperty.Value.GetDouble()
                        Next
                    End If
                    maxScore = 0
                    For Each key In rowKeys
                        ' Example: keys g1|1, g1|2 and g1|3 with rowScores {"g1|1":2} give 2+1+1 =
                        ' 4. Scores for rows that no bubble has are ignored.
                        maxScore += If(rowScores.ContainsKey(key), rowScores(key), 1)
                    Next
                End If
                Return True
            End Using
        Catch ex As Exception
            message = "Unable to read the correction map snapshot: " & ex.Message
            Return False
        End Try
    End Function
End Class

''' <summary>
''' The persisted session shape read and written through _jsonOptions. Strings default to empty and
''' Maps to an empty list, though ReadSessionFile still guards against null from JSON.
''' </summary>
Public NotInheritable Class OMRMultiModelSessionData
    Public Property SessionId As String = ""
    Public Property SessionName As String = ""
    Public Property CreatedUtc As String = ""
    Public Property ModifiedUtc As String = ""
    Public Property IsFavorite As Boolean
    Public Property ThumbnailPngBase64 As String = ""
    Public Property Maps As New List(Of OMRMultiModelMapData)()
End Class
