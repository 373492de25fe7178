''' <summary>
''' Holds the position and size in millimetres, the pixel size, the Base64-encoded image bytes and
''' the display settings of one image placed on a layout. Each new instance gets its own Id: a GUID
''' formatted as 32 hex digits with no dashes. GetOriginalAspectRatio works from the pixel size, not
''' from the millimetre box, so resizing the box does not change it.
''' </summary>
Public Class OMRImageLayoutItem

    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Image"

    Public Property LeftMm As Double = 20.0
    Public Property TopMm As Double = 20.0
    Public Property WidthMm As Double = 40.0
    Public Property HeightMm As Double = 25.0

    ''' <summary>
    ''' Zero means the pixel size is not known yet; while either value is zero,
    ''' GetOriginalAspectRatio returns 0.
    ''' </summary>
    Public Property PixelWidth As Integer = 0
    Public Property PixelHeight As Integer = 0

    Public Property OriginalFileName As String = String.Empty
    Public Property MimeType As String = "image/png"
    Public Property ImageDataBase64 As String = String.Empty

    ''' <summary>
    ''' WhenWritingDefault leaves each tag-picture property out of the JSON whenever it holds its
    ''' default (False, Nothing or 0), so plain images serialize without these fields.
    ''' </summary>
    <System.Text.Json.Serialization.JsonIgnore(Condition:=System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingDefault)>
    Public Property IsTagPicture As Boolean = False
    <System.Text.Json.Serialization.JsonIgnore(Condition:=System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingDefault)>
    Public Property TagPictureTag As String = Nothing
    <System.Text.Json.Serialization.JsonIgnore(Condition:=System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingDefault)>
    Public Property TagPictureLetter As String = Nothing
    <System.Text.Json.Serialization.JsonIgnore(Condition:=System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingDefault)>
    Public Property TagPictureSourceBase64 As String = Nothing
    <System.Text.Json.Serialization.JsonIgnore(Condition:=System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingDefault)>
    Public Property TagPictureSizePixels As Integer = 0

    Public Property FitMode As OMRImageFitMode = OMRImageFitMode.Contain
    Public Property KeepAspectRatio As Boolean = True
    Public Property Opacity As Integer = 100

    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property ZIndex As Integer = 0

    ''' <summary>
    ''' Returns width divided by height, for example 1200 by 800 pixels gives 1.5; callers must
    ''' treat 0 as "no ratio" rather than use it as a divisor.
    ''' </summary>
    Public Function GetOriginalAspectRatio() As Double
        If PixelWidth <= 0 OrElse PixelHeight <= 0 Then Return 0
        Return CDbl(PixelWidth) / CDbl(PixelHeight)
    End Function

End Class
