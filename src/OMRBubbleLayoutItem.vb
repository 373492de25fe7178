''' <summary>
''' Plain data record for one bubble's placement; nothing here computes or checks values, so callers
''' keep them consistent.
''' </summary>
Public Class OMRBubbleLayoutItem
    ''' <summary>
    ''' A fresh 32-hex-digit GUID, without hyphens, per instance unless overwritten.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Q001-P001-B01"

    Public Property ParentLabelId As String = String.Empty
    Public Property QuestionOrder As Integer = 1
    Public Property QuestionType As String = "TrueFalse"
    Public Property ParagraphOrder As Integer = 1
    Public Property BubbleOrderIndex As Integer = 1
    Public Property BubbleOrder As String = "T"

    Public Property PhysicalRow As Integer
    Public Property PhysicalColumn As Integer

    Public Property LeftMm As Double
    Public Property TopMm As Double
    Public Property WidthMm As Double
    Public Property HeightMm As Double
    ''' <summary>
    ''' Stored, not derived: LeftMm 10 with WidthMm 4 needs CenterXMm 12 set by the caller.
    ''' </summary>
    Public Property CenterXMm As Double
    Public Property CenterYMm As Double

    Public Property LocationTag As String = String.Empty

    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
End Class
