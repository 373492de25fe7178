' Builds and injects JavaScript into the hosted WebView2 page for two runtime overlays, and relays
' page state back to the control. A measurement ruler is drawn as an SVG group on the page's SVG.
' It moves by dragging, resizes by Ctrl-dragging and flips its ticks on a Ctrl-click, and it
' reports its state to the host as a pipe-separated message when a drag ends. Scene-pan hand
' cursor data URIs are stored, and navigation and web-message handlers are attached once; incoming
' JSON messages raise ViewportScenePanHandStateChanged only when the closed state changes.
' Selection appearance settings are serialized to JSON and applied by script through BeginInvoke
' on load, when the WebView reports ready and after each successful navigation.
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl




    ''' <summary>
    ''' Runs only once the WebView is ready. The whole script is a self-invoking function whose
    ''' placeholders are filled from the control's ruler fields below, so every call rebuilds the
    ''' overlay from scratch, and mode 0 just removes it.
    ''' </summary>
    Private Sub ApplyRuntimeMeasurementRulerToDocument()
        If Not IsWebViewReady Then Exit Sub

        ' The ruler's web-message hook is ensured before the script runs, because the script posts
        ' its state to the host whenever a drag ends.
        EnsureRuntimeMeasurementRulerWebMessageHook()

        Dim js As New StringBuilder(24576)
        js.AppendLine("(function(){")
        ' Placeholders are replaced with invariant-culture literals after the text is built. Mode
        ' 1 lays the ruler horizontally, and any other nonzero mode lays it vertically.
        js.AppendLine("  const mode = __MODE__;")
        js.AppendLine("  let lengthMm = __LENGTH__;")
        js.AppendLine("  let thicknessMm = __THICKNESS__;")
        js.AppendLine("  let ticksFlipped = __FLIPPED__;")
        js.AppendLine("  const minLengthMm = __MIN_LENGTH__;")
        js.AppendLine("  const minThicknessMm = __MIN_THICKNESS__;")
        js.AppendLine("  const maxThicknessMm = __MAX_THICKNESS__;")
        js.AppendLine("  let svg = document.getElementById('omrSvg') || document.querySelector('svg');")
        js.AppendLine("  if (!svg) return;")
        js.AppendLine("")
        ' Any ruler from an earlier run is removed and the restore callback cleared first, so
        ' repeated calls never stack two overlays and mode 0 leaves no ruler on the page.
        js.AppendLine("  const old = document.getElementById('__omrRuntimeMeasurementRuler');")
        js.AppendLine("  if (old) old.remove();")
        js.AppendLine("  window.__omrRestoreRuntimeMeasurementRuler = null;")
        js.AppendLine("  if (mode === 0) return;")
        js.AppendLine("")
        js.AppendLine("  const ns = 'http://www.w3.org/2000/svg';")
        js.AppendLine("  const make = (name, attrs) => {")
        js.AppendLine("    const node = document.createElementNS(ns, name);")
        js.AppendLine("    Object.keys(attrs || {}).forEach(key => node.setAttribute(key, String(attrs[key])));")
        js.AppendLine("    return node;")
        js.AppendLine("  };")
        js.AppendLine("")
        ' The position is kept on window so it survives re-injection into the same page; the
        ' host-supplied X/Y only seed it when it is missing or not finite.
        js.AppendLine("  let pos = window.__omrRuntimeMeasurementRulerPosition;")
        js.AppendLine("  if (!pos || !Number.isFinite(pos.x) || !Number.isFinite(pos.y)) {")
        js.AppendLine("    pos = { x: __POSITION_X__, y: __POSITION_Y__ };")
        js.AppendLine("    window.__omrRuntimeMeasurementRulerPosition = pos;")
        js.AppendLine("  }")
        js.AppendLine("")
        ' With pointer-events set to all, the whole group, unfilled parts included, acts as the
        ' drag handle.
        js.AppendLine("  const group = make('g', {")
        js.AppendLine("    id: '__omrRuntimeMeasurementRuler',")
        js.AppendLine("    class: 'screen-only',")
        js.AppendLine("    'data-runtime-overlay': 'measurement-ruler',")
        js.AppendLine("    'pointer-events': 'all',")
        js.AppendLine("    cursor: 'move'")
        js.AppendLine("  });")
        js.AppendLine("")
        ' Page size in SVG units comes from the viewBox, falling back to 210 by 297 when there is
        ' no viewBox or a dimension is not positive.
        js.AppendLine("  const pageSize = () => {")
        js.AppendLine("    const vb = svg.viewBox && svg.viewBox.baseVal ? svg.viewBox.baseVal : null;")
        js.AppendLine("    return {")
        js.AppendLine("      width: vb && vb.width > 0 ? vb.width : 210,")
        js.AppendLine("      height: vb && vb.height > 0 ? vb.height : 297")
        js.AppendLine("    };")
        js.AppendLine("  };")
        js.AppendLine("")
        ' Length runs along x in mode 1 and along y otherwise; thickness takes the other axis.
        js.AppendLine("  const bodyWidth = () => mode === 1 ? lengthMm : thicknessMm;")
        js.AppendLine("  const bodyHeight = () => mode === 1 ? thicknessMm : lengthMm;")
        js.AppendLine("")
        ' Keeps the body inside the page. With page width 210, length 150 in mode 1 and pos.x 100,
        ' x becomes min(100, 60) = 60. A body wider than the page pins x to 0.
        js.AppendLine("  const clampPosition = () => {")
        js.AppendLine("    const page = pageSize();")
        js.AppendLine("    pos.x = Math.max(0, Math.min(pos.x, Math.max(0, page.width - bodyWidth())));")
        js.AppendLine("    pos.y = Math.max(0, Math.min(pos.y, Math.max(0, page.height - bodyHeight())));")
        js.AppendLine("  };")
        js.AppendLine("")
        js.AppendLine("  const setTransform = () => {")
        js.AppendLine("    group.setAttribute('transform', `translate(${pos.x} ${pos.y})`);")
        js.AppendLine("  };")
        js.AppendLine("")
        ' Reports length, thickness, the flip flag as 1 or 0, and the position, each number to
        ' four decimals, joined by pipes; a failing postMessage is swallowed.
        js.AppendLine("  const sendState = () => {")
        js.AppendLine("    try {")
        js.AppendLine("      if (window.chrome && window.chrome.webview) {")
        js.AppendLine("        window.chrome.webview.postMessage('omr-ruler-state|' +")
        js.AppendLine("          lengthMm.toFixed(4) + '|' + thicknessMm.toFixed(4) + '|' + (ticksFlipped ? '1' : '0') + '|' + pos.x.toFixed(4) + '|' + pos.y.toFixed(4));")
        js.AppendLine("      }")
        js.AppendLine("    } catch (_) {}")
        js.AppendLine("  };")
        js.AppendLine("")
        ' Redraws from scratch because length, thickness and the flip flag can all change during a
        ' resize drag.
        js.AppendLine("  const renderRuler = () => {")
        js.AppendLine("    while (group.firstChild) group.removeChild(group.firstChild);")
        js.AppendLine("")
        js.AppendLine("    const body = make('rect', {")
        js.AppendLine("      x: 0,")
        js.AppendLine("      y: 0,")
        js.AppendLine("      width: bodyWidth(),")
        js.AppendLine("      height: bodyHeight(),")
        js.AppendLine("      rx: 1.1,")
        js.AppendLine("      ry: 1.1,")
        js.AppendLine("      fill: '#fff0a6',")
        js.AppendLine("      'fill-opacity': '0.94',")
        js.AppendLine("      stroke: '#8a6500',")
        js.AppendLine("      'stroke-width': '0.35',")
        js.AppendLine("      'vector-effect': 'non-scaling-stroke'")
        js.AppendLine("    });")
        js.AppendLine("    group.appendChild(body);")
        js.AppendLine("")
        ' One tick per whole millimetre from 0 to floor(length). A length of 30.7 gives ticks 0 to
        ' 30, long at 0, 10, 20 and 30, medium at 5, 15 and 25, and short elsewhere.
        js.AppendLine("    for (let i = 0; i <= Math.floor(lengthMm); i += 1) {")
        js.AppendLine("      const isMajor = (i % 10) === 0;")
        js.AppendLine("      const isMedium = !isMajor && (i % 5) === 0;")
        js.AppendLine("      const tickSize = isMajor ? 5.2 : (isMedium ? 3.7 : 2.2);")
        js.AppendLine("")
        js.AppendLine("      if (mode === 1) {")
        ' Unflipped ticks grow up from the bottom edge of the thickness; flipped ticks hang down
        ' from the top edge.
        js.AppendLine("        const y1 = ticksFlipped ? 0 : thicknessMm - tickSize;")
        js.AppendLine("        const y2 = ticksFlipped ? tickSize : thicknessMm;")
        js.AppendLine("        group.appendChild(make('line', {")
        js.AppendLine("          x1: i,")
        js.AppendLine("          y1: y1,")
        js.AppendLine("          x2: i,")
        js.AppendLine("          y2: y2,")
        js.AppendLine("          stroke: '#2e2e2e',")
        js.AppendLine("          'stroke-width': isMajor ? 0.30 : 0.18,")
        js.AppendLine("          'vector-effect': 'non-scaling-stroke'")
        js.AppendLine("        }));")
        js.AppendLine("")
        js.AppendLine("        if (isMajor) {")
        js.AppendLine("          const label = make('text', {")
        ' The zero label is moved inward and start-anchored so it does not spill past the left end
        ' of the body.
        js.AppendLine("            x: i === 0 ? 1.1 : i,")
        js.AppendLine("            y: ticksFlipped ? Math.max(6.4, thicknessMm - 1.2) : 4.7,")
        js.AppendLine("            fill: '#202020',")
        js.AppendLine("            'font-family': 'Segoe UI, Arial, sans-serif',")
        js.AppendLine("            'font-size': '2.25',")
        js.AppendLine("            'font-weight': '600',")
        js.AppendLine("            'text-anchor': i === 0 ? 'start' : 'middle',")
        js.AppendLine("            'pointer-events': 'none'")
        js.AppendLine("          });")
        js.AppendLine("          label.textContent = String(i);")
        js.AppendLine("          group.appendChild(label);")
        js.AppendLine("        }")
        js.AppendLine("      } else {")
        ' Vertical mode mirrors the horizontal case: unflipped ticks grow from the right edge and
        ' flipped ticks from the left edge.
        js.AppendLine("        const x1 = ticksFlipped ? 0 : thicknessMm - tickSize;")
        js.AppendLine("        const x2 = ticksFlipped ? tickSize : thicknessMm;")
        js.AppendLine("        group.appendChild(make('line', {")
        js.AppendLine("          x1: x1,")
        js.AppendLine("          y1: i,")
        js.AppendLine("          x2: x2,")
        js.AppendLine("          y2: i,")
        js.AppendLine("          stroke: '#2e2e2e',")
        js.AppendLine("          'stroke-width': isMajor ? 0.30 : 0.18,")
        js.AppendLine("          'vector-effect': 'non-scaling-stroke'")
        js.AppendLine("        }));")
        js.AppendLine("")
        js.AppendLine("        if (isMajor) {")
        js.AppendLine("          const label = make('text', {")
        ' Labels sit on the side opposite the ticks. When flipped, x is floored at 6.0, so a 6 mm
        ' thick ruler gives max(6, 5) = 6.
        js.AppendLine("            x: ticksFlipped ? Math.max(6.0, thicknessMm - 1.0) : 1.0,")
        js.AppendLine("            y: i === 0 ? 2.6 : i + 0.8,")
        js.AppendLine("            fill: '#202020',")
        js.AppendLine("            'font-family': 'Segoe UI, Arial, sans-serif',")
        js.AppendLine("            'font-size': '2.15',")
        js.AppendLine("            'font-weight': '600',")
        js.AppendLine("            'text-anchor': ticksFlipped ? 'end' : 'start',")
        js.AppendLine("            'pointer-events': 'none'")
        js.AppendLine("          });")
        js.AppendLine("          label.textContent = String(i);")
        js.AppendLine("          group.appendChild(label);")
        js.AppendLine("        }")
        js.AppendLine("      }")
        js.AppendLine("    }")
        js.AppendLine("")
        ' The unit label goes at the far end of the length (the right end in mode 1, the bottom
        ' end otherwise) and is placed by the same flip rule as the labels.
        js.AppendLine("    const unit = make('text', {")
        js.AppendLine("      x: mode === 1 ? lengthMm - 1.0 : (ticksFlipped ? Math.max(5.0, thicknessMm - 1.0) : 1.0),")
        js.AppendLine("      y: mode === 1 ? (ticksFlipped ? Math.max(7.8, thicknessMm - 3.0) : 8.2) : lengthMm - 2.0,")
        js.AppendLine("      fill: '#5e4700',")
        js.AppendLine("      'font-family': 'Segoe UI, Arial, sans-serif',")
        js.AppendLine("      'font-size': '2.0',")
        js.AppendLine("      'font-weight': '700',")
        js.AppendLine("      'text-anchor': mode === 1 ? 'end' : (ticksFlipped ? 'end' : 'start'),")
        js.AppendLine("      'pointer-events': 'none'")
        js.AppendLine("    });")
        js.AppendLine("    unit.textContent = 'mm';")
        js.AppendLine("    group.appendChild(unit);")
        js.AppendLine("  };")
        js.AppendLine("")
        ' Converts client pixels to SVG user units through the inverse screen transform, so drag
        ' deltas are in the ruler's own units. With no transform it returns the origin.
        js.AppendLine("  const clientToSvg = (clientX, clientY) => {")
        js.AppendLine("    const point = svg.createSVGPoint();")
        js.AppendLine("    point.x = clientX;")
        js.AppendLine("    point.y = clientY;")
        js.AppendLine("    const matrix = svg.getScreenCTM();")
        js.AppendLine("    if (!matrix) return { x: 0, y: 0 };")
        js.AppendLine("    const result = point.matrixTransform(matrix.inverse());")
        js.AppendLine("    return { x: result.x, y: result.y };")
        js.AppendLine("  };")
        js.AppendLine("")
        ' Limits length and thickness to the space between the current position and the page edge,
        ' with floors of 10 and 4; the configured minimums give way to those caps. For example, in
        ' mode 1 with width 210, pos.x 205 leaves 5, so maxLength is 10, minLength is min(30, 10)
        ' = 10, and any length becomes 10.
        js.AppendLine("  const clampResizedDimensions = () => {")
        js.AppendLine("    const page = pageSize();")
        js.AppendLine("    const availableLength = mode === 1 ? page.width - pos.x : page.height - pos.y;")
        js.AppendLine("    const availableThickness = mode === 1 ? page.height - pos.y : page.width - pos.x;")
        js.AppendLine("    const maxLength = Math.max(10, availableLength);")
        js.AppendLine("    const minLength = Math.min(minLengthMm, maxLength);")
        js.AppendLine("    const maxThickness = Math.max(4, Math.min(maxThicknessMm, availableThickness));")
        js.AppendLine("    const minThickness = Math.min(minThicknessMm, maxThickness);")
        js.AppendLine("    lengthMm = Math.max(minLength, Math.min(lengthMm, maxLength));")
        js.AppendLine("    thicknessMm = Math.max(minThickness, Math.min(thicknessMm, maxThickness));")
        js.AppendLine("  };")
        js.AppendLine("")
        ' Dimensions are clamped before the position because clampPosition depends on the clamped
        ' body size.
        js.AppendLine("  clampResizedDimensions();")
        js.AppendLine("  clampPosition();")
        js.AppendLine("  setTransform();")
        js.AppendLine("  renderRuler();")
        ' The transform is set and the children drawn before the group is attached, so the ruler
        ' never appears unclamped.
        js.AppendLine("  svg.appendChild(group);")
        js.AppendLine("")
        ' Exposes a window function that re-attaches this same group, with its state and
        ' listeners, to whichever SVG is now found. It then re-clamps only the position to that
        ' page size; the dimensions are not re-clamped.
        js.AppendLine("  window.__omrRestoreRuntimeMeasurementRuler = () => {")
        js.AppendLine("    const replacementSvg = document.getElementById('omrSvg') || document.querySelector('svg');")
        js.AppendLine("    if (!replacementSvg) return;")
        js.AppendLine("    svg = replacementSvg;")
        js.AppendLine("    svg.appendChild(group);")
        js.AppendLine("    clampPosition();")
        js.AppendLine("    setTransform();")
        js.AppendLine("  };")
        js.AppendLine("")
        js.AppendLine("  let drag = null;")
        ' Listeners run in the capture phase and stop propagation, so the page's own pointer
        ' handlers do not also see ruler drags. Only the primary button starts a drag: with Ctrl
        ' it resizes, otherwise it moves.
        js.AppendLine("  group.addEventListener('pointerdown', event => {")
        js.AppendLine("    if (event.button !== 0) return;")
        js.AppendLine("    event.preventDefault();")
        js.AppendLine("    event.stopPropagation();")
        js.AppendLine("    const point = clientToSvg(event.clientX, event.clientY);")
        js.AppendLine("    if (event.ctrlKey) {")
        js.AppendLine("      drag = {")
        js.AppendLine("        kind: 'resize',")
        js.AppendLine("        startX: point.x,")
        js.AppendLine("        startY: point.y,")
        js.AppendLine("        startLength: lengthMm,")
        js.AppendLine("        startThickness: thicknessMm,")
        js.AppendLine("        moved: false,")
        js.AppendLine("        pointerId: event.pointerId")
        js.AppendLine("      };")
        js.AppendLine("      group.setAttribute('cursor', 'se-resize');")
        js.AppendLine("    } else {")
        js.AppendLine("      drag = {")
        js.AppendLine("        kind: 'move',")
        ' A move stores the offset between the pointer and the ruler origin, so the grabbed point
        ' stays under the pointer.
        js.AppendLine("        dx: point.x - pos.x,")
        js.AppendLine("        dy: point.y - pos.y,")
        js.AppendLine("        pointerId: event.pointerId")
        js.AppendLine("      };")
        js.AppendLine("    }")
        ' Pointer capture keeps move and up events on the group after the pointer leaves it; a
        ' failed capture is ignored.
        js.AppendLine("    try { group.setPointerCapture(event.pointerId); } catch (_) {}")
        js.AppendLine("  }, true);")
        js.AppendLine("")
        js.AppendLine("  group.addEventListener('pointermove', event => {")
        ' With no active drag for this pointer, a move only updates the cursor to show whether
        ' Ctrl would resize.
        js.AppendLine("    if (!drag || event.pointerId !== drag.pointerId) {")
        js.AppendLine("      group.setAttribute('cursor', event.ctrlKey ? 'se-resize' : 'move');")
        js.AppendLine("      return;")
        js.AppendLine("    }")
        js.AppendLine("    event.preventDefault();")
        js.AppendLine("    event.stopPropagation();")
        js.AppendLine("    const point = clientToSvg(event.clientX, event.clientY);")
        js.AppendLine("")
        js.AppendLine("    if (drag.kind === 'move') {")
        js.AppendLine("      pos.x = point.x - drag.dx;")
        js.AppendLine("      pos.y = point.y - drag.dy;")
        js.AppendLine("      clampPosition();")
        js.AppendLine("      setTransform();")
        js.AppendLine("      return;")
        js.AppendLine("    }")
        js.AppendLine("")
        js.AppendLine("    const deltaX = point.x - drag.startX;")
        js.AppendLine("    const deltaY = point.y - drag.startY;")
        ' moved latches once the combined absolute travel reaches 0.6 units. A Ctrl-click that
        ' jitters by 0.3 and 0.2 (0.5 in total) still counts as a click, and returning to the
        ' start later does not clear the flag.
        js.AppendLine("    if (Math.abs(deltaX) + Math.abs(deltaY) >= 0.6) drag.moved = true;")
        js.AppendLine("")
        ' Resize deltas are measured from the press point, not from the last move, so the size
        ' follows the pointer directly. The axes swap between modes the same way bodyWidth does.
        js.AppendLine("    if (mode === 1) {")
        js.AppendLine("      lengthMm = drag.startLength + deltaX;")
        js.AppendLine("      thicknessMm = drag.startThickness + deltaY;")
        js.AppendLine("    } else {")
        js.AppendLine("      lengthMm = drag.startLength + deltaY;")
        js.AppendLine("      thicknessMm = drag.startThickness + deltaX;")
        js.AppendLine("    }")
        js.AppendLine("")
        js.AppendLine("    clampResizedDimensions();")
        js.AppendLine("    clampPosition();")
        js.AppendLine("    setTransform();")
        js.AppendLine("    renderRuler();")
        js.AppendLine("  }, true);")
        js.AppendLine("")
        ' Shared by pointerup and pointercancel. The drag is copied and cleared before acting, so
        ' a second event for the same pointer is ignored.
        js.AppendLine("  const finishDrag = event => {")
        js.AppendLine("    if (!drag || event.pointerId !== drag.pointerId) return;")
        js.AppendLine("    event.preventDefault();")
        js.AppendLine("    event.stopPropagation();")
        js.AppendLine("    const finished = drag;")
        js.AppendLine("    try { group.releasePointerCapture(event.pointerId); } catch (_) {}")
        js.AppendLine("    drag = null;")
        js.AppendLine("    group.setAttribute('cursor', event.ctrlKey ? 'se-resize' : 'move');")
        js.AppendLine("")
        js.AppendLine("    if (finished.kind === 'resize') {")
        ' A Ctrl-click that never latched moved flips the tick side instead of resizing.
        js.AppendLine("      if (!finished.moved) {")
        js.AppendLine("        ticksFlipped = !ticksFlipped;")
        js.AppendLine("        renderRuler();")
        js.AppendLine("      }")
        js.AppendLine("    }")
        ' State is posted after every finished drag, moves included, so the host gets the values
        ' only on release and not during the drag.
        js.AppendLine("    sendState();")
        js.AppendLine("  };")
        js.AppendLine("")
        js.AppendLine("  group.addEventListener('pointerup', finishDrag, true);")
        js.AppendLine("  group.addEventListener('pointercancel', finishDrag, true);")
        ' Suppressing the context menu on the ruler keeps right-clicks there from reaching the
        ' page.
        js.AppendLine("  group.addEventListener('contextmenu', event => {")
        js.AppendLine("    event.preventDefault();")
        js.AppendLine("    event.stopPropagation();")
        js.AppendLine("  }, true);")
        js.AppendLine("})();")

        Dim script As String = js.ToString()
        ' Invariant culture keeps the decimal point a dot; a comma culture would turn 12.5 into
        ' 12,5, which is not a valid number literal inside the script.
        script = script.Replace("__MODE__", _runtimeMeasurementRulerMode.ToString(CultureInfo.InvariantCulture))
        script = script.Replace("__LENGTH__", _runtimeMeasurementRulerLengthMillimeters.ToString(CultureInfo.InvariantCulture))
        script = script.Replace("__THICKNESS__", _runtimeMeasurementRulerThicknessMillimeters.ToString(CultureInfo.InvariantCulture))
        script = script.Replace("__FLIPPED__", If(_runtimeMeasurementRulerTicksFlipped, "true", "false"))
        script = script.Replace("__POSITION_X__", _runtimeMeasurementRulerXMillimeters.ToString(CultureInfo.InvariantCulture))
        script = script.Replace("__POSITION_Y__", _runtimeMeasurementRulerYMillimeters.ToString(CultureInfo.InvariantCulture))
        ' Minimum length 30 and minimum thickness 6 are fixed here, while the maximum thickness
        ' comes from the class constant. Inside the script, the minimums give way to the space
        ' left on the page.
        script = script.Replace("__MIN_LENGTH__", 30.0R.ToString(CultureInfo.InvariantCulture))
        script = script.Replace("__MIN_THICKNESS__", 6.0R.ToString(CultureInfo.InvariantCulture))
        script = script.Replace("__MAX_THICKNESS__", RuntimeMeasurementRulerMaximumThicknessMillimeters.ToString(CultureInfo.InvariantCulture))

        ExecuteScriptSafely(script)

    End Sub


    ''' <summary>
    ''' Null arguments become empty strings and both URIs are trimmed before they are stored. The
    ''' hooks are then ensured and the bridge applied, so an early call still installs the
    ''' navigation hook if the WebView exists.
    ''' </summary>
    Public Sub ConfigureViewportScenePanHandCursorDataUris(ByVal openHandDataUri As String,
                                                           ByVal closedHandDataUri As String)
        _viewportScenePanOpenHandCursorDataUri = If(openHandDataUri, String.Empty).Trim()
        _viewportScenePanClosedHandCursorDataUri = If(closedHandDataUri, String.Empty).Trim()

        EnsureViewportScenePanHandHooks()
        ApplyViewportScenePanHandCursorBridgeAsync()
    End Sub

    Private Sub EnsureViewportScenePanHandHooks()
        ' Nothing is hooked while the WebView is absent or disposed; a later call can finish the
        ' job.
        If _webView Is Nothing OrElse _webView.IsDisposed Then
            Return
        End If

        ' Each handler is attached at most once, guarded by its own flag, so repeated calls never
        ' add duplicate handlers.
        If Not _viewportScenePanHandNavigationHooked Then
            AddHandler _webView.NavigationCompleted, AddressOf ViewportScenePanHand_NavigationCompleted
            _viewportScenePanHandNavigationHooked = True
        End If

        If _viewportScenePanHandMessageHooked Then
            Return
        End If

        ' The message hook needs CoreWebView2, which may not exist yet. Its flag then stays false,
        ' so a later call retries while the navigation hook is already in place.
        If _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf ViewportScenePanHand_WebMessageReceived
        _viewportScenePanHandMessageHooked = True
    End Sub

    ''' <summary>
    ''' Accepts only JSON objects whose type is exactly omrScenePanHandState and that carry a closed
    ''' property. String messages, such as the ruler's pipe-separated state, arrive as JSON strings
    ''' and are ignored here.
    ''' </summary>
    Private Sub ViewportScenePanHand_WebMessageReceived(ByVal sender As Object, ByVal e As CoreWebView2WebMessageReceivedEventArgs)
        If e Is Nothing Then
            Return
        End If

        Dim messageJson As String = e.WebMessageAsJson
        If String.IsNullOrWhiteSpace(messageJson) Then
            Return
        End If

        ' Malformed JSON and accesses on the wrong value kind are swallowed, which leaves the last
        ' state unchanged.
        Try
            Using document As JsonDocument = JsonDocument.Parse(messageJson)
                Dim root As JsonElement = document.RootElement
                If root.ValueKind <> JsonValueKind.Object Then
                    Return
                End If

                Dim typeElement As JsonElement
                If Not root.TryGetProperty("type", typeElement) Then
                    Return
                End If

                If typeElement.ValueKind <> JsonValueKind.String OrElse Not String.Equals(typeElement.GetString(), "omrScenePanHandState", StringComparison.Ordinal) Then
                    Return
                End If

                Dim closedElement As JsonElement
                If Not root.TryGetProperty("closed", closedElement) Then
                    Return
                End If

                ' Only a JSON true counts as closed; false, null or any other value counts as
                ' open.
                Dim isClosed As Boolean = closedElement.ValueKind = JsonValueKind.True
                ' The event is raised only on a change from the last reported state, so repeated
                ' identical messages are dropped.
                If _viewportScenePanLastClosedState = isClosed Then
                    Return
                End If

                _viewportScenePanLastClosedState = isClosed
                RaiseEvent ViewportScenePanHandStateChanged(Me, New OMRScenePanHandStateChangedEventArgs(isClosed))
            End Using
        Catch ex As JsonException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Readiness and each successful navigation both reapply the current selection appearance,
    ''' because script run through the WebView affects only the document loaded at that time.
    ''' </summary>
    Private Sub OMRSEL_WebViewReady(sender As Object, e As EventArgs) Handles Me.WebViewReady
        OMRSEL_EnsureNavigationHook()
        OMRSEL_QueueCurrentAppearanceApply()
    End Sub

    Private Sub OMRSEL_EnsureNavigationHook()
        ' The flag ensures the handler is added only once per control.
        If _omrselNavigationHookInstalled OrElse _webView Is Nothing OrElse _webView.IsDisposed Then Return

        AddHandler _webView.NavigationCompleted, AddressOf OMRSEL_WebView_NavigationCompleted
        _omrselNavigationHookInstalled = True
    End Sub

    Private Sub OMRSEL_WebView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' Failed navigations are skipped.
        If e Is Nothing OrElse Not e.IsSuccess Then Return
        OMRSEL_QueueCurrentAppearanceApply()
    End Sub

    ''' <summary>
    ''' BeginInvoke runs the apply on the UI thread after the current event returns. Disposal is
    ''' checked again inside, because the control can be disposed before the queued call runs.
    ''' </summary>
    Private Sub OMRSEL_QueueCurrentAppearanceApply()
        If Me.IsDisposed OrElse Me.Disposing Then Return

        ' BeginInvoke throws when the handle is missing or the control is disposed; in either case
        ' the apply is simply skipped.
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                                                     ApplyRuntimeSelectionAppearance(OMRSelectionAppearanceStore.Current)
                                                 End If
                                             End Sub))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the settings with default System.Text.Json options and runs the script built from
    ''' that JSON. Null settings or a disposing control do nothing.
    ''' </summary>
    Public Sub ApplyRuntimeSelectionAppearance(settings As OMRSelectionAppearanceSettings)
        If settings Is Nothing OrElse Me.IsDisposed OrElse Me.Disposing Then Return

        Dim settingsJson As String = JsonSerializer.Serialize(settings)
        Dim script As String = BuildSelectionAppearanceJavaScript(settingsJson)
        ExecuteScriptSafely(script)
    End Sub

    ''' <summary>
    ''' On load, the same deferred apply is queued and reads the store's current settings only when
    ''' it runs; only InvalidOperationException is caught here.
    ''' </summary>
    Private Sub OMRSEL_UserControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                                                     ApplyRuntimeSelectionAppearance(OMRSelectionAppearanceStore.Current)
                                                 End If
                                             End Sub))
        Catch ex As InvalidOperationException
        End Try
    End Sub

End Class
