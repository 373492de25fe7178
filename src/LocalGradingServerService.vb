Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' Runs a small HTTP/1.1 server over a raw TcpListener bound to one LAN address, plus an optional
''' UDP responder that answers discovery broadcasts. At most one mobile device holds a bearer
''' session token at a time. The device gets that token either by sending the six-digit PIN shown on
''' the desktop or by automatic pairing. All mutable state is guarded by _stateLock, and events are
''' raised only after that lock is released.
''' </summary>
Public NotInheritable Class LocalGradingServerService
    Implements IDisposable

    ''' <summary>
    ''' TCP port used for HTTP when the caller passes it to StartAsync. StartAsync rejects any port
    ''' outside 1024 to 65535.
    ''' </summary>
    Public Const DefaultPort As Integer = 49172
    ''' <summary>
    ''' Fixed UDP port for discovery. It is bound separately from the HTTP port and is also reported
    ''' by /api/status.
    ''' </summary>
    Public Const DiscoveryPort As Integer = 49173
    ''' <summary>
    ''' A discovery datagram must equal this text after trimming, compared case-insensitively, or it
    ''' gets no reply.
    ''' </summary>
    Public Const DiscoveryRequestText As String = "OMR_GRADER_DISCOVER_V1"
    ''' <summary>
    ''' Sent in the protocol field of every discovery reply so clients can tell this responder apart
    ''' from other UDP traffic.
    ''' </summary>
    Private Const DiscoveryResponseProtocol As String = "OMR_GRADER_SERVER_V1"
    ''' <summary>
    ''' Read only when PinHasExpiry is True. Because that property returns False, every PIN gets
    ''' DateTime.MaxValue as its expiry instead.
    ''' </summary>
    Public Const PinLifetimeMinutes As Integer = 0
    ''' <summary>
    ''' Number of wrong PINs from one remote address that triggers a lockout. The counter resets to
    ''' zero when the lockout starts.
    ''' </summary>
    Private Const MaximumPairAttempts As Integer = 5
    ''' <summary>
    ''' Length of the lockout that starts when the fifth wrong PIN from an address is counted.
    ''' </summary>
    Private Const PairLockoutSeconds As Integer = 60
    ''' <summary>
    ''' Cap on the bytes buffered while looking for the end of the headers. Reaching it makes
    ''' ReadHttpRequestAsync throw InvalidDataException, which becomes a 400 response.
    ''' </summary>
    Private Const MaximumHeaderBytes As Integer = 64 * 1024
    ''' <summary>
    ''' Largest Content-Length accepted. A value of 1 MiB or more than that is rejected before any
    ''' body bytes are read.
    ''' </summary>
    Private Const MaximumBodyBytes As Integer = 1024 * 1024

    ''' <summary>
    ''' A wildcard origin is sent on every response and preflight, so browser pages served from any
    ''' origin can read the JSON.
    ''' </summary>
    Private Const CorsAllowOrigin As String = "*"
    Private Const CorsAllowMethods As String = "GET, POST, OPTIONS"
    Private Const CorsAllowHeaders As String = "Content-Type, Authorization"

    ''' <summary>
    ''' Guards every mutable field below and the _pairAttempts dictionary. VB SyncLock re-enters on
    ''' the same thread, which is why a helper that also locks can be called from inside a locked
    ''' block. Await is not allowed inside SyncLock, so locked sections only set flags and the
    ''' responses are written afterwards.
    ''' </summary>
    Private ReadOnly _stateLock As New Object()
    ''' <summary>
    ''' Keyed by the remote address text, or by "unknown" when there is none. Entries are removed on
    ''' a successful pairing, when a lockout has expired, and all at once by StartAsync and Stop.
    ''' </summary>
    Private ReadOnly _pairAttempts As New Dictionary(Of String, PairAttemptState)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Bound to _localAddress rather than to IPAddress.Any, so only clients reaching that one
    ''' interface can connect.
    ''' </summary>
    Private _listener As TcpListener
    ''' <summary>
    ''' Nothing when the discovery port could not be bound. The server still runs in that case,
    ''' without discovery.
    ''' </summary>
    Private _discoveryListener As UdpClient
    ''' <summary>
    ''' One source per run. Its token is passed to the accept loop, the discovery loop and every
    ''' request handler; Stop cancels and disposes it.
    ''' </summary>
    Private _listenerCancellation As CancellationTokenSource
    Private _acceptLoopTask As Task
    Private _discoveryLoopTask As Task
    ''' <summary>
    ''' Set only inside StartAsync and Stop, under the lock. Most public operations do nothing when
    ''' it is False.
    ''' </summary>
    Private _isRunning As Boolean
    ''' <summary>
    ''' Stop does not clear this field or _subnetMask. LocalAddress and the client filter keep the
    ''' last bound address after a stop.
    ''' </summary>
    Private _localAddress As IPAddress
    Private _subnetMask As IPAddress
    Private _port As Integer = DefaultPort
    ''' <summary>
    ''' Holds six digits while the server waits for a PIN pairing. It is empty while a device is
    ''' paired or the server is stopped.
    ''' </summary>
    Private _currentPin As String = String.Empty
    ''' <summary>
    ''' MinValue when no PIN is set. MaxValue when a PIN exists without an expiry, which is every
    ''' case while PinHasExpiry is False.
    ''' </summary>
    Private _pinExpiresUtc As DateTime = DateTime.MinValue
    Private _requirePinForAutomaticPairing As Boolean
    ''' <summary>
    ''' An empty value means no device is paired. This field alone decides HasAuthenticatedDevice,
    ''' whether bearer requests pass, and whether new pairings are refused.
    ''' </summary>
    Private _activeSessionToken As String = String.Empty
    ''' <summary>
    ''' May stay empty after a PIN pairing whose body had no deviceId. Automatic pairing then
    ''' matches on _connectedDeviceAddress instead.
    ''' </summary>
    Private _connectedDeviceId As String = String.Empty
    Private _connectedDeviceName As String = String.Empty
    ''' <summary>
    ''' Stores the same remoteKey text used for _pairAttempts, not an IPAddress.
    ''' </summary>
    Private _connectedDeviceAddress As String = String.Empty
    Private _disposed As Boolean

    ''' <summary>
    ''' Raised on whichever thread changed the state. That includes thread-pool threads running
    ''' request handlers, so UI subscribers must marshal to their own thread.
    ''' </summary>
    Public Event StateChanged As EventHandler
    Public Event LogMessage(message As String)

    ''' <summary>
    ''' Called on a request thread for each authorised GET /api/grading-package. Its string is
    ''' written as the response body verbatim. Null or whitespace means no package is available.
    ''' </summary>
    Public Property GradingPackageJsonProvider As Func(Of String)
    ''' <summary>
    ''' Receives the raw request body of POST /api/grading-results and returns the JSON sent back
    ''' with status 200. A JsonException or ArgumentException it throws becomes a 400; any other
    ''' exception becomes a logged 500.
    ''' </summary>
    Public Property GradingResultJsonConsumer As Func(Of String, String)

    ''' <summary>
    ''' Switching this on while a device is paired disconnects that device, which revokes its token
    ''' and issues a new PIN. Setting the same value again does nothing and raises no event.
    ''' </summary>
    Public Property RequirePinForAutomaticPairing As Boolean
        Get
            SyncLock _stateLock
                Return _requirePinForAutomaticPairing
            End SyncLock
        End Get
        Set(value As Boolean)
            Dim changed As Boolean = False
            Dim shouldDisconnect As Boolean = False
            SyncLock _stateLock
                If _requirePinForAutomaticPairing <> value Then
                    _requirePinForAutomaticPairing = value
                    changed = True
                    ' Example: a device is connected and the value goes from False to True, so
                    ' shouldDisconnect is True. Going from True to False never disconnects anyone.
                    shouldDisconnect = value AndAlso Not String.IsNullOrEmpty(_activeSessionToken)
                End If
            End SyncLock

            If changed Then
                If shouldDisconnect Then
                    ' DisconnectCurrentDevice raises StateChanged itself, so the Else branch keeps
                    ' the event from being raised twice.
                    DisconnectCurrentDevice()
                Else
                    RaiseStateChanged()
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            SyncLock _stateLock
                Return _isRunning
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns the text form of the bound address, or empty before the first successful start. This
    ''' does not check _isRunning, unlike ServerAddress.
    ''' </summary>
    Public ReadOnly Property LocalAddress As String
        Get
            SyncLock _stateLock
                Return If(_localAddress Is Nothing, String.Empty, _localAddress.ToString())
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            SyncLock _stateLock
                Return _port
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ServerAddress As String
        Get
            SyncLock _stateLock
                If Not _isRunning OrElse _localAddress Is Nothing Then
                    Return String.Empty
                End If

                Return "http://" & _localAddress.ToString() & ":" & _port.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string while a device holds a session, so the desktop shows no PIN during a
    ''' session.
    ''' </summary>
    Public ReadOnly Property CurrentPin As String
        Get
            SyncLock _stateLock
                If String.IsNullOrEmpty(_activeSessionToken) Then
                    Return _currentPin
                End If

                Return String.Empty
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property PinExpiresUtc As DateTime
        Get
            SyncLock _stateLock
                Return _pinExpiresUtc
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Constant False. As a result every PIN-expiry branch in this class takes its no-expiry path,
    ''' and PinSecondsRemaining returns 0.
    ''' </summary>
    Public ReadOnly Property PinHasExpiry As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Rounds up the seconds left. Example: 12.3 s remaining reports 13, and a time already past
    ''' gives a negative value that Math.Max clamps to 0.
    ''' </summary>
    Public ReadOnly Property PinSecondsRemaining As Integer
        Get
            SyncLock _stateLock
                If Not _isRunning OrElse Not String.IsNullOrEmpty(_activeSessionToken) OrElse String.IsNullOrEmpty(_currentPin) Then
                    Return 0
                End If
                If Not PinHasExpiry Then
                    Return 0
                End If

                Dim seconds As Double = (_pinExpiresUtc - DateTime.UtcNow).TotalSeconds
                Return Math.Max(0, CInt(Math.Ceiling(seconds)))
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property HasAuthenticatedDevice As Boolean
        Get
            SyncLock _stateLock
                Return Not String.IsNullOrEmpty(_activeSessionToken)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ConnectedDeviceName As String
        Get
            SyncLock _stateLock
                Return _connectedDeviceName
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ConnectedDeviceId As String
        Get
            SyncLock _stateLock
                Return _connectedDeviceId
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ConnectedDeviceAddress As String
        Get
            SyncLock _stateLock
                Return _connectedDeviceAddress
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Runs synchronously and returns an already completed task. The port is checked before the
    ''' running check, so a bad port throws even while running. A second call while running ignores
    ''' its port and returns at once.
    ''' </summary>
    Public Function StartAsync(portNumber As Integer) As Task
        ThrowIfDisposed()

        If portNumber < 1024 OrElse portNumber > 65535 Then
            Throw New ArgumentOutOfRangeException(NameOf(portNumber), "Port must be between 1024 and 65535.")
        End If

        SyncLock _stateLock
            If _isRunning Then
                Return Task.CompletedTask
            End If

            ' Interface enumeration and the bind both happen inside the lock, so two concurrent
            ' StartAsync calls cannot both create listeners.
            Dim network As LocalNetworkInfo = FindBestLocalNetwork()
            ' FindBestLocalNetwork never returns a loopback address. In practice this guard fires
            ' when it finds no usable IPv4 address at all.
            If network Is Nothing OrElse network.Address Is Nothing OrElse IPAddress.IsLoopback(network.Address) Then
                Throw New InvalidOperationException("No active private IPv4 network was found. Connect the computer to the same Wi-Fi/LAN as the mobile device and try again.")
            End If

            _localAddress = network.Address
            _subnetMask = network.SubnetMask
            _port = portNumber
            _listenerCancellation = New CancellationTokenSource()
            ' The endpoint captures _localAddress and _port as they were just set.
            _listener = New TcpListener(_localAddress, _port)
            Try
                ' A backlog of 32 limits how many pending connections the OS queues before
                ' AcceptTcpClientAsync takes them.
                _listener.Start(32)
            Catch
                _listener.Stop()
                _listener = Nothing
                _listenerCancellation.Dispose()
                _listenerCancellation = Nothing
                _localAddress = Nothing
                _subnetMask = Nothing
                Throw
            End Try
            ' Discovery is best effort. Any failure to create or bind the UDP socket is swallowed
            ' and the HTTP server starts anyway.
            Dim discoveryListener As UdpClient = Nothing
            Try
                discoveryListener = New UdpClient(AddressFamily.InterNetwork)
                ' ReuseAddress must be set before Bind to take effect.
                discoveryListener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                ' Bound to IPAddress.Any rather than the LAN address, so broadcast datagrams
                ' arriving on the interface are received.
                discoveryListener.Client.Bind(New IPEndPoint(IPAddress.Any, DiscoveryPort))
                _discoveryListener = discoveryListener
            Catch discoveryEx As Exception
                If discoveryListener IsNot Nothing Then
                    discoveryListener.Close()
                End If
                _discoveryListener = Nothing
            End Try
            ' A new run starts with no paired device and no attempt history, even if a previous
            ' run had a device connected.
            _isRunning = True
            _activeSessionToken = String.Empty
            _connectedDeviceId = String.Empty
            _connectedDeviceName = String.Empty
            _connectedDeviceAddress = String.Empty
            _pairAttempts.Clear()
            ' Called while holding the lock, as its Locked suffix requires.
            GenerateNewPinLocked()
            ' An Async function runs on this thread until its first Await. The loop's own SyncLock
            ' on _stateLock therefore re-enters the monitor held here instead of blocking.
            _acceptLoopTask = AcceptLoopAsync(_listenerCancellation.Token)
            If _discoveryListener IsNot Nothing Then
                _discoveryLoopTask = DiscoveryLoopAsync(_listenerCancellation.Token)
            Else
                _discoveryLoopTask = Nothing
            End If
        End SyncLock

        ' ServerAddress takes the lock again, so it is read only after the SyncLock block has
        ' ended.
        RaiseLog("Server started on " & ServerAddress & " (Private LAN only; automatic discovery enabled when available).")
        RaiseStateChanged()
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Does nothing when already stopped. Stop never calls ThrowIfDisposed, so Dispose can call it.
    ''' Fields are swapped out under the lock and the sockets are closed outside it.
    ''' </summary>
    Public Sub [Stop]()
        Dim listener As TcpListener = Nothing
        Dim discoveryListener As UdpClient = Nothing
        Dim cancellation As CancellationTokenSource = Nothing

        SyncLock _stateLock
            If Not _isRunning Then
                Return
            End If

            _isRunning = False
            listener = _listener
            _listener = Nothing
            discoveryListener = _discoveryListener
            _discoveryListener = Nothing
            cancellation = _listenerCancellation
            _listenerCancellation = Nothing
            ' Clearing the token here makes any in-flight authorised request that checks
            ' afterwards fail with 401.
            _currentPin = String.Empty
            _pinExpiresUtc = DateTime.MinValue
            _activeSessionToken = String.Empty
            _connectedDeviceId = String.Empty
            _connectedDeviceName = String.Empty
            _connectedDeviceAddress = String.Empty
            _pairAttempts.Clear()
        End SyncLock

        Try
            If cancellation IsNot Nothing Then
                ' Cancellation comes first so the loops treat the socket errors caused by closing
                ' as shutdown and exit, rather than logging them and looping again.
                cancellation.Cancel()
            End If
        Catch
        End Try

        Try
            If listener IsNot Nothing Then
                ' Stopping the listener makes the pending AcceptTcpClientAsync throw, which ends
                ' the accept loop.
                listener.Stop()
            End If
        Catch
        End Try

        Try
            If discoveryListener IsNot Nothing Then
                ' The discovery loop's ReceiveAsync takes no token, so closing the socket here is
                ' what unblocks it.
                discoveryListener.Close()
            End If
        Catch
        End Try

        ' The source is disposed right away without waiting for in-flight request handlers. Those
        ' handlers may still hold its token.
        If cancellation IsNot Nothing Then
            cancellation.Dispose()
        End If

        RaiseLog("Server stopped.")
        RaiseStateChanged()
    End Sub

    ''' <summary>
    ''' Does nothing while stopped or while a device is paired, so a visible PIN never appears
    ''' during an active session.
    ''' </summary>
    Public Sub RegeneratePin()
        ThrowIfDisposed()

        SyncLock _stateLock
            If Not _isRunning Then
                Return
            End If
            If Not String.IsNullOrEmpty(_activeSessionToken) Then
                Return
            End If

            GenerateNewPinLocked()
        End SyncLock

        RaiseLog("A new temporary pairing PIN was generated.")
        RaiseStateChanged()
    End Sub

    ''' <summary>
    ''' Renews the PIN only if PinHasExpiry is True. With that property returning False, this call
    ''' never changes state or raises events.
    ''' </summary>
    Public Sub RefreshPinIfExpired()
        Dim expired As Boolean = False

        SyncLock _stateLock
            If PinHasExpiry AndAlso _isRunning AndAlso String.IsNullOrEmpty(_activeSessionToken) Then
                If String.IsNullOrEmpty(_currentPin) OrElse DateTime.UtcNow >= _pinExpiresUtc Then
                    GenerateNewPinLocked()
                    expired = True
                End If
            End If
        End SyncLock

        If expired Then
            RaiseLog("The temporary pairing PIN expired and was renewed.")
            RaiseStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' Revokes the token so that later bearer requests get 401. When running it immediately issues
    ''' a fresh PIN so manual pairing can start again. StateChanged is raised even if no device was
    ''' connected, but the log line is written only when a token existed.
    ''' </summary>
    Public Sub DisconnectCurrentDevice()
        Dim hadToken As Boolean

        SyncLock _stateLock
            hadToken = Not String.IsNullOrEmpty(_activeSessionToken)
            _activeSessionToken = String.Empty
            _connectedDeviceId = String.Empty
            _connectedDeviceName = String.Empty
            _connectedDeviceAddress = String.Empty

            If _isRunning Then
                GenerateNewPinLocked()
            Else
                _currentPin = String.Empty
                _pinExpiresUtc = DateTime.MinValue
            End If
        End SyncLock

        If hadToken Then
            RaiseLog("Mobile device disconnected and its session token was revoked.")
        End If
        RaiseStateChanged()
    End Sub

    ''' <summary>
    ''' Caller must hold _stateLock. Four random bytes form a UInt32, which is reduced modulo
    ''' 1,000,000 and zero-padded to six digits. Example: 4,000,000,123 Mod 1,000,000 = 123, which
    ''' gives "000123".
    ''' </summary>
    Private Sub GenerateNewPinLocked()
        Dim pinBytes(3) As Byte
        Using generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            generator.GetBytes(pinBytes)
        End Using
        _currentPin = (BitConverter.ToUInt32(pinBytes, 0) Mod 1000000UI).ToString("D6")
        ' With PinHasExpiry False this always stores MaxValue, so the expiry comparisons in
        ' pairing never succeed.
        If PinHasExpiry Then
            _pinExpiresUtc = DateTime.UtcNow.AddMinutes(PinLifetimeMinutes)
        Else
            _pinExpiresUtc = DateTime.MaxValue
        End If
    End Sub

    ''' <summary>
    ''' 32 random bytes encode to 44 Base64 characters, one of which is "=" padding. Trimming gives
    ''' 43 characters, and swapping + and / for - and _ makes the token safe in URLs and headers.
    ''' </summary>
    Private Shared Function GenerateSessionToken() As String
        Dim tokenBytes(31) As Byte
        Using generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            generator.GetBytes(tokenBytes)
        End Using
        Return Convert.ToBase64String(tokenBytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>
    ''' After the length check, every byte is compared, and differences are OR-accumulated instead
    ''' of returning at the first mismatch. A null on either side, or UTF-8 forms of different
    ''' lengths, returns False at once.
    ''' </summary>
    Private Shared Function SecureEquals(leftValue As String, rightValue As String) As Boolean
        If leftValue Is Nothing OrElse rightValue Is Nothing Then
            Return False
        End If

        Dim leftBytes As Byte() = Encoding.UTF8.GetBytes(leftValue)
        Dim rightBytes As Byte() = Encoding.UTF8.GetBytes(rightValue)
        If leftBytes.Length <> rightBytes.Length Then
            Return False
        End If

        Dim difference As Integer = 0
        For byteIndex As Integer = 0 To leftBytes.Length - 1
            difference = difference Or (leftBytes(byteIndex) Xor rightBytes(byteIndex))
        Next
        Return difference = 0
    End Function

    ''' <summary>
    ''' Returns the whole seconds left in an active lockout, rounded up, and at least 1. Example:
    ''' 0.2 s left reports 1. An expired lockout removes its entry, but an entry still counting
    ''' attempts (LockoutUntilUtc = MinValue) is kept so its count survives.
    ''' </summary>
    Private Function GetPairLockoutSeconds(remoteKey As String) As Integer
        SyncLock _stateLock
            Dim state As PairAttemptState = Nothing
            If Not _pairAttempts.TryGetValue(remoteKey, state) Then
                Return 0
            End If

            If state.LockoutUntilUtc <= DateTime.UtcNow Then
                ' Without this guard, an entry that is only counting failures would be deleted on
                ' every check, and the count would never reach the limit.
                If state.LockoutUntilUtc <> DateTime.MinValue Then
                    _pairAttempts.Remove(remoteKey)
                End If
                Return 0
            End If

            Return Math.Max(1, CInt(Math.Ceiling((state.LockoutUntilUtc - DateTime.UtcNow).TotalSeconds)))
        End SyncLock
    End Function

    ''' <summary>
    ''' Example: attempts one to four only raise the count. The fifth resets the count to 0 and
    ''' locks the address for 60 s. Once that time has passed, counting starts again from zero.
    ''' </summary>
    Private Sub RegisterInvalidPairAttempt(remoteKey As String)
        SyncLock _stateLock
            Dim state As PairAttemptState = Nothing
            If Not _pairAttempts.TryGetValue(remoteKey, state) Then
                state = New PairAttemptState()
                _pairAttempts(remoteKey) = state
            End If

            ' A lockout that has already ended is cleared before counting, so the failure after it
            ' starts a fresh series.
            If state.LockoutUntilUtc <= DateTime.UtcNow Then
                state.LockoutUntilUtc = DateTime.MinValue
            End If

            state.InvalidAttemptCount += 1

            If state.InvalidAttemptCount >= MaximumPairAttempts Then
                state.InvalidAttemptCount = 0
                state.LockoutUntilUtc = DateTime.UtcNow.AddSeconds(PairLockoutSeconds)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Accepts loopback, any address in the bound interface's subnet, or only the server's own
    ''' address when no mask is known. IPv4-mapped IPv6 addresses are converted first so the IPv4
    ''' comparisons apply.
    ''' </summary>
    Private Function IsAllowedLocalClient(remoteAddress As IPAddress) As Boolean
        If remoteAddress Is Nothing Then
            Return False
        End If

        If remoteAddress.IsIPv4MappedToIPv6 Then
            remoteAddress = remoteAddress.MapToIPv4()
        End If

        Dim serverAddress As IPAddress
        Dim subnetMask As IPAddress
        SyncLock _stateLock
            serverAddress = _localAddress
            subnetMask = _subnetMask
        End SyncLock

        ' Only Nothing before the first successful start, because Stop does not clear
        ' _localAddress.
        If serverAddress Is Nothing Then
            Return False
        End If

        If IPAddress.IsLoopback(remoteAddress) Then
            Return True
        End If

        If subnetMask Is Nothing Then
            Return remoteAddress.Equals(serverAddress)
        End If

        Return IsSameSubnet(serverAddress, remoteAddress, subnetMask)
    End Function

    Private Shared Function IsSameSubnet(firstAddress As IPAddress, secondAddress As IPAddress, subnetMask As IPAddress) As Boolean
        Dim firstBytes As Byte() = firstAddress.GetAddressBytes()
        Dim secondBytes As Byte() = secondAddress.GetAddressBytes()
        Dim maskBytes As Byte() = subnetMask.GetAddressBytes()

        If firstBytes.Length <> 4 OrElse secondBytes.Length <> 4 OrElse maskBytes.Length <> 4 Then
            Return False
        End If

        For index As Integer = 0 To 3
            If (firstBytes(index) And maskBytes(index)) <> (secondBytes(index) And maskBytes(index)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Scores each Up, non-loopback IPv4 address: a usable gateway adds 1000, a private range adds
    ''' 100 and Wi-Fi adds 20. Because the comparison is strict, the first address with the highest
    ''' score wins. Example: a private Ethernet address with a gateway (1100) beats a private Wi-Fi
    ''' address without one (120). A public address with no gateway scores 0 and is still returned
    ''' if nothing scores higher.
    ''' </summary>
    Private Shared Function FindBestLocalNetwork() As LocalNetworkInfo
        Dim bestNetwork As LocalNetworkInfo = Nothing
        Dim bestScore As Integer = Integer.MinValue

        Dim interfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        For Each networkInterface As NetworkInterface In interfaces
            If networkInterface.OperationalStatus <> OperationalStatus.Up Then
                Continue For
            End If
            If networkInterface.NetworkInterfaceType = NetworkInterfaceType.Loopback Then
                Continue For
            End If

            Dim ipProperties As IPInterfaceProperties = networkInterface.GetIPProperties()
            Dim hasGateway As Boolean = HasUsableIpv4Gateway(ipProperties)

            For Each unicast As UnicastIPAddressInformation In ipProperties.UnicastAddresses
                If unicast.Address.AddressFamily <> AddressFamily.InterNetwork Then
                    Continue For
                End If
                If IPAddress.IsLoopback(unicast.Address) Then
                    Continue For
                End If

                Dim candidate As New LocalNetworkInfo() With {
                    .Address = unicast.Address,
                    .SubnetMask = unicast.IPv4Mask
                }

                Dim score As Integer = 0
                If hasGateway Then
                    score += 1000
                End If
                If IsPrivateIpv4(unicast.Address) Then
                    score += 100
                End If
                If networkInterface.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                    score += 20
                End If

                If score > bestScore Then
                    bestScore = score
                    bestNetwork = candidate
                End If
            Next
        Next

        Return bestNetwork
    End Function

    Private Shared Function HasUsableIpv4Gateway(ipProperties As IPInterfaceProperties) As Boolean
        If ipProperties Is Nothing Then
            Return False
        End If

        For Each gateway As GatewayIPAddressInformation In ipProperties.GatewayAddresses
            Dim address As IPAddress = gateway.Address
            If address Is Nothing Then
                Continue For
            End If
            If address.AddressFamily <> AddressFamily.InterNetwork Then
                Continue For
            End If
            If address.Equals(IPAddress.Any) OrElse address.Equals(IPAddress.None) Then
                Continue For
            End If
            If IPAddress.IsLoopback(address) Then
                Continue For
            End If

            Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Matches 10.x.x.x, 172.16.x.x through 172.31.x.x and 192.168.x.x. IPv6 addresses return False
    ''' because they are not four bytes long.
    ''' </summary>
    Private Shared Function IsPrivateIpv4(address As IPAddress) As Boolean
        Dim bytes As Byte() = address.GetAddressBytes()
        If bytes.Length <> 4 Then
            Return False
        End If

        If bytes(0) = 10 Then
            Return True
        End If
        If bytes(0) = 172 AndAlso bytes(1) >= 16 AndAlso bytes(1) <= 31 Then
            Return True
        End If
        If bytes(0) = 192 AndAlso bytes(1) = 168 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Accepts connections until cancelled. It re-reads _listener under the lock on each pass, so
    ''' the Nothing that Stop leaves ends the loop.
    ''' </summary>
    Private Async Function AcceptLoopAsync(cancellationToken As CancellationToken) As Task
        While Not cancellationToken.IsCancellationRequested
            Dim client As TcpClient = Nothing

            Try
                Dim listener As TcpListener
                SyncLock _stateLock
                    listener = _listener
                End SyncLock

                If listener Is Nothing Then
                    Exit While
                End If

                client = Await listener.AcceptTcpClientAsync()
                ' After the handoff the local variable is set to Nothing, so the general Catch
                ' below never disposes a client that the handler now owns.
                Dim acceptedClient As TcpClient = client
                client = Nothing
                ' The handler task is deliberately not awaited, so a slow client does not delay
                ' the next accept. HandleClientAsync catches its own request errors.
                Task.Run(Function() HandleClientAsync(acceptedClient, cancellationToken))
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As SocketException
                If cancellationToken.IsCancellationRequested Then
                    Exit While
                End If
                RaiseLog("Listener error: " & ex.Message)
            Catch ex As Exception
                If cancellationToken.IsCancellationRequested Then
                    Exit While
                End If
                RaiseLog("Server error: " & ex.Message)
                If client IsNot Nothing Then
                    client.Dispose()
                End If
            End Try
        End While
    End Function

    ''' <summary>
    ''' Answers each matching datagram with a JSON description of the HTTP endpoint, sent as unicast
    ''' to the sender's endpoint. The loop ends when Stop closes the socket, because ReceiveAsync
    ''' then throws.
    ''' </summary>
    Private Async Function DiscoveryLoopAsync(cancellationToken As CancellationToken) As Task
        While Not cancellationToken.IsCancellationRequested
            Dim discoveryListener As UdpClient = Nothing
            SyncLock _stateLock
                discoveryListener = _discoveryListener
            End SyncLock

            If discoveryListener Is Nothing Then
                Exit While
            End If

            Try
                Dim request As UdpReceiveResult = Await discoveryListener.ReceiveAsync()
                ' Trimming lets a request with a trailing newline or spaces still match.
                Dim messageText As String = Encoding.UTF8.GetString(request.Buffer).Trim()
                ' Datagrams that do not match get no reply, so unrelated traffic on the port is
                ' ignored silently.
                If Not String.Equals(messageText, DiscoveryRequestText, StringComparison.OrdinalIgnoreCase) Then
                    Continue While
                End If

                ' Each property read takes _stateLock briefly. The values reflect the state at
                ' reply time, not at the time the loop started.
                Dim payload = New With {
                    .protocol = DiscoveryResponseProtocol,
                    .name = "OMR Sheet Designer",
                    .host = LocalAddress,
                    .port = Port,
                    .statusPath = "/api/status",
                    .autoPairPath = "/api/auto-pair",
                    .pinRequired = RequirePinForAutomaticPairing,
                    .automaticPairingAvailable = Not RequirePinForAutomaticPairing
                }
                Dim responseBytes As Byte() = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(payload))
                Await discoveryListener.SendAsync(responseBytes, responseBytes.Length, request.RemoteEndPoint)
            Catch ex As OperationCanceledException
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As SocketException
                If cancellationToken.IsCancellationRequested Then
                    Exit While
                End If
                RaiseLog("Discovery error: " & ex.Message)
            Catch ex As Exception
                If cancellationToken.IsCancellationRequested Then
                    Exit While
                End If
                RaiseLog("Discovery error: " & ex.Message)
            End Try
        End While
    End Function

    ''' <summary>
    ''' Handles exactly one request per connection: every response sends Connection: close, and the
    ''' client is disposed when the handler returns. Clients outside the allowed range get a 403
    ''' before any request bytes are read.
    ''' </summary>
    Private Async Function HandleClientAsync(client As TcpClient, cancellationToken As CancellationToken) As Task
        Using client
            client.NoDelay = True
            client.ReceiveTimeout = 10000
            client.SendTimeout = 10000

            Dim remoteEndPoint As IPEndPoint = TryCast(client.Client.RemoteEndPoint, IPEndPoint)
            Dim remoteAddress As IPAddress = If(remoteEndPoint Is Nothing, Nothing, remoteEndPoint.Address)

            If Not IsAllowedLocalClient(remoteAddress) Then
                Using denyStream As NetworkStream = client.GetStream()
                    ' The whole request is skipped, so a rejected client never reaches routing or
                    ' pairing.
                    Await WriteJsonResponseAsync(denyStream, 403, New With {.success = False, .message = "Local network access only."}, cancellationToken)
                End Using
                Return
            End If

            Using workflowStream As NetworkStream = client.GetStream()
                Dim responseStatusCode As Integer = 0
                Dim responseMessage As String = String.Empty

                Try
                    Dim request As HttpRequestData = Await ReadHttpRequestAsync(workflowStream, cancellationToken)
                    ' Nothing means the peer closed the connection before the header terminator
                    ' arrived, so there is no one to answer.
                    If request Is Nothing Then
                        Return
                    End If

                    Await RouteRequestAsync(workflowStream, request, remoteAddress, cancellationToken)
                Catch ex As IO.InvalidDataException
                    responseStatusCode = 400
                    responseMessage = ex.Message
                Catch ex As Exception
                    RaiseLog("Request error: " & ex.Message)
                    responseStatusCode = 500
                    responseMessage = "Server request failed."
                End Try

                ' The error response is written after the Try block because VB does not allow
                ' Await inside a Catch block.
                If responseStatusCode <> 0 Then
                    Try
                        Await WriteJsonResponseAsync(workflowStream, responseStatusCode, New With {.success = False, .message = responseMessage}, cancellationToken)
                    Catch
                    End Try
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Routes on method and path, with both compared case-insensitively. OPTIONS, GET /api/status
    ''' and both pairing endpoints need no token. Every other request must carry the current bearer
    ''' token, so an unknown path returns 401 without a token and 404 with one.
    ''' </summary>
    Private Async Function RouteRequestAsync(
        stream As NetworkStream,
        request As HttpRequestData,
        remoteAddress As IPAddress,
        cancellationToken As CancellationToken
    ) As Task
        ' Drops the query string. Example: "/api/status?x=1" routes as "/api/status".
        Dim path As String = request.Target.Split(New Char() {"?"c}, StringSplitOptions.None)(0)

        ' Preflight is answered for any path before the authorisation check, because browsers send
        ' OPTIONS without the Authorization header.
        If String.Equals(request.Method, "OPTIONS", StringComparison.OrdinalIgnoreCase) Then
            Await WriteCorsPreflightResponseAsync(stream, cancellationToken)
            Return
        End If

        If String.Equals(request.Method, "GET", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(path, "/api/status", StringComparison.OrdinalIgnoreCase) Then
            ' Public status lets a client find out whether it must pair before holding any token.
            ' pairingRequired and authenticatedDevice always carry opposite values.
            Await WriteJsonResponseAsync(stream, 200, New With {
                .success = True,
                .server = "OMR Sheet Designer",
                .running = IsRunning,
                .host = LocalAddress,
                .port = Port,
                .discoveryPort = DiscoveryPort,
                .pairingRequired = Not HasAuthenticatedDevice,
                .authenticatedDevice = HasAuthenticatedDevice,
                .pinRequired = RequirePinForAutomaticPairing,
                .automaticPairingAvailable = Not RequirePinForAutomaticPairing
            }, cancellationToken)
            Return
        End If

        If String.Equals(request.Method, "POST", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(path, "/api/pair", StringComparison.OrdinalIgnoreCase) Then
            Await HandlePairRequestAsync(stream, request, remoteAddress, cancellationToken)
            Return
        End If

        If String.Equals(request.Method, "POST", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(path, "/api/auto-pair", StringComparison.OrdinalIgnoreCase) Then
            Await HandleAutomaticPairRequestAsync(stream, request, remoteAddress, cancellationToken)
            Return
        End If

        If Not IsAuthorizedRequest(request) Then
            Await WriteJsonResponseAsync(stream, 401, New With {.success = False, .message = "Authentication required."}, cancellationToken)
            Return
        End If

        If String.Equals(request.Method, "GET", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(path, "/api/ping", StringComparison.OrdinalIgnoreCase) Then
            Await WriteJsonResponseAsync(stream, 200, New With {.success = True, .message = "pong", .serverTimeUtc = DateTime.UtcNow}, cancellationToken)
            Return
        End If

        If String.Equals(request.Method, "POST", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(path, "/api/grading-results", StringComparison.OrdinalIgnoreCase) Then
            ' The license check runs before the consumer is called, so a blocked request never
            ' reaches the result consumer.
            If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.SyncGradingResults, "LocalGradingServer.PostResults") Then
                Await WriteJsonResponseAsync(stream, 403, New With {.success = False, .message = "Grading requires an active license. Free preparation is available."}, cancellationToken)
                Return
            End If

            Await HandleGradingResultRequestAsync(stream, request, cancellationToken)
            Return
        End If

        If String.Equals(request.Method, "GET", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(path, "/api/grading-package", StringComparison.OrdinalIgnoreCase) Then
            ' A blocked package request also reports available = False, matching the shape of the
            ' no-package replies.
            If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.GradePapers, "LocalGradingServer.GetPackage") Then
                Await WriteJsonResponseAsync(stream, 403, New With {.success = False, .available = False, .message = "Grading requires an active license. Free preparation is available."}, cancellationToken)
                Return
            End If

            Await HandleGradingPackageRequestAsync(stream, cancellationToken)
            Return
        End If

        If String.Equals(request.Method, "POST", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(path, "/api/disconnect", StringComparison.OrdinalIgnoreCase) Then
            ' The confirmation is written first. Revoking the token afterwards generates a new PIN
            ' and raises StateChanged on this request's thread.
            Await WriteJsonResponseAsync(stream, 200, New With {.success = True, .message = "Device disconnected."}, cancellationToken)
            DisconnectCurrentDevice()
            Return
        End If

        Await WriteJsonResponseAsync(stream, 404, New With {.success = False, .message = "Endpoint not found."}, cancellationToken)
    End Function

    ''' <summary>
    ''' Expects a header of the form "Bearer &lt;token&gt;", with the scheme matched
    ''' case-insensitively and the token trimmed. When no session is active it returns False, so
    ''' even an empty bearer value cannot match an empty stored token.
    ''' </summary>
    Private Function IsAuthorizedRequest(request As HttpRequestData) As Boolean
        Dim authorization As String = String.Empty
        If Not request.Headers.TryGetValue("Authorization", authorization) Then
            Return False
        End If

        If Not authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim token As String = authorization.Substring("Bearer ".Length).Trim()
        Dim expectedToken As String

        SyncLock _stateLock
            expectedToken = _activeSessionToken
        End SyncLock

        If String.IsNullOrEmpty(expectedToken) Then
            Return False
        End If

        Return SecureEquals(token, expectedToken)
    End Function

    ''' <summary>
    ''' Pairs without a PIN when the PIN requirement is off and no browser Origin header is present.
    ''' A body that is missing or not valid JSON, or that lacks a non-blank deviceId, gets a 400.
    ''' Reconnecting with the same deviceId returns the existing token instead of creating a new
    ''' one.
    ''' </summary>
    Private Async Function HandleAutomaticPairRequestAsync(
        stream As NetworkStream,
        request As HttpRequestData,
        remoteAddress As IPAddress,
        cancellationToken As CancellationToken
    ) As Task
        Dim deviceId As String = String.Empty
        Dim deviceName As String = "Mobile device"

        Try
            ' JsonDocument.Parse throws JsonException on an empty body, so a missing body ends up
            ' in the catch and returns 400.
            Using document As JsonDocument = JsonDocument.Parse(If(request.Body, String.Empty))
                Dim root As JsonElement = document.RootElement
                Dim valueElement As JsonElement

                If root.TryGetProperty("deviceId", valueElement) Then
                    deviceId = If(valueElement.GetString(), String.Empty).Trim()
                End If
                If root.TryGetProperty("deviceName", valueElement) Then
                    Dim providedName As String = If(valueElement.GetString(), String.Empty).Trim()
                    If Not String.IsNullOrWhiteSpace(providedName) Then
                        ' Names longer than 80 characters are truncated. A blank name keeps the
                        ' default "Mobile device".
                        deviceName = providedName.Substring(0, Math.Min(providedName.Length, 80))
                    End If
                End If
            End Using
        Catch ex As JsonException
            ' Clearing deviceName as well forces the 400 below, since the default name would
            ' otherwise pass the check.
            deviceId = String.Empty
            deviceName = String.Empty
        End Try

        If String.IsNullOrWhiteSpace(deviceId) OrElse String.IsNullOrWhiteSpace(deviceName) Then
            Await WriteJsonResponseAsync(stream, 400, New With {.success = False, .message = "A stable deviceId and deviceName are required."}, cancellationToken)
            Return
        End If

        ' Truncation happens after validation, so an id of 200 characters is accepted and stored
        ' as its first 160.
        If deviceId.Length > 160 Then
            deviceId = deviceId.Substring(0, 160)
        End If

        ' The address text keys both the attempt dictionary and the stored device address. Every
        ' connection without an endpoint shares the single key "unknown".
        Dim remoteKey As String = If(remoteAddress Is Nothing, "unknown", remoteAddress.ToString())
        Dim sessionToken As String = String.Empty
        Dim connected As Boolean = False
        Dim busy As Boolean = False
        Dim pinRequired As Boolean = False

        SyncLock _stateLock
            ' A browser always sends Origin: a web page must pair by PIN; the phone app sends none.
            If _requirePinForAutomaticPairing OrElse request.Headers.ContainsKey("Origin") Then
                pinRequired = True
            ElseIf Not String.IsNullOrEmpty(_activeSessionToken) Then
                ' Rejoining is allowed when the deviceId matches, or when the current session came
                ' from a PIN pairing without an id and the request comes from the same address. In
                ' the second case this request's id is adopted, so later matches go by id.
                If String.Equals(_connectedDeviceId, deviceId, StringComparison.Ordinal) OrElse
                   (String.IsNullOrEmpty(_connectedDeviceId) AndAlso
                    String.Equals(_connectedDeviceAddress, remoteKey, StringComparison.OrdinalIgnoreCase)) Then
                    ' The existing token is returned unchanged, so other requests already using it
                    ' stay valid.
                    sessionToken = _activeSessionToken
                    _connectedDeviceId = deviceId
                    _connectedDeviceName = deviceName
                    _connectedDeviceAddress = remoteKey
                    connected = True
                Else
                    busy = True
                End If
            Else
                sessionToken = GenerateSessionToken()
                _activeSessionToken = sessionToken
                _connectedDeviceId = deviceId
                _connectedDeviceName = deviceName
                _connectedDeviceAddress = remoteKey
                ' Clearing the PIN here matches a PIN pairing, so the desktop stops showing a code
                ' once a device has joined.
                _currentPin = String.Empty
                _pinExpiresUtc = DateTime.MinValue
                ' A successful pairing clears any failed-PIN history for this address.
                _pairAttempts.Remove(remoteKey)
                connected = True
            End If
        End SyncLock

        If pinRequired Then
            Await WriteJsonResponseAsync(stream, 403, New With {.success = False, .pinRequired = True, .automaticPairingAvailable = False, .message = "PIN required. Connect using the manual PIN pairing option."}, cancellationToken)
        ElseIf busy Then
            Await WriteJsonResponseAsync(stream, 409, New With {.success = False, .message = "Another mobile device is already connected."}, cancellationToken)
        ElseIf Not connected Then
            Await WriteJsonResponseAsync(stream, 503, New With {.success = False, .message = "Automatic connection was not accepted."}, cancellationToken)
        Else
            RaiseLog("Automatically connected mobile device: " & deviceName & " (" & remoteKey & ").")
            RaiseStateChanged()
            Await WriteJsonResponseAsync(stream, 200, New With {
                .success = True,
                .automatic = True,
                .sessionToken = sessionToken,
                .token = sessionToken,
                .serverAddress = ServerAddress,
                .deviceName = deviceName
            }, cancellationToken)
        End If
    End Function

    ''' <summary>
    ''' Pairs with the six-digit PIN. The lockout is checked once before parsing, to avoid the work
    ''' for a locked address, and again inside the lock because another connection from the same
    ''' address may have triggered a lockout in between. Only a wrong PIN counts as an attempt; bad
    ''' JSON, a busy server or a missing PIN does not.
    ''' </summary>
    Private Async Function HandlePairRequestAsync(
        stream As NetworkStream,
        request As HttpRequestData,
        remoteAddress As IPAddress,
        cancellationToken As CancellationToken
    ) As Task
        Dim remoteKey As String = If(remoteAddress Is Nothing, "unknown", remoteAddress.ToString())
        Dim lockoutSeconds As Integer = GetPairLockoutSeconds(remoteKey)
        If lockoutSeconds > 0 Then
            Await WriteJsonResponseAsync(stream, 429, New With {.success = False, .message = "Too many invalid PIN attempts.", .retryAfterSeconds = lockoutSeconds}, cancellationToken)
            Return
        End If

        Dim providedPin As String = String.Empty
        Dim deviceId As String = String.Empty
        Dim deviceName As String = "Mobile device"

        Try
            Using document As JsonDocument = JsonDocument.Parse(If(request.Body, String.Empty))
                Dim root As JsonElement = document.RootElement
                Dim valueElement As JsonElement

                ' A missing pin field leaves an empty string. That fails SecureEquals against the
                ' six-digit PIN and counts as a wrong attempt.
                If root.TryGetProperty("pin", valueElement) Then
                    providedPin = If(valueElement.GetString(), String.Empty).Trim()
                End If

                If root.TryGetProperty("deviceName", valueElement) Then
                    Dim providedName As String = If(valueElement.GetString(), String.Empty).Trim()
                    If Not String.IsNullOrWhiteSpace(providedName) Then
                        deviceName = providedName.Substring(0, Math.Min(providedName.Length, 80))
                    End If
                End If

                ' deviceId is optional here, unlike automatic pairing. It is stored empty when
                ' absent, which is the case the address fallback in automatic pairing relies on.
                If root.TryGetProperty("deviceId", valueElement) Then
                    deviceId = If(valueElement.GetString(), String.Empty).Trim()
                    If deviceId.Length > 160 Then
                        deviceId = deviceId.Substring(0, 160)
                    End If
                End If
            End Using
        Catch ex As JsonException
            ' An empty deviceName is the marker checked just below. Bad JSON is answered with 400
            ' and not counted as a PIN attempt.
            providedPin = String.Empty
            deviceName = String.Empty
        End Try

        If String.IsNullOrEmpty(deviceName) Then
            Await WriteJsonResponseAsync(stream, 400, New With {.success = False, .message = "Invalid pairing JSON."}, cancellationToken)
            Return
        End If

        Dim issuedToken As String = String.Empty
        Dim paired As Boolean = False
        Dim occupied As Boolean = False
        Dim expired As Boolean = False

        SyncLock _stateLock
            ' Calls GetPairLockoutSeconds while already holding _stateLock. This works because
            ' SyncLock re-enters on the same thread.
            lockoutSeconds = GetPairLockoutSeconds(remoteKey)
            If lockoutSeconds > 0 Then
                ' Locked out; the response is written below.
            ElseIf Not String.IsNullOrEmpty(_activeSessionToken) Then
                occupied = True
            ElseIf String.IsNullOrEmpty(_currentPin) OrElse
                   (PinHasExpiry AndAlso DateTime.UtcNow >= _pinExpiresUtc) Then
                expired = True
            ElseIf SecureEquals(providedPin, _currentPin) Then
                issuedToken = GenerateSessionToken()
                _activeSessionToken = issuedToken
                _connectedDeviceId = deviceId
                _connectedDeviceName = deviceName
                _connectedDeviceAddress = remoteKey
                _currentPin = String.Empty
                _pinExpiresUtc = DateTime.MinValue
                _pairAttempts.Remove(remoteKey)
                paired = True
            Else
                ' The fifth wrong PIN starts the lockout, but this response is still 401. The 429
                ' is returned from the next request onward.
                RegisterInvalidPairAttempt(remoteKey)
            End If
        End SyncLock

        If lockoutSeconds > 0 Then
            Await WriteJsonResponseAsync(stream, 429, New With {.success = False, .message = "Too many invalid PIN attempts.", .retryAfterSeconds = lockoutSeconds}, cancellationToken)
        ElseIf occupied Then
            Await WriteJsonResponseAsync(stream, 409, New With {.success = False, .message = "Another mobile device is already paired."}, cancellationToken)
        ElseIf expired Then
            ' Called outside the lock because it raises events. It does nothing if the server has
            ' stopped or a device has paired in the meantime.
            RegeneratePin()
            Await WriteJsonResponseAsync(stream, 410, New With {.success = False, .message = "Pairing PIN expired. Use the new PIN shown on the desktop."}, cancellationToken)
        ElseIf Not paired Then
            Await WriteJsonResponseAsync(stream, 401, New With {.success = False, .message = "Invalid PIN."}, cancellationToken)
        Else
            RaiseLog("Authenticated mobile device: " & deviceName & " (" & remoteKey & ").")
            RaiseStateChanged()
            Await WriteJsonResponseAsync(stream, 200, New With {
                .success = True,
                .sessionToken = issuedToken,
                .token = issuedToken,
                .serverAddress = ServerAddress,
                .deviceName = deviceName
            }, cancellationToken)
        End If
    End Function

    ''' <summary>
    ''' Serves whatever the provider returns as the response body, with no validation. A missing
    ''' provider and an empty result both answer 200 with available = False, but with different
    ''' messages.
    ''' </summary>
    Private Async Function HandleGradingPackageRequestAsync(
        stream As NetworkStream,
        cancellationToken As CancellationToken
    ) As Task
        Dim provider As Func(Of String) = GradingPackageJsonProvider
        If provider Is Nothing Then
            Await WriteJsonResponseAsync(stream, 200, New With {.success = True, .available = False, .message = "No grading package is currently connected to the server."}, cancellationToken)
            Return
        End If

        ' The provider runs on this request's thread, so it must be safe to call off the UI
        ' thread.
        Dim packageJson As String = provider()
        If String.IsNullOrWhiteSpace(packageJson) Then
            Await WriteJsonResponseAsync(stream, 200, New With {.success = True, .available = False, .message = "No grading package is currently loaded."}, cancellationToken)
            Return
        End If

        Await WriteRawJsonResponseAsync(stream, 200, packageJson, cancellationToken)
    End Function

    ''' <summary>
    ''' Hands the request body to the consumer and relays its reply as raw JSON with status 200. The
    ''' consumer is checked before the body, so an empty body sent while no consumer is set gets 503
    ''' rather than 400.
    ''' </summary>
    Private Async Function HandleGradingResultRequestAsync(
        stream As NetworkStream,
        request As HttpRequestData,
        cancellationToken As CancellationToken
    ) As Task
        Dim consumer As Func(Of String, String) = GradingResultJsonConsumer
        If consumer Is Nothing Then
            Await WriteJsonResponseAsync(stream, 503, New With {.success = False, .message = "The grading result receiver is not connected."}, cancellationToken)
            Return
        End If

        If request Is Nothing OrElse String.IsNullOrWhiteSpace(request.Body) Then
            Await WriteJsonResponseAsync(stream, 400, New With {.success = False, .message = "The grading result JSON body is empty."}, cancellationToken)
            Return
        End If

        Dim statusCode As Integer = 500
        Dim responseJson As Object = Nothing
        Dim rawJson As String = String.Empty
        Dim rawJsonResponse As Boolean = False

        Try
            Dim responseBody As String = consumer(request.Body)
            If String.IsNullOrWhiteSpace(responseBody) Then
                statusCode = 500
                responseJson = New With {.success = False, .message = "The grading result receiver returned no response."}
            Else
                statusCode = 200
                rawJson = responseBody
                rawJsonResponse = True
            End If
        Catch ex As JsonException
            statusCode = 400
            responseJson = New With {.success = False, .message = "The grading result JSON is invalid."}
        Catch ex As ArgumentException
            statusCode = 400
            responseJson = New With {.success = False, .message = ex.Message}
        Catch ex As Exception
            RaiseLog("Grading result storage error: " & ex.Message)
            statusCode = 500
            responseJson = New With {.success = False, .message = "The grading result could not be stored."}
        End Try

        ' A successful consumer reply is sent verbatim. Every error path serialises an anonymous
        ' object instead.
        If rawJsonResponse Then
            Await WriteRawJsonResponseAsync(stream, statusCode, rawJson, cancellationToken)
        Else
            Await WriteJsonResponseAsync(stream, statusCode, responseJson, cancellationToken)
        End If
    End Function

    ''' <summary>
    ''' Reads 4 KB chunks until the first CRLFCRLF and copies the whole buffer on each pass to
    ''' search it again. Body bytes that arrived in the same chunks are reused before more are read
    ''' from the stream, and anything past Content-Length is left unread.
    ''' </summary>
    Private Async Function ReadHttpRequestAsync(stream As NetworkStream, cancellationToken As CancellationToken) As Task(Of HttpRequestData)
        Using headerBuffer As New MemoryStream()
            Dim chunk(4095) As Byte
            Dim terminatorIndex As Integer = -1
            Dim allBytes As Byte() = Array.Empty(Of Byte)()

            Do While terminatorIndex < 0
                Dim read As Integer = Await stream.ReadAsync(chunk, 0, chunk.Length, cancellationToken)
                If read <= 0 Then
                    Return Nothing
                End If

                headerBuffer.Write(chunk, 0, read)

                ' The limit counts every byte buffered so far, including any body bytes read
                ' together with the headers.
                If headerBuffer.Length > MaximumHeaderBytes Then
                    Throw New IO.InvalidDataException("HTTP request headers are too large.")
                End If

                allBytes = headerBuffer.ToArray()
                terminatorIndex = FindHeaderTerminator(allBytes)
            Loop

            ' Skips the four terminator bytes, so headerEndIndex points at the first byte of the
            ' body.
            Dim headerEndIndex As Integer = terminatorIndex + 4
            ' Headers are decoded as ASCII and split on CRLF only. A line ending in a bare LF
            ' stays joined to the next line.
            Dim headerLines As String() = Encoding.ASCII.GetString(allBytes, 0, terminatorIndex).Split(New String() {vbCrLf}, StringSplitOptions.None)
            If headerLines.Length = 0 Then
                Throw New IO.InvalidDataException("Invalid HTTP request.")
            End If

            ' Example: "POST /api/pair HTTP/1.1" splits into method "POST" and target "/api/pair".
            ' The version token is ignored.
            Dim requestLineParts As String() = headerLines(0).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If requestLineParts.Length < 2 Then
                Throw New IO.InvalidDataException("Invalid HTTP request line.")
            End If

            Dim request As New HttpRequestData() With {
                .Method = requestLineParts(0),
                .Target = requestLineParts(1)
            }

            For lineIndex As Integer = 1 To headerLines.Length - 1
                Dim line As String = headerLines(lineIndex)
                Dim colonIndex As Integer = line.IndexOf(":"c)
                ' A line with no colon, or one starting with a colon, is skipped. A header that
                ' repeats overwrites its earlier value.
                If colonIndex <= 0 Then
                    Continue For
                End If
                Dim name As String = line.Substring(0, colonIndex).Trim()
                Dim value As String = line.Substring(colonIndex + 1).Trim()
                request.Headers(name) = value
            Next

            Dim contentLength As Integer = 0
            Dim contentLengthText As String = String.Empty
            ' Without Content-Length the body is taken as empty, so a body sent in chunked form is
            ' never read.
            If request.Headers.TryGetValue("Content-Length", contentLengthText) Then
                If Not Integer.TryParse(contentLengthText, contentLength) OrElse contentLength < 0 OrElse contentLength > MaximumBodyBytes Then
                    Throw New IO.InvalidDataException("Invalid HTTP Content-Length.")
                End If
            End If

            If contentLength = 0 Then
                request.Body = String.Empty
                Return request
            End If

            ' Example: headers end at byte 200, 250 bytes are buffered and Content-Length is 100.
            ' That copies 50 bytes here and reads the remaining 50 in the loop below.
            Dim bodyBytes(contentLength - 1) As Byte
            Dim alreadyCopied As Integer = Math.Min(contentLength, allBytes.Length - headerEndIndex)
            If alreadyCopied > 0 Then
                Buffer.BlockCopy(allBytes, headerEndIndex, bodyBytes, 0, alreadyCopied)
            End If

            Dim totalBodyBytes As Integer = alreadyCopied
            While totalBodyBytes < contentLength
                Dim read As Integer = Await stream.ReadAsync(bodyBytes, totalBodyBytes, contentLength - totalBodyBytes, cancellationToken)
                ' A peer that closes before delivering Content-Length bytes gets a 400 through
                ' InvalidDataException, if the connection can still be written to.
                If read <= 0 Then
                    Throw New IO.InvalidDataException("HTTP request body ended unexpectedly.")
                End If
                totalBodyBytes += read
            End While

            request.Body = Encoding.UTF8.GetString(bodyBytes)
            Return request
        End Using
    End Function

    ''' <summary>
    ''' Returns the index of the CR that starts the first CRLFCRLF, or -1. Example: "GET / HTTP/1.1"
    ''' followed by two CRLFs returns 14.
    ''' </summary>
    Private Shared Function FindHeaderTerminator(bytes As Byte()) As Integer
        If bytes Is Nothing OrElse bytes.Length < 4 Then
            Return -1
        End If

        For index As Integer = 0 To bytes.Length - 4
            If bytes(index) = 13 AndAlso bytes(index + 1) = 10 AndAlso bytes(index + 2) = 13 AndAlso bytes(index + 3) = 10 Then
                Return index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Answers a browser preflight with 204 and the same CORS headers as normal responses.
    ''' Allow-Private-Network is added for browser checks on pages that reach a private-network
    ''' address, and Max-Age lets browsers reuse the answer for 600 seconds.
    ''' </summary>
    Private Shared Async Function WriteCorsPreflightResponseAsync(
        stream As NetworkStream,
        cancellationToken As CancellationToken
    ) As Task
        Dim headerText As String = "HTTP/1.1 204 No Content" & vbCrLf &
            "Access-Control-Allow-Origin: " & CorsAllowOrigin & vbCrLf &
            "Access-Control-Allow-Methods: " & CorsAllowMethods & vbCrLf &
            "Access-Control-Allow-Headers: " & CorsAllowHeaders & vbCrLf &
            "Access-Control-Allow-Private-Network: true" & vbCrLf &
            "Access-Control-Max-Age: 600" & vbCrLf &
            "Cache-Control: no-store" & vbCrLf &
            "Connection: close" & vbCrLf &
            "Content-Length: 0" & vbCrLf & vbCrLf

        Dim headerBytes As Byte() = Encoding.ASCII.GetBytes(headerText)
        Await stream.WriteAsync(headerBytes, 0, headerBytes.Length, cancellationToken)
        Await stream.FlushAsync(cancellationToken)
    End Function

    ''' <summary>
    ''' Serialises with the default JsonSerializer options, so the JSON property names keep the
    ''' exact spelling of the anonymous type members.
    ''' </summary>
    Private Shared Async Function WriteJsonResponseAsync(stream As NetworkStream, statusCode As Integer, value As Object, cancellationToken As CancellationToken) As Task
        Dim json As String = JsonSerializer.Serialize(value)
        Await WriteRawJsonResponseAsync(stream, statusCode, json, cancellationToken)
    End Function

    Private Shared Async Function WriteRawJsonResponseAsync(
        stream As NetworkStream,
        statusCode As Integer,
        json As String,
        cancellationToken As CancellationToken
    ) As Task
        ' A null body becomes "{}". Content-Length is the UTF-8 byte count, not the character
        ' count, so "é" counts as 2.
        Dim responseBody As String = If(json, "{}")
        Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(responseBody)
        Dim headerText As String = "HTTP/1.1 " & statusCode.ToString() & " " & GetReasonPhrase(statusCode) & vbCrLf &
            "Content-Type: application/json; charset=utf-8" & vbCrLf &
            "Access-Control-Allow-Origin: " & CorsAllowOrigin & vbCrLf &
            "Access-Control-Allow-Methods: " & CorsAllowMethods & vbCrLf &
            "Access-Control-Allow-Headers: " & CorsAllowHeaders & vbCrLf &
            "Access-Control-Allow-Private-Network: true" & vbCrLf &
            "Content-Length: " & bodyBytes.Length.ToString() & vbCrLf &
            "Cache-Control: no-store" & vbCrLf &
            "Connection: close" & vbCrLf & vbCrLf

        Dim headerBytes As Byte() = Encoding.ASCII.GetBytes(headerText)
        Await stream.WriteAsync(headerBytes, 0, headerBytes.Length, cancellationToken)
        If bodyBytes.Length > 0 Then
            Await stream.WriteAsync(bodyBytes, 0, bodyBytes.Length, cancellationToken)
        End If
        Await stream.FlushAsync(cancellationToken)
    End Function

    ''' <summary>
    ''' Status codes not listed fall back to "OK". The 204 preflight never reaches this function
    ''' because it writes its own status line.
    ''' </summary>
    Private Shared Function GetReasonPhrase(statusCode As Integer) As String
        Select Case statusCode
            Case 200
                Return "OK"
            Case 400
                Return "Bad Request"
            Case 401
                Return "Unauthorized"
            Case 403
                Return "Forbidden"
            Case 404
                Return "Not Found"
            Case 409
                Return "Conflict"
            Case 410
                Return "Gone"
            Case 429
                Return "Too Many Requests"
            Case 503
                Return "Service Unavailable"
            Case 500
                Return "Internal Server Error"
            Case Else
                Return "OK"
        End Select
    End Function

    Private Sub RaiseStateChanged()
        ' Handlers run synchronously on the calling thread, and an exception from one propagates
        ' to that caller.
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub RaiseLog(message As String)
        ' A null message becomes empty, so subscribers never receive Nothing.
        RaiseEvent LogMessage(If(message, String.Empty))
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(LocalGradingServerService))
        End If
    End Sub

    ''' <summary>
    ''' Calls Stop before setting _disposed because Stop does not check the flag. After disposal,
    ''' StartAsync and RegeneratePin throw ObjectDisposedException, and further Dispose calls do
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        [Stop]()
        _disposed = True
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' SubnetMask may be Nothing. In that case IsAllowedLocalClient falls back to an exact match
    ''' against the server address.
    ''' </summary>
    Private NotInheritable Class LocalNetworkInfo
        Public Property Address As IPAddress
        Public Property SubnetMask As IPAddress
    End Class

    ''' <summary>
    ''' LockoutUntilUtc of MinValue means the address is only counting failures and is not locked.
    ''' </summary>
    Private NotInheritable Class PairAttemptState
        Public Property InvalidAttemptCount As Integer
        Public Property LockoutUntilUtc As DateTime = DateTime.MinValue
    End Class

    Private NotInheritable Class HttpRequestData
        Public Property Method As String = String.Empty
        Public Property Target As String = String.Empty
        Public Property Body As String = String.Empty
        ''' <summary>
        ''' Header names are matched case-insensitively, so "content-length" and "Authorization"
        ''' look-ups work whatever casing the client sends.
        ''' </summary>
        Public ReadOnly Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

End Class
