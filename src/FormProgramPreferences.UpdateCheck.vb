' Checks a remote JSON manifest for a newer beta build and records the result in form-level fields
' for the Updates tab. The click handler marks a check as running through a shared cancellation
' source, downloads the manifest, validates it, compares its version with the installed one, and
' sets the state, server version and notes before calling RefreshUpdatesTabLanguage. Its Finally
' block releases the cancellation source and, unless the form is being disposed, re-enables the
' button.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Win32
Partial Public Class FormProgramPreferences
    Inherits Form

#Region "Updates"

    ''' <summary>
    ''' NotChecked and Checking come before a result; the click handler ends a completed check in
    ''' one of the other five states.
    ''' </summary>
    Private Enum UpdateCheckState
        NotChecked
        Checking
        NotPublished
        UpToDate
        UpdateAvailable
        ConnectionError
        InvalidManifest
    End Enum

    Private Async Sub CheckForUpdates_Click(sender As Object, e As EventArgs)
        ' A non-Nothing _updatesCheckCancellation means a check is still running, so repeated
        ' clicks cannot start overlapping requests.
        If Not _updatesInitialized OrElse _updatesCheckCancellation IsNot Nothing Then
            Return
        End If

        Dim cancellation As New CancellationTokenSource()
        _updatesCheckCancellation = cancellation
        _updatesCheckButton.Enabled = False
        _updatesState = UpdateCheckState.Checking
        ' Clears the previous result so stale version and notes are not shown while the new check
        ' runs.
        _updatesCurrentServerVersion = String.Empty
        _updatesCurrentNotes = String.Empty
        RefreshUpdatesTabLanguage()

        Try
            Dim responseText As String
            ' The manifest address is the Updates/ManifestUrl setting, by default the official one.
            Dim updateSettings As New SimpleIniFile(OMRUserStorage.IniPath("OMRSheetDesigner.ini"))
            ' The settings file is reloaded on every click, so a changed ManifestUrl takes effect
            ' without restarting.
            updateSettings.Load()
            Using response As HttpResponseMessage = Await WindowsUpdatesHttpClient.GetAsync(
                updateSettings.GetString("Updates", "ManifestUrl", WindowsUpdateManifestUrl),
                HttpCompletionOption.ResponseContentRead,
                cancellation.Token)
                response.EnsureSuccessStatusCode()
                responseText = Await response.Content.ReadAsStringAsync()
            End Using

            ' The limit counts characters of the decoded text, and the body is already fully
            ' downloaded at this point; throwing JsonException reports the result as
            ' InvalidManifest.
            If responseText.Length > 65536 Then
                Throw New JsonException("The update manifest exceeds the size limit.")
            End If

            Using document As JsonDocument = JsonDocument.Parse(responseText)
                Dim root As JsonElement = document.RootElement
                If root.ValueKind <> JsonValueKind.Object Then
                    Throw New JsonException("Update manifest is not an object.")
                End If

                ' A missing property or a value of the wrong kind throws a non-JSON exception
                ' here, which the generic catch also reports as InvalidManifest.
                Dim schemaVersion As Integer = root.GetProperty("schema_version").GetInt32()
                Dim productId As String = root.GetProperty("product_id").GetString()
                Dim platform As String = root.GetProperty("platform").GetString()
                Dim channel As String = root.GetProperty("channel").GetString()
                Dim latestVersion As String = root.GetProperty("latest_version").GetString()
                Dim published As Boolean = root.GetProperty("published").GetBoolean()
                Dim notesElement As JsonElement = root.GetProperty("release_notes")

                ' The comparisons ignore case, so "Windows" or "BETA" is accepted.
                If schemaVersion <> 1 OrElse
                   Not String.Equals(productId, "OMRSheetDesigner", StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(platform, "windows", StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(channel, "beta", StringComparison.OrdinalIgnoreCase) OrElse
                   String.IsNullOrWhiteSpace(latestVersion) Then
                    Throw New JsonException("Unexpected update manifest identity or version.")
                End If

                Dim notes As String = String.Empty
                ' release_notes must be present, but a null or non-string value leaves the notes
                ' empty.
                If notesElement.ValueKind = JsonValueKind.String Then
                    notes = notesElement.GetString()
                    If notes Is Nothing Then notes = String.Empty
                End If
                ' Truncates to 400 characters plus an ellipsis, so 1000-character notes become 401
                ' characters.
                If notes.Length > 400 Then
                    notes = notes.Substring(0, 400) & "…"
                End If

                Dim comparison As Integer =
                    CompareSemanticVersions(latestVersion, GetInstalledUpdatesVersion())
                _updatesCurrentServerVersion = latestVersion
                _updatesCurrentNotes = notes

                ' An unpublished release wins even when it is newer; an equal or older server
                ' version counts as up to date.
                If Not published Then
                    _updatesState = UpdateCheckState.NotPublished
                ElseIf comparison > 0 Then
                    _updatesState = UpdateCheckState.UpdateAvailable
                Else
                    _updatesState = UpdateCheckState.UpToDate
                End If
            End Using
        Catch _Cancelled As OperationCanceledException
            ' Ends quietly when this check was cancelled or the form is closing; any other
            ' cancellation, such as an HttpClient timeout, is reported as a connection error.
            If cancellation.IsCancellationRequested OrElse IsDisposed OrElse Disposing Then
                Return
            End If
            _updatesState = UpdateCheckState.ConnectionError
        Catch _NetworkError As HttpRequestException
            _updatesState = UpdateCheckState.ConnectionError
        Catch _InvalidJson As JsonException
            _updatesState = UpdateCheckState.InvalidManifest
        Catch _UnexpectedError As Exception
            _updatesState = UpdateCheckState.InvalidManifest
        Finally
            ' Only clears the field if it still refers to this check's source.
            If ReferenceEquals(_updatesCheckCancellation, cancellation) Then
                _updatesCheckCancellation = Nothing
            End If
            cancellation.Dispose()

            If Not IsDisposed AndAlso Not Disposing AndAlso _updatesCheckButton IsNot Nothing Then
                _updatesCheckButton.Enabled = True
                RefreshUpdatesTabLanguage()
            End If
        End Try
    End Sub

#End Region

End Class
