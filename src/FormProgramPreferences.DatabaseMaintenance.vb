' Builds two tabs of the preferences form and runs the maintenance tab's actions. The subscription
' tab's texts and right-to-left layout follow the selected language, and its sign-in fields are
' cleared when the form closes. The maintenance tab is built once from MaintenanceDatabaseNames as
' a grid with one row per database, each row holding a backup button and a reset button, plus a
' row that covers all databases. Backups copy a live SQLite file through the online backup API and
' then run integrity and foreign-key checks on the copy. The empty starter templates are checked
' against the live schema and must hold no user rows. A busy flag stops a second maintenance
' action from starting while one is running.
Imports System.Data
Imports System.Data.Common
Imports System.IO.Compression
Imports System.Text
Imports System.Net.Sockets
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.ComponentModel

Imports System.Security.Cryptography
Imports System.IO
Imports ZXing
Imports ZXing.Common
Imports Microsoft.Data.Sqlite
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.NetworkInformation

Partial Public Class FormProgramPreferences
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Re-applies every subscription label, button and cue banner in the current language. It
    ''' returns early until the tab's controls exist, because each assignment below needs them.
    ''' </summary>
    Private Sub RefreshSubscriptionTabLanguage()
        If Not _subscriptionTabInitialized Then Return

        ' One language check drives both the text alignment and the right-to-left settings further
        ' down.
        Dim arabic = IsArabicSubscriptionLanguage()
        Dim alignment = If(arabic, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft)

        Button4.Text = SubscriptionLocalized("SubscriptionButton", "Subscription", "Subscription")
        TabPage4.Text = SubscriptionLocalized("SubscriptionTab", "Subscription", "Subscription")
        _subscriptionTitleLabel.Text = SubscriptionLocalized("SubscriptionTitle", "Subscription & License", "Subscription & License")
        _subscriptionSubtitleLabel.Text = SubscriptionLocalized("SubscriptionAccountSignInSubtitle", "Sign in to your website account. Paid license activation comes later.", "Sign in to your website account. Paid license activation comes later.")
        _subscriptionAccountHeading.Text = SubscriptionLocalized("SubscriptionAccountHeading", "Website account", "Website account")
        _subscriptionUserLabel.Text = SubscriptionLocalized("SubscriptionLoginIdentifier", "Username or email", "Username or email")
        _subscriptionPasswordLabel.Text = SubscriptionLocalized("SubscriptionPassword", "Password", "Password")
        SetCueBanner(_subscriptionUserTextBox, SubscriptionLocalized("SubscriptionUserHint", "Your website account", "Your website account"))
        SetCueBanner(_subscriptionPasswordTextBox, SubscriptionLocalized("SubscriptionPasswordHint", "Enter your password", "Enter your password"))
        _subscriptionShowPassword.Text = SubscriptionLocalized("SubscriptionShowPassword", "Show password", "Show password")
        _subscriptionRememberMe.Text = SubscriptionLocalized("SubscriptionRememberMe", "Remember me", "Remember me")
        _subscriptionActivateButton.Text = SubscriptionLocalized("SubscriptionSignInAction", "Sign in", "Sign in")
        _subscriptionLicenseHeading.Text = SubscriptionLocalized("SubscriptionLicenseHeading", "License status", "License status")
        ' The license lines are reset to a not-connected status and dash placeholders each time
        ' the language changes.
        _subscriptionLicenseStatus.Text = SubscriptionLocalized("SubscriptionStatusCaption", "Status", "Status") & ": " & SubscriptionLocalized("SubscriptionNotConnected", "Not connected", "Not connected")
        _subscriptionLicensePlan.Text = SubscriptionLocalized("SubscriptionPlan", "Plan", "Plan") & ": —"
        _subscriptionLicenseStart.Text = SubscriptionLocalized("SubscriptionStart", "Start date", "Start date") & ": —"
        _subscriptionLicenseExpiry.Text = SubscriptionLocalized("SubscriptionExpiry", "Expiration date", "Expiration date") & ": —"
        _subscriptionLicenseRemaining.Text = SubscriptionLocalized("SubscriptionRemaining", "Days remaining", "Days remaining") & ": —"
        _subscriptionLicenseAccount.Text = SubscriptionLocalized("SubscriptionLinkedAccount", "Linked account", "Linked account") & ": —"
        _subscriptionRefreshButton.Text = SubscriptionLocalized("SubscriptionRefresh", "Refresh status", "Refresh status")
        _subscriptionSignOutButton.Text = SubscriptionLocalized("SubscriptionSignOut", "Sign out", "Sign out")
        _subscriptionCreateAccountButton.Text = SubscriptionLocalized("SubscriptionCreateAccount", "Create account", "Create account")
        _subscriptionManageButton.Text = SubscriptionLocalized("SubscriptionManage", "Manage / Renew", "Manage / Renew")
        _subscriptionInfoLabel.Text = SubscriptionLocalized(
            "SubscriptionAccountStageNote",
            "Account login is connected. Paid subscriptions and device activation are not active yet.",
            "Account login is connected. Paid subscriptions and device activation are not active yet.")

        ' Only labels are listed here. The two check boxes and the action panel get right-to-left
        ' handling of their own below, since their order needs RightToLeft or FlowDirection rather
        ' than TextAlign.
        For Each label In New Label() {
                _subscriptionTitleLabel, _subscriptionSubtitleLabel, _subscriptionAccountHeading, _subscriptionUserLabel,
                _subscriptionPasswordLabel, _subscriptionLicenseHeading, _subscriptionLicenseStatus,
                _subscriptionLicensePlan, _subscriptionLicenseStart, _subscriptionLicenseExpiry, _subscriptionLicenseRemaining,
                _subscriptionLicenseAccount, _subscriptionInfoLabel
            }
            label.TextAlign = alignment
        Next
        _subscriptionShowPassword.RightToLeft = If(arabic, RightToLeft.Yes, RightToLeft.No)
        _subscriptionRememberMe.RightToLeft = If(arabic, RightToLeft.Yes, RightToLeft.No)
        _subscriptionActions.FlowDirection = If(arabic, FlowDirection.RightToLeft, FlowDirection.LeftToRight)
        ' Runs last, so whatever it renders is applied on top of the placeholder license texts set
        ' above.
        SubscriptionRenderAuthenticationState()
    End Sub

    ''' <summary>
    ''' Puts "FormProgramPreferences." in front of the key and passes the English or Arabic text,
    ''' chosen by the current language, to the translation bridge.
    ''' </summary>
    Private Function SubscriptionLocalized(key As String, englishText As String, arabicText As String) As String
        Return OMRLanguageBridge.GetTranslation("FormProgramPreferences." & key, If(IsArabicSubscriptionLanguage(), arabicText, englishText))
    End Function

    ''' <summary>
    ''' An item selected in the language combo box overrides the saved code, so a language picked
    ''' but not yet saved already counts. It matches "AR" or any "AR-" code without regard to case:
    ''' "ar-SA" is true, "ARB" is false.
    ''' </summary>
    Private Function IsArabicSubscriptionLanguage() As Boolean
        Dim code = OMRLanguageBridge.GetSavedLanguageCode()
        If ComboBoxLanguage IsNot Nothing AndAlso ComboBoxLanguage.SelectedItem IsNot Nothing Then
            code = ComboBoxLanguage.SelectedItem.ToString()
        End If
        Return String.Equals(code, "AR", StringComparison.OrdinalIgnoreCase) OrElse
               code.StartsWith("AR-", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs on FormClosed and empties the password and user boxes. The null checks cover the case
    ''' where the subscription tab was never built.
    ''' </summary>
    Private Sub SubscriptionClearInputsOnClose(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _subscriptionPasswordTextBox IsNot Nothing Then _subscriptionPasswordTextBox.Clear()
        If _subscriptionUserTextBox IsNot Nothing Then _subscriptionUserTextBox.Clear()
    End Sub

#Region "Database maintenance"

    ''' <summary>
    ''' Refreshes the maintenance texts before switching to the tab, so the tab shows the current
    ''' language.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        RefreshDatabaseMaintenanceLanguage()
        TabControl1.SelectedTab = TabPage6
    End Sub

    ''' <summary>
    ''' Builds the maintenance grid once. The guard also returns when TabPage6 already holds
    ''' controls, and this matters because a second run would add the same keys to the three
    ''' dictionaries again, which throws.
    ''' </summary>
    Private Sub InitializeDatabaseMaintenanceTab()
        If _maintenanceInitialized OrElse TabPage6 Is Nothing OrElse Button6 Is Nothing OrElse TabPage6.Controls.Count > 0 Then Return

        Dim scrollPanel = New Panel With {
            .Name = "PanelDatabaseMaintenanceScroll",
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White,
            .Padding = New Padding(12)
        }
        ' Row count is the title row, the hint row, one row per database, the "all databases" row
        ' and the footer row. For three databases that gives 7 rows: indices 0 and 1 for the title
        ' and hint, 2 to 4 for the databases, 5 for the "all" row and 6 for the footer.
        Dim table = New TableLayoutPanel With {
            .Name = "TableLayoutPanelDatabaseMaintenance",
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .ColumnCount = 3,
            .RowCount = MaintenanceDatabaseNames.Length + 4,
            .Padding = New Padding(8),
            .BackColor = Color.White
        }
        ' The three column percentages add up to 100, with the widest column for the database
        ' name.
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 47.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26.5F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26.5F))
        ' Absolute row heights are added in the same order the rows are filled below, and there is
        ' one 57-point style per database.
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 43.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 62.0F))
        For i = 0 To MaintenanceDatabaseNames.Length - 1
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, 57.0F))
        Next
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 66.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 70.0F))

        _maintenanceTitle = New Label With {
            .Name = "LabelMaintenanceTitle",
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Font = New Font(Font.FontFamily, 15.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        table.Controls.Add(_maintenanceTitle, 0, 0)
        table.SetColumnSpan(_maintenanceTitle, 3)

        _maintenanceHint = New Label With {
            .Name = "LabelMaintenanceInstructions",
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .ForeColor = Color.DimGray,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        table.Controls.Add(_maintenanceHint, 0, 1)
        table.SetColumnSpan(_maintenanceHint, 3)

        ' Each database is placed at row index + 2, below the title and hint rows.
        For index = 0 To MaintenanceDatabaseNames.Length - 1
            Dim databaseName = MaintenanceDatabaseNames(index)
            Dim row = index + 2
            Dim nameLabel = New Label With {
                .Name = "LabelMaintenanceDB" & index.ToString(CultureInfo.InvariantCulture),
                .Text = databaseName,
                .Dock = DockStyle.Fill,
                .AutoEllipsis = True,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font(Font, FontStyle.Bold),
                .Margin = New Padding(6)
            }
            Dim backupButton = New Button With {
                .Name = "ButtonMaintenanceBackup" & index.ToString(CultureInfo.InvariantCulture),
                .Dock = DockStyle.Fill,
                .Margin = New Padding(6)
            }
            Dim resetButton = New Button With {
                .Name = "ButtonMaintenanceReset" & index.ToString(CultureInfo.InvariantCulture),
                .Dock = DockStyle.Fill,
                .Margin = New Padding(6)
            }
            ' databaseName is declared inside the loop body, so each lambda captures its own row's
            ' name and passes a one-element array.
            AddHandler backupButton.Click, Sub() MaintenanceBackupSelected({databaseName})
            AddHandler resetButton.Click, Sub() MaintenanceResetSelected({databaseName})
            ' The three dictionaries are keyed by database name, so the names must be unique,
            ' otherwise Add throws. RefreshDatabaseMaintenanceLanguage looks up these buttons by
            ' the same keys.
            _maintenanceRowLabels.Add(databaseName, nameLabel)
            _maintenanceSaveButtons.Add(databaseName, backupButton)
            _maintenanceResetButtons.Add(databaseName, resetButton)
            table.Controls.Add(nameLabel, 0, row)
            table.Controls.Add(backupButton, 1, row)
            table.Controls.Add(resetButton, 2, row)
        Next

        Dim allLabel = New Label With {
            .Name = "LabelMaintenanceAllDatabases",
            .Dock = DockStyle.Fill,
            .Text = "All databases",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font(Font, FontStyle.Bold),
            .Margin = New Padding(6)
        }
        table.Controls.Add(allLabel, 0, MaintenanceDatabaseNames.Length + 2)
        _maintenanceSaveAllButton = New Button With {.Name = "ButtonMaintenanceBackupAll", .Dock = DockStyle.Fill, .Margin = New Padding(6)}
        _maintenanceResetAllButton = New Button With {.Name = "ButtonMaintenanceResetAll", .Dock = DockStyle.Fill, .Margin = New Padding(6)}
        ' The "all" buttons pass the full name array. With more than one name,
        ' MaintenanceBackupSelected writes a ZIP instead of a single .db file.
        AddHandler _maintenanceSaveAllButton.Click, Sub() MaintenanceBackupSelected(MaintenanceDatabaseNames)
        AddHandler _maintenanceResetAllButton.Click, Sub() MaintenanceResetSelected(MaintenanceDatabaseNames)
        table.Controls.Add(_maintenanceSaveAllButton, 1, MaintenanceDatabaseNames.Length + 2)
        table.Controls.Add(_maintenanceResetAllButton, 2, MaintenanceDatabaseNames.Length + 2)

        _maintenanceFooter = New Label With {
            .Name = "LabelMaintenanceSafety",
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .ForeColor = Color.Firebrick,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(6)
        }
        table.Controls.Add(_maintenanceFooter, 0, MaintenanceDatabaseNames.Length + 3)
        table.SetColumnSpan(_maintenanceFooter, 3)

        scrollPanel.Controls.Add(table)
        TabPage6.Controls.Add(scrollPanel)
        ' The flag is set before the refresh call, because RefreshDatabaseMaintenanceLanguage does
        ' nothing while it is False.
        _maintenanceInitialized = True
        RefreshDatabaseMaintenanceLanguage()
    End Sub

    ''' <summary>
    ''' Uses the same language rule as IsArabicSubscriptionLanguage: the combo box selection first,
    ''' then the saved code, matching "AR" or "AR-…".
    ''' </summary>
    Private Function IsArabicMaintenanceLanguage() As Boolean
        Dim code = OMRLanguageBridge.GetSavedLanguageCode()
        If ComboBoxLanguage IsNot Nothing AndAlso ComboBoxLanguage.SelectedItem IsNot Nothing Then
            code = ComboBoxLanguage.SelectedItem.ToString()
        End If
        Return String.Equals(code, "AR", StringComparison.OrdinalIgnoreCase) OrElse code.StartsWith("AR-", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Puts the shared "FormProgramPreferences." prefix in front of the key and passes the English
    ''' or Arabic value, chosen by the current language, to the translation bridge.
    ''' </summary>
    Private Function MaintenanceText(key As String, englishValue As String, arabicValue As String) As String
        Return OMRLanguageBridge.GetTranslation("FormProgramPreferences." & key, If(IsArabicMaintenanceLanguage(), arabicValue, englishValue))
    End Function

    ''' <summary>
    ''' Sets every maintenance caption. The indexer lookups below expect
    ''' InitializeDatabaseMaintenanceTab to have filled the dictionaries for every name in
    ''' MaintenanceDatabaseNames.
    ''' </summary>
    Private Sub RefreshDatabaseMaintenanceLanguage()
        If Not _maintenanceInitialized Then Return
        Button6.Text = MaintenanceText("MaintenanceButton", "Maintenance", "Maintenance")
        TabPage6.Text = MaintenanceText("MaintenanceTab", "Maintenance", "Maintenance")
        _maintenanceTitle.Text = MaintenanceText("MaintenanceTitle", "Database Backup & Reset", "Database Backup & Reset")
        _maintenanceHint.Text = MaintenanceText("MaintenanceInstructions", "Save an individual database or all databases. Reset restores empty starter databases from Backup.", "Save an individual database or all databases. Reset restores empty starter databases from Backup.")
        For Each databaseName In MaintenanceDatabaseNames
            _maintenanceSaveButtons(databaseName).Text = MaintenanceText("MaintenanceSave", "Save backup", "Save backup")
            _maintenanceResetButtons(databaseName).Text = MaintenanceText("MaintenanceReset", "Clear / Reset", "Clear / Reset")
        Next
        _maintenanceSaveAllButton.Text = MaintenanceText("MaintenanceSaveAll", "Save all", "Save all")
        _maintenanceResetAllButton.Text = MaintenanceText("MaintenanceResetAll", "Clear all", "Clear all")
        _maintenanceFooter.Text = MaintenanceText("MaintenanceWarning", "Reset deletes existing records. An automatic emergency backup is created first. Close and restart the program afterward.", "Reset deletes existing records. An automatic emergency backup is created first. Close and restart the program afterward.")
    End Sub

    ''' <summary>
    ''' Returns the live database path that OMRUserStorage gives for this name.
    ''' </summary>
    Private Shared Function MaintenanceCurrentDatabase(name As String) As String
        Return OMRUserStorage.DatabasePath(name)
    End Function

    ''' <summary>
    ''' Looks for the empty starter template under the Backup folder next to the executable, first
    ''' directly and then in a "database" subfolder. The subfolder path is returned without checking
    ''' that it exists.
    ''' </summary>
    Private Shared Function MaintenanceEmptyDatabase(name As String) As String
        Dim backup = Path.Combine(Application.StartupPath, "Backup")
        Dim preferred = Path.Combine(backup, name)
        If File.Exists(preferred) Then Return preferred
        Return Path.Combine(backup, "database", name)
    End Function

    ''' <summary>
    ''' Returns the per-user UserBackups folder under local application data, creating it if needed.
    ''' Access and I/O errors are thrown on to the caller.
    ''' </summary>
    Private Shared Function MaintenanceRescueFolder() As String
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                  "OMRSheetDesigner", "UserBackups")
        Try
            Directory.CreateDirectory(folder)
            Return folder
        Catch ex As UnauthorizedAccessException
            Throw
        Catch ex As IOException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a new folder under the system temp path, named with a 32-digit GUID so that parallel
    ''' runs never share a folder.
    ''' </summary>
    Private Shared Function MaintenanceTemporaryDirectory() As String
        Dim tempDirectory = Path.Combine(Path.GetTempPath(), "OMR_DB_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tempDirectory)
        Return tempDirectory
    End Function

    ''' <summary>
    ''' Copies a database with SQLite's online backup, so the copy is consistent even if other
    ''' connections have the source open. The source is opened read-only, and the destination is
    ''' created if it does not exist.
    ''' </summary>
    Private Shared Sub MaintenanceSQLiteSnapshot(sourceFile As String, destinationFile As String)
        If Not File.Exists(sourceFile) Then Throw New FileNotFoundException("Database not found", sourceFile)
        Dim sourceBuilder = New SqliteConnectionStringBuilder With {
            .DataSource = sourceFile,
            .Mode = SqliteOpenMode.ReadOnly,
            .Cache = SqliteCacheMode.Private,
            .Pooling = False
        }
        ' Pooling is off, so both file handles are released when these Using blocks end.
        Using source = New SqliteConnection(sourceBuilder.ToString())
            Dim destinationBuilder = New SqliteConnectionStringBuilder With {
                .DataSource = destinationFile,
                .Mode = SqliteOpenMode.ReadWriteCreate,
                .Cache = SqliteCacheMode.Private,
                .Pooling = False
            }
            Using destination = New SqliteConnection(destinationBuilder.ToString())
                source.Open()
                destination.Open()
                source.BackupDatabase(destination)
            End Using
        End Using
        ' The check runs only after both connections are closed, so it reads the finished file. It
        ' throws if the copy is damaged.
        MaintenanceCheckIntegrity(destinationFile)
    End Sub

    ''' <summary>
    ''' Throws InvalidDataException unless the database passes both checks.
    ''' </summary>
    Private Shared Sub MaintenanceCheckIntegrity(dbFile As String)
        Dim builder = New SqliteConnectionStringBuilder With {.DataSource = dbFile, .Mode = SqliteOpenMode.ReadOnly, .Pooling = False}
        Using connection = New SqliteConnection(builder.ToString())
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = "PRAGMA integrity_check"
                ' integrity_check returns the single row "ok" when the file is sound. Otherwise
                ' ExecuteScalar returns the first problem row, which is then put into the
                ' exception message.
                Dim result = Convert.ToString(command.ExecuteScalar(), CultureInfo.InvariantCulture)
                If Not String.Equals(result, "ok", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("SQLite integrity check failed: " & dbFile & " (" & result & ")")
                End If
            End Using
            Using command = connection.CreateCommand()
                command.CommandText = "PRAGMA foreign_key_check"
                ' foreign_key_check returns one row per violation, so any row at all fails the
                ' check.
                Using reader = command.ExecuteReader()
                    If reader.Read() Then Throw New InvalidDataException("SQLite foreign-key check failed: " & dbFile)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a text fingerprint of the schema from each object's type, name, table and CREATE SQL.
    ''' Sorting by type and name keeps the result independent of the order in which objects were
    ''' created.
    ''' </summary>
    Private Shared Function MaintenanceSchemaSignature(dbFile As String) As String
        Dim sb As New StringBuilder()
        Dim builder = New SqliteConnectionStringBuilder With {.DataSource = dbFile, .Mode = SqliteOpenMode.ReadOnly, .Pooling = False}
        Using connection = New SqliteConnection(builder.ToString())
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT type, name, tbl_name, sql FROM sqlite_master WHERE name NOT LIKE 'sqlite_%' ORDER BY type, name"
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        For field = 0 To 3
                            ' Control character 30 ends each field and 31 ends each row, so
                            ' adjacent values cannot run together. A NULL sql value, as for
                            ' automatic indexes, becomes an empty string.
                            sb.Append(If(reader.IsDBNull(field), "", reader.GetString(field))).Append(ChrW(30))
                        Next
                        sb.Append(ChrW(31))
                    End While
                End Using
            End Using
        End Using
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Checks that a reset template can be used: it must pass the integrity checks, have exactly
    ''' the same schema text as the live file, and have no rows in its user tables.
    ''' </summary>
    Private Shared Sub MaintenanceValidateEmptySeed(name As String, emptyFile As String, activeFile As String)
        MaintenanceCheckIntegrity(emptyFile)
        ' The comparison is ordinal, so even a whitespace difference in a CREATE statement counts
        ' as a different schema.
        If Not String.Equals(MaintenanceSchemaSignature(emptyFile), MaintenanceSchemaSignature(activeFile), StringComparison.Ordinal) Then
            Throw New InvalidDataException("Different database schemas: " & name & ". Update the empty database template first.")
        End If
        Dim builder = New SqliteConnectionStringBuilder With {.DataSource = emptyFile, .Mode = SqliteOpenMode.ReadOnly, .Pooling = False}
        Using connection = New SqliteConnection(builder.ToString())
            connection.Open()
            Dim tables = New List(Of String)()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite_%'"
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        tables.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            For Each table In tables
                ' These four tables are skipped from the empty-row check, so the template may keep
                ' rows in them.
                If table = "DatabaseSchema" OrElse table = "QuestionTypes" OrElse table = "DifficultyLevels" OrElse table = "QuestionBankSettings" Then Continue For
                Using command = connection.CreateCommand()
                    ' The table name is put in double quotes with any embedded quote doubled. For
                    ' example a"b becomes "a""b".
                    command.CommandText = "SELECT COUNT(*) FROM """ & table.Replace(""""c.ToString(), """"c.ToString() & """"c.ToString()) & """"
                    If Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0 Then
                        Throw New InvalidDataException("The reset source has user records: " & name & "/" & table)
                    End If
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Backs up one database or a set of them to a file the user picks. It does nothing while
    ''' another maintenance action is running, and nothing if the license monitor blocks exports.
    ''' </summary>
    Private Sub MaintenanceBackupSelected(names As String())
        If _maintenanceBusy Then Return
        ' The operation is reported to the monitor before the block check, so it is recorded even
        ' when it is then refused.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.ExportExistingBackup, "DatabaseMaintenance.Backup")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.ExportExistingBackup, "DatabaseMaintenance.Backup") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If

        ' One name gives a .db file. More than one name gives a ZIP, and the dialog's filter,
        ' extension and default name follow that choice.
        Dim useZip = names.Length > 1
        Using saveDialog As New SaveFileDialog()
            saveDialog.Title = MaintenanceText("MaintenanceSaveTitle", "Save database backup", "Save database backup")
            saveDialog.Filter = If(useZip, "ZIP backup (*.zip)|*.zip", "SQLite database (*.db)|*.db")
            saveDialog.DefaultExt = If(useZip, "zip", "db")
            saveDialog.AddExtension = True
            saveDialog.OverwritePrompt = True
            ' The default name ends with the local time to the second. A single backup uses the
            ' database's file name without extension, for example "Questions_Backup_<time>.db".
            saveDialog.FileName = If(useZip,
                "OMR_AllDatabases_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip",
                Path.GetFileNameWithoutExtension(names(0)) & "_Backup_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".db")
            ' This call is outside the Try below, so if creating the folder fails, the error
            ' leaves the click handler instead of showing the backup error box.
            saveDialog.InitialDirectory = MaintenanceRescueFolder()
            If saveDialog.ShowDialog(Me) <> DialogResult.OK Then Return

            ' Compares full paths without regard to case against every live database and every
            ' empty template, not only the selected ones, so no program file can be chosen as the
            ' target.
            For Each navigationName In MaintenanceDatabaseNames
                If String.Equals(Path.GetFullPath(saveDialog.FileName),
                                 Path.GetFullPath(MaintenanceCurrentDatabase(navigationName)),
                                 StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(Path.GetFullPath(saveDialog.FileName),
                                 Path.GetFullPath(MaintenanceEmptyDatabase(navigationName)),
                                 StringComparison.OrdinalIgnoreCase) Then
                    MessageBox.Show(Me, MaintenanceText("MaintenanceBadDestination",
                                                       "Choose a separate backup file. Existing program databases cannot be overwritten.",
                                                       "Choose a separate backup file. Existing program databases cannot be overwritten."),
                                    OMRMessageBoxText.T("M090", "Database Backup"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            Next

            ' The busy flag covers only the backup itself and is reset in Finally. Any exception
            ' is shown to the user as "Backup failed" with its message.
            _maintenanceBusy = True
            Try
                MaintenanceCreateBackup(names, saveDialog.FileName, False)
                MessageBox.Show(Me, MaintenanceText("MaintenanceBackupSuccess", "Backup saved successfully:", "Backup saved successfully:") & Environment.NewLine & saveDialog.FileName,
                                OMRMessageBoxText.T("M090", "Database Backup"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, MaintenanceText("MaintenanceBackupError", "Backup failed:", "Backup failed:") & Environment.NewLine & ex.Message,
                                OMRMessageBoxText.T("M090", "Database Backup"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                _maintenanceBusy = False
            End Try
        End Using
    End Sub


#End Region

End Class
