' A dialog for building a string of symbols by clicking buttons grouped by category, then
' returning it with a font family and point size through SelectedSymbols, SelectedFontFamily and
' SelectedSizePt. The constructor fills Groups, creates one tab and flow panel per group (looked
' up by group name in _panels), and calls ReloadVisibleSymbols to fill every panel with buttons
' that match the search text. SymbolClicked appends a symbol to the edit box, and Backspace, Clear
' and Copy edit or export that text. InsertClicked closes with DialogResult.OK only when the box
' holds non-whitespace text. CategoryChanged keeps the font chooser set to the active tab's group
' font, and PrepareForQuestionBank switches to the Emoji tab and relabels the dialog.
Imports System.Globalization
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class FormOMRSymbolPicker
    Inherits Form

    ''' <summary>
    ''' Prefixes every key with "FormOMRSymbolPicker." and passes the English text as the fallback,
    ''' so the fallback is also the key's default wording.
    ''' </summary>
    Private Shared Function TR(ByVal key As String, ByVal englishFallback As String) As String
        Return OMRLanguageBridge.T("FormOMRSymbolPicker." & key, englishFallback)
    End Function

    ''' <summary>
    ''' Spaces are removed to build the key, so "Greek Letters" becomes key "CategoryGreekLetters"
    ''' with "Greek Letters" as its fallback.
    ''' </summary>
    Private Shared Function CategoryLabel(ByVal groupName As String) As String
        Return TR("Category" & groupName.Replace(" ", String.Empty), groupName)
    End Function

    ''' <summary>
    ''' Holds one category's symbols and the font used to draw its buttons; Name also keys _panels
    ''' and identifies the tab in PrepareForQuestionBank.
    ''' </summary>
    Private NotInheritable Class SymbolGroup
        Public ReadOnly Name As String
        Public ReadOnly Items() As String
        Public ReadOnly FontName As String

        Public Sub New(ByVal groupName As String, ByVal fontFamily As String, ByVal symbols As String)
            Name = groupName
            FontName = fontFamily
            ' Symbols are separated by spaces with empty entries dropped, so a multi-code-point
            ' symbol such as an emoji with a variation selector stays one item, but no symbol may
            ' contain a space.
            Items = symbols.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        End Sub
    End Class

    Private ReadOnly Groups As List(Of SymbolGroup)
    ''' <summary>
    ''' Uses an ordinal key, so two groups with the same Name would make the Add in the constructor
    ''' throw ArgumentException.
    ''' </summary>
    Private ReadOnly _panels As New Dictionary(Of String, FlowLayoutPanel)(StringComparer.Ordinal)

    Public ReadOnly Property SelectedSymbols() As String
        Get
            Return _selected.Text
        End Get
    End Property

    Public ReadOnly Property SelectedFontFamily() As String
        Get
            ' The fallback only applies when nothing is selected; the chooser is a DropDownList
            ' set to index 0, so a selection normally exists.
            Return If(TryCast(_fontChooser.SelectedItem, String), "Segoe UI Symbol")
        End Get
    End Property

    Public ReadOnly Property SelectedSizePt() As Double
        Get
            ' The numeric chooser is limited to 8 through 72 points, so the result stays in that
            ' range.
            Return CDbl(_sizeChooser.Value)
        End Get
    End Property

    Public Sub New()
        ' The list order sets the tab order, which PrepareForQuestionBank and CategoryChanged rely
        ' on to map a tab index back to its group.
        Groups = New List(Of SymbolGroup) From {
            New SymbolGroup("Mathematics", "Cambria Math",
                "+ − ± ∓ × ÷ ⋅ ∙ = ≠ ≈ ≡ ≅ < > ≤ ≥ ∞ √ ∛ ∜ ∑ ∏ ∫ ∮ ∂ ∇ ∆ ∈ ∉ ∋ ∅ ⊂ ⊃ ⊆ ⊇ ∪ ∩ ∀ ∃ ∄ ∴ ∵ ∝ ∠ ∟ ⊥ ∥ ∼ ∧ ∨ ⊕ ⊗ ∎ ℕ ℤ ℚ ℝ ℂ"),
            New SymbolGroup("Arrows", "Segoe UI Symbol",
                "← → ↑ ↓ ↔ ↕ ↖ ↗ ↘ ↙ ↚ ↛ ↜ ↝ ↞ ↠ ↢ ↣ ↤ ↦ ↩ ↪ ↫ ↬ ↭ ↯ ↰ ↱ ↲ ↳ ↴ ↵ ↶ ↷ ↺ ↻ ↼ ↽ ↾ ↿ ⇀ ⇁ ⇂ ⇃ ⇄ ⇅ ⇆ ⇇ ⇈ ⇉ ⇊ ⇋ ⇌ ⇍ ⇎ ⇏ ⇐ ⇒ ⇑ ⇓ ⇔ ⇕ ⇖ ⇗ ⇘ ⇙ ⇚ ⇛ ⇜ ⇝ ⇞ ⇟ ⇠ ⇢ ⇤ ⇥ ⟵ ⟶ ⟷ ⟸ ⟹ ⟺"),
            New SymbolGroup("Greek Letters", "Cambria Math",
                "α β γ δ ε ζ η θ ι κ λ μ ν ξ ο π ρ σ ς τ υ φ χ ψ ω Α Β Γ Δ Ε Ζ Η Θ Ι Κ Λ Μ Ν Ξ Ο Π Ρ Σ Τ Υ Φ Χ Ψ Ω ϕ ϑ ϖ ϵ"),
            New SymbolGroup("Geometry and Shapes", "Segoe UI Symbol",
                "■ □ ▪ ▫ ▣ ▤ ▥ ▦ ▧ ▨ ▩ ◼ ◻ ◆ ◇ ◈ ● ○ ◉ ◎ ◌ ◍ ◐ ◑ ◒ ◓ ◔ ◕ △ ▲ ▽ ▼ ◁ ◀ ▷ ▶ ◊ ⬟ ⬠ ★ ☆ ✦ ✧ ✩ ✪ ✫ ⬢ ⬡ ☑ ☒ ☐ ✓ ✔ ✕ ✖"),
            New SymbolGroup("Fractions and Numbers", "Cambria Math",
                "½ ⅓ ⅔ ¼ ¾ ⅕ ⅖ ⅗ ⅘ ⅙ ⅚ ⅛ ⅜ ⅝ ⅞ ⅟ ⁰ ¹ ² ³ ⁴ ⁵ ⁶ ⁷ ⁸ ⁹ ₀ ₁ ₂ ₃ ₄ ₅ ₆ ₇ ₈ ₉ № ‰ ‱"),
            New SymbolGroup("Currencies", "Segoe UI Symbol",
                "$ € £ ¥ ₹ ﷼ ₩ ₽ ₺ ₫ ₦ ₱ ₴ ₸ ₮ ₡ ₲ ₵ ₿ ¢ ₪ ฿ ₭ ₨"),
            New SymbolGroup("Science and Education", "Segoe UI Symbol",
                "° ℃ ℉ µ Ω Ω ℧ Å Å ⚛ ☢ ☣ ♀ ♂ ♁ ⊙ ⏱ ⏲ ⌛ ⌚ ⌂ ℅ ℆ ℈ ℉ ℔ ℞ ℟ ℠ ™ © ® § ¶ † ‡ ※ ‼ ⁂ ⚖ ⚙ ♻"),
            New SymbolGroup("Punctuation", "Segoe UI Symbol",
                "« » ‹ › „ " & ChrW(&H201C) & " " & ChrW(&H201D) & " ‘ ’ ‚ ‛ … • ‣ ◦ ▪ ⁃ ‧ – — ― ‐ ‑ ‒ ′ ″ ‴ ¿ ¡ ※ ❖ ❝ ❞ ⸨ ⸩ ❛ ❜"),
            New SymbolGroup("Emoji", "Segoe UI Emoji",
                "😀 😃 😄 😁 😆 😅 😂 🙂 😊 😎 🤔 😍 🥳 😢 😭 😡 😴 👍 👎 👏 🙌 🤝 ❤️ 💙 💚 💛 ⭐ 🌟 🔥 ✅ ❌ ❗ ❓ 🎓 📚 📖 📝 ✏️ 🖊️ 📐 📏 🧮 🧪 🔬 🔭 💡 🧠 🏫 🏆 🎯 🎨 🌍 🌎 🌏 🕒 💻 🖥️ 📱 🖨️ 📊")
        }

        Text = TR("Text", "Symbol Picker — Insert Symbols")
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(602, 455)
        MinimumSize = New Size(530, 395)
        Font = New Font("Segoe UI", 10.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.White
        ' Arabic, Persian and Urdu language codes mirror the form, while the symbol panels and the
        ' edit box below stay left-to-right so symbol order is not reversed.
        Dim useRightToLeft = {"AR", "FA", "UR"}.Contains(OMRLanguageBridge.CurrentLanguageCode.ToUpperInvariant())
        Me.RightToLeft = If(useRightToLeft, Windows.Forms.RightToLeft.Yes, Windows.Forms.RightToLeft.No)
        RightToLeftLayout = useRightToLeft
        FormBorderStyle = FormBorderStyle.Sizable

        Dim rootLayout = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(14),
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = Color.White
        }
        ' Rows from top to bottom: search bar, tabs (taking all remaining height), edit and font
        ' controls, and the action buttons.
        With rootLayout
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 83))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 53))
        End With
        Me.Controls.Add(rootLayout)

        Dim searchLayout = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2
        }
        searchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))
        searchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        Dim instructionLabel = New Label With {
            .Text = TR("Instructions", "Choose a category, then click symbols to add them below."),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight
        }
        _search.Dock = DockStyle.Fill
        _search.Margin = New Padding(9, 12, 9, 12)
        ' EM_SETCUEBANNER shows the grey hint of the empty box.
        SetCueBanner(_search, TR("SearchPlaceholder", "Search a symbol or category..."))
        searchLayout.Controls.Add(instructionLabel, 0, 0)
        searchLayout.Controls.Add(_search, 1, 0)
        rootLayout.Controls.Add(searchLayout, 0, 0)

        _tabs.Dock = DockStyle.Fill
        _tabs.RightToLeft = Me.RightToLeft
        rootLayout.Controls.Add(_tabs, 0, 1)
        ' Each panel opts out of right-to-left so its buttons flow in list order in every
        ' language.
        For Each group In Groups
            Dim tab = New TabPage(CategoryLabel(group.Name))
            Dim panel = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Padding = New Padding(7),
            .RightToLeft = Windows.Forms.RightToLeft.No
        }
            tab.Controls.Add(panel)
            _panels.Add(group.Name, panel)
            _tabs.TabPages.Add(tab)
        Next
        ' Each keystroke in the search box rebuilds the buttons of every group, not only the
        ' visible tab.
        AddHandler _search.TextChanged, Sub(sender, args) ReloadVisibleSymbols()
        AddHandler _tabs.SelectedIndexChanged, AddressOf CategoryChanged

        Dim editLayout = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 2
        }
        With editLayout.ColumnStyles
            .Add(New ColumnStyle(SizeType.Absolute, 90))
            .Add(New ColumnStyle(SizeType.Percent, 100))
            .Add(New ColumnStyle(SizeType.Absolute, 78))
            .Add(New ColumnStyle(SizeType.Absolute, 140))
            .Add(New ColumnStyle(SizeType.Absolute, 90))
        End With
        With editLayout.RowStyles
            .Add(New RowStyle(SizeType.Absolute, 38))
            .Add(New RowStyle(SizeType.Absolute, 38))
        End With
        editLayout.Controls.Add(New Label With {.Text = TR("SymbolsLabel", "Symbols:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight}, 0, 0)
        _selected.Dock = DockStyle.Fill
        _selected.RightToLeft = Windows.Forms.RightToLeft.No
        _selected.TextAlign = HorizontalAlignment.Left
        _selected.Font = New Font("Segoe UI Symbol", 16)
        editLayout.Controls.Add(_selected, 1, 0)
        _backspace.Text = TR("Backspace", "⌫ Backspace")
        _backspace.Dock = DockStyle.Fill
        AddHandler _backspace.Click, AddressOf BackspaceClicked
        editLayout.Controls.Add(_backspace, 2, 0)
        _clear.Text = TR("Clear", "Clear")
        _clear.Dock = DockStyle.Fill
        AddHandler _clear.Click, Sub(sender, args) _selected.Clear()
        editLayout.Controls.Add(_clear, 3, 0)
        _copy.Text = TR("Copy", "Copy")
        _copy.Dock = DockStyle.Fill
        AddHandler _copy.Click, AddressOf CopyClicked
        editLayout.Controls.Add(_copy, 4, 0)
        editLayout.Controls.Add(New Label With {.Text = TR("FontLabel", "Font:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight}, 0, 1)
        _fontChooser.Dock = DockStyle.Fill
        _fontChooser.DropDownStyle = ComboBoxStyle.DropDownList
        ' Every group's FontName appears in this list, so CategoryChanged can always select it.
        ' The chooser only affects SelectedFontFamily, not the edit box or the buttons.
        _fontChooser.Items.AddRange({"Segoe UI Symbol", "Cambria Math", "Segoe UI Emoji", "Segoe UI", "Arial"})
        _fontChooser.SelectedIndex = 0
        editLayout.Controls.Add(_fontChooser, 1, 1)
        editLayout.Controls.Add(New Label With {.Text = TR("SizeLabel", "Size:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight}, 2, 1)
        _sizeChooser.Minimum = 8
        _sizeChooser.Maximum = 72
        _sizeChooser.Value = 24
        _sizeChooser.Dock = DockStyle.Fill
        editLayout.Controls.Add(_sizeChooser, 3, 1)
        editLayout.Controls.Add(New Label With {.Text = TR("PointsLabel", "Points (pt)"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}, 4, 1)
        rootLayout.Controls.Add(editLayout, 0, 2)

        Dim actionPanel = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False
        }
        Dim cancelActionButton = New Button With {
            .Text = TR("Cancel", "Cancel"),
            .Size = New Size(115, 36),
            .DialogResult = DialogResult.Cancel
        }
        _insert.Text = TR("InsertOnPage", "Insert on Page")
        _insert.Size = New Size(160, 36)
        AddHandler _insert.Click, AddressOf InsertClicked
        actionPanel.Controls.Add(cancelActionButton)
        actionPanel.Controls.Add(_insert)
        rootLayout.Controls.Add(actionPanel, 0, 3)

        ' Enter triggers Insert, and Escape closes the dialog with DialogResult.Cancel through the
        ' Cancel button.
        AcceptButton = _insert
        CancelButton = cancelActionButton

        ' Runs after _panels is filled and after the font list exists, so the first tab's group
        ' font (Cambria Math for Mathematics) replaces the default Segoe UI Symbol.
        ReloadVisibleSymbols()
        CategoryChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub PrepareForQuestionBank()
        ' Tabs are added in Groups order, so a group index is also its tab index. Before the
        ' handle exists SelectedIndexChanged is not raised, so CategoryChanged is called directly.
        Dim emojiIndex = Groups.FindIndex(Function(groupItem) String.Equals(groupItem.Name, "Emoji", StringComparison.Ordinal))
        ' Without an Emoji group the current tab is kept, and only the title and button text
        ' change.
        If emojiIndex >= 0 Then
            _tabs.SelectedIndex = emojiIndex
            CategoryChanged(Me, EventArgs.Empty)
        End If
        Text = TR("QuestionBankTitle", "Emoji and Symbols")
        _insert.Text = TR("InsertInQuestion", "Insert in Question")
    End Sub

    Private Sub CategoryChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' SelectedIndex is -1 when no tab is selected, so the bounds check keeps Groups from being
        ' indexed out of range. Switching tabs overwrites any font the user chose by hand.
        If _tabs.SelectedIndex >= 0 AndAlso _tabs.SelectedIndex < Groups.Count Then
            Dim groupFontName = Groups(_tabs.SelectedIndex).FontName
            If _fontChooser.Items.Contains(groupFontName) Then _fontChooser.SelectedItem = groupFontName
        End If
    End Sub

    Private Sub ReloadVisibleSymbols()
        ' The search rules are as follows. An empty needle shows every symbol. A needle found in
        ' the group's name or translated label shows the whole group. Otherwise only symbols
        ' containing the needle appear. For example, "arr" shows all of Arrows, while "→" shows
        ' just that arrow.
        Dim needle = _search.Text.Trim()
        For Each group In Groups
            Dim panel = _panels(group.Name)
            ' Layout is suspended while the buttons are replaced, and Finally resumes it even if
            ' building a button throws.
            panel.SuspendLayout()
            Try
                ' The controls are copied to an array before Clear, so they can still be disposed
                ' after leaving the collection.
                Dim oldControls = panel.Controls.Cast(Of Control).ToArray()
                panel.Controls.Clear()
                For Each oldControl In oldControls
                    ' Each button owns its font, which Dispose does not release.
                    Dim oldFont = oldControl.Font
                    oldControl.Dispose()
                    oldFont.Dispose()
                Next
                Dim categoryMatches = group.Name.IndexOf(needle, StringComparison.CurrentCultureIgnoreCase) >= 0 OrElse
                    CategoryLabel(group.Name).IndexOf(needle, StringComparison.CurrentCultureIgnoreCase) >= 0
                For Each item In group.Items
                    ' Symbols are compared ordinally because they are exact characters, while
                    ' category names use culture-aware matching.
                    If needle.Length = 0 OrElse categoryMatches OrElse item.IndexOf(needle, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Dim button = New Button With {
                            .Text = item,
                            .Tag = item,
                            .Width = 44,
                            .Height = 42,
                            .Margin = New Padding(3),
                            .TabStop = False,
                            .FlatStyle = FlatStyle.Flat,
                            .TextAlign = ContentAlignment.MiddleCenter,
                            .RightToLeft = Windows.Forms.RightToLeft.No,
                            .ForeColor = Color.Black,
                            .BackColor = Color.White,
                            .UseMnemonic = False,
                            .UseCompatibleTextRendering = True
                        }
                        button.FlatAppearance.BorderColor = Color.Gainsboro
                        ' Buttons use their group's font at 17 pt, whatever font is chosen in the
                        ' dialog.
                        button.Font = New Font(group.FontName, 17, FontStyle.Regular, GraphicsUnit.Point)
                        AddHandler button.Click, AddressOf SymbolClicked
                        _tip.SetToolTip(button, TR("ClickToAdd", "Click to add: ") & item)
                        panel.Controls.Add(button)
                    End If
                Next
            Finally
                panel.ResumeLayout(True)
            End Try
        Next
    End Sub

    Private Sub SymbolClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim button = TryCast(sender, Button)
        ' The symbol comes from Tag rather than Text, so the appended value is exactly the split
        ' item.
        If button Is Nothing Then Return
        Dim symbol = TryCast(button.Tag, String)
        If String.IsNullOrEmpty(symbol) Then Return
        _selected.AppendText(symbol)
        ' Focus and a caret at the end let typing continue after the appended symbol.
        _selected.Focus()
        _selected.SelectionStart = _selected.TextLength
    End Sub

    Private Sub BackspaceClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim current = _selected.Text
        If String.IsNullOrEmpty(current) Then Return
        ' Removes the last text element rather than the last char, so a surrogate-pair emoji is
        ' not split in half. For "½😀", the starting indices are {0, 1}, and Substring(0, 1) leaves
        ' "½".
        Dim elements = StringInfo.ParseCombiningCharacters(current)
        If elements.Length > 0 Then _selected.Text = current.Substring(0, elements(elements.Length - 1))
    End Sub

    Private Sub CopyClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Clipboard.SetText rejects an empty string, so an empty box is skipped here instead.
        If _selected.TextLength = 0 Then Return
        Try
            Clipboard.SetText(_selected.Text)
        Catch ex As ExternalException
            MessageBox.Show(Me, TR("ClipboardUnavailable", "Clipboard is currently unavailable."), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub InsertClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Text made only of whitespace counts as empty, so the dialog cannot return OK with
        ' nothing visible to insert.
        If String.IsNullOrWhiteSpace(_selected.Text) Then
            MessageBox.Show(Me, TR("ChooseAtLeastOne", "Choose at least one symbol."), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
