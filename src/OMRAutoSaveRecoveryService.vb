' Stores auto-save snapshots of a template project as indented JSON files in a per-user Recovery
' folder, with one subfolder per sanitized project id and an optional PNG thumbnail beside each
' snapshot. BeginSession drops a ".live" marker file and reports whether any marker was already
' there; EndSession removes it. SaveSnapshot fills in missing identity fields on the snapshot
' itself, writes the JSON and then the thumbnail through temp-file-then-swap writes, and trims the
' project folder to MaxSnapshotsPerProject. GetAvailableSnapshots scans every subfolder, keeps
' only snapshots that load and pass checks, and returns them newest first. The delete helpers
' swallow file errors.
Imports System.IO
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Serialized whole to JSON. Because deserialization starts from a new instance, properties missing
''' from the file keep the defaults set here, including a fresh RecoveryId.
''' </summary>
Public Class OMRAutoSaveRecoverySnapshot

    Public Property RecoveryVersion As Integer = 1
    Public Property RecoveryId As String = Guid.NewGuid().ToString("D")
    Public Property SessionId As String = String.Empty
    Public Property ProjectId As String = String.Empty
    Public Property TemplateName As String = String.Empty
    Public Property SourceTemplatePath As String = String.Empty
    Public Property DocumentType As OMRTemplateDocumentType
    Public Property SheetType As OMRTemplateSheetType
    ''' <summary>
    ''' Local clock time. It feeds the file name and the ordering in GetAvailableSnapshots.
    ''' </summary>
    Public Property SavedAtLocal As DateTime = DateTime.Now
    Public Property ActiveDocumentJson As String = String.Empty
    ''' <summary>
    ''' A bare file name resolved against the snapshot's own folder. SaveSnapshot sets or clears it.
    ''' </summary>
    Public Property ThumbnailFileName As String = String.Empty
    Public Property TemplateProject As New OMRTemplateProject()

End Class

''' <summary>
''' Returned by BeginSession. Its MarkerPath is what EndSession deletes.
''' </summary>
Public Class OMRAutoSaveRecoverySession

    Public Property SessionId As String = String.Empty
    Public Property MarkerPath As String = String.Empty
    Public Property HadAbandonedSession As Boolean

End Class

''' <summary>
''' ThumbnailPath is empty whenever no thumbnail file exists next to the snapshot.
''' </summary>
Public Class OMRAutoSaveRecoverySnapshotInfo

    Public Property FilePath As String = String.Empty
    Public Property ThumbnailPath As String = String.Empty
    Public Property Package As OMRAutoSaveRecoverySnapshot

End Class

Public NotInheritable Class OMRAutoSaveRecoveryService

    ''' <summary>
    ''' Applied per project folder by EnforceRetention, counting only .omrrecovery files.
    ''' </summary>
    Public Const MaxSnapshotsPerProject As Integer = 12

    Private Const RecoveryFolderName As String = "Recovery"
    Private Const RecoveryFileExtension As String = ".omrrecovery"
    Private Const LiveMarkerExtension As String = ".live"

    ''' <summary>
    ''' One options instance serves both writing and reading. Case-insensitive names let files load
    ''' even when property casing differs.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only builds the path under LocalApplicationData\OMRSheetDesigner\Recovery and does not
    ''' create it. It throws an IOException when the base folder cannot be resolved.
    ''' </summary>
    Public Shared Function GetRecoveryFolderPath() As String
        Dim localApplicationData As String =
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        If String.IsNullOrWhiteSpace(localApplicationData) Then
            Throw New IOException("The per-user data directory could not be resolved.")
        End If

        Return Path.Combine(localApplicationData,
                            "OMRSheetDesigner",
                            RecoveryFolderName)
    End Function

    Private Shared Sub EnsureRecoveryFolderExists()
        Directory.CreateDirectory(GetRecoveryFolderPath())
    End Sub

    Public Shared Function BeginSession() As OMRAutoSaveRecoverySession
        EnsureRecoveryFolderExists()

        ' ToList forces the lazy enumeration now, before this session's own marker exists.
        ' Otherwise the new marker could be counted and HadAbandonedSession would always be true.
        Dim abandonedMarkers As List(Of String) = Directory.EnumerateFiles(
            GetRecoveryFolderPath(),
            "*" & LiveMarkerExtension,
            SearchOption.TopDirectoryOnly).ToList()

        Dim sessionId As String = Guid.NewGuid().ToString("D")
        Dim markerPath As String = Path.Combine(
            GetRecoveryFolderPath(),
            "session_" & sessionId & LiveMarkerExtension)
        Dim markerTempPath As String = markerPath & ".tmp"

        ' The marker is written to a ".tmp" file first and then moved into place, so it never
        ' appears half-written. Finally removes the temp file if the swap failed.
        Try
            File.WriteAllText(markerTempPath,
                              DateTime.Now.ToString("O"),
                              New UTF8Encoding(False))
            ' File.Replace needs an existing destination and File.Move needs an absent one, which
            ' is why the call is chosen by File.Exists.
            If File.Exists(markerPath) Then File.Replace(markerTempPath, markerPath, Nothing) Else File.Move(markerTempPath, markerPath)
        Finally
            If File.Exists(markerTempPath) Then
                Try
                    File.Delete(markerTempPath)
                Catch
                End Try
            End If
        End Try

        Return New OMRAutoSaveRecoverySession() With {
            .SessionId = sessionId,
            .MarkerPath = markerPath,
            .HadAbandonedSession = abandonedMarkers.Count > 0
        }
    End Function

    ''' <summary>
    ''' A null session or blank path is a no-op. A failed delete is ignored, which leaves the marker
    ''' in place, and the next BeginSession then reports an abandoned session.
    ''' </summary>
    Public Shared Sub EndSession(session As OMRAutoSaveRecoverySession)
        If session Is Nothing OrElse String.IsNullOrWhiteSpace(session.MarkerPath) Then
            Exit Sub
        End If

        Try
            If File.Exists(session.MarkerPath) Then
                File.Delete(session.MarkerPath)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Mutates the passed snapshot, filling missing ids, time and thumbnail name, and returns that
    ''' same object as Package.
    ''' </summary>
    Public Shared Function SaveSnapshot(snapshot As OMRAutoSaveRecoverySnapshot,
                                        Optional thumbnailSourcePath As String = Nothing) _
                                        As OMRAutoSaveRecoverySnapshotInfo

        If snapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(snapshot))
        End If

        If snapshot.TemplateProject Is Nothing Then
            Throw New InvalidDataException("The recovery snapshot does not contain a project.")
        End If

        ' Runs before the ProjectId fallback below reads TemplateProject.ProjectId.
        snapshot.TemplateProject.EnsureProjectIdentity()
        snapshot.TemplateProject.ApplySheetDimensions()

        If String.IsNullOrWhiteSpace(snapshot.ProjectId) Then
            snapshot.ProjectId = snapshot.TemplateProject.ProjectId
        End If

        If String.IsNullOrWhiteSpace(snapshot.SessionId) Then
            ' Snapshots without a session all share "unknown", so
            ' DeleteSnapshotsForSession("unknown") removes all of them together.
            snapshot.SessionId = "unknown"
        End If

        If String.IsNullOrWhiteSpace(snapshot.RecoveryId) Then
            snapshot.RecoveryId = Guid.NewGuid().ToString("D")
        End If

        ' Catches the default DateTime, for example one set explicitly by a caller.
        If snapshot.SavedAtLocal = Nothing Then
            snapshot.SavedAtLocal = DateTime.Now
        End If

        Dim projectFolder As String = GetProjectRecoveryFolderPath(snapshot.ProjectId)
        Directory.CreateDirectory(projectFolder)

        ' The stem is a millisecond timestamp followed by the RecoveryId without hyphens. Names
        ' therefore sort by save time, and two saves in the same millisecond still differ. The
        ' thumbnail reuses this stem with ".png".
        Dim recoveryFileStem As String =
            "recovery_" &
            snapshot.SavedAtLocal.ToString("yyyyMMdd_HHmmss_fff") &
            "_" &
            snapshot.RecoveryId.Replace("-", String.Empty)

        Dim snapshotPath As String =
            Path.Combine(projectFolder, recoveryFileStem & RecoveryFileExtension)

        ' A blank or nonexistent source path means no thumbnail, and any earlier ThumbnailFileName
        ' is cleared.
        Dim hasThumbnail As Boolean =
            Not String.IsNullOrWhiteSpace(thumbnailSourcePath) AndAlso
            File.Exists(thumbnailSourcePath)

        If hasThumbnail Then
            snapshot.ThumbnailFileName = recoveryFileStem & ".png"
        Else
            snapshot.ThumbnailFileName = String.Empty
        End If

        ' The JSON is written before the thumbnail copy, so the stored ThumbnailFileName names the
        ' PNG even if that copy then fails. The Catch clears only the in-memory value, and
        ' GetThumbnailPath later returns empty because the file is missing.
        Dim json As String =
            JsonSerializer.Serialize(snapshot, JsonOptions)
        WriteTextAtomically(snapshotPath, json)

        If hasThumbnail Then
            Try
                WriteFileAtomically(
                    Path.Combine(projectFolder, snapshot.ThumbnailFileName),
                    thumbnailSourcePath)
            Catch
                snapshot.ThumbnailFileName = String.Empty
            End Try
        End If

        ' Runs after the write, so the new snapshot counts toward the limit of 12.
        EnforceRetention(projectFolder)

        Return New OMRAutoSaveRecoverySnapshotInfo() With {
            .FilePath = snapshotPath,
            .ThumbnailPath = GetThumbnailPath(snapshotPath, snapshot),
            .Package = snapshot
        }
    End Function

    ''' <summary>
    ''' Returns an empty list without creating anything when the Recovery folder is absent.
    ''' AllDirectories reaches every project subfolder. Files that fail to read, parse or validate
    ''' are skipped silently.
    ''' </summary>
    Public Shared Function GetAvailableSnapshots() As List(Of OMRAutoSaveRecoverySnapshotInfo)
        Dim snapshots As New List(Of OMRAutoSaveRecoverySnapshotInfo)()
        Dim recoveryFolderPath As String = GetRecoveryFolderPath()

        If Not Directory.Exists(recoveryFolderPath) Then
            Return snapshots
        End If

        For Each snapshotPath As String In Directory.EnumerateFiles(
            recoveryFolderPath,
            "*" & RecoveryFileExtension,
            SearchOption.AllDirectories)

            Dim package As OMRAutoSaveRecoverySnapshot = Nothing
            If TryLoadSnapshot(snapshotPath, package) Then
                snapshots.Add(New OMRAutoSaveRecoverySnapshotInfo() With {
                    .FilePath = snapshotPath,
                    .ThumbnailPath = GetThumbnailPath(snapshotPath, package),
                    .Package = package
                })
            End If
        Next

        Return snapshots.OrderByDescending(Function(item) If(item.Package Is Nothing, DateTime.MinValue, item.Package.SavedAtLocal)).ToList()
    End Function

    ''' <summary>
    ''' Deletes by the stored paths only; the Package contents are not consulted.
    ''' </summary>
    Public Shared Sub DeleteSnapshot(snapshot As OMRAutoSaveRecoverySnapshotInfo)
        If snapshot Is Nothing Then
            Return
        End If

        DeleteSnapshotFiles(snapshot.FilePath, snapshot.ThumbnailPath)
    End Sub

    ''' <summary>
    ''' Re-reads every snapshot from disk and deletes those whose SessionId matches, ignoring case.
    ''' </summary>
    Public Shared Sub DeleteSnapshotsForSession(sessionId As String)
        If String.IsNullOrWhiteSpace(sessionId) Then
            Return
        End If

        For Each snapshot As OMRAutoSaveRecoverySnapshotInfo In GetAvailableSnapshots()
            If snapshot.Package IsNot Nothing AndAlso
               String.Equals(snapshot.Package.SessionId, sessionId, StringComparison.OrdinalIgnoreCase) Then
                DeleteSnapshot(snapshot)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the marker path with the same scheme as BeginSession, so it can remove the marker
    ''' of any session id, not only the current one.
    ''' </summary>
    Public Shared Sub DeleteSessionMarker(sessionId As String)
        If String.IsNullOrWhiteSpace(sessionId) Then
            Return
        End If

        Dim markerPath As String = Path.Combine(
            GetRecoveryFolderPath(),
            "session_" & sessionId & LiveMarkerExtension)

        Try
            If File.Exists(markerPath) Then
                File.Delete(markerPath)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A null or blank id becomes "unassigned", and each invalid file-name character becomes '_'.
    ''' </summary>
    Private Shared Function GetProjectRecoveryFolderPath(projectId As String) As String
        Dim safeProjectId As String = If(projectId, String.Empty).Trim()

        If safeProjectId.Length = 0 Then
            safeProjectId = "unassigned"
        End If

        For Each invalidCharacter As Char In Path.GetInvalidFileNameChars()
            safeProjectId = safeProjectId.Replace(invalidCharacter, "_"c)
        Next

        Return Path.Combine(GetRecoveryFolderPath(), safeProjectId)
    End Function

    ''' <summary>
    ''' Orders by file-system last-write time, not SavedAtLocal. With 14 snapshots, indices 12 and
    ''' 13, the two oldest, are deleted.
    ''' </summary>
    Private Shared Sub EnforceRetention(projectFolder As String)
        Dim sortedSnapshotPaths As List(Of String) =
            Directory.EnumerateFiles(projectFolder,
                                     "*" & RecoveryFileExtension,
                                     SearchOption.TopDirectoryOnly) _
            .OrderByDescending(Function(filePath) File.GetLastWriteTimeUtc(filePath)) _
            .ToList()

        If sortedSnapshotPaths.Count <= MaxSnapshotsPerProject Then
            Exit Sub
        End If

        For index As Integer = MaxSnapshotsPerProject To sortedSnapshotPaths.Count - 1
            Dim snapshotPath As String = sortedSnapshotPaths(index)
            Dim package As OMRAutoSaveRecoverySnapshot = Nothing
            Dim thumbnailPath As String = String.Empty

            ' The thumbnail path is known only if the snapshot loads. A PNG belonging to a corrupt
            ' snapshot file is left on disk.
            If TryLoadSnapshot(snapshotPath, package) Then
                thumbnailPath = GetThumbnailPath(snapshotPath, package)
            End If

            DeleteSnapshotFiles(snapshotPath, thumbnailPath)
        Next
    End Sub

    ''' <summary>
    ''' Returns False for unreadable or unparsable files, a null package, a missing project, or
    ''' blank ActiveDocumentJson; package may then still hold the parsed object.
    ''' </summary>
    Private Shared Function TryLoadSnapshot(
        filePath As String,
        ByRef package As OMRAutoSaveRecoverySnapshot) As Boolean

        package = Nothing

        Try
            Dim json As String = File.ReadAllText(filePath, Encoding.UTF8)
            package = JsonSerializer.Deserialize(Of OMRAutoSaveRecoverySnapshot)(json,
                                                                                  JsonOptions)

            If package Is Nothing OrElse
               package.TemplateProject Is Nothing OrElse
               String.IsNullOrWhiteSpace(package.ActiveDocumentJson) Then
                Return False
            End If

            ' Applied on load as well as on save, so loaded packages go through the same step.
            package.TemplateProject.EnsureProjectIdentity()
            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string unless the named thumbnail actually exists.
    ''' </summary>
    Private Shared Function GetThumbnailPath(snapshotPath As String,
                                             package As OMRAutoSaveRecoverySnapshot) As String

        If package Is Nothing OrElse String.IsNullOrWhiteSpace(package.ThumbnailFileName) Then
            Return String.Empty
        End If

        ' GetFileName strips any directory part, so the lookup always stays in the snapshot's own
        ' folder.
        Dim safeThumbnailFileName As String = Path.GetFileName(package.ThumbnailFileName)
        If String.IsNullOrWhiteSpace(safeThumbnailFileName) Then
            Return String.Empty
        End If

        Dim directoryPath As String = Path.GetDirectoryName(Path.GetFullPath(snapshotPath))
        Dim thumbnailPath As String = Path.Combine(directoryPath, safeThumbnailFileName)

        Return If(File.Exists(thumbnailPath), thumbnailPath, String.Empty)
    End Function

    Private Shared Sub WriteTextAtomically(filePath As String, text As String)
        ' The unique suffix keeps overlapping writes from sharing a temp file. Replace (or Move when
        ' there is none) takes the place of any existing destination.
        Dim tempPath As String = filePath & ".tmp." & Guid.NewGuid().ToString("N")

        Try
            File.WriteAllText(tempPath, text, New UTF8Encoding(False))
            If File.Exists(filePath) Then File.Replace(tempPath, filePath, Nothing) Else File.Move(tempPath, filePath)
        Finally
            If File.Exists(tempPath) Then
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies the source into a uniquely named temp file first, then swaps it in with the same
    ''' Replace-or-Move rule as WriteTextAtomically.
    ''' </summary>
    Private Shared Sub WriteFileAtomically(destinationPath As String, sourcePath As String)
        Dim tempPath As String =
            destinationPath & ".tmp." & Guid.NewGuid().ToString("N")

        Try
            File.Copy(sourcePath, tempPath, True)
            If File.Exists(destinationPath) Then File.Replace(tempPath, destinationPath, Nothing) Else File.Move(tempPath, destinationPath)
        Finally
            If File.Exists(tempPath) Then
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uses separate Try blocks so that a failure on the snapshot file does not stop the thumbnail
    ''' delete.
    ''' </summary>
    Private Shared Sub DeleteSnapshotFiles(snapshotPath As String, thumbnailPath As String)
        Try
            If Not String.IsNullOrWhiteSpace(snapshotPath) AndAlso File.Exists(snapshotPath) Then
                File.Delete(snapshotPath)
            End If
        Catch
        End Try

        Try
            If Not String.IsNullOrWhiteSpace(thumbnailPath) AndAlso File.Exists(thumbnailPath) Then
                File.Delete(thumbnailPath)
            End If
        Catch
        End Try
    End Sub

End Class
