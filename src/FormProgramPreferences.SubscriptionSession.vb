' Partial form code that drives the subscription session: refresh re-verifies the current access
' token and account and then forces a signed-lease fetch, sign-out stops automatic renewal and
' tries a server logout before always dropping the local session, and the lease fetch registers
' the device and stores a new lease. The handlers share the busy flag, the cached token, the
' account fields and the notice text. Every await is followed by a disposal check, so a form
' closed mid-call is never updated.
Option Strict On
Option Explicit On

Imports System.Drawing.Printing
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading.Tasks
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class FormProgramPreferences
    Inherits Form

    Private Async Sub SubscriptionRefresh_Click(sender As Object, e As EventArgs)
        ' Clicks are ignored while another subscription call runs or when no session token is
        ' held, so the calls never overlap.
        If _subscriptionBusy OrElse String.IsNullOrEmpty(_subscriptionAccessToken) Then Return

        SubscriptionSetBusy(True)

        Try
            ' Always verify the current access token before touching the lease service.
            ' Token restore and other background calls can change the active account or
            ' token. In that case, the old lease ticket must not be displayed.
            Dim currentAccessToken = Await OMRSubscriptionAuthClient.GetCurrentAccessTokenAsync()
            ' The account is read with the freshly obtained token, so the name and email shown
            ' always belong to the token that is stored next.
            Dim currentAccount = Await OMRSubscriptionAuthClient.GetAccountAsync(currentAccessToken)
            ' The form may have closed during either await; returning here leaves the fields and
            ' controls untouched.
            If IsDisposed OrElse Disposing Then Return

            _subscriptionAccessToken = currentAccessToken
            _subscriptionSignedInAccount = SubscriptionAccountName(currentAccount)
            _subscriptionAccountEmail = currentAccount.Email
            _subscriptionNotice = SubscriptionText(
                "Account verified. License status can be refreshed.",
                "Account verified. License status can be refreshed.")
            ' Passing True skips the one-day freshness check, so a manual refresh always contacts
            ' the lease service, even when the cached ticket has weeks left.
            Await SubscriptionFetchSignedLeaseAsync(True)
        Catch ex As OMRSubscriptionAuthClient.AuthApiException
            If IsDisposed OrElse Disposing Then Return
            ' Only terminal session errors clear the session; other auth errors keep it and just
            ' show a message.
            If OMRSubscriptionAuthClient.IsTerminalSessionError(ex.ErrorCode) Then
                ' The access token is no longer valid. Do not keep showing a local
                ' lease as if it belonged to the active login session.
                SubscriptionForgetCurrentSession()
            End If
            _subscriptionNotice = SubscriptionFriendlyError(ex)
        Catch ex As Exception
            If IsDisposed OrElse Disposing Then Return
            _subscriptionNotice = SubscriptionFriendlyError(ex)
        Finally
            ' Clearing busy in Finally re-enables the buttons on every path, including exceptions,
            ' unless the form is already gone.
            If Not IsDisposed AndAlso Not Disposing Then SubscriptionSetBusy(False)
        End Try
    End Sub

    Private Async Sub SubscriptionSignOut_Click(sender As Object, e As EventArgs)
        If _subscriptionBusy OrElse String.IsNullOrEmpty(_subscriptionAccessToken) Then Return

        SubscriptionSetBusy(True)
        ' Renewal is stopped before any await, so it cannot renew a lease for the session being
        ' ended.
        OMRLicenseLeaseClient.StopAutomaticRenewal()
        Dim serverSignOutConfirmed = False

        Try
            ' The returned token is discarded; an AuthApiException thrown here is judged by the
            ' same terminal-error rule as one from the logout call.
            Await OMRSubscriptionAuthClient.GetCurrentAccessTokenAsync()
            Await OMRSubscriptionAuthClient.LogoutCurrentSessionAsync()
            serverSignOutConfirmed = True
        Catch ex As OMRSubscriptionAuthClient.AuthApiException
            ' A terminal session error counts as confirmed, since the server already treats that
            ' session as ended.
            serverSignOutConfirmed = OMRSubscriptionAuthClient.IsTerminalSessionError(ex.ErrorCode)
        Catch ex As Exception
            serverSignOutConfirmed = False
        Finally
            ' The remembered token is cleared whatever the outcome and even if the form was
            ' disposed, so sign-out always takes effect locally.
            OMRSubscriptionAuthClient.ClearRememberedToken()
            If Not IsDisposed AndAlso Not Disposing Then
                SubscriptionForgetCurrentSession()
                _subscriptionNotice = If(serverSignOutConfirmed,
                    SubscriptionText("Signed out.", "Signed out."),
                    SubscriptionText("Signed out locally. Server revocation could not be confirmed.", "Signed out locally. Server revocation could not be confirmed."))
                SubscriptionSetBusy(False)
            End If
        End Try
    End Sub

    Private Async Function SubscriptionFetchSignedLeaseAsync(Optional force As Boolean = False) As Task
        ' With no token the method returns silently and leaves the notice unchanged.
        If String.IsNullOrWhiteSpace(_subscriptionAccessToken) Then Return

        Dim existingTicket = OMRLicenseLeaseClient.TryReadVerifiedTicket()
        ' Without force, a verified ticket expiring more than one day from now ends the call with
        ' no network request. For example, a ticket expiring in 30 hours is kept, while one
        ' expiring in 20 hours, or a missing ticket, leads to a fetch.
        If Not force AndAlso existingTicket IsNot Nothing AndAlso existingTicket.ExpiresUtc > DateTimeOffset.UtcNow.AddDays(1) Then
            Return
        End If

        Try
            Dim currentAccessToken = Await OMRSubscriptionAuthClient.GetCurrentAccessTokenAsync()
            ' The latest token is stored back so later calls use it.
            _subscriptionAccessToken = currentAccessToken

            Dim deviceWasRegistered = Await OMRLicenseLeaseClient.RegisterDeviceAsync(currentAccessToken, _subscriptionAccountEmail)
            Dim leaseResult = Await OMRLicenseLeaseClient.RequestAndStoreAsync(currentAccessToken)
            If IsDisposed OrElse Disposing Then Return

            ' The registration result only selects the wording; in both cases the lease request
            ' has already succeeded.
            Dim activationMessage = If(deviceWasRegistered,
                SubscriptionText("Device registered and signed license activated successfully.", "Device registered and signed license activated successfully."),
                SubscriptionText("Signed offline license verified and securely cached.", "Signed offline license verified and securely cached."))

            _subscriptionNotice = activationMessage
        Catch ex As OMRLicenseLeaseClient.LeaseApiException
            If IsDisposed OrElse Disposing Then Return
            ' Known service error codes are grouped into user-facing notices; any unlisted code is
            ' appended raw to a generic failure message.
            Select Case ex.ErrorCode
                Case "no_active_subscription", "subscription_period_ended"
                    _subscriptionNotice = SubscriptionText("No active subscription. Renew or purchase a subscription to activate this device.", "No active subscription. Renew or purchase a subscription to activate this device.")
                Case "device_limit_reached", "seat_limit_reached"
                    _subscriptionNotice = SubscriptionText("The subscription's device or seat limit has been reached. Contact support.", "The subscription's device or seat limit has been reached. Contact support.")
                Case "device_revoked_contact_support", "no_eligible_registered_device", "device_owned_by_another_member"
                    _subscriptionNotice = SubscriptionText("This device is not eligible for the signed-in account. Contact support.", "This device is not eligible for the signed-in account. Contact support.")
                Case "local_device_record_unreadable", "pending_device_record_unreadable", "device_changed_during_registration"
                    _subscriptionNotice = SubscriptionText("Protected device identity could not be read safely. Contact support; do not delete license files.", "Protected device identity could not be read safely. Contact support; do not delete license files.")
                Case Else
                    _subscriptionNotice = SubscriptionText("Device registration or signed license failed: ", "Device registration or signed license failed: ") & ex.ErrorCode
            End Select
        Catch ex As HttpRequestException
            If Not IsDisposed AndAlso Not Disposing Then
                _subscriptionNotice = SubscriptionText(
                    "Server offline. An existing verified lease can still be displayed.",
                    "Server offline. An existing verified lease can still be displayed.")
            End If
        Catch ex As TaskCanceledException
            If Not IsDisposed AndAlso Not Disposing Then
                _subscriptionNotice = SubscriptionText(
                    "License service timed out. Existing local lease was not changed.",
                    "License service timed out. Existing local lease was not changed.")
            End If
        Catch ex As Exception
            If Not IsDisposed AndAlso Not Disposing Then
                _subscriptionNotice = SubscriptionText("License verification or local storage failed.", "License verification or local storage failed.")
            End If
        End Try
    End Function

End Class
