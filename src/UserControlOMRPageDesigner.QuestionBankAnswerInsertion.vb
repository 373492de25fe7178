' Captures a cropped PNG thumbnail of the WebView page, handles bubble-highlighter messages posted
' by the page script, and inserts a question-bank answer into the current layout as an HTML
' snapshot image. The capture runs a prepare script that returns the page geometry as JSON, takes
' a screenshot of the preview, crops and scales it, saves it, and then removes the overlay element
' by id. The message handler drops any message that lacks the highlighter marker, then parses it
' and dispatches on its type. The insertion validates, finds the drop point, builds and measures
' the HTML, sizes it in millimetres on a 210 by 297 mm page with 10 mm margins, adds it to the
' layout, and can add a bubble grid with correction marks.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns True only when a crop larger than 1 pixel on both sides was saved. It returns False
    ''' when there is no live WebView, no page surface, no valid geometry, or on any exception. A
    ''' blank path throws before any work starts.
    ''' </summary>
    Public Async Function CaptureTemplateThumbnailPngAsync(ByVal filePath As String) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("The thumbnail output path is required.", NameOf(filePath))
        End If

        If _webView Is Nothing OrElse _webView.IsDisposed OrElse _webView.CoreWebView2 Is Nothing Then
            Return False
        End If

        If PageSurface Is Nothing Then
            Return False
        End If

        Dim pageBounds = PageSurface.GetActiveDesignBoundsMillimeters()

        ' Empty or negative design bounds fall back to a full 210 by 297 mm page, so the prepare
        ' script always gets a positive area.
        If pageBounds.Width <= 0.0F OrElse pageBounds.Height <= 0.0F Then
            pageBounds = New RectangleF(0.0F, 0.0F, 210.0F, 297.0F)
        End If

        ' The path is resolved to an absolute path, and its folder is created first, so the save
        ' does not fail on a missing directory.
        Dim outputPath = Path.GetFullPath(filePath)
        Dim outputDirectory = Path.GetDirectoryName(outputPath)

        If Not String.IsNullOrWhiteSpace(outputDirectory) Then
            Directory.CreateDirectory(outputDirectory)
        End If

        ' Holds whether the thumbnail was written and becomes the return value; it is set only
        ' after the save succeeds.
        Dim captureOverlayPrepared = False

        Try
            ' The script is built from the page bounds in millimetres, and its JSON result is
            ' parsed into the on-screen geometry used for cropping.
            Dim geometryJson = Await _webView.CoreWebView2.ExecuteScriptAsync(OMRTN_BuildPrepareCaptureScript(pageBounds))
            Dim captureGeometry = OMRTN_ParseCaptureGeometry(geometryJson)

            If captureGeometry IsNot Nothing AndAlso captureGeometry.IsValid Then
                ' Waits 120 ms after the prepare script before capturing the preview.
                Await Task.Delay(120)

                Using encodedImageStream As New MemoryStream()
                    Await _webView.CoreWebView2.CapturePreviewAsync(
                            CoreWebView2CapturePreviewImageFormat.Png,
                            encodedImageStream)

                    ' The capture leaves the stream at its end, so it is rewound before Bitmap
                    ' decodes it.
                    encodedImageStream.Position = 0

                    Using sourceBitmap As New Bitmap(encodedImageStream)
                        ' Maps the captured geometry onto the real pixel size of the screenshot,
                        ' which can differ from the control size.
                        Dim cropRectangle = OMRTN_GetPixelCropRectangle(sourceBitmap.Size, captureGeometry)

                        ' A crop of 1 pixel or less in either direction saves nothing, so the
                        ' method returns False.
                        If cropRectangle.Width > 1 AndAlso cropRectangle.Height > 1 Then
                            Using croppedBitmap As New Bitmap(
                                cropRectangle.Width,
                                cropRectangle.Height,
                                Imaging.PixelFormat.Format32bppArgb)
                                Using cropGraphics = Graphics.FromImage(croppedBitmap)
                                    ' SourceCopy writes the source pixels, alpha included,
                                    ' directly, instead of blending them over the new transparent
                                    ' bitmap.
                                    cropGraphics.CompositingMode = CompositingMode.SourceCopy
                                    cropGraphics.DrawImage(
                                        sourceBitmap,
                                        New Rectangle(0, 0, croppedBitmap.Width, croppedBitmap.Height),
                                        cropRectangle,
                                        GraphicsUnit.Pixel)
                                End Using

                                Using thumbnail = OMRTN_CreateScaledThumbnail(croppedBitmap)
                                    OMRTN_SavePngAtomically(thumbnail, outputPath)
                                End Using
                            End Using

                            captureOverlayPrepared = True
                        End If
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' On a failure the method still falls through to the overlay cleanup below before
            ' returning False.
            captureOverlayPrepared = False
        End Try

        ' The overlay is removed whether or not the capture worked, and cleanup errors are
        ' ignored, so a failed capture does not leave the overlay on the page.
        If _webView IsNot Nothing AndAlso
           Not _webView.IsDisposed AndAlso
           _webView.CoreWebView2 IsNot Nothing Then
            Try
                Await _webView.CoreWebView2.ExecuteScriptAsync(
                    "(() => { const e = document.getElementById('__omrTemplateThumbnailCaptureOverlay'); if (e) { e.remove(); } return true; })();")
            Catch ex As Exception
            End Try
        End If

        Return captureOverlayPrepared
    End Function

    ''' <summary>
    ''' Parsing is done only after a cheap case-insensitive substring check, so unrelated web
    ''' messages skip JSON work. The type match is ordinal and case-sensitive. Three placement and
    ''' diagnostic types only show geometry for their bubbleId, a manual diameter updates the stored
    ''' diameter, and a manual place creates a highlight.
    ''' </summary>
    Private Async Sub BubbleHighlighter_WebMessageReceived(ByVal sender As Object, ByVal e As CoreWebView2WebMessageReceivedEventArgs)
        Dim webMessageJson As String

        If e Is Nothing Then
            Exit Sub
        End If

        webMessageJson = e.WebMessageAsJson

        If String.IsNullOrWhiteSpace(webMessageJson) OrElse
           webMessageJson.IndexOf("bubbleHighlighter", StringComparison.OrdinalIgnoreCase) < 0 Then
            Exit Sub
        End If

        Try
            Using messageDocument = JsonDocument.Parse(webMessageJson)

                Dim root = messageDocument.RootElement
                Dim messageType = ReadBubbleHighlighterJsonString(root, "type")

                ' A missing or blank bubbleId ends handling without showing anything.
                If String.Equals(messageType, "bubbleHighlighterCtrlBubbleDiagnostic", StringComparison.Ordinal) Then
                    Dim ctrlBubbleId = ReadBubbleHighlighterJsonString(root, "bubbleId")
                    If String.IsNullOrWhiteSpace(ctrlBubbleId) Then Exit Sub
                    ShowSelectedBubbleGeometryMessage(ctrlBubbleId)
                    Exit Sub
                End If

                If String.Equals(messageType, "bubbleHighlighterQueuedBubblePlace", StringComparison.Ordinal) Then
                    Dim queuedBubbleId = ReadBubbleHighlighterJsonString(root, "bubbleId")
                    If String.IsNullOrWhiteSpace(queuedBubbleId) Then Exit Sub
                    ShowSelectedBubbleGeometryMessage(queuedBubbleId)
                    Exit Sub
                End If

                If String.Equals(messageType, "bubbleHighlighterManualDiameter", StringComparison.Ordinal) Then
                    ' The clamped diameter is kept in the field, so later manual placements reuse
                    ' it.
                    _bubbleHighlighterDiameterMm = ClampBubbleHighlightDiameter(
                        ReadBubbleHighlighterJsonDouble(root, "diameter"))
                    Exit Sub
                End If

                If String.Equals(messageType, "bubbleHighlighterBubblePlace", StringComparison.Ordinal) Then
                    Dim bubbleId = ReadBubbleHighlighterJsonString(root, "bubbleId")

                    If String.IsNullOrWhiteSpace(bubbleId) Then
                        Exit Sub
                    End If

                    ShowSelectedBubbleGeometryMessage(bubbleId)
                    Exit Sub
                End If

                If Not String.Equals(messageType, "bubbleHighlighterManualPlace", StringComparison.Ordinal) Then
                    Exit Sub
                End If

                ' A manual placement is ignored unless the highlighter tool is active, so stale
                ' page clicks create nothing.
                If Not IsBubbleHighlighterToolActive Then
                    Exit Sub
                End If

                Dim manualCenterX = ReadBubbleHighlighterJsonDouble(root, "x")
                Dim manualCenterY = ReadBubbleHighlighterJsonDouble(root, "y")
                _bubbleHighlighterDiameterMm = ClampBubbleHighlightDiameter(
                    ReadBubbleHighlighterJsonDouble(root, "diameter"))
                ' The new highlight uses the freshly clamped diameter; the x and y values from the
                ' message are passed through unchanged.
                CreatePersistentManualBubbleHighlight(
                    manualCenterX,
                    manualCenterY,
                    _bubbleHighlighterDiameterMm)
                ' Keeps the highlighter as the runtime tool, then pushes that state back to the
                ' browser so the page stays in highlighter mode.
                _runtimeDesignerToolName = BubbleHighlighterToolName
                Await ApplyBubbleHighlighterBrowserStateAsync(True)

            End Using

        Catch ex As JsonException
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without changing the layout when a prerequisite is missing, the drop point
    ''' cannot be resolved, or the HTML is blank. Otherwise it adds the snapshot, commits it and
    ''' returns True.
    ''' </summary>
    Public Async Function InsertQuestionBankAnswerAtScreenPointAsync(
                                                                      ByVal questionData As QuestionBankRepository.QuestionEditData,
                                                                      ByVal screenPoint As Point,
                                                                      ByVal createAnswerAutomation As Boolean,
                                                                      Optional ByVal fontSizePt As Integer = 0) As Task(Of Boolean)
        If questionData Is Nothing OrElse
           _pageSurface Is Nothing OrElse
           _pageSurface.CurrentLayout Is Nothing OrElse
           Not IsWebViewReady OrElse
           _webView Is Nothing OrElse
           _webView.IsDisposed Then
            Return False
        End If

        ' Essay scores are validated before anything is added to the layout. Each part uses its
        ' own ScoreValue, or DefaultScore when the part or its score is null, and a question with
        ' no parts validates DefaultScore alone.
        If createAnswerAutomation AndAlso
           String.Equals(questionData.QuestionTypeCode, "Essay", StringComparison.OrdinalIgnoreCase) Then
            Dim answerSheetParts = GetQuestionBankAnswerSheetParts(questionData)

            If answerSheetParts Is Nothing OrElse answerSheetParts.Count = 0 Then
                ValidateEssayBubbleMaximum(questionData.DefaultScore)
            Else
                For Each answerSheetPart In answerSheetParts
                    Dim effectiveScore = If(
                        answerSheetPart?.ScoreValue,
                        questionData.DefaultScore)

                    ValidateEssayBubbleMaximum(effectiveScore)
                Next answerSheetPart
            End If
        End If

        ' Only the Y value of the drop point is used later; the left edge comes from the text
        ' direction.
        Dim dropPoint = Await GetQuestionBankAnswerSheetDropPointAsync(screenPoint)

        If Not dropPoint.HasValue Then
            Return False
        End If

        Dim layoutDefinition = _pageSurface.CurrentLayout
        If layoutDefinition.Images Is Nothing Then
            layoutDefinition.Images = New List(Of OMRImageLayoutItem)()
        End If

        Dim questionVisualGroupKey = GetQuestionBankAnswerSheetVisualGroupKey(questionData.QuestionTypeCode)
        ' Numbering is counted per visual group key, so each question type keeps its own sequence.
        Dim displayNumber = GetNextQuestionBankAnswerSheetDisplayNumber(
            layoutDefinition,
            questionVisualGroupKey)
        Dim htmlSnapshotContent = BuildQuestionBankAnswerSheetHtmlSnapshot(questionData, displayNumber)

        If String.IsNullOrWhiteSpace(htmlSnapshotContent) Then
            Return False
        End If

        ' The font size is clamped to 8..20 pt, so 24 becomes 20 and 5 becomes 8; zero or a
        ' negative value leaves the HTML as it is. The rule is added before every closing style
        ' tag.
        If fontSizePt > 0 Then
            Dim validatedBlockFontSizePt = Math.Max(
                8,
                Math.Min(
                    20,
                    fontSizePt))

            htmlSnapshotContent = htmlSnapshotContent.Replace(
                "</style>",
                $".qp-question-bank-block{{font-size:{validatedBlockFontSizePt.ToString(CultureInfo.InvariantCulture)}pt;}}</style>")
        End If

        Const answerSnapshotPageMarginMm As Double = 10.0R

        ' With 10 mm margins this gives 210 - 20 = 190 mm; the 25 mm floor applies only if the
        ' margins grow.
        Dim targetSnapshotWidthMm = Math.Max(
            25.0R,
            210.0R - (answerSnapshotPageMarginMm * 2.0R))
        ' Uses 680 pixels per 175 mm: floor(680 * 190 / 175) = 738, and the constant width is kept
        ' when it is larger.
        Dim snapshotPixelWidth = Math.Max(
            QuestionBankAnswerSnapshotPixelWidth,
            CInt(Math.Floor(680.0R * targetSnapshotWidthMm / 175.0R)))
        Dim estimatedSnapshotHeight = EstimateQuestionBankAnswerSheetSnapshotHeightPixels(questionData)
        Dim snapshotPixelHeight As Integer
        Dim measuredSnapshotPixelWidth = QuestionBankAnswerSnapshotPixelWidth

        ' True/false snapshots have both width and height measured; other groups measure only
        ' height, and their width stays at the constant.
        If String.Equals(questionVisualGroupKey, "truefalse", StringComparison.OrdinalIgnoreCase) Then
            Dim trueFalseSnapshotSize = Await MeasureQuestionBankTrueFalseSnapshotSizeAsync(
                htmlSnapshotContent,
                estimatedSnapshotHeight,
                snapshotPixelWidth)

            measuredSnapshotPixelWidth = trueFalseSnapshotSize.Width
            snapshotPixelHeight = trueFalseSnapshotSize.Height
        Else
            snapshotPixelHeight = Await MeasureQuestionBankAnswerSheetHtmlHeightAsync(
                htmlSnapshotContent,
                estimatedSnapshotHeight)
        End If

        Dim htmlSnapshotBytes = Encoding.UTF8.GetBytes(htmlSnapshotContent)
        Dim anchorPoint = dropPoint.Value
        ' The width is 175 mm per 680 measured pixels, capped at 190 mm: 680 px gives 175 mm and
        ' 738 px gives about 189.9 mm. The height then follows the pixel aspect ratio.
        Dim widthMm = Math.Min(
            targetSnapshotWidthMm,
            Math.Min(
                175.0R,
                targetSnapshotWidthMm) * measuredSnapshotPixelWidth / 680.0R)
        Dim heightMm = widthMm * snapshotPixelHeight / measuredSnapshotPixelWidth
        Dim answerSnapshotMaximumHeightMm = 297.0R - (answerSnapshotPageMarginMm * 2.0R)

        ' Snapshots taller than 277 mm are scaled down on both axes; a height of 300 mm uses a
        ' factor of about 0.923, which keeps the aspect ratio.
        If heightMm > answerSnapshotMaximumHeightMm Then
            Dim answerHeightFitScale = answerSnapshotMaximumHeightMm / heightMm
            widthMm *= answerHeightFitScale
            heightMm *= answerHeightFitScale
        End If

        ' Right-to-left content is aligned to the right margin at 200 - width; all other content
        ' starts at 10 mm.
        Dim leftMm = If(
            String.Equals(
                DetectQuestionBankAnswerSheetTextDirection(questionData),
                "rtl",
                StringComparison.OrdinalIgnoreCase),
            210.0R - answerSnapshotPageMarginMm - widthMm,
            answerSnapshotPageMarginMm)
        ' The drop Y is clamped so the snapshot stays between the top and bottom margins.
        Dim topMm = Math.Max(
            answerSnapshotPageMarginMm,
            Math.Min(
                297.0R - answerSnapshotPageMarginMm - heightMm,
                CDbl(anchorPoint.Y)))
        ' The HTML is stored as Base64 under the HTML MIME type inside an image item, with the
        ' measured pixel size kept alongside its size in millimetres.
        Dim answerSnapshot = New OMRImageLayoutItem() With {
            .Id = Guid.NewGuid().ToString("N"),
            .Name = CreateNextPersistentImageName(layoutDefinition),
            .LeftMm = leftMm,
            .TopMm = topMm,
            .WidthMm = widthMm,
            .HeightMm = heightMm,
            .PixelWidth = measuredSnapshotPixelWidth,
            .PixelHeight = snapshotPixelHeight,
            .OriginalFileName = BuildQuestionBankAnswerSheetSnapshotIdentity(
                questionData,
                questionVisualGroupKey),
            .MimeType = QuestionBankAnswerHtmlMimeType,
            .ImageDataBase64 = Convert.ToBase64String(htmlSnapshotBytes),
            .FitMode = OMRImageFitMode.Contain,
            .KeepAspectRatio = True,
            .Opacity = 100,
            .IsVisible = True,
            .IsLocked = False,
            .ZIndex = GetNextPersistentObjectZIndex(layoutDefinition)
        }
        layoutDefinition.Images.Add(answerSnapshot)
        _selectedRuntimeDesignerObjectId = answerSnapshot.Id
        Dim createdAnswerRows As OMRBubbleGridLayoutItem = Nothing
        Dim firstAnswerBubbleRow = 0
        Dim firstAnswerBubbleColumn = 0

        ' Whether correction marks follow depends on the row and column values both being positive
        ' after this call.
        If createAnswerAutomation Then
            createdAnswerRows = CreateOrExtendQuestionBankAnswerGrid(
                layoutDefinition,
                questionData,
                firstAnswerBubbleRow,
                firstAnswerBubbleColumn)
        End If
        ' When a grid was created, the hierarchy is rebuilt before the commit, so the committed
        ' layout includes the new bubbles.
        If createdAnswerRows IsNot Nothing Then
            _pageSurface.RebuildPersistentBubbleObjectHierarchy()
            CommitLayoutChangeAndRefreshPageInPlace("Insert formatted question bank answer and bubble grid")
        Else
            CommitLayoutChangeAndRefreshPageInPlace("Insert formatted question bank answer")
        End If

        ' The hierarchy is rebuilt again after the commit, before correct bubble ids are resolved.
        ' Corrections and score links are added only when at least one id resolves.
        If createdAnswerRows IsNot Nothing AndAlso
           firstAnswerBubbleRow > 0 AndAlso
           firstAnswerBubbleColumn > 0 Then
            _pageSurface.RebuildPersistentBubbleObjectHierarchy()

            Dim correctBubbleIds = ResolveQuestionBankCorrectBubbleIds(
                questionData,
                createdAnswerRows,
                firstAnswerBubbleRow,
                firstAnswerBubbleColumn)

            If correctBubbleIds.Count > 0 Then
                CreatePersistentPinkCorrectionsFromBubbleIds(correctBubbleIds, Nothing)
                LinkQuestionBankScoreRows(
                    questionData,
                    createdAnswerRows,
                    firstAnswerBubbleRow,
                    firstAnswerBubbleColumn)
            End If
        Else
            ' The image selection event is raised when no grid was created, or when the grid's
            ' first row or column is not positive.
            RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(answerSnapshot.Id, "Image"))
        End If

        ' True is returned even when no correct bubbles were found, because the snapshot was
        ' already committed.
        Return True
    End Function
End Class
