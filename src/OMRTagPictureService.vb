' Helpers for tag-picture layout items. They locate the icon library under the application folder,
' limit an item's size to three pixel presets converted to millimetres on an A4 page, and
' re-render its image as a 216x216 PNG with an optional centered, outlined letter over the source
' picture. SetSize changes only geometry and RebuildVisual changes only image data, so each has to
' be called when its part changes.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text

Public NotInheritable Class OMRTagPictureService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resolves to Icons\picturetag under the application's base directory, which the picker
    ''' browses.
    ''' </summary>
    Public Shared Function LibraryDirectory() As String
        Return Path.Combine(AppContext.BaseDirectory, "Icons", "picturetag")
    End Function

    ''' <summary>
    ''' Accepts exactly the three sizes offered by OMRTagPictureSizeConverter.
    ''' </summary>
    Public Shared Function ValidSize(pixels As Integer) As Boolean
        Return pixels = 64 OrElse pixels = 128 OrElse pixels = 216
    End Function

    Public Shared Sub SetSize(item As OMRImageLayoutItem, pixels As Integer)
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
        If Not item.IsTagPicture OrElse Not ValidSize(pixels) Then
            Throw New ArgumentException("Choose 64 x 64, 128 x 128 or 216 x 216.")
        End If

        ' Converts at 96 DPI: 64 px gives 16.93 mm, 128 px gives 33.87 mm and 216 px gives 57.15
        ' mm.
        Dim sizeMm As Double = pixels * 25.4 / 96.0
        item.TagPictureSizePixels = pixels
        item.WidthMm = sizeMm
        item.HeightMm = sizeMm
        ' Clamps the square inside a 210 x 297 mm page. For example, at 216 px a LeftMm of 180
        ' becomes 152.85, and a negative value becomes 0.
        item.LeftMm = Math.Max(0.0, Math.Min(210.0 - sizeMm, item.LeftMm))
        item.TopMm = Math.Max(0.0, Math.Min(297.0 - sizeMm, item.TopMm))
        item.KeepAspectRatio = True
        item.FitMode = OMRImageFitMode.Contain
    End Sub

    ''' <summary>
    ''' Returns silently when there is no source image. It always renders at 216 px, the largest
    ''' preset, whatever TagPictureSizePixels holds, and base64 or image decode errors propagate.
    ''' </summary>
    Public Shared Sub RebuildVisual(item As OMRImageLayoutItem)
        If item Is Nothing OrElse Not item.IsTagPicture OrElse String.IsNullOrEmpty(item.TagPictureSourceBase64) Then Return
        Dim bytes As Byte() = Convert.FromBase64String(item.TagPictureSourceBase64)
        ' The memory stream stays open while the decoded image is used, because Image.FromStream
        ' needs its stream for the image's lifetime.
        Using ms As New MemoryStream(bytes), original As Image = Image.FromStream(ms),
              bitmap As New Bitmap(216, 216, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bitmap)
                g.Clear(Color.Transparent)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                g.DrawImage(original, New Rectangle(0, 0, 216, 216))

                Dim letter As String = (item.TagPictureLetter & String.Empty).Trim()
                If letter.Length > 0 Then
                    Using family As FontFamily = FontFamily.GenericSansSerif, path As New GraphicsPath()
                        Using format As StringFormat = DirectCast(StringFormat.GenericTypographic.Clone(), StringFormat)
                            ' Builds the letter as a 120-unit bold outline path, using the
                            ' typographic format to avoid extra padding around the measured glyph.
                            path.AddString(letter, family, CInt(FontStyle.Bold), 120.0F, New PointF(0, 0), format)
                        End Using
                        Dim bounds As RectangleF = path.GetBounds()
                        Using transform As New Matrix()
                            ' Centers the glyph's actual ink bounds. For example, bounds with X 10
                            ' and width 80 give an x shift of (216 - 80) / 2 - 10 = 58.
                            transform.Translate(CSng((216.0F - bounds.Width) / 2.0 - bounds.X), CSng((216.0F - bounds.Height) / 2.0 - bounds.Y))
                            path.Transform(transform)
                        End Using
                        ' Drawing the white 5-pixel stroke before the black fill lets the fill
                        ' cover the stroke's inner half, leaving a white halo that keeps the
                        ' letter readable over any picture.
                        Using outline As New Pen(Color.White, 5.0F)
                            outline.LineJoin = LineJoin.Round
                            g.DrawPath(outline, path)
                        End Using
                        Using fill As New SolidBrush(Color.Black)
                            g.FillPath(fill, path)
                        End Using
                    End Using
                End If
            End Using
            Using output As New MemoryStream()
                bitmap.Save(output, ImageFormat.Png)
                item.ImageDataBase64 = Convert.ToBase64String(output.ToArray())
            End Using
        End Using
        ' Records the pixel size and MIME type to match the PNG just stored.
        item.PixelWidth = 216
        item.PixelHeight = 216
        item.MimeType = "image/png"
    End Sub

End Class
