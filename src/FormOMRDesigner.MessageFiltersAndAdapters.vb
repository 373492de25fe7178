Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class FormOMRDesigner
    Inherits Form

    Private _omrDockableToolBar As OMRDockableToolBar
    Private _omrCursorButton As OMRDockableToolButton
    Private _omrObjectMultiSelectButton As OMRDockableToolButton
    Private _omrAnswerSheetSmartFieldsButton As OMRDockableToolButton
    Private _omrObjectMultiSelectModeEnabled As Boolean
    Private _omrPanButton As OMRDockableToolButton
    Private _omrPanModeEnabled As Boolean
    Private _omrPanPointerClosed As Boolean
    Private _omrPanHandStateHooked As Boolean
    Private _omrFocusButton As OMRDockableToolButton
    Private _omrFocusModeEnabled As Boolean
    Private _omrMoveButton As OMRDockableToolButton
    Private _omrMoveModeEnabled As Boolean
    Private _omrBubbleSelectionButton As OMRDockableToolButton
    Private _omrBubblePinkFillButton As OMRDockableToolButton
    Private _omrBubbleSelectionModeEnabled As Boolean
    Private _omrBubbleSelectionCursorDataUri As String
    Private _omrBubbleSelectionWebView As WebView2
    Private _omrBubbleSelectionWebMessageHandlerInstalled As Boolean
    Private _omrResizeButton As OMRDockableToolButton
    Private _omrResizeModeEnabled As Boolean
    Private _omrRulerButton As OMRDockableToolButton


    ''' <summary>
    ''' Matches on the type's full name rather than with TypeOf. The base-type walk means a class
    ''' derived from WebView2 also matches. The search is depth-first and checks the root before its
    ''' children, so the first WebView2 in control order wins. A Nothing root, or a tree with no
    ''' WebView2, returns Nothing.
    ''' </summary>
    Private Shared Function FindOMRWebViewControl(rootControl As Control) As Control

        If rootControl Is Nothing Then
            Return Nothing
        End If

        Dim typeCursor As Type = rootControl.GetType()
        Do While typeCursor IsNot Nothing

            If String.Equals(typeCursor.FullName, "Microsoft.Web.WebView2.WinForms.WebView2", StringComparison.Ordinal) Then
                Return rootControl
            End If

            typeCursor = typeCursor.BaseType
        Loop

        For Each child As Control In rootControl.Controls
            Dim foundControl As Control = FindOMRWebViewControl(child)

            If foundControl IsNot Nothing Then
                Return foundControl
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Image.FromStream needs its stream open for as long as the image lives, so the decoded image
    ''' is copied into a new Bitmap and the stream can be disposed here. Text that is not valid
    ''' Base64 raises FormatException, and bytes that are not an image raise ArgumentException; both
    ''' give Nothing, and any other exception still reaches the caller.
    ''' </summary>
    Private Shared Function LoadEmbeddedDockablePng(encodedPng As String) As Image
        If String.IsNullOrWhiteSpace(encodedPng) Then Return Nothing
        Try
            Dim imageBytes As Byte() = Convert.FromBase64String(encodedPng)
            Using pngStream As New MemoryStream(imageBytes)
                Using sourceImage As Image = Image.FromStream(pngStream)
                    Return New Bitmap(sourceImage)
                End Using
            End Using
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    Private Shared Function LoadDockableToolImage(imagePath As String) As Image
        ' A blank path or a missing file returns Nothing without throwing. IOException and
        ' ArgumentException during the read also give Nothing.
        If String.IsNullOrWhiteSpace(imagePath) OrElse Not File.Exists(imagePath) Then
            Return Nothing
        End If

        Try
            ' FileShare.ReadWrite lets the icon be read even while another process holds it open
            ' for writing. The Bitmap copy releases the file handle once this method returns.
            Using imageStream As New FileStream(imagePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sourceImage As Image = Image.FromStream(imageStream)
                    Return New Bitmap(sourceImage)
                End Using
            End Using
        Catch ex As IOException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks under AppContext.BaseDirectory first, then Application.StartupPath. When neither file
    ''' exists it still returns the BaseDirectory path, so callers must check the file exists before
    ''' using it. A blank name returns an empty string.
    ''' </summary>
    Private Shared Function ResolveDockableToolIconPath(fileName As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then
            Return String.Empty
        End If

        Dim baseDirectoryIconPath As String = Path.Combine(AppContext.BaseDirectory, "Icons", fileName)
        If File.Exists(baseDirectoryIconPath) Then
            Return baseDirectoryIconPath
        End If

        Dim applicationStartupPathIconPath As String = Path.Combine(Application.StartupPath, "Icons", fileName)
        If File.Exists(applicationStartupPathIconPath) Then
            Return applicationStartupPathIconPath
        End If

        Return baseDirectoryIconPath
    End Function

    ''' <summary>
    ''' Builds a PNG data URI for the bubble-selection cursor from magicselectiontool.png. A
    ''' successful result is cached in _omrBubbleSelectionCursorDataUri. A missing or unreadable
    ''' icon returns an empty string and is not cached, so every later call retries the file.
    ''' </summary>
    Private Function GetOMRBubbleSelectionCursorDataUri() As String
        If Not String.IsNullOrWhiteSpace(_omrBubbleSelectionCursorDataUri) Then
            Return _omrBubbleSelectionCursorDataUri
        End If

        Dim sourceIcon As Image = LoadDockableToolImage(ResolveDockableToolIconPath("magicselectiontool.png"))
        If sourceIcon Is Nothing Then
            Return String.Empty
        End If

        Try
            Using cursorBitmap As New Bitmap(48, 48, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                Using cursorGraphics As Graphics = Graphics.FromImage(cursorBitmap)
                    cursorGraphics.Clear(Color.Transparent)
                    cursorGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
                    cursorGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    cursorGraphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                    cursorGraphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality

                    ' The icon is scaled to fit a 48x48 canvas without distortion, using the
                    ' smaller of the two axis ratios. For a 96x64 icon the ratios are 0.5 and
                    ' 0.75, so 0.5 wins; it is drawn at 48x32 from (0, 8), centred vertically.
                    ' Math.Max(1, ...) prevents a zero divisor here and a zero-sized rectangle
                    ' below.
                    Dim scale As Double = 48.0R / Math.Max(1, sourceIcon.Width)
                    Dim verticalScale As Double = 48.0R / Math.Max(1, sourceIcon.Height)
                    scale = Math.Min(scale, verticalScale)

                    Dim drawWidth As Integer = Math.Max(1, CInt(Math.Round(sourceIcon.Width * scale)))
                    Dim drawHeight As Integer = Math.Max(1, CInt(Math.Round(sourceIcon.Height * scale)))
                    Dim destinationRectangle As New Rectangle((48 - drawWidth) \ 2, (48 - drawHeight) \ 2, drawWidth, drawHeight)

                    cursorGraphics.DrawImage(sourceIcon, destinationRectangle, 0, 0, sourceIcon.Width, sourceIcon.Height, GraphicsUnit.Pixel)
                End Using

                Using encodedStream As New MemoryStream()
                    cursorBitmap.Save(encodedStream, System.Drawing.Imaging.ImageFormat.Png)
                    _omrBubbleSelectionCursorDataUri = "data:image/png;base64," & Convert.ToBase64String(encodedStream.ToArray())
                    Return _omrBubbleSelectionCursorDataUri
                End Using
            End Using
        Finally
            ' LoadDockableToolImage returns a fresh Bitmap owned by this method, so it is disposed
            ' even when drawing or encoding throws.
            sourceIcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Wraps a value as a JavaScript single-quoted string literal. Nothing is treated as an empty
    ''' string and yields ''.
    ''' </summary>
    Private Shared Function JavaScriptSingleQuotedString(value As String) As String
        Dim safeValue As String = If(value, String.Empty)
        ' Backslashes must be escaped first. Otherwise the backslashes added for quotes and line
        ' breaks would be doubled again. For example, a'b becomes 'a\'b', and C:\x becomes
        ' 'C:\\x'. Only backslash, single quote, CR and LF are rewritten; every other character
        ' passes through unchanged.
        safeValue = safeValue.Replace("\", "\\").Replace("'", "\'").Replace(ControlChars.Cr, "\r").Replace(ControlChars.Lf, "\n")
        Return "'" & safeValue & "'"
    End Function

    ''' <summary>
    ''' On close, every tool mode flag is cleared and the designer's move, resize, pan and focus
    ''' tools are switched off. Designer and button event handlers are then detached so neither can
    ''' call back into a closing form. RemoveHandler on a delegate that was never added does
    ''' nothing, so the unconditional removals are harmless when setup did not run.
    ''' </summary>
    Private Sub FormOMRDesigner_SaveDockableToolBarState(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        _omrMoveModeEnabled = False
        _omrBubbleSelectionModeEnabled = False
        _omrResizeModeEnabled = False
        _omrPanModeEnabled = False
        _omrPanPointerClosed = False
        _omrFocusModeEnabled = False
        _omrObjectMultiSelectModeEnabled = False

        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False
            UserControlomrPageDesigner1.SetViewportScenePanMode(False)
            UserControlomrPageDesigner1.SetViewportFocusMode(False)

            ' The pan hand-state handler is tracked by its own flag. Clearing the flag keeps a
            ' second pass through this handler from trying to detach it again.
            If _omrPanHandStateHooked Then
                RemoveHandler UserControlomrPageDesigner1.ViewportScenePanHandStateChanged, AddressOf OMRPageDesigner_ViewportScenePanHandStateChanged
                _omrPanHandStateHooked = False
            End If

            RemoveHandler UserControlomrPageDesigner1.RuntimeMoveAxisChanged, AddressOf OMRPageDesigner_RuntimeMoveAxisChanged
            RemoveHandler UserControlomrPageDesigner1.RuntimeResizeAxisChanged, AddressOf OMRPageDesigner_RuntimeResizeAxisChanged
            RemoveHandler UserControlomrPageDesigner1.RuntimeDocumentNavigationCompleted, AddressOf OMRPageDesigner_RuntimeDocumentNavigationCompleted
            RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerObjectSelected, AddressOf OMRPageDesigner_RuntimeObjectSelected
            RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerSelectionCleared, AddressOf OMRPageDesigner_RuntimeSelectionCleared
            RemoveHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMRPageDesigner_WebViewReady
        End If

        If _omrDockableToolBar IsNot Nothing Then
            _omrDockableToolBar.SaveState()
        End If

        If _omrCursorButton IsNot Nothing Then
            RemoveHandler _omrCursorButton.Click, AddressOf OMRCursorButton_Click
        End If

        If _omrObjectMultiSelectButton IsNot Nothing Then
            RemoveHandler _omrObjectMultiSelectButton.Click, AddressOf OMRObjectMultiSelectButton_Click
        End If

        If _omrAnswerSheetSmartFieldsButton IsNot Nothing Then
            RemoveHandler _omrAnswerSheetSmartFieldsButton.Click, AddressOf OMRAnswerSheetSmartFieldsButton_Click
        End If

        If _omrPanButton IsNot Nothing Then
            RemoveHandler _omrPanButton.Click, AddressOf OMRPanButton_Click
        End If

        If _omrFocusButton IsNot Nothing Then
            RemoveHandler _omrFocusButton.Click, AddressOf OMRFocusButton_Click
        End If

        If _omrMoveButton IsNot Nothing Then
            RemoveHandler _omrMoveButton.Click, AddressOf OMRMoveButton_Click
        End If

        If _omrBubbleSelectionButton IsNot Nothing Then
            RemoveHandler _omrBubbleSelectionButton.Click, AddressOf OMRBubbleSelectionButton_Click
        End If

        If _omrBubblePinkFillButton IsNot Nothing Then
            RemoveHandler _omrBubblePinkFillButton.Click, AddressOf OMRBubblePinkFillButton_Click
        End If

        ' CoreWebView2 can only be touched while the WebView2 is alive and initialised, so each of
        ' these conditions is needed before detaching.
        If _omrBubbleSelectionWebMessageHandlerInstalled AndAlso _omrBubbleSelectionWebView IsNot Nothing AndAlso Not _omrBubbleSelectionWebView.IsDisposed AndAlso _omrBubbleSelectionWebView.CoreWebView2 IsNot Nothing Then
            RemoveHandler _omrBubbleSelectionWebView.CoreWebView2.WebMessageReceived, AddressOf OMRBubbleSelection_WebMessageReceived
        End If

        ' The flag and the WebView2 reference are cleared even when detaching was skipped, so no
        ' stale control is kept after close.
        _omrBubbleSelectionWebMessageHandlerInstalled = False
        _omrBubbleSelectionWebView = Nothing

        If _omrResizeButton IsNot Nothing Then
            RemoveHandler _omrResizeButton.Click, AddressOf OMRResizeButton_Click
        End If

        If _omrRulerButton IsNot Nothing Then
            RemoveHandler _omrRulerButton.Click, AddressOf OMRRulerButton_Click
        End If
    End Sub

    ''' <summary>
    ''' Application-wide message filter that asks _shouldCollapse about each mouse button press and,
    ''' when it agrees, runs _queueCollapse. Either delegate may be Nothing, and then nothing
    ''' happens.
    ''' </summary>
    Private NotInheritable Class OMRBlenderSidePanelOutsideClickMessageFilter
        Implements IMessageFilter

        Private ReadOnly _shouldCollapse As Func(Of Message, Boolean)
        Private ReadOnly _queueCollapse As Action

        Public Sub New(shouldCollapse As Func(Of Message, Boolean), queueCollapse As Action)
            _shouldCollapse = shouldCollapse
            _queueCollapse = queueCollapse
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Select Case m.Msg
                ' These are the Win32 button-down messages: left (0x201), right (0x204), middle
                ' (0x207) and X button (0x20B). Button-up and move messages never trigger a
                ' collapse.
                Case &H201, &H204, &H207, &H20B
                    If _shouldCollapse IsNot Nothing AndAlso _shouldCollapse(m) Then
                        If _queueCollapse IsNot Nothing Then _queueCollapse()
                    End If
            End Select

            ' Always returns False, so the click still reaches its target control. The filter only
            ' observes clicks and queues the collapse; it never consumes them.
            Return False
        End Function
    End Class

    Private NotInheritable Class BubbleHighlighterMouseMessageFilter
        Implements IMessageFilter

        Private Const WmLeftButtonUp As Integer = &H202

        Private ReadOnly _owner As FormOMRDesigner

        Public Sub New(owner As FormOMRDesigner)
            _owner = owner
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' Reacts only to left-button release (WM_LBUTTONUP). It stops doing anything once the
            ' owner form is disposed, so it cannot call into a dead form if it is still
            ' registered.
            If m.Msg <> WmLeftButtonUp OrElse _owner Is Nothing OrElse _owner.IsDisposed Then Return False

            _owner.TryActivateBubbleHighlighterFromMouseMessage(m.HWnd)
            ' Returning False passes the message on unchanged.
            Return False
        End Function
    End Class

#Region "Bubble Highlighter property adapter"

    ''' <summary>
    ''' Property-grid view over an OMRShapeLayoutItem that treats the shape as a round marker given
    ''' by centre and diameter. Writes go straight to the shape; no commit is queued here.
    ''' </summary>
    Private NotInheritable Class BubbleHighlightPropertyAdapter

        Private Const MinimumDiameterMm As Double = 0.8
        Private Const MaximumDiameterMm As Double = 30.0R
        Private ReadOnly _shape As OMRShapeLayoutItem

        Public Sub New(shape As OMRShapeLayoutItem)
            If shape Is Nothing Then Throw New ArgumentNullException(OMRLIST_TypeShape)
            _shape = shape
        End Sub

        <Category("Object")>
        <DisplayName("Name")>
        <Description("User-visible marker name shown in Layers.")>
        Public Property Name As String
            Get
                Return _shape.Name
            End Get
            Set(value As String)
                Dim cleanName = If(value, String.Empty).Trim()
                ' A blank or whitespace-only name is ignored and the old name is kept.
                If cleanName.Length > 0 Then _shape.Name = cleanName
            End Set
        End Property

        <Category("Object")>
        <DisplayName("Visible")>
        <Description("Shows or hides this marker on the sheet and in PDF output.")>
        Public Property Visible As Boolean
            Get
                Return _shape.IsVisible
            End Get
            Set(value As Boolean)
                _shape.IsVisible = value
            End Set
        End Property

        <Category("Object")>
        <DisplayName("Locked")>
        <Description("Prevents normal direct editing of this marker.")>
        Public Property Locked As Boolean
            Get
                Return _shape.IsLocked
            End Get
            Set(value As Boolean)
                _shape.IsLocked = value
            End Set
        End Property

        <Category("Object")>
        <DisplayName("Z Index")>
        <Description("Controls the persistent layer order.")>
        Public Property ZIndex As Integer
            Get
                Return _shape.ZIndex
            End Get
            Set(value As Integer)
                _shape.ZIndex = value
            End Set
        End Property

        <Category("Position")>
        <DisplayName("Center X (mm)")>
        <Description("Horizontal center selected by the user, in millimeters.")>
        Public Property CenterXmm As Double
            Get
                ' The getter rounds to 3 decimals but the setter stores the exact value. A setter
                ' result may therefore differ from the next getter result in the fourth decimal
                ' place.
                Return Math.Round(_shape.LeftMm + (_shape.WidthMm / 2.0R), 3)
            End Get
            Set(value As Double)
                ' Uses the current WidthMm, so the width must already be correct before the centre
                ' is set.
                _shape.LeftMm = value - (_shape.WidthMm / 2.0R)
            End Set
        End Property

        <Category("Position")>
        <DisplayName("Center Y (mm)")>
        <Description("Vertical center selected by the user, in millimeters.")>
        Public Property CenterYmm As Double
            Get
                Return Math.Round(_shape.TopMm + (_shape.HeightMm / 2.0R), 3)
            End Get
            Set(value As Double)
                _shape.TopMm = value - (_shape.HeightMm / 2.0R)
            End Set
        End Property

        <Category("Marker")>
        <DisplayName("Diameter (mm)")>
        <Description("Physical marker diameter. The mouse wheel changes this value while drawing.")>
        Public Property DiameterMm As Double
            Get
                ' A non-square shape reports its larger side as the diameter. Setting any diameter
                ' makes the shape square.
                Return Math.Round(Math.Max(_shape.WidthMm, _shape.HeightMm), 3)
            End Get
            Set(value As Double)
                ' The centre is read before width and height change, because CenterXmm and
                ' CenterYmm are derived from the current size. Resizing therefore keeps the marker
                ' centred. With LeftMm 10 and WidthMm 4 the centre is 12; setting 6 gives LeftMm
                ' 9.
                Dim centerX = CenterXmm
                Dim centerY = CenterYmm
                ' Clamped to 0.8..30 mm, so 0 becomes 0.8 and 50 becomes 30. The value is never
                ' rejected.
                Dim safeDiameter = Math.Max(MinimumDiameterMm, Math.Min(MaximumDiameterMm, value))
                _shape.WidthMm = safeDiameter
                _shape.HeightMm = safeDiameter
                _shape.LeftMm = centerX - (safeDiameter / 2.0R)
                _shape.TopMm = centerY - (safeDiameter / 2.0R)
                ' A corner radius of half the side makes the square bounds draw as a circle.
                _shape.CornerRadiusMm = safeDiameter / 2.0R
            End Set
        End Property

        <Category("Marker")>
        <DisplayName("Fill Color")>
        <Description("Fill color of the pink marker.")>
        Public Property FillColor As Color
            Get
                Return Color.FromArgb(_shape.FillColorArgb)
            End Get
            Set(value As Color)
                ' Choosing a fill colour also switches fill on, so the colour is visible right
                ' away.
                _shape.FillEnabled = True
                _shape.FillColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Marker")>
        <DisplayName("Border Color")>
        <Description("Outline color of the marker.")>
        Public Property BorderColor As Color
            Get
                Return Color.FromArgb(_shape.BorderColorArgb)
            End Get
            Set(value As Color)
                _shape.BorderColorArgb = value.ToArgb()
            End Set
        End Property

        <Category("Marker")>
        <DisplayName("Border Width (mm)")>
        <Description("Physical marker outline thickness.")>
        Public Property BorderWidthMm As Double
            Get
                Return _shape.BorderWidthMm
            End Get
            Set(value As Double)
                ' Negative widths become 0.
                _shape.BorderWidthMm = Math.Max(0.0R, value)
            End Set
        End Property

        <Category("Marker")>
        <DisplayName("Opacity (%)")>
        <Description("Marker opacity from 0 to 100 percent.")>
        Public Property Opacity As Integer
            Get
                Return _shape.Opacity
            End Get
            Set(value As Integer)
                ' Clamped to 0..100, so -5 becomes 0 and 150 becomes 100.
                _shape.Opacity = Math.Max(0, Math.Min(100, value))
            End Set
        End Property

    End Class

#End Region

#Region "Hierarchy object adapters"

    ''' <summary>
    ''' Property-grid view of the page. Only Name and BackgroundColor are editable, and each real
    ''' change queues a named hierarchy commit.
    ''' </summary>
    Private NotInheritable Class OMRHIER_PagePropertyAdapter

        Private ReadOnly _owner As FormOMRDesigner
        Private ReadOnly _page As OMRPageLayoutItem
        Private ReadOnly _surface As OMRPageSurface

        Public Sub New(owner As FormOMRDesigner, pageItem As OMRPageLayoutItem, surface As OMRPageSurface)
            _owner = owner
            _page = pageItem
            _surface = surface
        End Sub

        <Category("General")>
        <DisplayName("Name")>
        <Description("User-visible Page name shown in Layers.")>
        Public Property Name As String
            Get
                Return _page.Name
            End Get
            Set(value As String)
                Dim cleanName = If(value, String.Empty).Trim()
                ' A blank or unchanged name returns early so no commit is queued for a no-op edit.
                If cleanName.Length = 0 OrElse String.Equals(cleanName, _page.Name, StringComparison.Ordinal) Then Return

                _page.Name = cleanName
                _owner.OMRHIER_QueueHierarchyPropertyCommit("Rename Page")
            End Set
        End Property

        <Category("General")>
        <DisplayName("ID")>
        <Description("Permanent technical Page identifier.")>
        <[ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _page.Id
            End Get
        End Property

        <Category("General")>
        <DisplayName("Serial Number")>
        <Description("Stable positive 64-bit numeric Page serial intended for a UNIQUE database column.")>
        <[ReadOnly](True)>
        Public ReadOnly Property SerialNumber As Long
            Get
                Return _page.SerialNumber
            End Get
        End Property

        <Category("Appearance")>
        <DisplayName("Design Background Color")>
        <Description("Designer and thumbnail background color only. It is not printed into the PDF/physical sheet background.")>
        <TypeConverter(GetType(OMRLIST_HexColorConverter))>
        Public Property BackgroundColor As Color
            Get
                Return Color.FromArgb(_page.BackgroundColorArgb)
            End Get
            Set(value As Color)
                ' An unchanged colour returns early so the property grid does not queue an empty
                ' commit.
                If value.ToArgb() = _page.BackgroundColorArgb Then Return

                _page.BackgroundColorArgb = value.ToArgb()
                _owner.OMRHIER_QueueHierarchyPropertyCommit("Change Page design background color")
            End Set
        End Property

        <Category("Page")>
        <DisplayName("Page Type")>
        <Description("Every OMR design uses one mandatory full A4 page.")>
        <[ReadOnly](True)>
        Public ReadOnly Property PageType As String
            Get
                Return "Full A4"
            End Get
        End Property

        <Category("Page")>
        <DisplayName("Paper Size")>
        <Description("Fixed physical paper standard used by the OMR coordinate system.")>
        <[ReadOnly](True)>
        Public ReadOnly Property PaperSize As String
            Get
                Return "A4"
            End Get
        End Property

        <Category("Page")>
        <DisplayName("Orientation")>
        <Description("Fixed page orientation used by the current OMR print geometry.")>
        <[ReadOnly](True)>
        Public ReadOnly Property Orientation As String
            Get
                Return "Portrait"
            End Get
        End Property

        <Category("Printing")>
        <DisplayName("Print Background")>
        <Description("Design Background Color is not printed; the physical paper color remains the print background.")>
        <[ReadOnly](True)>
        Public ReadOnly Property PrintBackground As String
            Get
                Return "Paper color (design color not printed)"
            End Get
        End Property

        <Category("Physical Size")>
        <DisplayName("Width (mm)")>
        <Description("A4 physical width. Read-only to protect OMR geometry.")>
        <[ReadOnly](True)>
        Public ReadOnly Property WidthMm As Double
            Get
                Return _page.WidthMm
            End Get
        End Property

        <Category("Physical Size")>
        <DisplayName("Height (mm)")>
        <Description("A4 physical height. Read-only to protect OMR geometry.")>
        <[ReadOnly](True)>
        Public ReadOnly Property HeightMm As Double
            Get
                Return _page.HeightMm
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Property-grid view of a Layers folder. Each successful edit reselects the folder's hierarchy
    ''' tag and queues a commit with an undo-style label.
    ''' </summary>
    Private NotInheritable Class OMRHIER_FolderPropertyAdapter

        Private ReadOnly _owner As FormOMRDesigner
        Private ReadOnly _folder As OMRDesignGroupLayoutItem
        Private ReadOnly _layout As OMRTemplateLayoutDefinition

        Public Sub New(owner As FormOMRDesigner, folderItem As OMRDesignGroupLayoutItem, layout As OMRTemplateLayoutDefinition)
            _owner = owner
            _folder = folderItem
            _layout = layout
        End Sub

        <Category("General")>
        <DisplayName("Name")>
        <Description("User-visible Folder name shown in Layers.")>
        Public Property Name As String
            Get
                Return _folder.Name
            End Get
            Set(value As String)
                Dim cleanName = If(value, String.Empty).Trim()
                If cleanName.Length = 0 OrElse String.Equals(cleanName, _folder.Name, StringComparison.Ordinal) Then Return

                _folder.Name = cleanName
                ' Raises the layout schema version to at least 28 and never lowers it. A layout
                ' already above 28 keeps its version.
                _layout.SchemaVersion = Math.Max(_layout.SchemaVersion, 28)
                _owner.OMRHIER_SelectedHierarchyTag = FormOMRDesigner.OMRHIER_CreateFolderTag(_folder.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit("Rename Layers folder")
            End Set
        End Property

        <Category("General")>
        <DisplayName("ID")>
        <Description("Permanent technical Folder identifier.")>
        <[ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _folder.Id
            End Get
        End Property

        <Category("General")>
        <DisplayName("Object Type")>
        <Description("Object family accepted by this Folder. The type is fixed when the Folder is created.")>
        <[ReadOnly](True)>
        Public ReadOnly Property ObjectType As String
            Get
                Return _owner.OMRHIER_GetFolderObjectTypeDisplayName(_folder.ObjectTypeKey)
            End Get
        End Property

        <Category("State")>
        <DisplayName("Default Folder")>
        <Description("Automatically receives newly created objects of this Folder type when no compatible Active Folder is selected.")>
        Public Property IsDefaultFolder As Boolean
            Get
                Return _folder.IsDefaultFolder
            End Get
            Set(value As Boolean)
                ' The setter returns early when the value is unchanged or the folder has no
                ' recognised object type. It also stops when SetDefaultFolder reports failure, so
                ' a commit is queued only after the hierarchy has accepted the change.
                If _folder.IsDefaultFolder = value OrElse OMRDesignHierarchy.NormalizeFolderObjectTypeKey(_folder.ObjectTypeKey).Length = 0 Then Return
                If Not OMRDesignHierarchy.SetDefaultFolder(_layout, _folder.Id, value) Then Return

                _owner.OMRHIER_SelectedHierarchyTag = FormOMRDesigner.OMRHIER_CreateFolderTag(_folder.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit(If(value, "Set default Layers folder", "Remove default Layers folder"))
            End Set
        End Property

        <Browsable(False)>
        <Category("Appearance")>
        <DisplayName("Color")>
        <Description("Legacy Folder color retained for backward compatibility. Layers now uses a fixed Folder identity color.")>
        Public Property FolderColor As Color
            Get
                Return FormOMRDesigner.OMRHIER_GetSafeFolderColor(_folder)
            End Get
            Set(value As Color)
                ' An unchanged ARGB value returns early. Otherwise the same schema bump,
                ' reselection and commit as a rename follow.
                If _folder.ColorArgb = value.ToArgb() Then Return

                _folder.ColorArgb = value.ToArgb()
                _layout.SchemaVersion = Math.Max(_layout.SchemaVersion, 28)
                _owner.OMRHIER_SelectedHierarchyTag = FormOMRDesigner.OMRHIER_CreateFolderTag(_folder.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit("Change Layers folder color")
            End Set
        End Property

        <Category("State")>
        <DisplayName("Visible")>
        <Description("Shows or hides the Folder contents while preserving each child object's original visibility state.")>
        Public Property IsVisible As Boolean
            Get
                Return _folder.IsVisible
            End Get
            Set(value As Boolean)
                If _folder.IsVisible = value Then Return
                ' The folder's own flag is not set here; the owner's method applies the state. A
                ' False result stops the commit and the reselection.
                If Not _owner.OMRHIER_ApplyFolderVisibilityState(_folder, value) Then Return

                _owner.OMRHIER_SelectedHierarchyTag = FormOMRDesigner.OMRHIER_CreateFolderTag(_folder.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit(If(value, "Show Layers folder", "Hide Layers folder"))
            End Set
        End Property

        <Category("State")>
        <DisplayName("Locked")>
        <Description("Locks or unlocks the Folder contents while preserving each child object's original lock state.")>
        Public Property IsLocked As Boolean
            Get
                Return _folder.IsLocked
            End Get
            Set(value As Boolean)
                If _folder.IsLocked = value Then Return
                ' As with visibility, the commit and reselection happen only when the owner
                ' reports that the lock state was applied.
                If Not _owner.OMRHIER_ApplyFolderLockState(_folder, value) Then Return

                _owner.OMRHIER_SelectedHierarchyTag = FormOMRDesigner.OMRHIER_CreateFolderTag(_folder.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit(If(value, "Lock Layers folder", "Unlock Layers folder"))
            End Set
        End Property

        <Category("Folder")>
        <DisplayName("Child Count")>
        <Description("Number of persistent objects currently inside this Folder.")>
        <[ReadOnly](True)>
        Public ReadOnly Property ChildCount As Integer
            Get
                Return OMRDesignHierarchy.GetGroupMemberCount(_layout, _folder.Id)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Carries the object id and component type into each descriptor it creates.
    ''' </summary>
    Private NotInheritable Class OMRDOCK_TypeDescriptionProvider
        Inherits TypeDescriptionProvider

        Private ReadOnly _owner As FormOMRDesigner
        Private ReadOnly _objectId As String
        Private ReadOnly _componentType As Type
        Private ReadOnly _baseProvider As TypeDescriptionProvider

        Public Sub New(owner As FormOMRDesigner, objectId As String, componentType As Type, baseProvider As TypeDescriptionProvider)
            _owner = owner
            _objectId = If(objectId, String.Empty)
            _componentType = componentType
            _baseProvider = baseProvider
        End Sub

        ''' <summary>
        ''' Each call wraps the base provider's descriptor, so every object described through this
        ''' provider also shows the Dock property.
        ''' </summary>
        Public Overrides Function GetTypeDescriptor(objectType As Type, instance As Object) As ICustomTypeDescriptor
            Dim baseDescriptor As ICustomTypeDescriptor = _baseProvider.GetTypeDescriptor(objectType, instance)
            Return New OMRDOCK_CustomTypeDescriptor(_owner, _objectId, _componentType, baseDescriptor)
        End Function
    End Class

    ''' <summary>
    ''' Base properties are passed through unchanged; this class only adds the Dock entry.
    ''' </summary>
    Private NotInheritable Class OMRDOCK_CustomTypeDescriptor
        Inherits CustomTypeDescriptor

        Private ReadOnly _owner As FormOMRDesigner
        Private ReadOnly _objectId As String
        Private ReadOnly _componentType As Type

        Public Sub New(owner As FormOMRDesigner, objectId As String, componentType As Type, baseDescriptor As ICustomTypeDescriptor)
            MyBase.New(baseDescriptor)
            _owner = owner
            _objectId = If(objectId, String.Empty)
            _componentType = componentType
        End Sub

        Public Overrides Function GetProperties() As PropertyDescriptorCollection
            Return OMRDOCK_BuildProperties(MyBase.GetProperties())
        End Function

        Public Overrides Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
            Return OMRDOCK_BuildProperties(MyBase.GetProperties(attributes))
        End Function

        Private Function OMRDOCK_BuildProperties(baseProperties As PropertyDescriptorCollection) As PropertyDescriptorCollection
            Dim allProperties As New List(Of PropertyDescriptor)()

            If baseProperties IsNot Nothing Then
                For Each descriptor As PropertyDescriptor In baseProperties
                    allProperties.Add(descriptor)
                Next
            End If

            ' Dock is always appended after the base properties, whatever attribute filter was
            ' requested.
            allProperties.Add(New OMRDOCK_DockPropertyDescriptor(_owner, _objectId, _componentType))

            ' The True argument makes the returned collection read-only.
            Return New PropertyDescriptorCollection(allProperties.ToArray(), True)
        End Function
    End Class

    Partial Private NotInheritable Class OMRDOCK_DockPropertyDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly _owner As FormOMRDesigner
        Private ReadOnly _objectId As String
        Private ReadOnly _componentType As Type

        ''' <summary>
        ''' Dock is a virtual property with no backing member on the component. Its value is looked
        ''' up on the owner by object id, not read from the component argument.
        ''' </summary>
        Public Sub New(owner As FormOMRDesigner, objectId As String, componentType As Type)
            MyBase.New("Dock", New Attribute() {
                New CategoryAttribute("Empty Object"),
                New DisplayNameAttribute("Dock"),
                New DescriptionAttribute("Aligns this child inside its Empty Object parent. Fill resizes supported rectangular children to the Empty bounds. None keeps free movement inside after the child has entered.")
            })

            _owner = owner
            _objectId = If(objectId, String.Empty)
            _componentType = componentType
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return _componentType
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return GetType(OMREmptyChildDockMode)
            End Get
        End Property

        ''' <summary>
        ''' Reset is not offered, so ResetValue is intentionally empty.
        ''' </summary>
        Public Overrides Function CanResetValue(component As Object) As Boolean
            Return False
        End Function

        Public Overrides Function GetValue(component As Object) As Object
            ' Without an owner the property shows None rather than throwing.
            If _owner Is Nothing Then Return OMREmptyChildDockMode.None
            Return _owner.OMRDOCK_GetObjectDockMode(_objectId)
        End Function

        Public Overrides Sub ResetValue(component As Object)
        End Sub
    End Class

#End Region

End Class
