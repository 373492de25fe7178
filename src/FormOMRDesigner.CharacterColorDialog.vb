' Provides a dialog for assigning per-character fill colors to a text layout item, plus type
' converters that show colors and bubble and shape enum values as readable strings in property
' editing. The dialog splits the item's text into visible text elements once in its constructor.
' It then uses a 1-based position box as the key into both that element list and the item's
' CharacterColorOverrides list, which it edits in place. Each edit path validates the position
' through TryGetValidPosition, changes the override list, re-sorts it by position, and redraws the
' list view and preview. Each converter overrides string conversion in both directions and passes
' anything else to its ColorConverter or EnumConverter base.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Data
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Web
Imports Microsoft.Web.WebView2.Core

Partial Public Class FormOMRDesigner
    Inherits Form

    Partial Private NotInheritable Class OMRLIST_CharacterColorOverridesDialog
        Inherits Form

        ''' <summary>
        ''' The color shown in the swatch and written by Apply. It starts red and is replaced when
        ''' the color dialog returns OK, or when the current position or a selected row already has
        ''' an override.
        ''' </summary>
        Private _selectedColor As Color = Color.Red
        ''' <summary>
        ''' Starts false; Apply and Remove set HasChanges after they change the override list.
        ''' </summary>
        Private _hasChanges As Boolean = False

        ''' <summary>
        ''' Edits the item's CharacterColorOverrides list in place as buttons are pressed. There is
        ''' no separate commit step, so Close only ends the dialog.
        ''' </summary>
        Public Sub New(textItem As OMRTextLayoutItem)
            If textItem Is Nothing Then
                Throw New ArgumentNullException(NameOf(textItem))
            End If

            _textItem = textItem
            ' A null override list is replaced with an empty one so FindOverride, SortOverrides
            ' and the Add and Remove calls can walk it without null checks.
            If _textItem.CharacterColorOverrides Is Nothing Then
                _textItem.CharacterColorOverrides = New List(Of OMRTextCharacterColorOverride)()
            End If

            ' The element list is computed once. Override positions are 1-based indexes into it,
            ' so position N displays _textElements(N - 1).
            _textElements = FormOMRDesigner.OMRLIST_GetVisibleUnicodeTextElements(_textItem.Text)

            Text = "Character Colors"
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            AutoScaleMode = AutoScaleMode.Dpi
            ClientSize = New Size(560, 440)
            BackColor = SystemColors.Window
            ForeColor = SystemColors.ControlText

            ' Seven rows stacked top to bottom: instructions, position row, color row, Apply and
            ' Remove buttons, list caption, override list, and status with Close. Only the list
            ' row takes the leftover height.
            Dim mainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(12),
                .ColumnCount = 1,
                .RowCount = 7,
                .BackColor = SystemColors.Window
            }

            With mainLayout
                .RowStyles.Add(New RowStyle(SizeType.AutoSize))
                .RowStyles.Add(New RowStyle(SizeType.AutoSize))
                .RowStyles.Add(New RowStyle(SizeType.AutoSize))
                .RowStyles.Add(New RowStyle(SizeType.AutoSize))
                .RowStyles.Add(New RowStyle(SizeType.AutoSize))
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                .RowStyles.Add(New RowStyle(SizeType.AutoSize))
            End With

            Controls.Add(mainLayout)

            LabelInstructions = New Label() With {
                .AutoSize = True,
                .Dock = DockStyle.Fill,
                .Text = "Enter a 1-based character position. Combining marks stay with their base character.",
                .Margin = New Padding(0, 0, 0, 10)
            }
            mainLayout.Controls.Add(LabelInstructions, 0, 0)

            Dim positionPanel As New TableLayoutPanel() With {
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .ColumnCount = 4,
                .RowCount = 1,
                .Margin = New Padding(0, 0, 0, 10)
            }

            With positionPanel
                .ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                ' Fixed width for the position box; the preview label in the last column takes the
                ' remaining width.
                .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90.0F))
                .ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            End With

            LabelCharacterPosition = New Label() With {
                .AutoSize = True,
                .Anchor = AnchorStyles.Left,
                .Text = "Character Position:",
                .Margin = New Padding(0, 6, 8, 0)
            }

            ' "1" is preloaded only when there is at least one element, so an empty text starts
            ' with a blank box and the "no characters" status.
            TextBoxCharacterPosition = New TextBox() With {
                .Dock = DockStyle.Fill,
                .Text = If(_textElements.Count > 0, "1", String.Empty),
                .Margin = New Padding(0, 0, 18, 0)
            }

            LabelCharacterPreviewCaption = New Label() With {
                .AutoSize = True,
                .Anchor = AnchorStyles.Left,
                .Text = "Character:",
                .Margin = New Padding(0, 6, 8, 0)
            }

            ' The large bold font keeps the selected element readable, and the minimum size keeps
            ' the box visible when it is empty.
            LabelCharacterPreview = New Label() With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Segoe UI", 18.0F, FontStyle.Bold, GraphicsUnit.Point),
                .BorderStyle = BorderStyle.FixedSingle,
                .MinimumSize = New Size(100, 38),
                .Padding = New Padding(8, 0, 8, 0)
            }

            positionPanel.Controls.Add(LabelCharacterPosition, 0, 0)
            positionPanel.Controls.Add(TextBoxCharacterPosition, 1, 0)
            positionPanel.Controls.Add(LabelCharacterPreviewCaption, 2, 0)
            positionPanel.Controls.Add(LabelCharacterPreview, 3, 0)
            mainLayout.Controls.Add(positionPanel, 0, 1)

            Dim colorPanel As New TableLayoutPanel() With {
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .ColumnCount = 4,
                .RowCount = 1,
                .Margin = New Padding(0, 0, 0, 10)
            }

            With colorPanel
                .ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 44.0F))
                .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                .ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            End With

            LabelSelectedColorCaption = New Label() With {
                .AutoSize = True,
                .Anchor = AnchorStyles.Left,
                .Text = "Color:",
                .Margin = New Padding(0, 7, 8, 0)
            }

            PanelSelectedColor = New Panel() With {
                .Dock = DockStyle.Fill,
                .BackColor = _selectedColor,
                .BorderStyle = BorderStyle.FixedSingle,
                .Margin = New Padding(0, 2, 8, 2)
            }

            ' Shows only RGB, because ColorToHex drops alpha.
            LabelSelectedColorHex = New Label() With {
                .AutoSize = True,
                .Anchor = AnchorStyles.Left,
                .Text = ColorToHex(_selectedColor),
                .Margin = New Padding(0, 7, 8, 0)
            }

            ButtonChooseColor = New Button() With {
                .AutoSize = True,
                .Text = "Choose Color...",
                .UseVisualStyleBackColor = True
            }

            colorPanel.Controls.Add(LabelSelectedColorCaption, 0, 0)
            colorPanel.Controls.Add(PanelSelectedColor, 1, 0)
            colorPanel.Controls.Add(LabelSelectedColorHex, 2, 0)
            colorPanel.Controls.Add(ButtonChooseColor, 3, 0)
            mainLayout.Controls.Add(colorPanel, 0, 2)

            Dim buttonRow As New FlowLayoutPanel() With {
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False,
                .Margin = New Padding(0, 0, 0, 10)
            }

            ButtonApplyCharacterColor = New Button() With {
                .AutoSize = True,
                .Text = "Apply",
                .UseVisualStyleBackColor = True,
                .Margin = New Padding(0, 0, 8, 0)
            }

            ButtonRemoveCharacterColor = New Button() With {
                .AutoSize = True,
                .Text = "Remove",
                .UseVisualStyleBackColor = True
            }

            buttonRow.Controls.Add(ButtonApplyCharacterColor)
            buttonRow.Controls.Add(ButtonRemoveCharacterColor)
            mainLayout.Controls.Add(buttonRow, 0, 3)

            LabelExistingOverrides = New Label() With {
                .AutoSize = True,
                .Dock = DockStyle.Fill,
                .Text = "Existing Character Color Overrides",
                .Margin = New Padding(0, 0, 0, 6)
            }
            mainLayout.Controls.Add(LabelExistingOverrides, 0, 4)

            ' Single selection with full-row select. Each row's Tag carries its position as an
            ' Integer, which OverrideList_SelectedIndexChanged reads back.
            ListViewCharacterOverrides = New ListView() With {
                .Dock = DockStyle.Fill,
                .View = View.Details,
                .FullRowSelect = True,
                .MultiSelect = False,
                .HideSelection = False,
                .GridLines = True
            }
            ListViewCharacterOverrides.Columns.Add("Position", 75)
            ListViewCharacterOverrides.Columns.Add("Character", 190)
            ListViewCharacterOverrides.Columns.Add("Color", 120)
            mainLayout.Controls.Add(ListViewCharacterOverrides, 0, 5)

            Dim bottomRow As New TableLayoutPanel() With {
                .Dock = DockStyle.Bottom,
                .AutoSize = True,
                .ColumnCount = 2,
                .RowCount = 1,
                .Margin = New Padding(0, 10, 0, 0)
            }

            With bottomRow
                .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                .ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            End With

            LabelStatus = New Label() With {
                .AutoSize = True,
                .Anchor = AnchorStyles.Left,
                .ForeColor = SystemColors.GrayText
            }

            ' DialogResult OK lets the button close the form without a Click handler.
            ButtonClose = New Button() With {
                .AutoSize = True,
                .Text = "Close",
                .DialogResult = DialogResult.OK,
                .UseVisualStyleBackColor = True
            }

            bottomRow.Controls.Add(LabelStatus, 0, 0)
            bottomRow.Controls.Add(ButtonClose, 1, 0)
            mainLayout.Controls.Add(bottomRow, 0, 6)

            ' Enter applies the current color to the current position rather than closing the
            ' dialog.
            AcceptButton = ButtonApplyCharacterColor

            ' Handlers are attached only after every control exists, because
            ' RefreshPositionPreview writes to LabelStatus and LabelCharacterPreview. As a result,
            ' the Text set in the text box initializer raises no handler.
            AddHandler TextBoxCharacterPosition.TextChanged, AddressOf CharacterPosition_TextChanged
            AddHandler TextBoxCharacterPosition.KeyPress, AddressOf CharacterPosition_KeyPress
            AddHandler ButtonChooseColor.Click, AddressOf ChooseColor_Click
            AddHandler ButtonApplyCharacterColor.Click, AddressOf ApplyCharacterColor_Click
            AddHandler ButtonRemoveCharacterColor.Click, AddressOf RemoveCharacterColor_Click
            AddHandler ListViewCharacterOverrides.SelectedIndexChanged, AddressOf OverrideList_SelectedIndexChanged

            ' Initial fill: the list first, then the preview. For position 1, the preview also
            ' loads that position's existing override color into the swatch.
            RefreshOverrideList()
            RefreshPositionPreview()
        End Sub

        ''' <summary>
        ''' Blocks typed non-digits while letting control keys such as Backspace through. KeyPress
        ''' only sees typed characters, so TryGetValidPosition still parses and range-checks
        ''' whatever ends up in the box.
        ''' </summary>
        Private Sub CharacterPosition_KeyPress(sender As Object, e As KeyPressEventArgs)
            If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Every edit to the box, including edits made by selecting a list row, refreshes the
        ''' preview and status.
        ''' </summary>
        Private Sub CharacterPosition_TextChanged(sender As Object, e As EventArgs)
            RefreshPositionPreview()
        End Sub

        ''' <summary>
        ''' Seeds the picker with the current color; on Cancel the selected color stays unchanged.
        ''' </summary>
        Private Sub ChooseColor_Click(sender As Object, e As EventArgs)
            Using colorDialog As New ColorDialog()
                colorDialog.Color = _selectedColor
                colorDialog.FullOpen = True
                colorDialog.AnyColor = True

                If colorDialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If

                _selectedColor = colorDialog.Color
                RefreshSelectedColorDisplay()
            End Using
        End Sub

        ''' <summary>
        ''' Updates the color of an override already at this position, or adds a new one, so this
        ''' dialog keeps at most one entry per position. An invalid position beeps and leaves the
        ''' status message set by TryGetValidPosition.
        ''' </summary>
        Private Sub ApplyCharacterColor_Click(sender As Object, e As EventArgs)
            Dim targetPosition As Integer
            If Not TryGetValidPosition(targetPosition) Then
                System.Media.SystemSounds.Beep.Play()
                Return
            End If

            Dim existingOverride As OMRTextCharacterColorOverride = FindOverride(targetPosition)
            If existingOverride Is Nothing Then
                existingOverride = New OMRTextCharacterColorOverride() With {
                    .Position = targetPosition,
                    .ColorArgb = _selectedColor.ToArgb()
                }
                _textItem.CharacterColorOverrides.Add(existingOverride)
            Else
                existingOverride.ColorArgb = _selectedColor.ToArgb()
            End If

            ' Keeps the item's list ordered by position so stored order matches the list view.
            SortOverrides()
            HasChanges = True
            RefreshOverrideList()
            ' Re-running the preview switches the status to "already has an override" for this
            ' position.
            RefreshPositionPreview()
        End Sub

        ''' <summary>
        ''' Removes the override at the entered position. A valid position with no override only
        ''' updates the status and leaves HasChanges untouched.
        ''' </summary>
        Private Sub RemoveCharacterColor_Click(sender As Object, e As EventArgs)
            Dim targetPosition As Integer
            If Not TryGetValidPosition(targetPosition) Then
                System.Media.SystemSounds.Beep.Play()
                Return
            End If

            Dim existingOverride As OMRTextCharacterColorOverride = FindOverride(targetPosition)
            If existingOverride Is Nothing Then
                LabelStatus.Text = "No override exists at position " & targetPosition.ToString(CultureInfo.InvariantCulture) & "."
                Return
            End If

            ' Removes the reference returned by FindOverride, which is the first entry with that
            ' position.
            _textItem.CharacterColorOverrides.Remove(existingOverride)
            HasChanges = True
            RefreshOverrideList()
            RefreshPositionPreview()
        End Sub

        ''' <summary>
        ''' The event also fires with no selection while the list is cleared or a row is deselected,
        ''' so the handler returns early then.
        ''' </summary>
        Private Sub OverrideList_SelectedIndexChanged(sender As Object, e As EventArgs)
            If ListViewCharacterOverrides.SelectedItems.Count = 0 Then
                Return
            End If

            Dim selectedItem As ListViewItem = ListViewCharacterOverrides.SelectedItems(0)
            Dim itemPosition As Integer
            ' Tag holds a boxed Integer set in RefreshOverrideList; parsing its string form keeps
            ' a missing or non-numeric Tag from throwing.
            If selectedItem.Tag Is Nothing OrElse Not Integer.TryParse(selectedItem.Tag.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, itemPosition) Then
                Return
            End If

            ' Setting the text raises TextChanged, which already runs RefreshPositionPreview; the
            ' color load below repeats that step.
            TextBoxCharacterPosition.Text = itemPosition.ToString(CultureInfo.InvariantCulture)
            Dim existingOverride As OMRTextCharacterColorOverride = FindOverride(itemPosition)
            If existingOverride IsNot Nothing Then
                _selectedColor = Color.FromArgb(existingOverride.ColorArgb)
                RefreshSelectedColorDisplay()
            End If
        End Sub

        ''' <summary>
        ''' Shows the element at the entered position and its override state. It passes False to
        ''' TryGetValidPosition so it can write its own status text; for example, with 12 elements
        ''' and "0" or "" typed, the status reads "Valid positions: 1 - 12" and the preview is
        ''' blanked.
        ''' </summary>
        Private Sub RefreshPositionPreview()
            Dim targetPosition As Integer
            If Not TryGetValidPosition(targetPosition, False) Then
                LabelCharacterPreview.Text = String.Empty
                If _textElements.Count = 0 Then
                    LabelStatus.Text = "This Text object has no characters."
                Else
                    LabelStatus.Text = "Valid positions: 1 - " & _textElements.Count.ToString(CultureInfo.InvariantCulture)
                End If
                Return
            End If

            LabelCharacterPreview.Text = _textElements(targetPosition - 1)

            Dim existingOverride As OMRTextCharacterColorOverride = FindOverride(targetPosition)
            ' Loading the stored color means moving onto an overridden position replaces the color
            ' chosen before. Apply on that position then rewrites the same color unless a new one
            ' is picked.
            If existingOverride IsNot Nothing Then
                _selectedColor = Color.FromArgb(existingOverride.ColorArgb)
                RefreshSelectedColorDisplay()
                LabelStatus.Text = "Position " & targetPosition.ToString(CultureInfo.InvariantCulture) & " already has an override."
            Else
                LabelStatus.Text = "Position " & targetPosition.ToString(CultureInfo.InvariantCulture) & " uses the base Text fill."
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the list view from the item's overrides. BeginUpdate and EndUpdate suppress
        ''' redraws during the rebuild, and the Finally block makes EndUpdate run even if adding a
        ''' row throws.
        ''' </summary>
        Private Sub RefreshOverrideList()
            ListViewCharacterOverrides.BeginUpdate()
            Try
                ListViewCharacterOverrides.Items.Clear()
                SortOverrides()

                For Each existingOverride As OMRTextCharacterColorOverride In _textItem.CharacterColorOverrides
                    If existingOverride Is Nothing Then
                        Continue For
                    End If
                    ' Null entries and overrides outside the current elements, such as position 9
                    ' on 5 elements, stay in the item's list but are not shown.
                    If existingOverride.Position < 1 OrElse existingOverride.Position > _textElements.Count Then
                        Continue For
                    End If

                    Dim elementText As String = _textElements(existingOverride.Position - 1)
                    Dim overrideColor As Color = Color.FromArgb(existingOverride.ColorArgb)
                    Dim listItem As New ListViewItem(existingOverride.Position.ToString(CultureInfo.InvariantCulture))
                    listItem.Tag = existingOverride.Position
                    listItem.SubItems.Add(elementText)
                    listItem.SubItems.Add(ColorToHex(overrideColor))
                    ListViewCharacterOverrides.Items.Add(listItem)
                Next
            Finally
                ListViewCharacterOverrides.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the swatch and hex label in step with _selectedColor; call it after each
        ''' assignment to that field.
        ''' </summary>
        Private Sub RefreshSelectedColorDisplay()
            PanelSelectedColor.BackColor = _selectedColor
            LabelSelectedColorHex.Text = ColorToHex(_selectedColor)
        End Sub

        ''' <summary>
        ''' Linear search that skips null entries and returns the first override with the given
        ''' position, or Nothing when none matches.
        ''' </summary>
        Private Function FindOverride(positionValue As Integer) As OMRTextCharacterColorOverride
            For Each existingOverride As OMRTextCharacterColorOverride In _textItem.CharacterColorOverrides
                If existingOverride IsNot Nothing AndAlso existingOverride.Position = positionValue Then
                    Return existingOverride
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Parses the box with the invariant culture and accepts only 1 through the element count.
        ''' positionValue is reset to 0 first, so callers never see a stale value on failure. With
        ''' updateStatus True it writes the error to LabelStatus; for example, with 4 elements, "7"
        ''' gives "Enter a position from 1 to 4.", and an empty text always fails with the "no
        ''' characters" message.
        ''' </summary>
        Private Function TryGetValidPosition(ByRef positionValue As Integer, Optional updateStatus As Boolean = True) As Boolean
            positionValue = 0
            If Not Integer.TryParse(TextBoxCharacterPosition.Text, NumberStyles.Integer, CultureInfo.InvariantCulture, positionValue) OrElse positionValue < 1 OrElse positionValue > _textElements.Count Then
                If updateStatus Then
                    If _textElements.Count = 0 Then
                        LabelStatus.Text = "This Text object has no characters."
                    Else
                        LabelStatus.Text = "Enter a position from 1 to " & _textElements.Count.ToString(CultureInfo.InvariantCulture) & "."
                    End If
                End If

                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Sorts the item's list in place by ascending Position with null entries moved to the end;
        ''' for example, positions 5, Nothing, 2 become 2, 5, Nothing. List.Sort is not stable, so
        ''' entries with equal positions may swap.
        ''' </summary>
        Private Sub SortOverrides()
            _textItem.CharacterColorOverrides.Sort(
                Function(leftItem As OMRTextCharacterColorOverride, rightItem As OMRTextCharacterColorOverride) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    ElseIf leftItem Is Nothing Then
                        Return 1
                    ElseIf rightItem Is Nothing Then
                        Return -1
                    End If

                    Return leftItem.Position.CompareTo(rightItem.Position)
                End Function
            )
        End Sub

        ''' <summary>
        ''' Formats as #RRGGBB with uppercase hex digits, dropping alpha; Color.Red gives "#FF0000".
        ''' </summary>
        Private Shared Function ColorToHex(colorValue As Color) As String
            Return String.Format(CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}", colorValue.R, colorValue.G, colorValue.B)
        End Function
    End Class

    ''' <summary>
    ''' Color converter that shows colors as #RRGGBB strings and reads that form back. Other strings
    ''' fall back to ColorConverter's own named-color and other formats.
    ''' </summary>
    Private NotInheritable Class OMRLIST_HexColorConverter
        Inherits ColorConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            ' Strings are always accepted so typed hex text reaches ConvertFrom.
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            ' Alpha is not written, so a translucent color round-trips through text as opaque.
            If destinationType Is GetType(String) AndAlso TypeOf value Is Color Then
                Dim colorValue As Color = CType(value, Color)
                Return String.Format(CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}", colorValue.R, colorValue.G, colorValue.B)
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim stringValue As String = TryCast(value, String)
            If stringValue IsNot Nothing Then
                stringValue = stringValue.Trim()
                ' Only "#" followed by exactly six characters, after trimming, is handled here;
                ' anything else, such as "Red" or "#FFF", goes to the base converter. The six
                ' characters must be hex digits, because Integer.Parse raises a FormatException
                ' otherwise.
                If stringValue.StartsWith("#", StringComparison.Ordinal) AndAlso stringValue.Length = 7 Then
                    Dim hexValue As Integer = Integer.Parse(stringValue.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
                    ' Unpacks the 24-bit value into bytes with a fixed alpha of 255. For example,
                    ' "#FF8000" parses to &HFF8000, giving R 255, G 128, B 0.
                    Return Color.FromArgb(255, (hexValue >> 16) And &HFF, (hexValue >> 8) And &HFF, hexValue And &HFF)
                End If
            End If

            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>
    ''' Shows shape types by their display names and accepts either the enum name or the display
    ''' name back.
    ''' </summary>
    Private NotInheritable Class OMRLIST_ShapeTypeConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRShapeType))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRShapeType Then
                Return OMRLIST_GetShapeTypeDisplayName(CType(value, OMRShapeType))
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim stringValue As String = TryCast(value, String)
            If stringValue IsNot Nothing Then
                Dim trimmedValue As String = stringValue.Trim()
                ' Enum names are matched case-insensitively with ordinal rules and display names
                ' with current-culture rules. The first shape type that matches either one wins.
                For Each shapeType As OMRShapeType In [Enum].GetValues(GetType(OMRShapeType))
                    If String.Equals(trimmedValue, shapeType.ToString(), StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(trimmedValue, OMRLIST_GetShapeTypeDisplayName(shapeType), StringComparison.CurrentCultureIgnoreCase) Then
                        Return shapeType
                    End If
                Next

                ' Extra spelling accepted for RoundedRectangle when neither an enum name nor a
                ' display name matched.
                If String.Equals(trimmedValue, "Rounded Rectangle", StringComparison.OrdinalIgnoreCase) Then
                    Return OMRShapeType.RoundedRectangle
                End If
            End If

            ' Unmatched strings and non-string values go to EnumConverter's default handling.
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>
    ''' Converter that shows the two flow directions as spaced, title-case labels and reads them
    ''' back.
    ''' </summary>
    Private NotInheritable Class OMRLIST_BubbleFlowDirectionConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRBubbleFlowDirection))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRBubbleFlowDirection Then
                ' Every value other than DownThenAcross, including undefined numeric values, is
                ' shown as "Across Then Down".
                If DirectCast(value, OMRBubbleFlowDirection) = OMRBubbleFlowDirection.DownThenAcross Then
                    Return "Down Then Across"
                End If

                Return "Across Then Down"
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim stringValue As String = TryCast(value, String)
            If stringValue IsNot Nothing Then
                ' The text is trimmed and lowercased with invariant rules, so " DOWN then across"
                ' still matches. Other text falls through to EnumConverter, which can still read
                ' the plain enum names.
                Select Case stringValue.Trim().ToLowerInvariant()
                    Case "across then down"
                        Return OMRBubbleFlowDirection.AcrossThenDown
                    Case "down then across"
                        Return OMRBubbleFlowDirection.DownThenAcross
                End Select
            End If

            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>
    ''' Uses the same label scheme as the flow converter, for horizontal bubble direction.
    ''' </summary>
    Private NotInheritable Class OMRLIST_BubbleHorizontalDirectionConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRBubbleHorizontalDirection))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRBubbleHorizontalDirection Then
                ' Any value other than RightToLeft displays as "Left To Right".
                If DirectCast(value, OMRBubbleHorizontalDirection) = OMRBubbleHorizontalDirection.RightToLeft Then
                    Return "Right To Left"
                End If

                Return "Left To Right"
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim stringValue As String = TryCast(value, String)
            If stringValue IsNot Nothing Then
                ' Case- and whitespace-insensitive match on the two labels; anything else is left
                ' to the base converter.
                Select Case stringValue.Trim().ToLowerInvariant()
                    Case "left to right"
                        Return OMRBubbleHorizontalDirection.LeftToRight
                    Case "right to left"
                        Return OMRBubbleHorizontalDirection.RightToLeft
                End Select
            End If

            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>
    ''' Uses the same label scheme, for vertical bubble direction.
    ''' </summary>
    Private NotInheritable Class OMRLIST_BubbleVerticalDirectionConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRBubbleVerticalDirection))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRBubbleVerticalDirection Then
                ' Any value other than BottomToTop displays as "Top To Bottom".
                If DirectCast(value, OMRBubbleVerticalDirection) = OMRBubbleVerticalDirection.BottomToTop Then
                    Return "Bottom To Top"
                End If

                Return "Top To Bottom"
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim stringValue As String = TryCast(value, String)
            If stringValue IsNot Nothing Then
                ' Same matching as the horizontal converter, applied to the vertical labels.
                Select Case stringValue.Trim().ToLowerInvariant()
                    Case "top to bottom"
                        Return OMRBubbleVerticalDirection.TopToBottom
                    Case "bottom to top"
                        Return OMRBubbleVerticalDirection.BottomToTop
                End Select
            End If

            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    Partial Private NotInheritable Class OMRLIST_BubbleNumberingModeConverter
        Inherits EnumConverter

        ''' <summary>
        ''' Binds the base EnumConverter to OMRBubbleNumberingMode, which it needs to list and parse
        ''' that enum's values.
        ''' </summary>
        Public Sub New()
            MyBase.New(GetType(OMRBubbleNumberingMode))
        End Sub
    End Class

End Class
