' Builds a desktop control panel for the local grading server entirely in code, owns one
' LocalGradingServerService, and connects it to the grading package of an open designer form and
' to the result repository. Server events may arrive off the UI thread, so they go through
' SafeRefreshServerUi and SafeAddLogLine, while a 500 ms timer renews an expired PIN and updates
' the countdown and the mode icon. StartServerInBackgroundAsync turns the form into a hidden
' background host: from then on the Close button and the window close only hide it, until
' ShutdownBackgroundHost allows a real close. The PIN requirement is read from a small ini file at
' construction and rewritten whenever the checkbox changes. On a real close, FormClosing stops the
' timer, unhooks events, frees the icon images and disposes the server.
Imports System.IO

'==========================================================
' Local Grading Server Form
' Purpose: Mobile user control center
' Safety: core networking logic remains in LocalGradingServerService.vb
'==========================================================
Public Class FormLocalGradingServer

#Region "Fields"
    ''' <summary>
    ''' The single server instance this form owns. ServerService hands the same instance to callers,
    ''' and FormClosing or ShutdownBackgroundHost disposes it.
    ''' </summary>
    Private ReadOnly _server As New LocalGradingServerService()
    ''' <summary>
    ''' Polls so the PIN countdown, PIN renewal and mode icon stay current without waiting for
    ''' server events.
    ''' </summary>
    Private ReadOnly _uiTimer As New Timer()
    ''' <summary>
    ''' Set by StartServerInBackgroundAsync. While True, the Close button and the window close only
    ''' hide the form, so the server keeps running.
    ''' </summary>
    Private _backgroundHostMode As Boolean = False
    ''' <summary>
    ''' Set only by ShutdownBackgroundHost. It lets FormClosing go ahead even in background mode.
    ''' </summary>
    Private _allowBackgroundHostClose As Boolean = False
    ''' <summary>
    ''' Designer whose current package is served to mobile devices. It is Nothing when no live
    ''' designer was found.
    ''' </summary>
    Private _gradingPackageDesigner As FormOMRDesigner

    ''' <summary>
    ''' Both icons are loaded once in ConfigureHeader and disposed in FormClosing. Either may be
    ''' Nothing if its file is missing or cannot be decoded.
    ''' </summary>
    Private _singleGradingModeImage As Image
    Private _multiGradingModeImage As Image
    ''' <summary>
    ''' Mode last shown by the icon. It stays Nothing until the first refresh, so that first call
    ''' always assigns an image.
    ''' </summary>
    Private _lastDisplayedMultiMode As Boolean? = Nothing

    ''' <summary>
    ''' RunningColor marks a running or paired state, StoppedColor the stopped state, and
    ''' AccentColor a PIN still waiting to be used.
    ''' </summary>
    Private Shared ReadOnly HeaderColor As Color = Color.FromArgb(56, 58, 63)
    Private Shared ReadOnly PanelColor As Color = Color.FromArgb(245, 246, 248)
    Private Shared ReadOnly AccentColor As Color = Color.FromArgb(43, 122, 210)
    Private Shared ReadOnly RunningColor As Color = Color.FromArgb(35, 140, 85)
    Private Shared ReadOnly StoppedColor As Color = Color.FromArgb(150, 60, 60)
#End Region

#Region "Constructor / Layout"
    Public Sub New()
        InitializeWindow()
        BuildUserInterface()

        ' The saved preference reaches the checkbox before ConnectEvents hooks CheckedChanged, so
        ' this assignment does not write the ini file back. The server receives the same value, so
        ' both start in agreement.
        Dim requirePinForAutomaticPairing As Boolean = LoadRequirePinPreference()
        CheckBoxRequirePin.Checked = requirePinForAutomaticPairing
        _server.RequirePinForAutomaticPairing = requirePinForAutomaticPairing

        ConnectEvents()
        ' Replaces the English text set while the layout was built.
        ApplyLocalizedText()
        ' The server pulls package JSON and pushes results through these delegates. Until
        ' AttachCurrentDesignerGradingPackageProvider picks a designer, the provider returns an
        ' empty string.
        _server.GradingPackageJsonProvider = AddressOf ResolveCurrentGradingPackageJson
        _server.GradingResultJsonConsumer = AddressOf SaveIncomingGradingResultJson
        ' At 500 ms, the mm:ss countdown never lags the server's value by more than half a second.
        _uiTimer.Interval = 500
        _uiTimer.Start()
        ' First paint of status, buttons and PIN text from the server's current state.
        RefreshServerUi()
    End Sub

    ''' <summary>
    ''' Lets other code query or control the same server this window displays.
    ''' </summary>
    Public ReadOnly Property ServerService As LocalGradingServerService
        Get
            Return _server
        End Get
    End Property

    Public Sub ShutdownBackgroundHost()
        ' The flag must be set before Close so that FormClosing does not cancel and hide the form
        ' again.
        _allowBackgroundHostClose = True

        ' The Disposing check also covers a form that is in the middle of Dispose. A form whose
        ' handle was never created is disposed by Close without FormClosing, so the server is
        ' disposed directly in that case too.
        If Not IsDisposed AndAlso Not Disposing AndAlso IsHandleCreated Then
            ' With a handle, Close raises FormClosing, which now passes the background check and
            ' disposes the server itself.
            Close()
        Else
            If Not IsDisposed AndAlso Not Disposing Then Close()
            _server.Dispose()
        End If
    End Sub

    Private Sub InitializeWindow()
        Name = "FormLocalGradingServer"
        Text = "Local Grading Server"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(720, 650)
        Size = New Size(760, 700)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point)
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = False
        MinimizeBox = True
        ShowIcon = False
        AutoScaleMode = AutoScaleMode.Dpi
    End Sub

    ''' <summary>
    ''' One column of six rows: header 82, connection card 180, pairing card 160, buttons 56, the
    ''' log taking whatever height remains, and the security note 56 pixels.
    ''' </summary>
    Private Sub BuildUserInterface()
        RootLayout.Name = "RootLayout"
        RootLayout.Dock = DockStyle.Fill
        RootLayout.ColumnCount = 1
        RootLayout.RowCount = 6
        RootLayout.Padding = New Padding(18)

        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 82.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 180.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 160.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))

        ' Each child is configured before it is placed into its row.
        ConfigureHeader()
        ConfigureConnectionPanel()
        ConfigurePairingPanel()
        ConfigureCommandButtons()
        ConfigureLogPanel()
        ConfigureSecurityNote()

        RootLayout.Controls.Add(PanelHeader, 0, 0)
        RootLayout.Controls.Add(PanelConnection, 0, 1)
        RootLayout.Controls.Add(PanelPairing, 0, 2)
        RootLayout.Controls.Add(PanelButtons, 0, 3)
        RootLayout.Controls.Add(PanelLog, 0, 4)
        RootLayout.Controls.Add(LabelSecurityNote, 0, 5)

        Controls.Add(RootLayout)
    End Sub

    Private Sub ConfigureHeader()
        PanelHeader.Name = "PanelHeader"
        PanelHeader.Dock = DockStyle.Fill
        PanelHeader.BackColor = HeaderColor
        PanelHeader.Margin = New Padding(0, 0, 0, 10)
        PanelHeader.Padding = New Padding(18, 10, 18, 8)

        LabelTitle.Name = "LabelTitle"
        LabelTitle.AutoSize = False
        LabelTitle.Dock = DockStyle.Top
        LabelTitle.Height = 35
        LabelTitle.Text = "Local Grading Server"
        LabelTitle.ForeColor = Color.White
        LabelTitle.Font = New Font("Segoe UI", 16.0F, FontStyle.Bold, GraphicsUnit.Point)

        LabelSubtitle.Name = "LabelSubtitle"
        LabelSubtitle.AutoSize = False
        LabelSubtitle.Dock = DockStyle.Fill
        LabelSubtitle.Text = "Local mobile grading connection over the same private Wi-Fi / LAN."
        LabelSubtitle.ForeColor = Color.FromArgb(220, 225, 230)
        LabelSubtitle.TextAlign = ContentAlignment.MiddleLeft

        ' The 68-pixel right padding keeps both header labels from running under the 52-pixel mode
        ' icon at the right edge.
        LabelTitle.Padding = New Padding(0, 0, 68, 0)
        LabelSubtitle.Padding = New Padding(0, 0, 68, 0)
        ' The subtitle (Fill) is added before the title (Top). Docking lays out the last-added
        ' control first, so the title takes the top strip and the subtitle fills what is left.
        PanelHeader.Controls.Add(LabelSubtitle)
        PanelHeader.Controls.Add(LabelTitle)

        PictureBoxGradingMode.Name = "PictureBoxGradingMode"
        PictureBoxGradingMode.Size = New Size(52, 52)
        PictureBoxGradingMode.SizeMode = PictureBoxSizeMode.Zoom
        PictureBoxGradingMode.BackColor = Color.FromArgb(245, 246, 248)
        PictureBoxGradingMode.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        PictureBoxGradingMode.TabStop = False
        PictureBoxGradingMode.BackColor = Color.Transparent

        ' A missing image leaves the icon blank rather than failing construction.
        _singleGradingModeImage = LoadGradingModeImage("PublishSingleCorrectionMap.png")
        _multiGradingModeImage = LoadGradingModeImage("MultiModelGradingSession.png")

        PanelHeader.Controls.Add(PictureBoxGradingMode)
        PictureBoxGradingMode.BringToFront()
        ' The icon is placed by hand rather than docked, so its position must be recomputed
        ' whenever the header resizes. The direct call sets the first position.
        AddHandler PanelHeader.Resize, AddressOf RepositionGradingModeIcon
        RepositionGradingModeIcon(PanelHeader, EventArgs.Empty)
        RefreshGradingModeIcon()
    End Sub

    ''' <summary>
    ''' Looks first in an Icons folder next to the executable, then in an Icons folder three
    ''' directories up, which covers running from a build output folder inside the project tree.
    ''' Returns Nothing when neither file exists.
    ''' </summary>
    Private Shared Function LoadGradingModeImage(fileName As String) As Image
        Dim imagePath As String = Path.Combine(AppContext.BaseDirectory, "Icons", fileName)

        If Not File.Exists(imagePath) Then
            imagePath = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "Icons", fileName))
        End If

        If Not File.Exists(imagePath) Then
            Return Nothing
        End If

        Try
            ' The file is read fully into memory and the decoded image is copied into a new
            ' Bitmap. Neither the file nor the stream then has to stay open for the lifetime of
            ' the returned image.
            Using memoryStream As New MemoryStream(File.ReadAllBytes(imagePath))
                Using sourceImage As Image = Image.FromStream(memoryStream)
                    Return New Bitmap(sourceImage)
                End Using
            End Using
        Catch
            ' Any decode failure yields Nothing, which the picture box shows as an empty icon.
            Return Nothing
        End Try
    End Function

    Private Sub RepositionGradingModeIcon(sender As Object, e As EventArgs)
        ' Right-aligns the icon inside the header padding, clamped at 0 for very narrow headers.
        ' For example, client width 700 minus right padding 18 minus icon width 52 gives Left 630,
        ' and Top is 10 + 1 = 11.
        PictureBoxGradingMode.Left = Math.Max(0, PanelHeader.ClientSize.Width - PanelHeader.Padding.Right - PictureBoxGradingMode.Width)
        PictureBoxGradingMode.Top = PanelHeader.Padding.Top + 1
    End Sub

    ''' <summary>
    ''' Runs on every timer tick and every full refresh. It returns early when the mode is
    ''' unchanged, so the image is not reassigned every 500 ms.
    ''' </summary>
    Private Sub RefreshGradingModeIcon()
        ' Avoids touching the picture box once it has been disposed.
        If PictureBoxGradingMode.IsDisposed Then Return

        ' A published multi-model session selects the multi icon; otherwise the single
        ' correction-map icon is shown.
        Dim isMultiMode As Boolean = OMRMultiModelGradingSessionStore.HasPublishedSession

        If _lastDisplayedMultiMode.HasValue AndAlso _lastDisplayedMultiMode.Value = isMultiMode Then Return

        _lastDisplayedMultiMode = isMultiMode
        PictureBoxGradingMode.Image = If(isMultiMode, _multiGradingModeImage, _singleGradingModeImage)
        PictureBoxGradingMode.AccessibleName = If(isMultiMode, "Multi-model grading session", "Single-model correction map")
    End Sub

    ''' <summary>
    ''' Five equal rows of 20 percent each. The columns are a 135-pixel caption, a stretching value,
    ''' and a 110-pixel slot used only by the Copy button, so the other value controls span two
    ''' columns.
    ''' </summary>
    Private Sub ConfigureConnectionPanel()
        ConfigureCardPanel(PanelConnection)

        ConnectionLayout.Name = "ConnectionLayout"
        ConnectionLayout.Dock = DockStyle.Fill
        ConnectionLayout.ColumnCount = 3
        ConnectionLayout.RowCount = 5
        ConnectionLayout.Padding = New Padding(12)

        ConnectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135.0F))
        ConnectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ConnectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))

        For rowIndex As Integer = 0 To 4
            ConnectionLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 20.0F))
        Next

        ConfigureCaptionLabel(LabelServerStatusCaption, "Server status")
        ConfigureValueLabel(LabelServerStatusValue)
        ConfigureCaptionLabel(LabelNetworkCaption, "Network")
        ConfigureValueLabel(LabelNetworkValue)
        ConfigureCaptionLabel(LabelLocalIpCaption, "Local IP")
        ConfigureValueLabel(LabelLocalIpValue)

        ConfigureCaptionLabel(LabelPortCaption, "Port")
        NumericServerPort.Name = "NumericServerPort"
        NumericServerPort.Dock = DockStyle.Fill
        ' Ports below 1024 are excluded. Both start paths read this value, and RefreshServerUi
        ' locks the control while the server runs.
        NumericServerPort.Minimum = 1024
        NumericServerPort.Maximum = 65535
        NumericServerPort.Value = 49172
        NumericServerPort.TextAlign = HorizontalAlignment.Left

        ConfigureCaptionLabel(LabelAddressCaption, "Server address")
        ConfigureValueLabel(LabelServerAddressValue)
        ButtonCopyAddress.Name = "ButtonCopyAddress"
        ButtonCopyAddress.Dock = DockStyle.Fill
        ButtonCopyAddress.Text = "Copy"
        ButtonCopyAddress.Margin = New Padding(5)
        ButtonCopyAddress.UseVisualStyleBackColor = True

        ConnectionLayout.Controls.Add(LabelServerStatusCaption, 0, 0)
        ConnectionLayout.Controls.Add(LabelServerStatusValue, 1, 0)
        ConnectionLayout.SetColumnSpan(LabelServerStatusValue, 2)

        ConnectionLayout.Controls.Add(LabelNetworkCaption, 0, 1)
        ConnectionLayout.Controls.Add(LabelNetworkValue, 1, 1)
        ConnectionLayout.SetColumnSpan(LabelNetworkValue, 2)

        ConnectionLayout.Controls.Add(LabelLocalIpCaption, 0, 2)
        ConnectionLayout.Controls.Add(LabelLocalIpValue, 1, 2)
        ConnectionLayout.SetColumnSpan(LabelLocalIpValue, 2)

        ConnectionLayout.Controls.Add(LabelPortCaption, 0, 3)
        ConnectionLayout.Controls.Add(NumericServerPort, 1, 3)
        ConnectionLayout.SetColumnSpan(NumericServerPort, 2)

        ConnectionLayout.Controls.Add(LabelAddressCaption, 0, 4)
        ConnectionLayout.Controls.Add(LabelServerAddressValue, 1, 4)
        ConnectionLayout.Controls.Add(ButtonCopyAddress, 2, 4)

        PanelConnection.Controls.Add(ConnectionLayout)
    End Sub

    ''' <summary>
    ''' Rows are 30 pixels for the title and checkbox, 58 for the large PIN digits and New PIN
    ''' button, 30 for the expiry text, and the rest for the device line.
    ''' </summary>
    Private Sub ConfigurePairingPanel()
        ConfigureCardPanel(PanelPairing)

        PairingLayout.Name = "PairingLayout"
        PairingLayout.Dock = DockStyle.Fill
        PairingLayout.ColumnCount = 3
        PairingLayout.RowCount = 4
        PairingLayout.Padding = New Padding(12)

        PairingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135.0F))
        PairingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        PairingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))

        PairingLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        PairingLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        PairingLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        PairingLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        LabelPairingTitle.Name = "LabelPairingTitle"
        LabelPairingTitle.Dock = DockStyle.Fill
        LabelPairingTitle.Text = "Temporary pairing"
        LabelPairingTitle.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold, GraphicsUnit.Point)
        LabelPairingTitle.ForeColor = HeaderColor
        LabelPairingTitle.TextAlign = ContentAlignment.MiddleLeft

        ConfigureCaptionLabel(LabelPairingPinCaption, "PIN")
        LabelPairingPinValue.Name = "LabelPairingPinValue"
        LabelPairingPinValue.Dock = DockStyle.Fill
        ' Placeholder shown until RefreshServerUi puts in the server's PIN or the paired marker.
        LabelPairingPinValue.Text = "------"
        LabelPairingPinValue.Font = New Font("Consolas", 24.0F, FontStyle.Bold, GraphicsUnit.Point)
        LabelPairingPinValue.ForeColor = AccentColor
        LabelPairingPinValue.TextAlign = ContentAlignment.MiddleLeft

        ButtonNewPin.Name = "ButtonNewPin"
        ButtonNewPin.Dock = DockStyle.Fill
        ButtonNewPin.Text = "New PIN"
        ButtonNewPin.Margin = New Padding(5)
        ButtonNewPin.UseVisualStyleBackColor = True

        LabelPinExpiryValue.Name = "LabelPinExpiryValue"
        LabelPinExpiryValue.Dock = DockStyle.Fill
        LabelPinExpiryValue.Text = "PIN is generated when the server starts."
        LabelPinExpiryValue.ForeColor = Color.DimGray
        LabelPinExpiryValue.TextAlign = ContentAlignment.MiddleLeft

        ConfigureCaptionLabel(LabelConnectedDeviceCaption, "Mobile device")
        ConfigureValueLabel(LabelConnectedDeviceValue)

        CheckBoxRequirePin.Name = "CheckBoxRequirePin"
        CheckBoxRequirePin.Text = "Require PIN when connecting a mobile device"
        CheckBoxRequirePin.Dock = DockStyle.Fill
        CheckBoxRequirePin.AutoSize = False
        CheckBoxRequirePin.Margin = New Padding(8, 0, 8, 0)
        CheckBoxRequirePin.ForeColor = HeaderColor

        PairingLayout.Controls.Add(LabelPairingTitle, 0, 0)
        PairingLayout.Controls.Add(CheckBoxRequirePin, 1, 0)
        PairingLayout.SetColumnSpan(CheckBoxRequirePin, 2)

        PairingLayout.Controls.Add(LabelPairingPinCaption, 0, 1)
        PairingLayout.Controls.Add(LabelPairingPinValue, 1, 1)
        PairingLayout.Controls.Add(ButtonNewPin, 2, 1)

        ' The expiry text has no caption. It sits under the PIN and spans the value and button
        ' columns.
        PairingLayout.Controls.Add(LabelPinExpiryValue, 1, 2)
        PairingLayout.SetColumnSpan(LabelPinExpiryValue, 2)

        PairingLayout.Controls.Add(LabelConnectedDeviceCaption, 0, 3)
        PairingLayout.Controls.Add(LabelConnectedDeviceValue, 1, 3)
        PairingLayout.SetColumnSpan(LabelConnectedDeviceValue, 2)

        PanelPairing.Controls.Add(PairingLayout)
    End Sub

    Private Sub ConfigureCommandButtons()
        PanelButtons.Name = "PanelButtons"
        PanelButtons.Dock = DockStyle.Fill
        PanelButtons.FlowDirection = FlowDirection.LeftToRight
        ' With wrapping off, the four buttons stay on one line; any that exceed the panel width
        ' are clipped rather than moved to a second row.
        PanelButtons.WrapContents = False
        PanelButtons.Padding = New Padding(0, 8, 0, 6)
        PanelButtons.Margin = New Padding(0)

        ConfigureCommandButton(ButtonStartServer, "ButtonStartServer", "Start Server", 125)
        ConfigureCommandButton(ButtonStopServer, "ButtonStopServer", "Stop Server", 125)
        ConfigureCommandButton(ButtonDisconnectDevice, "ButtonDisconnectDevice", "Disconnect Mobile", 155)
        ConfigureCommandButton(ButtonClose, "ButtonClose", "Close", 100)

        PanelButtons.Controls.Add(ButtonStartServer)
        PanelButtons.Controls.Add(ButtonStopServer)
        PanelButtons.Controls.Add(ButtonDisconnectDevice)
        PanelButtons.Controls.Add(ButtonClose)
    End Sub

    Private Sub ConfigureLogPanel()
        ConfigureCardPanel(PanelLog)
        PanelLog.Padding = New Padding(12, 38, 12, 12)

        LabelLogTitle.Name = "LabelLogTitle"
        LabelLogTitle.Dock = DockStyle.Top
        LabelLogTitle.Height = 28
        LabelLogTitle.Text = "Connection activity"
        LabelLogTitle.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold, GraphicsUnit.Point)
        LabelLogTitle.ForeColor = HeaderColor
        LabelLogTitle.TextAlign = ContentAlignment.MiddleLeft

        ListBoxServerLog.Name = "ListBoxServerLog"
        ListBoxServerLog.Dock = DockStyle.Fill
        ListBoxServerLog.BorderStyle = BorderStyle.FixedSingle
        ListBoxServerLog.HorizontalScrollbar = True
        ' With IntegralHeight off, the docked list fills its exact height instead of snapping to
        ' whole rows.
        ListBoxServerLog.IntegralHeight = False
        ListBoxServerLog.Font = New Font("Consolas", 9.0F, FontStyle.Regular, GraphicsUnit.Point)

        ' Same docking order as the header: the list (Fill) is added before the title (Top), so
        ' the title keeps its strip.
        PanelLog.Controls.Add(ListBoxServerLog)
        PanelLog.Controls.Add(LabelLogTitle)
    End Sub

    Private Sub ConfigureSecurityNote()
        LabelSecurityNote.Name = "LabelSecurityNote"
        LabelSecurityNote.Dock = DockStyle.Fill
        LabelSecurityNote.Text = "Security: LAN-only listener, same-subnet check, one-time 6-digit PIN, temporary session token, and 5-attempt PIN lockout. No port forwarding or internet exposure is enabled."
        LabelSecurityNote.ForeColor = Color.DimGray
        LabelSecurityNote.TextAlign = ContentAlignment.MiddleLeft
        LabelSecurityNote.Padding = New Padding(4)
    End Sub

    ''' <summary>
    ''' Runs after the layout is built and again on every language change. Each call passes a key
    ''' plus the English text already used in the layout.
    ''' </summary>
    Private Sub ApplyLocalizedText()
        Text = OMRLanguageBridge.T("FormLocalGradingServer.Text", "Local Grading Server")
        LabelTitle.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelTitle", "Local Grading Server")
        LabelSubtitle.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelSubtitle", "Local mobile grading connection over the same private Wi-Fi / LAN.")
        LabelServerStatusCaption.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelServerStatusCaption", "Server status")
        LabelNetworkCaption.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelNetworkCaption", "Network")
        LabelLocalIpCaption.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelLocalIpCaption", "Local IP")
        LabelPortCaption.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelPortCaption", "Port")
        LabelAddressCaption.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelAddressCaption", "Server address")
        ButtonCopyAddress.Text = OMRLanguageBridge.T("FormLocalGradingServer.ButtonCopyAddress", "Copy")
        LabelPairingTitle.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelPairingTitle", "Temporary pairing")
        LabelPairingPinCaption.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelPairingPinCaption", "PIN")
        ButtonNewPin.Text = OMRLanguageBridge.T("FormLocalGradingServer.ButtonNewPin", "New PIN")
        CheckBoxRequirePin.Text = OMRLanguageBridge.T("FormLocalGradingServer.CheckBoxRequirePin", "Require PIN when connecting a mobile device")
        LabelConnectedDeviceCaption.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelConnectedDeviceCaption", "Mobile device")
        ButtonStartServer.Text = OMRLanguageBridge.T("FormLocalGradingServer.ButtonStartServer", "Start Server")
        ButtonStopServer.Text = OMRLanguageBridge.T("FormLocalGradingServer.ButtonStopServer", "Stop Server")
        ButtonDisconnectDevice.Text = OMRLanguageBridge.T("FormLocalGradingServer.ButtonDisconnectDevice", "Disconnect Mobile")
        ButtonClose.Text = OMRLanguageBridge.T("FormLocalGradingServer.ButtonClose", "Close")
        LabelLogTitle.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelLogTitle", "Connection activity")
        LabelSecurityNote.Text = OMRLanguageBridge.T("FormLocalGradingServer.LabelSecurityNote", "Security: LAN-only listener, same-subnet check, one-time 6-digit PIN, temporary session token, and 5-attempt PIN lockout. No port forwarding or internet exposure is enabled.")
    End Sub

    Private Sub OMRLanguageBridge_LanguageChanged(sender As Object, e As EventArgs)
        ' The LanguageChanged event is shared, so the handler first checks that this form still
        ' exists. FormClosing removes the handler.
        If Not IsDisposed AndAlso Not Disposing Then
            ApplyLocalizedText()
            ' Status and PIN texts set by RefreshServerUi are localized as well, so they must be
            ' rebuilt after a language change.
            RefreshServerUi()
        End If
    End Sub

    ''' <summary>
    ''' Shared card look for the connection, pairing and log panels.
    ''' </summary>
    Private Shared Sub ConfigureCardPanel(panel As Panel)
        panel.Dock = DockStyle.Fill
        panel.BackColor = PanelColor
        panel.Margin = New Padding(0, 0, 0, 10)
        panel.Padding = New Padding(1)
        panel.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Private Shared Sub ConfigureCaptionLabel(label As Label, caption As String)
        label.AutoSize = False
        label.Dock = DockStyle.Fill
        label.Text = caption
        label.ForeColor = Color.DimGray
        label.TextAlign = ContentAlignment.MiddleLeft
    End Sub

    Private Shared Sub ConfigureValueLabel(label As Label)
        label.AutoSize = False
        label.Dock = DockStyle.Fill
        label.ForeColor = Color.Black
        label.TextAlign = ContentAlignment.MiddleLeft
    End Sub

    ''' <summary>
    ''' A height of 36 fits the 56-pixel button row minus its 8 and 6 pixel top and bottom padding.
    ''' </summary>
    Private Shared Sub ConfigureCommandButton(button As Button, buttonName As String, buttonText As String, buttonWidth As Integer)
        button.Name = buttonName
        button.Text = buttonText
        button.Width = buttonWidth
        button.Height = 36
        button.Margin = New Padding(0, 0, 8, 0)
        button.UseVisualStyleBackColor = True
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' FormClosing removes the server, shared language and Shown handlers again. A handler left on
    ''' the shared LanguageChanged event would keep a closed form reachable.
    ''' </summary>
    Private Sub ConnectEvents()
        AddHandler _server.StateChanged, AddressOf Server_StateChanged
        AddHandler _server.LogMessage, AddressOf Server_LogMessage
        AddHandler _uiTimer.Tick, AddressOf UiTimer_Tick
        AddHandler ButtonStartServer.Click, AddressOf ButtonStartServer_Click
        AddHandler ButtonStopServer.Click, AddressOf ButtonStopServer_Click
        AddHandler ButtonDisconnectDevice.Click, AddressOf ButtonDisconnectDevice_Click
        AddHandler ButtonNewPin.Click, AddressOf ButtonNewPin_Click
        AddHandler CheckBoxRequirePin.CheckedChanged, AddressOf CheckBoxRequirePin_CheckedChanged
        AddHandler ButtonCopyAddress.Click, AddressOf ButtonCopyAddress_Click
        AddHandler ButtonClose.Click, AddressOf ButtonClose_Click
        AddHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRLanguageBridge_LanguageChanged
        AddHandler Shown, AddressOf FormLocalGradingServer_Shown
        AddHandler FormClosing, AddressOf FormLocalGradingServer_FormClosing
    End Sub

    ''' <summary>
    ''' Attaching on Shown means any Owner set by the opener is already in place.
    ''' </summary>
    Private Sub FormLocalGradingServer_Shown(sender As Object, e As EventArgs)
        AttachCurrentDesignerGradingPackageProvider()
    End Sub

    ''' <summary>
    ''' Chooses the designer that supplies the grading package: the owner if it is a live designer,
    ''' otherwise the first live designer in Application.OpenForms, otherwise none. Every path
    ''' reassigns the provider, so it is set again even after FormClosing has cleared it.
    ''' </summary>
    Private Sub AttachCurrentDesignerGradingPackageProvider()
        Dim ownerDesigner As FormOMRDesigner = TryCast(Owner, FormOMRDesigner)

        If ownerDesigner IsNot Nothing AndAlso Not ownerDesigner.IsDisposed Then
            _gradingPackageDesigner = ownerDesigner
            _server.GradingPackageJsonProvider = AddressOf ResolveCurrentGradingPackageJson
            Return
        End If

        For Each form As Form In Application.OpenForms
            Dim designer As FormOMRDesigner = TryCast(form, FormOMRDesigner)

            If designer IsNot Nothing AndAlso Not designer.IsDisposed Then
                _gradingPackageDesigner = designer
                _server.GradingPackageJsonProvider = AddressOf ResolveCurrentGradingPackageJson
                Return
            End If
        Next

        _gradingPackageDesigner = Nothing
        _server.GradingPackageJsonProvider = AddressOf ResolveCurrentGradingPackageJson
    End Sub

    Private Function ResolveCurrentGradingPackageJson() As String
        ' The field is read once into a local, so the checks and the call use the same designer.
        Dim designer As FormOMRDesigner = _gradingPackageDesigner

        ' With no designer, or one that is disposed or closing, an empty string is returned
        ' instead of a package.
        If designer Is Nothing OrElse designer.IsDisposed OrElse designer.Disposing Then
            Return String.Empty
        End If

        Return designer.BuildCurrentMobileGradingPackageJson()
    End Function

    ''' <summary>
    ''' Passes the raw result JSON straight to the repository and hands its string result back to
    ''' the server unchanged.
    ''' </summary>
    Private Function SaveIncomingGradingResultJson(rawJson As String) As String
        Return OMRMobileGradingResultRepository.SaveIncomingResultJson(rawJson)
    End Function


    Private Sub ButtonStopServer_Click(sender As Object, e As EventArgs)
        ' Each command button refreshes immediately rather than waiting for a StateChanged event.
        _server.Stop()
        RefreshServerUi()
    End Sub

    Private Sub ButtonDisconnectDevice_Click(sender As Object, e As EventArgs)
        _server.DisconnectCurrentDevice()
        RefreshServerUi()
    End Sub

    Private Sub ButtonNewPin_Click(sender As Object, e As EventArgs)
        _server.RegeneratePin()
        RefreshServerUi()
    End Sub

    ''' <summary>
    ''' Only the exact text RequirePin=True, ignoring case and surrounding whitespace, means True. A
    ''' missing file, any other content, or an IO or access error gives False. Other exception types
    ''' propagate to the constructor.
    ''' </summary>
    Private Shared Function LoadRequirePinPreference() As Boolean
        Try
            Dim path As String = OMRUserStorage.IniPath("local_grading_pin_required.ini")

            If File.Exists(path) Then
                Return String.Equals(File.ReadAllText(path).Trim(), "RequirePin=True", StringComparison.OrdinalIgnoreCase)
            End If
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Writes a .tmp file first, then swaps it in with File.Replace, or File.Move when no file
    ''' exists yet, so a failed write leaves the old preference intact. The Finally removes any
    ''' leftover temp file, and exceptions still reach the caller.
    ''' </summary>
    Private Shared Sub SaveRequirePinPreference(requirePin As Boolean)
        Dim path As String = OMRUserStorage.IniPath("local_grading_pin_required.ini")
        Directory.CreateDirectory(OMRUserStorage.IniFolder)

        Dim tempPath As String = path & ".tmp"
        Try
            File.WriteAllText(tempPath, If(requirePin, "RequirePin=True", "RequirePin=False"))
            If File.Exists(path) Then File.Replace(tempPath, path, Nothing) Else File.Move(tempPath, path)
        Finally
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Saves first and changes the server setting only after the file write succeeds.
    ''' </summary>
    Private Sub CheckBoxRequirePin_CheckedChanged(sender As Object, e As EventArgs)
        Dim requirePin As Boolean = CheckBoxRequirePin.Checked

        Try
            SaveRequirePinPreference(requirePin)
        Catch ex As Exception
            ' The handler is detached while the checkbox is reverted to the server's current
            ' value. Otherwise the revert would fire this handler and attempt another save.
            RemoveHandler CheckBoxRequirePin.CheckedChanged, AddressOf CheckBoxRequirePin_CheckedChanged
            CheckBoxRequirePin.Checked = _server.RequirePinForAutomaticPairing
            AddHandler CheckBoxRequirePin.CheckedChanged, AddressOf CheckBoxRequirePin_CheckedChanged
            MessageBox.Show(Me, ex.Message, "PIN setting could not be saved", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        _server.RequirePinForAutomaticPairing = requirePin
        RefreshServerUi()
    End Sub

    Private Sub ButtonCopyAddress_Click(sender As Object, e As EventArgs)
        ' Nothing happens while the server has no address. Clipboard errors become a warning
        ' instead of escaping the click handler.
        Dim address As String = _server.ServerAddress

        If Not String.IsNullOrWhiteSpace(address) Then
            Try
                Clipboard.SetText(address)
                AddLogLine(OMRLanguageBridge.T("FormLocalGradingServer.ServerAddressCopied", "Server address copied to the clipboard."))
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, OMRLanguageBridge.T("FormLocalGradingServer.ClipboardTitle", "Clipboard"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs)
        ' In background mode the button only hides the window, so the server keeps running.
        If _backgroundHostMode Then
            Hide()
        Else
            Close()
        End If
    End Sub

    Private Sub Server_StateChanged(sender As Object, e As EventArgs)
        ' May be raised on a listener thread, so it goes through the marshalling wrapper.
        SafeRefreshServerUi()
    End Sub

    Private Sub Server_LogMessage(message As String)
        SafeAddLogLine(TranslateServerLogMessage(message))
    End Sub

    ''' <summary>
    ''' Maps the server's fixed English log texts to localized ones: four exact messages, three
    ''' started or device messages with a variable tail, and three error prefixes. Unmatched text is
    ''' returned unchanged, and a null message is treated as empty.
    ''' </summary>
    Private Function TranslateServerLogMessage(message As String) As String
        Dim text As String = If(message, String.Empty)

        Select Case text
            Case "Server stopped."
                Return OMRLanguageBridge.T("FormLocalGradingServer.LogServerStopped", "Server stopped.")

            Case "A new temporary pairing PIN was generated."
                Return OMRLanguageBridge.T("FormLocalGradingServer.LogNewPinGenerated", "A new temporary pairing PIN was generated.")

            Case "The temporary pairing PIN expired and was renewed."
                Return OMRLanguageBridge.T("FormLocalGradingServer.LogPinExpiredRenewed", "The temporary pairing PIN expired and was renewed.")

            Case "Mobile device disconnected and its session token was revoked."
                Return OMRLanguageBridge.T("FormLocalGradingServer.LogMobileDisconnected", "Mobile device disconnected and its session token was revoked.")
        End Select

        ' Either known suffix is removed and replaced by one localized note. For example, "Server
        ' started on X (Private LAN only; automatic discovery enabled when available)." becomes
        ' the localized prefix, then X, then " (Private LAN only).". A text with neither suffix
        ' keeps its whole tail as X.
        If text.StartsWith("Server started on ", StringComparison.Ordinal) Then
            Dim endpoint As String = text.Substring("Server started on ".Length)

            If endpoint.EndsWith(" (Private LAN only; automatic discovery enabled when available).", StringComparison.Ordinal) Then
                endpoint = endpoint.Substring(0, endpoint.Length - " (Private LAN only; automatic discovery enabled when available).".Length)
            ElseIf endpoint.EndsWith(" (Private LAN only).", StringComparison.Ordinal) Then
                endpoint = endpoint.Substring(0, endpoint.Length - " (Private LAN only).".Length)
            End If

            Return OMRLanguageBridge.T("FormLocalGradingServer.LogServerStartedPrefix", "Server started on ") &
                   endpoint &
                   " (" & OMRLanguageBridge.T("FormLocalGradingServer.NetworkPrivateLanOnly", "Private LAN only") & ")."
        End If

        If text.StartsWith("Automatically connected mobile device: ", StringComparison.Ordinal) Then
            Return OMRLanguageBridge.T("FormLocalGradingServer.LogAutomaticDevicePrefix", "Automatically connected mobile device: ") &
                   text.Substring("Automatically connected mobile device: ".Length)
        End If

        If text.StartsWith("Authenticated mobile device: ", StringComparison.Ordinal) Then
            Return OMRLanguageBridge.T("FormLocalGradingServer.LogAuthenticatedDevicePrefix", "Authenticated mobile device: ") &
                   text.Substring("Authenticated mobile device: ".Length)
        End If

        ' Parallel arrays: the prefix at each index is translated with the key at the same index,
        ' and the error detail after the prefix is kept as is.
        Dim prefixes As String() = New String() {"Listener error: ", "Server error: ", "Request error: "}
        Dim keys As String() = New String() {
            "FormLocalGradingServer.LogListenerErrorPrefix",
            "FormLocalGradingServer.LogServerErrorPrefix",
            "FormLocalGradingServer.LogRequestErrorPrefix"
        }

        For index As Integer = 0 To prefixes.Length - 1
            If text.StartsWith(prefixes(index), StringComparison.Ordinal) Then
                Return OMRLanguageBridge.T(keys(index), prefixes(index)) &
                       text.Substring(prefixes(index).Length)
            End If
        Next

        Return text
    End Function

    Private Sub UiTimer_Tick(sender As Object, e As EventArgs)
        ' Asks for renewal only when the PIN has an expiry, the server is running, no device is
        ' paired, and the countdown has reached zero or below.
        If _server.PinHasExpiry Then
            If _server.IsRunning AndAlso Not _server.HasAuthenticatedDevice AndAlso _server.PinSecondsRemaining <= 0 Then
                _server.RefreshPinIfExpired()
            End If
        End If

        ' The tick updates only the icon and countdown; other labels change only through
        ' RefreshServerUi calls.
        RefreshGradingModeIcon()
        RefreshPinCountdownOnly()
    End Sub

    Private Sub SafeRefreshServerUi()
        ' Once the form is disposed or disposing, late events from the server are dropped.
        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            Try
                ' BeginInvoke queues the refresh on the UI thread without waiting. Failures, such
                ' as the handle disappearing between the check and the call, are swallowed so they
                ' do not reach the server's thread.
                BeginInvoke(New Action(AddressOf RefreshServerUi))
            Catch
            End Try
        Else
            RefreshServerUi()
        End If
    End Sub

    Private Sub RefreshServerUi()
        Dim running As Boolean = _server.IsRunning
        Dim hasPairedDevice As Boolean = _server.HasAuthenticatedDevice

        ' A paired device is checked first, so it shows as Mobile Connected ahead of the plain
        ' running state.
        If hasPairedDevice Then
            LabelServerStatusValue.Text = OMRLanguageBridge.T("FormLocalGradingServer.StatusMobileConnected", "Mobile Connected")
            LabelServerStatusValue.ForeColor = RunningColor
            ' The font is replaced only when it is not already bold, which avoids creating a new
            ' Font on every refresh.
            If Not LabelServerStatusValue.Font.Bold Then LabelServerStatusValue.Font = New Font(Font, FontStyle.Bold)
        ElseIf running Then
            LabelServerStatusValue.Text = OMRLanguageBridge.T("FormLocalGradingServer.StatusRunningWaitingForMobile", "Running - Waiting for Mobile")
            LabelServerStatusValue.ForeColor = RunningColor
            If Not LabelServerStatusValue.Font.Bold Then LabelServerStatusValue.Font = New Font(Font, FontStyle.Bold)
        Else
            LabelServerStatusValue.Text = OMRLanguageBridge.T("FormLocalGradingServer.StatusStopped", "Stopped")
            LabelServerStatusValue.ForeColor = StoppedColor
            If Not LabelServerStatusValue.Font.Bold Then LabelServerStatusValue.Font = New Font(Font, FontStyle.Bold)
        End If

        LabelNetworkValue.Text = If(running, OMRLanguageBridge.T("FormLocalGradingServer.NetworkPrivateLanOnly", "Private LAN only"), OMRLanguageBridge.T("FormLocalGradingServer.NetworkNotListening", "Not listening"))

        LabelLocalIpValue.Text = If(String.IsNullOrWhiteSpace(_server.LocalAddress), "-", _server.LocalAddress)
        LabelServerAddressValue.Text = If(String.IsNullOrWhiteSpace(_server.ServerAddress), "-", _server.ServerAddress)

        Dim currentPin As String = _server.CurrentPin
        ' An empty PIN shows PAIRED when a device is authenticated and dashes otherwise; a
        ' non-empty PIN is shown as is.
        LabelPairingPinValue.Text = If(String.IsNullOrWhiteSpace(currentPin), If(hasPairedDevice, OMRLanguageBridge.T("FormLocalGradingServer.Paired", "PAIRED"), "------"), currentPin)
        LabelPairingPinValue.ForeColor = If(hasPairedDevice, RunningColor, AccentColor)

        If hasPairedDevice Then
            Dim deviceDisplay As String = _server.ConnectedDeviceName

            ' When the device address is known, it is appended in brackets after the name.
            If Not String.IsNullOrWhiteSpace(_server.ConnectedDeviceAddress) Then
                deviceDisplay &= "  [" & _server.ConnectedDeviceAddress & "]"
            End If

            LabelConnectedDeviceValue.Text = deviceDisplay
        Else
            LabelConnectedDeviceValue.Text = OMRLanguageBridge.T("FormLocalGradingServer.NoAuthenticatedMobileDevice", "No authenticated mobile device")
        End If

        ' Port and Start are locked while running. Disconnect needs a running server with a paired
        ' device, New PIN a running server with no paired device, and Copy a running server with a
        ' non-blank address.
        NumericServerPort.Enabled = Not running
        ButtonStartServer.Enabled = Not running
        ButtonStopServer.Enabled = running
        ButtonDisconnectDevice.Enabled = If(running, hasPairedDevice, False)
        ButtonNewPin.Enabled = running AndAlso Not hasPairedDevice
        ButtonCopyAddress.Enabled = running AndAlso Not String.IsNullOrWhiteSpace(_server.ServerAddress)

        RefreshGradingModeIcon()
        RefreshPinCountdownOnly()
    End Sub

    ''' <summary>
    ''' The first matching case wins: paired device, stopped server, PIN without expiry, and finally
    ''' a live countdown.
    ''' </summary>
    Private Sub RefreshPinCountdownOnly()
        If _server.HasAuthenticatedDevice Then
            LabelPinExpiryValue.Text = OMRLanguageBridge.T("FormLocalGradingServer.PinConsumed", "PIN consumed. The authenticated device is using a temporary session token.")
            Return
        End If

        If Not _server.IsRunning Then
            LabelPinExpiryValue.Text = OMRLanguageBridge.T("FormLocalGradingServer.PinGenerated", "PIN is generated when the server starts.")
            Return
        End If

        If Not _server.PinHasExpiry Then
            LabelPinExpiryValue.Text = "PIN remains active until pairing or New PIN."
            Return
        End If

        Dim secondsRemaining As Integer = _server.PinSecondsRemaining
        ' Integer division and Mod split the seconds into minutes and seconds; for example, 125
        ' gives 2 and 5, shown as 02:05.
        Dim minutes As Integer = secondsRemaining \ 60
        Dim seconds As Integer = secondsRemaining Mod 60

        LabelPinExpiryValue.Text = String.Format(OMRLanguageBridge.T("FormLocalGradingServer.PinExpiresIn", "PIN expires in {0}:{1}"), minutes.ToString("00"), seconds.ToString("00"))
    End Sub

    ''' <summary>
    ''' Same marshalling as SafeRefreshServerUi, with the message passed as the invoke argument.
    ''' </summary>
    Private Sub SafeAddLogLine(message As String)
        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            Try
                BeginInvoke(New Action(Of String)(AddressOf AddLogLine), message)
            Catch
            End Try
        Else
            AddLogLine(message)
        End If
    End Sub

    Private Sub AddLogLine(message As String)
        ' Each line is prefixed with the local time as HH:mm:ss.
        Dim line As String = DateTime.Now.ToString("HH:mm:ss") & "  " & If(message, String.Empty)
        ListBoxServerLog.Items.Add(line)

        ' Each add removes at most one oldest line, keeping the list at 500 entries. The list then
        ' scrolls so the newest line is visible.
        If ListBoxServerLog.Items.Count > 500 Then ListBoxServerLog.Items.RemoveAt(0)
        If ListBoxServerLog.Items.Count > 0 Then ListBoxServerLog.TopIndex = ListBoxServerLog.Items.Count - 1
    End Sub

    Private Sub FormLocalGradingServer_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' In background mode, unless ShutdownBackgroundHost allowed it, the close is cancelled and
        ' the form is hidden so the server keeps running.
        If _backgroundHostMode AndAlso Not _allowBackgroundHostClose Then
            e.Cancel = True
            Hide()
            Return
        End If

        _uiTimer.Stop()
        RemoveHandler PanelHeader.Resize, AddressOf RepositionGradingModeIcon
        ' The picture box drops its image before the bitmaps are disposed, so it no longer
        ' references one that is about to be freed.
        PictureBoxGradingMode.Image = Nothing

        If _singleGradingModeImage IsNot Nothing Then
            _singleGradingModeImage.Dispose()
            _singleGradingModeImage = Nothing
        End If

        If _multiGradingModeImage IsNot Nothing Then
            _multiGradingModeImage.Dispose()
            _multiGradingModeImage = Nothing
        End If

        RemoveHandler Shown, AddressOf FormLocalGradingServer_Shown
        RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRLanguageBridge_LanguageChanged
        RemoveHandler _server.StateChanged, AddressOf Server_StateChanged
        RemoveHandler _server.LogMessage, AddressOf Server_LogMessage
        ' Clearing the provider and the designer reference cuts the link to the designer before
        ' the server is disposed.
        _server.GradingPackageJsonProvider = Nothing
        _gradingPackageDesigner = Nothing
        _server.Dispose()
    End Sub
#End Region


    ''' <summary>
    ''' Background start on behalf of a designer: marks the form as a background host, adopts the
    ''' designer as Owner, attaches the package provider, and starts the server on the selected port
    ''' unless it is already running.
    ''' </summary>
    Public Async Function StartServerInBackgroundAsync(ownerDesigner As FormOMRDesigner) As Task
        _backgroundHostMode = True
        ' The hidden window needs a handle so that InvokeRequired marshals listener-thread
        ' refreshes and log lines to the UI thread.
        If Not IsHandleCreated Then CreateHandle()

        If ownerDesigner IsNot Nothing AndAlso Not ownerDesigner.IsDisposed Then Owner = ownerDesigner

        AttachCurrentDesignerGradingPackageProvider()

        ' An already running server is left alone; only the UI is refreshed.
        If _server.IsRunning Then
            RefreshServerUi()
            Return
        End If

        Try
            Await _server.StartAsync(Convert.ToInt32(NumericServerPort.Value))
        Catch ex As Exception
            ' A failed start is logged rather than shown in a message box, because the window may
            ' be hidden.
            AddLogLine("Automatic server start failed: " & ex.Message)
        End Try

        RefreshServerUi()
    End Function

    Private Async Sub ButtonStartServer_Click(sender As Object, e As EventArgs)
        ' Start is disabled at once, so a second click cannot begin another start while StartAsync
        ' is pending. The Finally refresh restores all button states from the server's real state,
        ' whether the start succeeded or failed.
        ButtonStartServer.Enabled = False

        Try
            ' The provider is attached before starting, so package requests use the currently open
            ' designer.
            AttachCurrentDesignerGradingPackageProvider()
            Await _server.StartAsync(Convert.ToInt32(NumericServerPort.Value))
        Catch ex As Exception
            MessageBox.Show(
                Me,
                OMRLanguageBridge.T("FormLocalGradingServer.StartError", "The local grading server could not start.") & Environment.NewLine &
                Environment.NewLine &
                ex.Message & Environment.NewLine &
                Environment.NewLine &
                OMRLanguageBridge.T("FormLocalGradingServer.StartErrorHint", "Make sure the computer is connected to the same private Wi-Fi/LAN as the mobile device and that the selected port is free."),
                OMRLanguageBridge.T("FormLocalGradingServer.Text", "Local Grading Server"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )
        Finally
            RefreshServerUi()
        End Try
    End Sub
End Class
