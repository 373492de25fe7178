' Holds the state of an OMR page designer hosted in a WebView2 control, along with its
' bubble-highlighter support and Question Bank score linking. Bubble highlights are circle shapes
' added to the current layout's Shapes list and marked by an id prefix. Each change is committed
' through CommitLayoutChangeAndRefreshPageInPlace with a short description. Host event handlers
' are attached once each, guarded by Installed flags. Layout changes are queued back onto the
' control's message loop before the browser state is reapplied. Two linking routines stamp
' Question Bank question ids and part numbers onto highlight shapes: one works from the rows of an
' inserted bubble grid, the other from an automation JSON payload.
Imports System.Globalization
Imports System.Text.Json

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Compared case-insensitively with _runtimeDesignerToolName to decide whether the highlighter
    ''' is the active runtime tool.
    ''' </summary>
    Private Const BubbleHighlighterToolName As String = "BubbleHighlighter"
    ''' <summary>
    ''' Name prefix followed by a running number, for example BubbleHighlight_007.
    ''' CreateNextManualBubbleHighlightName scans names with this prefix to pick the next number.
    ''' </summary>
    Private Const BubbleHighlightNamePrefix As String = "BubbleHighlight_"
    ''' <summary>
    ''' Id prefix that marks a shape as a highlight. It differs from the name prefix only in case,
    ''' and every comparison here is OrdinalIgnoreCase.
    ''' </summary>
    Private Const BubbleHighlightIdPrefix As String = "bubblehighlight_"
    ''' <summary>
    ''' Fallback diameter, used when the requested diameter is NaN or infinite.
    ''' </summary>
    Private Const BubbleHighlightDefaultDiameterMm As Double = 3.0R
    ''' <summary>
    ''' Upper bound applied by ClampBubbleHighlightDiameter. A request of 45 mm becomes 30 mm.
    ''' </summary>
    Private Const BubbleHighlightMaximumDiameterMm As Double = 30.0R
    Private Const BubbleHighlightWheelStepMm As Double = 0.2R
    ''' <summary>
    ''' Border width and opacity are written onto every new highlight shape by
    ''' CreatePersistentManualBubbleHighlight.
    ''' </summary>
    Private Const BubbleHighlightBorderWidthMm As Double = 0.12R
    Private Const BubbleHighlightOpacityPercent As Integer = 100

    ''' <summary>
    ''' Stored on shapes as ARGB integers through ToArgb, so they round-trip through the layout as
    ''' plain numbers.
    ''' </summary>
    Private Shared ReadOnly BubbleHighlightFillColor As Color = Color.FromArgb(226, 139, 239)
    Private Shared ReadOnly BubbleHighlightBorderColor As Color = Color.FromArgb(176, 79, 194)

    Private _bubbleHighlighterCursorCss As String
    Private _bubbleHighlighterDiameterMm As Double
    ''' <summary>
    ''' These Installed flags let EnsureBubbleHighlighterHostHandlers attach each handler at most
    ''' once, so repeated calls never make one event fire a handler twice.
    ''' </summary>
    Private _bubbleHighlighterMessageHandlerInstalled As Boolean
    Private _bubbleHighlighterReadyHandlerInstalled As Boolean
    Private _bubbleHighlighterNavigationHandlerInstalled As Boolean
    Private _bubbleHighlighterLayoutHandlerInstalled As Boolean
    Private _bubbleHighlighterActivationPending As Boolean
    Private _bubbleHighlighterStateEpoch As Integer
    Private _pendingBubbleGridPreset As OMRBubbleGridPreset

    Private Const QuestionBankAnswerHtmlMimeType As String = "application/x-omr-question-bank-html"
    Private Const QuestionBankAnswerSnapshotPixelWidth As Integer = 680

    Public Event RuntimeDesignerBubbleGridEditRequested As EventHandler(Of OMRDesignerBubbleGridEditRequestedEventArgs)

    ''' <summary> 
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents PanelPageViewport As System.Windows.Forms.Panel

    Private Const OMREYE_RuntimeStyleId As String = "__omrEyedropperRuntimeStyle"
    Private _omrEyedropperModeEnabled As Boolean
    Private _omrEyedropperBridgeInstalled As Boolean

    Private _viewportFocusModeEnabled As Boolean
    Private _viewportFocusCursorDataUri As String
    Private ReadOnly _viewportFocusHistory As New Stack(Of OMRViewportFocusSnapshot)()
    Private _viewportFocusAnchorDocumentX As Double
    Private _viewportFocusAnchorDocumentY As Double

    Private Const MeasurementRulerThickness As Integer = 24

    Private _measurementShowHorizontalRuler As Boolean
    Private _measurementShowVerticalRuler As Boolean
    Private _measurementShowMouseCrosshair As Boolean
    Private _measurementXAxisColor As Color
    Private _measurementYAxisColor As Color

    Private _measurementNavigationHooked As Boolean
    Private _measurementViewportResizeHooked As Boolean
    Private _measurementOriginalViewportPadding As System.Windows.Forms.Padding
    Private _measurementOriginalViewportPaddingCaptured As Boolean
    Private _measurementHorizontalRuler As MeasurementRulerControl
    Private _measurementVerticalRuler As MeasurementRulerControl
    Private _measurementRulerCorner As Panel
    Private _measurementViewportLayout As TableLayoutPanel
    Private _measurementWebViewHost As Panel

    Private _runtimeMeasurementToolMode As OMRMeasurementToolMode
    Private _runtimeMeasurementShowHorizontalCenter As Boolean
    Private _runtimeMeasurementShowVerticalCenter As Boolean
    Private _runtimeMeasurementDisplayMode As OMRMeasurementDisplayMode
    Private _runtimeMeasurementColor As Color
    Private _runtimeMeasurementToolsNavigationHooked As Boolean

    Private _runtimeObjectSnapEnabled As Boolean
    Private _runtimeObjectSnapMode As OMRObjectSnapMode
    Private _runtimeObjectSnapModifierActive As Boolean
    Private _runtimeObjectSnapMessageHooked As Boolean
    Private _runtimeObjectSnapNavigationHooked As Boolean

    Public Event RuntimeObjectSnapStateChanged As EventHandler(Of OMRObjectSnapStateChangedEventArgs)

    ''' <summary>
    ''' Ruler sizes in millimetres: the defaults for a new ruler and the smallest length and
    ''' thickness allowed.
    ''' </summary>
    Private Const RuntimeMeasurementRulerDefaultLengthMillimeters As Double = 150.0R
    Private Const RuntimeMeasurementRulerDefaultThicknessMillimeters As Double = 12.0R
    Private Const RuntimeMeasurementRulerMinimumLengthMillimeters As Double = 30.0R
    Private Const RuntimeMeasurementRulerMinimumThicknessMillimeters As Double = 6.0R

    Private _runtimeMeasurementRulerMode As Integer
    Private _runtimeMeasurementRulerLengthMillimeters As Double
    Private _runtimeMeasurementRulerThicknessMillimeters As Double
    Private _runtimeMeasurementRulerTicksFlipped As Boolean
    Private _runtimeMeasurementRulerXMillimeters As Double
    Private _runtimeMeasurementRulerYMillimeters As Double
    Private _runtimeMeasurementRulerNavigationHookInstalled As Boolean
    Private _runtimeMeasurementRulerWebMessageHookInstalled As Boolean

    Private _viewportScenePanOpenHandCursorDataUri As String
    Private _viewportScenePanClosedHandCursorDataUri As String
    Private _viewportScenePanHandMessageHooked As Boolean
    Private _viewportScenePanHandNavigationHooked As Boolean
    Private _viewportScenePanLastClosedState As Boolean

    Public Event ViewportScenePanHandStateChanged As EventHandler(Of OMRScenePanHandStateChangedEventArgs)

    Private Const OMRSEL_RuntimeStyleElementId As String = "__omrSelectionAppearanceRuntimeStyle"

    Private _omrselNavigationHookInstalled As Boolean

    Private _pendingSmartFieldAnswerSheetText As String

    Private _pendingTableTemplate As OMRTableLayoutItem

    Private _pendingTableRowMatchBubbleGridId As String

    Public Event RuntimeDesignerTableEditRequested As EventHandler(Of OMRDesignerTableEditRequestedEventArgs)

    Private Const OMRTN_OverlayElementId As String = "__omrTemplateThumbnailCaptureOverlay"
    Private Const OMRTN_MaxThumbnailWidth As Integer = 420
    Private Const OMRTN_MaxThumbnailHeight As Integer = 420

    Private Const TemporaryZoomBarAutoHideMilliseconds As Integer = 5000

    Private TemporaryZoomBarAutoHideTimer As System.Windows.Forms.Timer
    Private TemporaryZoomBarHooksInstalled As Boolean
    Private TemporaryZoomBarPinnedVisible As Boolean

    Public Event TemporaryZoomBarVisibilityChanged As EventHandler

    Private _pendingRichTextBlock As OMRTextLayoutItem

    Private _richTextBlockEditPending As Boolean

    Private Const MaximumUndoRedoHistorySteps As Integer = 100

    Private Const PageInheritanceIdentitySalt As String = "|OMR-PAGE-2-INHERITED-COPY|"

    ''' <summary>
    ''' Zoom runs from 20 to 300 percent in steps of 5, which gives 57 distinct step values: (300 -
    ''' 20) / 5 + 1.
    ''' </summary>
    Private Const MinimumZoomPercent As Integer = 20
    Private Const DefaultZoomPercent As Integer = 100
    Private Const MaximumZoomPercent As Integer = 300
    Private Const ZoomStepPercent As Integer = 5
    Private Const ZoomBarHeight As Integer = 28
    Private Const FitPageResizeDelayMilliseconds As Integer = 160
    Private Const FitPageSafetyPixels As Integer = 8

    Private ReadOnly _pageSurface As OMRPageSurface
    Private _webView As OMRDesignerWebView2
    Private _zoomBarPanel As Panel
    Private _zoomSlider As OMRZoomSlider
    Private _zoomToolTip As ToolTip
    Private _fitPageResizeTimer As System.Windows.Forms.Timer

    Private _designTimePlaceholder As Label

    Private _areRuntimeControlsInitialized As Boolean

    Private _isWebViewReady As Boolean

    Private _pendingDocumentReload As Boolean

    Private _webViewInitializationTask As Task

    Private _runtimeInitializationQueued As Boolean

    Private _runtimeLifecycleHostForm As Form

    Private _runtimeLifecycleHooksInstalled As Boolean

    Private _isControlDisposing As Boolean

    Private _isApplyingAutomaticZoom As Boolean

    ''' <summary>
    ''' Starts at the default so a saved zoom value exists before the user ever picks one.
    ''' </summary>
    Private _savedZoomPercent As Integer = DefaultZoomPercent

    Private _hasUserSelectedZoom As Boolean

    Private _isFitPageCalculationRunning As Boolean

    Private _preserveZoomOnNextNavigation As Boolean

    Private _hasCompletedInitialDocumentNavigation As Boolean

    Private _runtimeDesignerToolName As String

    Private _runtimeResizeToolEnabled As Boolean

    Private _runtimeMoveToolEnabled As Boolean

    Private _runtimeMoveCursorFreeDataUri As String

    Private _runtimeMoveCursorHorizontalDataUri As String

    Private _runtimeMoveCursorVerticalDataUri As String

    Private _runtimeSelectCursorDataUri As String

    Private _runtimeMultiSelectCursorDataUri As String

    Private _selectedRuntimeDesignerObjectId As String

    Private _selectedRuntimeBubbleGeometryValid As Boolean
    Private _selectedRuntimeBubbleLeftMm As Double
    Private _selectedRuntimeBubbleTopMm As Double
    Private _selectedRuntimeBubbleWidthMm As Double
    Private _selectedRuntimeBubbleHeightMm As Double
    Private _selectedRuntimeBubbleObjectId As String
    Private _selectedRuntimeBubbleGridId As String
    Private _selectedRuntimeBubbleIndex As Integer
    Private _selectedRuntimeBubbleName As String
    Private _deferPersistentPinkCorrectionRefresh As Boolean
    Private _pendingPersistentPinkCorrectionRefresh As Boolean

    Private _runtimeDesignerMultiSelectionPrimaryObjectId As String

    ''' <summary>
    ''' Case-insensitive, so ids that differ only by letter case count as one selected object.
    ''' </summary>
    Private ReadOnly _runtimeDesignerMultiSelectedObjectIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _undoHistory As New List(Of OMRDesignerHistoryEntry)()
    Private ReadOnly _redoHistory As New List(Of OMRDesignerHistoryEntry)()
    Private _lastCommittedLayoutJson As String
    Private _lastCommittedSelectedObjectId As String
    Private _historyLayoutInstance As OMRTemplateLayoutDefinition

    Private _isApplyingUndoRedoSnapshot As Boolean

    Private _isPageInheritanceEnabled As Boolean
    ''' <summary>
    ''' Uses ordinal, case-sensitive keys, unlike the multi-selection set above.
    ''' </summary>
    Private ReadOnly _pageInheritanceBaselineBySourceId As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly _pageInheritanceLinkedSourceIds As New HashSet(Of String)(StringComparer.Ordinal)
    Private _isSynchronizingPageInheritance As Boolean

    Private Const RuntimeDesignerPasteOffsetMm As Double = 3.0R

    Private _lastFrameInsertUtc As Date
    Private _lastStandardRegistrationMarksInsertUtc As Date
    Private _lastBubbleGridInsertUtc As Date
    Private _pendingImageDataBase64 As String
    Private _pendingImageFileName As String
    Private _pendingImagePixelWidth As Integer
    Private _pendingImagePixelHeight As Integer
    Private _lastImageToolPreparedUtc As Date

    Public Event WebViewReady As EventHandler
    Public Event RuntimeDocumentNavigationCompleted As EventHandler
    Public Event RuntimeDesignerLayoutCommitting As EventHandler
    Public Event RuntimeDesignerHistoryCommitting As EventHandler
    Public Event RuntimeDesignerCreationToolCompleted As EventHandler
    Public Event RuntimeDesignerLineToolCompleted As EventHandler
    Public Event RuntimeDesignerObjectSelected As EventHandler(Of OMRDesignerObjectSelectionChangedEventArgs)
    Public Event RuntimeDesignerMultiSelectionChanged As EventHandler(Of OMRDesignerMultiSelectionChangedEventArgs)
    Public Event RuntimeDesignerObjectContextMenuRequested As EventHandler(Of OMRDesignerObjectSelectionChangedEventArgs)
    Public Event RuntimeDesignerSelectionCleared As EventHandler
    Public Event RuntimeMoveAxisChanged As EventHandler(Of OMRRuntimeMoveAxisChangedEventArgs)
    Public Event RuntimeResizeAxisChanged As EventHandler(Of OMRRuntimeResizeAxisChangedEventArgs)
    Public Event UndoRedoHistoryChanged As EventHandler
    Public Event PageInheritanceStateChanged As EventHandler

    Private _classicClipboardNavigationHooked As Boolean
    Private _classicClipboardWebMessageHooked As Boolean
    Private _classicRuntimeContextPointValid As Boolean
    Private _classicRuntimeContextPointXmm As Double
    Private _classicRuntimeContextPointYmm As Double

    Public Event RuntimeDesignerBlankContextMenuRequested As EventHandler
    Public Event RuntimeDesignerCanvasLeftPointerDown As EventHandler

    Private _viewportScenePanModeEnabled As Boolean

    Private _viewportScrollbarsVisible As Boolean

    Private _viewportPageGridVisible As Boolean
    Private _viewportPageGridOpacityPercent As Integer = 35

    Private _viewportNavigationBridgeHooked As Boolean

    Private ReadOnly _viewportButtonPanQueueSync As New Object()
    Private _viewportButtonPanPendingDeltaX As Integer
    Private _viewportButtonPanPendingDeltaY As Integer
    Private _viewportButtonPanDispatchActive As Boolean

    Public Event ViewportNavigationVisualStateChanged As EventHandler

    Private Shared ReadOnly ZoomSliderSize As New Size(126, 22)
    Private Shared ReadOnly ViewportBackgroundColor As Color = Color.FromArgb(196, 196, 196)
    Private Shared ReadOnly ZoomBarBackgroundColor As Color = Color.FromArgb(184, 184, 184)
    Private Shared ReadOnly ZoomTrackColor As Color = Color.FromArgb(145, 145, 145)
    Private Shared ReadOnly ZoomHandleColor As Color = Color.FromArgb(72, 176, 248)
    Private Shared ReadOnly ZoomHandleBorderColor As Color = Color.FromArgb(0, 56, 120)
    Private Shared ReadOnly ZoomTextColor As Color = Color.FromArgb(70, 70, 70)

    ''' <summary>
    ''' Shared fields belong to the type, not an instance. A copy made in one designer control can
    ''' therefore be pasted into any other instance in the same process.
    ''' </summary>
    Private Shared _runtimeDesignerObjectClipboard As RuntimeDesignerClipboardPayload = Nothing
    Private Shared _runtimeDesignerObjectClipboardBatch As List(Of RuntimeDesignerClipboardPayload) = Nothing
    Private Shared _runtimeDesignerClipboardPasteSequence As Integer = 0

    ''' <summary>
    ''' Installs the host handlers. If the web view is already ready, it also pushes the browser
    ''' state at once with the highlighter marked inactive. Before readiness, only the handlers are
    ''' installed.
    ''' </summary>
    Public Sub InitializeBubbleHighlighterSupport()
        EnsureBubbleHighlighterHostHandlers()
        If IsWebViewReady Then
            ApplyBubbleHighlighterBrowserStateAsync(False)
        End If
    End Sub

    ''' <summary>
    ''' True only when the current runtime tool name matches the highlighter name, ignoring case. A
    ''' Nothing tool name gives False.
    ''' </summary>
    Public ReadOnly Property IsBubbleHighlighterToolActive As Boolean
        Get
            Return String.Equals(_runtimeDesignerToolName, BubbleHighlighterToolName, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Recognises a highlight by its Id prefix only; a null shape or a blank Id gives False. The
    ''' linking methods below also accept a matching Name prefix, so a shape named
    ''' BubbleHighlight_001 with another Id passes there but not here.
    ''' </summary>
    Public Shared Function IsBubbleHighlightShape(shapeItem As OMRShapeLayoutItem) As Boolean
        Return shapeItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(shapeItem.Id) AndAlso shapeItem.Id.StartsWith(BubbleHighlightIdPrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Each of the four subscriptions is added once. The ready, navigation and layout subscriptions
    ''' do not depend on the browser being ready, but the web-message one does.
    ''' </summary>
    Private Sub EnsureBubbleHighlighterHostHandlers()

        If Not _bubbleHighlighterReadyHandlerInstalled Then
            AddHandler WebViewReady, AddressOf BubbleHighlighter_WebViewReady
            _bubbleHighlighterReadyHandlerInstalled = True
        End If

        ' CoreWebView2 exists only after the web view is initialised. If this call comes earlier,
        ' the flag stays False and a later call can still install the message handler.
        If Not _bubbleHighlighterMessageHandlerInstalled AndAlso IsWebViewReady AndAlso _webView IsNot Nothing AndAlso _webView.CoreWebView2 IsNot Nothing Then
            AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf BubbleHighlighter_WebMessageReceived
            _bubbleHighlighterMessageHandlerInstalled = True
        End If

        If Not _bubbleHighlighterNavigationHandlerInstalled AndAlso _webView IsNot Nothing Then
            AddHandler _webView.NavigationCompleted, AddressOf BubbleHighlighter_NavigationCompleted
            _bubbleHighlighterNavigationHandlerInstalled = True
        End If

        If Not _bubbleHighlighterLayoutHandlerInstalled AndAlso _pageSurface IsNot Nothing Then
            AddHandler _pageSurface.LayoutChanged, AddressOf BubbleHighlighter_LayoutChanged
            _bubbleHighlighterLayoutHandlerInstalled = True
        End If

    End Sub

    ''' <summary>
    ''' Posts the browser update with BeginInvoke, which returns at once; the update runs later on
    ''' the control's message loop. A window handle is required for BeginInvoke, hence the
    ''' IsHandleCreated check.
    ''' </summary>
    Private Sub BubbleHighlighter_LayoutChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        ' The handle can be destroyed between the check and the post; the two caught exceptions
        ' cover that race, and the update is simply dropped.
        Try
            BeginInvoke(CType(
                Sub()
                    ' Checked again because the control may be disposed between posting the
                    ' delegate and running it.
                    If IsDisposed Then
                        Return
                    End If

                    ' Passes the current tool state, so the browser shows highlighter behaviour
                    ' only while that tool is selected.
                    ApplyBubbleHighlighterBrowserStateAsync(IsBubbleHighlighterToolActive)
                End Sub,
                MethodInvoker))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Shows a diagnostic dialog with the selected bubble's left, top, width and height in
    ''' millimetres, or a warning when the bubble cannot be resolved.
    ''' </summary>
    Private Sub ShowSelectedBubbleGeometryMessage(bubbleId As String)
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse String.IsNullOrWhiteSpace(bubbleId) Then
            MessageBox.Show(
                FindForm(),
                OMRMessageBoxText.T("M119", "The selected bubble could not be found."),
                OMRMessageBoxText.T("M120", "Bubble Diagnostics"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Return
        End If

        ' Rebuilt before the lookup so the search by id runs against the bubble hierarchy as it
        ' stands now.
        _pageSurface.RebuildPersistentBubbleObjectHierarchy()

        Dim bubble = FindPersistentBubbleObjectById(_pageSurface.CurrentLayout, bubbleId)
        Dim leftMm As Double
        Dim topMm As Double
        Dim widthMm As Double
        Dim heightMm As Double
        ' A missing bubble and unreadable bounds produce the same warning, which includes the id
        ' that was asked for.
        If bubble Is Nothing OrElse Not TryGetPersistentBubbleBounds(bubble, leftMm, topMm, widthMm, heightMm) Then
            MessageBox.Show(
                FindForm(),
                OMRMessageBoxText.F("M121",
                    "Could not read the selected bubble coordinates and dimensions.\nID: {0}",
                    bubbleId),
                OMRMessageBoxText.T("M120", "Bubble Diagnostics"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Return
        End If

        ' Up to twelve decimals, with trailing zeros dropped and invariant culture. For example,
        ' 12.500 prints as 12.5 and 3.0 prints as 3, whatever the user's locale.
        Dim numberFormat As String = "0.############"
        Dim message = OMRMessageBoxText.F("M164",
            "Left: {0} mm" & vbLf &
            "Top: {1} mm" & vbLf &
            "Width: {2} mm" & vbLf &
            "Height: {3} mm",
            leftMm.ToString(numberFormat, CultureInfo.InvariantCulture),
            topMm.ToString(numberFormat, CultureInfo.InvariantCulture),
            widthMm.ToString(numberFormat, CultureInfo.InvariantCulture),
            heightMm.ToString(numberFormat, CultureInfo.InvariantCulture))

        MessageBox.Show(
            FindForm(),
            message,
            OMRMessageBoxText.T("M122", "Selected Bubble Coordinates and Dimensions"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Adds a filled circle centred on the given point. For a centre of (50, 80) mm and a diameter
    ''' of 4, it gets left 48, top 78, width and height 4, and corner radius 2.
    ''' </summary>
    Private Sub CreatePersistentManualBubbleHighlight(centerXmm As Double, centerYmm As Double, diameterMm As Double)
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return
        End If

        Dim layout = _pageSurface.CurrentLayout
        ' The Shapes list may be Nothing on a fresh layout; it is created here so the Add below
        ' cannot fail.
        If layout.Shapes Is Nothing Then
            layout.Shapes = New List(Of OMRShapeLayoutItem)()
        End If

        ' Clamped before left and top are computed, so the circle stays centred on the requested
        ' point even when the size is limited. A 50 mm request becomes 30 mm, with left = centerX
        ' - 15.
        Dim safeDiameter = ClampBubbleHighlightDiameter(diameterMm)
        Dim shape As New OMRShapeLayoutItem() With {
            .Id = BubbleHighlightIdPrefix & Guid.NewGuid().ToString("N"),
            .Name = CreateNextManualBubbleHighlightName(layout),
            .ShapeType = OMRShapeType.Circle,
            .LeftMm = centerXmm - (safeDiameter / 2.0R),
            .TopMm = centerYmm - (safeDiameter / 2.0R),
            .WidthMm = safeDiameter,
            .HeightMm = safeDiameter,
            .BorderColorArgb = BubbleHighlightBorderColor.ToArgb(),
            .BorderWidthMm = BubbleHighlightBorderWidthMm,
            .BorderStyle = OMRLineStyle.Solid,
            .FillEnabled = True,
            .FillColorArgb = BubbleHighlightFillColor.ToArgb(),
            .CornerRadiusMm = safeDiameter / 2.0R,
            .Opacity = BubbleHighlightOpacityPercent,
            .IsVisible = True,
            .IsLocked = False,
            .ZIndex = GetNextPersistentShapeZIndex(layout)
        }

        ' The shape is added to the live layout first; the commit then records the change and
        ' refreshes the page in place.
        layout.Shapes.Add(shape)
        CommitLayoutChangeAndRefreshPageInPlace("Add bubble highlight")
    End Sub

    ''' <summary>
    ''' NaN or infinity falls back to the default diameter. Any other value is pulled into the range
    ''' from the minimum constant to 30 mm.
    ''' </summary>
    Private Shared Function ClampBubbleHighlightDiameter(value As Double) As Double
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Return BubbleHighlightDefaultDiameterMm
        End If

        Return Math.Max(BubbleHighlightMinimumDiameterMm, Math.Min(BubbleHighlightMaximumDiameterMm, value))
    End Function

    ''' <summary>
    ''' Finds the highest numeric suffix among names that start with the prefix (case-insensitive)
    ''' and returns that number plus one, padded to three digits. For example, BubbleHighlight_002
    ''' and BubbleHighlight_017 give BubbleHighlight_018.
    ''' </summary>
    Private Shared Function CreateNextManualBubbleHighlightName(layout As OMRTemplateLayoutDefinition) As String
        Dim maxNumber = 0

        If layout IsNot Nothing AndAlso layout.Shapes IsNot Nothing Then
            For Each shape In layout.Shapes
                If shape Is Nothing OrElse String.IsNullOrWhiteSpace(shape.Name) OrElse Not shape.Name.StartsWith(BubbleHighlightNamePrefix, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim parsed As Integer
                ' Suffixes that are not numbers are ignored. Gaps are never reused.
                ' NumberStyles.Integer accepts a sign, so a suffix of -5 parses but cannot raise
                ' the maximum above zero.
                If Integer.TryParse(shape.Name.Substring(BubbleHighlightNamePrefix.Length), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
                    maxNumber = Math.Max(maxNumber, parsed)
                End If
            Next
        End If

        ' With no matching names, or a Nothing layout, the result is BubbleHighlight_001. The
        ' "000" format pads but never truncates, so after 999 comes BubbleHighlight_1000.
        Return BubbleHighlightNamePrefix & (maxNumber + 1).ToString("000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the property's string value, or an empty string when the property is missing or not
    ''' a string, so callers cannot tell absent from empty. TryGetProperty throws if root is not a
    ''' JSON object.
    ''' </summary>
    Private Shared Function ReadBubbleHighlighterJsonString(
        root As JsonElement,
        propertyName As String) As String

        Dim child As JsonElement
        If root.TryGetProperty(propertyName, child) AndAlso child.ValueKind = JsonValueKind.String Then
            Return If(child.GetString(), String.Empty)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the numeric value, or 0 when the property is missing, not a number, or not
    ''' representable as a Double, so callers cannot tell absent from zero.
    ''' </summary>
    Private Shared Function ReadBubbleHighlighterJsonDouble(
        root As JsonElement,
        propertyName As String) As Double

        Dim child As JsonElement
        Dim value As Double
        If root.TryGetProperty(propertyName, child) AndAlso
           child.ValueKind = JsonValueKind.Number AndAlso
           child.TryGetDouble(value) Then
            Return value
        End If

        Return 0.0R
    End Function

    ''' <summary>
    ''' Maps each inserted row of a bubble grid to a Question Bank part number. It then stamps the
    ''' question id and that part number onto every highlight shape whose correction source bubble
    ''' lies in those rows.
    ''' </summary>
    Private Sub LinkQuestionBankScoreRows(
        questionData As QuestionBankRepository.QuestionEditData,
        grid As OMRBubbleGridLayoutItem,
        firstLogicalRow As Integer,
        insertedRows As Integer)

        If questionData Is Nothing OrElse questionData.QuestionId <= 0 OrElse
           grid Is Nothing OrElse grid.BubbleItems Is Nothing OrElse
           _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse
           _pageSurface.CurrentLayout.Shapes Is Nothing Then
            Return
        End If

        Dim answerSheetParts = GetQuestionBankAnswerSheetParts(questionData)
        Dim bubbleIdToPartNumber As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each bubble In grid.BubbleItems
            If bubble Is Nothing Then Continue For

            ' Converts the physical row to a 1-based logical row. Top-to-bottom gives PhysicalRow
            ' + 1. Otherwise rows count from the bottom: with RowCount 5, physical row 0 is
            ' logical row 5 and physical row 4 is logical row 1.
            Dim sourceRow = If(grid.VerticalDirection = OMRBubbleVerticalDirection.TopToBottom,
                               bubble.PhysicalRow + 1,
                               grid.RowCount - bubble.PhysicalRow)
            ' Offset into the inserted block. With firstLogicalRow 3 and insertedRows 2, logical
            ' rows 3 and 4 become 0 and 1; every other row is skipped.
            Dim insertedRow = sourceRow - firstLogicalRow
            If insertedRow < 0 OrElse insertedRow >= insertedRows Then Continue For

            ' Defaults to the row position plus one. When the answer sheet has an entry at that
            ' position, its own PartNumber is used instead.
            Dim partNumber = insertedRow + 1
            If insertedRow < answerSheetParts.Count Then
                partNumber = answerSheetParts(insertedRow).PartNumber
            End If

            Dim bubbleId = If(bubble.Id, String.Empty).Trim()
            ' Only non-empty, trimmed ids with positive part numbers are kept. A repeated bubble
            ' id keeps the part number of the last bubble seen.
            If bubbleId.Length > 0 AndAlso partNumber > 0 Then
                bubbleIdToPartNumber(bubbleId) = partNumber
            End If
        Next

        Dim changed = False
        For Each shape In _pageSurface.CurrentLayout.Shapes
            If shape Is Nothing Then Continue For
            Dim sourceBubbleId = If(shape.BubbleCorrectionSourceBubbleId, String.Empty).Trim()
            Dim partNumber = 0
            ' A shape with no source bubble id looks up an empty key. No empty key is ever stored,
            ' so such shapes are skipped.
            If Not bubbleIdToPartNumber.TryGetValue(sourceBubbleId, partNumber) Then Continue For
            ' A shape qualifies as a highlight here by either its Id prefix or its Name prefix.
            If Not (shape.Id IsNot Nothing AndAlso shape.Id.StartsWith(BubbleHighlightIdPrefix, StringComparison.OrdinalIgnoreCase)) AndAlso
               Not (shape.Name IsNot Nothing AndAlso shape.Name.StartsWith(BubbleHighlightNamePrefix, StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If

            ' Written without comparing to the old values, so any matching shape triggers a commit
            ' even when nothing actually changes.
            shape.AnswerMapBankQuestionId = questionData.QuestionId
            shape.AnswerMapParagraphNumber = partNumber
            changed = True
        Next

        If changed Then
            CommitLayoutChangeAndRefreshPageInPlace("Link automated grading rows to Question Bank scores")
        End If
    End Sub

    ''' <summary>
    ''' Expects an object whose bankLinks array holds entries such as
    ''' {"bubbleId":"b1","questionId":12,"partNumber":2}. Highlight shapes whose correction source
    ''' bubble matches an entry receive that question id and part number.
    ''' </summary>
    Public Sub LinkQuestionBankScoreRowsFromAutomation(root As JsonElement)
        Dim linksElement As JsonElement
        If root.ValueKind <> JsonValueKind.Object OrElse
           Not root.TryGetProperty("bankLinks", linksElement) OrElse
           linksElement.ValueKind <> JsonValueKind.Array OrElse
           _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse
           _pageSurface.CurrentLayout.Shapes Is Nothing Then
            Return
        End If

        Dim links As New Dictionary(Of String, Tuple(Of Long, Integer))(StringComparer.OrdinalIgnoreCase)
        For Each item In linksElement.EnumerateArray()
            If item.ValueKind <> JsonValueKind.Object Then Continue For
            Dim bubbleIdElement As JsonElement
            Dim questionIdElement As JsonElement
            Dim partElement As JsonElement
            ' Entries missing any of the three properties, or with a non-string bubbleId, are
            ' skipped silently rather than failing the whole payload.
            If Not item.TryGetProperty("bubbleId", bubbleIdElement) OrElse
               Not item.TryGetProperty("questionId", questionIdElement) OrElse
               Not item.TryGetProperty("partNumber", partElement) OrElse
               bubbleIdElement.ValueKind <> JsonValueKind.String Then Continue For

            Dim bubbleId = If(bubbleIdElement.GetString(), String.Empty).Trim()
            Dim questionId As Long
            Dim partNumber As Integer
            ' A blank id, or a questionId or partNumber that is not a positive integer, also drops
            ' the entry.
            If bubbleId.Length = 0 OrElse
               Not questionIdElement.TryGetInt64(questionId) OrElse
               questionId <= 0 OrElse
               Not partElement.TryGetInt32(partNumber) OrElse
               partNumber <= 0 Then Continue For
            ' Keys are case-insensitive, and when a bubble id repeats, the later entry overwrites
            ' the earlier one.
            links(bubbleId) = Tuple.Create(questionId, partNumber)
        Next

        Dim changed = False
        For Each shape In _pageSurface.CurrentLayout.Shapes
            If shape Is Nothing Then Continue For
            Dim sourceBubbleId = (If(shape.BubbleCorrectionSourceBubbleId, String.Empty)).Trim()
            Dim item As Tuple(Of Long, Integer) = Nothing
            If Not links.TryGetValue(sourceBubbleId, item) Then Continue For
            If Not (shape.Id IsNot Nothing AndAlso shape.Id.StartsWith(BubbleHighlightIdPrefix, StringComparison.OrdinalIgnoreCase)) AndAlso
               Not (shape.Name IsNot Nothing AndAlso shape.Name.StartsWith(BubbleHighlightNamePrefix, StringComparison.OrdinalIgnoreCase)) Then Continue For
            ' Only differing values are written, so sending an already applied payload again
            ' causes no commit.
            If shape.AnswerMapBankQuestionId <> item.Item1 OrElse shape.AnswerMapParagraphNumber <> item.Item2 Then
                shape.AnswerMapBankQuestionId = item.Item1
                shape.AnswerMapParagraphNumber = item.Item2
                changed = True
            End If
        Next

        If changed Then
            CommitLayoutChangeAndRefreshPageInPlace("Link question-paper automation to Question Bank scores")
        End If
    End Sub

    ''' <summary>
    ''' Builds a key of the form OMRQB:&lt;group&gt;:&lt;questionId&gt;. For example, group
    ''' "answers" and question 42 give OMRQB:answers:42. A Nothing group becomes "question", a
    ''' Nothing questionData gives id 0, and a blank group string is kept as is.
    ''' </summary>
    Private Shared Function BuildQuestionBankAnswerSheetSnapshotIdentity(
        questionData As QuestionBankRepository.QuestionEditData,
        visualGroupKey As String) As String

        Dim questionId = If(questionData Is Nothing, 0, questionData.QuestionId)
        Return "OMRQB:" & If(visualGroupKey, "question") & ":" & questionId.ToString(CultureInfo.InvariantCulture)
    End Function

End Class
