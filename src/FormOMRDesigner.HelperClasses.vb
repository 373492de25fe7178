' Nested helper types let the designer form work with the property grid, the canvas and native
' window messages. Grid-facing types turn edits into calls on the owning form instead of changing
' layout data themselves. Most of those calls point the hierarchy selection at the Empty Object's
' folder tag and then queue a named hierarchy commit. Plain data classes carry object bounds, live
' dock constraints, move-delta limits, canvas item state and color-menu targets between the form's
' methods. Native-window subclasses and a message filter watch menu, keyboard and paint messages
' and call back into the form or a supplied delegate.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    Partial Private NotInheritable Class OMRDOCK_DockPropertyDescriptor
        Inherits PropertyDescriptor

        ''' <summary>
        ''' Grid input is accepted only when an owner exists and the value converts to an Int32
        ''' under the invariant culture that matches a declared OMREmptyChildDockMode member. A
        ''' failed conversion or an undeclared number, for example 99 when no member has that value,
        ''' returns with nothing applied and no event raised. ValueChanged fires only after the
        ''' owner has applied the mode for _objectId.
        ''' </summary>
        Public Overrides Sub SetValue(component As Object, value As Object)
            If _owner Is Nothing OrElse value Is Nothing Then Return

            Dim valueInteger As Integer
            Try
                valueInteger = Convert.ToInt32(value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return
            End Try
            If Not [Enum].IsDefined(GetType(OMREmptyChildDockMode), valueInteger) Then Return

            Dim mode As OMREmptyChildDockMode = CType(valueInteger, OMREmptyChildDockMode)

            _owner.OMRDOCK_SetObjectDockModeFromProperty(_objectId, mode)
            OnValueChanged(component, System.EventArgs.Empty)

        End Sub

        ''' <summary>
        ''' Returning False means the grid never treats this value as changed from its default, and
        ''' designer serialization skips it.
        ''' </summary>
        Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Width and Height are clamped at zero, so inverted edges such as Left 30 and Right 20 give a
    ''' width of 0 rather than -10.
    ''' </summary>
    Private NotInheritable Class OMRDOCK_ObjectBounds
        Public Property Left As Double
        Public Property Top As Double
        Public Property Right As Double
        Public Property Bottom As Double
        Public ReadOnly Property Width As Double
            Get
                Return Math.Max(0.0, Right - Left)
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Math.Max(0.0, Bottom - Top)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One object's edges captured together with its dock mode. ObjectId starts as an empty string
    ''' rather than Nothing.
    ''' </summary>
    Private NotInheritable Class OMRDOCK_LiveConstraint
        Public Property ObjectId As String = String.Empty
        Public Property Left As Double
        Public Property Top As Double
        Public Property Right As Double
        Public Property Bottom As Double
        Public Property DockMode As OMREmptyChildDockMode

    End Class

    ''' <summary>
    ''' The ±1,000,000 defaults leave the delta effectively unbounded until a caller narrows it. For
    ''' example, MaxDeltaX of 12.5 limits a rightward move to 12.5 units.
    ''' </summary>
    Private NotInheritable Class OMREMPTY_MoveRange
        Public Property MinDeltaX As Double = -1.0E+06
        Public Property MaxDeltaX As Double = 1.0E+06
        Public Property MinDeltaY As Double = -1.0E+06
        Public Property MaxDeltaY As Double = 1.0E+06
    End Class

    ''' <summary>
    ''' ChildIds is created per instance, so callers can add IDs without a null check. The Min/Max
    ''' delta fields carry per-item move limits alongside the geometry.
    ''' </summary>
    Private NotInheritable Class OMREMPTY_CanvasItem
        Public Property Id As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property X As Double
        Public Property Y As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property ColorHex As String = "#4285F4"
        Public Property Locked As Boolean
        Public Property Visible As Boolean
        Public Property MinDeltaX As Double
        Public Property MaxDeltaX As Double
        Public Property MinDeltaY As Double
        Public Property MaxDeltaY As Double
        Public Property ChildIds As New List(Of String)
    End Class

    ''' <summary>
    ''' Pairs an Empty Object ID with the preset a color menu entry applies to it.
    ''' </summary>
    Private NotInheritable Class OMREMPTY_ColorMenuTarget
        Public Property EmptyId As String = String.Empty
        Public Property Preset As OMREmptyObjectDisplayColor
    End Class

    ''' <summary>
    ''' The grid reflects over these public properties, and the attributes group and label them.
    ''' Transform and color setters leave geometry and color writes to the owner methods, while
    ''' name, visibility and lock setters select this Empty's folder tag and queue a hierarchy
    ''' commit themselves.
    ''' </summary>
    Private NotInheritable Class OMREMPTY_PropertyAdapter
        Private ReadOnly _owner As FormOMRDesigner
        Private ReadOnly _empty As OMRDesignGroupLayoutItem
        Private ReadOnly _layout As OMRTemplateLayoutDefinition

        Public Sub New(owner As FormOMRDesigner, emptyItem As OMRDesignGroupLayoutItem, layout As OMRTemplateLayoutDefinition)
            _owner = owner
            _empty = emptyItem
            _layout = layout
        End Sub

        <Category("General"), DisplayName("Name"), System.ComponentModel.Description("User-visible Empty Object name shown in Layers.")>
        Public Property Name As String
            Get
                Return _empty.Name
            End Get
            Set(value As String)
                ' Input is trimmed first, so " Box " becomes "Box". Blank input, or input
                ' identical to the current name, returns without queuing a commit. The comparison
                ' is ordinal, so a change of letter case alone still counts as a rename.
                Dim clean As String = If(value, String.Empty).Trim()
                If clean.Length = 0 OrElse String.Equals(clean, _empty.Name, StringComparison.Ordinal) Then Return
                _empty.Name = clean
                ' Raises the schema version to at least 28 but never lowers it: 12 becomes 28,
                ' while 30 stays 30.
                _layout.SchemaVersion = Math.Max(_layout.SchemaVersion, 28)
                _owner.OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(_empty.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit("Rename Empty Object")
            End Set
        End Property

        <Category("General"), DisplayName("ID"), [ReadOnly](True)>
        Public ReadOnly Property Id As String
            Get
                Return _empty.Id
            End Get
        End Property

        <Category("Hierarchy"), DisplayName("Parent Folder"), [ReadOnly](True)>
        Public ReadOnly Property ParentFolder As String
            Get
                ' When no group matches ParentFolderId, the lookup yields Nothing and the grid
                ' shows an empty string.
                Dim parentGroup As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(_layout, _empty.ParentFolderId)
                Return If(parentGroup Is Nothing, String.Empty, parentGroup.Name)
            End Get

        End Property

        <Category("Appearance"), DisplayName("Display Color"), System.ComponentModel.Description("Designer-only Empty Object color. The color is never printed or exported.")>
        Public Property DisplayColor As OMREmptyObjectDisplayColor
            Get
                ' The stored ARGB value is snapped to the nearest preset, so a color outside the
                ' preset list is shown as its closest preset. Setting a value writes through the
                ' owner with an undo-style label.
                Return OMREMPTY_GetNearestPreset(_empty.ColorArgb)
            End Get
            Set(value As OMREmptyObjectDisplayColor)
                _owner.OMREMPTY_SetDisplayColor(_empty, value, "Change Empty Object display color")
            End Set
        End Property

        <Category("Transform"), DisplayName("X (mm)"), System.ComponentModel.Description("Designer-only Empty origin X. Changing it moves child objects by the same horizontal delta.")>
        Public Property Xmm As Double
            Get
                Return _empty.EmptyLeftMm
            End Get
            Set(value As Double)
                ' Each axis setter passes the other current coordinate unchanged, so one grid edit
                ' moves the Empty along a single axis only.
                _owner.OMREMPTY_MoveEmptyTo(_empty, value, _empty.EmptyTopMm, "Move Empty Object horizontally")
            End Set
        End Property

        <Category("Transform"), DisplayName("Y (mm)"), System.ComponentModel.Description("Designer-only Empty origin Y. Changing it moves child objects by the same vertical delta.")>
        Public Property Ymm As Double
            Get
                Return _empty.EmptyTopMm
            End Get
            Set(value As Double)
                _owner.OMREMPTY_MoveEmptyTo(_empty, _empty.EmptyLeftMm, value, "Move Empty Object vertically")
            End Set
        End Property

        <Category("Transform"), DisplayName("Width (mm)"), System.ComponentModel.Description("Designer-only Empty gizmo width. Resizing it never resizes child objects.")>
        Public Property WidthMm As Double
            Get
                Return _empty.EmptyWidthMm
            End Get
            Set(value As Double)
                ' As with position, the untouched dimension is passed back as it stands, so
                ' editing width keeps the current height.
                _owner.OMREMPTY_ResizeEmptyTo(_empty, value, _empty.EmptyHeightMm, "Resize Empty Object width")
            End Set
        End Property

        <Category("Transform"), DisplayName("Height (mm)"), System.ComponentModel.Description("Designer-only Empty gizmo height. Resizing it never resizes child objects.")>
        Public Property HeightMm As Double
            Get
                Return _empty.EmptyHeightMm
            End Get
            Set(value As Double)
                _owner.OMREMPTY_ResizeEmptyTo(_empty, _empty.EmptyWidthMm, value, "Resize Empty Object height")
            End Set
        End Property

        <Category("State"), DisplayName("Visible"), System.ComponentModel.Description("Shows or hides Empty children while preserving their previous visibility.")>
        Public Property IsVisible As Boolean
            Get
                Return _empty.IsVisible
            End Get
            Set(value As Boolean)
                ' Returning early when the value is unchanged keeps a commit from being queued for
                ' a no-op. If the owner reports that the visibility could not be applied, neither
                ' the selection nor a commit is changed.
                If _empty.IsVisible = value Then Return
                If Not _owner.OMRHIER_ApplyFolderVisibilityState(_empty, value) Then Return
                _owner.OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(_empty.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit(If(value, "Show Empty Object contents", "Hide Empty Object contents"))
            End Set
        End Property

        <Category("State"), DisplayName("Locked"), System.ComponentModel.Description("Locks or unlocks Empty children while preserving their previous lock state.")>
        Public Property IsLocked As Boolean
            Get
                Return _empty.IsLocked
            End Get
            Set(value As Boolean)
                ' The same guard order as visibility: no-op edits and refused lock changes stop
                ' before selection and commit.
                If _empty.IsLocked = value Then Return
                If Not _owner.OMRHIER_ApplyFolderLockState(_empty, value) Then Return
                _owner.OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(_empty.Id)
                _owner.OMRHIER_QueueHierarchyPropertyCommit(If(value, "Lock Empty Object contents", "Unlock Empty Object contents"))
            End Set
        End Property

        <Category("Hierarchy"), DisplayName("Child Count"), [ReadOnly](True)>
        Public ReadOnly Property ChildCount As Integer
            Get
                Return OMRDesignHierarchy.GetGroupMemberCount(_layout, _empty.Id)
            End Get
        End Property

        <Category("Output"), DisplayName("Printable"), [ReadOnly](True)>
        Public ReadOnly Property Printable As Boolean
            Get
                ' Always False and read-only, so the grid reports Empty Objects as never part of
                ' printed output.
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Subclasses the window that receives the native main menu's messages, so the owner form can
    ''' refresh item states and run commands.
    ''' </summary>
    Private NotInheritable Class NativeMainMenuMessageWindow
        Inherits NativeWindow
        Private ReadOnly OwnerForm As FormOMRDesigner

        Public Sub New(owner As FormOMRDesigner)
            OwnerForm = owner
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' WM_INITMENUPOPUP arrives before a popup opens, so states are refreshed just before
            ' the user sees them.
            If m.Msg = OMRNM_WM_INITMENUPOPUP Then
                If OwnerForm IsNot Nothing AndAlso Not OwnerForm.IsDisposed Then
                    OwnerForm.OMRNM_UpdateNativeMenuStates()
                End If
            ElseIf m.Msg = OMRNM_WM_COMMAND AndAlso m.LParam = IntPtr.Zero Then
                ' The command ID is the low word of WParam, so &H10123 yields 291. Handled
                ' commands set Result to zero and skip default processing, while unhandled ones
                ' fall through to the base window procedure.
                Dim commandId As Integer = CInt(m.WParam.ToInt64() And &HFFFFL)
                If OwnerForm IsNot Nothing AndAlso Not OwnerForm.IsDisposed AndAlso OwnerForm.OMRNM_HandleNativeMenuCommand(commandId) Then
                    m.Result = IntPtr.Zero
                    Return
                End If
            End If

            MyBase.WndProc(m)

        End Sub
    End Class

    ''' <summary>
    ''' Tracks whether Alt is physically held for object snapping by watching both plain and system
    ''' key messages for the generic, left and right Alt key codes.
    ''' </summary>
    Private NotInheritable Class OMRObjectSnapAltMessageFilter
        Implements IMessageFilter

        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_KEYUP As Integer = &H101
        Private Const WM_SYSKEYDOWN As Integer = &H104
        Private Const WM_SYSKEYUP As Integer = &H105
        Private Const VK_MENU As Integer = &H12
        Private Const VK_LMENU As Integer = &HA4
        Private Const VK_RMENU As Integer = &HA5

        Private ReadOnly _owner As FormOMRDesigner

        Public Sub New(owner As FormOMRDesigner)
            _owner = owner
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return False
            If m.Msg <> WM_KEYDOWN AndAlso m.Msg <> WM_KEYUP AndAlso m.Msg <> WM_SYSKEYDOWN AndAlso m.Msg <> WM_SYSKEYUP Then Return False

            ' The virtual-key code is taken from the low 16 bits of WParam.
            Dim key As Integer = CInt(m.WParam.ToInt64() And &HFFFFL)
            If key <> VK_MENU AndAlso key <> VK_LMENU AndAlso key <> VK_RMENU Then Return False

            If m.Msg = WM_SYSKEYDOWN OrElse m.Msg = WM_KEYDOWN Then
                ' Key-down counts only while the owner is the active form, but key-up always
                ' clears the state, so Alt released over another window still resets snapping.
                If Form.ActiveForm Is _owner Then _owner.SetObjectSnapPhysicalAltState(True)
            ElseIf m.Msg = WM_SYSKEYUP OrElse m.Msg = WM_KEYUP Then
                _owner.SetObjectSnapPhysicalAltState(False)
            End If

            ' Always returns False, so the filter only observes and every key message still
            ' reaches its normal target.
            Return False
        End Function
    End Class

    Private NotInheritable Class OMRLIST_BufferedLayersListView
        Inherits ListView

        Public Sub New()
            ' Double buffering reduces flicker when the layers list redraws.
            DoubleBuffered = True
        End Sub
    End Class

    ''' <summary>
    ''' Subclasses an existing grid view's window so extra drawing can follow each paint.
    ''' </summary>
    Private NotInheritable Class OMRLIST_PropertyGridStripeNativeWindow
        Inherits NativeWindow

        Private Const WM_PAINT As Integer = &HF
        Private ReadOnly _gridView As Control
        Private ReadOnly _paintCallback As Action(Of Control)

        Public Sub New(gridView As Control, paintCallback As Action(Of Control))
            If gridView Is Nothing Then Throw New ArgumentNullException(NameOf(gridView))
            If paintCallback Is Nothing Then Throw New ArgumentNullException(NameOf(paintCallback))
            _gridView = gridView
            _paintCallback = paintCallback
            ' Reading Handle creates the control's handle if it does not exist yet, so the
            ' subclass is attached immediately.
            AssignHandle(gridView.Handle)
        End Sub

        Protected Overrides Sub WndProc(ByRef messageValue As Message)
            ' The base procedure paints first, so the callback draws on top of the finished grid.
            ' It is skipped once the grid view is disposed.
            MyBase.WndProc(messageValue)
            If messageValue.Msg = WM_PAINT AndAlso _gridView IsNot Nothing AndAlso Not _gridView.IsDisposed AndAlso _paintCallback IsNot Nothing Then
                _paintCallback.Invoke(_gridView)
            End If
        End Sub
    End Class

    Partial Private NotInheritable Class OMRLIST_CharacterColorOverridesDialog
        Inherits Form

        ''' <summary>
        ''' Dialog state for per-character color overrides on a text item, with controls held in
        ''' read-only fields.
        ''' </summary>
        Private ReadOnly _textItem As OMRTextLayoutItem
        Private ReadOnly _textElements As List(Of String)

        Private ReadOnly LabelInstructions As Label
        Private ReadOnly LabelCharacterPosition As Label
        Private ReadOnly TextBoxCharacterPosition As TextBox
        Private ReadOnly LabelCharacterPreviewCaption As Label
        Private ReadOnly LabelCharacterPreview As Label
        Private ReadOnly LabelSelectedColorCaption As Label
        Private ReadOnly PanelSelectedColor As Panel
        Private ReadOnly LabelSelectedColorHex As Label
        Private ReadOnly ButtonChooseColor As Button
        Private ReadOnly ButtonApplyCharacterColor As Button
        Private ReadOnly ButtonRemoveCharacterColor As Button
        Private ReadOnly ButtonClose As Button
        Private ReadOnly LabelExistingOverrides As Label
        Private ReadOnly ListViewCharacterOverrides As ListView
        Private ReadOnly LabelStatus As Label

        ''' <summary>
        ''' The setter is private, so only the dialog itself can mark changes, and callers read the
        ''' flag after it closes.
        ''' </summary>
        Public Property HasChanges As Boolean
            Get
                Return _hasChanges
            End Get
            Private Set(value As Boolean)
                _hasChanges = value
            End Set
        End Property

    End Class

End Class
