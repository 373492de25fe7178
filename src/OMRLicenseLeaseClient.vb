' Manages a per-device licence lease. It registers a version-4 device UUID with the licence server
' under a bearer token, requests a signed lease ticket for that UUID, and verifies the ticket
' offline against an embedded 3072-bit RSA key whose SHA-256 fingerprint is pinned. The device ID,
' the pending registration and the ticket live in files encrypted with DPAPI for the current user;
' FileLock guards them, and a semaphore also serializes registration. After it is started with an
' access token, a shared timer refreshes the token from the auth client and re-requests the lease
' when the cached one is missing or near expiry, raising events as it goes. A generation counter
' lets Start and Stop invalidate ticks already in flight, and diagnostic helpers check tampered
' copies or simulated verdicts without writing or sending anything.
Option Strict On
Option Explicit On

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Production commercial licence issuer: online account/device registration,
''' one-time device lease issuance, and strict offline RSA-SHA256 verification.
''' </summary>
Friend NotInheritable Class OMRLicenseLeaseClient
    ''' <summary>
    ''' The constructor is private because every member is Shared, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Holds the claims that VerifyTicket copies out once the envelope, signature, device binding
    ''' and time window have all passed. A non-Nothing instance therefore means the ticket verified
    ''' in the mode that was requested.
    ''' </summary>
    Friend NotInheritable Class VerifiedLease
        Public Property PlanCode As String = String.Empty
        Public Property SubscriptionStatus As String = String.Empty
        Public Property IssuedUtc As DateTimeOffset
        Public Property ExpiresUtc As DateTimeOffset
        Public Property DeviceRecordId As Long
    End Class

    ''' <summary>
    ''' Carries a short code taken from the server's "code" field, or a local code such as
    ''' "authentication_required". The renewal tick passes ErrorCode to IsTerminalSessionError to
    ''' decide whether the session is over.
    ''' </summary>
    Friend NotInheritable Class LeaseApiException
        Inherits Exception
        Friend Sub New(code As String)
            MyBase.New("License API returned: " & code)
            Me.ErrorCode = code
        End Sub

        Friend ReadOnly Property ErrorCode As String
    End Class

    ''' <summary>
    ''' These events are raised from AutomaticRenewalTick with a Nothing sender, on a thread-pool
    ''' thread rather than on any UI thread.
    ''' </summary>
    Friend Shared Event AutomaticLeaseRenewed As EventHandler
    Friend Shared Event AutomaticSessionRefreshed As EventHandler
    Friend Shared Event AutomaticSessionExpired As EventHandler

    Private Const ApiRoot As String = "https://license-server.example/license-api/"
    ''' <summary>
    ''' Uppercase hex is needed because it is compared ordinally with the ticket's key_fingerprint
    ''' and with Sha256Hex of the embedded key, and Sha256Hex yields uppercase.
    ''' </summary>
    Private Const PinnedFingerprint As String =
        "3D777BFCA465DB837C97B5A3B7D66682E94A8946FEDD50D4266EB74748E3A91D"
    ''' <summary>
    ''' The lines are joined with vbLf so that VerifyTicket can split on ChrW(10) and drop the
    ''' "-----" armour lines before Base64 decoding.
    ''' </summary>
    Private Shared ReadOnly PublicKeyPem As String =
        "-----BEGIN PUBLIC KEY-----" & vbLf &
        "MIIBojANBgkqhkiG9w0BAQEFAAOCAY8AMIIBigKCAYEAm2rcO/F3r+rBDK+HQIVE" & vbLf &
        "N1VbXvGuQl6H3ZL78zG3i9Ee8L3h2gorWE4gpN2tbqn5en9idnFUMdZJgsW2kmy4" & vbLf &
        "UJmfciIz0iWcPJG5XVBqfYIs1X8NHxXSgmGc189tEngE9jfm7m5ZHAQGA9gav2fC" & vbLf &
        "0pmVx8dC58No7noE/jSQ17Z3jxe4dR8GE6hZW5SYDQZzxiInorzbbE4shozlIv3P" & vbLf &
        "MR/iABg1phktNynhRemvtr4kMvxGAdqzjJL+17Vfl2CCdLrhWoSHcu/ZoRnTkd8Z" & vbLf &
        "+XmKojmZVHBiT9F72p8X+GgSXujLOXzHzaboIw5awHtmsLw5bNqTbcMNFBjiNEzT" & vbLf &
        "1BsicicM7LkjKjCxtws+T8E6tjqsQNU9sUtEtvpf1/MWNLR6SpSzs4qjhUhdFXN7" & vbLf &
        "VQ1uuIBUP5GEsWt6YmxvunktMlMh1qjg59nSwbPgmRm9lU/1rAnxIUY83LdiKDz9" & vbLf &
        "zMV3ly1OLGj5bXfJ+Y3EAqP//ZqqKmTnPUsxotUa8jipAgMBAAE=" & vbLf &
        "-----END PUBLIC KEY-----"

    ''' <summary>
    ''' One shared client serves every call. With redirects off, a 3xx response comes back as a
    ''' non-success status and becomes a LeaseApiException instead of being followed. The 20-second
    ''' timeout surfaces as an OperationCanceledException.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient(New HttpClientHandler With
        {.AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromSeconds(20)}
    Private Shared ReadOnly StorageRoot As String = IO.Path.Combine(
        OMRUserStorage.Root, "Licensing")
    Private Shared ReadOnly DeviceFile As String = IO.Path.Combine(StorageRoot, "device-id.bin")
    ''' <summary>
    ''' Holds the account hash and the UUID chosen before the server call. A retry for the same
    ''' account after a failed or interrupted registration therefore resends the same UUID instead
    ''' of minting a new one.
    ''' </summary>
    Private Shared ReadOnly PendingDeviceFile As String = IO.Path.Combine(
        StorageRoot, "device-registration-pending.bin")
    Private Shared ReadOnly TicketFile As String = IO.Path.Combine(StorageRoot, "signed-lease.bin")
    ''' <summary>
    ''' Serializes every read and write of the three files, and the read-check-write sequences
    ''' around them. It is a Monitor lock, so no Await may occur while it is held.
    ''' </summary>
    Private Shared ReadOnly FileLock As New Object()
    ''' <summary>
    ''' Keeps RegisterDeviceAsync to one caller at a time across its awaits, which a SyncLock cannot
    ''' span.
    ''' </summary>
    Private Shared ReadOnly DeviceRegistrationGate As New Threading.SemaphoreSlim(1, 1)
    Private Shared ReadOnly RenewalLock As New Object()
    ''' <summary>
    ''' The timer is created on the first Start and afterwards only rescheduled or paused, so later
    ''' Starts reuse it.
    ''' </summary>
    Private Shared RenewalTimer As Threading.Timer = Nothing
    Private Shared RenewalToken As String = String.Empty
    Private Shared RenewalCancellation As Threading.CancellationTokenSource = Nothing
    ''' <summary>
    ''' Every Start and Stop increments this value. A tick captures it and compares it again before
    ''' changing state or raising events, so a tick that began under an older session does nothing.
    ''' </summary>
    Private Shared RenewalGeneration As Long = 0
    ''' <summary>
    ''' Holds 0 or 1 and is changed only through Interlocked. It stops ticks from overlapping when
    ''' one tick runs longer than the poll interval.
    ''' </summary>
    Private Shared RenewalBusy As Integer = 0
    ''' <summary>
    ''' Throttles renewal requests: it is set 15 minutes ahead when an attempt starts and one hour
    ''' ahead after a success. Start and Stop reset it to MinValue so that the first eligible tick
    ''' may try at once.
    ''' </summary>
    Private Shared NextRenewalAttemptUtc As DateTimeOffset = DateTimeOffset.MinValue
    Private Shared ReadOnly RenewalPollInterval As TimeSpan = TimeSpan.FromMinutes(5)
    ''' <summary>
    ''' A lease is renewed only when it expires within one day of now.
    ''' </summary>
    Private Shared ReadOnly RenewalThreshold As TimeSpan = TimeSpan.FromDays(1)

    ''' <summary>
    ''' Accepts only lowercase hex with a version nibble of 4 and a variant of 8, 9, a or b. \A and
    ''' \z anchor the whole string, so even a trailing newline fails. Callers trim and lowercase
    ''' before matching.
    ''' </summary>
    Private Shared ReadOnly StrictUuidPattern As New Regex(
        "\A[0-9a-f]{8}-[0-9a-f]{4}-4[0-9a-f]{3}-[89ab][0-9a-f]{3}-[0-9a-f]{12}\z",
        RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Matches unpadded Base64URL only: '=', '+' and '/' fail, and so does an empty string because
    ''' of the '+' quantifier.
    ''' </summary>
    Private Shared ReadOnly StrictB64Pattern As New Regex("\A[A-Za-z0-9_-]+\z",
        RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Tokens that are not exactly 64 hex characters are ignored silently. Each accepted call
    ''' starts a new generation and a fresh cancellation source, stores the token, clears the
    ''' throttle, and schedules the first tick two minutes out and then one every five minutes.
    ''' </summary>
    Friend Shared Sub StartAutomaticRenewal(accessToken As String)
        If Not Regex.IsMatch(If(accessToken, String.Empty), "\A[a-fA-F0-9]{64}\z") Then Return
        Dim previous As Threading.CancellationTokenSource = Nothing
        SyncLock RenewalLock
            RenewalGeneration += 1
            previous = RenewalCancellation
            RenewalCancellation = New Threading.CancellationTokenSource()
            RenewalToken = accessToken
            NextRenewalAttemptUtc = DateTimeOffset.MinValue
            If RenewalTimer Is Nothing Then
                RenewalTimer = New Threading.Timer(
                    AddressOf AutomaticRenewalTick, Nothing,
                    TimeSpan.FromMinutes(2), RenewalPollInterval)
            Else
                RenewalTimer.Change(TimeSpan.FromMinutes(2), RenewalPollInterval)
            End If
        End SyncLock
        ' Cancel runs registered callbacks synchronously, so calling it after the lock is released
        ' keeps them from running while RenewalLock is held. Cancelling aborts any request that an
        ' older tick still has in flight.
        If previous IsNot Nothing Then previous.Cancel()
    End Sub

    ''' <summary>
    ''' Clears the token, pauses the timer with Infinite due and period times, and bumps the
    ''' generation so that running ticks discard their results. The timer object is kept for the
    ''' next Start.
    ''' </summary>
    Friend Shared Sub StopAutomaticRenewal()
        Dim previous As Threading.CancellationTokenSource = Nothing
        SyncLock RenewalLock
            RenewalGeneration += 1
            RenewalToken = String.Empty
            previous = RenewalCancellation
            RenewalCancellation = Nothing
            NextRenewalAttemptUtc = DateTimeOffset.MinValue
            If RenewalTimer IsNot Nothing Then RenewalTimer.Change(
                Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        End SyncLock
        If previous IsNot Nothing Then previous.Cancel()
    End Sub

    ''' <summary>
    ''' This is an Async Sub driven by the timer, so an exception escaping it would reach the thread
    ''' pool unobserved. The outer catch-all therefore swallows everything, and the Finally always
    ''' releases the busy flag.
    ''' </summary>
    Private Shared Async Sub AutomaticRenewalTick(state As Object)
        ' The flag is set to 1 only if it was 0; a tick that finds it already set returns without
        ' doing anything.
        If Threading.Interlocked.CompareExchange(RenewalBusy, 1, 0) <> 0 Then Return
        Try
            Try
                Dim generation As Long
                Dim token As String
                Dim cancellation As Threading.CancellationToken
                ' Token, generation and cancellation are read together under the lock, so they
                ' come from the same Start.
                SyncLock RenewalLock
                    token = RenewalToken
                    generation = RenewalGeneration
                    cancellation = If(RenewalCancellation Is Nothing,
                        Threading.CancellationToken.None,
                        RenewalCancellation.Token)
                End SyncLock
                ' An empty token means renewal has been stopped since the timer fired.
                If token.Length = 0 OrElse cancellation.IsCancellationRequested Then Return
                Try
                    ' Asks the auth client for the current token, which may have been rotated. An
                    ' empty result means no session remains.
                    Dim cached As String = Await OMRSubscriptionAuthClient.
                        GetCurrentAccessTokenAsync(cancellation)
                    If cancellation.IsCancellationRequested Then Return
                    SyncLock RenewalLock
                        ' A Start or Stop during the await makes this tick stale, so its result is
                        ' dropped.
                        If generation <> RenewalGeneration Then Return
                    End SyncLock
                    If cached.Length = 0 Then
                        StopAutomaticRenewal()
                        RaiseEvent AutomaticSessionExpired(Nothing, EventArgs.Empty)
                        Return
                    End If
                    ' A rotated token is adopted for later ticks and reported through
                    ' AutomaticSessionRefreshed. The lease request below already uses the new
                    ' value.
                    If Not String.Equals(cached, token, StringComparison.Ordinal) Then
                        SyncLock RenewalLock
                            If generation <> RenewalGeneration Then Return
                            RenewalToken = cached
                        End SyncLock
                        RaiseEvent AutomaticSessionRefreshed(Nothing, EventArgs.Empty)
                    End If
                    ' Without a stored device ID there is nothing to renew. The timer keeps
                    ' polling in case a device is registered later.
                    If Not HasDevice() Then Return
                    ' A lease expiring 30 hours from now exceeds now plus one day, so the tick
                    ' returns; one expiring in 20 hours goes on to renew. A missing or
                    ' unverifiable ticket comes back as Nothing and also goes on to renew.
                    Dim ticket As VerifiedLease = TryReadVerifiedTicket()
                    If ticket IsNot Nothing AndAlso
                       ticket.ExpiresUtc > DateTimeOffset.UtcNow.Add(RenewalThreshold) Then Return
                    ' The generation and throttle are checked in the same lock that sets the next
                    ' attempt 15 minutes ahead. A failed or throwing request is therefore not
                    ' repeated sooner than 15 minutes later.
                    SyncLock RenewalLock
                        If generation <> RenewalGeneration OrElse
                           DateTimeOffset.UtcNow < NextRenewalAttemptUtc Then Return
                        NextRenewalAttemptUtc = DateTimeOffset.UtcNow.AddMinutes(15)
                    End SyncLock
                    Try
                        ' Verification failures from VerifyTicket propagate as
                        ' InvalidDataException or CryptographicException, not LeaseApiException,
                        ' so the inner catches miss them and the outer catch-all swallows them,
                        ' leaving the 15-minute throttle in force.
                        Await RequestAndStoreAsync(cached, cancellation)
                        If cancellation.IsCancellationRequested Then Return
                        SyncLock RenewalLock
                            If generation <> RenewalGeneration Then Return
                            ' After a success the fresh ticket normally fails the one-day
                            ' threshold check first anyway; the one-hour throttle is a further
                            ' limit.
                            NextRenewalAttemptUtc = DateTimeOffset.UtcNow.AddHours(1)
                        End SyncLock
                        RaiseEvent AutomaticLeaseRenewed(Nothing, EventArgs.Empty)
                    Catch ex As OperationCanceledException
                    Catch ex As LeaseApiException
                        ' Only terminal session codes end the session. Other codes and network
                        ' failures fall through and are retried once the throttle allows.
                        If OMRSubscriptionAuthClient.IsTerminalSessionError(ex.ErrorCode) Then
                            Dim current As Boolean
                            SyncLock RenewalLock
                                current = generation = RenewalGeneration
                            End SyncLock
                            ' Without this check, a stale tick could stop a session that a newer
                            ' Start has begun.
                            If current Then
                                StopAutomaticRenewal()
                                OMRSubscriptionAuthClient.ClearRememberedToken()
                                RaiseEvent AutomaticSessionExpired(Nothing, EventArgs.Empty)
                            End If
                        End If
                    End Try
                Catch ex As OMRSubscriptionAuthClient.AuthApiException
                    ' Auth-client failures while fetching the token get the same terminal-session
                    ' handling as lease failures.
                    If OMRSubscriptionAuthClient.IsTerminalSessionError(ex.ErrorCode) Then
                        Dim current As Boolean
                        SyncLock RenewalLock
                            current = generation = RenewalGeneration
                        End SyncLock
                        If current Then
                            StopAutomaticRenewal()
                            OMRSubscriptionAuthClient.ClearRememberedToken()
                            RaiseEvent AutomaticSessionExpired(Nothing, EventArgs.Empty)
                        End If
                    End If
                Catch ex As OperationCanceledException
                Catch
                End Try
            Catch
            End Try
        Finally
            ' Runs whatever path the tick took, so a later tick can run.
            Threading.Interlocked.Exchange(RenewalBusy, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when this call registered a newly generated or pending UUID, and False when a
    ''' device file already existed and its ID was sent again. Throws LeaseApiException for a
    ''' malformed token, a blank email, unreadable local records, server errors, unexpected
    ''' responses, or a device change during the request.
    ''' </summary>
    Friend Shared Async Function RegisterDeviceAsync(
        token As String,
        accountEmail As String,
        Optional cancellation As Threading.CancellationToken = Nothing) _
        As Task(Of Boolean)
        If Not Regex.IsMatch(If(token, String.Empty), "\A[a-fA-F0-9]{64}\z") Then Throw New LeaseApiException(
            "authentication_required")
        If String.IsNullOrWhiteSpace(accountEmail) Then Throw New LeaseApiException(
            "account_identity_unavailable")
        ' The email is trimmed and lowercased before hashing, so case or whitespace variants give
        ' the same hash. Sha256Hex yields uppercase hex, which the pending-record check expects.
        Dim accountHash As String = Sha256Hex(
            Encoding.UTF8.GetBytes(accountEmail.Trim().ToLowerInvariant()))
        ' The wait comes before the Try, so a cancelled wait never reaches the Release in the
        ' Finally.
        Await DeviceRegistrationGate.WaitAsync(cancellation)
        Try
            Dim newDeviceId As String = String.Empty
            Dim alreadyTestImported As Boolean = False
            SyncLock FileLock
                Dim existingLocalDevice As String = ReadLocalDeviceId()
                ' If the device file exists but cannot be read, the call throws instead of minting
                ' a new ID over it.
                If IO.File.Exists(DeviceFile) Then
                    If existingLocalDevice.Length = 0 Then Throw New LeaseApiException(
                        "local_device_record_unreadable")
                    newDeviceId = existingLocalDevice
                    alreadyTestImported = True
                Else
                    Dim pending As PendingDeviceRegistration = Nothing
                    ' An existing pending record must decrypt, parse and hold a valid UUID and an
                    ' uppercase hash. Otherwise the whole call fails rather than discarding the
                    ' record silently.
                    If IO.File.Exists(PendingDeviceFile) Then
                        Try
                            pending = JsonSerializer.Deserialize(Of PendingDeviceRegistration)(
                                ReadProtected(PendingDeviceFile))
                        Catch ex As Exception When TypeOf ex Is JsonException OrElse
                                TypeOf ex Is Security.Cryptography.CryptographicException OrElse
                                TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                            Throw New LeaseApiException("pending_device_record_unreadable")
                        End Try
                        If pending Is Nothing OrElse
                           Not StrictUuidPattern.IsMatch(If(pending.DeviceId,
                               String.Empty)) OrElse
                           Not Regex.IsMatch(If(pending.AccountHash, String.Empty),
                               "\A[0-9A-F]{64}\z") Then
                            Throw New LeaseApiException(
                                "pending_device_record_unreadable")
                        End If
                    End If
                    ' A pending record for the same account hash supplies the UUID. A record for
                    ' another account, or none at all, leads to a fresh UUID that overwrites the
                    ' pending file before any network call.
                    If pending IsNot Nothing AndAlso
                       String.Equals(pending.AccountHash, accountHash,
                           StringComparison.Ordinal) Then
                        newDeviceId = pending.DeviceId
                    Else
                        newDeviceId = Guid.NewGuid().ToString("D").ToLowerInvariant()
                        WriteProtected(PendingDeviceFile, JsonSerializer.Serialize(
                            New PendingDeviceRegistration With {
                                .AccountHash = accountHash,
                                .DeviceId = newDeviceId}))
                    End If
                End If
            End SyncLock

            ' The server receives the UUID itself together with a fixed device name.
            Dim json As String = JsonSerializer.Serialize(
                New With {.device_id = newDeviceId, .device_name = "Windows device"})
            Using request As New HttpRequestMessage(
                HttpMethod.Post, ApiRoot & "device-register.php")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
                request.Content = New StringContent(json, Encoding.UTF8, "application/json")
                Using response As HttpResponseMessage = Await Http.SendAsync(
                    request, HttpCompletionOption.ResponseHeadersRead,
                    cancellation)
                    ' The body is parsed before the status is checked, so an error response can
                    ' supply its own code. A non-JSON body of any status becomes
                    ' invalid_server_response.
                    Dim body As String = Await response.Content.ReadAsStringAsync()
                    Dim document As JsonDocument = Nothing
                    Try
                        document = JsonDocument.Parse(body)
                    Catch ex As JsonException
                        Throw New LeaseApiException("invalid_server_response")
                    End Try
                    Using document
                        Dim root As JsonElement = document.RootElement
                        Dim code As String = StringField(root, "code")
                        If Not response.IsSuccessStatusCode Then Throw New LeaseApiException(
                            If(String.IsNullOrWhiteSpace(code), "server_error", code))
                        Dim recordId As Long
                        Dim recordElement As JsonElement
                        ' Success needs all of the following: one of the two registered codes, a
                        ' JSON true (not a string) for device_registered, and a device_record_id
                        ' that is a whole number of at least 1. The record ID is only validated
                        ' here, not kept.
                        If (code <> "device_registered" AndAlso
                            code <> "device_already_registered") OrElse
                           Not BooleanEquals(root, "device_registered", True) OrElse
                           Not root.TryGetProperty(
                               "device_record_id", recordElement) OrElse
                           recordElement.ValueKind <> JsonValueKind.Number OrElse
                           Not recordElement.TryGetInt64(recordId) OrElse recordId < 1 Then
                            Throw New LeaseApiException(
                                "unexpected_device_registration_response")
                        End If
                    End Using
                End Using
            End Using
            ' The device file is checked again after the network call, because
            ' ImportExistingTestDevice takes only FileLock and not the gate, and so may have
            ' written a different ID meanwhile.
            SyncLock FileLock
                cancellation.ThrowIfCancellationRequested()
                Dim currentDeviceId As String = ReadLocalDeviceId()
                If IO.File.Exists(DeviceFile) AndAlso currentDeviceId.Length = 0 Then Throw New LeaseApiException(
                    "local_device_record_unreadable")
                If currentDeviceId.Length > 0 AndAlso
                   Not String.Equals(currentDeviceId, newDeviceId,
                       StringComparison.Ordinal) Then Throw New LeaseApiException(
                    "device_changed_during_registration")
                ' The device file is written only when absent. When present, it already holds this
                ' same ID, as the check above proves.
                If currentDeviceId.Length = 0 Then WriteProtected(
                    DeviceFile, newDeviceId)
                ' The pending record is deleted only after the device file is committed, so a
                ' crash in between still leaves the UUID recoverable. When the device file already
                ' existed, the pending file is left untouched.
                If Not alreadyTestImported AndAlso IO.File.Exists(PendingDeviceFile) Then IO.File.Delete(PendingDeviceFile)
            End SyncLock
            Return Not alreadyTestImported
        Finally
            DeviceRegistrationGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' True only when a stored, decryptable, well-formed UUID exists.
    ''' </summary>
    Friend Shared Function HasDevice() As Boolean
        Return Not String.IsNullOrWhiteSpace(ReadLocalDeviceId())
    End Function

    ''' <summary>
    ''' Returns the lowercased UUID, or empty when the file is missing, cannot be decrypted or read,
    ''' or is malformed. Callers tell missing from unreadable apart with File.Exists. Monitor locks
    ''' are re-entrant, so callers already holding FileLock do not deadlock here.
    ''' </summary>
    Friend Shared Function ReadLocalDeviceId() As String
        SyncLock FileLock
            Try
                If Not IO.File.Exists(DeviceFile) Then Return String.Empty
                Dim value As String = ReadProtected(DeviceFile).Trim().ToLowerInvariant()
                Return If(StrictUuidPattern.IsMatch(value), value, String.Empty)
            Catch ex As Exception When TypeOf ex Is Security.Cryptography.CryptographicException OrElse
                    TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                    TypeOf ex Is ArgumentException
                Return String.Empty
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads a plain UTF-8 file, validates it as a version-4 UUID and overwrites the stored device
    ''' ID. Errors from reading the file propagate to the caller.
    ''' </summary>
    Friend Shared Sub ImportExistingTestDevice(path As String)
        Dim deviceId As String = IO.File.ReadAllText(path, Encoding.UTF8).Trim().ToLowerInvariant()
        If Not StrictUuidPattern.IsMatch(deviceId) Then Throw New IO.InvalidDataException(
            "Test device UUID is not a valid version-4 UUID.")
        SyncLock FileLock
            Dim previousDeviceId As String = ReadLocalDeviceId()
            WriteProtected(DeviceFile, deviceId)
            ' A cached ticket is bound to the old device hash, so it is deleted when the ID
            ' changes; that includes the case where no ID was stored before. Any pending
            ' registration is always discarded.
            If previousDeviceId <> deviceId AndAlso IO.File.Exists(TicketFile) Then IO.File.Delete(TicketFile)
            If IO.File.Exists(PendingDeviceFile) Then IO.File.Delete(PendingDeviceFile)
        End SyncLock
    End Sub

    Friend Shared Function TryReadVerifiedTicket() As VerifiedLease
        Return ReadCachedSignedTicket(False)
    End Function

    Friend Shared Function TryReadSignedTicketForPolicyDiagnostics() As VerifiedLease
        Return ReadCachedSignedTicket(True)
    End Function

    ''' <summary>
    ''' Default reads reject expiry. Narrow diagnostics may inspect expiry for
    ''' claim-authenticated subscription classification, but cannot authorise.
    ''' </summary>
    Private Shared Function ReadCachedSignedTicket(allowExpiredForDiagnosis As Boolean) As VerifiedLease
        ' The file is read under FileLock, but verification runs outside it. Only the listed
        ' parse, crypto, I/O and format failures become Nothing; any other exception propagates.
        Try
            Dim ticketJson As String
            SyncLock FileLock
                If Not IO.File.Exists(TicketFile) Then Return Nothing
                ticketJson = ReadProtected(TicketFile)
            End SyncLock
            Dim uuid As String = ReadLocalDeviceId()
            If uuid.Length = 0 Then Return Nothing
            Return VerifyTicket(ticketJson, uuid, allowExpiredForDiagnosis)
        Catch ex As Exception When TypeOf ex Is Security.Cryptography.CryptographicException OrElse
                TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException OrElse
                TypeOf ex Is IO.InvalidDataException OrElse TypeOf ex Is ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The request posts the stored device ID and fully verifies the returned ticket before storing
    ''' it. The raw JSON text of the "ticket" object is what gets saved and later re-verified on
    ''' every read.
    ''' </summary>
    Friend Shared Async Function RequestAndStoreAsync(
        token As String,
        Optional cancellation As Threading.CancellationToken = Nothing) _
        As Task(Of VerifiedLease)
        If Not Regex.IsMatch(token, "\A[a-fA-F0-9]{64}\z") Then Throw New LeaseApiException(
            "authentication_required")
        Dim uuid As String = ReadLocalDeviceId()
        If uuid.Length = 0 Then Throw New LeaseApiException(
            "test_device_not_imported")
        Dim json As String = JsonSerializer.Serialize(New With {.device_id = uuid})
        Using request As New HttpRequestMessage(
            HttpMethod.Post, ApiRoot & "license-issue.php")
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
            request.Content = New StringContent(json, Encoding.UTF8, "application/json")
            Using response As HttpResponseMessage = Await Http.SendAsync(
                request, HttpCompletionOption.ResponseHeadersRead,
                cancellation)
                Dim body As String = Await response.Content.ReadAsStringAsync()
                Dim document As JsonDocument = Nothing
                Try
                    document = JsonDocument.Parse(body)
                Catch ex As JsonException
                    Throw New LeaseApiException("invalid_server_response")
                End Try
                Using document
                    Dim root As JsonElement = document.RootElement
                    Dim code As String = StringField(root, "code")
                    If Not response.IsSuccessStatusCode Then Throw New LeaseApiException(
                        If(String.IsNullOrWhiteSpace(code), "server_error", code))
                    ' Only the exact code license_lease_issued together with a JSON true for
                    ' offline_ticket_issued counts as success, whatever the HTTP status.
                    If code <> "license_lease_issued" OrElse
                       Not BooleanEquals(root, "offline_ticket_issued", True) Then Throw New LeaseApiException("unexpected_license_response")
                    Dim ticketElement As JsonElement
                    If Not root.TryGetProperty("ticket", ticketElement) OrElse
                       ticketElement.ValueKind <> JsonValueKind.Object Then Throw New LeaseApiException(
                        "missing_signed_ticket")
                    Dim ticketJson As String = ticketElement.GetRawText()
                    Dim lease As VerifiedLease = VerifyTicket(ticketJson, uuid)
                    SyncLock FileLock
                        cancellation.ThrowIfCancellationRequested()
                        ' If the stored device changed while the request was in flight, the ticket
                        ' belongs to the old device and is discarded instead of saved.
                        If Not String.Equals(ReadLocalDeviceId(), uuid, StringComparison.Ordinal) Then Throw New LeaseApiException("device_changed_during_request")
                        WriteProtected(TicketFile, ticketJson)
                    End SyncLock
                    Return lease
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The checks run in this order: envelope header, signature size, self-check of the embedded
    ''' key, RSA signature, then the payload claims, device binding and time window.
    ''' minimumEvaluationUnixSeconds can only move the evaluation clock forward, which lets tests
    ''' evaluate at a future virtual time.
    ''' </summary>
    Private Shared Function VerifyTicket(
        ticketJson As String,
        uuid As String,
        Optional allowExpiredForDiagnosis As Boolean = False,
        Optional minimumEvaluationUnixSeconds As Long = 0) As VerifiedLease
        Using document As JsonDocument = JsonDocument.Parse(ticketJson)
            Dim root As JsonElement = document.RootElement
            ' Missing or non-string fields read as empty and so fail these ordinal comparisons.
            If StringField(root, "format") <> "OMR-LICENSE-V1" OrElse StringField(root, "algorithm") <> "RS256" OrElse
               StringField(root, "key_fingerprint") <> PinnedFingerprint Then Throw New IO.InvalidDataException(
                "Unexpected license format or public-key identity.")
            Dim payload As String = StringField(root, "payload")
            Dim signature As Byte() = DecodeBase64Url(StringField(root, "signature"))
            ' The signature must be 384 bytes, which is 3072 bits divided by 8, matching the
            ' key-size check below.
            If signature.Length <> 384 Then Throw New IO.InvalidDataException(
                "Invalid RSA signature size.")
            Using rsaKey As RSA = RSA.Create()
                Dim subjectPublicKeyInfo As Byte() = Convert.FromBase64String(String.Concat(
                    PublicKeyPem.Split(ChrW(10)).Where(Function(line) Not line.StartsWith("-----", StringComparison.Ordinal))))
                rsaKey.ImportParameters(ReadRsaSubjectPublicKeyInfo(subjectPublicKeyInfo))
                ' The decoded key is hashed and compared with the pinned constant, so replacing
                ' the key also requires changing PinnedFingerprint.
                If rsaKey.KeySize <> 3072 OrElse
                   Sha256Hex(subjectPublicKeyInfo) <> PinnedFingerprint Then Throw New IO.InvalidDataException(
                    "Embedded public key mismatch.")
                ' The signed message is the ASCII prefix plus the payload exactly as transmitted
                ' in Base64URL. The signature is therefore checked before the payload is ever
                ' decoded.
                Dim message As Byte() = Encoding.ASCII.GetBytes("OMR-LICENSE-V1." & payload)
                If Not rsaKey.VerifyData(message, signature,
                    HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then Throw New IO.InvalidDataException(
                    "Invalid digital signature.")
            End Using
            Using payloadDocument As JsonDocument = JsonDocument.Parse(
                Encoding.UTF8.GetString(DecodeBase64Url(payload)))
                Dim lease As JsonElement = payloadDocument.RootElement
                If StringField(lease, "typ") <> "omr_license_lease_v1" OrElse
                   StringField(lease, "iss") <> "OMRSheetDesigner License API" OrElse
                   StringField(lease, "aud") <> "OMRSheetDesigner" Then Throw New IO.InvalidDataException(
                    "License is for another application.")
                ' Only active or trialing subscriptions pass, and the user, subscription and
                ' device record IDs must each be whole numbers of at least 1.
                Dim status As String = StringField(lease, "subscription_status")
                If (status <> "active" AndAlso status <> "trialing") OrElse
                   NumberField(lease, "user_id") < 1 OrElse
                   NumberField(lease, "subscription_id") < 1 OrElse
                   NumberField(lease, "device_record_id") < 1 Then Throw New IO.InvalidDataException(
                    "Invalid entitlement claims.")
                ' The ticket binds to the device through the lowercase hex SHA-256 of a fixed
                ' prefix plus the UUID. An uppercase device_hash in the ticket therefore fails.
                Dim expectedDevice As String = Sha256Hex(
                    Encoding.UTF8.GetBytes("OMRSheetDesigner-device-v1:" & uuid)).
                    ToLowerInvariant()
                Dim actualDevice As String = StringField(lease, "device_hash")
                If actualDevice.Length <> 64 OrElse
                   Not FixedTimeEquals(
                       Encoding.ASCII.GetBytes(expectedDevice),
                       Encoding.ASCII.GetBytes(actualDevice)) Then Throw New IO.InvalidDataException(
                    "License belongs to another device.")
                Dim issued As Long = NumberField(lease, "iat")
                Dim notBefore As Long = NumberField(lease, "nbf")
                Dim expires As Long = NumberField(lease, "exp")
                Dim now As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
                ' When the real clock is behind the supplied minimum, evaluation uses the minimum
                ' instead.
                If minimumEvaluationUnixSeconds > now Then now = minimumEvaluationUnixSeconds
                ' The rules are: nbf must equal iat; both may be at most 300 seconds in the
                ' future; exp must be after iat and at most 1209600 seconds (14 days) after it;
                ' and exp must be after now unless diagnosis is allowed. With iat = 1000, exp =
                ' 1001000 is rejected at any time, and exp = 5000 is rejected once now reaches
                ' 5000.
                If issued <= 0 OrElse notBefore <> issued OrElse
                   issued > now + 300 OrElse
                   notBefore > now + 300 OrElse expires <= issued OrElse
                   (Not allowExpiredForDiagnosis AndAlso expires <= now) OrElse
                   expires > issued + 1209600 Then Throw New IO.InvalidDataException(
                    "License outside its permitted validity window.")
                ' plan_code may be empty, because StringField returns empty for a missing claim.
                Return New VerifiedLease With
                {.PlanCode = StringField(lease, "plan_code"),
                 .SubscriptionStatus = status,
                 .IssuedUtc = DateTimeOffset.FromUnixTimeSeconds(issued),
                 .ExpiresUtc = DateTimeOffset.FromUnixTimeSeconds(expires),
                 .DeviceRecordId = NumberField(lease, "device_record_id")}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uses the cached ticket and device ID in memory only. The genuine ticket must first verify;
    ''' then four altered variants must each raise a rejection type. Any exception outside those
    ''' checks, including a failed baseline, lands in the final Catch and yields an "UNABLE TO TEST"
    ''' report.
    ''' </summary>
    Friend Shared Function RunNegativeLicenseSecurityTests() As String
        Dim results As New List(Of String) From {
            "STAGE 5I - NEGATIVE SIGNED LICENSE TESTS",
            "[READ ONLY / CURRENT LOCAL SIGNED TICKET]",
            String.Empty}
        Try
            Dim currentDeviceId As String = ReadLocalDeviceId()
            If currentDeviceId.Length = 0 Then Return "SKIPPED: No locally registered device ID. No state was changed."
            Dim currentTicket As String
            SyncLock FileLock
                If Not IO.File.Exists(TicketFile) Then Return "SKIPPED: No cached signed ticket. No state was changed."
                currentTicket = ReadProtected(TicketFile)
            End SyncLock

            Dim baseline As VerifiedLease = VerifyTicket(currentTicket, currentDeviceId)
            results.Add("PASS: Authentic baseline accepted with pinned production public key.")

            Dim modifiedSignature As String
            Dim modifiedPayload As String
            Using ticketDocument As JsonDocument = JsonDocument.Parse(currentTicket)
                Dim root As JsonElement = ticketDocument.RootElement
                Dim originalSignature As String = StringField(root, "signature")
                Dim originalPayload As String = StringField(root, "payload")
                ' FlipBase64UrlCharacter needs at least one character, so fields this short are
                ' treated as malformed.
                If originalSignature.Length < 2 OrElse originalPayload.Length < 2 Then Return "SKIPPED: Cached ticket has malformed fields; cannot run isolated tests."
                ' Each variant is a whole ticket with one field altered: the first has a changed
                ' signature, the second a changed payload.
                modifiedSignature = BuildInMemoryTicket(root, originalPayload,
                    FlipBase64UrlCharacter(originalSignature))
                modifiedPayload = BuildInMemoryTicket(root,
                    FlipBase64UrlCharacter(originalPayload), originalSignature)
            End Using

            Dim negativeTestsPassed As Integer = 0
            If ExpectCryptographicRejection(
                Function() VerifyTicket(modifiedSignature, currentDeviceId)) Then
                results.Add("PASS: Modified RSA signature rejected.")
                negativeTestsPassed += 1
            Else : results.Add("FAIL: Modified RSA signature was accepted or caused an unexpected error.")
            End If
            ' The payload text is part of the signed message, so changing one character must fail
            ' the signature check.
            If ExpectCryptographicRejection(
                Function() VerifyTicket(modifiedPayload, currentDeviceId)) Then
                results.Add("PASS: Modified signed payload rejected.")
                negativeTestsPassed += 1
            Else : results.Add("FAIL: Modified signed payload was accepted or caused an unexpected error.")
            End If

            ' A second random UUID is drawn if the first one happens to equal the real one.
            Dim differentUuid As String = Guid.NewGuid().ToString("D").ToLowerInvariant()
            If String.Equals(differentUuid, currentDeviceId, StringComparison.Ordinal) Then differentUuid = Guid.NewGuid().ToString("D").ToLowerInvariant()
            If ExpectCryptographicRejection(
                Function() VerifyTicket(currentTicket, differentUuid)) Then
                results.Add("PASS: Different device UUID rejected.")
                negativeTestsPassed += 1
            Else : results.Add("FAIL: Different device UUID was accepted or caused an unexpected error.")
            End If

            ' Evaluating at exp + 1 makes expires <= now true. For example, with exp = 2000 the
            ' virtual time is 2001.
            Dim afterExpiryUtc As Long = baseline.ExpiresUtc.ToUnixTimeSeconds() + 1
            If ExpectCryptographicRejection(
                Function() VerifyTicket(
                    currentTicket, currentDeviceId, False, afterExpiryUtc)) Then
                results.Add("PASS: Genuine signed lease rejected just after expiry (virtual future UTC).")
                negativeTestsPassed += 1
            Else : results.Add("FAIL: Genuine signed lease was accepted after simulated expiry.")
            End If

            results.Add(String.Empty)
            results.Add("Result: " & negativeTestsPassed.ToString(Globalization.CultureInfo.InvariantCulture) & "/4 negative tests passed.")
            results.Add("Actual cached lease: UNCHANGED. Windows clock: UNCHANGED.")
            results.Add("Network requests: NONE. Commercial enforcement: OFF.")
            Return String.Join(Environment.NewLine, results)
        Catch
            results.Add("UNABLE TO TEST: The original local signed lease did not pass the valid baseline, or an internal error occurred.")
            results.Add("No saved license, local account or server setting was changed.")
            Return String.Join(Environment.NewLine, results)
        End Try
    End Function

    ''' <summary>
    ''' The order matches the scenario picker of the access-policy preview, which casts its index.
    ''' </summary>
    Friend Enum LicenseExpirySimulationScenario
        ''' <summary>
        ''' This maps to the Case Else branch, so any value outside the four simulated ones also
        ''' evaluates the real licence.
        ''' </summary>
        CurrentRealLicense
        SimulatedExpiredLease
        SimulatedMissingOrInvalidLease
        SimulatedUnlinkedDevice
        SimulatedValidLease
    End Enum

    ''' <summary>
    ''' Each pair is reported in this order as one ALLOW or BLOCK line. Its entry-point string is
    ''' passed to WouldAllow along with the operation kind.
    ''' </summary>
    Private Shared ReadOnly PolicySimulationOperations As (Operation As OMRLicenseReadOnlyPolicy.OperationKind, EntryPoint As String)() = {
        (OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveQuestion"),
        (OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive"),
        (OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "Students.Add"),
        (OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "Subjects.Add"),
        (OMRLicenseReadOnlyPolicy.OperationKind.OpenExisting, "Template.Open"),
        (OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "Template.Save"),
        (OMRLicenseReadOnlyPolicy.OperationKind.ViewExistingReports, "Reports.OpenFromDesigner"),
        (OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Print.Direct"),
        (OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.ExamPdf"),
        (OMRLicenseReadOnlyPolicy.OperationKind.GradePapers, "LocalGradingServer.GetPackage"),
        (OMRLicenseReadOnlyPolicy.OperationKind.SyncGradingResults, "MobileResults.ReceiveAndSave"),
        (OMRLicenseReadOnlyPolicy.OperationKind.ExportExistingBackup, "DatabaseMaintenance.Backup"),
        (OMRLicenseReadOnlyPolicy.OperationKind.ManageSubscription, "Subscription.Manage")}

    ''' <summary>
    ''' Reports what the access policy allows for the real local licence or for a simulated verdict.
    ''' Simulated snapshots only feed this report: TryBlockOperation never takes them, and nothing
    ''' is written or sent.
    ''' </summary>
    Friend Shared Function BuildParallelPolicySimulationReport(scenario As LicenseExpirySimulationScenario) As String
        Dim policy As OMRLicenseReadOnlyPolicy.PolicySnapshot
        Select Case scenario
            Case LicenseExpirySimulationScenario.SimulatedExpiredLease
                policy = OMRLicenseReadOnlyPolicy.PreviewScenario(OMRLicensePolicyEvaluator.LicenseDecision.ExpiredSignedLease)
            Case LicenseExpirySimulationScenario.SimulatedMissingOrInvalidLease
                policy = OMRLicenseReadOnlyPolicy.PreviewScenario(OMRLicensePolicyEvaluator.LicenseDecision.MissingOrUnverifiableLease)
            Case LicenseExpirySimulationScenario.SimulatedUnlinkedDevice
                policy = OMRLicenseReadOnlyPolicy.PreviewScenario(OMRLicensePolicyEvaluator.LicenseDecision.NoRegisteredDevice)
            Case LicenseExpirySimulationScenario.SimulatedValidLease
                policy = OMRLicenseReadOnlyPolicy.PreviewScenario(OMRLicensePolicyEvaluator.LicenseDecision.ValidSignedLease)
            Case Else
                policy = OMRLicenseReadOnlyPolicy.EvaluateCurrent()
        End Select
        Dim lines As New List(Of String) From {
            "LICENSE ACCESS POLICY - " & If(policy.Simulated, "SIMULATION", "CURRENT LOCAL LICENSE"),
            "Scenario: " & scenario.ToString(),
            "License verdict: " & policy.SourceVerdict.ToString(),
            "Access mode: " & policy.Mode.ToString(),
            String.Empty}
        ' Every listed operation is checked against the same snapshot, so the report reflects a
        ' single verdict.
        For Each entry In PolicySimulationOperations
            lines.Add(If(OMRLicenseReadOnlyPolicy.WouldAllow(policy, entry.Operation, entry.EntryPoint), "ALLOW  ", "BLOCK  ") &
                entry.EntryPoint & " (" & entry.Operation.ToString() & ")")
        Next
        lines.Add(String.Empty)
        lines.Add("Actual cached lease: UNCHANGED. Network requests: NONE.")
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Swaps the first character between 'A' and 'B': "Axyz" becomes "Bxyz" and anything else gets
    ''' 'A'. Both are Base64URL characters of equal length, so decoding still succeeds and the
    ''' rejection has to come from the signature check.
    ''' </summary>
    Private Shared Function FlipBase64UrlCharacter(value As String) As String
        Return (If(value(0) = "A"c, "B", "A")) & value.Substring(1)
    End Function

    ''' <summary>
    ''' Copies the three header fields from the cached ticket and substitutes only the payload and
    ''' signature. Any other field of the original is dropped.
    ''' </summary>
    Private Shared Function BuildInMemoryTicket(
        root As JsonElement, payloadValue As String,
        signatureValue As String) As String
        Return JsonSerializer.Serialize(New With {
            .format = StringField(root, "format"),
            .algorithm = StringField(root, "algorithm"),
            .key_fingerprint = StringField(root, "key_fingerprint"),
            .payload = payloadValue,
            .signature = signatureValue})
    End Function

    ''' <summary>
    ''' Returns True only for the exception types that VerifyTicket uses for rejection. Success, or
    ''' an exception of any other type, counts as a failed test.
    ''' </summary>
    Private Shared Function ExpectCryptographicRejection(
        test As Func(Of VerifiedLease)) As Boolean
        Try
            test()
            Return False
        Catch ex As Exception When TypeOf ex Is IO.InvalidDataException OrElse TypeOf ex Is Security.Cryptography.CryptographicException OrElse
                TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A length of 4n + 1 can never be valid Base64, so it is rejected early. Other lengths are
    ''' padded up to a multiple of four: "abc" becomes "abc=", and "abcdef" becomes "abcdef==".
    ''' </summary>
    Private Shared Function DecodeBase64Url(value As String) As Byte()
        If Not StrictB64Pattern.IsMatch(value) OrElse value.Length Mod 4 = 1 Then Throw New IO.InvalidDataException(
            "Invalid Base64URL encoding.")
        Dim base64 As String = value.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Convert.FromBase64String(base64.PadRight(((base64.Length + 3) \ 4) * 4, "="c))
    End Function

    ''' <summary>
    ''' Returns empty for a missing key, a non-string value or a non-object root. Comparisons
    ''' against expected literals therefore fail instead of throwing.
    ''' </summary>
    Private Shared Function StringField(root As JsonElement, key As String) As String
        Dim value As JsonElement
        If root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty(key, value) AndAlso
           value.ValueKind = JsonValueKind.String Then Return If(value.GetString(), String.Empty)
        Return String.Empty
    End Function

    ''' <summary>
    ''' Throws InvalidDataException for a missing claim, and for a value that is not an Int64
    ''' integer, such as 1.5 or one too large.
    ''' </summary>
    Private Shared Function NumberField(root As JsonElement, key As String) As Long
        Dim value As JsonElement
        If root.ValueKind <> JsonValueKind.Object OrElse Not root.TryGetProperty(
            key, value) OrElse value.ValueKind <> JsonValueKind.Number Then Throw New IO.InvalidDataException(
            "Missing numeric claim: " & key)
        Dim number As Long
        If Not value.TryGetInt64(number) Then Throw New IO.InvalidDataException(
            "Invalid numeric claim.")
        Return number
    End Function

    ''' <summary>
    ''' Only a JSON boolean literal counts, so the string "true" or the number 1 returns False.
    ''' </summary>
    Private Shared Function BooleanEquals(
        root As JsonElement, key As String, expected As Boolean) As Boolean
        Dim value As JsonElement
        If root.ValueKind <> JsonValueKind.Object OrElse
           Not root.TryGetProperty(key, value) Then Return False
        Return If(expected, value.ValueKind = JsonValueKind.True,
            value.ValueKind = JsonValueKind.False)
    End Function

    ''' <summary>
    ''' Encrypts with DPAPI for the current user, writes a uniquely named temporary file, then swaps
    ''' it in. The Finally removes a leftover temporary file if the write or swap failed.
    ''' </summary>
    Private Shared Sub WriteProtected(fileName As String, contents As String)
        IO.Directory.CreateDirectory(StorageRoot)
        Dim protectedBytes As Byte() = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(contents), Nothing, DataProtectionScope.CurrentUser)
        Dim temporary As String = fileName & "." &
            Guid.NewGuid().ToString("N") & ".tmp"
        Try
            IO.File.WriteAllBytes(temporary, protectedBytes)
            ' File.Replace requires an existing destination, so a first write uses Move instead.
            If IO.File.Exists(fileName) Then IO.File.Replace(temporary, fileName, Nothing) Else IO.File.Move(temporary, fileName)
        Finally
            If IO.File.Exists(temporary) Then IO.File.Delete(temporary)
        End Try
    End Sub

    ''' <summary>
    ''' Uppercase hex of the SHA-256 of data.
    ''' </summary>
    Private Shared Function Sha256Hex(data As Byte()) As String
        ' BitConverter gives pairs such as "AB-CD-…"; removing the dashes leaves 64 uppercase hex
        ' characters.
        Using hasher As SHA256 = SHA256.Create()
            Return BitConverter.ToString(hasher.ComputeHash(data)).Replace("-", String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' Compares every byte whatever the first difference, so the time taken does not tell where
    ''' the inputs differ.
    ''' </summary>
    Private Shared Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
        ' Only the length check returns early. Here both inputs are 64 bytes, so the loop always
        ' runs in full.
        If left.Length <> right.Length Then Return False
        Dim difference As Integer = 0
        For index As Integer = 0 To left.Length - 1
            difference = difference Or (CInt(left(index)) Xor CInt(right(index)))
        Next
        Return difference = 0
    End Function

    ''' <summary>
    ''' Reads modulus and exponent from a DER SubjectPublicKeyInfo: SEQUENCE { SEQUENCE { algorithm },
    ''' BIT STRING { SEQUENCE { INTEGER modulus, INTEGER exponent } } }.
    ''' </summary>
    Private Shared Function ReadRsaSubjectPublicKeyInfo(der As Byte()) As RSAParameters
        ' The position moves forward through the bytes. The outer SEQUENCE length is not used, and
        ' the algorithm SEQUENCE is skipped by adding its length.
        Dim position As Integer = 0
        ReadDerHeader(der, position, &H30)
        Dim algorithmLength As Integer = ReadDerHeader(der, position, &H30)
        position += algorithmLength
        ReadDerHeader(der, position, &H3)
        ' This skips the BIT STRING's first content byte, which counts unused bits, to reach the
        ' inner SEQUENCE.
        position += 1
        ReadDerHeader(der, position, &H30)
        Dim modulus As Byte() = ReadDerUnsignedInteger(der, position)
        Return New RSAParameters With {.Modulus = modulus, .Exponent = ReadDerUnsignedInteger(der, position)}
    End Function

    ''' <summary>
    ''' Checks the tag, reads the length and leaves the position at the first content byte.
    ''' Short-form lengths below 0x80 are used directly. In long form, 0x81 or 0x82 says that one or
    ''' two big-endian length bytes follow; for example, 0x82 0x01 0x00 gives 256.
    ''' </summary>
    Private Shared Function ReadDerHeader(der As Byte(), ByRef position As Integer, expectedTag As Byte) As Integer
        If position + 2 > der.Length OrElse der(position) <> expectedTag Then Throw New IO.InvalidDataException(
            "Invalid public-key encoding.")
        Dim length As Integer = der(position + 1)
        position += 2
        If length > &H80 Then
            Dim lengthBytes As Integer = length - &H80
            length = 0
            For index As Integer = 1 To lengthBytes
                length = (length << 8) Or der(position)
                position += 1
            Next
        End If
        Return length
    End Function

    Private Shared Function ReadDerUnsignedInteger(der As Byte(), ByRef position As Integer) As Byte()
        Dim length As Integer = ReadDerHeader(der, position, &H2)
        Dim start As Integer = position
        ' The position advances past the whole INTEGER before any leading zeros are stripped, so
        ' the next read starts at the right byte.
        position += length
        ' The sign byte that DER puts before a high first byte is not part of the value.
        While length > 1 AndAlso der(start) = 0
            start += 1
            length -= 1
        End While
        Dim value(length - 1) As Byte
        Array.Copy(der, start, value, 0, length)
        Return value
    End Function

    ''' <summary>
    ''' Reverses WriteProtected. Data written under another user, or corrupted data, throws
    ''' CryptographicException, which the callers catch.
    ''' </summary>
    Private Shared Function ReadProtected(fileName As String) As String
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(
            IO.File.ReadAllBytes(fileName), Nothing,
            DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' Gives the JSON shape of the pending file. System.Text.Json uses the property names as
    ''' written, and both default to empty strings, which fail the validation in
    ''' RegisterDeviceAsync.
    ''' </summary>
    Private NotInheritable Class PendingDeviceRegistration
        Public Property AccountHash As String = String.Empty
        Public Property DeviceId As String = String.Empty
    End Class
End Class
