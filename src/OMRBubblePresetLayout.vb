''' <summary>
''' Turns a preset's question columns into a consistent list of numbered ranges, and derives row
''' counts and row labels from that list. GetNormalizedRanges is the core: it takes up to
''' QuestionColumnCount stored ranges and pads any missing columns by continuing the numbering.
''' Validation, the row counts and range-based labels all work on its result rather than on the
''' preset's raw list, so they agree even when the stored ranges are too few, too many or contain
''' nulls. NormalizeRangesOnPreset writes that result back to the preset, and the label builders
''' turn either the ranges or a custom text sequence into styled strings.
''' </summary>
Friend NotInheritable Class OMRBubblePresetLayout
    ''' <summary>
    ''' Caps the number of question columns; it is also the length of a padded column when no other
    ''' length can be derived.
    ''' </summary>
    Public Const MaximumQuestionColumns As Integer = 10
    Public Const MaximumLogicalQuestions As Integer = 1000
    Public Const MinimumFrameWidthMm As Double = 0.1R
    Public Const MaximumFrameWidthMm As Double = 2.0R

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The count is inclusive, so 5 to 8 gives 4. A null or reversed range counts as 0.
    ''' </summary>
    Public Shared Function GetRangeLength(rangeItem As OMRBubblePresetQuestionRange) As Integer
        If rangeItem Is Nothing OrElse rangeItem.EndNumber < rangeItem.StartNumber Then
            Return 0
        End If

        Return rangeItem.EndNumber - rangeItem.StartNumber + 1
    End Function

    Public Shared Function GetNormalizedRanges(preset As OMRBubbleGridPreset) As List(Of OMRBubblePresetQuestionRange)
        Dim ranges As New List(Of OMRBubblePresetQuestionRange)

        If preset Is Nothing Then
            ranges.Add(New OMRBubblePresetQuestionRange)
            Return ranges
        End If

        ' The column count is clamped to 1..10, so the result holds between one and ten ranges.
        Dim targetColumnCount = Math.Max(1, Math.Min(MaximumQuestionColumns, preset.QuestionColumnCount))

        If preset.QuestionRanges IsNot Nothing Then
            For Each rangeItem In preset.QuestionRanges
                If rangeItem Is Nothing Then
                    Continue For
                End If

                ' Stored ranges beyond the column count are dropped; null entries are skipped and
                ' do not count toward the limit.
                If ranges.Count >= targetColumnCount Then
                    Exit For
                End If

                ' The list holds the results of CloneRange, not the preset's own range items.
                ranges.Add(rangeItem.CloneRange())
            Next
        End If

        ' Padding length is the last kept range's length if that is positive. When no range was
        ' kept, the stored RowCount is split across the columns and rounded up; otherwise the
        ' length is 10. Example: no ranges, RowCount 25 and three columns give ceil(25/3) = 9.
        Dim referenceLength = MaximumQuestionColumns
        If ranges.Count > 0 Then
            Dim lastLength = GetRangeLength(ranges(ranges.Count - 1))
            If lastLength > 0 Then
                referenceLength = lastLength
            End If
        ElseIf preset.RowCount > 0 Then
            referenceLength = Math.Max(1, CInt(Math.Ceiling(CDbl(preset.RowCount) / CDbl(targetColumnCount))))
        End If

        referenceLength = Math.Max(1, referenceLength)

        ' Each added range continues after the previous end. One range 1–10 with three columns
        ' gives 1–10, 11–20, 21–30; the length 9 above with no ranges gives 1–9, 10–18, 19–27.
        While ranges.Count < targetColumnCount
            Dim nextStart = 1
            If ranges.Count > 0 Then
                nextStart = ranges(ranges.Count - 1).EndNumber + 1
            End If

            ranges.Add(New OMRBubblePresetQuestionRange With {
                .StartNumber = nextStart,
                .EndNumber = nextStart + referenceLength - 1
            })
        End While

        Return ranges
    End Function

    Public Shared Sub NormalizeRangesOnPreset(preset As OMRBubbleGridPreset)
        If preset Is Nothing Then
            Return
        End If

        ' The clamped column count is written back before the ranges are built, so the stored
        ' count and the range list match.
        preset.QuestionColumnCount = Math.Max(1, Math.Min(MaximumQuestionColumns, preset.QuestionColumnCount))
        preset.QuestionRanges = GetNormalizedRanges(preset)
        ' The column gap is limited to 0..30 mm, and the frame width to the frame constants above.
        preset.QuestionColumnGapMm = Math.Max(0.0R, Math.Min(30.0R, preset.QuestionColumnGapMm))
        preset.FrameWidthMm = Math.Max(MinimumFrameWidthMm, Math.Min(MaximumFrameWidthMm, preset.FrameWidthMm))
    End Sub

    ''' <summary>
    ''' Checks the normalized ranges, not the stored list, so padded columns are checked too.
    ''' Returns False with a message at the first failure: a negative start or reversed range,
    ''' columns of different lengths (1–10 beside 11–19 fails, 10 against 9), or a total outside
    ''' 1..1000.
    ''' </summary>
    Public Shared Function ValidateRanges(preset As OMRBubbleGridPreset, ByRef validationMessage As String) As Boolean
        validationMessage = String.Empty

        If preset Is Nothing Then
            validationMessage = "The bubble preset is unavailable."
            Return False
        End If

        Dim ranges = GetNormalizedRanges(preset)
        Dim referenceLength As Integer = -1
        Dim totalRows As Integer = 0

        For index = 0 To ranges.Count - 1
            Dim rangeItem = ranges(index)
            If rangeItem.StartNumber < 0 OrElse rangeItem.EndNumber < rangeItem.StartNumber Then
                validationMessage = $"Column {index + 1} must have valid start and end question numbers."
                Return False
            End If

            Dim rangeLength = GetRangeLength(rangeItem)
            If rangeLength < 1 Then
                validationMessage = $"Column {index + 1} must contain at least one question."
                Return False
            End If

            If referenceLength < 0 Then
                referenceLength = rangeLength
            ElseIf rangeLength <> referenceLength Then
                validationMessage = "Each column must have the same number of questions in this multi-column layout."
                Return False
            End If

            totalRows += rangeLength
        Next

        If totalRows < 1 OrElse totalRows > MaximumLogicalQuestions Then
            validationMessage = $"The bubble grid must contain between 1 and {MaximumLogicalQuestions} questions."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the first column's length; ValidateRanges is what requires all columns to share that
    ''' length.
    ''' </summary>
    Public Shared Function GetRowsPerQuestionColumn(preset As OMRBubbleGridPreset) As Integer
        Dim ranges = GetNormalizedRanges(preset)
        If ranges.Count = 0 Then
            Return 1
        End If

        Return Math.Max(1, GetRangeLength(ranges(0)))
    End Function

    ''' <summary>
    ''' Sums every column's length, with a minimum of 1; NormalizePresets stores this sum as
    ''' RowCount.
    ''' </summary>
    Public Shared Function GetTotalQuestionRows(preset As OMRBubbleGridPreset) As Integer
        Dim totalRows As Integer = 0
        For Each rangeItem In GetNormalizedRanges(preset)
            totalRows += Math.Max(0, GetRangeLength(rangeItem))
        Next

        Return Math.Max(1, totalRows)
    End Function

    ''' <summary>
    ''' Produces one label per question. When the source is QuestionRanges, each number in each
    ''' range is written in invariant culture; otherwise the custom text is split. Example: ranges
    ''' 1–3 with the NumberDot style give "1.", "2.", "3.". An empty result becomes a single empty
    ''' string, so callers get at least one entry.
    ''' </summary>
    Public Shared Function BuildRowLabelSequence(preset As OMRBubbleGridPreset) As List(Of String)
        Dim labels As New List(Of String)

        If preset Is Nothing Then
            labels.Add("1")
            Return labels
        End If

        If preset.RowLabelSource = OMRBubblePresetRowLabelSource.QuestionRanges Then
            For Each rangeItem In GetNormalizedRanges(preset)
                If rangeItem Is Nothing OrElse rangeItem.EndNumber < rangeItem.StartNumber Then
                    Continue For
                End If

                For questionNumber = rangeItem.StartNumber To rangeItem.EndNumber
                    labels.Add(questionNumber.ToString(System.Globalization.CultureInfo.InvariantCulture))
                Next
            Next
        Else
            labels.AddRange(SplitCustomLabels(preset.RowLabelCustomSequence))
        End If

        Dim styledLabels As New List(Of String)
        ' Style None turns each label into an empty string but keeps the count.
        For Each label In labels
            styledLabels.Add(ApplyRowLabelStyle(label, preset.RowLabelStyle))
        Next

        If styledLabels.Count = 0 Then
            styledLabels.Add(String.Empty)
        End If

        Return styledLabels
    End Function

    Public Shared Function BuildRowLabelCustomSequence(preset As OMRBubbleGridPreset) As String
        Return String.Join(",", BuildRowLabelSequence(preset))
    End Function

    ''' <summary>
    ''' The value is trimmed first, so " 4 " with Parentheses gives "(4)". A style not listed
    ''' returns the trimmed value unchanged.
    ''' </summary>
    Public Shared Function ApplyRowLabelStyle(value As String, style As OMRBubblePresetRowLabelStyle) As String
        Dim baseValue = If(value, String.Empty).Trim()
        Select Case style
            Case OMRBubblePresetRowLabelStyle.Parentheses
                Return $"({baseValue})"
            Case OMRBubblePresetRowLabelStyle.Brackets
                Return $"[{baseValue}]"
            Case OMRBubblePresetRowLabelStyle.NumberDot
                Return $"{baseValue}."
            Case OMRBubblePresetRowLabelStyle.None
                Return String.Empty
            Case Else
                Return baseValue
        End Select
    End Function

    ''' <summary>
    ''' Comma, semicolon and pipe all separate labels, and blank or whitespace-only parts are
    ''' dropped, so "A; B,,| C" gives A, B, C.
    ''' </summary>
    Private Shared Function SplitCustomLabels(customSequence As String) As List(Of String)
        Dim labels As New List(Of String)

        For Each rawPart In If(customSequence, String.Empty).Split(",;|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim part = rawPart.Trim()
            If part.Length > 0 Then
                labels.Add(part)
            End If
        Next

        Return labels
    End Function
End Class
