' Handles the designer's viewport navigation: it paints millimetre rulers, stores pan mode,
' scrollbar visibility, page grid visibility and grid opacity, and runs a JavaScript bridge in the
' WebView page that applies those settings. Each public setter returns early when the value is
' unchanged, then starts ApplyViewportNavigationFeaturesToDocumentAsync without awaiting it and
' raises ViewportNavigationVisualStateChanged. Mouse-delta pans are summed under a lock, and only
' one flush is dispatched while one is active. The generated script keeps its state and elements
' under fixed window globals and element ids, so running it again updates the page instead of
' duplicating anything.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports ZXing

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ' ==================================================================================
    ' -- region viewport navigation baseline pan grid caption customization model
    ' ==================================================================================
    Private NotInheritable Class OMRViewportFocusSnapshot
        ''' <summary>
        ''' Zoom level together with the horizontal and vertical scroll offsets, so one viewport
        ''' position can be held as a single value.
        ''' </summary>
        Public Property ZoomPercent As Integer
        Public Property ScrollLeft As Double
        Public Property ScrollTop As Double
    End Class
    ''' <summary>
    ''' Ruler drawn along one edge of the viewport in whole millimetres. Its orientation is fixed at
    ''' construction and cannot be changed later.
    ''' </summary>
    Private NotInheritable Class MeasurementRulerControl

        Inherits Control
        ''' <summary>
        ''' Friend, unlike the other colours, so code outside this nested class can match the ruler
        ''' background.
        ''' </summary>
        Friend Shared ReadOnly RulerBackgroundColor As Color = Color.FromArgb(255, 241, 245)
        Private Shared ReadOnly RulerBorderColor As Color = Color.FromArgb(165, 150, 155)
        Private Shared ReadOnly TickColor As Color = Color.FromArgb(75, 75, 75)
        Private Shared ReadOnly NumberColor As Color = Color.FromArgb(55, 55, 55)
        Private ReadOnly _isHorizontal As Boolean

        Public Sub New(isHorizontal As Boolean)
            _isHorizontal = isHorizontal
            ' The control paints everything itself in OnPaint into a double buffer, with no
            ' separate background erase. ResizeRedraw repaints on every size change, because the
            ' tick count depends on the ruler's length.
            SetStyle(ControlStyles.AllPaintingInWmPaint _
                     Or ControlStyles.OptimizedDoubleBuffer _
                     Or ControlStyles.UserPaint _
                     Or ControlStyles.ResizeRedraw, True)
            BackColor = RulerBackgroundColor
            ForeColor = NumberColor
            ' Rulers are display only and are skipped by keyboard focus.
            TabStop = False
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If e Is Nothing OrElse e.Graphics Is Nothing Then Return
            e.Graphics.Clear(RulerBackgroundColor)

            ' The border sits on the edge facing the page: the bottom row for a horizontal ruler,
            ' the right column for a vertical one. The minus one keeps the line inside the client
            ' area.
            Using borderPen As New Pen(RulerBorderColor, 1.0F)
                If _isHorizontal Then
                    e.Graphics.DrawLine(borderPen, 0, Height - 1, Width, Height - 1)
                Else
                    e.Graphics.DrawLine(borderPen, Width - 1, 0, Width - 1, Height)
                End If
            End Using

            ' Scale comes from the device DPI, not from zoom. At 96 DPI, 96 / 25.4 gives about
            ' 3.78 pixels per millimetre.
            Dim pixelsPerMm As Single = If(_isHorizontal, e.Graphics.DpiX / 25.4F, e.Graphics.DpiY / 25.4F)
            If pixelsPerMm <= 0 Then Return
            ' A 400 px horizontal ruler at 96 DPI gives Ceiling(400 / 3.78) = 106. The loop below
            ' runs from 0 to 106 inclusive, so the last tick can fall just past the edge. Tick
            ' positions start at the control's own origin and apply no scroll offset.
            Dim tickCount As Integer = CInt(Math.Ceiling(CDbl(If(_isHorizontal, Width, Height)) / CDbl(pixelsPerMm)))

            Using tickPen As New Pen(TickColor, 1.0F)
                Using numberFont As New Font("Segoe UI", 6.5F, FontStyle.Regular, GraphicsUnit.Point)
                    Using numberBrush As New SolidBrush(NumberColor)
                        For tick As Integer = 0 To tickCount
                            Dim position As Single = tick * pixelsPerMm
                            ' Ticks are 11 px at each centimetre, 8 px at each odd five
                            ' millimetres and 4 px otherwise. For example, tick 20 is 11, tick 15
                            ' is 8 and tick 7 is 4.
                            Dim tickLength As Integer = If(tick Mod 10 = 0, 11, If(tick Mod 5 = 0, 8, 4))
                            If _isHorizontal Then
                                ' Horizontal ticks grow upward from the bottom border line.
                                e.Graphics.DrawLine(tickPen, position, CSng(Height - 1), position, CSng(Height - 1 - tickLength))
                                If tick Mod 10 = 0 Then
                                    ' Only centimetre ticks get a label, written in millimetres
                                    ' ("0", "10", "20"). Each label sits 2 px right of its tick,
                                    ' near the top edge.
                                    e.Graphics.DrawString(tick.ToString(CultureInfo.InvariantCulture), numberFont, numberBrush, position + 2.0F, 1.0F)
                                End If
                            Else
                                e.Graphics.DrawLine(tickPen, CSng(Width - 1), position, CSng(Width - 1 - tickLength), position)
                                If tick Mod 10 = 0 Then
                                    Dim labelText As String = tick.ToString(CultureInfo.InvariantCulture)
                                    ' A vertical label is measured so it can be right-aligned just
                                    ' clear of the 11 px tick zone and centred on its tick.
                                    ' Math.Max keeps it at least 1 px from the left edge when the
                                    ' label is wider than the ruler.
                                    Dim labelSize As SizeF = e.Graphics.MeasureString(labelText, numberFont)
                                    e.Graphics.DrawString(labelText, numberFont, numberBrush,
                                                          Math.Max(1.0F, CSng(Width - 11 - labelSize.Width)),
                                                          position - labelSize.Height / 2.0F)
                                End If
                            End If
                        Next
                    End Using
                End Using
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Async Sub, so the caller continues at the first Await, before the mode has been applied to
    ''' the document. The flag is stored before the bridge install so the requested mode is already
    ''' recorded when OMREYE_ApplyModeToDocument runs.
    ''' </summary>
    Public Async Sub SetRuntimeEyedropperMode(enabled As Boolean) ' start eyedropper mode uc global
        _omrEyedropperModeEnabled = enabled
        Await OMREYE_EnsureBridgeInstalledAsync()
        Call OMREYE_ApplyModeToDocument()
    End Sub ' stop eyedropper mode uc global


End Class

Partial Public Class UserControlOMRPageDesigner

    ' ==================================================================================
    ' -- region controlled viewport navigation baseline public and extender methods
    ' ==================================================================================


    Public ReadOnly Property ViewportPageGridVisible As Boolean
        Get
            Return _viewportPageGridVisible
        End Get
    End Property

    ''' <summary>
    ''' Values stored through SetViewportPageGridOpacityPercent are always clamped to the range 5 to
    ''' 90.
    ''' </summary>
    Public ReadOnly Property ViewportPageGridOpacityPercent As Integer
        Get
            Return _viewportPageGridOpacityPercent
        End Get
    End Property

    ''' <summary>
    ''' Deltas are added to pending totals under _viewportButtonPanQueueSync. Only a caller that
    ''' finds no dispatch active marks one active and starts the flush. For example, calls of (5,0)
    ''' and then (3,-2) before the flush runs leave pending totals of (8,-2) and start one flush. A
    ''' zero move in both axes is ignored entirely.
    ''' </summary>
    Public Sub PanViewportByMouseDelta(deltaX As Integer, deltaY As Integer)
        If deltaX = 0 AndAlso deltaY = 0 Then Exit Sub
        Dim dispatchTask As Boolean = False
        SyncLock _viewportButtonPanQueueSync
            _viewportButtonPanPendingDeltaX += deltaX
            _viewportButtonPanPendingDeltaY += deltaY
            If Not _viewportButtonPanDispatchActive Then
                _viewportButtonPanDispatchActive = True
                dispatchTask = True
            End If
        End SyncLock
        ' The flush starts after the lock is released, so the lock covers only the arithmetic. It
        ' is not awaited, so this method returns at once.
        If dispatchTask Then Call FlushViewportButtonPanDeltasAsync()
    End Sub


    Public Sub ToggleViewportScenePanMode()
        SetViewportScenePanMode(Not _viewportScenePanModeEnabled)
    End Sub

    ''' <summary>
    ''' The early exit on an unchanged value avoids running the page script again and avoids raising
    ''' a redundant state-change event.
    ''' </summary>
    Public Sub SetViewportScenePanMode(enabled As Boolean)
        If _viewportScenePanModeEnabled = enabled Then Exit Sub
        _viewportScenePanModeEnabled = enabled
        Call ApplyViewportNavigationFeaturesToDocumentAsync()
        RaiseEvent ViewportNavigationVisualStateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Same pattern as pan mode: store the flag, reapply the document features, then notify
    ''' listeners.
    ''' </summary>
    Public Sub SetViewportScrollbarsVisible(visible As Boolean)
        If _viewportScrollbarsVisible = visible Then Exit Sub
        _viewportScrollbarsVisible = visible
        Call ApplyViewportNavigationFeaturesToDocumentAsync()
        RaiseEvent ViewportNavigationVisualStateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub ToggleViewportPageGrid()
        SetViewportPageGridVisible(Not _viewportPageGridVisible)
    End Sub

    ''' <summary>
    ''' Same pattern as pan mode, applied to the page grid's visibility.
    ''' </summary>
    Public Sub SetViewportPageGridVisible(visible As Boolean)
        If _viewportPageGridVisible = visible Then Exit Sub
        _viewportPageGridVisible = visible
        Call ApplyViewportNavigationFeaturesToDocumentAsync()
        RaiseEvent ViewportNavigationVisualStateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub SetViewportPageGridOpacityPercent(opacityPercent As Integer)
        ' The value is clamped before the comparison. Input 0 becomes 5 and 150 becomes 90. Asking
        ' for 95 while 90 is stored therefore changes nothing and raises no event.
        Dim normalizedOpacity As Integer = Math.Max(5, Math.Min(90, opacityPercent))
        If _viewportPageGridOpacityPercent = normalizedOpacity Then Exit Sub
        _viewportPageGridOpacityPercent = normalizedOpacity
        Call ApplyViewportNavigationFeaturesToDocumentAsync()
        RaiseEvent ViewportNavigationVisualStateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' When the WebView reports ready, the navigation-completed hook is attached once and the
    ''' current navigation settings are reapplied.
    ''' </summary>
    Private Sub UserControlOMRPageDesigner_ViewportNavigation_WebViewReady(sender As Object, e As EventArgs) _
            Handles Me.WebViewReady
        Call EnsureViewportNavigationBridgeHook()
        Call ApplyViewportNavigationFeaturesToDocumentAsync()
    End Sub

    Private Sub EnsureViewportNavigationBridgeHook()
        ' The flag stops the handler being added twice if WebViewReady fires again. A missing or
        ' disposed WebView leaves the flag false, so a later ready event can still attach it.
        If _viewportNavigationBridgeHooked Then Exit Sub
        If _webView Is Nothing OrElse _webView.IsDisposed Then Exit Sub
        AddHandler _webView.NavigationCompleted, AddressOf ViewportNavigation_WebViewNavigationCompleted
        _viewportNavigationBridgeHooked = True
    End Sub

    ' ==================================================================================
    ' -- region viewport navigation baseline web bridge javascript
    ' ==================================================================================
    Private Shared Function BuildViewportNavigationJavaScript(settingsJson As String) As String
        ' Returns one self-invoking expression that evaluates to true. settingsJson is inserted
        ' verbatim as a JavaScript object literal, and the script reads its scrollbarsVisible,
        ' pan, gridVisible and gridOpacity properties.
        Dim sb As New StringBuilder(30000)
        sb.Append("(() => {").AppendLine()
        sb.Append("const settings=").Append(settingsJson).Append(";").AppendLine()
        ' Fixed ids derived from one prefix let a repeated run find the style, grid, shield and
        ' stage elements it created before.
        sb.Append("const NS='__omrViewportNavigationV1_1';").AppendLine()
        sb.Append("const ids={style:NS+'Style',grid:NS+'Grid',panShield:NS+'PanShield',stage:NS+'Stage'};").AppendLine()
        ' Listeners are attached only on the first run, so they read the settings from this window
        ' global each time. That way they see the newest values rather than the first run's
        ' settings.
        sb.Append("window.__omrViewportNavigationSettings=settings;").AppendLine()
        sb.Append("let style=document.getElementById(ids.style);").AppendLine()
        sb.Append("if(!style){style=document.createElement('style');style.id=ids.style;document.head.appendChild(style);}").AppendLine()
        ' The CSS is serialized to a JSON string so it arrives as a valid JavaScript string
        ' literal, and it is replaced on every run. It holds the scrollbar-hiding classes and the
        ' grab cursors. Its print rules hide the grid and lay the stage out statically at 210 by
        ' 297 mm.
        sb.Append("style.textContent=").Append(System.Text.Json.JsonSerializer.Serialize(
                "html.__omrHideViewportScrollbars,body.__omrHideViewportScrollbars{scrollbar-width:none!important;-ms-overflow-style:none!important;}html.__omrHideViewportScrollbars::-webkit-scrollbar,body.__omrHideViewportScrollbars::-webkit-scrollbar{width:0!important;height:0!important;display:none!important;}body.__omrViewportPanMode,body.__omrViewportPanMode *{cursor:grab!important;}body.__omrViewportPanning,body.__omrViewportPanning *{cursor:grabbing!important;}#__omrViewportNavigationV1_1Stage{position:relative!important;margin:0!important;padding:0!important;background:transparent!important;}@media print{#__omrViewportNavigationV1_1Grid{display:none!important;}#__omrViewportNavigationV1_1Stage{position:static!important;width:210mm!important;height:297mm!important;min-width:210mm!important;min-height:297mm!important;margin:0!important;padding:0!important;}#__omrViewportNavigationV1_1Stage>.omr-page{position:static!important;left:auto!important;top:auto!important;margin:0!important;}}")).Append(";").AppendLine()
        ' classList.toggle with a force argument adds the hiding class exactly when
        ' scrollbarsVisible is false.
        sb.Append("document.documentElement.classList.toggle('__omrHideViewportScrollbars',!settings.scrollbarsVisible);").AppendLine()
        sb.Append("if(document.body){document.body.classList.toggle('__omrHideViewportScrollbars',!settings.scrollbarsVisible);}").AppendLine()
        sb.Append("if(document.body){document.body.classList.toggle('__omrViewportPanMode',!!settings.pan);}").AppendLine()
        sb.Append("let state=window.__omrViewportNavigationState;").AppendLine()
        ' State lives on window, so pan progress and the install flags survive repeated runs of
        ' the script.
        sb.Append("if(!state){state={installed:false,panning:false,pointerId:null,startX:0,startY:0,startLeft:0,startTop:0,workspaceInitialized:false,workspacePadX:0,workspacePadY:0,workspaceResizeInstalled:false};window.__omrViewportNavigationState=state;}").AppendLine()
        ' Scrolls by the offset between the page centre and the viewport centre, clamped at zero.
        ' A page centred at x 700 in a 1000 px wide window gives dx 200, so scrollLeft grows by
        ' 200.
        sb.Append("const centerLivePage=function(){const livePage=document.querySelector('.omr-page');if(!livePage)return false;const s=document.scrollingElement||document.documentElement;const r=livePage.getBoundingClientRect();const dx=(r.left+(r.width/2))-(window.innerWidth/2);const dy=(r.top+(r.height/2))-(window.innerHeight/2);s.scrollLeft=Math.max(0,s.scrollLeft+dx);s.scrollTop=Math.max(0,s.scrollTop+dy);return true;};").AppendLine()
        sb.Append("window.__omrViewportCenterPage=centerLivePage;").AppendLine()
        sb.Append("const page=document.querySelector('.omr-page');").AppendLine()
        sb.Append("let stage=document.getElementById(ids.stage);").AppendLine()
        sb.Append("if(page){").AppendLine()
        ' The stage is created once, inserted where the page was, and the page is moved inside it.
        ' If the page has no parent, the stage stays detached and is never sized.
        sb.Append(" if(!stage){stage=document.createElement('div');stage.id=ids.stage;const parent=page.parentNode;if(parent){parent.insertBefore(stage,page);stage.appendChild(page);}}").AppendLine()
        sb.Append(" const updateWorkspaceStage=function(){").AppendLine()
        sb.Append("  const livePage=document.querySelector('.omr-page');if(!stage||!livePage)return;const s=document.scrollingElement||document.documentElement;const oldPadX=state.workspacePadX||0;const oldPadY=state.workspacePadY||0;").AppendLine()
        sb.Append("  if(document.body){document.body.style.display='block';document.body.style.padding='0';document.body.style.justifyContent='initial';document.body.style.alignItems='initial';document.body.style.overflow='auto';}").AppendLine()
        ' Half the viewport is added on each side, with a minimum of 24 px, so every page edge can
        ' be scrolled to the centre. A 1200x800 window with a 794x1123 page gives padX 600, padY
        ' 400 and a stage of 1994x1923.
        sb.Append("  const pageWidth=Math.max(1,livePage.offsetWidth);const pageHeight=Math.max(1,livePage.offsetHeight);const padX=Math.max(24,Math.ceil(window.innerWidth/2));const padY=Math.max(24,Math.ceil(window.innerHeight/2));").AppendLine()
        sb.Append("  stage.style.position='relative';stage.style.width=(pageWidth+(padX*2))+'px';stage.style.height=(pageHeight+(padY*2))+'px';stage.style.minWidth=stage.style.width;stage.style.minHeight=stage.style.height;").AppendLine()
        sb.Append("  livePage.style.position='absolute';livePage.style.left=padX+'px';livePage.style.top=padY+'px';livePage.style.margin='0';").AppendLine()
        ' If the page element was replaced, the grid still hangs off the old one. It is removed
        ' and recreated inside the live page.
        sb.Append("  let liveGrid=document.getElementById(ids.grid);if(liveGrid&&liveGrid.parentNode!==livePage){liveGrid.remove();liveGrid=null;}if(!liveGrid){liveGrid=document.createElement('div');liveGrid.id=ids.grid;livePage.appendChild(liveGrid);}").AppendLine()
        sb.Append("  liveGrid.style.position='absolute';liveGrid.style.left='0';liveGrid.style.top='0';liveGrid.style.right='0';liveGrid.style.bottom='0';liveGrid.style.zIndex='2147482000';liveGrid.style.pointerEvents='none';liveGrid.style.backgroundImage='linear-gradient(to right,rgba(55,55,55,1) 1px,transparent 1px),linear-gradient(to bottom,rgba(55,55,55,1) 1px,transparent 1px)';liveGrid.style.backgroundSize='5mm 5mm';liveGrid.style.opacity=String(settings.gridOpacity);liveGrid.style.display=settings.gridVisible?'block':'none';").AppendLine()
        ' On the first run, centring waits two animation frames so the new sizes are laid out
        ' first. Later runs shift the scroll by the change in padding: widening the window so padX
        ' goes from 600 to 700 adds 100 to scrollLeft, keeping the same area in view.
        sb.Append("  if(!state.workspaceInitialized){state.workspaceInitialized=true;window.requestAnimationFrame(function(){window.requestAnimationFrame(function(){centerLivePage();});});}else{s.scrollLeft+=(padX-oldPadX);s.scrollTop+=(padY-oldPadY);}").AppendLine()
        sb.Append("  state.workspacePadX=padX;state.workspacePadY=padY;").AppendLine()
        sb.Append(" };").AppendLine()
        sb.Append(" window.__omrViewportUpdateWorkspaceStage=updateWorkspaceStage;updateWorkspaceStage();").AppendLine()
        ' Installed once. The handler looks up the function on window at call time, so it always
        ' runs the newest update.
        sb.Append(" if(!state.workspaceResizeInstalled){state.workspaceResizeInstalled=true;window.addEventListener('resize',function(){if(window.__omrViewportUpdateWorkspaceStage){window.__omrViewportUpdateWorkspaceStage();}});}").AppendLine()
        ' When the stage's children change, for example because the page element is replaced, the
        ' layout is refreshed in the next frame. The break ensures one refresh per batch of
        ' mutations.
        sb.Append(" if(!state.workspaceMutationInstalled){state.workspaceMutationInstalled=true;state.workspaceMutationObserver=new MutationObserver(function(mutations){for(const mutation of mutations){if(mutation.type==='childList'){window.requestAnimationFrame(function(){if(window.__omrViewportUpdateWorkspaceStage){window.__omrViewportUpdateWorkspaceStage();}});break;}}});state.workspaceMutationObserver.observe(stage,{childList:true});}").AppendLine()
        ' A static page is made relative so the absolutely positioned grid is laid out against the
        ' page box.
        sb.Append(" const cs=window.getComputedStyle(page);if(cs.position==='static'){page.style.position='relative';}").AppendLine()
        sb.Append(" let grid=document.getElementById(ids.grid);").AppendLine()
        sb.Append(" if(!grid){grid=document.createElement('div');grid.id=ids.grid;page.appendChild(grid);}").AppendLine()
        sb.Append(" grid.style.position='absolute';grid.style.left='0';grid.style.top='0';grid.style.right='0';grid.style.bottom='0';grid.style.zIndex='2147482000';grid.style.pointerEvents='none';").AppendLine()
        sb.Append(" grid.style.backgroundImage='linear-gradient(to right,rgba(55,55,55,1) 1px,transparent 1px),linear-gradient(to bottom,rgba(55,55,55,1) 1px,transparent 1px)';").AppendLine()
        sb.Append(" grid.style.backgroundSize='5mm 5mm';grid.style.opacity=String(settings.gridOpacity);grid.style.display=settings.gridVisible?'block':'none';").AppendLine()
        sb.Append("}").AppendLine()
        ' The shield is a transparent fixed layer covering the whole viewport. It sits above the
        ' grid's z-index, so in pan mode it receives every pointer event before the designer
        ' surface does.
        sb.Append("let panShield=document.getElementById(ids.panShield);").AppendLine()
        sb.Append("if(!panShield){panShield=document.createElement('div');panShield.id=ids.panShield;document.body.appendChild(panShield);}").AppendLine()
        ' touch-action none and user-select none keep the browser's own panning and text selection
        ' from competing with the drag.
        sb.Append("panShield.style.position='fixed';panShield.style.left='0';panShield.style.top='0';panShield.style.width='100vw';panShield.style.height='100vh';panShield.style.background='transparent';panShield.style.zIndex='2147482500';panShield.style.touchAction='none';panShield.style.userSelect='none';").AppendLine()
        sb.Append("panShield.style.pointerEvents=settings.pan?'auto':'none';panShield.style.display=settings.pan?'block':'none';panShield.style.cursor=state.panning?'grabbing':'grab';").AppendLine()
        ' Listeners are attached only once per page load, guarded by state.installed. They use the
        ' shared state and current settings rather than values captured from this run.
        sb.Append("if(!state.installed){").AppendLine()
        sb.Append(" state.installed=true;").AppendLine()
        sb.Append(" const scroller=()=>document.scrollingElement||document.documentElement;").AppendLine()
        ' Releases the SVG's pointer capture and clears the designer's drag globals, so an edit
        ' drag already in progress does not continue once panning starts.
        sb.Append(" const cancelDesignerDragState=function(evt){").AppendLine()
        sb.Append("  const svg=document.getElementById('omrSvg');").AppendLine()
        sb.Append("  try{if(svg&&evt&&svg.hasPointerCapture&&svg.hasPointerCapture(evt.pointerId)){svg.releasePointerCapture(evt.pointerId);}}catch(ex){}").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerPointerId=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerMode=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerActiveObject=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerStart=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerMoveOrigin=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerShapeOrigin=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerTextOrigin=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerBubbleGridOrigin=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerRegistrationMarkOrigin=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerBoxOrigin=null;").AppendLine()
        sb.Append("  window.__omrRuntimeDesignerOverlapPointerDown=null;").AppendLine()
        sb.Append(" };").AppendLine()
        sb.Append(" panShield.addEventListener('pointerdown',function(evt){").AppendLine()
        ' Only the primary button starts a pan, and only while the current settings enable pan
        ' mode.
        sb.Append("  const cfg=window.__omrViewportNavigationSettings;if(!cfg||!cfg.pan||evt.button!==0)return;").AppendLine()
        sb.Append("  cancelDesignerDragState(evt);").AppendLine()
        ' Records the pointer and the scroll position at the start, so each move can be computed
        ' from fixed origins.
        sb.Append("  const s=scroller();state.panning=true;state.pointerId=evt.pointerId;state.startX=evt.clientX;state.startY=evt.clientY;state.startLeft=s.scrollLeft;state.startTop=s.scrollTop;").AppendLine()
        sb.Append("  panShield.style.cursor='grabbing';if(document.body){document.body.classList.add('__omrViewportPanning');}").AppendLine()
        sb.Append("  try{panShield.setPointerCapture(evt.pointerId);}catch(ex){}").AppendLine()
        sb.Append("  evt.preventDefault();evt.stopPropagation();evt.stopImmediatePropagation();").AppendLine()
        sb.Append(" });").AppendLine()
        sb.Append(" panShield.addEventListener('pointermove',function(evt){").AppendLine()
        sb.Append("  if(!state.panning||state.pointerId!==evt.pointerId)return;const s=scroller();").AppendLine()
        ' Scroll equals the start position minus the pointer's displacement. Dragging 50 px to the
        ' right lowers scrollLeft by 50, so the content follows the pointer.
        sb.Append("  s.scrollLeft=state.startLeft-(evt.clientX-state.startX);s.scrollTop=state.startTop-(evt.clientY-state.startY);").AppendLine()
        sb.Append("  evt.preventDefault();evt.stopPropagation();evt.stopImmediatePropagation();").AppendLine()
        sb.Append(" });").AppendLine()
        sb.Append(" const finish=function(evt){").AppendLine()
        ' Events from a different pointer are ignored, but a null event, sent on window blur,
        ' always ends the pan.
        sb.Append("  if(!state.panning)return;if(evt&&state.pointerId!==null&&evt.pointerId!==undefined&&state.pointerId!==evt.pointerId)return;").AppendLine()
        sb.Append("  const oldPointerId=state.pointerId;state.panning=false;state.pointerId=null;panShield.style.cursor='grab';if(document.body){document.body.classList.remove('__omrViewportPanning');}").AppendLine()
        sb.Append("  try{if(oldPointerId!==null&&panShield.hasPointerCapture&&panShield.hasPointerCapture(oldPointerId)){panShield.releasePointerCapture(oldPointerId);}}catch(ex){}").AppendLine()
        sb.Append("  if(evt){evt.preventDefault();evt.stopPropagation();evt.stopImmediatePropagation();}").AppendLine()
        sb.Append(" };").AppendLine()
        sb.Append(" panShield.addEventListener('pointerup',finish);").AppendLine()
        sb.Append(" panShield.addEventListener('pointercancel',finish);").AppendLine()
        ' Losing window focus ends the pan, so a missed pointerup cannot leave the view stuck in
        ' panning.
        sb.Append(" window.addEventListener('blur',function(){finish(null);});").AppendLine()
        sb.Append("}").AppendLine()
        ' If pan mode is switched off mid-drag, the shield is hidden and would never see
        ' pointerup, so the state is reset here.
        sb.Append("if(!settings.pan&&state.panning){state.panning=false;state.pointerId=null;panShield.style.cursor='grab';if(document.body){document.body.classList.remove('__omrViewportPanning');}}").AppendLine()
        sb.Append("panShield.style.pointerEvents=settings.pan?'auto':'none';panShield.style.display=settings.pan?'block':'none';").AppendLine()
        sb.Append("return true;").AppendLine()
        sb.Append("})()")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Rectangle plus viewport size. IsValid requires all four sizes to exceed 1 and does not check
    ''' Left or Top, so a Width of exactly 1 is invalid.
    ''' </summary>
    Private NotInheritable Class OMRTN_CaptureGeometry
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property ViewportWidth As Double
        Public Property ViewportHeight As Double

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Width > 1 AndAlso Height > 1 AndAlso ViewportWidth > 1 AndAlso ViewportHeight > 1
            End Get
        End Property
    End Class
    ' ==================================================================================
    ' -- region history runtime state and snapshot model
    ' ==================================================================================
    Private NotInheritable Class OMRDesignerHistoryEntry
        ''' <summary>
        ''' One undo step: layout JSON before and after the change, with the selection on each side,
        ''' so both undo and redo can restore the selection. Every string defaults to empty rather
        ''' than Nothing.
        ''' </summary>
        Public Property Description As String = String.Empty
        Public Property BeforeLayoutJson As String = String.Empty
        Public Property AfterLayoutJson As String = String.Empty
        Public Property BeforeSelectedObjectId As String = String.Empty
        Public Property AfterSelectedObjectId As String = String.Empty
    End Class

    ' ==================================================================================
    ' -- region runtime clipboard state and payload model
    ' ==================================================================================
    Private NotInheritable Class RuntimeDesignerClipboardPayload
        ''' <summary>
        ''' A copied object's kind and JSON, with its source id, stacking order and anchor position
        ''' in millimetres. Every string defaults to empty.
        ''' </summary>
        Public Property ObjectKind As String = String.Empty
        Public Property ObjectJson As String = String.Empty
        Public Property SourceObjectId As String = String.Empty
        Public Property SourceZIndex As Integer
        Public Property SourceAnchorXmm As Double
        Public Property SourceAnchorYmm As Double
    End Class

End Class
