Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Net
Imports System.Text

Partial Public NotInheritable Class OMRPageSurface

#Region "Persistent page SVG"

    ''' <summary>
    ''' Writes every visible machine code of the current layout into the page SVG, in paint order.
    ''' It returns without output when the builder, layout or code list is missing or empty, so
    ''' callers need not check first.
    ''' </summary>
    Private Sub AppendPersistentMachineCodesSvg(html As StringBuilder)
        If html Is Nothing OrElse _currentLayout Is Nothing OrElse _currentLayout.MachineCodes Is Nothing OrElse _currentLayout.MachineCodes.Count = 0 Then
            Return
        End If

        ' Sorting a copy leaves the layout's own list order untouched. Items are ordered by
        ' ascending ZIndex, so higher values are appended later and paint over lower ones. Equal
        ' ZIndex values fall back to a case-insensitive ordinal Id comparison, which gives the
        ' same order on every render. Null entries sort to the end and the loop then skips them.
        Dim codes As New List(Of OMRMachineCodeLayoutItem)(_currentLayout.MachineCodes)
        codes.Sort(Function(leftItem As OMRMachineCodeLayoutItem, rightItem As OMRMachineCodeLayoutItem) As Integer
                       If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                           Return 0
                       End If
                       If leftItem Is Nothing Then
                           Return 1
                       End If
                       If rightItem Is Nothing Then
                           Return -1
                       End If
                       Dim indexCompare As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                       If indexCompare <> 0 Then
                           Return indexCompare
                       End If
                       Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                   End Function)

        For Each codeItem As OMRMachineCodeLayoutItem In codes
            ' Hidden items produce no markup at all, not even a hit target, so they cannot be
            ' picked on the surface.
            If codeItem Is Nothing OrElse Not codeItem.IsVisible Then
                Continue For
            End If

            AppendPersistentMachineCodeSvg(html, codeItem)
        Next
    End Sub

    ''' <summary>
    ''' Emits one group for a machine code: the encoded symbol fitted inside its millimetre box, an
    ''' optional background rectangle, and an invisible hit rectangle when unlocked. The closing tag
    ''' is written after the Try block, so the group stays balanced even when encoding fails.
    ''' </summary>
    Private Sub AppendPersistentMachineCodeSvg(html As StringBuilder, codeItem As OMRMachineCodeLayoutItem)
        If html Is Nothing OrElse codeItem Is Nothing Then
            Return
        End If

        Dim left As Double = codeItem.LeftMm
        Dim top As Double = codeItem.TopMm
        ' A box narrower or shorter than 1 mm is treated as 1 mm, which keeps the scale divisions
        ' below positive.
        Dim width As Double = Math.Max(1.0R, codeItem.WidthMm)
        Dim height As Double = Math.Max(1.0R, codeItem.HeightMm)
        ' Opacity is stored as a percentage. It is clamped to 0–100 and mapped to the 0–1 SVG
        ' range, so 150 becomes 1 and -20 becomes 0.
        Dim opacity As Double = Math.Max(0, Math.Min(100, codeItem.Opacity)) / 100.0R
        Dim foreColorCss As String = ColorToCss(codeItem.ForeColorArgb)
        Dim backColorCss As String = ColorToCss(codeItem.BackColorArgb)
        ' The group carries the box in millimetres, the code type and the lock state as data
        ' attributes. The Id and type text are HTML-encoded because they land inside attribute
        ' quotes.
        html.AppendLine(String.Format(InvariantCulture, "<g data-runtime-object=""machine-code"" data-object-id=""{0}"" data-left=""{1:0.###}"" data-top=""{2:0.###}"" data-width=""{3:0.###}"" data-height=""{4:0.###}"" data-code-type=""{5}"" data-locked=""{6}"" opacity=""{7:0.###}"">",
            WebUtility.HtmlEncode(codeItem.Id),
            left,
            top,
            width,
            height,
            WebUtility.HtmlEncode(codeItem.CodeType.ToString()),
            If(codeItem.IsLocked, "true", "false"),
            opacity))

        Try
            ' Content is resolved from the data-binding context first, with design-time
            ' placeholders when that flag is set, and then encoded. Any exception from either call
            ' lands in the Catch below.
            Dim resolvedContent As String = OMRDataBindingResolver.ResolveMachineCodeContent(codeItem, _dataBindingContext, _useDesignTimeDataFieldPlaceholders)
            Dim svgResult As OMRMachineCodeSvgResult = OMRMachineCodeSvgEncoder.Encode(codeItem, resolvedContent)
            ' Nothing is drawn unless the encoder returned a non-empty matrix and path data.
            ' Otherwise only the group and the hit target are written.
            If svgResult IsNot Nothing AndAlso svgResult.MatrixWidth > 0 AndAlso svgResult.MatrixHeight > 0 AndAlso Not String.IsNullOrWhiteSpace(svgResult.PathData) Then
                ' The black-module bounding box is clamped to the matrix and forced to be at least
                ' one unit wide and tall. For example, BlackMinX = -3 becomes 0, and a box whose
                ' exclusive right edge equals its left edge gets width 1. Only this box is scaled
                ' into the layout box, so blank rows or columns of the matrix take no space.
                Dim sourceLeft As Integer = Math.Max(0, Math.Min(svgResult.MatrixWidth, svgResult.BlackMinX))
                Dim sourceRight As Integer = Math.Max(sourceLeft + 1, Math.Min(svgResult.MatrixWidth, svgResult.BlackMaxXExclusive))
                Dim sourceTop As Integer = Math.Max(0, Math.Min(svgResult.MatrixHeight, svgResult.BlackMinY))
                Dim sourceBottom As Integer = Math.Max(sourceTop + 1, Math.Min(svgResult.MatrixHeight, svgResult.BlackMaxYExclusive))
                Dim sourceWidth As Double = Math.Max(1.0R, CDbl(sourceRight - sourceLeft))
                Dim sourceHeight As Double = Math.Max(1.0R, CDbl(sourceBottom - sourceTop))
                ' moduleWidth is the narrow module width in native path units, at least 1. Quiet
                ' zones are counted in modules and multiplied by it, and the requested white
                ' margin is capped at 6 mm.
                Dim moduleWidth As Double = Math.Max(1, svgResult.NarrowModuleWidth)
                Dim whiteMargin As Double = Math.Max(0.0R, Math.Min(6.0R, codeItem.WhiteMarginMm))

                ' Code 128 is a linear code. It gets a horizontal quiet zone of ten modules, while
                ' vertically only the white margin applies and the bars stretch to the remaining
                ' height.
                If codeItem.CodeType = OMRMachineCodeType.Code128 Then
                    Dim quietZoneNativeMin As Double = 10.0R * moduleWidth
                    ' The horizontal scale is the smaller of two fits: the symbol plus quiet zones
                    ' across the full width, or the symbol alone inside the width minus the
                    ' margins. Example: width 40 mm, sourceWidth 100, moduleWidth 1 and margin 2
                    ' mm give 40/120 = 0.333 and 36/100 = 0.36. So scaleX = 0.333 and the bars are
                    ' drawn 33.3 mm wide.
                    Dim scaleXWithMargin As Double = width / Math.Max(1.0R, sourceWidth + quietZoneNativeMin * 2.0R)
                    ' Half the box less 0.5 mm caps the margin, so at least 0.5 mm of the box is
                    ' always left for the symbol, however large the margin is.
                    Dim physicalHorizontalPadding As Double = Math.Max(0.0R, (width - 0.5R) / 2.0R)
                    Dim effectiveHorizontalMargin As Double = Math.Min(whiteMargin, physicalHorizontalPadding)
                    Dim scaleXWithoutMargin As Double = Math.Max(0.000001R, (width - effectiveHorizontalMargin * 2.0R) / sourceWidth)
                    Dim scaleX As Double = Math.Max(0.000001R, Math.Min(scaleXWithMargin, scaleXWithoutMargin))
                    ' The background padding is the larger of the margin and the scaled quiet
                    ' zone. In the example above, max(2, 10 × 0.333) = 3.33 mm on each side, which
                    ' fills the 40 mm box exactly.
                    Dim horizontalPadding As Double = Math.Max(effectiveHorizontalMargin, quietZoneNativeMin * scaleX)
                    Dim physicalVerticalPadding As Double = Math.Max(0.0R, (height - 0.5R) / 2.0R)
                    Dim effectiveVerticalMargin As Double = Math.Min(whiteMargin, physicalVerticalPadding)
                    ' Example: a height of 15 mm with a 2 mm margin gives 11 mm of bars. A height
                    ' of 3 mm caps the margin at 1.25 mm and leaves 0.5 mm.
                    Dim drawnHeight As Double = Math.Max(0.5R, height - effectiveVerticalMargin * 2.0R)
                    Dim scaleY As Double = Math.Max(0.000001R, drawnHeight / sourceHeight)
                    Dim drawnWidth As Double = sourceWidth * scaleX
                    ' The drawn symbol is centred in the box on both axes.
                    Dim drawLeft As Double = left + ((width - drawnWidth) / 2.0R)
                    Dim drawTop As Double = top + ((height - drawnHeight) / 2.0R)
                    ' The translation maps the black box's left and top edges, not the matrix
                    ' origin, to the drawing position. This lets the path coordinates be used
                    ' unchanged inside the transform.
                    Dim translateX As Double = drawLeft - sourceLeft * scaleX
                    Dim translateY As Double = drawTop - sourceTop * scaleY

                    ' The background rectangle surrounds the drawn symbol with its padding. It is
                    ' appended before the path so the bars paint on top of it.
                    If codeItem.ShowBackground Then
                        Dim backgroundLeft As Double = drawLeft - horizontalPadding
                        Dim backgroundTop As Double = drawTop - effectiveVerticalMargin
                        Dim backgroundWidth As Double = drawnWidth + horizontalPadding * 2.0R
                        Dim backgroundHeight As Double = drawnHeight + effectiveVerticalMargin * 2.0R
                        html.AppendLine(String.Format(InvariantCulture, "<rect x=""{0:0.###}"" y=""{1:0.###}"" width=""{2:0.###}"" height=""{3:0.###}"" fill=""{4}"" pointer-events=""none""/>",
                            backgroundLeft, backgroundTop, backgroundWidth, backgroundHeight, backColorCss))
                    End If

                    ' The transform keeps six decimals because each scale factor is multiplied by
                    ' every native coordinate of the path, so any rounding of the factor grows
                    ' across the width of the symbol.
                    html.AppendLine(String.Format(InvariantCulture, "<path d=""{0}"" fill=""{1}"" transform=""translate({2:0.######} {3:0.######}) scale({4:0.######} {5:0.######})"" shape-rendering=""crispEdges"" pointer-events=""none""/>",
                        svgResult.PathData, foreColorCss, translateX, translateY, scaleX, scaleY))
                ElseIf codeItem.CodeType = OMRMachineCodeType.PDF417 Then
                    ' PDF417 keeps separate horizontal and vertical scales, each worked out like
                    ' the Code 128 width, with a two-module quiet zone on all four sides. The
                    ' symbol therefore fills the box on both axes without keeping its aspect
                    ' ratio.
                    Dim quietZoneModules As Double = GetMachineCodeQuietZoneModules(codeItem.CodeType)
                    Dim quietZoneNativeMin As Double = quietZoneModules * moduleWidth
                    Dim physicalHorizontalPadding As Double = Math.Max(0.0R, (width - 0.5R) / 2.0R)
                    Dim physicalVerticalPadding As Double = Math.Max(0.0R, (height - 0.5R) / 2.0R)
                    Dim effectiveHorizontalMargin As Double = Math.Min(whiteMargin, physicalHorizontalPadding)
                    Dim effectiveVerticalMargin As Double = Math.Min(whiteMargin, physicalVerticalPadding)
                    ' Each axis takes the smaller of the quiet-zone fit and the margin-only fit,
                    ' so the symbol never grows into either the quiet zone or the white margin the
                    ' box can hold.
                    Dim scaleXWithMargin As Double = width / Math.Max(1.0R, sourceWidth + quietZoneNativeMin * 2.0R)
                    Dim scaleYWithMargin As Double = height / Math.Max(1.0R, sourceHeight + quietZoneNativeMin * 2.0R)
                    Dim scaleXWithoutMargin As Double = Math.Max(0.000001R, (width - effectiveHorizontalMargin * 2.0R) / sourceWidth)
                    Dim scaleYWithoutMargin As Double = Math.Max(0.000001R, (height - effectiveVerticalMargin * 2.0R) / sourceHeight)
                    Dim scaleX As Double = Math.Max(0.000001R, Math.Min(scaleXWithMargin, scaleXWithoutMargin))
                    Dim scaleY As Double = Math.Max(0.000001R, Math.Min(scaleYWithMargin, scaleYWithoutMargin))
                    Dim horizontalPadding As Double = Math.Max(effectiveHorizontalMargin, quietZoneNativeMin * scaleX)
                    ' Vertical padding mirrors the horizontal padding, so the background also
                    ' covers the quiet zone above and below the symbol.
                    Dim verticalPadding As Double = Math.Max(effectiveVerticalMargin, quietZoneNativeMin * scaleY)
                    Dim drawnWidth As Double = sourceWidth * scaleX
                    Dim drawnHeight As Double = sourceHeight * scaleY
                    Dim drawLeft As Double = left + ((width - drawnWidth) / 2.0R)
                    Dim drawTop As Double = top + ((height - drawnHeight) / 2.0R)
                    Dim translateX As Double = drawLeft - sourceLeft * scaleX
                    Dim translateY As Double = drawTop - sourceTop * scaleY

                    If codeItem.ShowBackground Then
                        Dim backgroundLeft As Double = drawLeft - horizontalPadding
                        Dim backgroundTop As Double = drawTop - verticalPadding
                        Dim backgroundWidth As Double = drawnWidth + horizontalPadding * 2.0R
                        Dim backgroundHeight As Double = drawnHeight + verticalPadding * 2.0R
                        html.AppendLine(String.Format(InvariantCulture, "<rect x=""{0:0.###}"" y=""{1:0.###}"" width=""{2:0.###}"" height=""{3:0.###}"" fill=""{4}"" pointer-events=""none""/>",
                            backgroundLeft, backgroundTop, backgroundWidth, backgroundHeight, backColorCss))
                    End If

                    html.AppendLine(String.Format(InvariantCulture, "<path d=""{0}"" fill=""{1}"" transform=""translate({2:0.######} {3:0.######}) scale({4:0.######} {5:0.######})"" shape-rendering=""crispEdges"" pointer-events=""none""/>",
                        svgResult.PathData, foreColorCss, translateX, translateY, scaleX, scaleY))
                Else
                    ' Every other code type, including QR Code and Data Matrix, uses one uniform
                    ' scale so modules stay square. Its quiet zone comes from
                    ' GetMachineCodeQuietZoneModules.
                    Dim quietZoneModules As Double = GetMachineCodeQuietZoneModules(codeItem.CodeType)
                    Dim quietZoneNativeMin As Double = quietZoneModules * moduleWidth
                    Dim cornerRadius As Double = 0.5R
                    ' The margin is capped by the shorter side, which leaves at least 0.5 mm of
                    ' the box for the symbol.
                    Dim physicalLoopPadding As Double = Math.Max(0.0R, (Math.Min(width, height) - cornerRadius) / 2.0R)
                    Dim effectiveInnerMargin As Double = Math.Min(whiteMargin, physicalLoopPadding)
                    Dim scaleXWithMargin As Double = width / Math.Max(1.0R, sourceWidth + quietZoneNativeMin * 2.0R)
                    Dim scaleYWithMargin As Double = height / Math.Max(1.0R, sourceHeight + quietZoneNativeMin * 2.0R)
                    Dim scaleXWithoutMargin As Double = Math.Max(0.000001R, (width - effectiveInnerMargin * 2.0R) / sourceWidth)
                    Dim scaleYWithoutMargin As Double = Math.Max(0.000001R, (height - effectiveInnerMargin * 2.0R) / sourceHeight)
                    ' The uniform scale is the smallest of the four fits. Example: a QR source of
                    ' 25 × 25, moduleWidth 1, quiet zone 4, a 20 × 20 mm box and a 1 mm margin.
                    ' The with-margin fits give 20/33 = 0.606 and the margin-only fits give 18/25
                    ' = 0.72, so scale = 0.606. The symbol is then 15.15 mm, the quiet zone is
                    ' max(1, 2.42) = 2.42 mm, and the background comes to 20 mm.
                    Dim scale As Double = Math.Max(0.000001R, Math.Min(Math.Min(scaleXWithMargin, scaleYWithMargin), Math.Min(scaleXWithoutMargin, scaleYWithoutMargin)))
                    Dim quietZone As Double = Math.Max(effectiveInnerMargin, quietZoneNativeMin * scale)
                    Dim drawnWidth As Double = sourceWidth * scale
                    Dim drawnHeight As Double = sourceHeight * scale
                    Dim drawLeft As Double = left + ((width - drawnWidth) / 2.0R)
                    Dim drawTop As Double = top + ((height - drawnHeight) / 2.0R)
                    Dim translateX As Double = drawLeft - sourceLeft * scale
                    Dim translateY As Double = drawTop - sourceTop * scale

                    If codeItem.ShowBackground Then
                        Dim backgroundLeft As Double = drawLeft - quietZone
                        Dim backgroundTop As Double = drawTop - quietZone
                        Dim backgroundWidth As Double = drawnWidth + quietZone * 2.0R
                        Dim backgroundHeight As Double = drawnHeight + quietZone * 2.0R
                        html.AppendLine(String.Format(InvariantCulture, "<rect x=""{0:0.###}"" y=""{1:0.###}"" width=""{2:0.###}"" height=""{3:0.###}"" fill=""{4}"" pointer-events=""none""/>",
                            backgroundLeft, backgroundTop, backgroundWidth, backgroundHeight, backColorCss))
                    End If

                    ' One scale value applies to both axes here, unlike the two non-square
                    ' branches.
                    html.AppendLine(String.Format(InvariantCulture, "<path d=""{0}"" fill=""{1}"" transform=""translate({2:0.######} {3:0.######}) scale({4:0.######})"" shape-rendering=""crispEdges"" pointer-events=""none""/>",
                        svgResult.PathData, foreColorCss, translateX, translateY, scale))
                End If
            End If
        Catch ex As Exception
            ' Any failure in resolving or encoding the content shows as a red outline of the box
            ' with the exception message, in a group marked screen-only. The message is
            ' HTML-encoded because it becomes text content, and a null message falls back to fixed
            ' text.
            Dim errMsg As String = If(ex.Message, "Invalid machine-code data")
            html.AppendLine(String.Format(InvariantCulture, "<g class=""screen-only"" pointer-events=""none""><rect x=""{0:0.###}"" y=""{1:0.###}"" width=""{2:0.###}"" height=""{3:0.###}"" fill=""none"" stroke=""#c62828"" stroke-width=""0.5""/><text x=""{4:0.###}"" y=""{5:0.###}"" font-size=""2.6"" fill=""#c62828"">{6}</text></g>",
                left, top, width, height, left + 1.0R, top + 3.2R, WebUtility.HtmlEncode(errMsg)))
        End Try

        ' Only unlocked items get a hit rectangle. Its fill and stroke sit at 0.001 opacity, so it
        ' is practically invisible yet still receives pointer events. The 8-unit non-scaling
        ' stroke widens the target around the edge by the same amount at any zoom.
        If Not codeItem.IsLocked Then
            html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-runtime-hit=""machine-code"" data-owner-id=""{0}"" x=""{1:0.###}"" y=""{2:0.###}"" width=""{3:0.###}"" height=""{4:0.###}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""8"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>",
                WebUtility.HtmlEncode(codeItem.Id),
                left,
                top,
                width,
                height))
        End If
        html.AppendLine("</g>")
    End Sub

    ''' <summary>
    ''' Gives the quiet-zone width in modules for each code type, and types not listed get 1. The
    ''' caller multiplies the result by the narrow module width to get native units.
    ''' </summary>
    Private Shared Function GetMachineCodeQuietZoneModules(codeType As OMRMachineCodeType) As Double
        Select Case codeType
            Case OMRMachineCodeType.QRCode
                Return 4.0R
            Case OMRMachineCodeType.DataMatrix
                Return 1.0R
            Case OMRMachineCodeType.PDF417
                Return 2.0R
            Case OMRMachineCodeType.Code128
                Return 10.0R
            Case Else
                Return 1.0R
        End Select
    End Function

    ''' <summary>
    ''' Writes every visible image of the current layout in paint order. It uses the same null
    ''' checks, ascending ZIndex sort and Id tie-break as the machine codes.
    ''' </summary>
    Private Sub AppendPersistentImagesSvg(html As StringBuilder)
        If html Is Nothing OrElse _currentLayout Is Nothing OrElse _currentLayout.Images Is Nothing OrElse _currentLayout.Images.Count = 0 Then
            Return
        End If

        ' A copy is sorted so the layout's list is not reordered. Null entries go last and are
        ' skipped.
        Dim imageItems As New List(Of OMRImageLayoutItem)(_currentLayout.Images)
        imageItems.Sort(Function(leftItem As OMRImageLayoutItem, rightItem As OMRImageLayoutItem) As Integer
                            If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                Return 0
                            End If
                            If leftItem Is Nothing Then
                                Return 1
                            End If
                            If rightItem Is Nothing Then
                                Return -1
                            End If
                            Dim indexCompare As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                            If indexCompare <> 0 Then
                                Return indexCompare
                            End If
                            Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                        End Function)

        For Each imageItem As OMRImageLayoutItem In imageItems
            If imageItem Is Nothing OrElse Not imageItem.IsVisible Then
                Continue For
            End If

            AppendPersistentImageSvg(html, imageItem)
        Next
    End Sub

    ''' <summary>
    ''' Emits one image group, or hands question-bank HTML content to its own renderer. The picture
    ''' is embedded as a data URI built from the stored base64 payload.
    ''' </summary>
    Private Sub AppendPersistentImageSvg(html As StringBuilder, imageItem As OMRImageLayoutItem)
        If html Is Nothing OrElse imageItem Is Nothing Then
            Return
        End If

        ' The MIME type is trimmed and lower-cased before comparison, so " Image/PNG " matches,
        ' and a null type becomes empty.
        Dim mimeType As String = If(imageItem.MimeType, String.Empty).Trim().ToLowerInvariant()
        If String.Equals(mimeType, "application/x-omr-question-bank-html", StringComparison.Ordinal) Then
            AppendPersistentQuestionBankHtmlImageSvg(html, imageItem)
            Return
        End If

        ' Any type that does not start with image/ is labelled image/png in the data URI. The
        ' payload itself is passed through unchanged.
        If Not mimeType.StartsWith("image/", StringComparison.Ordinal) Then
            mimeType = "image/png"
        End If

        Dim preserveMode As String
        ' Cover fills the box and crops the overflow (slice), and Stretch distorts the image to
        ' the box (none). Every other fit mode fits the whole image inside the box, centred
        ' (meet).
        Select Case imageItem.FitMode
            Case OMRImageFitMode.Cover
                preserveMode = "xMidYMid slice"
            Case OMRImageFitMode.Stretch
                preserveMode = "none"
            Case Else
                preserveMode = "xMidYMid meet"
        End Select

        ' A null payload gives a data URI with an empty body.
        Dim href As String = "data:" & mimeType & ";base64," & If(imageItem.ImageDataBase64, String.Empty)
        html.AppendLine(String.Format(InvariantCulture, "<g data-runtime-object=""image"" data-object-id=""{0}"" data-left=""{1:0.###}"" data-top=""{2:0.###}"" data-width=""{3:0.###}"" data-height=""{4:0.###}"" data-keep-aspect=""{5}"" data-locked=""{6}"" opacity=""{7:0.###}"">",
            WebUtility.HtmlEncode(imageItem.Id),
            imageItem.LeftMm,
            imageItem.TopMm,
            imageItem.WidthMm,
            imageItem.HeightMm,
            If(imageItem.KeepAspectRatio, "true", "false"),
            If(imageItem.IsLocked, "true", "false"),
            Math.Max(0, Math.Min(100, imageItem.Opacity)) / 100.0R))
        ' Unlike machine codes, image geometry is written as stored, with no minimum sizes.
        html.AppendLine(String.Format(InvariantCulture, "<image x=""{0:0.###}"" y=""{1:0.###}"" width=""{2:0.###}"" height=""{3:0.###}"" href=""{4}"" preserveAspectRatio=""{5}"" pointer-events=""none""/>",
            imageItem.LeftMm,
            imageItem.TopMm,
            imageItem.WidthMm,
            imageItem.HeightMm,
            href,
            preserveMode))
        If Not imageItem.IsLocked Then
            html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-runtime-hit=""image"" data-owner-id=""{0}"" x=""{1:0.###}"" y=""{2:0.###}"" width=""{3:0.###}"" height=""{4:0.###}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""8"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>",
                WebUtility.HtmlEncode(imageItem.Id),
                imageItem.LeftMm,
                imageItem.TopMm,
                imageItem.WidthMm,
                imageItem.HeightMm))
        End If
        html.AppendLine("</g>")
    End Sub

    ''' <summary>
    ''' Renders question-bank content, stored as base64-encoded UTF-8 HTML in the image payload,
    ''' inside a foreignObject. Empty or whitespace content writes nothing, not even the group or
    ''' the hit target.
    ''' </summary>
    Private Sub AppendPersistentQuestionBankHtmlImageSvg(html As StringBuilder, imageItem As OMRImageLayoutItem)
        If html Is Nothing OrElse imageItem Is Nothing Then
            Return
        End If

        Dim htmlContent As String = String.Empty
        Try
            If Not String.IsNullOrWhiteSpace(imageItem.ImageDataBase64) Then
                ' Only a FormatException from decoding is caught. Invalid base64 therefore ends in
                ' the empty-content return below.
                Dim bytes As Byte() = Convert.FromBase64String(imageItem.ImageDataBase64)
                htmlContent = Encoding.UTF8.GetString(bytes)
            End If
        Catch ex As FormatException
            htmlContent = String.Empty
        End Try

        If String.IsNullOrWhiteSpace(htmlContent) Then
            Return
        End If

        Dim safeId As String = WebUtility.HtmlEncode(imageItem.Id)
        ' The HTML is laid out at PixelWidth × PixelHeight pixels, each at least 1, and then
        ' scaled into the millimetre box. Example: 800 px in an 80 mm box gives scaleX = 0.1. The
        ' factors have a floor of 0.0001, so a zero or negative millimetre size never yields a
        ' zero scale.
        Dim innerWidth As Integer = Math.Max(1, imageItem.PixelWidth)
        Dim innerHeight As Integer = Math.Max(1, imageItem.PixelHeight)
        Dim scaleX As Double = Math.Max(0.0001, imageItem.WidthMm / innerWidth)
        Dim scaleY As Double = Math.Max(0.0001, imageItem.HeightMm / innerHeight)
        ' This is the same 0–100 to 0–1 opacity clamp used by the other items.
        Dim opacity As Double = Math.Max(0.0R, Math.Min(100.0R, CDbl(imageItem.Opacity))) / 100.0R

        html.AppendLine(String.Format(InvariantCulture, "<g data-runtime-object=""image"" data-object-id=""{0}"" data-left=""{1:0.###}"" data-top=""{2:0.###}"" data-width=""{3:0.###}"" data-height=""{4:0.###}"" data-keep-aspect=""{5}"" data-locked=""{6}"" opacity=""{7:0.###}"">",
            safeId,
            imageItem.LeftMm,
            imageItem.TopMm,
            imageItem.WidthMm,
            imageItem.HeightMm,
            If(imageItem.KeepAspectRatio, "true", "false"),
            If(imageItem.IsLocked, "true", "false"),
            opacity))
        ' The foreignObject clips its content to the box. The inner div is scaled from its
        ' top-left corner, so pixel (0,0) lines up with the box origin.
        html.AppendLine(String.Format(InvariantCulture, "<foreignObject x=""{0:0.###}"" y=""{1:0.###}"" width=""{2:0.###}"" height=""{3:0.###}"" overflow=""hidden"" pointer-events=""none"">",
            imageItem.LeftMm,
            imageItem.TopMm,
            imageItem.WidthMm,
            imageItem.HeightMm))
        html.AppendLine(String.Format(InvariantCulture, "<div xmlns=""http://www.w3.org/1999/xhtml"" style=""width:{0}px;height:{1}px;box-sizing:border-box;overflow:hidden;background:#ffffff;transform:scale({2:0.######},{3:0.######});transform-origin:0 0;"">",
            innerWidth,
            innerHeight,
            scaleX,
            scaleY))
        ' The decoded content is appended as markup, without encoding, so it renders as HTML.
        html.Append(htmlContent)
        html.AppendLine("</div>")
        html.AppendLine("</foreignObject>")
        If Not imageItem.IsLocked Then
            html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-runtime-hit=""image"" data-owner-id=""{0}"" x=""{1:0.###}"" y=""{2:0.###}"" width=""{3:0.###}"" height=""{4:0.###}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""8"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>",
                safeId,
                imageItem.LeftMm,
                imageItem.TopMm,
                imageItem.WidthMm,
                imageItem.HeightMm))
        End If
        html.AppendLine("</g>")
    End Sub

    ''' <summary>
    ''' Writes every visible table in paint order, with the same null checks and ZIndex/Id ordering
    ''' as images and machine codes.
    ''' </summary>
    Private Sub AppendPersistentTablesSvg(html As StringBuilder)
        If html Is Nothing OrElse _currentLayout Is Nothing OrElse _currentLayout.Tables Is Nothing OrElse _currentLayout.Tables.Count = 0 Then
            Return
        End If

        Dim tableItems As New List(Of OMRTableLayoutItem)(_currentLayout.Tables)
        tableItems.Sort(Function(leftItem As OMRTableLayoutItem, rightItem As OMRTableLayoutItem) As Integer
                            If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                Return 0
                            End If
                            If leftItem Is Nothing Then
                                Return 1
                            End If
                            If rightItem Is Nothing Then
                                Return -1
                            End If
                            Dim indexCompare As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                            If indexCompare <> 0 Then
                                Return indexCompare
                            End If
                            Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                        End Function)

        For Each tableItem As OMRTableLayoutItem In tableItems
            If tableItem Is Nothing OrElse Not tableItem.IsVisible Then
                Continue For
            End If

            AppendPersistentTableSvg(html, tableItem)
        Next
    End Sub

    ''' <summary>
    ''' Draws a table as a grid of equal cells: the optional fill, the inner dividers, the outer
    ''' border, each cell's text, and then the hit target. Later elements paint over earlier ones,
    ''' so the border covers the ends of the inner lines and the text sits above every line.
    ''' </summary>
    Private Sub AppendPersistentTableSvg(html As StringBuilder, tableItem As OMRTableLayoutItem)
        If html Is Nothing OrElse tableItem Is Nothing Then
            Return
        End If

        ' Row and column counts below 1 become 1, and sizes below 0.1 mm become 0.1 mm. This keeps
        ' the cell divisions from dividing by zero.
        Dim rowCount As Integer = Math.Max(1, tableItem.RowCount)
        Dim columnCount As Integer = Math.Max(1, tableItem.ColumnCount)
        Dim left As Double = tableItem.LeftMm
        Dim top As Double = tableItem.TopMm
        Dim width As Double = Math.Max(0.1R, tableItem.WidthMm)
        Dim height As Double = Math.Max(0.1R, tableItem.HeightMm)
        ' Example: a table 60 mm wide with 3 columns has 20 mm cells.
        Dim cellWidth As Double = width / columnCount
        Dim cellHeight As Double = height / rowCount
        Dim outerLineWidth As Double = Math.Max(0.01R, tableItem.OuterLineWidthMm)
        Dim innerLineWidth As Double = Math.Max(0.01R, tableItem.InnerLineWidthMm)
        Dim lineColorCss As String = ColorToCss(tableItem.LineColorArgb)
        Dim textColorCss As String = ColorToCss(tableItem.TextColorArgb)
        Dim fillColorCss As String = ColorToCss(tableItem.FillColorArgb)
        Dim lineDashAttribute As String = BuildLineDashAttribute(tableItem.LineStyle)
        Dim opacity As Double = Math.Max(0.0R, Math.Min(100.0R, CDbl(tableItem.Opacity))) / 100.0R
        Dim safeId As String = WebUtility.HtmlEncode(If(tableItem.Id, String.Empty))
        Dim safeFontFamily As String = WebUtility.HtmlEncode(If(tableItem.FontFamily, "Segoe UI"))
        ' Points convert to millimetres at 25.4/72 per point, so 10 pt is about 3.53 mm, and the
        ' result never goes below 0.5 mm. A null font family falls back to Segoe UI.
        Dim baseFontSizeMm As Double = Math.Max(0.5R, tableItem.FontSizePt * 25.4R / 72.0R)
        Dim cellPaddingMm As Double = Math.Max(0.0R, tableItem.CellPaddingMm)

        ' The table group exposes the same box and lock data attributes as the image and
        ' machine-code groups, with every number passed through FormatNumber.
        html.AppendLine("<g data-runtime-object=""table"" data-object-id=""" & safeId & """ data-left=""" & FormatNumber(left) & """ data-top=""" & FormatNumber(top) & """ data-width=""" & FormatNumber(width) & """ data-height=""" & FormatNumber(height) & """ data-locked=""" & If(tableItem.IsLocked, "true", "false") & """ opacity=""" & FormatNumber(opacity) & """>")
        If tableItem.FillEnabled Then
            html.AppendLine("<rect x=""" & FormatNumber(left) & """ y=""" & FormatNumber(top) & """ width=""" & FormatNumber(width) & """ height=""" & FormatNumber(height) & """ fill=""" & fillColorCss & """ stroke=""none"" pointer-events=""none""/>")
        End If

        ' Inner dividers run from 1 to count - 1, so a table with a single column or row has none.
        ' With 3 columns of 20 mm, the vertical lines fall at left + 20 and left + 40. The dash
        ' attribute is inserted unchanged into every line.
        For columnIndex As Integer = 1 To columnCount - 1
            Dim lineX As Double = left + cellWidth * columnIndex
            html.AppendLine("<line x1=""" & FormatNumber(lineX) & """ y1=""" & FormatNumber(top) & """ x2=""" & FormatNumber(lineX) & """ y2=""" & FormatNumber(top + height) & """ stroke=""" & lineColorCss & """ stroke-width=""" & FormatNumber(innerLineWidth) & """" & lineDashAttribute & " pointer-events=""none""/>")
        Next

        For rowIndex As Integer = 1 To rowCount - 1
            Dim lineY As Double = top + cellHeight * rowIndex
            html.AppendLine("<line x1=""" & FormatNumber(left) & """ y1=""" & FormatNumber(lineY) & """ x2=""" & FormatNumber(left + width) & """ y2=""" & FormatNumber(lineY) & """ stroke=""" & lineColorCss & """ stroke-width=""" & FormatNumber(innerLineWidth) & """" & lineDashAttribute & " pointer-events=""none""/>")
        Next

        ' The outer border uses its own line width and is drawn after the dividers.
        html.AppendLine("<rect x=""" & FormatNumber(left) & """ y=""" & FormatNumber(top) & """ width=""" & FormatNumber(width) & """ height=""" & FormatNumber(height) & """ fill=""none"" stroke=""" & lineColorCss & """ stroke-width=""" & FormatNumber(outerLineWidth) & """" & lineDashAttribute & " pointer-events=""none""/>")

        For rowIndex As Integer = 0 To rowCount - 1
            For columnIndex As Integer = 0 To columnCount - 1
                ' Cells with null or empty text are skipped. All other text goes through the
                ' alignment, sizing and line splitting below.
                Dim cellText As String = GetPersistentTableCellText(tableItem, rowIndex, columnIndex)
                If String.IsNullOrEmpty(cellText) Then
                    Continue For
                End If

                Dim cellLeft As Double = left + cellWidth * columnIndex
                Dim cellTop As Double = top + cellHeight * rowIndex
                Dim textX As Double
                Dim textAnchor As String
                ' Left and right alignment inset the anchor by the cell padding. The centred case
                ' ignores padding and anchors at the cell's midpoint.
                Select Case tableItem.HorizontalAlignment
                    Case OMRTableHorizontalAlignment.Left
                        textX = cellLeft + cellPaddingMm
                        textAnchor = "start"
                    Case OMRTableHorizontalAlignment.Right
                        textX = cellLeft + cellWidth - cellPaddingMm
                        textAnchor = "end"
                    Case Else
                        textX = cellLeft + cellWidth / 2.0R
                        textAnchor = "middle"
                End Select

                ' CRLF and lone CR become LF, so every line-ending style splits into the same
                ' lines. Empty lines are kept, so blank lines still take vertical space.
                Dim normalizedCellText As String = cellText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
                Dim textLines As String() = normalizedCellText.Split(New String() {vbLf}, StringSplitOptions.None)
                Dim lineCount As Integer = Math.Max(1, textLines.Length)
                Dim textDirectionAttribute As String = BuildPersistentTableTextDirectionAttribute(tableItem.TextDirection, normalizedCellText)

                ' The font size for the cell comes from GetPersistentTableCellFontSizeMillimeters,
                ' given the cell size, padding, base size and full text. Lines are spaced at 1.2
                ' times that size.
                Dim fittedFontSizeMm As Double = GetPersistentTableCellFontSizeMillimeters(tableItem, normalizedCellText, cellWidth, cellHeight, baseFontSizeMm, cellPaddingMm)
                Dim textLineHeight As Double = fittedFontSizeMm * 1.2R

                Dim baseTextY As Double
                ' SVG text y is a baseline, so Top puts the first baseline one font size below the
                ' padded top. Bottom lifts the first baseline by the extra lines so the last
                ' baseline sits on the padded bottom. Middle centres a block of fontSize + (lines
                ' - 1) × lineHeight. Example: a 10 mm cell, 3 mm font and two lines give a 6.6 mm
                ' block, with baselines at top + 4.7 and top + 8.3.
                Select Case tableItem.VerticalAlignment
                    Case OMRTableVerticalAlignment.Top
                        baseTextY = cellTop + cellPaddingMm + fittedFontSizeMm
                    Case OMRTableVerticalAlignment.Bottom
                        baseTextY = cellTop + cellHeight - cellPaddingMm - (lineCount - 1) * textLineHeight
                    Case Else
                        Dim blockHeight As Double = fittedFontSizeMm + (lineCount - 1) * textLineHeight
                        baseTextY = cellTop + (cellHeight - blockHeight) / 2.0R + fittedFontSizeMm
                End Select

                ' Bold maps to weight 700 and regular to 400. The direction chosen above is added
                ' as an inline style.
                html.Append("<text x=""" & FormatNumber(textX) & """ y=""" & FormatNumber(baseTextY) & """ fill=""" & textColorCss & """ font-family=""" & safeFontFamily & """ font-size=""" & FormatNumber(fittedFontSizeMm) & """ font-weight=""" & If(tableItem.IsBold, "700", "400") & """ font-style=""" & If(tableItem.IsItalic, "italic", "normal") & """ text-anchor=""" & textAnchor & """" & textDirectionAttribute & " pointer-events=""none"">")

                ' The first line goes straight into the text element. Each later line is a tspan
                ' that resets x to the anchor and drops by one line height, so every line keeps
                ' the same alignment. Each line is HTML-encoded before it is appended.
                For lineIndex As Integer = 0 To textLines.Length - 1
                    Dim safeLineText As String = WebUtility.HtmlEncode(textLines(lineIndex))
                    If lineIndex = 0 Then
                        html.Append(safeLineText)
                    Else
                        html.Append("<tspan x=""" & FormatNumber(textX) & """ dy=""" & FormatNumber(textLineHeight) & """>" & safeLineText & "</tspan>")
                    End If
                Next

                html.AppendLine("</text>")
            Next
        Next
        If Not tableItem.IsLocked Then
            html.AppendLine("<rect class=""screen-only"" data-runtime-hit=""table"" data-owner-id=""" & safeId & """ x=""" & FormatNumber(left) & """ y=""" & FormatNumber(top) & """ width=""" & FormatNumber(width) & """ height=""" & FormatNumber(height) & """ fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""8"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>")
        End If
        html.AppendLine("</g>")
    End Sub

    ''' <summary>
    ''' Automatic direction is resolved from the cell text. Either way the result is an inline style
    ''' with unicode-bidi plaintext and direction rtl or ltr.
    ''' </summary>
    Private Shared Function BuildPersistentTableTextDirectionAttribute(direction As OMRTextDirection, cellText As String) As String
        Dim effectiveDirection As OMRTextDirection = direction
        If effectiveDirection = OMRTextDirection.Automatic Then
            effectiveDirection = ResolvePersistentTableCellTextDirection(cellText)
        End If

        If effectiveDirection = OMRTextDirection.RightToLeft Then
            Return " style=""direction:rtl;unicode-bidi:plaintext;"""
        End If

        Return " style=""direction:ltr;unicode-bidi:plaintext;"""
    End Function

    ''' <summary>
    ''' Scans the text for the first strongly directional character and returns its direction, so
    ''' the earliest match wins. Example: "12 שלום" passes over the digits and the space and returns
    ''' RightToLeft at the first Hebrew letter, while "abc שלום" returns LeftToRight. Null, empty or
    ''' digit-only text gives LeftToRight.
    ''' </summary>
    Private Shared Function ResolvePersistentTableCellTextDirection(cellText As String) As OMRTextDirection
        Dim normalizedText As String = If(cellText, String.Empty)
        Dim index As Integer
        For index = 0 To normalizedText.Length - 1
            Dim codePoint As Integer = AscW(normalizedText.Chars(index))
            ' A negative character code is shifted by 65536 into the 0–65535 range before the
            ' range tests.
            If codePoint < 0 Then
                codePoint += 65536
            End If

            ' The right-to-left ranges are U+0590–U+08FF plus the presentation-form ranges
            ' U+FB1D–U+FDFF and U+FE70–U+FEFF.
            If (codePoint >= 1424 AndAlso codePoint <= 2303) OrElse
               (codePoint >= &HFB1D AndAlso codePoint <= &HFDFF) OrElse
               (codePoint >= &HFE70 AndAlso codePoint <= &HFEFF) Then
                Return OMRTextDirection.RightToLeft
            End If

            ' The left-to-right ranges are ASCII A–Z and a–z plus U+00C0–U+02AF. Digits,
            ' punctuation and any other character are passed over.
            If (codePoint >= 65 AndAlso codePoint <= 90) OrElse
               (codePoint >= 97 AndAlso codePoint <= 122) OrElse
               (codePoint >= 192 AndAlso codePoint <= 687) Then
                Return OMRTextDirection.LeftToRight
            End If
        Next

        Return OMRTextDirection.LeftToRight
    End Function

#End Region

End Class
