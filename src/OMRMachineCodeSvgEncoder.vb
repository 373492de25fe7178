' Turns a machine-code layout item into SVG path data using ZXing. Encode checks the content, maps
' the code type to a ZXing format and asks for a BitMatrix at a fixed size for each type. It then
' scans the matrix twice: AnalyzeBlackContent finds the box around the dark cells and the shortest
' dark run, and BuildSvgPathData turns each dark run into a rectangle one cell high. Both results
' go into an OMRMachineCodeSvgResult, and all of its coordinates are matrix cells, not
' millimetres.
Imports System.Globalization
Imports System.Text

Imports ZXing

Public NotInheritable Class OMRMachineCodeSvgEncoder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Design-time overload: the placeholder tokens from GetDesignTimeData, such as {{StudentUID}},
    ''' are encoded as literal text.
    ''' </summary>
    Public Shared Function Encode(codeItem As OMRMachineCodeLayoutItem) As OMRMachineCodeSvgResult

        If codeItem Is Nothing Then
            Throw New ArgumentNullException(NameOf(codeItem))
        End If

        Return Encode(codeItem, codeItem.GetDesignTimeData())

    End Function

    ''' <summary>
    ''' resolvedContent is the final text with any placeholders already filled in. Non-ASCII text
    ''' for Code 128 raises ArgumentException before ZXing is called.
    ''' </summary>
    Public Shared Function Encode(codeItem As OMRMachineCodeLayoutItem, resolvedContent As String) As OMRMachineCodeSvgResult

        If codeItem Is Nothing Then
            Throw New ArgumentNullException(NameOf(codeItem))
        End If

        Dim contentText As String = If(resolvedContent, String.Empty)

        ' Blank or Nothing content becomes a single space, so the writer always gets non-empty
        ' input and still draws a symbol.
        If String.IsNullOrWhiteSpace(contentText) Then
            contentText = " "
        End If

        ValidateContentForCodeType(codeItem.CodeType, contentText)
        Dim format As BarcodeFormat = ToZXingFormat(codeItem.CodeType)
        Dim encodeWidth As Integer
        Dim encodeHeight As Integer

        ' Requested sizes: a wide, short area for linear Code 128 (320 by 80), a taller one for
        ' stacked PDF417 (320 by 140), and a 160 by 160 square for QR Code and Data Matrix.
        Select Case codeItem.CodeType

            Case OMRMachineCodeType.Code128
                encodeWidth = 320
                encodeHeight = 80

            Case OMRMachineCodeType.PDF417
                encodeWidth = 320
                encodeHeight = 140

            Case Else
                encodeWidth = 160
                encodeHeight = 160

        End Select

        ' UTF-8 lets QR Code and Data Matrix carry non-ASCII text. MARGIN 1 asks for a quiet zone,
        ' and the scan below then locates the dark content inside it.
        Dim options As New Dictionary(Of EncodeHintType, Object)() From {
            {EncodeHintType.CHARACTER_SET, "UTF-8"},
            {EncodeHintType.MARGIN, 1}
        }
        Dim writer As New MultiFormatWriter()
        Dim matrix As ZXing.Common.BitMatrix = writer.encode(
            contentText,
            format,
            encodeWidth,
            encodeHeight,
            options
        )
        ' These starting values cover the whole matrix; AnalyzeBlackContent overwrites all of
        ' them.
        Dim blackMinX As Integer = 0
        Dim blackMinY As Integer = 0
        Dim blackMaxXExclusive As Integer = matrix.Width
        Dim blackMaxYExclusive As Integer = matrix.Height
        Dim narrowModuleWidth As Integer = 1

        AnalyzeBlackContent(
            matrix,
            blackMinX,
            blackMinY,
            blackMaxXExclusive,
            blackMaxYExclusive,
            narrowModuleWidth
        )

        Return New OMRMachineCodeSvgResult(
            matrix.Width,
            matrix.Height,
            BuildSvgPathData(matrix),
            blackMinX,
            blackMinY,
            blackMaxXExclusive,
            blackMaxYExclusive,
            narrowModuleWidth
        )

    End Function

    ''' <summary>
    ''' Only Code 128 is checked: any character above 0x7F throws, while every other type accepts
    ''' any text.
    ''' </summary>
    Private Shared Sub ValidateContentForCodeType(codeType As OMRMachineCodeType, content As String)

        Dim safeContent As String = If(content, String.Empty)

        If codeType = OMRMachineCodeType.Code128 Then
            For Each ch As Char In safeContent
                If AscW(ch) > &H7F Then
                    Throw New ArgumentException(
                        "Code 128 cannot encode this Unicode text. Use QR Code or Data Matrix for Arabic text."
                    )
                End If
            Next
        End If

    End Sub

    Private Shared Function ToZXingFormat(codeType As OMRMachineCodeType) As BarcodeFormat

        Select Case codeType

            Case OMRMachineCodeType.Code128
                Return BarcodeFormat.CODE_128

            Case OMRMachineCodeType.DataMatrix
                Return BarcodeFormat.DATA_MATRIX

            Case OMRMachineCodeType.PDF417
                Return BarcodeFormat.PDF_417

            Case Else
                Return BarcodeFormat.QR_CODE

        End Select

    End Function

    ''' <summary>
    ''' Walks each row from left to right in maximal dark runs; for example, the row 0011100 gives a
    ''' run from 2 to 5 exclusive, length 3. The box is the union of all runs, and the shortest run
    ''' over all rows is reported as the narrow module width. An empty matrix gives a zero box, and
    ''' a matrix with no dark cells gives a box over the whole matrix.
    ''' </summary>
    Private Shared Sub AnalyzeBlackContent(matrix As ZXing.Common.BitMatrix, ByRef blackMinX As Integer, ByRef blackMinY As Integer, ByRef blackMaxXExclusive As Integer, ByRef blackMaxYExclusive As Integer, ByRef narrowModuleWidth As Integer)
        If matrix Is Nothing OrElse matrix.Width <= 0 OrElse matrix.Height <= 0 Then
            blackMinX = 0
            blackMinY = 0
            blackMaxXExclusive = 0
            blackMaxYExclusive = 0
            narrowModuleWidth = 1
            Return
        End If

        Dim hasBlack As Boolean = False
        Dim minX As Integer = matrix.Width
        Dim minY As Integer = matrix.Height
        Dim maxXExclusive As Integer = 0
        Dim maxYExclusive As Integer = 0
        Dim minRunLength As Integer = Integer.MaxValue

        For y As Integer = 0 To matrix.Height - 1
            Dim x As Integer = 0

            While x < matrix.Width

                If Not matrix.Item(x, y) Then
                    x += 1
                    Continue While
                End If

                hasBlack = True

                Dim runStart As Integer = x

                While x < matrix.Width AndAlso matrix.Item(x, y)
                    x += 1
                End While

                Dim runLength As Integer = x - runStart

                ' The inner loop starts on a dark cell, so runLength is at least 1 here.
                If runLength > 0 Then
                    minRunLength = Math.Min(minRunLength, runLength)
                End If

                minX = Math.Min(minX, runStart)
                minY = Math.Min(minY, y)
                maxXExclusive = Math.Max(maxXExclusive, x)
                maxYExclusive = Math.Max(maxYExclusive, y + 1)

            End While

        Next

        If Not hasBlack Then
            blackMinX = 0
            blackMinY = 0
            blackMaxXExclusive = matrix.Width
            blackMaxYExclusive = matrix.Height
            narrowModuleWidth = 1
            Return
        End If

        blackMinX = minX
        blackMinY = minY
        blackMaxXExclusive = maxXExclusive
        blackMaxYExclusive = maxYExclusive

        ' minRunLength is still Integer.MaxValue only when no run was found; that case has already
        ' returned, so this guard and Math.Max keep the result at 1 or more.
        narrowModuleWidth = If(
            minRunLength = Integer.MaxValue,
            1,
            Math.Max(1, minRunLength)
        )
    End Sub

    ''' <summary>
    ''' Each dark run becomes the subpath "M x y h len v1 h -len z". For example, a run at row 4
    ''' starting at column 2 with length 3 gives "M2 4h3v1h-3z". Subpaths are joined with no
    ''' separator, which SVG allows after "z". The invariant culture keeps the numbers in plain
    ''' ASCII digits.
    ''' </summary>
    Private Shared Function BuildSvgPathData(matrix As ZXing.Common.BitMatrix) As String

        If matrix Is Nothing OrElse matrix.Width <= 0 OrElse matrix.Height <= 0 Then
            Return String.Empty
        End If

        Dim path As New StringBuilder()

        For y As Integer = 0 To matrix.Height - 1
            Dim x As Integer = 0

            While x < matrix.Width

                If Not matrix.Item(x, y) Then
                    x += 1
                    Continue While
                End If

                Dim runStart As Integer = x

                While x < matrix.Width AndAlso matrix.Item(x, y)
                    x += 1
                End While

                Dim runLength As Integer = x - runStart
                path.Append("M")
                path.Append(runStart.ToString(CultureInfo.InvariantCulture))
                path.Append(" ")
                path.Append(y.ToString(CultureInfo.InvariantCulture))
                path.Append("h")
                path.Append(runLength.ToString(CultureInfo.InvariantCulture))
                path.Append("v1h-")
                path.Append(runLength.ToString(CultureInfo.InvariantCulture))
                path.Append("z")
            End While
        Next

        Return path.ToString()
    End Function

End Class
