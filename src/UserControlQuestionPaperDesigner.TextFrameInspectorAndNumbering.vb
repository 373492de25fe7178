' Turns question-type aliases into canonical codes and collects OMR bubble-grid option labels from
' question HTML. It keeps a floating native text-frame inspector in step with the WebView page:
' JSON messages from the page load its controls, set its frame rectangle and show it, and user
' edits go back to the page through script calls. The Friend members pass line-snap Alt state and
' delete requests to the page. The numbering menu handlers apply built-in or custom numbering and
' store custom marker text in a UTF-8 file. TextFrameInspectorSyncing is set while page values are
' loaded so that control change handlers do not echo them back, and
' TextFrameInspectorHasFrameRectangle decides whether the inspector can be positioned at all.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Trims and lowercases before matching, so " True/False " and "TRUEFALSE" both give
    ''' "TrueFalse", and "multipleresponse" is folded into "MultipleChoice". Nothing, blank or
    ''' unknown input returns an empty string, which callers can treat as an unsupported type.
    ''' </summary>
    Private Shared Function NormalizeAutomaticQuestionTypeCode(rawTypeCode As String) As String
        Dim normalized As String = If(rawTypeCode, String.Empty).Trim().ToLowerInvariant()

        Select Case normalized
            Case "truefalse", "true/false", "true-false"
                Return "TrueFalse"
            Case "multiplechoice", "multiple-choice", "multipleresponse"
                Return "MultipleChoice"
            Case "matching"
                Return "Matching"
            Case "wordbank", "word-bank"
                Return "WordBank"
            Case "essay", "essayquestion", "essayquestions"
                Return "Essay"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' A linear search where the first non-null requirement whose QuestionTypeCode matches
    ''' case-insensitively wins. A Nothing list or no match returns Nothing.
    ''' </summary>
    Private Shared Function FindAutomaticQuestionBubbleGridRequirement(requirements As IList(Of OMRQuestionBubbleGridRequirement), typeCode As String) As OMRQuestionBubbleGridRequirement
        If requirements Is Nothing Then Return Nothing

        For Each requirement As OMRQuestionBubbleGridRequirement In requirements
            If requirement IsNot Nothing AndAlso String.Equals(requirement.QuestionTypeCode, typeCode, StringComparison.OrdinalIgnoreCase) Then
                Return requirement
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds labels read from the opening tags of td cells whose class attribute contains
    ''' cellClassName as a whole word, in document order, straight into requirement.OptionLabels,
    ''' creating the list if needed. The primary attribute is used first and the fallback only when
    ''' the primary is missing or blank. Duplicates are skipped case-insensitively against both
    ''' existing and newly found labels: with existing {"A"} and cells "a", "B", "B", only "B" is
    ''' added.
    ''' </summary>
    Private Shared Sub AppendAutomaticBubbleGridOptionLabels(requirement As OMRQuestionBubbleGridRequirement,
                                                             blockHtml As String,
                                                             cellClassName As String,
                                                             primaryAttributeName As String,
                                                             fallbackAttributeName As String)
        If requirement Is Nothing OrElse String.IsNullOrWhiteSpace(blockHtml) OrElse String.IsNullOrWhiteSpace(cellClassName) Then Return
        If requirement.OptionLabels Is Nothing Then requirement.OptionLabels = New List(Of String)()

        ' Existing labels are seeded trimmed, so a cell label that differs only in surrounding
        ' spaces or case counts as already present.
        Dim seenLabels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each existingLabel As String In requirement.OptionLabels
            seenLabels.Add(If(existingLabel, String.Empty).Trim())
        Next

        ' Matches only the opening <td ...> tag, with a quoted class value, so attributes are read
        ' from the tag text and not from cell content. The class name is regex-escaped so
        ' characters such as '.' or '-' in it are taken literally.
        Dim cellPattern As String = "<td\b[^>]*\bclass\s*=\s*['""][^'""']*\b" & Regex.Escape(cellClassName) & "\b[^'""']*['""][^>]*>"
        For Each cellMatch As Match In Regex.Matches(blockHtml, cellPattern, RegexOptions.IgnoreCase)
            Dim rawLabel As String = GetAutomaticBubbleGridHtmlAttribute(cellMatch.Value, primaryAttributeName)
            ' GetAutomaticBubbleGridHtmlAttribute never returns Nothing, so reading Length here
            ' cannot fail.
            If rawLabel.Length = 0 Then rawLabel = GetAutomaticBubbleGridHtmlAttribute(cellMatch.Value, fallbackAttributeName)
            rawLabel = If(rawLabel, String.Empty).Trim()
            ' HashSet.Add returns False for a label already seen, so one call both tests for and
            ' records the label.
            If rawLabel.Length > 0 AndAlso seenLabels.Add(rawLabel) Then
                requirement.OptionLabels.Add(rawLabel)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Word-bank counterpart of AppendAutomaticBubbleGridOptionLabels: it scans span chips with
    ''' class qp-question-bank-word-chip and reads data-word-code, falling back to data-word-index.
    ''' It uses the same case-insensitive de-duplication and order-preserving append.
    ''' </summary>
    Private Shared Sub AppendAutomaticBubbleGridWordBankOptionLabels(requirement As OMRQuestionBubbleGridRequirement,
                                                                     blockHtml As String)
        If requirement Is Nothing OrElse String.IsNullOrWhiteSpace(blockHtml) Then Return
        If requirement.OptionLabels Is Nothing Then requirement.OptionLabels = New List(Of String)()

        ' Unlike the table-cell variant, blank existing labels are not seeded. Blank new labels
        ' are rejected anyway, so the outcome is the same.
        Dim seenLabels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each existingLabel As String In requirement.OptionLabels
            Dim normalized As String = If(existingLabel, String.Empty).Trim()
            If normalized.Length > 0 Then seenLabels.Add(normalized)
        Next

        Dim chipPattern As String = "<span\b[^>]*\bclass\s*=\s*['""][^'""']*\bqp-question-bank-word-chip\b[^'""']*['""][^>]*>"
        For Each chipMatch As Match In Regex.Matches(blockHtml, chipPattern, RegexOptions.IgnoreCase)
            Dim rawLabel As String = GetAutomaticBubbleGridHtmlAttribute(chipMatch.Value, "data-word-code")
            If rawLabel.Length = 0 Then rawLabel = GetAutomaticBubbleGridHtmlAttribute(chipMatch.Value, "data-word-index")
            rawLabel = If(rawLabel, String.Empty).Trim()
            If rawLabel.Length > 0 AndAlso seenLabels.Add(rawLabel) Then
                requirement.OptionLabels.Add(rawLabel)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Guards blank inputs and normalises the stored-attribute lookup. VB string concatenation with
    ''' "" turns a Nothing result into an empty string before trimming, so callers always get a
    ''' non-null string.
    ''' </summary>
    Private Shared Function GetAutomaticBubbleGridHtmlAttribute(sourceHtml As String, attributeName As String) As String
        If String.IsNullOrWhiteSpace(sourceHtml) OrElse String.IsNullOrWhiteSpace(attributeName) Then Return String.Empty

        Return (GetStoredHtmlAttribute(sourceHtml, attributeName) & "").Trim()
    End Function

    ''' <summary>
    ''' Does nothing unless the physical Alt state really changes, so repeated reports of the same
    ''' state cause no icon reload or script call. The button visual is updated first; the state
    ''' goes to the page only once the WebView is ready.
    ''' </summary>
    Friend Sub SetQuestionPaperLineSnapPhysicalAltStateFromFilter(isDown As Boolean)
        If LineSnapAltPhysicalDown = isDown Then Return

        LineSnapAltPhysicalDown = isDown
        ApplyQuestionPaperLineSnapButtonVisual()
        If IsWebViewReadyValue Then SyncQuestionPaperLineSnapStateAsync()
    End Sub

    ''' <summary>
    ''' Reports the snap-enabled flag, without the Alt state, to the Friend caller.
    ''' </summary>
    Friend ReadOnly Property IsQuestionPaperLineSnapEnabledForFilter As Boolean
        Get
            Return LineSnapEnabledValue
        End Get
    End Property

    ''' <summary>
    ''' Posts the delete to the UI message queue instead of running it inline. The checks are
    ''' repeated inside the posted action because the control may be disposed, or the WebView no
    ''' longer ready, by the time it runs.
    ''' </summary>
    Friend Sub RequestQuestionPaperDeleteSelectedObjectFromFilter()
        If IsDisposed OrElse Disposing OrElse Not IsWebViewReadyValue Then Return

        Try
            BeginInvoke(New Action(
                Sub()
                    If IsDisposed OrElse Disposing OrElse Not IsWebViewReadyValue Then Return
                    ' The && guard makes the call a no-op when the page has not defined the delete
                    ' function.
                    ExecuteScriptSafelyAsync("window.questionPaperDeleteSelectedObject&&window.questionPaperDeleteSelectedObject();")
                End Sub))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' The button's active state follows the enabled flag only. The icon shows the armed look only
    ''' when snapping is enabled and Alt is physically down.
    ''' </summary>
    Private Sub ApplyQuestionPaperLineSnapButtonVisual()
        If ToolboxObjectSnapButton Is Nothing OrElse ToolboxObjectSnapButton.IsDisposed Then Return

        ToolboxObjectSnapButton.IsActive = LineSnapEnabledValue

        Dim snapIsArmed As Boolean = LineSnapEnabledValue AndAlso LineSnapAltPhysicalDown
        ' The icon is reloaded only on the first call or when the armed state flips, which avoids
        ' reloading the image on every call.
        If Not QuestionPaperObjectSnapVisualInitializedValue OrElse QuestionPaperObjectSnapVisualArmedValue <> snapIsArmed Then
            Dim snapIcon As Image = LoadQuestionPaperObjectSnapIcon(snapIsArmed)
            ' If no icon can be loaded the previous image stays, but the armed state is still
            ' recorded, so the load is not retried until the state flips again.
            If snapIcon IsNot Nothing Then
                ToolboxObjectSnapButton.ToolImage = snapIcon
            End If
            QuestionPaperObjectSnapVisualArmedValue = snapIsArmed
            QuestionPaperObjectSnapVisualInitializedValue = True
        End If
    End Sub

    Private Sub TextFrameInspector_MouseEnter(sender As Object, e As EventArgs)
        If TextFrameInspectorHost Is Nothing OrElse TextFrameInspectorHost.IsDisposed Then Return

        ' On hover the inspector becomes fully opaque with a solid dark background.
        TextFrameInspector.BackColor = Color.FromArgb(55, 58, 63)
        SetTextFrameInspectorAlpha(255)
    End Sub

    Private Sub TextFrameInspector_MouseLeave(sender As Object, e As EventArgs)
        If TextFrameInspectorHost Is Nothing OrElse TextFrameInspectorHost.IsDisposed OrElse Not IsHandleCreated Then Return

        ' The check is deferred and based on the real cursor position because a leave event can
        ' fire while the cursor is still over the host window, for example over another of its
        ' child controls. Only when the cursor is truly outside is the host dimmed to alpha 77,
        ' about 30% opacity.
        BeginInvoke(New Action(
            Sub()
                If TextFrameInspectorHost Is Nothing OrElse TextFrameInspectorHost.IsDisposed OrElse Not TextFrameInspectorHost.Visible Then Return

                Dim clientPoint As Point = TextFrameInspectorHost.PointToClient(System.Windows.Forms.Cursor.Position)
                If TextFrameInspectorHost.ClientRectangle.Contains(clientPoint) Then
                    SetTextFrameInspectorAlpha(255)
                Else
                    SetTextFrameInspectorAlpha(77)
                End If
            End Sub))
    End Sub

    Private Sub SetTextFrameInspectorAlpha(alphaValue As Byte)
        If TextFrameInspectorHost Is Nothing OrElse TextFrameInspectorHost.IsDisposed Then Return

        ' Maps a 0 to 255 alpha to Form.Opacity, clamped to 0.05 to 1.0. For example 77 gives 77 /
        ' 255 ≈ 0.302, and 0 gives 0.05, so the host is never fully invisible.
        Dim opacityValue As Double = Math.Max(0.05, Math.Min(1.0, alphaValue / 255.0))
        ' Skips setting Opacity when the value changes by 0.001 or less, avoiding redundant window
        ' updates.
        If Math.Abs(TextFrameInspectorHost.Opacity - opacityValue) <= 0.001 Then Return

        TextFrameInspectorHost.Opacity = opacityValue
    End Sub

    Private Sub HideNativeTextFrameInspector()
        ' The flag is cleared even when the host is missing, so PositionNativeTextFrameInspector
        ' stays inert until a message supplies a new rectangle.
        TextFrameInspectorHasFrameRectangle = False
        If TextFrameInspectorHost Is Nothing OrElse TextFrameInspectorHost.IsDisposed Then Return

        TextFrameInspectorHost.Hide()
    End Sub

    ''' <summary>
    ''' Setting a NumericUpDown Value outside Minimum..Maximum throws, so page values are clamped to
    ''' the control's range first. For example 12.5 with range 0 to 10 gives 10.
    ''' </summary>
    Private Shared Function ClampDecimal(value As Double, minimum As Decimal, maximum As Decimal) As Decimal
        Dim decimalValue As Decimal = CDec(value)
        If decimalValue < minimum Then Return minimum
        If decimalValue > maximum Then Return maximum
        Return decimalValue
    End Function

    ''' <summary>
    ''' ColorTranslator.FromHtml accepts forms such as "#RRGGBB" and named colours. Any parse
    ''' failure returns the fallback, which callers pass as the current colour so that bad input
    ''' keeps it.
    ''' </summary>
    Private Shared Function ParseInspectorColor(value As String, fallback As Color) As Color
        If String.IsNullOrWhiteSpace(value) Then Return fallback

        Try
            Return ColorTranslator.FromHtml(value)
        Catch ex As Exception
            Return fallback
        End Try
    End Function

    ''' <summary>
    ''' Writes only RGB as uppercase hex and drops alpha. For example, R=10, G=200, B=255 gives
    ''' "#0AC8FF".
    ''' </summary>
    Private Shared Function InspectorColorToHtml(value As Color) As String
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B)
    End Function

    ''' <summary>
    ''' Selects the first item whose text matches case-insensitively, which undoes the lowercasing
    ''' done when values are sent to the page. With no match the selection is left as it was.
    ''' Setting SelectedIndex raises SelectedIndexChanged, which is why callers wrap this in
    ''' TextFrameInspectorSyncing.
    ''' </summary>
    Private Sub SetTextFrameInspectorComboValue(combo As ToolStripComboBox, value As String)
        If combo Is Nothing Then Return

        For itemIndex As Integer = 0 To combo.Items.Count - 1
            If String.Equals(Convert.ToString(combo.Items(itemIndex), Globalization.CultureInfo.InvariantCulture), value, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = itemIndex
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles a page message describing the selected text frame. "visible": false hides the
    ''' inspector. Otherwise the other native inspectors are hidden so only this one shows, each
    ''' property present in the message is loaded into the controls, and the frame rectangle is
    ''' converted to host coordinates. Properties missing from the message keep their current
    ''' values.
    ''' </summary>
    Private Sub UpdateNativeTextFrameInspectorFromMessage(root As System.Text.Json.JsonElement)
        Dim element As System.Text.Json.JsonElement
        If root.TryGetProperty("visible", element) AndAlso Not element.GetBoolean() Then
            HideNativeTextFrameInspector()
            Return
        End If

        If TextFrameInspector Is Nothing OrElse TextFrameInspector.IsDisposed Then Return
        HideNativeLineInspector()
        HideNativeTextFormatInspector()
        ' Suppresses the ValueChanged and SelectedIndexChanged handlers while loading, so loaded
        ' values are not sent back to the page. The Finally block resets the flag even if a JSON
        ' read throws.
        TextFrameInspectorSyncing = True
        Try
            If root.TryGetProperty("fillColor", element) Then
                TextFrameInspectorFillColorValue = ParseInspectorColor(element.GetString(), TextFrameInspectorFillColorValue)
            End If
            If root.TryGetProperty("fillNone", element) Then
                TextFrameInspectorNoFillValue = element.GetBoolean()
            End If
            If root.TryGetProperty("borderColor", element) Then
                TextFrameInspectorBorderColorValue = ParseInspectorColor(element.GetString(), TextFrameInspectorBorderColorValue)
            End If
            If root.TryGetProperty("borderThickness", element) Then
                TextFrameInspectorThicknessControl.Value = ClampDecimal(element.GetDouble(), TextFrameInspectorThicknessControl.Minimum, TextFrameInspectorThicknessControl.Maximum)
            End If
            If root.TryGetProperty("borderStyle", element) Then
                ' A JSON null string falls back to "Single"; "cornerStyle" does the same with
                ' "Square".
                SetTextFrameInspectorComboValue(TextFrameInspectorBorderStyle, If(element.GetString(), "Single"))
            End If
            If root.TryGetProperty("cornerStyle", element) Then
                SetTextFrameInspectorComboValue(TextFrameInspectorCornerStyle, If(element.GetString(), "Square"))
            End If
            If root.TryGetProperty("cornerSize", element) Then
                TextFrameInspectorCornerSizeControl.Value = ClampDecimal(element.GetDouble(), TextFrameInspectorCornerSizeControl.Minimum, TextFrameInspectorCornerSizeControl.Maximum)
            End If
            If root.TryGetProperty("paddingMm", element) Then
                TextFrameInspectorPaddingControl.Value = ClampDecimal(element.GetDouble(), TextFrameInspectorPaddingControl.Minimum, TextFrameInspectorPaddingControl.Maximum)
            End If

            ' The colour buttons show their colour through ForeColor, and the no-fill toggle
            ' reflects the loaded flag.
            TextFrameInspectorFillButton.ForeColor = TextFrameInspectorFillColorValue
            TextFrameInspectorBorderButton.ForeColor = TextFrameInspectorBorderColorValue
            TextFrameInspectorNoFillButton.Checked = TextFrameInspectorNoFillValue

            Dim leftElement As System.Text.Json.JsonElement
            Dim topElement As System.Text.Json.JsonElement
            Dim rightElement As System.Text.Json.JsonElement
            Dim bottomElement As System.Text.Json.JsonElement
            Dim viewportWidth As System.Text.Json.JsonElement
            Dim viewportHeight As System.Text.Json.JsonElement
            ' The rectangle is updated only when all six geometry properties are present;
            ' otherwise the previous rectangle and flag are kept.
            If root.TryGetProperty("left", leftElement) AndAlso root.TryGetProperty("top", topElement) AndAlso root.TryGetProperty("right", rightElement) AndAlso root.TryGetProperty("bottom", bottomElement) AndAlso
               root.TryGetProperty("viewportWidth", viewportWidth) AndAlso root.TryGetProperty("viewportHeight", viewportHeight) Then
                ' The viewport size is clamped to at least 1 to avoid division by zero. The scale
                ' maps page coordinates to WebView client pixels: a client width of 1200 with
                ' viewportWidth 800 gives scaleX 1.5, so left 100 becomes 150 plus
                ' WebViewDocument.Left.
                Dim currentViewportWidth As Double = Math.Max(1.0, viewportWidth.GetDouble())
                Dim currentViewportHeight As Double = Math.Max(1.0, viewportHeight.GetDouble())
                Dim scaleX As Double = Math.Max(1, WebViewDocument.ClientSize.Width) / currentViewportWidth
                Dim scaleY As Double = Math.Max(1, WebViewDocument.ClientSize.Height) / currentViewportHeight
                ' Adding WebViewDocument.Left/Top puts the rectangle in the WebView's parent
                ' coordinates, which PositionNativeTextFrameInspector treats as PanelWorkspace
                ' client coordinates.
                Dim frameLeft As Integer = WebViewDocument.Left + CInt(Math.Round(leftElement.GetDouble() * scaleX))
                Dim frameTop As Integer = WebViewDocument.Top + CInt(Math.Round(topElement.GetDouble() * scaleY))
                Dim frameRight As Integer = WebViewDocument.Left + CInt(Math.Round(rightElement.GetDouble() * scaleX))
                Dim frameBottom As Integer = WebViewDocument.Top + CInt(Math.Round(bottomElement.GetDouble() * scaleY))
                TextFrameInspectorFrameRectangle = Rectangle.FromLTRB(frameLeft, frameTop, frameRight, frameBottom)
                TextFrameInspectorHasFrameRectangle = True
            End If
        Finally
            TextFrameInspectorSyncing = False
        End Try

        ' After loading, the inspector starts fully opaque and is positioned before it is shown,
        ' so it does not appear at a stale location.
        SetTextFrameInspectorAlpha(255)
        PositionNativeTextFrameInspector()
        If TextFrameInspectorHost IsNot Nothing AndAlso Not TextFrameInspectorHost.IsDisposed AndAlso Not TextFrameInspectorHost.Visible Then
            Dim ownerForm As Form = FindForm()
            If ownerForm IsNot Nothing AndAlso Not ownerForm.IsDisposed Then
                ' Showing it owned by the parent form keeps the floating host above that form.
                TextFrameInspectorHost.Show(ownerForm)
            Else
                TextFrameInspectorHost.Show()
            End If
        End If
        TextFrameInspectorHost.BringToFront()
    End Sub

    ''' <summary>
    ''' Sizes the host to the toolbar's preferred width, capped to the panel width minus 16, with a
    ''' fixed client height of 20. It is centred under the frame rectangle 8 px below it, flipped
    ''' above the frame when it would pass the bottom margin, then clamped inside 8 px margins.
    ''' Example: frame Left 100, Width 200, Bottom 300, inspector width 400, panel 1000x600 gives x
    ''' = 100 + (200 - 400) \ 2 = 0, clamped to 8, and y = 308.
    ''' </summary>
    Private Sub PositionNativeTextFrameInspector()
        If TextFrameInspectorHost Is Nothing OrElse TextFrameInspectorHost.IsDisposed OrElse TextFrameInspector Is Nothing OrElse TextFrameInspector.IsDisposed OrElse Not TextFrameInspectorHasFrameRectangle OrElse PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then Return

        ' PerformLayout refreshes PreferredSize so the width reflects the current toolbar items.
        TextFrameInspector.PerformLayout()
        Dim inspectorWidth As Integer = Math.Min(Math.Max(1, PanelWorkspace.ClientSize.Width - 16), Math.Max(1, TextFrameInspector.PreferredSize.Width))
        Dim inspectorHeight As Integer = 20
        TextFrameInspectorHost.ClientSize = New Size(inspectorWidth, inspectorHeight)

        Dim frameRectangle As Rectangle = TextFrameInspectorFrameRectangle
        Dim inspectorX As Integer = frameRectangle.Left + (frameRectangle.Width - inspectorWidth) \ 2
        Dim inspectorY As Integer = frameRectangle.Bottom + 8
        If inspectorY + inspectorHeight > PanelWorkspace.ClientSize.Height - 8 Then
            inspectorY = frameRectangle.Top - inspectorHeight - 8
        End If

        ' The inner Math.Max(8, …) keeps the upper bound at least 8 when the panel is narrower
        ' than the inspector, so the clamp cannot invert and pins the host at the 8 px margin.
        inspectorX = Math.Max(8, Math.Min(Math.Max(8, PanelWorkspace.ClientSize.Width - inspectorWidth - 8), inspectorX))
        inspectorY = Math.Max(8, Math.Min(Math.Max(8, PanelWorkspace.ClientSize.Height - inspectorHeight - 8), inspectorY))

        ' The host is a separate top-level window, so its Location is in screen coordinates.
        Dim screenPoint As Point = PanelWorkspace.PointToScreen(New Point(inspectorX, inspectorY))
        TextFrameInspectorHost.Location = screenPoint
    End Sub

    ''' <summary>
    ''' On panel resize the three inspectors are first repositioned from their cached rectangles for
    ''' immediate feedback. The page is then asked to resend geometry, because the cached rectangles
    ''' may now be stale.
    ''' </summary>
    Private Sub PanelWorkspace_TextFrameInspectorResize(sender As Object, e As EventArgs)
        PositionNativeTextFrameInspector()
        PositionNativeLineInspector()
        PositionNativeTextFormatInspector()
        RequestNativeTextFrameInspectorSync()
        RequestNativeLineInspectorSync()
        RequestNativeTextFormatInspectorSync()
    End Sub

    ''' <summary>
    ''' A WebView resize changes the page-to-pixel scale, so only fresh geometry from the page can
    ''' place the inspectors correctly.
    ''' </summary>
    Private Sub WebViewDocument_TextFrameInspectorResize(sender As Object, e As EventArgs)
        RequestNativeTextFrameInspectorSync()
        RequestNativeLineInspectorSync()
        RequestNativeTextFormatInspectorSync()
    End Sub

    ''' <summary>
    ''' Does nothing before the WebView is ready. The &amp;&amp; guard makes the call a no-op if the
    ''' page lacks the function.
    ''' </summary>
    Private Sub RequestNativeTextFrameInspectorSync()
        If IsWebViewReadyValue Then ExecuteScriptSafelyAsync("window.questionPaperSyncTextFrameInspectorHost&&window.questionPaperSyncTextFrameInspectorHost();")
    End Sub

    Private Sub TextFrameInspectorThicknessControl_ValueChanged(sender As Object, e As EventArgs)
        If TextFrameInspectorSyncing Then Return
        ' Edits are sent to the page only when they come from the user, not while page values are
        ' being loaded.
        ApplySelectedTextFramePropertyAsync("borderThickness", CDbl(TextFrameInspectorThicknessControl.Value), True)
    End Sub

    Private Sub TextFrameInspectorBorderStyle_SelectedIndexChanged(sender As Object, e As EventArgs)
        If TextFrameInspectorSyncing OrElse TextFrameInspectorBorderStyle.SelectedItem Is Nothing Then Return

        ' Item text is lowercased before sending, for example "Single" becomes "single". On load,
        ' SetTextFrameInspectorComboValue matches case-insensitively, so the round trip keeps the
        ' selection.
        Dim value As String = Convert.ToString(TextFrameInspectorBorderStyle.SelectedItem, Globalization.CultureInfo.InvariantCulture).ToLowerInvariant()
        ApplySelectedTextFramePropertyAsync("borderStyle", value, True)
    End Sub

    Private Sub TextFrameInspectorCornerStyle_SelectedIndexChanged(sender As Object, e As EventArgs)
        If TextFrameInspectorSyncing OrElse TextFrameInspectorCornerStyle.SelectedItem Is Nothing Then Return

        Dim value As String = Convert.ToString(TextFrameInspectorCornerStyle.SelectedItem, Globalization.CultureInfo.InvariantCulture).ToLowerInvariant()
        ApplySelectedTextFramePropertyAsync("cornerStyle", value, False)
    End Sub

    Private Sub TextFrameInspectorCornerSizeControl_ValueChanged(sender As Object, e As EventArgs)
        If TextFrameInspectorSyncing Then Return
        ApplySelectedTextFramePropertyAsync("cornerSize", CDbl(TextFrameInspectorCornerSizeControl.Value), False)
    End Sub

    Private Sub TextFrameInspectorPaddingControl_ValueChanged(sender As Object, e As EventArgs)
        If TextFrameInspectorSyncing Then Return
        ApplySelectedTextFramePropertyAsync("paddingMm", CDbl(TextFrameInspectorPaddingControl.Value), True)
    End Sub

    Private Sub NumberingMenuItem_Click(sender As Object, e As EventArgs)
        ' Each numbering menu item carries the integer value of a QuestionPaperNumberingStyle in
        ' its Tag; items without a Tag are ignored.
        If TypeOf sender IsNot ToolStripMenuItem OrElse DirectCast(sender, ToolStripMenuItem).Tag Is Nothing Then Return

        SetCurrentParagraphNumbering(CType(CInt(DirectCast(sender, ToolStripMenuItem).Tag), QuestionPaperNumberingStyle))
    End Sub

    ''' <summary>
    ''' Opens the customise dialog pre-filled with the saved marker text, owned by the parent form
    ''' when there is one. Abort removes numbering, and any result other than OK cancels.
    ''' </summary>
    Private Sub NumberingCustomizeMenuItem_Click(sender As Object, e As EventArgs)
        Using customizeDialog As New QuestionPaperNumberingCustomizeDialog()
            customizeDialog.MarkerText = LoadSavedCustomNumberingCharacters()
            Dim ownerWindow As IWin32Window = Me
            Dim ownerForm As Form = FindForm()
            If ownerForm IsNot Nothing Then ownerWindow = ownerForm

            Dim customizeResult As DialogResult = customizeDialog.ShowDialog(ownerWindow)
            If customizeResult = DialogResult.Abort Then
                SetCurrentParagraphNumbering(QuestionPaperNumberingStyle.RemoveNumbering)
                Return
            End If
            If customizeResult <> DialogResult.OK Then Return

            ' In symbol or emoji mode the single chosen symbol becomes the only marker and is not
            ' saved to the settings file.
            If customizeDialog.UsesSymbolEmoji Then
                Dim emojiMarker As String = If(customizeDialog.SelectedSymbolEmoji, String.Empty)
                If String.IsNullOrWhiteSpace(emojiMarker) Then
                    MessageBox.Show(ownerWindow,
                                    OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.MessageChooseSymbol", "Choose one symbol or emoji."),
                                    OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.Title", "Customize Numbering"),
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                    Return
                End If

                Dim emojiMarkers As New List(Of String) From {emojiMarker}
                ApplyCurrentParagraphCustomNumberingAsync(emojiMarkers)
                Return
            End If

            ' In text mode the raw text is split into markers. If none result the user is told,
            ' and nothing is saved or applied.
            Dim rawMarkerText As String = If(customizeDialog.MarkerText, String.Empty)
            Dim markers As List(Of String) = ParseCustomNumberingMarkers(rawMarkerText)
            If markers.Count = 0 Then
                MessageBox.Show(ownerWindow,
                                OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.MessageEnterCharacter", "Enter at least one character."),
                                OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.Title", "Customize Numbering"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
                Return
            End If

            ' Saving comes before applying. Only IO and access errors are caught and shown as a
            ' warning, and the markers are still applied after one.
            Try
                SaveCustomNumberingCharacters(rawMarkerText)
            Catch ex As IO.IOException
                ShowCustomNumberingSaveWarning(ownerWindow, ex)
            Catch ex As UnauthorizedAccessException
                ShowCustomNumberingSaveWarning(ownerWindow, ex)
            End Try

            ApplyCurrentParagraphCustomNumberingAsync(markers)
        End Using
    End Sub

    Private Shared Sub ShowCustomNumberingSaveWarning(ownerWindow As IWin32Window, ex As Exception)
        ' The localised template's {0} receives the exception message, and it is formatted with
        ' the invariant culture.
        MessageBox.Show(ownerWindow,
                        String.Format(Globalization.CultureInfo.InvariantCulture,
                                      OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.MessageSaveWarning",
                                                          "The characters were applied, but they could not be saved." & Environment.NewLine & Environment.NewLine & "{0}"),
                                      ex.Message),
                        OMRLanguageBridge.T("QuestionPaperNumberingCustomizeDialog.Title", "Customize Numbering"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Stores the settings file under the per-user local application data folder, in
    ''' CustomNumberingSettingsFolderName.
    ''' </summary>
    Private Shared Function GetCustomNumberingSettingsFilePath() As String
        Dim applicationDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Return Path.Combine(applicationDataFolder, CustomNumberingSettingsFolderName, CustomNumberingSettingsFileName)
    End Function

    ''' <summary>
    ''' A missing file or any IO or access error returns an empty string, so the dialog simply opens
    ''' blank.
    ''' </summary>
    Private Shared Function LoadSavedCustomNumberingCharacters() As String
        Dim settingsFilePath As String = GetCustomNumberingSettingsFilePath()
        Try
            If Not File.Exists(settingsFilePath) Then Return String.Empty
            Return File.ReadAllText(settingsFilePath, System.Text.Encoding.UTF8)
        Catch ex As IO.IOException
            Return String.Empty
        Catch ex As UnauthorizedAccessException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' CreateDirectory does nothing if the folder exists. Write errors propagate to the caller,
    ''' which catches IO and access failures.
    ''' </summary>
    Private Shared Sub SaveCustomNumberingCharacters(markerText As String)
        Dim settingsFilePath As String = GetCustomNumberingSettingsFilePath()
        Dim settingsDirectory As String = Path.GetDirectoryName(settingsFilePath)
        If Not String.IsNullOrWhiteSpace(settingsDirectory) Then
            Directory.CreateDirectory(settingsDirectory)
        End If

        File.WriteAllText(settingsFilePath, If(markerText, String.Empty), System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Works in two modes. If the trimmed text contains any separator (CR, LF, tab, space, comma,
    ''' semicolon, pipe or Arabic comma), it is split on them and empty pieces are dropped, so "A,
    ''' B;C" gives A, B, C. Otherwise every text element is its own marker, so "ABC" gives A, B, C.
    ''' </summary>
    Private Shared Function ParseCustomNumberingMarkers(markerText As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim normalizedText As String = If(markerText, String.Empty).Trim()
        If normalizedText.Length = 0 Then Return result

        Dim separators As Char() = New Char() {ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "c, ","c, ";"c, "|"c, "،"c}
        If normalizedText.IndexOfAny(separators) >= 0 Then
            For Each item As String In normalizedText.Split(separators, StringSplitOptions.RemoveEmptyEntries)
                Dim marker As String = item.Trim()
                If marker.Length > 0 Then result.Add(marker)
            Next

            Return result
        End If

        ' Enumerating text elements keeps surrogate pairs and base-plus-combining sequences
        ' together, so a symbol outside the Basic Multilingual Plane becomes one marker rather
        ' than two halves.
        Dim textElementEnumerator As Globalization.TextElementEnumerator = Globalization.StringInfo.GetTextElementEnumerator(normalizedText)
        While textElementEnumerator.MoveNext()
            Dim textElement As String = TryCast(textElementEnumerator.Current, String)
            If Not String.IsNullOrEmpty(textElement) Then result.Add(textElement)
        End While

        Return result
    End Function

End Class
