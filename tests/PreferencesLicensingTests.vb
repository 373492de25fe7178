Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Program Preferences: language and translation editing, update check, subscription and licence
''' policy, database backup and reset, SVG quality test. Backup and Reset are refused without a
''' lease, so those tests call the code behind that check.
''' </summary>
Public Class PreferencesLicensingTests

    ''' <summary>
    ''' Runs an action that opens modal windows (dialogs, message boxes); each one is handed to
    ''' inspect and closed once it has been open for about half a second. Returns the closed windows.
    ''' </summary>
    Private Shared Function RunClosingDialogs(action As Action, Optional inspect As Action(Of Form) = Nothing) As List(Of Form)
        Dim closed As New List(Of Form)
        ' Forms already open before the action, such as a test's preferences form, are never
        ' touched.
        Dim existing As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Dim seen As New HashSet(Of Form)
        ' A Windows Forms timer ticks on the UI thread, including while a modal dialog's message
        ' loop runs inside the action.
        Using timer As New System.Windows.Forms.Timer() With {.Interval = 500}
            AddHandler timer.Tick, Sub()
                                       For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not existing.Contains(f)).ToList()
                                           ' The first tick that finds a new form only records it,
                                           ' and a later tick closes it. Each dialog therefore
                                           ' stays open at least one full interval.
                                           If seen.Add(dialog) Then Continue For
                                           ' Hidden forms and ones already closed are skipped, so
                                           ' no dialog is inspected twice.
                                           If Not dialog.Visible OrElse closed.Contains(dialog) Then Continue For
                                           If inspect IsNot Nothing Then inspect(dialog)
                                           closed.Add(dialog)
                                           dialog.Close()
                                       Next
                                   End Sub
            timer.Start()
            ' The action blocks in each modal loop until its dialog is closed. The timer stops
            ' when the Using block ends.
            action()
        End Using
        Return closed
    End Function

    Private Shared Function Descendants(root As Control) As IEnumerable(Of Control)
        ' The walk is depth-first, with each control listed before its own children.
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    Private Shared Function CountStudents(databaseFile As String, uid As String) As Long
        ' Read-only mode without pooling releases the file when the connection is disposed, so the
        ' test can delete the backup afterwards.
        Using connection As New SqliteConnection("Data Source=" & databaseFile & ";Mode=ReadOnly;Pooling=False"), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = "SELECT COUNT(*) FROM Students WHERE Student_UID = $uid"
            command.Parameters.AddWithValue("$uid", uid)
            Return CLng(command.ExecuteScalar())
        End Using
    End Function

    Private Shared Function AddStudent() As String
        OMRDatabaseManager.EnsureDatabaseReady()
        ' A new GUID per call means counting by uid finds only this test's row.
        Dim uid = Guid.NewGuid().ToString()
        Using connection = OMRDatabaseManager.OpenConnection(), command = connection.CreateCommand()
            command.CommandText = "INSERT INTO Students (Student_UID, Student_Name) VALUES ($uid, 'Backup probe')"
            command.Parameters.AddWithValue("$uid", uid)
            command.ExecuteNonQuery()
        End Using
        Return uid
    End Function

    Private Shared Sub RemoveLicensingFiles()
        ' Without a device id, lease or pending registration, the licence code finds no lease.
        For Each name In {"device-id.bin", "signed-lease.bin", "device-registration-pending.bin"}
            Dim file = Path.Combine(OMRUserStorage.Root, "Licensing", name)
            If IO.File.Exists(file) Then IO.File.Delete(file)
        Next
    End Sub

    <Fact>
    Public Sub ChosenLanguageAndEditedTranslationAreSavedAndAppliedToTheFormControls()
        ' The expected label is read from the shipped AR.ini, so the test follows the file's
        ' wording.
        Dim shippedArabic = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "resources", "Lang", "AR.ini")).
            First(Function(line) line.StartsWith("ButtonLanguageTranslation=")).Substring("ButtonLanguageTranslation=".Length)
        Dim userCopy = Path.Combine(OMRUserStorage.UserLanguageFolder, "AR.ini")
        Using form As New FormProgramPreferences()
            form.Show()
            Try
                Assert.Contains("EN", form.ComboBoxLanguage.Items.Cast(Of Object)().Select(Function(item) item.ToString()))
                ' Selecting a language saves its code and relabels the form's controls at once.
                form.ComboBoxLanguage.SelectedIndex = form.ComboBoxLanguage.FindStringExact("AR")
                Assert.Equal("AR", OMRLanguageBridge.GetSavedLanguageCode())
                Assert.Equal(shippedArabic, form.ButtonLanguageTranslation.Text)

                ' Pending edits are keyed by form name dot control name. Saving writes them into
                ' the user copy of the language file and applies them to the open form.
                Dim pending = DirectCast(GetField(form, "_pendingTranslations"), Dictionary(Of String, String))
                pending("FormProgramPreferences.ButtonLanguageTranslation") = "Interface language (edited)"
                RunClosingDialogs(Sub() CallMember(form, "SaveTranslationChanges", Nothing, EventArgs.Empty))

                Assert.Contains("ButtonLanguageTranslation=Interface language (edited)", File.ReadAllLines(userCopy))
                Assert.Equal("Interface language (edited)", form.ButtonLanguageTranslation.Text)
            Finally
                form.Close()
                ' The user copy and its .bak are removed, and EN is both saved and loaded again,
                ' so later tests see English.
                For Each file In {userCopy, userCopy & ".bak"}
                    If IO.File.Exists(file) Then IO.File.Delete(file)
                Next
                OMRLanguageBridge.SaveSelectedLanguage("EN")
                OMRLanguageBridge.Load("EN")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCheckReportsNewerEqualAndMalformedManifests()
        Dim port As Integer
        ' Port 0 lets the system pick a free port. The listener is stopped so the update server
        ' can bind that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim settings As New SimpleIniFile(OMRUserStorage.IniPath("OMRSheetDesigner.ini"))
        settings.Load()
        Dim originalUrl = settings.GetString("Updates", "ManifestUrl", String.Empty)
        settings.SetString("Updates", "ManifestUrl", "http://127.0.0.1:" & port & "/Updates/windows.json")
        settings.Save()

        ' The update-server stand-in of stubs/ serves the manifest file; each check reads it anew.
        Dim manifestFile = Path.Combine(Path.GetTempPath(), "omr-manifest-" & Guid.NewGuid().ToString("N") & ".json")
        ' The manifest starts empty, and each check overwrites it before asking.
        File.WriteAllText(manifestFile, String.Empty)
        Dim serverExe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OMRUpdateServer.exe")
        Using server = Process.Start(New ProcessStartInfo("mono", """" & serverExe & """ " & port & " """ & manifestFile & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading the first output line waits until the server is listening.
            server.StandardOutput.ReadLine() ' "Serving ..." once it listens
            Using form As New FormProgramPreferences()
                form.Show()
                Try
                    Dim installed = CStr(CallMember(GetType(FormProgramPreferences), "GetInstalledUpdatesVersion"))
                    ' The major number is the first dot-separated part of the installed version.
                    Dim major = Integer.Parse(installed.Split("."c)(0))
                    ' Each check writes the manifest body, runs the click handler and pumps
                    ' messages until the cancellation field is cleared. It then returns the name
                    ' of the resulting state.
                    Dim check = Function(body As String) As String
                                    File.WriteAllText(manifestFile, body)
                                    CallMember(form, "CheckForUpdates_Click", Nothing, EventArgs.Empty)
                                    PumpUntil(Function() GetField(form, "_updatesCheckCancellation") Is Nothing)
                                    Return GetField(form, "_updatesState").ToString()
                                End Function
                    Dim template = "{""schema_version"":1,""product_id"":""OMRSheetDesigner"",""platform"":""windows"",""channel"":""beta"",""latest_version"":""VERSION"",""published"":true,""release_notes"":""Notes""}"

                    ' Major plus one is newer, the installed version is equal, and truncated JSON
                    ' or a non-numeric version is malformed.
                    Assert.Equal("UpdateAvailable", check(template.Replace("VERSION", (major + 1) & ".0.0")))
                    Assert.Equal("UpToDate", check(template.Replace("VERSION", installed)))
                    Assert.Equal("InvalidManifest", check("{""schema_version"":1,""product_id"":"))
                    Assert.Equal("InvalidManifest", check(template.Replace("VERSION", "one.two")))
                Finally
                    form.Close()
                    server.Kill()
                    ' The file is loaded again before the old URL is restored, so the save keeps
                    ' the file's current other settings.
                    settings.Load()
                    settings.SetString("Updates", "ManifestUrl", originalUrl)
                    settings.Save()
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BackupIsWrittenAndVerified()
        Dim uid = AddStudent()
        Dim output = Path.Combine(Path.GetTempPath(), "OMR_Backup_" & Guid.NewGuid().ToString("N") & ".db")
        Try
            CallMember(GetType(FormProgramPreferences), "MaintenanceCreateBackup", New String() {"OMRSheetDesigner.db"}, output, False)
            ' The probe row appears in the written backup file.
            Assert.Equal(1L, CountStudents(output, uid))
        Finally
            If File.Exists(output) Then File.Delete(output)
        End Try
    End Sub

    <Fact>
    Public Sub ResetReplacesEveryDatabaseWithItsEmptySeedAfterWritingTheRescueCopy()
        Dim uid = AddStudent()
        ' The question bank as a fresh install has it, after the program's own upgrade.
        QuestionBankRepository.OpenConnection().Dispose()
        Dim rescueZip = Path.Combine(Path.GetTempPath(), "OMR_BeforeReset_" & Guid.NewGuid().ToString("N") & ".zip")
        Dim rescued = Path.Combine(Path.GetTempPath(), "OMR_Rescued_" & Guid.NewGuid().ToString("N"))
        Try
            ' The reset covers both databases and writes its rescue zip to the given path.
            CallMember(GetType(FormProgramPreferences), "MaintenanceResetWithSafety", New String() {"OMRSheetDesigner.db", "QuestionBank.db"}, rescueZip)

            ZipFile.ExtractToDirectory(rescueZip, rescued)
            ' The rescue copy holds the data from before the reset, while the working database no
            ' longer has the row.
            Assert.Equal(1L, CountStudents(Path.Combine(rescued, "OMRSheetDesigner.db"), uid))
            Assert.True(File.Exists(Path.Combine(rescued, "QuestionBank.db")))
            Assert.Equal(0L, CountStudents(OMRDatabaseManager.WorkingDatabasePath, uid))
            ' The next start takes the empty seed as its working database again.
            ForgetDatabaseInitialization()
            OMRDatabaseManager.EnsureDatabaseReady()
        Finally
            If File.Exists(rescueZip) Then File.Delete(rescueZip)
            If Directory.Exists(rescued) Then Directory.Delete(rescued, True)
        End Try
    End Sub

    <Fact>
    Public Sub ResetRefusesASeedHoldingRecordsAndLeavesTheDatabaseUntouched()
        Dim uid = AddStudent()
        Dim seed = Path.Combine(Application.StartupPath, "Backup", "OMRSheetDesigner.db")
        ' The seed's bytes are kept so Finally can restore it exactly after records are added to
        ' it.
        Dim original = File.ReadAllBytes(seed)
        Dim rescueZip = Path.Combine(Path.GetTempPath(), "OMR_BeforeReset_" & Guid.NewGuid().ToString("N") & ".zip")
        Try
            Using connection As New SqliteConnection("Data Source=" & seed & ";Pooling=False"), command = connection.CreateCommand()
                connection.Open()
                command.CommandText = "INSERT INTO Students (Student_UID, Student_Name) VALUES ('seed-record', 'Old record')"
                command.ExecuteNonQuery()
            End Using
            ' Calls by reflection wrap what the method throws, so the refusal is the
            ' InvalidDataException inside.
            Dim refused = Assert.Throws(Of TargetInvocationException)(
                Sub() CallMember(GetType(FormProgramPreferences), "MaintenanceResetWithSafety", New String() {"OMRSheetDesigner.db"}, rescueZip))
            Assert.IsType(Of InvalidDataException)(refused.InnerException)
            ' No rescue zip exists and the row is still there, so the seed is refused before
            ' anything is written.
            Assert.False(File.Exists(rescueZip))
            Assert.Equal(1L, CountStudents(OMRDatabaseManager.WorkingDatabasePath, uid))
        Finally
            File.WriteAllBytes(seed, original)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutALeaseThePolicyIsBankOnlyAndBlocksExportAndPrint()
        RemoveLicensingFiles()
        ' TryBlockOperation returns True when it blocks an operation: here printing, PDF export
        ' and backup are blocked, while saving a question is allowed.
        Assert.Equal(OMRLicenseReadOnlyPolicy.AccessMode.BankOnlyAccess, OMRLicenseReadOnlyPolicy.EvaluateCurrent().Mode)
        Assert.True(OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.ExamPdf"))
        Assert.True(OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Print.Direct"))
        Assert.True(OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.ExportExistingBackup, "DatabaseMaintenance.Backup"))
        Assert.False(OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveQuestion"))
    End Sub

    <Fact>
    Public Sub TamperedLeaseFileIsRefused()
        Dim deviceId = Guid.NewGuid().ToString("D").ToLowerInvariant()
        Dim deviceFile = Path.GetTempFileName()
        Try
            File.WriteAllText(deviceFile, deviceId)
            OMRLicenseLeaseClient.ImportExistingTestDevice(deviceFile)
            ' Base64url swaps + for - and / for _ and drops the padding.
            Dim base64Url = Function(bytes As Byte()) Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            Dim deviceHash As String
            Using hasher = SHA256.Create()
                ' The hash is SHA-256 over the prefix and the device id, as lowercase hex, so the
                ' claims name the device imported above.
                deviceHash = BitConverter.ToString(hasher.ComputeHash(Encoding.UTF8.GetBytes("OMRSheetDesigner-device-v1:" & deviceId))).Replace("-", "").ToLowerInvariant()
            End Using
            Dim now = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
            Dim claims = "{""typ"":""omr_license_lease_v1"",""iss"":""OMRSheetDesigner License API"",""aud"":""OMRSheetDesigner"",""subscription_status"":""active"",""plan_code"":""pro""," &
                """user_id"":1,""subscription_id"":1,""device_record_id"":1,""device_hash"":""" & deviceHash & """,""iat"":" & now & ",""nbf"":" & now & ",""exp"":" & (now + 3600) & "}"
            ' The 384 random bytes match the length of an RS256 signature under a 3072-bit key.
            ' Seed 7 gives the same bytes on every run.
            Dim signature(383) As Byte
            Dim random As New Random(7)
            random.NextBytes(signature)
            Dim ticket = "{""format"":""OMR-LICENSE-V1"",""algorithm"":""RS256"",""key_fingerprint"":""3D777BFCA465DB837C97B5A3B7D66682E94A8946FEDD50D4266EB74748E3A91D""," &
                """payload"":""" & base64Url(Encoding.UTF8.GetBytes(claims)) & """,""signature"":""" & base64Url(signature) & """}"
            ' The ticket is written encrypted with DPAPI for the current user.
            File.WriteAllBytes(Path.Combine(OMRUserStorage.Root, "Licensing", "signed-lease.bin"),
                               ProtectedData.Protect(Encoding.UTF8.GetBytes(ticket), Nothing, DataProtectionScope.CurrentUser))

            ' Even with current claims for this device, the random signature makes the ticket
            ' unverifiable, so no ticket is returned and printing stays blocked.
            Assert.Null(OMRLicenseLeaseClient.TryReadVerifiedTicket())
            Assert.Equal(OMRLicensePolicyEvaluator.LicenseDecision.MissingOrUnverifiableLease, OMRLicensePolicyEvaluator.EvaluateCurrent().Decision)
            Assert.True(OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Print.Direct"))
        Finally
            File.Delete(deviceFile)
            RemoveLicensingFiles()
        End Try
    End Sub

    <Fact>
    Public Sub SignInPromptShowsCancelOnItsBarAndCancelReturnsNoToken()
        ' The starting value is not Nothing, so the Null assertion shows that cancelling set the
        ' token.
        Dim token As String = "none yet"
        Dim barArea, cancelBounds As Rectangle
        RunClosingDialogs(Sub() token = OMRTurnstileLoginPrompt.RequestLoginToken(Nothing),
                          Sub(prompt)
                              ' The prompt has exactly one button, its Cancel.
                              Dim cancel = Descendants(prompt).OfType(Of Button)().Single()
                              barArea = cancel.Parent.ClientRectangle
                              cancelBounds = cancel.Bounds
                              cancel.PerformClick()
                          End Sub)
        ' The button's bounds are in its parent's coordinates, the same as the parent's client
        ' rectangle.
        Assert.True(barArea.Contains(cancelBounds), cancelBounds.ToString())
        Assert.Null(token)
    End Sub

    <Fact>
    Public Sub SubscriptionPolicyPreviewButtonShowsTheSimulatedExpiredPolicy()
        ' With no lease, the dialog's first report shows the current mode as BankOnlyAccess.
        RemoveLicensingFiles()
        Using form As New FormProgramPreferences()
            form.Show()
            Try
                form.Button4.PerformClick()
                Dim reports As New List(Of String)
                ' Find with True searches nested containers, so the button is found wherever it
                ' sits.
                Dim button = DirectCast(form.Controls.Find("ButtonSubscriptionReadOnlyPolicy", True).Single(), Button)
                RunClosingDialogs(Sub() button.PerformClick(),
                                  Sub(dialog)
                                      ' The dialog has one picker and one report box. The report
                                      ' is read before and after choosing the second entry, which
                                      ' simulates the expired policy.
                                      Dim picker = Descendants(dialog).OfType(Of ComboBox)().Single()
                                      Dim report = Descendants(dialog).OfType(Of TextBox)().Single()
                                      reports.Add(report.Text)
                                      picker.SelectedIndex = 1
                                      reports.Add(report.Text)
                                  End Sub)
                Assert.Contains("Access mode: BankOnlyAccess", reports(0))
                Assert.Contains("Access mode: FreePreparation", reports(1))
                Assert.Contains("ALLOW  Template.Save", reports(1))
                Assert.Contains("BLOCK  Print.Direct", reports(1))
            Finally
                form.Close()
            End Try
        End Using
    End Sub

    ' A bubble clicked on the test sheet stays marked when the grid is changed, and the sheet is drawn with the new grid.
    <Fact>
    Public Sub SvgQualityTest_ClickedBubbleStaysMarkedOnTheChangedGrid()
        Using form As New FormProgramPreferences()
            form.Show()
            Try
                form.Button2.PerformClick()
                Dim button = DirectCast(form.Controls.Find("ButtonSvgQualityTest", True).Single(), Button)
                Dim sheet As String = Nothing
                RunClosingDialogs(Sub() button.PerformClick(),
                                  Sub(dialog)
                                      ' The message is a JSON string literal, as the page would
                                      ' post it, and marks option B of question 2.
                                      DirectCast(GetField(dialog, "WebView2Preview"), Microsoft.Web.WebView2.WinForms.WebView2).CoreWebView2.RaiseWebMessage("""answer|2|B""")
                                      ' Changing the column count rebuilds the sheet, and the
                                      ' sheet built afterwards is kept.
                                      DirectCast(dialog.Controls.Find("NumericBubbleColumns", True).Single(), NumericUpDown).Value = 5
                                      sheet = CStr(CallMember(dialog, "BuildHtmlDocument"))
                                  End Sub)
                Assert.Contains("5 ROWS × 5 COLUMNS", sheet)
                ' The B mark on question 2 survives the grid change.
                Assert.Contains("<g class='option selected' data-question='2' data-option='B'>", sheet)
                ' Five columns give option E.
                Assert.Contains("data-question='5' data-option='E'", sheet)
            Finally
                form.Close()
            End Try
        End Using
    End Sub

End Class
