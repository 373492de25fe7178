' Plain record of one page's saved layout: size, background, border settings and writing margins,
' all in millimetres, plus a page profile. The defaults describe a 210 by 297 mm page. Each new
' instance gets a GUID id and a positive 64-bit serial from CreateNumericSerialNumber.
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing

''' <summary>
''' Stores one page-level layout snapshot including preset and customized
''' per-page geometry.
''' </summary>
Public Class OMRPageLayoutItem
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property SerialNumber As Long = CreateNumericSerialNumber()
    Public Property Name As String = "Page 1"
    Public Property WidthMm As Double = 210.0R
    Public Property HeightMm As Double = 297.0R
    Public Property BackgroundColorArgb As Integer = Color.White.ToArgb()
    Public Property PageBorderStyle As QuestionPaperPageBorderStyle = QuestionPaperPageBorderStyle.None
    Public Property PageBorderColorArgb As Integer = Color.Black.ToArgb()
    Public Property PageBorderLineThicknessMm As Double = 0.5R
    Public Property PageBorderGapMm As Double = 1.2R
    Public Property PageBorderDistanceFromPageEdgeMm As Double = 10.0R
    Public Property PageBorderContentPaddingMm As Double = 4.0R

    ''' <summary>
    ''' Writing margins used when loading this page.
    ''' </summary>
    Public Property WritingMarginTopMm As Double = 15.0R
    Public Property WritingMarginRightMm As Double = 15.0R
    Public Property WritingMarginBottomMm As Double = 20.0R
    Public Property WritingMarginLeftMm As Double = 15.0R
    Public Property PageProfile As OMRPageProfile = OMRPageProfile.A4Full

    Friend Shared Function CreateNumericSerialNumber() As Long
        ' Reads the first 8 bytes of a new GUID as a signed Int64, so the value is effectively
        ' random and may be negative.
        Dim NextSerialNumber As Long = BitConverter.ToInt64(Guid.NewGuid().ToByteArray(), 0)
        ' Clears the sign bit; for example -5 (0xFFFFFFFFFFFFFFFB) becomes Long.MaxValue - 4, so
        ' the result is never negative.
        NextSerialNumber = NextSerialNumber And Long.MaxValue
        ' Masking can leave zero, so zero is mapped to 1, keeping every serial between 1 and
        ' Long.MaxValue.
        If NextSerialNumber = 0 Then
            NextSerialNumber = 1
        End If

        Return NextSerialNumber
    End Function
End Class
