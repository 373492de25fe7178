Partial Public NotInheritable Class OMRPageSurface

    Private Const MaximumOptionCount As Integer = 20
    Private _currentLayout As OMRTemplateLayoutDefinition

    Private _dataBindingContext As OMRDataBindingContext

    ''' <summary>
    ''' Writes one text item to the SVG stream in this order: gradient definitions when the fill is
    ''' a linear gradient, an invisible hit rectangle when the item is unlocked, then a text element
    ''' holding one tspan per display line. Inside each line, characters go out either grouped by
    ''' rich-text span or one by one with optional per-character colours. All geometry is in
    ''' millimetres.
    ''' </summary>
    Private Sub AppendPersistentTextSvg(html As Text.StringBuilder, textItem As OMRTextLayoutItem)
        If html Is Nothing Then Throw New ArgumentNullException(NameOf(html))
        If textItem Is Nothing Then Throw New ArgumentNullException(NameOf(textItem))

        ' The id is encoded once and reused for the gradient id and every data-owner-id and
        ' data-object-id attribute below.
        Dim xmlId As String = Net.WebUtility.HtmlEncode(textItem.Id)
        ' A null, empty or whitespace-only family falls back to Segoe UI.
        Dim xmlFamily As String = Net.WebUtility.HtmlEncode((If(textItem.FontFamily, String.Empty)).Trim())
        If xmlFamily.Length = 0 Then xmlFamily = "Segoe UI"
        ' Displayed text comes from the data-binding resolver, so data-field items show bound
        ' values, or placeholders when design-time placeholders are on, rather than raw template
        ' text.
        Dim displayContent As String = OMRDataBindingResolver.ResolveTextContent(textItem, _dataBindingContext, _useDesignTimeDataFieldPlaceholders)
        Dim xmlPrimaryColor As String = ColorToCss(textItem.TextColorArgb)
        Dim xmlGradient1Color As String = ColorToCss(textItem.GradientColor1Argb)
        Dim xmlGradient2Color As String = ColorToCss(textItem.GradientColor2Argb)
        Dim xmlGradient3Color As String = ColorToCss(textItem.GradientColor3Argb)
        Dim xmlGradient4Color As String = ColorToCss(textItem.GradientColor4Argb)
        ' Opacity is clamped to 0..100 and scaled to 0..1, so 40 becomes 0.4 and 150 becomes 1.
        Dim xmlOpacity As Double = Math.Max(0, Math.Min(100, CDbl(textItem.Opacity))) / 100
        ' The clamped angle places the gradient endpoints on a circle of radius 50 around (50,50),
        ' in percent of the text bounding box. At 0° this gives x1=0, y1=50, x2=100, y2=50 (left
        ' to right). At 90° it gives y1=0, y2=100 (top to bottom, since SVG y grows downward).
        Dim xmlAngleDegrees As Double = Math.Max(0, Math.Min(360, textItem.GradientAngleDegrees))
        Dim xmlAngleRadians As Double = xmlAngleDegrees * Math.PI / 180
        Dim xmlVectorX As Double = 50 * Math.Cos(xmlAngleRadians)
        Dim xmlVectorY As Double = 50 * Math.Sin(xmlAngleRadians)
        Dim xmlX1 As Double = 50 - xmlVectorX
        Dim xmlY1 As Double = 50 - xmlVectorY
        Dim xmlX2 As Double = 50 + xmlVectorX
        Dim xmlY2 As Double = 50 + xmlVectorY
        Dim xmlGradientId As String = "omrTextGradient_" & xmlId
        ' The url reference must match the id written into the linearGradient definition below;
        ' otherwise the fill resolves to nothing.
        Dim xmlFill As String = If(textItem.FillType = OMRTextFillType.LinearGradient, "url(#" & xmlGradientId & ")", xmlPrimaryColor)
        ' Points convert to millimetres as pt × 25.4 / 72, so 12 pt gives about 4.233 mm; the
        ' result never drops below 0.5 mm.
        Dim xmlFontSizeMm As Double = Math.Max(0.5, textItem.FontSizePt * 25.4 / 72)
        ' Line pitch is 1.28 × font size, so 12 pt text gets about 5.419 mm between baselines.
        Dim xmlLineHeightMm As Double = xmlFontSizeMm * 1.28
        ' CRLF is replaced before lone CR so a CRLF pair becomes one LF, not two. Later offset
        ' searches look only for LF.
        Dim xmlTextNormalized As String = (If(displayContent, String.Empty)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim xmlLines As String() = GetPersistentTextDisplayLines(textItem, xmlTextNormalized)
        ' Guarantees at least one tspan, so empty text still produces a text element with a line.
        If xmlLines.Length = 0 Then xmlLines = New String() {String.Empty}
        ' Keys are 1-based global text-element positions, matching the counter that starts at 1
        ' below.
        Dim xmlCharacterColorLookup As Dictionary(Of Integer, Integer) = BuildCharacterColorLookup(textItem)
        Dim xmlCharacterRunLookup As OMRTextBlockSpan() = Nothing
        ' The per-index span table is built only for text blocks that have spans, non-empty text
        ' and at most 50000 characters. Otherwise every line takes the per-character colour path.
        If textItem.IsTextBlock AndAlso textItem.TextBlockSpans IsNot Nothing AndAlso textItem.TextBlockSpans.Count > 0 AndAlso xmlTextNormalized.Length > 0 AndAlso xmlTextNormalized.Length <= 50000 Then
            ' The upper bound is length − 1, so the array holds exactly one slot per UTF-16 unit
            ' of the normalized text.
            xmlCharacterRunLookup = New OMRTextBlockSpan(Math.Max(0, xmlTextNormalized.Length) - 1) {}

            For Each span In textItem.TextBlockSpans
                ' Null spans, negative starts and zero or negative lengths are ignored and leave
                ' their indexes unstyled.
                If span Is Nothing OrElse span.StartIndex < 0 OrElse span.Length <= 0 Then
                    Continue For
                End If

                Dim startIndex As Integer = span.StartIndex
                ' The end is clamped to the text length, so a span reaching past the text covers
                ' only what exists. A span starting at or beyond the end fills nothing.
                ' Overlapping spans overwrite earlier ones index by index.
                Dim endExclusive As Integer = Math.Min(xmlTextNormalized.Length, span.StartIndex + span.Length)

                For index = startIndex To endExclusive - 1
                    xmlCharacterRunLookup(index) = span
                Next
            Next
        End If
        ' Cursor into the normalized text, advanced line by line to find where each display line
        ' starts, so repeated substrings match in order.
        Dim xmlSearchStartIndex As Integer = 0
        ' Runs across all lines and is never reset, so colour keys number text elements through
        ' the whole item. Line breaks are not counted because lines do not include them.
        Dim xmlGlobalCharacterIndex As Integer = 1
        ' This height, not the number of display lines, sizes the hit rectangle and fixes the
        ' vertical rotation centre.
        Dim xmlContentLogicalHeightMm As Double = GetTextLogicalHeightMillimeters(textItem, displayContent)
        ' Rotation is clamped to −360..360 before it is written into the transform and the data
        ' attribute.
        Dim xmlSafeRotationDegrees As Double = Math.Max(-360, Math.Min(360, textItem.RotationDegrees))
        Dim xmlCenterX As Double = textItem.LeftMm + textItem.WidthMm / 2
        Dim xmlCenterY As Double = textItem.TopMm + xmlContentLogicalHeightMm / 2
        ' The same transform string goes onto the hit rectangle and the text, so both turn about
        ' the same centre and the hit area stays over the glyphs.
        Dim xmlTransform As String = String.Format(InvariantCulture, "rotate({0} {1} {2})", FormatNumber(xmlSafeRotationDegrees), FormatNumber(xmlCenterX), FormatNumber(xmlCenterY))
        Dim xmlUseRightToLeftDirection As Boolean = (ResolveTextDirection(textItem, displayContent) = OMRTextDirection.RightToLeft)

        Dim xmlAnchorX As Double
        Dim xmlAnchor As String
        ' Data fields growing left are pinned to the right edge. In left-to-right text that edge
        ' is "end"; in right-to-left text "start" is already on the right. For example, LeftMm 10
        ' and WidthMm 40 gives an anchor x of 50 mm.
        If textItem.ContentSource = OMRTextContentSource.DataField AndAlso textItem.GrowthDirection = OMRTextGrowthDirection.ExpandLeft Then
            xmlAnchorX = textItem.LeftMm + textItem.WidthMm
            xmlAnchor = If(xmlUseRightToLeftDirection, "start", "end")
        ElseIf textItem.ContentSource = OMRTextContentSource.DataField AndAlso textItem.GrowthDirection = OMRTextGrowthDirection.ExpandRight Then
            xmlAnchorX = textItem.LeftMm
            xmlAnchor = If(xmlUseRightToLeftDirection, "end", "start")
        ElseIf textItem.IsTextBlock Then
            Select Case textItem.TextAlignment
                Case OMRTextAlignment.Center
                    xmlAnchorX = textItem.LeftMm + textItem.WidthMm / 2
                    xmlAnchor = "middle"
                Case OMRTextAlignment.End
                    xmlAnchorX = If(xmlUseRightToLeftDirection, textItem.LeftMm, textItem.LeftMm + textItem.WidthMm)
                    xmlAnchor = "end"
                Case Else
                    xmlAnchorX = If(xmlUseRightToLeftDirection, textItem.LeftMm + textItem.WidthMm, textItem.LeftMm)
                    xmlAnchor = "start"
            End Select
        Else
            Select Case textItem.TextAlignment
                Case OMRTextAlignment.Center
                    xmlAnchorX = textItem.LeftMm + textItem.WidthMm / 2
                    xmlAnchor = "middle"
                Case OMRTextAlignment.End
                    If xmlUseRightToLeftDirection Then
                        xmlAnchorX = textItem.LeftMm
                        xmlAnchor = "end"
                    Else
                        xmlAnchorX = textItem.LeftMm + textItem.WidthMm
                        xmlAnchor = "end"
                    End If
                Case Else
                    If xmlUseRightToLeftDirection Then
                        xmlAnchorX = textItem.LeftMm + textItem.WidthMm
                        xmlAnchor = "start"
                    Else
                        xmlAnchorX = textItem.LeftMm
                        xmlAnchor = "start"
                    End If
            End Select
        End If

        Dim xmlBidiDirection As String = If(xmlUseRightToLeftDirection, "rtl", "ltr")
        Dim xmlFontWeight As String = If(textItem.IsBold, "700", "400")
        Dim xmlFontStyle As String = If(textItem.IsItalic, "italic", "normal")
        ' The trim removes the leading space left when only strike-through is set; with neither
        ' flag the value becomes "none".
        Dim xmlDecoration As String = If(textItem.IsUnderline, "underline", "") & If(textItem.IsStrikeThrough, " line-through", "")
        xmlDecoration = xmlDecoration.Trim()
        If xmlDecoration.Length = 0 Then xmlDecoration = "none"
        ' Locked text ignores pointer input; unlocked text is painted-area hittable.
        Dim xmlPointerEvents As String = If(textItem.IsLocked, "none", "visiblePainted")

        ' The four colours are spaced evenly at 0, 1/3, 2/3 and 1 along the vector. Bounding-box
        ' units make the percent endpoints follow the text's own bounds.
        If textItem.FillType = OMRTextFillType.LinearGradient Then
            html.AppendLine(String.Format(
                InvariantCulture,
                "<defs><linearGradient id=""{0}"" data-runtime-text-gradient=""1"" data-owner-id=""{1}"" gradientUnits=""objectBoundingBox"" x1=""{2}%"" y1=""{3}%"" x2=""{4}%"" y2=""{5}%""><stop offset=""0%"" stop-color=""{6}""/><stop offset=""33.333%"" stop-color=""{7}""/><stop offset=""66.667%"" stop-color=""{8}""/><stop offset=""100%"" stop-color=""{9}""/></linearGradient></defs>",
                xmlGradientId,
                xmlId,
                FormatNumber(xmlX1),
                FormatNumber(xmlY1),
                FormatNumber(xmlX2),
                FormatNumber(xmlY2),
                xmlGradient1Color,
                xmlGradient2Color,
                xmlGradient3Color,
                xmlGradient4Color))
        End If

        ' Only unlocked items get the near-transparent rectangle (0.001 opacity). It catches
        ' pointer input over the whole logical box, including gaps between glyphs, while staying
        ' invisible. It is marked screen-only.
        If Not textItem.IsLocked Then
            html.AppendLine(String.Format(
                InvariantCulture,
                "<rect class=""screen-only"" data-runtime-hit=""text"" data-owner-id=""{0}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" pointer-events=""all"" transform=""{5}""/>",
                xmlId,
                FormatNumber(textItem.LeftMm),
                FormatNumber(textItem.TopMm),
                FormatNumber(textItem.WidthMm),
                FormatNumber(xmlContentLogicalHeightMm),
                xmlTransform))
        End If

        ' The first baseline is TopMm plus one font size. The data-* attributes repeat the layout
        ' geometry in millimetres and points for script use. Growth direction is reported only for
        ' data fields; all other content reports FollowAlignment. Whitespace is preserved only
        ' when span-styled runs are emitted, so the split tspans keep their spaces.
        html.AppendLine(String.Format(
            InvariantCulture,
            "<text data-runtime-object=""text"" data-object-id=""{0}"" data-locked=""{22}"" data-left=""{1}"" data-top=""{2}"" data-width=""{3}"" data-height=""{4}"" data-font-size-pt=""{5}"" data-line-count=""{6}"" data-direction=""{7}"" data-alignment=""{8}"" data-growth-direction=""{23}"" data-is-text-block=""{25}"" x=""{9}"" y=""{10}"" fill=""{11}"" fill-opacity=""{12}"" font-family=""{13}"" font-size=""{14}"" font-weight=""{15}"" font-style=""{16}"" text-decoration=""{17}"" direction=""{7}"" unicode-bidi=""plaintext"" text-anchor=""{18}"" pointer-events=""{19}"" data-rotation-degrees=""{20}"" transform=""{21}""{24}>",
            xmlId,
            FormatNumber(textItem.LeftMm),
            FormatNumber(textItem.TopMm),
            FormatNumber(textItem.WidthMm),
            FormatNumber(xmlContentLogicalHeightMm),
            FormatNumber(textItem.FontSizePt),
            xmlLines.Length.ToString(InvariantCulture),
            xmlBidiDirection,
            textItem.TextAlignment.ToString(),
            FormatNumber(xmlAnchorX),
            FormatNumber(textItem.TopMm + xmlFontSizeMm),
            xmlFill,
            FormatNumber(xmlOpacity),
            xmlFamily,
            FormatNumber(xmlFontSizeMm),
            xmlFontWeight,
            xmlFontStyle,
            xmlDecoration,
            xmlAnchor,
            xmlPointerEvents,
            FormatNumber(xmlSafeRotationDegrees),
            xmlTransform,
            If(textItem.IsLocked, "true", "false"),
            If(textItem.ContentSource = OMRTextContentSource.DataField, textItem.GrowthDirection.ToString(), OMRTextGrowthDirection.FollowAlignment.ToString()),
            If(xmlCharacterRunLookup IsNot Nothing, " xml:space=""preserve""", ""),
            If(textItem.IsTextBlock, "true", "false")))

        ' Each display line becomes one tspan. When span lookup is active, each line's start
        ' offset in the normalized text is located first so characters can be matched to spans.
        For xmlLineIndex = 0 To xmlLines.Length - 1
            Dim xmlLineStartIndex As Integer = -1
            If xmlCharacterRunLookup IsNot Nothing Then
                ' An empty line cannot be found by substring search. Its start is taken as the
                ' cursor, and the cursor jumps past the next LF.
                If xmlLines(xmlLineIndex).Length = 0 Then
                    xmlLineStartIndex = xmlSearchStartIndex
                    Dim xmlNewlineIndex As Integer = xmlTextNormalized.IndexOf(ChrW(10), xmlSearchStartIndex)
                    If xmlNewlineIndex >= 0 Then xmlSearchStartIndex = xmlNewlineIndex + 1
                Else
                    ' Min keeps the search start within the string length. If the line text is not
                    ' found, the start stays −1 and this line falls back to the per-character
                    ' colour path.
                    xmlLineStartIndex = xmlTextNormalized.IndexOf(xmlLines(xmlLineIndex), Math.Min(xmlSearchStartIndex, xmlTextNormalized.Length), StringComparison.Ordinal)
                    If xmlLineStartIndex >= 0 Then xmlSearchStartIndex = xmlLineStartIndex + xmlLines(xmlLineIndex).Length
                End If
            End If
            Dim xmlLineY As Double = textItem.TopMm + xmlFontSizeMm + xmlLineIndex * xmlLineHeightMm
            ' Every line tspan resets x to the anchor, so each line is aligned independently.
            html.Append(String.Format(InvariantCulture, "<tspan data-runtime-text-line=""{0}"" x=""{1}"" y=""{2}"">", xmlLineIndex, FormatNumber(xmlAnchorX), FormatNumber(xmlLineY)))

            Dim xmlCharacters As List(Of String) = GetUnicodeTextElements(xmlLines(xmlLineIndex))
            ' Consecutive text elements that map to the same span object are merged into one
            ' styled tspan. A change of span by reference flushes the run collected so far.
            If xmlCharacterRunLookup IsNot Nothing AndAlso xmlLineStartIndex >= 0 Then
                Dim xmlCurrentRun As OMRTextBlockSpan = Nothing
                Dim xmlCurrentRunContent As New Text.StringBuilder()
                Dim xmlRunOffset As Integer = 0

                For Each xmlCharacter In xmlCharacters
                    ' The offset advances by each element's UTF-16 length, so elements made of
                    ' several code units still land on the right table index.
                    Dim xmlLookupIndex As Integer = xmlLineStartIndex + xmlRunOffset
                    Dim xmlLookupRun As OMRTextBlockSpan = Nothing
                    ' Indexes outside the table yield no span, and those characters are written as
                    ' plain encoded text.
                    If xmlLookupIndex >= 0 AndAlso xmlLookupIndex < xmlCharacterRunLookup.Length Then
                        xmlLookupRun = xmlCharacterRunLookup(xmlLookupIndex)
                    End If
                    If Not Object.ReferenceEquals(xmlCurrentRun, xmlLookupRun) AndAlso xmlCurrentRunContent.Length > 0 Then
                        AppendRichTextBlockTspan(html, xmlCurrentRun, xmlCurrentRunContent.ToString())
                        xmlCurrentRunContent.Clear()
                    End If

                    xmlCurrentRun = xmlLookupRun
                    xmlCurrentRunContent.Append(xmlCharacter)
                    xmlRunOffset += xmlCharacter.Length
                Next

                ' Flushes the final run, which the loop only writes when the span changes.
                If xmlCurrentRunContent.Length > 0 Then AppendRichTextBlockTspan(html, xmlCurrentRun, xmlCurrentRunContent.ToString())
            Else
                ' Each text element is encoded on its own. It is wrapped in a coloured tspan
                ' carrying its 1-based global position only when the colour lookup has an entry
                ' for that position.
                For Each xmlCharacter In xmlCharacters
                    Dim xmlEncodedCharacter As String = Net.WebUtility.HtmlEncode(xmlCharacter)
                    Dim xmlColor As Integer
                    If xmlCharacterColorLookup.TryGetValue(xmlGlobalCharacterIndex, xmlColor) Then
                        html.Append(String.Format(InvariantCulture, "<tspan data-runtime-character-position=""{0}"" fill=""{1}"">{2}</tspan>", xmlGlobalCharacterIndex, ColorToCss(xmlColor), xmlEncodedCharacter))
                    Else
                        html.Append(xmlEncodedCharacter)
                    End If
                    xmlGlobalCharacterIndex += 1
                Next
            End If

            html.AppendLine("</tspan>")
        Next

        html.AppendLine("</text>")
    End Sub

    ''' <summary>
    ''' Writes one run of text. Without a span the run is written as bare encoded text that inherits
    ''' the parent text styling. With a span it gets its own colour, font, size, weight, style and
    ''' decoration. Empty content writes nothing.
    ''' </summary>
    Private Shared Sub AppendRichTextBlockTspan(html As Text.StringBuilder, run As OMRTextBlockSpan, content As String)
        If html Is Nothing OrElse String.IsNullOrEmpty(content) Then Return

        Dim xmlEncoded As String = Net.WebUtility.HtmlEncode(content)
        If run Is Nothing Then
            html.Append(xmlEncoded)
            Return
        End If

        ' Same decoration rule as the item-level text: underline and line-through combine, and
        ' none falls back to "none".
        Dim xmlDecoration As String = If(run.IsUnderline, "underline", "") & If(run.IsStrikeThrough, " line-through", "")
        If xmlDecoration.Trim().Length = 0 Then xmlDecoration = "none"

        html.Append(String.Format(
            InvariantCulture,
            "<tspan fill=""{0}"" font-family=""{1}"" font-size=""{2}"" font-weight=""{3}"" font-style=""{4}"" text-decoration=""{5}"">{6}</tspan>",
            ColorToCss(run.ColorArgb),
            Net.WebUtility.HtmlEncode(If(run.FontFamily, "Segoe UI")),
            FormatNumber(Math.Max(0.5, run.FontSizePt * 25.4 / 72)),
            If(run.IsBold, "700", "400"),
            If(run.IsItalic, "italic", "normal"),
            xmlDecoration.Trim(),
            xmlEncoded))
    End Sub

    ''' <summary>
    ''' An explicit direction is returned as is. Automatic scans UTF-16 units and the first strong
    ''' character decides. Hebrew, Arabic and related blocks, or their presentation forms, mean
    ''' right-to-left. ASCII letters and Latin ranges from U+00C0 to U+02AF mean left-to-right.
    ''' Digits, punctuation and other scripts are skipped. No strong character, or a null item,
    ''' gives left-to-right.
    ''' </summary>
    Private Shared Function ResolveTextDirection(textItem As OMRTextLayoutItem, displayContent As String) As OMRTextDirection
        If textItem Is Nothing Then Return OMRTextDirection.LeftToRight
        If textItem.TextDirection <> OMRTextDirection.Automatic Then Return textItem.TextDirection

        Dim value As String = If(displayContent, String.Empty)
        For index = 0 To value.Length - 1
            Dim unicodeValue As Integer = AscW(value(index))
            ' Folds any negative AscW result into 0..0xFFFF so the unsigned range tests below
            ' apply.
            If unicodeValue < 0 Then unicodeValue += &H10000

            If (unicodeValue >= &H590 AndAlso unicodeValue <= &H8FF) OrElse
               (unicodeValue >= &HFB1D AndAlso unicodeValue <= &HFDFF) OrElse
               (unicodeValue >= &HFE70 AndAlso unicodeValue <= &HFEFF) Then
                Return OMRTextDirection.RightToLeft
            End If

            If (unicodeValue >= &H41 AndAlso unicodeValue <= &H5A) OrElse
               (unicodeValue >= &H61 AndAlso unicodeValue <= &H7A) OrElse
               (unicodeValue >= &HC0 AndAlso unicodeValue <= &H2AF) Then
                Return OMRTextDirection.LeftToRight
            End If
        Next

        Return OMRTextDirection.LeftToRight
    End Function

    ''' <summary>
    ''' Copies the layout's line list before sorting so the layout's own order is untouched. Lines
    ''' are sorted by ascending ZIndex, with a case-insensitive Id tie-break for a deterministic
    ''' order. Later SVG elements paint over earlier ones, so higher ZIndex lands on top.
    ''' </summary>
    Private Sub AppendPersistentLinesSvg(html As Text.StringBuilder)
        If html Is Nothing Then Throw New ArgumentNullException(NameOf(html))
        If _currentLayout Is Nothing OrElse _currentLayout.Lines Is Nothing OrElse _currentLayout.Lines.Count = 0 Then Return
        Dim xmlLines As New List(Of OMRLineLayoutItem)(_currentLayout.Lines)
        xmlLines.Sort(Function(leftItem, rightItem)
                          If leftItem Is Nothing AndAlso rightItem Is Nothing Then Return 0
                          ' Null entries sort first and are then skipped by the loop below.
                          If leftItem Is Nothing Then Return -1
                          If rightItem Is Nothing Then Return 1

                          Dim zCompare As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                          If zCompare <> 0 Then Return zCompare
                          Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                      End Function)

        For Each singleLine In xmlLines
            If singleLine Is Nothing OrElse Not singleLine.IsVisible Then Continue For
            AppendPersistentLineSvg(html, singleLine)
        Next
    End Sub

    ''' <summary>
    ''' Has no null guard of its own; both shown callers pass non-null items only.
    ''' </summary>
    Private Sub AppendPersistentLineSvg(html As Text.StringBuilder, lineItem As OMRLineLayoutItem)
        Dim xmlId As String = Net.WebUtility.HtmlEncode(lineItem.Id)
        Dim xmlStrokeColor As String = ColorToCss(lineItem.StrokeColorArgb)
        Dim xmlOpacityValue As Double = Math.Max(0, Math.Min(100, CDbl(lineItem.Opacity))) / 100
        Dim xmlDashAttribute As String = BuildLineDashAttribute(lineItem.LineStyle)
        ' SVG allows one linecap for the whole stroke, so the two endpoint caps are reduced to a
        ' single value.
        Dim xmlLineCap As String = GetSvgLineCap(lineItem.StartCap, lineItem.EndCap)

        ' A double line is drawn as two offset companion strokes. The near-transparent centre line
        ' that follows carries the object id and lock flag so the line can still be found as one
        ' object.
        If lineItem.LineType = OMRLineType.DoubleLine Then
            AppendDoublePersistentLineVisualSvg(html, lineItem, xmlStrokeColor, xmlOpacityValue, xmlDashAttribute, xmlLineCap)
            html.AppendLine(String.Format(
                InvariantCulture,
                "<line class=""screen-only"" data-runtime-object=""line"" data-object-id=""{0}"" data-locked=""{5}"" x1=""{1}"" y1=""{2}"" x2=""{3}"" y2=""{4}"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""1"" pointer-events=""none""/>",
                xmlId,
                FormatNumber(lineItem.StartXmm),
                FormatNumber(lineItem.StartYmm),
                FormatNumber(lineItem.EndXmm),
                FormatNumber(lineItem.EndYmm),
                If(lineItem.IsLocked, "true", "false")))
        Else
            html.AppendLine(String.Format(
                InvariantCulture,
                "<line data-runtime-object=""line"" data-object-id=""{0}"" data-locked=""{10}"" x1=""{1}"" y1=""{2}"" x2=""{3}"" y2=""{4}"" stroke=""{5}"" stroke-width=""{6}"" stroke-linecap=""{7}"" stroke-opacity=""{8}""{9} pointer-events=""none""/>",
                xmlId,
                FormatNumber(lineItem.StartXmm),
                FormatNumber(lineItem.StartYmm),
                FormatNumber(lineItem.EndXmm),
                FormatNumber(lineItem.EndYmm),
                xmlStrokeColor,
                FormatNumber(lineItem.StrokeWidthMm),
                xmlLineCap,
                FormatNumber(xmlOpacityValue),
                xmlDashAttribute,
                If(lineItem.IsLocked, "true", "false")))
        End If

        ' Endpoint decorations are drawn for both ends. Each call passes the opposite endpoint so
        ' an arrow can point outward along the line.
        AppendLineEndpointDecorationSvg(html, lineItem.StartXmm, lineItem.StartYmm, lineItem.EndXmm, lineItem.EndYmm, lineItem.StartCap, xmlStrokeColor, lineItem.StrokeWidthMm, xmlOpacityValue)
        AppendLineEndpointDecorationSvg(html, lineItem.EndXmm, lineItem.EndYmm, lineItem.StartXmm, lineItem.StartYmm, lineItem.EndCap, xmlStrokeColor, lineItem.StrokeWidthMm, xmlOpacityValue)
        ' Unlocked lines get an invisible 18-unit stroke for grabbing the line, plus a handle at
        ' each end. Non-scaling-stroke keeps the grab width constant in screen units at any zoom.
        If Not lineItem.IsLocked Then
            html.AppendLine(String.Format(
                InvariantCulture,
                "<line class=""screen-only"" data-runtime-hit=""line"" data-owner-id=""{0}"" x1=""{1}"" y1=""{2}"" x2=""{3}"" y2=""{4}"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""18"" stroke-linecap=""round"" vector-effect=""non-scaling-stroke"" pointer-events=""stroke"" style=""cursor:move""/>",
                xmlId,
                FormatNumber(lineItem.StartXmm),
                FormatNumber(lineItem.StartYmm),
                FormatNumber(lineItem.EndXmm),
                FormatNumber(lineItem.EndYmm)))
            AppendLineEndpointHandleSvg(html, xmlId, "start", lineItem.StartXmm, lineItem.StartYmm)
            AppendLineEndpointHandleSvg(html, xmlId, "end", lineItem.EndXmm, lineItem.EndYmm)
        End If
    End Sub

    Private Sub AppendDoublePersistentLineVisualSvg(html As Text.StringBuilder, lineItem As OMRLineLayoutItem, strokeColor As String, opacityValue As Double, dashAttribute As String, lineCap As String)
        Dim xmlDeltaX As Double = lineItem.EndXmm - lineItem.StartXmm
        Dim xmlDeltaY As Double = lineItem.EndYmm - lineItem.StartYmm
        Dim xmlLength As Double = Math.Sqrt(xmlDeltaX * xmlDeltaX + xmlDeltaY * xmlDeltaY)
        If xmlLength <= 0.001 Then Return

        Dim xmlHalfGap As Double = lineItem.DoubleLineGapMm / 2
        Dim xmlNormalX As Double = -xmlDeltaY / xmlLength * xmlHalfGap
        Dim xmlNormalY As Double = xmlDeltaX / xmlLength * xmlHalfGap

        For Each xmlSideMultiplier In New Integer() {-1, 1}
            Dim xmlOffsetX As Double = xmlNormalX * xmlSideMultiplier
            Dim xmlOffsetY As Double = xmlNormalY * xmlSideMultiplier
            html.AppendLine(String.Format(
                InvariantCulture,
                "<line data-line-companion=""{0}"" x1=""{1}"" y1=""{2}"" x2=""{3}"" y2=""{4}"" stroke=""{5}"" stroke-width=""{6}"" stroke-linecap=""{7}"" stroke-opacity=""{8}""{9} pointer-events=""none""/>",
                Net.WebUtility.HtmlEncode(lineItem.Id),
                FormatNumber(lineItem.StartXmm + xmlOffsetX),
                FormatNumber(lineItem.StartYmm + xmlOffsetY),
                FormatNumber(lineItem.EndXmm + xmlOffsetX),
                FormatNumber(lineItem.EndYmm + xmlOffsetY),
                strokeColor,
                FormatNumber(lineItem.StrokeWidthMm),
                lineCap,
                FormatNumber(opacityValue),
                dashAttribute))
        Next
    End Sub

    ''' <summary>
    ''' Draws a near-transparent circle of radius 3 as a grab target for one endpoint. The owner id
    ''' is written as given (the shown caller passes an already encoded id); the endpoint name is
    ''' encoded here.
    ''' </summary>
    Private Shared Sub AppendLineEndpointHandleSvg(html As Text.StringBuilder, objectId As String, endpointName As String, xMm As Double, yMm As Double)
        html.AppendLine(String.Format(
            InvariantCulture,
            "<circle class=""screen-only"" data-runtime-endpoint=""{0}"" data-owner-id=""{1}"" cx=""{2}"" cy=""{3}"" r=""3"" fill=""#000000"" fill-opacity=""0.001"" stroke=""none"" pointer-events=""all""/>",
            Net.WebUtility.HtmlEncode(endpointName),
            objectId,
            FormatNumber(xMm),
            FormatNumber(yMm)))
    End Sub

    ''' <summary>
    ''' A Circle cap draws a filled dot of radius max(1, 2.2 × stroke width), so a 0.3 mm stroke
    ''' still gets a 1 mm dot. An Arrow cap draws a filled triangle. Other cap styles draw nothing.
    ''' </summary>
    Private Shared Sub AppendLineEndpointDecorationSvg(html As Text.StringBuilder, endpointX As Double, endpointY As Double, otherX As Double, otherY As Double, capStyle As OMRLineCapStyle, strokeColor As String, strokeWidthMm As Double, opacityValue As Double)
        If capStyle = OMRLineCapStyle.Circle Then
            Dim xmlRadiusMm As Double = Math.Max(1.0, strokeWidthMm * 2.2)
            html.AppendLine(String.Format(
                InvariantCulture,
                "<circle cx=""{0}"" cy=""{1}"" r=""{2}"" fill=""{3}"" fill-opacity=""{4}"" pointer-events=""none""/>",
                FormatNumber(endpointX),
                FormatNumber(endpointY),
                FormatNumber(xmlRadiusMm),
                strokeColor,
                FormatNumber(opacityValue)))
            Return
        End If

        If capStyle <> OMRLineCapStyle.Arrow Then Return

        Dim xmlDeltaX As Double = endpointX - otherX
        Dim xmlDeltaY As Double = endpointY - otherY
        Dim xmlLength As Double = Math.Sqrt(xmlDeltaX * xmlDeltaX + xmlDeltaY * xmlDeltaY)
        ' A near-zero-length line has no usable direction, so no arrow is drawn.
        If xmlLength <= 0.001 Then Return

        Dim xmlUnitX As Double = xmlDeltaX / xmlLength
        Dim xmlUnitY As Double = xmlDeltaY / xmlLength
        ' For a 0.5 mm stroke the arrow is 3 mm long and 1.5 mm half-wide. Thin strokes use the
        ' 2.8 mm and 1.4 mm floors.
        Dim xmlArrowLengthMm As Double = Math.Max(2.8, strokeWidthMm * 6)
        Dim xmlArrowHalfWidthMm As Double = Math.Max(1.4, strokeWidthMm * 3)
        ' The base centre sits one arrow length back from the tip toward the other endpoint. The
        ' two base corners are offset from it along the perpendicular.
        Dim xmlBaseX As Double = endpointX - xmlUnitX * xmlArrowLengthMm
        Dim xmlBaseY As Double = endpointY - xmlUnitY * xmlArrowLengthMm
        Dim xmlNormalX As Double = -xmlUnitY
        Dim xmlNormalY As Double = xmlUnitX
        Dim xmlPoint1X As Double = xmlBaseX + xmlNormalX * xmlArrowHalfWidthMm
        Dim xmlPoint1Y As Double = xmlBaseY + xmlNormalY * xmlArrowHalfWidthMm
        Dim xmlPoint2X As Double = xmlBaseX - xmlNormalX * xmlArrowHalfWidthMm
        Dim xmlPoint2Y As Double = xmlBaseY - xmlNormalY * xmlArrowHalfWidthMm

        html.AppendLine(String.Format(
            InvariantCulture,
            "<polygon points=""{0},{1} {2},{3} {4},{5}"" fill=""{6}"" fill-opacity=""{7}"" pointer-events=""none""/>",
            FormatNumber(endpointX),
            FormatNumber(endpointY),
            FormatNumber(xmlPoint1X),
            FormatNumber(xmlPoint1Y),
            FormatNumber(xmlPoint2X),
            FormatNumber(xmlPoint2Y),
            strokeColor,
            FormatNumber(opacityValue)))
    End Sub

    ''' <summary>
    ''' Round takes precedence over Square, and Square over butt: a Square start with a Round end
    ''' gives "round". Arrow and Circle caps alone leave the stroke butt-ended, since they are drawn
    ''' as separate shapes.
    ''' </summary>
    Private Shared Function GetSvgLineCap(startCap As OMRLineCapStyle, endCap As OMRLineCapStyle) As String
        If startCap = OMRLineCapStyle.Round OrElse endCap = OMRLineCapStyle.Round Then Return "round"
        If startCap = OMRLineCapStyle.Square OrElse endCap = OMRLineCapStyle.Square Then Return "square"
        Return "butt"
    End Function

    ''' <summary>
    ''' Dash lengths are in the same millimetre user units as the geometry. Solid and any unlisted
    ''' style return no attribute at all, and callers append the result directly.
    ''' </summary>
    Private Shared Function BuildLineDashAttribute(lineStyle As OMRLineStyle) As String
        Select Case lineStyle
            Case OMRLineStyle.Dash
                Return " stroke-dasharray=""4 2"""
            Case OMRLineStyle.Dot
                Return " stroke-dasharray=""0.6 1.6"""
            Case OMRLineStyle.DashDot
                Return " stroke-dasharray=""4 1.5 0.6 1.5"""
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Writes a header block: the background and optional frame, then a title centred in the title
    ''' band when one is set, then each field's box and caption. Field positions are relative to the
    ''' header's top-left corner. A null or hidden header writes nothing.
    ''' </summary>
    Private Sub AppendHeaderSvg(html As Text.StringBuilder, header As OMRHeaderBlockLayoutItem)
        If header Is Nothing OrElse Not header.IsVisible Then Return
        Dim xmlBackgroundColor As String = ColorToCss(header.BackgroundColorArgb)
        Dim xmlFrameColor As String = ColorToCss(header.FrameColorArgb)
        html.AppendLine(String.Format(
            InvariantCulture,
            "<rect x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""{4}"" {5}/>",
            FormatNumber(header.LeftMm),
            FormatNumber(header.TopMm),
            FormatNumber(header.WidthMm),
            FormatNumber(header.HeightMm),
            xmlBackgroundColor,
            BuildStrokeAttributes(header.ShowFrame, xmlFrameColor, header.FrameWidthMm)))
        If header.ShowTitle AndAlso Not String.IsNullOrWhiteSpace(header.TitleText) Then
            Dim xmlCenterX As Double = header.LeftMm + header.WidthMm / 2
            ' The title is centred in the title band, nudged 0.5 mm down from the exact middle.
            Dim xmlCenterY As Double = header.TopMm + header.TitleHeightMm / 2 + 0.5
            AppendSvgText(html, header.TitleText, xmlCenterX, xmlCenterY, header.TitleFontName, header.TitleFontSizeMm, header.TitleBold, ColorToCss(header.TitleColorArgb), "middle", "middle", "")
        End If
        If header.Fields Is Nothing Then Return
        For Each field In header.Fields
            If field Is Nothing Then Continue For
            Dim xmlLeftMm As Double = header.LeftMm + field.LeftMm
            Dim xmlTopMm As Double = header.TopMm + field.TopMm
            html.AppendLine(String.Format(
                InvariantCulture,
                "<rect x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""{4}"" {5}/>",
                FormatNumber(xmlLeftMm),
                FormatNumber(xmlTopMm),
                FormatNumber(field.WidthMm),
                FormatNumber(field.HeightMm),
                ColorToCss(field.BackgroundColorArgb),
                BuildStrokeAttributes(field.ShowBorder, ColorToCss(field.BorderColorArgb), field.BorderWidthMm)))
            ' Captions start one padding in from the field's left edge and are centred vertically
            ' in the field.
            Dim xmlTextX As Double = xmlLeftMm + field.PaddingMm
            Dim xmlCenterY As Double = xmlTopMm + field.HeightMm / 2
            AppendSvgText(html, field.Caption, xmlTextX, xmlCenterY, field.FontName, field.FontSizeMm, field.Bold, ColorToCss(field.TextColorArgb), "start", "middle", "")
        Next
    End Sub

    ''' <summary>
    ''' Writes a question block: frame, optional 7 mm title band, row decorations, then one question
    ''' per grid cell. The content area is the block minus its padding and title band; if it has no
    ''' positive width or height, only the frame and title are drawn.
    ''' </summary>
    Private Sub AppendQuestionBlockSvg(html As Text.StringBuilder, block As OMRQuestionBlockLayoutItem)
        html.AppendLine(String.Format(
            InvariantCulture,
            "<rect x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""{4}"" {5}/>",
            FormatNumber(block.LeftMm),
            FormatNumber(block.TopMm),
            FormatNumber(block.WidthMm),
            FormatNumber(block.HeightMm),
            ColorToCss(block.BackgroundColorArgb),
            BuildStrokeAttributes(block.ShowFrame, ColorToCss(block.FrameColorArgb), block.FrameWidthMm)))
        Dim xmlCurrentTopMm As Double = block.TopMm + block.PaddingTopMm
        If block.ShowTitle AndAlso Not String.IsNullOrWhiteSpace(block.BlockName) Then
            Dim xmlTitleHeightMm As Double = 7.0
            Dim xmlCenterY As Double = xmlCurrentTopMm + xmlTitleHeightMm / 2
            AppendSvgText(html, block.BlockName, block.LeftMm + block.WidthMm / 2, xmlCenterY, block.OptionFontName, Math.Max(2.2, block.OptionFontSizeMm), True, ColorToCss(block.OptionTextColorArgb), "middle", "middle", "")
            xmlCurrentTopMm += xmlTitleHeightMm
        End If
        Dim xmlContentLeftMm As Double = block.LeftMm + block.PaddingLeftMm
        Dim xmlContentWidthMm As Double = block.WidthMm - block.PaddingLeftMm - block.PaddingRightMm
        Dim xmlContentHeightMm As Double = block.TopMm + block.HeightMm - block.PaddingBottomMm - xmlCurrentTopMm
        If xmlContentWidthMm <= 0 OrElse xmlContentHeightMm <= 0 Then Return
        ' Cell size is the content size minus the gaps between cells, shared equally. A 100 mm
        ' width with 3 columns and 5 mm gaps gives (100 − 10) / 3 = 30 mm cells.
        Dim xmlCellWidthMm As Double = (xmlContentWidthMm - Math.Max(0, block.ColumnCount - 1) * block.ColumnGapMm) / block.ColumnCount
        Dim xmlCellHeightMm As Double = (xmlContentHeightMm - Math.Max(0, block.RowCount - 1) * block.RowGapMm) / block.RowCount
        ' Row decorations are written before the questions, so questions paint over them.
        AppendRowDecorations(html, block, xmlContentLeftMm, xmlCurrentTopMm, xmlContentWidthMm, xmlCellHeightMm)
        For xmlQuestionIndex = 0 To block.QuestionCount - 1
            Dim xmlCellRowIndex As Integer
            Dim xmlCellColumnIndex As Integer
            ' DownThenAcross fills columns first, and any other flow fills rows first. With 5 rows
            ' and 2 columns, question index 3 lands at row 3, column 0 down-first, or row 1,
            ' column 1 across-first.
            If block.FlowDirection = OMRQuestionFlowDirection.DownThenAcross Then
                xmlCellColumnIndex = xmlQuestionIndex \ block.RowCount
                xmlCellRowIndex = xmlQuestionIndex Mod block.RowCount
            Else
                xmlCellRowIndex = xmlQuestionIndex \ block.ColumnCount
                xmlCellColumnIndex = xmlQuestionIndex Mod block.ColumnCount
            End If
            ' Questions that fall beyond the grid are skipped rather than drawn outside the block.
            If xmlCellRowIndex >= block.RowCount OrElse xmlCellColumnIndex >= block.ColumnCount Then Continue For
            ' Any direction other than top-to-bottom or left-to-right mirrors the index, so
            ' logical row 0 is drawn in the last visual row or column.
            Dim xmlVisualRowIndex As Integer = If(block.RowDirection = OMRVerticalDirection.TopToBottom, xmlCellRowIndex, block.RowCount - 1 - xmlCellRowIndex)
            Dim xmlVisualColumnIndex As Integer = If(block.ColumnDirection = OMRHorizontalDirection.LeftToRight, xmlCellColumnIndex, block.ColumnCount - 1 - xmlCellColumnIndex)
            Dim xmlCellLeftMm As Double = xmlContentLeftMm + xmlVisualColumnIndex * (xmlCellWidthMm + block.ColumnGapMm)
            Dim xmlCellTopMm As Double = xmlCurrentTopMm + xmlVisualRowIndex * (xmlCellHeightMm + block.RowGapMm)
            ' Question numbers start at StartQuestionNumber and follow the logical order. The
            ' visual column index is what gets passed on.
            AppendQuestionSvg(html, block, block.StartQuestionNumber + xmlQuestionIndex, xmlVisualColumnIndex, xmlCellLeftMm, xmlCellTopMm, xmlCellWidthMm, xmlCellHeightMm)
        Next
    End Sub

End Class
