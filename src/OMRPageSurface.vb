' Keeps the current OMR answer-sheet layout definition and turns it into a self-contained HTML
' page whose single SVG is drawn in millimeter units, for an attached WebView2 host to show, print
' and export. Layouts enter through LoadLayout, LoadLayoutFromJson, ClearPage or the
' default-layout factory. Each layout is normalized so no collection is Nothing, validated, has
' its bubble-grid hierarchies rebuilt and has stale answer selections pruned before it becomes
' current. Most setters and change notifications end in RequestDocumentReload, after which the
' host regenerates the page from BuildHtmlDocument. The page profile and active region are held at
' full A4, and the PDF and PNG exports first pass a license check and need an attached host.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.Json

<DesignerCategory("Code")>
Partial Public NotInheritable Class OMRPageSurface

    ''' <summary>
    ''' A4 sheet size in millimeters; these values match the 210 by 297 SVG viewBox written by
    ''' BuildHtmlDocument.
    ''' </summary>
    Public Const A4WidthMillimeters As Single = 210.0F
    Public Const A4HeightMillimeters As Single = 297.0F
    Public Const PrintableMarginMillimeters As Single = 10.0F
    ''' <summary>
    ''' The half-page cut line sits at 297 / 2 = 148.5 mm, the same Y used by the region hit targets
    ''' and region bounds below.
    ''' </summary>
    Public Const HalfPageCutYMillimeters As Double = A4HeightMillimeters / 2.0

    Friend Const TextMinimumVisibleEdgeMillimeters As Double = 3.0
    ''' <summary>
    ''' Resolved against AppContext.BaseDirectory by GetScissorsIconDataUri, so the icon is looked
    ''' for next to the application and not in the working directory.
    ''' </summary>
    Private Const ScissorsIconRelativePath As String = "Icons\scissors.png"
    Private Const ScissorsIconSizeMillimeters As Double = 7.0
    ''' <summary>
    ''' The two grey strip boundaries are drawn this far either side of the cut line, at 146.5 mm
    ''' and 150.5 mm.
    ''' </summary>
    Private Const CutStripBoundaryOffsetMillimeters As Double = 2.0
    Private Const CutStripBoundaryStrokeMillimeters As Double = 0.18
    Private Const MaximumBubbleGridLogicalRows As Integer = 1000

    Private _host As UserControlOMRPageDesigner
    Private _showMarginGuide As Boolean = False
    Private _pageProfile As OMRPageProfile = OMRPageProfile.A4Full
    Private _activePageRegion As OMRActivePageRegion = OMRActivePageRegion.FullPage
    Private _interactionMode As OMRPageInteractionMode = OMRPageInteractionMode.PreviewOnly
    Private _useDesignTimeDataFieldPlaceholders As Boolean = True
    ''' <summary>
    ''' Cleared by ClearPage and pruned through RemoveInvalidAnswerSelections whenever a layout is
    ''' loaded or announced as changed, so entries do not outlive the layout they were made against.
    ''' </summary>
    Private ReadOnly _selectedAnswers As New Dictionary(Of Integer, Integer)()

    ''' <summary>
    ''' One options instance serves both import and export: property names are matched
    ''' case-insensitively on read, and output is indented on write.
    ''' </summary>
    Private Shared ReadOnly LayoutJsonOptions As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = True
    }
    ''' <summary>
    ''' Passed to every String.Format that writes SVG attributes, so the markup does not depend on
    ''' the current thread culture.
    ''' </summary>
    Private Shared ReadOnly InvariantCulture As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Occurs when the host answer-key mode selects, changes, or clears an option.
    ''' </summary>
    Public Event AnswerSelectionChanged As EventHandler(Of OMRAnswerSelectionChangedEventArgs)

    ''' <summary>
    ''' Occurs when the active page region is changed by the host or page-profile rules.
    ''' </summary>
    Public Event ActivePageRegionChanged As EventHandler(Of OMRActivePageRegionChangedEventArgs)

    ''' <summary>
    ''' Occurs after a complete layout is loaded or cleared.
    ''' </summary>
    Public Event LayoutChanged As EventHandler

    ''' <summary>
    ''' Starting with a blank layout means CurrentLayout and BuildHtmlDocument have an object to
    ''' work on before any layout is loaded.
    ''' </summary>
    Public Sub New()
        _currentLayout = CreateBlankLayoutDefinition()
    End Sub

    ''' <summary>
    ''' Stores the host and requests a reload so the host shows the current state at once. The PDF
    ''' and PNG exports throw until this has been called.
    ''' </summary>
    Friend Sub AttachHost(host As UserControlOMRPageDesigner)
        _host = host
        RequestDocumentReload()
    End Sub

    ''' <summary>
    ''' Gets or sets whether the ten-millimeter writing-safety guide is shown.
    ''' </summary>
    <Category("OMR Page")>
    <Description("Shows or hides the internal ten-millimeter screen guide.")>
    <DefaultValue(False)>
    Public Property ShowMarginGuide As Boolean
        Get
            Return _showMarginGuide
        End Get
        Set(value As Boolean)
            ' Reloading only on an actual change keeps repeated assignments of the same value from
            ' rebuilding the page.
            If _showMarginGuide <> value Then
                _showMarginGuide = value
                RequestDocumentReload()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the design-time page-profile value. The OMR Sheet Designer
    ''' now uses one mandatory full A4 page. Older Half A4 values are normalized
    ''' to Full A4 to preserve compatibility with existing serialized layouts.
    ''' </summary>
    <Category("OMR Page")>
    <Description("The designer uses one mandatory full A4 page. Legacy Half A4 values are normalized to Full A4.")>
    <DefaultValue(OMRPageProfile.A4Full)>
    Public Property PageProfile As OMRPageProfile
        Get
            ' The getter returns A4Full whatever is stored, so callers always read back the
            ' full-page profile.
            Return OMRPageProfile.A4Full
        End Get
        Set(value As OMRPageProfile)
            ' The previous profile and region are captured before they are overwritten, so the
            ' reload and the region event below fire only when stored state really changed.
            Dim previousProfile As OMRPageProfile = _pageProfile
            Dim previousRegion As OMRActivePageRegion = _activePageRegion
            _pageProfile = OMRPageProfile.A4Full
            _activePageRegion = OMRActivePageRegion.FullPage

            ' The layout's own Page.PageProfile is kept in step with the surface, so a later JSON
            ' export also records A4Full.
            If _currentLayout IsNot Nothing Then
                OMRDesignHierarchy.EnsureLayoutHierarchy(_currentLayout)
                _currentLayout.Page.PageProfile = OMRPageProfile.A4Full
            End If

            ' Any assigned value is stored as A4Full and FullPage. For example, assigning A4Half
            ' while both fields already hold the full-page values leaves them unchanged, so
            ' neither a reload nor an event follows.
            If previousProfile <> OMRPageProfile.A4Full OrElse previousRegion <> OMRActivePageRegion.FullPage Then
                RequestDocumentReload()
            End If

            ' The event is raised only when the region moved to FullPage from some other region.
            If previousRegion <> _activePageRegion Then
                RaiseEvent ActivePageRegionChanged(Me, New OMRActivePageRegionChangedEventArgs(_activePageRegion))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the active A4 design region.
    ''' </summary>
    <Category("OMR Page")>
    <Description("The complete A4 page is always the active design region.")>
    <DefaultValue(OMRActivePageRegion.FullPage)>
    Public Property ActivePageRegion As OMRActivePageRegion
        Get
            ' The getter always reports FullPage. The setter ignores the assigned value and passes
            ' FullPage to SetActivePageRegionInternal.
            Return OMRActivePageRegion.FullPage
        End Get
        Set(value As OMRActivePageRegion)
            SetActivePageRegionInternal(OMRActivePageRegion.FullPage, True, True)
        End Set
    End Property

    ''' <summary>
    ''' Gets the rectangle, in millimeters, available to the active logical OMR document.
    ''' </summary>
    Public Function GetActiveDesignBoundsMillimeters() As RectangleF
        ' Bounds come from the stored region: UpperHalf gives 0,0 to 210 x 148.5, LowerHalf starts
        ' at Y 148.5 with the same 148.5 height, and any other value gives the whole 210 x 297
        ' page.
        Select Case _activePageRegion
            Case OMRActivePageRegion.UpperHalf
                Return New RectangleF(0.0F, 0.0F, A4WidthMillimeters, CSng(HalfPageCutYMillimeters))
            Case OMRActivePageRegion.LowerHalf
                Return New RectangleF(0.0F, CSng(HalfPageCutYMillimeters), A4WidthMillimeters, CSng(HalfPageCutYMillimeters))
            Case Else
                Return New RectangleF(0.0F, 0.0F, A4WidthMillimeters, A4HeightMillimeters)
        End Select
    End Function

    ''' <summary>
    ''' Gets or sets the current interaction mode.
    ''' </summary>
    <Category("OMR Page")>
    <Description("Controls template design, answer-key entry, or preview behavior.")>
    <DefaultValue(OMRPageInteractionMode.PreviewOnly)>
    Public Property InteractionMode As OMRPageInteractionMode
        Get
            Return _interactionMode
        End Get
        Set(value As OMRPageInteractionMode)
            ' The new mode is forwarded to the host only on a change, and only when a host is
            ' attached. Without a host the value is just stored.
            If _interactionMode <> value Then
                _interactionMode = value
                If _host IsNot Nothing Then
                    _host.ApplyInteractionModeToDocument(value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the resolver used to replace normal OMR table and data-source
    ''' bindings with live values during preview and print composition. A null
    ''' context keeps the designer on placeholder values.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DataBindingContext As OMRDataBindingContext
        Get
            Return _dataBindingContext
        End Get
        Set(value As OMRDataBindingContext)
            ' The comparison is by reference, so mutating the same context object and assigning it
            ' again does not reload; RefreshDataBindings covers that case.
            If Not Object.ReferenceEquals(_dataBindingContext, value) Then
                _dataBindingContext = value
                RequestDocumentReload()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether bound table cells display portable design-time
    ''' placeholders. The default preserves the visible {Table.Column}
    ''' authoring affordance for array cells, page-data fields, bubble prefixes,
    ''' bindable texts, and header bindings.
    ''' Portable serialization preserves the original bindings when this
    ''' presentation-only setting is disabled.
    ''' </summary>
    <Browsable(False)>
    Public Property UseDesignTimeDataFieldPlaceholders As Boolean
        Get
            Return _useDesignTimeDataFieldPlaceholders
        End Get
        Set(value As Boolean)
            ' A change here only alters how bound values are presented in the composed page, so a
            ' reload is all that is needed.
            If _useDesignTimeDataFieldPlaceholders <> value Then
                _useDesignTimeDataFieldPlaceholders = value
                RequestDocumentReload()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the live preview after the host updates the data-binding context.
    ''' Existing DataBindingContext assignments already perform this operation.
    ''' </summary>
    Public Sub RefreshDataBindings()
        ' Use this after changing the contents of the existing context, which the
        ' DataBindingContext setter cannot detect.
        RequestDocumentReload()
    End Sub

    ''' <summary>
    ''' Gets the complete current layout definition.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CurrentLayout As OMRTemplateLayoutDefinition
        Get
            Return _currentLayout
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IsWebViewReady As Boolean
        Get
            ' False whenever no host is attached, without asking a host for its state.
            Return _host IsNot Nothing AndAlso _host.IsWebViewReady
        End Get
    End Property

    ''' <summary>
    ''' Loads a complete layout definition and refreshes the page surface.
    ''' </summary>
    Public Sub LoadLayout(layoutDefinition As OMRTemplateLayoutDefinition)
        If layoutDefinition Is Nothing Then
            Throw New ArgumentNullException(NameOf(layoutDefinition))
        End If

        ' normalizedLayout is the same object as the argument, so normalization and the
        ' page-profile write below change the caller's instance, and that same instance becomes
        ' the current layout.
        Dim normalizedLayout As OMRTemplateLayoutDefinition = layoutDefinition
        NormalizeLayoutCollections(normalizedLayout)
        ' Normalizing first gives validation lists instead of Nothing. Both steps run before any
        ' surface state changes, so an exception from either leaves the previous current layout
        ' and selections in place.
        ValidateLayout(normalizedLayout)
        normalizedLayout.Page.PageProfile = OMRPageProfile.A4Full
        _pageProfile = OMRPageProfile.A4Full
        _activePageRegion = OMRActivePageRegion.FullPage

        ' After the swap, bubble hierarchies are rebuilt and selections pruned against the new
        ' layout before the reload, and LayoutChanged is raised last so handlers see the finished
        ' state.
        _currentLayout = layoutDefinition
        RebuildPersistentBubbleObjectHierarchy()
        RemoveInvalidAnswerSelections()
        RequestDocumentReload()
        RaiseEvent LayoutChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Deserializes and applies a layout-definition JSON document.
    ''' </summary>
    Public Sub LoadLayoutFromJson(layoutDefinitionJson As String)
        ' Empty or whitespace text is rejected before deserializing, so the JSON parser never sees
        ' it.
        If String.IsNullOrWhiteSpace(layoutDefinitionJson) Then
            Throw New ArgumentException("The layout JSON is required.", NameOf(layoutDefinitionJson))
        End If

        Dim loadedLayout As OMRTemplateLayoutDefinition
        Try
            ' Malformed JSON is rewrapped as an ArgumentException that keeps the JsonException as
            ' its inner exception. A document that is just the literal null deserializes to
            ' Nothing and is caught by the next check.
            loadedLayout = JsonSerializer.Deserialize(Of OMRTemplateLayoutDefinition)(layoutDefinitionJson, LayoutJsonOptions)
        Catch ex As JsonException
            Throw New ArgumentException("The layout definition does not contain valid JSON.", NameOf(layoutDefinitionJson), ex)
        End Try

        If loadedLayout Is Nothing Then
            Throw New InvalidOperationException("The layout JSON did not create a valid layout object.")
        End If

        LoadLayout(loadedLayout)
    End Sub

    ''' <summary>
    ''' Serializes the active layout definition.
    ''' </summary>
    Public Function ExportLayoutToJson() As String
        ' Export is not read-only: it normalizes, rebuilds and validates the current layout in
        ' place, so the serialized JSON has lists in place of Nothing and current bubble
        ' hierarchies.
        NormalizeLayoutCollections(_currentLayout)
        RebuildPersistentBubbleObjectHierarchy()
        ValidateLayout(_currentLayout)
        Return JsonSerializer.Serialize(_currentLayout, LayoutJsonOptions)
    End Function

    ''' <summary>
    ''' Announces a host-side change to the active layout object graph and updates the WebView document.
    ''' </summary>
    Public Sub NotifyLayoutChanged()
        ' Same preparation as LoadLayout, applied to the layout the host has already edited,
        ' followed by a full reload and the public event.
        NormalizeLayoutCollections(_currentLayout)
        RebuildPersistentBubbleObjectHierarchy()
        ValidateLayout(_currentLayout)
        RemoveInvalidAnswerSelections()
        RequestDocumentReload()
        RaiseEvent LayoutChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Announces a host-side property change whose live preview has already been
    ''' synchronized. This avoids resetting user-selected answers during rapid
    ''' design changes while preserving the public layout-changed notification.
    ''' </summary>
    Public Sub NotifyLayoutChangedWithoutReload()
        ' Identical to NotifyLayoutChanged except that RequestDocumentReload is skipped, so the
        ' displayed document keeps its state while the layout model and selections are still
        ' brought up to date.
        NormalizeLayoutCollections(_currentLayout)
        RebuildPersistentBubbleObjectHierarchy()
        ValidateLayout(_currentLayout)
        RemoveInvalidAnswerSelections()
        RaiseEvent LayoutChanged(Me, EventArgs.Empty)
    End Sub

    Friend Sub RebuildPersistentBubbleObjectHierarchy()
        ' Nothing entries in the grid list are skipped instead of failing.
        If _currentLayout Is Nothing OrElse _currentLayout.BubbleGrids Is Nothing Then Exit Sub
        For Each grid As OMRBubbleGridLayoutItem In _currentLayout.BubbleGrids
            If grid IsNot Nothing Then RebuildBubbleObjectHierarchy(grid)
        Next
    End Sub

    ''' <summary>
    ''' Clears the complete template layout, persistent tables, and selected answers.
    ''' An empty header footprint remains so the title can be added by the normal
    ''' header selection and drag workflow.
    ''' </summary>
    Public Sub ClearPage()
        ' A fresh blank layout replaces the current one, and every selection is dropped outright
        ' instead of being pruned, since no question is left to match.
        _currentLayout = CreateBlankLayoutDefinition()
        _selectedAnswers.Clear()
        RequestDocumentReload()
        RaiseEvent LayoutChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Creates a blank design layout. The page frame and design hierarchy remain
    ''' active, every production object collection is cleared, and the header
    ''' contains no title or separator field.
    ''' </summary>
    Public Shared Function CreateBlankLayoutDefinition() As OMRTemplateLayoutDefinition
        ' Blank layouts and default layouts both declare schema version 18.
        Dim layout As New OMRTemplateLayoutDefinition() With {
            .SchemaVersion = 18,
            .HeaderBlock = CreateEmptyHeaderBlock()
        }

        ' Each of these ten collections is created if absent or emptied if present, whatever the
        ' constructor supplied. BubbleGrids, ObjectGroups and ObjectGroupAssignments are not
        ' touched here; NormalizeLayoutCollections creates them when the layout is next used.
        If layout.QuestionBlocks Is Nothing Then
            layout.QuestionBlocks = New List(Of OMRQuestionBlockLayoutItem)()
        Else
            layout.QuestionBlocks.Clear()
        End If
        If layout.Lines Is Nothing Then
            layout.Lines = New List(Of OMRLineLayoutItem)()
        Else
            layout.Lines.Clear()
        End If
        If layout.Frames Is Nothing Then
            layout.Frames = New List(Of OMRFrameLayoutItem)()
        Else
            layout.Frames.Clear()
        End If
        If layout.Shapes Is Nothing Then
            layout.Shapes = New List(Of OMRShapeLayoutItem)()
        Else
            layout.Shapes.Clear()
        End If
        If layout.Tables Is Nothing Then
            layout.Tables = New List(Of OMRTableLayoutItem)()
        Else
            layout.Tables.Clear()
        End If
        If layout.RegistrationMarks Is Nothing Then
            layout.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
        Else
            layout.RegistrationMarks.Clear()
        End If
        If layout.MachineCodes Is Nothing Then
            layout.MachineCodes = New List(Of OMRMachineCodeLayoutItem)()
        Else
            layout.MachineCodes.Clear()
        End If
        If layout.Images Is Nothing Then
            layout.Images = New List(Of OMRImageLayoutItem)()
        Else
            layout.Images.Clear()
        End If
        If layout.Texts Is Nothing Then
            layout.Texts = New List(Of OMRTextLayoutItem)()
        Else
            layout.Texts.Clear()
        End If
        If layout.Questions Is Nothing Then
            layout.Questions = New List(Of OMRQuestionLayoutItem)()
        Else
            layout.Questions.Clear()
        End If

        ' The header flags are reset again and the field list emptied, so the header ends with no
        ' title and no fields even if the header type adds defaults of its own.
        layout.HeaderBlock.IsVisible = False
        layout.HeaderBlock.ShowFrame = False
        layout.HeaderBlock.ShowTitle = False
        layout.HeaderBlock.TitleText = String.Empty
        If layout.HeaderBlock.Fields Is Nothing Then
            layout.HeaderBlock.Fields = New List(Of OMRHeaderFieldLayoutItem)()
        Else
            layout.HeaderBlock.Fields.Clear()
        End If

        Return layout
    End Function

    ''' <summary>
    ''' Replaces every Nothing collection of the layout, for example one read from JSON as null,
    ''' with an empty list. Items already in a list are kept as they are.
    ''' </summary>
    Private Shared Sub NormalizeLayoutCollections(layout As OMRTemplateLayoutDefinition)
        ' Only Nothing lists are replaced. Existing lists, and any Nothing items inside them, are
        ' left as they are.
        If layout Is Nothing Then Return
        If layout.ObjectGroups Is Nothing Then layout.ObjectGroups = New List(Of OMRDesignGroupLayoutItem)()
        If layout.ObjectGroupAssignments Is Nothing Then layout.ObjectGroupAssignments = New List(Of OMRObjectGroupAssignment)()
        If layout.QuestionBlocks Is Nothing Then layout.QuestionBlocks = New List(Of OMRQuestionBlockLayoutItem)()
        If layout.Lines Is Nothing Then layout.Lines = New List(Of OMRLineLayoutItem)()
        If layout.Frames Is Nothing Then layout.Frames = New List(Of OMRFrameLayoutItem)()
        If layout.Shapes Is Nothing Then layout.Shapes = New List(Of OMRShapeLayoutItem)()
        If layout.Tables Is Nothing Then layout.Tables = New List(Of OMRTableLayoutItem)()
        If layout.BubbleGrids Is Nothing Then layout.BubbleGrids = New List(Of OMRBubbleGridLayoutItem)()
        If layout.RegistrationMarks Is Nothing Then layout.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
        If layout.MachineCodes Is Nothing Then layout.MachineCodes = New List(Of OMRMachineCodeLayoutItem)()
        If layout.Images Is Nothing Then layout.Images = New List(Of OMRImageLayoutItem)()
        If layout.Texts Is Nothing Then layout.Texts = New List(Of OMRTextLayoutItem)()
        If layout.Questions Is Nothing Then layout.Questions = New List(Of OMRQuestionLayoutItem)()
    End Sub

    ''' <summary>
    ''' Creates a portable one-block OMR question layout and loads it.
    ''' </summary>
    Public Sub LoadDefaultQuestionLayout(questionCount As Integer, optionCount As Integer)
        ' Goes through LoadLayout, so the generated layout is normalized, validated and announced
        ' like any loaded layout.
        LoadLayout(CreateDefaultLayoutDefinition(questionCount, optionCount))
    End Sub

    ''' <summary>
    ''' Creates a complete portable layout with optional question-label typography,
    ''' bubble geometry, bubble colors, and option labels.
    ''' </summary>
    Public Shared Function CreateDefaultLayoutDefinition(questionCount As Integer, optionCount As Integer) As OMRTemplateLayoutDefinition
        ' Arguments are checked before anything is built, so invalid counts never produce a
        ' partial layout.
        If questionCount <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(questionCount), "Question count must be greater than zero.")
        End If
        If optionCount < 2 OrElse optionCount > MaximumOptionCount Then
            Throw New ArgumentOutOfRangeException(NameOf(optionCount), "Option count must be between 2 and 20.")
        End If

        Dim layout As New OMRTemplateLayoutDefinition() With {
            .SchemaVersion = 18,
            .HeaderBlock = CreateEmptyHeaderBlock()
        }

        ' More than twelve questions switch to two columns. For example, 30 questions give 2
        ' columns and ceiling(30 / 2) = 15 rows; the block is 150 mm wide, so it starts at (210 -
        ' 150) / 2 = 30 mm, and its height is min(220, 10 + 15 * 7 + 14 * 0.8) = 126.2 mm.
        Dim columnCount As Integer = If(questionCount > 12, 2, 1)
        Dim rowCount As Integer = CInt(Math.Ceiling(CDbl(questionCount) / CDbl(columnCount)))
        Dim blockWidth As Double = If(columnCount = 1, 92.0, 150.0)
        Dim blockLeft As Double = (A4WidthMillimeters - blockWidth) / 2.0
        ' Each row takes 7 mm plus a 0.8 mm gap between rows, on top of 10 mm of vertical padding.
        ' The 220 mm cap is first reached at 28 rows, since 10 + 196 + 21.6 = 227.6.
        Dim blockHeight As Double = Math.Min(220.0, 10.0 + rowCount * 7.0 + Math.Max(0, rowCount - 1) * 0.8)

        Dim defaultBlock As New OMRQuestionBlockLayoutItem() With {
            .BlockName = "Main Questions",
            .StartQuestionNumber = 1,
            .QuestionCount = questionCount,
            .RowCount = rowCount,
            .ColumnCount = columnCount,
            .FlowDirection = OMRQuestionFlowDirection.DownThenAcross,
            .ColumnDirection = OMRHorizontalDirection.LeftToRight,
            .RowDirection = OMRVerticalDirection.TopToBottom,
            .LeftMm = blockLeft,
            .TopMm = 16.0,
            .WidthMm = blockWidth,
            .HeightMm = blockHeight,
            .PaddingLeftMm = 5.0,
            .PaddingRightMm = 5.0,
            .PaddingTopMm = 5.0,
            .PaddingBottomMm = 5.0,
            .ColumnGapMm = 10.0,
            .RowGapMm = 0.8,
            .ContentAlignment = OMRQuestionContentAlignment.TowardCenter,
            .ShowTitle = False,
            .ShowFrame = True,
            .FrameColorArgb = Color.FromArgb(95, 95, 95).ToArgb(),
            .FrameWidthMm = 0.28,
            .BackgroundColorArgb = Color.White.ToArgb(),
            .ShowRowSeparators = False,
            .UseAlternatingRowColors = False,
            .ShowQuestionNumbers = True,
            .QuestionNumberAreaWidthMm = 9.0,
            .QuestionNumberFontName = "Segoe UI",
            .QuestionNumberFontSizeMm = 2.6,
            .QuestionNumberBold = True,
            .QuestionNumberColorArgb = Color.Black.ToArgb(),
            .OptionCount = optionCount,
            .OptionDirection = OMRHorizontalDirection.LeftToRight,
            .ShowOptionLabels = True,
            .OptionFontName = "Segoe UI",
            .OptionFontSizeMm = 2.2,
            .OptionFontBold = True,
            .OptionTextColorArgb = Color.Black.ToArgb(),
            .BubbleShape = OMRBubbleShape.Circle,
            .BubbleDiameterMm = 4.0,
            .OptionCenterSpacingMm = 8.0,
            .BubbleBorderColorArgb = Color.Black.ToArgb(),
            .BubbleBorderWidthMm = 0.32,
            .BubbleFillColorArgb = Color.White.ToArgb(),
            .SelectedBubbleBorderColorArgb = Color.Black.ToArgb(),
            .SelectedBubbleBorderWidthMm = 0.42,
            .SelectedBubbleFillColorArgb = Color.Black.ToArgb(),
            .SelectedOptionTextColorArgb = Color.White.ToArgb()
        }
        ' Any labels the block starts with are removed, then one label is added per option number
        ' from 1 to optionCount, so the label count always equals OptionCount.
        defaultBlock.OptionLabels.Clear()
        For optionNumber As Integer = 1 To optionCount
            defaultBlock.OptionLabels.Add(GetAlphabeticOptionLabel(optionNumber))
        Next

        layout.QuestionBlocks.Add(defaultBlock)
        Return layout
    End Function

    Private Shared Function CreateEmptyHeaderBlock() As OMRHeaderBlockLayoutItem
        Return New OMRHeaderBlockLayoutItem() With {
            .IsVisible = False,
            .ShowFrame = False,
            .ShowTitle = False,
            .TitleText = String.Empty
        }
    End Function

    ''' <summary>
    ''' Composes and exports the current layout as an A4 PDF.
    ''' </summary>
    Public Function ExportPdfAsync(filePath As String) As Task(Of Boolean)
        ' The host is checked first and then the license. A blocked export returns a completed
        ' False result instead of throwing, unlike the PNG capture.
        If _host Is Nothing Then
            Throw New InvalidOperationException("The WebView2 page host is not attached.")
        End If
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments,
            "Export.PageSurfacePdf") Then
            Return Task.FromResult(False)
        End If
        Return _host.ExportPdfAsync(filePath)
    End Function

    ''' <summary>
    ''' Captures the current A4 preview as a PNG image.
    ''' </summary>
    Public Function CapturePreviewPngAsync(filePath As String) As Task
        ' Here the license gate runs before the host check, and a blocked capture throws with the
        ' monitor's explanation instead of returning a result.
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments,
            "Export.PageSurfacePng") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If
        If _host Is Nothing Then
            Throw New InvalidOperationException("The WebView2 page host is not attached.")
        End If
        Return _host.CapturePreviewPngAsync(filePath)
    End Function

    ''' <summary>
    ''' Normalization and validation run on the current layout before composing, so every collection
    ''' below can be enumerated without Nothing checks. SVG paints in document order, so the Append
    ''' calls that follow define stacking, from page background at the bottom to the region
    ''' indicator on top.
    ''' </summary>
    Friend Function BuildHtmlDocument() As String
        NormalizeLayoutCollections(_currentLayout)
        ValidateLayout(_currentLayout)

        ' The starting capacity of 65536 characters cuts down on buffer regrowth while the markup
        ' is built.
        Dim html As New StringBuilder(65536)
        Dim backgroundColorCss As String = ColorToCss(_currentLayout.Page.BackgroundColorArgb)

        html.AppendLine("<!DOCTYPE html>")
        html.AppendLine("<html lang=""en"">")
        html.AppendLine("<head>")
        html.AppendLine("<meta charset=""utf-8"">")
        html.AppendLine("<meta name=""viewport"" content=""width=device-width,initial-scale=1"">")
        html.AppendLine("<style>")
        html.AppendLine("@page{size:A4 portrait;margin:0;}")
        html.AppendLine("html,body{margin:0;padding:0;min-width:100%;min-height:100%;}")
        html.AppendLine("body{box-sizing:border-box;background:#c4c4c4;padding:24px;display:flex;justify-content:center;align-items:flex-start;overflow:auto;font-family:'Segoe UI',Arial,sans-serif;}")
        ' The page box and the SVG are both 210mm x 297mm, and with the 0 0 210 297 viewBox one
        ' SVG user unit equals one millimeter.
        html.AppendLine(".omr-page{width:210mm;height:297mm;min-width:210mm;min-height:297mm;background:" & backgroundColorCss & ";box-shadow:0 1px 7px rgba(0,0,0,.34);}")
        html.AppendLine("svg{display:block;width:210mm;height:297mm;background:" & backgroundColorCss & ";}")
        html.AppendLine(".page-region-hit-target{fill:#ffffff;fill-opacity:.001;pointer-events:all;cursor:pointer;}")
        html.AppendLine(".active-region-indicator{fill:none;stroke:#2f80ed;stroke-width:.65;stroke-dasharray:3 1.6;pointer-events:none;}")
        html.AppendLine("[data-bubble='1']{cursor:default;}")
        html.AppendLine("body.answer-key-mode [data-bubble='1']{cursor:pointer;}")
        html.AppendLine(".design-only-page-background{pointer-events:none;}")
        ' For printing and PDF, the grey backdrop, padding and shadow are removed, the page is
        ' forced to white, and every design-only-page-background or screen-only element is hidden.
        html.AppendLine("@media print{html,body{width:210mm;height:297mm;background:#fff;padding:0;overflow:hidden;}body{display:block;}.omr-page{margin:0;box-shadow:none;page-break-after:avoid;background:#fff!important;}svg{background:#fff!important;}.design-only-page-background,.screen-only{display:none!important;}}")
        html.AppendLine("</style>")
        html.AppendLine("</head>")
        html.AppendLine("<body>")
        html.AppendLine("<div class=""omr-page"">")
        html.AppendLine("<svg id=""omrSvg"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 210 297"" role=""img"" aria-label=""OMR answer sheet"">")
        ' The plain white rectangle is what prints. The colored rectangle above it carries the
        ' layout background on screen only, because the print rules hide it.
        html.AppendLine("<rect x=""0"" y=""0"" width=""210"" height=""297"" fill=""#ffffff""/>")
        html.AppendLine("<rect class=""design-only-page-background"" x=""0"" y=""0"" width=""210"" height=""297"" fill=""" & backgroundColorCss & """/>")

        ' The hit targets come right after the backgrounds, so content drawn later sits above them
        ' and receives clicks first.
        AppendActivePageRegionHitTargetsSvg(html)
        AppendAnswerSheetPageBorderSvg(html)
        If _showMarginGuide Then
            AppendAnswerSheetWritingMarginGuideSvg(html)
        End If
        ' The cut guide is drawn only for the half-page profile, which the public setters and
        ' LoadLayout never store.
        If _pageProfile = OMRPageProfile.A4Half Then
            AppendHalfPageCutGuideSvg(html)
        End If
        AppendPersistentFramesSvg(html)
        AppendPersistentShapesSvg(html)
        AppendPersistentRegistrationMarksSvg(html)
        AppendPersistentMachineCodesSvg(html)
        AppendPersistentImagesSvg(html)
        AppendPersistentTablesSvg(html)
        AppendPersistentBubbleGridsSvg(html)
        AppendPersistentAnswerMapMarkersSvg(html)
        AppendPersistentBubbleCorrectionMarkersSvg(html)
        AppendPersistentLinesSvg(html)
        AppendPersistentTextsSvg(html)
        AppendHeaderSvg(html, _currentLayout.HeaderBlock)

        ' Nothing entries and blocks whose IsVisible is False are left out of the page but stay in
        ' the layout.
        For Each blockItem As OMRQuestionBlockLayoutItem In _currentLayout.QuestionBlocks
            If blockItem Is Nothing OrElse Not blockItem.IsVisible Then
                Continue For
            End If
            AppendQuestionBlockSvg(html, blockItem)
        Next

        ' Legacy questions follow the question blocks, and the region indicator is appended last
        ' so it is drawn over everything else.
        AppendLegacyQuestionsSvg(html)
        AppendActivePageRegionIndicatorSvg(html)
        html.AppendLine("</svg>")
        html.AppendLine("</div>")
        AppendInteractionScript(html)
        html.AppendLine("</body>")
        html.AppendLine("</html>")

        Return html.ToString()
    End Function

    ''' <summary>
    ''' The binding context is swapped in just for one composition and restored in Finally even if
    ''' composing throws. The field is set directly, so no reload is triggered.
    ''' </summary>
    Friend Function BuildHtmlDocumentForDataBindingContext(bindingContext As OMRDataBindingContext) As String
        Dim previousContext As OMRDataBindingContext = _dataBindingContext
        Try
            _dataBindingContext = bindingContext
            Return BuildHtmlDocument()
        Finally
            _dataBindingContext = previousContext
        End Try
    End Function

    ''' <summary>
    ''' Adds invisible, screen-only hit targets for clicking in inactive page
    ''' regions. They are excluded from printing and PDF export.
    ''' </summary>
    Private Sub AppendActivePageRegionHitTargetsSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        ' Two stacked rectangles split the page at 148.5 mm, tagged data-page-region 1 for the
        ' upper half and 2 for the lower half. With any other profile nothing is added.
        If _pageProfile = OMRPageProfile.A4Half Then
            html.AppendLine("<rect class=""page-region-hit-target screen-only"" data-page-region=""1"" x=""0"" y=""0"" width=""210"" height=""148.5""/>")
            html.AppendLine("<rect class=""page-region-hit-target screen-only"" data-page-region=""2"" x=""0"" y=""148.5"" width=""210"" height=""148.5""/>")
        End If
    End Sub

    ''' <summary>
    ''' Adds a lightweight screen indicator around the active logical page region.
    ''' </summary>
    Private Sub AppendActivePageRegionIndicatorSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        ' The indicator is inset 1 mm from the sheet edge and kept 2.5 mm clear of the cut line.
        Const margin As Double = 1.0
        Const regionGap As Double = 2.5

        Dim x As Double = margin
        Dim y As Double = margin
        Dim width As Double = A4WidthMillimeters - (margin * 2.0)
        Dim height As Double = A4HeightMillimeters - (margin * 2.0)

        ' Example: the upper half gives y = 1 and height 148.5 - 2.5 - 1 = 145, ending at 146. The
        ' lower half gives y = 151 and height 297 - 1 - 151 = 145. Full page gives 1, 1, 208, 295.
        Select Case _activePageRegion
            Case OMRActivePageRegion.UpperHalf
                y = margin
                height = HalfPageCutYMillimeters - regionGap - margin
            Case OMRActivePageRegion.LowerHalf
                y = HalfPageCutYMillimeters + regionGap
                height = A4HeightMillimeters - margin - y
        End Select

        html.AppendLine(String.Format(
            InvariantCulture,
            "<rect id=""activePageRegionIndicator"" class=""active-region-indicator screen-only"" x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}""/>",
            FormatNumber(x),
            FormatNumber(y),
            FormatNumber(width),
            FormatNumber(height)))
    End Sub

    Private Sub AppendHalfPageCutGuideSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        ' The two light strip lines at 146.5 and 150.5 mm run from 1.2 to 208.8 mm. The dashed cut
        ' line at 148.5 mm starts at 9.5 mm, which leaves room on the left for the 7 mm icon
        ' placed at x 1.2.
        Dim upperStripBoundaryY As Double = HalfPageCutYMillimeters - CutStripBoundaryOffsetMillimeters
        Dim lowerStripBoundaryY As Double = HalfPageCutYMillimeters + CutStripBoundaryOffsetMillimeters
        html.AppendLine(String.Format(
            InvariantCulture,
            "<line x1=""1.2"" y1=""{0}"" x2=""208.8"" y2=""{0}"" stroke=""#a8a8a8"" stroke-width=""{1}""/>",
            FormatNumber(upperStripBoundaryY),
            FormatNumber(CutStripBoundaryStrokeMillimeters)))
        html.AppendLine(String.Format(
            InvariantCulture,
            "<line x1=""1.2"" y1=""{0}"" x2=""208.8"" y2=""{0}"" stroke=""#a8a8a8"" stroke-width=""{1}""/>",
            FormatNumber(lowerStripBoundaryY),
            FormatNumber(CutStripBoundaryStrokeMillimeters)))
        html.AppendLine(String.Format(
            InvariantCulture,
            "<line x1=""9.5"" y1=""{0}"" x2=""207"" y2=""{0}"" stroke=""#555555"" stroke-width=""0.28"" stroke-dasharray=""3 2""/>",
            FormatNumber(HalfPageCutYMillimeters)))

        ' When the icon is missing or cannot be read, an empty string comes back and the guide is
        ' drawn without it.
        Dim scissorsIconDataUri As String = GetScissorsIconDataUri()
        If Not String.IsNullOrWhiteSpace(scissorsIconDataUri) Then
            ' The icon is centered vertically on the cut line: 148.5 - 7 / 2 = 145 mm.
            Dim iconY As Double = HalfPageCutYMillimeters - (ScissorsIconSizeMillimeters / 2.0)
            ' The data URI is HTML-encoded because it is placed inside a quoted attribute.
            html.AppendLine(String.Format(InvariantCulture, "<image x=""1.2"" y=""{0}"" width=""{1}"" height=""{1}"" href=""{2}"" preserveAspectRatio=""xMidYMid meet""/>", FormatNumber(iconY), FormatNumber(ScissorsIconSizeMillimeters), WebUtility.HtmlEncode(scissorsIconDataUri)))
        End If

    End Sub

    Private Shared Function GetScissorsIconDataUri() As String
        ' A missing file, an empty file, an IOException and an UnauthorizedAccessException each
        ' give an empty string; any other exception from the read propagates to the caller.
        Dim iconPath As String = IO.Path.Combine(AppContext.BaseDirectory, ScissorsIconRelativePath)
        If Not IO.File.Exists(iconPath) Then Return String.Empty

        Try
            Dim iconBytes() As Byte = IO.File.ReadAllBytes(iconPath)
            If iconBytes.Length = 0 Then Return String.Empty
            ' Embedding the bytes as a base64 data URI keeps the HTML self-contained, so the
            ' WebView needs no file access to show the icon.
            Return "data:image/png;base64," & Convert.ToBase64String(iconBytes)
        Catch ioEx As IO.IOException
            Return String.Empty
        Catch accessEx As UnauthorizedAccessException
            Return String.Empty
        End Try
    End Function

End Class
