' Draws a round tool button with SkiaSharp on an SKControl: an opaque background, a filled circle
' with an outline, a large symbol above the centre and a small caption below. Every appearance
' setter stores its value and calls Invalidate. The mouse overrides update the hover and pressed
' flags the same way, so all drawing happens in OnPaintSurface on the next repaint. The fill is
' chosen from that state with pressed first, then selected, then hover, then the plain fill. The
' outline changes colour only for the selected tool.
Imports System.ComponentModel
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports WinFormsMouseEventArgs = System.Windows.Forms.MouseEventArgs

''' <summary>
''' Makes Click the event the designer wires up on double-click.
''' </summary>
<DefaultEvent("Click")>
Public Class OMRCircularToolButton
    Inherits SKControl

    Private _toolSymbol As String = "T"
    Private _toolCaption As String = "Text"

    Private _canvasBackColor As Color = Color.DarkSlateGray
    Private _circleFillColor As Color = Color.Beige
    Private _hoverFillColor As Color = Color.FromArgb(250, 250, 225)
    Private _pressedFillColor As Color = Color.FromArgb(235, 235, 205)
    Private _selectedFillColor As Color = Color.FromArgb(255, 235, 245)
    Private _borderColor As Color = Color.FromArgb(95, 95, 80)
    Private _selectedBorderColor As Color = Color.DeepSkyBlue
    Private _textColor As Color = Color.Black

    ''' <summary>
    ''' Only the selection flag is public; hover and pressed are set by the mouse overrides alone.
    ''' </summary>
    Private _isSelectedTool As Boolean = False
    Private _isHovered As Boolean = False
    Private _isPressed As Boolean = False

    ''' <summary>
    ''' TabStop is off, so the button is skipped in keyboard tab order. BackColor starts in step
    ''' with the canvas colour field.
    ''' </summary>
    Public Sub New()
        Name = "OMRCircularToolButton"
        Size = New Size(64, 64)
        MinimumSize = New Size(32, 32)
        Margin = New Padding(0)
        Cursor = Cursors.Hand
        TabStop = False
        BackColor = _canvasBackColor
    End Sub

    ''' <summary>
    ''' DefaultValue matches the field initialiser, so the designer writes the property only when it
    ''' has been changed.
    ''' </summary>
    <Category("OMR Appearance")>
    <DefaultValue("T")>
    Public Property ToolSymbol() As String
        Get
            Return _toolSymbol
        End Get
        Set(Value As String)
            ' A Nothing value is stored as an empty string, so drawing never receives Nothing.
            _toolSymbol = If(Value, String.Empty)
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    <DefaultValue("Text")>
    Public Property ToolCaption() As String
        Get
            Return _toolCaption
        End Get
        Set(Value As String)
            _toolCaption = If(Value, String.Empty)
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property CanvasBackColor() As Color
        Get
            Return _canvasBackColor
        End Get
        Set(Value As Color)
            ' Alpha is forced to 255 because WinForms BackColor rejects translucent colours unless
            ' the control allows transparency. For example, an input of (128, 10, 20, 30) is
            ' stored as (255, 10, 20, 30).
            _canvasBackColor = Color.FromArgb(255, Value.R, Value.G, Value.B)
            BackColor = _canvasBackColor
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property CircleFillColor() As Color
        Get
            Return _circleFillColor
        End Get
        Set(Value As Color)
            _circleFillColor = Value
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property HoverFillColor() As Color
        Get
            Return _hoverFillColor
        End Get
        Set(Value As Color)
            _hoverFillColor = Value
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property PressedFillColor() As Color
        Get
            Return _pressedFillColor
        End Get
        Set(Value As Color)
            _pressedFillColor = Value
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property SelectedFillColor() As Color
        Get
            Return _selectedFillColor
        End Get
        Set(Value As Color)
            _selectedFillColor = Value
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property BorderColor() As Color
        Get
            Return _borderColor
        End Get
        Set(Value As Color)
            _borderColor = Value
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property SelectedBorderColor() As Color
        Get
            Return _selectedBorderColor
        End Get
        Set(Value As Color)
            _selectedBorderColor = Value
            Invalidate()
        End Set
    End Property

    <Category("OMR Appearance")>
    Public Property TextColor() As Color
        Get
            Return _textColor
        End Get
        Set(Value As Color)
            _textColor = Value
            Invalidate()
        End Set
    End Property

    <Category("OMR State")>
    <DefaultValue(False)>
    Public Property IsSelectedTool() As Boolean
        Get
            Return _isSelectedTool
        End Get
        Set(Value As Boolean)
            ' Repaints only on a real change, so setting the same selection again does no work.
            If _isSelectedTool <> Value Then
                _isSelectedTool = Value
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _isHovered = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _isHovered = False
        ' Clearing the pressed flag here keeps the pressed fill from sticking when the pointer
        ' leaves while the button is held.
        _isPressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As WinFormsMouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only the left button shows the pressed fill; other buttons still raise the base events.
        If e.Button = MouseButtons.Left Then
            _isPressed = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As WinFormsMouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            _isPressed = False
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaintSurface(e As SKPaintSurfaceEventArgs)
        MyBase.OnPaintSurface(e)

        Dim canvas As SKCanvas = e.Surface.Canvas
        ' Sizes come from the surface info, in pixels.
        Dim surfaceWidth As Single = e.Info.Width
        Dim surfaceHeight As Single = e.Info.Height

        canvas.Clear(ToSKColor(_canvasBackColor))

        ' A surface of one pixel or less gets only the background, which avoids drawing a
        ' degenerate circle.
        If surfaceWidth <= 1 OrElse surfaceHeight <= 1 Then
            canvas.Flush()
            Return
        End If

        Dim circleDiameter As Single = Math.Min(surfaceWidth, surfaceHeight)
        Dim centerX As Single = surfaceWidth / 2.0F
        Dim centerY As Single = surfaceHeight / 2.0F
        ' For a 64×64 control: diameter 64, border max(1.5, 1.408) = 1.5, and radius 32 − 2.4 − 1
        ' = 28.6. The stroke is centred on the circle, so the inset of 1.6 border widths plus one
        ' pixel leaves room for the outer half of the stroke. At 200 pixels the border is 4.4 and
        ' the radius 91.96.
        Dim borderWidth As Single = Math.Max(1.5F, circleDiameter * 0.022F)
        Dim circleRadius As Single = Math.Max(1.0F, circleDiameter / 2.0F - (borderWidth * 1.6F) - 1.0F)

        Dim fillColor As Color = ResolveCurrentFillColor()
        ' The outline colour depends only on selection, while the fill also reflects hover and
        ' press.
        Dim drawingBorderColor As Color = If(_isSelectedTool, _selectedBorderColor, _borderColor)

        Using fillPaint As New SKPaint()
            fillPaint.IsAntialias = True
            fillPaint.Style = SKPaintStyle.Fill
            fillPaint.Color = ToSKColor(fillColor)
            canvas.DrawCircle(centerX, centerY, circleRadius, fillPaint)
        End Using

        ' The outline is drawn after the fill on the same circle so the fill does not cover it.
        Using borderPaint As New SKPaint()
            borderPaint.IsAntialias = True
            borderPaint.Style = SKPaintStyle.Stroke
            borderPaint.StrokeWidth = borderWidth
            borderPaint.StrokeCap = SKStrokeCap.Round
            borderPaint.Color = ToSKColor(drawingBorderColor)
            canvas.DrawCircle(centerX, centerY, circleRadius, borderPaint)
        End Using

        DrawButtonText(canvas, centerX, centerY, circleRadius)

        canvas.Flush()
    End Sub

    ''' <summary>
    ''' Because pressed is checked first, a pressed selected tool shows the pressed colour. Hovering
    ''' over the selected tool keeps the selected fill.
    ''' </summary>
    Private Function ResolveCurrentFillColor() As Color
        If _isPressed Then
            Return _pressedFillColor
        End If

        If _isSelectedTool Then
            Return _selectedFillColor
        End If

        If _isHovered Then
            Return _hoverFillColor
        End If

        Return _circleFillColor
    End Function

    ''' <summary>
    ''' Text sizes scale with the circle radius, with floors of 8 and 6; at radius 28.6 the symbol
    ''' is about 15.2 and the caption about 8.0. Baselines sit 0.12 radius above and 0.45 radius
    ''' below the centre, for example 28.57 and 44.87 on a 64-pixel square. Both strings are centred
    ''' horizontally on centerX.
    ''' </summary>
    Private Sub DrawButtonText(canvas As SKCanvas,
                               centerX As Single,
                               centerY As Single,
                               radius As Single)

        Dim symbol As String = If(_toolSymbol, String.Empty)
        Dim caption As String = If(_toolCaption, String.Empty)
        Dim primaryTextSize As Single = Math.Max(8.0F, radius * 0.53F)
        Dim secondaryTextSize As Single = Math.Max(6.0F, radius * 0.28F)

        ' The typeface, both fonts and the paint are created and disposed on every paint.
        Using typeface As SKTypeface = SKTypeface.FromFamilyName("Segoe UI", SKFontStyle.Bold)
            Using symbolFont As New SKFont(typeface, primaryTextSize, 1.0F, 0.0F)
                Using captionFont As New SKFont(typeface, secondaryTextSize, 1.0F, 0.0F)
                    Using textPaint As New SKPaint()
                        textPaint.IsAntialias = True
                        textPaint.Style = SKPaintStyle.Fill
                        textPaint.Color = ToSKColor(_textColor)

                        Dim symbolBaseLine As Single = centerY - radius * 0.12F
                        Dim captionBaseLine As Single = centerY + radius * 0.45F
                        canvas.DrawText(
                            symbol, centerX, symbolBaseLine,
                            SKTextAlign.Center, symbolFont, textPaint)
                        canvas.DrawText(
                            caption, centerX, captionBaseLine,
                            SKTextAlign.Center, captionFont, textPaint)
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' SKColor takes red, green, blue and then alpha, unlike the ARGB order of System.Drawing.
    ''' Alpha is kept, so fill, border and text colours may be translucent over the opaque
    ''' background.
    ''' </summary>
    Private Shared Function ToSKColor(sourceColor As Color) As SKColor
        Return New SKColor(sourceColor.R, sourceColor.G, sourceColor.B, sourceColor.A)
    End Function
End Class
