' Adds toolbox actions to the question paper designer, each of which hands work to the hosted
' WebView2 page through scripts. Thumbnail capture asks the page for capture geometry, snapshots
' the WebView as PNG, crops and scales that image, then writes it to disk. Afterwards it removes
' any capture overlay element and restores the page's scrollbar class. The page-border button
' edits a cloned copy of the border settings and commits it only after existing content has been
' adapted. The picture button reads and checks an image file, then passes it to the page as a
' base64 data URL with its pixel size.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text.Json
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns True only when a cropped thumbnail of more than 1x1 pixels was saved. A blank path
    ''' throws, but a WebView that is missing, disposed or not ready just returns False.
    ''' </summary>
    Public Async Function CaptureTemplateThumbnailPngAsync(ByVal filePath As String) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("The thumbnail output path is required.", NameOf(filePath))
        End If

        If WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse Not IsWebViewReadyValue OrElse WebViewDocument.CoreWebView2 Is Nothing Then
            Return False
        End If

        ' Resolving to a full path first lets the parent folder be created before the save, and a
        ' relative name still gets a directory.
        Dim normalizedPath As String = Path.GetFullPath(filePath)
        Dim directoryPath As String = Path.GetDirectoryName(normalizedPath)

        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        Dim captureSucceeded As Boolean = False

        Try
            ' The preparation script gets the current page index, and its JSON result is parsed
            ' into the geometry that later picks the crop area.
            Dim captureGeometryJson As String = Await WebViewDocument.CoreWebView2.ExecuteScriptAsync(QPTN_BuildPrepareCaptureScript(CurrentPageIndexValue))
            Dim captureGeometry = QPTN_ParseCaptureGeometry(captureGeometryJson)

            If captureGeometry IsNot Nothing AndAlso captureGeometry.IsValid Then
                ' This short pause lets the page render what the preparation script changed before
                ' the preview is taken.
                Await Task.Delay(120)

                Using captureStream As New MemoryStream()
                    Await WebViewDocument.CoreWebView2.CapturePreviewAsync(CoreWebView2CapturePreviewImageFormat.Png, captureStream)
                    ' The stream must be rewound after CapturePreviewAsync writes to it, or the
                    ' Bitmap constructor would start reading at its end.
                    captureStream.Position = 0

                    Using sourceBitmap As New Bitmap(captureStream)
                        Dim cropRectangle As Rectangle = QPTN_GetPixelCropRectangle(sourceBitmap.Size, captureGeometry)

                        ' A crop of 1 pixel or less in either direction is treated as a failed
                        ' capture, so nothing is written and the result stays False.
                        If cropRectangle.Width > 1 AndAlso cropRectangle.Height > 1 Then
                            Using cropBitmap As New Bitmap(cropRectangle.Width, cropRectangle.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                                Using cropGraphics As Graphics = Graphics.FromImage(cropBitmap)
                                    ' SourceCopy copies the pixels, alpha included, instead of
                                    ' blending them onto the new transparent bitmap.
                                    cropGraphics.CompositingMode = CompositingMode.SourceCopy
                                    cropGraphics.DrawImage(sourceBitmap, New Rectangle(0, 0, cropBitmap.Width, cropBitmap.Height), cropRectangle, GraphicsUnit.Pixel)
                                End Using

                                Using scaledBitmap As Bitmap = QPTN_CreateScaledThumbnail(cropBitmap)
                                    QPTN_SavePngAtomically(scaledBitmap, normalizedPath)
                                End Using
                            End Using

                            captureSucceeded = True
                        End If
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' Any failure while scripting, capturing or saving becomes a False result, so the
            ' cleanup below still runs.
            captureSucceeded = False
        End Try

        ' Cleanup runs whether or not the capture worked. It puts back hide-scrollbars only if the
        ' overlay recorded that the class was there before, then removes the overlay. Errors here
        ' are ignored.
        If WebViewDocument IsNot Nothing AndAlso Not WebViewDocument.IsDisposed AndAlso WebViewDocument.CoreWebView2 IsNot Nothing Then
            Try
                Await WebViewDocument.CoreWebView2.ExecuteScriptAsync("(() => { const e = document.getElementById('__omrQuestionPaperThumbnailCaptureOverlay'); const wasHidden = e && e.dataset.scrollbarsHiddenBefore === 'true'; if (wasHidden) { document.documentElement.classList.add('hide-scrollbars'); } else { document.documentElement.classList.remove('hide-scrollbars'); } if (e) { e.remove(); } return true; })();")
            Catch ex As Exception
            End Try
        End If

        Return captureSucceeded
    End Function

    Private Async Sub ToolboxPageBorderButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog works on a clone, so cancelling or a refused layout leaves the document's
        ' border settings unchanged.
        Dim workingSettings As QuestionPaperPageBorderSettings = DocumentModelValue.PageBorderSettings.CloneSettings()
        Using borderDialog As New FormQuestionPaperBorderSettings(workingSettings)
            Dim ownerWindow As IWin32Window = Me
            ' The containing form is used as the dialog owner when there is one, and the control
            ' itself otherwise.
            Dim parentForm As Form = FindForm()

            If parentForm IsNot Nothing Then
                ownerWindow = parentForm
            End If

            If borderDialog.ShowDialog(ownerWindow) <> DialogResult.OK Then
                Return
            End If

            Dim resultSettings As QuestionPaperPageBorderSettings = borderDialog.ResultSettings

            ' Existing content is adapted before the settings are committed. If the new border
            ' leaves too little room, the model is never updated.
            If Not Await AdaptExistingContentToPageBorderAsync(resultSettings) Then
                MessageBox.Show(ownerWindow,
                                OMRMessageBoxText.T("M139", "The requested page border leaves too little room for existing content.\n\nReduce the distance from the page edge, line thickness, border gap, or content padding."),
                                OMRMessageBoxText.T("M140", "Page Border"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
                Return
            End If

            ' The order matters here: the settings are committed, then a history entry is
            ' recorded, then the toolbox button's active look is set to the border's visibility.
            DocumentModelValue.PageBorderSettings.CopyFrom(resultSettings)
            RecordQuestionPaperHistory("Change page border", String.Empty, True)
            ApplyTextToolboxButtonActiveVisual(ToolboxPageBorderButton, DocumentModelValue.PageBorderSettings.IsVisible)

            ' The page is first asked to apply the border in place, and a full document reload is
            ' requested only if that fails.
            If Not Await TryApplyPageBorderInPlaceAsync() Then
                RequestDocumentReload(False)
            End If
        End Using
    End Sub

    Private Async Sub ToolboxTextFrameButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The && guard makes the script do nothing when the page has not defined the toggle
        ' function.
        Await ExecuteScriptSafelyAsync("window.questionPaperToggleTextFrameDrawMode&&window.questionPaperToggleTextFrameDrawMode();")
    End Sub

    Private Async Sub ToolboxTextObjectButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Await ExecuteScriptSafelyAsync("window.questionPaperToggleTextObjectAddMode&&window.questionPaperToggleTextObjectAddMode();")
    End Sub

    Private Async Sub ToolboxPictureObjectButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Without a ready WebView there is no page to insert into, so the file dialog is never
        ' shown.
        If Not IsWebViewReadyValue Then
            Return
        End If

        Using imageDialog As New OpenFileDialog()
            imageDialog.Title = "Choose Picture"
            imageDialog.Filter = "Image files|*.png;*.jpg;*.jpeg;*.bmp;*.gif|PNG (*.png)|*.png|JPEG (*.jpg;*.jpeg)|*.jpg;*.jpeg|Bitmap (*.bmp)|*.bmp|GIF (*.gif)|*.gif"
            imageDialog.FilterIndex = 1
            imageDialog.CheckFileExists = True
            imageDialog.CheckPathExists = True
            imageDialog.Multiselect = False
            imageDialog.RestoreDirectory = True

            Dim ownerWindow As IWin32Window = Me
            Dim parentForm As Form = FindForm()

            If parentForm IsNot Nothing Then
                ownerWindow = parentForm
            End If

            If imageDialog.ShowDialog(ownerWindow) <> DialogResult.OK Then
                Return
            End If

            Try
                Dim imageBytes() As Byte = File.ReadAllBytes(imageDialog.FileName)
                ' The limit is 20 * 1024 * 1024 = 20,971,520 bytes. An empty file or one over that
                ' size is refused before any decoding.
                If imageBytes.Length <= 0 OrElse imageBytes.Length > (20 * 1024 * 1024) Then
                    MessageBox.Show(ownerWindow,
                                    OMRMessageBoxText.T("M141", "The selected image is empty or larger than 20 MB."),
                                    OMRMessageBoxText.T("M142", "Add Picture"),
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                    Return
                End If

                Dim imageWidth As Integer
                Dim imageHeight As Integer

                Using imageStream As New MemoryStream(imageBytes, writable:=False)
                    ' With validateImageData, GDI+ decodes the data and rejects it if it is not a
                    ' valid image. Only the width and height are kept.
                    Using imageSource As Image = Image.FromStream(imageStream, useEmbeddedColorManagement:=False, validateImageData:=True)
                        imageWidth = imageSource.Width
                        imageHeight = imageSource.Height
                    End Using
                End Using

                ' The MIME type comes from the file extension. For example, "Photo.JPG" becomes
                ' ".jpg" and then image/jpeg, and any extension not listed falls back to
                ' image/png.
                Dim extension As String = Path.GetExtension(imageDialog.FileName).ToLowerInvariant()
                Dim mimeType As String
                Select Case extension
                    Case ".jpg", ".jpeg"
                        mimeType = "image/jpeg"
                    Case ".bmp"
                        mimeType = "image/bmp"
                    Case ".gif"
                        mimeType = "image/gif"
                    Case Else
                        mimeType = "image/png"
                End Select

                Dim dataUrl As String = "data:" & mimeType & ";base64," & Convert.ToBase64String(imageBytes)
                ' JsonSerializer turns the data URL and the file name into quoted JavaScript
                ' string literals with escaping. The sizes use invariant culture so the numbers
                ' are always written with ASCII digits.
                Dim script As String = "window.questionPaperInsertImage&&window.questionPaperInsertImage(" & JsonSerializer.Serialize(dataUrl, CType(Nothing, JsonSerializerOptions)) &
                                       "," & JsonSerializer.Serialize(Path.GetFileName(imageDialog.FileName), CType(Nothing, JsonSerializerOptions)) &
                                       "," & imageWidth.ToString(CultureInfo.InvariantCulture) &
                                       "," & imageHeight.ToString(CultureInfo.InvariantCulture) & ");"
                Await ExecuteScriptSafelyAsync(script)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException
                ' Read, access, invalid-format and GDI+ out-of-memory errors all end in the same
                ' message, and no script is sent.
                MessageBox.Show(ownerWindow,
                                OMRMessageBoxText.T("M143", "The selected file could not be loaded as a supported image."),
                                OMRMessageBoxText.T("M142", "Add Picture"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            End Try
        End Using
    End Sub

End Class
