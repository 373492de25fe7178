' Holds page-border and margin settings in millimetres and derives the border line widths and the
' content-area insets from them. The property setters accept any value. CopyFrom,
' NormalizeForSafeA4 and the inset getters raise the border distance and each margin to at least
' 15 mm and replace non-finite values. GetLineWidthsMm turns Style into a list of widths, which
' the required-inset calculation sums with the distance, the gaps and the padding.
' GetContentInsetSidesMm then takes the larger of that total and each side's margin.
Imports System.Drawing

Public NotInheritable Class QuestionPaperPageBorderSettings
    Public Const MinimumSafeWritingMarginMm As Double = 15.0R
    Public Const MinimumSafePageBorderDistanceMm As Double = 15.0R
    Public Const DefaultEditorInsetMm As Double = 15.0R
    Public Const DefaultBottomEditorInsetMm As Double = 15.0R
    ''' <summary>
    ''' A 20 mm bottom margin, combined with 15 mm on the other three sides, is the pattern
    ''' NormalizeForSafeA4 can migrate to 15 mm.
    ''' </summary>
    Public Const LegacyBottomEditorInsetMm As Double = 20.0R
    ''' <summary>
    ''' Thick lines are three times the thin width, e.g. 0.5 mm thin gives 1.5 mm thick.
    ''' </summary>
    Public Const ThickLineMultiplier As Double = 3.0R

    Public Property Style As QuestionPaperPageBorderStyle = QuestionPaperPageBorderStyle.None
    ''' <summary>
    ''' Stored as an ARGB integer; BorderColor rebuilds the Color from it.
    ''' </summary>
    Public Property ColorArgb As Integer = Color.Black.ToArgb()
    Public Property LineThicknessMm As Double = 0.5R
    ''' <summary>
    ''' Applied only between adjacent lines of multi-line styles, never before the first line.
    ''' </summary>
    Public Property BorderGapMm As Double = 1.2R
    Public Property DistanceFromPageEdgeMm As Double = 15.0R
    ''' <summary>
    ''' Added once, inside the innermost border line, when the required content inset is computed.
    ''' </summary>
    Public Property ContentPaddingMm As Double = 4.0R
    ' Writable margins for the safe writing area. The border always stays inside this area.
    Public Property TopMarginMm As Double = DefaultEditorInsetMm
    Public Property RightMarginMm As Double = DefaultEditorInsetMm
    Public Property BottomMarginMm As Double = DefaultBottomEditorInsetMm
    Public Property LeftMarginMm As Double = DefaultEditorInsetMm

    Public ReadOnly Property BorderColor As Color
        Get
            Return Color.FromArgb(ColorArgb)
        End Get
    End Property

    Public ReadOnly Property IsVisible As Boolean
        Get
            Return Style <> QuestionPaperPageBorderStyle.None
        End Get
    End Property

    ''' <summary>
    ''' Copies every value verbatim, unlike CopyFrom, which clamps the distance and margins.
    ''' </summary>
    Public Function CloneSettings() As QuestionPaperPageBorderSettings
        Return New QuestionPaperPageBorderSettings With {
            .Style = Style,
            .ColorArgb = ColorArgb,
            .LineThicknessMm = LineThicknessMm,
            .BorderGapMm = BorderGapMm,
            .DistanceFromPageEdgeMm = DistanceFromPageEdgeMm,
            .ContentPaddingMm = ContentPaddingMm,
            .TopMarginMm = TopMarginMm,
            .RightMarginMm = RightMarginMm,
            .BottomMarginMm = BottomMarginMm,
            .LeftMarginMm = LeftMarginMm
        }
    End Function

    ''' <summary>
    ''' A Nothing source leaves this instance unchanged. Style, color, thickness, gap and padding
    ''' are copied as they are.
    ''' </summary>
    Public Sub CopyFrom(source As QuestionPaperPageBorderSettings)
        If source Is Nothing Then Return

        Style = source.Style
        ColorArgb = source.ColorArgb
        LineThicknessMm = source.LineThicknessMm
        BorderGapMm = source.BorderGapMm
        DistanceFromPageEdgeMm = SafePageBorderDistance(source.DistanceFromPageEdgeMm)
        ContentPaddingMm = source.ContentPaddingMm
        TopMarginMm = SafeWritingMargin(source.TopMarginMm)
        RightMarginMm = SafeWritingMargin(source.RightMarginMm)
        BottomMarginMm = SafeWritingMargin(source.BottomMarginMm)
        LeftMarginMm = SafeWritingMargin(source.LeftMarginMm)
    End Sub

    Public Sub NormalizeForSafeA4(Optional migrateLegacyDefaultPattern As Boolean = False)
        ' Migration runs before clamping so the pattern is checked on raw values. With top at 10
        ' and bottom at 20, clamping first would raise top to 15 and make it match.
        If migrateLegacyDefaultPattern AndAlso IsLegacyDefaultMarginPattern() Then
            BottomMarginMm = MinimumSafeWritingMarginMm
        End If

        DistanceFromPageEdgeMm = SafePageBorderDistance(DistanceFromPageEdgeMm)
        TopMarginMm = SafeWritingMargin(TopMarginMm)
        RightMarginMm = SafeWritingMargin(RightMarginMm)
        BottomMarginMm = SafeWritingMargin(BottomMarginMm)
        LeftMarginMm = SafeWritingMargin(LeftMarginMm)
    End Sub

    ''' <summary>
    ''' Compares within 0.0001 mm rather than exactly, so tiny floating-point differences still
    ''' count as a match.
    ''' </summary>
    Private Function IsLegacyDefaultMarginPattern() As Boolean
        Return Math.Abs(TopMarginMm - MinimumSafeWritingMarginMm) <= 0.0001R AndAlso
               Math.Abs(RightMarginMm - MinimumSafeWritingMarginMm) <= 0.0001R AndAlso
               Math.Abs(LeftMarginMm - MinimumSafeWritingMarginMm) <= 0.0001R AndAlso
               Math.Abs(BottomMarginMm - LegacyBottomEditorInsetMm) <= 0.0001R
    End Function

    Private Shared Function SafeWritingMargin(value As Double) As Double
        ' Math.Max would pass NaN and positive infinity through unchanged, so non-finite values
        ' are replaced explicitly.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return MinimumSafeWritingMarginMm
        Return Math.Max(MinimumSafeWritingMarginMm, value)
    End Function

    Private Shared Function SafePageBorderDistance(value As Double) As Double
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return MinimumSafePageBorderDistanceMm
        Return Math.Max(MinimumSafePageBorderDistanceMm, value)
    End Function

    Public Function GetSafePageBorderDistanceMm() As Double
        Return SafePageBorderDistance(DistanceFromPageEdgeMm)
    End Function

    Public Function GetLineWidthsMm() As IReadOnlyList(Of Double)
        ' A 0.05 mm floor keeps a zero or negative thickness from producing an invisible line.
        Dim safeLineThickness = Math.Max(0.05R, LineThicknessMm)
        Dim thickLineThickness = safeLineThickness * ThickLineMultiplier

        Select Case Style
            Case QuestionPaperPageBorderStyle.None
                Return Array.Empty(Of Double)()
            Case QuestionPaperPageBorderStyle.SingleLine,
                 QuestionPaperPageBorderStyle.Dotted,
                 QuestionPaperPageBorderStyle.Dashed
                Return New Double() {safeLineThickness}
            Case QuestionPaperPageBorderStyle.DoubleLine
                Return New Double() {safeLineThickness, safeLineThickness}
            Case QuestionPaperPageBorderStyle.TripleLine
                Return New Double() {safeLineThickness, safeLineThickness, safeLineThickness}
            Case QuestionPaperPageBorderStyle.ThinThick
                Return New Double() {safeLineThickness, thickLineThickness}
            Case QuestionPaperPageBorderStyle.ThickThin
                Return New Double() {thickLineThickness, safeLineThickness}
            Case QuestionPaperPageBorderStyle.ThinThickThin
                Return New Double() {safeLineThickness, thickLineThickness, safeLineThickness}
            Case QuestionPaperPageBorderStyle.ThickThinThick
                Return New Double() {thickLineThickness, safeLineThickness, thickLineThickness}
            ' Undefined enum values draw no border, the same as None.
            Case Else
                Return Array.Empty(Of Double)()
        End Select
    End Function

    ''' <summary>
    ''' Measures from the page edge to where content may begin. Example: DoubleLine, 0.5 mm lines,
    ''' 1.2 mm gap, 15 mm distance and 4 mm padding give 15 + 1.0 + 1.2 + 4 = 21.2 mm. A hidden
    ''' border needs only the minimum writing margin.
    ''' </summary>
    Private Function GetRequiredContentInsetMm() As Double
        If Not IsVisible Then Return MinimumSafeWritingMarginMm

        Dim lineWidths = GetLineWidthsMm()
        Dim totalLineWidthMm As Double = 0.0R
        For Each lineWidth As Double In lineWidths
            totalLineWidthMm += Math.Max(0.0R, lineWidth)
        Next

        ' There is one gap fewer than there are lines; Math.Max keeps an empty list at zero gaps.
        Dim totalGapWidthMm As Double = Math.Max(0, lineWidths.Count - 1) * Math.Max(0.0R, BorderGapMm)
        Return GetSafePageBorderDistanceMm() +
               totalLineWidthMm +
               totalGapWidthMm +
               Math.Max(0.0R, ContentPaddingMm)
    End Function

    ''' <summary>
    ''' Order is top, right, bottom, left, which the preview relies on. With the 21.2 mm example and
    ''' 15 mm margins, every side becomes 21.2 mm; a 30 mm top margin would stay 30.
    ''' </summary>
    Public Function GetContentInsetSidesMm() As IReadOnlyList(Of Double)
        Dim requiredInset = GetRequiredContentInsetMm()

        Return New Double() {
            Math.Max(requiredInset, SafeWritingMargin(TopMarginMm)),
            Math.Max(requiredInset, SafeWritingMargin(RightMarginMm)),
            Math.Max(requiredInset, SafeWritingMargin(BottomMarginMm)),
            Math.Max(requiredInset, SafeWritingMargin(LeftMarginMm))
        }
    End Function

    ''' <summary>
    ''' Returns the widest of the four sides, which is at least 15 mm because each side is clamped.
    ''' </summary>
    Public Function GetContentInsetMm() As Double
        Dim maxInset As Double = 0.0R
        For Each inset As Double In GetContentInsetSidesMm()
            maxInset = Math.Max(maxInset, inset)
        Next
        Return maxInset
    End Function
End Class
