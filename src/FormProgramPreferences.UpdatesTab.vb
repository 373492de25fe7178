' Builds and localizes two tabs of the preferences form: the Updates tab's text and the
' Subscription tab's controls. Each Updates string goes through UpdateLocalized, which asks
' OMRLanguageBridge for a translation and picks a fallback by language. The language comes from
' the unsaved combo selection when there is one, else the saved code, and Arabic also right-aligns
' the labels. The status line is chosen from _updatesState, the installed version is read from
' assembly attributes, and a semantic-version comparer decides ordering, rejecting bad text with
' JsonException. The Subscription tab is built in code once, then localized and wired, and closing
' the form cancels any pending update check.
Imports System.Globalization
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class FormProgramPreferences
    Inherits Form

    ''' <summary>
    ''' Rewrites every caption on the Updates tab from the current language and check state, so it
    ''' can run again after a language change or whenever _updatesState moves.
    ''' </summary>
    Private Sub RefreshUpdatesTabLanguage()
        ' Until the update controls exist, the labels below are unset fields, so the whole refresh
        ' is skipped rather than failing.
        If _updatesInitialized Then
            ' Arabic text reads right to left, so labels anchor to the right edge; every other
            ' language keeps left alignment.
            Dim alignment As ContentAlignment = If(IsArabicUpdatesLanguage(), ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft)
            Button2.Text = UpdateLocalized("UpdatesButton", "Software Updates", "Software Updates")
            TabPage2.Text = UpdateLocalized("UpdatesTab", "Updates", "Updates")
            _updatesTitleLabel.Text = UpdateLocalized("UpdatesTitle", "Software Updates", "Software Updates")
            _updatesInstalledVersionLabel.Text = UpdateLocalized("InstalledVersion", "Installed version", "Installed version") & Environment.NewLine & GetInstalledUpdatesVersion()
            ' No server version is known before a successful check, so an em dash stands in its
            ' place instead of an empty line.
            _updatesServerVersionLabel.Text = UpdateLocalized("ServerVersion", "Website version", "Website version") & Environment.NewLine & If(_updatesCurrentServerVersion.Length = 0, "—", _updatesCurrentServerVersion)
            ' While a check runs, the button caption says so, which keeps the button text and the
            ' status line below telling the same story.
            _updatesCheckButton.Text = If(_updatesState = UpdateCheckState.Checking, UpdateLocalized("Checking", "Checking...", "Checking..."), UpdateLocalized("CheckForUpdates", "Check for Updates", "Check for Updates"))
            _updatesNotesLabel.Text = UpdateLocalized("ReleaseNotes", "Release notes: ", "Release notes: ") & If(_updatesCurrentNotes.Length = 0, UpdateLocalized("NoReleaseNotes", "Not available", "Not available"), _updatesCurrentNotes)
            _updatesFooterLabel.Text = UpdateLocalized("DownloadNotActive", "Development mode: downloading and installing updates is not enabled yet.", "Development mode: downloading and installing updates is not enabled yet.")

            ' The success states share one colour and the failure states use Firebrick, so the
            ' label's colour tracks the outcome class as well as the wording.
            Select Case _updatesState
                Case UpdateCheckState.NotChecked
                    _updatesStatusLabel.Text = UpdateLocalized("NotChecked", "Click the button to check the official website.", "Click the button to check the official website.")
                    _updatesStatusLabel.ForeColor = Color.FromArgb(66, 79, 96)
                Case UpdateCheckState.Checking
                    _updatesStatusLabel.Text = UpdateLocalized("Connecting", "Connecting to the update server...", "Connecting to the update server...")
                    _updatesStatusLabel.ForeColor = Color.FromArgb(66, 79, 96)
                Case UpdateCheckState.NotPublished
                    _updatesStatusLabel.Text = UpdateLocalized("NotPublished", "Connection successful. No update has been published yet.", "Connection successful. No update has been published yet.")
                    _updatesStatusLabel.ForeColor = Color.FromArgb(51, 102, 76)
                Case UpdateCheckState.UpToDate
                    _updatesStatusLabel.Text = UpdateLocalized("UpToDate", "Your installed version is up to date.", "Your installed version is up to date.")
                    _updatesStatusLabel.ForeColor = Color.FromArgb(51, 102, 76)
                Case UpdateCheckState.UpdateAvailable
                    _updatesStatusLabel.Text = UpdateLocalized("UpdateAvailable", "A newer version is listed. Installation is not enabled yet.", "A newer version is listed. Installation is not enabled yet.")
                    _updatesStatusLabel.ForeColor = Color.FromArgb(156, 77, 104)
                Case UpdateCheckState.InvalidManifest
                    _updatesStatusLabel.Text = UpdateLocalized("InvalidManifest", "The website returned invalid update information.", "The website returned invalid update information.")
                    _updatesStatusLabel.ForeColor = Color.Firebrick
                ' Any state not listed above falls here, so a new or error state shows the
                ' connection message rather than leaving stale text.
                Case Else
                    _updatesStatusLabel.Text = UpdateLocalized("ConnectionError", "Unable to check updates. Check your Internet connection and try again.", "Unable to check updates. Check your Internet connection and try again.")
                    _updatesStatusLabel.ForeColor = Color.Firebrick
            End Select

            ' Alignment is applied after the texts so all six labels end with the same side,
            ' including the status label whose text changed in the Select.
            _updatesTitleLabel.TextAlign = alignment
            _updatesInstalledVersionLabel.TextAlign = alignment
            _updatesServerVersionLabel.TextAlign = alignment
            _updatesStatusLabel.TextAlign = alignment
            _updatesNotesLabel.TextAlign = alignment
            _updatesFooterLabel.TextAlign = alignment
        End If
    End Sub

    ''' <summary>
    ''' Decides whether Arabic fallbacks and right alignment apply. The live combo selection wins
    ''' over the saved code, so the tab follows a language the user has picked but not yet saved.
    ''' </summary>
    Private Function IsArabicUpdatesLanguage() As Boolean
        Dim languageCode = OMRLanguageBridge.GetSavedLanguageCode()
        If ComboBoxLanguage IsNot Nothing AndAlso ComboBoxLanguage.SelectedItem IsNot Nothing Then
            languageCode = ComboBoxLanguage.SelectedItem.ToString()
        End If

        ' The test matches "AR" or any "AR-" regional code in any case, so "ar-SA" counts while a
        ' code such as "ARA" does not.
        Return String.Equals(languageCode, "AR", StringComparison.OrdinalIgnoreCase) OrElse languageCode.StartsWith("AR-", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Looks up "FormProgramPreferences." plus the key. The fallback is used only when the bridge
    ''' has no translation, and it is chosen per call, so it follows the current language.
    ''' </summary>
    Private Function UpdateLocalized(key As String, englishText As String, arabicText As String) As String
        Dim fallbackText = If(IsArabicUpdatesLanguage(), arabicText, englishText)
        Return OMRLanguageBridge.GetTranslation($"FormProgramPreferences.{key}", fallbackText)
    End Function

    ''' <summary>
    ''' Returns the program's version as plain major.minor.patch text, suitable for
    ''' CompareSemanticVersions.
    ''' </summary>
    Private Shared Function GetInstalledUpdatesVersion() As String
        Dim programAssembly = Assembly.GetEntryAssembly()
        ' With no entry assembly, the assembly holding this form is read instead, so a version can
        ' still be found.
        If programAssembly Is Nothing Then
            programAssembly = Assembly.GetExecutingAssembly()
        End If

        Dim informationalVersion = TryCast(Attribute.GetCustomAttribute(programAssembly, GetType(AssemblyInformationalVersionAttribute)), AssemblyInformationalVersionAttribute)
        Dim version = If(informationalVersion Is Nothing, String.Empty, informationalVersion.InformationalVersion)
        ' A missing or blank informational version falls back to the application's product
        ' version.
        If String.IsNullOrWhiteSpace(version) Then
            version = Application.ProductVersion
        End If

        ' Build metadata after "+" is dropped, for example "2.1.0+abc123" becomes "2.1.0".
        Dim separatorIndex = version.IndexOf("+"c)
        If separatorIndex >= 0 Then
            version = version.Substring(0, separatorIndex)
        End If

        Return version.Trim()
    End Function

    ''' <summary>
    ''' Cancel only signals the token source; the running check that holds its token decides when to
    ''' stop, so the form can close without waiting.
    ''' </summary>
    Private Sub UpdatesCancelOnFormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _updatesCheckCancellation IsNot Nothing Then
            _updatesCheckCancellation.Cancel()
        End If
    End Sub

    ''' <summary>
    ''' Orders two semantic versions, returning a negative number, zero or a positive number. Major,
    ''' minor and patch compare numerically first, then prerelease tags. Build metadata never
    ''' counts, so "1.4.0+a" equals "1.4.0".
    ''' </summary>
    Private Shared Function CompareSemanticVersions(firstVersion As String, secondVersion As String) As Integer
        Dim firstMatch = ParseSemanticVersion(firstVersion)
        Dim secondMatch = ParseSemanticVersion(secondVersion)

        ' Groups 1 to 3 hold major, minor and patch. They compare as numbers, so "1.10.0" sorts
        ' above "1.9.0" where a text compare would not.
        For groupIndex As Integer = 1 To 3
            Dim firstNumber = Long.Parse(firstMatch.Groups(groupIndex).Value, CultureInfo.InvariantCulture)
            Dim secondNumber = Long.Parse(secondMatch.Groups(groupIndex).Value, CultureInfo.InvariantCulture)
            If firstNumber <> secondNumber Then
                Return firstNumber.CompareTo(secondNumber)
            End If
        Next

        Dim firstPrerelease = firstMatch.Groups(4).Value
        Dim secondPrerelease = secondMatch.Groups(4).Value
        ' A release outranks its own prerelease: "1.0.0" against "1.0.0-rc.1" returns 1, and the
        ' next check gives the mirror case -1.
        If firstPrerelease.Length = 0 AndAlso secondPrerelease.Length <> 0 Then
            Return 1
        End If

        If secondPrerelease.Length = 0 AndAlso firstPrerelease.Length <> 0 Then
            Return -1
        End If

        ' At this point either both prereleases are empty or both are present, so an empty first
        ' one means the versions are equal.
        If firstPrerelease.Length = 0 Then
            Return 0
        End If

        ' Prerelease identifiers are compared one dot-separated part at a time, up to the length
        ' of the shorter list.
        Dim firstIdentifiers = firstPrerelease.Split("."c)
        Dim secondIdentifiers = secondPrerelease.Split("."c)
        Dim sharedIdentifierCount = Math.Min(firstIdentifiers.Length, secondIdentifiers.Length)

        For identifierIndex As Integer = 0 To sharedIdentifierCount - 1
            Dim firstIdentifier = firstIdentifiers(identifierIndex)
            Dim secondIdentifier = secondIdentifiers(identifierIndex)
            Dim firstNumericValue As Long, secondNumericValue As Long
            ' NumberStyles.None accepts digits only, with no sign, spaces or separators, so "rc"
            ' or "x-1" are treated as text identifiers.
            Dim firstIsNumeric = Long.TryParse(firstIdentifier, NumberStyles.None, CultureInfo.InvariantCulture, firstNumericValue)
            Dim secondIsNumeric = Long.TryParse(secondIdentifier, NumberStyles.None, CultureInfo.InvariantCulture, secondNumericValue)

            ' Two numeric parts compare by value: "alpha.2" against "alpha.10" gives -1 because 2
            ' < 10.
            If firstIsNumeric AndAlso secondIsNumeric Then
                Dim numericResult = firstNumericValue.CompareTo(secondNumericValue)
                If numericResult <> 0 Then
                    Return numericResult
                End If
                Continue For
            End If

            ' A numeric part ranks below a text part, so "1.0.0-1" sorts before "1.0.0-beta".
            If firstIsNumeric <> secondIsNumeric Then
                Return If(firstIsNumeric, -1, 1)
            End If

            ' Text parts compare ordinally and the result is reduced to -1, 0 or 1 by Math.Sign.
            Dim textResult = String.CompareOrdinal(firstIdentifier, secondIdentifier)
            If textResult <> 0 Then
                Return Math.Sign(textResult)
            End If
        Next

        ' When all shared parts match, the longer list is greater: "alpha" against "alpha.1"
        ' returns -1.
        Return firstIdentifiers.Length.CompareTo(secondIdentifiers.Length)
    End Function

    ''' <summary>
    ''' Validates version text and returns the regex match whose groups CompareSemanticVersions
    ''' reads. A failure throws JsonException, so a handler for that type covers bad version values
    ''' along with bad JSON.
    ''' </summary>
    Private Shared Function ParseSemanticVersion(versionText As String) As Match
        If String.IsNullOrWhiteSpace(versionText) Then
            Throw New JsonException("Empty version value.")
        End If

        ' Core numbers may not have leading zeros. Group 4 captures the prerelease tag, and build
        ' metadata is matched but not captured. Surrounding whitespace is trimmed before matching.
        Dim semanticVersionMatch = Regex.Match(versionText.Trim(), "^(0|[1-9][0-9]*)\.(0|[1-9][0-9]*)\.(0|[1-9][0-9]*)(?:-([0-9A-Za-z.-]+))?(?:\+[0-9A-Za-z.-]+)?$", RegexOptions.CultureInvariant)
        If Not semanticVersionMatch.Success Then
            Throw New JsonException("Invalid semantic version: " & versionText)
        End If

        Return semanticVersionMatch
    End Function

    ''' <summary>
    ''' Builds the Subscription tab in code: a scrolling host holding a four-row layout with a
    ''' heading, two cards, a row of action buttons and an info note.
    ''' </summary>
    Private Sub InitializeSubscriptionTab()
        ' It runs at most once, and it also stops if the tab or its button is missing, or if the
        ' tab already holds controls, so content is never stacked twice.
        If _subscriptionTabInitialized OrElse TabPage4 Is Nothing OrElse Button4 Is Nothing OrElse TabPage4.Controls.Count > 0 Then
            Return
        End If

        ' The host scrolls while the inner layout keeps a fixed height, so a small window gets a
        ' scrollbar instead of squeezed rows.
        Dim subscriptionHost As New Panel() With {
            .Name = "PanelSubscriptionScrollHost",
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White
        }

        ' 506 pixels minus 20 of vertical padding leaves 486. The three fixed rows take 63 + 265 +
        ' 108 = 436, which leaves 50 for the percent row holding the info note.
        Dim contentLayout As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelSubscription",
            .Dock = DockStyle.Top,
            .Height = 506,
            .ColumnCount = 1,
            .RowCount = 4,
            .Margin = New Padding(0),
            .Padding = New Padding(14, 8, 14, 12),
            .BackColor = Color.White
        }
        With contentLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            ' The fixed rows hold, in order, the heading, the two cards and the action buttons.
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 63.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 265.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 108.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        End With

        Dim subscriptionHeading As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelSubscriptionHeading",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(2, 0, 2, 4)
        }
        With subscriptionHeading
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        End With

        _subscriptionTitleLabel = CreateSubscriptionLabel("LabelSubscriptionTitle", 15.0F, True)
        _subscriptionTitleLabel.ForeColor = Color.FromArgb(47, 54, 69)
        _subscriptionSubtitleLabel = CreateSubscriptionLabel("LabelSubscriptionSubtitle", 8.7F, False)
        _subscriptionSubtitleLabel.ForeColor = Color.DimGray
        subscriptionHeading.Controls.Add(_subscriptionTitleLabel, 0, 0)
        subscriptionHeading.Controls.Add(_subscriptionSubtitleLabel, 0, 1)
        contentLayout.Controls.Add(subscriptionHeading, 0, 0)

        Dim cardsLayout As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelSubscriptionCards",
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0)
        }
        With cardsLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 51.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 49.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        End With

        Dim accountCard As New Panel() With {
            .Name = "PanelSubscriptionAccount",
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(2, 1, 6, 2),
            .Padding = New Padding(10, 8, 10, 8)
        }

        Dim accountLayout As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelSubscriptionAccount",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 7,
            .Margin = New Padding(0)
        }
        With accountLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            ' These seven rows total 230 pixels, which fits the 265-pixel card row after the
            ' card's 3 of margin and 16 of padding.
            For Each rowHeight In {33.0F, 24.0F, 36.0F, 24.0F, 36.0F, 35.0F, 42.0F}
                .RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
            Next
        End With

        _subscriptionAccountHeading = CreateSubscriptionLabel("LabelSubscriptionAccountHeading", 11.0F, True)
        _subscriptionUserLabel = CreateSubscriptionLabel("LabelSubscriptionUser", 8.8F, False)
        _subscriptionPasswordLabel = CreateSubscriptionLabel("LabelSubscriptionPassword", 8.8F, False)
        ' The account box allows up to 254 characters and the password box up to 128.
        _subscriptionUserTextBox = New TextBox() With {.Name = "TextBoxSubscriptionAccount", .Dock = DockStyle.Fill, .Margin = New Padding(1, 2, 1, 3), .MaxLength = 254}
        ' Both boxes stay left to right even when the form mirrors for Arabic.
        _subscriptionUserTextBox.RightToLeft = RightToLeft.No
        _subscriptionUserTextBox.Font = New Font("Segoe UI", 9.2F, FontStyle.Regular)
        _subscriptionPasswordTextBox = New TextBox() With {.Name = "TextBoxSubscriptionPassword", .Dock = DockStyle.Fill, .Margin = New Padding(1, 2, 1, 3), .MaxLength = 128, .UseSystemPasswordChar = True}
        _subscriptionPasswordTextBox.RightToLeft = RightToLeft.No
        _subscriptionPasswordTextBox.Font = New Font("Segoe UI", 9.2F, FontStyle.Regular)

        Dim checksPanel As New FlowLayoutPanel() With {
            .Name = "PanelSubscriptionChecks",
            .Dock = DockStyle.Fill,
            .WrapContents = True,
            .Margin = New Padding(0)
        }
        ' Only the show-password box gets a handler here; the remember-me box is created enabled
        ' but has none attached in this method.
        _subscriptionShowPassword = New CheckBox() With {.Name = "CheckBoxSubscriptionShowPassword", .AutoSize = True, .Margin = New Padding(0, 5, 14, 0)}
        AddHandler _subscriptionShowPassword.CheckedChanged, AddressOf SubscriptionShowPassword_CheckedChanged
        _subscriptionRememberMe = New CheckBox() With {.Name = "CheckBoxSubscriptionRememberMe", .AutoSize = True, .Enabled = True, .Margin = New Padding(0, 5, 0, 0)}
        checksPanel.Controls.Add(_subscriptionShowPassword)
        checksPanel.Controls.Add(_subscriptionRememberMe)

        ' The activate button is the last account row, and it is enabled from the start, unlike
        ' the action buttons below.
        _subscriptionActivateButton = New Button() With {.Name = "ButtonSubscriptionActivate", .Dock = DockStyle.Fill, .Margin = New Padding(1, 3, 1, 3), .Enabled = True, .Font = New Font("Segoe UI", 9.2F, FontStyle.Bold)}
        accountLayout.Controls.Add(_subscriptionAccountHeading, 0, 0)
        accountLayout.Controls.Add(_subscriptionUserLabel, 0, 1)
        accountLayout.Controls.Add(_subscriptionUserTextBox, 0, 2)
        accountLayout.Controls.Add(_subscriptionPasswordLabel, 0, 3)
        accountLayout.Controls.Add(_subscriptionPasswordTextBox, 0, 4)
        accountLayout.Controls.Add(checksPanel, 0, 5)
        accountLayout.Controls.Add(_subscriptionActivateButton, 0, 6)
        accountCard.Controls.Add(accountLayout)
        cardsLayout.Controls.Add(accountCard, 0, 0)

        Dim licenseCard As New Panel() With {
            .Name = "PanelSubscriptionLicense",
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.FromArgb(250, 250, 252),
            .Margin = New Padding(6, 1, 2, 2),
            .Padding = New Padding(11, 8, 11, 8)
        }

        Dim licenseLayout As New TableLayoutPanel() With {
            .Name = "TableLayoutPanelSubscriptionLicense",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 7,
            .Margin = New Padding(0)
        }
        With licenseLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
            ' Rows 1 to 6 are 30 pixels each, one per license detail, below the 34-pixel heading
            ' row.
            For rowIndex As Integer = 1 To 6
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
            Next
        End With

        _subscriptionLicenseHeading = CreateSubscriptionLabel("LabelSubscriptionLicenseHeading", 11.0F, True)
        _subscriptionLicenseStatus = CreateSubscriptionLabel("LabelSubscriptionStatus", 9.0F, True)
        _subscriptionLicensePlan = CreateSubscriptionLabel("LabelSubscriptionPlan", 9.0F, False)
        _subscriptionLicenseStart = CreateSubscriptionLabel("LabelSubscriptionStart", 9.0F, False)
        _subscriptionLicenseExpiry = CreateSubscriptionLabel("LabelSubscriptionExpiry", 9.0F, False)
        _subscriptionLicenseRemaining = CreateSubscriptionLabel("LabelSubscriptionRemaining", 9.0F, False)
        _subscriptionLicenseAccount = CreateSubscriptionLabel("LabelSubscriptionLinkedAccount", 9.0F, False)
        _subscriptionLicenseStatus.ForeColor = Color.FromArgb(108, 111, 120)
        licenseLayout.Controls.Add(_subscriptionLicenseHeading, 0, 0)
        licenseLayout.Controls.Add(_subscriptionLicenseStatus, 0, 1)
        licenseLayout.Controls.Add(_subscriptionLicensePlan, 0, 2)
        licenseLayout.Controls.Add(_subscriptionLicenseStart, 0, 3)
        licenseLayout.Controls.Add(_subscriptionLicenseExpiry, 0, 4)
        licenseLayout.Controls.Add(_subscriptionLicenseRemaining, 0, 5)
        licenseLayout.Controls.Add(_subscriptionLicenseAccount, 0, 6)
        licenseCard.Controls.Add(licenseLayout)
        cardsLayout.Controls.Add(licenseCard, 1, 0)

        contentLayout.Controls.Add(cardsLayout, 0, 1)

        ' The button widths add up to 575 plus margins, so in a narrow tab the buttons wrap. Two
        ' rows of 42 + 6 = 96 pixels fit within the 108-pixel row after its top margin of 8.
        _subscriptionActions = New FlowLayoutPanel() With {
            .Name = "FlowLayoutPanelSubscriptionActions",
            .Dock = DockStyle.Fill,
            .WrapContents = True,
            .Margin = New Padding(0, 8, 0, 0)
        }
        _subscriptionRefreshButton = CreateSubscriptionDisabledButton("ButtonSubscriptionRefreshStatus", 150)
        _subscriptionSignOutButton = CreateSubscriptionDisabledButton("ButtonSubscriptionSignOut", 120)
        _subscriptionCreateAccountButton = CreateSubscriptionDisabledButton("ButtonSubscriptionCreateAccount", 145)
        _subscriptionManageButton = CreateSubscriptionDisabledButton("ButtonSubscriptionManage", 160)
        _subscriptionActions.Controls.Add(_subscriptionRefreshButton)
        _subscriptionActions.Controls.Add(_subscriptionSignOutButton)
        _subscriptionActions.Controls.Add(_subscriptionCreateAccountButton)
        _subscriptionActions.Controls.Add(_subscriptionManageButton)
        contentLayout.Controls.Add(_subscriptionActions, 0, 2)

        _subscriptionInfoLabel = CreateSubscriptionLabel("LabelSubscriptionPreviewNote", 8.5F, False)
        _subscriptionInfoLabel.ForeColor = Color.DimGray
        _subscriptionInfoLabel.Margin = New Padding(3, 2, 3, 2)
        contentLayout.Controls.Add(_subscriptionInfoLabel, 0, 3)

        subscriptionHost.Controls.Add(contentLayout)
        TabPage4.Controls.Add(subscriptionHost)
        ' The flag is set only after every control is attached, so any exception above leaves the
        ' tab eligible to be built again.
        _subscriptionTabInitialized = True
        RefreshSubscriptionTabLanguage()
        ' Wiring runs after the language refresh, once all fields referenced by the handlers have
        ' been created.
        SubscriptionWireAuthentication()
    End Sub

    ''' <summary>
    ''' Fixed-size docked labels with AutoEllipsis cut long translations with "..." instead of
    ''' overflowing the fixed row heights. Each call creates its own Font.
    ''' </summary>
    Private Shared Function CreateSubscriptionLabel(controlName As String, fontSize As Single, bold As Boolean) As Label
        Return New Label() With {
            .Name = controlName,
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", fontSize, If(bold, FontStyle.Bold, FontStyle.Regular)),
            .Margin = New Padding(2, 0, 2, 0),
            .BackColor = Color.Transparent
        }
    End Function

    ''' <summary>
    ''' Buttons are created disabled at a fixed 42-pixel height, with the width given by the caller
    ''' so each caption fits.
    ''' </summary>
    Private Shared Function CreateSubscriptionDisabledButton(controlName As String, buttonWidth As Integer) As Button
        Return New Button() With {
            .Name = controlName,
            .Size = New Size(buttonWidth, 42),
            .Margin = New Padding(2, 1, 7, 5),
            .Enabled = False,
            .UseVisualStyleBackColor = True
        }
    End Function

    ''' <summary>
    ''' Switches to the Subscription tab only once it has been built, so clicking before then does
    ''' nothing.
    ''' </summary>
    Private Sub Button4_OpenSubscriptionTab(sender As Object, e As EventArgs) Handles Button4.Click
        If _subscriptionTabInitialized AndAlso TabControl1 IsNot Nothing Then
            TabControl1.SelectedTab = TabPage4
            ' The text is refreshed on every visit so it matches the language currently chosen in
            ' the combo.
            RefreshSubscriptionTabLanguage()
        End If
    End Sub

    ''' <summary>
    ''' Toggles password masking when the check box changes.
    ''' </summary>
    Private Sub SubscriptionShowPassword_CheckedChanged(sender As Object, e As EventArgs)
        If _subscriptionPasswordTextBox IsNot Nothing Then
            ' A checked box shows the password as plain text, and clearing it restores the system
            ' mask character.
            _subscriptionPasswordTextBox.UseSystemPasswordChar = Not _subscriptionShowPassword.Checked
        End If
    End Sub

End Class
