' Shows a borderless startup splash on its own background STA thread with its own message loop, so
' the splash keeps animating while the main thread goes on loading. The coordinator starts that
' thread once and waits up to four seconds for the form's Shown event. After that it sends stage
' changes and the close request through BeginInvoke, so the form is only touched on its own
' thread. The shared Gate lock guards the form and thread references, and ActiveFlag, read and
' written with Interlocked, turns away a second Start. The form draws a 24-block progress bar over
' stretched artwork and fills six blocks per stage.
Imports System.Threading

''' <summary>
''' The stages the splash shows, 0 to 4. MyApplication passes 1 and 2 around the database
''' preparation; the main window reports the last two.
''' </summary>
Friend Enum OMRStartupSplashStage
    Starting = 0
    PreparingDatabase = 1
    DatabaseReady = 2
    FormShown = 3
    StartupLayoutComplete = 4
End Enum

Friend NotInheritable Class OMRStartupSplashCoordinator
    Private Sub New()
    End Sub

    Private Shared ReadOnly Gate As New Object()
    Private Shared Splash As FormOMRStartupSplash = Nothing
    Private Shared SplashThread As Thread = Nothing
    Private Shared StartedSignal As ManualResetEventSlim = Nothing
    ''' <summary>
    ''' Holds 1 while a splash is starting or running; CloseSplash sets it back to 0, and so does a
    ''' failure inside RunSplash.
    ''' </summary>
    Private Shared ActiveFlag As Integer = 0

    Public Shared ReadOnly Property IsActive As Boolean
        Get
            ' CompareExchange with equal values reads the flag atomically and leaves it unchanged.
            Return Interlocked.CompareExchange(ActiveFlag, 0, 0) = 1
        End Get
    End Property

    Public Shared Sub Start()
        ' Only the caller that moves the flag from 0 to 1 goes on; later calls return until the
        ' flag is reset.
        If Interlocked.CompareExchange(ActiveFlag, 1, 0) <> 0 Then
            Return
        End If

        Dim started = New ManualResetEventSlim(False)
        SyncLock Gate
            StartedSignal = started
            SplashThread = New Thread(Sub() RunSplash(started)) With {
                .IsBackground = True,
                .Name = "OMRStartupSplashUI"
            }
            ' Windows Forms needs an STA thread, and the apartment can only be set before the
            ' thread starts.
            SplashThread.SetApartmentState(ApartmentState.STA)
            SplashThread.Start()
        End SyncLock

        ' Start blocks until the form is shown or RunSplash ends, since its Finally sets the
        ' signal; after four seconds it gives up and asks the form to close.
        If Not started.Wait(TimeSpan.FromSeconds(4)) Then
            CloseSplash()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the splash thread; Application.Run returns when the form closes, and Using then
    ''' disposes the form.
    ''' </summary>
    Private Shared Sub RunSplash(signal As ManualResetEventSlim)
        Try
            Using overlay = New FormOMRStartupSplash()
                SyncLock Gate
                    Splash = overlay
                End SyncLock

                AddHandler overlay.Shown, Sub() signal.Set()
                Application.Run(overlay)
            End Using
        Catch
            ' Any failure is swallowed here, and clearing the flag makes IsActive read false.
            Interlocked.Exchange(ActiveFlag, 0)
        Finally
            ' Setting the signal here also releases Start's wait when the form failed before it
            ' was shown.
            signal.Set()
            SyncLock Gate
                Splash = Nothing
                SplashThread = Nothing
            End SyncLock
        End Try
    End Sub

    Public Shared Sub SetStage(stage As Integer)
        Dim current As FormOMRStartupSplash = Nothing
        SyncLock Gate
            current = Splash
        End SyncLock

        If current IsNot Nothing Then
            Try
                If current.IsHandleCreated AndAlso Not current.IsDisposed Then
                    ' BeginInvoke queues the call without waiting; the caught exception covers a
                    ' handle destroyed between the check and the call, and calls made before the
                    ' handle exists are dropped.
                    current.BeginInvoke(CType(Sub() current.SetStage(stage), MethodInvoker))
                End If
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    Public Shared Sub CloseSplash()
        ' The flag is cleared even when no form exists yet, so IsActive reads false at once.
        Interlocked.Exchange(ActiveFlag, 0)
        Dim current As FormOMRStartupSplash = Nothing
        SyncLock Gate
            current = Splash
        End SyncLock

        If current IsNot Nothing Then
            Try
                If current.IsHandleCreated AndAlso Not current.IsDisposed Then
                    ' Closing on the form's thread ends Application.Run in RunSplash, which then
                    ' disposes the form and clears the shared references.
                    current.BeginInvoke(CType(Sub() current.Close(), MethodInvoker))
                End If
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub
End Class

Friend NotInheritable Class FormOMRStartupSplash
    Inherits Form

    ''' <summary>
    ''' The artwork's own coordinate size; the progress bar geometry below is given in these units
    ''' and scaled to the client area.
    ''' </summary>
    Private Const ArtworkWidth As Single = 1286.0F
    Private Const ArtworkHeight As Single = 862.0F
    Private _stage As Integer = 0
    Private _pulse As Integer = 0
    Private ReadOnly _animation As New System.Windows.Forms.Timer()

    Public Sub New()
        Me.Name = "FormOMRStartupSplash"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        ShowIcon = False
        TopMost = False
        ClientSize = New Size(680, 456)
        BackColor = Color.FromArgb(36, 27, 43)
        DoubleBuffered = True

        Dim artworkPath = System.IO.Path.Combine(AppContext.BaseDirectory, "Icons", "OMRStartupSplash.png")
        If System.IO.File.Exists(artworkPath) Then
            Using artwork = Image.FromFile(artworkPath)
                ' Copying into a new Bitmap lets the loaded image be disposed, which releases the
                ' file lock that Image.FromFile holds.
                BackgroundImage = New Bitmap(artwork)
            End Using
            BackgroundImageLayout = ImageLayout.Stretch
        Else
            Text = "OMR Sheet Designer — Loading..."
        End If

        _animation.Interval = 100
        AddHandler _animation.Tick, AddressOf AnimationTick
        _animation.Start()
    End Sub

    Friend Sub SetStage(stage As Integer)
        ' Clamps the stage to 0..4 and never lowers it, so late calls cannot move the bar back;
        ' with the current stage at 3, SetStage(2) keeps 3 and SetStage(9) gives 4.
        _stage = Math.Max(_stage, Math.Min(4, Math.Max(0, stage)))
        Invalidate()
    End Sub

    Private Sub AnimationTick(sender As Object, e As EventArgs)
        _pulse += 1
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim graphics = e.Graphics
        graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        If BackgroundImage Is Nothing Then
            Using titleFont As New Font("Segoe UI", 17.0F, FontStyle.Bold)
                Using titleBrush As New SolidBrush(Color.White)
                    graphics.DrawString("OMR Sheet Designer", titleFont, titleBrush, 25.0F, 35.0F)
                End Using
            End Using
        End If

        Dim scaleX As Single = ClientSize.Width / ArtworkWidth
        Dim scaleY As Single = ClientSize.Height / ArtworkHeight
        ' At the default 680x456 client both scales are about 0.529, giving a bar near X 101.5, Y
        ' 366.1, width 481.2 and height 20.1.
        Dim progressRect = New RectangleF(192.0F * scaleX, 692.0F * scaleY, 910.0F * scaleX, 38.0F * scaleY)
        Using trackPen As New Pen(Color.FromArgb(48, 41, 55), 1.4F)
            graphics.DrawRectangle(trackPen, progressRect.X, progressRect.Y, progressRect.Width, progressRect.Height)
        End Using

        Dim blockCount As Integer = 24
        ' Six blocks per stage: stage 2 fills 12 of the 24 blocks, and stage 4 fills all of them.
        Dim filled As Integer = Math.Min(blockCount, _stage * 6)
        Dim paddingX = 5.0F * scaleX
        Dim paddingY = 5.0F * scaleY
        Dim gap = 3.0F * scaleX
        ' Padding on both sides and 23 gaps are removed, and the rest is shared equally; at the
        ' default size that is about (481.2 - 5.3 - 36.5) / 24, or about 18.3.
        Dim blockWidth = (progressRect.Width - (2.0F * paddingX) - ((blockCount - 1) * gap)) / blockCount
        Dim blockHeight = progressRect.Height - (2.0F * paddingY)

        For index = 0 To blockCount - 1
            Dim blockRect = New RectangleF(progressRect.X + paddingX + (index * (blockWidth + gap)),
                                           progressRect.Y + paddingY,
                                           blockWidth,
                                           blockHeight)
            Dim isFilled = index < filled
            ' The highlight cycles over the three blocks after the filled ones and is clamped to
            ' the last block; with stage 1 (6 filled) and _pulse 7 it falls on block 7, and at
            ' stage 4 no block is highlighted.
            Dim isActive = Not isFilled AndAlso index = Math.Min(blockCount - 1, filled + (_pulse Mod 3))
            Dim blockColor = If(isFilled, Color.FromArgb(189, 112, 155),
                                If(isActive, Color.FromArgb(221, 181, 205), Color.FromArgb(213, 211, 220)))
            Using blockBrush As New SolidBrush(blockColor)
                graphics.FillRectangle(blockBrush, blockRect)
            End Using
        Next
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The timer is stopped and disposed so that no further ticks invalidate the closing form.
        _animation.Stop()
        RemoveHandler _animation.Tick, AddressOf AnimationTick
        _animation.Dispose()
        If BackgroundImage IsNot Nothing Then
            Dim artwork = BackgroundImage
            ' The image is detached before it is disposed, so a later paint never draws a disposed
            ' bitmap.
            BackgroundImage = Nothing
            artwork.Dispose()
        End If
        MyBase.OnFormClosed(e)
    End Sub
End Class
