' Shows a modal dialog that hosts a WebView2 browser, loads the Turnstile verification page, and
' waits for the page to post a result over the web message bridge. RequestLoginToken opens
' ChallengeForm, and the form's Shown handler prepares the browser, attaches the navigation and
' message handlers, then navigates with the active language in the query. Navigation filtering and
' message handling both rely on IsOfficialPage, so only the one expected HTTPS page can load or
' deliver results. A valid message stores VerifiedToken and closes the dialog with OK, and
' RequestLoginToken then returns that token.
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Loads the production Turnstile page inside a WebView2 child window, then returns the
''' verified JavaScript bridge token to the internal license login flow.
''' </summary>
Friend NotInheritable Class OMRTurnstileLoginPrompt
    Private Const PageUrl As String = "https://omr-sheets.example/license-api/desktop-turnstile.php"

    ''' <summary>
    ''' Translation keys are prefixed with the class name, so L("Title", ...) looks up
    ''' "OMRTurnstileLoginPrompt.Title" and passes the English fallback along.
    ''' </summary>
    Private Shared Function L(key As String, fallback As String) As String
        Return OMRLanguageBridge.GetTranslation("OMRTurnstileLoginPrompt." & key, fallback)
    End Function

    Private Shared Function ActiveLanguage() As String
        ' A null code falls back to EN; otherwise it is trimmed and upper-cased, so " pt-br "
        ' becomes PT-BR, and a code outside the list, such as PL, also becomes EN. This list must
        ' match IsAllowedLanguageQuery, or the first navigation would be cancelled.
        Dim Code As String = If(OMRLanguageBridge.CurrentLanguageCode, "EN").Trim.ToUpperInvariant
        Select Case Code
            Case "AR", "BN", "DE", "EN", "ES", "FA", "FR", "HE", "HI", "ID", "IT",
                 "JA", "KO", "LA", "PT-BR", "RU", "ZH", "TH", "TR", "UR", "VI", "ZH-HANT"
                Return Code
            Case Else
                Return "EN"
        End Select
    End Function

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so it is used only through
    ''' its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the dialog ends any way other than OK, such as Cancel, Escape or
    ''' closing the window. Returns an empty string when the page reports Turnstile disabled, and
    ''' otherwise the posted token. The Using block disposes the form and its browser after the
    ''' result is read.
    ''' </summary>
    Friend Shared Function RequestLoginToken(owner As IWin32Window) As String
        Using Prompt As New ChallengeForm
            If Prompt.ShowDialog(owner) = DialogResult.OK Then
                Return Prompt.VerifiedToken
            End If
        End Using
        Return Nothing
    End Function

    Private NotInheritable Class ChallengeForm
        Inherits Form

        Private ReadOnly Browser As WebView2
        Private ReadOnly StatusLabel As Label
        Private ReadOnly _languageCode As String

        Friend Property VerifiedToken As String = Nothing

        Friend Sub New()
            _languageCode = ActiveLanguage()
            ' These four codes switch the intro and status labels to right-to-left alignment.
            Dim Rtl As Boolean = _languageCode = "AR" OrElse _languageCode = "FA" OrElse
                _languageCode = "HE" OrElse _languageCode = "UR"
            Text = L("Title", "OMR Sheet Designer — Security verification")
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ClientSize = New Size(555, 370)
            ' Size already includes the borders added around ClientSize, so the window cannot
            ' shrink below its initial layout.
            MinimumSize = Size
            AutoScaleMode = AutoScaleMode.Font
            ShowInTaskbar = False

            Dim Intro As New Label With {
                .Dock = DockStyle.Top,
                .Height = 55,
                .Padding = New Padding(16, 10, 16, 8),
                .Text = L("Intro", "Complete the Cloudflare check to sign in. No password is entered here."),
                .TextAlign = If(Rtl, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft),
                .RightToLeft = If(Rtl, RightToLeft.Yes, RightToLeft.No)
            }

            Browser = New WebView2 With {.Dock = DockStyle.Fill}

            Dim ButtonBar As New Panel With {
                .Dock = DockStyle.Bottom,
                .Size = New Size(ClientSize.Width, 58)
            }

            StatusLabel = New Label With {
                .AutoEllipsis = True,
                .Text = L("Loading", "Loading secure verification…"),
                .Location = New Point(14, 6),
                .Size = New Size(393, 45),
                .TextAlign = If(Rtl, ContentAlignment.MiddleRight, ContentAlignment.MiddleLeft),
                .RightToLeft = If(Rtl, RightToLeft.Yes, RightToLeft.No)
            }

            Dim CancelButton As New Button With {
                .Text = L("Cancel", "Cancel"),
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(440, 12),
                .Size = New Size(100, 32),
                .Anchor = (AnchorStyles.Top Or AnchorStyles.Right)
            }

            ButtonBar.Controls.Add(StatusLabel)
            ButtonBar.Controls.Add(CancelButton)
            ' Browser is added first and Intro last, and WinForms docks later-added controls
            ' first. The top and bottom strips therefore claim their edges, and the Fill browser
            ' takes the remaining space.
            Controls.Add(Browser)
            Controls.Add(ButtonBar)
            Controls.Add(Intro)
            ' Me is required because the local CancelButton shadows the form property; this makes
            ' Escape close the dialog with DialogResult.Cancel.
            Me.CancelButton = CancelButton
            AddHandler Shown, AddressOf StartChallengeAsync
        End Sub

        Private Shared Function IsOfficialPage(url As String) As Boolean
            Dim Parsed As Uri = Nothing
            If Not Uri.TryCreate(url, UriKind.Absolute, Parsed) Then
                Return False
            End If
            ' Every part must match: HTTPS on the default port, one of two host names, the exact
            ' case-sensitive path, no fragment, and either no query or a single supported lang
            ' parameter. A redirect to any other page fails this check.
            Return Parsed.Scheme = Uri.UriSchemeHttps AndAlso Parsed.IsDefaultPort AndAlso
                (String.Equals(Parsed.Host, "omr-sheets.example", StringComparison.OrdinalIgnoreCase) OrElse
                 String.Equals(Parsed.Host, "www.omr-sheets.example", StringComparison.OrdinalIgnoreCase)) AndAlso
                String.Equals(Parsed.AbsolutePath, "/license-api/desktop-turnstile.php", StringComparison.Ordinal) AndAlso
                (Parsed.Query.Length = 0 OrElse IsAllowedLanguageQuery(Parsed.Query)) AndAlso
                Parsed.Fragment.Length = 0
        End Function

        Private Shared Function IsAllowedLanguageQuery(query As String) As Boolean
            If Not query.StartsWith("?lang=", StringComparison.Ordinal) Then
                Return False
            End If
            ' Substring(6) drops the "?lang=" prefix, so "?lang=pt-br" yields PT-BR and is
            ' accepted. "?lang=EN&x=1" yields EN&X=1 and is rejected, so extra parameters never
            ' pass.
            Select Case query.Substring(6).ToUpperInvariant
                Case "AR", "BN", "DE", "EN", "ES", "FA", "FR", "HE", "HI", "ID", "IT",
                     "JA", "KO", "LA", "PT-BR", "RU", "ZH", "TH", "TR", "UR", "VI", "ZH-HANT"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Private Sub OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
            ' Cancelling here keeps the browser on the verification page, including when links or
            ' redirects inside it point elsewhere.
            If Not IsOfficialPage(e.Uri) Then
                e.Cancel = True
            End If
        End Sub

        Private Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
            ' The event can arrive after the dialog has closed, so the disposed label is not
            ' touched.
            If IsDisposed Then
                Return
            End If
            StatusLabel.Text = If(e.IsSuccess,
                L("Challenge", "Complete the Cloudflare challenge shown above."),
                L("PageError", "The verification page could not be loaded. Check your connection."))
        End Sub

        Private Sub OnWebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
            ' Messages whose source page fails IsOfficialPage are dropped without any status
            ' change.
            If IsDisposed OrElse Not IsOfficialPage(e.Source) Then
                Return
            End If
            ' Malformed JSON raises JsonException, which is swallowed, so a bad message leaves the
            ' dialog as it was.
            Try
                Using Document As JsonDocument = JsonDocument.Parse(e.WebMessageAsJson)
                    Dim Root As JsonElement = Document.RootElement
                    ' The expected shape is an object with a string kind, plus a string token for
                    ' turnstile-token; anything else is ignored and the dialog keeps waiting.
                    If Root.ValueKind <> JsonValueKind.Object Then
                        Return
                    End If
                    Dim KindValue As JsonElement
                    If Not Root.TryGetProperty("kind", KindValue) OrElse
                       KindValue.ValueKind <> JsonValueKind.String Then
                        Return
                    End If
                    Select Case KindValue.GetString
                        Case "turnstile-token"
                            Dim TokenValue As JsonElement
                            If Not Root.TryGetProperty("token", TokenValue) OrElse
                               TokenValue.ValueKind <> JsonValueKind.String Then
                                Return
                            End If
                            Dim Token As String = If(TokenValue.GetString, String.Empty)
                            ' A token of 19 or 2049 characters is ignored; lengths from 20 to 2048
                            ' are accepted.
                            If Token.Length < 20 OrElse Token.Length > 2048 Then
                                Return
                            End If
                            VerifiedToken = Token
                            ' Setting DialogResult before Close makes ShowDialog return OK, which
                            ' RequestLoginToken needs before it reads the token.
                            DialogResult = DialogResult.OK
                            Close()
                        Case "turnstile-disabled"
                            ' An empty token, unlike Nothing, tells the caller the dialog
                            ' succeeded without a check to pass.
                            VerifiedToken = String.Empty
                            DialogResult = DialogResult.OK
                            Close()
                        Case "turnstile-error"
                            ' Only the status text changes, and the dialog stays open.
                            StatusLabel.Text = L("Failure", "Verification failed. Close this window and try again.")
                    End Select
                End Using
            Catch ex As JsonException
            End Try
        End Sub

        Private Async Sub StartChallengeAsync(sender As Object, e As EventArgs)
            Try
                Await OMRWebView2Runtime.EnsureReadyAsync(Browser)
                ' The await can finish after the user has cancelled, so setup stops if the form is
                ' already disposed.
                If IsDisposed Then
                    Return
                End If
                ' Web messages must be enabled for the page's post to reach OnWebMessageReceived.
                Browser.CoreWebView2.Settings.IsWebMessageEnabled = True
                Browser.CoreWebView2.Settings.AreDevToolsEnabled = False
                ' Handlers are attached before Navigate so the first navigation already passes
                ' through OnNavigationStarting.
                AddHandler Browser.CoreWebView2.NavigationStarting, AddressOf OnNavigationStarting
                AddHandler Browser.CoreWebView2.WebMessageReceived, AddressOf OnWebMessageReceived
                AddHandler Browser.NavigationCompleted, AddressOf OnNavigationCompleted
                ' EscapeDataString leaves codes such as PT-BR unchanged, so the query is
                ' "?lang=PT-BR", which IsAllowedLanguageQuery accepts.
                Browser.CoreWebView2.Navigate(PageUrl & "?lang=" & Uri.EscapeDataString(_languageCode))
            Catch ex As Exception
                If Not IsDisposed Then
                    StatusLabel.Text = L("OpenError", "Unable to open verification. Check your connection or WebView2 Runtime.")
                End If
            End Try
        End Sub
    End Class
End Class
