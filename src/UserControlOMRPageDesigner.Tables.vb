' Manages runtime table objects on the page designer and the look of the browser-side selection
' frame. A pending template is stored by ArmTableForDrawing and consumed by the next "create"
' message, which places a new table and clears the pending state. Table messages from the web
' view, table designer edits and layer edit requests all find tables in _pageSurface.CurrentLayout
' and record the choice in _selectedRuntimeDesignerObjectId. Layout changes go through
' CommitLayoutChangeAndRefreshPageInPlace before selection events are raised. The generated script
' restyles the selection frame, and bubble grids are scored for row matching.
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Builds one self-invoking script with settingsJson spliced in as a JavaScript object literal,
    ''' so the text must be valid JSON. Window flags make the listeners, the observer and the
    ''' animation-frame loop install only once per page. Later injections only replace the stored
    ''' config and apply it again.
    ''' </summary>
    Private Shared Function BuildSelectionAppearanceJavaScript(settingsJson As String) As String
        ' The capacity is only a starting size; the builder grows if the script is longer.
        Dim script As New StringBuilder(12288)
        script.AppendLine("(() => {")
        script.Append("const cfg = ")
        script.Append(settingsJson)
        script.AppendLine(";")
        ' The config is stored on window so that handlers installed by an earlier injection read
        ' the newest settings instead of the cfg captured in their own closure.
        script.AppendLine("window.__omrSelectionAppearanceConfig = cfg;")
        script.AppendLine("// Starts manipulator handles at a comfortable medium screen size without changing persisted settings.")
        ' Runs once per page. A missing, invalid or default 1.0 scale becomes 1.25, while a scale
        ' already set to another value, such as 1.5, is left alone.
        script.AppendLine("if (!window.__omrSelectionAppearanceInitialHandleScaleApplied) {")
        script.AppendLine("  const currentHandleScale = Number(window.__omrRuntimeManipulatorHandleScale);")
        script.AppendLine("  if (!Number.isFinite(currentHandleScale) || currentHandleScale <= 0 || Math.abs(currentHandleScale - 1.0) < 0.0001) {")
        script.AppendLine("    window.__omrRuntimeManipulatorHandleScale = 1.25;")
        script.AppendLine("  }")
        script.AppendLine("  window.__omrSelectionAppearanceInitialHandleScaleApplied = true;")
        script.AppendLine("}")
        script.AppendLine("const styleId = '__omrSelectionAppearanceRuntimeStyle';")
        script.AppendLine("let style = document.getElementById(styleId);")
        script.AppendLine("if (!style) {")
        script.AppendLine("  style = document.createElement('style');")
        script.AppendLine("  style.id = styleId;")
        script.AppendLine("  (document.head || document.documentElement).appendChild(style);")
        script.AppendLine("}")
        ' Setting textContent replaces the rule on each injection, so only one style element
        ' exists. The keyframe shifts the dash offset by 26px per cycle, which makes the dashes
        ' appear to march.
        script.AppendLine("style.textContent = '@keyframes omrSelectionMarch{to{stroke-dashoffset:-26px;}}';")
        ' The >>> 0 step turns a signed 32-bit ARGB value into an unsigned one, and the alpha byte
        ' is dropped. Example: -16776961 becomes 0xFF0000FF, which gives rgb(0,0,255). A
        ' non-numeric value gives black.
        script.AppendLine("function colorFromArgb(argb) {")
        script.AppendLine("  let n = Number(argb); if (!Number.isFinite(n)) { n = 0; }")
        script.AppendLine("  n = n >>> 0;")
        script.AppendLine("  const r = (n >>> 16) & 255;")
        script.AppendLine("  const g = (n >>> 8) & 255;")
        script.AppendLine("  const b = n & 255;")
        script.AppendLine("  return 'rgb(' + r + ',' + g + ',' + b + ')';")
        script.AppendLine("}")
        ' Style 0 gives a solid line, 2 a short dot pattern and 3 a dash-dot pattern. Any other
        ' value, including 1 or a missing value, gives an 8px/5px dash.
        script.AppendLine("function dashPattern(styleValue) {")
        script.AppendLine("  switch (Number(styleValue)) {")
        script.AppendLine("    case 0: return 'none';")
        script.AppendLine("    case 2: return '2px 4px';")
        script.AppendLine("    case 3: return '9px 4px 2px 4px';")
        script.AppendLine("    default: return '8px 5px';")
        script.AppendLine("  }")
        script.AppendLine("}")
        ' The SVG that owns the selection frame is preferred; the selectors are fallbacks when no
        ' frame exists.
        script.AppendLine("function currentSvg() {")
        script.AppendLine("  const frame = document.getElementById('__omrRuntimeDesignerSelectionFrame');")
        script.AppendLine("  if (frame && frame.ownerSVGElement) { return frame.ownerSVGElement; }")
        script.AppendLine("  return document.querySelector('svg.omr-page') || document.querySelector('.omr-page svg') || document.querySelector('svg');")
        script.AppendLine("}")
        ' Halos are found by their stroke attribute. applyNow writes only style properties, so the
        ' attribute stays the same and the same elements are still found as halos on later passes.
        script.AppendLine("function isHalo(element) {")
        script.AppendLine("  if (!element) { return false; }")
        script.AppendLine("  const stroke = String(element.getAttribute('stroke') || '').toLowerCase();")
        script.AppendLine("  return stroke === '#ffffff' || stroke === 'white' || stroke === 'rgb(255,255,255)';")
        script.AppendLine("}")
        ' Returns false and changes nothing when no selection frame is in the document; otherwise
        ' it restyles the frame strokes and handles and returns true.
        script.AppendLine("function applyNow() {")
        script.AppendLine("  const c = window.__omrSelectionAppearanceConfig || cfg;")
        script.AppendLine("  const frame = document.getElementById('__omrRuntimeDesignerSelectionFrame');")
        script.AppendLine("  if (!frame) { return false; }")
        script.AppendLine("  const svg = frame.ownerSVGElement || currentSvg();")
        script.AppendLine("  const borderColor = colorFromArgb(c.BorderColorArgb);")
        script.AppendLine("  const handleFill = colorFromArgb(c.HandleFillColorArgb);")
        script.AppendLine("  const handleBorder = colorFromArgb(c.HandleBorderColorArgb);")
        ' The || fallback treats 0 like a missing value, so a width of 0 becomes 2px. Values below
        ' 0.5 are raised to 0.5.
        script.AppendLine("  const width = Math.max(0.5, Number(c.BorderWidthPx) || 2);")
        ' The percent is turned into a 0.1–1 fraction, so 40 gives 0.4 and 0 or a missing value
        ' gives full opacity.
        script.AppendLine("  const opacity = Math.max(0.1, Math.min(1, (Number(c.BorderOpacityPercent) || 100) / 100));")
        script.AppendLine("  const dash = dashPattern(c.BorderStyle);")
        script.AppendLine("  const moving = !!c.MovableSelectionBorder;")
        script.AppendLine("  const speed = Math.max(1, Math.min(10, Number(c.AnimationSpeed) || 5));")
        ' Faster settings give shorter cycles: speed 5 gives 0.80s, speed 10 gives 0.25s and speed
        ' 1 gives 1.24s.
        script.AppendLine("  const duration = Math.max(0.16, 1.35 - (speed * 0.11));")
        ' Only rect and line elements with a real stroke are restyled; unstroked shapes inside the
        ' frame keep their look.
        script.AppendLine("  const strokeElements = Array.from(frame.querySelectorAll('rect,line')).filter(el => {")
        script.AppendLine("    const stroke = String(el.getAttribute('stroke') || '').toLowerCase();")
        script.AppendLine("    return stroke && stroke !== 'none';")
        script.AppendLine("  });")
        script.AppendLine("  for (const el of strokeElements) {")
        ' A non-scaling stroke keeps the border width in screen pixels however far the SVG is
        ' zoomed.
        script.AppendLine("    el.setAttribute('vector-effect','non-scaling-stroke');")
        script.AppendLine("    el.style.strokeLinecap = (Number(c.BorderStyle) === 2) ? 'round' : 'butt';")
        script.AppendLine("    if (isHalo(el)) {")
        script.AppendLine("      el.style.stroke = '#ffffff';")
        ' The halo is drawn 2px wider than the border, solid and still, with opacity capped at
        ' 0.95, so it shows as a pale outline around the colored dashes.
        script.AppendLine("      el.style.strokeWidth = (width + 2.0) + 'px';")
        script.AppendLine("      el.style.strokeOpacity = String(Math.min(0.95, opacity));")
        script.AppendLine("      el.style.strokeDasharray = 'none';")
        script.AppendLine("      el.style.animation = 'none';")
        script.AppendLine("    } else {")
        script.AppendLine("      el.style.stroke = borderColor;")
        script.AppendLine("      el.style.strokeWidth = width + 'px';")
        script.AppendLine("      el.style.strokeOpacity = String(opacity);")
        script.AppendLine("      el.style.strokeDasharray = dash;")
        ' Animation is used only for a dashed border; a solid or still border also has its dash
        ' offset reset, so it does not stay at a shifted position.
        script.AppendLine("      if (moving && dash !== 'none') {")
        script.AppendLine("        el.style.animation = 'omrSelectionMarch ' + duration + 's linear infinite';")
        script.AppendLine("      } else {")
        script.AppendLine("        el.style.animation = 'none';")
        script.AppendLine("        el.style.strokeDashoffset = '0px';")
        script.AppendLine("      }")
        script.AppendLine("    }")
        script.AppendLine("  }")
        ' Handle radii are in SVG user units, so screen pixels are converted with the viewBox to
        ' rendered width ratio. Example: a viewBox width of 210 drawn at 840px gives 0.25; an 8px
        ' handle with scale 1.25 then gets radius 4 × 0.25 × 1.25 = 1.25 units, which is 5 screen
        ' pixels.
        script.AppendLine("  let userUnitsPerPixel = 1;")
        script.AppendLine("  if (svg && svg.viewBox && svg.viewBox.baseVal) {")
        script.AppendLine("    const vb = svg.viewBox.baseVal;")
        script.AppendLine("    const rect = svg.getBoundingClientRect();")
        script.AppendLine("    if (vb && vb.width > 0 && rect.width > 0) { userUnitsPerPixel = vb.width / rect.width; }")
        script.AppendLine("  }")
        script.AppendLine("  const requestedHandleSize = Math.max(4, Math.min(24, Number(c.HandleSizePx) || 8));")
        script.AppendLine("  const runtimeHandleScale = Math.max(0.55, Math.min(2.75, Number(window.__omrRuntimeManipulatorHandleScale) || 1.0));")
        script.AppendLine("  const handleRadius = Math.max(0.05, (requestedHandleSize / 2) * userUnitsPerPixel * runtimeHandleScale);")
        script.AppendLine("  const handleStroke = Math.max(0.5, Math.min(6, Number(c.HandleBorderWidthPx) || 2));")
        ' Only an explicit ShowHandles false hides the handles; a missing flag shows them. The
        ' base radius is recorded so the hover enlargement can return to it.
        script.AppendLine("  for (const handle of frame.querySelectorAll('circle')) {")
        script.AppendLine("    handle.style.display = c.ShowHandles === false ? 'none' : '';")
        script.AppendLine("    handle.setAttribute('r', String(handleRadius));")
        script.AppendLine("    handle.setAttribute('data-omr-selection-base-radius', String(handleRadius));")
        script.AppendLine("    handle.style.fill = handleFill;")
        script.AppendLine("    handle.style.stroke = handleBorder;")
        script.AppendLine("    handle.style.strokeWidth = handleStroke + 'px';")
        script.AppendLine("    handle.style.filter = 'drop-shadow(0 0 1px rgba(0,0,0,0.65))';")
        script.AppendLine("    handle.setAttribute('vector-effect','non-scaling-stroke');")
        script.AppendLine("  }")
        script.AppendLine("  return true;")
        script.AppendLine("}")
        ' Exposing applyNow on window lets the host page apply the settings again on demand.
        script.AppendLine("window.__omrApplySelectionAppearance = applyNow;")
        ' Returns only a visible circle inside the selection frame that is marked as a runtime
        ' selection handle; any other pointer target gives null.
        script.AppendLine("function selectionHandleFromEvent(evt) {")
        script.AppendLine("  const target = evt && evt.target; if (!target || !target.closest) { return null; }")
        script.AppendLine("  const handle = target.closest('#__omrRuntimeDesignerSelectionFrame [data-runtime-selection-handle=true]');")
        script.AppendLine("  if (!handle || String(handle.tagName || '').toLowerCase() !== 'circle') { return null; }")
        script.AppendLine("  if (handle.style.display === 'none' || String(handle.getAttribute('opacity') || '') === '0') { return null; }")
        script.AppendLine("  return handle;")
        script.AppendLine("}")
        ' The stored base radius means repeated hovers do not compound: a base of 1.25 always
        ' grows to 1.475 and then returns to 1.25.
        script.AppendLine("function setSelectionHandleHoverSize(handle, isHovered) {")
        script.AppendLine("  if (!handle) { return; }")
        script.AppendLine("  let baseRadius = Number(handle.getAttribute('data-omr-selection-base-radius'));")
        script.AppendLine("  if (!Number.isFinite(baseRadius) || baseRadius <= 0) { baseRadius = Number(handle.getAttribute('r')); }")
        script.AppendLine("  if (!Number.isFinite(baseRadius) || baseRadius <= 0) { return; }")
        script.AppendLine("  handle.setAttribute('data-omr-selection-base-radius', String(baseRadius));")
        script.AppendLine("  handle.setAttribute('r', String(isHovered ? (baseRadius * 1.18) : baseRadius));")
        script.AppendLine("}")
        ' The listeners use capture (the true argument), so they run before handlers on the
        ' handles themselves. On pointerout, fill and stroke are also reset from the current
        ' config.
        script.AppendLine("if (!window.__omrSelectionAppearanceHandleHoverInstalled) {")
        script.AppendLine("  window.__omrSelectionAppearanceHandleHoverInstalled = true;")
        script.AppendLine("  document.addEventListener('pointerover', function(evt) {")
        script.AppendLine("    const handle = selectionHandleFromEvent(evt); if (!handle) { return; }")
        script.AppendLine("    setSelectionHandleHoverSize(handle, true);")
        script.AppendLine("  }, true);")
        script.AppendLine("  document.addEventListener('pointerout', function(evt) {")
        script.AppendLine("    const handle = selectionHandleFromEvent(evt); if (!handle) { return; }")
        script.AppendLine("    setSelectionHandleHoverSize(handle, false);")
        script.AppendLine("    const c = window.__omrSelectionAppearanceConfig || cfg;")
        script.AppendLine("    handle.style.fill = colorFromArgb(c.HandleFillColorArgb);")
        script.AppendLine("    handle.style.stroke = colorFromArgb(c.HandleBorderColorArgb);")
        script.AppendLine("  }, true);")
        script.AppendLine("}")
        ' Watches the whole document for added nodes. When the selection frame or a node holding
        ' it appears, styling is applied on the next animation frame, and the rest of that batch
        ' is skipped.
        script.AppendLine("if (!window.__omrSelectionAppearanceObserver) {")
        script.AppendLine("  window.__omrSelectionAppearanceObserver = new MutationObserver(function(mutations) {")
        script.AppendLine("    for (const mutation of mutations) {")
        script.AppendLine("      if (!mutation.addedNodes || mutation.addedNodes.length === 0) { continue; }")
        script.AppendLine("      for (const node of mutation.addedNodes) {")
        script.AppendLine("        if (!node || node.nodeType !== 1) { continue; }")
        script.AppendLine("        if (node.id === '__omrRuntimeDesignerSelectionFrame' || (node.querySelector && node.querySelector('#__omrRuntimeDesignerSelectionFrame'))) {")
        script.AppendLine("          requestAnimationFrame(applyNow); return;")
        script.AppendLine("        }")
        script.AppendLine("      }")
        script.AppendLine("    }")
        script.AppendLine("  });")
        script.AppendLine("  window.__omrSelectionAppearanceObserver.observe(document.documentElement || document.body, {childList:true, subtree:true});")
        script.AppendLine("}")
        ' Polls the rendered SVG width on each frame, rounded to hundredths, and applies the
        ' settings again when it changes, so handle radii follow zoom and resize. Errors are
        ' swallowed so the loop keeps running. While no SVG exists the width stays -1 and nothing
        ' is applied.
        script.AppendLine("if (!window.__omrSelectionAppearanceRafInstalled) {")
        script.AppendLine("  window.__omrSelectionAppearanceRafInstalled = true;")
        script.AppendLine("  window.__omrSelectionAppearanceLastSvgWidth = -1;")
        script.AppendLine("  const tick = function() {")
        script.AppendLine("    try {")
        script.AppendLine("      const svg = currentSvg();")
        script.AppendLine("      const widthNow = svg ? Math.round(svg.getBoundingClientRect().width * 100) / 100 : -1;")
        script.AppendLine("      if (widthNow !== window.__omrSelectionAppearanceLastSvgWidth) {")
        script.AppendLine("        window.__omrSelectionAppearanceLastSvgWidth = widthNow;")
        script.AppendLine("        applyNow();")
        script.AppendLine("      }")
        script.AppendLine("    } catch (ex) {}")
        script.AppendLine("    requestAnimationFrame(tick);")
        script.AppendLine("  };")
        script.AppendLine("  requestAnimationFrame(tick);")
        script.AppendLine("}")
        ' Applies the settings at once; the script returns true whether or not a frame existed.
        script.AppendLine("applyNow();")
        script.AppendLine("return true;")
        script.AppendLine("})();")
        Return script.ToString()
    End Function
#Region "Private state"

    ''' <summary>
    ''' Blank text is ignored, so any text armed earlier stays pending.
    ''' </summary>
    Public Sub ArmAnswerSheetSmartFieldDrawing(textToDraw As String)
        If Not String.IsNullOrWhiteSpace(textToDraw) Then _pendingSmartFieldAnswerSheetText = textToDraw
    End Sub

    ''' <summary>
    ''' Returns false when there is no page surface; otherwise the check is left to the print rules
    ''' for the current layout.
    ''' </summary>
    Friend Function HasRequiredStudentNameQrForPrinting() As Boolean
        Return _pageSurface IsNot Nothing AndAlso OMRStudentNameQrPrintRules.HasRequiredStudentNameQr(_pageSurface.CurrentLayout)
    End Function

    ''' <summary>
    ''' Unknown, locked or blank ids are ignored without error. Selection is raised before the edit
    ''' request, and the request carries a copy from CloneTableTemplate, so the designer works on
    ''' that copy until ApplyTableDesignerEdits writes it back.
    ''' </summary>
    Public Sub RequestTableDesignerEditFromLayers(objectId As String)
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return

        Dim tableItem = FindPersistentTableById(_pageSurface.CurrentLayout, objectId)
        If tableItem Is Nothing OrElse tableItem.IsLocked Then Return

        _selectedRuntimeDesignerObjectId = tableItem.Id
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(tableItem.Id, "Table"))
        RaiseEvent RuntimeDesignerTableEditRequested(Me, New OMRDesignerTableEditRequestedEventArgs(tableItem.Id, CloneTableTemplate(tableItem)))
    End Sub

    ''' <summary>
    ''' The stored template is consumed by the next "create" message. A null grid id is kept as an
    ''' empty string, so no row matching is used.
    ''' </summary>
    Public Sub ArmTableForDrawing(tableTemplate As OMRTableLayoutItem, Optional bubbleGridRowMatchId As String = Nothing)
        If tableTemplate Is Nothing Then Throw New ArgumentNullException(NameOf(tableTemplate))

        _pendingTableTemplate = CloneTableTemplate(tableTemplate)
        _pendingTableRowMatchBubbleGridId = If(bubbleGridRowMatchId, String.Empty).Trim()
    End Sub

    ''' <summary>
    ''' The coordinates are the requested table center in millimetres on a 210 × 297 mm page.
    ''' Example: a 60mm-wide table centered at x 200 gets left min(150, 170) = 150, so it stays on
    ''' the page.
    ''' </summary>
    Private Sub CreatePendingPersistentTableAt(requestedCenterXmm As Double, requestedCenterYmm As Double)
        If _pendingTableTemplate Is Nothing OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
        ' The table list is created on first use.
        If layout.Tables Is Nothing Then layout.Tables = New List(Of OMRTableLayoutItem)()

        Dim tableItem As OMRTableLayoutItem = CloneTableTemplate(_pendingTableTemplate)
        ' The "N" format gives 32 hex digits without hyphens.
        tableItem.Id = Guid.NewGuid().ToString("N")
        tableItem.Name = CreateNextPersistentTableName(layout)
        ' Size is clamped before position so the position limits use the final size.
        tableItem.WidthMm = Math.Max(2R, Math.Min(210R, tableItem.WidthMm))
        tableItem.HeightMm = Math.Max(2R, Math.Min(297R, tableItem.HeightMm))
        tableItem.LeftMm = Math.Max(0R, Math.Min(210R - tableItem.WidthMm, requestedCenterXmm - tableItem.WidthMm / 2R))

        Dim rowMatchGrid As OMRBubbleGridLayoutItem = Nothing
        If Not String.IsNullOrWhiteSpace(_pendingTableRowMatchBubbleGridId) Then
            rowMatchGrid = FindPersistentBubbleGridById(layout, _pendingTableRowMatchBubbleGridId)
        End If

        ' When row matching succeeds, only a horizontal table takes its vertical center from the
        ' click; otherwise the top stays as TryApplyTableRowMatchGeometry left it. With no grid,
        ' or when matching fails, the table is centered on the click.
        If rowMatchGrid IsNot Nothing AndAlso TryApplyTableRowMatchGeometry(tableItem, rowMatchGrid) Then
            If tableItem.Orientation = OMRTableOrientation.Horizontal Then
                tableItem.TopMm = Math.Max(0R, Math.Min(297R - tableItem.HeightMm, requestedCenterYmm - tableItem.HeightMm / 2R))
            End If
        Else
            tableItem.TopMm = Math.Max(0R, Math.Min(297R - tableItem.HeightMm, requestedCenterYmm - tableItem.HeightMm / 2R))
        End If
        ' The new table gets the next z-index, which puts it above the existing objects.
        tableItem.ZIndex = GetNextPersistentObjectZIndex(layout)
        tableItem.IsVisible = True
        layout.Tables.Add(tableItem)

        _selectedRuntimeDesignerObjectId = tableItem.Id
        ' Pending state is cleared before the commit, so a second "create" without arming again
        ' does nothing.
        _pendingTableTemplate = Nothing
        _pendingTableRowMatchBubbleGridId = String.Empty
        CommitLayoutChangeAndRefreshPageInPlace("Add table")
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(tableItem.Id, "Table"))
        CompleteRuntimeDesignerCreationTool()
    End Sub

    ''' <summary>
    ''' A plain substring test for the quoted key, not a parse; the token matches wherever it
    ''' appears in the text.
    ''' </summary>
    Private Function IsRuntimeDesignerTableMessage(jsonMessage As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(jsonMessage) AndAlso
               jsonMessage.Contains("""runtimeDesignerTable""")
    End Function

    ''' <summary>
    ''' Ids are compared without regard to case; the first match wins and null entries are skipped.
    ''' </summary>
    Private Shared Function FindPersistentTableById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRTableLayoutItem
        If layout Is Nothing OrElse layout.Tables Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing

        For Each tableItem In layout.Tables
            If tableItem IsNot Nothing AndAlso String.Equals(tableItem.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return tableItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' 'create' needs no objectId. 'edit-request' opens the table designer. Any other named event with an
    ''' objectId is treated as a selection. Only JsonException is caught, so other failures
    ''' propagate.
    ''' </summary>
    Private Sub HandleRuntimeDesignerTableMessage(jsonMessage As String)
        Try
            Using doc = JsonDocument.Parse(jsonMessage)
                Dim root = doc.RootElement
                Dim eventName = ReadJsonString(root, "eventName")
                If String.Equals(eventName, "create", StringComparison.OrdinalIgnoreCase) Then
                    CreatePendingPersistentTableAt(ReadJsonDouble(root, "x"), ReadJsonDouble(root, "y"))
                    Return
                End If

                Dim objectId = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then Return

                If String.Equals(eventName, "edit-request", StringComparison.OrdinalIgnoreCase) Then
                    RequestTableDesignerEditFromLayers(objectId)
                    Return
                End If

                ' "move-end" keeps the size and only moves the table; "geometry-end" also takes a
                ' new width and height. Both keep the table inside the page.
                If String.Equals(eventName, "move-end", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                    If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return
                    Dim tableItem = FindPersistentTableById(_pageSurface.CurrentLayout, objectId)
                    If tableItem Is Nothing Then Return

                    Dim oldLeft = tableItem.LeftMm
                    Dim oldTop = tableItem.TopMm
                    Dim oldWidth = tableItem.WidthMm
                    Dim oldHeight = tableItem.HeightMm
                    ' Size is clamped before left and top, so position limits use the new size.
                    ' Example: width 50 and left 180 give left 160.
                    If String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                        tableItem.WidthMm = Math.Max(2R, Math.Min(210R, ReadJsonDouble(root, "width")))
                        tableItem.HeightMm = Math.Max(2R, Math.Min(297R, ReadJsonDouble(root, "height")))
                    End If
                    tableItem.LeftMm = Math.Max(0R, Math.Min(210R - tableItem.WidthMm, ReadJsonDouble(root, "left")))
                    tableItem.TopMm = Math.Max(0R, Math.Min(297R - tableItem.HeightMm, ReadJsonDouble(root, "top")))
                    _selectedRuntimeDesignerObjectId = objectId
                    ' A commit and page refresh happen only if some edge moved by more than 0.0001
                    ' mm, so a drag that ends where it started changes nothing.
                    If Math.Abs(tableItem.LeftMm - oldLeft) > 0.0001 OrElse Math.Abs(tableItem.TopMm - oldTop) > 0.0001 OrElse
                       Math.Abs(tableItem.WidthMm - oldWidth) > 0.0001 OrElse Math.Abs(tableItem.HeightMm - oldHeight) > 0.0001 Then
                        CommitLayoutChangeAndRefreshPageInPlace("Move or resize table")
                    End If
                    Return
                End If

                ' Any other named event is treated as a selection of the given table.
                _selectedRuntimeDesignerObjectId = objectId
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Table"))
            End Using
        Catch ex As JsonException
            ' Invalid designer events are ignored to keep the canvas responsive.
        End Try
    End Sub

    ''' <summary>
    ''' Returns false for missing input, an unknown id or a locked table; otherwise it copies the
    ''' edited properties into the live table, commits and returns true.
    ''' </summary>
    Public Function ApplyTableDesignerEdits(objectId As String, editedTemplate As OMRTableLayoutItem, Optional bubbleGridRowMatchId As String = Nothing) As Boolean
        If editedTemplate Is Nothing OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return False
        End If

        Dim tableItem = FindPersistentTableById(_pageSurface.CurrentLayout, objectId)
        If tableItem Is Nothing OrElse tableItem.IsLocked Then Return False

        ' When the orientation changes, the edited size is taken within page limits and the table
        ' is moved back inside the page if needed.
        If tableItem.Orientation <> editedTemplate.Orientation Then
            tableItem.WidthMm = Math.Max(2R, Math.Min(210R, editedTemplate.WidthMm))
            tableItem.HeightMm = Math.Max(2R, Math.Min(297R, editedTemplate.HeightMm))
            tableItem.LeftMm = Math.Max(0R, Math.Min(210R - tableItem.WidthMm, tableItem.LeftMm))
            tableItem.TopMm = Math.Max(0R, Math.Min(297R - tableItem.HeightMm, tableItem.TopMm))
        Else
            ' With the same orientation the position stays fixed, and size is limited by the space
            ' left from it. Example: left 180 and an edited width of 50 give width 30.
            Dim maxWidth As Double = Math.Max(2R, 210R - tableItem.LeftMm)
            Dim maxHeight As Double = Math.Max(2R, 297R - tableItem.TopMm)
            tableItem.WidthMm = Math.Max(2R, Math.Min(maxWidth, editedTemplate.WidthMm))
            tableItem.HeightMm = Math.Max(2R, Math.Min(maxHeight, editedTemplate.HeightMm))
        End If
        ' Row and column counts are kept within 1 to 100.
        tableItem.RowCount = Math.Max(1, Math.Min(100, editedTemplate.RowCount))
        tableItem.ColumnCount = Math.Max(1, Math.Min(100, editedTemplate.ColumnCount))
        tableItem.Orientation = editedTemplate.Orientation
        tableItem.FillDirection = editedTemplate.FillDirection
        tableItem.HorizontalOrder = editedTemplate.HorizontalOrder
        ' A new list is made, so the table does not share the template's list object.
        tableItem.CellTexts = If(editedTemplate.CellTexts Is Nothing, New List(Of String)(), New List(Of String)(editedTemplate.CellTexts))
        tableItem.OuterLineWidthMm = Math.Max(0.05R, editedTemplate.OuterLineWidthMm)
        tableItem.InnerLineWidthMm = Math.Max(0.05R, editedTemplate.InnerLineWidthMm)
        tableItem.LineStyle = editedTemplate.LineStyle
        tableItem.LineColorArgb = editedTemplate.LineColorArgb
        tableItem.FillEnabled = editedTemplate.FillEnabled
        tableItem.FillColorArgb = editedTemplate.FillColorArgb
        ' A null font family falls back to Segoe UI; other values are taken as given.
        tableItem.FontFamily = If(editedTemplate.FontFamily, "Segoe UI")
        tableItem.FontSizePt = Math.Max(4R, editedTemplate.FontSizePt)
        tableItem.IsBold = editedTemplate.IsBold
        tableItem.IsItalic = editedTemplate.IsItalic
        tableItem.TextColorArgb = editedTemplate.TextColorArgb
        tableItem.TextDirection = editedTemplate.TextDirection
        tableItem.AutoFitText = editedTemplate.AutoFitText
        tableItem.HorizontalAlignment = editedTemplate.HorizontalAlignment
        tableItem.VerticalAlignment = editedTemplate.VerticalAlignment
        tableItem.CellPaddingMm = Math.Max(0R, editedTemplate.CellPaddingMm)
        ' Row matching runs last, so its geometry overrides the sizes set above. Its success
        ' result is not used, and the edit is committed either way.
        If Not String.IsNullOrWhiteSpace(bubbleGridRowMatchId) Then
            Dim rowMatchGrid = FindPersistentBubbleGridById(_pageSurface.CurrentLayout, bubbleGridRowMatchId)
            If rowMatchGrid IsNot Nothing Then TryApplyTableRowMatchGeometry(tableItem, rowMatchGrid)
        End If
        _selectedRuntimeDesignerObjectId = tableItem.Id
        CommitLayoutChangeAndRefreshPageInPlace("Edit table")
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(tableItem.Id, "Table"))
        Return True
    End Function

    ''' <summary>
    ''' Returns the visible source data Bubble Grids whose row layout can be used
    ''' to insert a Table with the same vertical answer gaps and answer orientation.
    ''' </summary>
    Public Function GetTableBubbleGridRowMatchOptions(Optional referenceTable As OMRTableLayoutItem = Nothing) As List(Of OMRTableBubbleGridRowMatchOption)
        ' An empty list is returned when there is no layout or no bubble grids.
        Dim results As New List(Of OMRTableBubbleGridRowMatchOption)()
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse _pageSurface.CurrentLayout.BubbleGrids Is Nothing Then Return results

        ' A preferred grid exists only when no reference table is given and the current selection
        ' is a bubble grid.
        Dim preferredGridId As String = String.Empty
        If referenceTable Is Nothing AndAlso Not String.IsNullOrWhiteSpace(_selectedRuntimeDesignerObjectId) Then
            Dim selectedGrid = FindPersistentBubbleGridById(_pageSurface.CurrentLayout, _selectedRuntimeDesignerObjectId)
            If selectedGrid IsNot Nothing Then preferredGridId = selectedGrid.Id
        End If

        For Each gridItem In _pageSurface.CurrentLayout.BubbleGrids
            If gridItem Is Nothing OrElse Not gridItem.IsVisible Then Continue For

            ' Split grids are still listed, but marked as not exact and given text that explains
            ' why.
            Dim exactCallout As Boolean = gridItem.SplitMode = OMRBubbleGridSplitMode.None
            ' Each answer row is a band one pitch tall, centered on the bubble centers; the pitch
            ' is never smaller than the bubble diameter. Example: top 50, diameter 4, spacing 6
            ' and 10 rows give band top 49 and height 60.
            Dim answerSpacing As Double = Math.Max(gridItem.BubbleDiameterMm, gridItem.VerticalCenterSpacingMm)
            Dim rowCount As Integer = Math.Max(1, gridItem.RowCount)
            Dim answerHeight As Double = rowCount * answerSpacing
            Dim answerTop As Double = gridItem.TopMm + gridItem.BubbleDiameterMm / 2R - answerSpacing / 2R
            ' The width and left use the same row count and pitch along the horizontal axis.
            Dim answerWidth As Double = rowCount * answerSpacing
            Dim answerLeft As Double = gridItem.LeftMm + gridItem.BubbleDiameterMm / 2R - answerSpacing / 2R
            Dim compatibilityText As String = If(exactCallout, "Exact question-center match available.", "Exact matching is disabled for split Bubble Grids. Disable Bubble Grid splitting first.")
            ' Lower scores sort first. The selected grid gets -1,000,000; with a reference table
            ' the score is the horizontal plus vertical distance between the centers. Otherwise
            ' every grid ties at 1,000,000 and is ordered by name.
            Dim score As Double = 1000000R
            If Not String.IsNullOrWhiteSpace(preferredGridId) AndAlso String.Equals(preferredGridId, gridItem.Id, StringComparison.OrdinalIgnoreCase) Then
                score = -1000000R
            ElseIf referenceTable IsNot Nothing Then
                Dim tableCenterX As Double = referenceTable.LeftMm + referenceTable.WidthMm / 2R
                Dim tableCenterY As Double = referenceTable.TopMm + referenceTable.HeightMm / 2R
                Dim gridWidthMm As Double = OMRPageSurface.GetBubbleGridWidthMillimeters(gridItem)
                Dim gridHeightMm As Double = OMRPageSurface.GetBubbleGridHeightMillimeters(gridItem)
                Dim gridCenterX As Double = gridItem.LeftMm + gridWidthMm / 2R
                Dim gridCenterY As Double = gridItem.TopMm + gridHeightMm / 2R
                score = Math.Abs(tableCenterX - gridCenterX) + Math.Abs(tableCenterY - gridCenterY)
            End If

            Dim displayName As String = If(String.IsNullOrWhiteSpace(gridItem.Name), "Bubble Grid", gridItem.Name)
            results.Add(New OMRTableBubbleGridRowMatchOption(gridItem.Id, displayName, rowCount, gridItem.AnswerOrientation, gridItem.HorizontalDirection, answerLeft, answerTop, answerWidth, answerHeight, exactCallout, compatibilityText, score))
        Next

        ' Ties on score are broken by display name, compared in the current culture and without
        ' regard to case.
        results.Sort(Function(leftOption, rightOption)
                         Dim scoreComparison = leftOption.SortScore.CompareTo(rightOption.SortScore)
                         If scoreComparison <> 0 Then Return scoreComparison
                         Return String.Compare(leftOption.DisplayName, rightOption.DisplayName, StringComparison.CurrentCultureIgnoreCase)
                     End Function)
        Return results
    End Function

#End Region

End Class
