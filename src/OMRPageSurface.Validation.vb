' Checks a complete template layout and throws ArgumentException at the first rule it breaks; if
' every rule holds it returns without changing anything. ValidateLayout goes through the layout in
' a fixed order: the header, then frames, shapes, registration marks, codes, images, bubble grids,
' texts, lines and question blocks. For each item it checks the identifier, the geometry, the
' numeric ranges and the enum fields. Most geometry goes through ValidateRectangleInsidePage or
' ValidatePointInsidePage, which keep coordinates on the 210 by 297 mm A4 sheet with a 0.001 mm
' allowance on the far edges. Those two helpers build on ValidateFiniteValue and
' ValidatePositiveFiniteValue. No state outlives a call, because the identifier and
' question-number sets are local to each validation run.
Partial Public NotInheritable Class OMRPageSurface

    ''' <summary>
    ''' Used internally to define the maximum number of options allowed for a single question.
    ''' </summary>

    ''' <summary>
    ''' Used internally to define the fixed maximum number of logical rows in a Bubble Grid.
    ''' </summary>

    ''' <summary>
    ''' Used internally to store the invariant culture shared by numeric and string formatting operations.
    ''' </summary>

    ''' <summary>
    ''' Used internally to validate the shared layout definition.
    ''' </summary>


    Private Shared Sub ValidateLayout(ByVal layout As OMRTemplateLayoutDefinition)

        ' A null layout is the only failure reported as ArgumentNullException; every other rule in
        ' this method throws ArgumentException.
        If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
        ' A schema version of zero or below is rejected before any item is inspected.
        If layout.SchemaVersion <= 0 Then Throw New ArgumentException("The layout schema version is invalid.", NameOf(layout))

        ' A header block that is missing or hidden is skipped entirely, so its geometry is only
        ' checked when it will be shown.
        If layout.HeaderBlock IsNot Nothing AndAlso layout.HeaderBlock.IsVisible Then
            ValidateRectangleInsidePage(layout.HeaderBlock.LeftMm, layout.HeaderBlock.TopMm, layout.HeaderBlock.WidthMm, layout.HeaderBlock.HeightMm, "Header block")
        End If

        ' Each collection gets its own case-insensitive set, so "Frame1" and "frame1" collide
        ' here, but a frame and a shape may share an identifier.
        Dim FrameIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Frame As OMRFrameLayoutItem In layout.Frames

            If Frame Is Nothing Then Throw New ArgumentException("The layout contains an empty frame object.", NameOf(layout))
            ' HashSet.Add returns False for a repeat, so one expression rejects both blank
            ' identifiers and duplicates; the blank test runs first, so a null Id never reaches
            ' the set.
            If String.IsNullOrWhiteSpace(Frame.Id) OrElse Not FrameIdentifiers.Add(Frame.Id) Then Throw New ArgumentException("Every frame must have a unique non-empty identifier.", NameOf(layout))

            ValidateRectangleInsidePage(Frame.LeftMm, Frame.TopMm, Frame.WidthMm, Frame.HeightMm, "Frame")
            ' Zero is rejected because the positive check treats zero as invalid.
            ValidatePositiveFiniteValue(Frame.BorderWidthMm, "Frame border width")
            ' The finite check comes before the sign test because NaN compares False against zero
            ' and would otherwise pass the negative-radius test.
            ValidateFiniteValue(Frame.CornerRadiusMm, "Frame corner radius")
            If Frame.CornerRadiusMm < 0 Then Throw New ArgumentException("Frame corner radius cannot be negative.", NameOf(layout))
            ' Opacity is a 0 to 100 scale with both ends allowed, and the same inclusive range is
            ' applied to every item type below.
            If Frame.Opacity < 0 OrElse Frame.Opacity > 100 Then Throw New ArgumentException("Frame opacity must be between 0 and 100.", NameOf(layout))

            ' Enum.IsDefined rejects integers cast into the enum that match no named member, which
            ' could arrive from deserialized data.
            If Not [Enum].IsDefined(GetType(OMRLineStyle), Frame.BorderStyle) Then Throw New ArgumentException("The frame border style is invalid.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRFrameBorderType), Frame.BorderType) Then Throw New ArgumentException("The frame border type is invalid.", NameOf(layout))
            ' The double-border gap must be positive whatever border type the frame uses.
            ValidatePositiveFiniteValue(Frame.DoubleBorderGapMm, "Frame double-border gap")

        Next Frame

        Dim ShapeIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Shape As OMRShapeLayoutItem In layout.Shapes

            If Shape Is Nothing Then Throw New ArgumentException("The layout contains an empty shape object.", NameOf(layout))
            If String.IsNullOrWhiteSpace(Shape.Id) OrElse Not ShapeIdentifiers.Add(Shape.Id) Then Throw New ArgumentException("Every shape must have a unique non-empty identifier.", NameOf(layout))

            ValidateRectangleInsidePage(Shape.LeftMm, Shape.TopMm, Shape.WidthMm, Shape.HeightMm, "Shape")
            ValidatePositiveFiniteValue(Shape.BorderWidthMm, "Shape border width")
            ValidateFiniteValue(Shape.CornerRadiusMm, "Shape corner radius")
            If Shape.CornerRadiusMm < 0 Then Throw New ArgumentException("Shape corner radius cannot be negative.", NameOf(layout))
            If Shape.Opacity < 0 OrElse Shape.Opacity > 100 Then Throw New ArgumentException("Shape opacity must be between 0 and 100.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRLineStyle), Shape.BorderStyle) Then Throw New ArgumentException("The shape border style is invalid.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRShapeType), Shape.ShapeType) Then Throw New ArgumentException("The shape type is invalid.", NameOf(layout))

            If Shape.ShapeType = OMRShapeType.Polygon Then
                ' Both bounds are inclusive, so a triangle (3) and a dodecagon (12) are accepted;
                ' other shape types skip this check.
                If Shape.PolygonSides < 3 OrElse Shape.PolygonSides > 12 Then Throw New ArgumentException("Polygon sides must be between 3 and 12.", NameOf(layout))
            End If

            If Shape.ShapeType = OMRShapeType.Square OrElse Shape.ShapeType = OMRShapeType.Circle Then
                ' A 0.0001 mm tolerance absorbs floating-point noise; for example, 20 by 20.00005
                ' passes, while 20 by 20.001 is rejected.
                If Math.Abs(Shape.WidthMm - Shape.HeightMm) > 0.0001R Then Throw New ArgumentException("Square and Circle shapes must use equal width and height.", NameOf(layout))
            End If

        Next Shape

        Dim RegistrationMarkIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each RegistrationMark As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks

            If RegistrationMark Is Nothing Then Throw New ArgumentException("The layout contains an empty Registration Mark object.", NameOf(layout))
            If String.IsNullOrWhiteSpace(RegistrationMark.Id) OrElse Not RegistrationMarkIdentifiers.Add(RegistrationMark.Id) Then Throw New ArgumentException("Every Registration Mark must have a unique non-empty identifier.", NameOf(layout))

            ' Size and stroke are checked first so that a bad size is reported with its own name
            ' before the page-bounds check, which uses SizeMm as both width and height.
            ValidatePositiveFiniteValue(RegistrationMark.SizeMm, "Registration Mark size")
            ValidatePositiveFiniteValue(RegistrationMark.StrokeWidthMm, "Registration Mark stroke width")
            ' Registration marks have no separate width and height, so the mark is tested as a
            ' SizeMm square anchored at its left and top.
            ValidateRectangleInsidePage(RegistrationMark.LeftMm, RegistrationMark.TopMm, RegistrationMark.SizeMm, RegistrationMark.SizeMm, "Registration Mark")

            If RegistrationMark.Opacity < 0 OrElse RegistrationMark.Opacity > 100 Then Throw New ArgumentException("Registration Mark opacity must be between 0 and 100.", NameOf(layout))

            If Not [Enum].IsDefined(GetType(OMRRegistrationMarkType), RegistrationMark.MarkType) OrElse
               Not [Enum].IsDefined(GetType(OMRArucoDictionary), RegistrationMark.ArucoDictionary) OrElse
               Not [Enum].IsDefined(GetType(OMRRegistrationMarkShape), RegistrationMark.Shape) OrElse
               Not [Enum].IsDefined(GetType(OMRRegistrationMarkRole), RegistrationMark.Role) Then
                Throw New ArgumentException("One of the Registration Mark enum values is invalid.", NameOf(layout))
            End If

            ' Marker IDs are limited to 0 through 49 inclusive, whichever dictionary is selected.
            If RegistrationMark.ArucoMarkerId < 0 OrElse RegistrationMark.ArucoMarkerId > 49 Then Throw New ArgumentException("ArUco marker ID must be between 0 and 49.", NameOf(layout))

        Next RegistrationMark

        Dim MachineCodeIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each MachineCode As OMRMachineCodeLayoutItem In layout.MachineCodes

            If MachineCode Is Nothing Then Throw New ArgumentException("The layout contains an empty Code object.", NameOf(layout))
            If String.IsNullOrWhiteSpace(MachineCode.Id) OrElse Not MachineCodeIdentifiers.Add(MachineCode.Id) Then Throw New ArgumentException("Every Code object must have a unique non-empty identifier.", NameOf(layout))

            ValidateRectangleInsidePage(MachineCode.LeftMm, MachineCode.TopMm, MachineCode.WidthMm, MachineCode.HeightMm, "Code")
            If MachineCode.Opacity < 0 OrElse MachineCode.Opacity > 100 Then Throw New ArgumentException("Code opacity must be between 0 and 100.", NameOf(layout))
            ' Both enums are checked in a single condition, so the message does not say which of
            ' the two failed.
            If Not [Enum].IsDefined(GetType(OMRMachineCodeType), MachineCode.CodeType) OrElse Not [Enum].IsDefined(GetType(OMRMachineCodeDataSource), MachineCode.DataSource) Then Throw New ArgumentException("One of the Code enum values is invalid.", NameOf(layout))

        Next MachineCode

        Dim ImageIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each ImageItem As OMRImageLayoutItem In layout.Images

            If ImageItem Is Nothing Then Throw New ArgumentException("The layout contains an empty Image object.", NameOf(layout))
            If String.IsNullOrWhiteSpace(ImageItem.Id) OrElse Not ImageIdentifiers.Add(ImageItem.Id) Then Throw New ArgumentException("Every Image object must have a unique non-empty identifier.", NameOf(layout))

            ValidateRectangleInsidePage(ImageItem.LeftMm, ImageItem.TopMm, ImageItem.WidthMm, ImageItem.HeightMm, "Image")
            If ImageItem.Opacity < 0 OrElse ImageItem.Opacity > 100 Then Throw New ArgumentException("Image opacity must be between 0 and 100.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRImageFitMode), ImageItem.FitMode) Then Throw New ArgumentException("The Image fit mode is invalid.", NameOf(layout))
            ' The embedded data is only required to contain non-whitespace text; this method does
            ' not decode it.
            If String.IsNullOrWhiteSpace(ImageItem.ImageDataBase64) Then Throw New ArgumentException("An embedded Image object does not contain image data.", NameOf(layout))

        Next ImageItem

        Dim BubbleGridIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each BubbleGrid As OMRBubbleGridLayoutItem In layout.BubbleGrids
            If BubbleGrid Is Nothing Then Throw New ArgumentException("The layout contains an empty Bubble Grid object.", NameOf(layout))
            If String.IsNullOrWhiteSpace(BubbleGrid.Id) OrElse Not BubbleGridIdentifiers.Add(BubbleGrid.Id) Then Throw New ArgumentException("Every Bubble Grid must have a unique non-empty identifier.", NameOf(layout))
            ' RowCount is bounded first because the split check further down uses it as its upper
            ' limit; the limit is formatted with the invariant culture so the message reads the
            ' same in every locale.
            If BubbleGrid.RowCount < 1 OrElse BubbleGrid.RowCount > MaximumBubbleGridLogicalRows Then Throw New ArgumentException("Bubble Grid logical rows must be between 1 and " & MaximumBubbleGridLogicalRows.ToString(Globalization.CultureInfo.InvariantCulture) & ".", NameOf(layout))
            If BubbleGrid.ColumnCount < 1 OrElse BubbleGrid.ColumnCount > 30 Then Throw New ArgumentException("Bubble Grid columns must be between 1 and 30.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRBubbleAnswerOrientation), BubbleGrid.AnswerOrientation) Then Throw New ArgumentException("Bubble Grid answer orientation is invalid.", NameOf(layout))
            ValidatePositiveFiniteValue(BubbleGrid.BubbleDiameterMm, "Bubble Grid diameter")
            ValidatePositiveFiniteValue(BubbleGrid.HorizontalCenterSpacingMm, "Bubble Grid horizontal spacing")
            ValidatePositiveFiniteValue(BubbleGrid.VerticalCenterSpacingMm, "Bubble Grid vertical spacing")
            ValidatePositiveFiniteValue(BubbleGrid.BorderWidthMm, "Bubble Grid border width")
            ValidatePositiveFiniteValue(BubbleGrid.LabelFontSizePt, "Bubble Grid label font size")
            ValidateFiniteValue(BubbleGrid.SectionGapMm, "Bubble Grid section gap")
            ' Section gap may be zero, but the section frame width must be strictly positive.
            ValidatePositiveFiniteValue(BubbleGrid.SectionFrameWidthMm, "Bubble Grid section frame width")
            If BubbleGrid.SectionGapMm < 0 Then Throw New ArgumentException("Bubble Grid section gap cannot be negative.", NameOf(layout))
            ' SplitValue must lie between 1 and RowCount inclusive; for a 10-row grid, 10 is
            ' accepted and 11 is rejected.
            If BubbleGrid.SplitValue < 1 OrElse BubbleGrid.SplitValue > BubbleGrid.RowCount Then Throw New ArgumentException("Bubble Grid split value must be between 1 and the Bubble Grid row count.", NameOf(layout))
            ' The margin and size helpers run only after the counts, spacings and sizes above have
            ' passed, so they always receive finite positive inputs.
            Dim BubbleGridLeftVisualMarginMillimeters As Double = GetBubbleGridLeftVisualMarginMillimeters(BubbleGrid)
            Dim BubbleGridRightVisualMarginMillimeters As Double = GetBubbleGridRightVisualMarginMillimeters(BubbleGrid)
            Dim BubbleGridTopVisualMarginMillimeters As Double = GetBubbleGridTopVisualMarginMillimeters(BubbleGrid)
            Dim BubbleGridBottomVisualMarginMillimeters As Double = GetBubbleGridBottomVisualMarginMillimeters(BubbleGrid)
            ' The rectangle tested is the grid grown by its four visual margins. For example,
            ' LeftMm 20 with a left margin of 5, a grid width of 100 and a right margin of 4 is
            ' tested at left 15 with width 109, so the right edge falls at 124 mm.
            ValidateRectangleInsidePage(BubbleGrid.LeftMm - BubbleGridLeftVisualMarginMillimeters, BubbleGrid.TopMm - BubbleGridTopVisualMarginMillimeters, GetBubbleGridWidthMillimeters(BubbleGrid) + BubbleGridLeftVisualMarginMillimeters + BubbleGridRightVisualMarginMillimeters, GetBubbleGridHeightMillimeters(BubbleGrid) + BubbleGridTopVisualMarginMillimeters + BubbleGridBottomVisualMarginMillimeters, "Bubble Grid")
            If BubbleGrid.Opacity < 0 OrElse BubbleGrid.Opacity > 100 Then Throw New ArgumentException("Bubble Grid opacity must be between 0 and 100.", NameOf(layout))
            ' A single combined test covers every Bubble Grid enum, so the error does not name the
            ' offending field; the NumberingType enum is reused for the row-label and column-label
            ' numbering as well.
            If Not [Enum].IsDefined(GetType(OMRBubbleGridSplitMode), BubbleGrid.SplitMode) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleGridSectionDirection), BubbleGrid.SectionDirection) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleFlowDirection), BubbleGrid.FlowDirection) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleHorizontalDirection), BubbleGrid.HorizontalDirection) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleVerticalDirection), BubbleGrid.VerticalDirection) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleNumberingType), BubbleGrid.NumberingType) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleNumberingMode), BubbleGrid.NumberingMode) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleNumberingType), BubbleGrid.RowLabelNumberingType) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleNumberingType), BubbleGrid.ColumnLabelNumberingType) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleRowLabelPosition), BubbleGrid.RowLabelPosition) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleColumnLabelPosition), BubbleGrid.ColumnLabelPosition) OrElse
               Not [Enum].IsDefined(GetType(OMRBubbleShape), BubbleGrid.BubbleShape) Then
                Throw New ArgumentException("One of the Bubble Grid enum values is invalid.", NameOf(layout))
            End If
        Next BubbleGrid

        Dim TextIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each TextItem As OMRTextLayoutItem In layout.Texts

            If TextItem Is Nothing Then Throw New ArgumentException("The layout contains an empty text object.", NameOf(layout))
            If String.IsNullOrWhiteSpace(TextItem.Id) OrElse Not TextIdentifiers.Add(TextItem.Id) Then Throw New ArgumentException("Every text object must have a unique non-empty identifier.", NameOf(layout))

            ' Text items are not passed through ValidateRectangleInsidePage; they may overhang the
            ' page edges as long as part of them remains on the sheet.
            ValidateFiniteValue(TextItem.LeftMm, "Text left position")
            ValidateFiniteValue(TextItem.TopMm, "Text top position")
            ValidatePositiveFiniteValue(TextItem.WidthMm, "Text width")
            ValidatePositiveFiniteValue(TextItem.FontSizePt, "Text font size")
            ' The logical height is derived from the text item rather than stored, so the top
            ' bound depends on the helper's result.
            Dim TextLogicalHeightMillimeters As Double = GetTextLogicalHeightMillimeters(TextItem)
            ' The left edge may go negative only far enough to keep 3 mm of width on the page. For
            ' width 50 the minimum is min(0, -47) = -47, so the text spans -47 to 3; for width 2
            ' the minimum stays at 0.
            Dim TextMinimumLeftMillimeters As Double = Math.Min(0, 3 - TextItem.WidthMm)
            ' 207 is the 210 mm page width minus 3 mm, so a left edge up to 207 still leaves 3 mm
            ' on the sheet.
            Dim TextMaximumLeftMillimeters As Double = 207
            ' The top bound uses the same rule vertically; for a 10 mm logical height the minimum
            ' top is min(0, -7) = -7.
            Dim TextMinimumTopMillimeters As Double = Math.Min(0, 3 - TextLogicalHeightMillimeters)
            ' 294 is the 297 mm page height minus 3 mm.
            Dim TextMaximumTopMillimeters As Double = 294
            If TextItem.LeftMm < TextMinimumLeftMillimeters OrElse TextItem.LeftMm > TextMaximumLeftMillimeters OrElse
               TextItem.TopMm < TextMinimumTopMillimeters OrElse TextItem.TopMm > TextMaximumTopMillimeters Then
                Throw New ArgumentException("Text geometry must keep at least 3 mm reachable inside the A4 page.", NameOf(layout))
            End If
            If TextItem.Opacity < 0 OrElse TextItem.Opacity > 100 Then Throw New ArgumentException("Text opacity must be between 0 and 100.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRTextContentSource), TextItem.ContentSource) Then Throw New ArgumentException("The Text content source is invalid.", NameOf(layout))
            ' A key is required only when the content comes from a data field; other sources may
            ' leave DataFieldKey empty.
            If TextItem.ContentSource = OMRTextContentSource.DataField AndAlso String.IsNullOrWhiteSpace(TextItem.DataFieldKey) Then Throw New ArgumentException("A Data Field Text object requires a semantic Data Field key.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRTextDirection), TextItem.TextDirection) Then Throw New ArgumentException("The text direction is invalid.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRTextAlignment), TextItem.TextAlignment) Then Throw New ArgumentException("The text alignment is invalid.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRTextGrowthDirection), TextItem.GrowthDirection) Then Throw New ArgumentException("The text growth direction is invalid.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRTextFillType), TextItem.FillType) Then Throw New ArgumentException("The text fill type is invalid.", NameOf(layout))
            ValidateFiniteValue(TextItem.GradientAngleDegrees, "Text gradient angle")
            ' The gradient angle is a single turn with both 0 and 360 allowed.
            If TextItem.GradientAngleDegrees < 0 OrElse TextItem.GradientAngleDegrees > 360 Then Throw New ArgumentException("Text gradient angle must be between 0 and 360 degrees.", NameOf(layout))
            ValidateFiniteValue(TextItem.RotationDegrees, "Text rotation")
            ' Rotation allows up to one full turn in either direction, inclusive.
            If TextItem.RotationDegrees < -360 OrElse TextItem.RotationDegrees > 360 Then Throw New ArgumentException("Text rotation must be between -360 and 360 degrees.", NameOf(layout))
            ' A null collection is rejected, but an empty one is accepted and simply means there
            ' are no overrides.
            If TextItem.CharacterColorOverrides Is Nothing Then Throw New ArgumentException("Text character-color override collection cannot be null.", NameOf(layout))

            ' Override positions are 1-based and checked against this count, so when the count is
            ' zero every override fails the range check.
            Dim TextElementCount As Integer = GetUnicodeTextElementCountWithoutLineBreaks(TextItem.Text)
            Dim OverridePositions As New HashSet(Of Integer)()
            For Each Override As OMRTextCharacterColorOverride In TextItem.CharacterColorOverrides
                If Override Is Nothing Then Throw New ArgumentException("Text character-color overrides cannot contain empty records.", NameOf(layout))
                ' With a count of 5, only positions 1 through 5 are accepted; 0 and 6 are
                ' rejected.
                If Override.Position < 1 OrElse Override.Position > TextElementCount Then Throw New ArgumentException("Text character-color override position is outside the current text.", NameOf(layout))
                If Not OverridePositions.Add(Override.Position) Then Throw New ArgumentException("Text character-color override positions must be unique.", NameOf(layout))
            Next Override
        Next TextItem

        Dim LineIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Line As OMRLineLayoutItem In layout.Lines

            If Line Is Nothing Then Throw New ArgumentException("The layout contains an empty line object.", NameOf(layout))
            If String.IsNullOrWhiteSpace(Line.Id) OrElse Not LineIdentifiers.Add(Line.Id) Then Throw New ArgumentException("Every line must have a unique non-empty identifier.", NameOf(layout))

            ' Each endpoint is checked on its own against the page; the stroke width is not added,
            ' so a stroke centred on an edge point may extend past the sheet.
            ValidatePointInsidePage(Line.StartXmm, Line.StartYmm, "Line start point")
            ValidatePointInsidePage(Line.EndXmm, Line.EndYmm, "Line end point")
            ValidatePositiveFiniteValue(Line.StrokeWidthMm, "Line stroke width")
            ' The gap is validated only for double lines, so other line types may carry any gap
            ' value.
            If Line.LineType = OMRLineType.DoubleLine Then ValidatePositiveFiniteValue(Line.DoubleLineGapMm, "Double-line gap")
            If Line.Opacity < 0 OrElse Line.Opacity > 100 Then Throw New ArgumentException("Line opacity must be between 0 and 100.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRLineStyle), Line.LineStyle) Then Throw New ArgumentException("The line style is invalid.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRLineType), Line.LineType) Then Throw New ArgumentException("The line type is invalid.", NameOf(layout))
            If Not [Enum].IsDefined(GetType(OMRLineCapStyle), Line.StartCap) OrElse Not [Enum].IsDefined(GetType(OMRLineCapStyle), Line.EndCap) Then Throw New ArgumentException("One of the line cap styles is invalid.", NameOf(layout))

            Dim xd As Double = Line.EndXmm - Line.StartXmm
            Dim yd As Double = Line.EndYmm - Line.StartYmm
            ' The Euclidean length must exceed 0.001 mm; for example, a line from (10, 10) to (10,
            ' 10.0005) has a length of 0.0005 and is rejected as a point.
            If Math.Sqrt(xd * xd + yd * yd) <= 0.001 Then Throw New ArgumentException("A line must have a measurable physical length.", NameOf(layout))

        Next Line

        ' Question numbers are collected across every visible block, so uniqueness is enforced
        ' over the whole layout rather than within one block.
        Dim QuestionNumbers As New HashSet(Of Integer)()
        For Each Block As OMRQuestionBlockLayoutItem In layout.QuestionBlocks

            If Block Is Nothing Then Throw New ArgumentException("The layout contains an empty question block.", NameOf(layout))
            ' Hidden blocks are skipped before any check, so their geometry is not examined and
            ' their question numbers are not reserved.
            If Not Block.IsVisible Then Continue For

            If Block.QuestionCount <= 0 Then Throw New ArgumentException("Every question block must contain at least one question.", NameOf(layout))
            If Block.RowCount <= 0 OrElse Block.ColumnCount <= 0 Then Throw New ArgumentException("Question-block row and column counts must be positive.", NameOf(layout))
            ' The grid must have room for every question; 25 questions in 4 rows by 6 columns (24
            ' cells) is rejected.
            If Block.QuestionCount > Block.RowCount * Block.ColumnCount Then Throw New ArgumentException("The question block does not have enough rows and columns.", NameOf(layout))
            If Block.OptionCount < 2 OrElse Block.OptionCount > MaximumOptionCount Then Throw New ArgumentException("Every question must contain between 2 and 20 options.", NameOf(layout))
            ValidateRectangleInsidePage(Block.LeftMm, Block.TopMm, Block.WidthMm, Block.HeightMm, "Question block")
            ValidatePositiveFiniteValue(Block.BubbleDiameterMm, "Bubble diameter")
            ValidatePositiveFiniteValue(Block.OptionCenterSpacingMm, "Option-center spacing")
            ' The centre spacing must be at least one diameter, so neighbouring bubbles can touch
            ' but never overlap.
            If Block.OptionCenterSpacingMm < Block.BubbleDiameterMm Then Throw New ArgumentException("Option-center spacing cannot be smaller than the bubble diameter.", NameOf(layout))

            For Offset As Integer = 0 To Block.QuestionCount - 1
                Dim QuestionNumber As Integer = Block.StartQuestionNumber + Offset

                ' Each block claims StartQuestionNumber through StartQuestionNumber +
                ' QuestionCount - 1. A block covering 1 to 10 followed by one starting at 10 fails
                ' on 10, and a start of 0 fails at once.
                If QuestionNumber <= 0 OrElse Not QuestionNumbers.Add(QuestionNumber) Then Throw New ArgumentException("Question numbers must be positive and unique.", NameOf(layout))

            Next Offset

        Next Block

    End Sub


    ''' <summary>
    ''' Accepts a point whose coordinates fall within 0 to 210.001 mm horizontally and 0 to 297.001
    ''' mm vertically.
    ''' </summary>
    Private Shared Sub ValidatePointInsidePage(ByVal xMm As Double, ByVal yMm As Double, ByVal pointName As String)

        ' Finiteness is checked first because NaN would pass every comparison in the bounds test
        ' below.
        ValidateFiniteValue(xMm, pointName & " X")
        ValidateFiniteValue(yMm, pointName & " Y")

        ' The near edges use an exact 0 with no tolerance, while the far edges allow 0.001 mm;
        ' this exception carries no parameter name, unlike the ones thrown by ValidateLayout.
        If xMm < 0 OrElse yMm < 0 OrElse xMm > 210.001 OrElse yMm > 297.001 Then Throw New ArgumentException(pointName & " must remain inside the A4 page.")

    End Sub


    ''' <summary>
    ''' The left and top edges may be any finite non-negative value, while width and height must be
    ''' strictly positive before the far edges are compared with the page.
    ''' </summary>
    Private Shared Sub ValidateRectangleInsidePage(ByVal leftMm As Double, ByVal topMm As Double, ByVal widthMm As Double, ByVal heightMm As Double, ByVal rectangleName As String)

        ValidateFiniteValue(leftMm, rectangleName & " left position")
        ValidateFiniteValue(topMm, rectangleName & " top position")
        ValidatePositiveFiniteValue(widthMm, rectangleName & " width")
        ValidatePositiveFiniteValue(heightMm, rectangleName & " height")

        ' The far edges get a 0.001 mm allowance to absorb rounding; for example, left 200 with
        ' width 10.0005 ends at 210.0005 and is accepted, while a left of -0.0001 is rejected.
        If leftMm < 0 OrElse topMm < 0 OrElse leftMm + widthMm > 210.001 OrElse topMm + heightMm > 297.001 Then Throw New ArgumentException(rectangleName & " must remain inside the A4 page.")

    End Sub


    Private Shared Sub ValidateFiniteValue(ByVal value As Double, ByVal valueName As String)

        ' Rejects NaN and both infinities; the callers' range checks rely on this, because
        ' comparisons with NaN always return False.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Throw New ArgumentException(valueName & " must be a finite number.")

    End Sub


    Private Shared Sub ValidatePositiveFiniteValue(ByVal value As Double, ByVal valueName As String)

        ValidateFiniteValue(value, valueName)
        ' Zero counts as invalid here, so every size, width and spacing that passes through this
        ' check is strictly positive.
        If value <= 0 Then Throw New ArgumentException(valueName & " must be greater than zero.")

    End Sub


End Class
