' Exposes layout items to a property grid through adapter classes that clamp or normalize every
' edited value before writing it to the wrapped item. The text adapter implements
' ICustomTypeDescriptor, so the grid asks it for properties and gets a set filtered by the item's
' content source and fill type. Fill Type is marked to refresh all properties, so changing it
' makes the grid ask again and swap the solid and gradient rows. The localization classes wrap an
' existing description provider and replace each property descriptor with one that translates its
' display name and category through OMRLanguageBridge.T. All reads and writes still go to the
' original descriptor.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Partial Public Class FormOMRDesigner
    Inherits Form

    Partial Private NotInheritable Class OMRLIST_TextPropertyAdapter
        Implements ICustomTypeDescriptor

        ''' <summary>
        ''' A Nothing value is stored as an empty string, so the wrapped item never receives Nothing
        ''' from this setter.
        ''' </summary>
        <CategoryAttribute("Content")>
        <DisplayNameAttribute("Text")>
        <DescriptionAttribute("Unicode text content used when Content Source is Static Text.")>
        Public Property Text As String
            Get
                Return _textItem.Text
            End Get
            Set(value As String)
                _textItem.Text = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' The setter trims the key and falls back to "Student.FullName" when the result is empty.
        ''' For example, "  " becomes "Student.FullName" and " Student.Id " becomes "Student.Id", so
        ''' a blank key is never stored through the grid.
        ''' </summary>
        <CategoryAttribute("Content")>
        <DisplayNameAttribute("Data Field")>
        <DescriptionAttribute("Semantic binding key such as Student.FullName. This is not a database column name.")>
        <TypeConverter(GetType(OMRLIST_DataFieldKeyConverter))>
        Public Property DataFieldKey As String
            Get
                Return _textItem.DataFieldKey
            End Get
            Set(value As String)
                Dim normalizedKey As String = If(value, String.Empty).Trim()
                If normalizedKey.Length = 0 Then
                    normalizedKey = "Student.FullName"
                End If

                _textItem.DataFieldKey = normalizedKey
            End Set
        End Property

        ''' <summary>
        ''' Nothing becomes an empty string. The row is hidden while the content source is
        ''' StaticText.
        ''' </summary>
        <CategoryAttribute("Content")>
        <DisplayNameAttribute("Fallback Text")>
        <DescriptionAttribute("Displayed when the selected Data Field has no runtime value. Leave empty to use a design-time field placeholder.")>
        Public Property FallbackText As String
            Get
                Return _textItem.FallbackText
            End Get
            Set(value As String)
                _textItem.FallbackText = If(value, String.Empty)
            End Set
        End Property

        ' Text alignment, directionality, and typography ---------------------
        <CategoryAttribute("Layout")>
        <DisplayNameAttribute("Text Direction")>
        <DescriptionAttribute("Automatic detects the base direction from the text. Arabic/Hebrew resolve to RTL; Latin resolves to LTR.")>
        <TypeConverter(GetType(OMRLIST_TextDirectionConverter))>
        Public Property TextDirection As OMRTextDirection
            Get
                ' The value passes straight through. The named converter only controls how the
                ' grid turns the enum into text and back.
                Return _textItem.TextDirection
            End Get
            Set(value As OMRTextDirection)
                _textItem.TextDirection = value
            End Set
        End Property

        <CategoryAttribute("Layout")>
        <DisplayNameAttribute("Alignment")>
        <DescriptionAttribute("Start and End follow the selected text direction. Center is direction-independent.")>
        <TypeConverter(GetType(OMRLIST_TextAlignmentConverter))>
        Public Property TextAlignment As OMRTextAlignment
            Get
                Return _textItem.TextAlignment
            End Get
            Set(value As OMRTextAlignment)
                _textItem.TextAlignment = value

            End Set
        End Property

        ''' <summary>
        ''' The filter below hides this row when the content source is StaticText. The setter itself
        ''' stores any enum value unchanged.
        ''' </summary>
        <CategoryAttribute("Layout")>
        <DisplayNameAttribute("Growth Direction")>
        <DescriptionAttribute("Data Field only: locks the physical text edge when the placeholder is replaced by a longer value. Expand to Left fixes the right edge; Expand to Right fixes the left edge. Follow Alignment preserves previous behavior. Independent of RTL/LTR.")>
        <TypeConverter(GetType(OMRLIST_TextGrowthDirectionConverter))>
        Public Property GrowthDirection As OMRTextGrowthDirection
            Get
                Return _textItem.GrowthDirection
            End Get
            Set(value As OMRTextGrowthDirection)
                _textItem.GrowthDirection = value
            End Set
        End Property

        ' Geometry: position, layout box, and rotation -----------------------
        <CategoryAttribute("Geometry")>
        <DisplayNameAttribute("Left (mm)")>
        <DescriptionAttribute("Allows negative values while keeping at least 3 mm of the Text box reachable inside the page.")>
        Public Property LeftMm As Double
            Get
                Return _textItem.LeftMm
            End Get
            Set(value As Double)
                ' The lower bound is 0 for boxes up to 3 mm wide and 3 minus the width for wider
                ' boxes, so at least 3 mm of the box stays at or right of zero. The upper bound,
                ' 207, is 3 mm short of 210. Example: with width 50 the minimum is -47, so -60
                ' becomes -47 and 250 becomes 207.
                Dim minimumLeft = Math.Min(0.0R, 3.0R - _textItem.WidthMm)
                Dim maximumLeft = 207.0R
                _textItem.LeftMm = Math.Max(minimumLeft, Math.Min(maximumLeft, value))
            End Set
        End Property

        <CategoryAttribute("Geometry")>
        <DisplayNameAttribute("Top (mm)")>
        <DescriptionAttribute("Allows negative values while keeping at least 3 mm of the Text box reachable inside the page.")>
        Public Property TopMm As Double
            Get
                Return _textItem.TopMm
            End Get
            Set(value As Double)
                ' The height comes from OMRPageSurface rather than a stored field. Example: a
                ' logical height of 10 gives a minimum of -7, so -20 becomes -7. The maximum of
                ' 294 is 3 mm short of 297.
                Dim logicalHeightMm = OMRPageSurface.GetTextLogicalHeightMillimeters(_textItem)
                Dim minimumTop = Math.Min(0.0R, 3.0R - logicalHeightMm)
                Dim maximumTop = 294.0R
                _textItem.TopMm = Math.Max(minimumTop, Math.Min(maximumTop, value))
            End Set
        End Property

        <CategoryAttribute("Geometry")>
        <DisplayNameAttribute("Width (mm)")>
        <DescriptionAttribute("Defines the alignment box width. Automatic word wrapping is not enabled in this stage.")>
        Public Property WidthMm As Double
            Get
                Return _textItem.WidthMm
            End Get
            Set(value As Double)
                ' Width is clamped to 1..210 and stored first. The existing Left is then
                ' re-clamped, because its lower bound depends on the width. Example: width 100 and
                ' Left -90 is valid (minimum -97). Shrinking the width to 20 raises the minimum to
                ' -17, so Left moves to -17. The upper bound of 207 matches the LeftMm setter.
                Dim maximumWidth = 210.0R
                Dim validatedWidth = Math.Max(1.0R, Math.Min(maximumWidth, value))
                _textItem.WidthMm = validatedWidth

                Dim minimumLeft = Math.Min(0.0R, 3.0R - validatedWidth)
                Dim maximumLeft = maximumWidth - 3.0R
                _textItem.LeftMm = Math.Max(minimumLeft, Math.Min(maximumLeft, _textItem.LeftMm))
            End Set
        End Property

        <CategoryAttribute("Geometry")>
        <DisplayNameAttribute("Rotation (°)")>
        <DescriptionAttribute("Rotates the Text around the center of its logical box. Range: -360° to 360°.")>
        Public Property RotationDegrees As Double
            Get
                Return _textItem.RotationDegrees
            End Get
            Set(value As Double)
                ' Values are clamped, not wrapped: 450 is stored as 360 and -400 as -360.
                _textItem.RotationDegrees = Math.Max(-360.0R, Math.Min(360.0R, value))
            End Set
        End Property

        <CategoryAttribute("Typography")>
        <DisplayNameAttribute("Font Family")>
        <DescriptionAttribute("Selects any font family currently installed in Windows. Manual font-family entry is also allowed.")>
        <TypeConverter(GetType(OMRLIST_SystemFontFamilyConverter))>
        Public Property FontFamily As String
            Get
                Return _textItem.FontFamily
            End Get
            Set(value As String)
                ' Trimmed, with "Segoe UI" used when the text is blank. The name is stored as
                ' typed, without checking that the font is installed.
                Dim normalizedFontFamily As String = If(value, String.Empty).Trim()
                If normalizedFontFamily.Length = 0 Then
                    normalizedFontFamily = "Segoe UI"
                End If

                _textItem.FontFamily = normalizedFontFamily
            End Set
        End Property

        <CategoryAttribute("Typography")>
        <DisplayNameAttribute("Font Size (pt)")>
        Public Property FontSizePt As Double
            Get
                Return _textItem.FontSizePt
            End Get
            Set(value As Double)
                ' Point size is clamped to 1..300. For example, 0.5 becomes 1 and 500 becomes 300.
                _textItem.FontSizePt = Math.Max(1.0R, Math.Min(300.0R, value))
            End Set
        End Property

        ''' <summary>
        ''' The Bold, Italic and Underline flags are stored unchanged.
        ''' </summary>
        <CategoryAttribute("Typography")>
        <DisplayNameAttribute("Bold")>
        Public Property IsBold As Boolean
            Get
                Return _textItem.IsBold
            End Get
            Set(value As Boolean)
                _textItem.IsBold = value
            End Set
        End Property

        <CategoryAttribute("Typography")>
        <DisplayNameAttribute("Italic")>
        Public Property IsItalic As Boolean
            Get
                Return _textItem.IsItalic
            End Get
            Set(value As Boolean)
                _textItem.IsItalic = value
            End Set
        End Property

        <CategoryAttribute("Typography")>
        <DisplayNameAttribute("Underline")>
        Public Property IsUnderline As Boolean
            Get
                Return _textItem.IsUnderline
            End Get
            Set(value As Boolean)
                _textItem.IsUnderline = value
            End Set
        End Property

        ' Text fill ----------------------------------------------------------
        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Fill Type")>
        <DescriptionAttribute("Uses either one solid text color or a native SVG linear gradient.")>
        <TypeConverter(GetType(OMRLIST_TextFillTypeConverter))>
        <RefreshPropertiesAttribute(RefreshProperties.All)>
        Public Property FillType As OMRTextFillType
            Get
                ' RefreshProperties.All makes the grid fetch properties again after this changes,
                ' which reruns OMRTEXT_GetFilteredProperties. Solid then shows Text Color, and any
                ' other fill type shows the gradient rows.
                Return _textItem.FillType
            End Get
            Set(value As OMRTextFillType)
                _textItem.FillType = value
            End Set
        End Property

        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Text Color")>
        <DescriptionAttribute("Solid text color. Visible only when Fill Type is Solid.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property TextColor As Color
            Get
                ' Colors are stored as ARGB integers. Color.FromArgb returns an unnamed color, so
                ' a named color picked in the grid comes back as its plain ARGB equivalent.
                Return Color.FromArgb(_textItem.TextColorArgb)
            End Get
            Set(value As Color)
                _textItem.TextColorArgb = value.ToArgb()
            End Set
        End Property

        ''' <summary>
        ''' Read-only summary text for the grid row. A Nothing collection counts as zero overrides.
        ''' Only a count of exactly 1 uses the singular, so zero reads "0 overrides - click to
        ''' edit". The row is hidden unless the content source is StaticText.
        ''' </summary>
        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Character Colors...")>
        <DescriptionAttribute("Assigns solid color overrides to individual Unicode text elements. Click the value to edit.")>
        <ReadOnlyAttribute(True)>
        Public ReadOnly Property CharacterColors As String
            Get
                Dim overrideCount As Integer = 0
                If _textItem.CharacterColorOverrides IsNot Nothing Then
                    overrideCount = _textItem.CharacterColorOverrides.Count
                End If

                If overrideCount = 1 Then
                    Return "1 override - click to edit"
                End If

                ' Invariant culture keeps the count's digits independent of the user's regional
                ' settings.
                Return overrideCount.ToString(Globalization.CultureInfo.InvariantCulture) & " overrides - click to edit"
            End Get
        End Property

        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Gradient Color 1")>
        <DescriptionAttribute("First gradient color at 0%.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property GradientColor1 As Color
            Get
                Return Color.FromArgb(_textItem.GradientColor1Argb)
            End Get
            Set(value As Color)
                ' Color 1 is also written to GradientStartColorArgb, so the start field stays
                ' equal to the first stop. The getter reads only GradientColor1Argb.
                _textItem.GradientColor1Argb = value.ToArgb()
                _textItem.GradientStartColorArgb = value.ToArgb()
            End Set
        End Property

        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Gradient Color 2")>
        <DescriptionAttribute("Second gradient color at approximately 33.333%.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property GradientColor2 As Color
            Get
                Return Color.FromArgb(_textItem.GradientColor2Argb)
            End Get
            Set(value As Color)
                ' The middle stops write only their own fields. Only colors 1 and 4 are mirrored
                ' into the start and end fields.
                _textItem.GradientColor2Argb = value.ToArgb()
            End Set
        End Property

        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Gradient Color 3")>
        <DescriptionAttribute("Third gradient color at approximately 66.667%.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property GradientColor3 As Color
            Get
                Return Color.FromArgb(_textItem.GradientColor3Argb)
            End Get
            Set(value As Color)
                _textItem.GradientColor3Argb = value.ToArgb()
            End Set
        End Property

        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Gradient Color 4")>
        <DescriptionAttribute("Fourth gradient color at 100%.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property GradientColor4 As Color
            Get
                Return Color.FromArgb(_textItem.GradientColor4Argb)
            End Get
            Set(value As Color)
                _textItem.GradientColor4Argb = value.ToArgb()
                ' Color 4 is mirrored into GradientEndColorArgb, the same way Color 1 is mirrored
                ' into the start field.
                _textItem.GradientEndColorArgb = value.ToArgb()
            End Set
        End Property

        <CategoryAttribute("Text Fill")>
        <DisplayNameAttribute("Gradient Angle (°)")>
        <DescriptionAttribute("0° is left-to-right; 90° is top-to-bottom.")>
        Public Property GradientAngleDegrees As Double
            Get
                Return _textItem.GradientAngleDegrees
            End Get
            Set(value As Double)
                ' The angle is clamped to 0..360, not normalized: -90 is stored as 0 and 400 as
                ' 360.
                _textItem.GradientAngleDegrees = Math.Max(0.0R, Math.Min(360.0R, value))
            End Set
        End Property

        <CategoryAttribute("Appearance")>
        <DisplayNameAttribute("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _textItem.Opacity
            End Get
            Set(value As Integer)
                ' Opacity is an integer percentage clamped to 0..100.
                _textItem.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        ' State and z-index ---------------------------------------------------
        <CategoryAttribute("State")>
        <DisplayNameAttribute("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _textItem.IsVisible
            End Get
            Set(value As Boolean)
                _textItem.IsVisible = value
            End Set
        End Property

        <CategoryAttribute("State")>
        <DisplayNameAttribute("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _textItem.IsLocked
            End Get
            Set(value As Boolean)
                _textItem.IsLocked = value
            End Set
        End Property

        <CategoryAttribute("Layer")>
        <DisplayNameAttribute("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _textItem.ZIndex
            End Get
            Set(value As Integer)
                ' Negative indexes become 0. There is no upper bound.
                _textItem.ZIndex = Math.Max(0, value)
            End Set
        End Property

        ''' <summary>
        ''' Builds the property list the grid shows. It reflects over the adapter type, not the
        ''' instance, because an instance lookup would call back into this descriptor's
        ''' GetProperties. It then drops rows by two independent rules: content source and fill
        ''' type. Example: a non-static source with gradient fill keeps DataFieldKey, FallbackText,
        ''' GrowthDirection, the four gradient colors and the angle, but hides Text, CharacterColors
        ''' and TextColor. Filtering only affects what the grid lists; the setters still work if
        ''' called directly.
        ''' </summary>
        Private Function OMRTEXT_GetFilteredProperties(attributes As Attribute()) As PropertyDescriptorCollection
            Dim allProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(OMRLIST_TextPropertyAdapter), attributes)
            Dim visibleProperties As New List(Of PropertyDescriptor)()

            For Each propertyDescriptor As PropertyDescriptor In allProperties
                ' StaticText hides the data-binding rows. Any other content source hides the
                ' literal text and the per-character colors.
                If _textItem.ContentSource = OMRTextContentSource.StaticText Then
                    If propertyDescriptor.Name = "DataFieldKey" OrElse
                       propertyDescriptor.Name = "FallbackText" OrElse
                       propertyDescriptor.Name = "GrowthDirection" Then
                        Continue For
                    End If
                Else
                    If propertyDescriptor.Name = "Text" OrElse
                       propertyDescriptor.Name = "CharacterColors" Then
                        Continue For
                    End If
                End If

                ' Solid hides the four gradient stops and the angle. Any other fill type hides the
                ' single Text Color.
                If _textItem.FillType = OMRTextFillType.Solid Then
                    If propertyDescriptor.Name = "GradientColor1" OrElse
                       propertyDescriptor.Name = "GradientColor2" OrElse
                       propertyDescriptor.Name = "GradientColor3" OrElse
                       propertyDescriptor.Name = "GradientColor4" OrElse
                       propertyDescriptor.Name = "GradientAngleDegrees" Then
                        Continue For
                    End If
                Else
                    If propertyDescriptor.Name = "TextColor" Then
                        Continue For
                    End If
                End If

                visibleProperties.Add(propertyDescriptor)
            Next

            ' The result is a new read-only collection, so the grid cannot add or remove rows from
            ' it.
            Return New PropertyDescriptorCollection(visibleProperties.ToArray(), True)
        End Function

        ''' <summary>
        ''' Every non-property member delegates to TypeDescriptor with noCustomTypeDesc set to True.
        ''' That skips this class's own ICustomTypeDescriptor implementation and so avoids endless
        ''' recursion.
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

        Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            ' The parameterless form passes Nothing as the attribute filter. Both overloads go
            ' through the same visibility rules.
            Return OMRTEXT_GetFilteredProperties(Nothing)
        End Function

        Private Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return OMRTEXT_GetFilteredProperties(attributes)
        End Function

        ''' <summary>
        ''' The properties are declared on the adapter itself, so the adapter instance is the object
        ''' the reflected descriptors read and write.
        ''' </summary>
        Private Function GetPropertyOwner(descriptor As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function

    End Class


    ''' <summary>
    ''' Wraps the provider that was in effect for the instance when this provider was constructed.
    ''' Only GetTypeDescriptor is overridden, so that is where localization is applied.
    ''' </summary>
    Private NotInheritable Class OMRTR_LocalizedTypeDescriptionProvider
        Inherits TypeDescriptionProvider

        ''' <summary>
        ''' Captured once in the constructor and used for every descriptor request.
        ''' </summary>
        Private ReadOnly _baseProvider As TypeDescriptionProvider

        Public Sub New(instance As Object)
            _baseProvider = TypeDescriptor.GetProvider(instance)
        End Sub

        Public Overrides Function GetTypeDescriptor(type As Type, instance As Object) As ICustomTypeDescriptor
            ' The base provider builds the descriptor and this provider only wraps it, so the base
            ' provider still decides which properties exist.
            Return New OMRTR_LocalizedCustomTypeDescriptor(_baseProvider.GetTypeDescriptor(type, instance))
        End Function

    End Class


    ''' <summary>
    ''' CustomTypeDescriptor passes every member to the wrapped parent descriptor. Only the two
    ''' GetProperties overloads are overridden, so only property labels and categories change.
    ''' </summary>
    Private NotInheritable Class OMRTR_LocalizedCustomTypeDescriptor
        Inherits CustomTypeDescriptor

        Public Sub New(baseDescriptor As ICustomTypeDescriptor)
            MyBase.New(baseDescriptor)
        End Sub

        Public Overrides Function GetProperties() As PropertyDescriptorCollection
            Return GetLocalizedProperties(MyBase.GetProperties())
        End Function

        Public Overrides Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
            Return GetLocalizedProperties(MyBase.GetProperties(attributes))
        End Function

        ''' <summary>
        ''' A Nothing source yields an empty read-only collection instead of failing. Otherwise each
        ''' descriptor is wrapped one-for-one, in the same order.
        ''' </summary>
        Private Shared Function GetLocalizedProperties(sourceProperties As PropertyDescriptorCollection) As PropertyDescriptorCollection
            If sourceProperties Is Nothing Then
                Return New PropertyDescriptorCollection(Array.Empty(Of PropertyDescriptor)(), True)
            End If

            Dim localizedProperties As New List(Of PropertyDescriptor)()
            For Each propertyDescriptor As PropertyDescriptor In sourceProperties
                localizedProperties.Add(New OMRTR_LocalizedPropertyDescriptor(propertyDescriptor))
            Next

            Return New PropertyDescriptorCollection(localizedProperties.ToArray(), True)
        End Function

    End Class


    ''' <summary>
    ''' Wraps one property descriptor, translating its DisplayName and Category and forwarding all
    ''' value operations to the original. The description is not overridden, so it still comes from
    ''' the copied DescriptionAttribute.
    ''' </summary>
    Private NotInheritable Class OMRTR_LocalizedPropertyDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly _source As PropertyDescriptor

        Public Sub New(source As PropertyDescriptor)
            ' The attributes are copied into the base class so that TypeConverter, ReadOnly,
            ' RefreshProperties and Description attributes still apply to the wrapper.
            ' CopyAttributes is Shared because instance fields cannot be used before MyBase.New
            ' runs.
            MyBase.New(source.Name, CopyAttributes(source))
            _source = source
        End Sub

        Private Shared Function CopyAttributes(source As PropertyDescriptor) As Attribute()
            Dim attributes As New List(Of Attribute)()
            For Each attribute As Attribute In source.Attributes
                attributes.Add(attribute)
            Next

            Return attributes.ToArray()
        End Function

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return _source.ComponentType
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return _source.PropertyType
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return _source.IsReadOnly
            End Get
        End Property

        Public Overrides ReadOnly Property DisplayName As String
            Get
                ' The fallback to Name applies only when DisplayName is Nothing, not when it is
                ' empty. Two properties with the same label, such as "Left (mm)" in both adapters,
                ' share one translation key.
                Dim sourceLabel As String = If(_source.DisplayName, _source.Name)
                Dim key As String = OMRTR_NormalizeLabelKey(sourceLabel)
                ' The untranslated label is passed as the second argument alongside the
                ' "PropertyGrid.Property." key.
                Return OMRLanguageBridge.T("PropertyGrid.Property." & key, sourceLabel)
            End Get
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Dim sourceCategory As String = If(_source.Category, String.Empty)
                Dim key As String = OMRTR_NormalizeLabelKey(sourceCategory)
                ' An empty key skips the lookup and returns the category unchanged.
                If key.Length = 0 Then
                    Return sourceCategory
                End If

                ' Categories use the "PropertyGrid.Category." prefix, so a category and a property
                ' with the same label have separate keys.
                Return OMRLanguageBridge.T("PropertyGrid.Category." & key, sourceCategory)
            End Get
        End Property

        Public Overrides Function CanResetValue(component As Object) As Boolean
            Return _source.CanResetValue(component)
        End Function

        Public Overrides Sub ResetValue(component As Object)
            _source.ResetValue(component)
        End Sub

        Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
            Return _source.ShouldSerializeValue(component)
        End Function

        Public Overrides Function GetValue(component As Object) As Object
            ' Reads and writes go through the source descriptor, so the adapters' clamping setters
            ' still run when edits arrive through the localized wrapper.
            Return _source.GetValue(component)
        End Function

        Public Overrides Sub SetValue(component As Object, value As Object)
            _source.SetValue(component, value)
        End Sub

    End Class


    ''' <summary>
    ''' Grid adapter for a tag-picture image item. It does not implement ICustomTypeDescriptor, so
    ''' the grid lists every public property.
    ''' </summary>
    Private NotInheritable Class OMRLIST_TagPicturePropertyAdapter
        Private ReadOnly _item As OMRImageLayoutItem

        Public Sub New(item As OMRImageLayoutItem)
            ' The constructor rejects Nothing, so every member can use _item without a null check.
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            _item = item
        End Sub

        <CategoryAttribute("General")>
        <DisplayNameAttribute("Name")>
        Public Property Name As String
            Get
                Return _item.Name
            End Get
            Set(value As String)
                ' Blank or whitespace-only input is ignored and the current name is kept. Other
                ' input is trimmed before it is stored.
                If Not String.IsNullOrWhiteSpace(value) Then _item.Name = value.Trim()
            End Set
        End Property

        <CategoryAttribute("General")>
        <DisplayNameAttribute("ID")>
        <ReadOnlyAttribute(True)>
        Public ReadOnly Property Id As String
            Get
                ' Shown read-only; the adapter offers no way to change the item's Id.
                Return _item.Id
            End Get
        End Property

        <CategoryAttribute("TagPicture")>
        <DisplayNameAttribute("Tag")>
        <DescriptionAttribute("Shared grouping tag. Reuse the same tag in different exam models.")>
        Public Property Tag As String
            Get
                Return _item.TagPictureTag
            End Get
            Set(value As String)
                ' Trimmed, with Nothing stored as empty. Unlike Name, an empty tag is accepted.
                _item.TagPictureTag = If(value, String.Empty).Trim()
            End Set
        End Property

        <CategoryAttribute("TagPicture")>
        <DisplayNameAttribute("Letter")>
        <DescriptionAttribute("Optional single letter printed in the middle of the icon.")>
        Public Property Letter As String
            Get
                Return _item.TagPictureLetter
            End Get
            Set(value As String)
                ' Keeps only the first text element (grapheme cluster), so a surrogate pair or a
                ' base letter with combining marks stays whole. Example: "AB" becomes "A", and "e"
                ' followed by a combining accent stays as both code points. Blank input stores an
                ' empty string.
                Dim letterText As String = If(value, String.Empty).Trim()
                If letterText.Length > 0 Then
                    Dim enumerator = Globalization.StringInfo.GetTextElementEnumerator(letterText)
                    letterText = If(enumerator.MoveNext(), CStr(enumerator.Current), String.Empty)
                End If
                _item.TagPictureLetter = letterText
                ' The visual is rebuilt after the letter is stored, so the rebuild reads the new
                ' value.
                OMRTagPictureService.RebuildVisual(_item)
            End Set
        End Property

        <CategoryAttribute("TagPicture")>
        <DisplayNameAttribute("Image File")>
        <ReadOnlyAttribute(True)>
        Public ReadOnly Property ImageName As String
            Get
                Return _item.OriginalFileName
            End Get
        End Property

        <CategoryAttribute("TagPicture")>
        <DisplayNameAttribute("Size (pixels)")>
        <TypeConverter(GetType(OMRTagPictureSizeConverter))>
        <DescriptionAttribute("Select exactly 64 x 64, 128 x 128, or 216 x 216.")>
        Public Property Size As String
            Get
                ' Shown as "N x N" using invariant digits. The setter parses the same format.
                Return _item.TagPictureSizePixels.ToString(Globalization.CultureInfo.InvariantCulture) & " x " & _item.TagPictureSizePixels.ToString(Globalization.CultureInfo.InvariantCulture)
            End Get
            Set(value As String)
                ' The input is split on lowercase "x" only, and must have exactly two sides that
                ' are identical after trimming and a size OMRTagPictureService.ValidSize accepts.
                ' Anything else is silently ignored. Examples: "128 x 128" and "64x64" are
                ' applied; "128 X 128", "128" and "128 x 064" are rejected. The last fails because
                ' the comparison is ordinal text, not numeric.
                Dim parts = If(value, String.Empty).Split("x"c)
                Dim parsedSize As Integer
                If parts.Length = 2 AndAlso Integer.TryParse(parts(0).Trim(), parsedSize) AndAlso OMRTagPictureService.ValidSize(parsedSize) AndAlso String.Equals(parts(0).Trim(), parts(1).Trim(), StringComparison.Ordinal) Then
                    OMRTagPictureService.SetSize(_item, parsedSize)
                End If
            End Set
        End Property

        <CategoryAttribute("Geometry")>
        <DisplayNameAttribute("Left (mm)")>
        Public Property LeftMm As Double
            Get
                Return _item.LeftMm
            End Get
            Set(value As Double)
                ' The whole image is kept inside 0..210 mm, with no negative offsets. Example:
                ' width 30 allows Left 0..180. If the width exceeds 210, the upper bound goes
                ' negative and Max forces 0.
                _item.LeftMm = Math.Max(0.0R, Math.Min(210.0R - _item.WidthMm, value))
            End Set
        End Property

        <CategoryAttribute("Geometry")>
        <DisplayNameAttribute("Top (mm)")>
        Public Property TopMm As Double
            Get
                Return _item.TopMm
            End Get
            Set(value As Double)
                ' The same rule applies vertically against 297 mm. Example: height 40 allows Top
                ' 0..257.
                _item.TopMm = Math.Max(0.0R, Math.Min(297.0R - _item.HeightMm, value))
            End Set
        End Property

        <CategoryAttribute("State")>
        <DisplayNameAttribute("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _item.IsVisible
            End Get
            Set(value As Boolean)
                ' Visibility and lock flags are stored unchanged.
                _item.IsVisible = value
            End Set
        End Property

        <CategoryAttribute("State")>
        <DisplayNameAttribute("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _item.IsLocked
            End Get
            Set(value As Boolean)
                _item.IsLocked = value
            End Set
        End Property
    End Class

End Class
