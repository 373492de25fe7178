' Places the program's writable data (databases, ini files, language files, templates, WebView2
' data) in one per-user folder. On first use it seeds that folder from copies installed beside the
' executable. Every copy goes to a uniquely named temporary file in the target folder and is then
' moved into place, so the real file is never seen half-written. Existing user files are never
' overwritten. All seeding runs under one process-wide lock. A move that fails because the target
' appeared in the meantime counts as success.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public NotInheritable Class OMRUserStorage
    ''' <summary>
    ''' This lock only serializes threads in this process; other processes are handled by the
    ''' IOException filters below.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every folder is derived from this on each call, so changing it moves all of them.
    ''' </summary>
    Public Shared ReadOnly Property Root As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "OMRSheetDesigner")
        End Get
    End Property

    Public Shared ReadOnly Property DatabaseFolder As String
        Get
            Return Path.Combine(Root, "database")
        End Get
    End Property

    Public Shared ReadOnly Property IniFolder As String
        Get
            Return Path.Combine(Root, "ini")
        End Get
    End Property

    Public Shared ReadOnly Property TemplatesFolder As String
        Get
            Return Path.Combine(Root, "Templates")
        End Get
    End Property

    Public Shared ReadOnly Property UserLanguageFolder As String
        Get
            Return Path.Combine(Root, "resources", "Lang")
        End Get
    End Property

    Public Shared ReadOnly Property WebView2Folder As String
        Get
            Return Path.Combine(Root, "WebView2")
        End Get
    End Property

    Public Shared Function DatabasePath(ByVal name As String) As String
        Return Path.Combine(DatabaseFolder, name)
    End Function

    Public Shared Function IniPath(ByVal name As String) As String
        Dim destination As String = Path.Combine(IniFolder, name)
        ' The bundled ini is copied only when the user copy is missing; after that, edits in the
        ' user copy win.
        EnsureLegacyFile(destination, Path.Combine(AppContext.BaseDirectory, "ini", name))
        Return destination
    End Function

    Public Shared Sub EnsureLegacyFile(ByVal destination As String, ByVal legacyPath As String)
        SyncLock SyncRoot
            ' Either condition means there is nothing to do. If the legacy file is missing, the
            ' destination may still not exist when this returns.
            If File.Exists(destination) OrElse Not File.Exists(legacyPath) Then Return

            Directory.CreateDirectory(Path.GetDirectoryName(destination))
            ' Using the destination's own folder keeps the later move on one volume, so the file
            ' appears whole or not at all.
            Dim tempPath As String = Path.Combine(Path.GetDirectoryName(destination),
                ".omr-copy-" & Guid.NewGuid().ToString("N") & ".tmp")
            Try
                File.Copy(legacyPath, tempPath, False)
                File.Move(tempPath, destination)
            Catch ex As IOException When File.Exists(destination)
                Return
            Finally
                ' Failures to delete the temporary file are ignored so they cannot hide the result
                ' of the copy.
                If File.Exists(tempPath) Then
                    Try
                        File.Delete(tempPath)
                    Catch
                    End Try
                End If
            End Try
        End SyncLock
    End Sub

    Public Shared Sub EnsureDatabase(ByVal name As String, Optional ByVal factoryTemplate As String = Nothing)
        SyncLock SyncRoot
            Dim targetPath As String = DatabasePath(name)
            If File.Exists(targetPath) Then Return

            Directory.CreateDirectory(DatabaseFolder)
            ' Seed lookup order: BaseDirectory\database\name, then BaseDirectory\name, then
            ' factoryTemplate.
            Dim legacyDatabase As String = Path.Combine(AppContext.BaseDirectory, "database", name)
            If Not File.Exists(legacyDatabase) Then
                legacyDatabase = Path.Combine(AppContext.BaseDirectory, name)
            End If
            Dim source As String = If(File.Exists(legacyDatabase), legacyDatabase, factoryTemplate)
            ' With no legacy file and factoryTemplate left as Nothing, this throws
            ' FileNotFoundException.
            If String.IsNullOrWhiteSpace(source) OrElse Not File.Exists(source) Then
                Throw New FileNotFoundException($"Required database seed was not found: {name}", source)
            End If

            Dim tempPath As String = Path.Combine(DatabaseFolder, ".omr-migrate-" & Guid.NewGuid().ToString("N") & ".db")
            Try
                ' Pooling is off so both file handles are released when the Using blocks end,
                ' before the temporary file is moved or deleted.
                Using source_connection As New SqliteConnection(New SqliteConnectionStringBuilder With {
                    .DataSource = source, .Mode = SqliteOpenMode.ReadOnly, .Cache = SqliteCacheMode.Private, .Pooling = False}.ToString)
                    Using destination As New SqliteConnection(New SqliteConnectionStringBuilder With {
                        .DataSource = tempPath, .Mode = SqliteOpenMode.ReadWriteCreate, .Cache = SqliteCacheMode.Private, .Pooling = False}.ToString)
                        source_connection.Open()
                        destination.Open()
                        ' BackupDatabase uses SQLite's online backup to copy the source pages into
                        ' the new file, rather than copying the file bytes.
                        source_connection.BackupDatabase(destination)
                    End Using
                End Using
                File.Move(tempPath, targetPath)
            Catch ex As IOException When File.Exists(targetPath)
                Return
            Finally
                If File.Exists(tempPath) Then
                    Try
                        File.Delete(tempPath)
                    Catch
                    End Try
                End If
            End Try
        End SyncLock
    End Sub

    Public Shared Function EnsureEditableLanguageCopy(ByVal languageCode As String) As String
        ' Only a bare name of letters, digits, underscore and hyphen passes. For example, "en-US"
        ' is accepted, while "a.b" or "..\x" throws. This keeps the combined path directly inside
        ' UserLanguageFolder.
        If Not String.Equals(Path.GetFileName(languageCode), languageCode, StringComparison.Ordinal) OrElse
           Not Regex.IsMatch(languageCode, "^[A-Za-z0-9_-]+$") Then
            Throw New ArgumentException("Invalid language code", NameOf(languageCode))
        End If

        Dim destination As String = Path.Combine(UserLanguageFolder, languageCode & ".ini")
        EnsureLegacyFile(destination, Path.Combine(AppContext.BaseDirectory, "resources", "Lang", languageCode & ".ini"))
        Return destination
    End Function

    Public Shared Function ResolveLanguagePath(ByVal languageCode As String) As String
        ' Unlike EnsureEditableLanguageCopy, this neither validates nor copies. When no editable
        ' copy exists, it returns the bundled path, which may itself not exist.
        Dim editablePath As String = Path.Combine(UserLanguageFolder, languageCode & ".ini")
        If File.Exists(editablePath) Then Return editablePath
        Return Path.Combine(AppContext.BaseDirectory, "resources", "Lang", languageCode & ".ini")
    End Function

    Public Shared Sub EnsureTemplatesMigrated()
        SyncLock SyncRoot
            Directory.CreateDirectory(TemplatesFolder)
            Dim legacyFolder As String = Path.Combine(AppContext.BaseDirectory, "Templates")
            ' The user folder is created even when there is no legacy folder to migrate.
            If Not Directory.Exists(legacyFolder) Then Return

            ' Only top-level *.omrtemplate files are copied. Calling EnsureLegacyFile re-enters
            ' SyncLock on the same thread, which does not deadlock because Monitor locks are
            ' reentrant.
            For Each legacyFile As String In Directory.EnumerateFiles(legacyFolder, "*.omrtemplate")
                EnsureLegacyFile(Path.Combine(TemplatesFolder, Path.GetFileName(legacyFile)), legacyFile)
            Next
        End SyncLock
    End Sub
End Class
