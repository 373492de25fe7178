' Nested adapter classes wrap individual layout items (line, registration mark, image, machine
' code and text) and expose their settings as grouped, labelled properties for a property grid.
' Each getter reads straight from the wrapped item, and each setter normalises or clamps the value
' before writing it back, so an adapter holds no state beyond its item reference. Geometry setters
' clamp against the item's current sibling values on a 210 by 297 mm page, so the order in which
' position and size are set changes the result. Companion TypeConverters give enums readable
' labels and parse several spellings back. Two string converters offer data field keys and
' installed font names as drop-down suggestions from shared caches that are built on first use.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    'OMRLIST BEGIN
    Partial Private NotInheritable Class OMRLIST_LinePropertyAdapter
        ''' <summary>
        ''' Wrapped line item; every getter reads from it and every setter writes into it, so the
        ''' adapter keeps no copy of its values and an edit shows on the item at once.
        ''' </summary>
        Private ReadOnly _lineItem As OMRLineLayoutItem

        ''' <summary>
        ''' Category and DisplayName only group and label the property in the grid; renaming the
        ''' Visual Basic property does not change what the user sees, but changing these strings
        ''' does.
        ''' </summary>
        <Category("Appearance"), DisplayName("Stroke Width (mm)")>
        Public Property StrokeWidthMm As Double
            Get
                Return _lineItem.StrokeWidthMm
            End Get
            Set(value As Double)
                ' Widths below 0.01 mm, including zero and negatives, are raised to 0.01, so
                ' entering 0 stores 0.01; larger values pass through with no upper limit.
                _lineItem.StrokeWidthMm = Math.Max(0.01, value)
            End Set
        End Property

        <Category("Appearance"), DisplayName("Line Style")>
        Public Property LineStyle As OMRLineStyle
            Get
                Return _lineItem.LineStyle
            End Get
            Set(value As OMRLineStyle)
                ' Stored as given with no range check, so a numeric value outside the enum's named
                ' members would be written unchanged.
                _lineItem.LineStyle = value
            End Set
        End Property

        <Category("Appearance"), DisplayName("Line Type")>
        Public Property LineType As OMRLineType
            Get
                Return _lineItem.LineType
            End Get
            Set(value As OMRLineType)
                _lineItem.LineType = value
            End Set
        End Property

        <Category("Appearance"), DisplayName("Double Line Gap (mm)")>
        Public Property DoubleLineGapMm As Double
            Get
                Return _lineItem.DoubleLineGapMm
            End Get
            Set(value As Double)
                ' Same 0.01 mm floor as the stroke width; the gap has no upper bound and is stored
                ' whatever the current LineType is.
                _lineItem.DoubleLineGapMm = Math.Max(0.01, value)
            End Set
        End Property

        <Category("Appearance"), DisplayName("Start Cap")>
        Public Property StartCap As OMRLineCapStyle
            Get
                Return _lineItem.StartCap
            End Get
            Set(value As OMRLineCapStyle)
                ' Start and end caps are independent fields; setting one never touches the other.
                _lineItem.StartCap = value
            End Set
        End Property

        <Category("Appearance"), DisplayName("End Cap")>
        Public Property EndCap As OMRLineCapStyle
            Get
                Return _lineItem.EndCap
            End Get
            Set(value As OMRLineCapStyle)
                _lineItem.EndCap = value
            End Set
        End Property

        <Category("Appearance"), DisplayName("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _lineItem.Opacity
            End Get
            Set(value As Integer)
                ' Clamped into 0..100, so 150 stores 100 and -5 stores 0.
                _lineItem.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        <Category("State"), DisplayName("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _lineItem.IsVisible
            End Get
            Set(value As Boolean)
                _lineItem.IsVisible = value
            End Set
        End Property

        <Category("State"), DisplayName("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _lineItem.IsLocked
            End Get
            Set(value As Boolean)
                ' Only the flag is stored; none of this adapter's setters check IsLocked, so edits
                ' through the grid still reach a locked item.
                _lineItem.IsLocked = value
            End Set
        End Property

        <Category("Layer"), DisplayName("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _lineItem.ZIndex
            End Get
            Set(value As Integer)
                ' Negative layer indexes are raised to 0; there is no upper bound, and duplicate
                ' indexes across items are not checked here.
                _lineItem.ZIndex = Math.Max(0, value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Gives the two content sources readable labels in the grid and accepts several spellings
    ''' back. Any value other than DataField, including undefined numbers, is shown as Static Text.
    ''' </summary>
    Private NotInheritable Class OMRLIST_TextContentSourceConverter
        Inherits EnumConverter

        Public Sub New()
            ' Passing the enum type to the base lets EnumConverter supply the list of values for
            ' the drop-down and handle the conversions not overridden here.
            MyBase.New(GetType(OMRTextContentSource))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            ' Only enum-to-string is handled here; other destination types and non-enum values
            ' fall through to the base converter below.
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRTextContentSource Then
                Select Case DirectCast(value, OMRTextContentSource)
                    Case OMRTextContentSource.DataField
                        Return "Data Field"
                    Case Else
                        Return "Static Text"
                End Select
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim text As String = TryCast(value, String)
            If text IsNot Nothing Then
                ' Input is trimmed and lower-cased before matching, so " Data Field " and "FIELD"
                ' both give DataField.
                Select Case text.Trim().ToLowerInvariant()
                    Case "data field", "field"
                        Return OMRTextContentSource.DataField
                    ' The OMRLIST_TypeText constant is a third accepted spelling; it matches only
                    ' when it equals the trimmed, lower-cased input.
                    Case "static text", "static", OMRLIST_TypeText
                        Return OMRTextContentSource.StaticText
                End Select
            End If
            ' Unrecognised strings and non-string values go to EnumConverter, which parses enum
            ' member names and throws a FormatException when nothing matches.
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>
    ''' Offers the data field catalog's keys as suggestions for a string property while still
    ''' allowing free text.
    ''' </summary>
    Private NotInheritable Class OMRLIST_DataFieldKeyConverter
        Inherits StringConverter

        ''' <summary>
        ''' Shared by every instance of this converter; filled on the first request and never
        ''' rebuilt, so the list keeps the catalog keys from that moment for the rest of the
        ''' process.
        ''' </summary>
        Private Shared _cachedFieldKeys As StandardValuesCollection

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            ' False keeps the grid editor a combo box: a user may type a key that is not in the
            ' list and it is accepted as plain text.
            Return False
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
            ' Lazy fill: only the first call queries OMRDataFieldCatalog.GetFieldKeys, and every
            ' later call returns the same collection.
            If _cachedFieldKeys Is Nothing Then
                _cachedFieldKeys = New StandardValuesCollection(OMRDataFieldCatalog.GetFieldKeys())
            End If

            Return _cachedFieldKeys
        End Function
    End Class

    ''' <summary>
    ''' Shows text directions with readable labels and parses both the labels and short forms back;
    ''' any value other than the two explicit directions is labelled Automatic.
    ''' </summary>
    Private NotInheritable Class OMRLIST_TextDirectionConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRTextDirection))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRTextDirection Then
                Select Case DirectCast(value, OMRTextDirection)
                    Case OMRTextDirection.LeftToRight
                        Return "Left to Right"
                    Case OMRTextDirection.RightToLeft
                        Return "Right to Left"
                    Case Else
                        Return "Automatic"
                End Select
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim text As String = TryCast(value, String)
            If text Is Nothing Then
                Return MyBase.ConvertFrom(context, culture, value)
            End If

            ' Case-insensitive after trimming, so " RTL " becomes RightToLeft and "Auto" becomes
            ' Automatic.
            Select Case text.Trim().ToLowerInvariant()
                Case "left to right", "ltr"
                    Return OMRTextDirection.LeftToRight
                Case "right to left", "rtl"
                    Return OMRTextDirection.RightToLeft
                Case "automatic", "auto"
                    Return OMRTextDirection.Automatic
                Case Else
                    ' Anything else is left to EnumConverter, which still accepts the raw member
                    ' names such as "LeftToRight".
                    Return MyBase.ConvertFrom(context, culture, value)
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Only display is customised; with no ConvertFrom override, text coming back from the grid is
    ''' parsed by EnumConverter from the enum member names rather than from these labels.
    ''' </summary>
    Private NotInheritable Class OMRLIST_TextAlignmentConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRTextAlignment))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRTextAlignment Then
                Select Case DirectCast(value, OMRTextAlignment)
                    Case OMRTextAlignment.Center
                        Return "Center"
                    Case OMRTextAlignment.End
                        Return "End"
                    ' Every value other than Center and End, including undefined ones, is
                    ' displayed as Start.
                    Case Else
                        Return "Start"
                End Select
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    ''' <summary>
    ''' Labels which edge stays fixed as text grows; as with alignment, parsing is left to
    ''' EnumConverter because ConvertFrom is not overridden.
    ''' </summary>
    Private NotInheritable Class OMRLIST_TextGrowthDirectionConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRTextGrowthDirection))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRTextGrowthDirection Then
                Select Case DirectCast(value, OMRTextGrowthDirection)
                    Case OMRTextGrowthDirection.ExpandLeft
                        Return "Expand to Left (fixed right edge)"
                    Case OMRTextGrowthDirection.ExpandRight
                        Return "Expand to Right (fixed left edge)"
                    ' Any value other than the two explicit expansions is labelled as following
                    ' the alignment.
                    Case Else
                        Return "Follow Alignment (legacy)"
                End Select
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    ''' <summary>
    ''' LinearGradient is the only fill type with its own label; every other value reads as Solid.
    ''' </summary>
    Private NotInheritable Class OMRLIST_TextFillTypeConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRTextFillType))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRTextFillType Then
                Select Case DirectCast(value, OMRTextFillType)
                    Case OMRTextFillType.LinearGradient
                        Return "Linear Gradient"
                    Case Else
                        Return "Solid"
                End Select
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim text As String = TryCast(value, String)
            If text IsNot Nothing Then
                ' Ordinal, case-insensitive comparison on the trimmed text, so "linear gradient"
                ' matches here, while "LinearGradient" without the space goes to the base
                ' converter as a member name.
                If String.Equals(text.Trim(), "Linear Gradient", StringComparison.OrdinalIgnoreCase) Then
                    Return OMRTextFillType.LinearGradient
                End If
                If String.Equals(text.Trim(), "Solid", StringComparison.OrdinalIgnoreCase) Then
                    Return OMRTextFillType.Solid
                End If
            End If

            ' Non-string input and text matching neither label reach EnumConverter, which throws
            ' when the text is not a member name.
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>
    ''' Suggests installed font family names for a string property while still letting the user type
    ''' any name.
    ''' </summary>
    Private NotInheritable Class OMRLIST_SystemFontFamilyConverter
        Inherits StringConverter

        ''' <summary>
        ''' Built once and shared by all instances; fonts installed after the first request do not
        ''' appear for the rest of the process.
        ''' </summary>
        Private Shared _cachedFontNames As StandardValuesCollection

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return False
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
            ' Cached list wins, so enumeration and sorting happen at most once per process after a
            ' successful build.
            If _cachedFontNames IsNot Nothing Then
                Return _cachedFontNames
            End If

            Dim fontNames As New List(Of String)()
            Try
                ' The Using block disposes the InstalledFontCollection once its families have been
                ' read.
                Using installedFonts As New InstalledFontCollection()
                    For Each fontFamily As FontFamily In installedFonts.Families
                        ' Skips null or blank names and any name already present under a
                        ' current-culture, case-insensitive comparison, so two families differing
                        ' only in case produce one entry.
                        If fontFamily IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(fontFamily.Name) AndAlso Not fontNames.Contains(fontFamily.Name, StringComparer.CurrentCultureIgnoreCase) Then
                            fontNames.Add(fontFamily.Name)
                        End If
                    Next
                End Using
            Catch
                ' Any failure while listing fonts discards partial results and swallows the
                ' exception, leaving only the fallback name added below.
                fontNames.Clear()
            End Try

            ' Segoe UI is added whenever it is missing, including after a failed enumeration, so
            ' the suggestion list is never empty.
            If Not fontNames.Contains("Segoe UI", StringComparer.CurrentCultureIgnoreCase) Then
                fontNames.Add("Segoe UI")
            End If

            ' Sorted with the same comparer used for de-duplication, so ordering and duplicate
            ' checks agree.
            fontNames.Sort(StringComparer.CurrentCultureIgnoreCase)
            _cachedFontNames = New StandardValuesCollection(fontNames)
            Return _cachedFontNames
        End Function
    End Class

    ''' <summary>
    ''' Exposes a registration mark's settings, keeping the square mark on the 210 by 297 mm page by
    ''' clamping position against size and size against position.
    ''' </summary>
    Private NotInheritable Class OMRLIST_RegistrationMarkPropertyAdapter
        Private ReadOnly _registrationMarkItem As OMRRegistrationMarkLayoutItem

        Public Sub New(registrationMarkItem As OMRRegistrationMarkLayoutItem)
            ' The item is required because every member dereferences it without further checks.
            If registrationMarkItem Is Nothing Then
                Throw New ArgumentNullException(NameOf(registrationMarkItem))
            End If

            _registrationMarkItem = registrationMarkItem
        End Sub

        <Category("General"), DisplayName("Name")>
        Public Property Name As String
            Get
                Return _registrationMarkItem.Name
            End Get
            Set(value As String)
                ' Null becomes empty, surrounding whitespace is trimmed, and an empty result falls
                ' back to "Mark", so the stored name is never blank.
                Dim normalizedName As String = If(value, String.Empty).Trim()
                If normalizedName.Length = 0 Then
                    normalizedName = "Mark"
                End If
                _registrationMarkItem.Name = normalizedName
            End Set
        End Property

        <Category("General"), DisplayName("ID"), [ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                ' Shown read-only; the adapter offers no way to change the ID.
                Return _registrationMarkItem.Id
            End Get
        End Property

        <Category("Geometry"), DisplayName("Left (mm)")>
        Public Property LeftMm As Double
            Get
                Return _registrationMarkItem.LeftMm
            End Get
            Set(value As Double)
                ' Keeps the mark's right edge at or inside 210 mm: with SizeMm 10, entering 205
                ' stores 200 and -3 stores 0. If SizeMm were above 210 the upper bound turns
                ' negative and the outer Max yields 0.
                _registrationMarkItem.LeftMm = Math.Max(0, Math.Min(210 - _registrationMarkItem.SizeMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Top (mm)")>
        Public Property TopMm As Double
            Get
                Return _registrationMarkItem.TopMm
            End Get
            Set(value As Double)
                ' Same rule vertically against 297 mm: with SizeMm 20, entering 290 stores 277.
                _registrationMarkItem.TopMm = Math.Max(0, Math.Min(297 - _registrationMarkItem.SizeMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Size (mm)")>
        Public Property SizeMm As Double
            Get
                Return _registrationMarkItem.SizeMm
            End Get
            Set(value As Double)
                ' Size is bounded by the room left from the current position on both axes, so the
                ' result depends on whether Left and Top were set first.
                Dim maxFromLeft As Double = 210 - _registrationMarkItem.LeftMm
                Dim maxFromTop As Double = 297 - _registrationMarkItem.TopMm
                Dim fitSize As Double = Math.Min(maxFromLeft, maxFromTop)
                ' Example: Left 200 and Top 100 leave 10 and 197 mm, so fitSize is 10 and entering
                ' 15 stores 10. With no room left, e.g. Left 210, both bounds collapse to 0.1 and
                ' 0.1 is stored; inputs below 0.1 are also raised to 0.1.
                _registrationMarkItem.SizeMm = Math.Max(0.1, Math.Min(Math.Max(0.1, fitSize), value))
            End Set
        End Property

        <Category("Mark"), DisplayName("Shape")>
        Public Property Shape As OMRRegistrationMarkShape
            Get
                Return _registrationMarkItem.Shape
            End Get
            Set(value As OMRRegistrationMarkShape)
                _registrationMarkItem.Shape = value
            End Set
        End Property

        <Category("Mark"), DisplayName("Role")>
        Public Property Role As OMRRegistrationMarkRole
            Get
                Return _registrationMarkItem.Role
            End Get
            Set(value As OMRRegistrationMarkRole)
                _registrationMarkItem.Role = value
            End Set
        End Property

        <Category("Appearance"), DisplayName("Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property MarkColor As Color
            Get
                ' The item stores colour as a packed ARGB integer; FromArgb rebuilds a Color with
                ' its alpha, so a colour read back is never a named colour even if one was set.
                Return Color.FromArgb(_registrationMarkItem.ColorArgb)
            End Get
            Set(value As Color)
                ' ToArgb packs alpha, red, green and blue into one Int32; this alpha is stored
                ' apart from the Opacity percentage below.
                _registrationMarkItem.ColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Appearance"), DisplayName("Stroke Width (mm)")>
        Public Property StrokeWidthMm As Double
            Get
                Return _registrationMarkItem.StrokeWidthMm
            End Get
            Set(value As Double)
                ' Same 0.01 mm floor as the line adapter, with no upper bound.
                _registrationMarkItem.StrokeWidthMm = Math.Max(0.01, value)
            End Set
        End Property

        <Category("Appearance"), DisplayName("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _registrationMarkItem.Opacity
            End Get
            Set(value As Integer)
                ' Clamped into 0..100 like the other adapters' opacity.
                _registrationMarkItem.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        <Category("State"), DisplayName("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _registrationMarkItem.IsVisible
            End Get
            Set(value As Boolean)
                _registrationMarkItem.IsVisible = value
            End Set
        End Property

        <Category("State"), DisplayName("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _registrationMarkItem.IsLocked
            End Get
            Set(value As Boolean)
                _registrationMarkItem.IsLocked = value
            End Set
        End Property

        <Category("Layer"), DisplayName("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _registrationMarkItem.ZIndex
            End Get
            Set(value As Integer)
                ' Negative values become 0; no upper bound.
                _registrationMarkItem.ZIndex = Math.Max(0, value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Image adapter: source metadata is read-only, and position and size are clamped so the image
    ''' box stays on the 210 by 297 mm page.
    ''' </summary>
    Private NotInheritable Class OMRLIST_ImagePropertyAdapter
        Private ReadOnly _imageItem As OMRImageLayoutItem

        Public Sub New(imageItem As OMRImageLayoutItem)
            If imageItem Is Nothing Then
                ' Required, because every member below reads the item without a null check.
                Throw New ArgumentNullException(NameOf(imageItem))
            End If

            _imageItem = imageItem
        End Sub

        <Category("General"), DisplayName("Name")>
        Public Property Name As String
            Get
                Return _imageItem.Name
            End Get
            Set(value As String)
                Dim normalizedName As String = If(value, String.Empty).Trim()
                If normalizedName.Length = 0 Then
                    ' An empty or whitespace name falls back to "Image".
                    normalizedName = "Image"
                End If
                _imageItem.Name = normalizedName
            End Set
        End Property

        <Category("General"), DisplayName("ID"), [ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _imageItem.Id
            End Get
        End Property

        <Category("Source"), DisplayName("Original File"), [ReadOnly](True)>
        Public ReadOnly Property OriginalFileName As String
            Get
                ' A null file name or MIME type is shown as empty text rather than null.
                Return If(_imageItem.OriginalFileName, String.Empty)
            End Get
        End Property

        <Category("Source"), DisplayName("MIME Type"), [ReadOnly](True)>
        Public ReadOnly Property MimeType As String
            Get
                Return If(_imageItem.MimeType, String.Empty)
            End Get
        End Property

        <Category("Source"), DisplayName("Pixel Width"), [ReadOnly](True)>
        Public ReadOnly Property PixelWidth As Integer
            Get
                ' Pixel dimensions are display only; they do not constrain WidthMm or HeightMm
                ' here.
                Return _imageItem.PixelWidth
            End Get
        End Property

        <Category("Source"), DisplayName("Pixel Height"), [ReadOnly](True)>
        Public ReadOnly Property PixelHeight As Integer
            Get
                Return _imageItem.PixelHeight
            End Get
        End Property

        <Category("Geometry"), DisplayName("Left (mm)")>
        Public Property LeftMm As Double
            Get
                Return _imageItem.LeftMm
            End Get
            Set(value As Double)
                ' Upper bound is 210 minus the current width: with WidthMm 60, entering 180 stores
                ' 150; negatives store 0.
                _imageItem.LeftMm = Math.Max(0, Math.Min(210 - _imageItem.WidthMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Top (mm)")>
        Public Property TopMm As Double
            Get
                Return _imageItem.TopMm
            End Get
            Set(value As Double)
                ' Vertical counterpart, bounded by 297 minus the current height.
                _imageItem.TopMm = Math.Max(0, Math.Min(297 - _imageItem.HeightMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Width (mm)")>
        Public Property WidthMm As Double
            Get
                Return _imageItem.WidthMm
            End Get
            Set(value As Double)
                ' Width is bounded by the space right of LeftMm: with LeftMm 150, entering 80
                ' stores 60; at LeftMm 210 the bound is 0 and the 0.1 floor wins. Width never
                ' moves Left, so to widen past the edge, move Left first.
                _imageItem.WidthMm = Math.Max(0.1, Math.Min(210 - _imageItem.LeftMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Height (mm)")>
        Public Property HeightMm As Double
            Get
                Return _imageItem.HeightMm
            End Get
            Set(value As Double)
                ' Height is bounded by the space below TopMm in the same way, with the same 0.1 mm
                ' floor.
                _imageItem.HeightMm = Math.Max(0.1, Math.Min(297 - _imageItem.TopMm, value))
            End Set
        End Property

        <Category("Image"), DisplayName("Fit Mode")>
        Public Property FitMode As OMRImageFitMode
            Get
                Return _imageItem.FitMode
            End Get
            Set(value As OMRImageFitMode)
                _imageItem.FitMode = value
            End Set
        End Property

        <Category("Image"), DisplayName("Keep Aspect Ratio")>
        Public Property KeepAspectRatio As Boolean
            Get
                Return _imageItem.KeepAspectRatio
            End Get
            Set(value As Boolean)
                ' Only the flag is stored; WidthMm and HeightMm are not adjusted here when it
                ' changes.
                _imageItem.KeepAspectRatio = value
            End Set
        End Property

        <Category("Appearance"), DisplayName("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _imageItem.Opacity
            End Get
            Set(value As Integer)
                ' Clamped into 0..100.
                _imageItem.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        <Category("State"), DisplayName("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _imageItem.IsVisible
            End Get
            Set(value As Boolean)
                _imageItem.IsVisible = value
            End Set
        End Property

        <Category("State"), DisplayName("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _imageItem.IsLocked
            End Get
            Set(value As Boolean)
                _imageItem.IsLocked = value
            End Set
        End Property

        <Category("Layer"), DisplayName("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _imageItem.ZIndex
            End Get
            Set(value As Integer)
                _imageItem.ZIndex = Math.Max(0, value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adapter over a machine-code item, using the same page clamping as the image adapter plus
    ''' code type, data and colour settings.
    ''' </summary>
    Private NotInheritable Class OMRLIST_BarcodePropertyAdapter
        Private ReadOnly _barcodeItem As OMRMachineCodeLayoutItem

        Public Sub New(barcodeItem As OMRMachineCodeLayoutItem)
            If barcodeItem Is Nothing Then
                Throw New ArgumentNullException(NameOf(barcodeItem))
            End If

            _barcodeItem = barcodeItem
        End Sub

        <Category("General"), DisplayName("Name")>
        Public Property Name As String
            Get
                Return _barcodeItem.Name
            End Get
            Set(value As String)
                Dim normalizedName As String = If(value, String.Empty).Trim()
                If normalizedName.Length = 0 Then
                    ' An empty or whitespace name falls back to "Barcode".
                    normalizedName = "Barcode"
                End If
                _barcodeItem.Name = normalizedName
            End Set
        End Property

        <Category("General"), DisplayName("ID"), [ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _barcodeItem.Id
            End Get
        End Property

        <Category("Geometry"), DisplayName("Left (mm)")>
        Public Property LeftMm As Double
            Get
                Return _barcodeItem.LeftMm
            End Get
            Set(value As Double)
                ' With WidthMm 40, entering 200 stores 170, keeping the right edge at 210 mm.
                _barcodeItem.LeftMm = Math.Max(0, Math.Min(210 - _barcodeItem.WidthMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Top (mm)")>
        Public Property TopMm As Double
            Get
                Return _barcodeItem.TopMm
            End Get
            Set(value As Double)
                _barcodeItem.TopMm = Math.Max(0, Math.Min(297 - _barcodeItem.HeightMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Width (mm)")>
        Public Property WidthMm As Double
            Get
                Return _barcodeItem.WidthMm
            End Get
            Set(value As Double)
                ' With LeftMm 190, entering 30 stores 20; the 0.1 floor applies once no room is
                ' left.
                _barcodeItem.WidthMm = Math.Max(0.1, Math.Min(210 - _barcodeItem.LeftMm, value))
            End Set
        End Property

        <Category("Geometry"), DisplayName("Height (mm)")>
        Public Property HeightMm As Double
            Get
                Return _barcodeItem.HeightMm
            End Get
            Set(value As Double)
                _barcodeItem.HeightMm = Math.Max(0.1, Math.Min(297 - _barcodeItem.TopMm, value))
            End Set
        End Property

        <Category("Barcode"), DisplayName("Code Type")>
        Public Property CodeType As OMRMachineCodeType
            Get
                Return _barcodeItem.CodeType
            End Get
            Set(value As OMRMachineCodeType)
                _barcodeItem.CodeType = value
            End Set
        End Property

        <Category("Barcode"), DisplayName("Data Source")>
        Public Property DataSource As OMRMachineCodeDataSource
            Get
                Return _barcodeItem.DataSource
            End Get
            Set(value As OMRMachineCodeDataSource)
                ' Changing the data source leaves FixedText and CompositeTemplate untouched, so
                ' both keep their values when switching back and forth.
                _barcodeItem.DataSource = value
            End Set
        End Property

        <Category("Barcode"), DisplayName("Fixed Text")>
        Public Property FixedText As String
            Get
                ' A null FixedText is shown as empty text.
                Return If(_barcodeItem.FixedText, String.Empty)
            End Get
            Set(value As String)
                ' Null input is stored as empty text, so after an edit the item never holds null
                ' here.
                _barcodeItem.FixedText = If(value, String.Empty)
            End Set
        End Property

        <Category("Barcode"), DisplayName("Composite Template")>
        Public Property CompositeTemplate As String
            Get
                Return If(_barcodeItem.CompositeTemplate, String.Empty)
            End Get
            Set(value As String)
                ' Same null-to-empty rule as FixedText; the template text is stored without any
                ' parsing or validation.
                _barcodeItem.CompositeTemplate = If(value, String.Empty)
            End Set
        End Property

        <Category("Appearance"), DisplayName("Foreground Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property ForegroundColor As Color
            Get
                Return Color.FromArgb(_barcodeItem.ForeColorArgb)
            End Get
            Set(value As Color)
                ' Packed with its alpha, like the registration mark colour.
                _barcodeItem.ForeColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Appearance"), DisplayName("Background Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property BackgroundColor As Color
            Get
                Return Color.FromArgb(_barcodeItem.BackColorArgb)
            End Get
            Set(value As Color)
                ' Stored whether or not ShowBackground is on; neither setter changes the other.
                _barcodeItem.BackColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Appearance"), DisplayName("Show Background")>
        Public Property ShowBackground As Boolean
            Get
                Return _barcodeItem.ShowBackground
            End Get
            Set(value As Boolean)
                _barcodeItem.ShowBackground = value
            End Set
        End Property

        <Category("Appearance"), DisplayName("Opacity (%)")>
        Public Property Opacity As Integer
            Get
                Return _barcodeItem.Opacity
            End Get
            Set(value As Integer)
                ' Clamped into 0..100.
                _barcodeItem.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

        <Category("State"), DisplayName("Visible")>
        Public Property IsVisible As Boolean
            Get
                Return _barcodeItem.IsVisible
            End Get
            Set(value As Boolean)
                _barcodeItem.IsVisible = value
            End Set
        End Property

        <Category("State"), DisplayName("Locked")>
        Public Property IsLocked As Boolean
            Get
                Return _barcodeItem.IsLocked
            End Get
            Set(value As Boolean)
                _barcodeItem.IsLocked = value
            End Set
        End Property

        <Category("Layer"), DisplayName("Z-Index")>
        Public Property ZIndex As Integer
            Get
                Return _barcodeItem.ZIndex
            End Get
            Set(value As Integer)
                ' Negative values become 0; no upper bound.
                _barcodeItem.ZIndex = Math.Max(0, value)
            End Set
        End Property
    End Class

    Partial Private NotInheritable Class OMRLIST_TextPropertyAdapter
        Implements ICustomTypeDescriptor

        ''' <summary>
        ''' Wrapped text item; SourceTextItem hands out this same instance to code in the assembly
        ''' that needs the item rather than the adapter.
        ''' </summary>
        Private ReadOnly _textItem As OMRTextLayoutItem

        Friend ReadOnly Property SourceTextItem As OMRTextLayoutItem
            Get
                Return _textItem
            End Get
        End Property

        Public Sub New(textItem As OMRTextLayoutItem)
            ' Required, because every member dereferences the item without further checks.
            If textItem Is Nothing Then
                Throw New ArgumentNullException(NameOf(textItem))
            End If

            _textItem = textItem
        End Sub

        <Category("General"), DisplayName("Name")>
        Public Property Name As String
            Get
                Return _textItem.Name
            End Get
            Set(value As String)
                Dim nextName As String = If(value, String.Empty).Trim()
                If nextName.Length = 0 Then
                    ' An empty or whitespace name falls back to "Text".
                    nextName = "Text"
                End If
                _textItem.Name = nextName
            End Set
        End Property

        <Category("General"), DisplayName("ID"), [ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _textItem.Id
            End Get
        End Property

        ''' <summary>
        ''' RefreshProperties.All makes the grid re-read every property after this one changes, so
        ''' values the setter changes on the item, such as the seeded data field key, show at once.
        ''' </summary>
        <Category("Content"), DisplayName("Content Source")>
        <Description("Selects Static Text or a semantic Data Field. Text objects never execute database queries directly.")>
        <RefreshProperties(RefreshProperties.All)>
        <TypeConverter(GetType(OMRLIST_TextContentSourceConverter))>
        Public Property ContentSource As OMRTextContentSource
            Get
                Return _textItem.ContentSource
            End Get
            Set(value As OMRTextContentSource)
                _textItem.ContentSource = value

                ' Switching to DataField with a blank key seeds "Student.FullName"; an existing
                ' key is kept, and switching back to StaticText leaves the key in place.
                If value = OMRTextContentSource.DataField AndAlso String.IsNullOrWhiteSpace(_textItem.DataFieldKey) Then
                    _textItem.DataFieldKey = "Student.FullName"
                End If
            End Set
        End Property

    End Class
    'OMRLIST END

End Class
