' Dialog that lets the user choose numbering markers, either as typed characters or as one symbol
' from a fixed list. The constructor builds every control in code and places the two modes'
' controls over each other. ApplyInputMode shows one set and records the mode in CurrentInputMode.
' After the dialog closes, the caller reads DialogResult. OK means UsesSymbolEmoji decides whether
' SelectedSymbolEmoji or MarkerText holds the answer. Abort comes from Remove Numbering. Closing
' the window any other way yields Cancel.
Partial Friend NotInheritable Class QuestionPaperNumberingCustomizeDialog

    Private Enum NumberingInputMode
        Characters = 0
        SymbolEmoji = 1
    End Enum

    ''' <summary>
    ''' Starts in Characters mode. ApplyInputMode is the only code that changes it.
    ''' </summary>
    Private CurrentInputMode As NumberingInputMode = NumberingInputMode.Characters

    ''' <summary>
    ''' Backed directly by the text box, so it always returns the live text. The setter turns
    ''' Nothing into an empty string and puts the caret after the last character.
    ''' </summary>
    Public Property MarkerText As String
        Get
            Return TextBoxMarkers.Text
        End Get
        Set(value As String)
            TextBoxMarkers.Text = If(value, String.Empty)
            TextBoxMarkers.SelectionStart = TextBoxMarkers.TextLength
        End Set
    End Property

    ''' <summary>
    ''' Reports the mode chosen last. That mode decides which result property holds the answer, and
    ''' it is not reset when the dialog closes.
    ''' </summary>
    Public ReadOnly Property UsesSymbolEmoji As Boolean
        Get
            Return CurrentInputMode = NumberingInputMode.SymbolEmoji
        End Get
    End Property

    Public ReadOnly Property SelectedSymbolEmoji As String
        Get
            ' With no selection this returns an empty string, which the save handler rejects.
            If ComboBoxQuickSymbols.SelectedIndex < 0 Then Return String.Empty
            ' Concatenating with "" turns a Nothing from TryCast into an empty string, so this
            ' property never returns Nothing.
            Return TryCast(ComboBoxQuickSymbols.SelectedItem, String) & ""
        End Get
    End Property

    ''' <summary>
    ''' Both modes share the input positions (18, 84) and (18, 106). Only the Visible flags set by
    ''' ApplyInputMode decide which group the user sees.
    ''' </summary>
    Public Sub New()
        Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.Title", "Customize Numbering")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(520, 322)
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        Dim labelSource As New Label() With {
            .AutoSize = True,
            .Location = New Point(18, 14),
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.LabelSource", "Numbering source")
        }

        ButtonCharactersMode = New Button() With {
            .Name = "ButtonQuestionPaperNumberingCharactersMode",
            .Location = New Point(18, 36),
            .Size = New Size(236, 34),
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.ButtonCharactersMode", "Characters"),
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = False
        }

        ButtonSymbolEmojiMode = New Button() With {
            .Name = "ButtonQuestionPaperNumberingSymbolEmojiMode",
            .Location = New Point(266, 36),
            .Size = New Size(236, 34),
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.ButtonSymbolEmojiMode", "Symbols / Emoji"),
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = False
        }

        LabelCharacters = New Label() With {
            .AutoSize = True,
            .Location = New Point(18, 84),
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.LabelCharacters", "Characters")
        }

        ' Multiline with AcceptsReturn, so Enter adds a new line here instead of clicking the
        ' AcceptButton.
        TextBoxMarkers = New TextBox() With {
            .Name = "TextBoxQuestionPaperCustomNumbering",
            .Location = New Point(18, 106),
            .Size = New Size(484, 76),
            .Multiline = True,
            .AcceptsReturn = True,
            .ScrollBars = ScrollBars.Vertical,
            .RightToLeft = RightToLeft.No
        }

        LabelCharactersHint = New Label() With {
            .AutoSize = False,
            .Location = New Point(18, 188),
            .Size = New Size(484, 50),
            .ForeColor = Color.DimGray,
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.LabelCharactersHint", "Enter any sequence of letters or numbers in any language." & Environment.NewLine & "Examples: ABCD  1234 (Arabic lettering supported)")
        }

        LabelQuickSymbols = New Label() With {
            .AutoSize = True,
            .Location = New Point(18, 84),
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.LabelQuickSymbols", "Choose one symbol or emoji")
        }

        ' DropDownList forbids typed entries, so SelectedItem is always one of the listed strings
        ' or Nothing.
        ComboBoxQuickSymbols = New ComboBox() With {
            .Name = "ComboBoxQuestionPaperNumberingSymbols",
            .Location = New Point(18, 106),
            .Size = New Size(484, 38),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .IntegralHeight = False,
            .MaxDropDownItems = 14,
            .Font = New Font("Segoe UI Emoji", 14.0F, FontStyle.Regular)
        }
        ' Some entries end with U+FE0F, the emoji presentation selector. These are two-character
        ' strings and must be kept whole.
        ComboBoxQuickSymbols.Items.AddRange(New Object() {
            "●", "○", "◉", "◎", "■", "□", "◆", "◇", "▲", "△",
            "▶", "▷", "★", "☆", "❖", "✦", "✧", "✓", "✔", "✕",
            "✖", "☑", "☐", "☒", "➤", "➜", "➔", "➡" & ChrW(&HFE0F), "⭐", "❤" & ChrW(&HFE0F),
            "🔵", "🔴", "🟢", "🟡", "🔶", "🔷", "✅", "❌", "👉", "📌",
            "📝", "💡"
        })

        LabelSymbolHint = New Label() With {
            .AutoSize = False,
            .Location = New Point(18, 155),
            .Size = New Size(484, 60),
            .ForeColor = Color.DimGray,
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.LabelSymbolHint", "The selected symbol or emoji is used by itself and is repeated for every selected paragraph. It is never mixed with the saved characters.")
        }

        ButtonRemoveNumbering = New Button() With {
            .Name = "ButtonQuestionPaperRemoveNumbering",
            .Location = New Point(18, 274),
            .Size = New Size(142, 30),
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.ButtonRemoveNumbering", "Remove Numbering"),
            .UseVisualStyleBackColor = True
        }

        ButtonSaveCharacters = New Button() With {
            .Name = "ButtonQuestionPaperSaveNumberingCharacters",
            .Location = New Point(360, 274),
            .Size = New Size(142, 30),
            .Text = OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.ButtonSaveCharacters", "Save Characters"),
            .UseVisualStyleBackColor = True
        }

        Controls.Add(labelSource)
        Controls.Add(ButtonCharactersMode)
        Controls.Add(ButtonSymbolEmojiMode)
        Controls.Add(LabelCharacters)
        Controls.Add(TextBoxMarkers)
        Controls.Add(LabelCharactersHint)
        Controls.Add(LabelQuickSymbols)
        Controls.Add(ComboBoxQuickSymbols)
        Controls.Add(LabelSymbolHint)
        Controls.Add(ButtonRemoveNumbering)
        Controls.Add(ButtonSaveCharacters)

        AddHandler ButtonCharactersMode.Click, AddressOf ButtonCharactersMode_Click
        AddHandler ButtonSymbolEmojiMode.Click, AddressOf ButtonSymbolEmojiMode_Click
        AddHandler ButtonSaveCharacters.Click, AddressOf ButtonSaveCharacters_Click
        AddHandler ButtonRemoveNumbering.Click, AddressOf ButtonRemoveNumbering_Click
        ' Save is the AcceptButton, so Enter runs the same validation as a click, except while the
        ' multiline text box has focus.
        AcceptButton = ButtonSaveCharacters
        ' This runs before the form is visible, so it only sets visibility and button looks. Focus
        ' is handled later in OnShown.
        ApplyInputMode(NumberingInputMode.Characters)
    End Sub

    ''' <summary>
    ''' Focus is set here, after the form is shown, because a control that is not yet visible cannot
    ''' take focus. SelectAll lets typing replace a preset MarkerText.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If CurrentInputMode = NumberingInputMode.Characters Then
            TextBoxMarkers.Focus()
            TextBoxMarkers.SelectAll()
        Else
            ComboBoxQuickSymbols.Focus()
        End If
    End Sub

    Private Sub ButtonCharactersMode_Click(sender As Object, e As EventArgs)
        ApplyInputMode(NumberingInputMode.Characters)
    End Sub

    Private Sub ButtonSymbolEmojiMode_Click(sender As Object, e As EventArgs)
        ApplyInputMode(NumberingInputMode.SymbolEmoji)
    End Sub

    ''' <summary>
    ''' Switches which control group is visible, relabels the shared accept button and restyles both
    ''' mode buttons. The value in the hidden control is kept, not cleared.
    ''' </summary>
    Private Sub ApplyInputMode(inputMode As NumberingInputMode)
        CurrentInputMode = inputMode
        Dim characterMode As Boolean = inputMode = NumberingInputMode.Characters
        LabelCharacters.Visible = characterMode
        TextBoxMarkers.Visible = characterMode
        LabelCharactersHint.Visible = characterMode
        LabelQuickSymbols.Visible = Not characterMode
        ComboBoxQuickSymbols.Visible = Not characterMode
        LabelSymbolHint.Visible = Not characterMode
        ' One button serves both modes. Only its caption changes, and the click handler branches
        ' on CurrentInputMode.
        ButtonSaveCharacters.Text = If(characterMode, OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.ButtonSaveCharacters", "Save Characters"), OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.ButtonApplySymbol", "Apply Symbol"))

        SetModeButtonAppearance(ButtonCharactersMode, characterMode)
        SetModeButtonAppearance(ButtonSymbolEmojiMode, Not characterMode)

        ' Skipped while the dialog is hidden, so the call from the constructor does not try to
        ' move focus.
        If Visible Then
            If characterMode Then
                TextBoxMarkers.Focus()
            Else
                ComboBoxQuickSymbols.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' FlatAppearance takes effect only on flat-style buttons, which is why both mode buttons use
    ''' FlatStyle.Flat. The active button gets a thicker blue border.
    ''' </summary>
    Private Shared Sub SetModeButtonAppearance(modeButton As Button, isActive As Boolean)
        modeButton.BackColor = If(isActive, Color.FromArgb(220, 238, 255), SystemColors.Control)
        modeButton.ForeColor = SystemColors.ControlText
        modeButton.FlatAppearance.BorderSize = If(isActive, 2, 1)
        modeButton.FlatAppearance.BorderColor = If(isActive, Color.DodgerBlue, Color.Gray)
    End Sub

    ''' <summary>
    ''' Checks only the active mode: symbol mode needs a list selection, and character mode needs
    ''' text that is not blank. The hidden mode's value is neither checked nor cleared.
    ''' </summary>
    Private Sub ButtonSaveCharacters_Click(sender As Object, e As EventArgs)
        If CurrentInputMode = NumberingInputMode.SymbolEmoji Then
            ' The whitespace check also catches the empty string that SelectedSymbolEmoji returns
            ' when nothing is selected.
            If String.IsNullOrWhiteSpace(SelectedSymbolEmoji) Then
                MessageBox.Show(Me, OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.MessageChooseSymbol", "Choose one symbol or emoji."), OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.Title", "Customize Numbering"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                ComboBoxQuickSymbols.Focus()
                Return
            End If

            ' Returns early, so the character-text check below never runs in symbol mode.
            DialogResult = DialogResult.OK
            Close()
            Return
        End If

        ' Text made only of spaces or line breaks, such as "  \r\n", counts as empty and is
        ' refused. Accepted text is returned untrimmed.
        If String.IsNullOrWhiteSpace(TextBoxMarkers.Text) Then
            MessageBox.Show(Me, OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.MessageEnterCharacter", "Enter at least one character."), OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.Title", "Customize Numbering"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            TextBoxMarkers.Focus()
            Return
        End If

        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Abort tells the caller to remove numbering. It differs both from OK and from the Cancel that
    ''' closing the window yields.
    ''' </summary>
    Private Sub ButtonRemoveNumbering_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Abort
        Close()
    End Sub

End Class
