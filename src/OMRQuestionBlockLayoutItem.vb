Public Class OMRTemplateComponentManifestEntry
    ''' <summary>
    ''' Each new entry gets its own random GUID in "D" format (32 hex digits in hyphen-separated
    ''' groups), so two entries created separately never share an id unless one is assigned.
    ''' </summary>
    Public Property ComponentId As String = Guid.NewGuid().ToString("D")
    Public Property ComponentType As OMRTemplateComponentType
    ''' <summary>
    ''' Defaults to True, so a freshly created entry counts as present until the flag is cleared.
    ''' </summary>
    Public Property Present As Boolean = True
End Class

Public Class OMRTemplateComponentLink
    Public Property LinkId As String = Guid.NewGuid().ToString("D")
    ''' <summary>
    ''' Both endpoint ids start empty; nothing in this class checks them against any ComponentId, so
    ''' a link can name a component that does not exist.
    ''' </summary>
    Public Property SourceComponentId As String = String.Empty
    Public Property TargetComponentId As String = String.Empty
    Public Property RelationshipType As String = String.Empty
End Class

''' <summary>
''' Positions are in millimetres, measured from the left and top.
''' </summary>
Public Class OMRQuestionLayoutItem
    Public Property QuestionNumber As Integer = 1
    Public Property LeftMm As Double = 20.0
    Public Property TopMm As Double = 20.0
    Public Property OptionCount As Integer = 4

    ''' <summary>
    ''' Reads always return 4.0 and the setter discards its value, so assigning a diameter changes
    ''' nothing.
    ''' </summary>
    Public Property BubbleDiameterMm As Double
        Get
            Return 4.0
        End Get
        Set(value As Double)
        End Set
    End Property

    ''' <summary>
    ''' With the fixed 4.0 mm diameter, the default 9.0 mm spacing leaves 5.0 mm between
    ''' neighbouring bubbles.
    ''' </summary>
    Public Property OptionSpacingMm As Double = 9.0
End Class

Public Class OMRQuestionBlockLayoutItem
    ''' <summary>
    ''' A fresh GUID per instance, so each block created without an explicit id has a distinct
    ''' BlockUID.
    ''' </summary>
    Public Property BlockUID As String = Guid.NewGuid().ToString("D")
    Public Property BlockName As String = "Question Block"
    Public Property IsVisible As Boolean = True

    Public Property StartQuestionNumber As Integer = 1
    ''' <summary>
    ''' The defaults fill the grid exactly, since 10 rows × 2 columns = 20 questions, but nothing
    ''' here keeps QuestionCount, RowCount and ColumnCount consistent when one changes.
    ''' </summary>
    Public Property QuestionCount As Integer = 20
    Public Property RowCount As Integer = 10
    Public Property ColumnCount As Integer = 2
    Public Property FlowDirection As OMRQuestionFlowDirection = OMRQuestionFlowDirection.DownThenAcross
    Public Property ColumnDirection As OMRHorizontalDirection = OMRHorizontalDirection.LeftToRight
    Public Property RowDirection As OMRVerticalDirection = OMRVerticalDirection.TopToBottom

    Public Property LeftMm As Double = 35.0
    Public Property TopMm As Double = 65.0
    Public Property WidthMm As Double = 140.0
    Public Property HeightMm As Double = 72.0

    ''' <summary>
    ''' Subtracting both horizontal paddings from the default 140 mm width leaves 132 mm across.
    ''' </summary>
    Public Property PaddingLeftMm As Double = 4.0
    Public Property PaddingRightMm As Double = 4.0
    Public Property PaddingTopMm As Double = 3.0
    Public Property PaddingBottomMm As Double = 3.0
    Public Property ColumnGapMm As Double = 8.0
    Public Property RowGapMm As Double = 1.0
    Public Property ContentAlignment As OMRQuestionContentAlignment = OMRQuestionContentAlignment.TowardCenter

    Public Property ShowTitle As Boolean = False
    Public Property TitleText As String = String.Empty
    Public Property TitleHeightMm As Double = 7.0
    Public Property TitleFontName As String = "Segoe UI"
    Public Property TitleFontSizeMm As Double = 2.6
    Public Property TitleBold As Boolean = True
    ''' <summary>
    ''' Colours are stored as packed ARGB integers; FromArgb with three components sets alpha to
    ''' 255, so opaque colours are negative numbers, and Color.White.ToArgb() is -1.
    ''' </summary>
    Public Property TitleColorArgb As Integer = Color.FromArgb(35, 35, 35).ToArgb()

    Public Property ShowFrame As Boolean = True
    Public Property FrameColorArgb As Integer = Color.FromArgb(130, 130, 130).ToArgb()
    Public Property FrameWidthMm As Double = 0.3
    Public Property BackgroundColorArgb As Integer = Color.White.ToArgb()

    Public Property ShowRowSeparators As Boolean = False
    Public Property RowSeparatorColorArgb As Integer = Color.FromArgb(205, 205, 205).ToArgb()
    Public Property RowSeparatorWidthMm As Double = 0.2

    Public Property UseAlternatingRowColors As Boolean = False
    Public Property OddRowBackgroundColorArgb As Integer = Color.White.ToArgb()
    Public Property EvenRowBackgroundColorArgb As Integer = Color.FromArgb(247, 247, 247).ToArgb()

    Public Property ShowQuestionNumbers As Boolean = True
    Public Property QuestionNumberAreaWidthMm As Double = 10.0
    Public Property QuestionNumberFontName As String = "Segoe UI"
    Public Property QuestionNumberFontSizeMm As Double = 2.35
    Public Property QuestionNumberBold As Boolean = True
    Public Property QuestionNumberColorArgb As Integer = Color.FromArgb(35, 35, 35).ToArgb()

    Public Property OptionCount As Integer = 4
    ''' <summary>
    ''' Each block gets its own list, so editing one block's labels does not affect another; the
    ''' four default labels match the default OptionCount of 4, but the two are not kept in step.
    ''' </summary>
    Public Property OptionLabels As New List(Of String) From {"A", "B", "C", "D"}
    Public Property OptionDirection As OMRHorizontalDirection = OMRHorizontalDirection.LeftToRight
    Public Property ShowOptionLabels As Boolean = True
    Public Property OptionFontName As String = "Segoe UI"
    Public Property OptionFontSizeMm As Double = 1.85
    Public Property OptionFontBold As Boolean = True
    Public Property OptionTextColorArgb As Integer = Color.FromArgb(45, 45, 45).ToArgb()

    Public Property BubbleShape As OMRBubbleShape = OMRBubbleShape.Circle

    ''' <summary>
    ''' Same fixed getter as the question item: always 4.0, and assigned values are dropped.
    ''' </summary>
    Public Property BubbleDiameterMm As Double
        Get
            Return 4.0
        End Get
        Set(value As Double)
        End Set
    End Property

    ''' <summary>
    ''' Centre-to-centre distance: with 4.0 mm bubbles the default 6.2 mm leaves a 2.2 mm gap
    ''' between adjacent bubbles.
    ''' </summary>
    Public Property OptionCenterSpacingMm As Double = 6.2
    Public Property BubbleBorderColorArgb As Integer = Color.FromArgb(65, 65, 65).ToArgb()
    Public Property BubbleBorderWidthMm As Double = 0.3
    Public Property BubbleFillColorArgb As Integer = Color.White.ToArgb()
    ''' <summary>
    ''' The Selected* values sit alongside the normal bubble and option-text colours, with a thicker
    ''' default border (0.45 mm versus 0.3 mm).
    ''' </summary>
    Public Property SelectedBubbleBorderColorArgb As Integer = Color.FromArgb(0, 70, 140).ToArgb()
    Public Property SelectedBubbleBorderWidthMm As Double = 0.45
    Public Property SelectedBubbleFillColorArgb As Integer = Color.FromArgb(120, 190, 240).ToArgb()
    Public Property SelectedOptionTextColorArgb As Integer = Color.FromArgb(0, 35, 80).ToArgb()
End Class
