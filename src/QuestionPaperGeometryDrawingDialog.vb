' Holds a drawing as a data URI string with its pixel width and height, exposed through read-only
' properties so that only the class's own code can set them.
Imports System.Drawing.Drawing2D
Imports SkiaSharp

Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
    Inherits Form

    ''' <summary>
    ''' These stay Nothing and zero until the class assigns them, and outside code reads them only
    ''' through the properties below.
    ''' </summary>
    Private DrawingDataUriValue As String
    Private DrawingPixelWidthValue As Integer
    Private DrawingPixelHeightValue As Integer

    Public ReadOnly Property DrawingDataUri As String
        Get
            Return DrawingDataUriValue
        End Get
    End Property

    Public ReadOnly Property DrawingPixelWidth As Integer
        Get
            Return DrawingPixelWidthValue
        End Get
    End Property

    Public ReadOnly Property DrawingPixelHeight As Integer
        Get
            Return DrawingPixelHeightValue
        End Get
    End Property

End Class
