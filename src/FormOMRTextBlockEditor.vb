' Runs a modal dialog in which the user types and formats a paragraph-style text block, then hands
' the result back through CreatedItem as an OMRTextLayoutItem. The constructor builds the layout
' and wires every handler. The Shown event then loads any existing block and fits the zoom to the
' chosen width in millimetres. Each formatting handler works on the rich text box by moving its
' selection character by character. It sets _updatingControls first, so the SelectionChanged
' refresh of the toolbar cannot feed back into another formatting call. ConfirmTextBlock turns the
' editor contents into LF-only text, merged style spans, an alignment relative to the text
' direction and the start offset of each visible line. Stored offsets count a CR LF pair as one
' character, and NormalizedToEditorOffset maps them back when a block is loaded.
Option Explicit On
Option Infer Off
Option Strict On
Partial Public NotInheritable Class FormOMRTextBlockEditor

    ''' <summary>
    ''' Re-entrancy guard, set while code moves the selection or sets toolbar values. The handlers
    ''' check it and return at once, so programmatic changes are not taken as user edits.
    ''' </summary>
    Private _updatingControls As Boolean
    ''' <summary>
    ''' Block being edited, or Nothing for a new block. It picks the caption of the confirm button
    ''' and decides whether the Shown handler calls LoadExistingBlock.
    ''' </summary>
    Private ReadOnly _existing As OMRTextLayoutItem

    ' Every UI string is routed through this helper, so the whole editor reopens
    ' in the chosen design-layer language. Example: TR("Bold", "B  Bold").
    Private Shared Function TR(ByVal key As String, ByVal englishFallback As String) As String
        ' Keys are prefixed with the form name, so TR("Bold", ...) looks up
        ' "FormOMRTextBlockEditor.Bold" and falls back to the English text.
        Return OMRLanguageBridge.T("FormOMRTextBlockEditor." & key, englishFallback)
    End Function

    ''' <summary>
    ''' Assigned only by ConfirmTextBlock, right before the dialog closes with OK. After a cancel it
    ''' keeps the value it had, which is Nothing when nothing else set it.
    ''' </summary>
    Public Property CreatedItem As OMRTextLayoutItem

    Public Sub New(Optional existing As OMRTextLayoutItem = Nothing)
        _existing = existing
        Text = TR("Text", "Text Block — Paragraph Editor")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimumSize = New Size(580, 390)
        Size = New Size(672, 438)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.FromArgb(246, 247, 250)
        Font = New Font("Segoe UI", 9.5!)
        RightToLeft = Windows.Forms.RightToLeft.No

        ' Six rows from top to bottom: font and clipboard toolbar, style toolbar, paragraph
        ' toolbar, instruction line, editor (takes the remaining height) and the confirm/cancel
        ' strip.
        Dim mainLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(9),
            .BackColor = BackColor
        }
        With mainLayout.ColumnStyles
            .Add(New ColumnStyle(SizeType.Percent, 100.0!))
        End With
        With mainLayout.RowStyles
            .Add(New RowStyle(SizeType.Absolute, 39))
            .Add(New RowStyle(SizeType.Absolute, 39))
            .Add(New RowStyle(SizeType.Absolute, 39))
            .Add(New RowStyle(SizeType.Absolute, 26))
            .Add(New RowStyle(SizeType.Percent, 100.0!))
            .Add(New RowStyle(SizeType.Absolute, 46))
        End With
        Dim firstToolbar As FlowLayoutPanel = MakeToolbar()
        ' TOOLBAR: Font, size, and editing buttons are grouped together
        FontChooser.DropDownStyle = ComboBoxStyle.DropDownList
        FontChooser.Width = 130
        FontChooser.Items.AddRange(New Object() {"Segoe UI", "Tahoma", "Arial", "Calibri", "Times New Roman"})
        FontChooser.SelectedIndex = 0
        FontSizeValue.Minimum = 6
        FontSizeValue.Maximum = 72
        FontSizeValue.Value = 12
        FontSizeValue.Width = 56
        FontSizeValue.Height = 29
        FontSizeValue.Margin = New Padding(3)
        firstToolbar.Controls.Add(MakeLabel(TR("FontLabel", "Font")))
        firstToolbar.Controls.Add(FontChooser)
        firstToolbar.Controls.Add(MakeLabel(TR("SizeLabel", "Size")))
        firstToolbar.Controls.Add(FontSizeValue)
        ' The style toggles are configured here but placed in the second toolbar row below.
        SetupButton(CopyButton, TR("Copy", "Copy"), 62)
        SetupButton(CutButton, TR("Cut", "Cut"), 62)
        SetupButton(PasteButton, TR("Paste", "Paste"), 62)
        firstToolbar.Controls.Add(CopyButton)
        firstToolbar.Controls.Add(CutButton)
        firstToolbar.Controls.Add(PasteButton)

        ' Toggle style buttons
        SetupToggle(BoldToggle, TR("Bold", "B  Bold"), 75)
        SetupToggle(ItalicToggle, TR("Italic", "I  Italic"), 67)
        SetupToggle(UnderlineToggle, TR("Underline", "U  Underline"), 101)
        SetupToggle(StrikeToggle, TR("Strikeout", "S  Strikethrough"), 101)
        mainLayout.Controls.Add(firstToolbar, 0, 0)

        ' Separate row for bold/italic/color group, row 1
        Dim styleToolbar As FlowLayoutPanel = MakeToolbar()
        styleToolbar.Controls.Add(BoldToggle)
        styleToolbar.Controls.Add(ItalicToggle)
        styleToolbar.Controls.Add(UnderlineToggle)
        styleToolbar.Controls.Add(StrikeToggle)
        SetupButton(ColorButton, TR("TextColor", "Text Color"), 86)
        styleToolbar.Controls.Add(ColorButton)
        mainLayout.Controls.Add(styleToolbar, 0, 1)

        ' TOOLBAR: Paragraph direction, alignment, text width, and bullets stay together
        Dim secondToolbar As FlowLayoutPanel = MakeToolbar()
        ' Paragraph direction and alignment are applied immediately through this row
        DirectionChooser.DropDownStyle = ComboBoxStyle.DropDownList
        DirectionChooser.Width = 105
        ' Index 0 means right-to-left and index 1 means left-to-right. LoadExistingBlock,
        ' ApplyParagraphSettings and ConfirmTextBlock all rely on this order.
        DirectionChooser.Items.AddRange(New Object() {TR("RightToLeft", "RTL — Arabic"), TR("LeftToRight", "LTR — English")})
        DirectionChooser.SelectedIndex = 0
        AlignChooser.DropDownStyle = ComboBoxStyle.DropDownList
        AlignChooser.Width = 82
        ' Index order Right, Center, Left is fixed. ConfirmTextBlock turns Right and Left into
        ' Start or End depending on the direction chooser.
        AlignChooser.Items.AddRange(New Object() {TR("AlignRight", "Right"), TR("AlignCenter", "Center"), TR("AlignLeft", "Left")})
        AlignChooser.SelectedIndex = 0
        ' Paragraph width in millimetres, from 30 to 195. LoadExistingBlock clamps stored widths
        ' into this range.
        WidthValue.Minimum = 30
        WidthValue.Maximum = 195
        WidthValue.Value = 190
        WidthValue.Width = 55
        WidthValue.Height = 29
        WidthValue.Margin = New Padding(3)
        SetupButton(BulletsButton, TR("Bullets", "• Bullets"), 95)
        secondToolbar.Controls.Add(MakeLabel(TR("DirectionLabel", "Direction")))
        secondToolbar.Controls.Add(DirectionChooser)
        secondToolbar.Controls.Add(MakeLabel(TR("AlignmentLabel", "Alignment")))
        secondToolbar.Controls.Add(AlignChooser)
        secondToolbar.Controls.Add(MakeLabel(TR("WidthLabel", "Width (mm)")))
        secondToolbar.Controls.Add(WidthValue)
        secondToolbar.Controls.Add(BulletsButton)
        mainLayout.Controls.Add(secondToolbar, 0, 2)
        Dim instruction As New Label With {
            .Text = TR("Instructions", "Select a word to format it. After saving, click a position on the A4 page."),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight
        }
        mainLayout.Controls.Add(instruction, 0, 3)
        Editor.Multiline = True
        Editor.AcceptsTab = False
        Editor.DetectUrls = False
        Editor.ScrollBars = RichTextBoxScrollBars.Vertical
        Editor.WordWrap = True
        Editor.Dock = DockStyle.Fill
        Editor.RightToLeft = Windows.Forms.RightToLeft.Yes
        Editor.BackColor = Color.White
        Editor.BorderStyle = BorderStyle.FixedSingle
        Editor.Margin = New Padding(0, 0, 0, 8)
        Editor.Font = New Font("Segoe UI", 12.0!)
        mainLayout.Controls.Add(Editor, 0, 4)
        ' Right-to-left flow puts the first added button, AddButton, at the far right.
        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(0, 8, 0, 0)
        }
        SetupButton(AddButton, If(existing Is Nothing, TR("Add", "OK — Choose Position"), TR("Save", "Save Changes")), 205)
        AddButton.BackColor = Color.FromArgb(225, 239, 255)
        SetupButton(DismissButton, TR("Cancel", "Cancel"), 96)
        ' Together with CancelButton below, Escape or the Cancel button closes the dialog with
        ' Cancel and leaves CreatedItem unset.
        DismissButton.DialogResult = DialogResult.Cancel
        buttons.Controls.Add(AddButton)
        buttons.Controls.Add(DismissButton)
        mainLayout.Controls.Add(buttons, 0, 5)
        Controls.Add(mainLayout)
        CancelButton = DismissButton
        ' Choosing a font family keeps each run's size, while changing the size keeps each run's
        ' family. The Boolean tells ApplyFontChange which of the two to replace.
        AddHandler FontChooser.SelectedIndexChanged, Sub() ApplyFontChange(False)
        AddHandler FontSizeValue.ValueChanged, Sub() ApplyFontChange(True)
        AddHandler BoldToggle.CheckedChanged, Sub() ApplyStyleFlag(FontStyle.Bold, BoldToggle.Checked)
        AddHandler ItalicToggle.CheckedChanged, Sub() ApplyStyleFlag(FontStyle.Italic, ItalicToggle.Checked)
        AddHandler UnderlineToggle.CheckedChanged, Sub() ApplyStyleFlag(FontStyle.Underline, UnderlineToggle.Checked)
        AddHandler StrikeToggle.CheckedChanged, Sub() ApplyStyleFlag(FontStyle.Strikeout, StrikeToggle.Checked)
        AddHandler ColorButton.Click, AddressOf SelectTextColor
        ' Copy and Cut only act on a non-empty selection. Each button hands focus back to the
        ' editor so typing can continue.
        AddHandler CopyButton.Click, Sub()
                                         If Editor.SelectionLength > 0 Then Editor.Copy()
                                         Editor.Focus()
                                     End Sub
        AddHandler CutButton.Click, Sub()
                                        If Editor.SelectionLength > 0 Then Editor.Cut()
                                        Editor.Focus()
                                    End Sub
        AddHandler PasteButton.Click, Sub()
                                          Try
                                              Editor.Paste()
                                          Catch ex As Runtime.InteropServices.ExternalException
                                              ' The clipboard can be temporarily locked by another program.
                                              MessageBox.Show(Me, TR("ClipboardBusy", "The clipboard is busy. Please try again."), OMRMessageBoxText.T("M079", "Text Block"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                          End Try
                                          Editor.Focus()
                                      End Sub
        AddHandler DirectionChooser.SelectedIndexChanged, AddressOf ApplyParagraphSettings
        AddHandler AlignChooser.SelectedIndexChanged, AddressOf ApplyParagraphSettings
        AddHandler BulletsButton.Click, AddressOf ToggleBullets
        AddHandler Editor.SelectionChanged, AddressOf RefreshToolbarState
        AddHandler AddButton.Click, AddressOf ConfirmTextBlock
        ' Loading happens on Shown rather than in the constructor, once the editor has a real
        ' client size for FitEditorWidthToPage. Any failure shows the exception type and message,
        ' then closes as Cancel.
        AddHandler Shown, Sub()
                              Try
                                  If _existing IsNot Nothing Then LoadExistingBlock()
                                  FitEditorWidthToPage()
                                  Editor.Focus()
                              Catch ex As Exception
                                  MessageBox.Show(Me, TR("OpenFailed", "Could not open this text block for editing.") & Environment.NewLine & ex.GetType().Name & ": " & ex.Message, OMRMessageBoxText.T("M079", "Text Block"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                  DialogResult = DialogResult.Cancel
                                  Close()
                              End Try
                          End Sub
        ' Resizing the form or changing the width value recomputes the zoom so the visible line
        ' length stays near the chosen width.
        AddHandler SizeChanged, Sub() FitEditorWidthToPage()
        AddHandler WidthValue.ValueChanged, Sub() FitEditorWidthToPage()
    End Sub

    ' The editor does not guess where newline characters will wrap on the page.
    ' It uses the real screen DPI and zooms the box to show about the chosen
    ' paragraph width, while the final design still saves the user's measured
    ' wrapping width and visible line breaks.
    Private Sub FitEditorWidthToPage()
        ' Skips the work while the editor is still too narrow, for example before layout, when the
        ' zoom would be meaningless.
        If Editor.ClientSize.Width < 80 OrElse WidthValue.Value <= 0D Then Return
        Try
            Using previewGraphics As Graphics = Editor.CreateGraphics()
                ' Converts millimetres to screen pixels with the real horizontal DPI. Example: 190
                ' mm at 96 DPI gives 190 * 96 / 25.4 ≈ 718 px.
                Dim stapleableWidthPixels As Double = CDbl(WidthValue.Value) * previewGraphics.DpiX / 25.4
                ' Twelve pixels are kept back for the border and inner margin. With a 600 px
                ' client area and 718 px of text width, the zoom is 588 / 718 ≈ 0.82.
                Dim previewZoom As Double = (CDbl(Editor.ClientSize.Width) - 12.0) / Math.Max(1.0, stapleableWidthPixels)
                ' Clamped to 0.3 to 2.0, so very wide or very narrow settings still give a usable
                ' view.
                previewZoom = Math.Max(0.3, Math.Min(2.0, previewZoom))
                ' Errors of the two caught kinds leave the previous zoom in place.
                Editor.ZoomFactor = CSng(previewZoom)
            End Using
        Catch ex As ArgumentException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub LoadExistingBlock()
        If _existing Is Nothing Then Return
        ' Raised for the whole load so the control changes below don't run the formatting
        ' handlers. The Finally block always clears it.
        _updatingControls = True
        Try
            Dim renderableWidth As Double = _existing.WidthMm
            ' Width that is not a number or is infinite falls back to 190 mm. The result is then
            ' clamped into the chooser range, so 250 becomes 195 and 10 becomes 30.
            If Double.IsNaN(renderableWidth) OrElse Double.IsInfinity(renderableWidth) Then renderableWidth = 190
            WidthValue.Value = CDec(Math.Max(CDbl(WidthValue.Minimum), Math.Min(CDbl(WidthValue.Maximum), renderableWidth)))
            DirectionChooser.SelectedIndex = If(_existing.TextDirection = OMRTextDirection.RightToLeft, 0, 1)
            If _existing.TextAlignment = OMRTextAlignment.Center Then
                AlignChooser.SelectedIndex = 1
            ElseIf (_existing.TextAlignment = OMRTextAlignment.Start) = (DirectionChooser.SelectedIndex = 0) Then
                AlignChooser.SelectedIndex = 0
            Else
                AlignChooser.SelectedIndex = 2
            End If
            ' Direction is set before the text is assigned, so the text is laid out in the right
            ' direction from the start.
            Editor.RightToLeft = If(DirectionChooser.SelectedIndex = 0, Windows.Forms.RightToLeft.Yes, Windows.Forms.RightToLeft.No)
            Editor.Text = If(_existing.Text, String.Empty)
            ' Selecting everything makes the alignment apply to every paragraph.
            Editor.SelectAll()
            Select Case AlignChooser.SelectedIndex
                Case 1
                    Editor.SelectionAlignment = HorizontalAlignment.Center
                Case 2
                    Editor.SelectionAlignment = HorizontalAlignment.Left
                Case Else
                    Editor.SelectionAlignment = HorizontalAlignment.Right
            End Select
            Dim spans As List(Of OMRTextBlockSpan) = _existing.TextBlockSpans
            If spans IsNot Nothing Then
                For Each span As OMRTextBlockSpan In spans
                    ' Skips null, negative or empty spans and spans that begin past the editor's
                    ' length. The span list order does not matter because each span selects its
                    ' own range.
                    If span Is Nothing OrElse span.StartIndex < 0 OrElse span.Length <= 0 OrElse span.StartIndex >= Editor.TextLength Then Continue For
                    ' Span offsets count CR LF as one character, so they are converted to raw
                    ' editor offsets. The end is capped with Long arithmetic, so a huge Length
                    ' cannot overflow Integer.
                    Dim editorStart As Integer = NormalizedToEditorOffset(Editor.Text, span.StartIndex)
                    Dim normalizedEnd As Integer = CInt(Math.Min(CLng(Editor.TextLength), CLng(span.StartIndex) + CLng(span.Length)))
                    Dim editorEnd As Integer = NormalizedToEditorOffset(Editor.Text, normalizedEnd)
                    Editor.Select(editorStart, Math.Max(0, editorEnd - editorStart))
                    Dim spanStyle As FontStyle = FontStyle.Regular
                    If span.IsBold Then spanStyle = spanStyle Or FontStyle.Bold
                    If span.IsItalic Then spanStyle = spanStyle Or FontStyle.Italic
                    If span.IsUnderline Then spanStyle = spanStyle Or FontStyle.Underline
                    If span.IsStrikeThrough Then spanStyle = spanStyle Or FontStyle.Strikeout
                    Try
                        ' Empty family names fall back to Segoe UI, and sizes are held between 4
                        ' and 144 pt. A span whose font or color raises ArgumentException keeps
                        ' the formatting it already has.
                        Editor.SelectionFont = New Font(If(String.IsNullOrWhiteSpace(span.FontFamily), "Segoe UI", span.FontFamily),
                                                        CSng(Math.Max(4.0, Math.Min(144.0, span.FontSizePt))),
                                                        spanStyle,
                                                        GraphicsUnit.Point)
                        Editor.SelectionColor = Color.FromArgb(span.ColorArgb)
                    Catch ex As ArgumentException
                    End Try
                Next
            End If
            ' Leaves the caret at the end with nothing selected, so the first SelectionChanged
            ' refresh shows the style of the last character.
            Editor.Select(Editor.TextLength, 0)
        Finally
            _updatingControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Walks the raw text and counts a CR LF pair as one normalized character. Example: for
    ''' "ab\r\ncd" and index 3, the pair at raw 2 and 3 counts once, so the result is 4, which is
    ''' 'c'. Indexes past the end return the text length.
    ''' </summary>
    Private Shared Function NormalizedToEditorOffset(ByVal textValue As String, ByVal index As Integer) As Integer
        Dim textIndex As Integer = 0
        Dim normalized As Integer = 0
        While textIndex < textValue.Length AndAlso normalized < index
            If textValue(textIndex) = ChrW(13) AndAlso textIndex + 1 < textValue.Length AndAlso textValue(textIndex + 1) = ChrW(10) Then
                textIndex += 2
            Else
                textIndex += 1
            End If
            normalized += 1
        End While
        Return textIndex
    End Function

    ''' <summary>
    ''' Records where each displayed line begins, wrapped lines included, as LF-normalized offsets.
    ''' The result always starts with 0 and only grows. Example: "hello world" wrapped after "hello
    ''' " gives {0, 6}.
    ''' </summary>
    Private Function CaptureVisualLineStarts() As List(Of Integer)
        Dim starts As New List(Of Integer) From {0}
        Dim lastLine As Integer = Editor.GetLineFromCharIndex(Math.Max(0, Editor.TextLength - 1))
        Dim editorText As String = Editor.Text
        For line As Integer = 1 To lastLine
            Dim editorStart As Integer = Editor.GetFirstCharIndexFromLine(line)
            If editorStart < 0 OrElse editorStart > editorText.Length Then Continue For
            ' Length of the normalized prefix, with CR LF and lone CR each counted as one LF. This
            ' matches the offsets used in the saved text.
            Dim normalizedStart As Integer = editorText.Substring(0, editorStart).Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10)).Length
            ' Drops repeated or out-of-range starts, so the list never exceeds the normalized text
            ' length and never repeats an offset.
            If normalizedStart > starts(starts.Count - 1) AndAlso normalizedStart <= editorText.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10)).Length Then
                starts.Add(normalizedStart)
            End If
        Next
        Return starts
    End Function

    ''' <summary>
    ''' Single-row toolbar that scrolls rather than wraps when the form is narrow, keeping each
    ''' control group on its own row.
    ''' </summary>
    Private Shared Function MakeToolbar() As FlowLayoutPanel
        Dim toolbar As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .WrapContents = False,
            .Padding = New Padding(0, 2, 0, 0)
        }
        Return toolbar
    End Function

    ''' <summary>
    ''' Top margin of 10 lines the caption up with the 29 px high controls beside it.
    ''' </summary>
    Private Shared Function MakeLabel(ByVal caption As String) As Label
        Return New Label With {
            .Text = caption,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Margin = New Padding(6, 10, 3, 0)
        }
    End Function

    Private Shared Sub SetupButton(ByVal button As Button, ByVal caption As String, ByVal buttonWidth As Integer)
        button.Text = caption
        button.Width = buttonWidth
        button.Height = 29
        button.Margin = New Padding(3)
        button.FlatStyle = FlatStyle.Flat
        button.BackColor = Color.White
        button.UseVisualStyleBackColor = False
    End Sub

    ''' <summary>
    ''' CheckBox drawn as a button, so the pressed state shows whether the style is on.
    ''' </summary>
    Private Shared Sub SetupToggle(ByVal button As CheckBox, ByVal caption As String, ByVal buttonWidth As Integer)
        button.Appearance = Appearance.Button
        button.AutoSize = False
        button.Width = buttonWidth
        button.Height = 29
        button.Margin = New Padding(3)
        button.Text = caption
        button.TextAlign = ContentAlignment.MiddleCenter
        button.FlatStyle = FlatStyle.Flat
    End Sub

    ''' <summary>
    ''' Null-tolerant accessor that treats a missing font as Regular.
    ''' </summary>
    Private Shared Function StyleOf(ByVal f As Font) As FontStyle
        If f Is Nothing Then Return FontStyle.Regular
        Return f.Style
    End Function

    ''' <summary>
    ''' With a selection, only the selected range changes. With none, the whole text changes, and
    ''' for empty text only the typing font at the caret changes.
    ''' </summary>
    Private Sub ApplyFontChange(ByVal changeSize As Boolean)
        If _updatingControls Then Return

        Dim originalStart As Integer = Editor.SelectionStart
        Dim originalLength As Integer = Editor.SelectionLength
        Dim start As Integer = If(originalLength > 0, originalStart, 0)
        Dim length As Integer = If(originalLength > 0, originalLength, Editor.TextLength)
        Dim chosenFamily As String = If(FontChooser.SelectedItem Is Nothing, Editor.Font.FontFamily.Name, CStr(FontChooser.SelectedItem))
        Dim chosenSize As Single = CSng(FontSizeValue.Value)
        _updatingControls = True
        Try
            ' Length is zero only when there is no selection and no text. The new font is then set
            ' at the caret for the next typed character.
            If length = 0 Then
                Dim oldFont As Font = If(Editor.SelectionFont, Editor.Font)
                Editor.SelectionFont = New Font(If(changeSize, oldFont.FontFamily.Name, chosenFamily), If(changeSize, chosenSize, oldFont.SizeInPoints), oldFont.Style, GraphicsUnit.Point)
            Else
                ' Groups neighbouring characters that share family, size and style into runs and
                ' replaces one run at a time, so each run keeps whatever the change doesn't touch.
                ' Example: "ab" in Arial 12 bold plus "c" in Tahoma 10, resized to 14, gives Arial
                ' 14 bold and Tahoma 14.
                Dim totalLength As Integer = Math.Min(Editor.TextLength, start + length)
                Dim index As Integer = start
                While index < totalLength
                    Editor.Select(index, 1)
                    Dim currentFont As Font = If(Editor.SelectionFont, Editor.Font)
                    Dim family As String = currentFont.FontFamily.Name
                    Dim runSize As Single = currentFont.SizeInPoints
                    Dim style As FontStyle = currentFont.Style
                    Dim runStart As Integer = index
                    index += 1
                    While index < totalLength
                        Editor.Select(index, 1)
                        Dim nextFont As Font = If(Editor.SelectionFont, Editor.Font)
                        ' Families compare without case and sizes within 0.01 pt, so rounding
                        ' noise does not split a run.
                        If Not String.Equals(nextFont.FontFamily.Name, family, StringComparison.OrdinalIgnoreCase) OrElse
                           Math.Abs(nextFont.SizeInPoints - runSize) > 0.01F OrElse
                           nextFont.Style <> style Then Exit While
                        index += 1
                    End While
                    ' A family that cannot be built in a run's style raises ArgumentException.
                    ' That run is left as it was and the loop goes on.
                    Try
                        Editor.Select(runStart, index - runStart)
                        Editor.SelectionFont = New Font(If(changeSize, family, chosenFamily), If(changeSize, chosenSize, runSize), style, GraphicsUnit.Point)
                    Catch ex As ArgumentException
                    End Try
                End While
            End If
        Finally
            ' Runs in Finally, so the user's selection comes back even if the loop fails. The
            ' guard is cleared only after the restore, so the SelectionChanged this causes is
            ' ignored.
            Editor.Select(originalStart, originalLength)
            _updatingControls = False
        End Try
        Editor.Focus()
    End Sub

    ''' <summary>
    ''' Changes one style flag on each selected character and keeps each character's family, size
    ''' and other flags, so mixed fonts survive. With no selection, the loop runs once at the caret
    ''' and sets the typing font.
    ''' </summary>
    Private Sub ApplyStyleFlag(ByVal flag As FontStyle, ByVal isEnabled As Boolean)
        If _updatingControls Then Return

        Dim originalStart As Integer = Editor.SelectionStart
        Dim originalLength As Integer = Editor.SelectionLength
        Dim index As Integer
        _updatingControls = True
        Try
            ' Math.Max(1, ...) gives one pass when nothing is selected. A 3-character selection
            ' runs for indexes 0 to 2.
            For index = 0 To Math.Max(1, originalLength) - 1
                If originalLength > 0 Then Editor.Select(originalStart + index, 1)
                Dim current As Font = If(Editor.SelectionFont, Editor.Font)
                Try
                    Editor.SelectionFont = New Font(current.FontFamily, current.SizeInPoints, UpdateFlag(current.Style, flag, isEnabled), GraphicsUnit.Point)
                Catch ex As ArgumentException
                End Try
            Next
        Finally
            Editor.Select(originalStart, originalLength)
            _updatingControls = False
        End Try
        Editor.Focus()
    End Sub

    ''' <summary>
    ''' Adds the flag or masks it out. Example: Bold Or Italic with Bold disabled gives Italic.
    ''' </summary>
    Private Shared Function UpdateFlag(ByVal value As FontStyle, ByVal flag As FontStyle, ByVal isEnabled As Boolean) As FontStyle
        If Not isEnabled Then Return value And Not flag
        Return value Or flag
    End Function

    ''' <summary>
    ''' Combines the four toggle states into one FontStyle value.
    ''' </summary>
    Private Function CurrentStyle() As FontStyle
        Dim output As FontStyle = FontStyle.Regular
        If BoldToggle.Checked Then output = output Or FontStyle.Bold
        If ItalicToggle.Checked Then output = output Or FontStyle.Italic
        If UnderlineToggle.Checked Then output = output Or FontStyle.Underline
        If StrikeToggle.Checked Then output = output Or FontStyle.Strikeout
        Return output
    End Function

    ''' <summary>
    ''' Mirrors the selection's font in the toolbar. When the selection mixes fonts, SelectionFont
    ''' is Nothing and the toolbar keeps its last state.
    ''' </summary>
    Private Sub RefreshToolbarState(ByVal sender As Object, ByVal e As EventArgs)
        If _updatingControls Then Return
        Dim selectedFont As Font = Editor.SelectionFont
        If selectedFont Is Nothing Then Return

        _updatingControls = True
        Try
            BoldToggle.Checked = selectedFont.Bold
            ItalicToggle.Checked = selectedFont.Italic
            UnderlineToggle.Checked = selectedFont.Underline
            StrikeToggle.Checked = selectedFont.Strikeout
            ' Families missing from the chooser list leave the current choice as it is.
            Dim familyIndex As Integer = FontChooser.FindStringExact(selectedFont.FontFamily.Name)
            If familyIndex >= 0 Then FontChooser.SelectedIndex = familyIndex
            ' Math.Round rounds to even, so 10.5 pt shows as 10. Sizes outside 6 to 72 leave the
            ' size box unchanged.
            Dim roundedSize As Decimal = CDec(Math.Round(CDbl(selectedFont.SizeInPoints)))
            If roundedSize >= FontSizeValue.Minimum AndAlso roundedSize <= FontSizeValue.Maximum Then FontSizeValue.Value = roundedSize
        Finally
            _updatingControls = False
        End Try
    End Sub

    Private Sub SelectTextColor(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog opens on the selection's current color. Cancelling returns at once without
        ' changing the color or refocusing the editor.
        Using dialog As New ColorDialog With {.Color = Editor.SelectionColor, .FullOpen = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Editor.SelectionColor = dialog.Color
        End Using
        Editor.Focus()
    End Sub

    ''' <summary>
    ''' Direction applies to the whole control and alignment to every paragraph, whatever the user
    ''' selected. The selection is saved and restored around the SelectAll.
    ''' </summary>
    Private Sub ApplyParagraphSettings(ByVal sender As Object, ByVal e As EventArgs)
        If _updatingControls Then Return

        Dim originalStart As Integer = Editor.SelectionStart
        Dim originalLength As Integer = Editor.SelectionLength
        _updatingControls = True
        Try
            Editor.SelectAll()
            Dim directionValue As System.Windows.Forms.RightToLeft = CType(If(DirectionChooser.SelectedIndex = 0, Windows.Forms.RightToLeft.Yes, Windows.Forms.RightToLeft.No), Windows.Forms.RightToLeft)
            Editor.RightToLeft = directionValue
            Select Case AlignChooser.SelectedIndex
                Case 1
                    Editor.SelectionAlignment = HorizontalAlignment.Center
                Case 2
                    Editor.SelectionAlignment = HorizontalAlignment.Left
                Case Else
                    Editor.SelectionAlignment = HorizontalAlignment.Right
            End Select
            Editor.Select(originalStart, originalLength)
        Finally
            _updatingControls = False
        End Try
        Editor.Focus()
    End Sub

    ''' <summary>
    ''' When every line touched by the selection already starts with the three-character bullet
    ''' prefix, the prefix is removed. Otherwise one is added to every such line, including lines
    ''' that already have one. The lines counted are displayed lines, so wrapped lines get their own
    ''' bullet.
    ''' </summary>
    Private Sub ToggleBullets(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectionStartValue As Integer = Editor.SelectionStart
        Dim selectionEndValue As Integer = selectionStartValue + Editor.SelectionLength
        Dim firstLine As Integer = Editor.GetLineFromCharIndex(selectionStartValue)
        ' The end minus one keeps a selection that ends exactly at a line start from taking in the
        ' next line. With no selection, only the caret's line is used.
        Dim lastLine As Integer = Editor.GetLineFromCharIndex(Math.Max(selectionStartValue, selectionEndValue - 1))
        Dim starts As New List(Of Integer)
        For line As Integer = firstLine To lastLine
            Dim lineStart As Integer = Editor.GetFirstCharIndexFromLine(line)
            If lineStart >= 0 Then starts.Add(lineStart)
        Next
        Dim value As String = Editor.Text
        Dim everyLineHasBullet As Boolean = starts.Count > 0
        For Each lineStart As Integer In starts
            If Not value.Substring(lineStart).StartsWith("•  ", StringComparison.Ordinal) Then everyLineHasBullet = False
        Next
        ' Works from the last line up, so inserting or removing three characters never shifts the
        ' stored start offsets of lines not yet processed.
        For index As Integer = starts.Count - 1 To 0 Step -1
            Editor.Select(starts(index), If(everyLineHasBullet, 3, 0))
            Editor.SelectedText = If(everyLineHasBullet, String.Empty, "•  ")
        Next
        Editor.Focus()
    End Sub

    Private Sub ConfirmTextBlock(ByVal sender As Object, ByVal e As EventArgs)
        ' Saved text uses LF only, with CR LF and lone CR both becoming LF. The length limit below
        ' counts this normalized form.
        Dim value As String = Editor.Text.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
        If value.Trim().Length = 0 Then
            MessageBox.Show(Me, TR("EnterText", "Enter some text first."), OMRMessageBoxText.T("M079", "Text Block"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Editor.Focus()
            Return
        End If
        ' Blocks longer than 12000 normalized characters are refused and the dialog stays open.
        If value.Length > 12000 Then
            MessageBox.Show(Me, TR("TextTooLong", "The text is too long. Please split it into smaller blocks."), OMRMessageBoxText.T("M079", "Text Block"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim isRightToLeft As Boolean = DirectionChooser.SelectedIndex = 0
        Dim alignment As OMRTextAlignment
        Select Case AlignChooser.SelectedIndex
            Case 1
                alignment = OMRTextAlignment.Center
            Case 2
                ' Start and End are relative to direction. Left is the End of an RTL paragraph but
                ' the Start of an LTR one, and Right is the reverse.
                alignment = If(isRightToLeft, OMRTextAlignment.End, OMRTextAlignment.Start)
            Case Else
                alignment = If(isRightToLeft, OMRTextAlignment.Start, OMRTextAlignment.End)
        End Select
        Dim richSpans As New List(Of OMRTextBlockSpan)
        Dim sourceText As String = Editor.Text
        Dim currentSpan As OMRTextBlockSpan = Nothing
        Dim sourceIndex As Integer = 0
        ' Starts at 4, so the block's overall size is at least 4 pt even when every character is
        ' smaller.
        Dim largestFontSize As Double = 4
        Dim selectionStartValue As Integer = Editor.SelectionStart
        Dim selectionLengthValue As Integer = Editor.SelectionLength
        ' Builds one style span per character and merges it into the previous span when SameStyle
        ' matches. The CR of each CR LF pair is skipped, so sourceIndex moves in step with the
        ' normalized text. Example: "ab" in one style then "c" in another gives spans (0,2) and
        ' (2,1).
        For characterIndex As Integer = 0 To sourceText.Length - 1
            If sourceText(characterIndex) = ChrW(13) AndAlso characterIndex + 1 < sourceText.Length AndAlso sourceText(characterIndex + 1) = ChrW(10) Then Continue For
            ' Reading each character's font and color means moving the selection, which is why the
            ' user's selection was saved above and is restored after the loop.
            Editor.Select(characterIndex, 1)
            Dim characterFont As Font = If(Editor.SelectionFont, Editor.Font)
            Dim characterSize As Double = characterFont.SizeInPoints
            largestFontSize = Math.Max(largestFontSize, characterSize)
            Dim characterStyle As New OMRTextBlockSpan With {
                .StartIndex = sourceIndex, .Length = 1, .FontFamily = characterFont.FontFamily.Name,
                .FontSizePt = characterSize, .ColorArgb = Editor.SelectionColor.ToArgb(),
                .IsBold = characterFont.Bold, .IsItalic = characterFont.Italic,
                .IsUnderline = characterFont.Underline, .IsStrikeThrough = characterFont.Strikeout
            }
            If currentSpan IsNot Nothing AndAlso SameStyle(currentSpan, characterStyle) Then
                currentSpan.Length += 1
            Else
                richSpans.Add(characterStyle)
                currentSpan = characterStyle
            End If
            sourceIndex += 1
        Next
        Editor.Select(selectionStartValue, selectionLengthValue)
        ' The block-level size is the largest character size and the block-level family is the
        ' chooser's current entry. Per-character formatting lives in TextBlockSpans.
        CreatedItem = New OMRTextLayoutItem With {
            .Text = value, .IsTextBlock = True, .TextBlockSpans = richSpans,
            .FontFamily = CStr(FontChooser.SelectedItem), .FontSizePt = largestFontSize,
            .TextColorArgb = Color.Black.ToArgb(), .WidthMm = CDbl(WidthValue.Value),
            .TextDirection = If(isRightToLeft, OMRTextDirection.RightToLeft, OMRTextDirection.LeftToRight),
            .TextAlignment = alignment
        }
        ' Captured after the selection is restored and at the current zoom, so the saved line
        ' starts match the wrapping the user saw for the saved width.
        CreatedItem.TextBlockVisualLineStarts = CaptureVisualLineStarts()
        CreatedItem.TextBlockVisualWidthMm = CreatedItem.WidthMm
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Two spans match when family (ignoring case), size within 0.01 pt, ARGB color and all four
    ''' style flags are equal. Only matching neighbours are merged into one span.
    ''' </summary>
    Private Shared Function SameStyle(ByVal firstItem As OMRTextBlockSpan, ByVal secondItem As OMRTextBlockSpan) As Boolean
        Return String.Equals(firstItem.FontFamily, secondItem.FontFamily, StringComparison.OrdinalIgnoreCase) AndAlso
               Math.Abs(firstItem.FontSizePt - secondItem.FontSizePt) < 0.01 AndAlso
               firstItem.ColorArgb = secondItem.ColorArgb AndAlso firstItem.IsBold = secondItem.IsBold AndAlso
               firstItem.IsItalic = secondItem.IsItalic AndAlso firstItem.IsUnderline = secondItem.IsUnderline AndAlso
               firstItem.IsStrikeThrough = secondItem.IsStrikeThrough
    End Function

End Class
