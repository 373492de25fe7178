' A WinForms user control shows a strip of object-tool and command buttons on top of a host
' control. The user drags it by its grip to float it or to snap it to one of the host's four
' edges. Object-tool buttons share one active selection and raise ToolSelected, while command
' buttons only raise their request events. Attach places the control in its host, follows the
' host's Resize and restores the dock, orientation and floating position from an INI file, which
' FinishDrag writes back after each drop. Pixel sizes come from 96-DPI logical constants, and
' ApplyOrientation rebuilds the whole layout whenever the strip switches between vertical and
' horizontal.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Forms

Friend NotInheritable Class OMRFullScreenObjectToolbox
    Inherits UserControl

    ''' <summary>
    ''' Raised by ObjectToolButton_Click with the clicked tool type and True when the tool became
    ''' active, or False when an already active button was clicked to toggle it off.
    ''' </summary>
    Public Event ToolSelected(sender As Object, e As OMRToolboxToolSelectedEventArgs)
    Public Event EyedropperRequested(sender As Object, e As EventArgs)
    Public Event BubbleWizardRequested(sender As Object, e As EventArgs)
    Public Event TableRequested(sender As Object, e As EventArgs)
    Public Event TextBlockRequested(sender As Object, e As EventArgs)
    Public Event SymbolPickerRequested(sender As Object, e As EventArgs)
    Public Event QuestionBankRequested(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised at the end of every drag, before any docking is decided. A handler that sets Handled
    ''' takes over the drop: the toolbox then keeps its current location and only saves its state.
    ''' </summary>
    Public Event ExternalDropRequested(sender As Object, e As OMRToolWindowDropEventArgs)

    ''' <summary>
    ''' Logical sizes in 96-DPI units, converted to pixels by ScaleLogical; for example the 28-unit
    ''' button becomes 42 pixels at 144 DPI.
    ''' </summary>
    Private Const VerticalLogicalWidth As Integer = 40
    Private Const HorizontalLogicalHeight As Integer = 40
    Private Const ToolButtonLogicalSize As Integer = 28
    Private Const ToolButtonLogicalGap As Integer = 2
    Private Const GripLogicalThickness As Integer = 10
    ''' <summary>
    ''' A cursor within this many logical units of a host edge makes that edge the dock candidate
    ''' during a drag.
    ''' </summary>
    Private Const SnapLogicalDistance As Integer = 32
    Private Const DockLogicalGap As Integer = 4
    Private Shared ReadOnly ToolboxBackColor As Color = Color.FromArgb(69, 71, 76)
    Private Shared ReadOnly ToolboxBorderColor As Color = Color.FromArgb(46, 48, 52)
    Private Shared ReadOnly ActiveButtonColor As Color = Color.FromArgb(78, 111, 137)

    ''' <summary>
    ''' Set by Attach. Methods that place the toolbox against the host return early, or leave
    ''' locations unclamped, while it is Nothing.
    ''' </summary>
    Private _hostControl As Control
    Private ReadOnly _grip As OMRObjectToolboxGrip
    Private ReadOnly _itemsHost As FlowLayoutPanel
    Private ReadOnly _toolTip As ToolTip
    ''' <summary>
    ''' Holds only the buttons made by AddObjectTool, keyed by tool type. The command buttons live
    ''' in separate fields, so the selection loops over this dictionary never touch them.
    ''' </summary>
    Private ReadOnly _buttons As Dictionary(Of OMRToolboxToolType, OMRObjectToolboxButton) = New Dictionary(Of OMRToolboxToolType, OMRObjectToolboxButton)()
    Private _eyedropperButton As OMRObjectToolboxButton
    Private _eyedropperPalette As OMREyedropperPaletteControl
    Private _tableButton As OMRObjectToolboxButton
    Private _textBlockButton As OMRObjectToolboxButton
    Private _symbolPickerButton As OMRObjectToolboxButton
    Private _questionBankButton As OMRObjectToolboxButton
    Private _orientation As OMRObjectToolboxOrientation = OMRObjectToolboxOrientation.Vertical
    ''' <summary>
    ''' _dockPosition is the committed placement. _candidateDockPosition is the edge under the
    ''' cursor during a drag; it is reset to Floating after every drag.
    ''' </summary>
    Private _dockPosition As OMRObjectToolboxDockPosition = OMRObjectToolboxDockPosition.Floating
    Private _candidateDockPosition As OMRObjectToolboxDockPosition = OMRObjectToolboxDockPosition.Floating
    ''' <summary>
    ''' Last floating position in host client coordinates, persisted as FloatingX/FloatingY. It is
    ''' kept while docked, so ApplyDockPosition(Floating) can return the toolbox there.
    ''' </summary>
    Private _floatingLocation As Point = New Point(12, 78)
    ''' <summary>
    ''' Drag state. _dragMoved becomes True only once the cursor has travelled 3 pixels. The
    ''' original location and dock let FinishDrag undo a press that never moved.
    ''' </summary>
    Private _isDragging As Boolean = False
    Private _dragMoved As Boolean = False
    Private _dragOffset As Point
    Private _dragStartMouseScreen As Point
    Private _dragOriginalLocation As Point
    Private _dragOriginalDockPosition As OMRObjectToolboxDockPosition
    Private _settingsFilePath As String

    Public Sub New()
        ' The custom style flags let OnPaint draw the border without flicker, and ResizeRedraw
        ' repaints that border whenever ApplyOrientation changes the size.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        ' Sizes are already derived from DPI by ScaleLogical, so WinForms automatic scaling is
        ' turned off to keep it from scaling them again.
        AutoScaleMode = AutoScaleMode.None
        BackColor = ToolboxBackColor
        Margin = Padding.Empty
        Padding = New Padding(3)
        TabStop = False

        _grip = New OMRObjectToolboxGrip() With {
            .Name = "ObjectToolboxGrip",
            .Cursor = Cursors.SizeAll,
            .TabStop = False
        }

        ' No wrapping and no scrolling keep every item on one line. ApplyOrientation sizes the
        ' toolbox to fit exactly that line.
        _itemsHost = New FlowLayoutPanel() With {
            .Name = "ObjectToolboxItemsHost",
            .BackColor = ToolboxBackColor,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .WrapContents = False,
            .AutoScroll = False,
            .TabStop = False
        }

        _toolTip = New ToolTip() With {
            .AutomaticDelay = 250,
            .InitialDelay = 250,
            .ReshowDelay = 100,
            .AutoPopDelay = 5000,
            .ShowAlways = True
        }

        Controls.Add(_itemsHost)
        Controls.Add(_grip)

        AddHandler _grip.MouseDown, AddressOf Grip_MouseDown
        AddHandler _grip.MouseMove, AddressOf Grip_MouseMove
        AddHandler _grip.MouseUp, AddressOf Grip_MouseUp
        AddHandler _grip.MouseCaptureChanged, AddressOf Grip_MouseCaptureChanged

        ' The order of these calls sets the order of the strip. Each item added here, including
        ' the colour palette, counts toward the itemCount that ApplyOrientation uses to size the
        ' toolbox.
        AddObjectTool(OMRToolboxToolType.Text, "Text")
        AddTextBlockCommand()
        AddSymbolPickerCommand()
        AddObjectTool(OMRToolboxToolType.Line, "Line")
        AddObjectTool(OMRToolboxToolType.Frame, "Frame")
        AddTableCommand()
        AddQuestionBankPlaceholderCommand()
        AddObjectTool(OMRToolboxToolType.Shape, "Shape")
        AddObjectTool(OMRToolboxToolType.BubbleGroup, "Bubble Grid")
        AddBubbleWizardCommand()
        AddEyedropperTool()
        AddEyedropperPalette()
        AddObjectTool(OMRToolboxToolType.RegistrationMark, "Registration Mark")
        AddObjectTool(OMRToolboxToolType.QRCode, "Barcode / QR")
        AddObjectTool(OMRToolboxToolType.Image, "Image")

        ' Only the path is resolved here. The saved state is read later by LoadState, once Attach
        ' has supplied a host to clamp against.
        _settingsFilePath = OMRUserStorage.IniPath("omr_object_toolbox.ini")
        ' Gives the control a valid vertical size before Attach, so the first dock or clamp
        ' calculation uses real dimensions.
        ApplyOrientation(OMRObjectToolboxOrientation.Vertical)
    End Sub

    Public Sub Attach(hostControl As Control, defaultFloatingLocation As Point)
        If hostControl Is Nothing Then Throw New ArgumentNullException(NameOf(hostControl))

        ' Unsubscribes from the previous host first, so a second Attach does not leave the old
        ' host driving this layout.
        If _hostControl IsNot Nothing Then
            RemoveHandler _hostControl.Resize, AddressOf HostControl_Resize
        End If

        _hostControl = hostControl
        _floatingLocation = defaultFloatingLocation

        ' Moves the control into the host's Controls only when it is not already there. This keeps
        ' repeated Attach calls with the same host from removing and re-adding it.
        If Parent IsNot hostControl Then
            If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
            hostControl.Controls.Add(Me)
        End If

        AddHandler _hostControl.Resize, AddressOf HostControl_Resize
        ' Runs after _hostControl is set because ConstrainLocation and CalculateDockLocation clamp
        ' against the host's ClientSize.
        LoadState()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Starts a drag operation that originates from an external source such as a
    ''' side panel button or any other toolbox command button, so that the
    ''' floating Object Toolbox can be detached and dragged from anywhere on the
    ''' screen.
    ''' </summary>
    Public Sub BeginExternalDrag(mouseScreenPoint As Point)
        If _hostControl Is Nothing OrElse _hostControl.IsDisposed Then Return

        Visible = True
        _dockPosition = OMRObjectToolboxDockPosition.Floating
        _candidateDockPosition = OMRObjectToolboxDockPosition.Floating

        ' Centres the toolbox under the cursor horizontally and puts the middle of the grip under
        ' it vertically. For example, Width 40, grip Top 3 and Height 10 give an offset of (20,
        ' 8). Math.Max keeps each offset at least 1.
        Dim mouseClient As Point = _hostControl.PointToClient(mouseScreenPoint)
        Dim desiredLocation As Point = New Point(
            mouseClient.X - Math.Max(1, Width \ 2),
            mouseClient.Y - Math.Max(1, _grip.Top + (_grip.Height \ 2)))

        Location = ConstrainLocation(desiredLocation)
        _floatingLocation = Location
        _dragOriginalLocation = Location
        _dragOriginalDockPosition = OMRObjectToolboxDockPosition.Floating
        ' The offset is taken after clamping, so Grip_MouseMove keeps the cursor at the same spot
        ' on the toolbox even if clamping moved it.
        _dragOffset = PointToClient(mouseScreenPoint)
        _dragStartMouseScreen = mouseScreenPoint
        ' Setting _dragMoved up front skips the 3-pixel threshold, so FinishDrag treats the
        ' release as a real drop rather than a click to be reverted.
        _dragMoved = True
        _isDragging = True
        ' Capturing on the grip routes the following mouse moves and the release to the grip
        ' handlers, even though the press began on another control.
        _grip.Capture = True
        BringToFront()
    End Sub

    ''' <summary>
    ''' Clears the eyedropper and table flags, then marks only the button whose key matches. Passing
    ''' a type with no button, such as None from ClearToolSelection, leaves every object tool
    ''' inactive. The question bank, text block and symbol picker buttons are not affected.
    ''' </summary>
    Public Sub SelectTool(toolType As OMRToolboxToolType)
        If _eyedropperButton IsNot Nothing Then
            _eyedropperButton.IsActive = False
            _eyedropperButton.Invalidate()
        End If
        If _tableButton IsNot Nothing Then
            _tableButton.IsActive = False
            _tableButton.Invalidate()
        End If

        For Each pair As KeyValuePair(Of OMRToolboxToolType, OMRObjectToolboxButton) In _buttons
            pair.Value.IsActive = (pair.Key = toolType)
            pair.Value.Invalidate()
        Next
    End Sub

    Public Sub ClearToolSelection()
        SelectTool(OMRToolboxToolType.None)
    End Sub

    ''' <summary>
    ''' Turning the table on clears the object tools and the eyedropper first, so only one of them
    ''' shows as active. Turning it off clears only the table flag and leaves the others as they
    ''' are.
    ''' </summary>
    Public Sub SetTableActive(active As Boolean)
        If active Then
            For Each pair As KeyValuePair(Of OMRToolboxToolType, OMRObjectToolboxButton) In _buttons
                pair.Value.IsActive = False
                pair.Value.Invalidate()
            Next
            If _eyedropperButton IsNot Nothing Then
                _eyedropperButton.IsActive = False
                _eyedropperButton.Invalidate()
            End If
        End If

        If _tableButton IsNot Nothing Then
            _tableButton.IsActive = active
            _tableButton.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors SetTableActive: activating the eyedropper clears the object tools and the table,
    ''' while deactivating touches only the eyedropper button.
    ''' </summary>
    Public Sub SetEyedropperActive(active As Boolean)
        If active Then
            For Each pair As KeyValuePair(Of OMRToolboxToolType, OMRObjectToolboxButton) In _buttons
                pair.Value.IsActive = False
                pair.Value.Invalidate()
            Next

            If _tableButton IsNot Nothing Then
                _tableButton.IsActive = False
                _tableButton.Invalidate()
            End If
        End If

        If _eyedropperButton IsNot Nothing Then
            _eyedropperButton.IsActive = active
            _eyedropperButton.Invalidate()
        End If
    End Sub

    Public Sub RefreshHostLayout()
        If _hostControl Is Nothing OrElse _hostControl.IsDisposed Then Return

        ' A floating toolbox is re-clamped so a shrinking host cannot leave it outside the client
        ' area. A docked toolbox is recomputed so it follows its right or bottom edge as the host
        ' resizes.
        If _dockPosition = OMRObjectToolboxDockPosition.Floating Then
            Location = ConstrainLocation(Location)
            _floatingLocation = Location
        Else
            ApplyDockPosition(_dockPosition)
        End If
        BringToFront()
    End Sub

    Public Sub ApplyLocalizedToolTips()
        If IsDisposed Then Return
        ' Walks the item host recursively. For each named control it looks up "ToolTips." plus the
        ' control name and falls back to the current tooltip, or to the AccessibleName when no
        ' tooltip is set. For example, the text block button's literal "Text Block" tooltip
        ' becomes the fallback for "ToolTips.ObjectToolboxButton_TextBlock".
        ApplyLocalizedToolTipsToControls(_itemsHost.Controls)
    End Sub

    Private Sub ApplyLocalizedToolTipsToControls(controls As Control.ControlCollection)
        For Each control As Control In controls
            ' Unnamed controls get no tooltip but are still searched for named children below.
            If Not String.IsNullOrWhiteSpace(control.Name) Then
                Dim fallback As String = _toolTip.GetToolTip(control)
                _toolTip.SetToolTip(control, OMRLanguageBridge.T("ToolTips." & control.Name, If(String.IsNullOrWhiteSpace(fallback), control.AccessibleName, fallback)))
            End If

            If control.Controls.Count > 0 Then
                ApplyLocalizedToolTipsToControls(control.Controls)
            End If
        Next
    End Sub

    Private Sub AddQuestionBankPlaceholderCommand()
        ' This button is not in _buttons and no method sets its active state; a click only raises
        ' QuestionBankRequested. Its own NormalFillColor sets it apart from the other buttons.
        _questionBankButton = New OMRObjectToolboxButton() With {
            .Name = "ObjectToolboxButton_QuestionBank",
            .AccessibleName = "Question Bank",
            .TabStop = False,
            .Cursor = Cursors.Hand,
            .NormalFillColor = Color.FromArgb(132, 76, 180),
            .ToolImage = LoadQuestionBankCommandIcon()
        }
        AddHandler _questionBankButton.Click, AddressOf QuestionBankButton_Click
        _itemsHost.Controls.Add(_questionBankButton)
        _toolTip.SetToolTip(_questionBankButton, OMRLanguageBridge.T("ToolTips.ObjectToolboxButton_QuestionBank", "Question Bank"))
    End Sub

    Private Sub QuestionBankButton_Click(sender As Object, e As EventArgs)
        RaiseEvent QuestionBankRequested(Me, EventArgs.Empty)
    End Sub

    Private Shared Function LoadQuestionBankCommandIcon() As Image
        Try
            Dim iconBytes As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAEAAAABACAYAAACqaXHeAAAABHNCSVQICAgIfAhkiAAAAAlwSFlzAAAB2AAAAdgB+lymcgAAABl0RVh0U29mdHdhcmUAd3d3Lmlua3NjYXBlLm9yZ5vuPBoAAARvSURBVHic7ZpdaFtlGMd/T9IvbEVmdReKjKlzm1deKDh1c0JlCAp+NenaZFIG80YRZbUq1XZYN8f0wuFNwa/apDaNAxEvO+bYiggTLwYW3fwAQaSWTSfDmbbn8SI5tU1zkpP0JG+anv9NTt7znCf/53+e53nfnPOCj7UNMfXDoRF9VIRBAFX6xqPymQkeFRcgHNO7RDmiwv1Zp762AuxPdsrpSvKpmACdcb15XjkIhABRmBY4AKDQL7A+fch4UHhltEt+qgSvsgvQGdd1cxa9IjwHNAH/qHJUGzmUDMlfANGPtXk2yDOq9AEtwCzKhw3KqyN7ZLqc/MomwL4hrb/UQrdaDCJcD1jAMQny4thu+SXXNe3DemMgwGsIe4EgcFGEw00p3vmoW66Ug6f3AqhKeJQnsTiEcEtmdCIT+LduXLTH9PYAHAYezgz9KsLglnO8NzAglpd0PRUgHNO7gbeAezNDUwj9iS5JLrEb1tuo4yDKLtKZMWFZ7E/ukZ8X24Xi2ibKEeCODNszYtEzFpUvveLsiQDtI7o5ILwOtGeGfhPhwHw97ydDMr/YdveobrEsJoFrs9xcsCzuzBZhYEADU5t4grQQGzLDExa8kIzI2ZVyX5EAjw1ra32AHhGeBxqAy6q8eyXFG5/vlb9zXROO6THg8euaYev6NIHvpmHmMih8Oh6R9lzXPTKkVzW38KwqLwPXAHMoH1hz9Ce75fdSYyhJgJWQ6YjpjELr9o3QWJce+3cOTqXv+5+JiKzLd30poudDUQJ4kY7hmF4Crt6xERqWC3AhEZFWN36KKbt8CLg1DMW1bepWvkEZBzYgnBHlgUREHiyqFoXjkE771Fw6+Klp+xQTbt0ko/J9IiIhYBswCdygylAgxdlwXHOWUW46BeD1lJS5c18B2ak+YynbklE5X6xPh6n3uATpKTT1OgpQzkVJxyd6k87zNrALSAEnmKcv8ZT8sBK/pSy+lgngtCy1GulLhuQP2y4cUwVIRERK+e4EL/y6WX7bWOgBO09oXUdc96UCnFflzUzwX1DH1kRUnl4cfLVjtEsujkflJctiMzACNInQG0zxY0dcex86qo227YJq4ZieBHYY4FtxiHJyLCo7YeksMGuGTuWh8n+sy+rRrqm2TZWkVH5MnEt/Zvcg1+uAWkWd0wlbsVrHsgwQpaLP5CqMU0VZh2Oqdk8o5fxq8Of3ADdGxdyV1eYvbwa47Aeu66oa/RX8N+i0LnCaV1ebvzXfA3wBTBMwDV8A0wRMwxfANAHT8AUwTcA0fAFMEzANXwDTBEzDF8A0AdPwBTBNwDR8AUwTMI1C7+ongXvyOlBOj0Vlu5sfq0Z/hTIgr3MAFe4rZFPN/ly9F3B6slrq8/hq8uf3gOwBN3W1WpGrH+TKgJoMHnL3A8cesJIdIqW+5XGCF7tWnPY7+D3APqjl2s/G4l6wOAPWRPCwtBcs6wH56tbrHWR2XXrtz00MNvweYB94vWuj2mFnyUIG1PjusGwUt1vMRw3jP+weMIQfL8kfAAAAAElFTkSuQmCC")
            ' Image.FromStream needs its stream to stay open for the image's lifetime. Copying
            ' into a new Bitmap lets both the stream and the loaded image be disposed here.
            Using ms As New MemoryStream(iconBytes)
                Using loaded As Image = Image.FromStream(ms)
                    Return New Bitmap(loaded)
                End Using
            End Using
        Catch ex As ArgumentException
            ' An ArgumentException from loading the image data falls back to the drawn icon.
            Return CreateQuestionBankFallbackIcon()
        End Try
    End Function

    ''' <summary>
    ''' Draws a 32x32 icon on a transparent background: two roof lines meeting at (16,4), horizontal
    ''' lines at y 11 and 25, and three vertical supports at x 9, 16 and 23.
    ''' </summary>
    Private Shared Function CreateQuestionBankFallbackIcon() As Image
        Dim bmp As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using roofPen As New Pen(Color.White, 2)
                g.DrawLine(roofPen, 4, 11, 16, 4)
                g.DrawLine(roofPen, 16, 4, 28, 11)
                g.DrawLine(roofPen, 5, 11, 27, 11)
                g.DrawLine(roofPen, 5, 25, 27, 25)
            End Using
            Using supportPen As New Pen(Color.White, 2)
                g.DrawLine(supportPen, 9, 13, 9, 23)
                g.DrawLine(supportPen, 16, 13, 16, 23)
                g.DrawLine(supportPen, 23, 13, 23, 23)
            End Using
        End Using
        Return bmp
    End Function

    Private Sub AddTableCommand()
        _tableButton = New OMRObjectToolboxButton() With {
            .Name = "ObjectToolboxButton_Table",
            .AccessibleName = "Table",
            .TabStop = False,
            .Cursor = Cursors.Hand,
            .ToolImage = LoadTableCommandIcon()
        }
        AddHandler _tableButton.Click, AddressOf TableButton_Click
        _itemsHost.Controls.Add(_tableButton)
        _toolTip.SetToolTip(_tableButton, OMRLanguageBridge.T("ToolTips.ObjectToolboxButton_Table", "Table"))
    End Sub

    Private Sub TableButton_Click(sender As Object, e As EventArgs)
        RaiseEvent TableRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Uses the same stream-then-copy pattern as the question bank icon. The bare Catch here turns
    ''' any failure into the drawn fallback.
    ''' </summary>
    Private Shared Function LoadTableCommandIcon() As Image
        Try
            Dim iconBytes As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAEAAAABACAYAAACqaXHeAAAABHNCSVQICAgIfAhkiAAAAAlwSFlzAAAB2AAAAdgB+lymcgAAABl0RVh0U29mdHdhcmUAd3d3Lmlua3NjYXBlLm9yZ5vuPBoAAAtwSURBVHic7ZprbBzXdcd/d2b2wd3lksslxaWoF0VZlGUnluSkMiHFcmI7qgW7diS5cOPW6SN2kLYo2qDph6Yo2qZFin5JgbRp7QRJiyZoFDdxEBlSGsmOH3JsyVYi16SsBymZokQuueRyd7nvedx+mOVSNHdmt2opyyn/AAPOzv+ec+7cM+ece+7AMpaxjGUsYxnL+P8KMfdP/8MPNwXy1q9Khe0Kov26WSBFUIL3OimblZKXfJbvG4cPfzsDlQfwsQf2bhNS+T6w9voY8h5DMC6leOj5Z58+Ie66b+8qTRWnJCJ6c7fJ7ttKdEUsBPK62uRRwedZWh2TacHBkz5OXvQgkNOGpdyqKZr4UylFdOemMn++L4ci6gt6v2JjF+zo0/nL74U4dsYTVVX5x5qQ4gGAx+8u2pMPb4GWD9kjSmMweai2NG8HrLgfhArSgIlnQE/XIAroehi0sH2Zfh0yb9aWGemH1u32mOIVGP9ubZ5/JcT2gdDA0mH836E8XUO1Ct2PgafVvp75KSJ1nN/YWeDYGQ9Sit0a0OX3Srojpk1a+1kI9FYkSEi+AkaNibXfC92Pzl+Xp2HyYG1j1zwxfx3qc34A3Z+C4IZ53YnDYMwu5rXtgs4H568LF2ovlC+20EZfJ6SOs7bDAkAgYxqgaspVg4b/DkKbKpNK1J48wMQPQE/aT9kqQ/Kl2rziFTj7BfC225NK/6w2D2Dor+cfvj5Ve/IA8e9DYbTifTqkTjjrPv2H4InaumcHAFCVanxTtEWD8sP2Xz2YeUj8qD4PIHW8MV7xsv1XD1YJZo41JrMy6VoQIBRAXt94/95DVAK9tKMImJZilPwbX3UblJOK8rKl+bb5soW530qqzzLEYid6Qw+ENntL+YA0LTeZl0yfz0CK9Wq56MYroCgDZV/ww96CwzsBhuKVRcUvTpW9oQ1auRBSMN1kwpldABogUf3axMovf8SN/sXEcb6eHOCTGz7EqnCrI298Ns2/vfk627pWc09vn6sJT75xDN20+P3td7ryXnznPMcTIzzygdtZ0xJx5E1kM/zrqRNsia3i472bXGUi/gyQNZbPASnDXqSCrrvyCoYBQNFw59myDHRrfqFSxQITWXuRQ14v3ZUHXazIrKe7yjPKdXXPwfaAGyQIHDzzFuPZDAACwe9t/wgBz9JuExr2gOuB/jU9DCenAGj1B5Z88kg7CMq5PJAxSwwUk1hisUtMGnbsm8xl8aqqo8zJnO3CuXKJkVTSXb+UgKzyPIrKpvbO6v2532fLJQASuVn8mvOazb0+eb3soFsQC4XwafObDg2BlFJaupBnHx87uvq1fDzkZvQrlxqoEYCR9Awj6ZmGuAcGXIqjq/DT0YswerEubzSd4oBDwdUTjqQ++8H+t4E7mEuDumIpT7VfurlDttM3XTtzxWczpEtFdoRjrPQGHZXHy3lezoyzxhdie3OnIw/gB9MXMbDYH+115Z3MJrhQzNDf3Mkqn/P6TOgFXkqPscoXpL85VpOzN7q+9RHW9R8RAkvKhTHg5o4YN3fUHnjo3CDpyXE+372VB6M9jkYcnrnEy4PPsjPcxbf77nWdWMurXydn6Xx3024ALEtSrkR6TVXRNPtVe2LoBS7ET/O57i3sb3d+WEdTl7k3/UP6m2NVmaWyjq7b2SHQ5ENR7Lpf2NWQ0JBI5I2xBx48N8JM2n6PVUXhl7ZuwqM5x5t6KOsGJ06drcQaaGtt5ta+dQs4N1QWiLSE0Cu53O/zoqlKnRHu0FSVjmhL1QOikXD1XqUcXpgFAEqGUbMsMKUdG7KmzoxRclSaNW0XLkvLlQdU9czxgh3N9HQ0V++nTLugKVWKpdw16O5cu6J6XxWLPV3cff/+ouL1+LZ+7y84eHaAtxNxV6Pf7/jdrlv5x947+eVP/BqGYeRtD6isRdjno0nz1CwNddPClBYh1YNHOLumLi2ypo5XKARV9yZfyigjkUQ0nysvbxmULJOg4sGrXLtuVYhFWWRBDNi17iZ2rbuppvBD5wYZmBznWxvvqZsF9gw+y/723oazQPKO33HlPTH0Al+Ln+ZfNn6sfhYY+CEPRnuqWcAJ81lgiWGaFqdOD1Mq2+9nZ3uE3rVdS622YWhQzRJLAonEMEwMww5kpllnm36dMBcPl9wDNFVl+9Y6e/P3DkLcff/+nNDUwLZn/opjl4a5UNmNvRvpYpGCodPrD9PqErTSZpmhQpo2zUePP+zIAziVncJCsi3U4cobKc0ypRdZ7w+7BsyMqXO+kCKi+VjvoPszsVt4PLaZPfs+SbmsFxd4wFgmQzzr2HUCYLiYcb0/h6RRIplNNMQ92SDvQoO6Z4ySo8yf5+wFFswHwWoa3H/LFmZLxZqF0AsXz3NuepInN+zintbVjspfTI/x2+ef51fa1vHl9TtdDb3t5wcoWAbnbn/UlfeFkdf4TmKIf+i9k/siaxx5r2TiPHbuKHsia/hK7+I2myoEq93SoCIELf6mmsLnegCdngDr/WHyhRIXR+NYloUQgp7VMYIBP2cLKQBCqsfRDav6KofT9XjNqreiu4n1/jDZfJGLl+LMLVzP6hihYFPVQ4IN6EZc7QHXkAXSszmmZ+Zdsq21mWDA/z8XdA3I5QrVTRNAR1uBULD2wtXDNWeBrhVtNIcC9qmCEISu0+QBOjsiNIcCWJaFqio0+d0ryVoQAhAVD5irA04n4ow6dHHGZu0jsq+OD3BoZsRR8GgpC8CJ2Qk+M/SCqxFFy8BC1uW9nBkH4Mn4IEdSo468K+UcYAdVJ5mPrehjR3i+EFuwG3xt9B2m8llXY37sYsDVGCpmGIqfboj7VIO8o6kGjs2ws4WTzJJlsiPchSKUalO0in2bb3NMgz8bH2U0PcPnu7fy4eYVNTlgp5kvjZ5kZ7iLP1j5QVdDP3XuOUrS5Dt9H3flPRkf5LnUZT7XvYU7XNpsb+Wm+eLoG/Q3d/JH3VsW3VeF4K6WbmDe7Rc8gBZ/k2MWGE4mGAV2hGM8GO1BN0zGJqaxLAtFCLo6o3g9GiHVw5eANb4QD7tsXAA+ff4nlKVZ5aUzOZKV4Ob1aHTH7E+VjqRGeQ7ob+503QxFNB+MwqoGdM9vhq7xW5jEdIqRyxPVa0VRWL3SvaKrh3euTJDO5KrX0UgYv+8GPRjpbI+gKApSSoQQtLfVybsNYGPPKlIZOwb5vJ6lnXy1JSbnK8F4NlM9XHg3koU8YAfBCb2wmJCwI/VA3j6QGCqm6wa3srSQOATBIlBpTp3J25npaOoySZeW2NsVnlMQVIA9bWsXtPXFPffvT0qI3H7wb/jn14+RKbmeVL/v8enYZr624S4eeuQ3yeZycv4VkJJ7ezdxOVO7DriQnCKRz7E3up6bmlocFVwoZnh6apjNgQgPtK1zNebvr/wXZUz+pHurK+9HM5d4MzfNQ9Ee+pqcj+bfKc1yIDHEpqbWml0rVSj8esfGBb9pEiwAaUl629rpbav9kWiuXCaRz/HYir66LbGnp4bZEmznb9f1u07sn8YHMSyrLi9plHgzN82jHRvrtsQOJIb4QDDqKlNKiWEaAJaCZAKgPJlyNeIXCWPjcYrFEsBlRcJ/Aowf+AluX7Q0+/wIoNvnfC4IsNIbQGFx97UWVvmCi7antdDtDSKgrswub6Bm5/dqWJbFU9/8FgACeVDs3r23y/CKt5AiGtq8ltj+XWiR5kUDJZKd+eDg7YH2W+oZPGkViQpfzYMIgGKxiGEY5KWJBYSE+/GXhWRK6qwQ9dPilNRpEx7e3TyXwJWxcY48/yJvnz2PQCRU3bxNAHx0z77tiiqeQXLjtGuXFhcUS+w7cujpU9Uluu++R8NltfxbUsg7hRT/+6qmAQgoI2SuPvP/BlIyCbzqNXP/cfjwYfdzu2UsYxnLWMYylvELj/8GkU65383CzqkAAAAASUVORK5CYII=")
            Using ms As New MemoryStream(iconBytes)
                Using loaded As Image = Image.FromStream(ms)
                    Return New Bitmap(loaded)
                End Using
            End Using
        Catch
            ' The fallback draws a 26x22 rectangle split by lines at y 12 and 19 and at x 11 and
            ' 20, giving a grid of three rows and three columns.
            Dim bmp As New Bitmap(32, 32)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                Using pen As New Pen(Color.FromArgb(30, 180, 140), 2)
                    g.DrawRectangle(pen, 3, 5, 26, 22)
                    g.DrawLine(pen, 3, 12, 29, 12)
                    g.DrawLine(pen, 3, 19, 29, 19)
                    g.DrawLine(pen, 11, 5, 11, 27)
                    g.DrawLine(pen, 20, 5, 20, 27)
                End Using
            End Using
            Return bmp
        End Try
    End Function

    Private Sub AddTextBlockCommand()
        Dim iconImage As Image = Nothing
        ' The icon file is optional and is looked for in an Icons folder under the application
        ' base directory. Any load error is swallowed and leaves iconImage as Nothing, which
        ' selects the drawn fallback below.
        Dim iconPath As String = IO.Path.Combine(AppContext.BaseDirectory, "Icons", "TextBlock.png")
        If IO.File.Exists(iconPath) Then
            Try
                Using iconFile As Image = Image.FromFile(iconPath)
                    iconImage = New Bitmap(iconFile)
                End Using
            Catch ex As Exception
            End Try
        End If
        If iconImage Is Nothing Then
            Dim bmp As New Bitmap(32, 32)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                Using pen As New Pen(Color.Gold, 3)
                    For i As Integer = 0 To 2
                        ' Three 3-pixel gold lines at y 8, 16 and 24, each spanning x 5 to 27.
                        g.DrawLine(pen, 5, 8 + (8 * i), 27, 8 + (8 * i))
                    Next
                End Using
            End Using
            iconImage = bmp
        End If
        _textBlockButton = New OMRObjectToolboxButton() With {
            .Name = "ObjectToolboxButton_TextBlock",
            .AccessibleName = "Text Block",
            .TabStop = False,
            .Cursor = Cursors.Hand,
            .ToolImage = iconImage
        }
        AddHandler _textBlockButton.Click, AddressOf TextBlockCommand_Click
        _itemsHost.Controls.Add(_textBlockButton)
        ' Unlike most buttons, this tooltip is set as a literal. ApplyLocalizedToolTips later
        ' replaces it, using this text as the fallback.
        _toolTip.SetToolTip(_textBlockButton, "Text Block")
    End Sub

    Private Sub TextBlockCommand_Click(sender As Object, e As EventArgs)
        RaiseEvent TextBlockRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub AddSymbolPickerCommand()
        Dim iconImage As Image = Nothing
        Dim iconPath As String = IO.Path.Combine(AppContext.BaseDirectory, "Icons", "SymbolPicker.png")
        If IO.File.Exists(iconPath) Then
            Try
                Using iconFile As Image = Image.FromFile(iconPath)
                    iconImage = New Bitmap(iconFile)
                End Using
            Catch ex As Exception
            End Try
        End If
        If iconImage Is Nothing Then
            Dim bmp As New Bitmap(32, 32)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                Using font As New Font("Cambria Math", 23, FontStyle.Bold, GraphicsUnit.Pixel)
                    ' The glyph is drawn at x -1 to pull it one pixel left inside the 32x32
                    ' bitmap.
                    g.DrawString("π", font, Brushes.DeepPink, -1, 0)
                End Using
            End Using
            iconImage = bmp
        End If
        _symbolPickerButton = New OMRObjectToolboxButton() With {
            .Name = "ObjectToolboxButton_SymbolPicker",
            .AccessibleName = "Symbol Picker",
            .TabStop = False,
            .Cursor = Cursors.Hand,
            .ToolImage = iconImage
        }
        AddHandler _symbolPickerButton.Click, AddressOf SymbolPickerCommand_Click
        _itemsHost.Controls.Add(_symbolPickerButton)
        _toolTip.SetToolTip(_symbolPickerButton, "Symbol Picker — Insert Symbols")
    End Sub

    Private Sub SymbolPickerCommand_Click(sender As Object, e As EventArgs)
        RaiseEvent SymbolPickerRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub AddEyedropperTool()
        ' Kept in a field, not in _buttons. Its active look is set only through
        ' SetEyedropperActive and SelectTool; clicking it just raises EyedropperRequested.
        _eyedropperButton = New OMRObjectToolboxButton() With {
            .Name = "ObjectToolboxButton_Eyedropper",
            .AccessibleName = "Eyedropper Tool",
            .TabStop = False,
            .Cursor = Cursors.Hand,
            .ToolImage = OMREyedropperAssetLoader.LoadButtonIcon()
        }
        AddHandler _eyedropperButton.Click, AddressOf EyedropperButton_Click
        _itemsHost.Controls.Add(_eyedropperButton)
        _toolTip.SetToolTip(_eyedropperButton, OMRLanguageBridge.T("ToolTips.ObjectToolboxButton_Eyedropper", "Eyedropper"))
    End Sub

    Private Sub AddEyedropperPalette()
        ' Sits in the item host like a button, so ApplyOrientation gives it the same square size
        ' and margin and counts it in the toolbox length.
        _eyedropperPalette = New OMREyedropperPaletteControl() With {
            .Name = "ObjectToolboxEyedropperPalette",
            .AccessibleName = "Primary and Secondary Colors",
            .TabStop = False
        }
        _itemsHost.Controls.Add(_eyedropperPalette)
        _toolTip.SetToolTip(_eyedropperPalette, OMRLanguageBridge.T("ToolTips.ObjectToolboxEyedropperPalette", "Primary / Secondary colors"))
    End Sub

    Private Sub EyedropperButton_Click(sender As Object, e As EventArgs)
        RaiseEvent EyedropperRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub AddBubbleWizardCommand()
        ' The button is held only by the item host, because no other method needs to reach it.
        Dim wizardButton As New OMRObjectToolboxButton() With {
            .Name = "ObjectToolboxButton_BubbleWizard",
            .AccessibleName = "Bubble Wizard",
            .TabStop = False,
            .Cursor = Cursors.Hand,
            .ToolImage = LoadBubbleWizardCommandIcon()
        }
        AddHandler wizardButton.Click, AddressOf BubbleWizardButton_Click
        _itemsHost.Controls.Add(wizardButton)
        _toolTip.SetToolTip(wizardButton, OMRLanguageBridge.T("ToolTips.ObjectToolboxButton_BubbleWizard", "Bubble Wizard"))
    End Sub

    Private Sub BubbleWizardButton_Click(sender As Object, e As EventArgs)
        RaiseEvent BubbleWizardRequested(Me, EventArgs.Empty)
    End Sub

    Private Shared Function LoadBubbleWizardCommandIcon() As Image
        ' Tries two base directories in order; the first file that loads becomes the icon. Each
        ' listed exception type only moves the loop on to the next path, and if none succeeds the
        ' drawn icon is returned.
        Dim candidateIconPaths As String() = {
            Path.Combine(AppContext.BaseDirectory, "Icons", "bubble_wizard.png"),
            Path.Combine(Application.StartupPath, "Icons", "bubble_wizard.png")
        }

        For Each iconPath As String In candidateIconPaths
            If File.Exists(iconPath) Then
                Try
                    Using source As Image = Image.FromFile(iconPath)
                        Return New Bitmap(source)
                    End Using
                Catch ex As ArgumentException
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                Catch ex As OutOfMemoryException
                End Try
            End If
        Next

        Return CreateBubbleWizardFallbackIcon()
    End Function

    ''' <summary>
    ''' Draws two rows of three 5-pixel circles at x 4, 12 and 20 and y 12 and 20, plus a small
    ''' cross centred near (23,7) in a pink pen.
    ''' </summary>
    Private Shared Function CreateBubbleWizardFallbackIcon() As Image
        Dim bmp As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using brush As New Pen(Color.White, 2)
                For r As Integer = 0 To 1
                    For c As Integer = 0 To 2
                        g.DrawEllipse(brush, 4 + (c * 8), 12 + (r * 8), 5, 5)
                    Next
                Next
            End Using
            Using wandPen As New Pen(Color.FromArgb(255, 170, 210), 2)
                g.DrawLine(wandPen, 23, 3, 23, 10)
                g.DrawLine(wandPen, 19, 7, 27, 7)
            End Using
        End Using
        Return bmp
    End Function

    Private Sub AddObjectTool(toolType As OMRToolboxToolType, toolTipText As String)
        ' The Name, built from the enum text, also forms the tooltip key. The Tag carries the tool
        ' type that ObjectToolButton_Click reads back.
        Dim button As New OMRObjectToolboxButton() With {
            .Name = "ObjectToolboxButton_" & toolType.ToString(),
            .Tag = toolType,
            .AccessibleName = toolTipText,
            .TabStop = False,
            .Cursor = Cursors.Hand,
            .ToolImage = OMRObjectTypeIconProvider.LoadToolIcon(toolType)
        }

        AddHandler button.Click, AddressOf ObjectToolButton_Click

        ' Stored by key, so SelectTool and the Set...Active methods can reach every object-tool
        ' button.
        _buttons(toolType) = button
        _itemsHost.Controls.Add(button)
        _toolTip.SetToolTip(button, OMRLanguageBridge.T("ToolTips." & button.Name, toolTipText))
    End Sub

    Private Sub ObjectToolButton_Click(sender As Object, e As EventArgs)
        Dim clickedButton As OMRObjectToolboxButton = TryCast(sender, OMRObjectToolboxButton)
        ' Ignores senders that are not toolbox buttons, or whose Tag does not hold a tool type.
        If clickedButton Is Nothing OrElse Not (TypeOf clickedButton.Tag Is OMRToolboxToolType) Then Return

        Dim toolType As OMRToolboxToolType = CType(clickedButton.Tag, OMRToolboxToolType)
        ' Works as a toggle. Clicking the active tool clears every selection and reports False;
        ' clicking any other tool makes it the only active one and reports True.
        If clickedButton.IsActive Then
            ClearToolSelection()
            RaiseEvent ToolSelected(Me, New OMRToolboxToolSelectedEventArgs(toolType, False))
        Else
            SelectTool(toolType)
            RaiseEvent ToolSelected(Me, New OMRToolboxToolSelectedEventArgs(toolType, True))
        End If
    End Sub

    Private Sub Grip_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only a left press starts a drag, and only once Attach has supplied a host.
        If e.Button <> MouseButtons.Left OrElse _hostControl Is Nothing Then Return

        _isDragging = True
        _dragMoved = False
        _candidateDockPosition = OMRObjectToolboxDockPosition.Floating
        _dragStartMouseScreen = MousePosition
        _dragOriginalLocation = Location
        _dragOriginalDockPosition = _dockPosition
        ' The offset is the cursor position relative to the whole toolbox, not the grip, so moves
        ' keep the same point of the toolbox under the cursor.
        _dragOffset = PointToClient(MousePosition)
        _floatingLocation = Location
        _grip.Capture = True
        BringToFront()
    End Sub

    Private Sub Grip_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _isDragging OrElse _hostControl Is Nothing OrElse _hostControl.IsDisposed Then Return

        Dim mouseScreen As Point = MousePosition
        If Not _dragMoved Then
            ' The movement threshold uses the sum of the X and Y distances. For example, 2 pixels
            ' right and 1 down gives 3 and starts the drag, while 1 and 1 gives 2 and is ignored.
            If Math.Abs(mouseScreen.X - _dragStartMouseScreen.X) + Math.Abs(mouseScreen.Y - _dragStartMouseScreen.Y) < 3 Then
                Return
            End If
            _dragMoved = True
            ' Once real movement starts, a docked toolbox is detached; it stays detached unless it
            ' is dropped near an edge.
            _dockPosition = OMRObjectToolboxDockPosition.Floating
        End If

        Dim mouseClient As Point = _hostControl.PointToClient(mouseScreen)
        ' The orientation changes while dragging so the preview already has the docked shape.
        ' Because this happens before the location is computed, the clamping below uses the new
        ' width and height.
        _candidateDockPosition = DetectDockCandidate(mouseClient)

        If _candidateDockPosition = OMRObjectToolboxDockPosition.Top OrElse _candidateDockPosition = OMRObjectToolboxDockPosition.Bottom Then
            ApplyOrientation(OMRObjectToolboxOrientation.Horizontal)
        ElseIf _candidateDockPosition = OMRObjectToolboxDockPosition.Left OrElse _candidateDockPosition = OMRObjectToolboxDockPosition.Right Then
            ApplyOrientation(OMRObjectToolboxOrientation.Vertical)
        End If

        Dim desiredLocation As Point = New Point(mouseClient.X - _dragOffset.X, mouseClient.Y - _dragOffset.Y)
        If _candidateDockPosition = OMRObjectToolboxDockPosition.Floating Then
            ' While floating, the clamped position is also remembered. Near an edge,
            ' CalculateDockLocation snaps the toolbox and leaves _floatingLocation at the last
            ' floating spot.
            Location = ConstrainLocation(desiredLocation)
            _floatingLocation = Location
        Else
            Location = CalculateDockLocation(_candidateDockPosition, desiredLocation)
        End If
        BringToFront()
    End Sub

    Private Sub Grip_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        FinishDrag()
    End Sub

    Private Sub Grip_MouseCaptureChanged(sender As Object, e As EventArgs)
        ' Losing capture without a button release still ends the drag. The drop is then handled as
        ' if the mouse had been released.
        If _isDragging AndAlso Not _grip.Capture Then
            FinishDrag()
        End If
    End Sub

    Private Sub FinishDrag()
        If Not _isDragging Then Return
        ' _isDragging is cleared before the capture is released. Releasing capture raises
        ' MouseCaptureChanged, and the cleared flag stops that handler from running FinishDrag a
        ' second time.
        _isDragging = False
        If _grip.Capture Then _grip.Capture = False

        ' The drop point is passed in screen coordinates, so the handler can test it against
        ' windows outside the host.
        Dim externalArgs As New OMRToolWindowDropEventArgs(MousePosition)
        RaiseEvent ExternalDropRequested(Me, externalArgs)
        If externalArgs.Handled Then
            _candidateDockPosition = OMRObjectToolboxDockPosition.Floating
            SaveState()
            Return
        End If

        ' A press and release without 3 pixels of movement restores the original dock or location.
        ' A plain click on the grip therefore changes nothing and is not saved.
        If Not _dragMoved Then
            _dockPosition = _dragOriginalDockPosition
            If _dockPosition = OMRObjectToolboxDockPosition.Floating Then
                Location = ConstrainLocation(_dragOriginalLocation)
                _floatingLocation = Location
            Else
                ApplyDockPosition(_dockPosition)
            End If
            _candidateDockPosition = OMRObjectToolboxDockPosition.Floating
            BringToFront()
            Return
        End If

        ' A real drop away from every edge stores a clamped floating position. A drop near an edge
        ' commits that dock through ApplyDockPosition.
        If _candidateDockPosition = OMRObjectToolboxDockPosition.Floating Then
            _dockPosition = OMRObjectToolboxDockPosition.Floating
            _floatingLocation = ConstrainLocation(Location)
            Location = _floatingLocation
        Else
            ApplyDockPosition(_candidateDockPosition)
        End If

        _candidateDockPosition = OMRObjectToolboxDockPosition.Floating
        SaveState()
        BringToFront()
    End Sub

    Private Function DetectDockCandidate(mouseClient As Point) As OMRObjectToolboxDockPosition
        If _hostControl Is Nothing Then Return OMRObjectToolboxDockPosition.Floating
        Dim snapDistance As Integer = ScaleLogical(SnapLogicalDistance)
        ' Each value is the cursor's distance from one host edge in client coordinates. Math.Abs
        ' also counts a cursor just outside the host; for example, X = -20 gives Left a distance
        ' of 20.
        Dim distances As New Dictionary(Of OMRObjectToolboxDockPosition, Integer) From {
            {OMRObjectToolboxDockPosition.Left, Math.Abs(mouseClient.X)},
            {OMRObjectToolboxDockPosition.Right, Math.Abs(_hostControl.ClientSize.Width - mouseClient.X)},
            {OMRObjectToolboxDockPosition.Top, Math.Abs(mouseClient.Y)},
            {OMRObjectToolboxDockPosition.Bottom, Math.Abs(_hostControl.ClientSize.Height - mouseClient.Y)}
        }

        Dim bestPosition As OMRObjectToolboxDockPosition = OMRObjectToolboxDockPosition.Floating
        Dim bestDistance As Integer = Integer.MaxValue
        For Each pair As KeyValuePair(Of OMRObjectToolboxDockPosition, Integer) In distances
            ' The nearest edge within the snap distance wins, and on a tie the edge met first in
            ' the loop keeps it. For example, with a host 800x600, a snap distance of 32 and the
            ' cursor at (10,300), Left wins at 10; at (400,300) nothing is in range and the result
            ' is Floating.
            If pair.Value <= snapDistance AndAlso pair.Value < bestDistance Then
                bestPosition = pair.Key
                bestDistance = pair.Value
            End If
        Next

        Return bestPosition
    End Function

    Private Sub ApplyDockPosition(dockPosition As OMRObjectToolboxDockPosition)
        If _hostControl Is Nothing OrElse _hostControl.IsDisposed Then Return

        ' The orientation is applied before the location so CalculateDockLocation clamps with the
        ' docked width and height. Any position that is not an edge returns the toolbox to its
        ' saved floating spot.
        Select Case dockPosition
            Case OMRObjectToolboxDockPosition.Top, OMRObjectToolboxDockPosition.Bottom
                ApplyOrientation(OMRObjectToolboxOrientation.Horizontal)
            Case OMRObjectToolboxDockPosition.Left, OMRObjectToolboxDockPosition.Right
                ApplyOrientation(OMRObjectToolboxOrientation.Vertical)
            Case Else
                _dockPosition = OMRObjectToolboxDockPosition.Floating
                Location = ConstrainLocation(_floatingLocation)
                Return
        End Select

        _dockPosition = dockPosition
        ' The current location is passed as the preferred point, so the toolbox keeps its place
        ' along the edge it docks to.
        Location = CalculateDockLocation(dockPosition, Location)
    End Sub

    Private Function CalculateDockLocation(dockPosition As OMRObjectToolboxDockPosition, preferredLocation As Point) As Point
        If _hostControl Is Nothing Then Return preferredLocation

        Dim gap As Integer = ScaleLogical(DockLogicalGap)
        Dim maxX As Integer = Math.Max(0, _hostControl.ClientSize.Width - Width)
        Dim maxY As Integer = Math.Max(0, _hostControl.ClientSize.Height - Height)

        ' Pins one axis to the edge with a gap and clamps the other into range. For example, in an
        ' 800x600 host a 40x466 toolbox with a 4-pixel gap docks Right at X 756, and its Y is
        ' clamped to between 0 and 134. If the toolbox is larger than the host, the maximum
        ' becomes 0 and the gap is cut to 0.
        Select Case dockPosition
            Case OMRObjectToolboxDockPosition.Left
                Return New Point(Math.Min(gap, maxX), Math.Max(0, Math.Min(maxY, preferredLocation.Y)))
            Case OMRObjectToolboxDockPosition.Right
                Return New Point(Math.Max(0, maxX - gap), Math.Max(0, Math.Min(maxY, preferredLocation.Y)))
            Case OMRObjectToolboxDockPosition.Top
                Return New Point(Math.Max(0, Math.Min(maxX, preferredLocation.X)), Math.Min(gap, maxY))
            Case OMRObjectToolboxDockPosition.Bottom
                Return New Point(Math.Max(0, Math.Min(maxX, preferredLocation.X)), Math.Max(0, maxY - gap))
            Case Else
                Return ConstrainLocation(preferredLocation)
        End Select
    End Function

    Private Sub ApplyOrientation(newOrientation As OMRObjectToolboxOrientation)
        _orientation = newOrientation

        ' For example, at 96 DPI with the 15 items added in New, the vertical size is 40 wide and
        ' 10 + 15 * 30 + 6 = 466 tall. Each item takes 28 plus 1 pixel of margin on each side.
        ' contentPadding stays at 3 unscaled, matching the control's Padding.
        Dim buttonSize As Integer = ScaleLogical(ToolButtonLogicalSize)
        Dim buttonGap As Integer = ScaleLogical(ToolButtonLogicalGap)
        Dim gripThickness As Integer = ScaleLogical(GripLogicalThickness)
        Dim contentPadding As Integer = 3
        Dim itemCount As Integer = _itemsHost.Controls.Count

        For Each control As Control In _itemsHost.Controls
            ' Every item, including the palette, is forced to the same square size, so the size
            ' formula below holds for all of them.
            control.Size = New Size(buttonSize, buttonSize)
            control.Margin = New Padding(buttonGap \ 2)
        Next

        If _orientation = OMRObjectToolboxOrientation.Vertical Then
            Size = New Size(ScaleLogical(VerticalLogicalWidth), gripThickness + (itemCount * (buttonSize + buttonGap)) + (contentPadding * 2))
            ' The grip and the item host are positioned after Size is set, because their bounds
            ' are derived from the new ClientSize. Math.Max keeps each dimension at least 1.
            _grip.SetBounds(contentPadding, contentPadding, Math.Max(1, ClientSize.Width - (contentPadding * 2)), gripThickness)
            _itemsHost.FlowDirection = FlowDirection.TopDown
            _itemsHost.SetBounds(contentPadding, contentPadding + gripThickness, Math.Max(1, ClientSize.Width - (contentPadding * 2)), Math.Max(1, ClientSize.Height - gripThickness - (contentPadding * 2)))
        Else
            Size = New Size(gripThickness + (itemCount * (buttonSize + buttonGap)) + (contentPadding * 2), ScaleLogical(HorizontalLogicalHeight))
            _grip.SetBounds(contentPadding, contentPadding, gripThickness, Math.Max(1, ClientSize.Height - (contentPadding * 2)))
            _itemsHost.FlowDirection = FlowDirection.LeftToRight
            _itemsHost.SetBounds(contentPadding + gripThickness, contentPadding, Math.Max(1, ClientSize.Width - gripThickness - (contentPadding * 2)), Math.Max(1, ClientSize.Height - (contentPadding * 2)))
        End If

        ' Reasserted on every layout so the items stay on one line within the computed bounds.
        _itemsHost.WrapContents = False
        _itemsHost.AutoScroll = False
        Invalidate()
    End Sub

    Private Function ConstrainLocation(proposedLocation As Point) As Point
        If _hostControl Is Nothing Then Return proposedLocation
        ' Keeps the whole toolbox inside the host client area. For example, in an 800x600 host a
        ' 40x466 toolbox proposed at (790,-5) becomes (760,0). When the toolbox is larger than the
        ' host, it is pinned to 0 on that axis.
        Dim maxX As Integer = Math.Max(0, _hostControl.ClientSize.Width - Width)
        Dim maxY As Integer = Math.Max(0, _hostControl.ClientSize.Height - Height)
        Return New Point(Math.Max(0, Math.Min(maxX, proposedLocation.X)), Math.Max(0, Math.Min(maxY, proposedLocation.Y)))
    End Function

    Private Function ScaleLogical(logicalValue As Integer) As Integer
        ' DPI values below 96 are treated as 96, so sizes never shrink below their logical values.
        ' For example, at 120 DPI the 28-unit button becomes 35, and the 10-unit grip becomes
        ' CInt(12.5) = 12 because CInt rounds halves to even.
        Dim scale As Integer = Math.Max(96, DeviceDpiOf(Me))
        Return Math.Max(1, CInt(logicalValue * scale / 96.0))
    End Function

    Private Sub HostControl_Resize(sender As Object, e As EventArgs)
        RefreshHostLayout()
    End Sub

    Private Sub LoadState()
        ' With no settings file, the toolbox floats vertically at the location given to Attach.
        If String.IsNullOrWhiteSpace(_settingsFilePath) OrElse Not File.Exists(_settingsFilePath) Then
            _dockPosition = OMRObjectToolboxDockPosition.Floating
            ApplyOrientation(OMRObjectToolboxOrientation.Vertical)
            Location = ConstrainLocation(_floatingLocation)
            Return
        End If

        Try
            Dim values As Dictionary(Of String, String) = ReadSettings(_settingsFilePath)
            Dim savedDock As Integer = 0
            Dim savedOrientation As Integer = 0
            Dim savedX As Integer = _floatingLocation.X
            Dim savedY As Integer = _floatingLocation.Y

            ' A key that is missing keeps its default. A key that is present but does not parse
            ' becomes 0, because Integer.TryParse writes 0 to its output on failure.
            If values.ContainsKey("DockPosition") Then Integer.TryParse(values("DockPosition"), savedDock)
            If values.ContainsKey("Orientation") Then Integer.TryParse(values("Orientation"), savedOrientation)
            If values.ContainsKey("FloatingX") Then Integer.TryParse(values("FloatingX"), savedX)
            If values.ContainsKey("FloatingY") Then Integer.TryParse(values("FloatingY"), savedY)

            ' Numbers outside the enums fall back to Floating and Vertical, so a hand-edited file
            ' cannot produce an undefined state.
            If Not [Enum].IsDefined(GetType(OMRObjectToolboxDockPosition), savedDock) Then savedDock = CInt(OMRObjectToolboxDockPosition.Floating)
            If Not [Enum].IsDefined(GetType(OMRObjectToolboxOrientation), savedOrientation) Then savedOrientation = CInt(OMRObjectToolboxOrientation.Vertical)

            _floatingLocation = New Point(savedX, savedY)
            _dockPosition = CType(savedDock, OMRObjectToolboxDockPosition)
            ' The saved orientation is used only when floating. A docked state gets its
            ' orientation from the edge in ApplyDockPosition, and its position along the edge
            ' comes from the current Location, not from the saved X and Y.
            If _dockPosition = OMRObjectToolboxDockPosition.Floating Then
                ApplyOrientation(CType(savedOrientation, OMRObjectToolboxOrientation))
                Location = ConstrainLocation(_floatingLocation)
            Else
                ApplyDockPosition(_dockPosition)
            End If
        Catch ex As IOException
            _dockPosition = OMRObjectToolboxDockPosition.Floating
            ApplyOrientation(OMRObjectToolboxOrientation.Vertical)
            Location = ConstrainLocation(_floatingLocation)
        Catch ex As UnauthorizedAccessException
            _dockPosition = OMRObjectToolboxDockPosition.Floating
            ApplyOrientation(OMRObjectToolboxOrientation.Vertical)
            Location = ConstrainLocation(_floatingLocation)
        End Try
    End Sub

    Public Sub SaveState()
        If String.IsNullOrWhiteSpace(_settingsFilePath) Then Return
        ' The floating location is refreshed only while floating. A docked toolbox keeps the last
        ' floating position, so it can float there again later.
        If _dockPosition = OMRObjectToolboxDockPosition.Floating Then _floatingLocation = Location
        Try
            Dim dir As String = Path.GetDirectoryName(_settingsFilePath)
            If Not String.IsNullOrWhiteSpace(dir) Then Directory.CreateDirectory(dir)
            ' The keys written here are the ones LoadState reads. The section header is skipped by
            ' ReadSettings. Write failures are ignored, so the toolbox keeps working without
            ' persistence.
            File.WriteAllLines(_settingsFilePath, New String() {
                "[ObjectToolbox]",
                "DockPosition=" & CInt(_dockPosition).ToString(),
                "Orientation=" & CInt(_orientation).ToString(),
                "FloatingX=" & _floatingLocation.X.ToString(),
                "FloatingY=" & _floatingLocation.Y.ToString()
            })
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Private Shared Function ReadSettings(filePath As String) As Dictionary(Of String, String)
        ' Keys are compared case-insensitively, and section headers are skipped, so keys from
        ' every section merge into one map. Blank lines, lines starting with ";" or "#", and lines
        ' with no "=" or with "=" first are all skipped. A later duplicate key overwrites an
        ' earlier one. For example, "  FloatingX = 120 " gives key "FloatingX" and value "120".
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each rawLine As String In File.ReadAllLines(filePath)
            Dim line As String = rawLine.Trim()
            If line.Length = 0 OrElse line.StartsWith(";", StringComparison.Ordinal) OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            If line.StartsWith("[", StringComparison.Ordinal) AndAlso line.EndsWith("]", StringComparison.Ordinal) Then Continue For
            Dim separatorIndex As Integer = line.IndexOf("="c)
            If separatorIndex <= 0 Then Continue For
            Dim key As String = line.Substring(0, separatorIndex).Trim()
            Dim value As String = line.Substring(separatorIndex + 1).Trim()
            values(key) = value
        Next
        Return values
    End Function

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Using borderPen As New Pen(ToolboxBorderColor, 1)
            ' One is subtracted from each side because DrawRectangle with a 1-pixel pen covers
            ' width + 1 pixels, so this keeps the border inside the client area.
            e.Graphics.DrawRectangle(borderPen, 0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        End Using
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _eyedropperButton IsNot Nothing Then RemoveHandler _eyedropperButton.Click, AddressOf EyedropperButton_Click
            ' Unsubscribing keeps the host's Resize event from calling into the disposed toolbox.
            ' The ToolTip is not a child control, so it is disposed here explicitly.
            If _hostControl IsNot Nothing Then RemoveHandler _hostControl.Resize, AddressOf HostControl_Resize
            _toolTip.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
