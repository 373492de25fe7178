' Signs a user in against a remote license service and keeps the resulting session: login, account
' lookup, refresh-token rotation and logout are HTTP calls whose JSON replies pass through
' SendJsonAsync, which turns failures into AuthApiException codes. The active session lives in the
' shared CurrentSession, which SessionStateLock guards for short reads and writes, while
' SessionGate makes refresh and logout run one at a time across awaits. A remembered session is
' serialized to JSON, encrypted with DPAPI for the current Windows user and written atomically to
' session.bin. ResumeSession reads that file only when nothing is held in memory. BeginSession
' must install a LoginAsync result before GetCurrentAccessTokenAsync has a token to hand out.
Option Strict On
Option Explicit On

Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading

Friend NotInheritable Class OMRSubscriptionAuthClient
    Private Const ApiRoot As String = "https://license-server.example/license-api/"
    ''' <summary>
    ''' Redirects are not followed, so a 3xx reply reaches SendJsonAsync as a non-success status and
    ''' becomes an AuthApiException. When the 18-second timeout expires, HttpClient throws a
    ''' TaskCanceledException rather than an HttpRequestException.
    ''' </summary>
    Private Shared ReadOnly Http As HttpClient = New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromSeconds(18)}
    Private Shared ReadOnly SessionFile As String = IO.Path.Combine(OMRUserStorage.Root, "Auth", "session.bin")
    ''' <summary>
    ''' SessionGate serializes the refresh and logout flows across Await points, which a SyncLock
    ''' cannot span. SessionStateLock is only ever held for brief, non-awaiting reads and swaps of
    ''' CurrentSession.
    ''' </summary>
    Private Shared ReadOnly SessionGate As New SemaphoreSlim(1, 1)
    Private Shared ReadOnly SessionStateLock As New Object()
    Private Shared CurrentSession As StoredSession = Nothing
    ''' <summary>
    ''' The pattern accepts exactly 64 hex characters. \A and \z anchor the whole string, so a
    ''' trailing newline or any extra text makes the match fail.
    ''' </summary>
    Private Shared ReadOnly TokenPattern As New Regex("\A[a-fA-F0-9]{64}\z", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' A remembered session is refreshed once its access token has 15 minutes or less left.
    ''' Example: an expiry 10 minutes away is inside the lead, so GetCurrentAccessTokenAsync rotates
    ''' the token.
    ''' </summary>
    Private Shared ReadOnly RefreshLead As TimeSpan = TimeSpan.FromMinutes(15)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True for codes after which the current session cannot continue. This includes
    ''' refresh_result_unknown, which GetCurrentAccessTokenAsync raises when a rotation's outcome is
    ''' unclear.
    ''' </summary>
    Friend Shared Function IsTerminalSessionError(code As String) As Boolean
        Return code = "invalid_or_expired_session" OrElse
               code = "authentication_required" OrElse
               code = "invalid_refresh_token" OrElse
               code = "expired_refresh_token" OrElse
               code = "refresh_reuse_detected" OrElse
               code = "refresh_result_unknown"
    End Function

    ''' <summary>
    ''' Loads the session from disk only when none is in memory, so an already active session, even
    ''' a non-remembered one, wins over the file. Returns an empty string when there is neither.
    ''' </summary>
    Friend Shared Function ResumeSession() As String
        SyncLock SessionStateLock
            If CurrentSession Is Nothing Then CurrentSession = LoadSession()
            If CurrentSession IsNot Nothing Then Return CurrentSession.AccessToken
        End SyncLock
        Return String.Empty
    End Function

    Friend Shared Function PeekCurrentAccessToken() As String
        SyncLock SessionStateLock
            Return If(CurrentSession Is Nothing, String.Empty, CurrentSession.AccessToken)
        End SyncLock
    End Function

    Friend Shared Function IsRememberingSession() As Boolean
        SyncLock SessionStateLock
            Return CurrentSession IsNot Nothing AndAlso CurrentSession.RememberMe
        End SyncLock
    End Function

    ''' <summary>
    ''' The file may hold either a bare 64-hex token or a version-2 JSON StoredSession. A bare token
    ''' becomes a remembered session with no refresh token that expires one minute from now. A JSON
    ''' session is kept only if its access token matches, its refresh token is empty or matches, and
    ''' RememberMe is set. Every rejected or unreadable file is deleted, and Nothing is returned.
    ''' </summary>
    Private Shared Function LoadSession() As StoredSession
        If Not IO.File.Exists(SessionFile) Then Return Nothing
        Try
            Dim plain = ProtectedData.Unprotect(IO.File.ReadAllBytes(SessionFile), Nothing, DataProtectionScope.CurrentUser)
            Dim value = Encoding.UTF8.GetString(plain)
            ' A bare token has no refresh token, so GetCurrentAccessTokenAsync returns it
            ' unchanged rather than trying to rotate it.
            If TokenPattern.IsMatch(value) Then Return New StoredSession() With {.AccessToken = value, .RememberMe = True, .AccessExpiresUtc = DateTimeOffset.UtcNow.AddMinutes(1)}
            Dim parsed = JsonSerializer.Deserialize(Of StoredSession)(value)
            If parsed IsNot Nothing AndAlso
               parsed.Version = 2 AndAlso
               TokenPattern.IsMatch(If(parsed.AccessToken, String.Empty)) AndAlso
               ((If(parsed.RefreshToken, String.Empty)).Length = 0 OrElse TokenPattern.IsMatch(parsed.RefreshToken)) AndAlso
               parsed.RememberMe Then Return parsed
        Catch ex As JsonException
        Catch ex As CryptographicException
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
        ClearSessionFile()
        Return Nothing
    End Function

    ''' <summary>
    ''' Validates the tokens again and installs the new session. It returns False only when a
    ''' remembered session could not be saved; the session then stays active in memory with
    ''' RememberMe cleared, so it is later handled as non-remembered and expires without refresh.
    ''' Example: AccessExpiresIn 28800 sets the access expiry 28800 seconds after now.
    ''' </summary>
    Friend Shared Function BeginSession(result As LoginResult, rememberMe As Boolean) As Boolean
        If Not TokenPattern.IsMatch(result.Token) OrElse (rememberMe AndAlso Not TokenPattern.IsMatch(result.RefreshToken)) Then
            Throw New AuthApiException("invalid_session_response")
        End If
        Dim now = DateTimeOffset.UtcNow
        Dim state = New StoredSession() With {
            .AccessToken = result.Token,
            .RefreshToken = If(rememberMe, result.RefreshToken, String.Empty),
            .AccessExpiresUtc = now.AddSeconds(result.AccessExpiresIn),
            .RefreshExpiresUtc = If(rememberMe, now.AddSeconds(result.RefreshExpiresIn), DateTimeOffset.MinValue),
            .RememberMe = rememberMe
        }
        SyncLock SessionStateLock
            CurrentSession = state
            If rememberMe Then
                Try
                    SaveSession(state)
                Catch ex As Exception
                    state.RememberMe = False
                    ClearSessionFile()
                    Return False
                End Try
            Else
                ' A non-remembered login deletes any earlier saved session, so it cannot be
                ' resumed later.
                ClearSessionFile()
            End If
        End SyncLock
        Return True
    End Function

    Friend Shared Sub ClearRememberedToken()
        SyncLock SessionStateLock
            CurrentSession = Nothing
            ClearSessionFile()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The file is encrypted with DataProtectionScope.CurrentUser, so only the same Windows user
    ''' can decrypt it. The bytes go first to a uniquely named temporary file, which then replaces
    ''' or becomes session.bin, so a failed write never leaves a half-written session.bin.
    ''' </summary>
    Private Shared Sub SaveSession(state As StoredSession)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SessionFile))
        Dim json = JsonSerializer.Serialize(state)
        Dim encoded = ProtectedData.Protect(Encoding.UTF8.GetBytes(json), Nothing, DataProtectionScope.CurrentUser)
        Dim [partial] = SessionFile & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            IO.File.WriteAllBytes([partial], encoded)
            If IO.File.Exists(SessionFile) Then IO.File.Replace([partial], SessionFile, Nothing) Else IO.File.Move([partial], SessionFile)
        Finally
            ' Reached with the temporary file still present only when Replace or Move failed.
            ' Deleting it keeps stray .tmp files from piling up next to the session.
            If IO.File.Exists([partial]) Then IO.File.Delete([partial])
        End Try
    End Sub

    ''' <summary>
    ''' Delete failures from IO or access errors are swallowed, so clearing never throws those two
    ''' exception types to the caller.
    ''' </summary>
    Private Shared Sub ClearSessionFile()
        Try
            If IO.File.Exists(SessionFile) Then IO.File.Delete(SessionFile)
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Private NotInheritable Class StoredSession
        ''' <summary>
        ''' LoadSession accepts only Version 2, so changing this default makes previously saved
        ''' files unreadable.
        ''' </summary>
        Public Property Version As Integer = 2
        Public Property AccessToken As String = String.Empty
        Public Property RefreshToken As String = String.Empty
        Public Property AccessExpiresUtc As DateTimeOffset
        Public Property RefreshExpiresUtc As DateTimeOffset
        Public Property RememberMe As Boolean
    End Class

    Friend NotInheritable Class Account
        Public Property Email As String = String.Empty
        Public Property Username As String = String.Empty
    End Class

    Friend NotInheritable Class LoginResult
        Public Property Token As String = String.Empty
        Public Property RefreshToken As String = String.Empty
        ''' <summary>
        ''' 28800 mirrors the fallback NumberField uses for expires_in.
        ''' </summary>
        Public Property AccessExpiresIn As Long = 28800
        Public Property RefreshExpiresIn As Long = 0
        Public Property Account As Account = New Account()
    End Class

    Friend NotInheritable Class AuthApiException
        Inherits Exception
        ''' <summary>
        ''' ErrorCode holds the raw code so callers can test it, for example with
        ''' IsTerminalSessionError, without parsing the message.
        ''' </summary>
        Public Sub New(code As String)
            MyBase.New("License API returned: " & code)
            ErrorCode = code
        End Sub
        Public ReadOnly Property ErrorCode As String
    End Class

    ''' <summary>
    ''' The identifier is trimmed but the password is sent exactly as typed. The refresh token is
    ''' required and kept only when rememberMe is True. A reply without a user object leaves the
    ''' default empty Account. The call has no caller cancellation and is bounded only by the client
    ''' timeout.
    ''' </summary>
    Friend Shared Async Function LoginAsync(identifier As String, password As String, Optional rememberMe As Boolean = False, Optional turnstileToken As String = "") As Task(Of LoginResult)
        Dim body = JsonSerializer.Serialize(New With {.login = identifier.Trim(), .password = password, .remember_me = rememberMe, .turnstile_token = turnstileToken})
        Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, "https://license-server.example/license-api/login.php")
            request.Content = New StringContent(body, Encoding.UTF8, "application/json")
            Using doc = Await SendJsonAsync(request, CancellationToken.None)
                Dim root = doc.RootElement
                If ReadString(root, "code") <> "login_success" Then Throw New AuthApiException("unexpected_response")
                Dim token = ReadString(root, "access_token")
                Dim refresh = ReadString(root, "refresh_token")
                If Not TokenPattern.IsMatch(token) OrElse (rememberMe AndAlso Not TokenPattern.IsMatch(refresh)) Then Throw New AuthApiException("invalid_session_response")
                Dim result = New LoginResult() With {
                    .Token = token,
                    .RefreshToken = If(rememberMe, refresh, String.Empty),
                    .AccessExpiresIn = NumberField(root, "expires_in", 28800),
                    .RefreshExpiresIn = If(rememberMe, NumberField(root, "refresh_expires_in", 0), 0)
                }
                Dim user As JsonElement
                If root.TryGetProperty("user", user) AndAlso user.ValueKind = JsonValueKind.Object Then result.Account = ParseAccount(user)
                Return result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the access token, rotating it first when a remembered session is within RefreshLead
    ''' of expiry. With no session it returns an empty string. A non-remembered session past its
    ''' expiry throws invalid_or_expired_session, and an expired refresh token throws
    ''' expired_refresh_token.
    ''' </summary>
    Friend Shared Async Function GetCurrentAccessTokenAsync(Optional cancellation As CancellationToken = Nothing) As Task(Of String)
        Await SessionGate.WaitAsync(cancellation).ConfigureAwait(False)
        Try
            Dim started As StoredSession
            SyncLock SessionStateLock
                started = CurrentSession
            End SyncLock
            If started Is Nothing Then Return String.Empty
            If Not started.RememberMe AndAlso started.AccessExpiresUtc < DateTimeOffset.UtcNow Then Throw New AuthApiException("invalid_or_expired_session")
            If Not started.RememberMe OrElse String.IsNullOrWhiteSpace(started.RefreshToken) OrElse started.AccessExpiresUtc > DateTimeOffset.UtcNow.Add(RefreshLead) Then Return started.AccessToken
            If started.RefreshExpiresUtc <= DateTimeOffset.UtcNow Then Throw New AuthApiException("expired_refresh_token")
            Dim refreshBody = JsonSerializer.Serialize(New With {.refresh_token = started.RefreshToken})
            ' The saved file is deleted before the refresh request, so the refresh token being
            ' spent is not left on disk. If rotation then fails, nothing remains to resume from.
            If started.RememberMe Then ClearSessionFile()
            Dim rotated As Boolean = False

            Try
                Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, "https://license-server.example/license-api/refresh.php")
                    request.Content = New StringContent(refreshBody, Encoding.UTF8, "application/json")
                    Using doc = Await SendJsonAsync(request, cancellation)
                        Dim root = doc.RootElement
                        If ReadString(root, "code") <> "session_refreshed" Then Throw New AuthApiException("unexpected_refresh_response")
                        Dim token = ReadString(root, "access_token")
                        Dim refresh = ReadString(root, "refresh_token")
                        If Not TokenPattern.IsMatch(token) OrElse Not TokenPattern.IsMatch(refresh) Then Throw New AuthApiException("invalid_refresh_response")
                        Dim now = DateTimeOffset.UtcNow
                        Dim replacement = New StoredSession() With {
                            .AccessToken = token,
                            .RefreshToken = refresh,
                            .AccessExpiresUtc = now.AddSeconds(NumberField(root, "expires_in", 28800)),
                            .RefreshExpiresUtc = now.AddSeconds(NumberField(root, "refresh_expires_in", 0)),
                            .RememberMe = started.RememberMe
                        }
                        SyncLock SessionStateLock
                            ' If a login or logout replaced the session during the request, the
                            ' rotated tokens are discarded. The OperationCanceledException thrown
                            ' here is caught below and reported as refresh_result_unknown.
                            If Not Object.ReferenceEquals(started, CurrentSession) Then Throw New OperationCanceledException("Session changed during rotation")
                            CurrentSession = replacement
                            If replacement.RememberMe Then
                                Try
                                    SaveSession(replacement)
                                Catch ex As Exception
                                    replacement.RememberMe = False
                                    ClearSessionFile()
                                End Try
                            End If
                        End SyncLock
                        rotated = True
                        Return token
                    End Using
                End Using
            Catch ex As OperationCanceledException When Not cancellation.IsCancellationRequested
                Throw New AuthApiException("refresh_result_unknown")
            Catch ex As HttpRequestException
                Throw New AuthApiException("refresh_result_unknown")
            Finally
                ' On any failure the in-memory session is dropped, but only if it is still the one
                ' this refresh began with. A session installed in the meantime by another login is
                ' left alone.
                If Not rotated Then
                    SyncLock SessionStateLock
                        If Object.ReferenceEquals(CurrentSession, started) Then CurrentSession = Nothing
                    End SyncLock
                End If
            End Try
        Finally
            SessionGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when the key is missing or its value is not a JSON string. Example:
    ''' "code": 5 yields "".
    ''' </summary>
    Private Shared Function ReadString(root As JsonElement, key As String) As String
        Dim value As JsonElement
        If root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty(key, value) AndAlso value.ValueKind = JsonValueKind.String Then
            Return If(value.GetString(), String.Empty)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Accepts only integer values from 0 to 2592000 and returns the fallback otherwise. Example:
    ''' "expires_in": -5 or a fractional value yields 28800, while 3600 yields 3600.
    ''' </summary>
    Private Shared Function NumberField(root As JsonElement, key As String, fallback As Long) As Long
        Dim value As JsonElement
        Dim parsed As Long
        If root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty(key, value) AndAlso value.ValueKind = JsonValueKind.Number AndAlso value.TryGetInt64(parsed) AndAlso parsed >= 0 AndAlso parsed <= 2592000 Then Return parsed
        Return fallback
    End Function

    ''' <summary>
    ''' Succeeds only when code is "authenticated" and user is an object. Missing email or username
    ''' fields become empty strings through ReadString.
    ''' </summary>
    Friend Shared Async Function GetAccountAsync(token As String) As Task(Of Account)
        Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Get, "https://license-server.example/license-api/me.php")
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
            Using doc = Await SendJsonAsync(request, CancellationToken.None)
                If ReadString(doc.RootElement, "code") <> "authenticated" Then Throw New AuthApiException("unexpected_response")
                Dim user As JsonElement
                If Not doc.RootElement.TryGetProperty("user", user) OrElse user.ValueKind <> JsonValueKind.Object Then Throw New AuthApiException("invalid_account_response")
                Return ParseAccount(user)
            End Using
        End Using
    End Function

    Private Shared Function ParseAccount(root As JsonElement) As Account
        Return New Account() With {.Email = ReadString(root, "email"), .Username = ReadString(root, "username")}
    End Function

    ''' <summary>
    ''' Tells the server to end the current access token and throws if the reply is not
    ''' "logged_out". CurrentSession and the session file are not changed here; ClearRememberedToken
    ''' is the member that drops them.
    ''' </summary>
    Friend Shared Async Function LogoutCurrentSessionAsync() As Task
        Await SessionGate.WaitAsync().ConfigureAwait(False)
        Try
            Dim token As String
            SyncLock SessionStateLock
                token = If(CurrentSession Is Nothing, String.Empty, CurrentSession.AccessToken)
            End SyncLock
            ' Exit Try still runs the Finally block, so the gate is released even when there is no
            ' session to log out.
            If String.IsNullOrEmpty(token) Then Exit Try
            Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, "https://license-server.example/license-api/logout.php")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
                Using doc = Await SendJsonAsync(request, CancellationToken.None)
                    If ReadString(doc.RootElement, "code") <> "logged_out" Then Throw New AuthApiException("unexpected_response")
                End Using
            End Using
        Finally
            SessionGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' The body is parsed before the status is checked, so an error reply's code becomes the
    ''' exception code, or "server_error" when it has none. A non-JSON body throws
    ''' invalid_server_response whatever the status. On success the caller owns the returned
    ''' JsonDocument and must dispose it, as every caller here does with Using.
    ''' </summary>
    Private Shared Async Function SendJsonAsync(request As HttpRequestMessage, cancellation As CancellationToken) As Task(Of JsonDocument)
        Using response = Await Http.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellation).ConfigureAwait(False)
            Dim raw = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            Dim doc As JsonDocument
            Try
                doc = JsonDocument.Parse(raw)
            Catch ex As JsonException
                Throw New AuthApiException("invalid_server_response")
            End Try
            If Not response.IsSuccessStatusCode Then
                Dim code = ReadString(doc.RootElement, "code")
                doc.Dispose()
                Throw New AuthApiException(If(String.IsNullOrWhiteSpace(code), "server_error", code))
            End If
            Return doc
        End Using
    End Function
End Class
