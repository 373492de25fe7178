' Holds the designer's page-list, zoom, watermark and disposal helpers, plus two small nested
' types. A set of shared mapping functions turns the designer's enums into the string tokens used
' in the editor's HTML and script, and each one falls back to a fixed default. The page helpers
' rebuild the page list box from DocumentModelValue.Pages and keep the selection, status label and
' navigation buttons in step with CurrentPageIndexValue. Watermark settings move between a
' settings object and private fields, and are clamped on the way in.
' BuildQuestionPaperWatermarkHtml then reads those fields. Dispose detaches every event hook and
' timer that the control set up, so that shared sources and the message filter no longer refer to
' it.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Any dock state other than Top, Bottom, Left or Right maps to "floating".
    ''' </summary>
    Private Shared Function ToolboxDockStateToJavascriptValue(value As QuestionPaperToolboxDockState) As String
        Select Case value
            Case QuestionPaperToolboxDockState.Top
                Return "top"
            Case QuestionPaperToolboxDockState.Bottom
                Return "bottom"
            Case QuestionPaperToolboxDockState.Left
                Return "left"
            Case QuestionPaperToolboxDockState.Right
                Return "right"
            Case Else
                Return "floating"
        End Select
    End Function

    ''' <summary>
    ''' Only Vertical gives "vertical"; every other value is treated as horizontal.
    ''' </summary>
    Private Shared Function ToolboxOrientationToJavascriptValue(value As QuestionPaperToolboxOrientation) As String
        Return If(value = QuestionPaperToolboxOrientation.Vertical, "vertical", "horizontal")
    End Function

    ''' <summary>
    ''' Only Auto and Ltr are matched explicitly, so any other direction value yields "rtl".
    ''' </summary>
    Private Shared Function TextDirectionToHtmlValue(value As QuestionPaperTextDirection) As String
        Select Case value
            Case QuestionPaperTextDirection.Auto
                Return "auto"
            Case QuestionPaperTextDirection.Ltr
                Return "ltr"
            Case Else
                Return "rtl"
        End Select
    End Function

    ''' <summary>
    ''' Right is reached through Case Else, so any unlisted alignment value is also sent as "right".
    ''' </summary>
    Private Shared Function TextAlignmentToCssValue(value As QuestionPaperTextAlignment) As String
        Select Case value
            Case QuestionPaperTextAlignment.Left
                Return "left"
            Case QuestionPaperTextAlignment.Center
                Return "center"
            Case QuestionPaperTextAlignment.Justify
                Return "justify"
            Case Else
                Return "right"
        End Select
    End Function

    ''' <summary>
    ''' WesternDigits and any unlisted style both give "decimal". RemoveNumbering is passed on as
    ''' the token "remove" rather than being handled here.
    ''' </summary>
    Private Shared Function NumberingStyleToJavascriptValue(numberingStyle As QuestionPaperNumberingStyle) As String
        Select Case numberingStyle
            Case QuestionPaperNumberingStyle.WesternDigits
                Return "decimal"
            Case QuestionPaperNumberingStyle.ArabicIndic
                Return "arabic-indic"
            Case QuestionPaperNumberingStyle.ArabicLetters
                Return "arabic-alpha"
            Case QuestionPaperNumberingStyle.UpperLatin
                Return "upper-latin"
            Case QuestionPaperNumberingStyle.LowerLatin
                Return "lower-latin"
            Case QuestionPaperNumberingStyle.UpperRoman
                Return "upper-roman"
            Case QuestionPaperNumberingStyle.LowerRoman
                Return "lower-roman"
            Case QuestionPaperNumberingStyle.Bullet
                Return "bullet"
            Case QuestionPaperNumberingStyle.Diamond
                Return "diamond"
            Case QuestionPaperNumberingStyle.Square
                Return "square"
            Case QuestionPaperNumberingStyle.RemoveNumbering
                Return "remove"
            Case Else
                Return "decimal"
        End Select
    End Function

    ''' <summary>
    ''' Does nothing until the WebView is ready and still alive. Any zoom percentage set earlier is
    ''' applied when this is called again after readiness.
    ''' </summary>
    Private Sub ApplyCurrentZoom()
        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed Then
            Exit Sub
        End If

        ' The stored value is a percentage, so 125 becomes a factor of 1.25 and 100 leaves the
        ' page unscaled.
        Dim zoomFactor As Double = (ViewportZoomPercentValue / 100.0R)
        WebViewDocument.ZoomFactor = zoomFactor

        ' Raises the floating toolbox only when it sits directly in PanelWorkspace and is not
        ' already at child index 0, the front of the z-order. This avoids a needless reorder on
        ' every zoom change.
        If FloatingTextToolbox IsNot Nothing AndAlso Not FloatingTextToolbox.IsDisposed AndAlso
           PanelWorkspace IsNot Nothing AndAlso Not PanelWorkspace.IsDisposed AndAlso
           Object.ReferenceEquals(FloatingTextToolbox.Parent, PanelWorkspace) AndAlso
           PanelWorkspace.Controls.GetChildIndex(FloatingTextToolbox) <> 0 Then
            FloatingTextToolbox.BringToFront()
        End If
        ' The inspector is raised only while visible, but the sync request is made whenever the
        ' host exists, since zooming moves the content it is positioned against.
        If TextFrameInspectorHost IsNot Nothing AndAlso Not TextFrameInspectorHost.IsDisposed Then
            If TextFrameInspectorHost.Visible Then
                TextFrameInspectorHost.BringToFront()
            End If
            RequestNativeTextFrameInspectorSync()
        End If
    End Sub


    ''' <summary>
    ''' Skips the fit once it has been applied, once the user has moved the viewport, or when the
    ''' timer was never created.
    ''' </summary>
    Private Sub QueueInitialAnswerSheetViewportFit()
        If HasAppliedInitialAnswerSheetViewportFit OrElse HasUserAdjustedViewportPosition OrElse InitialViewportFitTimer Is Nothing Then
            Exit Sub
        End If

        ' Stopping before starting resets the timer's interval. Repeated calls in quick succession
        ' therefore end in a single tick after the last call.
        InitialViewportFitTimer.Stop()
        InitialViewportFitTimer.Start()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the model in page order and then reselects the current page.
    ''' </summary>
    Private Sub RefreshPageList()
        ' The flag stays True for the whole rebuild, including the selection change made by
        ' RefreshPageSelection. The Finally block clears it and ends the update even if adding an
        ' item throws.
        IsRefreshingPageList = True
        Try
            ListBoxPages.BeginUpdate()
            ListBoxPages.Items.Clear()

            For Each pageModel As QuestionPaperPageModel In DocumentModelValue.Pages
                ListBoxPages.Items.Add(pageModel)
            Next

            RefreshPageSelection()
        Finally
            ListBoxPages.EndUpdate()
            IsRefreshingPageList = False
        End Try
    End Sub

    ''' <summary>
    ''' If the index is out of range, for example -1 or past the last item, the selection is left as
    ''' is. Right after a Clear that means nothing is selected.
    ''' </summary>
    Private Sub RefreshPageSelection()
        If CurrentPageIndexValue < 0 OrElse CurrentPageIndexValue >= ListBoxPages.Items.Count Then
            Exit Sub
        End If

        ListBoxPages.SelectedIndex = CurrentPageIndexValue
    End Sub

    ''' <summary>
    ''' With no current page the label is blanked rather than showing stale text.
    ''' </summary>
    Private Sub UpdatePageStatus()
        Dim pageModel As QuestionPaperPageModel = CurrentPage
        If pageModel Is Nothing Then
            LabelPageStatus.Text = String.Empty
            Exit Sub
        End If

        ' The page number comes from the model's PageNumber and the total from the page count,
        ' formatted with the invariant culture. With three pages on the second page, the fallback
        ' text reads "Page 2 of 3" followed by the fixed A4 size.
        LabelPageStatus.Text = String.Format(CultureInfo.InvariantCulture,
                                             OMRLanguageBridge.T("QuestionPaper.PageStatus", "Page {0} of {1}   |   A4 210 × 297 mm"),
                                             pageModel.PageNumber,
                                             DocumentModelValue.Pages.Count)
    End Sub

    ''' <summary>
    ''' Deleting needs at least two pages, so the last page can't be removed. With 3 pages and index
    ''' 2, Next is disabled because 2 &lt; 2 is false, and Previous is enabled.
    ''' </summary>
    Private Sub UpdatePageCommandStates()
        ButtonDeletePage.Enabled = DocumentModelValue.Pages.Count > 1
        ButtonPreviousPage.Enabled = CurrentPageIndexValue > 0
        ButtonNextPage.Enabled = CurrentPageIndexValue < DocumentModelValue.Pages.Count - 1
    End Sub

    ''' <summary>
    ''' Both rulers must exist; if either is missing, neither is updated.
    ''' </summary>
    Private Sub UpdateRulers()
        If HorizontalRuler Is Nothing OrElse VerticalRuler Is Nothing Then
            Exit Sub
        End If

        ' The height value equals 794 × 297 / 210. This keeps the same pixels-per-millimetre ratio
        ' as the horizontal call for the 210 × 297 mm page, and it rounds to 1123.
        Dim pageHeightPixels As Integer = CInt(Math.Round(1122.9428571428573R))
        HorizontalRuler.SetPageReference(0, 794, 210.0R)
        VerticalRuler.SetPageReference(0, pageHeightPixels, 297.0R)
    End Sub

    ''' <summary>
    ''' All cleanup runs only for managed disposal, but MyBase.Dispose is called in both cases.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' LanguageChanged is raised by a shared source. Leaving the handler attached would
            ' keep this control reachable and let it receive callbacks after disposal.
            RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRLanguageBridge_LanguageChanged

            If HookedAnswerSheetPageSurface IsNot Nothing Then
                RemoveHandler HookedAnswerSheetPageSurface.LayoutChanged, AddressOf AnswerSheetPageSurface_LayoutChanged
                HookedAnswerSheetPageSurface = Nothing
            End If

            ' Each timer is stopped before its Tick handler is removed and the timer disposed, so
            ' no tick can reach a half-disposed control.
            If InitialViewportFitTimer IsNot Nothing Then
                InitialViewportFitTimer.Stop()
                RemoveHandler InitialViewportFitTimer.Tick, AddressOf InitialViewportFitTimer_Tick
                InitialViewportFitTimer.Dispose()
            End If

            If QuestionBankDragTimer IsNot Nothing Then
                QuestionBankDragTimer.Stop()
                RemoveHandler QuestionBankDragTimer.Tick, AddressOf QuestionBankDragTimer_Tick
                QuestionBankDragTimer.Dispose()
            End If

            If TrueFalseBubblePickerRetryTimer IsNot Nothing Then
                TrueFalseBubblePickerRetryTimer.Stop()
                RemoveHandler TrueFalseBubblePickerRetryTimer.Tick, AddressOf TrueFalseBubblePickerRetryTimer_Tick
                TrueFalseBubblePickerRetryTimer.Dispose()
            End If

            ' The WebMessageReceived handler lives on CoreWebView2, which may be Nothing if
            ' initialization never finished, so it is checked separately.
            If WebViewDocument IsNot Nothing Then
                RemoveHandler WebViewDocument.NavigationCompleted, AddressOf WebViewDocument_NavigationCompleted
                If WebViewDocument.CoreWebView2 IsNot Nothing Then
                    RemoveHandler WebViewDocument.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived
                End If
            End If

            If PanelWorkspace IsNot Nothing Then
                RemoveHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_TextFrameInspectorResize
            End If
            If WebViewDocument IsNot Nothing Then
                RemoveHandler WebViewDocument.Resize, AddressOf WebViewDocument_TextFrameInspectorResize
            End If
            ' The inspector and its host share the same hover handlers, so both are detached. The
            ' host is also closed and disposed unless already disposed.
            If TextFrameInspector IsNot Nothing Then
                RemoveHandler TextFrameInspector.MouseEnter, AddressOf TextFrameInspector_MouseEnter
                RemoveHandler TextFrameInspector.MouseLeave, AddressOf TextFrameInspector_MouseLeave
            End If
            If TextFrameInspectorHost IsNot Nothing Then
                RemoveHandler TextFrameInspectorHost.MouseEnter, AddressOf TextFrameInspector_MouseEnter
                RemoveHandler TextFrameInspectorHost.MouseLeave, AddressOf TextFrameInspector_MouseLeave
                If Not TextFrameInspectorHost.IsDisposed Then
                    TextFrameInspectorHost.Close()
                    TextFrameInspectorHost.Dispose()
                End If
            End If
            If TextFormatInspectorStyle IsNot Nothing Then
                RemoveHandler TextFormatInspectorStyle.SelectedIndexChanged, AddressOf TextFormatInspectorStyle_SelectedIndexChanged
            End If
            If TextFormatInspectorFontFamily IsNot Nothing Then
                RemoveHandler TextFormatInspectorFontFamily.SelectedIndexChanged, AddressOf TextFormatInspectorFontFamily_SelectedIndexChanged
            End If
            If TextFormatInspectorFontSize IsNot Nothing Then
                RemoveHandler TextFormatInspectorFontSize.SelectedIndexChanged, AddressOf TextFormatInspectorFontSize_SelectedIndexChanged
            End If
            If TextFormatInspectorBoldButton IsNot Nothing Then
                RemoveHandler TextFormatInspectorBoldButton.Click, AddressOf TextFormatInspectorBoldButton_Click
            End If
            If TextFormatInspectorItalicButton IsNot Nothing Then
                RemoveHandler TextFormatInspectorItalicButton.Click, AddressOf TextFormatInspectorItalicButton_Click
            End If
            If TextFormatInspectorUnderlineButton IsNot Nothing Then
                RemoveHandler TextFormatInspectorUnderlineButton.Click, AddressOf TextFormatInspectorUnderlineButton_Click
            End If
            If TextFormatInspectorStrikeButton IsNot Nothing Then
                RemoveHandler TextFormatInspectorStrikeButton.Click, AddressOf TextFormatInspectorStrikeButton_Click
            End If
            If TextFormatInspectorColorButton IsNot Nothing Then
                RemoveHandler TextFormatInspectorColorButton.Click, AddressOf TextFormatInspectorColorButton_Click
            End If
            If TextFormatInspectorCopyMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorCopyMenuItem.Click, AddressOf TextFormatInspectorCopyMenuItem_Click
            End If
            If TextFormatInspectorCutMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorCutMenuItem.Click, AddressOf TextFormatInspectorCutMenuItem_Click
            End If
            If TextFormatInspectorDeleteMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorDeleteMenuItem.Click, AddressOf TextFormatInspectorDeleteMenuItem_Click
            End If
            If TextFormatInspectorClearSelectedMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorClearSelectedMenuItem.Click, AddressOf TextFormatInspectorClearSelectedMenuItem_Click
            End If
            If TextFormatInspectorPasteFormattedMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorPasteFormattedMenuItem.Click, AddressOf TextFormatInspectorPasteFormattedMenuItem_Click
            End If
            If TextFormatInspectorPastePlainMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorPastePlainMenuItem.Click, AddressOf TextFormatInspectorPastePlainMenuItem_Click
            End If
            If TextFormatInspectorSelectAllMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorSelectAllMenuItem.Click, AddressOf TextFormatInspectorSelectAllMenuItem_Click
            End If
            If TextFormatInspectorClearAllMenuItem IsNot Nothing Then
                RemoveHandler TextFormatInspectorClearAllMenuItem.Click, AddressOf TextFormatInspectorClearAllMenuItem_Click
            End If
            If TextFormatInspectorHost IsNot Nothing AndAlso Not TextFormatInspectorHost.IsDisposed Then
                TextFormatInspectorHost.Close()
                TextFormatInspectorHost.Dispose()
            End If
            If TextSelectionContextMenu IsNot Nothing AndAlso Not TextSelectionContextMenu.IsDisposed Then
                TextSelectionContextMenu.Close()
                TextSelectionContextMenu.Dispose()
            End If
            ' Message filters are registered with the Application, not the control. The filter
            ' must be removed explicitly or it would keep filtering messages after the control is
            ' gone.
            If LineSnapAltMessageFilter IsNot Nothing Then
                Application.RemoveMessageFilter(LineSnapAltMessageFilter)
                LineSnapAltMessageFilter = Nothing
            End If
            If LineInspector IsNot Nothing Then
                RemoveHandler LineInspector.MouseEnter, AddressOf LineInspector_MouseEnter
                RemoveHandler LineInspector.MouseLeave, AddressOf LineInspector_MouseLeave
            End If
            If LineInspectorHost IsNot Nothing Then
                RemoveHandler LineInspectorHost.MouseEnter, AddressOf LineInspector_MouseEnter
                RemoveHandler LineInspectorHost.MouseLeave, AddressOf LineInspector_MouseLeave
                If Not LineInspectorHost.IsDisposed Then
                    LineInspectorHost.Close()
                    LineInspectorHost.Dispose()
                End If
            End If
            If ToolboxTextObjectButton IsNot Nothing Then
                RemoveHandler ToolboxTextObjectButton.Click, AddressOf ToolboxTextObjectButton_Click
            End If
            If ToolboxPictureObjectButton IsNot Nothing Then
                RemoveHandler ToolboxPictureObjectButton.Click, AddressOf ToolboxPictureObjectButton_Click
            End If
            If ToolboxGeometryDrawingButton IsNot Nothing Then
                RemoveHandler ToolboxGeometryDrawingButton.Click, AddressOf ToolboxGeometryDrawingButton_Click
            End If
            ' The direction menu's item handlers are detached together with the menu's own Opening
            ' handler before the menu is disposed.
            If DocumentDirectionContextMenu IsNot Nothing Then
                RemoveHandler DocumentDirectionContextMenu.Opening, AddressOf DocumentDirectionContextMenu_Opening
                RemoveHandler DocumentDirectionRtlMenuItem.Click, AddressOf DocumentDirectionRtlMenuItem_Click
                RemoveHandler DocumentDirectionAutoMenuItem.Click, AddressOf DocumentDirectionAutoMenuItem_Click
                RemoveHandler DocumentDirectionLtrMenuItem.Click, AddressOf DocumentDirectionLtrMenuItem_Click
                DocumentDirectionContextMenu.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Returns a new object holding a snapshot of the current fields; later edits to it do not
    ''' affect the designer until passed back through ApplyQuestionPaperAnswerWatermarkSettings.
    ''' </summary>
    Private Function GetQuestionPaperAnswerWatermarkSettings() As QuestionPaperAnswerWatermarkSettings
        Return New QuestionPaperAnswerWatermarkSettings() With {
            .ShowAnswersInDesign = QuestionPaperShowAnswersInDesignValue,
            .ShowAnswersWhenPrinting = QuestionPaperShowAnswersWhenPrintingValue,
            .ShowWatermark = QuestionPaperWatermarkEnabledValue,
            .WatermarkText = QuestionPaperWatermarkTextValue,
            .WatermarkPlacement = QuestionPaperWatermarkPlacementValue,
            .WatermarkFontSizePt = QuestionPaperWatermarkFontSizePtValue,
            .WatermarkOpacityPercent = QuestionPaperWatermarkOpacityPercentValue
        }
    End Function

    ''' <summary>
    ''' A Nothing argument is ignored and leaves every field unchanged.
    ''' </summary>
    Private Sub ApplyQuestionPaperAnswerWatermarkSettings(settings As QuestionPaperAnswerWatermarkSettings)
        If settings Is Nothing Then Exit Sub

        QuestionPaperShowAnswersInDesignValue = settings.ShowAnswersInDesign
        QuestionPaperShowAnswersWhenPrintingValue = settings.ShowAnswersWhenPrinting
        QuestionPaperWatermarkEnabledValue = settings.ShowWatermark
        ' Nothing text becomes an empty string, and surrounding spaces are trimmed, so
        ' whitespace-only text turns off the watermark in BuildQuestionPaperWatermarkHtml.
        QuestionPaperWatermarkTextValue = If(settings.WatermarkText, String.Empty).Trim()
        QuestionPaperWatermarkPlacementValue = settings.WatermarkPlacement
        ' Clamps the font size to 12–120 pt, so 150 is stored as 120 and 8 as 12. Opacity is
        ' clamped to 5–100 percent.
        QuestionPaperWatermarkFontSizePtValue = Math.Max(12D, Math.Min(120D, settings.WatermarkFontSizePt))
        QuestionPaperWatermarkOpacityPercentValue = Math.Max(5, Math.Min(100, settings.WatermarkOpacityPercent))
    End Sub

    Private Shared Function LoadQuestionPaperAnswerWatermarkIcon() As Image
        Return LoadEmbeddedTextToolboxIcon(AnswerWatermarkIconBase64)
    End Function

    ''' <summary>
    ''' Returns an empty string when the watermark is off or its text is blank, so callers can
    ''' insert the result unconditionally.
    ''' </summary>
    Private Function BuildQuestionPaperWatermarkHtml() As String
        If Not QuestionPaperWatermarkEnabledValue OrElse String.IsNullOrWhiteSpace(QuestionPaperWatermarkTextValue) Then
            Return String.Empty
        End If

        Dim placementClass As String = WatermarkPlacementToCssClass(QuestionPaperWatermarkPlacementValue)
        ' Converts percent to a CSS fraction and clamps again to 0.05–1, matching the 5–100 range
        ' enforced on input. For example, 30 percent becomes 0.3.
        Dim opacity As Double = Math.Max(0.05R, Math.Min(1.0R, QuestionPaperWatermarkOpacityPercentValue / 100.0R))
        ' The text is HTML-encoded and numbers use the invariant culture, so CSS always gets a
        ' period decimal separator. Size 48 with opacity 30 at TopLeft gives class
        ' "qp-document-watermark qp-watermark-top-left" and style "font-size:48pt;opacity:0.3;".
        ' The element is non-editable and hidden from assistive technology.
        Return "<div class=""qp-document-watermark " & placementClass & """ contenteditable=""false"" aria-hidden=""true"" style=""font-size:" & _
               QuestionPaperWatermarkFontSizePtValue.ToString("0.##", CultureInfo.InvariantCulture) & "pt;opacity:" & _
               opacity.ToString("0.###", CultureInfo.InvariantCulture) & ";"">" & WebUtility.HtmlEncode(QuestionPaperWatermarkTextValue) & "</div>"
    End Function

    ''' <summary>
    ''' Any unlisted placement falls back to the centre class. Each class is "qp-watermark-" plus
    ''' the token from WatermarkPlacementToJavascriptValue, so the two tables must be kept in step.
    ''' </summary>
    Private Shared Function WatermarkPlacementToCssClass(placement As QuestionPaperWatermarkPlacement) As String
        Select Case placement
            Case QuestionPaperWatermarkPlacement.TopCenter
                Return "qp-watermark-top-center"
            Case QuestionPaperWatermarkPlacement.BottomCenter
                Return "qp-watermark-bottom-center"
            Case QuestionPaperWatermarkPlacement.MiddleRight
                Return "qp-watermark-middle-right"
            Case QuestionPaperWatermarkPlacement.MiddleLeft
                Return "qp-watermark-middle-left"
            Case QuestionPaperWatermarkPlacement.TopRight
                Return "qp-watermark-top-right"
            Case QuestionPaperWatermarkPlacement.TopLeft
                Return "qp-watermark-top-left"
            Case QuestionPaperWatermarkPlacement.BottomRight
                Return "qp-watermark-bottom-right"
            Case QuestionPaperWatermarkPlacement.BottomLeft
                Return "qp-watermark-bottom-left"
            Case QuestionPaperWatermarkPlacement.DiagonalDown
                Return "qp-watermark-diagonal-down"
            Case QuestionPaperWatermarkPlacement.DiagonalUp
                Return "qp-watermark-diagonal-up"
            Case Else
                Return "qp-watermark-center"
        End Select
    End Function

    ''' <summary>
    ''' Gives the same placement tokens as the CSS classes without the prefix, and also falls back
    ''' to "center".
    ''' </summary>
    Private Shared Function WatermarkPlacementToJavascriptValue(placement As QuestionPaperWatermarkPlacement) As String
        Select Case placement
            Case QuestionPaperWatermarkPlacement.TopCenter : Return "top-center"
            Case QuestionPaperWatermarkPlacement.BottomCenter : Return "bottom-center"
            Case QuestionPaperWatermarkPlacement.MiddleRight : Return "middle-right"
            Case QuestionPaperWatermarkPlacement.MiddleLeft : Return "middle-left"
            Case QuestionPaperWatermarkPlacement.TopRight : Return "top-right"
            Case QuestionPaperWatermarkPlacement.TopLeft : Return "top-left"
            Case QuestionPaperWatermarkPlacement.BottomRight : Return "bottom-right"
            Case QuestionPaperWatermarkPlacement.BottomLeft : Return "bottom-left"
            Case QuestionPaperWatermarkPlacement.DiagonalDown : Return "diagonal-down"
            Case QuestionPaperWatermarkPlacement.DiagonalUp : Return "diagonal-up"
            Case Else : Return "center"
        End Select
    End Function

    ''' <summary>
    ''' Holds a rectangle and the size of the viewport it was measured in.
    ''' </summary>
    Private NotInheritable Class QPTN_CaptureGeometry
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property ViewportWidth As Double
        Public Property ViewportHeight As Double

        ''' <summary>
        ''' Valid only when the width, height and both viewport dimensions all exceed 1; Left and
        ''' Top are not checked and may be zero or negative.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Width > 1 AndAlso Height > 1 AndAlso ViewportWidth > 1 AndAlso ViewportHeight > 1
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A button that paints itself as a card: a coloured strip on the left with the type caption,
    ''' and a grey area with a right-aligned preview caption.
    ''' </summary>
    Private NotInheritable Class QuestionBankDragCardButton
        Inherits Button

        ''' <summary>
        ''' Hover and press flags change only the fill shades in OnPaint; each change is followed by
        ''' Invalidate so the card repaints.
        ''' </summary>
        Private IsHoveredValue As Boolean
        Private IsPressedValue As Boolean

        Public Property TypeCaption As String = String.Empty

        Public Property PreviewCaption As String = String.Empty

        Public Property TypeFillColor As Color = Color.FromArgb(235, 235, 235)

        ''' <summary>
        ''' UserPaint with AllPaintingInWmPaint means OnPaint draws everything, including the
        ''' background. Double buffering and ResizeRedraw avoid flicker and stale drawing on resize.
        ''' </summary>
        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or
                     ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw,
                     True)

            FlatStyle = FlatStyle.Flat
            UseVisualStyleBackColor = False
            FlatAppearance.BorderSize = 0
            TextAlign = ContentAlignment.MiddleCenter
            RightToLeft = RightToLeft.Yes
            Cursor = Cursors.Hand
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            IsHoveredValue = True
            MyBase.OnMouseEnter(e)
            Invalidate()
        End Sub

        ''' <summary>
        ''' Leaving also clears the pressed state, so a press dragged off the card does not stay
        ''' drawn as pressed.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            IsHoveredValue = False
            IsPressedValue = False
            MyBase.OnMouseLeave(e)
            Invalidate()
        End Sub

        ''' <summary>
        ''' Only the left button shows the pressed look, but OnMouseUp clears it for any button.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                IsPressedValue = True
                Invalidate()
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            IsPressedValue = False
            MyBase.OnMouseUp(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Below 3 pixels in either direction the insets would leave nothing to draw, so
            ' painting is skipped.
            If Width <= 2 OrElse Height <= 2 Then Exit Sub

            ' Clearing with the parent's colour makes any pixel outside the card blend into the
            ' host panel.
            Dim parentBackColor As Color = If(Parent Is Nothing, SystemColors.Control, Parent.BackColor)
            e.Graphics.Clear(parentBackColor)
            e.Graphics.SmoothingMode = SmoothingMode.None

            ' One pixel is taken off each side so the right and bottom edges of the 2-pixel border
            ' stay inside the control.
            Dim cardBounds As Rectangle = New Rectangle(0, 0, Math.Max(1, Width - 1), Math.Max(1, Height - 1))
            Dim outerMargin As Integer = 2
            Dim gripThickness As Integer = 75
            ' The strip width is a quarter of the card, held between 56 and 75 pixels. A 200-pixel
            ' button gives 199 \ 4 = 49, raised to 56; a 400-pixel one gives 99, capped at 75.
            gripThickness = Math.Min(gripThickness, Math.Max(56, cardBounds.Width \ 4))
            Dim gripBounds As Rectangle = New Rectangle(cardBounds.Left, cardBounds.Top, Math.Max(1, gripThickness), cardBounds.Height)
            ' The content area starts after a 2-pixel gap that the separator fills. With a
            ' 56-pixel strip on a 199-pixel card, it starts at x = 58 and is 141 pixels wide.
            Dim contentBounds As Rectangle = New Rectangle(gripBounds.Right + outerMargin,
                                                           cardBounds.Top,
                                                           Math.Max(1, cardBounds.Width - gripBounds.Width - outerMargin),
                                                           cardBounds.Height)

            Dim contentFill As Color = Color.FromArgb(191, 191, 191)
            Dim cardFill As Color = TypeFillColor

            ' Pressed darkens both fills by 12 per channel and hover lightens them by 8, so the
            ' grey 191 becomes 179 or 199.
            If IsPressedValue Then
                contentFill = AdjustColor(contentFill, -12)
                cardFill = AdjustColor(cardFill, -12)
            ElseIf IsHoveredValue Then
                contentFill = AdjustColor(contentFill, 8)
                cardFill = AdjustColor(cardFill, 8)
            End If

            Using cardBrush As New SolidBrush(cardFill)
                e.Graphics.FillRectangle(cardBrush, gripBounds)
            End Using

            Using contentBrush As New SolidBrush(contentFill)
                e.Graphics.FillRectangle(contentBrush, contentBounds)
            End Using

            Using separatorBrush As New SolidBrush(Color.Black)
                e.Graphics.FillRectangle(separatorBrush, gripBounds.Right, cardBounds.Top, outerMargin, cardBounds.Height + 1)
            End Using

            Using borderPen As New Pen(Color.Black, 2.0F)
                e.Graphics.DrawRectangle(borderPen, cardBounds)
            End Using

            ' The type caption may wrap and is centred in the strip. The preview is one
            ' right-aligned line; both are cut with an ellipsis and drawn right-to-left.
            Dim textRect As Rectangle = New Rectangle(gripBounds.Left + 6, gripBounds.Top + 3, Math.Max(1, gripBounds.Width - 12), Math.Max(1, gripBounds.Height - 6))
            Dim contentTextRect As Rectangle = New Rectangle(contentBounds.Left + 8,
                                                             contentBounds.Top + 3,
                                                             Math.Max(1, contentBounds.Width - 20),
                                                             Math.Max(1, contentBounds.Height - 6))
            Dim typeFlags As TextFormatFlags =
                TextFormatFlags.HorizontalCenter Or
                TextFormatFlags.VerticalCenter Or
                TextFormatFlags.WordBreak Or
                TextFormatFlags.NoPrefix Or
                TextFormatFlags.EndEllipsis Or
                TextFormatFlags.RightToLeft
            Dim previewFlags As TextFormatFlags =
                TextFormatFlags.Right Or
                TextFormatFlags.VerticalCenter Or
                TextFormatFlags.NoPrefix Or
                TextFormatFlags.EndEllipsis Or
                TextFormatFlags.RightToLeft

            ' When TypeCaption is blank the button's own Text is shown in the strip instead.
            TextRenderer.DrawText(e.Graphics,
                                  If(String.IsNullOrWhiteSpace(TypeCaption), Text, TypeCaption),
                                  Font,
                                  textRect,
                                  Color.Black,
                                  typeFlags)
            TextRenderer.DrawText(e.Graphics,
                                  PreviewCaption,
                                  Font,
                                  contentTextRect,
                                  Color.Black,
                                  previewFlags)
        End Sub

        ''' <summary>
        ''' Each channel is shifted by the same amount and clamped to 0–255. The result is built
        ''' from R, G and B only, so it is always fully opaque.
        ''' </summary>
        Private Shared Function AdjustColor(baseColor As Color, amount As Integer) As Color
            Return Color.FromArgb(Math.Max(0, Math.Min(255, baseColor.R + amount)),
                                  Math.Max(0, Math.Min(255, baseColor.G + amount)),
                                  Math.Max(0, Math.Min(255, baseColor.B + amount)))
        End Function
    End Class
End Class
