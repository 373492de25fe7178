Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO

''' <summary>
''' Holds only shared members for locating and drawing the eyedropper artwork.
''' </summary>
Friend NotInheritable Class OMREyedropperAssetLoader

    ''' <summary>
    ''' The private constructor stops instances from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Loads the standard eyedropper glyph used by OMR colour-picker controls.
    ''' </summary>
    ''' <returns>An image containing the eyedropper glyph.</returns>
    Public Shared Function LoadButtonIcon() As Image
        ' The first name that exists on disk wins; if neither exists, a drawn icon is returned
        ' instead.
        Return LoadFirstAvailableImage("eyedropper.png", "eyedropper_tool.png")
    End Function

    ''' <summary>
    ''' Resolves the cursor bitmap that should be used while the eyedropper is active.
    ''' </summary>
    ''' <returns>The absolute path to the eyedropper cursor artwork, or <see cref="String.Empty"/>
    ''' when no suitable artwork could be located.</returns>
    Public Shared Function ResolveCursorFilePath() As String
        ' Unlike the button icon, no artwork is drawn here, so callers must handle an empty
        ' result.
        Return ResolveFirstAvailablePath("color-picker.png", "eyedropper_cursor.png")
    End Function

    ''' <summary>
    ''' Loads the first available image from the provided candidate list. When no
    ''' candidate can be resolved a simple vector eyedropper is drawn so every
    ''' colour-picker surface still exposes a common, recognisable icon even when
    ''' the artwork has not yet been authored on disk.
    ''' </summary>
    ''' <param name="fileNames">The ordered candidate file names that should be probed.</param>
    ''' <returns>The loaded image, or a synthesized fallback artwork when no candidates exist.</returns>
    Private Shared Function LoadFirstAvailableImage(ParamArray fileNames As String()) As Image
        ' An empty result means no candidate was found, so the drawn icon is used.
        Dim ResolvedPath As String = ResolveFirstAvailablePath(fileNames)
        If String.IsNullOrWhiteSpace(ResolvedPath) Then
            Return CreateFallbackEyedropperImage()
        End If

        Try
            ' The image is copied into a new Bitmap so the file handle is released when the
            ' source is disposed. The returned bitmap belongs to the caller.
            Using SourceImage As Image = Image.FromFile(ResolvedPath)
                Return New Bitmap(SourceImage)
            End Using
        Catch ex As ArgumentException
            Return CreateFallbackEyedropperImage()
        Catch ex As IOException
            Return CreateFallbackEyedropperImage()
        Catch ex As UnauthorizedAccessException
            Return CreateFallbackEyedropperImage()
        Catch ex As OutOfMemoryException
            Return CreateFallbackEyedropperImage()
        End Try

    End Function

    ''' <summary>
    ''' Resolves the first candidate file name that can be located beneath the
    ''' Icons folder of the application base or startup directory.
    ''' </summary>
    ''' <param name="fileNames">The ordered candidate file names that should be probed.</param>
    ''' <returns>The resolved file path, or <see cref="String.Empty"/> when no candidate exists.</returns>
    Private Shared Function ResolveFirstAvailablePath(ParamArray fileNames As String()) As String
        For Each FileName As String In fileNames
            ' Blank candidate names are skipped instead of being combined into a folder path.
            If String.IsNullOrWhiteSpace(FileName) Then Continue For

            ' The base directory is checked before the startup path, and both are tried before
            ' moving to the next name.
            Dim SearchPaths() As String = {
                Path.Combine(AppContext.BaseDirectory, "Icons", FileName),
                Path.Combine(Application.StartupPath, "Icons", FileName)
            }

            For Each SearchPath As String In SearchPaths
                ' File.Exists returns False instead of throwing when the path is invalid or
                ' cannot be accessed.
                If Not File.Exists(SearchPath) Then Continue For
                Return SearchPath
            Next
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Creates a lightweight in-memory eyedropper glyph so the command still
    ''' receives a recognisable icon before dedicated artwork is delivered.
    ''' </summary>
    ''' <returns>The fallback bitmap used when no artwork can be loaded from disk.</returns>
    Private Shared Function CreateFallbackEyedropperImage() As Image
        ' The caller owns this 32 by 32 bitmap and should dispose it.
        Dim IconBitmap As New Bitmap(32, 32)

        Using IconGraphics As Graphics = Graphics.FromImage(IconBitmap)
            IconGraphics.Clear(Color.Transparent)
            IconGraphics.SmoothingMode = SmoothingMode.AntiAlias

            Using HandlePen As New Pen(Color.White, 5.0F)
                HandlePen.StartCap = LineCap.Round
                HandlePen.EndCap = LineCap.Round
                ' The handle runs diagonally from the lower left (8,24) to the upper right
                ' (23,9).
                IconGraphics.DrawLine(HandlePen, 8, 24, 23, 9)
            End Using

            Using TipBrush As New SolidBrush(Color.FromArgb(245, 70, 85))
                ' The 9 by 9 tip spans x 19 to 28 and y 5 to 14, so it covers the upper end of
                ' the handle.
                IconGraphics.FillEllipse(TipBrush, 19, 5, 9, 9)
            End Using
        End Using

        Return IconBitmap
    End Function

End Class
