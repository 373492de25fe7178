' Describes one machine-readable code, a QR Code by default, placed on a layout in millimetres,
' with its colours, white margin and visibility flags. GetDesignTimeData chooses the text to
' encode from DataSource, and the encoder's one-argument Encode calls it. Colours are stored as
' ARGB integers taken from System.Drawing colours.
Imports System.Drawing

Public Class OMRMachineCodeLayoutItem

    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Code"

    Public Property LeftMm As Double = 20.0
    Public Property TopMm As Double = 20.0
    Public Property WidthMm As Double = 28.0
    Public Property HeightMm As Double = 28.0

    Public Property CodeType As OMRMachineCodeType = OMRMachineCodeType.QRCode
    Public Property DataSource As OMRMachineCodeDataSource = OMRMachineCodeDataSource.FixedText
    Public Property FixedText As String = "OMR"
    ''' <summary>
    ''' The default joins three placeholders as key=value pairs separated by semicolons;
    ''' GetDesignTimeData returns the placeholders as they stand, without filling them in.
    ''' </summary>
    Public Property CompositeTemplate As String = "T={{TemplateUID}};E={{ExamUID}};S={{StudentUID}}"

    Public Property ForeColorArgb As Integer = Color.Black.ToArgb()
    Public Property BackColorArgb As Integer = Color.White.ToArgb()
    Public Property ShowBackground As Boolean = True
    ''' <summary>
    ''' These constants give the allowed range of 0 to 6 mm and the 0.5 mm default; the property
    ''' itself accepts any value, so callers must apply the range.
    ''' </summary>
    Public Const MinimumWhiteMarginMm As Double = 0.0R
    Public Const MaximumWhiteMarginMm As Double = 6.0R
    Public Const DefaultWhiteMarginMm As Double = 0.5R
    Public Property WhiteMarginMm As Double = DefaultWhiteMarginMm

    Public Property Opacity As Integer = 100

    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property ZIndex As Integer = 0

    Public Function GetDesignTimeData() As String

        ' Each single-value source returns its own placeholder token. Composite returns the
        ' template, and any other value returns FixedText.
        Select Case DataSource

            Case OMRMachineCodeDataSource.StudentUID
                Return "{{StudentUID}}"
            Case OMRMachineCodeDataSource.StudentName
                Return "{{StudentName}}"
            Case OMRMachineCodeDataSource.ExamUID
                Return "{{ExamUID}}"
            Case OMRMachineCodeDataSource.TemplateUID
                Return "{{TemplateUID}}"
            Case OMRMachineCodeDataSource.Composite
                Return If(CompositeTemplate, String.Empty)
            ' Covers FixedText and any DataSource value not listed above; a Nothing text becomes
            ' an empty string, so this method never returns Nothing.
            Case Else
                Return If(FixedText, String.Empty)
        End Select
    End Function

End Class
