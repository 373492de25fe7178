' Provides several tools for the page designer that share the class's page surface, web view and
' zoom-bar fields. One group sizes a table to match a bubble grid's rows, and another names and
' clones tables. A tag picture can be inserted from the library folder. For a thumbnail, a
' generated script overlays a trimmed clone of the page SVG and returns its on-screen rectangle as
' JSON; the parser reads that JSON, the crop helper maps it onto captured pixels, and the result
' is scaled and saved. The zoom bar auto-hides on a timer unless the pinned flag is set. Text
' blocks are placed by a page script that posts click or cancel messages back to the host.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Resizes the table along one axis so each cell lines up with one row of the bubble grid. It
    ''' returns False and changes nothing when either item is Nothing, when the grid is split, when
    ''' the orientations do not pair, or when the total length exceeds the page. Both orientations
    ''' use the same pitch. For example, RowCount 5, diameter 4 and spacing 6 give pitch 6 and a
    ''' length of 30.
    ''' </summary>
    Private Shared Function TryApplyTableRowMatchGeometry(ByVal tableItem As OMRTableLayoutItem, ByVal bubbleGrid As OMRBubbleGridLayoutItem) As Boolean
        If tableItem Is Nothing OrElse bubbleGrid Is Nothing Then
            Return False
        End If

        ' Only an unsplit grid has one uniform run of rows to match.
        If bubbleGrid.SplitMode <> OMRBubbleGridSplitMode.None Then
            Return False
        End If

        ' A horizontal table pairs only with a horizontal answer orientation, and a vertical table
        ' only with a vertical one.
        Dim expectedOrientation As OMRBubbleAnswerOrientation = If(tableItem.Orientation = OMRTableOrientation.Horizontal, OMRBubbleAnswerOrientation.Horizontal, OMRBubbleAnswerOrientation.Vertical)
        If bubbleGrid.AnswerOrientation <> expectedOrientation Then
            Return False
        End If

        ' Clamped so that a zero or negative RowCount still yields one cell.
        Dim count As Integer = Math.Max(1, bubbleGrid.RowCount)
        ' Taking the larger value keeps each cell at least one bubble wide, even when the spacing
        ' is smaller than the diameter.
        Dim pitch As Double = Math.Max(bubbleGrid.BubbleDiameterMm, bubbleGrid.VerticalCenterSpacingMm)

        If tableItem.Orientation = OMRTableOrientation.Horizontal Then
            Dim totalWidth As Double = count * pitch
            If totalWidth > 210.0R Then
                Return False
            End If
            ' The first bubble's center is at LeftMm + d/2, and the first cell starts half a pitch
            ' before it so the bubble sits mid-cell. With LeftMm 50, d 4 and pitch 6, the start is
            ' 50 + 2 − 3 = 49.
            Dim startLeft As Double = bubbleGrid.LeftMm + bubbleGrid.BubbleDiameterMm / 2.0R - pitch / 2.0R
            tableItem.ColumnCount = count
            tableItem.WidthMm = totalWidth
            ' Clamps the start into the range 0 to 210 − width. The earlier check guarantees that
            ' upper bound is not negative, so the table stays on the page.
            tableItem.LeftMm = Math.Max(0.0R, Math.Min(210.0R - totalWidth, startLeft))
            Return True
        End If

        ' The vertical case mirrors the horizontal one, using the 297 mm page height and the top
        ' edge.
        Dim totalHeight As Double = count * pitch
        If totalHeight > 297.0R Then
            Return False
        End If
        Dim startTop As Double = bubbleGrid.TopMm + bubbleGrid.BubbleDiameterMm / 2.0R - pitch / 2.0R
        ' Only the row count, height and top change here; the column count, width and left edge
        ' are kept.
        tableItem.RowCount = count
        tableItem.HeightMm = totalHeight
        tableItem.TopMm = Math.Max(0.0R, Math.Min(297.0R - totalHeight, startTop))
        Return True
    End Function

    ''' <summary>
    ''' The number is the current table count plus one, padded to three digits. Two existing tables
    ''' give "Table_003", and a null layout or a null list gives "Table_001". Counts above 998 print
    ''' more than three digits.
    ''' </summary>
    Private Shared Function CreateNextPersistentTableName(ByVal layout As OMRTemplateLayoutDefinition) As String
        Dim number As Integer = 1
        If layout IsNot Nothing AndAlso layout.Tables IsNot Nothing Then
            number = layout.Tables.Count + 1
        End If
        Return "Table_" & number.ToString("000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Copies every listed property into a new item; a null source yields Nothing. CellTexts gets
    ''' its own list, so edits to the clone's cell texts leave the source unchanged. Id and Name are
    ''' copied as they are, so the clone carries the source's identity.
    ''' </summary>
    Private Shared Function CloneTableTemplate(ByVal source As OMRTableLayoutItem) As OMRTableLayoutItem
        If source Is Nothing Then
            Return Nothing
        End If

        Return New OMRTableLayoutItem() With {
            .Id = source.Id,
            .Name = source.Name,
            .LeftMm = source.LeftMm,
            .TopMm = source.TopMm,
            .WidthMm = source.WidthMm,
            .HeightMm = source.HeightMm,
            .RowCount = source.RowCount,
            .ColumnCount = source.ColumnCount,
            .Orientation = source.Orientation,
            .FillDirection = source.FillDirection,
            .HorizontalOrder = source.HorizontalOrder,
            .CellTexts = If(source.CellTexts Is Nothing, New List(Of String)(), New List(Of String)(source.CellTexts)),
            .OuterLineWidthMm = source.OuterLineWidthMm,
            .InnerLineWidthMm = source.InnerLineWidthMm,
            .LineStyle = source.LineStyle,
            .LineColorArgb = source.LineColorArgb,
            .FillEnabled = source.FillEnabled,
            .FillColorArgb = source.FillColorArgb,
            .FontFamily = source.FontFamily,
            .FontSizePt = source.FontSizePt,
            .IsBold = source.IsBold,
            .IsItalic = source.IsItalic,
            .TextColorArgb = source.TextColorArgb,
            .TextDirection = source.TextDirection,
            .AutoFitText = source.AutoFitText,
            .HorizontalAlignment = source.HorizontalAlignment,
            .VerticalAlignment = source.VerticalAlignment,
            .CellPaddingMm = source.CellPaddingMm,
            .Opacity = source.Opacity,
            .IsVisible = source.IsVisible,
            .IsLocked = source.IsLocked,
            .ZIndex = source.ZIndex
        }
    End Function

    ''' <summary>
    ''' Adds the single allowed tag picture from the library folder, centered on the page and
    ''' selected. It returns False when there is no current layout, when a tag picture already
    ''' exists, when the file fails validation, or when any step throws; each failure except a
    ''' missing layout shows a message.
    ''' </summary>
    Public Function InsertTagPictureFromLibrary(ByVal filePath As String) As Boolean
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return False
        End If

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
        ' Creates the image list on demand so the duplicate check and the later Add always have a
        ' list.
        If layout.Images Is Nothing Then layout.Images = New List(Of OMRImageLayoutItem)()
        ' Only one tag picture is allowed per page, so an existing one blocks the insert.
        If layout.Images.Exists(Function(img) img IsNot Nothing AndAlso img.IsTagPicture) Then
            MessageBox.Show(FindForm(), OMRMessageBoxText.T("M125", "Only one TagPicture may be added to this page."), OMRMessageBoxText.T("M058", "TagPicture"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Try
            ' Both paths are normalized first so that ".." segments resolve before the prefix
            ' test. Appending the separator requires the file to lie inside the library folder,
            ' not merely in a sibling whose name starts the same way. A Nothing path becomes
            ' empty, and GetFullPath then throws, which the Catch reports.
            Dim root As String = Path.GetFullPath(OMRTagPictureService.LibraryDirectory())
            Dim full As String = Path.GetFullPath(If(filePath, String.Empty))
            If Not full.StartsWith(root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(Path.GetExtension(full), ".png", StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(full) Then
                MessageBox.Show(FindForm(), OMRMessageBoxText.T("M126", "Choose a valid picture from Icons\picturetag."), OMRMessageBoxText.T("M058", "TagPicture"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim bytes As Byte() = File.ReadAllBytes(full)
            ' The limit is 2,097,152 bytes. This and the other thrown errors land in the Catch and
            ' are shown to the user.
            If bytes.Length > 2 * 1024 * 1024 Then Throw New InvalidDataException("The selected icon is too large.")
            Using ms As New MemoryStream(bytes)
                ' Decoding the bytes confirms they hold a readable image; undecodable data throws
                ' into the Catch. Images smaller than 16 pixels on either side are rejected.
                Using testImage As Image = Image.FromStream(ms)
                    If testImage.Width < 16 OrElse testImage.Height < 16 Then Throw New InvalidDataException("The selected icon is invalid.")
                End Using
            End Using

            ' The PNG bytes are embedded as Base64, so the layout keeps the picture after it is
            ' loaded. The fixed name is possible because only one tag picture may exist.
            Dim item As New OMRImageLayoutItem() With {.Id = Guid.NewGuid().ToString("N"), .Name = "TagPicture_001", .IsTagPicture = True, .TagPictureTag = String.Empty, .TagPictureLetter = String.Empty, .TagPictureSizePixels = 64, .TagPictureSourceBase64 = Convert.ToBase64String(bytes), .OriginalFileName = Path.GetFileName(full), .FitMode = OMRImageFitMode.Contain, .KeepAspectRatio = True, .IsVisible = True, .IsLocked = False, .ZIndex = GetNextPersistentObjectZIndex(layout)}
            ' SetSize runs before centering because the centering reads WidthMm and HeightMm. For
            ' example, a width of 20 gives (210 − 20) / 2 = 95.
            OMRTagPictureService.SetSize(item, 64)
            item.LeftMm = (210.0R - item.WidthMm) / 2.0R
            item.TopMm = (297.0R - item.HeightMm) / 2.0R
            OMRTagPictureService.RebuildVisual(item)

            ' The item is added and becomes the selected object before the layout is committed and
            ' refreshed. The selection event is raised only after the refresh.
            layout.Images.Add(item)
            _selectedRuntimeDesignerObjectId = item.Id
            CommitLayoutChangeAndRefreshPageInPlace("Add TagPicture")
            RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(item.Id, "Image"))
            Return True
        Catch ex As Exception
            MessageBox.Show(FindForm(), OMRMessageBoxText.F("M127", "Unable to add TagPicture:\n{0}", ex.Message), OMRMessageBoxText.T("M058", "TagPicture"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a self-invoking script that covers the viewport with a grey overlay holding a clone
    ''' of the page SVG, cropped to designBounds and fitted inside an 8 px margin. It reports where
    ''' the clone landed. The bounds are written with the invariant culture and up to eight
    ''' decimals, so a comma decimal separator cannot break the script; 12.5 becomes "12.5" and 3
    ''' becomes "3".
    ''' </summary>
    Private Function OMRTN_BuildPrepareCaptureScript(ByVal designBounds As RectangleF) As String
        Dim invariant As CultureInfo = CultureInfo.InvariantCulture
        Dim leftText As String = designBounds.Left.ToString("0.########", invariant)
        Dim topText As String = designBounds.Top.ToString("0.########", invariant)
        Dim widthText As String = designBounds.Width.ToString("0.########", invariant)
        Dim heightText As String = designBounds.Height.ToString("0.########", invariant)
        Dim script As New StringBuilder()
        script.AppendLine("(() => {")
        ' Removing an earlier overlay keeps repeated captures from stacking overlays.
        script.AppendLine("  const oldOverlay = document.getElementById('__omrTemplateThumbnailCaptureOverlay');")
        script.AppendLine("  if (oldOverlay) { oldOverlay.remove(); }")
        ' The selectors are tried in turn. If no SVG is found, the script returns ok:false, which
        ' the parser turns into Nothing.
        script.AppendLine("  const sourceSvg = document.querySelector('svg.omr-page') || document.querySelector('.omr-page svg') || document.querySelector('svg');")
        script.AppendLine("  if (!sourceSvg) { return { ok:false }; }")
        script.AppendLine("  const overlay = document.createElement('div');")
        script.AppendLine("  overlay.id = '__omrTemplateThumbnailCaptureOverlay';")
        script.AppendLine("  overlay.style.position = 'fixed';")
        script.AppendLine("  overlay.style.left = '0'; overlay.style.top = '0';")
        script.AppendLine("  overlay.style.right = '0'; overlay.style.bottom = '0';")
        ' The maximum 32-bit z-index keeps the overlay above everything else. Because pointer
        ' events are disabled, it cannot take clicks while it is shown.
        script.AppendLine("  overlay.style.zIndex = '2147483647';")
        script.AppendLine("  overlay.style.background = '#C8C8C8';")
        script.AppendLine("  overlay.style.display = 'flex';")
        script.AppendLine("  overlay.style.alignItems = 'center';")
        script.AppendLine("  overlay.style.justifyContent = 'center';")
        script.AppendLine("  overlay.style.overflow = 'hidden';")
        script.AppendLine("  overlay.style.pointerEvents = 'none';")
        script.AppendLine("  const clone = sourceSvg.cloneNode(true);")
        script.AppendLine("  clone.removeAttribute('id');")
        ' Strips screen-only elements, the selection frame and the endpoint and box handles, so
        ' only page content appears in the capture.
        script.AppendLine("  clone.querySelectorAll('.screen-only, #__omrRuntimeDesignerSelectionFrame, [data-runtime-endpoint], [data-runtime-box-handle]').forEach(e => e.remove());")
        ' The viewBox limits the rendered area to designBounds, and "meet" fits that area without
        ' distortion.
        script.AppendLine("  clone.setAttribute('viewBox', '" & leftText & " " & topText & " " & widthText & " " & heightText & "');")
        script.AppendLine("  clone.setAttribute('preserveAspectRatio', 'xMidYMid meet');")
        script.AppendLine("  const ratio = " & widthText & " / " & heightText & ";")
        script.AppendLine("  const margin = 8;")
        script.AppendLine("  const vw = Math.max(1, window.innerWidth);")
        script.AppendLine("  const vh = Math.max(1, window.innerHeight);")
        ' Width is fitted first and then limited by height. For a 1000×600 viewport and 210×297
        ' bounds, the width is 984 and the height is 1391.6. That exceeds 584, so the height
        ' becomes 584 and the width 584 × 0.707 ≈ 412.9.
        script.AppendLine("  let width = Math.max(1, vw - (margin * 2));")
        script.AppendLine("  let height = width / ratio;")
        script.AppendLine("  if (height > (vh - (margin * 2))) { height = Math.max(1, vh - (margin * 2)); width = height * ratio; }")
        script.AppendLine("  clone.style.cssText = 'display:block;position:static;margin:0;padding:0;transform:none;box-shadow:none;border:none;background:#FFFFFF;';")
        script.AppendLine("  clone.style.width = width + 'px';")
        script.AppendLine("  clone.style.height = height + 'px';")
        script.AppendLine("  clone.setAttribute('width', String(width));")
        script.AppendLine("  clone.setAttribute('height', String(height));")
        script.AppendLine("  overlay.appendChild(clone);")
        script.AppendLine("  document.body.appendChild(overlay);")
        ' The rectangle and viewport size are in CSS pixels. They are returned together so the
        ' host can scale them to the captured bitmap.
        script.AppendLine("  const rect = clone.getBoundingClientRect();")
        script.AppendLine("  return { ok:true, left:rect.left, top:rect.top, width:rect.width, height:rect.height, viewportWidth:vw, viewportHeight:vh };")
        script.AppendLine("})();")
        Return script.ToString()
    End Function

    ''' <summary>
    ''' Turns the capture script's JSON into geometry. It returns Nothing for blank text, a
    ''' non-object root, a missing or non-true "ok", or any missing or non-numeric field, because
    ''' the bare Catch absorbs the parse and lookup errors.
    ''' </summary>
    Private Function OMRTN_ParseCaptureGeometry(ByVal json As String) As OMRTN_CaptureGeometry
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Dim isOk As Boolean = False
        Try
            Using document As JsonDocument = JsonDocument.Parse(json)
                Dim root As JsonElement = document.RootElement
                Dim okValue As JsonElement = Nothing
                If root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty("ok", okValue) Then
                    If okValue.ValueKind = JsonValueKind.True Then isOk = True
                End If
                ' Returning inside the Using still disposes the JsonDocument.
                If isOk = False Then Return Nothing
                Return New OMRTN_CaptureGeometry() With {.Left = root.GetProperty("left").GetDouble(), .Top = root.GetProperty("top").GetDouble(), .Width = root.GetProperty("width").GetDouble(), .Height = root.GetProperty("height").GetDouble(), .ViewportWidth = root.GetProperty("viewportWidth").GetDouble(), .ViewportHeight = root.GetProperty("viewportHeight").GetDouble()}
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts the CSS-pixel rectangle into bitmap pixels by the ratio of captured size to
    ''' viewport size, which accounts for display scaling. The edges are floored on the left and top
    ''' and ceiled on the right and bottom, so partly covered pixels are kept. At scale 1.5, a left
    ''' of 293.5 gives 440 and a right of 706.4 gives 1060.
    ''' </summary>
    Private Function OMRTN_GetPixelCropRectangle(ByVal capturedSize As Size, ByVal geometry As OMRTN_CaptureGeometry) As Rectangle
        If geometry Is Nothing OrElse geometry.ViewportWidth <= 0.0R OrElse geometry.ViewportHeight <= 0.0R Then Return Rectangle.Empty
        Dim scaleX As Double = capturedSize.Width / geometry.ViewportWidth
        Dim scaleY As Double = capturedSize.Height / geometry.ViewportHeight
        Dim x As Integer = CInt(Math.Floor(geometry.Left * scaleX))
        Dim y As Integer = CInt(Math.Floor(geometry.Top * scaleY))
        Dim rightEdge As Integer = CInt(Math.Ceiling((geometry.Left + geometry.Width) * scaleX))
        Dim bottomEdge As Integer = CInt(Math.Ceiling((geometry.Top + geometry.Height) * scaleY))
        ' Clamping keeps the rectangle inside the bitmap and at least 1×1, even for geometry that
        ' lies off-screen. Missing geometry or a non-positive viewport returns Rectangle.Empty
        ' instead.
        x = Math.Max(0, Math.Min(capturedSize.Width - 1, x))
        y = Math.Max(0, Math.Min(capturedSize.Height - 1, y))
        rightEdge = Math.Max(x + 1, Math.Min(capturedSize.Width, rightEdge))
        bottomEdge = Math.Max(y + 1, Math.Min(capturedSize.Height, bottomEdge))
        Return Rectangle.FromLTRB(x, y, rightEdge, bottomEdge)
    End Function

    ''' <summary>
    ''' Scales the image down to fit the maximum thumbnail size while keeping its aspect ratio. The
    ''' factor is capped at 1, so small images are never enlarged, and each side is at least 1
    ''' pixel.
    ''' </summary>
    Private Function OMRTN_CreateScaledThumbnail(ByVal source As Bitmap) As Bitmap
        Dim scaleFactor As Double = Math.Min(OMRTN_MaxThumbnailWidth / source.Width, OMRTN_MaxThumbnailHeight / source.Height)
        scaleFactor = Math.Min(1.0R, scaleFactor)
        Dim thumbWidth As Integer = Math.Max(1, CInt(Math.Round(source.Width * scaleFactor)))
        Dim thumbHeight As Integer = Math.Max(1, CInt(Math.Round(source.Height * scaleFactor)))
        Dim output As New Bitmap(thumbWidth, thumbHeight, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(output)
            ' The white background shows through wherever the source is transparent.
            g.Clear(Color.White)
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.DrawImage(source, New Rectangle(0, 0, thumbWidth, thumbHeight))
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Writes the PNG to a uniquely named temporary file beside the target, then replaces or moves
    ''' it into place, so filePath never holds a half-written image.
    ''' </summary>
    Private Sub OMRTN_SavePngAtomically(ByVal image As Bitmap, ByVal filePath As String)
        Dim temporaryPath As String = filePath & ".tmp." & Guid.NewGuid().ToString("N") & ".png"
        Try
            image.Save(temporaryPath, Imaging.ImageFormat.Png)
            ' File.Replace needs an existing target and File.Move needs a missing one, hence the
            ' branch. No backup copy is kept.
            If File.Exists(filePath) Then File.Replace(temporaryPath, filePath, Nothing) Else File.Move(temporaryPath, filePath)
        Finally
            ' After a successful move the temporary file is gone, so this only cleans up after a
            ' failure. Any delete error is swallowed so that the original exception still
            ' propagates.
            If File.Exists(temporaryPath) Then
                Try
                    File.Delete(temporaryPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' True only while the panel exists, is not disposed and is actually shown, whether pinned or
    ''' shown temporarily.
    ''' </summary>
    Public ReadOnly Property TemporaryZoomBarVisible As Boolean
        Get
            Return _zoomBarPanel IsNot Nothing AndAlso Not _zoomBarPanel.IsDisposed AndAlso _zoomBarPanel.Visible
        End Get
    End Property

    ''' <summary>
    ''' Reports the pinned preference rather than current visibility, so a bar shown only
    ''' temporarily reads False here.
    ''' </summary>
    Public ReadOnly Property TemporaryZoomBarPersistentVisiblePreference As Boolean
        Get
            Return TemporaryZoomBarPinnedVisible
        End Get
    End Property

    ''' <summary>
    ''' The panel is recognized by its exact, case-sensitive name. It gets the pinned visibility as
    ''' soon as it is added.
    ''' </summary>
    Private Sub UserControlOMRPageDesigner_TemporaryZoomBar_ControlAdded(
        sender As Object,
        e As ControlEventArgs
    ) Handles Me.ControlAdded
        If e Is Nothing OrElse e.Control Is Nothing Then
            Exit Sub
        End If

        If String.Equals(e.Control.Name, "PanelZoomBar", StringComparison.Ordinal) Then
            ApplyPersistentZoomBarVisibilityToCurrentPanel()
            EnsureTemporaryZoomBarHooks()
        End If
    End Sub

    Private Sub UserControlOMRPageDesigner_TemporaryZoomBar_WebViewReady(
        sender As Object,
        e As EventArgs
    ) Handles Me.WebViewReady
        ' Runs the same setup again once the web view is ready, because the slider may exist only
        ' by then.
        EnsureTemporaryZoomBarHooks()
        ApplyPersistentZoomBarVisibilityToCurrentPanel()
    End Sub

    ''' <summary>
    ''' Toggles based on what is on screen, not on the pin. A bar shown temporarily is therefore
    ''' unpinned and hidden rather than pinned.
    ''' </summary>
    Public Sub ToggleTemporaryZoomBar()
        SetTemporaryZoomBarPersistentVisibility(Not TemporaryZoomBarVisible)
    End Sub

    ''' <summary>
    ''' The flag is set before showing, so the auto-hide restart inside ShowTemporaryZoomBar sees
    ''' the pin and stops the timer instead of starting it.
    ''' </summary>
    Public Sub SetTemporaryZoomBarPersistentVisibility(visible As Boolean)
        TemporaryZoomBarPinnedVisible = visible

        If visible Then
            ShowTemporaryZoomBar()
        Else
            HideTemporaryZoomBar()
        End If
    End Sub

    ''' <summary>
    ''' Forces the panel to match the pinned flag. A pinned bar also has its pending auto-hide
    ''' stopped, and the visibility event is raised only when the state actually changed.
    ''' </summary>
    Private Sub ApplyPersistentZoomBarVisibilityToCurrentPanel()
        If _zoomBarPanel Is Nothing OrElse _zoomBarPanel.IsDisposed Then
            Exit Sub
        End If

        Dim changed As Boolean =
        _zoomBarPanel.Visible <> TemporaryZoomBarPinnedVisible

        _zoomBarPanel.Visible = TemporaryZoomBarPinnedVisible

        If TemporaryZoomBarPinnedVisible Then
            _zoomBarPanel.BringToFront()

            If TemporaryZoomBarAutoHideTimer IsNot Nothing Then
                TemporaryZoomBarAutoHideTimer.Stop()
            End If
        End If

        PerformLayout()

        If changed Then
            RaiseEvent TemporaryZoomBarVisibilityChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Shows the bar and starts the auto-hide countdown, which RestartTemporaryZoomBarAutoHide
    ''' skips while the bar is pinned.
    ''' </summary>
    Public Sub ShowTemporaryZoomBar()
        EnsureTemporaryZoomBarHooks()

        If _zoomBarPanel Is Nothing OrElse _zoomBarPanel.IsDisposed Then
            Exit Sub
        End If

        Dim changed As Boolean = Not _zoomBarPanel.Visible
        _zoomBarPanel.Visible = True
        _zoomBarPanel.BringToFront()
        PerformLayout()
        RestartTemporaryZoomBarAutoHide()

        If changed Then
            RaiseEvent TemporaryZoomBarVisibilityChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped before the panel checks, so a pending hide is cancelled even when there
    ''' is no usable panel.
    ''' </summary>
    Public Sub HideTemporaryZoomBar()
        EnsureTemporaryZoomBarHooks()

        If TemporaryZoomBarAutoHideTimer IsNot Nothing Then
            TemporaryZoomBarAutoHideTimer.Stop()
        End If

        If _zoomBarPanel Is Nothing OrElse _zoomBarPanel.IsDisposed Then
            Exit Sub
        End If

        Dim changed As Boolean = _zoomBarPanel.Visible
        _zoomBarPanel.Visible = False
        PerformLayout()

        If changed Then
            RaiseEvent TemporaryZoomBarVisibilityChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' A pinned bar never auto-hides, and a hidden bar needs no timer. Otherwise, calling Stop and
    ''' then Start resets the countdown to the full interval, so each burst of activity pushes the
    ''' hide back.
    ''' </summary>
    Public Sub RestartTemporaryZoomBarAutoHide()
        If TemporaryZoomBarPinnedVisible Then
            If TemporaryZoomBarAutoHideTimer IsNot Nothing Then
                TemporaryZoomBarAutoHideTimer.Stop()
            End If

            Exit Sub
        End If

        If Not TemporaryZoomBarVisible Then
            Exit Sub
        End If

        EnsureTemporaryZoomBarTimer()
        TemporaryZoomBarAutoHideTimer.Stop()
        TemporaryZoomBarAutoHideTimer.Start()
    End Sub

    ''' <summary>
    ''' Hooks the slider and panel events once, guarded by the installed flag. If the slider is
    ''' missing, the flag stays False and a later call tries again. The panel handlers are added
    ''' only if the panel exists at that moment.
    ''' </summary>
    Private Sub EnsureTemporaryZoomBarHooks()
        EnsureTemporaryZoomBarTimer()

        If TemporaryZoomBarHooksInstalled OrElse _zoomSlider Is Nothing OrElse _zoomSlider.IsDisposed Then
            Exit Sub
        End If

        AddHandler _zoomSlider.ValueChanged, AddressOf TemporaryZoomBar_UserActivity
        AddHandler _zoomSlider.MouseDown, AddressOf TemporaryZoomBar_MouseActivity
        AddHandler _zoomSlider.MouseMove, AddressOf TemporaryZoomBar_MouseMoveActivity
        AddHandler _zoomSlider.MouseWheel, AddressOf TemporaryZoomBar_MouseActivity

        If _zoomBarPanel IsNot Nothing AndAlso Not _zoomBarPanel.IsDisposed Then
            AddHandler _zoomBarPanel.MouseDown, AddressOf TemporaryZoomBar_MouseActivity
            AddHandler _zoomBarPanel.MouseWheel, AddressOf TemporaryZoomBar_MouseActivity
        End If

        TemporaryZoomBarHooksInstalled = True
    End Sub

    ''' <summary>
    ''' Creates the timer only once and wires its Tick only then, so repeated calls never add
    ''' duplicate Tick handlers.
    ''' </summary>
    Private Sub EnsureTemporaryZoomBarTimer()
        If TemporaryZoomBarAutoHideTimer IsNot Nothing Then
            Exit Sub
        End If

        TemporaryZoomBarAutoHideTimer = New Timer() With {
        .Interval = TemporaryZoomBarAutoHideMilliseconds
    }

        AddHandler TemporaryZoomBarAutoHideTimer.Tick,
        AddressOf TemporaryZoomBarAutoHideTimer_Tick
    End Sub

    Private Sub TemporaryZoomBarAutoHideTimer_Tick(
        sender As Object,
        e As EventArgs
    )
        ' Guards against a pin that was set while the countdown was already running.
        If TemporaryZoomBarPinnedVisible Then
            TemporaryZoomBarAutoHideTimer.Stop()
            Exit Sub
        End If

        HideTemporaryZoomBar()
    End Sub

    Private Sub TemporaryZoomBar_UserActivity(
        sender As Object,
        e As EventArgs
    )
        RestartTemporaryZoomBarAutoHide()
    End Sub

    Private Sub TemporaryZoomBar_MouseActivity(
        sender As Object,
        e As MouseEventArgs
    )
        RestartTemporaryZoomBarAutoHide()
    End Sub

    Private Sub TemporaryZoomBar_MouseMoveActivity(
        sender As Object,
        e As MouseEventArgs
    )
        ' Mouse moves count as activity only while the left button is held, as when dragging the
        ' slider, so merely hovering lets the bar hide.
        If e IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
            RestartTemporaryZoomBarAutoHide()
        End If
    End Sub

    ''' <summary>
    ''' Starts click-to-place mode for a text block. It needs a ready web view and otherwise only
    ''' shows a message. Any earlier pending placement is cancelled, the item is kept as pending,
    ''' and the host starts listening for page messages and navigations before the page script is
    ''' installed.
    ''' </summary>
    Public Sub BeginPersistentTextBlockPlacement(item As OMRTextLayoutItem)
        If item Is Nothing OrElse _webView Is Nothing OrElse _webView.CoreWebView2 Is Nothing OrElse Not IsWebViewReady Then
            MessageBox.Show(OMRMessageBoxText.T("M128", "Wait until the design page appears, then try again."), OMRMessageBoxText.T("M079", "Text Block"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        CancelPendingRichTextBlockPlacement()
        _pendingRichTextBlock = item
        AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf RichTextBlock_WebMessageReceived
        ' A navigation loads a fresh document without the script's listeners, so the script is
        ' installed again while a placement is still pending.
        AddHandler RuntimeDocumentNavigationCompleted, AddressOf RichTextBlock_ReinstallPlacement
        InstallRichTextBlockPlacementScript()
    End Sub

    Private Sub RichTextBlock_ReinstallPlacement(sender As Object, e As EventArgs)
        If _pendingRichTextBlock Is Nothing Then
            Return
        End If
        InstallRichTextBlockPlacementScript()
    End Sub

    Private Sub InstallRichTextBlockPlacementScript()
        If IsWebViewReady Then
            ' The script first aborts any earlier placement so that listeners never stack.
            ' Capture-phase handlers map a primary click through the inverted screen matrix into
            ' SVG units, ignore points outside 0 to 210 by 0 to 297, and block other handlers
            ' before posting the point. Escape posts a cancel, and the abort function removes both
            ' listeners and restores the cursor.
            ExecuteScriptSafely("(() => {if(window.__omrRichTextPlaceAbort){window.__omrRichTextPlaceAbort();}const svg=document.getElementById('omrSvg'); if(!svg){return;}const previousCursor=svg.style.cursor; svg.style.cursor='crosshair';const click=(event)=>{if(event.button!==0 || !svg.contains(event.target)){return;}const matrix=svg.getScreenCTM(); if(!matrix){return;}const point=svg.createSVGPoint();point.x=event.clientX;point.y=event.clientY;const local=point.matrixTransform(matrix.inverse());if(local.x<0||local.x>210||local.y<0||local.y>297){return;}event.preventDefault();event.stopPropagation();event.stopImmediatePropagation();chrome.webview.postMessage({type:'omrRichTextBlockPlace',x:local.x,y:local.y});};const key=(event)=>{if(event.key==='Escape'){event.preventDefault();chrome.webview.postMessage({type:'omrRichTextBlockCancel'});}};window.__omrRichTextPlaceAbort=()=>{document.removeEventListener('pointerdown',click,true);document.removeEventListener('keydown',key,true);svg.style.cursor=previousCursor;delete window.__omrRichTextPlaceAbort;};document.addEventListener('pointerdown',click,true);document.addEventListener('keydown',key,true);})();")
        End If
    End Sub

    Private Sub RichTextBlock_WebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        If _pendingRichTextBlock Is Nothing OrElse e Is Nothing Then
            Return
        End If

        ' Malformed JSON and values of the wrong type are caught and ignored, which leaves the
        ' placement pending.
        Try
            Using document As JsonDocument = JsonDocument.Parse(e.WebMessageAsJson)
                Dim root As JsonElement = document.RootElement
                Dim typeValue As JsonElement
                If Not root.TryGetProperty("type", typeValue) Then
                    Return
                End If

                ' GetString throws InvalidOperationException when "type" is not a string, and the
                ' Catch below absorbs that.
                If typeValue.GetString() = "omrRichTextBlockCancel" Then
                    CancelPendingRichTextBlockPlacement()
                    Return
                End If

                If typeValue.GetString() <> "omrRichTextBlockPlace" Then
                    Return
                End If

                Dim xValue As JsonElement
                Dim yValue As JsonElement
                If Not root.TryGetProperty("x", xValue) OrElse Not root.TryGetProperty("y", yValue) Then
                    Return
                End If

                Dim x As Double = xValue.GetDouble()
                Dim y As Double = yValue.GetDouble()
                ' The page bounds are checked again on the host side. A non-finite or off-page
                ' point is ignored, and the placement stays pending.
                If Double.IsNaN(x) OrElse Double.IsInfinity(x) OrElse x < 0 OrElse x > 210 OrElse
                   Double.IsNaN(y) OrElse Double.IsInfinity(y) OrElse y < 0 OrElse y > 297 Then
                    Return
                End If

                ' The item is held in a local before the cancel runs, so the add uses it whatever
                ' the cancel does to the pending field.
                Dim pendingItem As OMRTextLayoutItem = _pendingRichTextBlock
                CancelPendingRichTextBlockPlacement()
                AddPersistentTextBlock(pendingItem, x, y)
            End Using
        Catch ex As JsonException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' A plain substring test for the quoted token, without parsing. It matches wherever that
    ''' string appears in the message text.
    ''' </summary>
    Private Function IsRichTextBlockEditMessage(jsonMessage As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(jsonMessage) AndAlso jsonMessage.Contains("""runtimeDesignerRichTextEdit""")
    End Function

End Class
