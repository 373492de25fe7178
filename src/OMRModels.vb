' Declares the option enums for OMR form elements and a registration-mark layout record whose
' defaults place a new mark 10 mm from the top-left at 4 mm size, in black and visible.
Imports System.Drawing

Public Enum CircleFillStyle
    SolidBlack
    HollowWithBorder
End Enum

Public Enum TextboxType
    SingleLine
    MultiLine
    BoxedCharacters
End Enum

Public Enum BoxLineStyle
    Bold
    Dotted
    None
End Enum

Public Enum ShapeType
    Rectangle
    Line
End Enum

Public Class OMRRegistrationMarkLayoutItem
    ''' <summary>
    ''' Each new item gets its own 32-character hex id, since the "N" format drops the GUID's
    ''' hyphens.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Mark"
    Public Property LeftMm As Double = 10
    Public Property TopMm As Double = 10
    Public Property SizeMm As Double = 4
    Public Property MarkType As OMRRegistrationMarkType = OMRRegistrationMarkType.Classic
    Public Property ArucoDictionary As OMRArucoDictionary = OMRArucoDictionary.DICT_4X4_50
    Private _arucoMarkerId As Integer = 0

    Public Property ArucoMarkerId As Integer
        Get
            Return _arucoMarkerId
        End Get
        Set(value As Integer)
            ' Clamps any assigned id into 0 to 49, so 75 becomes 49 and -3 becomes 0, whichever
            ' ArucoDictionary is chosen.
            _arucoMarkerId = Math.Max(0, Math.Min(49, value))
        End Set
    End Property

    Public Property Shape As OMRRegistrationMarkShape = OMRRegistrationMarkShape.SolidSquare
    Public Property Role As OMRRegistrationMarkRole = OMRRegistrationMarkRole.Generic
    ''' <summary>
    ''' Kept as a packed ARGB integer, which Color.FromArgb turns back into a Color.
    ''' </summary>
    Public Property ColorArgb As Integer = Color.Black.ToArgb()
    Public Property StrokeWidthMm As Double = 0.7
    Public Property Opacity As Integer = 100
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property ZIndex As Integer = 0
End Class
