''' <summary>Drives the keystroke overlay (FrmTutorialKeystrokes) for the main window.</summary>
Public NotInheritable Class TutorialKeystrokesController
	Implements IMessageFilter

	''' <summary>
	''' Both pairs are watched because Windows sends key presses made with Alt held, and the Alt key
	''' itself, as the SYS variants rather than the plain key messages.
	''' </summary>
	Private Const WM_KEYDOWN As Integer = &H100
	Private Const WM_KEYUP As Integer = &H101
	Private Const WM_SYSKEYDOWN As Integer = &H104
	Private Const WM_SYSKEYUP As Integer = &H105
	''' <summary>
	''' Gap in pixels between the overlay's bottom edge and the client bottom in the default
	''' placement.
	''' </summary>
	Private Const OverlayMargin As Integer = 16

	Private ReadOnly ownerForm As Form
	Private ReadOnly toggle As CheckBox
	Private overlay As FrmTutorialKeystrokes
	Private filterInstalled As Boolean
	''' <summary>
	''' Stays Empty until the overlay raises TutorialBoundsCommitted; from then on PlaceOverlay uses
	''' it instead of bottom centre.
	''' </summary>
	Private committedBounds As Rectangle = Rectangle.Empty
	''' <summary>
	''' Union of the Control, Shift and Alt flags currently held, built from the key messages this
	''' filter sees.
	''' </summary>
	Private heldModifiers As Keys = Keys.None
	''' <summary>
	''' True while the overlay shows only held modifiers, false once a full combination has been
	''' shown.
	''' </summary>
	Private showingModifiersOnly As Boolean

	''' <summary>Binds the overlay to the check box; the current check state is applied at once.</summary>
	Public Sub New(owner As Form, toggleCheckBox As CheckBox)
		If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
		If toggleCheckBox Is Nothing Then Throw New ArgumentNullException(NameOf(toggleCheckBox))
		ownerForm = owner
		toggle = toggleCheckBox
		AddHandler toggle.CheckedChanged, AddressOf Toggle_CheckedChanged
		AddHandler ownerForm.Resize, AddressOf OwnerForm_Resize
		AddHandler ownerForm.FormClosed, AddressOf OwnerForm_FormClosed
		' Applied at once, so a box that starts checked shows the overlay and installs the filter
		' without waiting for a change.
		ApplyEnabled(toggle.Checked)
	End Sub

	Private Sub Toggle_CheckedChanged(sender As Object, e As EventArgs)
		ApplyEnabled(toggle.Checked)
	End Sub

	Private Sub ApplyEnabled(enabled As Boolean)
		' Nothing is created or shown once the owner form has been disposed.
		If ownerForm.IsDisposed Then Return

		If enabled Then
			EnsureOverlay()
			overlay.ResetTutorialKeys()
			overlay.Show()
			overlay.BringToFront()
			' The flag keeps a repeated enable from adding the same filter twice and pairs each
			' add with exactly one removal.
			If Not filterInstalled Then
				Application.AddMessageFilter(Me)
				filterInstalled = True
			End If
		Else
			If filterInstalled Then
				Application.RemoveMessageFilter(Me)
				filterInstalled = False
			End If
			' Key-ups are not seen while the filter is off, so a stale flag would otherwise prefix
			' the next combination.
			heldModifiers = Keys.None
			If overlay IsNot Nothing AndAlso Not overlay.IsDisposed Then
				overlay.ResetTutorialKeys()
				overlay.Hide()
			End If
		End If
	End Sub

	Private Sub EnsureOverlay()
		' A live overlay is reused; one that has been disposed is replaced by a new one.
		If overlay IsNot Nothing AndAlso Not overlay.IsDisposed Then Return

		overlay = New FrmTutorialKeystrokes()
		AddHandler overlay.TutorialBoundsCommitted, AddressOf Overlay_TutorialBoundsCommitted
		ownerForm.Controls.Add(overlay)
		PlaceOverlay()
	End Sub

	''' <summary>The overlay keeps the place the user dragged it to; until then it sits bottom centre.</summary>
	Private Sub PlaceOverlay()
		If overlay Is Nothing OrElse overlay.IsDisposed Then Return

		Dim target As Rectangle = committedBounds
		' Example: a client of 800x600 and an overlay of 200x40 give left (800-200)\2=300 and top
		' 600-40-16=544.
		If target.IsEmpty Then
			Dim client As Rectangle = ownerForm.ClientRectangle
			target = New Rectangle(client.Left + (client.Width - overlay.Width) \ 2,
				client.Bottom - overlay.Height - OverlayMargin,
				overlay.Width,
				overlay.Height)
		End If
		' Dragged and default bounds both pass through ConstrainToParent, so every resize
		' re-checks the stored position too.
		overlay.Bounds = overlay.ConstrainToParent(target)
	End Sub

	Private Sub Overlay_TutorialBoundsCommitted(sender As Object, e As EventArgs)
		committedBounds = overlay.Bounds
	End Sub

	Private Sub OwnerForm_Resize(sender As Object, e As EventArgs)
		PlaceOverlay()
	End Sub

	Private Sub OwnerForm_FormClosed(sender As Object, e As FormClosedEventArgs)
		' The filter and all handlers are removed so the application-wide filter list no longer
		' holds this controller after its form closes.
		If filterInstalled Then
			Application.RemoveMessageFilter(Me)
			filterInstalled = False
		End If
		RemoveHandler toggle.CheckedChanged, AddressOf Toggle_CheckedChanged
		RemoveHandler ownerForm.Resize, AddressOf OwnerForm_Resize
		RemoveHandler ownerForm.FormClosed, AddressOf OwnerForm_FormClosed
		If overlay IsNot Nothing AndAlso Not overlay.IsDisposed Then
			RemoveHandler overlay.TutorialBoundsCommitted, AddressOf Overlay_TutorialBoundsCommitted
			overlay.Dispose()
		End If
		overlay = Nothing
	End Sub

	''' <summary>Shows each key press on the overlay; the keys are only watched, never consumed.</summary>
	Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
		' Every path returns False, so each message still reaches its normal target.
		If overlay Is Nothing OrElse overlay.IsDisposed OrElse Not overlay.Visible Then Return False

		Dim isDown As Boolean = m.Msg = WM_KEYDOWN OrElse m.Msg = WM_SYSKEYDOWN
		Dim isUp As Boolean = m.Msg = WM_KEYUP OrElse m.Msg = WM_SYSKEYUP
		If Not isDown AndAlso Not isUp Then Return False

		' The virtual key code sits in the low 16 bits of WParam; for example, 0x10 becomes
		' Keys.ShiftKey.
		Dim keyCode As Keys = CType(CInt(m.WParam.ToInt64() And &HFFFFL), Keys)
		Dim modifier As Keys = ModifierOf(keyCode)

		If modifier <> Keys.None Then
			If isDown Then
				' Auto-repeat of a modifier still held leaves a shown combination in place.
				If (heldModifiers And modifier) = modifier AndAlso Not showingModifiersOnly Then Return False
				heldModifiers = heldModifiers Or modifier
				' A held modifier stays on screen until it is released or another key follows.
				overlay.ShowTutorialKeys(FormatKeys(heldModifiers, Keys.None), True)
			Else
				' A release clears only that modifier's flag and leaves any others that are still
				' held.
				heldModifiers = heldModifiers And Not modifier
				' A combination already shown stays until its own delay ends.
				If Not showingModifiersOnly Then Return False
				If heldModifiers <> Keys.None Then
					overlay.ShowTutorialKeys(FormatKeys(heldModifiers, Keys.None), True)
				Else
					overlay.ResetTutorialKeys()
				End If
			End If
			' A press leaves the mode set; a release keeps it only while other modifiers remain.
			' The early returns above leave the flag unchanged.
			showingModifiersOnly = isDown OrElse heldModifiers <> Keys.None
			Return False
		End If

		' Releasing an ordinary key changes nothing, so a combination such as "Ctrl + S" stays
		' shown.
		If isDown Then
			overlay.ShowTutorialKeys(FormatKeys(heldModifiers, keyCode), False)
			showingModifiersOnly = False
		End If
		Return False
	End Function

	''' <summary>
	''' Left, right and generic virtual keys map to the same flag; every other key returns None and
	''' takes the ordinary path.
	''' </summary>
	Private Shared Function ModifierOf(keyCode As Keys) As Keys
		Select Case keyCode
			Case Keys.ControlKey, Keys.LControlKey, Keys.RControlKey
				Return Keys.Control
			Case Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey
				Return Keys.Shift
			Case Keys.Menu, Keys.LMenu, Keys.RMenu
				Return Keys.Alt
			Case Else
				Return Keys.None
		End Select
	End Function

	''' <summary>Builds the key line, e.g. "Ctrl + Shift + S".</summary>
	Private Shared Function FormatKeys(modifiers As Keys, keyCode As Keys) As String
		Dim parts As New List(Of String)()
		' The order is always Ctrl, Alt, Shift, whatever order the keys were pressed in.
		If (modifiers And Keys.Control) <> 0 Then parts.Add("Ctrl")
		If (modifiers And Keys.Alt) <> 0 Then parts.Add("Alt")
		If (modifiers And Keys.Shift) <> 0 Then parts.Add("Shift")
		' With Keys.None this gives a modifier-only line such as "Ctrl + Shift"; with no modifiers
		' either, it returns an empty string.
		If keyCode <> Keys.None Then parts.Add(KeyName(keyCode))
		Return String.Join(" + ", parts)
	End Function

	Private Shared Function KeyName(keyCode As Keys) As String
		Select Case keyCode
			' Digit keys show as the digit itself: D5 gives '0'+5, so "5" rather than the enum
			' name "D5".
			Case Keys.D0 To Keys.D9
				Return ChrW(AscW("0"c) + (keyCode - Keys.D0)).ToString()
			Case Keys.Return
				Return "Enter"
			Case Keys.Escape
				Return "Esc"
			Case Keys.Back
				Return "Backspace"
			' Next and Prior share their values with PageDown and PageUp, so Enum.ToString could
			' return either name; explicit text keeps the output fixed.
			Case Keys.Next
				Return "PageDown"
			Case Keys.Prior
				Return "PageUp"
			Case Else
				' All remaining keys use the enum name, so Keys.A gives "A" and Keys.F5 gives
				' "F5".
				Return keyCode.ToString()
		End Select
	End Function

End Class
