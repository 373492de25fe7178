' Builds the Mobile App tab of the preferences form in code and wires part of the subscription
' panel. The mobile tab is created once: it loads a QR bitmap from the Icons folder, paints it
' scaled and centred, and fills every label through MobileTranslation, which switches between
' English and Arabic fallbacks and alignment. The download button opens a fixed HTTPS address in
' the system browser. The subscription part hooks sign-in buttons and lease-client events exactly
' once, adds test buttons and a billing-period row, and opens a scenario preview dialog that
' changes no real license state.
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public Class FormProgramPreferences
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs only while TabPage3 is still empty, so designer content is never replaced and the tab
    ''' is never built twice. Button3 must exist because RefreshMobileTabLanguage writes its text.
    ''' </summary>
    Private Sub InitializeMobileTab()
        If _mobileTabInitialized OrElse TabPage3 Is Nothing OrElse Button3 Is Nothing OrElse TabPage3.Controls.Count <> 0 Then Return

        ' The outer panel scrolls, so the fixed-height grid inside stays usable when the tab is
        ' smaller than 328 pixels.
        Dim host As New Panel() With {
            .Name = "PanelMobileAppScrollHost",
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White
        }

        Dim layout As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelMobileApp",
            .Dock = DockStyle.Top,
            .Height = 328,
            .ColumnCount = 2,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(16, 10, 16, 12),
            .BackColor = Color.White
        }
        ' Columns split 39/61: the QR block on the left, the text and buttons on the right. Row 0
        ' is a fixed 52-pixel title row and row 1 takes the rest.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 39.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 61.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        _mobileTitle = CreateMobileLabel("LabelMobileAppTitle", 15.5F, True)
        _mobileTitle.ForeColor = Color.FromArgb(35, 48, 67)
        layout.Controls.Add(_mobileTitle, 0, 0)
        ' The title spans both columns so it sits above the QR and details blocks.
        layout.SetColumnSpan(_mobileTitle, 2)

        Dim qrLayout As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelMobileQr",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0, 0, 12, 0),
            .BackColor = Color.White
        }
        qrLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The QR image gets 86% of the left block's height and the caption beneath it gets 14%.
        qrLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 86.0F))
        qrLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 14.0F))
        _mobileQrPanel = New Panel() With {
            .Name = "PanelMobileDownloadQR",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = Color.White
        }
        AddHandler _mobileQrPanel.Paint, AddressOf MobileQrPanel_Paint
        ' A panel does not repaint itself on resize by default, so without this the QR would keep
        ' its old size and position.
        AddHandler _mobileQrPanel.Resize, Sub(sender As Object, args As EventArgs) _mobileQrPanel.Invalidate()
        ' Loaded before the panel is first shown, so the first paint already sees the image or its
        ' absence.
        LoadMobileQrImage()
        _mobileScanCaption = CreateMobileLabel("LabelMobileQrCaption", 9.0F, True)
        _mobileScanCaption.ForeColor = Color.FromArgb(90, 98, 111)
        _mobileScanCaption.TextAlign = ContentAlignment.MiddleCenter
        qrLayout.Controls.Add(_mobileQrPanel, 0, 0)
        qrLayout.Controls.Add(_mobileScanCaption, 0, 1)
        layout.Controls.Add(qrLayout, 0, 1)

        Dim details As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelMobileAppDetails",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Margin = New Padding(0),
            .BackColor = Color.White
        }
        details.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Fixed heights for subtitle, instructions and the two buttons; the last row takes
        ' whatever height remains, for the footer.
        details.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        details.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        details.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        details.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        details.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        _mobileSubtitle = CreateMobileLabel("LabelMobileAppSubtitle", 11.0F, True)
        _mobileSubtitle.ForeColor = Color.FromArgb(54, 66, 83)
        details.Controls.Add(_mobileSubtitle, 0, 0)

        _mobileInstructions = CreateMobileLabel("LabelMobileAppInstructions", 9.0F, False)
        _mobileInstructions.ForeColor = Color.FromArgb(82, 90, 104)
        details.Controls.Add(_mobileInstructions, 0, 1)

        _mobileDownloadButton = New Button() With {
            .Name = "ButtonOpenMobileDownloadLink",
            .Dock = DockStyle.Left,
            .Width = 230,
            .Margin = New Padding(0, 3, 0, 6),
            .UseVisualStyleBackColor = True
        }
        AddHandler _mobileDownloadButton.Click, AddressOf MobileDownloadButton_Click
        details.Controls.Add(_mobileDownloadButton, 0, 2)

        ' Built disabled with no click handler, so it only shows text.
        _mobileGooglePlayButton = New Button() With {
            .Name = "ButtonOpenMobileGooglePlay",
            .Dock = DockStyle.Left,
            .Width = 230,
            .Margin = New Padding(0, 3, 0, 6),
            .Enabled = False,
            .UseVisualStyleBackColor = True
        }
        details.Controls.Add(_mobileGooglePlayButton, 0, 3)

        _mobileFooter = CreateMobileLabel("LabelMobileAppFooter", 8.5F, False)
        _mobileFooter.ForeColor = Color.Gray
        details.Controls.Add(_mobileFooter, 0, 4)
        layout.Controls.Add(details, 1, 1)

        host.Controls.Add(layout)
        TabPage3.Controls.Add(host)
        ' Must be set before the refresh call, which returns early while this flag is False.
        _mobileTabInitialized = True
        RefreshMobileTabLanguage()
    End Sub

    ''' <summary>
    ''' Every mobile label fills its cell and does not auto-size, so the grid rows decide its size
    ''' and long text wraps inside the cell.
    ''' </summary>
    Private Shared Function CreateMobileLabel(name As String, size As Single, bold As Boolean) As Label
        Return New Label() With {
            .Name = name,
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .AutoEllipsis = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(2, 1, 2, 1),
            .BackColor = Color.Transparent,
            .Font = New Font("Segoe UI", size, If(bold, FontStyle.Bold, FontStyle.Regular))
        }
    End Function

    ''' <summary>
    ''' Leaves _mobileQrImage as Nothing when the file is missing or unreadable, and the paint
    ''' handler then draws a text placeholder instead.
    ''' </summary>
    Private Sub LoadMobileQrImage()
        Dim qrPath As String = Path.Combine(Application.StartupPath, "Icons", MobileAppQrImageFileName)
        Try
            If Not File.Exists(qrPath) Then Return
            ' The file is read into memory and copied into a new Bitmap because an image from
            ' Image.FromStream needs its stream kept open; the copy lets both streams close and
            ' leaves the file unlocked.
            Dim bytes As Byte() = File.ReadAllBytes(qrPath)
            Using stream As New MemoryStream(bytes)
                Using source As Image = Image.FromStream(stream)
                    _mobileQrImage = New Bitmap(source)
                End Using
            End Using
        Catch ex As Exception
            ' A missing or malformed QR asset must not stop the rest of the mobile tab from rendering.
        End Try
    End Sub

    ''' <summary>
    ''' Draws the QR as the largest square that fits the panel with a 4-pixel margin on each side,
    ''' centred in both directions.
    ''' </summary>
    Private Sub MobileQrPanel_Paint(sender As Object, e As PaintEventArgs)
        If _mobileQrImage Is Nothing Then
            Using fallbackFont As New Font("Segoe UI", 9.0F)
                TextRenderer.DrawText(e.Graphics, "QR image missing", fallbackFont, _mobileQrPanel.ClientRectangle, Color.DimGray, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            End Using
            Return
        End If

        Dim area As Rectangle = _mobileQrPanel.ClientRectangle
        ' For a 200x150 client area: side = Min(192, 142) = 142, x = (200 - 142) \ 2 = 29, y =
        ' (150 - 142) \ 2 = 4.
        Dim side As Integer = Math.Min(area.Width - 8, area.Height - 8)
        ' A panel 8 pixels or smaller in either direction draws nothing.
        If side <= 0 Then Return

        Dim x As Integer = area.Left + (area.Width - side) \ 2
        Dim y As Integer = area.Top + (area.Height - side) \ 2
        Dim drawRect As New Rectangle(x, y, side, side)
        ' Nearest-neighbour sampling with no smoothing keeps QR modules as hard-edged blocks when
        ' scaled, so a phone camera can still read them.
        e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
        ' Half pixel offset lines up source pixel centres with the target grid, so edge modules
        ' are not shifted or cut by half a pixel.
        e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
        e.Graphics.SmoothingMode = SmoothingMode.None
        e.Graphics.DrawImage(_mobileQrImage, drawRect, New Rectangle(0, 0, _mobileQrImage.Width, _mobileQrImage.Height), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Switches to the mobile tab and re-applies the texts, so a language picked in the combo box
    ''' but not yet saved shows at once.
    ''' </summary>
    Private Sub Button3_OpenMobileApp(sender As Object, e As EventArgs) Handles Button3.Click
        If TabControl1 Is Nothing OrElse TabPage3 Is Nothing Then Return
        TabControl1.SelectedTab = TabPage3
        RefreshMobileTabLanguage()
    End Sub

    Private Sub MobileDownloadButton_Click(sender As Object, e As EventArgs)
        Try
            ' A relative or malformed address throws here, and that lands in the same warning box
            ' as a non-HTTPS one.
            Dim destination As New Uri(MobileAppQrDestination, UriKind.Absolute)
            If destination.Scheme <> Uri.UriSchemeHttps Then Throw New InvalidOperationException("A secure HTTPS link is required.")
            ' On .NET 8, UseShellExecute defaults to False. It must be True so the URL is handed
            ' to the default browser instead of being started as a program. Mono's shell execute
            ' no longer hands a URL to the desktop, so on Unix xdg-open is given the address.
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                ' Any start failure, for example xdg-open not installed, is caught below and
                ' reported as a warning rather than raised.
                Process.Start(New ProcessStartInfo("xdg-open", destination.AbsoluteUri) With {.UseShellExecute = False})
            Else
                Process.Start(New ProcessStartInfo(destination.AbsoluteUri) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            MessageBox.Show(Me, MobileTranslation("MobileOpenError", "The download link could not be opened.", "The download link could not be opened."), MobileTranslation("MobileButton", "Mobile App", "Mobile App"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Re-applies every mobile text and alignment, so it can run whenever the language may have
    ''' changed. It does nothing before the tab is built.
    ''' </summary>
    Private Sub RefreshMobileTabLanguage()
        If Not _mobileTabInitialized Then Return

        ' Arabic labels align right; the QR caption keeps its centred alignment because it is not
        ' in the list below.
        Dim labelAlign As ContentAlignment = If(IsArabicMobileLanguage(), ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft)

        Button3.Text = MobileTranslation("MobileButton", "Mobile App", "Mobile App")
        TabPage3.Text = MobileTranslation("MobileTab", "Mobile App", "Mobile App")
        _mobileTitle.Text = MobileTranslation("MobileTitle", "Mobile App Download", "Mobile App Download")
        ' The subtitle is a fixed string and is not passed through translation.
        _mobileSubtitle.Text = "OMR Grader — Android"
        _mobileInstructions.Text = MobileTranslation("MobileInstructions", "Scan the QR code with your phone to open the app download link.", "Scan the QR code with your phone to open the app download link.")
        _mobileScanCaption.Text = MobileTranslation("MobileScan", "Scan to Download", "Scan to Download")
        _mobileDownloadButton.Text = MobileTranslation("MobileDownload", "Open Download Link", "Open Download Link")
        _mobileGooglePlayButton.Text = MobileTranslation("MobileGooglePlay", "Google Play (Coming soon)", "Google Play (Coming soon)")
        _mobileFooter.Text = MobileTranslation("MobileFooter", "Google Play will be enabled after the app is published.", "Google Play will be enabled after the app is published.")

        _mobileTitle.TextAlign = labelAlign
        _mobileSubtitle.TextAlign = labelAlign
        _mobileInstructions.TextAlign = labelAlign
        _mobileFooter.TextAlign = labelAlign
    End Sub

    ''' <summary>
    ''' The key is prefixed with the form name, and the fallback given to the bridge is picked by
    ''' the current language.
    ''' </summary>
    Private Function MobileTranslation(key As String, englishText As String, arabicText As String) As String
        Return OMRLanguageBridge.GetTranslation("FormProgramPreferences." & key, If(IsArabicMobileLanguage(), arabicText, englishText))
    End Function

    ''' <summary>
    ''' A selection in the language combo box overrides the saved code. "AR" or any "AR-" code
    ''' matches in any letter case, so "ar-SA" is Arabic while "ARB" is not.
    ''' </summary>
    Private Function IsArabicMobileLanguage() As Boolean
        Dim code As String = OMRLanguageBridge.GetSavedLanguageCode()
        If ComboBoxLanguage IsNot Nothing AndAlso ComboBoxLanguage.SelectedItem IsNot Nothing Then
            code = ComboBoxLanguage.SelectedItem.ToString()
        End If
        Return String.Equals(code, "AR", StringComparison.OrdinalIgnoreCase) OrElse
               code.StartsWith("AR-", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Releases the GDI+ bitmap when the form closes; clearing the field makes any later paint draw
    ''' the placeholder rather than touch a disposed image.
    ''' </summary>
    Private Sub MobileApp_ReleaseQrImage(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _mobileQrImage IsNot Nothing Then
            _mobileQrImage.Dispose()
            _mobileQrImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The flag is set before any handler is added, so a second call adds no duplicate click or
    ''' lease-client handlers, which would otherwise run once per subscription.
    ''' </summary>
    Private Sub SubscriptionWireAuthentication()
        If _subscriptionAuthWired Then Return

        _subscriptionAuthWired = True

        _subscriptionRememberMe.Enabled = True
        AddHandler _subscriptionActivateButton.Click, AddressOf SubscriptionSignIn_Click
        AddHandler _subscriptionRefreshButton.Click, AddressOf SubscriptionRefresh_Click
        AddHandler _subscriptionSignOutButton.Click, AddressOf SubscriptionSignOut_Click

        AddHandler OMRLicenseLeaseClient.AutomaticLeaseRenewed, AddressOf SubscriptionAutoRenewed
        AddHandler OMRLicenseLeaseClient.AutomaticSessionRefreshed, AddressOf SubscriptionAutoSessionRefreshed
        AddHandler OMRLicenseLeaseClient.AutomaticSessionExpired, AddressOf SubscriptionAutoSessionExpired
        ' The form's Disposed event is wired alongside the three lease-client subscriptions above.
        AddHandler Me.Disposed, AddressOf SubscriptionDetachAutoRenewalEvents

        _subscriptionRealPolicyButton = New Button() With {
            .Name = "ButtonSubscriptionRealPolicy",
            .Size = New Size(178, 42),
            .Margin = New Padding(2, 1, 7, 5),
            .UseVisualStyleBackColor = True
        }
        AddHandler _subscriptionRealPolicyButton.Click, AddressOf SubscriptionRealPolicy_Click
        _subscriptionActions.Controls.Add(_subscriptionRealPolicyButton)

        _subscriptionImportDeviceButton = New Button() With {.Name = "ButtonSubscriptionImportDevice", .Size = New Size(178, 42), .Margin = New Padding(2, 1, 7, 5), .UseVisualStyleBackColor = True}
        _subscriptionScenarioTestButton = New Button() With {.Name = "ButtonSubscriptionScenarioTest", .Size = New Size(178, 42), .Margin = New Padding(2, 1, 7, 5), .UseVisualStyleBackColor = True}
        _subscriptionInvalidLicenseTestsButton = New Button() With {.Name = "ButtonSubscriptionInvalidLicenseTests", .Size = New Size(178, 42), .Margin = New Padding(2, 1, 7, 5), .UseVisualStyleBackColor = True}
        _subscriptionReadOnlyPolicyButton = New Button() With {.Name = "ButtonSubscriptionReadOnlyPolicy", .Size = New Size(178, 42), .Margin = New Padding(2, 1, 7, 5), .UseVisualStyleBackColor = True}
        AddHandler _subscriptionImportDeviceButton.Click, AddressOf SubscriptionImportDevice_Click
        AddHandler _subscriptionScenarioTestButton.Click, AddressOf SubscriptionTestScenarios_Click
        AddHandler _subscriptionInvalidLicenseTestsButton.Click, AddressOf SubscriptionNegativeLicenseTests_Click
        AddHandler _subscriptionReadOnlyPolicyButton.Click, AddressOf SubscriptionReadOnlyPolicy_Click
        _subscriptionActions.Controls.AddRange({_subscriptionImportDeviceButton, _subscriptionScenarioTestButton,
                                                _subscriptionInvalidLicenseTestsButton, _subscriptionReadOnlyPolicyButton})

        ' Adds a billing-period row only when the account label sits in a TableLayoutPanel and the
        ' row has not been added already.
        Dim licenseLayout As TableLayoutPanel = TryCast(_subscriptionLicenseAccount.Parent, TableLayoutPanel)
        If licenseLayout IsNot Nothing AndAlso _subscriptionBillingPeriodLabel Is Nothing Then
            licenseLayout.SuspendLayout()

            ' The account label is taken to be in the last row; it moves down one row and the new
            ' label takes its old place. With 4 rows: accountRow = 3, RowCount becomes 5, the
            ' account label moves to row 4 and the billing label goes into row 3.
            Dim accountRow As Integer = licenseLayout.RowCount - 1
            licenseLayout.RowCount += 1
            licenseLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
            licenseLayout.SetRow(_subscriptionLicenseAccount, accountRow + 1)

            ' Copies font, margin and alignment from the plan label so the new row matches the
            ' existing ones.
            _subscriptionBillingPeriodLabel = New Label() With {
                .Name = "LabelSubscriptionBillingPeriod",
                .Dock = DockStyle.Fill,
                .AutoEllipsis = True,
                .Font = _subscriptionLicensePlan.Font,
                .Margin = _subscriptionLicensePlan.Margin,
                .TextAlign = _subscriptionLicensePlan.TextAlign
            }

            licenseLayout.Controls.Add(_subscriptionBillingPeriodLabel, 0, accountRow)
            licenseLayout.ResumeLayout(True)
        End If

        ' The action panel now holds five more buttons, so it scrolls when they overflow.
        _subscriptionActions.AutoScroll = True

        _subscriptionActivateButton.Enabled = True

        ' The UI is drawn with the current state before a remembered session is restored.
        SubscriptionRenderAuthenticationState()
        SubscriptionRestoreRememberedSession()
    End Sub

    ''' <summary>
    ''' Ignored while another subscription operation is busy. Cancelling the question or the file
    ''' picker returns without changing the notice.
    ''' </summary>
    Private Sub SubscriptionImportDevice_Click(sender As Object, e As EventArgs)
        If _subscriptionBusy Then Return
        If MessageBox.Show(SubscriptionText("Import the ID for an ALREADY registered device? This does not register a new device with the licensing server.", "Do you want to import a previously registered device ID? This does not register a new device on the licensing server."), SubscriptionText("Import registered device", "Import registered device"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        Using picker As New OpenFileDialog() With {
            .Title = SubscriptionText("Select registered device ID file", "Select registered device ID file"),
            .Filter = "Device ID files (*.txt)|*.txt",
            .CheckFileExists = True,
            .Multiselect = False
        }
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Any exception from the import is swallowed and shown only as the failure notice;
                ' the state is redrawn in both cases so the notice appears.
                OMRLicenseLeaseClient.ImportExistingTestDevice(picker.FileName)
                _subscriptionNotice = SubscriptionText("Registered device ID imported securely. Click Refresh status to request a signed lease.", "Registered device ID imported securely. Click Refresh Status to request a signed license.")
            Catch
                _subscriptionNotice = SubscriptionText("Unable to import the registered device ID.", "Unable to import the registered device ID.")
            End Try
            SubscriptionRenderAuthenticationState()
        End Using
    End Sub

    ''' <summary>
    ''' Opens a modal preview that only shows text for each chosen scenario; nothing here calls the
    ''' license client.
    ''' </summary>
    Private Sub SubscriptionTestScenarios_Click(sender As Object, e As EventArgs)
        If _subscriptionBusy Then Return

        ' The language is read once, so all dialog texts and right-to-left settings stay
        ' consistent while it is open.
        Dim arabic As Boolean = IsArabicSubscriptionLanguage()
        Dim s = Function(en As String, ar As String) If(arabic, ar, en)

        Using dialog As New Form() With {
            .Text = s("License expiration scenarios - TEST MODE", "License expiration scenarios - TEST MODE"),
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(780, 480),
            .MinimumSize = New Size(680, 440),
            .AutoScaleMode = AutoScaleMode.Font,
            .FormBorderStyle = FormBorderStyle.Sizable,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .RightToLeft = If(arabic, RightToLeft.Yes, RightToLeft.No)
        }
            ' Rows: title 55, scenario picker 64, message box takes the rest, test notice 76,
            ' close button 52 pixels.
            Dim rootLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16), .ColumnCount = 1, .RowCount = 5}
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 55.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 76.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))

            Dim titleLabel As New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .Font = New Font("Segoe UI", 13, FontStyle.Bold), .TextAlign = If(arabic, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft), .Text = s("Preview proposed subscription behavior (SIMULATION ONLY)", "Preview proposed subscription behavior (SIMULATION ONLY)")}
            rootLayout.Controls.Add(titleLabel, 0, 0)

            Dim scenarioComboBox As New ComboBox() With {.Dock = DockStyle.Top, .Height = 32, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 10), .RightToLeft = If(arabic, RightToLeft.Yes, RightToLeft.No)}
            scenarioComboBox.Items.AddRange(New Object() {
                s("1. Active subscription", "1. Active subscription"),
                s("2. Expired subscription", "2. Expired subscription"),
                s("3. Offline with valid cached lease", "3. Offline with valid cached lease"),
                s("4. Subscription renewed", "4. Subscription renewed")})
            rootLayout.Controls.Add(scenarioComboBox, 0, 1)

            Dim messageTextBox As New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .TabStop = False, .ScrollBars = ScrollBars.Vertical, .BackColor = SystemColors.Window, .Font = New Font("Segoe UI", 11), .RightToLeft = If(arabic, RightToLeft.Yes, RightToLeft.No)}
            rootLayout.Controls.Add(messageTextBox, 0, 2)

            Dim testNotice As New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .ForeColor = Color.DarkRed, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .TextAlign = If(arabic, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft), .Text = s("TEST ONLY: No actual license was expired, renewed or unlocked. This preview does not test server expiry or enforce a lock.", "TEST ONLY: No real license was expired, renewed, or activated. This preview does not test server-side subscription expiration or lock the application.")}
            rootLayout.Controls.Add(testNotice, 0, 3)

            Dim closeButton As New Button() With {.Text = s("Close preview", "Close preview"), .Dock = DockStyle.Right, .Width = 170, .DialogResult = DialogResult.OK}
            rootLayout.Controls.Add(closeButton, 0, 4)
            ' One button serves as both Accept and Cancel, so Enter and Esc both close the dialog.
            dialog.AcceptButton = closeButton
            dialog.CancelButton = closeButton
            dialog.Controls.Add(rootLayout)

            ' The lambda captures the combo box, text box and language selector, so it reads the
            ' current selection when it runs.
            AddHandler scenarioComboBox.SelectedIndexChanged, Sub(changedSender As Object, changedArgs As EventArgs)
                ' Indexes 1, 2 and 3 each have their own text; index 0 and anything else fall to
                ' Case Else.
                Select Case scenarioComboBox.SelectedIndex
                    Case 1
                        messageTextBox.Text = s("Even if the server lease has expired, the application continues working normally with the local grace period.", "The application keeps working with the local grace period even after the server lease expires.") & Environment.NewLine &
                            s("The cached QuickPaySaaS license is recognized and accepted.", "The cached QuickPaySaaS license is recognized locally.") & Environment.NewLine &
                            s("The test does not simulate instant server-side expiration or lockout.", "The test does not simulate instant server-side expiration or lockout.") & Environment.NewLine &
                            s("Note: this preview does not represent the actual production enforcement policy.", "Note: this preview does not represent the actual production enforcement policy.")
                    Case 2
                        messageTextBox.Text = s("The application continues working normally during the local grace period.", "The application continues working during the local grace period.") & Environment.NewLine &
                            s("The previous cached lease is accepted and cannot be tampered with using the clock.", "The previous cached license is accepted and cannot be tampered with by changing the clock.") & Environment.NewLine &
                            s("The test does not force an immediate server-side expiration.", "The test does not force an immediate server-side expiration.") & Environment.NewLine &
                            s("Note: this preview does not represent the actual production enforcement policy.", "Note: this preview does not represent the actual production enforcement policy.")
                    Case 3
                        messageTextBox.Text = s("It uses the local QuickPaySaaS license without requiring an online connection.", "It works with the local QuickPaySaaS license without an online connection.") & Environment.NewLine &
                            s("The cached tamper-proof lease is trusted and accepted.", "The cached signed license is trusted and accepted.") & Environment.NewLine &
                            s("The test does not simulate network failure or server-side expiration.", "The test does not simulate network failure or server-side expiration.") & Environment.NewLine &
                            s("Note: this preview does not represent the actual production enforcement policy.", "Note: this preview does not represent the actual production enforcement policy.")
                    Case Else
                        messageTextBox.Text = s("The application and local licensing remain active with the selected offline access window.", "The app and local license remain active with the selected offline validity window.") & Environment.NewLine &
                            s("If the internet is lost, the cached QuickPaySaaS license remains valid according to its grace period.", "If the internet is lost, the cached QuickPaySaaS license remains valid during its grace period.") & Environment.NewLine &
                            s("The test does not require or simulate completing a renewal payment.", "The test does not require or simulate completing a renewal payment.") & Environment.NewLine &
                            s("Note: this preview does not represent the actual production enforcement policy.", "Note: this preview does not represent the actual production enforcement policy.")
                End Select
            End Sub
            ' Set after the handler is attached; moving from the initial -1 to 0 raises
            ' SelectedIndexChanged, so the message box is filled before the dialog appears.
            scenarioComboBox.SelectedIndex = 0
            dialog.ShowDialog(Me)
        End Using
    End Sub

End Class
