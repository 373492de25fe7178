' Produces a PNG thumbnail of one question page. A generated script clones the page into a
' full-window overlay, scales it to fit, and returns the frame's on-screen rectangle as JSON. That
' JSON is parsed into a geometry object and mapped onto the pixel grid of a captured image to get
' a crop rectangle. The cropped image is then shrunk to fit 420 pixels and written to disk through
' a temporary file. The overlay and the hide-scrollbars class stay in the document after the
' script returns, and the overlay records in its dataset whether that class was already present.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    Private Function QPTN_BuildPrepareCaptureScript(pageIndex As Integer) As String

        ' A negative index is clamped to zero and formatted with the invariant culture so only
        ' plain digits reach the script text, for example -3 becomes "0".
        Dim safeIndex As String = Math.Max(0, pageIndex).ToString(CultureInfo.InvariantCulture)
        Dim script As New StringBuilder()

        script.AppendLine("(() => {")
        ' Any overlay left by an earlier call is removed first so repeated captures never stack
        ' overlays.
        script.AppendLine("  const oldOverlay = document.getElementById('__omrQuestionPaperThumbnailCaptureOverlay');")
        script.AppendLine("  if (oldOverlay) { oldOverlay.remove(); }")
        script.AppendLine("  const pages = Array.from(document.querySelectorAll('.question-page'));")
        ' An index past the last page falls back to the first page, and a document without pages
        ' returns ok:false.
        script.AppendLine("  const sourcePage = pages[" & safeIndex & "] || pages[0];")
        script.AppendLine("  if (!sourcePage) { return { ok:false }; }")
        script.AppendLine("  const overlay = document.createElement('div');")
        script.AppendLine("  overlay.id = '__omrQuestionPaperThumbnailCaptureOverlay';")
        script.AppendLine("  overlay.style.position = 'fixed';")
        script.AppendLine("  overlay.style.left = '0'; overlay.style.top = '0';")
        script.AppendLine("  overlay.style.right = '0'; overlay.style.bottom = '0';")
        script.AppendLine("  overlay.style.zIndex = '2147483647';")
        script.AppendLine("  overlay.style.background = '#C8C8C8';")
        script.AppendLine("  overlay.style.display = 'flex';")
        script.AppendLine("  overlay.style.alignItems = 'center';")
        script.AppendLine("  overlay.style.justifyContent = 'center';")
        script.AppendLine("  overlay.style.overflow = 'hidden';")
        script.AppendLine("  overlay.style.pointerEvents = 'none';")
        script.AppendLine("  overlay.dataset.scrollbarsHiddenBefore = document.documentElement.classList.contains('hide-scrollbars') ? 'true' : 'false';")
        script.AppendLine("  const frame = document.createElement('div');")
        script.AppendLine("  frame.style.position = 'relative';")
        script.AppendLine("  const clone = sourcePage.cloneNode(true);")
        script.AppendLine("  clone.classList.remove('current-page','content-limit-hit');")
        ' Editing handles, previews and markers are stripped from the clone so the thumbnail shows
        ' only page content.
        script.AppendLine("  clone.querySelectorAll('.qp-frame-resize-handle,.qp-frame-move-handle,.qp-text-frame-border-svg,.qp-frame-draw-preview,.qp-line-handle,.qp-line-move-handle,.qp-line-draw-preview,.qp-line-snap-indicator,.qp-image-handle,.qp-image-wrap-exclusion,.qp-pagination-caret-marker').forEach(e => e.remove());")
        script.AppendLine("  clone.querySelectorAll('.selected,.editing,.caption-editing,.qp-question-bank-selected').forEach(e => e.classList.remove('selected','editing','caption-editing','qp-question-bank-selected'));")
        script.AppendLine("  clone.style.position = 'absolute';")
        script.AppendLine("  clone.style.left = '0'; clone.style.top = '0';")
        script.AppendLine("  clone.style.margin = '0'; clone.style.transformOrigin = 'top left';")
        script.AppendLine("  clone.style.outline = '1px solid #696969'; clone.style.outlineOffset = '-1px';")
        script.AppendLine("  frame.appendChild(clone);")
        script.AppendLine("  overlay.appendChild(frame);")
        script.AppendLine("  document.body.appendChild(overlay);")
        ' Measured before any transform is applied, so this is the unscaled page size.
        script.AppendLine("  const natural = clone.getBoundingClientRect();")
        script.AppendLine("  const margin = 8;")
        script.AppendLine("  const vw = Math.max(1, window.innerWidth);")
        script.AppendLine("  const vh = Math.max(1, window.innerHeight);")
        script.AppendLine("  if (natural.width <= 0 || natural.height <= 0) { overlay.remove(); return { ok:false }; }")
        ' Fits the page inside the viewport minus an 8 px margin per side, clamped to 0.01..4. For
        ' an 800x600 viewport and a 794x1123 page, 784/794 is about 0.987 and 584/1123 is about
        ' 0.52, so the scale is 0.52.
        script.AppendLine("  const scale = Math.min(4, Math.max(0.01, Math.min((vw - margin * 2) / natural.width, (vh - margin * 2) / natural.height)));")
        ' A CSS transform does not change layout size, so the frame is sized explicitly to the
        ' scaled dimensions and the returned rectangle matches what is visible.
        script.AppendLine("  frame.style.width = (natural.width * scale) + 'px';")
        script.AppendLine("  frame.style.height = (natural.height * scale) + 'px';")
        script.AppendLine("  clone.style.transform = 'scale(' + scale + ')';")
        script.AppendLine("  document.documentElement.classList.add('hide-scrollbars');")
        script.AppendLine("  const rect = frame.getBoundingClientRect();")
        script.AppendLine("  return { ok:true, left:rect.left, top:rect.top, width:rect.width, height:rect.height, viewportWidth:vw, viewportHeight:vh };")
        script.AppendLine("})();")

        Return script.ToString()

    End Function

    ''' <summary>
    ''' Returns Nothing for blank input, a non-object root, an ok value that is not true, or a
    ''' missing or non-numeric field. The exceptions thrown by GetProperty and GetDouble are caught
    ''' below.
    ''' </summary>
    Private Function QPTN_ParseCaptureGeometry(json As String) As QPTN_CaptureGeometry

        If String.IsNullOrWhiteSpace(json) Then
            Return Nothing
        End If

        Try
            Using document As JsonDocument = JsonDocument.Parse(json)
                Dim root As JsonElement = document.RootElement
                Dim okElement As JsonElement
                If root.ValueKind <> JsonValueKind.Object OrElse Not root.TryGetProperty("ok", okElement) OrElse okElement.ValueKind <> JsonValueKind.True Then
                    Return Nothing
                End If
                Return New QPTN_CaptureGeometry() With {
                    .Left = root.GetProperty("left").GetDouble(),
                    .Top = root.GetProperty("top").GetDouble(),
                    .Width = root.GetProperty("width").GetDouble(),
                    .Height = root.GetProperty("height").GetDouble(),
                    .ViewportWidth = root.GetProperty("viewportWidth").GetDouble(),
                    .ViewportHeight = root.GetProperty("viewportHeight").GetDouble()
                    }
            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Converts the CSS-pixel rectangle to bitmap pixels using the ratio of captured size to
    ''' viewport size. With a 1600x1200 capture and an 800x600 viewport the ratio is 2, so left 10.3
    ''' floors to 20 and right (10.3+100)*2 = 220.6 ceils to 221.
    ''' </summary>
    Private Function QPTN_GetPixelCropRectangle(capturedSize As Size, geometry As QPTN_CaptureGeometry) As Rectangle

        If geometry Is Nothing OrElse geometry.ViewportWidth <= 0 OrElse geometry.ViewportHeight <= 0 Then
            Return Rectangle.Empty
        End If

        Dim scaleX As Double = capturedSize.Width / geometry.ViewportWidth
        Dim scaleY As Double = capturedSize.Height / geometry.ViewportHeight
        Dim left As Integer = CInt(Math.Floor(geometry.Left * scaleX))
        Dim top As Integer = CInt(Math.Floor(geometry.Top * scaleY))
        Dim right As Integer = CInt(Math.Ceiling((geometry.Left + geometry.Width) * scaleX))
        Dim bottom As Integer = CInt(Math.Ceiling((geometry.Top + geometry.Height) * scaleY))

        ' Clamping keeps the rectangle inside the bitmap and at least 1x1, even when the geometry
        ' lies partly or wholly off-screen.
        left = Math.Max(0, Math.Min(capturedSize.Width - 1, left))
        top = Math.Max(0, Math.Min(capturedSize.Height - 1, top))
        right = Math.Max(left + 1, Math.Min(capturedSize.Width, right))
        bottom = Math.Max(top + 1, Math.Min(capturedSize.Height, bottom))

        Return Rectangle.FromLTRB(left, top, right, bottom)

    End Function

    Private Function QPTN_CreateScaledThumbnail(source As Bitmap) As Bitmap

        ' Fits within 420x420 and never enlarges. For example, 1000x1400 gives min(0.42, 0.3) =
        ' 0.3, which yields 300x420.
        Dim scale As Double = Math.Min(420.0 / source.Width, 420.0 / source.Height)
        scale = Math.Min(1.0, scale)
        Dim width As Integer = Math.Max(1, CInt(Math.Round(source.Width * scale)))
        Dim height As Integer = Math.Max(1, CInt(Math.Round(source.Height * scale)))
        Dim output As New Bitmap(width, height, PixelFormat.Format32bppArgb)

        Using graphics As Graphics = Graphics.FromImage(output)
            ' The white fill shows through wherever the source has transparent pixels.
            graphics.Clear(Color.White)
            graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            graphics.DrawImage(source, New Rectangle(0, 0, width, height))
        End Using

        Return output

    End Function

    Private Sub QPTN_SavePngAtomically(image As Bitmap, filePath As String)

        ' A unique temporary name beside the target means a partly written PNG never sits at the
        ' final path.
        Dim tempPath As String = filePath & ".tmp." & Guid.NewGuid().ToString("N") & ".png"
        Try
            image.Save(tempPath, ImageFormat.Png)
            If File.Exists(filePath) Then File.Delete(filePath)
            File.Move(tempPath, filePath)
        Finally
            ' The temporary file remains only if saving or moving failed. It is removed here, a
            ' failed delete is ignored, and the original exception still propagates.
            If File.Exists(tempPath) Then
                Try
                    File.Delete(tempPath)
                Catch ex As Exception
                End Try
            End If
        End Try

    End Sub

#Region "Undo/Redo"

    ''' <summary>
    ''' Uses the plain EventHandler signature, so subscribers receive no history details in the
    ''' event arguments.
    ''' </summary>
    Public Event UndoRedoHistoryChanged As EventHandler

#End Region

End Class
