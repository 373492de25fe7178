''' <summary>
''' Immutable holder for one encoder result: the matrix size, the SVG path in matrix-cell units, the
''' box around the dark cells with exclusive upper bounds, and the narrow module width. The
''' constructor replaces a Nothing path with an empty string and raises the module width to at least
''' 1, so consumers can divide by it.
''' </summary>
Public NotInheritable Class OMRMachineCodeSvgResult

    Public Sub New(matrixWidth As Integer, matrixHeight As Integer, pathData As String, blackMinX As Integer, blackMinY As Integer, blackMaxXExclusive As Integer, blackMaxYExclusive As Integer, narrowModuleWidth As Integer)

        _MatrixWidth = matrixWidth
        _MatrixHeight = matrixHeight
        _PathData = If(pathData, String.Empty)
        _BlackMinX = blackMinX
        _BlackMinY = blackMinY
        _BlackMaxXExclusive = blackMaxXExclusive
        _BlackMaxYExclusive = blackMaxYExclusive
        _NarrowModuleWidth = Math.Max(1, narrowModuleWidth)

    End Sub

    Public ReadOnly Property MatrixWidth As Integer
        Get
            Return _MatrixWidth
        End Get
    End Property
    Private ReadOnly _MatrixWidth As Integer

    Public ReadOnly Property MatrixHeight As Integer
        Get
            Return _MatrixHeight
        End Get
    End Property
    Private ReadOnly _MatrixHeight As Integer

    Public ReadOnly Property PathData As String
        Get
            Return _PathData
        End Get
    End Property
    Private ReadOnly _PathData As String

    Public ReadOnly Property BlackMinX As Integer
        Get
            Return _BlackMinX
        End Get
    End Property
    Private ReadOnly _BlackMinX As Integer

    Public ReadOnly Property BlackMinY As Integer
        Get
            Return _BlackMinY
        End Get
    End Property
    Private ReadOnly _BlackMinY As Integer

    ''' <summary>
    ''' The upper bounds are exclusive, so the dark width is BlackMaxXExclusive minus BlackMinX; for
    ''' example, 3 to 157 gives 154 cells. When the encoder found no dark cells, the box spans the
    ''' whole matrix.
    ''' </summary>
    Public ReadOnly Property BlackMaxXExclusive As Integer
        Get
            Return _BlackMaxXExclusive
        End Get
    End Property
    Private ReadOnly _BlackMaxXExclusive As Integer

    Public ReadOnly Property BlackMaxYExclusive As Integer
        Get
            Return _BlackMaxYExclusive
        End Get
    End Property
    Private ReadOnly _BlackMaxYExclusive As Integer

    ''' <summary>
    ''' The shortest horizontal dark run, in matrix cells; it is never below 1, because of the clamp
    ''' in the constructor.
    ''' </summary>
    Public ReadOnly Property NarrowModuleWidth As Integer
        Get
            Return _NarrowModuleWidth
        End Get
    End Property
    Private ReadOnly _NarrowModuleWidth As Integer

End Class
