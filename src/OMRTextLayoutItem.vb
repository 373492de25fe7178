' Holds every setting of one text element on the sheet: its content source, millimetre placement
' and width, font and style flags, and solid or gradient colouring. It also carries text
' direction, alignment, growth, rotation, opacity, visibility, locking and stacking order. Colours
' are packed ARGB integers, and each list starts empty per instance.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Text.Json.Serialization

Public Class OMRTextLayoutItem
    ''' <summary>
    ''' Every new instance gets a fresh GUID in "N" format, which is 32 hex digits with no hyphens,
    ''' so copies made by construction never share an Id.
    ''' </summary>
    Public Property Id As String = System.Guid.NewGuid().ToString("N")
    Public Property Name As String = "Text"
    Public Property Text As String = "Text"
    ''' <summary>
    ''' StaticText is the default source, and DataFieldKey and FallbackText both start empty.
    ''' </summary>
    Public Property ContentSource As OMRTextContentSource = OMRTextContentSource.StaticText
    Public Property DataFieldKey As String = String.Empty
    Public Property FallbackText As String = String.Empty
    Public Property LeftMm As Double = 20
    Public Property TopMm As Double = 20
    Public Property WidthMm As Double = 60
    Public Property FontFamily As String = "Segoe UI"
    Public Property FontSizePt As Double = 12
    Public Property IsBold As Boolean = False
    Public Property IsItalic As Boolean = False
    Public Property IsUnderline As Boolean = False
    Public Property IsStrikeThrough As Boolean = False
    Public Property IsTextBlock As Boolean = False
    ''' <summary>
    ''' The spans, line starts and visual width default to empty and 0.
    ''' </summary>
    Public Property TextBlockSpans As New List(Of OMRTextBlockSpan)()
    Public Property TextBlockVisualLineStarts As New List(Of Integer)()
    Public Property TextBlockVisualWidthMm As Double = 0
    Public Property TextColorArgb As Integer = System.Drawing.Color.Black.ToArgb()
    Public Property CharacterColorOverrides As New List(Of OMRTextCharacterColorOverride)()
    Public Property FillType As OMRTextFillType = OMRTextFillType.Solid
    ''' <summary>
    ''' Four gradient stop colours are kept beside a separate start and end pair. Both sets run from
    ''' black to royal blue by default, with the angle at 0 degrees.
    ''' </summary>
    Public Property GradientColor1Argb As Integer = System.Drawing.Color.Black.ToArgb()
    Public Property GradientColor2Argb As Integer = System.Drawing.Color.FromArgb(255, 35, 74, 117).ToArgb()
    Public Property GradientColor3Argb As Integer = System.Drawing.Color.FromArgb(255, 67, 105, 171).ToArgb()
    Public Property GradientColor4Argb As Integer = System.Drawing.Color.RoyalBlue.ToArgb()
    Public Property GradientStartColorArgb As Integer = System.Drawing.Color.Black.ToArgb()
    Public Property GradientEndColorArgb As Integer = System.Drawing.Color.RoyalBlue.ToArgb()
    Public Property GradientAngleDegrees As Double = 0
    Public Property RotationDegrees As Double = 0
    Public Property TextDirection As OMRTextDirection = OMRTextDirection.Automatic
    Public Property TextAlignment As OMRTextAlignment = OMRTextAlignment.Start
    Public Property GrowthDirection As OMRTextGrowthDirection = OMRTextGrowthDirection.FollowAlignment
    ''' <summary>
    ''' Opacity is an Integer whose default is 100.
    ''' </summary>
    Public Property Opacity As Integer = 100
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    ''' <summary>
    ''' ZIndex defaults to 0, so new items share one stacking level until it is changed.
    ''' </summary>
    Public Property ZIndex As Integer = 0

End Class
