' Holds the editable settings of an OMR bubble grid preset and the helpers around them.
' OMRBubbleGridPreset carries layout, labelling, question-range, frame and bubble styling values,
' and ClonePreset yields an independent copy whose question ranges are copied one by one.
' OMRBubbleSharedStyle lifts the bubble and label styling out of one preset with FromPreset and
' writes it onto another with ApplyToPreset, leaving layout and numbering untouched.
' OMRBubblePresetPersistence writes text through a sibling temporary file, so the target is only
' swapped in after the full text has been written.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' A numbered span of questions, StartNumber through EndNumber; nothing here checks that the start
''' is not above the end.
''' </summary>
Public NotInheritable Class OMRBubblePresetQuestionRange
    Public Property StartNumber As Integer = 1
    Public Property EndNumber As Integer = 10

    ''' <summary>
    ''' Returns a separate instance so edits to a cloned preset's ranges never reach the source
    ''' preset.
    ''' </summary>
    Public Function CloneRange() As OMRBubblePresetQuestionRange
        Return New OMRBubblePresetQuestionRange() With {
            .StartNumber = Me.StartNumber,
            .EndNumber = Me.EndNumber
        }
    End Function
End Class

''' <summary>
''' Every property has a default, so a new instance already describes a ten-row, five-column grid
''' labelled 1 to 10 down the side and A to E across the top.
''' </summary>
Public NotInheritable Class OMRBubbleGridPreset
    Public Property Name As String = "Standard Bubbles"
    Public Property RowCount As Integer = 10
    ''' <summary>
    ''' Decimal keeps fractional scores such as 0.5 exact when summed.
    ''' </summary>
    Public Property ScorePerQuestion As Decimal = 1D
    Public Property ColumnCount As Integer = 5

    Public Property FlowDirection As OMRBubbleFlowDirection = OMRBubbleFlowDirection.DownThenAcross
    Public Property HorizontalDirection As OMRBubbleHorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight
    Public Property VerticalDirection As OMRBubbleVerticalDirection = OMRBubbleVerticalDirection.TopToBottom
    Public Property AnswerOrientation As OMRBubbleAnswerOrientation = OMRBubbleAnswerOrientation.Vertical
    Public Property StyleScope As OMRBubbleStyleScope = OMRBubbleStyleScope.General

    Public Property ShowRowLabels As Boolean = True
    Public Property RowLabelNumberingType As OMRBubbleNumberingType = OMRBubbleNumberingType.Custom
    ''' <summary>
    ''' Comma-separated; the default lists ten entries, one per default row.
    ''' </summary>
    Public Property RowLabelCustomSequence As String = "1,2,3,4,5,6,7,8,9,10"

    Public Property ShowColumnLabels As Boolean = True
    Public Property ColumnLabelNumberingType As OMRBubbleNumberingType = OMRBubbleNumberingType.Custom
    Public Property ColumnLabelStartValue As Integer = 1
    ''' <summary>
    ''' The default's five letters match the default ColumnCount of five.
    ''' </summary>
    Public Property ColumnLabelCustomSequence As String = "A,B,C,D,E"
    Public Property RowLabelPosition As OMRBubbleRowLabelPosition = OMRBubbleRowLabelPosition.Left
    Public Property ColumnLabelPlacement As OMRBubblePresetColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid
    Public Property RowLabelSource As OMRBubblePresetRowLabelSource = OMRBubblePresetRowLabelSource.CustomText
    Public Property RowLabelStyle As OMRBubblePresetRowLabelStyle = OMRBubblePresetRowLabelStyle.Plain

    Public Property QuestionColumnCount As Integer = 1
    Public Property QuestionColumnGapMm As Double = 5
    ''' <summary>
    ''' Starts as an empty list, but callers can assign Nothing; ClonePreset tolerates that.
    ''' </summary>
    Public Property QuestionRanges As List(Of OMRBubblePresetQuestionRange) = New List(Of OMRBubblePresetQuestionRange)()

    Public Property FrameStyle As OMRBubblePresetFrameStyle = OMRBubblePresetFrameStyle.None
    ''' <summary>
    ''' Colours are kept as packed ARGB integers from Color.ToArgb rather than Color values; the
    ''' frame defaults to an opaque mid grey (120, 120, 120).
    ''' </summary>
    Public Property FrameColorArgb As Integer = Color.FromArgb(120, 120, 120).ToArgb()
    Public Property FrameWidthMm As Double = 0.25

    Public Property BubbleDiameterMm As Double = 4
    Public Property LabelFontFamily As String = "Segoe UI"
    Public Property LabelFontSizePt As Double = 8.0R
    Public Property LabelBold As Boolean = False
    Public Property HorizontalBubbleGapMm As Double = 2.8
    Public Property VerticalBubbleGapMm As Double = 2.3
    ''' <summary>
    ''' The 0.3 mm default here differs from the 0.6 mm default in OMRBubbleSharedStyle.
    ''' </summary>
    Public Property BorderWidthMm As Double = 0.3
    Public Property BubbleFillColorArgb As Integer = Color.White.ToArgb()
    Public Property BubbleBorderColorArgb As Integer = Color.Black.ToArgb()
    ''' <summary>
    ''' ApplyToPreset overwrites this with the row label colour.
    ''' </summary>
    Public Property TextColorArgb As Integer = Color.Black.ToArgb()
    Public Property RowLabelTextColorArgb As Integer = Color.Black.ToArgb()
    Public Property ColumnLabelTextColorArgb As Integer = Color.Black.ToArgb()
    Public Property HasSeparatedTextColors As Boolean = False

    ''' <summary>
    ''' Copies every property into a new preset; strings are reassigned rather than copied, which is
    ''' harmless because .NET strings are immutable.
    ''' </summary>
    Public Function ClonePreset() As OMRBubbleGridPreset
        ' A new list is built so the clone never shares the source list; null entries are dropped
        ' and a null source list yields an empty one, e.g. ranges {1-10, Nothing, 11-20} clone to
        ' {1-10, 11-20}.
        Dim clonedRanges As List(Of OMRBubblePresetQuestionRange) = New List(Of OMRBubblePresetQuestionRange)()
        If Me.QuestionRanges IsNot Nothing Then
            For Each rangeItem As OMRBubblePresetQuestionRange In Me.QuestionRanges
                If rangeItem IsNot Nothing Then
                    clonedRanges.Add(rangeItem.CloneRange())
                End If
            Next
        End If

        ' Any property added to the class must also be listed here, or clones silently fall back
        ' to its default value.
        Return New OMRBubbleGridPreset() With {
            .Name = Me.Name,
            .RowCount = Me.RowCount,
            .ScorePerQuestion = Me.ScorePerQuestion,
            .ColumnCount = Me.ColumnCount,
            .FlowDirection = Me.FlowDirection,
            .HorizontalDirection = Me.HorizontalDirection,
            .VerticalDirection = Me.VerticalDirection,
            .AnswerOrientation = Me.AnswerOrientation,
            .StyleScope = Me.StyleScope,
            .ShowRowLabels = Me.ShowRowLabels,
            .RowLabelNumberingType = Me.RowLabelNumberingType,
            .RowLabelCustomSequence = Me.RowLabelCustomSequence,
            .ShowColumnLabels = Me.ShowColumnLabels,
            .ColumnLabelNumberingType = Me.ColumnLabelNumberingType,
            .ColumnLabelStartValue = Me.ColumnLabelStartValue,
            .ColumnLabelCustomSequence = Me.ColumnLabelCustomSequence,
            .RowLabelPosition = Me.RowLabelPosition,
            .ColumnLabelPlacement = Me.ColumnLabelPlacement,
            .RowLabelSource = Me.RowLabelSource,
            .RowLabelStyle = Me.RowLabelStyle,
            .QuestionColumnCount = Me.QuestionColumnCount,
            .QuestionColumnGapMm = Me.QuestionColumnGapMm,
            .QuestionRanges = clonedRanges,
            .FrameStyle = Me.FrameStyle,
            .FrameColorArgb = Me.FrameColorArgb,
            .FrameWidthMm = Me.FrameWidthMm,
            .BubbleDiameterMm = Me.BubbleDiameterMm,
            .LabelFontFamily = Me.LabelFontFamily,
            .LabelFontSizePt = Me.LabelFontSizePt,
            .LabelBold = Me.LabelBold,
            .HorizontalBubbleGapMm = Me.HorizontalBubbleGapMm,
            .VerticalBubbleGapMm = Me.VerticalBubbleGapMm,
            .BorderWidthMm = Me.BorderWidthMm,
            .BubbleFillColorArgb = Me.BubbleFillColorArgb,
            .BubbleBorderColorArgb = Me.BubbleBorderColorArgb,
            .TextColorArgb = Me.TextColorArgb,
            .RowLabelTextColorArgb = Me.RowLabelTextColorArgb,
            .ColumnLabelTextColorArgb = Me.ColumnLabelTextColorArgb,
            .HasSeparatedTextColors = Me.HasSeparatedTextColors
        }
    End Function
End Class

''' <summary>
''' Subset of preset properties covering bubble size, spacing, colours and label font and placement,
''' used to carry a look from one preset to another.
''' </summary>
Friend NotInheritable Class OMRBubbleSharedStyle
    Public Property BubbleDiameterMm As Double = 4
    Public Property HorizontalBubbleGapMm As Double = 2.8
    Public Property VerticalBubbleGapMm As Double = 2.3
    ''' <summary>
    ''' Only reaches a preset when FromPreset received Nothing: that result carries 0.6 mm, not the
    ''' preset's 0.3 mm default.
    ''' </summary>
    Public Property BorderWidthMm As Double = 0.6
    Public Property BubbleFillColorArgb As Integer = Color.White.ToArgb()
    Public Property BubbleBorderColorArgb As Integer = Color.Black.ToArgb()
    Public Property LabelFontFamily As String = "Segoe UI"
    Public Property LabelFontSizePt As Double = 8.0R
    Public Property LabelBold As Boolean = False
    Public Property RowLabelTextColorArgb As Integer = Color.Black.ToArgb()
    Public Property ColumnLabelTextColorArgb As Integer = Color.Black.ToArgb()
    Public Property RowLabelPosition As OMRBubbleRowLabelPosition = OMRBubbleRowLabelPosition.Left
    Public Property ColumnLabelPlacement As OMRBubblePresetColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid

    ''' <summary>
    ''' Copies the thirteen style properties out of the preset; a null preset gives a style filled
    ''' with this class's own defaults instead of an error.
    ''' </summary>
    Public Shared Function FromPreset(preset As OMRBubbleGridPreset) As OMRBubbleSharedStyle
        Dim sharedStyle As OMRBubbleSharedStyle = New OMRBubbleSharedStyle()
        If preset Is Nothing Then
            Return sharedStyle
        End If

        sharedStyle.BubbleDiameterMm = preset.BubbleDiameterMm
        sharedStyle.HorizontalBubbleGapMm = preset.HorizontalBubbleGapMm
        sharedStyle.VerticalBubbleGapMm = preset.VerticalBubbleGapMm
        sharedStyle.BorderWidthMm = preset.BorderWidthMm
        sharedStyle.BubbleFillColorArgb = preset.BubbleFillColorArgb
        sharedStyle.BubbleBorderColorArgb = preset.BubbleBorderColorArgb
        sharedStyle.LabelFontFamily = preset.LabelFontFamily
        sharedStyle.LabelFontSizePt = preset.LabelFontSizePt
        sharedStyle.LabelBold = preset.LabelBold
        sharedStyle.RowLabelTextColorArgb = preset.RowLabelTextColorArgb
        sharedStyle.ColumnLabelTextColorArgb = preset.ColumnLabelTextColorArgb
        sharedStyle.RowLabelPosition = preset.RowLabelPosition
        sharedStyle.ColumnLabelPlacement = preset.ColumnLabelPlacement
        Return sharedStyle
    End Function

    ''' <summary>
    ''' Writes the same thirteen properties back; name, counts, numbering, flow, ranges and frame
    ''' stay as they were. A null preset is ignored.
    ''' </summary>
    Public Sub ApplyToPreset(preset As OMRBubbleGridPreset)
        If preset Is Nothing Then
            Return
        End If

        preset.BubbleDiameterMm = Me.BubbleDiameterMm
        preset.HorizontalBubbleGapMm = Me.HorizontalBubbleGapMm
        preset.VerticalBubbleGapMm = Me.VerticalBubbleGapMm
        preset.BorderWidthMm = Me.BorderWidthMm
        preset.BubbleFillColorArgb = Me.BubbleFillColorArgb
        preset.BubbleBorderColorArgb = Me.BubbleBorderColorArgb
        preset.LabelFontFamily = Me.LabelFontFamily
        preset.LabelFontSizePt = Me.LabelFontSizePt
        preset.LabelBold = Me.LabelBold
        preset.RowLabelTextColorArgb = Me.RowLabelTextColorArgb
        preset.ColumnLabelTextColorArgb = Me.ColumnLabelTextColorArgb
        preset.RowLabelPosition = Me.RowLabelPosition
        preset.ColumnLabelPlacement = Me.ColumnLabelPlacement
        ' The preset's single TextColorArgb has no counterpart in this class, so it takes the row
        ' label colour; e.g. a red row colour and a blue column colour leave TextColorArgb red.
        preset.TextColorArgb = Me.RowLabelTextColorArgb
        ' Set after every apply, even when both label colours are equal.
        preset.HasSeparatedTextColors = True
    End Sub
End Class

''' <summary>
''' The private constructor means only the shared method is used; no instances are created.
''' </summary>
Friend NotInheritable Class OMRBubblePresetPersistence
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes to a temporary file first, then swaps it into place, so a failure during the write
    ''' leaves an existing target file as it was.
    ''' </summary>
    Public Shared Sub WriteAllTextAtomic(filePath As String, textValue As String)
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("A file path is required.", NameOf(filePath))
        End If

        ' GetDirectoryName gives an empty string or Nothing for a bare file name or a root, in
        ' which case no directory is created; CreateDirectory does nothing when the folder already
        ' exists.
        Dim directoryPath As String = Path.GetDirectoryName(filePath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        ' The temp file sits beside the target, e.g. presets/std.json uses presets/std.json.tmp,
        ' keeping both on one volume; a temp file left from an earlier run is overwritten.
        Dim tempPath As String = filePath & ".tmp"
        Try
            ' Null text is written as an empty file.
            File.WriteAllText(tempPath, If(textValue, String.Empty))
            ' File.Replace needs an existing destination, hence the branch; passing Nothing as the
            ' backup path means no backup copy is kept.
            If File.Exists(filePath) Then File.Replace(tempPath, filePath, Nothing) Else File.Move(tempPath, filePath)
        Finally
            ' After success the temp file has already been moved or replaced away, so this only
            ' removes it when writing or swapping threw, and the exception still propagates.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        End Try
    End Sub
End Class
