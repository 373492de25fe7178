Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Media
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports QuestionBank = OMRSheetDesigner.QuestionBankRepository

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    Private ReadOnly LineInspectorHost As Form
    Private ReadOnly LineInspector As ToolStrip
    Private ReadOnly TextFormatInspectorHost As Form
    Private ReadOnly TextFormatInspector As ToolStrip
    Private ReadOnly TextFormatInspectorStyle As ToolStripComboBox
    Private ReadOnly TextFormatInspectorFontFamily As ToolStripComboBox
    Private ReadOnly TextFormatInspectorFontSize As ToolStripComboBox
    Private ReadOnly TextFormatInspectorBoldButton As ToolStripButton
    Private ReadOnly TextFormatInspectorItalicButton As ToolStripButton
    Private ReadOnly TextFormatInspectorUnderlineButton As ToolStripButton
    Private ReadOnly TextFormatInspectorStrikeButton As ToolStripButton
    Private ReadOnly TextFormatInspectorColorButton As ToolStripButton
    Private ReadOnly TextSelectionContextMenu As ContextMenuStrip
    Private ReadOnly TextFormatInspectorCopyMenuItem As ToolStripMenuItem
    Private ReadOnly TextFormatInspectorCutMenuItem As ToolStripMenuItem
    Private ReadOnly TextFormatInspectorDeleteMenuItem As ToolStripMenuItem
    Private ReadOnly TextFormatInspectorClearSelectedMenuItem As ToolStripMenuItem
    Private ReadOnly TextFormatInspectorPasteFormattedMenuItem As ToolStripMenuItem
    Private ReadOnly TextFormatInspectorPastePlainMenuItem As ToolStripMenuItem
    Private TextFormatInspectorSelectionRectangle As Rectangle
    Private ReadOnly PanelWorkspace As Panel

    ''' <summary>
    ''' Splits the answer code into tokens and adds the option numbers they name to result. Numeric
    ''' tokens are added as they are, while any other token is matched against option labels. For
    ''' example, "1, B" with option 2 coded "B" adds 1 and 2. The set absorbs duplicates such as
    ''' "2,2". Returns without change if any argument is missing or the code is blank.
    ''' </summary>
    Private Shared Sub AddInlineCorrectOptionNumbersFromAnswerCode(ByVal result As ISet(Of Integer), ByVal rawCode As String, ByVal options As IList(Of QuestionBank.QuestionOptionData))
        If result Is Nothing OrElse String.IsNullOrWhiteSpace(rawCode) OrElse options Is Nothing Then Return

        ' Runs of separators count as one separator. A leading separator still yields an empty
        ' first token, which the length check below skips.
        Dim parts = Regex.Split(rawCode, "[,;|/\s]+")
        For Each part In parts
            Dim value = If(part, String.Empty).Trim()
            If value.Length = 0 Then Continue For

            Dim numericValue As Integer
            ' A positive number is added even if no option has that number. Zero and negative
            ' numbers are dropped.
            If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, numericValue) Then
                If numericValue > 0 Then result.Add(numericValue)
            Else
                ' Compares the token with each option's label, ignoring case. Only the first
                ' matching option is added. A token that matches no label adds nothing.
                For Each optionItem In options
                    If optionItem IsNot Nothing AndAlso String.Equals(GetInlineOptionLabel(optionItem), value, StringComparison.OrdinalIgnoreCase) Then
                        result.Add(optionItem.OptionNumber)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The label is the trimmed option code. An option without a code falls back to its number, so
    ''' option 3 with no code is labelled "3", a value the numeric branch already accepts.
    ''' </summary>
    Private Shared Function GetInlineOptionLabel(ByVal optionItem As QuestionBank.QuestionOptionData) As String
        If optionItem Is Nothing Then Return String.Empty

        Dim score As String = If(optionItem.OptionCode, String.Empty).Trim()
        If score.Length > 0 Then Return score

        Return optionItem.OptionNumber.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Treats null as empty, so the result is never null.
    ''' </summary>
    Private Shared Function EncodeInlineOmr(ByVal value As String) As String
        Return WebUtility.HtmlEncode(If(value, String.Empty))
    End Function

    ''' <summary>
    ''' Hovering darkens the strip and makes the host fully opaque again.
    ''' </summary>
    Private Sub LineInspector_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        If LineInspectorHost Is Nothing OrElse LineInspectorHost.IsDisposed Then Return

        LineInspector.BackColor = Color.FromArgb(55, 58, 63)
        SetLineInspectorAlpha(255)
    End Sub

    ''' <summary>
    ''' The check is deferred with BeginInvoke so it runs after the current mouse events are done.
    ''' Moving onto an item inside the host still counts as inside, so the host stays opaque.
    ''' BeginInvoke needs a created handle, which is why the guard tests IsHandleCreated.
    ''' </summary>
    Private Sub LineInspector_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If LineInspectorHost Is Nothing OrElse LineInspectorHost.IsDisposed OrElse Not IsHandleCreated Then Return

        BeginInvoke(New Action(Sub()
            If LineInspectorHost Is Nothing OrElse LineInspectorHost.IsDisposed OrElse Not LineInspectorHost.Visible Then Return

            Dim clientPoint = LineInspectorHost.PointToClient(Cursor.Position)
            If LineInspectorHost.ClientRectangle.Contains(clientPoint) Then
                SetLineInspectorAlpha(255)
            Else
                ' 77 of 255 gives an opacity of about 0.30, which dims the inspector while the
                ' cursor is elsewhere.
                SetLineInspectorAlpha(77)
            End If
        End Sub))
    End Sub

    ''' <summary>
    ''' Maps a 0–255 alpha to Opacity, clamped to 0.05–1.0, so an alpha of 0 still leaves the host
    ''' faintly visible at 0.05.
    ''' </summary>
    Private Sub SetLineInspectorAlpha(ByVal alphaValue As Byte)
        If LineInspectorHost Is Nothing OrElse LineInspectorHost.IsDisposed Then Return

        Dim targetOpacity = Math.Max(0.05R, Math.Min(1.0R, CDbl(alphaValue) / 255R))
        ' Skips the assignment when the change is 0.001 or less, so repeated hover events do not
        ' set the same opacity again.
        If Math.Abs(LineInspectorHost.Opacity - targetOpacity) > 0.001R Then
            LineInspectorHost.Opacity = targetOpacity
        End If
    End Sub

    ''' <summary>
    ''' Clears the line-rectangle flag even when the host is already disposed.
    ''' </summary>
    Private Sub HideNativeLineInspector()
        LineInspectorHasLineRectangle = False
        If LineInspectorHost IsNot Nothing AndAlso Not LineInspectorHost.IsDisposed Then LineInspectorHost.Hide()
    End Sub

    ''' <summary>
    ''' Selects the first item whose invariant text equals the value, ignoring case. With no match
    ''' the current selection stays as it is; nothing is inserted.
    ''' </summary>
    Private Sub SetLineInspectorComboValue(ByVal combo As ToolStripComboBox, ByVal value As String)
        If combo Is Nothing Then Return

        For index = 0 To combo.Items.Count - 1
            If String.Equals(Convert.ToString(combo.Items(index), CultureInfo.InvariantCulture), value, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = index
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only a right click on the workspace closes the text inspector, and only while it is showing.
    ''' </summary>
    Private Sub PanelWorkspace_DismissTextFormatInspector(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        If TextFormatInspectorHost Is Nothing OrElse TextFormatInspectorHost.IsDisposed OrElse Not TextFormatInspectorHost.Visible Then Return
        HideNativeTextFormatInspector()
    End Sub

    ''' <summary>
    ''' Clears both selection flags before hiding the host. It then asks the page to close its own
    ''' inspector state. The script call is started without waiting for its result.
    ''' </summary>
    Private Sub HideNativeTextFormatInspector()
        TextFormatInspectorHasSelectionRectangle = False
        TextFormatInspectorHasSelectedText = False
        If TextFormatInspectorHost IsNot Nothing AndAlso Not TextFormatInspectorHost.IsDisposed AndAlso TextFormatInspectorHost.Visible Then
            TextFormatInspectorHost.Hide()
        End If

        If IsWebViewReadyValue Then
            ExecuteScriptSafelyAsync("window.questionPaperCloseTextFormatInspector&&window.questionPaperCloseTextFormatInspector();")
        End If
    End Sub

    ''' <summary>
    ''' Builds the context menu from a page message. The message carries hasSelection, a click point
    ''' and the viewport size in page units. The edit items and paste items are enabled first. The
    ''' menu is shown only if all four position values are present.
    ''' </summary>
    Private Sub ShowTextSelectionContextMenuFromMessage(ByVal root As JsonElement)
        If TextSelectionContextMenu Is Nothing OrElse TextSelectionContextMenu.IsDisposed OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed Then Return

        Dim hasSelection = False
        Dim hasSelectionElement As JsonElement
        ' Only a JSON true or false is read. A missing or non-boolean value leaves hasSelection
        ' False, which disables the edit items.
        If root.TryGetProperty("hasSelection", hasSelectionElement) AndAlso (hasSelectionElement.ValueKind = JsonValueKind.True OrElse hasSelectionElement.ValueKind = JsonValueKind.False) Then
            hasSelection = hasSelectionElement.GetBoolean()
        End If

        TextFormatInspectorHasSelectedText = hasSelection
        TextFormatInspectorCopyMenuItem.Enabled = hasSelection
        TextFormatInspectorCutMenuItem.Enabled = hasSelection
        TextFormatInspectorDeleteMenuItem.Enabled = hasSelection
        TextFormatInspectorClearSelectedMenuItem.Enabled = hasSelection

        Dim hasPlainText = False
        Dim hasFormattedText = False
        ' The clipboard can be held by another process. In that case ExternalException is caught
        ' and both paste items are disabled.
        Try
            hasPlainText = Clipboard.ContainsText(TextDataFormat.UnicodeText) OrElse Clipboard.ContainsText()
            ' Formatted paste is enabled when the clipboard holds HTML or any text. Plain paste
            ' needs text.
            hasFormattedText = If(Clipboard.ContainsData(DataFormats.Html), True, hasPlainText)
        Catch ex As ExternalException
            hasPlainText = False
            hasFormattedText = False
        End Try
        TextFormatInspectorPasteFormattedMenuItem.Enabled = hasFormattedText
        TextFormatInspectorPastePlainMenuItem.Enabled = hasPlainText

        Dim xElement As JsonElement
        Dim yElement As JsonElement
        Dim viewportWidthElement As JsonElement
        Dim viewportHeightElement As JsonElement
        If Not root.TryGetProperty("x", xElement) OrElse
           Not root.TryGetProperty("y", yElement) OrElse
           Not root.TryGetProperty("viewportWidth", viewportWidthElement) OrElse
           Not root.TryGetProperty("viewportHeight", viewportHeightElement) Then
            ' Without coordinates the enabled states are still updated, but no menu appears.
            Return
        End If

        ' Converts page units to control pixels. For example, a viewport 800 wide in a control
        ' 1000 pixels wide gives scaleX 1.25, so page x 400 becomes 500. The point is then clamped
        ' to 0 through width−1. Zero or negative viewport sizes are raised to 1 to avoid dividing
        ' by zero.
        Dim viewportWidth = Math.Max(1.0R, viewportWidthElement.GetDouble())
        Dim viewportHeight = Math.Max(1.0R, viewportHeightElement.GetDouble())
        Dim scaleX = Math.Max(1, WebViewDocument.ClientSize.Width) / viewportWidth
        Dim scaleY = Math.Max(1, WebViewDocument.ClientSize.Height) / viewportHeight
        Dim point As New Point(
            Math.Min(Math.Max(0, WebViewDocument.ClientSize.Width - 1), Math.Max(0, CInt(xElement.GetDouble() * scaleX))),
            Math.Min(Math.Max(0, WebViewDocument.ClientSize.Height - 1), Math.Max(0, CInt(yElement.GetDouble() * scaleY)))
        )

        ' An open menu is closed first, so Show opens it again at the new point.
        If TextSelectionContextMenu.Visible Then TextSelectionContextMenu.Close()
        TextSelectionContextMenu.Show(WebViewDocument.PointToScreen(point))
    End Sub

    ''' <summary>
    ''' Applies the page's report of the current selection format. A message with visible set to
    ''' false hides the inspector, and the reason "no-caret" also beeps. A message without visible
    ''' counts as visible. After syncing, the host is positioned and shown, owned by the parent form
    ''' when one exists.
    ''' </summary>
    Private Sub UpdateNativeTextFormatInspectorFromMessage(ByVal root As JsonElement)
        Dim visibleElement As JsonElement
        If root.TryGetProperty("visible", visibleElement) AndAlso Not visibleElement.GetBoolean() Then
            Dim reasonElement As JsonElement
            Dim noCaret = False
            If root.TryGetProperty("reason", reasonElement) AndAlso reasonElement.ValueKind = JsonValueKind.String Then noCaret = String.Equals(If(reasonElement.GetString(), String.Empty), "no-caret", StringComparison.Ordinal)
            HideNativeTextFormatInspector()
            If noCaret Then
                SystemSounds.Beep.Play()
            End If
            Return
        End If

        If TextFormatInspector Is Nothing OrElse TextFormatInspector.IsDisposed Then Return

        ' Hides the frame and line inspectors so only the text inspector is shown.
        HideNativeTextFrameInspector()
        HideNativeLineInspector()
        ' While this flag is set, the combo handlers below ignore selection changes. Without it,
        ' filling the combos would send each value back to the page as a new format command.
        TextFormatInspectorSyncing = True
        Try
            Dim textStyleElement As JsonElement
            If root.TryGetProperty("textStyle", textStyleElement) Then
                ' A JSON null falls back to "Normal text".
                SetTextFormatInspectorComboText(TextFormatInspectorStyle, If(textStyleElement.GetString(), "Normal text"))
            End If

            Dim value As JsonElement
            If root.TryGetProperty("hasSelection", value) Then
                TextFormatInspectorHasSelectedText = value.GetBoolean()
                TextFormatInspectorCopyMenuItem.Enabled = TextFormatInspectorHasSelectedText
                TextFormatInspectorCutMenuItem.Enabled = TextFormatInspectorHasSelectedText
                TextFormatInspectorDeleteMenuItem.Enabled = TextFormatInspectorHasSelectedText
                TextFormatInspectorClearSelectedMenuItem.Enabled = TextFormatInspectorHasSelectedText
            Else
                TextFormatInspectorHasSelectedText = False
                TextFormatInspectorCopyMenuItem.Enabled = False
                TextFormatInspectorCutMenuItem.Enabled = False
                TextFormatInspectorDeleteMenuItem.Enabled = False
                TextFormatInspectorClearSelectedMenuItem.Enabled = False
            End If
            ' Reuses textStyleElement as scratch for the font family and color values.
            If root.TryGetProperty("fontFamily", textStyleElement) Then
                SetTextFormatInspectorComboText(TextFormatInspectorFontFamily, If(textStyleElement.GetString(), "Arial"))
            End If
            If root.TryGetProperty("fontSize", value) Then
                ' Sizes are at least 1 and rounded to one decimal. The "0.#" format turns 12.0
                ' into "12" and 10.54 into "10.5".
                Dim size = Math.Round(Math.Max(1.0R, value.GetDouble()), 1)
                SetTextFormatInspectorComboText(TextFormatInspectorFontSize, size.ToString("0.#", CultureInfo.InvariantCulture))
            End If
            If root.TryGetProperty("bold", value) Then TextFormatInspectorBoldButton.Checked = value.GetBoolean()
            If root.TryGetProperty("italic", value) Then TextFormatInspectorItalicButton.Checked = value.GetBoolean()
            If root.TryGetProperty("underline", value) Then TextFormatInspectorUnderlineButton.Checked = value.GetBoolean()
            If root.TryGetProperty("strike", value) Then TextFormatInspectorStrikeButton.Checked = value.GetBoolean()
            If root.TryGetProperty("color", textStyleElement) Then
                ' Passes the current color as the second argument. The result becomes both the
                ' stored color and the button's text color.
                TextFormatInspectorTextColorValue = ParseInspectorColor(textStyleElement.GetString(), TextFormatInspectorTextColorValue)
                TextFormatInspectorColorButton.ForeColor = TextFormatInspectorTextColorValue
            End If

            Dim leftElement As JsonElement
            Dim topElement As JsonElement
            Dim rightElement As JsonElement
            Dim bottomElement As JsonElement
            Dim viewportWidthElement As JsonElement
            Dim viewportHeightElement As JsonElement
            ' All six values are needed. If any is missing, the rectangle and its flag keep their
            ' earlier values.
            If root.TryGetProperty("left", leftElement) AndAlso
               root.TryGetProperty("top", topElement) AndAlso
               root.TryGetProperty("right", rightElement) AndAlso
               root.TryGetProperty("bottom", bottomElement) AndAlso
               root.TryGetProperty("viewportWidth", viewportWidthElement) AndAlso
               root.TryGetProperty("viewportHeight", viewportHeightElement) Then
                Dim viewportWidth = Math.Max(1.0R, viewportWidthElement.GetDouble())
                Dim viewportHeight = Math.Max(1.0R, viewportHeightElement.GetDouble())
                Dim scaleX = Math.Max(1, WebViewDocument.ClientSize.Width) / viewportWidth
                Dim scaleY = Math.Max(1, WebViewDocument.ClientSize.Height) / viewportHeight
                ' Scales page coordinates like the context menu does. It then offsets them by the
                ' WebView's position, which gives coordinates in its parent's space. For example,
                ' with scale 1, Left 10 and page left 50, the rectangle starts at 60.
                TextFormatInspectorSelectionRectangle = Rectangle.FromLTRB(
                    WebViewDocument.Left + CInt(leftElement.GetDouble() * scaleX),
                    WebViewDocument.Top + CInt(topElement.GetDouble() * scaleY),
                    WebViewDocument.Left + CInt(rightElement.GetDouble() * scaleX),
                    WebViewDocument.Top + CInt(bottomElement.GetDouble() * scaleY))
                TextFormatInspectorHasSelectionRectangle = True
            End If
        Finally
            ' Reset in Finally so a failing GetBoolean cannot leave the combo handlers muted.
            TextFormatInspectorSyncing = False
        End Try

        ' Positioning happens before Show, so a newly shown host appears beside the selection.
        ' With no rectangle it keeps its old place.
        PositionNativeTextFormatInspector()

        If TextFormatInspectorHost IsNot Nothing AndAlso Not TextFormatInspectorHost.IsDisposed AndAlso Not TextFormatInspectorHost.Visible Then
            Dim owner = FindForm()
            If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
                TextFormatInspectorHost.Show(owner)
            Else
                TextFormatInspectorHost.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects a matching item, ignoring case. An unmatched value, such as a font size of 13.5
    ''' missing from the list, is inserted at the top and selected. Later lookups then find it, so
    ''' the same value is not inserted twice.
    ''' </summary>
    Private Shared Sub SetTextFormatInspectorComboText(ByVal combo As ToolStripComboBox, ByVal value As String)
        If combo Is Nothing OrElse combo.IsDisposed Then Return

        For index = 0 To combo.Items.Count - 1
            If String.Equals(Convert.ToString(combo.Items(index), CultureInfo.InvariantCulture), value, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = index
                Exit Sub
            End If
        Next

        combo.Items.Insert(0, value)
        combo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Places the host centered 7 pixels above the selection. If that would come within 8 pixels of
    ''' the top, it goes 7 pixels below instead. The result is clamped to an 8-pixel margin inside
    ''' the workspace. The rectangle is treated as workspace client coordinates and converted to
    ''' screen coordinates.
    ''' </summary>
    Private Sub PositionNativeTextFormatInspector()
        If TextFormatInspectorHost Is Nothing OrElse TextFormatInspectorHost.IsDisposed Then Return
        If TextFormatInspector Is Nothing OrElse TextFormatInspector.IsDisposed Then Return
        If Not TextFormatInspectorHasSelectionRectangle Then Return
        If PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then Return

        ' Layout first, so PreferredSize reflects the current item widths.
        TextFormatInspector.PerformLayout()
        ' Uses the strip's preferred width, capped at the panel width minus 16. The height is
        ' fixed at 24.
        Dim desiredWidth = Math.Min(Math.Max(1, PanelWorkspace.ClientSize.Width - 16), Math.Max(1, TextFormatInspector.PreferredSize.Width))
        Dim desiredHeight = 24
        TextFormatInspectorHost.ClientSize = New Size(desiredWidth, desiredHeight)
        Dim selectionRect = TextFormatInspectorSelectionRectangle
        ' Example: a selection at left 100 that is 200 wide, with a 300-wide host, gives x = 100 +
        ' (200 − 300) \ 2 = 50.
        Dim desiredX = selectionRect.Left + (Math.Max(1, selectionRect.Width) - desiredWidth) \ 2
        Dim desiredY = selectionRect.Top - desiredHeight - 7
        If desiredY < 8 Then
            desiredY = selectionRect.Bottom + 7
        End If

        ' The inner Math.Max(8, …) keeps the upper bound at 8 or more when the panel is narrower
        ' than the host. In that case x settles at 8. A 500-wide panel with a 300-wide host allows
        ' x from 8 to 192.
        desiredX = Math.Max(8, Math.Min(Math.Max(8, PanelWorkspace.ClientSize.Width - desiredWidth - 8), desiredX))
        desiredY = Math.Max(8, Math.Min(Math.Max(8, PanelWorkspace.ClientSize.Height - desiredHeight - 8), desiredY))
        TextFormatInspectorHost.Location = PanelWorkspace.PointToScreen(New Point(desiredX, desiredY))
    End Sub

    ''' <summary>
    ''' Asks the page to report its current format state. Nothing is sent until the view is ready,
    ''' and the result is not read here.
    ''' </summary>
    Private Sub RequestNativeTextFormatInspectorSync()
        If IsWebViewReadyValue Then
            ExecuteScriptSafelyAsync("window.questionPaperSyncTextFormatInspectorHost&&window.questionPaperSyncTextFormatInspectorHost();")
        End If
    End Sub

    ''' <summary>
    ''' Activates the owning form and then focuses the WebView, so keyboard input returns to the
    ''' editor. ApplySelectedTextFormatAsync calls this both before and after running a format
    ''' script. InvalidOperationException during activation or focus is ignored.
    ''' </summary>
    Private Sub RestoreQuestionPaperEditorKeyboardFocus()
        If IsDisposed OrElse Disposing OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed Then Return

        Try
            Dim owner = FindForm()
            If owner IsNot Nothing AndAlso Not owner.IsDisposed AndAlso Not owner.Disposing Then owner.Activate()
            WebViewDocument.Focus()
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' The combo handlers do nothing while the inspector is syncing, or when nothing is selected.
    ''' </summary>
    Private Sub TextFormatInspectorStyle_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If TextFormatInspectorSyncing OrElse TextFormatInspectorStyle.SelectedItem Is Nothing Then Return
        ApplySelectedTextFormatAsync("textStyle", Convert.ToString(TextFormatInspectorStyle.SelectedItem, CultureInfo.InvariantCulture))
    End Sub

    Private Sub TextFormatInspectorFontFamily_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If TextFormatInspectorSyncing OrElse TextFormatInspectorFontFamily.SelectedItem Is Nothing Then Return
        ApplySelectedTextFormatAsync("fontFamily", Convert.ToString(TextFormatInspectorFontFamily.SelectedItem, CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' An item that does not parse as an invariant number sends no command.
    ''' </summary>
    Private Sub TextFormatInspectorFontSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If TextFormatInspectorSyncing OrElse TextFormatInspectorFontSize.SelectedItem Is Nothing Then Return
        Dim size As Double
        If Double.TryParse(Convert.ToString(TextFormatInspectorFontSize.SelectedItem, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, size) Then
            ApplySelectedTextFormatAsync("fontSize", size)
        End If
    End Sub

    ''' <summary>
    ''' Toggle commands carry no value. Nothing serializes to JSON null in the script.
    ''' </summary>
    Private Sub TextFormatInspectorBoldButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ApplySelectedTextFormatAsync("bold", Nothing)
    End Sub

    Private Sub TextFormatInspectorItalicButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ApplySelectedTextFormatAsync("italic", Nothing)
    End Sub

    Private Sub TextFormatInspectorUnderlineButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ApplySelectedTextFormatAsync("underline", Nothing)
    End Sub

    Private Sub TextFormatInspectorStrikeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ApplySelectedTextFormatAsync("strike", Nothing)
    End Sub

    ''' <summary>
    ''' A cancelled dialog changes nothing. On OK, the color is stored and the button updated before
    ''' the script runs. It is then sent as "#RRGGBB" with alpha dropped, so RGB(255,128,0) becomes
    ''' "#FF8000".
    ''' </summary>
    Private Sub TextFormatInspectorColorButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog = New ColorDialog With {.FullOpen = True, .Color = TextFormatInspectorTextColorValue}
            Dim owner = FindForm()
            Dim result = If(owner IsNot Nothing AndAlso Not owner.IsDisposed, dialog.ShowDialog(owner), dialog.ShowDialog())
            If result <> DialogResult.OK Then Return

            TextFormatInspectorTextColorValue = dialog.Color
            TextFormatInspectorColorButton.ForeColor = dialog.Color
            Dim hex = "#" & dialog.Color.R.ToString("X2") & dialog.Color.G.ToString("X2") & dialog.Color.B.ToString("X2")
            ApplySelectedTextFormatAsync("color", hex)
        End Using
    End Sub

    ''' <summary>
    ''' Wraps a fragment in the Windows CF_HTML clipboard layout, whose header holds byte offsets.
    ''' Each offset is padded to ten digits, so the header filled with zeros is as long as the real
    ''' one. That lets the offsets be computed before the real header exists.
    ''' </summary>
    Private Shared Function BuildClipboardHtmlFormat(ByVal fragmentHtml As String) As String
        Dim html = If(fragmentHtml, String.Empty)
        Dim preFragment = "<html><body><!--StartFragment-->"
        Dim postFragment = "<!--EndFragment--></body></html>"
        Dim headerTemplate = "Version:0.9" & vbCrLf &
                             "StartHTML:{0:D10}" & vbCrLf &
                             "EndHTML:{1:D10}" & vbCrLf &
                             "StartFragment:{2:D10}" & vbCrLf &
                             "EndFragment:{3:D10}" & vbCrLf
        Dim dummyHeader = String.Format(CultureInfo.InvariantCulture, headerTemplate, 0, 0, 0, 0)
        Dim headerLength = Encoding.UTF8.GetByteCount(dummyHeader)
        ' The prefix is 32 ASCII bytes, so StartFragment is the header length plus 32. Lengths are
        ' counted in UTF-8 bytes, so a fragment of "é" moves EndFragment by 2.
        Dim startFragment = headerLength + Encoding.UTF8.GetByteCount(preFragment)
        Dim endFragment = startFragment + Encoding.UTF8.GetByteCount(html)
        Dim endHtml = headerLength + Encoding.UTF8.GetByteCount(preFragment & html & postFragment)
        Return String.Format(CultureInfo.InvariantCulture, headerTemplate, headerLength, endHtml, startFragment, endFragment) & preFragment & html & postFragment
    End Function

    ''' <summary>
    ''' Turns clipboard data into text. Strings, byte arrays, MemoryStreams and other streams are
    ''' accepted, and bytes are decoded as UTF-8. Trailing NUL characters are removed in every case.
    ''' </summary>
    Private Shared Function ClipboardDataToString(ByVal value As Object) As String
        If value Is Nothing Then Return String.Empty
        If TypeOf value Is String Then Return DirectCast(value, String).TrimEnd(ChrW(0))

        Dim bytes As Byte() = Nothing
        If TypeOf value Is Byte() Then
            bytes = DirectCast(value, Byte())
        ElseIf TypeOf value Is MemoryStream Then
            Dim sourceMemoryStream = DirectCast(value, MemoryStream)
            ' The stream's position is restored afterwards, and only while it still lies within
            ' the stream's length.
            Dim originalPosition = sourceMemoryStream.Position
            Try
                sourceMemoryStream.Position = 0
                bytes = sourceMemoryStream.ToArray()
            Finally
                If originalPosition <= sourceMemoryStream.Length Then sourceMemoryStream.Position = originalPosition
            End Try
        ElseIf TypeOf value Is Stream Then
            Dim sourceStream = DirectCast(value, Stream)
            Dim originalPosition As Long = 0
            ' A stream that cannot seek is read from its current position onward and is left
            ' consumed.
            Dim canSeek = sourceStream.CanSeek
            If canSeek Then
                originalPosition = sourceStream.Position
                sourceStream.Position = 0
            End If

            Try
                Using bufferStream As New MemoryStream()
                    sourceStream.CopyTo(bufferStream)
                    bytes = bufferStream.ToArray()
                End Using
            Finally
                If canSeek Then sourceStream.Position = originalPosition
            End Try
        End If

        ' If no bytes were read, the value falls back to its string conversion.
        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then Return Encoding.UTF8.GetString(bytes).TrimEnd(ChrW(0))

        Return Convert.ToString(value, CultureInfo.InvariantCulture).TrimEnd(ChrW(0))
    End Function

    ''' <summary>
    ''' Extracts the HTML fragment using the first method that works. It looks for the comment
    ''' markers first, then the StartFragment and EndFragment byte offsets, then the body's inner
    ''' HTML, then text from the opening html tag. If none of these works, it returns the raw input.
    ''' </summary>
    Private Shared Function ExtractClipboardHtmlFragment(ByVal rawHtml As String) As String
        If String.IsNullOrWhiteSpace(rawHtml) Then Return String.Empty

        rawHtml = rawHtml.TrimEnd(ChrW(0))

        Dim startFragment = rawHtml.IndexOf("<!--StartFragment-->", StringComparison.OrdinalIgnoreCase)
        Dim endFragment = rawHtml.IndexOf("<!--EndFragment-->", StringComparison.OrdinalIgnoreCase)
        ' For example, "…<!--StartFragment--><b>x</b><!--EndFragment-->…" gives "<b>x</b>".
        If startFragment >= 0 AndAlso endFragment > startFragment Then
            startFragment += "<!--StartFragment-->".Length
            Return rawHtml.Substring(startFragment, endFragment - startFragment)
        End If

        ' (?im) makes ^ match at each line start, ignoring case. The offsets count UTF-8 bytes, so
        ' the string is converted back to bytes before slicing.
        Dim startMatch = Regex.Match(rawHtml, "(?im)^StartFragment:\s*(\d+)")
        Dim endMatch = Regex.Match(rawHtml, "(?im)^EndFragment:\s*(\d+)")
        If startMatch.Success AndAlso endMatch.Success Then
            Dim startOffset As Integer
            Dim endOffset As Integer
            If Integer.TryParse(startMatch.Groups(1).Value, NumberStyles.Integer, CultureInfo.InvariantCulture, startOffset) AndAlso
               Integer.TryParse(endMatch.Groups(1).Value, NumberStyles.Integer, CultureInfo.InvariantCulture, endOffset) Then
                Dim data = Encoding.UTF8.GetBytes(rawHtml)
                ' Offsets outside the byte range are ignored, and the next method is tried.
                If startOffset >= 0 AndAlso endOffset > startOffset AndAlso endOffset <= data.Length Then
                    Return Encoding.UTF8.GetString(data, startOffset, endOffset - startOffset)
                End If
            End If
        End If

        Dim bodyStart = rawHtml.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
        If bodyStart >= 0 Then
            Dim open = rawHtml.IndexOf(">", bodyStart)
            Dim closeTag = rawHtml.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase)
            ' Returns the text between the end of the opening body tag and the last closing body
            ' tag.
            If open >= 0 AndAlso closeTag > open Then Return rawHtml.Substring(open + 1, closeTag - open - 1)
        End If

        Dim htmlStart = rawHtml.IndexOf("<html", StringComparison.OrdinalIgnoreCase)
        If htmlStart >= 0 Then Return rawHtml.Substring(htmlStart)
        Return rawHtml
    End Function

    Private Shared Function SanitizeExternalClipboardHtmlBeforeWebView(ByVal html As String) As String
        If String.IsNullOrWhiteSpace(html) Then Return String.Empty

        Dim clean = html
        Const options = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        ' Remove heavyweight and load-triggering elements before the HTML enters WebView2.
        clean = Regex.Replace(clean, "<\s*(script|style|iframe|object|svg|canvas|video|audio|picture|applet)\b[^>]*>.*?<\s*/\s*\1\s*>", String.Empty, options)
        ' Single tags such as img or meta are removed whole, with or without a self-closing slash.
        clean = Regex.Replace(clean, "<\s*(img|source|track|embed|link|meta|base)\b[^>]*?/?>", String.Empty, options)
        ' Removes resource attributes whose values are in double quotes. The next line handles
        ' single quotes.
        clean = Regex.Replace(clean, "\s(?:src|srcset|poster|background)\s*=\s*""[^""]*""", String.Empty, options)
        clean = Regex.Replace(clean, "\s(?:src|srcset|poster|background)\s*=\s*'[^']*'", String.Empty, options)
        ' Removes a whole style attribute if its value contains "data:".
        clean = Regex.Replace(clean, "\sstyle\s*=\s*""[^""]*data:[^""]*""", String.Empty, options)
        clean = Regex.Replace(clean, "\sstyle\s*=\s*'[^']*data:[^']*'", String.Empty, options)
        ' A result over one million characters comes back empty, so the paste is dropped rather
        ' than sent to the page.
        If clean.Length > 1000000 Then Return String.Empty
        Return clean
    End Function

    ''' <summary>
    ''' Puts the text on the clipboard in both Unicode and ANSI form, with null treated as empty.
    ''' HTML is added in CF_HTML form only when it is not blank. The second argument to
    ''' SetDataObject keeps the data on the clipboard after the application exits.
    ''' </summary>
    Private Shared Sub SetQuestionPaperClipboard(ByVal plainText As String, ByVal html As String)
        Dim data As New DataObject()
        data.SetData(DataFormats.UnicodeText, True, If(plainText, String.Empty))
        data.SetData(DataFormats.Text, True, If(plainText, String.Empty))
        If Not String.IsNullOrWhiteSpace(html) Then data.SetData(DataFormats.Html, True, BuildClipboardHtmlFormat(html))
        Clipboard.SetDataObject(data, True)
    End Sub

    ''' <summary>
    ''' ExecuteScriptAsync returns its result as JSON, so a string comes back quoted and escaped.
    ''' Deserializing removes the quotes and escapes, and a JSON null gives empty. A non-string
    ''' result such as true or 5 throws JsonException. In that case the raw text is returned with
    ''' surrounding whitespace and quotes trimmed.
    ''' </summary>
    Private Shared Function DecodeQuestionPaperScriptString(ByVal rawResult As String) As String
        If String.IsNullOrWhiteSpace(rawResult) Then Return String.Empty

        Try
            Return If(JsonSerializer.Deserialize(Of String)(rawResult), String.Empty)
        Catch ex As JsonException
            Return rawResult.Trim().Trim(""""c)
        End Try
    End Function

End Class
