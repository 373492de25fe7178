''' <summary>
''' Declares named option sets with explicit integer values, so reordering members leaves each
''' member's number unchanged. Several sets describe the same idea with different numbering, so
''' values must be mapped between them by name, never cast from one enum to another. Friend enums
''' stay inside this assembly, while Public ones may appear in its public members.
''' </summary>
Public Enum OMRFrameBorderType
    ''' <summary>
    ''' [Single] is bracketed because Single is a Visual Basic keyword; [Double], [End] and [Auto]
    ''' below are escaped for the same reason.
    ''' </summary>
    [Single] = 0
    [Double] = 1
    Triple = 2
    DoubleThinThick = 3
    DoubleThickThin = 4
    TripleThinThinThick = 5
    TripleThinThickThin = 6
    TripleThinThickThick = 7
    TripleThickThinThin = 8
    TripleThickThinThick = 9
    TripleThickThickThin = 10
End Enum

Public Enum OMRHorizontalDirection
    LeftToRight = 0
    RightToLeft = 1
End Enum

Public Enum OMRImageFitMode
    Contain = 0
    Cover = 1
    Stretch = 2
End Enum

''' <summary>
''' None is 0, so a field of this type that was never assigned holds None. The same holds for
''' OMRMeasurementToolMode, OMRObjectSnapMode and OMRToolboxShelfToolKind.
''' </summary>
Public Enum OMRLineCapStyle
    None = 0
    Round = 1
    Square = 2
    Arrow = 3
    Circle = 4
End Enum

Public Enum OMRLineStyle
    Solid = 0
    Dash = 1
    Dot = 2
    DashDot = 3
End Enum

Public Enum OMRLineType
    SingleLine = 0
    DoubleLine = 1
End Enum

Public Enum OMRMachineCodeDataSource
    FixedText = 0
    StudentUID = 1
    StudentName = 2
    ExamUID = 3
    TemplateUID = 4
    Composite = 5
End Enum

Public Enum OMRMachineCodeType
    QRCode = 0
    Code128 = 1
    DataMatrix = 2
    PDF417 = 3
End Enum

Public Enum OMRMeasurementDisplayMode
    Millimeters = 0
    Percentage = 1
    Both = 2
End Enum

Public Enum OMRMeasurementToolMode
    None = 0
    Distance = 1
    ReferencePoint = 2
    HorizontalSymmetry = 3
    VerticalSymmetry = 4
End Enum

Public Enum OMRObjectLibrarySaveFilter
    AllSelected = 0
    Lines = 1
    Labels = 2
    BubbleGrids = 3
    MachineCodes = 4
    Shapes = 5
    Images = 6
    RegistrationMarks = 7
    AnswerKeyMarks = 8
End Enum

Public Enum OMRObjectSnapMode
    None = 0
    Unified = 1
End Enum

Friend Enum OMRObjectToolboxDockPosition
    Floating = 0
    Top = 1
    Bottom = 2
    Left = 3
    Right = 4
End Enum

Friend Enum OMRObjectToolboxOrientation
    Vertical = 0
    Horizontal = 1
End Enum

Public Enum OMRPageInteractionMode
    TemplateDesign = 0
    AnswerKeyEntry = 1
    PreviewOnly = 2
End Enum

Public Enum OMRQuestionContentAlignment
    Start = 0
    Center = 1
    Finish = 2
    TowardCenter = 3
End Enum

''' <summary>
''' DownThenAcross is 0 here but 1 in OMRTableFillDirection, so an integer cast between the two
''' swaps the fill order.
''' </summary>
Public Enum OMRQuestionFlowDirection
    DownThenAcross = 0
    AcrossThenDown = 1
End Enum

Public Enum OMRRegistrationMarkRole
    Generic = 0
    TopLeft = 1
    TopRight = 2
    BottomLeft = 3
    BottomRight = 4
End Enum

Public Enum OMRRegistrationMarkShape
    SolidSquare = 0
    SolidCircle = 1
    Cross = 2
End Enum

Public Enum OMRRegistrationMarkType
    Classic = 0
    ArUco = 1
End Enum

Public Enum OMRSelectionBorderStyle
    Solid = 0
    Dashed = 1
    Dotted = 2
    DashDot = 3
End Enum

Public Enum OMRShapeType
    Rectangle = 0
    Square = 1
    Ellipse = 2
    Circle = 3
    RoundedRectangle = 4
    Polygon = 5
    Arrow = 6
End Enum

Public Enum OMRTableFillDirection
    AcrossThenDown = 0
    DownThenAcross = 1
End Enum

Public Enum OMRTableHorizontalAlignment
    Left = 0
    Center = 1
    Right = 2
End Enum

Public Enum OMRTableHorizontalOrder
    LeftToRight = 0
    RightToLeft = 1
End Enum

Public Enum OMRTableOrientation
    Vertical = 0
    Horizontal = 1
End Enum

Public Enum OMRTableVerticalAlignment
    Top = 0
    Middle = 1
    Bottom = 2
End Enum

Public Enum OMRTextAlignment
    Start = 0
    Center = 1
    [End] = 2
End Enum

Public Enum OMRTextContentSource
    StaticText = 0
    DataField = 1
End Enum

Public Enum OMRTextDirection
    Automatic = 0
    LeftToRight = 1
    RightToLeft = 2
End Enum

Public Enum OMRTextFillType
    Solid = 0
    LinearGradient = 1
End Enum

Public Enum OMRTextGrowthDirection
    FollowAlignment = 0
    ExpandLeft = 1
    ExpandRight = 2
End Enum

''' <summary>
''' The edge numbering differs from OMRObjectToolboxDockPosition: Left is 2 here and 3 there, Bottom
''' is 4 here and 2 there. A cast between the two would give the wrong edge.
''' </summary>
Public Enum OMRToolBarDockPosition
    Floating = 0
    Top = 1
    Left = 2
    Right = 3
    Bottom = 4
End Enum

Public Enum OMRToolBarOrientation
    Vertical = 0
    Horizontal = 1
End Enum

Friend Enum OMRToolboxShelfDockPosition
    Floating = 0
    Top = 1
    Bottom = 2
    Left = 3
    Right = 4
End Enum

''' <summary>
''' Horizontal is 0 here, but it is 1 in OMRObjectToolboxOrientation and OMRToolBarOrientation.
''' QuestionPaperToolboxOrientation matches this numbering.
''' </summary>
Friend Enum OMRToolboxShelfOrientation
    Horizontal = 0
    Vertical = 1
End Enum

Friend Enum OMRToolboxShelfToolKind
    None = 0
    ManipulationTools = 1
    ObjectTools = 2
    LayersPanel = 3
    PropertiesPanel = 4
End Enum

''' <summary>
''' None is -1 so that each real tool is 0 or above. An unassigned field of this type still holds 0,
''' which reads as Text rather than None, so None has to be set explicitly.
''' </summary>
Public Enum OMRToolboxToolType
    None = -1
    Text = 0
    Line = 1
    Shape = 2
    BubbleGroup = 3
    RegistrationMark = 4
    QRCode = 5
    Image = 6
    Frame = 7
End Enum

Public Enum OMRVerticalDirection
    TopToBottom = 0
    BottomToTop = 1
End Enum

Public Enum QuestionPaperNumberingStyle
    WesternDigits = 0
    ArabicIndic = 1
    ArabicLetters = 2
    UpperLatin = 3
    LowerLatin = 4
    UpperRoman = 5
    LowerRoman = 6
    Bullet = 7
    Diamond = 8
    Square = 9
    RemoveNumbering = 10
End Enum

Public Enum QuestionPaperPageBorderStyle
    None = 0
    SingleLine = 1
    DoubleLine = 2
    TripleLine = 3
    ThinThick = 4
    ThickThin = 5
    ThinThickThin = 6
    ThickThinThick = 7
    Dotted = 8
    Dashed = 9
End Enum

Friend Enum QuestionPaperRulerOrientation
    Horizontal = 0
    Vertical = 1
End Enum

Public Enum QuestionPaperTextAlignment
    Left = 0
    Center = 1
    Right = 2
    Justify = 3
End Enum

''' <summary>
''' [Auto] is 0, so an unassigned value means automatic direction. Rtl is 1 here, while
''' OMRTextDirection uses 2 for RightToLeft.
''' </summary>
Public Enum QuestionPaperTextDirection
    [Auto] = 0
    Rtl = 1
    Ltr = 2
End Enum

''' <summary>
''' This numbering matches OMRObjectToolboxDockPosition and OMRToolboxShelfDockPosition, not
''' OMRToolBarDockPosition.
''' </summary>
Friend Enum QuestionPaperToolboxDockState
    Floating = 0
    Top = 1
    Bottom = 2
    Left = 3
    Right = 4
End Enum

Friend Enum QuestionPaperToolboxOrientation
    Horizontal = 0
    Vertical = 1
End Enum

Public Enum QuestionPaperWatermarkPlacement
    Center = 0
    TopCenter = 1
    BottomCenter = 2
    MiddleRight = 3
    MiddleLeft = 4
    TopRight = 5
    TopLeft = 6
    BottomRight = 7
    BottomLeft = 8
    DiagonalDown = 9
    DiagonalUp = 10
End Enum
