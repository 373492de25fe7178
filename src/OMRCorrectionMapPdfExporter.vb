' Writes a one-page A4 PDF by hand, drawing a white background, the visible registration marks and
' the visible bubble-highlight ellipses of a layout. Save collects the distinct opacities in use
' and gives each an ExtGState object numbered from 5 upward. It then builds the content stream
' through BuildCorrectionMapContent and its Append helpers, and hands the numbered object bodies
' to WritePdfFile, which adds the cross-reference table. Layout values are millimetres from the
' page's top-left and are converted to PDF points from the bottom-left. The two Count functions
' use the drawing code's visibility and opacity tests, but not its size test.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Crée le PDF vectoriel "Carte de correction" au format A4.
''' </summary>
Public NotInheritable Class OMRCorrectionMapPdfExporter

  ''' <summary>
  ''' Every member is Shared, so the class is never instantiated.
  ''' </summary>
  Private Sub New()
  End Sub

  Private Const A4WidthMm As Double = 210.0R
  Private Const A4HeightMm As Double = 297.0R
  ''' <summary>
  ''' 72 points per inch over 25.4 mm per inch; 210 mm becomes 595.275591 points and 297 mm becomes
  ''' 841.889764 points.
  ''' </summary>
  Private Const PdfPointsPerMillimeter As Double = 72.0R / 25.4R
  ''' <summary>
  ''' Distance of each Bézier control point from its end point, as a fraction of the radius, so that
  ''' four cubic curves closely approximate a quarter ellipse each.
  ''' </summary>
  Private Const EllipseKappa As Double = 0.5522847498307936R
  ''' <summary>
  ''' A shape counts as a correction mark when its trimmed Id or Name starts with one of these
  ''' prefixes, ignoring case.
  ''' </summary>
  Private Const BubbleHighlightIdPrefix As String = "bubblehighlight_"
  Private Const BubbleHighlightNamePrefix As String = "BubbleHighlight_"

  ''' <summary>
  ''' Throws ArgumentException for a blank path and ArgumentNullException for a null layout, then
  ''' creates the target folder and overwrites any existing file.
  ''' </summary>
  Public Shared Sub Save(ByVal filePath As String, ByVal layout As OMRTemplateLayoutDefinition)
    If String.IsNullOrWhiteSpace(filePath) Then
      Throw New ArgumentException("The correction-map PDF output path is required.", NameOf(filePath))
    End If
    If layout Is Nothing Then
      Throw New ArgumentNullException(NameOf(layout))
    End If

    Dim FullPath As String = Path.GetFullPath(filePath)
    Dim DirectoryPath As String = Path.GetDirectoryName(FullPath)
    If Not String.IsNullOrWhiteSpace(DirectoryPath) Then
      Directory.CreateDirectory(DirectoryPath)
    End If

    ' Opacity 100 is always added because the background fill uses /GS100 even when no mark has
    ' full opacity.
    Dim UsedOpacities As SortedSet(Of Integer) = CollectUsedOpacities(layout)
    UsedOpacities.Add(100)
    Dim ExtGStateObjectNumberByOpacity As New Dictionary(Of Integer, Integer)
    ' Objects 1 to 4 are the catalog, page tree, page and content stream. The ExtGState objects
    ' follow in ascending opacity order. For example, the set {40, 100} gives GS40 = 5, GS100 = 6
    ' and Info = 7.
    Dim NextObjectNumber As Integer = 5
    For Each Opacity As Integer In UsedOpacities
      ExtGStateObjectNumberByOpacity(Opacity) = NextObjectNumber
      NextObjectNumber += 1
    Next

    ' The Info object is numbered last, so its number is also the object count and objects 1 to
    ' ObjectCount are all filled in below.
    Dim InfoObjectNumber As Integer = NextObjectNumber
    Dim ObjectCount As Integer = InfoObjectNumber
    ' The content refers to graphics states by name, such as /GS40, and these names must match the
    ' keys written into the resource dictionary.
    Dim Content As String = BuildCorrectionMapContent(layout, ExtGStateObjectNumberByOpacity)
    Dim PageWidthPoints As Double = MmToPdfPoints(A4WidthMm)
    Dim PageHeightPoints As Double = MmToPdfPoints(A4HeightMm)

    ' Gives entries such as "/GS40 5 0 R", one for each opacity in the dictionary.
    Dim Resources As New StringBuilder()
    Resources.Append("<< /ExtGState << ")
    For Each Entry As KeyValuePair(Of Integer, Integer) In ExtGStateObjectNumberByOpacity
      Resources.Append("/GS")
      Resources.Append(Entry.Key.ToString(CultureInfo.InvariantCulture))
      Resources.Append(" ")
      Resources.Append(Entry.Value.ToString(CultureInfo.InvariantCulture))
      Resources.Append(" 0 R ")
    Next
    Resources.Append(">> >>")

    Dim XrefObjects As New Dictionary(Of Integer, Byte())
    XrefObjects(1) = ToAsciiBytes("<< /Type /Catalog /Pages 2 0 R >>")
    XrefObjects(2) = ToAsciiBytes("<< /Type /Pages /Kids [3 0 R] /Count 1 >>")
    XrefObjects(3) = ToAsciiBytes("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & FormatPdfNumber(PageWidthPoints) & " " & FormatPdfNumber(PageHeightPoints) & "] /CropBox [0 0 " & FormatPdfNumber(PageWidthPoints) & " " & FormatPdfNumber(PageHeightPoints) & "] /Resources " & Resources.ToString() & " /Contents 4 0 R >>")
    Dim ContentBytes As Byte() = ToAsciiBytes(Content)
    ' /Length is the ASCII byte count of Content, which already ends with a line feed, so
    ' "endstream" starts on its own line.
    XrefObjects(4) = ToAsciiBytes("<< /Length " & ContentBytes.Length.ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf & Content & "endstream")
    For Each Entry As KeyValuePair(Of Integer, Integer) In ExtGStateObjectNumberByOpacity
      ' Converts a percentage to a 0 to 1 alpha value for both stroking (CA) and filling (ca); 40
      ' becomes 0.4.
      Dim AlphaValue As Double = Entry.Key / 100.0R
      XrefObjects(Entry.Value) = ToAsciiBytes("<< /Type /ExtGState /CA " & FormatPdfNumber(AlphaValue) & " /ca " & FormatPdfNumber(AlphaValue) & " >>")
    Next
    XrefObjects(InfoObjectNumber) = ToAsciiBytes("<< /Title (OMR Correction Map) /Creator (OMRSheetDesigner) /Producer (OMR Correction Map Vector Exporter) >>")
    WritePdfFile(FullPath, XrefObjects, ObjectCount, InfoObjectNumber)
  End Sub

  ''' <summary>
  ''' Returns 0 for a null layout or mark list. Marks with zero size are still counted, even though
  ''' AppendRegistrationMarks skips them.
  ''' </summary>
  Public Shared Function CountVisibleRegistrationMarks(ByVal layout As OMRTemplateLayoutDefinition) As Integer
    If layout Is Nothing OrElse layout.RegistrationMarks Is Nothing Then
      Return 0
    End If

    Dim Count As Integer = 0
    For Each Mark As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
      If Mark IsNot Nothing AndAlso Mark.IsVisible AndAlso ClampOpacity(Mark.Opacity) > 0 Then
        Count += 1
      End If
    Next
    Return Count
  End Function

  ''' <summary>
  ''' Counts shapes that are non-null, visible, have opacity above 0 and carry a highlight prefix.
  ''' Size is not checked here.
  ''' </summary>
  Public Shared Function CountVisiblePinkCorrections(ByVal layout As OMRTemplateLayoutDefinition) As Integer
    If layout Is Nothing OrElse layout.Shapes Is Nothing Then
      Return 0
    End If

    Dim Count As Integer = 0
    For Each ShapeItem As OMRShapeLayoutItem In layout.Shapes
      If ShapeItem IsNot Nothing AndAlso ShapeItem.IsVisible AndAlso ClampOpacity(ShapeItem.Opacity) > 0 AndAlso IsPinkCorrectionShape(ShapeItem) Then
        Count += 1
      End If
    Next
    Return Count
  End Function

  ''' <summary>
  ''' AppendLine uses the platform newline, so CRLF sequences are turned into LF. The Length written
  ''' in Save is taken from this returned string.
  ''' </summary>
  Private Shared Function BuildCorrectionMapContent(ByVal layout As OMRTemplateLayoutDefinition, ByVal extGStateObjectNumbers As Dictionary(Of Integer, Integer)) As String
    Dim Builder As New StringBuilder(8192)
    Dim PageWidthPoints As Double = MmToPdfPoints(A4WidthMm)
    Dim PageHeightPoints As Double = MmToPdfPoints(A4HeightMm)

    ' The page is first painted opaque white inside its own q/Q, so neither this fill colour nor
    ' this graphics state carries over to the marks.
    Builder.AppendLine("q")
    Builder.AppendLine("/GS100 gs")
    Builder.AppendLine("1 1 1 rg")
    Builder.Append("0 0 ")
    Builder.Append(FormatPdfNumber(PageWidthPoints))
    Builder.Append(" ")
    Builder.Append(FormatPdfNumber(PageHeightPoints))
    Builder.AppendLine(" re f")
    Builder.AppendLine("Q")

    ' Registration marks are drawn first, so highlight ellipses are painted over them where the
    ' two overlap.
    AppendRegistrationMarks(Builder, layout)
    AppendPinkCorrectionMarks(Builder, layout)
    Return Builder.ToString().Replace(vbCrLf, vbLf)
  End Function

  ''' <summary>
  ''' Each drawable mark gets its own q/Q block, which keeps its opacity and colour from affecting
  ''' the next mark.
  ''' </summary>
  Private Shared Sub AppendRegistrationMarks(ByVal builder As StringBuilder, ByVal layout As OMRTemplateLayoutDefinition)
    If layout.RegistrationMarks Is Nothing Then
      Return
    End If

    For Each Mark As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
      If Mark Is Nothing OrElse Not Mark.IsVisible Then
        Continue For
      End If

      Dim Opacity As Integer = ClampOpacity(Mark.Opacity)
      If Opacity <= 0 Then
        Continue For
      End If

      ' Negative sizes are clamped to 0 and then skipped along with zero sizes.
      Dim SizeMm As Double = Math.Max(0.0R, Mark.SizeMm)
      If SizeMm <= 0.0R Then
        Continue For
      End If

      ' An ArUco mark is a 6x6 grid of modules, each SizeMm / 6 wide, on a white square one module
      ' larger on every side. For SizeMm 12, a module is 2 mm and the white square is 16 mm,
      ' starting 2 mm above and to the left of LeftMm and TopMm. ColorArgb is not used here.
      If Mark.MarkType = OMRRegistrationMarkType.ArUco Then
        Dim ModuleSizeMm As Double = SizeMm / 6.0R
        Dim MarkPaddingMm As Double = ModuleSizeMm
        Dim MarkLeftMm As Double = Mark.LeftMm - MarkPaddingMm
        Dim MarkTopMm As Double = Mark.TopMm - MarkPaddingMm
        Dim MarkSizeMm As Double = SizeMm + MarkPaddingMm * 2.0R
        builder.AppendLine("q")
        builder.Append("/GS")
        builder.Append(Opacity.ToString(CultureInfo.InvariantCulture))
        builder.AppendLine(" gs")
        builder.AppendLine("1 1 1 rg")
        builder.Append(FormatPdfNumber(MmToPdfPoints(MarkLeftMm)))
        builder.Append(" ")
        builder.Append(FormatPdfNumber(A4TopToPdfBottomY(MarkTopMm, MarkSizeMm)))
        builder.Append(" ")
        builder.Append(FormatPdfNumber(MmToPdfPoints(MarkSizeMm)))
        builder.Append(" ")
        builder.Append(FormatPdfNumber(MmToPdfPoints(MarkSizeMm)))
        builder.AppendLine(" re f")
        builder.AppendLine("0 0 0 rg")
        ' Only modules for which OMRArucoMarkerSvg.IsBlackModule returns True are painted. Row
        ' moves down from TopMm and Column moves right from LeftMm. White modules are left showing
        ' the white square behind them.
        For Row As Integer = 0 To 5
          For Column As Integer = 0 To 5
            If OMRArucoMarkerSvg.IsBlackModule(Mark.ArucoMarkerId, Row, Column, Mark.ArucoDictionary) Then
              Dim ModuleLeftMm As Double = Mark.LeftMm + Column * ModuleSizeMm
              Dim ModuleTopMm As Double = Mark.TopMm + Row * ModuleSizeMm
              builder.Append(FormatPdfNumber(MmToPdfPoints(ModuleLeftMm)))
              builder.Append(" ")
              builder.Append(FormatPdfNumber(A4TopToPdfBottomY(ModuleTopMm, ModuleSizeMm)))
              builder.Append(" ")
              builder.Append(FormatPdfNumber(MmToPdfPoints(ModuleSizeMm)))
              builder.Append(" ")
              builder.Append(FormatPdfNumber(MmToPdfPoints(ModuleSizeMm)))
              builder.AppendLine(" re f")
            End If
          Next
        Next
        builder.AppendLine("Q")
        Continue For
      End If

      ' Any other mark type is drawn as a filled square SizeMm wide. Only the RGB part of
      ' ColorArgb is used, and transparency comes from Opacity through the graphics state.
      Dim PdfLeftPoints As Double = MmToPdfPoints(Mark.LeftMm)
      Dim PdfBottomPoints As Double = A4TopToPdfBottomY(Mark.TopMm, SizeMm)
      Dim WidthPoints As Double = MmToPdfPoints(SizeMm)
      Dim MarkColor As Color = Color.FromArgb(Mark.ColorArgb)
      builder.AppendLine("q")
      builder.Append("/GS")
      builder.Append(Opacity.ToString(CultureInfo.InvariantCulture))
      builder.AppendLine(" gs")
      AppendPdfFillColor(builder, MarkColor)
      builder.Append(FormatPdfNumber(PdfLeftPoints))
      builder.Append(" ")
      builder.Append(FormatPdfNumber(PdfBottomPoints))
      builder.Append(" ")
      builder.Append(FormatPdfNumber(WidthPoints))
      builder.Append(" ")
      builder.Append(FormatPdfNumber(WidthPoints))
      builder.AppendLine(" re f")
      builder.AppendLine("Q")
    Next
  End Sub

  ''' <summary>
  ''' Each highlight shape is drawn as an ellipse inscribed in its box. Items with zero width or
  ''' zero height are skipped.
  ''' </summary>
  Private Shared Sub AppendPinkCorrectionMarks(ByVal builder As StringBuilder, ByVal layout As OMRTemplateLayoutDefinition)
    If layout.Shapes Is Nothing Then
      Return
    End If

    For Each ShapeItem As OMRShapeLayoutItem In layout.Shapes
      If ShapeItem Is Nothing OrElse Not ShapeItem.IsVisible OrElse Not IsPinkCorrectionShape(ShapeItem) Then
        Continue For
      End If

      Dim Opacity As Integer = ClampOpacity(ShapeItem.Opacity)
      If Opacity <= 0 Then
        Continue For
      End If
      Dim WidthMm As Double = Math.Max(0.0R, ShapeItem.WidthMm)
      Dim HeightMm As Double = Math.Max(0.0R, ShapeItem.HeightMm)
      If WidthMm <= 0.0R OrElse HeightMm <= 0.0R Then
        Continue For
      End If
      Dim PdfLeftPoints As Double = MmToPdfPoints(ShapeItem.LeftMm)
      Dim PdfBottomPoints As Double = A4TopToPdfBottomY(ShapeItem.TopMm, HeightMm)
      Dim WidthPoints As Double = MmToPdfPoints(WidthMm)
      Dim HeightPoints As Double = MmToPdfPoints(HeightMm)

      builder.AppendLine("q")
      builder.Append("/GS")
      builder.Append(Opacity.ToString(CultureInfo.InvariantCulture))
      builder.AppendLine(" gs")
      ' The fill colour is set only when fill is enabled. The stroke colour and line width are set
      ' only when the border width is positive.
      If ShapeItem.FillEnabled Then
        AppendPdfFillColor(builder, Color.FromArgb(ShapeItem.FillColorArgb))
      End If
      Dim HasStroke As Boolean = ShapeItem.BorderWidthMm > 0.0R
      If HasStroke Then
        AppendPdfStrokeColor(builder, Color.FromArgb(ShapeItem.BorderColorArgb))
        builder.Append(FormatPdfNumber(MmToPdfPoints(ShapeItem.BorderWidthMm)))
        builder.AppendLine(" w")
      End If
      AppendEllipsePath(builder, PdfLeftPoints, PdfBottomPoints, WidthPoints, HeightPoints)
      ' Chooses the paint operator: B fills and strokes, f fills, S strokes, and n ends the path
      ' without painting it.
      If ShapeItem.FillEnabled AndAlso HasStroke Then
        builder.AppendLine("B")
      ElseIf ShapeItem.FillEnabled Then
        builder.AppendLine("f")
      ElseIf HasStroke Then
        builder.AppendLine("S")
      Else
        builder.AppendLine("n")
      End If
      builder.AppendLine("Q")
    Next
  End Sub

  ''' <summary>
  ''' Starts at the rightmost point and runs through top, left and bottom back to the start, then
  ''' closes the path. For a box at (0,0) sized 20 x 10, the centre is (10,5) and the path starts
  ''' with "20 5 m". The first curve's control points are (20, 7.761424) and (15.522847, 10), and it
  ''' ends at (10, 10).
  ''' </summary>
  Private Shared Sub AppendEllipsePath(ByVal builder As StringBuilder, ByVal leftPoints As Double, ByVal bottomPoints As Double, ByVal widthPoints As Double, ByVal heightPoints As Double)
    Dim RadiusX As Double = widthPoints / 2.0R
    Dim RadiusY As Double = heightPoints / 2.0R
    Dim CenterX As Double = leftPoints + RadiusX
    Dim CenterY As Double = bottomPoints + RadiusY
    Dim OffsetX As Double = RadiusX * EllipseKappa
    Dim OffsetY As Double = RadiusY * EllipseKappa

    builder.Append(FormatPdfNumber(CenterX + RadiusX))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(CenterY))
    builder.AppendLine(" m")

    AppendCubicCurve(builder, CenterX + RadiusX, CenterY + OffsetY, CenterX + OffsetX, CenterY + RadiusY, CenterX, CenterY + RadiusY)
    AppendCubicCurve(builder, CenterX - OffsetX, CenterY + RadiusY, CenterX - RadiusX, CenterY + OffsetY, CenterX - RadiusX, CenterY)
    AppendCubicCurve(builder, CenterX - RadiusX, CenterY - OffsetY, CenterX - OffsetX, CenterY - RadiusY, CenterX, CenterY - RadiusY)
    AppendCubicCurve(builder, CenterX + OffsetX, CenterY - RadiusY, CenterX + RadiusX, CenterY - OffsetY, CenterX + RadiusX, CenterY)
    builder.AppendLine("h")
  End Sub

  ''' <summary>
  ''' Emits "x1 y1 x2 y2 x3 y3 c": two control points and an end point, continuing from the current
  ''' point.
  ''' </summary>
  Private Shared Sub AppendCubicCurve(ByVal builder As StringBuilder,
                                      ByVal x1 As Double,
                                      ByVal y1 As Double,
                                      ByVal x2 As Double,
                                      ByVal y2 As Double,
                                      ByVal x3 As Double,
                                      ByVal y3 As Double)
    builder.Append(FormatPdfNumber(x1))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(y1))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(x2))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(y2))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(x3))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(y3))
    builder.AppendLine(" c")
  End Sub

  ''' <summary>
  ''' Scales each 0 to 255 channel to 0 to 1 for the DeviceRGB fill colour (rg); 128 becomes
  ''' 0.501961. Alpha is ignored.
  ''' </summary>
  Private Shared Sub AppendPdfFillColor(ByVal builder As StringBuilder, ByVal colorValue As Color)
    builder.Append(FormatPdfNumber(colorValue.R / 255.0R))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(colorValue.G / 255.0R))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(colorValue.B / 255.0R))
    builder.AppendLine(" rg")
  End Sub

  ''' <summary>
  ''' Same scaling as the fill colour, but sets the stroke colour with RG.
  ''' </summary>
  Private Shared Sub AppendPdfStrokeColor(ByVal builder As StringBuilder, ByVal colorValue As Color)
    builder.Append(FormatPdfNumber(colorValue.R / 255.0R))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(colorValue.G / 255.0R))
    builder.Append(" ")
    builder.Append(FormatPdfNumber(colorValue.B / 255.0R))
    builder.AppendLine(" RG")
  End Sub

  ''' <summary>
  ''' Null Id and Name are treated as empty and trimmed before matching. Because the comparison
  ''' ignores case, "BUBBLEHIGHLIGHT_3" also matches.
  ''' </summary>
  Private Shared Function IsPinkCorrectionShape(ByVal shape As OMRShapeLayoutItem) As Boolean
    If shape Is Nothing Then
      Return False
    End If

    Dim Id As String = (If(shape.Id, String.Empty)).Trim()
    Dim ShapeName As String = (If(shape.Name, String.Empty)).Trim()
    Return Id.StartsWith(BubbleHighlightIdPrefix, StringComparison.OrdinalIgnoreCase) OrElse
           ShapeName.StartsWith(BubbleHighlightNamePrefix, StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' Uses the same null, visibility, prefix and opacity tests as the drawing methods, which add
  ''' only a size test on top. As a result, every opacity that is drawn has a graphics state defined
  ''' for it.
  ''' </summary>
  Private Shared Function CollectUsedOpacities(ByVal layout As OMRTemplateLayoutDefinition) As SortedSet(Of Integer)
    Dim Result As New SortedSet(Of Integer)

    If layout.RegistrationMarks IsNot Nothing Then
      For Each Mark As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
        If Mark Is Nothing OrElse Not Mark.IsVisible Then
          Continue For
        End If
        Dim Opacity As Integer = ClampOpacity(Mark.Opacity)
        If Opacity > 0 Then
          Result.Add(Opacity)
        End If
      Next
    End If

    If layout.Shapes IsNot Nothing Then
      For Each ShapeItem As OMRShapeLayoutItem In layout.Shapes
        If ShapeItem Is Nothing OrElse Not ShapeItem.IsVisible OrElse Not IsPinkCorrectionShape(ShapeItem) Then
          Continue For
        End If
        Dim Opacity As Integer = ClampOpacity(ShapeItem.Opacity)
        If Opacity > 0 Then
          Result.Add(Opacity)
        End If
      Next
    End If

    Return Result
  End Function

  ''' <summary>
  ''' Keeps the value within 0 to 100; 150 becomes 100 and -5 becomes 0.
  ''' </summary>
  Private Shared Function ClampOpacity(ByVal value As Integer) As Integer
    Return Math.Max(0, Math.Min(100, value))
  End Function

  ''' <summary>
  ''' Flips a top-based edge to PDF's bottom-left origin. A top of 10 mm with a height of 5 mm gives
  ''' a bottom of 282 mm, or 799.370079 points.
  ''' </summary>
  Private Shared Function A4TopToPdfBottomY(ByVal topMm As Double, ByVal heightMm As Double) As Double
    Return MmToPdfPoints(A4HeightMm - (topMm + heightMm))
  End Function

  Private Shared Function MmToPdfPoints(ByVal valueMm As Double) As Double
    Return valueMm * PdfPointsPerMillimeter
  End Function

  ''' <summary>
  ''' Writes up to six decimals with no trailing zeros and always uses "." as the separator, so 1.0
  ''' gives "1" and 0.5 gives "0.5".
  ''' </summary>
  Private Shared Function FormatPdfNumber(ByVal value As Double) As String
    Return value.ToString("0.######", CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' Nothing becomes an empty byte array.
  ''' </summary>
  Private Shared Function ToAsciiBytes(ByVal value As String) As Byte()
    Return Encoding.ASCII.GetBytes(If(value, String.Empty))
  End Function

  ''' <summary>
  ''' Every number from 1 to objectCount must be a key in objects, or the dictionary lookup throws.
  ''' Objects are written in number order.
  ''' </summary>
  Private Shared Sub WritePdfFile(ByVal filePath As String,
                                  ByVal objects As Dictionary(Of Integer, Byte()),
                                  ByVal objectCount As Integer,
                                  ByVal infoObjectNumber As Integer)
    Using Stream As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
      WriteAscii(Stream, "%PDF-1.4" & vbLf)
      WriteAscii(Stream, "%OMR-CORRECTION-MAP" & vbLf)

      ' The array is sized objectCount + 1 so that the index equals the object number. Slot 0
      ' stays unused because object 0 is the free entry.
      Dim Offsets(objectCount) As Long
      For ObjectNumber As Integer = 1 To objectCount
        ' Position gives a byte offset because everything is written as single-byte ASCII.
        Offsets(ObjectNumber) = Stream.Position
        WriteAscii(Stream, ObjectNumber.ToString(CultureInfo.InvariantCulture) & " 0 obj" & vbLf)
        Dim ObjectBytes As Byte() = objects(ObjectNumber)
        Stream.Write(ObjectBytes, 0, ObjectBytes.Length)
        WriteAscii(Stream, vbLf & "endobj" & vbLf)
      Next

      Dim XrefPosition As Long = Stream.Position
      WriteAscii(Stream, "xref" & vbLf)
      WriteAscii(Stream, "0 " & (objectCount + 1).ToString(CultureInfo.InvariantCulture) & vbLf)
      ' Each xref entry, including its trailing space and line feed, is exactly 20 bytes. Object 0
      ' is the head of the free list with generation 65535.
      WriteAscii(Stream, "0000000000 65535 f " & vbLf)
      For ObjectNumber As Integer = 1 To objectCount
        WriteAscii(Stream, Offsets(ObjectNumber).ToString("0000000000", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
      Next

      WriteAscii(Stream, "trailer" & vbLf)
      ' /Size counts object 0 as well, so it is one more than objectCount.
      WriteAscii(Stream, "<< /Size " & (objectCount + 1).ToString(CultureInfo.InvariantCulture) & " /Root 1 0 R /Info " & infoObjectNumber.ToString(CultureInfo.InvariantCulture) & " 0 R >>" & vbLf)
      WriteAscii(Stream, "startxref" & vbLf)
      ' startxref points to the byte where the "xref" keyword begins.
      WriteAscii(Stream, XrefPosition.ToString(CultureInfo.InvariantCulture) & vbLf)
      WriteAscii(Stream, "%%EOF" & vbLf)
    End Using
  End Sub

  Private Shared Sub WriteAscii(ByVal stream As Stream, ByVal value As String)
    Dim Bytes As Byte() = ToAsciiBytes(value)
    stream.Write(Bytes, 0, Bytes.Length)
  End Sub

End Class
