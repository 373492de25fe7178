' Loads four PNG icons from an "Icons" folder beside the application and sets each one as the
' image of its page button. Each icon is scaled to a square 6 px smaller than the button's shorter
' client side. Each button adds an OK or ERROR line to a shared log. If any ERROR line appears,
' the whole log, including the folder path, is shown in a warning box. A button whose icon fails
' keeps whatever image it already had.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text

Public Module PageNavigationIcons
    Public Sub ApplyPageIcons(addPageButton As Button,
                              deletePageButton As Button,
                              previousPageButton As Button,
                              nextPageButton As Button)
        Dim iconsDirectory As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Icons")
        Dim diagnostics As New StringBuilder()

        diagnostics.AppendLine("Icons directory: " & iconsDirectory)
        SetPageButtonIcon(addPageButton, "page-add.png", iconsDirectory, diagnostics)
        SetPageButtonIcon(deletePageButton, "page-delete.png", iconsDirectory, diagnostics)
        SetPageButtonIcon(previousPageButton, "page-previous.png", iconsDirectory, diagnostics)
        SetPageButtonIcon(nextPageButton, "page-next.png", iconsDirectory, diagnostics)

        ' A single failure shows the full log, so the user sees the result for all four buttons.
        If diagnostics.ToString().Contains("ERROR:") Then
            MessageBox.Show(diagnostics.ToString(), OMRMessageBoxText.T("M116", "Page icons diagnostic"),
            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
    Private Sub SetPageButtonIcon(targetButton As Button,
                                  fileName As String,
                                  iconsDirectory As String,
                                  diagnostics As StringBuilder)
        ' A missing button is logged instead of thrown, so the remaining buttons are still
        ' processed.
        If targetButton Is Nothing Then
            diagnostics.AppendLine("ERROR: Missing button reference for " & fileName)
            Return
        End If

        Dim iconPath As String = Path.Combine(iconsDirectory, fileName)

        If Not File.Exists(iconPath) Then
            diagnostics.AppendLine("ERROR: File not found: " & iconPath)
            Return
        End If

        Try
            Dim sourceImage As Image

            ' FileShare.ReadWrite lets the file open even while another process has it open for
            ' writing.
            Using fileStream = New FileStream(iconPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using loadedImage = Image.FromStream(fileStream)
                    ' Image.FromStream needs its stream to stay open for the image's lifetime.
                    ' Copying into a new Bitmap lets both the stream and the file handle close
                    ' here.
                    sourceImage = New Bitmap(loadedImage)
                End Using
            End Using

            ' For example, a 30×28 button gets a 22 px icon. Max(1, …) keeps the bitmap valid on
            ' very small buttons.
            Dim iconSize As Integer = Math.Max(1, Math.Min(targetButton.ClientSize.Width, targetButton.ClientSize.Height) - 6)
            Dim renderedIcon As Bitmap = New Bitmap(iconSize, iconSize)

            Using graphicsHandle As Graphics = Graphics.FromImage(renderedIcon)
                graphicsHandle.InterpolationMode = InterpolationMode.HighQualityBicubic
                graphicsHandle.SmoothingMode = SmoothingMode.AntiAlias
                graphicsHandle.PixelOffsetMode = PixelOffsetMode.HighQuality
                graphicsHandle.DrawImage(sourceImage, New Rectangle(0, 0, iconSize, iconSize))
            End Using

            sourceImage.Dispose()
            targetButton.Image = renderedIcon
            targetButton.ImageAlign = ContentAlignment.MiddleCenter
            ' Overlay centres the image over any button text instead of placing them side by side.
            targetButton.TextImageRelation = TextImageRelation.Overlay
            diagnostics.AppendLine("OK: " & targetButton.Name & " <- " & iconPath)
        Catch ex As Exception
            ' Load and scaling errors are logged instead of thrown, so the other buttons are still
            ' processed.
            diagnostics.AppendLine("ERROR: " & fileName & " - " & ex.Message)
        End Try
    End Sub
End Module
