' Builds and keeps a two-by-two table layout inside the page viewport. The layout holds an
' optional horizontal ruler across the top, an optional vertical ruler down the left, a corner
' panel where they meet, and a host panel for the web view. EnsureMeasurementRulerControls lazily
' creates or recreates these controls and moves the web view into the host.
' ApplyMeasurementRulerLayout calls it first, then sizes the ruler row and column from the show
' flags. Separately, it generates a script that draws crosshair lines over the page element, and
' it stores runtime measurement settings before handing them to the document whenever they change,
' pointer input is deactivated, or the web view becomes ready.
Imports System.Globalization
Imports System.Text

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Can run repeatedly: each control is created only when its field is empty or disposed. The
    ''' rulers, corner and host are created before the layout because the layout's first build
    ''' places them into its cells.
    ''' </summary>
    Private Sub EnsureMeasurementRulerControls()

        ' With no usable viewport there is nothing to attach to, so the method returns and leaves
        ' every field untouched.
        If PanelPageViewport Is Nothing OrElse PanelPageViewport.IsDisposed Then

            Return

        End If

        ' The padding snapshot below is taken after this call, so it reflects whatever padding
        ' this call leaves in place.
        NormalizeMeasurementViewportSpacing()

        ' The flag limits the capture to the first successful call; later calls never overwrite
        ' the stored original padding.
        If Not _measurementOriginalViewportPaddingCaptured Then

            _measurementOriginalViewportPadding = PanelPageViewport.Padding
            _measurementOriginalViewportPaddingCaptured = True

        End If

        If _measurementHorizontalRuler Is Nothing OrElse _measurementHorizontalRuler.IsDisposed Then

            ' Rulers start hidden; ApplyMeasurementRulerLayout sets their visibility from the show
            ' flags.
            _measurementHorizontalRuler = New MeasurementRulerControl(True) With {
                .Name = "MeasurementHorizontalRuler",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0),
                .Visible = False,
                .TabStop = False
            }

        End If

        If _measurementVerticalRuler Is Nothing OrElse _measurementVerticalRuler.IsDisposed Then

            _measurementVerticalRuler = New MeasurementRulerControl(False) With {
                .Name = "MeasurementVerticalRuler",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0),
                .Visible = False,
                .TabStop = False
            }

        End If

        If _measurementRulerCorner Is Nothing OrElse _measurementRulerCorner.IsDisposed Then

            ' Fills the top-left cell where the rulers meet and uses the ruler background color,
            ' so that square matches the rulers beside it.
            _measurementRulerCorner = New Panel() With {
                .Name = "MeasurementRulerCorner",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0),
                .BackColor = MeasurementRulerControl.RulerBackgroundColor,
                .Visible = False,
                .TabStop = False
            }

        End If

        If _measurementWebViewHost Is Nothing OrElse _measurementWebViewHost.IsDisposed Then

            ' Takes the viewport's back color so any area the web view does not cover blends with
            ' the viewport.
            _measurementWebViewHost = New Panel() With {
                .Name = "MeasurementWebViewHost",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0),
                .Padding = New Padding(0),
                .BackColor = PanelPageViewport.BackColor,
                .TabStop = False
            }

        End If

        If _measurementViewportLayout Is Nothing OrElse _measurementViewportLayout.IsDisposed Then

            ' Column 0 and row 0 start at zero absolute size, so the rulers take no space until
            ' ApplyMeasurementRulerLayout sizes them. Cell (1,1) gets the full remaining 100
            ' percent.
            _measurementViewportLayout = New TableLayoutPanel() With {
                .Name = "MeasurementViewportLayout",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0),
                .Padding = New Padding(0),
                .BackColor = PanelPageViewport.BackColor,
                .CellBorderStyle = TableLayoutPanelCellBorderStyle.None,
                .ColumnCount = 2,
                .RowCount = 2,
                .TabStop = False
            }

            _measurementViewportLayout.ColumnStyles.Clear()
            _measurementViewportLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0))
            _measurementViewportLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            _measurementViewportLayout.RowStyles.Clear()
            _measurementViewportLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))
            _measurementViewportLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            ' Controls.Add takes column then row: corner at (0,0), horizontal ruler at (1,0),
            ' vertical ruler at (0,1), web view host at (1,1).
            _measurementViewportLayout.Controls.Add(_measurementRulerCorner, 0, 0)
            _measurementViewportLayout.Controls.Add(_measurementHorizontalRuler, 1, 0)
            _measurementViewportLayout.Controls.Add(_measurementVerticalRuler, 0, 1)
            _measurementViewportLayout.Controls.Add(_measurementWebViewHost, 1, 1)

            PanelPageViewport.Controls.Add(_measurementViewportLayout)

        End If

        ' Covers a layout that still exists but is no longer a child of the viewport, for example
        ' after being removed, and puts it back.
        If Not Object.ReferenceEquals(_measurementViewportLayout.Parent, PanelPageViewport) Then

            PanelPageViewport.Controls.Add(_measurementViewportLayout)

        End If

        NormalizeMeasurementViewportSpacing()

        ' The web view is reparented only when it sits outside the host, and dock and margin are
        ' reset with the move. If it is already inside, only Fill docking is reasserted.
        If _webView IsNot Nothing AndAlso
           Not _webView.IsDisposed AndAlso
           Not Object.ReferenceEquals(_webView.Parent, _measurementWebViewHost) Then

            _webView.Parent = _measurementWebViewHost
            _webView.Dock = DockStyle.Fill
            _webView.Margin = New Padding(0)

        ElseIf _webView IsNot Nothing AndAlso
               Not _webView.IsDisposed Then

            _webView.Dock = DockStyle.Fill

        End If

        ' Puts the layout at the top of the viewport's z-order, above any other children there.
        _measurementViewportLayout.BringToFront()

    End Sub

    ''' <summary>
    ''' Applies the show flags: a shown ruler gets a 24-pixel row or column, a hidden one gets 0.
    ''' Example: horizontal shown and vertical hidden gives row 0 height 24, column 0 width 0, and
    ''' the corner hidden.
    ''' </summary>
    Private Sub ApplyMeasurementRulerLayout()

        If PanelPageViewport Is Nothing OrElse PanelPageViewport.IsDisposed Then

            Return

        End If

        EnsureMeasurementRulerControls()

        ' Guards against EnsureMeasurementRulerControls having returned early without building the
        ' layout.
        If _measurementViewportLayout Is Nothing OrElse
           _measurementViewportLayout.IsDisposed Then

            Return

        End If

        NormalizeMeasurementViewportSpacing()

        Dim verticalRulerWidth As Single =
            If(_measurementShowVerticalRuler, 24.0F, 0.0F)

        Dim horizontalRulerHeight As Single =
            If(_measurementShowHorizontalRuler, 24.0F, 0.0F)

        ' Batches the style changes into one layout pass. The Finally block resumes layout even if
        ' a step throws, so the layout is never left suspended.
        _measurementViewportLayout.SuspendLayout()

        Try

            _measurementViewportLayout.ColumnStyles(0).SizeType = SizeType.Absolute
            _measurementViewportLayout.ColumnStyles(0).Width = verticalRulerWidth

            _measurementViewportLayout.ColumnStyles(1).SizeType = SizeType.Percent
            _measurementViewportLayout.ColumnStyles(1).Width = 100

            _measurementViewportLayout.RowStyles(0).SizeType = SizeType.Absolute
            _measurementViewportLayout.RowStyles(0).Height = horizontalRulerHeight

            _measurementViewportLayout.RowStyles(1).SizeType = SizeType.Percent
            _measurementViewportLayout.RowStyles(1).Height = 100

            _measurementHorizontalRuler.Visible =
                _measurementShowHorizontalRuler

            _measurementVerticalRuler.Visible =
                _measurementShowVerticalRuler

            ' The corner only shows when both rulers do; with either hidden, its cell has zero
            ' width or height anyway.
            _measurementRulerCorner.Visible =
                _measurementShowHorizontalRuler AndAlso
                _measurementShowVerticalRuler

            If _webView IsNot Nothing AndAlso
               Not _webView.IsDisposed Then

                If Not Object.ReferenceEquals(
                   _webView.Parent,
                   _measurementWebViewHost
               ) Then

                    _webView.Parent = _measurementWebViewHost

                End If

                _webView.Dock = DockStyle.Fill
                ' Raises the web view within the host so nothing else in that panel covers it.
                _webView.BringToFront()

            End If

        Finally

            _measurementViewportLayout.ResumeLayout(True)

        End Try

        _measurementViewportLayout.BringToFront()

        ' Forces the rulers and corner to repaint at their new sizes.
        _measurementHorizontalRuler.Invalidate()
        _measurementVerticalRuler.Invalidate()
        _measurementRulerCorner.Invalidate()

    End Sub

    ''' <summary>
    ''' Formats the RGB channels as uppercase hex and drops alpha. Example: Color.FromArgb(128, 255,
    ''' 0, 16) gives "#FF0010".
    ''' </summary>
    Private Shared Function ColorToMeasurementCss(colorValue As Color) As String

        Return String.Format(
            CultureInfo.InvariantCulture,
            "#{0:X2}{1:X2}{2:X2}",
            colorValue.R,
            colorValue.G,
            colorValue.B
        )

    End Function

    ''' <summary>
    ''' Returns a self-invoking script expression that evaluates to true. settingsJson is inserted
    ''' verbatim as an object literal, and the script reads its crosshair, xColor and yColor
    ''' members.
    ''' </summary>
    Private Shared Function BuildMeasurementCrosshairJavaScript(
        settingsJson As String
    ) As String

        Dim builder As New StringBuilder(12000)

        builder.Append("(() => {").AppendLine()
        builder.Append("const settings=").Append(settingsJson).Append(";").AppendLine()
        ' Removes any element whose id starts with __omrViewportMeasurementGuides before the
        ' crosshair is drawn.
        builder.Append("Array.from(document.querySelectorAll('[id^=""__omrViewportMeasurementGuides""]')).forEach(function(el){el.remove();});").AppendLine()

        builder.Append("const NS='__omrMeasurementCrosshair';").AppendLine()
        builder.Append("const ids={x:NS+'XAxis',y:NS+'YAxis',style:NS+'Style'};").AppendLine()

        ' The pointer state lives on window, so a second injection into the same page keeps the
        ' last pointer position instead of starting over.
        builder.Append("let state=window.__omrMeasurementCrosshairState;").AppendLine()
        builder.Append("if(!state){state={lastClientX:null,lastClientY:null,inside:false};window.__omrMeasurementCrosshairState=state;}").AppendLine()

        builder.Append("function ensureStyle(){").AppendLine()
        builder.Append(" let s=document.getElementById(ids.style);").AppendLine()
        builder.Append(" if(!s){s=document.createElement('style');s.id=ids.style;document.head.appendChild(s);}").AppendLine()
        ' A print media rule hides both lines so they never appear on printed output.
        builder.Append(" s.textContent='@media print{#'+ids.x+',#'+ids.y+'{display:none!important;}}';").AppendLine()
        builder.Append("}").AppendLine()

        builder.Append("function ensureLine(id){").AppendLine()
        builder.Append(" let el=document.getElementById(id);").AppendLine()
        builder.Append(" if(!el){el=document.createElement('div');el.id=id;document.body.appendChild(el);}").AppendLine()
        ' Lines are absolutely positioned in document coordinates. pointer-events none lets clicks
        ' pass through to the page, and the very high z-index keeps the lines above page content.
        builder.Append(" el.style.position='absolute';el.style.pointerEvents='none';el.style.boxSizing='border-box';el.style.zIndex='2147483000';").AppendLine()
        builder.Append(" return el;").AppendLine()
        builder.Append("}").AppendLine()

        builder.Append("const xLine=ensureLine(ids.x),yLine=ensureLine(ids.y);").AppendLine()
        builder.Append("ensureStyle();").AppendLine()

        ' xLine is the 1-pixel-high horizontal line and yLine the 1-pixel-wide vertical line, each
        ' colored from settings.
        builder.Append("xLine.style.height='1px';xLine.style.background=settings.xColor;").AppendLine()
        builder.Append("yLine.style.width='1px';yLine.style.background=settings.yColor;").AppendLine()

        builder.Append("function page(){return document.querySelector('.omr-page');}").AppendLine()

        builder.Append("function syncCrosshair(){").AppendLine()
        builder.Append(" const p=page();").AppendLine()
        ' Hides both lines when there is no page element, crosshair is turned off, or the pointer
        ' was last outside the page.
        builder.Append(" if(!p||!settings.crosshair||!state.inside){xLine.style.display='none';yLine.style.display='none';return;}").AppendLine()
        builder.Append(" const r=p.getBoundingClientRect();").AppendLine()
        builder.Append(" const cx=state.lastClientX,cy=state.lastClientY;").AppendLine()
        ' Rechecks the stored pointer against the page's current rectangle, because scrolling or
        ' resizing can move the page under a still pointer. Example: r.left=100, r.right=900,
        ' cx=950 clears inside and hides the lines.
        builder.Append(" if(cx===null||cy===null||cx<r.left||cx>r.right||cy<r.top||cy>r.bottom){state.inside=false;xLine.style.display='none';yLine.style.display='none';return;}").AppendLine()
        ' Client coordinates are viewport-relative, so scroll offsets are added to get document
        ' positions. Example: scrollY=300 and cy=120 put xLine at top 420px.
        builder.Append(" const left=window.scrollX+r.left,top=window.scrollY+r.top;").AppendLine()
        builder.Append(" xLine.style.display='block';xLine.style.left=left+'px';xLine.style.top=(window.scrollY+cy)+'px';xLine.style.width=r.width+'px';").AppendLine()
        builder.Append(" yLine.style.display='block';yLine.style.left=(window.scrollX+cx)+'px';yLine.style.top=top+'px';yLine.style.height=r.height+'px';").AppendLine()
        builder.Append("}").AppendLine()

        ' Settings and the sync function are republished on every run. The listeners, installed
        ' once, call through window.__omrMeasurementCrosshairSync, so later injections change
        ' behaviour without adding more listeners.
        builder.Append("window.__omrMeasurementCrosshairSettings=settings;").AppendLine()
        builder.Append("window.__omrMeasurementCrosshairSync=syncCrosshair;").AppendLine()

        builder.Append("if(!window.__omrMeasurementCrosshairHandlersInstalled){").AppendLine()
        builder.Append(" window.__omrMeasurementCrosshairHandlersInstalled=true;").AppendLine()
        ' Listeners use the capture phase, so they run before page handlers that might stop
        ' propagation. The inside test includes the page edges, and the MutationObserver resyncs
        ' when body content changes.
        builder.Append(" document.addEventListener('pointermove',function(evt){const p=page();if(!p)return;const r=p.getBoundingClientRect();state.lastClientX=evt.clientX;state.lastClientY=evt.clientY;state.inside=evt.clientX>=r.left&&evt.clientX<=r.right&&evt.clientY>=r.top&&evt.clientY<=r.bottom;if(window.__omrMeasurementCrosshairSync)window.__omrMeasurementCrosshairSync();},true);").AppendLine()
        builder.Append(" document.addEventListener('pointerleave',function(){state.inside=false;if(window.__omrMeasurementCrosshairSync)window.__omrMeasurementCrosshairSync();},true);").AppendLine()
        builder.Append(" window.addEventListener('resize',function(){if(window.__omrMeasurementCrosshairSync)window.__omrMeasurementCrosshairSync();});").AppendLine()
        builder.Append(" window.addEventListener('scroll',function(){if(window.__omrMeasurementCrosshairSync)window.__omrMeasurementCrosshairSync();},true);").AppendLine()
        builder.Append(" new MutationObserver(function(){if(window.__omrMeasurementCrosshairSync)window.__omrMeasurementCrosshairSync();}).observe(document.body,{childList:true,subtree:true});").AppendLine()
        builder.Append("}").AppendLine()

        ' Syncs immediately so the lines reflect the new settings without waiting for pointer
        ' movement.
        builder.Append("syncCrosshair();return true;").AppendLine()
        builder.Append("})()")

        Return builder.ToString()

    End Function

    ''' <summary>
    ''' Stores all five settings in fields first, so the apply call, and any later navigation
    ''' handled by the hook, use these values.
    ''' </summary>
    Public Sub ConfigureRuntimeMeasurementTools(
    toolMode As OMRMeasurementToolMode,
    showHorizontalCenter As Boolean,
    showVerticalCenter As Boolean,
    displayMode As OMRMeasurementDisplayMode,
    measurementColor As Color
)

        _runtimeMeasurementToolMode = toolMode
        _runtimeMeasurementShowHorizontalCenter = showHorizontalCenter
        _runtimeMeasurementShowVerticalCenter = showVerticalCenter
        _runtimeMeasurementDisplayMode = displayMode
        _runtimeMeasurementColor = measurementColor

        EnsureRuntimeMeasurementToolsNavigationHook()
        ApplyRuntimeMeasurementToolsToDocumentAsync()

    End Sub

    ''' <summary>
    ''' Only the tool mode is reset to None; the center flags, display mode and color stay as they
    ''' were.
    ''' </summary>
    Public Sub DeactivateRuntimeMeasurementPointerInput()

        _runtimeMeasurementToolMode =
        OMRMeasurementToolMode.None

        EnsureRuntimeMeasurementToolsNavigationHook()
        ApplyRuntimeMeasurementToolsToDocumentAsync()

    End Sub

    ''' <summary>
    ''' Earlier hook attempts return early while _webView is missing, so readiness is the point
    ''' where the hook can attach and the current settings can be applied.
    ''' </summary>
    Private Sub UserControlOMRPageDesigner_MeasurementTools_WebViewReady(sender As Object, e As EventArgs) Handles Me.WebViewReady

        EnsureRuntimeMeasurementToolsNavigationHook()
        ApplyRuntimeMeasurementToolsToDocumentAsync()

    End Sub

    ''' <summary>
    ''' The flag keeps the NavigationCompleted handler from being attached more than once, which
    ''' would otherwise run it several times per navigation. When _webView is missing, the flag
    ''' stays false so a later call can retry.
    ''' </summary>
    Private Sub EnsureRuntimeMeasurementToolsNavigationHook()

        If _runtimeMeasurementToolsNavigationHooked Then

            Return

        End If

        If _webView Is Nothing OrElse
       _webView.IsDisposed Then

            Return

        End If

        AddHandler _webView.NavigationCompleted,
        AddressOf RuntimeMeasurementTools_WebViewNavigationCompleted

        _runtimeMeasurementToolsNavigationHooked = True

    End Sub

    ''' <summary>
    ''' Same #RRGGBB formatting as ColorToMeasurementCss, with alpha ignored.
    ''' </summary>
    Private Shared Function RuntimeMeasurementColorToCss(
    colorValue As Color
) As String

        Return String.Format(
        CultureInfo.InvariantCulture,
        "#{0:X2}{1:X2}{2:X2}",
        colorValue.R,
        colorValue.G,
        colorValue.B
    )

    End Function

End Class
