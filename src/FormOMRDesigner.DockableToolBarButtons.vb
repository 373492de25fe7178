' Connects the OMR sheet designer's toolbar buttons to the embedded page designer. It turns icon
' files into PNG data URIs for the designer's move cursors. It swaps toolbar icons to show bubble
' selection, ruler mode and resize axis, and it attaches the WebView2 message handler once. The
' pink-fill button depends on a stored selection count; the selection-cleared handler and the
' disable path reset that count, and updates from other threads go through a BeginInvoke wrapper.
' Turning resize mode on first turns off multi-select and cursor mode, then refreshes object
' snapping.
Imports System.Drawing.Drawing2D
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Numerics
Imports System.Text.Json
Imports System.Xml.Serialization
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Buffers.Text

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

#Region "Fields - OMRSheetDesigner"
    ''' <summary>
    ''' Maps an icon file name to its finished data URI. A failed load returns before anything is
    ''' stored, so a later call tries that file again.
    ''' </summary>
    Private ReadOnly _omrMoveCursorDataUriByFileName As New Dictionary(Of String, String)
    ''' <summary>
    ''' Never below zero, because UpdateOMRPinkFillButtonState clamps it. It decides both the bucket
    ''' icon and whether the pink-fill button is enabled.
    ''' </summary>
    Private _omrBubbleSelectionCount As Integer
    Private _omrSelectedBubbleOwnerId As String
    ''' <summary>
    ''' Cycles through 0, 1 and 2; 0 means the ruler button is inactive.
    ''' </summary>
    Private _omrRulerMode As Integer
#End Region

#Region "Methods - OMR Visual Studio Designer - OMRSheetDesigner"
#End Region

#Region "Methods - OMR Runtime Cursor Resources - OMRSheetDesigner"
    ''' <summary>
    ''' The work runs synchronously and the method returns a completed task so callers can await it.
    ''' Any icon that fails to load reaches the designer as an empty string.
    ''' </summary>
    Private Function ApplyOMRMoveCursorResourcesAsync() As Task
        Dim moveCursorDataUri As String = GetOMRToolbarCursorDataUri("move.png")
        Dim horizontalCursorDataUri As String = GetOMRToolbarCursorDataUri("horizontalmove.png")
        Dim verticalCursorDataUri As String = GetOMRToolbarCursorDataUri("verticalmove.png")

        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.ConfigureRuntimeMoveCursorDataUris(moveCursorDataUri, horizontalCursorDataUri, verticalCursorDataUri)
        End If

        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Draws the icon centred on a transparent 48x48 canvas, keeping its aspect ratio, and encodes
    ''' the canvas as a base64 PNG data URI.
    ''' </summary>
    Private Function GetOMRToolbarCursorDataUri(fileName As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then
            Return String.Empty
        End If

        Dim cached As String = String.Empty
        If _omrMoveCursorDataUriByFileName.TryGetValue(fileName, cached) Then
            Return cached
        End If

        Dim image As Image = LoadDockableToolImage(ResolveDockableToolIconPath(fileName))
        If image Is Nothing Then
            Return String.Empty
        End If

        ' Finally disposes the loaded image even if drawing or encoding throws; on an exception
        ' nothing is cached.
        Try
            Using canvas As New Bitmap(48, 48, Imaging.PixelFormat.Format32bppArgb)
                Using graphics As Graphics = Graphics.FromImage(canvas)
                    graphics.Clear(Color.Transparent)
                    graphics.SmoothingMode = SmoothingMode.AntiAlias
                    graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                    graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
                    graphics.CompositingQuality = CompositingQuality.HighQuality

                    ' Uses the smaller of the two scales so the whole image fits. For a 96x64
                    ' image, scaleX is 0.5 and scaleY is 0.75, so the image is drawn at 48x32.
                    ' Math.Max(1, ...) guards against a zero dimension.
                    Dim scaleX As Double = 48.0R / Math.Max(1, image.Width)
                    Dim scaleY As Double = 48.0R / Math.Max(1, image.Height)
                    Dim scale As Double = Math.Min(scaleX, scaleY)
                    Dim drawWidth As Integer = Math.Max(1, CInt(Math.Round(image.Width * scale)))
                    Dim drawHeight As Integer = Math.Max(1, CInt(Math.Round(image.Height * scale)))
                    ' Centres the drawn image; for the 48x32 case the rectangle starts at (0, 8).
                    Dim destinationRect As New Rectangle((48 - drawWidth) \ 2, (48 - drawHeight) \ 2, drawWidth, drawHeight)
                    graphics.DrawImage(image, destinationRect, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel)
                End Using

                Using stream As New IO.MemoryStream()
                    canvas.Save(stream, Imaging.ImageFormat.Png)
                    cached = "data:image/png;base64," & Convert.ToBase64String(stream.ToArray())
                End Using
            End Using
        Finally
            image.Dispose()
        End Try

        ' A successful result is stored so later calls skip loading and encoding.
        _omrMoveCursorDataUriByFileName(fileName) = cached
        Return cached
    End Function

#End Region

#Region "Methods - OMR Runtime Selection - OMRSheetDesigner"
    ''' <summary>
    ''' Does nothing unless bubble selection mode is on. It uses the UI-thread wrapper so the button
    ''' update runs on the form's thread.
    ''' </summary>
    Private Sub OMRPageDesigner_RuntimeSelectionCleared(sender As Object, e As EventArgs)
        If Not _omrBubbleSelectionModeEnabled Then
            Return
        End If

        _omrSelectedBubbleOwnerId = String.Empty
        UpdateOMRPinkFillButtonStateOnUiThread(0)
    End Sub
#End Region

#Region "Methods - OMR Pink Fill Button - OMRSheetDesigner"
    ''' <summary>
    ''' Enabling only refreshes the icon from the stored count and leaves Enabled untouched.
    ''' Disabling clears the owner and the count, which disables the button through
    ''' UpdateOMRPinkFillButtonState.
    ''' </summary>
    Private Sub SetOMRBubblePinkFillButtonEnabled(enabled As Boolean)
        If enabled Then
            SetOMRPinkFillButtonImage(_omrBubbleSelectionCount > 0)
            Return
        End If

        _omrSelectedBubbleOwnerId = String.Empty
        UpdateOMRPinkFillButtonState(0)
    End Sub

    Private Sub UpdateOMRPinkFillButtonState(selectionCount As Integer)
        _omrBubbleSelectionCount = Math.Max(0, selectionCount)
        SetOMRPinkFillButtonImage(_omrBubbleSelectionCount > 0)

        If _omrBubblePinkFillButton IsNot Nothing Then
            ' The button is enabled only when selection mode is on and at least one bubble is
            ' selected.
            _omrBubblePinkFillButton.Enabled = _omrBubbleSelectionModeEnabled AndAlso _omrBubbleSelectionCount > 0
        End If
    End Sub

    Private Sub UpdateOMRPinkFillButtonStateOnUiThread(selectionCount As Integer)
        ' Skips the update during or after disposal, since the controls may already be gone.
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' Before the handle exists, the update runs directly on the calling thread. Disposal or
        ' invalid-operation errors raised by BeginInvoke during shutdown are swallowed.
        If IsHandleCreated AndAlso InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(Sub() UpdateOMRPinkFillButtonState(selectionCount)))
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try
            Return
        End If

        UpdateOMRPinkFillButtonState(selectionCount)
    End Sub

    Private Sub SetOMRPinkFillButtonImage(hasSelection As Boolean)
        If _omrBubblePinkFillButton Is Nothing Then
            Return
        End If

        ' One bucket icon means a selection exists, the other means none; the icon is reloaded on
        ' every call.
        Dim iconFileName As String = If(hasSelection, "bucket.png", "bucket (1).png")
        _omrBubblePinkFillButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath(iconFileName))
    End Sub
#End Region

#Region "Methods - OMR Ruler Button - OMRSheetDesigner"
    Private Sub OMRRulerButton_Click(sender As Object, e As EventArgs)
        ' Steps the mode 0 → 1 → 2 → 0.
        _omrRulerMode += 1
        If _omrRulerMode > 2 Then
            _omrRulerMode = 0
        End If

        ' 1. Pas de rulermodus van de designer aan
        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.SetRuntimeMeasurementRulerMode(_omrRulerMode)
        End If

        ' 2. Update de knop visueel
        SetOMRRulerButtonImage()

        ' 3. Update active state
        If _omrRulerButton IsNot Nothing Then
            _omrRulerButton.IsActive = (_omrRulerMode <> 0)
        End If
    End Sub

    Private Sub SetOMRRulerButtonImage()
        If _omrRulerButton Is Nothing Then Exit Sub

        Dim iconFileName As String = "ruler1.png"
        ' Modes 0 and 1 share ruler1.png; only mode 2 uses the other icon.
        If _omrRulerMode = 2 Then
            iconFileName = "ruler (1).png"
        End If

        _omrRulerButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath(iconFileName))
    End Sub
#End Region

#Region "Methods - OMR Runtime Resize - OMRSheetDesigner"
    Private Sub SetOMRResizeMode(enabled As Boolean)
        ' Multi-select and resize mode exclude each other. Turning resize off leaves cursor mode
        ' as it is.
        If enabled AndAlso _omrObjectMultiSelectModeEnabled Then
            SetOMRObjectMultiSelectMode(False)
        End If

        _omrResizeModeEnabled = enabled
        If enabled Then
            _omrCursorModeEnabled = False
            If _omrCursorButton IsNot Nothing Then _omrCursorButton.IsActive = False
        End If

        If _omrResizeButton IsNot Nothing Then
            _omrResizeButton.IsActive = enabled
        End If

        ' Resets to the neutral icon; the axis-changed event sets the axis icon later.
        SetOMRResizeButtonImage("none")

        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = enabled
            ' Switches the designer to the Select tool, unless the line creation tool is active.
            If enabled AndAlso Not UserControlomrPageDesigner1.RuntimeLineCreationToolActive Then
                UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
            End If
        End If

        RefreshObjectSnapActivationForManipulation()
    End Sub

    Private Sub OMRPageDesigner_RuntimeResizeAxisChanged(sender As Object, e As OMRRuntimeResizeAxisChangedEventArgs)
        ' If resize mode is off or the event carries no arguments, the button goes back to the
        ' neutral icon.
        If Not _omrResizeModeEnabled OrElse e Is Nothing Then
            SetOMRResizeButtonImage("none")
            Return
        End If

        SetOMRResizeButtonImage(e.Axis)
    End Sub

    Private Sub SetOMRResizeButtonImage(axis As String)
        If _omrResizeButton Is Nothing Then
            Return
        End If

        Dim iconFileName As String = "resize.png"
        ' The match ignores null, surrounding whitespace and letter case, so " X " selects
        ' circle.png; any other value keeps resize.png.
        Select Case (If(axis, String.Empty)).Trim().ToLowerInvariant()
            Case "x"
                iconFileName = "circle.png"
            Case "y"
                iconFileName = "circle2.png"
        End Select

        _omrResizeButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath(iconFileName))
    End Sub
#End Region

#Region "Methods - OMR Bubble Selection WebMessage - OMRSheetDesigner"
    ''' <summary>
    ''' Guarded by a flag so the handler is added only once. If the WebView2 or its CoreWebView2 is
    ''' not ready, the method returns without setting the flag, so a later call can try again.
    ''' </summary>
    Private Sub EnsureOMRBubbleSelectionWebMessageHandler()
        If _omrBubbleSelectionWebMessageHandlerInstalled Then
            Return
        End If

        Dim webView As WebView2 = TryCast(FindOMRWebViewControl(PanelWorkspace), WebView2)
        If webView Is Nothing OrElse webView.IsDisposed OrElse webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' Keeps a reference to the WebView whose CoreWebView2 the handler is attached to.
        _omrBubbleSelectionWebView = webView
        AddHandler _omrBubbleSelectionWebView.CoreWebView2.WebMessageReceived, AddressOf OMRBubbleSelection_WebMessageReceived
        _omrBubbleSelectionWebMessageHandlerInstalled = True
    End Sub
#End Region

End Class
