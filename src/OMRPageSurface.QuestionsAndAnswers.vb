' Renders the question area of an OMR page as SVG markup and keeps an answer key in step between
' this object and the WebView2 page that displays it. Question blocks are drawn row decorations
' first, then each question's number and bubbles, and every bubble group carries both its normal
' and selected styles as data attributes; legacy question items get a fixed, simpler style. The
' embedded script reads those attributes to repaint bubbles on click and posts answerSelection and
' activePageRegionSelection messages back, which HandleWebMessage sends into the same validation
' path the public setters use. _selectedAnswers is the shared state: bubbles render as selected
' from it, and FindQuestionOptionCount checks it against _currentLayout to decide which entries
' are valid.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Text.Json
Imports System.Net

Partial Public NotInheritable Class OMRPageSurface

    ''' <summary>
    ''' Draws per-row background stripes and separator lines underneath a block's cells, so it must
    ''' be appended before the questions to stay behind them in SVG paint order.
    ''' </summary>
    Private Shared Sub AppendRowDecorations(html As StringBuilder, block As OMRQuestionBlockLayoutItem,
                                            contentLeft As Double, contentTop As Double,
                                            contentWidth As Double, cellHeight As Double)

        For rowIndex As Integer = 0 To block.RowCount - 1
            ' Rows are stacked as cellHeight plus RowGapMm apart; e.g. contentTop 10, cellHeight
            ' 8, gap 2 puts row 1 at 20 and row 2 at 30.
            Dim rowTop As Double = contentTop + rowIndex * (cellHeight + block.RowGapMm)

            If block.UseAlternatingRowColors Then
                ' Index 0 is the first visible row, so it takes the "odd" color (row 1 in
                ' one-based counting) and index 1 takes the "even" one.
                Dim fillColor As Integer = If(rowIndex Mod 2 = 0,
                                              block.OddRowBackgroundColorArgb,
                                              block.EvenRowBackgroundColorArgb)

                html.AppendLine(String.Format(InvariantCulture,
                                              "<rect x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""{4}""/>",
                                              FormatNumber(contentLeft),
                                              FormatNumber(rowTop),
                                              FormatNumber(contentWidth),
                                              FormatNumber(cellHeight),
                                              ColorToCss(fillColor)))
            End If

            ' No separator above the first row; the others get a line centered in the gap above
            ' them, e.g. row top 20 with gap 2 gives y 19.
            If block.ShowRowSeparators AndAlso rowIndex > 0 Then
                Dim separatorY As Double = rowTop - block.RowGapMm / 2.0
                html.AppendLine(String.Format(InvariantCulture,
                                              "<line x1=""{0}"" y1=""{1}"" x2=""{2}"" y2=""{1}"" stroke=""{3}"" stroke-width=""{4}""/>",
                                              FormatNumber(contentLeft),
                                              FormatNumber(separatorY),
                                              FormatNumber(contentLeft + contentWidth),
                                              ColorToCss(block.RowSeparatorColorArgb),
                                              FormatNumber(block.RowSeparatorWidthMm)))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Lays out one question inside its cell: an optional number area, a fixed 2.5 mm gap, then the
    ''' bubble row, positioned horizontally by the block's ContentAlignment and centered vertically
    ''' in the cell.
    ''' </summary>
    Private Sub AppendQuestionSvg(html As StringBuilder,
                                  block As OMRQuestionBlockLayoutItem,
                                  questionNumber As Integer,
                                  visualColumn As Integer,
                                  cellLeft As Double,
                                  cellTop As Double,
                                  cellWidth As Double,
                                  cellHeight As Double)

        Dim optionCount As Integer = block.OptionCount
        Dim bubbleSize As Double = block.BubbleDiameterMm
        Dim radius As Double = bubbleSize / 2.0
        ' Width spans the outer edges of the first and last bubble; e.g. diameter 4, five options,
        ' spacing 6 gives 4 + 4*6 = 28. Max keeps a zero option count from going negative.
        Dim optionsBlockWidth As Double = bubbleSize + Math.Max(0, optionCount - 1) * block.OptionCenterSpacingMm
        Dim questionNumberWidth As Double = If(block.ShowQuestionNumbers, block.QuestionNumberAreaWidthMm, 0.0)
        Dim questionNumberGap As Double = If(block.ShowQuestionNumbers, 2.5, 0.0)
        Dim questionContentWidth As Double = questionNumberWidth + questionNumberGap + optionsBlockWidth

        Dim startX As Double
        Select Case block.ContentAlignment
            Case OMRQuestionContentAlignment.Start
                startX = cellLeft

            Case OMRQuestionContentAlignment.Finish
                ' Right-aligns the content; e.g. cell width 30 and content 20 shifts startX by 10.
                ' Max stops content wider than the cell from shifting left past cellLeft.
                startX = cellLeft + Math.Max(0.0, cellWidth - questionContentWidth)

            Case OMRQuestionContentAlignment.TowardCenter
                ' With several columns, columns in the left half are pushed right and columns in
                ' the right half stay left, so content leans toward the page middle; with 4
                ' columns, columns 0 and 1 push right and 2 and 3 stay left. A single column is
                ' centered.
                If block.ColumnCount <= 1 Then
                    startX = cellLeft + Math.Max(0.0, (cellWidth - questionContentWidth) / 2.0)
                ElseIf visualColumn < block.ColumnCount / 2.0 Then
                    startX = cellLeft + Math.Max(0.0, cellWidth - questionContentWidth)
                Else
                    startX = cellLeft
                End If

            Case Else
                startX = cellLeft + Math.Max(0.0, (cellWidth - questionContentWidth) / 2.0)
        End Select

        ' Both the number text and every bubble share this vertical center, which is why the text
        ' uses a middle dominant baseline.
        Dim centerY As Double = cellTop + cellHeight / 2.0

        If block.ShowQuestionNumbers Then
            AppendSvgText(html,
                          questionNumber.ToString(InvariantCulture),
                          startX + questionNumberWidth / 2.0,
                          centerY,
                          block.QuestionNumberFontName,
                          block.QuestionNumberFontSizeMm,
                          block.QuestionNumberBold,
                          ColorToCss(block.QuestionNumberColorArgb),
                          "middle",
                          "middle",
                          "")
        End If

        ' The first bubble center sits one radius past the number area and gap, so the bubble's
        ' left edge lines up with the computed content start.
        Dim firstBubbleCenterX As Double = startX + questionNumberWidth + questionNumberGap + radius

        For optionOffset As Integer = 0 To optionCount - 1
            ' Position and numbering are separated: the option number is always offset + 1, but
            ' right-to-left mirrors the slot. With 4 options right-to-left, option 1 lands in slot
            ' 3, the rightmost.
            Dim optionNumber As Integer = If(block.OptionDirection = OMRHorizontalDirection.LeftToRight,
                                             optionOffset,
                                             optionCount - 1 - optionOffset)
            Dim bubbleNumber As Integer = optionOffset + 1
            Dim centerX As Double = firstBubbleCenterX + optionNumber * block.OptionCenterSpacingMm

            AppendBubbleSvg(html,
                            block,
                            questionNumber,
                            bubbleNumber,
                            centerX,
                            centerY,
                            radius)
        Next
    End Sub
    ''' <summary>
    ''' Emits one bubble as a group whose data attributes hold question, option and both style sets,
    ''' which the page script needs to toggle selection without reloading. The shape itself is drawn
    ''' in whichever style _selectedAnswers currently calls for.
    ''' </summary>
    Private Sub AppendBubbleSvg(html As StringBuilder,
                                block As OMRQuestionBlockLayoutItem,
                                questionNumber As Integer,
                                optionNumber As Integer,
                                centerX As Double,
                                centerY As Double,
                                radius As Double)

        Dim selectedOptionNumber As Integer = 0
        ' A bubble is selected only when its question has a stored answer equal to this option
        ' number; an absent question leaves selectedOptionNumber at 0, which never matches a
        ' one-based option.
        Dim isSelected As Boolean = _selectedAnswers.TryGetValue(questionNumber, selectedOptionNumber) AndAlso
                                    selectedOptionNumber = optionNumber

        Dim borderColor As String = If(isSelected,
                                       ColorToCss(block.SelectedBubbleBorderColorArgb),
                                       ColorToCss(block.BubbleBorderColorArgb))
        Dim borderWidth As Double = If(isSelected,
                                       block.SelectedBubbleBorderWidthMm,
                                       block.BubbleBorderWidthMm)
        Dim fillColor As String = If(isSelected,
                                       ColorToCss(block.SelectedBubbleFillColorArgb),
                                       ColorToCss(block.BubbleFillColorArgb))
        Dim textColor As String = If(isSelected,
                                   ColorToCss(block.SelectedOptionTextColorArgb),
                                   ColorToCss(block.OptionTextColorArgb))

        ' Both style sets are written regardless of current state, so the script can switch either
        ' way later.
        html.AppendLine(String.Format(InvariantCulture,
            "<g data-bubble=""1"" data-question=""{0}"" data-option=""{1}"" data-normal-fill=""{2}"" data-normal-stroke=""{3}"" data-normal-width=""{4}"" data-normal-text=""{5}"" data-selected-fill=""{6}"" data-selected-stroke=""{7}"" data-selected-width=""{8}"" data-selected-text=""{9}"">",
            questionNumber,
            optionNumber,
            ColorToCss(block.BubbleFillColorArgb),
            ColorToCss(block.BubbleBorderColorArgb),
            FormatNumber(block.BubbleBorderWidthMm),
            ColorToCss(block.OptionTextColorArgb),
            ColorToCss(block.SelectedBubbleFillColorArgb),
            ColorToCss(block.SelectedBubbleBorderColorArgb),
            FormatNumber(block.SelectedBubbleBorderWidthMm),
            ColorToCss(block.SelectedOptionTextColorArgb)))

        ' The square is the bounding box of the circle with the same center and radius, so
        ' switching shape keeps size and position.
        If block.BubbleShape = OMRBubbleShape.Square Then
            html.AppendLine(String.Format(InvariantCulture,
                                          "<rect class=""bubble-shape"" x=""{0}"" y=""{1}"" width=""{2}"" height=""{2}"" fill=""{3}"" stroke=""{4}"" stroke-width=""{5}"" shape-rendering=""geometricPrecision""/>",
                                          FormatNumber(centerX - radius),
                                          FormatNumber(centerY - radius),
                                          FormatNumber(radius * 2.0),
                                          fillColor,
                                          borderColor,
                                          FormatNumber(borderWidth)))
        Else
            html.AppendLine(String.Format(InvariantCulture,
                                          "<circle class=""bubble-shape"" cx=""{0}"" cy=""{1}"" r=""{2}"" fill=""{3}"" stroke=""{4}"" stroke-width=""{5}"" shape-rendering=""geometricPrecision""/>",
                                          FormatNumber(centerX),
                                          FormatNumber(centerY),
                                          FormatNumber(radius),
                                          fillColor,
                                          borderColor,
                                          FormatNumber(borderWidth)))
        End If

        ' The label is drawn over the bubble center and tagged bubble-label, so the script
        ' recolors it together with the shape.
        If block.ShowOptionLabels Then
            AppendSvgText(html,
                          GetOptionLabel(block, optionNumber),
                          centerX,
                          centerY,
                          block.OptionFontName,
                          block.OptionFontSizeMm,
                          block.OptionFontBold,
                          textColor,
                          "middle",
                          "middle",
                          "bubble-label")
        End If

        html.AppendLine("</g>")
    End Sub
    ''' <summary>
    ''' Draws the older flat question list in a hard-coded style with no selection state or data
    ''' attributes, so these bubbles do not react to clicks in the page script.
    ''' </summary>
    Private Sub AppendLegacyQuestionsSvg(html As StringBuilder)

        If _currentLayout.Questions Is Nothing Then
            Return
        End If

        For Each question As OMRQuestionLayoutItem In _currentLayout.Questions

            If question Is Nothing Then
                Continue For
            End If

            ' TopMm is used as the vertical center of the row, not its top edge.
            Dim centerY As Double = question.TopMm

            ' The number is end-anchored at LeftMm, so it extends to the left of that point while
            ' the bubbles start to its right.
            AppendSvgText(html,
                          question.QuestionNumber.ToString(InvariantCulture),
                          question.LeftMm,
                          centerY,
                          "Segoe UI",
                          2.6,
                          True,
                          "#000000",
                          "end",
                          "middle",
                          "")

            For optionIndex As Integer = 0 To question.OptionCount - 1
                ' The first bubble center is fixed 4 mm right of LeftMm, and each further option
                ' adds OptionSpacingMm.
                Dim centerX As Double = question.LeftMm + 4.0 + optionIndex * question.OptionSpacingMm
                html.AppendLine(String.Format(InvariantCulture,
                                              "<circle cx=""{0}"" cy=""{1}"" r=""{2}"" fill=""#ffffff"" stroke=""#000000"" stroke-width=""0.3"" shape-rendering=""geometricPrecision""/>",
                                              FormatNumber(centerX),
                                              FormatNumber(centerY),
                                              FormatNumber(question.BubbleDiameterMm / 2.0)))
            Next

        Next

    End Sub

    ''' <summary>
    ''' Writes the page script that carries the current mode, page profile and region into the page
    ''' as numbers, wires up clicks, and defines global functions that outside script can call to
    ''' change bubble state. It must follow the SVG in the document, because the setup lines query
    ''' existing elements right away.
    ''' </summary>
    Private Sub AppendInteractionScript(html As StringBuilder)
        html.AppendLine("<script>")
        ' The enum values are embedded as their integer values, and the script compares against
        ' literals 1 and 2, so those values must match the enum definitions.
        html.AppendLine("let omrInteractionMode=" & CInt(_interactionMode).ToString(InvariantCulture) & ";")
        html.AppendLine("let omrPageProfile=" & CInt(_pageProfile).ToString(InvariantCulture) & ";")
        html.AppendLine("let omrActivePageRegion=" & CInt(_activePageRegion).ToString(InvariantCulture) & ";")
        html.AppendLine("function applyModeClass(){document.body.classList.toggle('answer-key-mode',omrInteractionMode===1);}")
        html.AppendLine("function setInteractionMode(value){omrInteractionMode=Number(value)||0;applyModeClass();}")
        ' Returns fixed rectangles: the whole-page one unless profile is 1 and a region is given;
        ' region 2 gets the rectangle starting at y 151, any other region the one at y 1.
        html.AppendLine("function getActiveRegionBounds(value){const region=Number(value)||0;if(omrPageProfile!==1||region===0)return{x:1,y:1,width:208,height:295};if(region===2)return{x:1,y:151,width:208,height:145};return{x:1,y:1,width:208,height:145};}")
        html.AppendLine("function updateActivePageRegionIndicator(value){const indicator=document.getElementById('activePageRegionIndicator');if(!indicator)return;const bounds=getActiveRegionBounds(value);indicator.setAttribute('x',String(bounds.x));indicator.setAttribute('y',String(bounds.y));indicator.setAttribute('width',String(bounds.width));indicator.setAttribute('height',String(bounds.height));}")
        html.AppendLine("function normalizeActivePageRegion(value){if(omrPageProfile!==1)return 0;return Number(value)===2?2:1;}")
        ' An unchanged region only refreshes the indicator. A change updates it and, when
        ' notifyHost is set and the WebView2 bridge exists, posts activePageRegionSelection for
        ' HandleWebMessage.
        html.AppendLine("function setActivePageRegion(value,notifyHost){const normalized=normalizeActivePageRegion(value);if(normalized===omrActivePageRegion){updateActivePageRegionIndicator(normalized);return;}omrActivePageRegion=normalized;updateActivePageRegionIndicator(normalized);if(notifyHost&&window.chrome&&window.chrome.webview){window.chrome.webview.postMessage({type:'activePageRegionSelection',activeRegion:normalized});}}")
        ' stopPropagation keeps a region click from also reaching handlers on enclosing elements.
        html.AppendLine("document.querySelectorAll('[data-page-region]').forEach(target=>{target.addEventListener('click',event=>{event.stopPropagation();setActivePageRegion(Number(target.dataset.pageRegion),true);});});")
        ' Reads the JSON style snapshots that the setup loop stores on each group; groups without
        ' a .bubble-shape are skipped.
        html.AppendLine("function applyBubbleVisual(group,selected){const shape=group.querySelector('.bubble-shape');const label=group.querySelector('.bubble-label');if(!shape)return;const normal=JSON.parse(group.dataset.normalStyle);const active=JSON.parse(group.dataset.selectedStyle);const style=selected?active:normal;shape.setAttribute('fill',style.fill);shape.setAttribute('stroke',style.stroke);shape.setAttribute('stroke-width',style.width);if(label){label.setAttribute('fill',style.text);}}")
        ' Repaints every bubble of the question so exactly the matching option looks selected,
        ' giving one answer per question on screen like the dictionary on the host side.
        html.AppendLine("function setSelectedAnswer(questionNumber,optionNumber){document.querySelectorAll('[data-bubble=""1""][data-question=""'+questionNumber+'""]').forEach(group=>applyBubbleVisual(group,Number(group.dataset.option)===Number(optionNumber)));}")
        html.AppendLine("function clearAnswer(questionNumber){document.querySelectorAll('[data-bubble=""1""][data-question=""'+questionNumber+'""]').forEach(group=>applyBubbleVisual(group,false));}")
        html.AppendLine("function clearAnswerKey(){document.querySelectorAll('[data-bubble=""1""]').forEach(group=>applyBubbleVisual(group,false));}")
        ' Setup runs once per load: snapshots each group's styles with fallbacks for missing
        ' attributes, then lets clicks select only in answer-key mode (1), repainting locally
        ' before posting answerSelection to the host.
        html.AppendLine("document.querySelectorAll('[data-bubble=""1""]').forEach(group=>{const shape=group.querySelector('.bubble-shape');const label=group.querySelector('.bubble-label');group.dataset.normalStyle=JSON.stringify({fill:group.dataset.normalFill||'#ffffff',stroke:group.dataset.normalStroke||'#000000',width:group.dataset.normalWidth||'0.32',text:group.dataset.normalText||'#000000'});group.dataset.selectedStyle=JSON.stringify({fill:group.dataset.selectedFill||'#000000',stroke:group.dataset.selectedStroke||'#000000',width:group.dataset.selectedWidth||'0.42',text:group.dataset.selectedText||'#ffffff'});group.addEventListener('click',()=>{if(omrInteractionMode!==1)return;const q=Number(group.dataset.question);const o=Number(group.dataset.option);setSelectedAnswer(q,o);if(window.chrome&&window.chrome.webview){window.chrome.webview.postMessage({type:'answerSelection',questionNumber:q,optionNumber:o});}});});")
        html.AppendLine("applyModeClass();")
        html.AppendLine("updateActivePageRegionIndicator(omrActivePageRegion);")
        html.AppendLine("</script>")
    End Sub

    ''' <summary>
    ''' Writes one SVG text element with the font size given in millimeters. The class, font name,
    ''' anchor, baseline and content are HTML-encoded, and fillColor is inserted as given, so it
    ''' must already be a valid CSS value such as ColorToCss output.
    ''' </summary>
    Private Shared Sub AppendSvgText(html As StringBuilder,
                                     text As String,
                                     x As Double,
                                     y As Double,
                                     fontName As String,
                                     fontSizeMm As Double,
                                     isBold As Boolean,
                                     fillColor As String,
                                     textAnchor As String,
                                     dominantBaseline As String,
                                     Optional cssClass As String = "")

        ' A blank class produces no attribute at all rather than an empty class="".
        Dim classAttribute As String = If(String.IsNullOrWhiteSpace(cssClass),
                                          String.Empty,
                                          " class=""" & WebUtility.HtmlEncode(cssClass) & """")

        html.AppendLine(String.Format(InvariantCulture,
                                      "<text{0} x=""{1}"" y=""{2}"" fill=""{3}"" font-family=""{4}"" font-size=""{5}mm"" font-weight=""{6}"" text-anchor=""{7}"" dominant-baseline=""{8}"">{9}</text>",
                                      classAttribute,
                                      FormatNumber(x),
                                      FormatNumber(y),
                                      fillColor,
                                      WebUtility.HtmlEncode(If(String.IsNullOrWhiteSpace(fontName), "Segoe UI", fontName)),
                                      FormatNumber(fontSizeMm),
                                      If(isBold, "700", "400"),
                                      WebUtility.HtmlEncode(textAnchor),
                                      WebUtility.HtmlEncode(dominantBaseline),
                                      WebUtility.HtmlEncode(If(text, String.Empty))))
    End Sub

    ''' <summary>
    ''' Builds the stroke attribute pair, or stroke="none" when the stroke is hidden, so callers can
    ''' insert the result directly into an element tag.
    ''' </summary>
    Private Shared Function BuildStrokeAttributes(showStroke As Boolean,
                                                  strokeColor As String,
                                                  strokeWidthMm As Double) As String

        If Not showStroke Then
            Return "stroke=""none"""
        End If

        Return String.Format(InvariantCulture,
                             "stroke=""{0}"" stroke-width=""{1}""",
                             strokeColor,
                             FormatNumber(strokeWidthMm))
    End Function

    ''' <summary>
    ''' Uses the block's custom label for the one-based option when one exists and is not blank;
    ''' otherwise it falls back to letters.
    ''' </summary>
    Private Shared Function GetOptionLabel(block As OMRQuestionBlockLayoutItem,
                                           optionNumber As Integer) As String

        If block.OptionLabels IsNot Nothing AndAlso optionNumber >= 1 AndAlso optionNumber <= block.OptionLabels.Count Then
            Dim label As String = block.OptionLabels(optionNumber - 1)
            If Not String.IsNullOrWhiteSpace(label) Then
                Return label
            End If
        End If

        Return GetAlphabeticOptionLabel(optionNumber)
    End Function

    Private Shared Function GetAlphabeticOptionLabel(optionNumber As Integer) As String
        ' Options 1 to 26 map to A to Z (3 gives "C"); anything else, including 27 or 0, is
        ' written as its number.
        If optionNumber >= 1 AndAlso optionNumber <= 26 Then
            Return ChrW(65 + optionNumber - 1).ToString()
        End If

        Return optionNumber.ToString(InvariantCulture)
    End Function

    ''' <summary>
    ''' Drops the alpha channel, so &amp;HFF336699 and &amp;H80336699 both give "#336699";
    ''' transparency is not carried into SVG fills.
    ''' </summary>
    Private Shared Function ColorToCss(argb As Integer) As String
        Dim cssColor As Color = Color.FromArgb(argb)
        Return String.Format(InvariantCulture,
                             "#{0:X2}{1:X2}{2:X2}",
                             cssColor.R,
                             cssColor.G,
                             cssColor.B)
    End Function

    ''' <summary>
    ''' Blends each ARGB channel linearly with the amount clamped to 0 to 1; e.g. red from 0 to 200
    ''' at 0.5 gives 100. CInt rounds halves to even.
    ''' </summary>
    Private Shared Function InterpolateArgbColor(startArgb As Integer,
                                                endArgb As Integer,
                                                amount As Double) As Integer

        Dim clampedAmount As Double = Math.Max(0.0, Math.Min(1.0, amount))
        Dim startColor As Color = Color.FromArgb(startArgb)
        Dim endColor As Color = Color.FromArgb(endArgb)
        Dim alpha As Integer = CInt(CDbl(startColor.A) + CDbl(CInt(endColor.A) - CInt(startColor.A)) * clampedAmount)
        Dim red As Integer = CInt(CDbl(startColor.R) + CDbl(CInt(endColor.R) - CInt(startColor.R)) * clampedAmount)
        Dim green As Integer = CInt(CDbl(startColor.G) + CDbl(CInt(endColor.G) - CInt(startColor.G)) * clampedAmount)
        Dim blue As Integer = CInt(CDbl(startColor.B) + CDbl(CInt(endColor.B) - CInt(startColor.B)) * clampedAmount)

        Return Color.FromArgb(alpha, red, green, blue).ToArgb()
    End Function

    ''' <summary>
    ''' Prints up to three decimals without trailing zeros and always with a dot: 3.0 gives "3",
    ''' 1.23456 gives "1.235", which keeps the SVG attributes culture-independent.
    ''' </summary>
    Private Shared Function FormatNumber(value As Double) As String
        Return value.ToString("0.###", InvariantCulture)
    End Function

    ''' <summary>
    ''' Public entry point: it stores the answer, pushes it to the displayed page and raises
    ''' AnswerSelectionChanged.
    ''' </summary>
    Public Sub SetCorrectAnswer(questionNumber As Integer, optionNumber As Integer)
        SetCorrectAnswerInternal(questionNumber, optionNumber, True, True)
    End Sub

    ''' <summary>
    ''' Used for clicks that came from the page, which has already repainted itself, so only the
    ''' browser update is skipped.
    ''' </summary>
    Private Sub SetCorrectAnswerFromWebView(questionNumber As Integer, optionNumber As Integer)
        SetCorrectAnswerInternal(questionNumber, optionNumber, False, True)
    End Sub

    ''' <summary>
    ''' Validates against the current layout before storing anything, so an invalid call leaves
    ''' state, page and listeners untouched.
    ''' </summary>
    Private Sub SetCorrectAnswerInternal(questionNumber As Integer,
                                         optionNumber As Integer,
                                         updateBrowser As Boolean,
                                         raiseChangedEvent As Boolean)

        Dim optionCount As Integer = FindQuestionOptionCount(questionNumber)
        If optionCount <= 0 Then
            ' An option count of 0 means the number is in no visible block and no legacy item.
            Throw New ArgumentException("The requested question does not exist.", NameOf(questionNumber))
        End If

        If optionNumber < 1 OrElse optionNumber > optionCount Then
            Throw New ArgumentOutOfRangeException(NameOf(optionNumber), "The selected option does not exist.")
        End If

        ' Indexer assignment replaces any earlier answer, so each question holds at most one
        ' option.
        _selectedAnswers(questionNumber) = optionNumber

        If updateBrowser AndAlso _host IsNot Nothing Then
            _host.ApplySelectedAnswerToDocument(questionNumber, optionNumber)
        End If

        If raiseChangedEvent Then
            RaiseEvent AnswerSelectionChanged(Me, New OMRAnswerSelectionChangedEventArgs(questionNumber, optionNumber))
        End If
    End Sub

    Public Function GetSelectedAnswers() As Dictionary(Of Integer, Integer)
        ' Returns a copy so callers cannot change the internal answer key.
        Return New Dictionary(Of Integer, Integer)(_selectedAnswers)
    End Function

    Public Sub ClearAnswerKey()

        ' The early return avoids a needless call into the page when nothing is stored.
        If _selectedAnswers.Count = 0 Then
            Return
        End If

        _selectedAnswers.Clear()

        If _host IsNot Nothing Then
            _host.ClearAnswerKeyInDocument()
        End If
    End Sub

    Public Sub ClearAnswer(questionNumber As Integer)
        ' The page is told only when an entry was actually removed; unknown question numbers are
        ' ignored quietly.
        If _selectedAnswers.Remove(questionNumber) AndAlso _host IsNot Nothing Then
            _host.ClearAnswerInDocument(questionNumber)
        End If
    End Sub

    ''' <summary>
    ''' Routes messages posted by the page script. Malformed JSON, values of the wrong kind and
    ''' out-of-range question or option numbers are dropped silently by the catches below, and
    ''' ArgumentOutOfRangeException is covered as an ArgumentException.
    ''' </summary>
    Friend Sub HandleWebMessage(messageJson As String)
        If String.IsNullOrWhiteSpace(messageJson) Then
            Return
        End If

        Try
            Using messageDocument = JsonDocument.Parse(messageJson)
                Dim root = messageDocument.RootElement
                Dim messageType As String = String.Empty
                Dim messageTypeElement As JsonElement
                If root.TryGetProperty("type", messageTypeElement) Then
                    ' A missing or non-string type leaves messageType empty or Nothing, which
                    ' matches neither branch.
                    messageType = messageTypeElement.GetString()
                End If

                If messageType = "answerSelection" Then
                    Dim questionNumber As Integer = root.GetProperty("questionNumber").GetInt32()
                    Dim optionNumber As Integer = root.GetProperty("optionNumber").GetInt32()
                    SetCorrectAnswerFromWebView(questionNumber, optionNumber)
                ElseIf messageType = "activePageRegionSelection" Then
                    Dim activeRegion As Integer = root.GetProperty("activeRegion").GetInt32()
                    ' Undefined enum values are ignored before the cast, because CType would
                    ' otherwise accept any integer.
                    If Not [Enum].IsDefined(GetType(OMRActivePageRegion), activeRegion) Then
                        Return
                    End If

                    ' The page already moved its indicator, so no reload is requested, but
                    ' listeners are still notified.
                    SetActivePageRegionInternal(CType(activeRegion, OMRActivePageRegion), False, True)
                End If
            End Using
        Catch ex As JsonException
        Catch ex As InvalidOperationException
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Kept only so existing callers still compile; every call throws NotSupportedException.
    ''' </summary>
    <Obsolete("Use ExportPdfAsync or CapturePreviewPngAsync with the WebView2/SVG renderer.")>
    Public Function CreateRenderedBitmap(dpi As Integer, Optional includeAnswerSelections As Boolean = False) As Bitmap
        Throw New NotSupportedException("GDI+ bitmap rendering was retired. Use WebView2/SVG output.")
    End Function

    <Obsolete("Use CapturePreviewPngAsync or add a future SVG-to-PNG export pipeline.")>
    Public Sub ExportPng(filePath As String, dpi As Integer, Optional includeAnswerSelections As Boolean = False)
        Throw New NotSupportedException("GDI+ PNG rendering was retired. Use WebView2/SVG output.")
    End Sub

    <Obsolete("Use WebView2 PDF export for vector output.")>
    Public Sub RenderToGraphics(graphics As Graphics,
                                targetBoundsPixels As RectangleF,
                                Optional includeAnswerSelections As Boolean = False,
                                Optional includeScreenMarginGuide As Boolean = False,
                                Optional includeOutsidePageBorder As Boolean = False)

        Throw New NotSupportedException("GDI+ rendering was retired. Use WebView2/SVG output.")
    End Sub

    ''' <summary>
    ''' Changes the active region after normalizing it. It does nothing when the normalized value
    ''' equals the current one, and otherwise optionally reloads the page and raises
    ''' ActivePageRegionChanged.
    ''' </summary>
    Private Sub SetActivePageRegionInternal(requestedRegion As OMRActivePageRegion,
                                            reloadDocument As Boolean,
                                            raiseChangedEvent As Boolean)

        Dim normalizedRegion As OMRActivePageRegion = NormalizeActivePageRegion(requestedRegion)
        If _activePageRegion = normalizedRegion Then
            Return
        End If

        _activePageRegion = normalizedRegion

        If reloadDocument Then
            RequestDocumentReload()
        End If

        If raiseChangedEvent Then
            RaiseEvent ActivePageRegionChanged(Me, New OMRActivePageRegionChangedEventArgs(_activePageRegion))
        End If
    End Sub

    ''' <summary>
    ''' Returns FullPage for every requested region, so SetActivePageRegionInternal can only move
    ''' the state to FullPage.
    ''' </summary>
    Private Function NormalizeActivePageRegion(requestedRegion As OMRActivePageRegion) As OMRActivePageRegion
        Return OMRActivePageRegion.FullPage
    End Function

    Private Sub RequestDocumentReload()
        If _host IsNot Nothing Then
            _host.RequestDocumentReload()
        End If
    End Sub

    ''' <summary>
    ''' Looks up a question's option count, checking visible question blocks first and legacy items
    ''' second; the first match wins. A block covers StartQuestionNumber to StartQuestionNumber +
    ''' QuestionCount - 1, e.g. start 21 and count 10 cover 21 to 30.
    ''' </summary>
    Private Function FindQuestionOptionCount(questionNumber As Integer) As Integer
        If _currentLayout.QuestionBlocks IsNot Nothing Then
            For Each block As OMRQuestionBlockLayoutItem In _currentLayout.QuestionBlocks
                If block Is Nothing OrElse Not block.IsVisible Then
                    Continue For
                End If

                Dim firstQuestionNumber As Integer = block.StartQuestionNumber
                Dim lastQuestionNumber As Integer = firstQuestionNumber + block.QuestionCount - 1
                If questionNumber >= firstQuestionNumber AndAlso questionNumber <= lastQuestionNumber Then
                    Return block.OptionCount
                End If
            Next
        End If

        If _currentLayout.Questions IsNot Nothing Then
            For Each question As OMRQuestionLayoutItem In _currentLayout.Questions
                If question IsNot Nothing AndAlso question.QuestionNumber = questionNumber Then
                    Return question.OptionCount
                End If
            Next
        End If

        ' Zero is the "not found" signal that callers check.
        Return 0
    End Function

    ''' <summary>
    ''' Drops answers whose question no longer exists or whose option is beyond the question's
    ''' current option count, e.g. after a layout change shrinks a block.
    ''' </summary>
    Private Sub RemoveInvalidAnswerSelections()
        If _selectedAnswers.Count = 0 Then
            Return
        End If

        ' Valid entries are gathered first because removing entries from a Dictionary while
        ' enumerating it throws.
        Dim validAnswers As New Dictionary(Of Integer, Integer)()
        For Each answer In _selectedAnswers
            Dim optionCount As Integer = FindQuestionOptionCount(answer.Key)
            If optionCount > 0 AndAlso answer.Value >= 1 AndAlso answer.Value <= optionCount Then
                validAnswers(answer.Key) = answer.Value
            End If
        Next

        ' Refills the same dictionary instance instead of replacing it, so the field keeps its
        ' identity.
        _selectedAnswers.Clear()
        For Each answer In validAnswers
            _selectedAnswers(answer.Key) = answer.Value
        Next
    End Sub

End Class
