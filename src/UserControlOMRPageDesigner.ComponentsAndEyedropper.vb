' Configures the page designer's bubble grids and its embedded browser view. One group of shared
' helpers copies, clones, styles and places bubble grids on a 210 × 297 mm page. Each placement
' check adds the grid's visual margins to its width and height. The other members inject
' JavaScript for an eyedropper mode and a viewport focus mode into the web view, and read the
' messages the page posts back through JSON reader helpers. They also hook web view and panel
' events once each, guarded by flags, so the measurement guides and focus bridge can be re-applied
' after navigation, resize or a settings change.
Imports System.IO
Imports System.Text
Imports System.Text.Json

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Try/Finally makes sure the base class is disposed even if disposing the designer
        ' component container throws.
        Try
            ' Managed components are released only on an explicit Dispose, not when called from a
            ' finalizer (disposing False).
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        PanelPageViewport = New Panel()
        SuspendLayout()
        ' 
        ' PanelPageViewport
        ' 
        PanelPageViewport.AutoScroll = True
        PanelPageViewport.BackColor = SystemColors.Control
        PanelPageViewport.Dock = DockStyle.Fill
        PanelPageViewport.Location = New Point(40, 40)
        PanelPageViewport.Margin = New Padding(0)
        PanelPageViewport.Name = "PanelPageViewport"
        PanelPageViewport.Padding = New Padding(40)
        PanelPageViewport.Size = New Size(1582, 631)
        PanelPageViewport.TabIndex = 0
        ' 
        ' UserControlOMRPageDesigner
        ' 
        AutoScaleDimensions = New SizeF(23F, 57F)
        AutoScaleMode = AutoScaleMode.Font
        AutoScroll = True
        Controls.Add(PanelPageViewport)
        Margin = New Padding(0)
        Name = "UserControlOMRPageDesigner"
        Padding = New Padding(40)
        Size = New Size(1662, 711)
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Copies the shared look of a style preset onto one grid. Sizes are clamped first, so
    ''' out-of-range preset values never reach the grid.
    ''' </summary>
    Private Shared Sub ApplySharedBubbleAppearanceToOneGrid(bubbleGrid As OMRBubbleGridLayoutItem, styleSource As OMRBubbleGridPreset)
        If bubbleGrid Is Nothing OrElse styleSource Is Nothing Then Return

        Dim bubbleDiameter = OMRBubblePresetSizing.ClampBubbleDiameterMm(styleSource.BubbleDiameterMm)
        Dim borderWidth = OMRBubblePresetSizing.ClampBorderWidthMm(styleSource.BorderWidthMm)
        Dim fontFamily = OMRBubbleTextSizing.NormalizeFontFamilyName(styleSource.LabelFontFamily)
        Dim labelFontSize = OMRBubblePresetSizing.ClampLabelFontSizePt(styleSource.LabelFontSizePt)
        ' Gaps are held between 0 and 20 mm. A gap of 25 becomes 20, and a negative gap becomes 0.
        Dim horizontalGap = Math.Max(0.0, Math.Min(20.0, styleSource.HorizontalBubbleGapMm))
        Dim verticalGap = Math.Max(0.0, Math.Min(20.0, styleSource.VerticalBubbleGapMm))

        ' The snapshot is not written back to the grid. It exists only so
        ' CalculateInsideLabelFontSizePt below sees the new diameter, font and placement together
        ' with the grid's other current settings.
        Dim stylePreset = CreateBubbleGridPresetSnapshot(bubbleGrid)
        stylePreset.BubbleDiameterMm = bubbleDiameter
        stylePreset.BorderWidthMm = borderWidth
        stylePreset.BubbleFillColorArgb = styleSource.BubbleFillColorArgb
        stylePreset.BubbleBorderColorArgb = styleSource.BubbleBorderColorArgb
        stylePreset.LabelFontFamily = fontFamily
        stylePreset.LabelFontSizePt = labelFontSize
        stylePreset.LabelBold = styleSource.LabelBold
        stylePreset.RowLabelTextColorArgb = styleSource.RowLabelTextColorArgb
        stylePreset.ColumnLabelTextColorArgb = styleSource.ColumnLabelTextColorArgb
        stylePreset.RowLabelPosition = styleSource.RowLabelPosition
        stylePreset.ColumnLabelPlacement = styleSource.ColumnLabelPlacement
        ' The single TextColorArgb takes the row colour, and HasSeparatedTextColors marks that row
        ' and column colours are held apart.
        stylePreset.TextColorArgb = styleSource.RowLabelTextColorArgb
        stylePreset.HasSeparatedTextColors = True

        bubbleGrid.BubbleDiameterMm = bubbleDiameter
        ' Spacing is centre to centre, so it is diameter plus gap. With a clamped diameter of 5 mm
        ' and a horizontal gap of 2.5 mm, centres sit 7.5 mm apart.
        bubbleGrid.HorizontalCenterSpacingMm = bubbleDiameter + horizontalGap
        bubbleGrid.VerticalCenterSpacingMm = bubbleDiameter + verticalGap
        bubbleGrid.BorderColorArgb = styleSource.BubbleBorderColorArgb
        bubbleGrid.BorderWidthMm = borderWidth
        bubbleGrid.FillColorArgb = styleSource.BubbleFillColorArgb
        bubbleGrid.LabelFontFamily = fontFamily
        bubbleGrid.LabelBold = styleSource.LabelBold
        bubbleGrid.RowLabelColorArgb = styleSource.RowLabelTextColorArgb
        ' LabelColorArgb and ColumnLabelColorArgb both take the column colour, so inside-bubble
        ' labels and labels above the grid match.
        bubbleGrid.LabelColorArgb = styleSource.ColumnLabelTextColorArgb
        bubbleGrid.ColumnLabelColorArgb = styleSource.ColumnLabelTextColorArgb
        bubbleGrid.RowLabelPosition = styleSource.RowLabelPosition

        ' Only InsideBubble and AboveGrid change numbering. For any other placement the grid keeps
        ' its numbering, and both ShowLabels and ShowColumnLabels end up False.
        If styleSource.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble Then
            bubbleGrid.NumberingType = styleSource.ColumnLabelNumberingType
            ' Inside-bubble labels restart on each row, so every answer row shows the same option
            ' sequence.
            bubbleGrid.NumberingMode = OMRBubbleNumberingMode.RepeatPerRow
            bubbleGrid.StartNumber = styleSource.ColumnLabelStartValue
            ' A missing custom sequence is stored as an empty string rather than Nothing.
            bubbleGrid.CustomSequence = If(styleSource.ColumnLabelCustomSequence, String.Empty)
        ElseIf styleSource.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid Then
            bubbleGrid.ColumnLabelNumberingType = styleSource.ColumnLabelNumberingType
            bubbleGrid.ColumnLabelStartValue = styleSource.ColumnLabelStartValue
            bubbleGrid.ColumnLabelCustomSequence = If(styleSource.ColumnLabelCustomSequence, String.Empty)
            bubbleGrid.ColumnLabelPosition = OMRBubbleColumnLabelPosition.Top
        End If

        bubbleGrid.ShowLabels = styleSource.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble
        bubbleGrid.ShowColumnLabels = styleSource.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid
        ' Labels inside bubbles get a size computed from the snapshot so they fit the bubble.
        ' Otherwise the clamped preset font size is used as is.
        bubbleGrid.LabelFontSizePt = If(bubbleGrid.ShowLabels, OMRBubblePresetSizing.CalculateInsideLabelFontSizePt(stylePreset), labelFontSize)
    End Sub

    ''' <summary>
    ''' A new grid is snapshotted, LoadStyle is given that snapshot, and ApplyToPreset writes the
    ''' loaded style back into it. The updated snapshot then serves as the style source, so a new
    ''' grid goes through the same clamping as any restyled grid.
    ''' </summary>
    Private Shared Sub ApplySharedStyleToNewDefaultBubbleGrid(bubbleGrid As OMRBubbleGridLayoutItem)
        If bubbleGrid Is Nothing Then Return

        Dim stylePreset = CreateBubbleGridPresetSnapshot(bubbleGrid)
        OMRBubbleSharedStyleStore.LoadStyle(stylePreset).ApplyToPreset(stylePreset)
        ApplySharedBubbleAppearanceToOneGrid(bubbleGrid, stylePreset)
    End Sub

    ''' <summary>
    ''' The grid fits when its box, widened by the visual margins on every side, lies inside 0–210
    ''' mm horizontally and 0–297 mm vertically. Example: LeftMm 10, left margin 4 gives 6 ≥ 0, and
    ''' width 180 plus right margin 3 gives 193 ≤ 210.
    ''' </summary>
    Private Shared Function BubbleGridFitsCurrentPagePosition(bubbleGrid As OMRBubbleGridLayoutItem) As Boolean
        If bubbleGrid Is Nothing Then Return False

        Dim bubbleWidthMm = OMRPageSurface.GetBubbleGridWidthMillimeters(bubbleGrid)
        Dim bubbleHeightMm = OMRPageSurface.GetBubbleGridHeightMillimeters(bubbleGrid)
        Dim leftVisualMargin = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
        Dim rightVisualMargin = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
        Dim topVisualMargin = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
        Dim bottomVisualMargin = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)
        ' The 0.0001 mm tolerance absorbs floating-point rounding. Without it, a grid clamped
        ' exactly to an edge could be reported as not fitting.
        Return bubbleGrid.LeftMm - leftVisualMargin >= -0.0001 AndAlso
               bubbleGrid.TopMm - topVisualMargin >= -0.0001 AndAlso
               bubbleGrid.LeftMm + bubbleWidthMm + rightVisualMargin <= 210.0001 AndAlso
               bubbleGrid.TopMm + bubbleHeightMm + bottomVisualMargin <= 297.0001
    End Function

    ''' <summary>
    ''' Moves a grid back onto the page if it can fit. It returns False without moving anything when
    ''' the grid plus its margins is larger than the page on either axis.
    ''' </summary>
    Private Shared Function TryMoveBubbleGridInsidePage(bubbleGrid As OMRBubbleGridLayoutItem) As Boolean
        If bubbleGrid Is Nothing Then Return False

        Dim bubbleWidthMm = OMRPageSurface.GetBubbleGridWidthMillimeters(bubbleGrid)
        Dim bubbleHeightMm = OMRPageSurface.GetBubbleGridHeightMillimeters(bubbleGrid)
        Dim leftVisualMargin = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
        Dim rightVisualMargin = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
        Dim topVisualMargin = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
        Dim bottomVisualMargin = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)
        Dim pageWidthMm As Double = 210.0
        Dim pageHeightMm As Double = 297.0

        Dim totalWidthMm = leftVisualMargin + bubbleWidthMm + rightVisualMargin
        Dim totalHeightMm = topVisualMargin + bubbleHeightMm + bottomVisualMargin
        ' This size check must come before clamping. For an oversized grid the max bound would
        ' fall below the min bound, and no position would be valid.
        If totalWidthMm > pageWidthMm + 0.0001 OrElse totalHeightMm > pageHeightMm + 0.0001 Then
            Return False
        End If

        Dim minLeftMm = leftVisualMargin
        Dim maxLeftMm = pageWidthMm - bubbleWidthMm - rightVisualMargin
        Dim minTopMm = topVisualMargin
        Dim maxTopMm = pageHeightMm - bubbleHeightMm - bottomVisualMargin

        ' Max is applied after Min, so the lower bound wins. Example: width 150, margins 5 and 5,
        ' LeftMm 80 gives a max of 55, so LeftMm becomes 55.
        bubbleGrid.LeftMm = Math.Max(minLeftMm, Math.Min(maxLeftMm, bubbleGrid.LeftMm))
        bubbleGrid.TopMm = Math.Max(minTopMm, Math.Min(maxTopMm, bubbleGrid.TopMm))
        ' The result is re-checked with the same tolerance-based test rather than assumed, so the
        ' caller gets the fit rule of BubbleGridFitsCurrentPagePosition.
        Return BubbleGridFitsCurrentPagePosition(bubbleGrid)
    End Function

    ''' <summary>
    ''' Copies layout, numbering, label and bubble appearance settings only. Id, Name, position,
    ''' BubbleShape, Opacity, IsVisible, IsLocked and ZIndex of the target are left untouched, so
    ''' the target keeps its identity and place on the page.
    ''' </summary>
    Private Shared Sub CopyEditableBubbleGridSettings(source As OMRBubbleGridLayoutItem, target As OMRBubbleGridLayoutItem)
        If source Is Nothing OrElse target Is Nothing Then Return

        target.RowCount = source.RowCount
        target.ScorePerQuestion = source.ScorePerQuestion
        target.ColumnCount = source.ColumnCount
        target.SplitMode = source.SplitMode
        target.SplitValue = source.SplitValue
        target.SectionDirection = source.SectionDirection
        target.SectionGapMm = source.SectionGapMm
        target.ShowSectionFrames = source.ShowSectionFrames
        target.SectionFrameColorArgb = source.SectionFrameColorArgb
        target.SectionFrameWidthMm = source.SectionFrameWidthMm
        target.FlowDirection = source.FlowDirection
        target.HorizontalDirection = source.HorizontalDirection
        target.VerticalDirection = source.VerticalDirection
        target.AnswerOrientation = source.AnswerOrientation
        target.StyleScope = source.StyleScope
        target.NumberingType = source.NumberingType
        target.NumberingMode = source.NumberingMode
        target.StartNumber = source.StartNumber
        target.CustomSequence = source.CustomSequence
        target.ShowRowLabels = source.ShowRowLabels
        target.RowLabelNumberingType = source.RowLabelNumberingType
        target.RowLabelStartValue = source.RowLabelStartValue
        target.RowLabelCustomSequence = source.RowLabelCustomSequence
        target.RowLabelColorArgb = source.RowLabelColorArgb
        target.RowLabelPosition = source.RowLabelPosition
        target.ShowColumnLabels = source.ShowColumnLabels
        target.ColumnLabelNumberingType = source.ColumnLabelNumberingType
        target.ColumnLabelStartValue = source.ColumnLabelStartValue
        target.ColumnLabelCustomSequence = source.ColumnLabelCustomSequence
        target.ColumnLabelColorArgb = source.ColumnLabelColorArgb
        target.ColumnLabelPosition = source.ColumnLabelPosition
        target.BubbleDiameterMm = source.BubbleDiameterMm
        target.HorizontalCenterSpacingMm = source.HorizontalCenterSpacingMm
        target.VerticalCenterSpacingMm = source.VerticalCenterSpacingMm
        target.BorderColorArgb = source.BorderColorArgb
        target.BorderWidthMm = source.BorderWidthMm
        target.FillColorArgb = source.FillColorArgb
        target.ShowLabels = source.ShowLabels
        target.LabelFontFamily = source.LabelFontFamily
        target.LabelFontSizePt = source.LabelFontSizePt
        target.LabelColorArgb = source.LabelColorArgb
        target.LabelBold = source.LabelBold
    End Sub

    ''' <summary>
    ''' Returns a new grid with every listed property copied, including Id. The clone therefore
    ''' carries the source's identity, and callers that add it as a separate item must assign a new
    ''' Id themselves.
    ''' </summary>
    Private Shared Function CloneBubbleGridLayoutItem(source As OMRBubbleGridLayoutItem) As OMRBubbleGridLayoutItem
        If source Is Nothing Then Return Nothing

        Return New OMRBubbleGridLayoutItem() With {
            .Id = source.Id,
            .Name = source.Name,
            .LeftMm = source.LeftMm,
            .TopMm = source.TopMm,
            .RowCount = source.RowCount,
            .ScorePerQuestion = source.ScorePerQuestion,
            .ColumnCount = source.ColumnCount,
            .SplitMode = source.SplitMode,
            .SplitValue = source.SplitValue,
            .SectionDirection = source.SectionDirection,
            .SectionGapMm = source.SectionGapMm,
            .ShowSectionFrames = source.ShowSectionFrames,
            .SectionFrameColorArgb = source.SectionFrameColorArgb,
            .SectionFrameWidthMm = source.SectionFrameWidthMm,
            .FlowDirection = source.FlowDirection,
            .HorizontalDirection = source.HorizontalDirection,
            .VerticalDirection = source.VerticalDirection,
            .AnswerOrientation = source.AnswerOrientation,
            .StyleScope = source.StyleScope,
            .NumberingType = source.NumberingType,
            .NumberingMode = source.NumberingMode,
            .StartNumber = source.StartNumber,
            .CustomSequence = source.CustomSequence,
            .ShowRowLabels = source.ShowRowLabels,
            .RowLabelNumberingType = source.RowLabelNumberingType,
            .RowLabelStartValue = source.RowLabelStartValue,
            .RowLabelCustomSequence = source.RowLabelCustomSequence,
            .RowLabelColorArgb = source.RowLabelColorArgb,
            .RowLabelPosition = source.RowLabelPosition,
            .ShowColumnLabels = source.ShowColumnLabels,
            .ColumnLabelNumberingType = source.ColumnLabelNumberingType,
            .ColumnLabelStartValue = source.ColumnLabelStartValue,
            .ColumnLabelCustomSequence = source.ColumnLabelCustomSequence,
            .ColumnLabelColorArgb = source.ColumnLabelColorArgb,
            .ColumnLabelPosition = source.ColumnLabelPosition,
            .BubbleShape = source.BubbleShape,
            .BubbleDiameterMm = source.BubbleDiameterMm,
            .HorizontalCenterSpacingMm = source.HorizontalCenterSpacingMm,
            .VerticalCenterSpacingMm = source.VerticalCenterSpacingMm,
            .BorderColorArgb = source.BorderColorArgb,
            .BorderWidthMm = source.BorderWidthMm,
            .FillColorArgb = source.FillColorArgb,
            .ShowLabels = source.ShowLabels,
            .LabelFontFamily = source.LabelFontFamily,
            .LabelFontSizePt = source.LabelFontSizePt,
            .LabelColorArgb = source.LabelColorArgb,
            .LabelBold = source.LabelBold,
            .Opacity = source.Opacity,
            .IsVisible = source.IsVisible,
            .IsLocked = source.IsLocked,
            .ZIndex = source.ZIndex
        }
    End Function

    ''' <summary>
    ''' Drops one column at a time while the width plus left and right margins exceeds 210 mm, then
    ''' does the same for rows against 297 mm. The measurement calls are re-evaluated on every pass,
    ''' so each reduction is seen at once. A single column or row is never removed, so a one-column
    ''' grid may still be too wide.
    ''' </summary>
    Private Shared Sub ClampPresetBubbleGridCountsToPage(bubbleGrid As OMRBubbleGridLayoutItem)
        If bubbleGrid Is Nothing Then Return

        While bubbleGrid.ColumnCount > 1 AndAlso OMRPageSurface.GetBubbleGridWidthMillimeters(bubbleGrid) + OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid) + OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(bubbleGrid) > 210.0
            bubbleGrid.ColumnCount -= 1
        End While

        While bubbleGrid.RowCount > 1 AndAlso OMRPageSurface.GetBubbleGridHeightMillimeters(bubbleGrid) + OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(bubbleGrid) + OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid) > 297.0
            bubbleGrid.RowCount -= 1
        End While
    End Sub

    ''' <summary>
    ''' Clamps the position without the size check TryMoveBubbleGridInsidePage makes. If the grid is
    ''' larger than the page, Max wins and its left or top edge lands exactly on the visual margin.
    ''' </summary>
    Private Shared Sub ClampPresetBubbleGridPositionToPage(bubbleGrid As OMRBubbleGridLayoutItem)
        Dim bubbleWidthMm = OMRPageSurface.GetBubbleGridWidthMillimeters(bubbleGrid)
        Dim bubbleHeightMm = OMRPageSurface.GetBubbleGridHeightMillimeters(bubbleGrid)
        Dim leftVisualMargin = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
        Dim rightVisualMargin = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
        Dim topVisualMargin = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
        Dim bottomVisualMargin = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)

        bubbleGrid.LeftMm = Math.Max(leftVisualMargin, Math.Min(210.0 - bubbleWidthMm - rightVisualMargin, bubbleGrid.LeftMm))
        bubbleGrid.TopMm = Math.Max(topVisualMargin, Math.Min(297.0 - bubbleHeightMm - bottomVisualMargin, bubbleGrid.TopMm))
    End Sub

#Region "Runtime eyedropper injected bridge"

    ''' <summary>
    ''' Reports the eyedropper flag that OMREYE_ApplyModeToDocument pushes into the page as
    ''' window.__omrEyedropperActive.
    ''' </summary>
    Public ReadOnly Property RuntimeEyedropperModeEnabled As Boolean
        Get
            Return _omrEyedropperModeEnabled
        End Get
    End Property

    ''' <summary>
    ''' Builds and runs one script that syncs the eyedropper state into the current document. It can
    ''' run again after each navigation or mode toggle.
    ''' </summary>
    Private Sub OMREYE_ApplyModeToDocument()
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' Serialising the data URI to JSON turns it into a quoted, escaped JavaScript string
        ' literal. An empty result becomes '' in the page, which is falsy, so the cursor falls
        ' back to a plain crosshair.
        Dim cursorDataLiteral = JsonSerializer.Serialize(OMREYE_BuildCursorDataUri())
        Dim enabledLiteral As String = If(_omrEyedropperModeEnabled, "true", "false")
        Dim script As New StringBuilder(8192)
        script.AppendLine("(() => {")
        script.AppendLine("window.__omrEyedropperActive = " & enabledLiteral & ";")
        script.AppendLine("window.__omrEyedropperCursorData = " & cursorDataLiteral & ";")
        ' The style element is found by a fixed id and reused, so repeated calls replace its text
        ' instead of adding more style tags.
        script.AppendLine("const styleId='__omrEyedropperRuntimeStyle';")
        script.AppendLine("let style=document.getElementById(styleId);")
        script.AppendLine("if(!style){style=document.createElement('style');style.id=styleId;(document.head||document.documentElement).appendChild(style);}")
        script.AppendLine("if(window.__omrEyedropperActive){")
        ' In CSS cursor syntax the two numbers after url(...) are the image hotspot, and crosshair
        ' is used if the image cannot be shown.
        script.AppendLine("  const cursorValue=window.__omrEyedropperCursorData ? ('url('+window.__omrEyedropperCursorData+') 7 55, crosshair') : 'crosshair';")
        ' The !important rule on html, body and all descendants overrides element-level cursors.
        ' The designer selection frame is hidden while sampling.
        script.AppendLine("  style.textContent='html,body,body *{cursor:'+cursorValue+' !important;}#__omrRuntimeDesignerSelectionFrame{display:none!important;}';")
        script.AppendLine("}else{style.textContent='';}")
        ' A window flag makes sure the listeners are installed only once per document. They read
        ' __omrEyedropperActive at event time, so later toggles only need to update the flags and
        ' the style.
        script.AppendLine("if(!window.__omrEyedropperListenerInstalled){")
        script.AppendLine("  window.__omrEyedropperListenerInstalled=true;")
        script.AppendLine("  window.__omrEyedropperLastRight=null;")
        ' stop returns false and leaves the event alone when the mode is off. Otherwise it cancels
        ' default handling and propagation, including other listeners on the same node when
        ' supported.
        script.AppendLine("  const stop=function(evt){if(!window.__omrEyedropperActive){return false;}evt.preventDefault();evt.stopPropagation();if(evt.stopImmediatePropagation){evt.stopImmediatePropagation();}return true;};")
        script.AppendLine("  document.addEventListener('pointerdown',function(evt){")
        ' Only left (0) and right (2) buttons are sampled. Middle and other buttons pass through.
        script.AppendLine("    if(!window.__omrEyedropperActive || (evt.button!==0 && evt.button!==2)){return;}")
        script.AppendLine("    stop(evt);")
        script.AppendLine("    let save=false;")
        script.AppendLine("    if(evt.button===2){")
        script.AppendLine("      const now=performance.now();const last=window.__omrEyedropperLastRight;")
        ' Two right presses within 450 ms and 6 px on each axis count as a double right-click and
        ' set saveToSwatch. Example: presses at 100 ms (200, 300) and 400 ms (204, 303) give save
        ' true. The stored press is cleared so a third press starts a new pair.
        script.AppendLine("      if(last && (now-last.time)<=450 && Math.abs(evt.clientX-last.x)<=6 && Math.abs(evt.clientY-last.y)<=6){save=true;window.__omrEyedropperLastRight=null;}else{window.__omrEyedropperLastRight={time:now,x:evt.clientX,y:evt.clientY};}")
        script.AppendLine("    }")
        script.AppendLine("    if(window.chrome&&window.chrome.webview){")
        ' A message is posted only when the WebView2 host object exists. Math.max(1, …) keeps both
        ' reported viewport sizes at least 1.
        script.AppendLine("      window.chrome.webview.postMessage({type:'omrEyedropperSample',button:(evt.button===2?'right':'left'),saveToSwatch:save,clientX:evt.clientX,clientY:evt.clientY,viewportWidth:Math.max(1,window.innerWidth),viewportHeight:Math.max(1,window.innerHeight)});")
        script.AppendLine("    }")
        script.AppendLine("  },true);")
        ' These listeners run in the capture phase (true), so while the mode is active clicks,
        ' context menus and drags are swallowed before page handlers see them.
        script.AppendLine("  for(const eventName of ['click','auxclick','dblclick','contextmenu','dragstart']){document.addEventListener(eventName,function(evt){if(window.__omrEyedropperActive){stop(evt);}},true);}")
        script.AppendLine("}")
        script.AppendLine("return true;")
        script.AppendLine("})();")
        ExecuteScriptSafely(script.ToString())
    End Sub

    ''' <summary>
    ''' Returns 0 when the property is missing, is not a JSON number, or does not fit in a Double. A
    ''' missing coordinate therefore cannot be told apart from a real 0.
    ''' </summary>
    Private Shared Function OMREYE_ReadDouble(root As JsonElement, propertyName As String) As Double
        Dim element As JsonElement
        Dim value As Double
        If root.TryGetProperty(propertyName, element) AndAlso element.ValueKind = JsonValueKind.Number AndAlso element.TryGetDouble(value) Then
            Return value
        End If
        Return 0.0R
    End Function

    ''' <summary>
    ''' Non-string values and JSON null both yield an empty string, so callers never receive
    ''' Nothing.
    ''' </summary>
    Private Shared Function OMREYE_ReadString(root As JsonElement, propertyName As String) As String
        Dim element As JsonElement
        If root.TryGetProperty(propertyName, element) AndAlso element.ValueKind = JsonValueKind.String Then
            Return If(element.GetString(), String.Empty)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only literal JSON true gives True. Strings such as "true", numbers and missing properties
    ''' all give False.
    ''' </summary>
    Private Shared Function OMREYE_ReadBoolean(root As JsonElement, propertyName As String) As Boolean
        Dim element As JsonElement
        If root.TryGetProperty(propertyName, element) Then
            Select Case element.ValueKind
                Case JsonValueKind.True
                    Return True
                Case JsonValueKind.False
                    Return False
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the cursor image and base64-encodes it into a PNG data URI. A blank or missing path,
    ''' or an IO or access failure, gives an empty string, which leads to the crosshair-only cursor.
    ''' </summary>
    Private Shared Function OMREYE_BuildCursorDataUri() As String
        Dim cursorPath = OMREyedropperAssetLoader.ResolveCursorFilePath()
        If String.IsNullOrWhiteSpace(cursorPath) OrElse Not File.Exists(cursorPath) Then
            Return String.Empty
        End If

        Try
            Dim bytes = File.ReadAllBytes(cursorPath)
            Return "data:image/png;base64," & Convert.ToBase64String(bytes)
        Catch ex As IOException
            Return String.Empty
        Catch ex As UnauthorizedAccessException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Detaches the eyedropper handlers when the control is disposed, but only if the bridge was
    ''' installed and the web view still exists.
    ''' </summary>
    Private Sub OMREYE_UserControl_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If _omrEyedropperBridgeInstalled AndAlso _webView IsNot Nothing Then
            Try
                RemoveHandler _webView.NavigationCompleted, AddressOf OMREYE_WebView_NavigationCompleted
                If _webView.CoreWebView2 IsNot Nothing Then
                    RemoveHandler _webView.CoreWebView2.WebMessageReceived, AddressOf OMREYE_CoreWebView2_WebMessageReceived
                End If
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try
            _omrEyedropperBridgeInstalled = False
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Nothing is stored as an empty string and surrounding spaces are trimmed before the hooks are
    ''' ensured and the bridge is re-applied.
    ''' </summary>
    Public Sub ConfigureViewportFocusCursorDataUri(focusCursorDataUri As String)
        _viewportFocusCursorDataUri = If(focusCursorDataUri, String.Empty).Trim()
        EnsureViewportFocusHooks()
        ApplyViewportFocusBridgeAsync()
    End Sub

    Public Sub SetViewportFocusMode(enabled As Boolean)
        _viewportFocusModeEnabled = enabled
        ' Turning the mode off discards the focus history, the anchor and the busy flag. A later
        ' enable therefore starts fresh instead of resuming a stale wheel or anchor state.
        If Not enabled Then
            _viewportFocusHistory.Clear()
            _viewportFocusAnchorValid = False
            _viewportFocusWheelBusy = False
        End If
        EnsureViewportFocusHooks()
        ApplyViewportFocusBridgeAsync()
    End Sub

    Public ReadOnly Property ViewportFocusModeEnabled As Boolean
        Get
            Return _viewportFocusModeEnabled
        End Get
    End Property

    ''' <summary>
    ''' Each hook is added at most once, tracked by its flag. The message hook needs CoreWebView2,
    ''' so a call made before the browser core exists leaves it unhooked until a later call finds
    ''' the core ready.
    ''' </summary>
    Private Sub EnsureViewportFocusHooks()
        If _webView Is Nothing OrElse _webView.IsDisposed Then Return
        If Not _viewportFocusNavigationHooked Then
            AddHandler _webView.NavigationCompleted, AddressOf ViewportFocus_NavigationCompleted
            _viewportFocusNavigationHooked = True
        End If
        If Not _viewportFocusMessageHooked AndAlso _webView.CoreWebView2 IsNot Nothing Then
            AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf ViewportFocus_WebMessageReceived
            _viewportFocusMessageHooked = True
        End If
    End Sub

    ''' <summary>
    ''' Same fallback rule as OMREYE_ReadDouble: missing, non-numeric or unrepresentable values all
    ''' read as 0.
    ''' </summary>
    Private Shared Function ReadViewportFocusJsonDouble(root As JsonElement, propertyName As String) As Double
        Dim element As JsonElement
        If Not root.TryGetProperty(propertyName, element) Then Return 0.0R
        Dim value As Double
        If element.ValueKind = JsonValueKind.Number AndAlso element.TryGetDouble(value) Then Return value
        Return 0.0R
    End Function


    ''' <summary>
    ''' Does nothing until the tooltip and a live slider exist. The title and help text are looked
    ''' up by key with an English fallback, shown as two tooltip lines, and also used as the
    ''' slider's accessible name and description.
    ''' </summary>
    Public Sub ApplyLocalizedLanguage()
        If _zoomToolTip Is Nothing OrElse _zoomSlider Is Nothing OrElse _zoomSlider.IsDisposed Then Return
        Dim title = OMRLanguageBridge.T("ToolTips.ZoomSliderTitle", "Zoom the SVG A4 answer sheet")
        Dim help = OMRLanguageBridge.T("ToolTips.ZoomSliderHelp", "Mouse wheel here, or Ctrl+MouseWheel over the page")
        _zoomToolTip.SetToolTip(_zoomSlider, title & Environment.NewLine & help)
        _zoomSlider.AccessibleName = title
        _zoomSlider.AccessibleDescription = help
    End Sub


#Region "Measurement crosshair & fixed x/y rulers injected bridge"

    ''' <summary>
    ''' Stores the guide settings, then ensures the hooks, creates the ruler controls, lays them out
    ''' and pushes the crosshair script. The controls must exist before the layout can place them.
    ''' </summary>
    Public Sub ConfigureMeasurementGuides(showHorizontalRuler As Boolean, showVerticalRuler As Boolean, showMouseCrosshair As Boolean, xAxisColor As Color, yAxisColor As Color)
        _measurementShowHorizontalRuler = showHorizontalRuler
        _measurementShowVerticalRuler = showVerticalRuler
        _measurementShowMouseCrosshair = showMouseCrosshair
        _measurementXAxisColor = xAxisColor
        _measurementYAxisColor = yAxisColor

        EnsureMeasurementRuntimeHooks()
        EnsureMeasurementRulerControls()
        ApplyMeasurementRulerLayout()
        ApplyMeasurementCrosshairToDocumentAsync()
    End Sub

    ''' <summary>
    ''' Runs the same four steps once the web view reports ready, so settings made before the
    ''' browser existed take effect.
    ''' </summary>
    Private Sub UserControlOMRPageDesigner_MeasurementGuides_WebViewReady(sender As Object, e As EventArgs) Handles Me.WebViewReady
        EnsureMeasurementRuntimeHooks()
        EnsureMeasurementRulerControls()
        ApplyMeasurementRulerLayout()
        ApplyMeasurementCrosshairToDocumentAsync()
    End Sub

    ''' <summary>
    ''' Only the layout depends on size, so resizing just re-places the rulers and does not
    ''' re-inject the script.
    ''' </summary>
    Private Sub UserControlOMRPageDesigner_MeasurementGuides_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ApplyMeasurementRulerLayout()
    End Sub

    Private Sub MeasurementGuides_ViewportResize(sender As Object, e As EventArgs)
        ApplyMeasurementRulerLayout()
    End Sub

    ''' <summary>
    ''' Each subscription is added once, tracked by its flag. Each waits until its target exists and
    ''' is not disposed, so calling this repeatedly is harmless.
    ''' </summary>
    Private Sub EnsureMeasurementRuntimeHooks()
        If Not _measurementNavigationHooked AndAlso _webView IsNot Nothing AndAlso Not _webView.IsDisposed Then
            AddHandler _webView.NavigationCompleted, AddressOf MeasurementGuides_WebViewNavigationCompleted
            _measurementNavigationHooked = True
        End If

        If Not _measurementViewportResizeHooked AndAlso PanelPageViewport IsNot Nothing AndAlso Not PanelPageViewport.IsDisposed Then
            AddHandler PanelPageViewport.Resize, AddressOf MeasurementGuides_ViewportResize
            _measurementViewportResizeHooked = True
        End If
    End Sub

    ''' <summary>
    ''' Clears the 40-pixel padding set in InitializeComponent so the rulers and the page view meet
    ''' the control edges directly. Each value is assigned only when it differs, so unchanged
    ''' controls get no property writes.
    ''' </summary>
    Private Sub NormalizeMeasurementViewportSpacing()
        Dim noSpacing As New Padding(0)
        ' The control's own padding is read and written through MyBase.
        If MyBase.Padding <> noSpacing Then
            MyBase.Padding = noSpacing
        End If
        If Margin <> noSpacing Then
            Margin = noSpacing
        End If

        If PanelPageViewport IsNot Nothing AndAlso Not PanelPageViewport.IsDisposed Then
            If PanelPageViewport.Padding <> noSpacing Then
                PanelPageViewport.Padding = noSpacing
            End If
            If PanelPageViewport.Margin <> noSpacing Then
                PanelPageViewport.Margin = noSpacing
            End If
            ' The viewport is forced back to Fill docking, since the ruler layout sizes itself
            ' relative to the full client area.
            If PanelPageViewport.Dock <> DockStyle.Fill Then
                PanelPageViewport.Dock = DockStyle.Fill
            End If

            ' The optional measurement layout and the web view host each get the same zero spacing
            ' only while they exist and are not disposed.
            If _measurementViewportLayout IsNot Nothing AndAlso Not _measurementViewportLayout.IsDisposed Then
                _measurementViewportLayout.Margin = noSpacing
                _measurementViewportLayout.Padding = noSpacing
                _measurementViewportLayout.Dock = DockStyle.Fill
            End If

            If _measurementWebViewHost IsNot Nothing AndAlso Not _measurementWebViewHost.IsDisposed Then
                _measurementWebViewHost.Margin = noSpacing
                _measurementWebViewHost.Padding = noSpacing
            End If
        End If
    End Sub

#End Region

End Class
