' Switches manual bubble placement on or off inside the WebView2 page by building one JavaScript
' program as a string and running it there. The script keeps its state on window globals so that
' repeated injections share it. An epoch number rejects scripts older than the last one applied,
' the chosen diameter survives re-injection, and the pointer and wheel listeners are installed
' once per page and then read the active flag on every event. While active, a screen-only preview
' circle follows the pointer and is resized by the wheel. Placements, diameter changes and
' Ctrl+click bubble diagnostics are posted to the host as web messages, and plain clicks on an
' existing bubble are left to the page.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    ' ------------------------------------------------------------------
    ' Runtime Bubble Highlighter (manual Bubble placement tool)
    ' ------------------------------------------------------------------

    Private Async Function ApplyBubbleHighlighterBrowserStateAsync(forceActive As Boolean) As Task
        ' Nothing is queued when the view is not ready, so a caller must invoke this again once
        ' the core is available.
        If Not IsWebViewReady OrElse _webView Is Nothing OrElse _webView.CoreWebView2 Is Nothing Then Return
        ' A forced activation is dropped while the control's tool flag is off. A deactivation call
        ' (forceActive False) is always injected.
        If forceActive AndAlso Not IsBubbleHighlighterToolActive Then Return

        ' The capacity is only a sizing hint for the builder; the script grows past it freely.
        Dim js As New StringBuilder(18000)
        js.AppendLine("(() => {")
        ' The epoch is embedded at build time, so each injected script carries the value that was
        ' current when it was built.
        js.AppendLine("  const epoch = " & _bubbleHighlighterStateEpoch.ToString(Globalization.CultureInfo.InvariantCulture) & ";")
        ' If the page has already applied a newer epoch, the script returns before changing any
        ' state. For example, with the page at 5, a script carrying 4 is reported as stale, while
        ' one carrying 5 runs again.
        js.AppendLine("  if (Number(window.__omrBubbleHighlighterEpoch || 0) > epoch) return 'BubbleHighlighterStale';")
        js.AppendLine("  window.__omrBubbleHighlighterEpoch = epoch;")
        js.AppendLine("  const TOOL = 'BubbleHighlighter';")
        js.AppendLine("  const PREVIEW_ID = '__omrBubbleHighlighterPreview';")
        js.AppendLine("  const CURSOR_STYLE_ID = '__omrBubbleHighlighterCursorStyle';")
        ' Numbers are written with the invariant culture so the JavaScript literal always uses a
        ' dot. A comma-decimal culture would otherwise emit something like 2,5, which JavaScript
        ' reads as two values.
        js.AppendLine("  const MIN_DIAMETER = " & BubbleHighlightMinimumDiameterMm.ToString(Globalization.CultureInfo.InvariantCulture) & ";")
        js.AppendLine("  const MAX_DIAMETER = " & (30.0R).ToString(Globalization.CultureInfo.InvariantCulture) & ";")
        js.AppendLine("  const WHEEL_STEP = " & BubbleHighlightWheelStepMm.ToString(Globalization.CultureInfo.InvariantCulture) & ";")
        js.AppendLine("")
        ' JSON serialization turns the CSS text into a quoted, escaped JavaScript string literal,
        ' so quotes inside the cursor value cannot break the script.
        js.AppendLine("  window.__omrBubbleHighlighterCursorCss = " & JsonSerializer.Serialize(_bubbleHighlighterCursorCss) & ";")
        ' The active flag and the queue flag are always set to the same value from forceActive.
        js.AppendLine("  window.__omrBubbleHighlighterActive = " & If(forceActive, "true", "false") & ";")
        js.AppendLine("  window.__omrBubbleHighlighterQueueActive = " & If(forceActive, "true", "false") & ";")
        ' Turning the tool off clears any selection left pending from an earlier pointerdown, so
        ' it cannot affect the next activation.
        js.AppendLine("  if (!window.__omrBubbleHighlighterActive) window.__omrBubbleHighlighterNativeSelectionPending = false;")
        ' The diameter is seeded from the control only when the page has no numeric value, so a
        ' size already adjusted with the wheel survives re-injection.
        js.AppendLine("  if (!Number.isFinite(window.__omrBubbleHighlighterDiameterMm)) {")
        js.AppendLine("    window.__omrBubbleHighlighterDiameterMm = " & _bubbleHighlighterDiameterMm.ToString(Globalization.CultureInfo.InvariantCulture) & ";")
        js.AppendLine("  }")
        ' Activating the tool resets the page's designer tool global to 'Select'; deactivation
        ' leaves it unchanged.
        js.AppendLine("  if (" & If(forceActive, "true", "false") & ") {")
        js.AppendLine("    window.__omrRuntimeDesignerTool = 'Select';")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function isActive() {")
        js.AppendLine("    return window.__omrBubbleHighlighterActive === true;")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function findSvg() {")
        ' Looks for the page's own SVG first and falls back to any SVG, so the first SVG in the
        ' document is used when no omr-page marker exists.
        js.AppendLine("    return document.querySelector('svg.omr-page') || document.querySelector('.omr-page svg') || document.querySelector('svg');")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function ensureCursorStyle() {")
        js.AppendLine("    let style = document.getElementById(CURSOR_STYLE_ID);")
        js.AppendLine("    if (!style) {")
        js.AppendLine("      style = document.createElement('style');")
        js.AppendLine("      style.id = CURSOR_STYLE_ID;")
        js.AppendLine("      document.head.appendChild(style);")
        js.AppendLine("    }")
        js.AppendLine("    return style;")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function removePreview() {")
        js.AppendLine("    const oldPreview = document.getElementById(PREVIEW_ID);")
        js.AppendLine("    if (oldPreview && oldPreview.remove) oldPreview.remove();")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function applyCursor() {")
        js.AppendLine("    const style = ensureCursorStyle();")
        js.AppendLine("    if (isActive()) {")
        js.AppendLine("      const cursorCss = window.__omrBubbleHighlighterCursorCss || 'crosshair';")
        ' The !important rule covers the SVG and all its descendants, so cursors set on individual
        ' shapes cannot override the tool cursor.
        js.AppendLine("      style.textContent = 'html body svg.omr-page,html body svg.omr-page *,html body .omr-page,html body .omr-page *,html body svg,html body svg *{cursor:' + cursorCss + ' !important;}';")
        js.AppendLine("      document.documentElement.style.setProperty('cursor', cursorCss, 'important');")
        js.AppendLine("      if (document.body) document.body.style.setProperty('cursor', cursorCss, 'important');")
        js.AppendLine("    } else {")
        js.AppendLine("      style.textContent = '';")
        js.AppendLine("      document.documentElement.style.removeProperty('cursor');")
        js.AppendLine("      if (document.body) document.body.style.removeProperty('cursor');")
        ' Leaving the active state also removes the preview, so no pink circle remains once the
        ' tool is off.
        js.AppendLine("      removePreview();")
        js.AppendLine("    }")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function pointFromEvent(evt) {")
        js.AppendLine("    const svg = findSvg();")
        js.AppendLine("    if (!svg || !evt) return null;")
        js.AppendLine("    const rect = svg.getBoundingClientRect();")
        ' Pointers outside the SVG's bounding box yield null, which callers treat as "hide
        ' preview" or "ignore the event".
        js.AppendLine("    if (evt.clientX < rect.left || evt.clientX > rect.right || evt.clientY < rect.top || evt.clientY > rect.bottom) return null;")
        js.AppendLine("    const ctm = svg.getScreenCTM ? svg.getScreenCTM() : null;")
        js.AppendLine("    if (!ctm || typeof ctm.inverse !== 'function') return null;")
        js.AppendLine("    const point = svg.createSVGPoint();")
        js.AppendLine("    point.x = evt.clientX;")
        js.AppendLine("    point.y = evt.clientY;")
        ' Inverting the screen transform maps client pixels into the SVG's user units, so the
        ' result can be compared directly with the cx, cy, r, x and y attributes of bubble shapes.
        js.AppendLine("    const transformed = point.matrixTransform(ctm.inverse());")
        js.AppendLine("    return { svg: svg, x: transformed.x, y: transformed.y };")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function findBubbleAtPoint(point) {")
        js.AppendLine("    if (!point || !point.svg) return null;")
        ' Groups are scanned in document order, and the first one that contains the point wins
        ' when bubbles overlap.
        js.AppendLine("    const bubbleGroups = Array.from(point.svg.querySelectorAll('g[data-runtime-object=""bubble""]'));")
        js.AppendLine("    for (const group of bubbleGroups) {")
        js.AppendLine("      const circle = group.querySelector('circle');")
        js.AppendLine("      if (circle) {")
        js.AppendLine("        const cx = parseFloat(circle.getAttribute('cx') || 'NaN');")
        js.AppendLine("        const cy = parseFloat(circle.getAttribute('cy') || 'NaN');")
        js.AppendLine("        const radius = Math.abs(parseFloat(circle.getAttribute('r') || 'NaN'));")
        js.AppendLine("        if (Number.isFinite(cx) && Number.isFinite(cy) && Number.isFinite(radius) && radius > 0) {")
        js.AppendLine("          const dx = point.x - cx;")
        js.AppendLine("          const dy = point.y - cy;")
        ' The radius is widened by 0.35 user units. For example, with r = 2, a point 2.3 away
        ' gives 5.29, which is at most 2.35² = 5.5225, so it still counts as a hit.
        js.AppendLine("          if ((dx * dx) + (dy * dy) <= ((radius + 0.35) * (radius + 0.35))) {")
        js.AppendLine("            return {")
        js.AppendLine("              id: group.getAttribute('data-object-id') || '',")
        js.AppendLine("              name: group.getAttribute('data-object-name') || '',")
        js.AppendLine("              gridId: group.getAttribute('data-parent-grid-id') || '',")
        js.AppendLine("              left: cx - radius,")
        js.AppendLine("              top: cy - radius,")
        js.AppendLine("              width: radius * 2,")
        js.AppendLine("              height: radius * 2,")
        js.AppendLine("              centerX: cx,")
        js.AppendLine("              centerY: cy")
        js.AppendLine("            };")
        js.AppendLine("          }")
        js.AppendLine("        }")
        js.AppendLine("      }")
        js.AppendLine("")
        ' The rectangle test also runs when a circle exists but missed, and rectangles marked
        ' screen-only are skipped.
        js.AppendLine("      const square = group.querySelector('rect:not(.screen-only)');")
        js.AppendLine("      if (square) {")
        js.AppendLine("        const left = parseFloat(square.getAttribute('x') || 'NaN');")
        js.AppendLine("        const top = parseFloat(square.getAttribute('y') || 'NaN');")
        js.AppendLine("        const width = Math.abs(parseFloat(square.getAttribute('width') || 'NaN'));")
        js.AppendLine("        const height = Math.abs(parseFloat(square.getAttribute('height') || 'NaN'));")
        ' The edges are inclusive, so a point exactly on the rectangle's border counts as inside
        ' it.
        js.AppendLine("        if (Number.isFinite(left) && Number.isFinite(top) && Number.isFinite(width) && Number.isFinite(height) && width > 0 && height > 0 && point.x >= left && point.x <= left + width && point.y >= top && point.y <= top + height) {")
        js.AppendLine("          return {")
        js.AppendLine("            id: group.getAttribute('data-object-id') || '',")
        js.AppendLine("            name: group.getAttribute('data-object-name') || '',")
        js.AppendLine("            gridId: group.getAttribute('data-parent-grid-id') || '',")
        js.AppendLine("            left: left,")
        js.AppendLine("            top: top,")
        js.AppendLine("            width: width,")
        js.AppendLine("            height: height,")
        ' For square bubbles the centre is derived from the box. For example, x = 10 and width = 4
        ' give centerX = 12.
        js.AppendLine("            centerX: left + (width / 2),")
        js.AppendLine("            centerY: top + (height / 2)")
        js.AppendLine("          };")
        js.AppendLine("        }")
        js.AppendLine("      }")
        js.AppendLine("    }")
        js.AppendLine("    return null;")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function currentDiameter() {")
        js.AppendLine("    let value = Number(window.__omrBubbleHighlighterDiameterMm);")
        js.AppendLine("    if (!Number.isFinite(value)) value = " & _bubbleHighlighterDiameterMm.ToString(Globalization.CultureInfo.InvariantCulture) & ";")
        ' The clamped value is written back to the global. For example, if the stored value is 45,
        ' the clamp stores and returns MAX_DIAMETER, which is 30.
        js.AppendLine("    value = Math.max(MIN_DIAMETER, Math.min(MAX_DIAMETER, value));")
        js.AppendLine("    window.__omrBubbleHighlighterDiameterMm = value;")
        js.AppendLine("    return value;")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function updatePreview(evt) {")
        js.AppendLine("    if (!isActive()) {")
        js.AppendLine("      applyCursor();")
        js.AppendLine("      return null;")
        js.AppendLine("    }")
        js.AppendLine("    const point = pointFromEvent(evt);")
        js.AppendLine("    if (!point) {")
        js.AppendLine("      removePreview();")
        js.AppendLine("      return null;")
        js.AppendLine("    }")
        js.AppendLine("    let preview = document.getElementById(PREVIEW_ID);")
        js.AppendLine("    if (!preview) {")
        ' The element must be created in the SVG namespace; a plain createElement call would
        ' produce an HTML element that the SVG does not render.
        js.AppendLine("      preview = document.createElementNS('http://www.w3.org/2000/svg', 'circle');")
        js.AppendLine("      preview.id = PREVIEW_ID;")
        js.AppendLine("      preview.setAttribute('class', 'screen-only');")
        js.AppendLine("      preview.setAttribute('fill', '#E28BEF');")
        js.AppendLine("      preview.setAttribute('fill-opacity', '0.70');")
        js.AppendLine("      preview.setAttribute('stroke', '#B04FC2');")
        js.AppendLine("      preview.setAttribute('stroke-width', '0.12');")
        ' Disabling pointer events keeps the preview from catching clicks, so the hit testing and
        ' the page's own handlers see the shapes underneath.
        js.AppendLine("      preview.setAttribute('pointer-events', 'none');")
        js.AppendLine("      point.svg.appendChild(preview);")
        ' If the page has replaced its SVG, the existing preview is moved into the current one
        ' rather than created again.
        js.AppendLine("    } else if (preview.parentNode !== point.svg) {")
        js.AppendLine("      point.svg.appendChild(preview);")
        js.AppendLine("    }")
        js.AppendLine("    const diameter = currentDiameter();")
        js.AppendLine("    preview.setAttribute('cx', String(point.x));")
        js.AppendLine("    preview.setAttribute('cy', String(point.y));")
        ' The radius attribute is half the clamped diameter, so the preview matches the size sent
        ' with a placement.
        js.AppendLine("    preview.setAttribute('r', String(diameter / 2));")
        js.AppendLine("    return point;")
        js.AppendLine("  }")
        js.AppendLine("")
        js.AppendLine("  function promoteHighlights() {")
        js.AppendLine("    const svg = findSvg();")
        js.AppendLine("    if (!svg) return;")
        ' The query runs over the whole document, so matching shapes found anywhere are moved into
        ' the located SVG.
        js.AppendLine("    const highlights = Array.from(document.querySelectorAll('[data-runtime-object=""shape""][data-object-id^=""bubblehighlight_""]'));")
        js.AppendLine("    highlights.forEach(item => {")
        ' Appending an existing node moves it to the end of the SVG, and because SVG paints in
        ' document order, the highlights are drawn above the other shapes.
        js.AppendLine("      if (item) svg.appendChild(item);")
        js.AppendLine("    });")
        js.AppendLine("  }")
        js.AppendLine("")
        ' This is exposed on window so the page can reapply the highlight order and cursor later
        ' without a new injection.
        js.AppendLine("  window.__omrBubbleHighlighterApplyVisuals = function() {")
        js.AppendLine("    promoteHighlights();")
        js.AppendLine("    applyCursor();")
        js.AppendLine("  };")
        js.AppendLine("")
        ' This guard ensures the listeners are added only once per page. They close over the
        ' functions and constants of the first injection, so changes to MIN_DIAMETER, MAX_DIAMETER
        ' or WHEEL_STEP reach them only after a page reload.
        js.AppendLine("  if (!window.__omrBubbleHighlighterManualHandlersInstalled) {")
        js.AppendLine("    window.__omrBubbleHighlighterManualHandlersInstalled = true;")
        js.AppendLine("")
        ' These listeners run in the capture phase on window, so they see events before the page's
        ' handlers and can stop them with stopImmediatePropagation.
        js.AppendLine("    window.addEventListener('pointermove', function(evt) {")
        js.AppendLine("      if (!isActive()) {")
        js.AppendLine("        applyCursor();")
        js.AppendLine("        return;")
        js.AppendLine("      }")
        ' While the page is handling a selection begun on a bubble, moves update the preview but
        ' are not blocked, so the page still receives them.
        js.AppendLine("      if (window.__omrBubbleHighlighterNativeSelectionPending) {")
        js.AppendLine("        updatePreview(evt);")
        js.AppendLine("        applyCursor();")
        js.AppendLine("        return;")
        js.AppendLine("      }")
        js.AppendLine("      updatePreview(evt);")
        js.AppendLine("      applyCursor();")
        js.AppendLine("      evt.preventDefault();")
        js.AppendLine("      evt.stopPropagation();")
        js.AppendLine("      if (typeof evt.stopImmediatePropagation === 'function') evt.stopImmediatePropagation();")
        js.AppendLine("    }, true);")
        js.AppendLine("")
        js.AppendLine("    window.addEventListener('pointerdown', function(evt) {")
        js.AppendLine("      if (!isActive()) return;")
        js.AppendLine("")
        js.AppendLine("      // Diagnostic path: Ctrl + left-clicking a generated Bubble")
        js.AppendLine("      // bypasses the normal Bubble/Grid overlap cycle and reports")
        js.AppendLine("      // that Bubble directly to the host.  No pink object is created.")
        ' The Ctrl+left path only reports to the host. If no bubble lies under the pointer, the
        ' event passes through untouched.
        js.AppendLine("      if (evt.button === 0 && evt.ctrlKey) {")
        js.AppendLine("        const ctrlClickPoint = pointFromEvent(evt);")
        js.AppendLine("        if (!ctrlClickPoint) return;")
        js.AppendLine("        const ctrlClickBubble = findBubbleAtPoint(ctrlClickPoint);")
        js.AppendLine("        if (!ctrlClickBubble) return;")
        js.AppendLine("")
        js.AppendLine("        evt.preventDefault();")
        js.AppendLine("        evt.stopPropagation();")
        js.AppendLine("        if (typeof evt.stopImmediatePropagation === 'function') evt.stopImmediatePropagation();")
        js.AppendLine("")
        js.AppendLine("        if (window.chrome && window.chrome.webview) {")
        js.AppendLine("          window.chrome.webview.postMessage({")
        js.AppendLine("            type: 'bubbleHighlighterCtrlBubbleDiagnostic',")
        js.AppendLine("            bubbleId: ctrlClickBubble.id || '',")
        js.AppendLine("            gridId: ctrlClickBubble.gridId || ''")
        js.AppendLine("          });")
        js.AppendLine("        }")
        js.AppendLine("        return;")
        js.AppendLine("      }")
        js.AppendLine("")
        ' Middle and right clicks are never intercepted.
        js.AppendLine("      if (evt.button !== 0) return;")
        js.AppendLine("      const point = pointFromEvent(evt);")
        js.AppendLine("      if (!point) return;")
        js.AppendLine("")
        js.AppendLine("      const bubble = findBubbleAtPoint(point);")
        ' A click on an existing bubble is left to the page so it can select that bubble natively.
        ' The pending flag makes the matching move and up events pass through until pointerup or
        ' pointercancel.
        js.AppendLine("      if (bubble) {")
        js.AppendLine("        window.__omrBubbleHighlighterNativeSelectionPending = true;")
        js.AppendLine("        updatePreview(evt);")
        js.AppendLine("        applyCursor();")
        js.AppendLine("        return;")
        js.AppendLine("      }")
        js.AppendLine("      window.__omrBubbleHighlighterNativeSelectionPending = false;")
        js.AppendLine("")
        js.AppendLine("      evt.preventDefault();")
        js.AppendLine("      evt.stopPropagation();")
        js.AppendLine("      if (typeof evt.stopImmediatePropagation === 'function') evt.stopImmediatePropagation();")
        js.AppendLine("")
        ' The diameter is clamped before it is sent, so the host receives a value between
        ' MIN_DIAMETER and MAX_DIAMETER.
        js.AppendLine("      const diameter = currentDiameter();")
        js.AppendLine("      updatePreview(evt);")
        js.AppendLine("      applyCursor();")
        js.AppendLine("")
        ' Messages are posted only when the WebView2 bridge object exists; elsewhere the click is
        ' still consumed but nothing is sent.
        js.AppendLine("      if (window.chrome && window.chrome.webview) {")
        js.AppendLine("        window.chrome.webview.postMessage({")
        js.AppendLine("          type: 'bubbleHighlighterManualPlace',")
        js.AppendLine("          x: point.x,")
        js.AppendLine("          y: point.y,")
        js.AppendLine("          diameter: diameter")
        js.AppendLine("        });")
        js.AppendLine("      }")
        js.AppendLine("    }, true);")
        js.AppendLine("")
        js.AppendLine("    window.addEventListener('pointerup', function(evt) {")
        ' Releases that end a native bubble selection just clear the flag. Other left-button
        ' releases are swallowed so the page sees no unmatched pointerup.
        js.AppendLine("      if (!isActive() || evt.button !== 0) return;")
        js.AppendLine("      if (window.__omrBubbleHighlighterNativeSelectionPending) {")
        js.AppendLine("        window.__omrBubbleHighlighterNativeSelectionPending = false;")
        js.AppendLine("        applyCursor();")
        js.AppendLine("        return;")
        js.AppendLine("      }")
        js.AppendLine("      evt.preventDefault();")
        js.AppendLine("      evt.stopPropagation();")
        js.AppendLine("      if (typeof evt.stopImmediatePropagation === 'function') evt.stopImmediatePropagation();")
        js.AppendLine("      applyCursor();")
        js.AppendLine("    }, true);")
        js.AppendLine("")
        js.AppendLine("    window.addEventListener('pointercancel', function(evt) {")
        js.AppendLine("      if (!isActive()) return;")
        ' A cancelled gesture is handled like a release, so a pending native selection cannot
        ' remain set after the gesture ends.
        js.AppendLine("      if (window.__omrBubbleHighlighterNativeSelectionPending) {")
        js.AppendLine("        window.__omrBubbleHighlighterNativeSelectionPending = false;")
        js.AppendLine("        applyCursor();")
        js.AppendLine("        return;")
        js.AppendLine("      }")
        js.AppendLine("      evt.preventDefault();")
        js.AppendLine("      evt.stopPropagation();")
        js.AppendLine("      if (typeof evt.stopImmediatePropagation === 'function') evt.stopImmediatePropagation();")
        js.AppendLine("      applyCursor();")
        js.AppendLine("    }, true);")
        js.AppendLine("")
        js.AppendLine("    window.addEventListener('wheel', function(evt) {")
        js.AppendLine("      if (!isActive()) return;")
        js.AppendLine("      const point = pointFromEvent(evt);")
        ' Wheel events outside the SVG are not blocked, so the page scrolls normally there.
        js.AppendLine("      if (!point) return;")
        js.AppendLine("")
        js.AppendLine("      evt.preventDefault();")
        js.AppendLine("      evt.stopPropagation();")
        js.AppendLine("      if (typeof evt.stopImmediatePropagation === 'function') evt.stopImmediatePropagation();")
        js.AppendLine("")
        js.AppendLine("      let diameter = currentDiameter();")
        ' Scrolling up (negative deltaY) grows the diameter and scrolling down shrinks it, one
        ' WHEEL_STEP per event whatever the delta's size. A zero deltaY, as in horizontal
        ' scrolling, leaves it unchanged.
        js.AppendLine("      diameter += evt.deltaY < 0 ? WHEEL_STEP : (evt.deltaY > 0 ? -WHEEL_STEP : 0);")
        ' A diameter at the limit stays there. For example, at 30 another upward step is clamped
        ' back to 30, and the same value is still posted.
        js.AppendLine("      diameter = Math.max(MIN_DIAMETER, Math.min(MAX_DIAMETER, diameter));")
        js.AppendLine("      window.__omrBubbleHighlighterDiameterMm = diameter;")
        js.AppendLine("      updatePreview(evt);")
        js.AppendLine("      applyCursor();")
        js.AppendLine("")
        js.AppendLine("      if (window.chrome && window.chrome.webview) {")
        js.AppendLine("        window.chrome.webview.postMessage({")
        js.AppendLine("          type: 'bubbleHighlighterManualDiameter',")
        js.AppendLine("          diameter: diameter")
        js.AppendLine("        });")
        js.AppendLine("      }")
        ' passive: false is required for preventDefault to take effect on wheel events registered
        ' on window.
        js.AppendLine("    }, { capture: true, passive: false });")
        js.AppendLine("")
        ' Losing focus removes only the preview; the active flag and the diameter stay as they
        ' are.
        js.AppendLine("    window.addEventListener('blur', function() {")
        js.AppendLine("      removePreview();")
        js.AppendLine("    }, true);")
        js.AppendLine("  }")
        js.AppendLine("")
        ' These two calls run on every injection, including ones after the listeners were
        ' installed, so the visuals follow the newly set flags at once.
        js.AppendLine("  promoteHighlights();")
        js.AppendLine("  applyCursor();")
        ' The returned string becomes the JSON result of ExecuteScriptAsync, which this method
        ' discards.
        js.AppendLine("  return 'BubbleHighlighterReady';")
        js.AppendLine("})();")

        ' Disposed-object and invalid-state failures from the WebView, such as during teardown,
        ' end the call silently. Any other exception propagates to the awaiting caller.
        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(js.ToString())
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function

End Class
