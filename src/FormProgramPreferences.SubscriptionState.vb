' Drives the subscription and license side of the preferences form, and also sizes the form and
' fills its language list when it loads. Click handlers evaluate the local signed license, or a
' chosen simulated scenario, and show the result as read-only text. Background renewal and session
' events from OMRLicenseLeaseClient are moved onto the UI thread, update the stored token and
' notice, and then redraw the tab. The fields _subscriptionBusy, _subscriptionAccessToken and
' _subscriptionNotice are the shared state, and SubscriptionRenderAuthenticationState turns them
' into enabled buttons and label text. Every caller that changes that state here ends by calling
' the render method.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http

Partial Public Class FormProgramPreferences
    Inherits Form

    ''' <summary>
    ''' Shows the real local license verdict in a message box. The evaluation runs fresh on each
    ''' click, so the dialog reflects the ticket and clock at that moment, not the last render of
    ''' the tab.
    ''' </summary>
    Private Sub SubscriptionRealPolicy_Click(sender As Object, e As EventArgs)
        ' While a sign-in, refresh or other busy operation is running, the click is ignored rather
        ' than queued.
        If _subscriptionBusy Then
            Return
        End If

        Dim result As OMRLicensePolicyEvaluator.PolicyResult = OMRLicensePolicyEvaluator.EvaluateCurrent()

        Dim verdict As String = String.Empty
        Dim subscriberMessage As String = String.Empty
        ' Decisions map to verdict texts case by case. Any decision not named here, including ones
        ' added to the enum later, falls to the "no verified local license" wording.
        Select Case result.Decision
            Case OMRLicensePolicyEvaluator.LicenseDecision.ValidSignedLease
                verdict = SubscriptionText("VERIFIED AND VALID", "VERIFIED AND VALID")
                subscriberMessage = SubscriptionText("A commercial policy could permit licensed features until the signed lease expires.", "A commercial policy could permit licensed features until the signed lease expires.")
            Case OMRLicensePolicyEvaluator.LicenseDecision.ExpiredSignedLease
                verdict = SubscriptionText("AUTHENTIC BUT EXPIRED", "AUTHENTIC BUT EXPIRED")
                subscriberMessage = SubscriptionText("A new signed lease must be issued by the server after renewal. The expired lease grants no entitlement.", "A new signed lease must be issued by the server after renewal. The expired lease grants no entitlement.")
            Case OMRLicensePolicyEvaluator.LicenseDecision.NoRegisteredDevice
                verdict = SubscriptionText("NO LINKED DEVICE", "NO LINKED DEVICE")
                subscriberMessage = SubscriptionText("A registered device and a valid signed lease are required for future commercial authorization.", "A registered device and a valid signed lease are required for future commercial authorization.")
            Case Else
                verdict = SubscriptionText("NO VERIFIED LOCAL LICENSE", "NO VERIFIED LOCAL LICENSE")
                subscriberMessage = SubscriptionText("The local ticket is missing, invalid or bound to another device. It cannot grant entitlement.", "The local ticket is missing, invalid or bound to another device. It cannot grant entitlement.")
        End Select

        Dim leaseDetails As String = String.Empty
        ' Plan and dates are added only when the evaluator returned a lease, so an expired but
        ' authentic lease still shows them while a missing or invalid ticket shows none.
        If result.SignedLease IsNot Nothing Then
            leaseDetails = _
                Environment.NewLine & SubscriptionText("Plan: ", "Plan: ") & result.SignedLease.PlanCode & _
                Environment.NewLine & SubscriptionText("Issued (UTC): ", "Issued (UTC): ") & result.SignedLease.IssuedUtc.UtcDateTime.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) & _
                Environment.NewLine & SubscriptionText("Expires (UTC): ", "Expires (UTC): ") & result.SignedLease.ExpiresUtc.UtcDateTime.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
        End If

        ' CommercialEnforcementIsActive is read several times while the string is built, choosing
        ' between enforced wording and preview wording for the header, the authorization line and
        ' the protection line. The YES or NO answer comes only from WouldAuthorizeIfEnforced, so
        ' it is identical in both modes. Times use a fixed invariant pattern so the text reads the
        ' same under every regional setting.
        Dim message As String = _
            SubscriptionText(If(OMRLicenseOperationMonitor.CommercialEnforcementIsActive, "[VERIFIED LOCAL SIGNED LICENSE]", "[LOCAL SIGNED LICENSE - POLICY PREVIEW]"), If(OMRLicenseOperationMonitor.CommercialEnforcementIsActive, "[Verified signed local license]", "[Signed local license - policy preview]")) & Environment.NewLine & Environment.NewLine & _
            SubscriptionText("License verdict: ", "License verdict: ") & verdict & Environment.NewLine & _
            SubscriptionText("Checked (UTC): ", "Checked (UTC): ") & result.EvaluatedAtUtc.UtcDateTime.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) & _
            leaseDetails & Environment.NewLine & Environment.NewLine & _
            If(OMRLicenseOperationMonitor.CommercialEnforcementIsActive, _
                SubscriptionText("License valid for protected operations: ", "License valid for protected operations: "), _
                SubscriptionText("Would authorize if protection were enabled: ", "Would authorize if protection were enabled: ")) & _
                If(result.WouldAuthorizeIfEnforced, SubscriptionText("YES", "YES"), SubscriptionText("NO", "NO")) & Environment.NewLine & _
            If(OMRLicenseOperationMonitor.CommercialEnforcementIsActive, SubscriptionText("Commercial protection: ON (signed license required)", "Commercial protection: ON (signed license required)"), SubscriptionText("Commercial protection: OFF (acceptance build)", "Commercial protection: OFF (acceptance build)")) & Environment.NewLine & _
            SubscriptionText("Server subscription: NOT CHECKED by this local test", "Server subscription: NOT CHECKED by this local test") & Environment.NewLine & Environment.NewLine & _
            subscriberMessage

        MessageBox.Show(Me, message, SubscriptionText("Verified local license status", "Verified local license status"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Runs the lease client's negative test suite and shows its report text unchanged. It is
    ''' skipped while the tab is busy, as the other test buttons are.
    ''' </summary>
    Private Sub SubscriptionNegativeLicenseTests_Click(sender As Object, e As EventArgs)
        If _subscriptionBusy Then Return
        Dim report = OMRLicenseLeaseClient.RunNegativeLicenseSecurityTests()
        MessageBox.Show(Me, report, SubscriptionText("Invalid license security tests - TEST MODE", "Invalid license security tests - TEST MODE"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub


    ''' <summary>
    ''' Builds a modal dialog that shows a policy simulation report for one of five scenarios,
    ''' rebuilding the report each time a scenario is picked.
    ''' </summary>
    Private Sub SubscriptionReadOnlyPolicy_Click(sender As Object, e As EventArgs)
        If _subscriptionBusy Then
            Return
        End If

        ' The language is read once, so the mirroring and alignment of this dialog stay fixed
        ' while it is open, even if the language setting changes meanwhile.
        Dim arabic As Boolean = IsArabicSubscriptionLanguage()

        ' Using disposes the dialog and all its child controls and fonts once ShowDialog returns.
        Using dialog As New Form() With {
            .Text = SubscriptionText("License access policy - TEST MODE", "License access policy - TEST MODE"),
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(850, 605),
            .MinimumSize = New Size(740, 535),
            .AutoScaleMode = AutoScaleMode.Font,
            .FormBorderStyle = FormBorderStyle.Sizable,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .RightToLeft = If(arabic, RightToLeft.Yes, RightToLeft.No)
        }

            Dim layoutPanel As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(16),
                .ColumnCount = 1,
                .RowCount = 5
            }
            ' Five rows from top to bottom: 56 px heading, 48 px picker, the report filling all
            ' remaining height, 70 px warning note and 48 px button row. Only the report grows
            ' when the dialog is resized.
            With layoutPanel
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 70.0F))
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
            End With

            Dim heading As New Label() With {
                .Dock = DockStyle.Fill,
                .TextAlign = If(arabic, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft),
                .Font = New Font("Segoe UI", 12.5F, FontStyle.Bold),
                .Text = SubscriptionText("Verified expired license: FREE PREPARATION | Unactivated: BANK / STUDENTS / SUBJECTS", "Verified expired license: FREE PREPARATION | Unactivated: BANK / STUDENTS / SUBJECTS")
            }
            layoutPanel.Controls.Add(heading, 0, 0)

            Dim scenarioPicker As New ComboBox() With {
                .Dock = DockStyle.Fill,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 10.0F)
            }
            ' The list position is cast straight to LicenseExpirySimulationScenario in
            ' loadScenario, so these entries must stay in the same order as that enum's underlying
            ' values 0 to 4. Inserting or reordering an entry would make it run a different
            ' scenario.
            scenarioPicker.Items.AddRange({
                SubscriptionText("1. Current REAL local license", "1. Current REAL local license"),
                SubscriptionText("2. SIMULATED authentic but expired", "2. SIMULATED authentic but expired"),
                SubscriptionText("3. SIMULATED missing or invalid license", "3. SIMULATED missing or invalid license"),
                SubscriptionText("4. SIMULATED unlinked device", "4. SIMULATED unlinked device"),
                SubscriptionText("5. SIMULATED valid signed license", "5. SIMULATED valid signed license")
            })
            layoutPanel.Controls.Add(scenarioPicker, 0, 1)

            Dim report As New TextBox() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .Multiline = True,
                .ScrollBars = ScrollBars.Vertical,
                .BackColor = SystemColors.Window,
                .Font = New Font("Consolas", 10.0F),
                .RightToLeft = If(arabic, RightToLeft.Yes, RightToLeft.No)
            }
            layoutPanel.Controls.Add(report, 0, 2)

            Dim note As New Label() With {
                .Dock = DockStyle.Fill,
                .ForeColor = Color.DarkRed,
                .TextAlign = If(arabic, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft),
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .Text = SubscriptionText(
                    "TEST ONLY: Commercial enforcement remains OFF. Optional 5K DEBUG guards block instrumented commands ONLY when explicitly armed. Uninstrumented paths are not protected. No license or server change is made.",
                    "TEST ONLY: Commercial locking is disabled. The 5K guards run in Debug only after being manually enabled for linked operations. Some paths may remain unprotected. No license or server changes.")
            }
            layoutPanel.Controls.Add(note, 0, 3)

            ' The button row flows right to left in Arabic so the Close button sits on the
            ' reading-start side, matching the mirrored layout.
            Dim buttonRow As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = If(arabic, FlowDirection.RightToLeft, FlowDirection.LeftToRight),
                .WrapContents = False,
                .AutoScroll = True
            }
            Dim closeButton As New Button() With {
                .Width = 100,
                .Height = 38,
                .Text = SubscriptionText("Close", "Close"),
                .DialogResult = DialogResult.OK
            }
            buttonRow.Controls.Add(closeButton)
            layoutPanel.Controls.Add(buttonRow, 0, 4)

            ' Close is both the accept and the cancel button, so Enter and Escape each close the
            ' dialog with DialogResult.OK.
            dialog.AcceptButton = closeButton
            dialog.CancelButton = closeButton
            dialog.Controls.Add(layoutPanel)

            Dim loadScenario As Action =
                Sub()
                    ' A negative index, meaning nothing selected, falls back to scenario 0, the
                    ' real local license.
                    Dim selected As Integer = If(scenarioPicker.SelectedIndex < 0, 0, scenarioPicker.SelectedIndex)
                    report.Text = OMRLicenseLeaseClient.BuildParallelPolicySimulationReport(CType(selected, OMRLicenseLeaseClient.LicenseExpirySimulationScenario))
                End Sub

            ' The handler is attached before the first selection is made, so setting SelectedIndex
            ' below raises SelectedIndexChanged and fills the report before the dialog appears.
            ' Reversing these steps would open the dialog with an empty report.
            AddHandler scenarioPicker.SelectedIndexChanged,
                Sub(pickerSender As Object, pickerArgs As EventArgs)
                    loadScenario()
                End Sub

            scenarioPicker.SelectedIndex = 0
            dialog.ShowDialog(Me)
        End Using
    End Sub


    ''' <summary>
    ''' The three automatic handlers differ only in the flags they pass. A renewed lease passes
    ''' neither flag, a refreshed session passes the refresh flag, and an expired session passes the
    ''' expired flag, which takes priority over the refresh flag.
    ''' </summary>
    Private Sub SubscriptionAutoRenewed(sender As Object, e As EventArgs)
        SubscriptionInvokeAutoRenewalUpdate(False)
    End Sub

    Private Sub SubscriptionAutoSessionRefreshed(sender As Object, e As EventArgs)
        SubscriptionInvokeAutoRenewalUpdate(False, True)
    End Sub

    Private Sub SubscriptionAutoSessionExpired(sender As Object, e As EventArgs)
        SubscriptionInvokeAutoRenewalUpdate(True)
    End Sub

    ''' <summary>
    ''' These events may be raised off the UI thread, so this method marshals the update before any
    ''' control is touched.
    ''' </summary>
    Private Sub SubscriptionInvokeAutoRenewalUpdate(sessionExpired As Boolean, Optional sessionRefreshed As Boolean = False)
        ' BeginInvoke needs a window handle, so the update is dropped if the form was never shown
        ' or is being torn down.
        If Me.IsDisposed OrElse Me.Disposing OrElse Not Me.IsHandleCreated Then
            Return
        End If

        Try
            ' BeginInvoke queues the call and returns without waiting, so the background renewal
            ' is not blocked by the UI thread.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() SubscriptionApplyAutoRenewalUpdate(sessionExpired, sessionRefreshed)))
            Else
                SubscriptionApplyAutoRenewalUpdate(sessionExpired, sessionRefreshed)
            End If
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Applies a renewal event on the UI thread. Its effects are clearing the session, updating the
    ''' token and notice, and re-rendering.
    ''' </summary>
    Private Sub SubscriptionApplyAutoRenewalUpdate(sessionExpired As Boolean, sessionRefreshed As Boolean)
        ' This is checked again because a queued BeginInvoke can run after the form has started
        ' disposing.
        If Me.IsDisposed OrElse Me.Disposing Then
            Return
        End If

        ' An expired session clears every piece of sign-in state. The notice tells the user that a
        ' cached lease keeps working until its own expiry.
        If sessionExpired Then
            SubscriptionForgetCurrentSession()
            _subscriptionNotice = SubscriptionText("Website session expired; sign in to renew again. The cached lease remains valid until expiry.", "Website session expired; sign in to renew again. The cached lease remains valid until expiry.")
        ElseIf Not String.IsNullOrWhiteSpace(_subscriptionAccessToken) Then
            _subscriptionAccessToken = OMRSubscriptionAuthClient.PeekCurrentAccessToken()
            _subscriptionNotice = If(sessionRefreshed,
                                  SubscriptionText("Website session refreshed securely.", "Website session refreshed securely."),
                                  SubscriptionText("Signed offline license renewed automatically.", "Signed offline license renewed automatically.")
            )
        End If

        SubscriptionRenderAuthenticationState()
    End Sub

    ''' <summary>
    ''' Removes this form's handlers from the three lease client events. They are reached through
    ''' the type rather than an instance, so without this step the handlers would keep receiving
    ''' events after the form is gone. The (sender, e) signature lets it be attached to any standard
    ''' EventHandler event.
    ''' </summary>
    Private Sub SubscriptionDetachAutoRenewalEvents(sender As Object, e As EventArgs)
        RemoveHandler OMRLicenseLeaseClient.AutomaticLeaseRenewed, AddressOf SubscriptionAutoRenewed
        RemoveHandler OMRLicenseLeaseClient.AutomaticSessionRefreshed, AddressOf SubscriptionAutoSessionRefreshed
        RemoveHandler OMRLicenseLeaseClient.AutomaticSessionExpired, AddressOf SubscriptionAutoSessionExpired
    End Sub

    ''' <summary>
    ''' Ends the current session locally. Automatic renewal is stopped first, so no renewal event
    ''' can restore a token after the fields are cleared. The remembered token is removed as well,
    ''' so the next start will not sign in again on its own.
    ''' </summary>
    Private Sub SubscriptionForgetCurrentSession()
        OMRLicenseLeaseClient.StopAutomaticRenewal()
        _subscriptionAccessToken = String.Empty
        _subscriptionSignedInAccount = String.Empty
        _subscriptionAccountEmail = String.Empty
        _subscriptionRememberMe.Checked = False
        OMRSubscriptionAuthClient.ClearRememberedToken()
    End Sub

    ''' <summary>
    ''' The only setter of the busy flag here. It re-renders straight away so buttons and inputs are
    ''' disabled or re-enabled together with the flag.
    ''' </summary>
    Private Sub SubscriptionSetBusy(value As Boolean)
        _subscriptionBusy = value
        SubscriptionRenderAuthenticationState()
    End Sub

    ''' <summary>
    ''' Prefers the email and falls back to the username when the email is blank. The username is
    ''' returned as is, even if it is also blank.
    ''' </summary>
    Private Function SubscriptionAccountName(account As OMRSubscriptionAuthClient.Account) As String
        If Not String.IsNullOrWhiteSpace(account.Email) Then Return account.Email
        Return account.Username
    End Function

    ''' <summary>
    ''' Picks the Arabic text when the subscription language is Arabic, and the English text
    ''' otherwise. The language is checked on every call, not cached.
    ''' </summary>
    Private Function SubscriptionText(english As String, arabic As String) As String
        Return If(IsArabicSubscriptionLanguage(), arabic, english)
    End Function

    ''' <summary>
    ''' Turns an exception into a user-facing message. API error codes are matched first, and
    ''' transport exception types are checked only when the error is not an AuthApiException.
    ''' </summary>
    Private Function SubscriptionFriendlyError(ex As Exception) As String
        Dim authError = TryCast(ex, OMRSubscriptionAuthClient.AuthApiException)
        If authError IsNot Nothing Then
            ' Codes are matched exactly and case-sensitively. Any code not listed, including an
            ' empty one, gets the generic "temporarily unavailable" message.
            Select Case authError.ErrorCode
                Case "invalid_credentials"
                    Return SubscriptionText("Incorrect account or password.", "Incorrect account or password.")
                Case "account_not_active"
                    Return SubscriptionText("Account not yet approved by administrator.", "Account not yet approved by administrator.")
                Case "too_many_requests"
                    Return SubscriptionText("Too many attempts. Try again later.", "Too many attempts. Try again later.")
                Case "turnstile_required", "turnstile_failed"
                    Return SubscriptionText(
                        "Security verification was rejected. Please complete the check and try again.",
                        "Security verification was rejected. Please complete the check and try again."
                    )
                Case "verification_unavailable", "security_configuration_missing"
                    Return SubscriptionText(
                        "The security verification service is unavailable. Please try again later.",
                        "The security verification service is unavailable. Please try again later."
                    )
                ' All refresh-token and session failures share one message, because each of them
                ' leaves the user needing a fresh sign-in.
                Case "invalid_or_expired_session", "authentication_required",
                     "invalid_refresh_token", "expired_refresh_token",
                     "refresh_reuse_detected", "refresh_result_unknown"
                    Return SubscriptionText("Session expired. Please sign in again.", "Session expired. Please sign in again.")
                Case Else
                    Return SubscriptionText("The account service is temporarily unavailable.", "The account service is temporarily unavailable.")
            End Select
        End If

        ' HttpClient reports a timeout as TaskCanceledException, so this type is mapped to the
        ' timeout message before the general HTTP failure check.
        If TypeOf ex Is TaskCanceledException Then
            Return SubscriptionText("Connection timed out. Please try again.", "Connection timed out. Please try again.")
        ElseIf TypeOf ex Is HttpRequestException Then
            Return SubscriptionText("Unable to reach the server. Check your internet connection.", "Unable to reach the server. Check your internet connection.")
        Else
            Return SubscriptionText("Unable to complete the request.", "Unable to complete the request.")
        End If
    End Function

    ''' <summary>
    ''' Recomputes every control on the subscription tab from the busy flag, the stored token, the
    ''' notice and a fresh local policy evaluation. It can therefore be called at any time after any
    ''' state change.
    ''' </summary>
    Private Sub SubscriptionRenderAuthenticationState()
        ' Before the tab is initialized, the tab's control fields cannot be relied on, so
        ' rendering is skipped.
        If Not _subscriptionTabInitialized OrElse Me.IsDisposed Then
            Return
        End If

        ' A non-blank access token counts as signed in. For example, when signed in and not busy,
        ' Activate and the credential inputs are disabled while Refresh and Sign out are enabled.
        ' Busy disables all of them.
        Dim signedIn As Boolean = Not String.IsNullOrWhiteSpace(_subscriptionAccessToken)
        _subscriptionActivateButton.Enabled = Not _subscriptionBusy AndAlso Not signedIn
        _subscriptionRefreshButton.Enabled = Not _subscriptionBusy AndAlso signedIn
        _subscriptionSignOutButton.Enabled = Not _subscriptionBusy AndAlso signedIn

        _subscriptionUserTextBox.Enabled = Not _subscriptionBusy AndAlso Not signedIn
        _subscriptionPasswordTextBox.Enabled = Not _subscriptionBusy AndAlso Not signedIn

        _subscriptionRememberMe.Enabled = Not _subscriptionBusy AndAlso Not signedIn

        ' These test and import buttons are null-checked because they may not exist. When present,
        ' they depend only on the busy flag, not on sign-in. Their captions are reset each time so
        ' a language change shows on the next render.
        If _subscriptionImportDeviceButton IsNot Nothing Then
            _subscriptionImportDeviceButton.Enabled = Not _subscriptionBusy
            _subscriptionImportDeviceButton.Text = SubscriptionText("Import registered device ID", "Import registered device ID")
        End If
        If _subscriptionScenarioTestButton IsNot Nothing Then
            _subscriptionScenarioTestButton.Enabled = Not _subscriptionBusy
            _subscriptionScenarioTestButton.Text = SubscriptionText("Test expiry scenarios", "Test expiry scenarios")
        End If

        If _subscriptionRealPolicyButton IsNot Nothing Then
            _subscriptionRealPolicyButton.Enabled = Not _subscriptionBusy
            _subscriptionRealPolicyButton.Text = SubscriptionText("Check license status", "Check license status")
        End If

        If _subscriptionInvalidLicenseTestsButton IsNot Nothing Then
            _subscriptionInvalidLicenseTestsButton.Enabled = Not _subscriptionBusy
            _subscriptionInvalidLicenseTestsButton.Text = SubscriptionText("Test invalid licenses", "Test invalid licenses")
        End If

        If _subscriptionReadOnlyPolicyButton IsNot Nothing Then
            _subscriptionReadOnlyPolicyButton.Enabled = Not _subscriptionBusy
            _subscriptionReadOnlyPolicyButton.Text = SubscriptionText("Preview license permissions", "Preview license permissions")
        End If

        _subscriptionSubtitleLabel.Text = If(OMRLicenseOperationMonitor.CommercialEnforcementIsActive, SubscriptionText(
            "Signed offline license required for protected operations.",
            "Signed offline license required for protected operations."),
            SubscriptionText("Verify a signed offline license. Commercial locking is currently disabled.", "Verify a signed offline license. Commercial locking is currently disabled."))

        Dim localPolicy As OMRLicensePolicyEvaluator.PolicyResult = Nothing
        ' A failing evaluation is swallowed and leaves localPolicy Nothing, which renders the same
        ' as having no lease, so a damaged ticket cannot break the tab.
        Try
            localPolicy = OMRLicensePolicyEvaluator.EvaluateCurrent()
        Catch ex As Exception
        End Try
        Dim lease As OMRLicenseLeaseClient.VerifiedLease = If(localPolicy Is Nothing, Nothing, localPolicy.SignedLease)
        ' Only the ExpiredSignedLease decision counts as expired. When a lease is present, any
        ' other decision shows the "valid" status text.
        Dim isExpired As Boolean = localPolicy IsNot Nothing AndAlso localPolicy.Decision = OMRLicensePolicyEvaluator.LicenseDecision.ExpiredSignedLease
        Dim statusText As String

        If lease IsNot Nothing Then
            statusText = If(isExpired,
                SubscriptionText("Verified license expired", "Verified license expired"),
                SubscriptionText("Signed offline license valid", "Signed offline license valid"))
            _subscriptionLicensePlan.Text =
                SubscriptionLocalized("SubscriptionPlan", "Plan", "Plan") & ": " & lease.PlanCode &
                " (" & lease.SubscriptionStatus & ")"
            _subscriptionLicenseStart.Text =
            SubscriptionText("Lease issued", "Lease issued") & ": " &
                lease.IssuedUtc.UtcDateTime.ToString("yyyy-MM-dd HH:mm 'UTC'", CultureInfo.InvariantCulture)
            _subscriptionLicenseExpiry.Text =
            SubscriptionText("Offline license expires", "Offline license expires") & ": " &
                lease.ExpiresUtc.UtcDateTime.ToString("yyyy-MM-dd HH:mm 'UTC'", CultureInfo.InvariantCulture)
            ' Remaining days are rounded up and then clamped at zero. For example, 2.1 days left
            ' shows 3, while a lease that expired 3.2 days ago gives Ceiling(-3.2) = -3, which Max
            ' turns into 0.
            Dim remainingDays As Integer = CInt(Math.Ceiling((lease.ExpiresUtc - DateTimeOffset.UtcNow).TotalDays))
            _subscriptionLicenseRemaining.Text =
            SubscriptionText("Offline license days remaining", "Offline license days remaining") & ": " &
                Math.Max(0, remainingDays).ToString(CultureInfo.InvariantCulture)
            If _subscriptionBillingPeriodLabel IsNot Nothing Then
                _subscriptionBillingPeriodLabel.Text =
                SubscriptionText(
                    "Next billing: see Manage / Renew on website",
                    "Next billing: see Manage / Renew on website")
            End If
        Else
            ' Without a lease, every detail label shows a dash. The status only tells apart a
            ' connected account from no account.
            statusText = If(signedIn,
                SubscriptionText("Account connected; activation required", "Account connected; activation required"),
                SubscriptionText("Activation required", "ACTIVATION REQUIRED"))
            _subscriptionLicensePlan.Text = SubscriptionLocalized("SubscriptionPlan", "Plan", "Plan") & ": —"
            _subscriptionLicenseStart.Text = SubscriptionLocalized("SubscriptionStart", "Start date", "Start date") & ": —"
            _subscriptionLicenseExpiry.Text =
            SubscriptionText("Offline license expires", "Offline license expires") & ": —"
            _subscriptionLicenseRemaining.Text =
            SubscriptionText("Offline license days remaining", "Offline license days remaining") & ": —"
            If _subscriptionBillingPeriodLabel IsNot Nothing Then
                _subscriptionBillingPeriodLabel.Text =
                SubscriptionText(
                    "Next billing: see Manage / Renew on website",
                    "Next billing: see Manage / Renew on website")
            End If
        End If

        _subscriptionLicenseStatus.Text = SubscriptionLocalized("SubscriptionStatusCaption", "Status", "Status") & ": " & statusText
        ' The linked account name is shown only while a token exists, so after sign-out or session
        ' expiry the label shows a dash even if the name field was not cleared.
        _subscriptionLicenseAccount.Text =
            SubscriptionLocalized("SubscriptionLinkedAccount", "Linked account", "Linked account") & ": " &
            If(signedIn, _subscriptionSignedInAccount, "—")

        ' A pending notice from sign-in or automatic renewal replaces the default help text. The
        ' default depends on whether commercial enforcement is active.
        _subscriptionInfoLabel.Text = If(
            Not String.IsNullOrWhiteSpace(_subscriptionNotice),
            _subscriptionNotice,
            If(OMRLicenseOperationMonitor.CommercialEnforcementIsActive, SubscriptionText("Sign in or refresh to renew an expired license. Existing files and data backups remain available where permitted.", "Sign in or refresh status to renew the expired license. Existing files and backups remain preserved."),
                SubscriptionText("License verification is available. Commercial restrictions are not enabled in this build.", "License verification is available. Commercial restrictions are not enabled in this build."))
        )
    End Sub

    Private Sub FormProgramPreferences_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The flag keeps the language button and combo box handlers from being attached twice if
        ' Load runs again, which would otherwise make each click run twice.
        If Not _eventsAttached Then
            ' The combo box handler is attached before LoadLanguageFilesIntoComboBox runs, so the
            ' initial selection made there already raises ComboBoxLanguage_SelectedIndexChanged.
            AddHandler ButtonLanguageTranslation.Click, AddressOf ButtonLanguageTranslation_Click
            AddHandler ComboBoxLanguage.SelectedIndexChanged, AddressOf ComboBoxLanguage_SelectedIndexChanged
            _eventsAttached = True
        End If
        Me.WindowState = FormWindowState.Normal

        Dim wa As Rectangle = Screen.FromControl(Me).WorkingArea

        ' Manual start position is needed for the Location below to be honored instead of the
        ' designer's start position.
        Me.StartPosition = FormStartPosition.Manual
        ' The form takes half the working area of its current screen and is centered with integer
        ' division. For example, a 1920 x 1040 working area gives 960 x 520 placed at left + 480,
        ' top + 260.
        Me.Size = New Size(wa.Width \ 2, wa.Height \ 2)

        Me.Location = New Point(
            wa.Left + (wa.Width - Me.Width) \ 2,
            wa.Top + (wa.Height - Me.Height) \ 2
        )

        LoadLanguageFilesIntoComboBox()
        InitializeTranslationEditor()
        RefreshTranslationEditorChrome()
        InitializeAboutTab()
        InitializeUpdatesTab()
        InitializeMobileTab()
        InitializeSubscriptionTab()
        InitializeDatabaseMaintenanceTab()
        ConfigurePreferencesTabHeaderClipping()
    End Sub

    Private Sub ButtonLanguageTranslation_Click(sender As Object, e As EventArgs)
        TabControl1.SelectedTab = TabPageLanguageTranslation
    End Sub
    ''' <summary>
    ''' Fills the language list from the .ini file names in the language folder and selects the
    ''' saved language, then EN, then the first entry.
    ''' </summary>
    Private Sub LoadLanguageFilesIntoComboBox()

        Dim languageFolderPath As String = OMRLanguageBridge.LanguageFolderPath

        ComboBoxLanguage.Items.Clear()
        ComboBoxLanguage.DropDownStyle = ComboBoxStyle.DropDownList

        ' HashSet prevents duplicate language codes.
        ' StringComparer.OrdinalIgnoreCase prevents EN / en duplicates.
        Dim languageCodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A missing folder leaves the list empty, selects nothing and clears the stored language
        ' file path.
        If Not Directory.Exists(languageFolderPath) Then
            _selectedLanguageFilePath = String.Empty
            Return
        End If

        For Each languageFilePath As String In Directory.EnumerateFiles(
        languageFolderPath,
        "*.ini"
        )

            ' The language code is the file name without its extension. When two files differ only
            ' by case, the first one enumerated is kept, since adding the later one to the set is
            ' ignored.
            Dim languageCode As String = Path.GetFileNameWithoutExtension(languageFilePath)

            If Not String.IsNullOrWhiteSpace(languageCode) Then
                languageCodes.Add(languageCode)
            End If
        Next

        Dim orderedLanguageCodes As New List(Of String)(languageCodes)
        ' Sorting ignores case, so the list order does not depend on how the files are spelled or
        ' enumerated.
        orderedLanguageCodes.Sort(StringComparer.OrdinalIgnoreCase)

        ComboBoxLanguage.Items.AddRange(orderedLanguageCodes.ToArray())

        Dim savedLanguageCode As String = OMRLanguageBridge.GetSavedLanguageCode()
        ' FindStringExact ignores case, so a saved "fr" still selects an "FR" entry. It returns -1
        ' when there is no match, and then the fallbacks below apply.
        Dim selectedIndex As Integer = ComboBoxLanguage.FindStringExact(savedLanguageCode)

        If selectedIndex >= 0 Then
            ComboBoxLanguage.SelectedIndex = selectedIndex
            Return
        End If

        Dim englishIndex As Integer = ComboBoxLanguage.FindStringExact("EN")

        If englishIndex >= 0 Then
            ComboBoxLanguage.SelectedIndex = englishIndex
            Return
        End If

        ' When the folder exists but holds no usable .ini names, nothing is selected and no
        ' selection event fires.
        If ComboBoxLanguage.Items.Count > 0 Then
            ComboBoxLanguage.SelectedIndex = 0
        End If

    End Sub

End Class
