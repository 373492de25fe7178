' Partial designer-control code that keeps page-script features in a hosted WebView2 in step with
' the .NET layout model, and edits that model for printing. Object-snap and measurement-ruler
' state are stored in fields here, pushed to the page, and updated from web messages that the page
' posts back. Each bridge guards its handler subscriptions with flags and re-runs its setup after
' every navigation, because CoreWebView2 may not exist when a setting is first changed.
' Page-border settings are copied between the current layout's page item and a settings object.
' Print preview injects CSS into the surface's generated HTML, and registration-mark repair moves
' or creates the four corner marks inside the printer's hard margins before committing one
' undoable change.
Imports System.Text.Json
Imports System.Globalization
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

#Region "Runtime Measurement Ruler"

    ''' <summary>
    ''' Upper clamp for the ruler thickness that the page script reports; the ruler message handler
    ''' enforces it so a bad value from the page cannot widen the ruler without limit.
    ''' </summary>
    Private Const RuntimeMeasurementRulerMaximumThicknessMillimeters As Double = 40R

#End Region

#Region "Runtime Object Snap WebView2 modifier bridge"

    Public ReadOnly Property RuntimeObjectSnapEnabled() As Boolean
        Get
            Return _runtimeObjectSnapEnabled
        End Get
    End Property

    ''' <summary>
    ''' Returns Unified only while snapping is enabled and the modifier is active, or whatever mode
    ''' the page script last reported; otherwise it returns None.
    ''' </summary>
    Public ReadOnly Property RuntimeObjectSnapMode() As OMRObjectSnapMode
        Get
            Return _runtimeObjectSnapMode
        End Get
    End Property

    ''' <summary>
    ''' Enabling alone does not start snapping: the mode becomes Unified only if the modifier is
    ''' already held. For example, enabled=True with no modifier leaves the mode at None. Hooks are
    ''' ensured before the bridge is applied, so replies from the page can be received. The event is
    ''' always raised here, even when nothing changed.
    ''' </summary>
    Public Sub SetRuntimeObjectSnapEnabled(ByVal enabled As Boolean)
        _runtimeObjectSnapEnabled = enabled
        _runtimeObjectSnapMode = If(enabled AndAlso _runtimeObjectSnapModifierActive, OMRObjectSnapMode.Unified, OMRObjectSnapMode.None)
        EnsureRuntimeObjectSnapHooks()
        ApplyRuntimeObjectSnapBridgeAsync()
        RaiseEvent RuntimeObjectSnapStateChanged(Me, New OMRObjectSnapStateChangedEventArgs(_runtimeObjectSnapMode, enabled, False))
    End Sub

    ''' <summary>
    ''' Raises the event and calls the modifier update only when the modifier flag or the derived
    ''' mode actually changes, so repeated key-repeat calls with the same value are silent. While
    ''' snapping is disabled, the mode stays None, but the modifier flag is still recorded so a
    ''' later enable can pick it up.
    ''' </summary>
    Public Sub SetRuntimeObjectSnapModifierActive(ByVal isActive As Boolean)
        Dim newMode As OMRObjectSnapMode = If(_runtimeObjectSnapEnabled AndAlso isActive, OMRObjectSnapMode.Unified, OMRObjectSnapMode.None)
        If _runtimeObjectSnapModifierActive <> isActive OrElse _runtimeObjectSnapMode <> newMode Then
            _runtimeObjectSnapModifierActive = isActive
            _runtimeObjectSnapMode = newMode
            ApplyRuntimeObjectSnapModifierStateAsync(_runtimeObjectSnapModifierActive)
            RaiseEvent RuntimeObjectSnapStateChanged(Me, New OMRObjectSnapStateChangedEventArgs(_runtimeObjectSnapMode, _runtimeObjectSnapEnabled, False))
        End If
    End Sub

    ''' <summary>
    ''' Any mode other than None only switches snapping on; the actual current mode is still derived
    ''' from the modifier state in SetRuntimeObjectSnapEnabled.
    ''' </summary>
    Public Sub SetRuntimeObjectSnapMode(ByVal mode As OMRObjectSnapMode)
        SetRuntimeObjectSnapEnabled(mode <> OMRObjectSnapMode.None)
    End Sub

    ''' <summary>
    ''' Both subscriptions are guarded by flags so that repeated calls never attach a handler twice.
    ''' The message hook needs CoreWebView2, which can be Nothing before initialisation; in that
    ''' case it is skipped here and retried from the navigation handler.
    ''' </summary>
    Private Sub EnsureRuntimeObjectSnapHooks()
        If _webView Is Nothing OrElse _webView.IsDisposed Then
            Return
        End If

        If Not _runtimeObjectSnapNavigationHooked Then
            AddHandler _webView.NavigationCompleted, AddressOf RuntimeObjectSnap_NavigationCompleted
            _runtimeObjectSnapNavigationHooked = True
        End If

        ' The navigation hook can be attached early, but the message hook waits until the core
        ' object exists.
        If Not _runtimeObjectSnapMessageHooked AndAlso _webView.CoreWebView2 IsNot Nothing Then
            AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf RuntimeObjectSnap_WebMessageReceived
            _runtimeObjectSnapMessageHooked = True
        End If
    End Sub

    ''' <summary>
    ''' Each completed navigation loads a fresh document, so the hooks are re-checked and the snap
    ''' bridge is applied again to the new page.
    ''' </summary>
    Private Sub RuntimeObjectSnap_NavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs)
        EnsureRuntimeObjectSnapHooks()
        ApplyRuntimeObjectSnapBridgeAsync()
    End Sub

    ''' <summary>
    ''' Only Unified has a script name; any other enum value is sent to the page as "none".
    ''' </summary>
    Private Shared Function RuntimeObjectSnapModeToScriptName(ByVal mode As OMRObjectSnapMode) As String
        Select Case mode
            Case OMRObjectSnapMode.Unified
                Return "unified"
            Case Else
                Return "none"
        End Select
    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces, and null is treated as empty. For example, "
    ''' Unified " maps to Unified, while null or "partial" map to None.
    ''' </summary>
    Private Shared Function RuntimeObjectSnapModeFromScriptName(ByVal value As String) As OMRObjectSnapMode
        Dim normalized As String = If(value, String.Empty).Trim().ToLowerInvariant()
        If normalized = "unified" Then
            Return OMRObjectSnapMode.Unified
        End If

        Return OMRObjectSnapMode.None
    End Function

    ''' <summary>
    ''' Reads the message as JSON, so this handler sees objects posted by the page; the ruler
    ''' handler reads plain strings. Each handler ignores formats that are not its own. Only
    ''' messages whose type is "runtimeObjectSnap" are processed. Parse and other exceptions are
    ''' caught, so a malformed message leaves the layout untouched.
    ''' </summary>
    Private Sub RuntimeObjectSnap_WebMessageReceived(ByVal sender As Object, ByVal e As CoreWebView2WebMessageReceivedEventArgs)
        Dim messageJson As String = e.WebMessageAsJson
        If String.IsNullOrWhiteSpace(messageJson) Then
            Return
        End If

        Try
            Using document As JsonDocument = JsonDocument.Parse(messageJson)
                Dim root As JsonElement = document.RootElement
                Dim messageType As String = ReadJsonString(root, "type")
                If Not String.Equals(messageType, "runtimeObjectSnap", StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                Dim eventName As String = ReadJsonString(root, "eventName")
                ' A "modifier" event lets the page override the snap mode directly from its own
                ' key state, then notifies listeners with the completed flag False.
                If String.Equals(eventName, "modifier", StringComparison.OrdinalIgnoreCase) Then
                    _runtimeObjectSnapMode = RuntimeObjectSnapModeFromScriptName(ReadJsonString(root, "snapMode"))
                    RaiseEvent RuntimeObjectSnapStateChanged(Me, New OMRObjectSnapStateChangedEventArgs(_runtimeObjectSnapMode, _runtimeObjectSnapEnabled, False))
                    Return
                End If

                ' A cancelled drag changes no state; it only re-raises the current state so
                ' listeners can reset any drag feedback.
                If String.Equals(eventName, "cancelDrag", StringComparison.OrdinalIgnoreCase) Then
                    RaiseEvent RuntimeObjectSnapStateChanged(Me, New OMRObjectSnapStateChangedEventArgs(_runtimeObjectSnapMode, _runtimeObjectSnapEnabled, False))
                    Return
                End If

                If Not String.Equals(eventName, "success", StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                ' Any event name other than "success" has already returned. A success message also
                ' needs a non-blank objectId and a loaded layout, or it is ignored.
                Dim objectId As String = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
                    Return
                End If

                ' Only persistent line items are updated; an id that does not resolve to a line is
                ' dropped silently.
                Dim line As OMRLineLayoutItem = FindPersistentLineById(_pageSurface.CurrentLayout, objectId)
                If line Is Nothing Then
                    Return
                End If

                ' Coordinates are taken as millimetres on the page, the same units as the line's
                ' StartXmm and EndXmm fields, and are written without clamping.
                Dim startX As Double = ReadJsonDouble(root, "x1")
                Dim startY As Double = ReadJsonDouble(root, "y1")
                Dim endX As Double = ReadJsonDouble(root, "x2")
                Dim endY As Double = ReadJsonDouble(root, "y2")

                line.StartXmm = startX
                line.StartYmm = startY
                line.EndXmm = endX
                line.EndYmm = endY
                ' The order matters: the endpoints are written before RecordUndoRedoHistory, so
                ' the history entry captures the snapped geometry. The surface is then notified
                ' without a full reload, and only after that is the line reported as selected.
                _selectedRuntimeDesignerObjectId = objectId
                RecordUndoRedoHistory("Object snap line endpoint")
                _pageSurface.NotifyLayoutChangedWithoutReload()
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Line"))
                ' If the page reports "none" (or no mode) on success, the mode already in effect
                ' is kept. This is the only path that raises the state event with its third
                ' argument True.
                Dim snapMode As OMRObjectSnapMode = RuntimeObjectSnapModeFromScriptName(ReadJsonString(root, "snapMode"))
                If snapMode = OMRObjectSnapMode.None Then
                    snapMode = _runtimeObjectSnapMode
                End If
                _runtimeObjectSnapMode = snapMode
                RaiseEvent RuntimeObjectSnapStateChanged(Me, New OMRObjectSnapStateChangedEventArgs(snapMode, _runtimeObjectSnapEnabled, True))
            End Using
        Catch ex As JsonException
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Answer sheet page border"

    ''' <summary>
    ''' Returns True when the page has a border style other than None, or when the Frames list holds
    ''' at least one non-null entry. A null layout returns False, and so does an empty or all-null
    ''' Frames list.
    ''' </summary>
    Private Shared Function OMRPAGE_HasFrameOrBorder(ByVal layout As OMRTemplateLayoutDefinition) As Boolean
        If layout Is Nothing Then Return False
        If layout.Page IsNot Nothing AndAlso layout.Page.PageBorderStyle <> QuestionPaperPageBorderStyle.None Then Return True
        If layout.Frames IsNot Nothing Then
            For Each item In layout.Frames
                If item IsNot Nothing Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the current answer-sheet page border and writing-margin settings.
    ''' </summary>
    Public Function GetAnswerSheetPageBorderSettings() As QuestionPaperPageBorderSettings
        ' With no surface, layout or page, the caller receives a default-constructed settings
        ' object rather than Nothing.
        Dim result As New QuestionPaperPageBorderSettings()
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse _pageSurface.CurrentLayout.Page Is Nothing Then
            Return result
        End If

        Dim page As OMRPageLayoutItem = _pageSurface.CurrentLayout.Page
        result.Style = page.PageBorderStyle
        result.ColorArgb = page.PageBorderColorArgb
        result.LineThicknessMm = page.PageBorderLineThicknessMm
        result.BorderGapMm = page.PageBorderGapMm
        result.DistanceFromPageEdgeMm = page.PageBorderDistanceFromPageEdgeMm
        result.ContentPaddingMm = page.PageBorderContentPaddingMm
        result.TopMarginMm = page.WritingMarginTopMm
        result.RightMarginMm = page.WritingMarginRightMm
        result.BottomMarginMm = page.WritingMarginBottomMm
        result.LeftMarginMm = page.WritingMarginLeftMm
        Return result
    End Function

    ''' <summary>
    ''' Applies the page-border and writing-margin settings to the current page.
    ''' </summary>
    Public Sub ApplyAnswerSheetPageBorderSettings(ByVal settings As QuestionPaperPageBorderSettings)
        ' A null settings object, or a missing surface, layout or page, leaves everything
        ' unchanged.
        If settings Is Nothing OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse _pageSurface.CurrentLayout.Page Is Nothing Then Return
        Dim page As OMRPageLayoutItem = _pageSurface.CurrentLayout.Page
        ' Turning a border on for a page that has none is refused when the layout already holds a
        ' non-null frame, so that a page never gets a second frame. Changing settings on a page
        ' that already has a border, or switching the border off, skips this check.
        If settings.Style <> QuestionPaperPageBorderStyle.None AndAlso page.PageBorderStyle = QuestionPaperPageBorderStyle.None AndAlso _pageSurface.CurrentLayout.Frames IsNot Nothing Then
            For Each existing In _pageSurface.CurrentLayout.Frames
                If existing IsNot Nothing Then
                    MessageBox.Show(OMRMessageBoxText.T("M123", "This page already contains a Frame. Edit the existing frame instead of adding a second one."), OMRMessageBoxText.T("M124", "One frame per page"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            Next
        End If
        page.PageBorderStyle = settings.Style
        page.PageBorderColorArgb = settings.ColorArgb
        page.PageBorderLineThicknessMm = settings.LineThicknessMm
        page.PageBorderGapMm = settings.BorderGapMm
        page.PageBorderDistanceFromPageEdgeMm = settings.DistanceFromPageEdgeMm
        page.PageBorderContentPaddingMm = settings.ContentPaddingMm
        page.WritingMarginTopMm = settings.TopMarginMm
        page.WritingMarginRightMm = settings.RightMarginMm
        page.WritingMarginBottomMm = settings.BottomMarginMm
        page.WritingMarginLeftMm = settings.LeftMarginMm
        ' The margin guide is switched on so that the new writing margins can be seen at once.
        ' CommitLayoutChangeAndRefreshPageInPlace is then called with an undo label, so the whole
        ' settings change is recorded as one step.
        _pageSurface.ShowMarginGuide = True
        CommitLayoutChangeAndRefreshPageInPlace("Change page border and writing margins")
    End Sub

#End Region

#Region "Specialized OMR printing preview"

    ''' <summary>
    ''' Creates the same OMR SVG content used at export time while adding only
    ''' temporary, print-only CSS to hide secondary runtime bubbles.
    ''' </summary>
    Friend Function BuildOmrPrintPreviewHtml() As String
        ' Throws instead of returning empty HTML, so callers must handle the missing-surface case.
        If _pageSurface Is Nothing Then
            Throw New InvalidOperationException("The OMR page surface is not available for printing.")
        End If

        Return PrepareOmrPrintPreviewHtml(_pageSurface.BuildHtmlDocument())
    End Function

    ''' <summary>
    ''' Creates a printable OMR document from an explicit data binding context before adding
    ''' only temporary print-preview CSS.
    ''' </summary>
    Friend Function BuildOmrPrintPreviewHtml(bindingContext As OMRDataBindingContext) As String
        ' Same flow as the parameterless overload, but the HTML is built from the given binding
        ' context instead of the surface's current data.
        If _pageSurface Is Nothing Then
            Throw New InvalidOperationException("The OMR page surface is not available for printing.")
        End If

        Return PrepareOmrPrintPreviewHtml(_pageSurface.BuildHtmlDocumentForDataBindingContext(bindingContext))
    End Function

    ''' <summary>
    ''' Inserts the temporary print-preview CSS into a generated OMR SVG document.  Only the
    ''' layout background helper stroke is suppressed here so the print can use the whole
    ''' physical page.
    ''' </summary>
    Friend Shared Function PrepareOmrPrintPreviewHtml(htmlDocument As String) As String
        ' Empty generator output is treated as an error, because a blank print preview would
        ' otherwise go unnoticed.
        If String.IsNullOrWhiteSpace(htmlDocument) Then
            Throw New InvalidOperationException("The OMR page did not produce printable SVG content.")
        End If

        ' Hide only the simplified layout background helper used by old/simple projects.
        ' It is an A4 workspace guide and must not be printed/exported.
        htmlDocument = System.Text.RegularExpressions.Regex.Replace(htmlDocument, System.Text.RegularExpressions.Regex.Escape("<rect x=""10"" y=""10"" width=""190"" height=""277"" fill=""none"" stroke=""#b8b8b8"" stroke-width=""0.22"" stroke-dasharray=""1.6 1.6""/>"), String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' The injected stylesheet hides shapes whose object id starts with "bubblehighlight_", as
        ' well as anything marked screen-only. On screen, it shows the page as a shadowed sheet on
        ' a dark backdrop. In print, it forces one A4 portrait page with zero margins and fixed
        ' 210×297 mm sizes for the body, the page element and the SVG.
        Dim style As String =
            "<style id=""__omrPhysicalPrintPreview"">" &
            "[data-runtime-object=""shape""][data-object-id^=""bubblehighlight_""]{display:none!important;}" &
            ".screen-only{display:none!important;}" &
            "@media screen{html,body{background:#56595e!important;}body{padding:28px!important;}.omr-page{box-shadow:0 3px 18px rgba(0,0,0,.42)!important;}}" &
            "@media print{@page{size:A4 portrait;margin:0;}html,body{width:210mm!important;height:297mm!important;margin:0!important;padding:0!important;overflow:hidden!important;background:#fff!important;}" &
            "body{display:block!important;}.omr-page{width:210mm!important;height:297mm!important;min-width:210mm!important;min-height:297mm!important;margin:0!important;box-shadow:none!important;page-break-after:avoid!important;}" &
            "svg{width:210mm!important;height:297mm!important;}}" &
            "</style>"

        ' The style is inserted just before the first "</head>", found case-insensitively.
        ' Documents without a head get the style prepended instead, so it is still parsed before
        ' the content.
        Dim headEnd As Integer = htmlDocument.IndexOf("</head>", StringComparison.OrdinalIgnoreCase)
        If headEnd >= 0 Then
            Return htmlDocument.Insert(headEnd, style & Environment.NewLine)
        End If

        Return style & Environment.NewLine & htmlDocument
    End Function

#End Region

#Region "Physical printer registration mark auto repair"

    ''' <summary>
    ''' Automatically separates and places the four corner Registration Marks against the real
    ''' A4 printed edge while keeping the page border and the printer margins clear.
    ''' Invisible saved marks can always be moved; visible marks without a corner role are
    ''' ambiguous and therefore are not guessed.
    ''' </summary>
    Friend Function AutoRepairRegistrationMarksForPrinting(
        hardLeftMm As Double,
        hardTopMm As Double,
        hardRightMm As Double,
        hardBottomMm As Double) As Boolean
        ' The method either returns True or throws. Every refusal is reported as an
        ' InvalidOperationException whose message can be shown to the user, so callers should
        ' catch it and not test the return value. Each hard* argument is the printer's unprintable
        ' margin in millimetres, measured from the matching edge of the A4 sheet.
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Throw New InvalidOperationException("The OMR design is not available.")
        End If

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
        If layout.RegistrationMarks Is Nothing Then layout.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
        ' The order of the roles fixes the meaning of each index used below: 0 is top-left, 1
        ' top-right, 2 bottom-left and 3 bottom-right. Index 0 or 2 is a left corner; index 0 or 1
        ' is a top corner.
        Dim roles As OMRRegistrationMarkRole() = {
            OMRRegistrationMarkRole.TopLeft,
            OMRRegistrationMarkRole.TopRight,
            OMRRegistrationMarkRole.BottomLeft,
            OMRRegistrationMarkRole.BottomRight}
        Dim roleMarks(3) As OMRRegistrationMarkLayoutItem
        ' Each mark is sorted into its corner slot. A mark with no corner role is skipped if it is
        ' hidden, but blocks the repair if it is visible. A second mark with the same corner role
        ' also blocks it. Both checks run before any layout change, so a refusal leaves the design
        ' untouched.
        For Each item In layout.RegistrationMarks
            If item Is Nothing Then Continue For
            Dim roleIndex As Integer = Array.IndexOf(roles, item.Role)
            If roleIndex < 0 Then
                If item.IsVisible Then
                    Throw New InvalidOperationException("A visible custom Registration Mark has no corner role. Please resolve it manually before using auto-fix.")
                End If
                Continue For
            End If

            If roleMarks(roleIndex) IsNot Nothing Then
                Throw New InvalidOperationException("Two Registration Marks have the same corner role. Please remove the duplicate before automatic placement.")
            End If
            roleMarks(roleIndex) = item
        Next

        Dim borders As QuestionPaperPageBorderSettings = GetAnswerSheetPageBorderSettings()
        Dim borderClearanceMm As Double = borders.GetSafePageBorderDistanceMm()
        If borders.IsVisible Then
            For Each lineWidthMm As Double In borders.GetLineWidthsMm()
                borderClearanceMm += Math.Max(0.05R, lineWidthMm)
            Next
            borderClearanceMm += Math.Max(0, borders.GetLineWidthsMm().Count - 1) * Math.Max(0R, borders.BorderGapMm)
        End If
        ' A NaN or infinite clearance would make every later comparison fail quietly, so it is
        ' rejected here.
        If Double.IsNaN(borderClearanceMm) OrElse Double.IsInfinity(borderClearanceMm) Then
            Throw New InvalidOperationException("The page border has invalid geometry.")
        End If

        Dim visibleDesignBounds As RectangleF = _pageSurface.GetActiveDesignBoundsMillimeters()
        Const a4WidthMm As Double = 210R
        Const a4HeightMm As Double = 297R
        Const printerAreaToleranceMm As Double = 0.6R

        Dim targetLeftMm(3) As Double
        Dim targetTopMm(3) As Double
        For pointer As Integer = 0 To 3
            Dim mark As OMRRegistrationMarkLayoutItem = roleMarks(pointer)
            ' A missing corner is sized as the 8 mm ArUco mark that will be created for it. ArUco
            ' marks, and missing ones, reserve a quiet zone of one sixth of their size on every
            ' side (8/6 ≈ 1.33 mm); other mark types reserve none.
            Dim sizeMm As Double = If(mark Is Nothing, 8R, Math.Max(1R, mark.SizeMm))
            Dim markQuietZoneMm As Double = If(mark Is Nothing OrElse mark.MarkType = OMRRegistrationMarkType.ArUco, sizeMm / 6R, 0R)
            ' The allowed box is the overlap of the active design bounds and the sheet minus the
            ' hard margins, the 0.6 mm tolerance and the quiet zone, shrunk by the mark size on
            ' the far sides. For example, with a 4 mm hard left margin and an 8 mm ArUco mark,
            ' minX is at least 4 + 0.6 + 1.33 = 5.93 mm.
            Dim minXMm As Double = Math.Max(CDbl(visibleDesignBounds.Left), hardLeftMm + printerAreaToleranceMm + markQuietZoneMm)
            Dim maxXMm As Double = Math.Min(CDbl(visibleDesignBounds.Right) - sizeMm, a4WidthMm - hardRightMm - printerAreaToleranceMm - markQuietZoneMm - sizeMm)
            Dim minYMm As Double = Math.Max(CDbl(visibleDesignBounds.Top), hardTopMm + printerAreaToleranceMm + markQuietZoneMm)
            Dim maxYMm As Double = Math.Min(CDbl(visibleDesignBounds.Bottom) - sizeMm, a4HeightMm - hardBottomMm - printerAreaToleranceMm - markQuietZoneMm - sizeMm)
            If maxXMm < minXMm OrElse maxYMm < minYMm Then
                Throw New InvalidOperationException("The selected printer cannot fit the Registration Marks and their quiet zones on A4 at 100% scale.")
            End If

            Dim isLeft As Boolean = (pointer = 0 OrElse pointer = 2)
            Dim isTop As Boolean = (pointer = 0 OrElse pointer = 1)
            ' Each mark is placed at a fixed inset from its own corner: the border clearance, plus
            ' a constant extra offset, plus the quiet zone. For example, with a 5 mm clearance and
            ' an 8 mm ArUco mark, the inset is about 5 + 1.32 + 1.33 = 7.66 mm. The top-left left
            ' edge is then 7.66 mm, and the top-right left edge is 210 − 7.66 − 8 = 194.34 mm.
            Dim markClearanceMm As Double = borderClearanceMm + 1.3229166666666667R + markQuietZoneMm
            Dim libraryLeftMm As Double = If(isLeft, markClearanceMm, a4WidthMm - markClearanceMm - sizeMm)
            Dim libraryTopMm As Double = If(isTop, markClearanceMm, a4HeightMm - markClearanceMm - sizeMm)
            ' The position is not clamped into the allowed box. If the border-based spot falls
            ' outside it, the repair refuses rather than letting the mark overlap either the
            ' border or the printer margin.
            If libraryLeftMm < minXMm OrElse libraryLeftMm > maxXMm OrElse libraryTopMm < minYMm OrElse libraryTopMm > maxYMm Then
                Throw New InvalidOperationException("The selected printer's printable area and the page border cannot both accommodate the Registration Marks at 100% scale.")
            End If

            targetLeftMm(pointer) = libraryLeftMm
            targetTopMm(pointer) = libraryTopMm
        Next

        ' This pairwise check makes sure that, in each row and each column, the far edge of the
        ' first mark is short of the second mark's start. Touching or overlapping marks are
        ' rejected. Missing marks count as 8 mm.
        If targetLeftMm(0) + If(roleMarks(0) Is Nothing, 8R, roleMarks(0).SizeMm) >= targetLeftMm(1) OrElse
           targetLeftMm(2) + If(roleMarks(2) Is Nothing, 8R, roleMarks(2).SizeMm) >= targetLeftMm(3) OrElse
           targetTopMm(0) + If(roleMarks(0) Is Nothing, 8R, roleMarks(0).SizeMm) >= targetTopMm(2) OrElse
           targetTopMm(1) + If(roleMarks(1) Is Nothing, 8R, roleMarks(1).SizeMm) >= targetTopMm(3) Then
            Throw New InvalidOperationException("The printable area is too small to separate the four corner markers safely.")
        End If

        ' ArUco ids are indexed by corner slot, so a newly created top-left mark gets id 0,
        ' top-right 1, bottom-left 3 and bottom-right 2.
        Dim arucoIds As Integer() = {0, 1, 3, 2}
        Dim changed As Boolean = False
        For pointer As Integer = 0 To 3
            Dim mark As OMRRegistrationMarkLayoutItem = roleMarks(pointer)
            If mark Is Nothing Then
                ' A missing corner receives a visible, unlocked 8 mm ArUco mark with a new id, a
                ' unique name and the next free z-index. The target position is written in the
                ' step below.
                mark = New OMRRegistrationMarkLayoutItem() With {
                    .Id = Guid.NewGuid().ToString("N"),
                    .Name = NextUniqueRegistrationMarkName(layout),
                    .SizeMm = 8R,
                    .MarkType = OMRRegistrationMarkType.ArUco,
                    .ArucoDictionary = OMRArucoDictionary.DICT_4X4_50,
                    .ArucoMarkerId = arucoIds(pointer),
                    .Role = roles(pointer),
                    .Shape = OMRRegistrationMarkShape.SolidSquare,
                    .ColorArgb = Color.Black.ToArgb(),
                    .StrokeWidthMm = 0.7R,
                    .Opacity = 100,
                    .IsVisible = True,
                    .IsLocked = False,
                    .ZIndex = GetNextPersistentRegistrationMarkZIndex(layout)}
                layout.RegistrationMarks.Add(mark)
                changed = True
            End If

            ' A 0.0001 mm tolerance keeps rounding noise from counting as a change, so a layout
            ' that is already correct produces no commit and no undo entry. Hidden marks that were
            ' kept for a corner are made visible here.
            If Math.Abs(mark.LeftMm - targetLeftMm(pointer)) > 0.0001R OrElse Math.Abs(mark.TopMm - targetTopMm(pointer)) > 0.0001R OrElse Not mark.IsVisible Then
                mark.LeftMm = targetLeftMm(pointer)
                mark.TopMm = targetTopMm(pointer)
                mark.IsVisible = True
                changed = True
            End If
        Next

        ' Creations and moves are committed together under one undo label, and only if something
        ' changed.
        If changed Then
            CommitLayoutChangeAndRefreshPageInPlace("Auto-align Registration Marks for printer")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the first free "Mark_" name, numbering from 1 with at least three digits, with case
    ''' ignored. For example, if "Mark_001" and "mark_002" exist, the result is "Mark_003". Past
    ''' 999, the number simply grows, as in "Mark_1000". The caller must make sure RegistrationMarks
    ''' is not Nothing.
    ''' </summary>
    Private Shared Function NextUniqueRegistrationMarkName(layout As OMRTemplateLayoutDefinition) As String
        Dim index As Integer = 1
        Do
            Dim candidate As String = "Mark_" & index.ToString("000", CultureInfo.InvariantCulture)
            Dim exists As Boolean = False
            For Each e As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
                If e IsNot Nothing AndAlso String.Equals(e.Name, candidate, StringComparison.OrdinalIgnoreCase) Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then Return candidate
            index += 1
        Loop
    End Function

#End Region

#Region "Runtime measurement ruler WebView2 bridge"

    Public ReadOnly Property RuntimeMeasurementRulerMode() As Integer
        Get
            Return _runtimeMeasurementRulerMode
        End Get
    End Property

    ''' <summary>
    ''' The mode is clamped into 0..2, so 5 becomes 2 and −1 becomes 0. Both hooks are ensured
    ''' before the ruler is applied, so that the page's state replies and later navigations are
    ''' handled.
    ''' </summary>
    Public Sub SetRuntimeMeasurementRulerMode(ByVal mode As Integer)
        Dim normalized As Integer = Math.Max(0, Math.Min(2, mode))
        _runtimeMeasurementRulerMode = normalized
        EnsureRuntimeMeasurementRulerNavigationHook()
        EnsureRuntimeMeasurementRulerWebMessageHook()
        ApplyRuntimeMeasurementRulerToDocument()
    End Sub

    ''' <summary>
    ''' The navigation hook and the host Disposed hook are attached together under one flag, which
    ''' is what lets RuntimeMeasurementRuler_HostDisposed detach them again.
    ''' </summary>
    Private Sub EnsureRuntimeMeasurementRulerNavigationHook()
        If _runtimeMeasurementRulerNavigationHookInstalled Then Return
        If _webView Is Nothing OrElse _webView.IsDisposed Then Return

        AddHandler _webView.NavigationCompleted, AddressOf RuntimeMeasurementRuler_WebViewNavigationCompleted
        AddHandler Me.Disposed, AddressOf RuntimeMeasurementRuler_HostDisposed
        _runtimeMeasurementRulerNavigationHookInstalled = True
    End Sub

    Private Sub EnsureRuntimeMeasurementRulerWebMessageHook()
        If _runtimeMeasurementRulerWebMessageHookInstalled Then Return
        ' The message hook needs a ready WebView with a core object. Until then, this returns
        ' quietly and is retried after the next successful navigation.
        If Not IsWebViewReady OrElse _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then Return

        AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf RuntimeMeasurementRuler_WebMessageReceived
        _runtimeMeasurementRulerWebMessageHookInstalled = True
    End Sub

    Private Sub RuntimeMeasurementRuler_WebViewNavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs)
        ' Failed navigations are skipped; the ruler is reapplied only to documents that loaded.
        If e IsNot Nothing AndAlso e.IsSuccess Then
            EnsureRuntimeMeasurementRulerWebMessageHook()
            ApplyRuntimeMeasurementRulerToDocument()
        End If
    End Sub

    Private Sub RuntimeMeasurementRuler_WebMessageReceived(ByVal sender As Object, ByVal e As CoreWebView2WebMessageReceivedEventArgs)
        If e Is Nothing Then Return

        Dim message As String
        Try
            ' Non-string messages, such as the JSON objects handled by the snap bridge, make
            ' TryGetWebMessageAsString throw. They are dropped here, since this handler accepts
            ' only its own plain-string format.
            message = e.TryGetWebMessageAsString()
        Catch
            Return
        End Try

        If String.IsNullOrWhiteSpace(message) OrElse Not message.StartsWith("omr-ruler-state|", StringComparison.Ordinal) Then Return
        ' The expected form is "omr-ruler-state|length|thickness|flipped|x|y", using
        ' invariant-culture numbers. Any wrong field count, parse failure or non-finite value
        ' discards the whole message, so the stored ruler state is never half-updated.
        Dim parts As String() = message.Split("|"c)
        Dim lengthMm As Double
        Dim thicknessMm As Double
        Dim ticksFlipped As Integer
        Dim xMm As Double
        Dim yMm As Double
        If parts.Length = 6 AndAlso
           Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, lengthMm) AndAlso
           Double.TryParse(parts(2), NumberStyles.Float, CultureInfo.InvariantCulture, thicknessMm) AndAlso
           Integer.TryParse(parts(3), NumberStyles.Integer, CultureInfo.InvariantCulture, ticksFlipped) AndAlso
           Double.TryParse(parts(4), NumberStyles.Float, CultureInfo.InvariantCulture, xMm) AndAlso
           Double.TryParse(parts(5), NumberStyles.Float, CultureInfo.InvariantCulture, yMm) AndAlso
           Not Double.IsNaN(lengthMm) AndAlso Not Double.IsInfinity(lengthMm) AndAlso
           Not Double.IsNaN(thicknessMm) AndAlso Not Double.IsInfinity(thicknessMm) AndAlso
           Not Double.IsNaN(xMm) AndAlso Not Double.IsInfinity(xMm) AndAlso
           Not Double.IsNaN(yMm) AndAlso Not Double.IsInfinity(yMm) Then
            ' The values are clamped to the sheet: length up to 297 mm, x within 0..210 mm and y
            ' within 0..297 mm. For example, "omr-ruler-state|400|12|1|−5|40" stores length 297, x
            ' 0, y 40, and flipped ticks. Any nonzero flip value counts as flipped.
            _runtimeMeasurementRulerLengthMillimeters = Math.Max(RuntimeMeasurementRulerMinimumLengthMillimeters, Math.Min(297R, lengthMm))
            _runtimeMeasurementRulerThicknessMillimeters = Math.Max(RuntimeMeasurementRulerMinimumThicknessMillimeters, Math.Min(RuntimeMeasurementRulerMaximumThicknessMillimeters, thicknessMm))
            _runtimeMeasurementRulerTicksFlipped = ticksFlipped <> 0
            _runtimeMeasurementRulerXMillimeters = Math.Max(0R, Math.Min(210R, xMm))
            _runtimeMeasurementRulerYMillimeters = Math.Max(0R, Math.Min(297R, yMm))
        End If
    End Sub

    ''' <summary>
    ''' Handlers are removed only where their target still exists, and the Disposed handler removes
    ''' itself. Resetting both flags afterwards lets the Ensure methods attach again if they are
    ''' ever called.
    ''' </summary>
    Private Sub RuntimeMeasurementRuler_HostDisposed(ByVal sender As Object, ByVal e As EventArgs)
        If _runtimeMeasurementRulerNavigationHookInstalled AndAlso _webView IsNot Nothing AndAlso Not _webView.IsDisposed Then
            RemoveHandler _webView.NavigationCompleted, AddressOf RuntimeMeasurementRuler_WebViewNavigationCompleted
        End If
        If _runtimeMeasurementRulerWebMessageHookInstalled AndAlso _webView IsNot Nothing AndAlso Not _webView.IsDisposed AndAlso _webView.CoreWebView2 IsNot Nothing Then
            RemoveHandler _webView.CoreWebView2.WebMessageReceived, AddressOf RuntimeMeasurementRuler_WebMessageReceived
        End If
        RemoveHandler Me.Disposed, AddressOf RuntimeMeasurementRuler_HostDisposed
        _runtimeMeasurementRulerNavigationHookInstalled = False
        _runtimeMeasurementRulerWebMessageHookInstalled = False
    End Sub

#End Region

End Class
