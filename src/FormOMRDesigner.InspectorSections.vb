' Builds the designer's two sidebar sections, a Layers list with bulk lock/hide buttons and an
' owner-drawn four-column list view, and a Properties area with a selected-object header, a
' property grid and a preset-button strip. The build methods create the controls, store them in
' form fields and attach event handlers that live in other parts of this class. The property grid
' gets alternating-row striping through a native window hook. That hook is installed after the
' grid's handle is created, dropped when the handle is destroyed, and detached before any
' reinstall, so at most one hook is held at a time in OMRLIST_PropertyGridStripeHook.
Option Strict On
Option Explicit On
Option Infer Off

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Pixel offset of the lock and visibility icons from the top-left of their 30px host cell, so
    ''' the lock icon lands at (2,2).
    ''' </summary>
    Private Const SelectedObjectStateIconPanelInset As Integer = 2
    ''' <summary>
    ''' Horizontal step between the two state icons: 18 + 2 inset puts the visibility icon at x =
    ''' 20, matching the location it is given when created.
    ''' </summary>
    Private Const OMRLIST_SelectedObjectStateIconSlotWidth As Integer = 18
    ''' <summary>
    ''' Fourth column of the layers list, created alongside the other three in
    ''' OMRLIST_CreateLayersSection.
    ''' </summary>
    Private OMRLIST_ColumnType As ColumnHeader
    Private OMRLIST_InspectorInstalled As Boolean
    Private OMRLIST_IsUpdatingColumnWidths As Boolean
    Private OMRLIST_LayoutNormalizationRunning As Boolean
    Private OMRLIST_PanelPropertiesHeader As Panel
    Private OMRLIST_PanelPropertiesPresetButtonsHost As Panel
    Private OMRLIST_PanelSelectedObjectProperties As Panel
    Private OMRLIST_PreferredSplitterDistance As Integer
    Private OMRLIST_SplitterDistanceInitialized As Boolean
    ''' <summary>
    ''' Subclass of the property grid's inner view that paints the row stripes; it is Nothing
    ''' whenever no hook is attached, set only by the install routine and cleared only by the detach
    ''' routine.
    ''' </summary>
    Private OMRLIST_PropertyGridStripeHook As OMRLIST_PropertyGridStripeNativeWindow

    ''' <summary>
    ''' Direct user32 call; wBar picks which scroll bar of hWnd is affected and bShow shows or hides
    ''' it, returning the native success flag.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowScrollBar")>
    Private Shared Function OMRLIST_NativeShowScrollBar(hWnd As IntPtr, wBar As Integer, bShow As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Callers get False instead of an exception when the entry point is missing, so they can go on
    ''' without native scroll bar control.
    ''' </summary>
    Private Shared Function OMRLIST_ShowScrollBar(hWnd As IntPtr, wBar As Integer, bShow As Boolean) As Boolean
        Try
            Return OMRLIST_NativeShowScrollBar(hWnd, wBar, bShow)
        Catch ex As EntryPointNotFoundException
            ' Windows Forms on Mono has no ShowScrollBar; the list keeps its own scroll bars.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assigns OMRLIST_PanelLayers, the bulk buttons, their menus and tooltip, the list view and
    ''' its columns to form fields. These controls are the ones the handlers wired here later read.
    ''' </summary>
    Private Sub OMRLIST_CreateLayersSection()
        OMRLIST_PanelLayers = New Panel With {
            .Name = "PanelLayersSectionListView",
            .Dock = DockStyle.Fill,
            .BackColor = OMRLIST_ColorLayersBackground,
            .Padding = New Padding(1)
        }
        ' The 26px header strip holds the title on the left and the two bulk-action buttons on the
        ' right.
        Dim omrlistPanelLayersHeader As New Panel With {
            .Name = "PanelLayersHeaderListView",
            .Dock = DockStyle.Top,
            .Height = 26,
            .BackColor = OMRLIST_ColorSectionHeader,
            .Padding = New Padding(0)
        }
        Dim omrlistLabelLayersTitle As New Label With {
            .Name = "LabelLayersTitleListView",
            .Text = "Layers",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold),
            .ForeColor = OMRLIST_ColorSectionHeaderText,
            .BackColor = OMRLIST_ColorSectionHeader,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 4, 0)
        }
        ' Two 50% columns in a 50px strip give each button a cell of about 25px, and the 2px
        ' margin leaves roughly a 21px square for the zoomed icon.
        Dim omrlistTableLayersHeaderActions As New TableLayoutPanel With {
            .Name = "TableLayersHeaderActionsListView",
            .Dock = DockStyle.Right,
            .Width = 50,
            .Height = 26,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = OMRLIST_ColorSectionHeader,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        With omrlistTableLayersHeaderActions
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        End With
        ' Icon-only button: the image is drawn as a zoomed background, and TabStop is off so
        ' keyboard focus skips it.
        OMRLIST_ButtonLockAll = New Button With {
            .Name = "ButtonLayersLockAll",
            .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = OMRLIST_ColorSectionHeader,
            .ForeColor = OMRLIST_ColorSectionHeaderText,
            .BackgroundImage = OMRLIST_ImageLocked,
            .BackgroundImageLayout = ImageLayout.Zoom,
            .Margin = New Padding(2),
            .Padding = New Padding(2),
            .TabStop = False,
            .Cursor = Cursors.Hand
        }
        ' The flat border is removed, and hover and press get slightly lighter greys than the
        ' header so the button still gives feedback.
        OMRLIST_ButtonLockAll.FlatAppearance.BorderSize = 0
        OMRLIST_ButtonLockAll.FlatAppearance.MouseOverBackColor = Color.FromArgb(80, 80, 80)
        OMRLIST_ButtonLockAll.FlatAppearance.MouseDownBackColor = Color.FromArgb(96, 96, 96)
        OMRLIST_ButtonHideAll = New Button With {
            .Name = "ButtonLayersHideAll",
            .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = OMRLIST_ColorSectionHeader,
            .ForeColor = OMRLIST_ColorSectionHeaderText,
            .BackgroundImage = OMRLIST_ImageHidden,
            .BackgroundImageLayout = ImageLayout.Zoom,
            .Margin = New Padding(2),
            .Padding = New Padding(2),
            .TabStop = False,
            .Cursor = Cursors.Hand
        }
        OMRLIST_ButtonHideAll.FlatAppearance.BorderSize = 0
        OMRLIST_ButtonHideAll.FlatAppearance.MouseOverBackColor = Color.FromArgb(80, 80, 80)
        OMRLIST_ButtonHideAll.FlatAppearance.MouseDownBackColor = Color.FromArgb(96, 96, 96)
        ' The tooltip is registered with the form's components container, so it is disposed
        ' together with the rest of the form's components.
        OMRLIST_LayersHeaderToolTip = New ToolTip(components)
        OMRLIST_LayersHeaderToolTip.SetToolTip(OMRLIST_ButtonLockAll, "Lock all objects")
        OMRLIST_LayersHeaderToolTip.SetToolTip(OMRLIST_ButtonHideAll, "Hide all objects")
        ' Both menus are created with no items and attached as the buttons' right-click menus.
        ' Their Opening handlers run each time one is about to show.
        OMRLIST_LockByTypeMenu = New ContextMenuStrip With {
            .Name = "ContextMenuLayersLockByType",
            .ImageScalingSize = New Size(FloatingImageButtonSize, FloatingImageButtonSize),
            .ShowImageMargin = True,
            .ShowCheckMargin = False
        }
        OMRLIST_VisibilityByTypeMenu = New ContextMenuStrip With {
            .Name = "ContextMenuLayersVisibilityByType",
            .ImageScalingSize = New Size(FloatingImageButtonSize, FloatingImageButtonSize),
            .ShowImageMargin = True,
            .ShowCheckMargin = False
        }
        AddHandler OMRLIST_LockByTypeMenu.Opening, AddressOf OMRLIST_LockByTypeMenu_Opening
        AddHandler OMRLIST_VisibilityByTypeMenu.Opening, AddressOf OMRLIST_VisibilityByTypeMenu_Opening
        OMRLIST_ButtonLockAll.ContextMenuStrip = OMRLIST_LockByTypeMenu
        OMRLIST_ButtonHideAll.ContextMenuStrip = OMRLIST_VisibilityByTypeMenu
        AddHandler OMRLIST_ButtonLockAll.Click, AddressOf OMRLIST_LockAllObjects_Click
        AddHandler OMRLIST_ButtonHideAll.Click, AddressOf OMRLIST_HideAllObjects_Click
        ' The lock button goes in column 0 and the hide button in column 1, fixing their
        ' left-to-right order.
        omrlistTableLayersHeaderActions.Controls.Add(OMRLIST_ButtonLockAll, 0, 0)
        omrlistTableLayersHeaderActions.Controls.Add(OMRLIST_ButtonHideAll, 1, 0)
        omrlistPanelLayersHeader.Controls.Add(omrlistLabelLayersTitle)
        omrlistPanelLayersHeader.Controls.Add(omrlistTableLayersHeaderActions)
        ' Bringing the button strip to the front keeps it drawn and clickable above the
        ' Fill-docked title label it shares the header with.
        omrlistTableLayersHeaderActions.BringToFront()
        ' Runs only after both bulk buttons exist, since it updates their appearance.
        OMRLIST_UpdateBulkActionButtonsVisual()
        ' With OwnerDraw on, the DrawColumnHeader, DrawItem and DrawSubItem handlers attached
        ' below do all header and row painting. HideSelection is off so the selected layer stays
        ' highlighted when focus moves to the canvas or the grid.
        OMRLIST_ListViewDesignerObjects = New OMRLIST_BufferedLayersListView With {
            .Name = "ListViewDesignerObjects",
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .MultiSelect = False,
            .HideSelection = False,
            .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .BorderStyle = BorderStyle.None,
            .BackColor = OMRLIST_ColorLayersBackground,
            .ForeColor = OMRLIST_ColorBodyText,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .Scrollable = True,
            .ShowItemToolTips = True,
            .UseCompatibleStateImageBehavior = False,
            .OwnerDraw = True
        }
        ' The two icon columns are 36px wide with empty header text; their content comes from the
        ' owner-draw handlers.
        OMRLIST_ColumnVisible = New ColumnHeader With {
            .Name = "ColumnLayerVisible",
            .Text = "",
            .TextAlign = HorizontalAlignment.Center,
            .Width = 36
        }
        OMRLIST_ColumnLocked = New ColumnHeader With {
            .Name = "ColumnLayerLocked",
            .Text = "",
            .TextAlign = HorizontalAlignment.Center,
            .Width = 36
        }
        OMRLIST_ColumnName = New ColumnHeader With {
            .Name = "ColumnLayerName",
            .Text = "Name",
            .TextAlign = HorizontalAlignment.Left,
            .Width = 180
        }
        OMRLIST_ColumnType = New ColumnHeader With {
            .Name = "ColumnLayerType",
            .Text = "Type",
            .TextAlign = HorizontalAlignment.Left,
            .Width = 54
        }
        ' AddRange order fixes the column indexes the draw and mouse handlers see: 0 visibility, 1
        ' lock, 2 name, 3 type. The starting widths total 36 + 36 + 180 + 54 = 306px.
        OMRLIST_ListViewDesignerObjects.Columns.AddRange({OMRLIST_ColumnVisible, OMRLIST_ColumnLocked, OMRLIST_ColumnName, OMRLIST_ColumnType})
        AddHandler OMRLIST_ListViewDesignerObjects.ColumnWidthChanging, AddressOf OMRLIST_ListView_ColumnWidthChanging
        AddHandler OMRLIST_ListViewDesignerObjects.Resize, AddressOf OMRLIST_ListView_Resize
        AddHandler OMRLIST_ListViewDesignerObjects.HandleCreated, AddressOf OMRLIST_ListView_HandleCreated
        AddHandler OMRLIST_ListViewDesignerObjects.DrawColumnHeader, AddressOf OMRLIST_ListView_DrawColumnHeader
        AddHandler OMRLIST_ListViewDesignerObjects.DrawItem, AddressOf OMRLIST_ListView_DrawItem
        AddHandler OMRLIST_ListViewDesignerObjects.DrawSubItem, AddressOf OMRLIST_ListView_DrawSubItem
        AddHandler OMRLIST_ListViewDesignerObjects.SelectedIndexChanged, AddressOf OMRLIST_ListView_SelectedIndexChanged
        AddHandler OMRLIST_ListViewDesignerObjects.MouseDown, AddressOf OMRLIST_ListView_MultiSelectionMouseDown
        AddHandler OMRLIST_ListViewDesignerObjects.KeyDown, AddressOf OMRLIST_ListView_MultiSelectionKeyDown
        AddHandler OMRLIST_ListViewDesignerObjects.MouseDoubleClick, AddressOf OMRLIST_ListView_NameCellMouseDoubleClick
        AddHandler OMRLIST_ListViewDesignerObjects.MouseUp, AddressOf OMRLIST_ListView_MouseUp
        ' The list is added before the header, and then each is brought to the front in turn,
        ' which leaves the list frontmost. Docking lays out back to front, so the Top header is
        ' placed first and the Fill list gets only the space below it; reversing these calls would
        ' let the header cover the list's top rows.
        OMRLIST_PanelLayers.Controls.Add(OMRLIST_ListViewDesignerObjects)
        OMRLIST_PanelLayers.Controls.Add(omrlistPanelLayersHeader)
        omrlistPanelLayersHeader.BringToFront()
        OMRLIST_ListViewDesignerObjects.BringToFront()
    End Sub

    ''' <summary>
    ''' Builds a three-row table: a 40px selected-object header, a filling property area, and a 24px
    ''' strip that hosts preset buttons.
    ''' </summary>
    Private Sub OMRLIST_CreatePropertiesSection()
        OMRLIST_PanelProperties = New Panel With {
            .Name = "PanelPropertiesSectionListView",
            .Dock = DockStyle.Fill,
            .BackColor = OMRLIST_ColorPropertiesBackground,
            .Padding = New Padding(1)
        }
        OMRLIST_PanelPropertiesHeader = New Panel With {
            .Name = "PanelPropertiesHeaderListView",
            .Dock = DockStyle.Top,
            .Height = 40,
            .BackColor = OMRLIST_ColorSectionHeader,
            .Padding = New Padding(0)
        }
        ' The Left dock and 108px width are replaced further down once the label is placed in the
        ' header table's fixed 108px first column.
        Dim omrlistLabelPropertiesTitle As New Label With {
            .Name = "LabelPropertiesTitleListView",
            .Text = "Properties",
            .Dock = DockStyle.Left,
            .Width = 108,
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold),
            .ForeColor = OMRLIST_ColorSectionHeaderText,
            .BackColor = OMRLIST_ColorSectionHeader,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 4, 0)
        }
        ' Column widths are 108px for the title, 30px for the icon and state cell, and the
        ' remaining width for the name and type text.
        Dim omrlistTableSelectedObjectHeader As New TableLayoutPanel With {
            .Name = "TableSelectedObjectHeaderListView",
            .Dock = DockStyle.Fill,
            .BackColor = OMRLIST_ColorSectionHeader,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        With omrlistTableSelectedObjectHeader
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108.0!))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30.0!))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        End With
        omrlistLabelPropertiesTitle.Dock = DockStyle.Fill
        omrlistLabelPropertiesTitle.Width = 0
        omrlistLabelPropertiesTitle.Margin = New Padding(0)
        ' The icon fills this 30px cell. The lock and visibility pictures are positioned
        ' absolutely inside it, and all three start hidden until a selection supplies them.
        Dim omrlistPanelSelectedObjectIconStateHost As New Panel With {
            .Name = "PanelSelectedObjectIconStateHostListView",
            .Dock = DockStyle.Fill,
            .BackColor = OMRLIST_ColorSectionHeader,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        OMRLIST_PictureSelectedObjectIcon = New PictureBox With {
            .Name = "PictureSelectedObjectIconListView",
            .Dock = DockStyle.Fill,
            .BackColor = OMRLIST_ColorSectionHeader,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Margin = New Padding(2, 6, 2, 6),
            .Padding = New Padding(0),
            .TabStop = False,
            .Visible = False
        }
        AddHandler OMRLIST_PictureSelectedObjectIcon.Paint, AddressOf OMRLIST_PictureSelectedObjectIcon_Paint
        OMRLIST_PictureSelectedObjectLockState = New PictureBox With {
            .Name = "PictureSelectedObjectLockStateListView",
            .Size = New Size(20, 20),
            .Location = New Point(2, 2),
            .BackColor = OMRLIST_ColorSectionHeader,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .TabStop = False,
            .Visible = False
        }
        OMRLIST_PictureSelectedObjectVisibilityState = New PictureBox With {
            .Name = "PictureSelectedObjectVisibilityStateListView",
            .Size = New Size(20, 20),
            .Location = New Point(20, 2),
            .BackColor = OMRLIST_ColorSectionHeader,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .TabStop = False,
            .Visible = False
        }
        omrlistPanelSelectedObjectIconStateHost.Controls.Add(OMRLIST_PictureSelectedObjectIcon)
        omrlistPanelSelectedObjectIconStateHost.Controls.Add(OMRLIST_PictureSelectedObjectLockState)
        omrlistPanelSelectedObjectIconStateHost.Controls.Add(OMRLIST_PictureSelectedObjectVisibilityState)
        ' Lays out the icon cell again on every resize of its host and once right away. The state
        ' icon positions come only from the two constants, so they stay the same whatever the cell
        ' size.
        Dim omrlistLayoutSelectedObjectStateIconHost As Action = Sub()
                                                                     OMRLIST_PictureSelectedObjectIcon.Dock = DockStyle.Fill
                                                                     OMRLIST_PictureSelectedObjectLockState.Location = New Point(SelectedObjectStateIconPanelInset, SelectedObjectStateIconPanelInset)
                                                                     OMRLIST_PictureSelectedObjectVisibilityState.Location = New Point(OMRLIST_SelectedObjectStateIconSlotWidth + SelectedObjectStateIconPanelInset, SelectedObjectStateIconPanelInset)
                                                                 End Sub
        AddHandler omrlistPanelSelectedObjectIconStateHost.Resize, Sub()
                                                                       omrlistLayoutSelectedObjectStateIconHost.Invoke()
                                                                   End Sub
        omrlistLayoutSelectedObjectStateIconHost.Invoke()
        ' Rows of 45%, a 3px gap and 55%. The name label is bottom-aligned in the top row and the
        ' type label top-aligned in the bottom row, which pulls the two lines together around the
        ' gap.
        Dim omrlistTableSelectedObjectText As New TableLayoutPanel With {
             .Name = "TableSelectedObjectTextListView",
             .Dock = DockStyle.Fill,
             .BackColor = OMRLIST_ColorSectionHeader,
             .ColumnCount = 1,
             .RowCount = 3,
             .Margin = New Padding(0),
             .Padding = New Padding(0)
         }
        With omrlistTableSelectedObjectText
            .RowStyles.Add(New RowStyle(SizeType.Percent, 45.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 3.0!))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 55.0!))
        End With
        ' With UseMnemonic off, an ampersand in an object name is shown literally instead of
        ' turning into an access-key underline.
        OMRLIST_LabelSelectedObject = New Label With {
             .Name = "LabelSelectedObjectListView",
             .Text = "None",
             .Dock = DockStyle.Fill,
             .AutoEllipsis = True,
             .AutoSize = False,
             .UseMnemonic = False,
             .Font = New Font("Segoe UI", 7.25F, FontStyle.Bold),
             .ForeColor = OMRLIST_ColorSelectedLayerFill,
             .BackColor = OMRLIST_ColorSectionHeader,
             .TextAlign = ContentAlignment.BottomLeft,
             .Margin = New Padding(0),
             .Padding = New Padding(4, 0, 6, 0)
         }
        OMRLIST_LabelSelectedObjectType = New Label With {
             .Name = "LabelSelectedObjectTypeListView",
             .Text = String.Empty,
             .Dock = DockStyle.Fill,
             .AutoEllipsis = True,
             .AutoSize = False,
             .UseMnemonic = False,
             .Font = New Font("Segoe UI", 7.0F, FontStyle.Regular),
             .ForeColor = OMRLIST_ColorSectionHeaderText,
             .BackColor = OMRLIST_ColorSectionHeader,
             .TextAlign = ContentAlignment.TopLeft,
             .Margin = New Padding(0),
             .Padding = New Padding(4, 0, 6, 0)
         }
        omrlistTableSelectedObjectText.Controls.Add(OMRLIST_LabelSelectedObject, 0, 0)
        omrlistTableSelectedObjectText.Controls.Add(OMRLIST_LabelSelectedObjectType, 0, 2)
        omrlistTableSelectedObjectHeader.Controls.Add(omrlistLabelPropertiesTitle, 0, 0)
        omrlistTableSelectedObjectHeader.Controls.Add(omrlistPanelSelectedObjectIconStateHost, 1, 0)
        omrlistTableSelectedObjectHeader.Controls.Add(omrlistTableSelectedObjectText, 2, 0)
        OMRLIST_PanelPropertiesHeader.Controls.Add(omrlistTableSelectedObjectHeader)
        OMRLIST_PanelSelectedObjectProperties = New Panel With {
            .Name = "PanelSelectedObjectPropertiesListView",
            .Dock = DockStyle.Fill,
            .BackColor = OMRLIST_ColorPropertiesBackground,
            .AutoScroll = True,
            .Padding = New Padding(10)
        }
        ' This placeholder and the property grid share the panel, both docked Fill. The grid
        ' starts hidden, so this text is what shows while nothing is selected.
        OMRLIST_LabelNoObjectSelected = New Label With {
            .Name = "LabelNoObjectSelectedListView",
            .Text = "Select an object to view its properties.",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .ForeColor = OMRLIST_ColorMutedText,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        OMRLIST_PropertyGrid = New PropertyGrid With {
            .Name = "PropertyGridSelectedObject",
            .Dock = DockStyle.Fill,
            .ToolbarVisible = False,
            .HelpVisible = False,
            .PropertySort = PropertySort.Categorized,
            .BackColor = OMRLIST_ColorPropertiesBackground,
            .ViewBackColor = OMRLIST_ColorPropertiesBackground,
            .ViewForeColor = OMRLIST_ColorBodyText,
            .CategoryForeColor = OMRLIST_ColorBodyText,
            .LineColor = Color.FromArgb(170, 170, 170),
            .Visible = False
        }
        ' These four colours came with .NET Framework 4.7.1 and Mono's PropertyGrid has none of them, so
        ' they are set through reflection where the running framework has them.
        For Each colorSetting As (Name As String, Value As Color) In {("ViewBorderColor", OMRLIST_ColorSplitter), ("CategorySplitterColor", OMRLIST_ColorSplitter),
                                  ("SelectedItemWithFocusBackColor", OMRLIST_ColorSelectedLayerFill), ("SelectedItemWithFocusForeColor", OMRLIST_ColorBodyText)}
            ' GetProperty returns Nothing where the framework lacks that property, and the
            ' null-conditional call then skips SetValue, so missing colours are simply left unset.
            GetType(PropertyGrid).GetProperty(colorSetting.Name)?.SetValue(OMRLIST_PropertyGrid, colorSetting.Value)
        Next
        AddHandler OMRLIST_PropertyGrid.PropertyValueChanged, AddressOf OMRLIST_PropertyGrid_PropertyValueChanged
        ' Striping is tied to the grid's window handle: it is set up once a handle exists and
        ' released when the handle goes away, so the hook never outlives the window it subclasses.
        AddHandler OMRLIST_PropertyGrid.HandleCreated, AddressOf OMRLIST_PropertyGrid_HandleCreatedForAlternatingRows
        AddHandler OMRLIST_PropertyGrid.HandleDestroyed, AddressOf OMRLIST_PropertyGrid_HandleDestroyedForAlternatingRows
        OMRLIST_HookStrokeColorMouseInput(OMRLIST_PropertyGrid)
        OMRLIST_HookNumericDragMouseInput(OMRLIST_PropertyGrid)
        OMRLIST_PanelSelectedObjectProperties.Controls.Add(OMRLIST_PropertyGrid)
        OMRLIST_PanelSelectedObjectProperties.Controls.Add(OMRLIST_LabelNoObjectSelected)
        Dim omrlistTablePropertiesSectionLayout As New TableLayoutPanel With {
            .Name = "TablePropertiesSectionLayoutListView",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = OMRLIST_ColorPropertiesBackground
        }
        ' Only the middle row is percent-sized, so the header keeps 40px and the preset strip 24px
        ' while the property area absorbs every height change.
        With omrlistTablePropertiesSectionLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0!))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0!))
        End With
        ' The header was built docked Top with height 40; inside the table it is switched to Fill
        ' so it exactly fills its 40px row.
        OMRLIST_PanelPropertiesHeader.Dock = DockStyle.Fill
        OMRLIST_PanelPropertiesHeader.Margin = New Padding(0)
        OMRLIST_PanelSelectedObjectProperties.Dock = DockStyle.Fill
        OMRLIST_PanelSelectedObjectProperties.Margin = New Padding(0)
        OMRLIST_PanelPropertiesPresetButtonsHost = New Panel With {
            .Name = "PanelPropertiesPresetButtonsHostListView",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(4),
            .BackColor = OMRLIST_ColorPropertiesBackground
        }
        omrlistTablePropertiesSectionLayout.Controls.Add(OMRLIST_PanelPropertiesHeader, 0, 0)
        omrlistTablePropertiesSectionLayout.Controls.Add(OMRLIST_PanelSelectedObjectProperties, 0, 1)
        omrlistTablePropertiesSectionLayout.Controls.Add(OMRLIST_PanelPropertiesPresetButtonsHost, 0, 2)
        OMRLIST_PanelProperties.Controls.Add(omrlistTablePropertiesSectionLayout)
    End Sub

    ''' <summary>
    ''' The install is posted with BeginInvoke instead of run here, so it runs after the current
    ''' message finishes and the grid's child controls can be created first. If the grid is disposed
    ''' or loses its handle before posting, the exception is swallowed and no stripes are installed.
    ''' </summary>
    Private Sub OMRLIST_PropertyGrid_HandleCreatedForAlternatingRows(sender As Object, e As EventArgs)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_PropertyGrid.IsDisposed Then
            Exit Sub
        End If
        Try
            OMRLIST_PropertyGrid.BeginInvoke(New MethodInvoker(AddressOf OMRLIST_InstallPropertyGridAlternatingRows))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Releases the hook while the underlying window is being destroyed.
    ''' </summary>
    Private Sub OMRLIST_PropertyGrid_HandleDestroyedForAlternatingRows(sender As Object, e As EventArgs)
        OMRLIST_DetachPropertyGridAlternatingRows()
    End Sub

    ''' <summary>
    ''' Any existing hook is detached first, so repeated handle creation never stacks two hooks on
    ''' one window. The routine then looks up the grid's inner view control, forces its handle into
    ''' existence if needed, and gives up quietly, leaving no hook, when there is no view or still
    ''' no handle. The final Invalidate repaints the view at once so the stripes appear without
    ''' waiting for the next natural paint.
    ''' </summary>
    Private Sub OMRLIST_InstallPropertyGridAlternatingRows()
        OMRLIST_DetachPropertyGridAlternatingRows()
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_PropertyGrid.IsDisposed OrElse Not OMRLIST_PropertyGrid.IsHandleCreated Then
            Exit Sub
        End If

        Dim omrlistPropertyGridViewControl As Control = OMRLIST_FindPropertyGridViewControl(OMRLIST_PropertyGrid)
        If omrlistPropertyGridViewControl Is Nothing Then
            Exit Sub
        End If
        If Not omrlistPropertyGridViewControl.IsHandleCreated Then
            omrlistPropertyGridViewControl.CreateControl()
        End If
        If Not omrlistPropertyGridViewControl.IsHandleCreated Then
            Exit Sub
        End If
        OMRLIST_PropertyGridStripeHook = New OMRLIST_PropertyGridStripeNativeWindow(omrlistPropertyGridViewControl, AddressOf OMRLIST_DrawPropertyGridAlternatingRows)
        omrlistPropertyGridViewControl.Invalidate()
    End Sub

    ''' <summary>
    ''' ReleaseHandle detaches the hook from the view's window. Clearing the field afterwards makes
    ''' repeated calls harmless, since a second call finds Nothing and does nothing.
    ''' </summary>
    Private Sub OMRLIST_DetachPropertyGridAlternatingRows()
        If OMRLIST_PropertyGridStripeHook IsNot Nothing Then
            OMRLIST_PropertyGridStripeHook.ReleaseHandle()
            OMRLIST_PropertyGridStripeHook = Nothing
        End If
    End Sub

End Class
