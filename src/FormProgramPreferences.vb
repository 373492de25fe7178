Imports System.Net.Http
Imports System.Reflection
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FormProgramPreferences
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Guards InitializeAboutTab so the tab's controls are built only once, and lets
    ''' RefreshAboutTabLanguage do nothing until they exist.
    ''' </summary>
    Private _aboutTabInitialized As Boolean = False

    Private _aboutTitle As Label
    Private _aboutDescription As Label
    Private _aboutVersion As Label
    Private _aboutDeveloperLabel As Label
    Private _aboutCountryLabel As Label
    Private _aboutPlatformLabel As Label
    Private _aboutCopyrightLabel As Label

    Private _aboutCountryValue As Label
    Private _aboutPlatformValue As Label
    Private _aboutFooter As Label

    Private components As System.ComponentModel.IContainer

    Private Const MobileAppQrDestination As String = "https://q.me-qr.com/qayqcnoa"
    Private Const MobileAppQrImageFileName As String = "OMRGraderDownloadQR.png"

    Private _mobileTabInitialized As Boolean = False
    Private _mobileQrImage As Bitmap
    Private _mobileQrPanel As Panel
    Private _mobileTitle As Label
    Private _mobileSubtitle As Label
    Private _mobileInstructions As Label
    Private _mobileScanCaption As Label
    Private _mobileFooter As Label
    Private _mobileDownloadButton As Button
    Private _mobileGooglePlayButton As Button

    Private _subscriptionAccessToken As String = String.Empty
    Private _subscriptionSignedInAccount As String = String.Empty
    Private _subscriptionAccountEmail As String = String.Empty
    Private _subscriptionBusy As Boolean = False
    Private _subscriptionNotice As String = String.Empty
    Private _subscriptionAuthWired As Boolean = False
    Private _subscriptionImportDeviceButton As Button = Nothing
    Private _subscriptionScenarioTestButton As Button = Nothing
    Private _subscriptionRealPolicyButton As Button = Nothing
    Private _subscriptionInvalidLicenseTestsButton As Button = Nothing
    Private _subscriptionReadOnlyPolicyButton As Button = Nothing
    Private _subscriptionBillingPeriodLabel As Label = Nothing

    Private _selectedLanguageFilePath As String = String.Empty
    Private _eventsAttached As Boolean = False

    Private ReadOnly _translationList As New ListView()
    Private ReadOnly _saveTranslationsButton As New Button()
    ''' <summary>
    ''' Keys compare case-insensitively, so two keys that differ only in letter case map to one
    ''' pending entry.
    ''' </summary>
    Private ReadOnly _pendingTranslations As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private _loadingTranslationRows As Boolean = False

    Private _preferencesTabClipHost As Panel

    Private Const WindowsUpdateManifestUrl As String = "https://updates.example/Updates/windows.json"

    Private _updatesInitialized As Boolean = False
    Private _updatesState As UpdateCheckState = UpdateCheckState.NotChecked
    Private _updatesTitleLabel As Label
    Private _updatesInstalledVersionLabel As Label
    Private _updatesServerVersionLabel As Label
    Private _updatesStatusLabel As Label
    Private _updatesNotesLabel As Label
    Private _updatesCheckButton As Button
    Private _updatesFooterLabel As Label
    Private _updatesCurrentServerVersion As String = String.Empty
    Private _updatesCurrentNotes As String = String.Empty
    Private _updatesCheckCancellation As CancellationTokenSource

    Private _subscriptionTabInitialized As Boolean = False
    Private _subscriptionTitleLabel As Label
    Private _subscriptionSubtitleLabel As Label
    Private _subscriptionAccountHeading As Label
    Private _subscriptionUserLabel As Label
    Private _subscriptionPasswordLabel As Label
    Private _subscriptionUserTextBox As TextBox
    Private _subscriptionPasswordTextBox As TextBox
    Private _subscriptionShowPassword As CheckBox
    Private _subscriptionRememberMe As CheckBox
    Private _subscriptionActivateButton As Button
    Private _subscriptionLicenseHeading As Label
    Private _subscriptionLicenseStatus As Label
    Private _subscriptionLicensePlan As Label
    Private _subscriptionLicenseStart As Label
    Private _subscriptionLicenseExpiry As Label
    Private _subscriptionLicenseRemaining As Label
    Private _subscriptionLicenseAccount As Label
    Private _subscriptionRefreshButton As Button
    Private _subscriptionSignOutButton As Button
    Private _subscriptionCreateAccountButton As Button
    Private _subscriptionManageButton As Button
    Private _subscriptionInfoLabel As Label
    Private _subscriptionActions As FlowLayoutPanel

    Private _maintenanceInitialized As Boolean = False
    Private _maintenanceBusy As Boolean = False

    Private _maintenanceTitle As Label
    Private _maintenanceHint As Label
    Private _maintenanceFooter As Label
    Private _maintenanceSaveAllButton As Button
    Private _maintenanceResetAllButton As Button

    ''' <summary>
    ''' These three maps use the same case-insensitive keying, so lookups by database file name
    ''' ignore letter case.
    ''' </summary>
    Private ReadOnly _maintenanceRowLabels As New Dictionary(Of String, Label)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _maintenanceSaveButtons As New Dictionary(Of String, Button)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _maintenanceResetButtons As New Dictionary(Of String, Button)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A single shared client serves every instance of the form, and each request through it gives
    ''' up after 12 seconds.
    ''' </summary>
    Private Shared ReadOnly WindowsUpdatesHttpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(12)
    }

    Private Shared ReadOnly MaintenanceDatabaseNames As String() = {"OMRSheetDesigner.db", "QuestionBank.db"}

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeAboutTab()
        ' Returns when the tab is already built or when TabPage5 or Button5 is missing, so
        ' repeated calls never add a second layout.
        If _aboutTabInitialized OrElse TabPage5 Is Nothing OrElse Button5 Is Nothing Then
            Return
        End If

        ' The flag is set before any control is created, so if construction throws partway
        ' through, later calls still return early and do not retry.
        _aboutTabInitialized = True

        ' The layout is docked to the top and auto-sizes, while this host fills the tab and
        ' auto-scrolls. When the tab is shorter than the content, roughly 90+9+176+30 rows plus 22
        ' px of vertical padding, the host shows a scroll bar instead of squeezing the rows.
        Dim aboutScrollHost As New Panel With {
            .Name = "PanelAboutScrollHost",
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White
        }

        Dim aboutLayout As New TableLayoutPanel With {
            .Name = "TableLayoutPanelAbout",
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 4,
            .Margin = New Padding(0),
            .Padding = New Padding(18, 12, 18, 10),
            .BackColor = Color.White
        }
        aboutLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        ' Fixed row heights, in order: header 90, divider 9, details 176, footer 30 pixels.
        aboutLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 90.0F))
        aboutLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 9.0F))
        aboutLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 176.0F))
        aboutLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))

        Dim aboutHeaderLayout As New TableLayoutPanel With {
            .Name = "TableLayoutPanelAboutHeader",
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .BackColor = Color.White
        }
        ' The first column is a fixed 82 pixels for the icon, and the second takes all remaining
        ' width for the title stack.
        aboutHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82.0F))
        aboutHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        aboutHeaderLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))

        Dim aboutIcon As New PictureBox With {
            .Name = "PictureBoxAboutProgramIcon",
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(2, 4, 12, 8)
        }
        ' Loads the icon before the layout is assembled; if loading fails, the picture box simply
        ' stays empty.
        LoadAboutProgramIcon(aboutIcon)

        Dim aboutTitleLayout As New TableLayoutPanel With {
            .Name = "TableLayoutPanelAboutTitle",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0)
        }
        aboutTitleLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        ' The title gets 46% of the header height and the subtitle and version line get 27% each,
        ' so the larger bold title has the most room.
        aboutTitleLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 46.0F))
        aboutTitleLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 27.0F))
        aboutTitleLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 27.0F))

        _aboutTitle = NewAboutLabel("LabelAboutTitle", 17, True, Color.FromArgb(35, 48, 67))
        _aboutDescription = NewAboutLabel("LabelAboutDescription", 9.5F, False, Color.DimGray)
        _aboutVersion = NewAboutLabel("LabelAboutVersion", 9.5F, True, Color.FromArgb(171, 63, 105))

        ' These texts are placeholders; RefreshAboutTabLanguage at the end of this method replaces
        ' the subtitle and version with translated text.
        _aboutTitle.Text = "OMR Sheet Designer"
        _aboutDescription.Text = "Exam Design & Grading"
        _aboutVersion.Text = "Version " & GetAboutProductVersion()

        aboutTitleLayout.Controls.Add(_aboutTitle, 0, 0)
        aboutTitleLayout.Controls.Add(_aboutDescription, 0, 1)
        aboutTitleLayout.Controls.Add(_aboutVersion, 0, 2)

        aboutHeaderLayout.Controls.Add(aboutIcon, 0, 0)
        aboutHeaderLayout.Controls.Add(aboutTitleLayout, 1, 0)
        aboutLayout.Controls.Add(aboutHeaderLayout, 0, 0)

        Dim aboutDivider As New Panel With {
            .Name = "PanelAboutDivider",
            .Dock = DockStyle.Top,
            .Height = 1,
            .Margin = New Padding(0, 3, 0, 5),
            .BackColor = Color.FromArgb(224, 228, 234)
        }
        aboutLayout.Controls.Add(aboutDivider, 0, 1)

        Dim aboutDetailsLayout As New TableLayoutPanel With {
            .Name = "TableLayoutPanelAboutDetails",
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4,
            .Margin = New Padding(0, 1, 0, 0),
            .BackColor = Color.White
        }
        aboutDetailsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.0F))
        aboutDetailsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 67.0F))
        ' Row heights 36, 0, 36 and 64 pixels total 136, which fits inside the 176-pixel details
        ' row. Row 1, the country row, has zero height and is also hidden in
        ' RefreshAboutTabLanguage.
        aboutDetailsLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        aboutDetailsLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0.0F))
        aboutDetailsLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        aboutDetailsLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0F))

        _aboutDeveloperLabel = NewAboutLabel("LabelAboutDeveloperCaption", 9.5F, True, Color.FromArgb(78, 86, 100))
        _aboutCountryLabel = NewAboutLabel("LabelAboutCountryCaption", 9.5F, True, Color.FromArgb(78, 86, 100))
        _aboutPlatformLabel = NewAboutLabel("LabelAboutPlatformCaption", 9.5F, True, Color.FromArgb(78, 86, 100))
        _aboutCopyrightLabel = NewAboutLabel("LabelAboutCopyrightCaption", 9.5F, True, Color.FromArgb(78, 86, 100))

        _aboutCountryValue = NewAboutLabel("LabelAboutCountryValue", 9.5F, False, Color.FromArgb(39, 48, 60))
        _aboutPlatformValue = NewAboutLabel("LabelAboutPlatformValue", 9.5F, False, Color.FromArgb(39, 48, 60))

        Dim aboutDeveloperValue As Label = NewAboutLabel("LabelAboutDeveloperValue", 9.5F, False, Color.FromArgb(39, 48, 60))
        aboutDeveloperValue.Text = "OMRSheetDesigner"

        Dim aboutCopyrightValue As Label = NewAboutLabel("LabelAboutCopyrightValue", 9, False, Color.FromArgb(39, 48, 60))
        aboutCopyrightValue.Text = GetAboutCopyright()
        ' Turning ellipsis off means text that overflows the 64-pixel row is not replaced by a
        ' trailing ellipsis.
        aboutCopyrightValue.AutoEllipsis = False

        aboutDetailsLayout.Controls.Add(_aboutDeveloperLabel, 0, 0)
        aboutDetailsLayout.Controls.Add(aboutDeveloperValue, 1, 0)
        aboutDetailsLayout.Controls.Add(_aboutCountryLabel, 0, 1)
        aboutDetailsLayout.Controls.Add(_aboutCountryValue, 1, 1)
        aboutDetailsLayout.Controls.Add(_aboutPlatformLabel, 0, 2)
        aboutDetailsLayout.Controls.Add(_aboutPlatformValue, 1, 2)
        aboutDetailsLayout.Controls.Add(_aboutCopyrightLabel, 0, 3)
        aboutDetailsLayout.Controls.Add(aboutCopyrightValue, 1, 3)
        aboutLayout.Controls.Add(aboutDetailsLayout, 0, 2)

        _aboutFooter = NewAboutLabel("LabelAboutFooter", 8.5F, False, Color.Gray)
        ' Builds an italic copy of the label's existing 8.5-point font, keeping the family and
        ' size set by NewAboutLabel.
        _aboutFooter.Font = New Font(_aboutFooter.Font, FontStyle.Italic)
        aboutLayout.Controls.Add(_aboutFooter, 0, 3)

        aboutScrollHost.Controls.Add(aboutLayout)
        TabPage5.Controls.Add(aboutScrollHost)

        ' Applies the current language right after building, so the tab never shows untranslated
        ' captions.
        RefreshAboutTabLanguage()
    End Sub

    ''' <summary>
    ''' Selecting the tab and refreshing does not build it. If InitializeAboutTab has not run yet,
    ''' the refresh returns early and the tab shows only what the designer put there.
    ''' </summary>
    Private Sub Button5_OpenAboutTab(sender As Object, e As EventArgs) Handles Button5.Click
        If TabControl1 Is Nothing OrElse TabPage5 Is Nothing Then
            Return
        End If

        TabControl1.SelectedTab = TabPage5
        RefreshAboutTabLanguage()
    End Sub

    Private Sub RefreshAboutTabLanguage()
        ' Every label used below is created in InitializeAboutTab, so this check prevents null
        ' references before construction.
        If Not _aboutTabInitialized Then Return

        ' The alignment is chosen once per refresh and applied to every label except the title,
        ' which keeps its default MiddleLeft.
        Dim alignment As ContentAlignment = If(IsArabicAboutLanguage(), ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft)

        Button5.Text = AboutLanguageText("AboutButton", "About", "About")
        TabPage5.Text = AboutLanguageText("AboutTab", "About", "About")

        ' The title is reset to a fixed string and is never looked up for translation.
        _aboutTitle.Text = "OMR Sheet Designer"
        _aboutDescription.Text = AboutLanguageText("AboutSubtitle", "Exam Design & Grading", "Exam Design & Grading")
        _aboutVersion.Text = AboutLanguageText("AboutVersion", "Version", "Version") & " " & GetAboutProductVersion()

        _aboutDeveloperLabel.Text = AboutLanguageText("AboutPublisher", "Publisher", "Publisher")
        ' The country caption and value are cleared and hidden, matching the zero-height row given
        ' to them in the details grid.
        _aboutCountryLabel.Text = String.Empty
        _aboutCountryLabel.Visible = False
        _aboutCountryValue.Visible = False
        _aboutPlatformLabel.Text = AboutLanguageText("AboutPlatform", "Platform", "Platform")
        _aboutCopyrightLabel.Text = AboutLanguageText("AboutCopyright", "Copyright", "Copyright")

        _aboutCountryValue.Text = String.Empty
        _aboutPlatformValue.Text = AboutLanguageText("AboutPlatformValue", "Windows / .NET 8", "Windows / .NET 8")
        _aboutFooter.Text = AboutLanguageText("AboutProductFooter", "OMRSheetDesigner — Exam Design & Grading", "OMRSheetDesigner — Exam Design & Grading")

        _aboutDescription.TextAlign = alignment
        _aboutVersion.TextAlign = alignment
        _aboutDeveloperLabel.TextAlign = alignment
        _aboutCountryLabel.TextAlign = alignment
        _aboutPlatformLabel.TextAlign = alignment
        _aboutCopyrightLabel.TextAlign = alignment
        _aboutCountryValue.TextAlign = alignment
        _aboutPlatformValue.TextAlign = alignment
        _aboutFooter.TextAlign = alignment
    End Sub

    ''' <summary>
    ''' Prefixes the key with the form name, so "AboutTab" is looked up as
    ''' "FormProgramPreferences.AboutTab". The English or Arabic argument is passed as the fallback,
    ''' depending on the language. In every call in this class the two arguments are identical, so
    ''' the fallback text is the same either way.
    ''' </summary>
    Private Function AboutLanguageText(key As String, englishText As String, arabicText As String) As String
        Dim fallback = If(IsArabicAboutLanguage(), arabicText, englishText)
        Return OMRLanguageBridge.GetTranslation("FormProgramPreferences." & key, fallback)
    End Function

    Private Function IsArabicAboutLanguage() As Boolean
        ' Starts from the saved language code but prefers the combo box's current selection when
        ' one exists, so the result follows what is selected even before it is saved.
        Dim language = OMRLanguageBridge.GetSavedLanguageCode()

        If ComboBoxLanguage IsNot Nothing AndAlso ComboBoxLanguage.SelectedItem IsNot Nothing Then
            language = ComboBoxLanguage.SelectedItem.ToString()
        End If

        ' Matches "AR" exactly or any code beginning with "AR-", ignoring case. For example, "ar"
        ' and "ar-SA" give True, while "ARM" gives False because it neither equals "AR" nor starts
        ' with "AR-".
        Return String.Equals(language, "AR", StringComparison.OrdinalIgnoreCase) OrElse
               language.StartsWith("AR-", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function GetAboutProductVersion() As String
        ' GetEntryAssembly can return Nothing when the process was not started from a managed
        ' executable; the fallback is the assembly containing this form.
        Dim assembly = System.Reflection.Assembly.GetEntryAssembly()

        If assembly Is Nothing Then
            assembly = System.Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim informationalVersion = TryCast(
            Attribute.GetCustomAttribute(assembly, GetType(AssemblyInformationalVersionAttribute)),
            AssemblyInformationalVersionAttribute)

        Dim version = If(informationalVersion Is Nothing, String.Empty, informationalVersion.InformationalVersion)

        ' Falls back to Application.ProductVersion when the informational version attribute is
        ' missing or blank.
        If String.IsNullOrWhiteSpace(version) Then
            version = Application.ProductVersion
        End If

        ' Drops build metadata after the first plus sign. For example, "1.4.0+9f2c" becomes
        ' "1.4.0", and a version without "+" is returned unchanged.
        Dim plusIndex = version.IndexOf("+"c)

        If plusIndex >= 0 Then
            version = version.Substring(0, plusIndex)
        End If

        Return version
    End Function

    Private Shared Function GetAboutCopyright() As String
        Dim assembly = System.Reflection.Assembly.GetEntryAssembly()

        If assembly Is Nothing Then
            assembly = System.Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim copyrightAttribute = TryCast(
            Attribute.GetCustomAttribute(assembly, GetType(AssemblyCopyrightAttribute)),
            AssemblyCopyrightAttribute)

        ' The attribute's text is used only when it is present and not blank; otherwise the
        ' built-in notice below is returned.
        If copyrightAttribute IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(copyrightAttribute.Copyright) Then
            Return copyrightAttribute.Copyright
        End If

        Return "Copyright © 2026 OMRSheetDesigner. All rights reserved."
    End Function

    Private Shared Sub LoadAboutProgramIcon(target As PictureBox)
        Try
            ' ToBitmap makes a new bitmap from the icon, so the picture box keeps a usable image
            ' after the Using block disposes the icon.
            Using icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)

                If icon IsNot Nothing Then
                    target.Image = icon.ToBitmap()
                End If

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates a fixed-size label that fills its table cell, so the table, not the text, sets the
    ''' size. Text that does not fit is cut with an ellipsis by default. Every About label uses this
    ''' factory, and only the font size, weight and colour vary between them.
    ''' </summary>
    Private Shared Function NewAboutLabel(controlName As String,
                                      size As Single,
                                      isBold As Boolean,
                                      foreColor As Color) As Label

        Return New Label With {
        .Name = controlName,
        .Dock = DockStyle.Fill,
        .Margin = New Padding(2, 1, 4, 1),
        .AutoSize = False,
        .AutoEllipsis = True,
        .TextAlign = ContentAlignment.MiddleLeft,
        .ForeColor = foreColor,
        .BackColor = Color.Transparent,
        .Font = New Font("Segoe UI", size, If(isBold, FontStyle.Bold, FontStyle.Regular))
    }

    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the components
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
