' Supplies the property-grid layer for bubble layout items: enum converters that turn numbering
' and label-position values into display text and back, a read-only adapter over a single bubble,
' a decimal converter that suggests score values, and an editable adapter over a bubble grid. The
' grid reads and writes each property through an adapter, and any TypeConverter attribute sends
' the shown text through the matching converter. Every adapter keeps the item it was built with
' and reads and writes that same instance, so edits reach the model at once. Grid setters clamp
' the incoming value, write it, and then may call ClampCountsToPage and KeepInsidePage, in that
' order, so the count and position steps see the new sizes.
Option Strict On
Imports Microsoft.Win32
Imports System.Buffers.Text
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO.Compression
Imports SkiaSharp
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode
Imports ZXing.QrCode.Internal

Partial Public Class FormOMRDesigner
    Inherits Form

    Partial Private NotInheritable Class OMRLIST_BubbleNumberingModeConverter
        Inherits EnumConverter

        ''' <summary>
        ''' Handles only a string target with an OMRBubbleNumberingMode value; every other request,
        ''' such as a different value type or a non-string target, goes to the base EnumConverter.
        ''' </summary>
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                            culture As CultureInfo,
                                            value As Object,
                                            destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRBubbleNumberingMode Then
                Select Case CType(value, OMRBubbleNumberingMode)
                    Case OMRBubbleNumberingMode.RepeatPerColumn
                        Return "Repeat Per Column"
                    Case OMRBubbleNumberingMode.RepeatPerRow
                        Return "Repeat Per Row"
                    Case Else
                        ' Case Else covers Sequential and also any number cast into the enum that
                        ' matches no member, so such a value still shows as "Sequential".
                        Return "Sequential"
                End Select
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        ''' <summary>
        ''' Text is trimmed and lowercased with the invariant culture, so " Repeat Per Row " and
        ''' "REPEAT PER ROW" both give RepeatPerRow. Text matching none of the three labels, and any
        ''' value that is not a string, falls through to the base EnumConverter.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                              culture As CultureInfo,
                                              value As Object) As Object
            Dim textValue = TryCast(value, String)
            If textValue IsNot Nothing Then
                ' Each case label must be the lowercased form of a string that ConvertTo returns,
                ' so that shown text turns back into the same member.
                Select Case textValue.Trim().ToLowerInvariant()
                    Case "sequential"
                        Return OMRBubbleNumberingMode.Sequential
                    Case "repeat per column"
                        Return OMRBubbleNumberingMode.RepeatPerColumn
                    Case "repeat per row"
                        Return OMRBubbleNumberingMode.RepeatPerRow
                End Select
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

    End Class

    Private NotInheritable Class OMRLIST_BubbleNumberingTypeConverter
        Inherits EnumConverter

        ''' <summary>
        ''' Passes the enum type to EnumConverter, which the base converter needs for its fallback
        ''' conversions and its list of standard values.
        ''' </summary>
        Public Sub New()
            MyBase.New(GetType(OMRBubbleNumberingType))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                            culture As CultureInfo,
                                            value As Object,
                                            destinationType As Type) As Object
            ' Only a string target with an OMRBubbleNumberingType value gets a custom label;
            ' anything else goes to the base conversion.
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRBubbleNumberingType Then
                Select Case CType(value, OMRBubbleNumberingType)
                    Case OMRBubbleNumberingType.NumericOneToN
                        Return "Numeric 1-N"
                    Case OMRBubbleNumberingType.UppercaseAtoZ
                        Return "Uppercase A-Z"
                    Case OMRBubbleNumberingType.LowercaseAtoZ
                        Return "Lowercase a-z"
                    Case OMRBubbleNumberingType.ArabicIndicZeroToNine
                        Return "Arabic-Indic 0-9"
                    Case OMRBubbleNumberingType.Custom
                        Return "Custom"
                    Case Else
                        ' Case Else covers NumericZeroToNine and any undefined value, so both show
                        ' as "Numeric 0-9".
                        Return "Numeric 0-9"
                End Select
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                              culture As CultureInfo,
                                              value As Object) As Object
            Dim textValue = TryCast(value, String)
            If textValue IsNot Nothing Then
                ' Matching uses trimmed, invariant-lowercased text. For example "Numeric 1-N" from
                ' ConvertTo becomes "numeric 1-n" and maps back to NumericOneToN.
                Select Case textValue.Trim().ToLowerInvariant()
                    Case "numeric 0-9"
                        Return OMRBubbleNumberingType.NumericZeroToNine
                    Case "numeric 1-n"
                        Return OMRBubbleNumberingType.NumericOneToN
                    Case "uppercase a-z"
                        Return OMRBubbleNumberingType.UppercaseAtoZ
                    Case "lowercase a-z"
                        Return OMRBubbleNumberingType.LowercaseAtoZ
                    ' Two spellings are accepted here: one written with Arabic-Indic digit
                    ' characters and one with ASCII digits. ConvertTo only emits the ASCII form,
                    ' so that form is the one that round-trips.
                    Case "arabic-indic ٠-٩", "arabic-indic 0-9"
                        Return OMRBubbleNumberingType.ArabicIndicZeroToNine
                    Case "custom"
                        Return OMRBubbleNumberingType.Custom
                End Select
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

    End Class

    Private NotInheritable Class OMRLIST_BubbleRowLabelPositionConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRBubbleRowLabelPosition))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                            culture As CultureInfo,
                                            value As Object,
                                            destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRBubbleRowLabelPosition Then
                ' Right shows as "Right". Left, and any other value, shows as the text held in
                ' FloatingMagnifierIniLeftKey. ConvertFrom only accepts "left" and "right" after
                ' trimming and lowercasing, so that text turns back into Left only if it reduces
                ' to "left".
                Return If(CType(value, OMRBubbleRowLabelPosition) = OMRBubbleRowLabelPosition.Right,
                          "Right",
                          FloatingMagnifierIniLeftKey)
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                              culture As CultureInfo,
                                              value As Object) As Object
            Dim textValue = TryCast(value, String)
            If textValue IsNot Nothing Then
                ' Only the two position words are recognised here; any other string goes to the
                ' base EnumConverter.
                Select Case textValue.Trim().ToLowerInvariant()
                    Case "left"
                        Return OMRBubbleRowLabelPosition.Left
                    Case "right"
                        Return OMRBubbleRowLabelPosition.Right
                End Select
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

    End Class

    Private NotInheritable Class OMRLIST_BubbleColumnLabelPositionConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(OMRBubbleColumnLabelPosition))
        End Sub

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                            culture As CultureInfo,
                                            value As Object,
                                            destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is OMRBubbleColumnLabelPosition Then
                ' Bottom shows as "Bottom". Top, and any other value, shows as the text held in
                ' FloatingMagnifierIniTopKey, which turns back into Top only if it trims and
                ' lowercases to "top".
                Return If(CType(value, OMRBubbleColumnLabelPosition) = OMRBubbleColumnLabelPosition.Bottom,
                          "Bottom",
                          FloatingMagnifierIniTopKey)
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                              culture As CultureInfo,
                                              value As Object) As Object
            Dim textValue = TryCast(value, String)
            If textValue IsNot Nothing Then
                Select Case textValue.Trim().ToLowerInvariant()
                    Case "top"
                        Return OMRBubbleColumnLabelPosition.Top
                    Case "bottom"
                        Return OMRBubbleColumnLabelPosition.Bottom
                End Select
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

    End Class

    ''' <summary>
    ''' Read-only view of one OMRBubbleLayoutItem for a property grid. Every property is marked
    ''' ReadOnly(True) and reads through to the wrapped item on each get, so the grid shows the
    ''' item's current values and no data is copied at construction.
    ''' </summary>
    Private NotInheritable Class OMRLIST_BubblePropertyAdapter

        ''' <summary>
        ''' Set once in the constructor and never replaced. Because Nothing is rejected there, every
        ''' getter can dereference it without a check.
        ''' </summary>
        Private ReadOnly _bubbleItem As OMRBubbleLayoutItem

        Public Sub New(bubbleItem As OMRBubbleLayoutItem)
            If bubbleItem Is Nothing Then
                Throw New ArgumentNullException(NameOf(bubbleItem))
            End If
            _bubbleItem = bubbleItem
        End Sub

        <Category("General")>
        <DisplayName("Name")>
        <[ReadOnly](True)>
        Public ReadOnly Property Name As String
            Get
                Return _bubbleItem.Name
            End Get
        End Property
        <Category("General")>
        <DisplayName("ID")>
        <[ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _bubbleItem.Id
            End Get
        End Property

        <Category("Parent")>
        <DisplayName("Parent Label ID")>
        <[ReadOnly](True)>
        Public ReadOnly Property ParentLabelId As String
            Get
                Return _bubbleItem.ParentLabelId
            End Get
        End Property

        <Category("Bubble Identity")>
        <DisplayName("Question Order")>
        <[ReadOnly](True)>
        Public ReadOnly Property QuestionOrder As Integer
            Get
                Return _bubbleItem.QuestionOrder
            End Get
        End Property

        <Category("Bubble Identity")>
        <DisplayName("Question Type")>
        <[ReadOnly](True)>
        Public ReadOnly Property QuestionType As String
            Get
                Return _bubbleItem.QuestionType
            End Get
        End Property

        <Category("Bubble Identity")>
        <DisplayName("Paragraph Order")>
        <[ReadOnly](True)>
        Public ReadOnly Property ParagraphOrder As Integer
            Get
                Return _bubbleItem.ParagraphOrder
            End Get
        End Property

        <Category("Bubble Identity")>
        <DisplayName("Bubble Order Index")>
        <[ReadOnly](True)>
        Public ReadOnly Property BubbleOrderIndex As Integer
            Get
                Return _bubbleItem.BubbleOrderIndex
            End Get
        End Property

        <Category("Bubble Identity")>
        <DisplayName("Bubble Order")>
        <[ReadOnly](True)>
        Public ReadOnly Property BubbleOrder As String
            Get
                Return _bubbleItem.BubbleOrder
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Left (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property LeftMm As Double
            Get
                Return _bubbleItem.LeftMm
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Top (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property TopMm As Double
            Get
                Return _bubbleItem.TopMm
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Width (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property WidthMm As Double
            Get
                Return _bubbleItem.WidthMm
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Height (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property HeightMm As Double
            Get
                Return _bubbleItem.HeightMm
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Center X (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property CenterXMm As Double
            Get
                Return _bubbleItem.CenterXMm
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Center Y (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property CenterYMm As Double
            Get
                Return _bubbleItem.CenterYMm
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Location Tag")>
        <[ReadOnly](True)>
        Public ReadOnly Property LocationTag As String
            Get
                ' A stored tag that is not Nothing, empty or whitespace is returned unchanged.
                ' Otherwise a tag is built from the four geometry values.
                If Not String.IsNullOrWhiteSpace(_bubbleItem.LocationTag) Then
                    Return _bubbleItem.LocationTag
                End If

                ' The invariant culture keeps "." as the decimal point whatever the user's locale.
                ' For example, left 10.5, top 20, width 5 and height 5 give "left=10.5; top=20;
                ' width=5; height=5".
                Return String.Format(CultureInfo.InvariantCulture,
                                     "left={0}; top={1}; width={2}; height={3}",
                                     _bubbleItem.LeftMm,
                                     _bubbleItem.TopMm,
                                     _bubbleItem.WidthMm,
                                     _bubbleItem.HeightMm)
            End Get
        End Property

        <Category("State")>
        <DisplayName("Visible")>
        <[ReadOnly](True)>
        Public ReadOnly Property IsVisible As Boolean
            Get
                Return _bubbleItem.IsVisible
            End Get
        End Property

        <Category("State")>
        <DisplayName("Locked")>
        <[ReadOnly](True)>
        Public ReadOnly Property IsLocked As Boolean
            Get
                Return _bubbleItem.IsLocked
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Adds a drop-down of suggested scores to the normal decimal conversion. Because the list is
    ''' not exclusive, the user can still type any decimal, and the ScorePerQuestion setter then
    ''' limits it to 0 through 1000.
    ''' </summary>
    Private NotInheritable Class OMRLIST_BubbleQuestionScoreConverter
        Inherits DecimalConverter

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return False
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
            ' The sixteen suggestions run from 0 to 100. Typed values outside this list are still
            ' parsed by DecimalConverter.
            Return New StandardValuesCollection(New Decimal() {
                0D, 0.25D, 0.5D, 0.75D, 1D, 1.5D, 2D, 2.5D, 3D, 4D, 5D, 10D, 20D, 25D, 50D, 100D})
        End Function

    End Class

    Partial Private NotInheritable Class OMRLIST_BubbleGridPropertyAdapter

        ''' <summary>
        ''' The grid model this adapter edits in place. Every setter writes straight into it, and
        ''' the page-fit helpers act on this same instance.
        ''' </summary>
        Private ReadOnly _bubbleGrid As OMRBubbleGridLayoutItem

        Public Sub New(bubbleGrid As OMRBubbleGridLayoutItem)
            If bubbleGrid Is Nothing Then
                Throw New ArgumentNullException(NameOf(bubbleGrid))
            End If
            _bubbleGrid = bubbleGrid
        End Sub

        ''' <summary>
        ''' The getter returns the stored name as is. The setter treats Nothing as empty and trims
        ''' it, and an empty result becomes "Bubbles", so " Q1 " is stored as "Q1" and "   " as
        ''' "Bubbles".
        ''' </summary>
        <Category("General")>
        <DisplayName("Name")>
        Public Property Name As String
            Get
                Return _bubbleGrid.Name
            End Get
            Set
                Dim normalized As String = If(Value, String.Empty).Trim()
                If normalized.Length = 0 Then normalized = "Bubbles"
                _bubbleGrid.Name = normalized
            End Set
        End Property

        <Category("General")>
        <DisplayName("ID")>
        <[ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _bubbleGrid.Id
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Left (mm)")>
        Public Property LeftMm As Double
            Get
                Return _bubbleGrid.LeftMm
            End Get
            Set
                ' The value is limited so that LeftMm stays between the left visual margin and 210
                ' minus the grid width minus the right margin. For example, margins of 3 and a
                ' width of 50 give the range 3 to 157, so 200 becomes 157 and 0 becomes 3.
                ' Math.Max is applied last, so when the grid is too wide for the range, the left
                ' margin wins.
                Dim leftMargin As Double = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(_bubbleGrid)
                Dim rightMargin As Double = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(_bubbleGrid)
                Dim width As Double = OMRPageSurface.GetBubbleGridWidthMillimeters(_bubbleGrid)
                _bubbleGrid.LeftMm = Math.Max(leftMargin,
                                              Math.Min(210.0R - width - rightMargin,
                                                       Value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Top (mm)")>
        Public Property TopMm As Double
            Get
                Return _bubbleGrid.TopMm
            End Get
            Set
                ' Same clamp on the vertical axis, using a bottom bound of 297. For example,
                ' margins of 4 and a height of 100 allow 4 to 193, so 250 becomes 193.
                Dim topMargin As Double = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(_bubbleGrid)
                Dim bottomMargin As Double = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(_bubbleGrid)
                Dim height As Double = OMRPageSurface.GetBubbleGridHeightMillimeters(_bubbleGrid)
                _bubbleGrid.TopMm = Math.Max(topMargin,
                                             Math.Min(297.0R - height - bottomMargin,
                                                      Value))
            End Set
        End Property

        <Category("Geometry")>
        <DisplayName("Visual Width (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property CalculatedWidthMm As Double
            Get
                ' The full horizontal footprint is the matrix width plus both visual margins, the
                ' same three quantities that bound LeftMm. For example, 50 + 3 + 3 gives 56.
                Return OMRPageSurface.GetBubbleGridWidthMillimeters(_bubbleGrid) +
                       OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(_bubbleGrid) +
                       OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(_bubbleGrid)
            End Get
        End Property

        <Category("Geometry")>
        <DisplayName("Visual Height (mm)")>
        <[ReadOnly](True)>
        Public ReadOnly Property CalculatedHeightMm As Double
            Get
                ' The full vertical footprint is the matrix height plus the top and bottom visual
                ' margins, the same terms used when TopMm is clamped.
                Return OMRPageSurface.GetBubbleGridHeightMillimeters(_bubbleGrid) +
                       OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(_bubbleGrid) +
                       OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(_bubbleGrid)
            End Get
        End Property

        <Category("Grid")>
        <DisplayName("Rows")>
        Public Property RowCount As Integer
            Get
                Return _bubbleGrid.RowCount
            End Get
            Set
                ' The count is limited to 1 through GetMaximumRows(). Math.Max is applied last, so
                ' at least one row is kept even if that maximum is below 1. KeepInsidePage then
                ' runs, so a grid that grows is fitted back within the page.
                _bubbleGrid.RowCount = Math.Max(1, Math.Min(GetMaximumRows(), Value))
                KeepInsidePage()
            End Set
        End Property

        <Category("Grid")>
        <DisplayName("Score Per Question")>
        <Description("Points awarded for one correctly answered row in this Bubble Grid. Does not require a Question Bank entry.")>
        <TypeConverter(GetType(OMRLIST_BubbleQuestionScoreConverter))>
        Public Property ScorePerQuestion As Decimal
            Get
                Return _bubbleGrid.ScorePerQuestion
            End Get
            Set
                ' The score is limited to 0 through 1000, so -2 becomes 0 and 2500 becomes 1000.
                ' No page re-fit follows, because the score does not change the layout size.
                _bubbleGrid.ScorePerQuestion = Math.Max(0D, Math.Min(1000D, Value))
            End Set
        End Property

        <Category("Grid")>
        <DisplayName("Columns")>
        Public Property ColumnCount As Integer
            Get
                Return _bubbleGrid.ColumnCount
            End Get
            Set
                ' Same clamp as RowCount, from 1 to GetMaximumColumns(), followed by a re-fit to
                ' the page.
                _bubbleGrid.ColumnCount = Math.Max(1, Math.Min(GetMaximumColumns(), Value))
                KeepInsidePage()
            End Set
        End Property

        <Category("Grid")>
        <DisplayName("Flow Direction")>
        <TypeConverter(GetType(OMRLIST_BubbleFlowDirectionConverter))>
        Public Property FlowDirection As OMRBubbleFlowDirection
            Get
                ' The direction setters here write the value straight through and, unlike the
                ' count and label setters, do no clamping or re-fit.
                Return _bubbleGrid.FlowDirection
            End Get
            Set
                _bubbleGrid.FlowDirection = Value
            End Set
        End Property

        <Category("Grid")>
        <DisplayName("Horizontal Direction")>
        <TypeConverter(GetType(OMRLIST_BubbleHorizontalDirectionConverter))>
        Public Property HorizontalDirection As OMRBubbleHorizontalDirection
            Get
                Return _bubbleGrid.HorizontalDirection
            End Get
            Set
                _bubbleGrid.HorizontalDirection = Value
            End Set
        End Property

        <Category("Grid")>
        <DisplayName("Vertical Direction")>
        <TypeConverter(GetType(OMRLIST_BubbleVerticalDirectionConverter))>
        Public Property VerticalDirection As OMRBubbleVerticalDirection
            Get
                Return _bubbleGrid.VerticalDirection
            End Get
            Set
                _bubbleGrid.VerticalDirection = Value
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Numbering Mode")>
        <TypeConverter(GetType(OMRLIST_BubbleNumberingModeConverter))>
        Public Property NumberingMode As OMRBubbleNumberingMode
            Get
                Return _bubbleGrid.NumberingMode
            End Get
            Set
                ' Numbering mode and type are stored as given, and neither setter calls
                ' KeepInsidePage.
                _bubbleGrid.NumberingMode = Value
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Numbering Type")>
        <TypeConverter(GetType(OMRLIST_BubbleNumberingTypeConverter))>
        Public Property NumberingType As OMRBubbleNumberingType
            Get
                Return _bubbleGrid.NumberingType
            End Get
            Set
                _bubbleGrid.NumberingType = Value
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Start Number")>
        Public Property StartNumber As Integer
            Get
                Return _bubbleGrid.StartNumber
            End Get
            Set
                ' The start number is limited to between -999999 and 999999. Nothing is re-fitted
                ' afterwards.
                _bubbleGrid.StartNumber = Math.Max(-999999, Math.Min(999999, Value))
            End Set
        End Property

        <Category("Bubble Labels")>
        <DisplayName("Custom Sequence")>
        Public Property CustomSequence As String
            Get
                Return _bubbleGrid.CustomSequence
            End Get
            Set
                ' Nothing is stored as an empty string, so the model's custom sequence is never
                ' Nothing after an edit through the grid.
                _bubbleGrid.CustomSequence = If(Value, String.Empty)
            End Set
        End Property

        <Category("Row Labels")>
        <DisplayName("Show Row Labels")>
        <Description("Shows or hides the independent row labels outside the Bubble matrix.")>
        Public Property ShowRowLabels As Boolean
            Get
                Return _bubbleGrid.ShowRowLabels
            End Get
            Set
                ' Each row-label setter writes its value before calling KeepInsidePage, so any
                ' re-fit works with the new label settings.
                _bubbleGrid.ShowRowLabels = Value
                KeepInsidePage()
            End Set
        End Property

        <Category("Row Labels")>
        <DisplayName("Numbering Type")>
        <TypeConverter(GetType(OMRLIST_BubbleNumberingTypeConverter))>
        Public Property RowLabelNumberingType As OMRBubbleNumberingType
            Get
                Return _bubbleGrid.RowLabelNumberingType
            End Get
            Set
                _bubbleGrid.RowLabelNumberingType = Value
                KeepInsidePage()
            End Set
        End Property

        <Category("Row Labels")>
        <DisplayName("Start Value")>
        <Description("For A-Z/a-z, 1 means A/a. For digit types, use the first desired digit.")>
        Public Property RowLabelStartValue As Integer
            Get
                Return _bubbleGrid.RowLabelStartValue
            End Get
            Set
                ' Limited to between -999999 and 999999, the same range as StartNumber, before the
                ' re-fit.
                _bubbleGrid.RowLabelStartValue = Math.Max(-999999, Math.Min(999999, Value))
                KeepInsidePage()
            End Set
        End Property

        <Category("Row Labels")>
        <DisplayName("Custom Sequence")>
        <Description("Used when Numbering Type is Custom. Separate values with commas, semicolons, or |.")>
        Public Property RowLabelCustomSequence As String
            Get
                Return _bubbleGrid.RowLabelCustomSequence
            End Get
            Set
                ' Nothing becomes an empty string before storing, and the grid is then re-fitted
                ' to the page.
                _bubbleGrid.RowLabelCustomSequence = If(Value, String.Empty)
                KeepInsidePage()
            End Set
        End Property

        <Category("Row Labels")>
        <DisplayName("Position")>
        <TypeConverter(GetType(OMRLIST_BubbleRowLabelPositionConverter))>
        Public Property RowLabelPosition As OMRBubbleRowLabelPosition
            Get
                Return _bubbleGrid.RowLabelPosition
            End Get
            Set
                _bubbleGrid.RowLabelPosition = Value
                KeepInsidePage()
            End Set
        End Property

        <Category("Row Labels")>
        <DisplayName("Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property RowLabelColor As Color
            Get
                ' The colour is stored as a packed ARGB integer. The getter rebuilds it with
                ' Color.FromArgb, so a named colour set here comes back as an unnamed colour with
                ' the same components.
                Return Color.FromArgb(_bubbleGrid.RowLabelColorArgb)
            End Get
            Set
                _bubbleGrid.RowLabelColorArgb = Value.ToArgb()
            End Set
        End Property

        <Category("Column Labels")>
        <DisplayName("Show Column Labels")>
        <Description("Shows or hides the independent column labels outside the Bubble matrix.")>
        Public Property ShowColumnLabels As Boolean
            Get
                Return _bubbleGrid.ShowColumnLabels
            End Get
            Set
                ' Column-label setters follow the same write-then-KeepInsidePage order as the
                ' row-label setters.
                _bubbleGrid.ShowColumnLabels = Value
                KeepInsidePage()
            End Set
        End Property

        <Category("Column Labels")>
        <DisplayName("Numbering Type")>
        <TypeConverter(GetType(OMRLIST_BubbleNumberingTypeConverter))>
        Public Property ColumnLabelNumberingType As OMRBubbleNumberingType
            Get
                Return _bubbleGrid.ColumnLabelNumberingType
            End Get
            Set
                _bubbleGrid.ColumnLabelNumberingType = Value
                KeepInsidePage()
            End Set
        End Property

        <Category("Column Labels")>
        <DisplayName("Start Value")>
        <Description("For A-Z/a-z, 1 means A/a. For digit types, use the first desired digit.")>
        Public Property ColumnLabelStartValue As Integer
            Get
                Return _bubbleGrid.ColumnLabelStartValue
            End Get
            Set
                ' Same ±999999 limit as the row-label start value, followed by a re-fit.
                _bubbleGrid.ColumnLabelStartValue = Math.Max(-999999, Math.Min(999999, Value))
                KeepInsidePage()
            End Set
        End Property

        <Category("Column Labels")>
        <DisplayName("Custom Sequence")>
        <Description("Used when Numbering Type is Custom. Separate values with commas, semicolons, or |.")>
        Public Property ColumnLabelCustomSequence As String
            Get
                Return _bubbleGrid.ColumnLabelCustomSequence
            End Get
            Set
                ' Nothing becomes an empty string, as with the row-label sequence, and the grid is
                ' then re-fitted.
                _bubbleGrid.ColumnLabelCustomSequence = If(Value, String.Empty)
                KeepInsidePage()
            End Set
        End Property

        <Category("Column Labels")>
        <DisplayName("Position")>
        <TypeConverter(GetType(OMRLIST_BubbleColumnLabelPositionConverter))>
        Public Property ColumnLabelPosition As OMRBubbleColumnLabelPosition
            Get
                Return _bubbleGrid.ColumnLabelPosition
            End Get
            Set
                _bubbleGrid.ColumnLabelPosition = Value
                KeepInsidePage()
            End Set
        End Property

        <Category("Column Labels")>
        <DisplayName("Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property ColumnLabelColor As Color
            Get
                ' The colour round-trips through its ARGB integer in the same way as the row-label
                ' colour.
                Return Color.FromArgb(_bubbleGrid.ColumnLabelColorArgb)
            End Get
            Set
                _bubbleGrid.ColumnLabelColorArgb = Value.ToArgb()
            End Set
        End Property

        <Category("Bubble")>
        <DisplayName("Bubble Shape")>
        Public Property BubbleShape As OMRBubbleShape
            Get
                Return _bubbleGrid.BubbleShape
            End Get
            Set
                ' The shape is written straight through, with no clamping or re-fit.
                _bubbleGrid.BubbleShape = Value
            End Set
        End Property

        <Category("Bubble")>
        <DisplayName("Diameter (mm)")>
        Public Property BubbleDiameterMm As Double
            Get
                Return _bubbleGrid.BubbleDiameterMm
            End Get
            Set
                ' The diameter is limited to 1 through 12 mm, and each centre spacing is then
                ' raised to at least the new diameter. For example, a diameter of 8 with a
                ' horizontal spacing of 6 leaves the spacing at 8, and an input of 15 is stored as
                ' 12.
                _bubbleGrid.BubbleDiameterMm = Math.Max(1.0R, Math.Min(12.0R, Value))
                _bubbleGrid.HorizontalCenterSpacingMm =
                    Math.Max(_bubbleGrid.HorizontalCenterSpacingMm, _bubbleGrid.BubbleDiameterMm)
                _bubbleGrid.VerticalCenterSpacingMm =
                    Math.Max(_bubbleGrid.VerticalCenterSpacingMm, _bubbleGrid.BubbleDiameterMm)
                ' Counts are limited first and position second, so KeepInsidePage works with the
                ' row and column counts that result from the new spacing.
                ClampCountsToPage()
                KeepInsidePage()
            End Set
        End Property

        <Category("Bubble")>
        <DisplayName("Horizontal Spacing (mm)")>
        Public Property HorizontalCenterSpacingMm As Double
            Get
                Return _bubbleGrid.HorizontalCenterSpacingMm
            End Get
            Set
                ' The spacing is limited to between the current diameter and 30 mm. With a
                ' diameter of 5, an input of 0.5 becomes 5 and 40 becomes 30. Since the diameter
                ' is at most 12, the lower bound always stays below 30.
                _bubbleGrid.HorizontalCenterSpacingMm =
                    Math.Max(_bubbleGrid.BubbleDiameterMm, Math.Min(30.0R, Value))
                ClampCountsToPage()
                KeepInsidePage()
            End Set
        End Property

        <Category("Bubble")>
        <DisplayName("Vertical Spacing (mm)")>
        Public Property VerticalCenterSpacingMm As Double
            Get
                Return _bubbleGrid.VerticalCenterSpacingMm
            End Get
            Set
                ' Same limit as horizontal spacing, from the diameter up to 30 mm, followed by the
                ' same count-then-position re-fit.
                _bubbleGrid.VerticalCenterSpacingMm =
                    Math.Max(_bubbleGrid.BubbleDiameterMm, Math.Min(30.0R, Value))
                ClampCountsToPage()
                KeepInsidePage()
            End Set
        End Property

        <Category("Bubble")>
        <DisplayName("Border Color")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property BorderColor As Color
            Get
                Return Color.FromArgb(_bubbleGrid.BorderColorArgb)
            End Get
            Set
                ' Stored as a packed ARGB integer. Only the colour changes, so no page re-fit
                ' follows.
                _bubbleGrid.BorderColorArgb = Value.ToArgb()
            End Set
        End Property

    End Class
End Class
