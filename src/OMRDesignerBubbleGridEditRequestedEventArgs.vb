' Immutable payloads that carry a designer object's identifier to consumers, together with either
' a preset or table snapshot, an object type string, or the numbers for one table-to-bubble-grid
' match candidate. Each constructor turns a null string into an empty string, so consumers can
' compare identifiers and labels without null checks. Snapshot objects are stored as passed, with
' no null check. The match candidate also clamps its counts and sizes to safe minimums, and
' ToString gives it a display label.
Imports System.Globalization

''' <summary>
''' Designer-consumer safe arguments for actions that request editing a grid-backed bubble cluster.
''' </summary>
Public NotInheritable Class OMRDesignerBubbleGridEditRequestedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal objectId As String, ByVal presetSnapshot As OMRBubbleGridPreset)
        ' A null identifier becomes an empty string, so a handler sees "" rather than Nothing when
        ' the request has no target.
        Me.ObjectId = If(objectId, String.Empty)
        Me.PresetSnapshot = presetSnapshot
    End Sub

    Public ReadOnly Property ObjectId As String
    Public ReadOnly Property PresetSnapshot As OMRBubbleGridPreset
End Class

Public NotInheritable Class OMRDesignerTableEditRequestedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal objectId As String, ByVal tableSnapshot As OMRTableLayoutItem)
        Me.ObjectId = If(objectId, String.Empty)
        Me.TableSnapshot = tableSnapshot
    End Sub

    Public ReadOnly Property ObjectId As String
    Public ReadOnly Property TableSnapshot As OMRTableLayoutItem
End Class

''' <summary>
''' Immutable candidate that pairs a designer object with its question count, its bubble orientation
''' and direction, and a suggested table rectangle in millimetres, plus whether an exact match is
''' possible and a status message.
''' </summary>
Public NotInheritable Class OMRTableBubbleGridRowMatchOption
    Public Sub New(ByVal objectId As String,
                   ByVal displayName As String,
                   ByVal questionCount As Integer,
                   ByVal bubbleOrientation As OMRBubbleAnswerOrientation,
                   ByVal bubbleHorizontalDirection As OMRBubbleHorizontalDirection,
                   ByVal suggestedTableLeftMm As Double,
                   ByVal suggestedTableTopMm As Double,
                   ByVal suggestedTableWidthMm As Double,
                   ByVal suggestedTableHeightMm As Double,
                   ByVal canMatchExactly As Boolean,
                   ByVal statusMessage As String,
                   ByVal sortScore As Double)
        Me.ObjectId = If(objectId, String.Empty)
        Me.DisplayName = If(displayName, String.Empty)
        ' Zero or negative counts are raised to 1, so QuestionCount and RowCount are always at
        ' least 1; for example, -3 becomes 1.
        Me.QuestionCount = Math.Max(1, questionCount)
        Me.BubbleOrientation = bubbleOrientation
        Me.BubbleHorizontalDirection = bubbleHorizontalDirection
        Me.SuggestedTableLeftMm = suggestedTableLeftMm
        Me.SuggestedTableTopMm = suggestedTableTopMm
        ' Sizes below 1 mm are raised to 1 mm, so 0.4 becomes 1.0; left and top are not clamped
        ' and may be negative.
        Me.SuggestedTableWidthMm = Math.Max(1.0R, suggestedTableWidthMm)
        Me.SuggestedTableHeightMm = Math.Max(1.0R, suggestedTableHeightMm)
        Me.CanMatchExactly = canMatchExactly
        Me.StatusMessage = If(statusMessage, String.Empty)
        Me.SortScore = sortScore
    End Sub

    Public ReadOnly Property ObjectId As String
    Public ReadOnly Property DisplayName As String
    Public ReadOnly Property QuestionCount As Integer
    Public ReadOnly Property BubbleOrientation As OMRBubbleAnswerOrientation
    Public ReadOnly Property BubbleHorizontalDirection As OMRBubbleHorizontalDirection
    Public ReadOnly Property SuggestedTableLeftMm As Double
    Public ReadOnly Property SuggestedTableTopMm As Double
    Public ReadOnly Property SuggestedTableWidthMm As Double
    Public ReadOnly Property SuggestedTableHeightMm As Double
    Public ReadOnly Property CanMatchExactly As Boolean
    Public ReadOnly Property StatusMessage As String
    ''' <summary>
    ''' RowCount always equals QuestionCount.
    ''' </summary>
    Public ReadOnly Property RowCount As Integer
        Get
            Return QuestionCount
        End Get
    End Property
    ''' <summary>
    ''' Friend scope keeps this ranking value inside the assembly; no ordering by it happens in this
    ''' file.
    ''' </summary>
    Friend ReadOnly Property SortScore As Double

    Public Overrides Function ToString() As String
        ' Invariant formatting keeps the count's digits independent of the user's locale; the enum
        ' appears by its member name, giving the form "Name (12 questions, <orientation>)".
        Return DisplayName & " (" & QuestionCount.ToString(CultureInfo.InvariantCulture) & " questions, " & BubbleOrientation.ToString() & ")"
    End Function
End Class

''' <summary>
''' Generic selection status for tool rails that need to unlock only when a valid designer target exists.
''' It does not expose live bounds or object references, so rail controls stay decoupled from designer row models.
''' </summary>
Public NotInheritable Class OMRDesignerObjectSelectionChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Both values default to empty strings, so a cleared selection can be sent as ("", "").
    ''' </summary>
    Public Sub New(ByVal objectId As String, ByVal objectType As String)
        Me.ObjectId = If(objectId, String.Empty)
        Me.ObjectType = If(objectType, String.Empty)
    End Sub

    Public ReadOnly Property ObjectId As String
    Public ReadOnly Property ObjectType As String
End Class
