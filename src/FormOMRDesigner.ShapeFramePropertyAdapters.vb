' Puts the designer's layout items in front of TypeDescriptor-based editors such as a
' PropertyGrid, using adapter classes nested in FormOMRDesigner. Each adapter holds only a
' reference to one layout item, given to its constructor, and forwards every property read and
' write straight to that item. Setters clamp values as they are written: positions and sizes stay
' inside a 0–210 mm horizontal and 0–297 mm vertical area, sizes stay at least 0.1 mm, opacity
' stays within 0–100 and Z-index stays non-negative. The shape and frame adapters implement
' ICustomTypeDescriptor so that the listed properties depend on the item's current state, and
' RefreshProperties.All on the properties that change that state makes the editor ask for the list
' again. The line and bubble grid adapters add members to partial classes, including helpers that
' work out how many bubble rows and columns fit and pull a grid back inside its margins.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.ComponentModel

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Wraps one OMRShapeLayoutItem for the property editor. The Correction properties are shown
    ''' only for items that OMRDesignHierarchy.IsPinkCorrectionShape accepts, and CornerRadiusMm is
    ''' shown only for rounded rectangles.
    ''' </summary>
    Private NotInheritable Class OMRLIST_ShapePropertyAdapter
        Implements ICustomTypeDescriptor

        ''' <summary>
        ''' The adapter's only state. Every getter reads this item and every setter writes to it, so
        ''' edits take effect on the item with no separate commit step.
        ''' </summary>
        Private ReadOnly _shapeItem As OMRShapeLayoutItem

        ''' <summary>
        ''' Rejects Nothing at construction, so no property accessor needs its own null check on the
        ''' wrapped item.
        ''' </summary>
        Public Sub New(shapeItem As OMRShapeLayoutItem)
            If shapeItem Is Nothing Then Throw New ArgumentNullException(NameOf(shapeItem))
            _shapeItem = shapeItem
        End Sub

        <Category("General")>
        <DisplayName("Name")>
        Public Property Name As String
            Get
                Return _shapeItem.Name
            End Get
            Set(value As String)
                ' Null and whitespace-only input fall back to "Shape", so the item never has an
                ' empty name. Example: "  Q1 " is stored as "Q1", and "   " is stored as "Shape".
                Dim normalized As String = (If(value, String.Empty)).Trim()
                If normalized.Length = 0 Then
                    normalized = "Shape"
                End If

                _shapeItem.Name = normalized
            End Set
        End Property

        <Category("General")>
        <DisplayName("ID")>
        <[ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _shapeItem.Id
            End Get
        End Property

        <Category("Bubble Correction")>
        <DisplayName("Source Bubble Name")>
        <[ReadOnly](True)>
        Public ReadOnly Property CorrectionSourceBubbleName As String
            Get
                Return If(_shapeItem.BubbleCorrectionSourceBubbleName, String.Empty)
            End Get
        End Property

        <Category("Bubble Correction")>
        <DisplayName("Source Bubble ID")>
        <[ReadOnly](True)>
        Public ReadOnly Property CorrectionSourceBubbleId As String
            Get
                Return If(_shapeItem.BubbleCorrectionSourceBubbleId, String.Empty)
            End Get
        End Property

        <Category("Bubble Correction")>
        <DisplayName("Screen Only")>
        <[ReadOnly](True)>
        Public ReadOnly Property CorrectionScreenOnly As Boolean
            Get
                ' Computed on every read rather than stored, so it follows the item's current
                ' state. The same test in OMRSHAPE_GetFilteredProperties decides whether this
                ' property is listed at all.
                Return OMRDesignHierarchy.IsPinkCorrectionShape(_shapeItem)
            End Get
        End Property

        ''' <summary>
        ''' RefreshProperties.All makes the editor fetch the descriptors again after a change, so
        ''' CornerRadiusMm appears or disappears at once for rounded rectangles.
        ''' </summary>
        <Category("Geometry")>
        <DisplayName("Shape Type")>
        <RefreshProperties(RefreshProperties.All)>
        <TypeConverter(GetType(OMRLIST_ShapeTypeConverter))>
        Public Property ShapeType As OMRShapeType
            Get
                Return _shapeItem.ShapeType
            End Get
            Set(value As OMRShapeType)
                _shapeItem.ShapeType = value

                ' Switching to Square or Circle makes the item equal-sided. Its side is the
                ' smaller of the current width and height, capped by the room left to the right
                ' and below. Example: Left 200, Top 10, Width 30, Height 20 gives maxSize =
                ' Min(10, 287) = 10, then size = Max(0.1, Min(10, 20)) = 10, and both sides become
                ' 10. Switching to any other type leaves the size unchanged.
                If value = OMRShapeType.Square OrElse value = OMRShapeType.Circle Then
                    Dim maxSize As Double = Math.Min(210.0 - _shapeItem.LeftMm, 297.0 - _shapeItem.TopMm)
                    Dim size As Double = Math.Max(0.1, Math.Min(maxSize, Math.Min(_shapeItem.WidthMm, _shapeItem.HeightMm)))
                    _shapeItem.WidthMm = size
                    _shapeItem.HeightMm = size
                End If
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Left (mm)")>
        Public Property LeftMm As Double
            Get
                Return _shapeItem.LeftMm
            End Get
            Set(value As Double)
                ' The upper bound uses the current width, so the right edge cannot pass 210.
                ' Example: Width 50 with value 180 stores 160, and -5 stores 0. If the width is
                ' more than 210 the upper bound is negative and Max makes Left 0. Because WidthMm
                ' clamps against the current Left, setting Left before Width can give a different
                ' result than the reverse order.
                _shapeItem.LeftMm = Math.Max(0, Math.Min(210.0 - _shapeItem.WidthMm, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Top (mm)")>
        Public Property TopMm As Double
            Get
                Return _shapeItem.TopMm
            End Get
            Set(value As Double)
                ' Same rule as LeftMm but on the vertical axis: the bottom edge, TopMm + HeightMm,
                ' is kept at or below 297.
                _shapeItem.TopMm = Math.Max(0, Math.Min(297.0 - _shapeItem.HeightMm, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Width (mm)")>
        Public Property WidthMm As Double
            Get
                Return _shapeItem.WidthMm
            End Get
            Set(value As Double)
                ' Only the width is clamped here. Left is never moved to make room, so a larger
                ' value is cut to whatever space remains to the right of the current position.
                Dim maxWidth As Double = 210.0 - _shapeItem.LeftMm

                ' For equal-sided types both sides follow the new value, capped by the room both
                ' to the right and below. Example: Left 180, Top 280, value 50 gives maxSide =
                ' Min(30, 17) = 17, so both sides become 17.
                If _shapeItem.ShapeType = OMRShapeType.Square OrElse _shapeItem.ShapeType = OMRShapeType.Circle Then
                    Dim maxSide As Double = Math.Min(maxWidth, 297.0 - _shapeItem.TopMm)
                    Dim size As Double = Math.Max(0.1, Math.Min(maxSide, value))
                    _shapeItem.WidthMm = size
                    _shapeItem.HeightMm = size
                Else
                    ' Example: Left 150 with value 100 stores 60, and a value of 0 stores the 0.1
                    ' minimum.
                    _shapeItem.WidthMm = Math.Max(0.1, Math.Min(maxWidth, value))
                End If
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Height (mm)")>
        Public Property HeightMm As Double
            Get
                Return _shapeItem.HeightMm
            End Get
            Set(value As Double)
                ' Mirrors WidthMm on the vertical axis. For Square and Circle the room to the
                ' right also limits the side, because the width changes together with the height.
                Dim maxHeight As Double = 297.0 - _shapeItem.TopMm

                If _shapeItem.ShapeType = OMRShapeType.Square OrElse _shapeItem.ShapeType = OMRShapeType.Circle Then
                    Dim maxSide As Double = Math.Min(210.0 - _shapeItem.LeftMm, maxHeight)
                    Dim size As Double = Math.Max(0.1, Math.Min(maxSide, value))
                    _shapeItem.WidthMm = size
                    _shapeItem.HeightMm = size
                Else
                    _shapeItem.HeightMm = Math.Max(0.1, Math.Min(maxHeight, value))
                End If
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Corner Radius (mm)")>
        <Description("Used only by Rounded Rectangle.")>
        Public Property CornerRadiusMm As Double
            Get
                Return _shapeItem.CornerRadiusMm
            End Get
            Set(value As Double)
                ' Capped at half the shorter side. Example: Width 20, Height 10, value 8 gives
                ' Min(5, 8) = 5. The radius is only checked here, so shrinking the shape later
                ' does not reduce a radius that was stored before.
                _shapeItem.CornerRadiusMm = Math.Max(0, Math.Min(Math.Min(_shapeItem.WidthMm, _shapeItem.HeightMm) / 2.0, value))
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Border Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property BorderColor As System.Drawing.Color
            Get
                ' Colors are stored as packed 32-bit ARGB integers. Color.FromArgb rebuilds an
                ' unnamed Color, so a named color picked in the editor reads back as its ARGB
                ' value, not its name.
                Return System.Drawing.Color.FromArgb(_shapeItem.BorderColorArgb)
            End Get
            Set(value As System.Drawing.Color)
                _shapeItem.BorderColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Thickness (mm)")>
        Public Property BorderWidthMm As Double
            Get
                Return _shapeItem.BorderWidthMm
            End Get
            Set(value As Double)
                ' Has a lower bound of 0.01 only, so any larger thickness is stored as entered.
                _shapeItem.BorderWidthMm = Math.Max(0.01, value)
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Border Style")>
        Public Property BorderStyle As OMRLineStyle
            Get
                Return _shapeItem.BorderStyle
            End Get
            Set(value As OMRLineStyle)
                _shapeItem.BorderStyle = value
            End Set
        End Property

        <Category("Fill")>
        <DisplayName("Fill Enabled")>
        Public Property FillEnabled As Boolean
            Get
                Return _shapeItem.FillEnabled
            End Get
            Set(value As Boolean)
                _shapeItem.FillEnabled = value
            End Set
        End Property

        <Category("Fill")>
        <DisplayName("Fill Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property FillColor As System.Drawing.Color
            Get
                Return System.Drawing.Color.FromArgb(_shapeItem.FillColorArgb)
            End Get
            Set(value As System.Drawing.Color)
                _shapeItem.FillColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Appearance")>
        <DisplayName("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _shapeItem.Opacity
            End Get
            Set(value As Integer)
                ' Example: 150 stores 100, and -3 stores 0.
                _shapeItem.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        <Category("State")>
        <DisplayName("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _shapeItem.IsVisible
            End Get
            Set(value As Boolean)
                _shapeItem.IsVisible = value
            End Set
        End Property

        <Category("State")>
        <DisplayName("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _shapeItem.IsLocked
            End Get
            Set(value As Boolean)
                _shapeItem.IsLocked = value
            End Set
        End Property

        <Category("Layer")>
        <DisplayName("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _shapeItem.ZIndex
            End Get
            Set(value As Integer)
                ' Negative values become 0. There is no upper bound.
                _shapeItem.ZIndex = Math.Max(0, value)
            End Set
        End Property

        ''' <summary>
        ''' Builds the descriptor list from the adapter's type instead of from Me. Asking for the
        ''' properties of the instance would go through this ICustomTypeDescriptor again and never
        ''' return. A Nothing attribute filter returns every public property. A descriptor is kept
        ''' only if it passes both tests: the three Correction properties need a correction shape,
        ''' and CornerRadiusMm needs a RoundedRectangle.
        ''' </summary>
        Private Function OMRSHAPE_GetFilteredProperties(attributes() As Attribute) As PropertyDescriptorCollection
            Dim base As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(OMRLIST_ShapePropertyAdapter), attributes)
            Dim filtered As New List(Of PropertyDescriptor)()

            For Each pd As PropertyDescriptor In base
                If OMRDesignHierarchy.IsPinkCorrectionShape(_shapeItem) OrElse (pd.Name <> "CorrectionSourceBubbleName" AndAlso pd.Name <> "CorrectionSourceBubbleId" AndAlso pd.Name <> "CorrectionScreenOnly") Then
                    If pd.Name <> "CornerRadiusMm" OrElse _shapeItem.ShapeType = OMRShapeType.RoundedRectangle Then filtered.Add(pd)
                End If
            Next
            ' The True argument makes the returned collection read-only, so callers cannot add or
            ' remove descriptors in it.
            Return New PropertyDescriptorCollection(filtered.ToArray(), True)
        End Function
        ''' <summary>
        ''' This member and the ones after it down to GetEvents pass True for noCustomTypeDesc. That
        ''' asks TypeDescriptor for the default reflection metadata and stops it from calling back
        ''' into this adapter, which would recurse.
        ''' </summary>
        Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return TypeDescriptor.GetAttributes(Me, True)
        End Function

        Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return TypeDescriptor.GetClassName(Me, True)
        End Function

        Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return TypeDescriptor.GetComponentName(Me, True)
        End Function

        Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me, True)
        End Function

        Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return TypeDescriptor.GetDefaultEvent(Me, True)
        End Function

        Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return TypeDescriptor.GetDefaultProperty(Me, True)
        End Function

        Private Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function

        Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, True)
        End Function

        Private Function GetEvents(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, attributes, True)
        End Function

        ''' <summary>
        ''' Both GetProperties overloads go through the same filter, so the list is the same whether
        ''' or not the editor passes an attribute filter.
        ''' </summary>
        Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return OMRSHAPE_GetFilteredProperties(Nothing)
        End Function

        Private Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return OMRSHAPE_GetFilteredProperties(attributes)
        End Function

        ''' <summary>
        ''' The descriptors are built on the adapter type, so the adapter itself, not the wrapped
        ''' item, is the object their GetValue and SetValue calls work on.
        ''' </summary>
        Private Function GetPropertyOwner(descriptor As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Wraps one OMRFrameLayoutItem. It works like the shape adapter, but the only property it
    ''' hides is DoubleBorderGapMm, which is hidden unless the border type is Double.
    ''' </summary>
    Private NotInheritable Class OMRLIST_FramePropertyAdapter
        Implements ICustomTypeDescriptor

        Private ReadOnly _frameItem As OMRFrameLayoutItem

        Public Sub New(frameItem As OMRFrameLayoutItem)
            If frameItem Is Nothing Then Throw New ArgumentNullException(NameOf(frameItem))
            _frameItem = frameItem
        End Sub

        <Category("General")>
        <DisplayName("Name")>
        Public Property Name As String
            Get
                Return _frameItem.Name
            End Get
            Set(value As String)
                ' Null or blank names fall back to "Frame". Example: "  " is stored as "Frame".
                Dim normalized As String = (If(value, String.Empty)).Trim()
                If normalized.Length = 0 Then
                    normalized = "Frame"
                End If
                _frameItem.Name = normalized
            End Set
        End Property

        <Category("General")>
        <DisplayName("ID")>
        <[ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _frameItem.Id
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Left (mm)")>
        Public Property LeftMm As Double
            Get
                Return _frameItem.LeftMm
            End Get
            Set(value As Double)
                ' Keeps the right edge at or below 210, using the current width. With a width
                ' above 210, Max makes the position 0.
                _frameItem.LeftMm = Math.Max(0, Math.Min(210.0 - _frameItem.WidthMm, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Top (mm)")>
        Public Property TopMm As Double
            Get
                Return _frameItem.TopMm
            End Get
            Set(value As Double)
                ' Keeps the bottom edge at or below 297, using the current height.
                _frameItem.TopMm = Math.Max(0, Math.Min(297.0 - _frameItem.HeightMm, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Width (mm)")>
        Public Property WidthMm As Double
            Get
                Return _frameItem.WidthMm
            End Get
            Set(value As Double)
                ' Frames have no equal-sided mode, so width and height are clamped on their own.
                ' Example: Left 150 with value 100 stores 60.
                _frameItem.WidthMm = Math.Max(0.1, Math.Min(210.0 - _frameItem.LeftMm, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Height (mm)")>
        Public Property HeightMm As Double
            Get
                Return _frameItem.HeightMm
            End Get
            Set(value As Double)
                ' Example: Top 250 with value 80 stores 47, and 0 stores 0.1.
                _frameItem.HeightMm = Math.Max(0.1, Math.Min(297.0 - _frameItem.TopMm, value))
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Border Color")>
        <Description("Visible frame border color. Click the color value to open the color dialog.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property BorderColor As System.Drawing.Color
            Get
                Return System.Drawing.Color.FromArgb(_frameItem.BorderColorArgb)
            End Get
            Set(value As System.Drawing.Color)
                _frameItem.BorderColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Thickness (mm)")>
        Public Property BorderWidthMm As Double
            Get
                Return _frameItem.BorderWidthMm
            End Get
            Set(value As Double)
                ' Has a lower bound of 0.01 only.
                _frameItem.BorderWidthMm = Math.Max(0.01, value)
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Border Style")>
        Public Property BorderStyle As OMRLineStyle
            Get
                Return _frameItem.BorderStyle
            End Get
            Set(value As OMRLineStyle)
                _frameItem.BorderStyle = value
            End Set
        End Property

        ''' <summary>
        ''' RefreshProperties.All makes the editor re-query GetProperties, so DoubleBorderGapMm is
        ''' shown or hidden as soon as this value changes.
        ''' </summary>
        <Category("Border")>
        <DisplayName("Border Type")>
        <RefreshProperties(RefreshProperties.All)>
        <Description("Choose Single for one border or Double for two nested borders.")>
        Public Property BorderType As OMRFrameBorderType
            Get
                Return _frameItem.BorderType
            End Get
            Set(value As OMRFrameBorderType)
                ' Changing the type does not re-check DoubleBorderGapMm. A gap stored earlier
                ' stays as it was.
                _frameItem.BorderType = value
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Double Border Gap (mm)")>
        <Description("Physical distance between the outer and inner borders. Visible only when Border Type is Double.")>
        Public Property DoubleBorderGapMm As Double
            Get
                Return _frameItem.DoubleBorderGapMm
            End Get
            Set(value As Double)
                ' The gap is limited to just under half the shorter side, so the two borders do
                ' not cross in the middle, and it never drops below 0.1. Example: Width 20, Height
                ' 10 gives (10 - 0.1) / 2 = 4.95, so a value of 6 stores 4.95. A 0.1 mm high frame
                ' gives 0, and the outer Max raises the limit to 0.1.
                Dim maxGap As Double = Math.Max(0.1, (Math.Min(_frameItem.WidthMm, _frameItem.HeightMm) - 0.1) / 2.0)
                _frameItem.DoubleBorderGapMm = Math.Max(0.1, Math.Min(maxGap, value))
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Corner Radius (mm)")>
        Public Property CornerRadiusMm As Double
            Get
                Return _frameItem.CornerRadiusMm
            End Get
            Set(value As Double)
                ' Capped at half the shorter side, as for shapes. The radius is not re-checked
                ' when the frame is resized later.
                _frameItem.CornerRadiusMm = Math.Max(0, Math.Min(Math.Min(_frameItem.WidthMm, _frameItem.HeightMm) / 2.0, value))
            End Set
        End Property

        <Category("Border")>
        <DisplayName("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _frameItem.Opacity
            End Get
            Set(value As Integer)
                ' Example: 120 stores 100, and -1 stores 0.
                _frameItem.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        <Category("State")>
        <DisplayName("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _frameItem.IsVisible
            End Get
            Set(value As Boolean)
                _frameItem.IsVisible = value
            End Set
        End Property

        <Category("State")>
        <DisplayName("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _frameItem.IsLocked
            End Get
            Set(value As Boolean)
                _frameItem.IsLocked = value
            End Set
        End Property

        <Category("Layer")>
        <DisplayName("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _frameItem.ZIndex
            End Get
            Set(value As Integer)
                ' Negative values become 0. There is no upper bound.
                _frameItem.ZIndex = Math.Max(0, value)
            End Set
        End Property

        ''' <summary>
        ''' For Double borders every property is returned unchanged, with no copy. For any other
        ''' border type, DoubleBorderGapMm is left out of a new read-only collection. Reading from
        ''' the type instead of from Me avoids recursion into this descriptor.
        ''' </summary>
        Private Function OMRFRAME_GetFilteredProperties(attributes() As Attribute) As PropertyDescriptorCollection
            Dim base As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(OMRLIST_FramePropertyAdapter), attributes)
            If _frameItem.BorderType = OMRFrameBorderType.Double Then
                Return base
            End If

            Dim filtered As New List(Of PropertyDescriptor)()
            For Each pd As PropertyDescriptor In base
                If pd.Name <> "DoubleBorderGapMm" Then
                    filtered.Add(pd)
                End If
            Next

            Return New PropertyDescriptorCollection(filtered.ToArray(), True)
        End Function

        ''' <summary>
        ''' As in the shape adapter, True for noCustomTypeDesc returns default metadata and stops
        ''' TypeDescriptor from calling back into this adapter.
        ''' </summary>
        Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return TypeDescriptor.GetAttributes(Me, True)
        End Function

        Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return TypeDescriptor.GetClassName(Me, True)
        End Function

        Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return TypeDescriptor.GetComponentName(Me, True)
        End Function

        Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me, True)
        End Function

        Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return TypeDescriptor.GetDefaultEvent(Me, True)
        End Function

        Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return TypeDescriptor.GetDefaultProperty(Me, True)
        End Function

        Private Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function

        Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, True)
        End Function

        Private Function GetEvents(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, attributes, True)
        End Function

        ''' <summary>
        ''' Both overloads share one filter, so the gap property is hidden the same way whether or
        ''' not an attribute filter is supplied.
        ''' </summary>
        Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return OMRFRAME_GetFilteredProperties(Nothing)
        End Function

        Private Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return OMRFRAME_GetFilteredProperties(attributes)
        End Function

        ''' <summary>
        ''' The descriptors come from the adapter type, so the adapter is the object they read and
        ''' write.
        ''' </summary>
        Private Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function
    End Class

    Partial Private NotInheritable Class OMRLIST_LinePropertyAdapter

        ''' <summary>
        ''' Rejects Nothing, so the accessors below can use _lineItem directly.
        ''' </summary>
        Public Sub New(lineItem As OMRLineLayoutItem)
            If lineItem Is Nothing Then Throw New ArgumentNullException(NameOf(lineItem))
            _lineItem = lineItem
        End Sub

        <Category("General")>
        <DisplayName("Name")>
        <Description("User-facing name of this line object.")>
        Public Property Name As String
            Get
                Return _lineItem.Name
            End Get
            Set(value As String)
                ' Null or blank names fall back to "Line".
                Dim normalized As String = (If(value, String.Empty)).Trim()
                If normalized.Length = 0 Then
                    normalized = "Line"
                End If
                _lineItem.Name = normalized
            End Set
        End Property

        <Category("General")>
        <DisplayName("ID")>
        <Description("Stable technical identifier used by Save/Open.")>
        <[ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _lineItem.Id
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Start X (mm)")>
        Public Property StartXmm As Double
            Get
                Return _lineItem.StartXmm
            End Get
            Set(value As Double)
                ' Each endpoint coordinate is clamped on its own to 0–210 for X or 0–297 for Y. No
                ' relation between start and end is enforced, so a zero-length line (start equal
                ' to end) is accepted. Example: -4 stores 0, and 230 stores 210.
                _lineItem.StartXmm = Math.Max(0.0, Math.Min(210.0, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Start Y (mm)")>
        Public Property StartYmm As Double
            Get
                Return _lineItem.StartYmm
            End Get
            Set(value As Double)
                ' Same independent clamp, on the vertical range 0–297.
                _lineItem.StartYmm = Math.Max(0.0, Math.Min(297.0, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("End X (mm)")>
        Public Property EndXmm As Double
            Get
                Return _lineItem.EndXmm
            End Get
            Set(value As Double)
                ' Example: an End X of 215 stores 210, whatever the start point is.
                _lineItem.EndXmm = Math.Max(0.0, Math.Min(210.0, value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("End Y (mm)")>
        Public Property EndYmm As Double
            Get
                Return _lineItem.EndYmm
            End Get
            Set(value As Double)
                ' Example: an End Y of 300 stores 297.
                _lineItem.EndYmm = Math.Max(0.0, Math.Min(297.0, value))
            End Set
        End Property

        <Category("Appearance")>
        <DisplayName("Stroke Color")>
        <Description("Visible line color. Click the color value to open the color dialog.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property StrokeColor As System.Drawing.Color
            Get
                Return System.Drawing.Color.FromArgb(_lineItem.StrokeColorArgb)
            End Get
            Set(value As System.Drawing.Color)
                ' Stored as packed ARGB, like the other color properties, so a named color reads
                ' back as its ARGB value.
                _lineItem.StrokeColorArgb = value.ToArgb()
            End Set
        End Property
    End Class


    Partial Private NotInheritable Class OMRLIST_BubbleGridPropertyAdapter

        <Category("Bubble")>
        <DisplayName("Thickness (mm)")>
        Public Property BorderWidthMm As Double
            Get
                Return _bubbleGrid.BorderWidthMm
            End Get
            Set(value As Double)
                ' Has a lower bound of 0.01 only, like the shape and frame border thickness.
                _bubbleGrid.BorderWidthMm = Math.Max(0.01, value)
            End Set
        End Property

        <Category("Bubble")>
        <DisplayName("Fill Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property FillColor As Color
            Get
                Return Color.FromArgb(_bubbleGrid.FillColorArgb)
            End Get
            Set(value As Color)
                ' Stored as packed ARGB and rebuilt with Color.FromArgb when read.
                _bubbleGrid.FillColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Show Bubble Labels")>
        Public Property ShowLabels As Boolean
            Get
                Return _bubbleGrid.ShowLabels
            End Get
            Set(value As Boolean)
                _bubbleGrid.ShowLabels = value
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Font Family")>
        <TypeConverter(GetType(OMRLIST_SystemFontFamilyConverter))>
        Public Property LabelFontFamily As String
            Get
                Return _bubbleGrid.LabelFontFamily
            End Get
            Set(value As String)
                ' Null or blank input falls back to "Segoe UI". Other text is trimmed and stored
                ' without checking that such a font is installed.
                Dim normalized As String = (If(value, String.Empty)).Trim()
                If normalized.Length = 0 Then normalized = "Segoe UI"
                _bubbleGrid.LabelFontFamily = normalized
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Font Size")>
        Public Property LabelFontSizePt As Double
            Get
                Return _bubbleGrid.LabelFontSizePt
            End Get
            Set(value As Double)
                ' Example: 0.5 stores 1, and 96 stores 72.
                _bubbleGrid.LabelFontSizePt = Math.Max(1.0, Math.Min(72.0, value))
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Text Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property LabelColor As Color
            Get
                Return Color.FromArgb(_bubbleGrid.LabelColorArgb)
            End Get
            Set(value As Color)
                _bubbleGrid.LabelColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Bold")>
        Public Property LabelBold As Boolean
            Get
                Return _bubbleGrid.LabelBold
            End Get
            Set(value As Boolean)
                _bubbleGrid.LabelBold = value
            End Set
        End Property

        <Category("Appearance")>
        <DisplayName("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _bubbleGrid.Opacity
            End Get
            Set(value As Integer)
                ' Example: 101 stores 100.
                _bubbleGrid.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        <Category("State")>
        <DisplayName("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _bubbleGrid.IsVisible
            End Get
            Set(value As Boolean)
                _bubbleGrid.IsVisible = value
            End Set
        End Property

        <Category("State")>
        <DisplayName("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _bubbleGrid.IsLocked
            End Get
            Set(value As Boolean)
                _bubbleGrid.IsLocked = value
            End Set
        End Property

        <Category("Layer")>
        <DisplayName("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _bubbleGrid.ZIndex
            End Get
            Set(value As Integer)
                ' Negative values become 0. There is no upper bound.
                _bubbleGrid.ZIndex = Math.Max(0, value)
            End Set
        End Property

        ''' <summary>
        ''' The rows that fit are the space left after the top and bottom margins, minus one bubble
        ''' diameter, divided by the center spacing, rounded down, plus one for the first bubble.
        ''' The result is kept within 1–50. Example: margins 5 and 5, diameter 5, spacing 8 gives
        ''' Floor((287 - 5) / 8) + 1 = 35 + 1 = 36. The spacing must be positive, because a zero
        ''' spacing gives an infinite quotient that CType cannot turn into an Integer.
        ''' </summary>
        Private Function GetMaximumRows() As Integer
            Dim availableHeight As Double = 297.0 - OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(_bubbleGrid) - OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(_bubbleGrid)
            Return Math.Max(1, Math.Min(50, CType(Math.Floor((availableHeight - _bubbleGrid.BubbleDiameterMm) / _bubbleGrid.VerticalCenterSpacingMm), Integer) + 1))
        End Function

        ''' <summary>
        ''' The same formula across the width, kept within 1–30. Example: margins 5 and 5, diameter
        ''' 5, spacing 8 gives Floor((200 - 5) / 8) + 1 = 24 + 1 = 25.
        ''' </summary>
        Private Function GetMaximumColumns() As Integer
            Dim availableWidth As Double = 210.0 - OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(_bubbleGrid) - OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(_bubbleGrid)
            Return Math.Max(1, Math.Min(30, CType(Math.Floor((availableWidth - _bubbleGrid.BubbleDiameterMm) / _bubbleGrid.HorizontalCenterSpacingMm), Integer) + 1))
        End Function

        ''' <summary>
        ''' Pulls the row and column counts into 1 through the maxima above. Each maximum depends on
        ''' the current margins, diameter and spacing, so the counts must be clamped again after any
        ''' of those change.
        ''' </summary>
        Private Sub ClampCountsToPage()
            _bubbleGrid.RowCount = Math.Max(1, Math.Min(GetMaximumRows(), _bubbleGrid.RowCount))
            _bubbleGrid.ColumnCount = Math.Max(1, Math.Min(GetMaximumColumns(), _bubbleGrid.ColumnCount))
        End Sub

        ''' <summary>
        ''' Moves the grid so that it sits between its visual margins, using the width and height
        ''' that OMRPageSurface reports for its current counts and spacing.
        ''' </summary>
        Private Sub KeepInsidePage()
            Dim width As Double = OMRPageSurface.GetBubbleGridWidthMillimeters(_bubbleGrid)
            Dim height As Double = OMRPageSurface.GetBubbleGridHeightMillimeters(_bubbleGrid)
            Dim leftMargin As Double = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(_bubbleGrid)
            Dim rightMargin As Double = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(_bubbleGrid)
            Dim topMargin As Double = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(_bubbleGrid)
            Dim bottomMargin As Double = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(_bubbleGrid)

            ' Max is applied last, so when the grid is wider than the space between the margins,
            ' the left margin wins and the grid sticks out on the right. Example: width 195 with
            ' margins 10 and 10 gives Min(5, LeftMm), then Max(10, ...) = 10.
            _bubbleGrid.LeftMm = Math.Max(leftMargin, Math.Min(210.0 - width - rightMargin, _bubbleGrid.LeftMm))
            ' The same clamp on the vertical axis. If there is not enough height, the top margin
            ' takes priority over the bottom one.
            _bubbleGrid.TopMm = Math.Max(topMargin, Math.Min(297.0 - height - bottomMargin, _bubbleGrid.TopMm))
        End Sub
    End Class

End Class
