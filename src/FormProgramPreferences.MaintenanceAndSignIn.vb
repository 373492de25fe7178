' Backs up and resets the program's SQLite databases and also handles two unrelated
' preferences-form jobs: hiding the tab headers of the preferences tab control and signing in to
' the subscription account. A reset stages empty seed copies beside each active database, writes a
' forced ZIP rescue backup through the backup routine, checks that no database file is in use, and
' swaps each seed in with File.Replace. If any swap fails, the databases already swapped are
' rolled back. Header hiding puts TabControl1 inside a clipping panel and shifts it upward
' whenever the panel resizes or the form is shown. Both subscription handlers are Async Subs that
' check for disposal after awaiting.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports Microsoft.Data.Sqlite

Partial Public Class FormProgramPreferences
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each named database is snapshotted into the temporary directory. The output is then produced
    ''' as a plain file when there is exactly one name and forceZip is False, and as a ZIP
    ''' otherwise. For example, {"a.db"} gives a copy of a.db, while {"a.db","b.db"} or
    ''' forceZip=True gives a ZIP. The result reaches outputFile only through Replace or Move, so
    ''' outputFile is not written piece by piece.
    ''' </summary>
    Private Shared Sub MaintenanceCreateBackup(names As String(),
                                               outputFile As String,
                                               Optional forceZip As Boolean = False)
        Dim tempDirectory = MaintenanceTemporaryDirectory()
        ' The GUID suffix keeps the staging ZIP from clashing with an existing file next to
        ' outputFile.
        Dim pendingFile = outputFile & ".pending-" & Guid.NewGuid().ToString("N")
        Try
            For Each name As String In names
                MaintenanceSQLiteSnapshot(MaintenanceCurrentDatabase(name), Path.Combine(tempDirectory, name))
            Next

            If names.Length = 1 AndAlso Not forceZip Then
                ' File.Replace requires the destination to exist, so a missing outputFile is
                ' handled with File.Move instead.
                If File.Exists(outputFile) Then
                    File.Replace(Path.Combine(tempDirectory, names(0)), outputFile, Nothing)
                Else
                    File.Move(Path.Combine(tempDirectory, names(0)), outputFile)
                End If
            Else
                ' With includeBaseDirectory False, the ZIP entries sit at the archive root and are
                ' named after the database names.
                ZipFile.CreateFromDirectory(tempDirectory, pendingFile, CompressionLevel.Optimal, False)
                If File.Exists(outputFile) Then
                    File.Replace(pendingFile, outputFile, Nothing)
                Else
                    File.Move(pendingFile, outputFile)
                End If
            End If
        Finally
            ' Cleanup runs on success and on failure. After a successful move the pending file no
            ' longer exists, so only leftovers are deleted.
            If Directory.Exists(tempDirectory) Then Directory.Delete(tempDirectory, True)
            If File.Exists(pendingFile) Then File.Delete(pendingFile)
        End Try
    End Sub

    Private Sub MaintenanceResetSelected(names As String())
        ' The busy flag stops a second reset while one is running. It is set only after both
        ' confirmations have been accepted.
        If _maintenanceBusy Then Return
        ' The operation is always reported to the license monitor, even when it is then blocked.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
                                           "DatabaseMaintenance.Reset")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
                                                        "DatabaseMaintenance.Reset") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If
        Dim isMulti = names.Length > 1
        Dim selectedLabel = If(isMulti,
            MaintenanceText("MaintenanceAll", "ALL databases", "ALL databases"),
            names(0))
        Dim first = MaintenanceText("MaintenanceResetConfirm",
            "This will permanently clear the selected database records and replace them with empty starter databases. An emergency backup will be created first. Continue?",
            "This will permanently clear the selected database records and replace them with empty starter databases. An emergency backup will be created first. Continue?")
        ' MessageBoxDefaultButton.Button2 makes No the default, so pressing Enter cancels. A
        ' multi-database reset needs a second, final confirmation.
        If MessageBox.Show(Me, selectedLabel & Environment.NewLine & Environment.NewLine & first,
                           MaintenanceText("MaintenanceConfirmTitle", "Confirm data deletion", "Confirm data deletion"),
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        If isMulti Then
            If MessageBox.Show(Me, MaintenanceText("MaintenanceConfirmAll",
                               "FINAL CONFIRMATION: Reset all active databases? This deletes their current records.",
                               "FINAL CONFIRMATION: Reset all active databases? This deletes their current records."),
                               MaintenanceText("MaintenanceConfirmTitle", "Confirm data deletion", "Confirm data deletion"),
                               MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        End If
        _maintenanceBusy = True
        Try
            ' The rescue file name combines a yyyyMMdd_HHmmss timestamp with the first 8 hex
            ' characters of a GUID, so two resets within the same second still get distinct names.
            Dim rescueZip = Path.Combine(MaintenanceRescueFolder(),
                "OMR_BeforeReset_" & Date.Now.ToString("yyyyMMdd_HHmmss") & "_" &
                Guid.NewGuid().ToString("N").Substring(0, 8) & ".zip")
            ' Any exception, including the incomplete-rollback IOException that carries the rescue
            ' path, ends in the error dialog rather than the success message.
            MaintenanceResetWithSafety(names, rescueZip)
            MessageBox.Show(Me, MaintenanceText("MaintenanceResetSuccess",
                "Database reset completed. Emergency backup saved at:",
                "Database reset completed. Emergency backup saved at:") &
                Environment.NewLine & rescueZip & Environment.NewLine & Environment.NewLine &
                MaintenanceText("MaintenanceRestart",
                                "Please close and restart OMR Sheet Designer before continuing.",
                                "Please close and restart OMR Sheet Designer before continuing."),
                OMRMessageBoxText.T("M091", "Database Reset"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, MaintenanceText("MaintenanceResetError",
                                                "Reset was stopped to protect your data:",
                                                "Reset was stopped to protect your data:") &
                            Environment.NewLine & ex.Message,
                            OMRMessageBoxText.T("M091", "Database Reset"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _maintenanceBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' The reset runs in three phases, each of which completes for all names before the next
    ''' begins: validate and stage seeds, back up and check locks, then replace. A failure in the
    ''' first two phases happens before any active database is touched. During replacement, replaced
    ''' records each swapped name so the catch block can undo them.
    ''' </summary>
    Private Shared Sub MaintenanceResetWithSafety(names As String(), rescueZip As String)
        Dim replaced As New List(Of String)
        Dim rollbackIncomplete = False
        ' Seeds are keyed case-insensitively. Two names differing only in case make Add throw
        ' while still in the staging phase.
        Dim seeds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            For Each name As String In names
                Dim target = MaintenanceCurrentDatabase(name)
                Dim empty = MaintenanceEmptyDatabase(name)
                If Not File.Exists(target) Then
                    Throw New FileNotFoundException("Active database not found", target)
                End If
                If Not File.Exists(empty) Then
                    Throw New FileNotFoundException("Empty backup database not found", empty)
                End If
                MaintenanceValidateEmptySeed(name, empty, target)

                ' The seed is created in the target's own directory so that File.Replace works
                ' within one folder. The GUID avoids clashes with leftover seeds.
                Dim seed = Path.Combine(Path.GetDirectoryName(target),
                                        ".omr-reset-" & Guid.NewGuid().ToString("N") & ".db")
                File.Copy(empty, seed)
                ' The integrity check runs on the staged copy, the exact file that will be swapped
                ' in, not only on the source.
                MaintenanceCheckIntegrity(seed)
                seeds.Add(name, seed)
            Next

            ' The backup is forced to ZIP even for a single name, so the rescue file always has
            ' the form the success message points to.
            MaintenanceCreateBackup(names, rescueZip, True)
            ' Clearing the pools releases pooled SQLite connections, which could otherwise hold
            ' the database files open during the lock probe below.
            SqliteConnection.ClearAllPools()

            For Each name As String In names
                Dim target = MaintenanceCurrentDatabase(name)
                ' WAL/SHM side files mean the database has open users or unmerged writes.
                ' Replacing the main file alone would separate it from them, so the whole reset
                ' stops here.
                If File.Exists(target & "-wal") OrElse File.Exists(target & "-shm") Then
                    Throw New IOException("SQLite WAL/SHM files are present: " & name &
                                          ". Close database users and retry; no database was reset.")
                End If
                ' Opening with FileShare.None throws if any other handle is open, which makes this
                ' a lock probe. The stream closes at once, so no lock is held afterwards.
                Using exclusive = New FileStream(target, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
            Next

            For Each name As String In names
                Dim target = MaintenanceCurrentDatabase(name)
                Dim rollback = Path.Combine(Path.GetDirectoryName(target),
                                            ".omr-rollback-" & Guid.NewGuid().ToString("N") & ".db")
                ' Replace moves the seed into place and keeps the previous database as the
                ' rollback file. The seeds entry is then repointed so that rollback and cleanup
                ' both find the old data.
                File.Replace(seeds(name), target, rollback)
                seeds(name) = rollback
                replaced.Add(name)
            Next
        Catch primary As Exception
            ' Rollback runs in reverse order of replacement. Each rollback file is swapped back
            ' over the target, and the seed content in the target is discarded with no backup.
            For i = replaced.Count - 1 To 0 Step -1
                Dim name = replaced(i)
                Try
                    File.Replace(seeds(name), MaintenanceCurrentDatabase(name), Nothing)
                Catch rollbackEx As Exception
                    rollbackIncomplete = True
                End Try
            Next
            ' Only when some rollback failed is the error wrapped with the rescue path. The
            ' original exception is kept as the inner exception.
            If rollbackIncomplete Then
                Throw New IOException("Database rollback was incomplete. Keep the rescue ZIP: " & rescueZip &
                                      ". Do not continue using the application until the databases are recovered.",
                                      primary)
            End If
            Throw
        Finally
            ' After a failed rollback the seed and rollback files are left on disk, since they may
            ' hold the only other copy of the data. Otherwise they are deleted, and delete errors
            ' are ignored.
            If Not rollbackIncomplete Then
                For Each seed In seeds.Values
                    Try
                        If File.Exists(seed) Then File.Delete(seed)
                    Catch ex As IOException
                    End Try
                Next
            End If
        End Try
    End Sub

    Private Sub ConfigurePreferencesTabHeaderClipping()
        ' Returns early if the clip host already exists, so repeated calls do not wrap the control
        ' twice.
        If _preferencesTabClipHost IsNot Nothing OrElse TabControl1 Is Nothing OrElse TableLayoutPanel2 Is Nothing Then Return

        ' The panel takes over the tab control's exact cell, spans and margin, so the surrounding
        ' layout stays the same.
        Dim tabControlPosition = TableLayoutPanel2.GetPositionFromControl(TabControl1)
        Dim columnSpan = TableLayoutPanel2.GetColumnSpan(TabControl1)
        Dim rowSpan = TableLayoutPanel2.GetRowSpan(TabControl1)
        Dim tabMargin = TabControl1.Margin
        Dim clipHost As New Panel With {
            .Name = "PanelPreferencesHiddenTabHeaders",
            .Dock = DockStyle.Fill,
            .Margin = tabMargin,
            .Padding = New Padding(0),
            .BackColor = TabControl1.BackColor,
            .TabStop = False
        }

        TableLayoutPanel2.SuspendLayout()
        Try
            TableLayoutPanel2.Controls.Remove(TabControl1)
            TableLayoutPanel2.Controls.Add(clipHost, tabControlPosition.Column, tabControlPosition.Row)
            TableLayoutPanel2.SetColumnSpan(clipHost, columnSpan)
            TableLayoutPanel2.SetRowSpan(clipHost, rowSpan)

            ' Undocking lets LayoutPreferencesHiddenTabHeaders set Bounds directly, including a
            ' negative Y.
            TabControl1.Dock = DockStyle.None
            TabControl1.Anchor = AnchorStyles.None
            TabControl1.Margin = New Padding(0)
            clipHost.Controls.Add(TabControl1)
            _preferencesTabClipHost = clipHost
            AddHandler clipHost.Resize, AddressOf PreferencesTabClipHost_Resize
            ' Shown triggers a second layout because the header metrics may only be final once the
            ' form is displayed.
            AddHandler Shown, AddressOf PreferencesTabsShown
        Finally
            TableLayoutPanel2.ResumeLayout(True)
        End Try

        LayoutPreferencesHiddenTabHeaders()
    End Sub

    Private Sub PreferencesTabsShown(sender As Object, e As EventArgs)
        LayoutPreferencesHiddenTabHeaders()
    End Sub

    Private Sub PreferencesTabClipHost_Resize(sender As Object, e As EventArgs)
        LayoutPreferencesHiddenTabHeaders()
    End Sub

    Private Sub LayoutPreferencesHiddenTabHeaders()
        If _preferencesTabClipHost Is Nothing OrElse _preferencesTabClipHost.IsDisposed OrElse
           TabControl1 Is Nothing OrElse TabControl1.IsDisposed Then
            Return
        End If

        ' DisplayRectangle.Top is the header height. A value under 10 with pages present is
        ' treated as not yet measured, and the first tab's bottom edge plus 3 is used instead; for
        ' example, a bottom edge of 21 gives 24.
        Dim hiddenHeight = Math.Max(0, TabControl1.DisplayRectangle.Top)
        If hiddenHeight < 10 AndAlso TabControl1.TabCount > 0 Then
            hiddenHeight = Math.Max(0, TabControl1.GetTabRect(0).Bottom + 3)
        End If

        ' The control is moved up by hiddenHeight and made taller by the same amount, so the
        ' header strip lies above the panel and is clipped. For example, a 400x300 host with
        ' hiddenHeight 24 gives (0,-24,400,324), and the page area exactly fills the host.
        Dim requiredBounds = New Rectangle(0,
                                           -hiddenHeight,
                                           Math.Max(1, _preferencesTabClipHost.ClientSize.Width),
                                           Math.Max(1, _preferencesTabClipHost.ClientSize.Height + hiddenHeight))
        ' Bounds are assigned only when they differ, which avoids redundant layout work on
        ' repeated Resize events.
        If TabControl1.Bounds <> requiredBounds Then TabControl1.Bounds = requiredBounds
    End Sub

    Private Async Sub SubscriptionRestoreRememberedSession()
        ' With no resumable token, only the signed-out state is rendered; no network call or lease
        ' renewal happens.
        Dim token = OMRSubscriptionAuthClient.ResumeSession()
        If String.IsNullOrWhiteSpace(token) Then
            SubscriptionRenderAuthenticationState()
            Return
        End If

        _subscriptionRememberMe.Checked = OMRSubscriptionAuthClient.IsRememberingSession()
        ' Lease renewal starts before the account is fetched, so it runs even if the later calls
        ' fail.
        OMRLicenseLeaseClient.StartAutomaticRenewal(token)
        SubscriptionSetBusy(True)
        Try
            Dim accessToken = Await OMRSubscriptionAuthClient.GetCurrentAccessTokenAsync(Threading.CancellationToken.None)
            Dim account = Await OMRSubscriptionAuthClient.GetAccountAsync(accessToken)
            ' The form may have closed during either await. Fields and controls are touched only
            ' while it is still alive.
            If IsDisposed OrElse Disposing Then Return
            _subscriptionAccessToken = accessToken
            _subscriptionSignedInAccount = SubscriptionAccountName(account)
            _subscriptionAccountEmail = account.Email
            _subscriptionNotice = String.Empty
            Await SubscriptionFetchSignedLeaseAsync(False)
        Catch ex As Exception
            If IsDisposed OrElse Disposing Then Return
            ' Only an auth error whose code counts as terminal clears the stored session. Network
            ' failures leave it in place for a later retry.
            Dim authError = TryCast(ex, OMRSubscriptionAuthClient.AuthApiException)
            If authError IsNot Nothing AndAlso
               OMRSubscriptionAuthClient.IsTerminalSessionError(authError.ErrorCode) Then
                SubscriptionForgetCurrentSession()
            End If
            ' The offline notice is shown only when a locally verified lease ticket exists and the
            ' failure is an HTTP error or a cancellation or timeout. All other errors get the
            ' friendly message.
            _subscriptionNotice = If(OMRLicenseLeaseClient.TryReadVerifiedTicket() IsNot Nothing AndAlso
                                     (TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException),
                SubscriptionText("Offline mode: your locally verified lease remains valid.", "Offline mode: your locally verified lease remains valid."),
                SubscriptionFriendlyError(ex))
        Finally
            If Not IsDisposed AndAlso Not Disposing Then SubscriptionSetBusy(False)
        End Try
    End Sub

    Private Async Sub SubscriptionSignIn_Click(sender As Object, e As EventArgs)
        If _subscriptionBusy Then Return
        ' The username is trimmed, but the password is taken as typed. A password made only of
        ' spaces is non-empty and is accepted.
        Dim username = _subscriptionUserTextBox.Text.Trim()
        Dim password = _subscriptionPasswordTextBox.Text
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrEmpty(password) Then
            _subscriptionNotice = SubscriptionText("Enter your account and password.", "Enter your account and password.")
            SubscriptionRenderAuthenticationState()
            Return
        End If

        SubscriptionSetBusy(True)
        Try
            Dim rememberSession = _subscriptionRememberMe.Checked
            ' A null token means the verification prompt was cancelled. Returning inside Try still
            ' runs Finally, which clears the password and the busy state.
            Dim loginToken = OMRTurnstileLoginPrompt.RequestLoginToken(Me)
            If loginToken Is Nothing Then
                _subscriptionNotice = SubscriptionText(
                    "Security verification was cancelled. Sign-in was not attempted.",
                    "Security verification was cancelled. Sign-in was not attempted.")
                Return
            End If
            Dim loginResult = Await OMRSubscriptionAuthClient.LoginAsync(username, password, rememberSession, loginToken)
            Dim account = Await OMRSubscriptionAuthClient.GetAccountAsync(loginResult.Token)
            ' The session is begun and renewal started before the disposal check, so they take
            ' effect even if the form closed while awaiting.
            Dim sessionStored = OMRSubscriptionAuthClient.BeginSession(loginResult, rememberSession)
            OMRLicenseLeaseClient.StartAutomaticRenewal(loginResult.Token)
            If IsDisposed OrElse Disposing Then Return
            _subscriptionAccessToken = loginResult.Token
            _subscriptionSignedInAccount = SubscriptionAccountName(account)
            _subscriptionAccountEmail = account.Email
            ' The checkbox ends up checked only if the session was actually stored, and the notice
            ' explains when remembering was requested but failed.
            _subscriptionRememberMe.Checked = rememberSession AndAlso sessionStored
            _subscriptionNotice = If(rememberSession AndAlso Not sessionStored,
                SubscriptionText("Signed in, but Remember me could not save securely.", "Signed in, but Remember me could not save securely."),
                SubscriptionText("Account connected. Signed license verification is available.", "Account connected. Signed license verification is available."))
            Await SubscriptionFetchSignedLeaseAsync(True)
        Catch ex As Exception
            If IsDisposed OrElse Disposing Then Return
            _subscriptionNotice = SubscriptionFriendlyError(ex)
        Finally
            ' The password box is cleared on success, failure and cancellation alike, whenever the
            ' form is still alive.
            If Not IsDisposed AndAlso Not Disposing Then
                _subscriptionPasswordTextBox.Clear()
                SubscriptionSetBusy(False)
            End If
        End Try
    End Sub
End Class
