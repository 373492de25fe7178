' Writes one ArUco marker as SVG elements into a StringBuilder, measured in millimetres, and also
' answers single-cell colour queries from the same 50-entry pattern table. Both public methods
' clamp the marker id to 0–49 and look up its pattern string, which holds six comma-separated rows
' of six characters, with '1' meaning black. AppendMarker writes a group that holds a white
' quiet-zone rectangle one module wider than the marker on every side, then one black square per
' '1' cell. It emits only the group element, so the caller must place it inside an SVG document it
' builds.
Imports System.Globalization
Imports System.Text

Public NotInheritable Class OMRArucoMarkerSvg

    ''' <summary>
    ''' Cells per side of the pattern. AppendMarker also divides the marker size by it to get the
    ''' module size.
    ''' </summary>
    Public Const ModuleCount As Integer = 6

    Private Const MinimumMarkerId As Integer = 0
    Private Const MaximumMarkerId As Integer = 49

    ''' <summary>
    ''' Indexed directly by the clamped marker id. Each entry is six comma-separated rows of six
    ''' characters, read by row and then by column.
    ''' </summary>
    Private Shared ReadOnly Dictionary4X4_50() As String = {
        "111111,101001,110101,111001,111011,111111",
        "111111,111111,100001,101101,101011,111111",
        "111111,111001,111001,111011,100101,111111",
        "111111,101101,101101,110111,110011,111111",
        "111111,110101,110111,101101,100011,111111",
        "111111,110001,101101,100111,100101,111111",
        "111111,101101,100011,111011,100011,111111",
        "111111,100111,110111,100001,111011,111111",
        "111111,100001,100011,100101,101011,111111",
        "111111,100111,100001,110101,110011,111111",
        "111111,100001,101101,101101,111101,111111",
        "111111,111101,111101,101011,110001,111111",
        "111111,111111,100011,101001,110001,111111",
        "111111,111011,101011,111111,100001,111111",
        "111111,111011,110111,101001,111101,111111",
        "111111,111011,110011,111001,100011,111111",
        "111111,110111,110011,110011,110101,111111",
        "111111,110011,110011,111111,111111,111111",
        "111111,110011,100111,110101,100011,111111",
        "111111,110001,110011,101011,100001,111111",
        "111111,101111,110011,101111,101001,111111",
        "111111,101001,111111,111011,101001,111111",
        "111111,100111,100111,100101,110101,111111",
        "111111,100101,100101,101111,111011,111111",
        "111111,100001,100011,110111,110001,111111",
        "111111,101101,110111,110001,111101,111111",
        "111111,101011,100111,100011,110111,111111",
        "111111,101011,110101,110101,110111,111111",
        "111111,111011,111101,111011,111001,111111",
        "111111,111001,110111,110011,100001,111111",
        "111111,110111,110111,111101,110101,111111",
        "111111,110101,110001,101001,111011,111111",
        "111111,101101,100011,100111,100001,111111",
        "111111,100001,111111,100111,101001,111111",
        "111111,111111,101111,101011,100011,111111",
        "111111,111111,101101,111011,101101,111111",
        "111111,111101,101111,110001,110101,111111",
        "111111,111111,110111,100001,100001,111111",
        "111111,111111,100101,100001,110011,111111",
        "111111,111101,100111,110101,101011,111111",
        "111111,111101,110001,111101,101111,111111",
        "111111,111011,101011,111011,101111,111111",
        "111111,111001,111011,101111,100111,111111",
        "111111,111001,101111,101001,111011,111111",
        "111111,111011,110111,100011,101111,111111",
        "111111,111011,100011,100011,101001,111111",
        "111111,111011,100101,111001,100001,111111",
        "111111,110111,101001,110011,110111,111111",
        "111111,110101,111111,111011,100011,111111",
        "111111,110101,111111,111101,111001,111111"
    }

    ''' <summary>
    ''' Holds only shared members, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Out-of-range arguments are clamped rather than rejected: id 75 reads entry 49, and row -2
    ''' reads row 0. The pattern string is split again on every call.
    ''' </summary>
    Public Shared Function IsBlackModule(markerId As Integer,
                                         rowIndex As Integer,
                                         columnIndex As Integer,
                                         dictionary As OMRArucoDictionary) As Boolean
        Dim clampedMarkerId As Integer = Math.Max(MinimumMarkerId, Math.Min(MaximumMarkerId, markerId))
        Dim clampedRow As Integer = Math.Max(0, Math.Min(5, rowIndex))
        Dim clampedColumn As Integer = Math.Max(0, Math.Min(5, columnIndex))

        Dim dictionaryRows As String
        ' This Select has only a Case Else branch, so every OMRArucoDictionary value reads the
        ' same table.
        Select Case dictionary
            Case Else
                dictionaryRows = Dictionary4X4_50(clampedMarkerId)
        End Select

        Return dictionaryRows.Split(","c)(clampedRow)(clampedColumn) = "1"c
    End Function

    Public Shared Sub AppendMarker(html As StringBuilder,
                                   leftMm As Double,
                                   topMm As Double,
                                   sizeMm As Double,
                                   markerId As Integer,
                                   dictionary As OMRArucoDictionary)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        ' Sizes below 1 mm are raised to 1 mm. With ModuleCount 6, a 30 mm marker gets 5 mm
        ' modules.
        Dim markerSizeMm As Double = Math.Max(1.0R, sizeMm)
        Dim clampedMarkerId As Integer = Math.Max(MinimumMarkerId, Math.Min(MaximumMarkerId, markerId))

        Dim dictionaryRows As String
        Select Case dictionary
            Case Else
                dictionaryRows = Dictionary4X4_50(clampedMarkerId)
        End Select
        Dim rows() As String = dictionaryRows.Split(","c)

        Dim moduleSizeMm As Double = markerSizeMm / ModuleCount
        Dim quietZoneMm As Double = moduleSizeMm

        ' The data attributes record the enum name and the clamped id, so an input of 60 is
        ' written as 49.
        html.AppendLine(String.Format(CultureInfo.InvariantCulture,
            "<g data-mark-part=""aruco"" data-aruco-dictionary=""{0}"" data-aruco-id=""{1}"" shape-rendering=""crispEdges"">",
            dictionary.ToString(),
            clampedMarkerId))

        ' The white rectangle is appended first so that the black modules paint over it. It
        ' reaches one module past each edge: left 20, size 30 and module 5 give x = 15 and width
        ' 40. If leftMm is smaller than one module, x becomes negative.
        html.AppendLine(String.Format(CultureInfo.InvariantCulture,
            "<rect data-mark-part=""aruco-quiet-zone"" x=""{0}"" y=""{1}"" width=""{2}"" height=""{2}"" fill=""#FFFFFF""/>",
            FormatNumber(leftMm - quietZoneMm),
            FormatNumber(topMm - quietZoneMm),
            FormatNumber(markerSizeMm + quietZoneMm * 2.0R)))

        For rowIndex As Integer = 0 To ModuleCount - 1
            Dim rowPattern As String = rows(rowIndex)

            For columnIndex As Integer = 0 To ModuleCount - 1
                ' '0' cells emit nothing, because the quiet-zone rectangle beneath them already
                ' supplies the white.
                If rowPattern(columnIndex) <> "1"c Then
                    Continue For
                End If

                ' With 5 mm modules, the cell in row 2, column 3 lands at x = left + 15 and y =
                ' top + 10.
                Dim x As Double = leftMm + columnIndex * moduleSizeMm
                Dim y As Double = topMm + rowIndex * moduleSizeMm

                html.AppendLine(String.Format(CultureInfo.InvariantCulture,
                    "<rect data-mark-part=""aruco-module"" x=""{0}"" y=""{1}"" width=""{2}"" height=""{2}"" fill=""#000000""/>",
                    FormatNumber(x),
                    FormatNumber(y),
                    FormatNumber(moduleSizeMm)))
            Next
        Next

        html.AppendLine("</g>")
    End Sub

    ''' <summary>
    ''' Keeps up to four decimals, drops trailing zeros and always uses '.' as the separator: 25/6
    ''' gives "4.1667" and 5.0 gives "5".
    ''' </summary>
    Private Shared Function FormatNumber(value As Double) As String
        Return value.ToString("0.####", CultureInfo.InvariantCulture)
    End Function

End Class
