' Builds the dockable tool bar of the OMR designer form the first time the form is shown, and
' keeps several tool modes (Cursor, Multi-Select, Pan, Focus, Move) switched against one another.
' Each Set…Mode method follows the same path. It updates a Boolean flag on the form and the
' matching button's IsActive state and icon. It then sends the tool name, move/resize permissions
' and cursor data URIs to UserControlomrPageDesigner1. The setters switch other modes off only
' when enabling, so disabling never cascades and the calls do not recurse into each other. Events
' raised by the designer for pan hand state and move axis flow back into the button icons.
Option Explicit On
Option Infer Off
Option Strict On
Option Compare Binary

Imports System
Imports System.Windows.Forms
Imports Microsoft.Win32

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Created on the first Shown event and Nothing before then, so code using it must allow for a
    ''' missing button.
    ''' </summary>
    Private _omrMeasurementToolsButton As OMRDockableToolButton

    ''' <summary>
    ''' True while the Cursor (safe Select) tool is the current mode. It is set by SetOMRCursorMode
    ''' and cleared when Multi-Select or Move is enabled.
    ''' </summary>
    Private _omrCursorModeEnabled As Boolean
    ''' <summary>
    ''' Cursor images are kept as data URIs and handed to the designer. They are first filled on
    ''' Shown, and each mode setter fetches its own URI again if the field is still Nothing or
    ''' whitespace.
    ''' </summary>
    Private _omrCursorDataUri As String
    ''' <summary>
    ''' Unlike the other cursors, this one is never loaded from an icon file; it is always assigned
    ''' from an inline data URI literal.
    ''' </summary>
    Private _omrObjectMultiSelectCursorDataUri As String
    Private _omrPanOpenHandCursorDataUri As String
    Private _omrPanClosedHandCursorDataUri As String
    Private _omrFocusCursorDataUri As String

    ''' <summary>
    ''' Runs on Shown. The guard below makes the build happen once: if the handler runs again, the
    ''' existing bar is kept and no buttons or designer event handlers are added a second time.
    ''' </summary>
    Private Sub FormOMRDesigner_InitializeDockableToolBar(sender As Object, e As EventArgs) Handles Me.Shown

        If _omrDockableToolBar IsNot Nothing Then Return

        _omrDockableToolBar = New OMRDockableToolBar With {
            .Name = "OMRFloatingToolsBar",
            .Visible = True
        }

        _omrCursorButton = New OMRDockableToolButton With {
            .Name = "ButtonCursorTool",
            .AccessibleName = "Cursor",
            .AccessibleDescription = "Returns the scene to the safe Select state. Move and Resize permissions are disabled."
        }
        _omrCursorButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath("cursor.png"))
        ' Cursor starts active because the initial mode is Cursor; SetOMRCursorMode(True) at the
        ' end of this method brings the flags and designer into line with it.
        _omrCursorButton.IsActive = True
        AddHandler _omrCursorButton.Click, AddressOf OMRCursorButton_Click
        ' Items are added to the bar in the order they are built here.
        _omrDockableToolBar.AddToolItem(_omrCursorButton, "Cursor - Select objects without moving or resizing them")

        _omrObjectMultiSelectButton = New OMRDockableToolButton With {
            .Name = "ButtonObjectMultiSelect",
            .AccessibleName = "Multi-Select",
            .AccessibleDescription = "Drag a rectangle on the page to select several objects."
        }
        _omrObjectMultiSelectButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath("multi_select.png"))
        AddHandler _omrObjectMultiSelectButton.Click, AddressOf OMRObjectMultiSelectButton_Click
        _omrDockableToolBar.AddToolItem(_omrObjectMultiSelectButton, "Multi-Select - drag a rectangle to select several objects")

        _omrAnswerSheetSmartFieldsButton = New OMRDockableToolButton With {
            .Name = "ButtonAnswerSheetSmartFields",
            .AccessibleName = "Smart Fields",
            .AccessibleDescription = "Open the shared reserved-words list and draw selected text on the answer sheet."
        }
        _omrAnswerSheetSmartFieldsButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath("star.png"))
        AddHandler _omrAnswerSheetSmartFieldsButton.Click, AddressOf OMRAnswerSheetSmartFieldsButton_Click
        _omrDockableToolBar.AddToolItem(_omrAnswerSheetSmartFieldsButton, "Smart Fields - Open reserved words and draw selected text")

        _omrPanButton = New OMRDockableToolButton With {
            .Name = "ButtonScenePanHand",
            .AccessibleName = "Pan",
            .AccessibleDescription = "Locks scene object interaction and pans the complete viewport. MouseDown shows the closed hand; MouseUp restores the open hand."
        }
        ' Pan starts with the open-hand icon; it switches to the closed hand only through
        ' ViewportScenePanHandStateChanged while pan mode is on.
        SetOMRPanButtonImage(False)
        AddHandler _omrPanButton.Click, AddressOf OMRPanButton_Click
        _omrDockableToolBar.AddToolItem(_omrPanButton, "Pan - drag the scene while all design objects remain protected")

        _omrFocusButton = New OMRDockableToolButton With {
            .Name = "ButtonFocusWheel",
            .AccessibleName = "Focus",
            .AccessibleDescription = "Mouse wheel focuses the pointed scene location and centers it. Reverse wheel restores the previous zoom and viewport position."
        }
        _omrFocusButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath("Focus.png"))
        AddHandler _omrFocusButton.Click, AddressOf OMRFocusButton_Click
        _omrDockableToolBar.AddToolItem(_omrFocusButton, "Focus - wheel up centers and zooms the pointed location; wheel down restores the previous view")

        _omrMoveButton = New OMRDockableToolButton With {
            .Name = "ButtonMoveTool",
            .AccessibleName = "Move Tool",
            .AccessibleDescription = "Allows moving existing unlocked objects only while this tool is active. No modifier = free movement, Ctrl = horizontal only, Shift = vertical only."
        }
        ' Starts with the idle icon, because "inactive" matches no case in SetOMRMoveButtonImage
        ' and so falls through to moveoico.png.
        SetOMRMoveButtonImage("inactive")
        AddHandler _omrMoveButton.Click, AddressOf OMRMoveButton_Click
        _omrDockableToolBar.AddToolItem(_omrMoveButton, "Move Tool - No modifier: free; Ctrl: horizontal; Shift: vertical")

        _omrBubbleSelectionButton = New OMRDockableToolButton With {
            .Name = "ButtonBubbleSelection",
            .AccessibleName = "Bubble Selection",
            .AccessibleDescription = "Click an exact Bubble to select it and create its independent pink correction object."
        }
        _omrBubbleSelectionButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath("magicselectiontool.png"))
        AddHandler _omrBubbleSelectionButton.Click, AddressOf OMRBubbleSelectionButton_Click
        _omrDockableToolBar.AddToolItem(_omrBubbleSelectionButton, "Bubble Selection/Pink Fill - click an exact Bubble to select and color it")

        _omrResizeButton = New OMRDockableToolButton With {
            .Name = "ButtonResizeTool",
            .AccessibleName = "Resize Tool",
            .AccessibleDescription = "Allows resizing existing unlocked objects only while this tool is active."
        }
        SetOMRResizeButtonImage("none")
        AddHandler _omrResizeButton.Click, AddressOf OMRResizeButton_Click
        _omrDockableToolBar.AddToolItem(_omrResizeButton, "Resize Tool - resizing is disabled until this tool is active")

        _omrRulerButton = New OMRDockableToolButton With {
            .Name = "ButtonMeasurementRuler",
            .AccessibleName = "Measurement Ruler",
            .AccessibleDescription = "Cycles the 150 mm screen-only ruler through horizontal, vertical, and hidden states. Ctrl+drag resizes it; Ctrl+click flips the tick edge."
        }
        SetOMRRulerButtonImage()
        AddHandler _omrRulerButton.Click, AddressOf OMRRulerButton_Click
        _omrDockableToolBar.AddToolItem(_omrRulerButton, "Ruler - click cycles orientation; drag moves; Ctrl+drag resizes; Ctrl+click flips tick marks")

        _omrMeasurementToolsButton = New OMRDockableToolButton With {
            .Name = "ButtonMeasurementTools",
            .AccessibleName = "Measurement Tools",
            .AccessibleDescription = "Opens screen-only tools for distance, page position, center guides, and symmetric offsets."
        }
        SetOMRMeasurementToolsButtonImage()
        AddHandler _omrMeasurementToolsButton.Click, AddressOf OMRMeasurementToolsButton_Click
        _omrDockableToolBar.AddToolItem(_omrMeasurementToolsButton, "Measurement Tools - distances, positions, centers and symmetry")

        ' The tag picture button is added before Attach, so every item is on the bar when it is
        ' attached to the workspace.
        OMRTagPicture_AddToolButton()
        ' Attaches the bar to this form, the workspace panel and the three workspace resize-handle
        ' labels; BringToFront then puts it at the top of its parent's z-order.
        _omrDockableToolBar.Attach(Me, PanelWorkspace, LabelTopWorkspaceResizeHandle, LabelLeftWorkspaceResizeHandle, LabelRightWorkspaceResizeHandle)
        _omrDockableToolBar.BringToFront()

        ' When the designer control is absent, the wiring below is skipped. The bar is still
        ' built, and the final SetOMRCursorMode call only updates flags and buttons.
        If UserControlomrPageDesigner1 IsNot Nothing Then
            AddHandler UserControlomrPageDesigner1.RuntimeMoveAxisChanged, AddressOf OMRPageDesigner_RuntimeMoveAxisChanged
            AddHandler UserControlomrPageDesigner1.RuntimeResizeAxisChanged, AddressOf OMRPageDesigner_RuntimeResizeAxisChanged
            AddHandler UserControlomrPageDesigner1.RuntimeDocumentNavigationCompleted, AddressOf OMRPageDesigner_RuntimeDocumentNavigationCompleted
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerObjectSelected, AddressOf OMRPageDesigner_RuntimeObjectSelected
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerSelectionCleared, AddressOf OMRPageDesigner_RuntimeSelectionCleared
            AddHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMRPageDesigner_WebViewReady

            ' Puts the designer into the same state the Cursor tool uses: move and resize
            ' disallowed, Select tool, pan and focus off, and ruler mode set to 0.
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
            UserControlomrPageDesigner1.SetViewportScenePanMode(False)
            UserControlomrPageDesigner1.SetRuntimeMeasurementRulerMode(0)
            ' The flag stops the pan hand handler from being attached twice; the other AddHandler
            ' calls rely on the toolbar guard at the top instead.
            If Not _omrPanHandStateHooked Then
                AddHandler UserControlomrPageDesigner1.ViewportScenePanHandStateChanged, AddressOf OMRPageDesigner_ViewportScenePanHandStateChanged
                _omrPanHandStateHooked = True
            End If
            ' The hand URIs are stored so that SetOMRScenePanMode can send them again without
            ' reloading the icon files.
            _omrPanOpenHandCursorDataUri = GetOMRToolbarCursorDataUri("hand_open.png")
            _omrPanClosedHandCursorDataUri = GetOMRToolbarCursorDataUri("hand_closed.png")
            UserControlomrPageDesigner1.ConfigureViewportScenePanHandCursorDataUris(_omrPanOpenHandCursorDataUri, _omrPanClosedHandCursorDataUri)

            _omrFocusCursorDataUri = GetOMRToolbarCursorDataUri("Focus.png")
            UserControlomrPageDesigner1.ConfigureViewportFocusCursorDataUri(_omrFocusCursorDataUri)
            UserControlomrPageDesigner1.SetViewportFocusMode(False)

            _omrCursorDataUri = GetOMRToolbarCursorDataUri("cursor.png")
            UserControlomrPageDesigner1.ConfigureRuntimeSelectCursorDataUri(_omrCursorDataUri)

            ' The multi-select cursor comes from an inline literal rather than an icon file; the
            ' same literal is the fallback in SetOMRObjectMultiSelectMode.
            _omrObjectMultiSelectCursorDataUri = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEAAAABACAYAAACqaXHeAAAACXBIWXMAAAA8AAAAPAHqLqiNAAAAGXRFWHRTb2Z0d2FyZQB3d3cuaW5rc2NhcGUub3Jnm+48GgAACLVJREFUeJztm3tQVNcdx7+/u7ssRFRQXqIYBLUSBEVQQypqsJoYRaNxFWW01hC0k0nbmU47mTrTSWfadPpPO5PJpIlNok1SURfB9yu+CNYHsMvTwRc6ovJYfCDswt7dvff0D3aZVVi4d7m7mCmfv+7ec37n/M53z/7u7/7OLDDMMMMM838MDbUDShI9OzvGIQq/IBFLQCyQiBWrVOLHD0qLHnmy+fELkJqniWCPswDkErAEgOrZDqxerRbnehJB7XsPfUN0mu4nDlF8l8THm0CIdG/TaIOuadScrdNiSQYoXhC4PwD4bV/j/KgEmJCuC7JZsQaEXEFkGQSinj1MaIubPLU6a+2GqNi4ydMAYPuvtlZ3WizJjNECT2P+KAQIT3snhUTKtfNsAxFC3JrYiOCRVZlLl1nm/+yNVLVaM9/dTnAIGgAgoMvT2C+sAKGputEaUVxPRLkQkerexhGZpiROr1m5Nidm3PgJM/uyv3fn9k2etyYAgAic9jTPCyfAuFm6VBFiHhjLAdEItyZx5OiQyiXLVvDpCxelqVSqRf2Nc3BffiOAKQBEFRN3eer3QggwMWlDKK+x6wD2vgiW7P5wIhXXNC0x6cbq7J/Hh0VGzJIynsNu52/frEsCAAJONVUU3vXUdwgF+IiLTKnJBFEeD9tKAAFujbawiCjD4reWq9PmzZ/FETdOzsg/nD1lYAyvAQAYfdVfX78LEJaSHa2GYyPjareC0ST3NpVafSd1bnrD8nfWJY4cHZLu7Rxnjx95yXn5MLjDfLi/vv4RQKdTRd4SXwdRHuBYxQA1WE+rNSwiqmLZap12RtqcFKJnRZGLqbnxnqWjYwYAMLCdt24d5/vr71MBwmasm6pSC1twi20G0TPJilYbWDc7Y0Hrm1mrkkYEB3v9bT/Pwb176gHEAIAK6p0D9VdcgNiFmwOtHeYsxigPEBaBoSdZIaL2mNhJVW+v3xg+KX5KAoAEJecWRMFxrbYyAQAYUNJk3Fs3kI1iAkSl6F5hHNvU1W7OBTAWbntcqw2sy1i05OHirJWpAQHaDKXmfJ6yCyUGURTnAgBHrN/g52JQAoyZmzNKY7dlg2ETI/ZTtzWDIzJNmppwbcXa7OiJsXGKftOeOHmokHNePuVg00ux8UqAnmTFzucAGOH22H4+WZnveRRledr2pKXtyeMUACDGdjcaD3dKsZMsgNLJitIc2ptfB2AhAHAc+1Kq3QAC+C5ZURLGGKsyXIlzfqxuNBQapdr2KcCEdF2Q3YZfg9VuA+jlZww06ltz0uc3LF21Jjl41CjFHl+DodpQViEIwiwAIMIXcmx7CTBmbs4oB8+fB5DidtsSNT6mdIVufXBCUnIagMmDcVhpjhUVWJ2XXVbBsVuObS8BNA7+d8y5eK1Wey1j0RutmW8tnxkU9NLrCviqOJ0W82NTc2MqABBB31Z5oE2Ofe+fAMNiANAGBl3966c7XiGiaYp46iOOHdhfA2ABAJAoSnr2u8P1vkXdT3MmqkQmCoNzz/eUlhSPBwAGXG+qKCyRa99LAEY4DgA8z0/78Je5DYW7vynuMltkbSs5VJRdMW7/zbaq/54/c0Wu7Y262lq73TYZADjQV3BPPyWiev7G6Oj4MgZ1JoAYURRDG+7Ux545cQTVhtIroWHhbeGRUZF9jOMV5ZcvlH+347Ppdptt/N3b9Q8zly6PkmO/65+fXG9/2vYyADvTaDZbHtRa5PrQS4COpht2S/S8b4Kp8yER4gEaC0Bt7mifaLx8MfLMicP15vb2mthJk0M0AQGBcid0UX75Qvl//vV5EgAtAD57y9aWceMnREu1t3Z1movyv4sGEEDAwZbyfV9748eAByM9aS9oI4AgtyY+LCLK6PYeL/mQxVh60fDtF58lAggEYFu3Obfy1YyFc+Q4fnT/vpLTxw5lAIAIWtpq1J+QY+9CstMhM98O0XKatQA+ANh09zZXJSdLtyEpeOTIMf2No8TiAeDD99+7ylu7EhnhvimOYqHXexWwvToa83ZXKLX4e3du3/z7n/84xbmAPzUbCz7yZh1Oe++RsyuUWjwAfPq3vxTX36hbAEDkmBjXX9V3IJQ6HKWo1NULGePyAKxCd2BzYR0bEVH5yGRKcd7nc97dVp322rzZ3kzkcNitv9+6pYuBhRLoZLNR/+ZgHO8jEfIK1mwoPNdiLFjPi44ogLYCVOtsC3xkMr2K7sXb1m3OrfJ28QDww5lTRgYW2j0rJL/2ekIpAXpoqzzQ1mLU72gx6pOJxEwAewA4ACA8IsLo7bZ3ce74UVfMMY214dAg3VVeADd6dgUIegBoNZlmWszmJ94OaGpuvGfuaJ8JAAzs31ev6m2DddKXAvRAhB3Oy8CThwqrvR3HWfImQFrJWwp+EaC5vOA8wOoA4FLx2RjGmOyc3ZuStxT8IgAAMKKvAcDhcMTV1VbXyLV3lrwjAeklbyn4TQCNStgJwAoAR/T5HXLtvSl5S8FvAjwoLXoEQhEAND24nyonGPYqeRuklbyl4DcBAO+DobPkrQbklbyl4FcBvAmGgyl5S8GvAgDyg2FVeWmFIAgTAfklbyn4XQC5wfBYkd51vt8VYAvIV9ofvwsgJxh2WsyPW1uaXQce+oaa3V5nkZ7wuwCA9GB4tFBfA+ebpaDAi09fDIkAUoNh2cWScQBAxG60Ggsu+MKXIREAGDgYXr9aW2u32aZ2d+a+hBclbykMmQADBcMj+/e4fu8OQYVvfeXHkAnQXzDkrV2W+3fvdmd+oIOtZfpmX/kxZAIAnoPh6aOHjQALBgABvgl+LoZUgObygmIGXAeAS8XnYgRRcDCRicVnvg93dmlojcf3vvRhyP8xEpmy5gMQPgG6/+jAEQTe2pXobN7eYiz42JfzD+kOAIAWbsznAC4BgJ3vmtazeEKlRkv/8PX8vc4G/U6TQRwdHZ8vQm0nIAgMjSC2y64JfK/l8h7Zh53DDDPMMMPI4H/xYdvM9+YoTAAAAABJRU5ErkJggg=="
            UserControlomrPageDesigner1.ConfigureRuntimeMultiSelectCursorDataUri(_omrObjectMultiSelectCursorDataUri)
        End If

        ' Finishes through the normal mode path so that flags, buttons and designer all end in the
        ' Cursor state.
        SetOMRCursorMode(True)

    End Sub

    ''' <summary>
    ''' Selects or leaves the Cursor tool. Enabling switches off Multi-Select, Pan and Focus through
    ''' their own setters, then forces the designer to Select with move and resize off. Disabling
    ''' only clears the flag and the button and leaves the designer unchanged.
    ''' </summary>
    Private Sub SetOMRCursorMode(ByVal enabled As Boolean)

        ' Multi-Select is turned off before the flag is set. Its disable path only resets the
        ' designer tool to Select and does not touch the cursor state.
        If enabled AndAlso _omrObjectMultiSelectModeEnabled Then SetOMRObjectMultiSelectMode(False)
        _omrCursorModeEnabled = enabled
        If enabled AndAlso _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If
        If enabled AndAlso _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        If _omrCursorButton IsNot Nothing Then _omrCursorButton.IsActive = enabled

        ' The designer is configured after the other modes are shut down, so this Select call and
        ' cursor URI come last and win.
        If enabled AndAlso UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
            ' If the URI was never loaded (for example, this runs before Shown filled it), it is
            ' fetched from cursor.png here.
            If String.IsNullOrWhiteSpace(_omrCursorDataUri) Then
                _omrCursorDataUri = GetOMRToolbarCursorDataUri("cursor.png")
            End If
            UserControlomrPageDesigner1.ConfigureRuntimeSelectCursorDataUri(_omrCursorDataUri)
        End If

    End Sub

    ''' <summary>
    ''' Turns rectangle multi-select on or off. The flag and button change even when the designer is
    ''' missing or disposed; only the designer calls are skipped in that case.
    ''' </summary>
    Private Sub SetOMRObjectMultiSelectMode(ByVal enabled As Boolean)

        _omrObjectMultiSelectModeEnabled = enabled

        If _omrObjectMultiSelectButton IsNot Nothing Then _omrObjectMultiSelectButton.IsActive = enabled

        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Return

        If enabled Then
            ' Object MultiSelect is mutually exclusive with Pan and Focus.
            _omrCursorModeEnabled = False
            ' Enabling Multi-Select also drops the Cursor tool and the designer's move and resize
            ' permissions.
            If _omrCursorButton IsNot Nothing Then _omrCursorButton.IsActive = False
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False
            If _omrPanModeEnabled Then SetOMRScenePanMode(False)
            If _omrFocusModeEnabled Then SetOMRFocusMode(False)
            ' Pan and focus are also switched off directly on the designer, so the viewport is
            ' cleared even when the form's flags were already False and the setters above were
            ' skipped.
            UserControlomrPageDesigner1.SetViewportScenePanMode(False)
            UserControlomrPageDesigner1.SetViewportFocusMode(False)
            If String.IsNullOrWhiteSpace(_omrObjectMultiSelectCursorDataUri) Then _omrObjectMultiSelectCursorDataUri = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEAAAABACAYAAACqaXHeAAAACXBIWXMAAAA8AAAAPAHqLqiNAAAAGXRFWHRTb2Z0d2FyZQB3d3cuaW5rc2NhcGUub3Jnm+48GgAACLVJREFUeJztm3tQVNcdx7+/u7ssRFRQXqIYBLUSBEVQQypqsJoYRaNxFWW01hC0k0nbmU47mTrTSWfadPpPO5PJpIlNok1SURfB9yu+CNYHsMvTwRc6ovJYfCDswt7dvff0D3aZVVi4d7m7mCmfv+7ec37n/M53z/7u7/7OLDDMMMMM838MDbUDShI9OzvGIQq/IBFLQCyQiBWrVOLHD0qLHnmy+fELkJqniWCPswDkErAEgOrZDqxerRbnehJB7XsPfUN0mu4nDlF8l8THm0CIdG/TaIOuadScrdNiSQYoXhC4PwD4bV/j/KgEmJCuC7JZsQaEXEFkGQSinj1MaIubPLU6a+2GqNi4ydMAYPuvtlZ3WizJjNECT2P+KAQIT3snhUTKtfNsAxFC3JrYiOCRVZlLl1nm/+yNVLVaM9/dTnAIGgAgoMvT2C+sAKGputEaUVxPRLkQkerexhGZpiROr1m5Nidm3PgJM/uyv3fn9k2etyYAgAic9jTPCyfAuFm6VBFiHhjLAdEItyZx5OiQyiXLVvDpCxelqVSqRf2Nc3BffiOAKQBEFRN3eer3QggwMWlDKK+x6wD2vgiW7P5wIhXXNC0x6cbq7J/Hh0VGzJIynsNu52/frEsCAAJONVUU3vXUdwgF+IiLTKnJBFEeD9tKAAFujbawiCjD4reWq9PmzZ/FETdOzsg/nD1lYAyvAQAYfdVfX78LEJaSHa2GYyPjareC0ST3NpVafSd1bnrD8nfWJY4cHZLu7Rxnjx95yXn5MLjDfLi/vv4RQKdTRd4SXwdRHuBYxQA1WE+rNSwiqmLZap12RtqcFKJnRZGLqbnxnqWjYwYAMLCdt24d5/vr71MBwmasm6pSC1twi20G0TPJilYbWDc7Y0Hrm1mrkkYEB3v9bT/Pwb176gHEAIAK6p0D9VdcgNiFmwOtHeYsxigPEBaBoSdZIaL2mNhJVW+v3xg+KX5KAoAEJecWRMFxrbYyAQAYUNJk3Fs3kI1iAkSl6F5hHNvU1W7OBTAWbntcqw2sy1i05OHirJWpAQHaDKXmfJ6yCyUGURTnAgBHrN/g52JQAoyZmzNKY7dlg2ETI/ZTtzWDIzJNmppwbcXa7OiJsXGKftOeOHmokHNePuVg00ux8UqAnmTFzucAGOH22H4+WZnveRRledr2pKXtyeMUACDGdjcaD3dKsZMsgNLJitIc2ptfB2AhAHAc+1Kq3QAC+C5ZURLGGKsyXIlzfqxuNBQapdr2KcCEdF2Q3YZfg9VuA+jlZww06ltz0uc3LF21Jjl41CjFHl+DodpQViEIwiwAIMIXcmx7CTBmbs4oB8+fB5DidtsSNT6mdIVufXBCUnIagMmDcVhpjhUVWJ2XXVbBsVuObS8BNA7+d8y5eK1Wey1j0RutmW8tnxkU9NLrCviqOJ0W82NTc2MqABBB31Z5oE2Ofe+fAMNiANAGBl3966c7XiGiaYp46iOOHdhfA2ABAJAoSnr2u8P1vkXdT3MmqkQmCoNzz/eUlhSPBwAGXG+qKCyRa99LAEY4DgA8z0/78Je5DYW7vynuMltkbSs5VJRdMW7/zbaq/54/c0Wu7Y262lq73TYZADjQV3BPPyWiev7G6Oj4MgZ1JoAYURRDG+7Ux545cQTVhtIroWHhbeGRUZF9jOMV5ZcvlH+347Ppdptt/N3b9Q8zly6PkmO/65+fXG9/2vYyADvTaDZbHtRa5PrQS4COpht2S/S8b4Kp8yER4gEaC0Bt7mifaLx8MfLMicP15vb2mthJk0M0AQGBcid0UX75Qvl//vV5EgAtAD57y9aWceMnREu1t3Z1movyv4sGEEDAwZbyfV9748eAByM9aS9oI4AgtyY+LCLK6PYeL/mQxVh60fDtF58lAggEYFu3Obfy1YyFc+Q4fnT/vpLTxw5lAIAIWtpq1J+QY+9CstMhM98O0XKatQA+ANh09zZXJSdLtyEpeOTIMf2No8TiAeDD99+7ylu7EhnhvimOYqHXexWwvToa83ZXKLX4e3du3/z7n/84xbmAPzUbCz7yZh1Oe++RsyuUWjwAfPq3vxTX36hbAEDkmBjXX9V3IJQ6HKWo1NULGePyAKxCd2BzYR0bEVH5yGRKcd7nc97dVp322rzZ3kzkcNitv9+6pYuBhRLoZLNR/+ZgHO8jEfIK1mwoPNdiLFjPi44ogLYCVOtsC3xkMr2K7sXb1m3OrfJ28QDww5lTRgYW2j0rJL/2ekIpAXpoqzzQ1mLU72gx6pOJxEwAewA4ACA8IsLo7bZ3ce74UVfMMY214dAg3VVeADd6dgUIegBoNZlmWszmJ94OaGpuvGfuaJ8JAAzs31ev6m2DddKXAvRAhB3Oy8CThwqrvR3HWfImQFrJWwp+EaC5vOA8wOoA4FLx2RjGmOyc3ZuStxT8IgAAMKKvAcDhcMTV1VbXyLV3lrwjAeklbyn4TQCNStgJwAoAR/T5HXLtvSl5S8FvAjwoLXoEQhEAND24nyonGPYqeRuklbyl4DcBAO+DobPkrQbklbyl4FcBvAmGgyl5S8GvAgDyg2FVeWmFIAgTAfklbyn4XQC5wfBYkd51vt8VYAvIV9ofvwsgJxh2WsyPW1uaXQce+oaa3V5nkZ7wuwCA9GB4tFBfA+ebpaDAi09fDIkAUoNh2cWScQBAxG60Ggsu+MKXIREAGDgYXr9aW2u32aZ2d+a+hBclbykMmQADBcMj+/e4fu8OQYVvfeXHkAnQXzDkrV2W+3fvdmd+oIOtZfpmX/kxZAIAnoPh6aOHjQALBgABvgl+LoZUgObygmIGXAeAS8XnYgRRcDCRicVnvg93dmlojcf3vvRhyP8xEpmy5gMQPgG6/+jAEQTe2pXobN7eYiz42JfzD+kOAIAWbsznAC4BgJ3vmtazeEKlRkv/8PX8vc4G/U6TQRwdHZ8vQm0nIAgMjSC2y64JfK/l8h7Zh53DDDPMMMPI4H/xYdvM9+YoTAAAAABJRU5ErkJggg=="
            UserControlomrPageDesigner1.ConfigureRuntimeMultiSelectCursorDataUri(_omrObjectMultiSelectCursorDataUri)
            ' Set last because SetOMRScenePanMode(False) and SetOMRFocusMode(False) each set the
            ' tool to Select, which would overwrite MultiSelect if it were set earlier.
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("MultiSelect")
        Else
            ' Disabling returns the designer to Select without turning Cursor back on;
            ' SetOMRCursorMode reaches this branch when Cursor is chosen.
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
        End If

    End Sub

    ''' <summary>
    ''' Turns viewport panning on or off. Enabling first switches off Multi-Select and Focus. In
    ''' both directions the pointer is reset to the open hand, and the designer is put into Select
    ''' with move and resize off before the pan mode is applied.
    ''' </summary>
    Private Sub SetOMRScenePanMode(ByVal enabled As Boolean)

        If enabled AndAlso _omrObjectMultiSelectModeEnabled Then SetOMRObjectMultiSelectMode(False)
        If enabled AndAlso _omrFocusModeEnabled Then SetOMRFocusMode(False)
        _omrPanModeEnabled = enabled
        ' Each pan session starts with the pointer open; the closed state only comes from a later
        ' hand-state event.
        _omrPanPointerClosed = False

        If _omrPanButton IsNot Nothing Then _omrPanButton.IsActive = enabled
        SetOMRPanButtonImage(False)

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
            If String.IsNullOrWhiteSpace(_omrPanOpenHandCursorDataUri) Then
                _omrPanOpenHandCursorDataUri = GetOMRToolbarCursorDataUri("hand_open.png")
            End If
            If String.IsNullOrWhiteSpace(_omrPanClosedHandCursorDataUri) Then
                _omrPanClosedHandCursorDataUri = GetOMRToolbarCursorDataUri("hand_closed.png")
            End If
            ' Both hand URIs are configured before the pan mode changes, so the designer has both
            ' images at hand when panning starts.
            UserControlomrPageDesigner1.ConfigureViewportScenePanHandCursorDataUris(_omrPanOpenHandCursorDataUri, _omrPanClosedHandCursorDataUri)
            UserControlomrPageDesigner1.SetViewportScenePanMode(enabled)
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the designer's pan hand in the button icon. For example, while pan is on, a press
    ''' raises IsClosed=True and the button shows hand_closed.png; a release raises False and it
    ''' returns to hand_open.png. When pan is off or no args arrive, the open hand is forced.
    ''' </summary>
    Private Sub OMRPageDesigner_ViewportScenePanHandStateChanged(ByVal sender As Object, ByVal e As OMRScenePanHandStateChangedEventArgs)

        If Not _omrPanModeEnabled OrElse e Is Nothing Then
            _omrPanPointerClosed = False
            SetOMRPanButtonImage(False)
            Return
        End If

        _omrPanPointerClosed = e.IsClosed
        SetOMRPanButtonImage(e.IsClosed)

    End Sub

    ''' <summary>
    ''' Loads the image from the icon path again on every call, and returns without doing anything
    ''' before the button exists.
    ''' </summary>
    Private Sub SetOMRPanButtonImage(ByVal isClosed As Boolean)

        If _omrPanButton Is Nothing Then Return
        Dim iconFileName As String = If(isClosed, "hand_closed.png", "hand_open.png")
        _omrPanButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath(iconFileName))

    End Sub

    ''' <summary>
    ''' Turns wheel focus on or off, in the same way as SetOMRScenePanMode. Enabling shuts off
    ''' Multi-Select and Pan, and the designer is reset to Select with move and resize off whatever
    ''' the value of enabled.
    ''' </summary>
    Private Sub SetOMRFocusMode(ByVal enabled As Boolean)

        If enabled AndAlso _omrObjectMultiSelectModeEnabled Then SetOMRObjectMultiSelectMode(False)
        If enabled AndAlso _omrPanModeEnabled Then SetOMRScenePanMode(False)
        _omrFocusModeEnabled = enabled

        If _omrFocusButton IsNot Nothing Then _omrFocusButton.IsActive = enabled

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
            If String.IsNullOrWhiteSpace(_omrFocusCursorDataUri) Then
                _omrFocusCursorDataUri = GetOMRToolbarCursorDataUri("Focus.png")
            End If
            UserControlomrPageDesigner1.ConfigureViewportFocusCursorDataUri(_omrFocusCursorDataUri)
            UserControlomrPageDesigner1.SetViewportFocusMode(enabled)
        End If

    End Sub

    ''' <summary>
    ''' Grants or removes the designer's move permission. Enabling switches off Multi-Select and the
    ''' Cursor tool but leaves Pan and Focus as they are. The icon becomes move.png ("free") or
    ''' moveoico.png ("inactive") until axis events arrive.
    ''' </summary>
    Private Sub SetOMRMoveMode(ByVal enabled As Boolean)

        If enabled AndAlso _omrObjectMultiSelectModeEnabled Then SetOMRObjectMultiSelectMode(False)
        _omrMoveModeEnabled = enabled
        If enabled Then
            _omrCursorModeEnabled = False
            If _omrCursorButton IsNot Nothing Then _omrCursorButton.IsActive = False
        End If

        If _omrMoveButton IsNot Nothing Then _omrMoveButton.IsActive = enabled
        SetOMRMoveButtonImage(If(enabled, "free", "inactive"))

        If UserControlomrPageDesigner1 IsNot Nothing Then
            ' An active line-creation tool is left in place when Move is enabled; otherwise the
            ' designer tool goes back to Select.
            If enabled AndAlso Not UserControlomrPageDesigner1.RuntimeLineCreationToolActive Then
                UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
            End If
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = enabled
        End If

        ' Runs after the designer's move flag has been updated, on both enable and disable.
        RefreshObjectSnapActivationForManipulation()

    End Sub

    ''' <summary>
    ''' Axis events only change the icon while Move mode is on; otherwise the idle icon is kept.
    ''' e.Axis is passed as text to SetOMRMoveButtonImage.
    ''' </summary>
    Private Sub OMRPageDesigner_RuntimeMoveAxisChanged(ByVal sender As Object, ByVal e As OMRRuntimeMoveAxisChangedEventArgs)

        If Not _omrMoveModeEnabled OrElse e Is Nothing Then
            SetOMRMoveButtonImage("inactive")
            Return
        End If

        SetOMRMoveButtonImage(e.Axis)

    End Sub

    ''' <summary>
    ''' Maps an axis name to an icon. The input is made null-safe, trimmed and lower-cased, so " X "
    ''' selects horizontalmove.png, while Nothing, "inactive" or any unknown text keeps
    ''' moveoico.png.
    ''' </summary>
    Private Sub SetOMRMoveButtonImage(ByVal axis As String)

        If _omrMoveButton Is Nothing Then Return
        Dim iconFileName As String = "moveoico.png"
        Select Case (If(axis, String.Empty)).Trim().ToLowerInvariant()
            Case "free", "both"
                iconFileName = "move.png"
            Case "x", "horizontal"
                iconFileName = "horizontalmove.png"
            Case "y", "vertical"
                iconFileName = "verticalmove.png"
        End Select
        _omrMoveButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath(iconFileName))

    End Sub

End Class
