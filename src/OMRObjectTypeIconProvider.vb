Imports System.Drawing.Drawing2D
Imports System.IO

''' <summary>
''' Shared-only helper; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class OMRObjectTypeIconProvider
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns a new image on every call and never Nothing, so the caller owns and disposes it. A
    ''' tool with no file name, or whose file cannot be found or read, gets a drawn 32 x 32 icon.
    ''' </summary>
    Public Shared Function LoadToolIcon(ByVal toolType As OMRToolboxToolType) As Image
        Dim IconFileName As String = OMRObjectTypeIconProvider.ResolveIconFileName(toolType)

        If String.IsNullOrWhiteSpace(IconFileName) Then Return OMRObjectTypeIconProvider.CreateFallbackToolIcon(toolType)

        ' Checked in this order; the first file that exists and loads wins.
        Dim CandidatePaths As String() = {
            Path.Combine(AppContext.BaseDirectory, "Icons", IconFileName),
            Path.Combine(AppContext.BaseDirectory, "Icons", "Layers", IconFileName),
            Path.Combine(Application.StartupPath, "Icons", IconFileName),
            Path.Combine(Application.StartupPath, "Icons", "Layers", IconFileName)
        }

        For Each CandidatePath As String In CandidatePaths
            If Not File.Exists(CandidatePath) Then Continue For

            ' A failed read moves on to the next path.
            Try
                ' Copying into a new Bitmap lets the source be disposed, which releases the file
                ' lock that Image.FromFile holds.
                Using SourceImage As Image = Image.FromFile(CandidatePath)
                    Return New Bitmap(SourceImage)
                End Using
            Catch exception As IOException
            Catch exception As UnauthorizedAccessException
            Catch exception As ArgumentException
            Catch exception As OutOfMemoryException
            End Try
        Next

        Return OMRObjectTypeIconProvider.CreateFallbackToolIcon(toolType)
    End Function

    Private Shared Function ResolveIconFileName(ByVal toolType As OMRToolboxToolType) As String
        Select Case toolType
            Case OMRToolboxToolType.Text : Return "layer_text.png"
            Case OMRToolboxToolType.Line : Return "layer_line.png"
            Case OMRToolboxToolType.Frame : Return "layer_frame.png"
            Case OMRToolboxToolType.Shape : Return "layer_shape.png"
            Case OMRToolboxToolType.BubbleGroup : Return "layer_bubbles.png"
            Case OMRToolboxToolType.RegistrationMark : Return "square.png"
            Case OMRToolboxToolType.QRCode : Return "barcode.png"
            Case OMRToolboxToolType.Image : Return "image.png"
        End Select

        Return String.Empty
    End Function

    Private Shared Function CreateFallbackToolIcon(ByVal toolType As OMRToolboxToolType) As Image
        ' Drawn in white 2 px strokes on a transparent background, so it needs a dark backdrop to
        ' be visible.
        Dim iconBitmap As New Bitmap(32, 32)

        Using iconGraphics As Graphics = Graphics.FromImage(iconBitmap)
            iconGraphics.Clear(Color.Transparent)
            iconGraphics.SmoothingMode = SmoothingMode.AntiAlias
            iconGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality

            Using pen As New Pen(Color.White, 2.0F)
                Select Case toolType
                    Case OMRToolboxToolType.Line
                        iconGraphics.DrawLine(pen, 6, 25, 26, 7)
                    Case OMRToolboxToolType.Frame
                        iconGraphics.DrawRectangle(pen, 6, 6, 20, 20)
                    Case OMRToolboxToolType.Shape
                        iconGraphics.DrawEllipse(pen, 6, 6, 20, 20)
                    Case OMRToolboxToolType.BubbleGroup
                        For rowIndex As Integer = 0 To 1
                            For columnIndex As Integer = 0 To 2
                                ' Two rows 9 px apart of three 5 px circles 8 px apart.
                                iconGraphics.DrawEllipse(pen, 6 + columnIndex * 8, 10 + rowIndex * 9, 5, 5)
                            Next
                        Next
                    Case OMRToolboxToolType.RegistrationMark
                        iconGraphics.FillRectangle(Brushes.White, 9, 9, 14, 14)
                    Case OMRToolboxToolType.QRCode
                        iconGraphics.DrawRectangle(pen, 6, 6, 8, 8)
                        iconGraphics.DrawRectangle(pen, 18, 6, 8, 8)
                        iconGraphics.DrawRectangle(pen, 6, 18, 8, 8)
                        iconGraphics.DrawRectangle(pen, 19, 19, 6, 6)
                    Case OMRToolboxToolType.Image
                        iconGraphics.DrawRectangle(pen, 5, 7, 22, 18)
                        iconGraphics.DrawLine(pen, 7, 22, 14, 15)
                        iconGraphics.DrawLine(pen, 14, 15, 20, 21)
                        iconGraphics.DrawLine(pen, 20, 21, 25, 16)
                    ' Text, and any type not listed above, gets a centered "T".
                    Case Else
                        Using textFont As New Font("Segoe UI", 16.0F, FontStyle.Bold, GraphicsUnit.Pixel)
                            TextRenderer.DrawText(iconGraphics, "T", textFont, New Rectangle(0, 0, 32, 32), Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                        End Using
                End Select
            End Using
        End Using

        Return iconBitmap
    End Function

End Class
