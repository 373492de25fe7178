''' <summary>
''' Clamps bubble sizes and works out how large column labels may be drawn inside a bubble. The
''' inside-font methods build the label text for each answer column with GetPresetColumnLabelText.
''' They pass those strings, together with the clamped border width and bubble diameter, to
''' OMRBubbleTextSizing for measuring. GetPresetColumnLabelText maps a column index to a letter,
''' digit, number or custom label, and wraps around through PositiveModuloForPreset.
''' </summary>
Friend NotInheritable Class OMRBubblePresetSizing
    Public Const MinimumBubbleDiameterMm As Double = 4.0R
    Public Const MaximumBubbleDiameterMm As Double = 15.0R
    Public Const MinimumBorderWidthMm As Double = 0.6R
    Public Const MaximumBorderWidthMm As Double = 1.6R
    Public Const MinimumLabelFontSizePt As Double = 4.0R
    Public Const MaximumLabelFontSizePt As Double = 18.0R

    Private Sub New()
    End Sub

    Public Shared Function ClampBubbleDiameterMm(value As Double) As Double
        Return Math.Max(MinimumBubbleDiameterMm, Math.Min(MaximumBubbleDiameterMm, value))
    End Function

    ''' <summary>
    ''' The bounds come from OMRBubbleTextSizing, not from the label font constants above.
    ''' </summary>
    Public Shared Function ClampLabelFontSizePt(value As Double) As Double
        Return OMRBubbleTextSizing.ClampEditableFontSizePt(value)
    End Function

    Public Shared Function ClampBorderWidthMm(value As Double) As Double
        Return Math.Max(MinimumBorderWidthMm, Math.Min(MaximumBorderWidthMm, value))
    End Function

    ''' <summary>
    ''' Passes the clamped border width and diameter, so an out-of-range stored value does not
    ''' distort the measurement. A null preset gives 6 pt.
    ''' </summary>
    Public Shared Function CalculateInsideLabelFontSizePt(preset As OMRBubbleGridPreset) As Double
        If preset Is Nothing Then
            Return 6.0R
        End If

        Dim labelValues = BuildColumnLabelMeasurementValues(preset)
        Return OMRBubbleTextSizing.GetSafeInsideFontSizePt(
            preset.LabelFontSizePt,
            labelValues,
            preset.LabelFontFamily,
            preset.LabelBold,
            ClampBorderWidthMm(preset.BorderWidthMm),
            ClampBubbleDiameterMm(preset.BubbleDiameterMm))
    End Function

    Public Shared Function CalculateMaximumInsideLabelFontSizePt(preset As OMRBubbleGridPreset) As Double
        If preset Is Nothing Then
            Return MinimumLabelFontSizePt
        End If

        Return OMRBubbleTextSizing.CalculateMaximumSafeInsideFontSizePt(
            BuildColumnLabelMeasurementValues(preset),
            preset.LabelFontFamily,
            preset.LabelBold,
            ClampBorderWidthMm(preset.BorderWidthMm),
            ClampBubbleDiameterMm(preset.BubbleDiameterMm))
    End Function

    ''' <summary>
    ''' Builds one label per answer column, and at least one label even when ColumnCount is zero or
    ''' negative.
    ''' </summary>
    Private Shared Function BuildColumnLabelMeasurementValues(preset As OMRBubbleGridPreset) As String()
        If preset Is Nothing Then
            Return New String() {"A"}
        End If

        Dim values As New List(Of String)
        For logicalIndex = 0 To Math.Max(1, preset.ColumnCount) - 1
            values.Add(GetPresetColumnLabelText(preset, logicalIndex))
        Next

        If values.Count = 0 Then
            values.Add("A")
        End If

        Return values.ToArray()
    End Function

    ''' <summary>
    ''' With InsideBubble placement, ColumnLabelStartValue is ignored; other placements shift the
    ''' label by it. Letter and custom modes treat a start of 1 as the first item, while the numeric
    ''' and digit modes add the start directly. Examples: UppercaseAtoZ with start 3 and index 1
    ''' gives offset 3, "D", and offset 27 wraps to "B"; NumericOneToN with start 1 and index 4
    ''' gives "5".
    ''' </summary>
    Public Shared Function GetPresetColumnLabelText(preset As OMRBubbleGridPreset, logicalIndex As Integer) As String
        If preset Is Nothing Then
            Return "?"
        End If

        ' A negative index is treated as 0.
        Dim safeIndex = Math.Max(0, logicalIndex)
        Select Case preset.ColumnLabelNumberingType
            Case OMRBubbleNumberingType.NumericOneToN
                Return (preset.ColumnLabelStartValue + safeIndex).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Case OMRBubbleNumberingType.UppercaseAtoZ
                Dim letterOffset = If(preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble, safeIndex, preset.ColumnLabelStartValue - 1 + safeIndex)
                Return ChrW(65 + PositiveModuloForPreset(letterOffset, 26)).ToString()
            Case OMRBubbleNumberingType.LowercaseAtoZ
                Dim letterOffset = If(preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble, safeIndex, preset.ColumnLabelStartValue - 1 + safeIndex)
                Return ChrW(97 + PositiveModuloForPreset(letterOffset, 26)).ToString()
            Case OMRBubbleNumberingType.ArabicIndicZeroToNine
                Dim numberOffset = If(preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble, safeIndex, preset.ColumnLabelStartValue + safeIndex)
                ' Picks one of ten consecutive characters starting at &H660.
                Return ChrW(&H660 + PositiveModuloForPreset(numberOffset, 10)).ToString()
            Case OMRBubbleNumberingType.Custom
                Dim configuredParts = SplitLabelsForMeasurement(preset.ColumnLabelCustomSequence)
                If configuredParts.Length = 0 Then
                    Return "?"
                End If

                ' Custom labels cycle: with parts A,B,C and start 1, index 4 gives offset 4, which
                ' wraps to B.
                Dim customOffset = If(preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble, safeIndex, preset.ColumnLabelStartValue - 1 + safeIndex)
                Return configuredParts(PositiveModuloForPreset(customOffset, configuredParts.Length))
            Case Else
                ' Any other numbering type gives a single digit from 0 to 9.
                Dim numberOffset = If(preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble, safeIndex, preset.ColumnLabelStartValue + safeIndex)
                Return PositiveModuloForPreset(numberOffset, 10).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' VB Mod keeps the sign of the dividend, so -2 Mod 26 is -2; adding the modulus gives 24,
    ''' which is letter Y. A modulus of zero or less returns 0.
    ''' </summary>
    Private Shared Function PositiveModuloForPreset(value As Integer, modulus As Integer) As Integer
        If modulus <= 0 Then
            Return 0
        End If

        Dim result As Integer = value Mod modulus
        If result < 0 Then
            result += modulus
        End If

        Return result
    End Function

    ''' <summary>
    ''' Uses the same separators and trimming as the custom row label splitting, and returns an
    ''' array.
    ''' </summary>
    Private Shared Function SplitLabelsForMeasurement(customSequence As String) As String()
        Dim parts = If(customSequence, String.Empty).Split(",;|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim labels As New List(Of String)

        For Each rawPart In parts
            Dim part = rawPart.Trim()
            If part.Length > 0 Then
                labels.Add(part)
            End If
        Next

        Return labels.ToArray()
    End Function
End Class
