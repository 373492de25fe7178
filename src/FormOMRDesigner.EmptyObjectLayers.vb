' Adds Empty Objects, which are groups flagged IsEmptyObject, to the designer's layers list and to
' its hierarchy context menu. After the hierarchy rows are built,
' OMREMPTY_PostProcessHierarchyRows lifts each empty's block of rows out and reinserts it,
' indented, under its parent folder row. The context menu gains an "Add Empty Object" entry for
' ordinary groups, or is cleared and rebuilt for an empty node. Each entry's Tag carries the
' target Id, which the click handlers resolve against the current layout when clicked. Edits
' change the layout item in place and then commit through the hierarchy or the page designer.
Imports System.Globalization

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Menu shared with the hierarchy code: OMREMPTY_AppendHierarchyContextItems either inserts one
    ''' entry into it or, for an empty node, replaces its whole contents.
    ''' </summary>
    Private OMRHIER_ContextMenu As ContextMenuStrip

    ''' <summary>
    ''' Icon file names passed to OMRLIST_LoadLayerIcon by OMREMPTY_LoadImages.
    ''' </summary>
    Private Const OMREMPTY_EmptyIconFile As String = "empty_object.png"
    Private Const OMREMPTY_ParentIconFile As String = "parent_to_empty.png"
    Private Const OMREMPTY_UnparentIconFile As String = "unparent.png"
    ''' <summary>
    ''' State icons for the empty-node menu; menu items get copies made by OMRHIER_CloneImage, never
    ''' these instances.
    ''' </summary>
    Private OMRLIST_ImageVisible As Image
    Private OMRLIST_ImageHidden As Image
    Private OMRLIST_ImageUnlocked As Image
    Private OMRLIST_ImageLocked As Image

    ''' <summary>
    ''' Each icon is loaded only while its cache field is Nothing, so later calls reuse it; a field
    ''' still Nothing after loading is tried again on the next call.
    ''' </summary>
    Private Sub OMREMPTY_LoadImages()
        If OMREMPTY_ImageEmpty Is Nothing Then
            OMREMPTY_ImageEmpty = OMRLIST_LoadLayerIcon(OMREMPTY_EmptyIconFile)
        End If

        If OMREMPTY_ImageParent Is Nothing Then
            OMREMPTY_ImageParent = OMRLIST_LoadLayerIcon(OMREMPTY_ParentIconFile)
        End If

        If OMREMPTY_ImageUnparent Is Nothing Then
            OMREMPTY_ImageUnparent = OMRLIST_LoadLayerIcon(OMREMPTY_UnparentIconFile)
        End If
    End Sub

    ''' <summary>
    ''' ByRef lets it clear the caller's field after disposing, so a second call on the same field
    ''' does nothing instead of disposing twice.
    ''' </summary>
    Private Shared Sub OMREMPTY_DisposeImage(ByRef imageValue As Image)
        If imageValue IsNot Nothing Then
            imageValue.Dispose()
            imageValue = Nothing
        End If
    End Sub

#Region "OMREmpty Layers Panel"

    ''' <summary>
    ''' Returns the cached empty-object icon for groups flagged IsEmptyObject, otherwise
    ''' fallbackImage. An unknown groupId or an icon that failed to load also yields fallbackImage.
    ''' The cached icon is returned as is, not copied.
    ''' </summary>
    Private Function OMREMPTY_GetHierarchyNodeImage(ByVal groupId As String, ByVal fallbackImage As Image) As Image
        Dim groupItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), groupId)
        If groupItem Is Nothing OrElse Not groupItem.IsEmptyObject Then
            Return fallbackImage
        End If

        OMREMPTY_LoadImages()
        If OMREMPTY_ImageEmpty IsNot Nothing Then
            Return OMREMPTY_ImageEmpty
        End If

        Return fallbackImage
    End Function

    Private Sub OMREMPTY_PostProcessHierarchyRows(ByVal layout As OMRTemplateLayoutDefinition)
        If layout Is Nothing OrElse layout.ObjectGroups Is Nothing OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Exit Sub
        End If

        ' Only groups flagged IsEmptyObject are moved; with none, the list is left untouched.
        Dim emptyGroups As New List(Of OMRDesignGroupLayoutItem)
        For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If groupItem IsNot Nothing AndAlso groupItem.IsEmptyObject Then
                emptyGroups.Add(groupItem)
            End If
        Next

        If emptyGroups.Count = 0 Then
            Exit Sub
        End If

        ' Orders the empties by SortOrder, then by Name; the reverse reinsertion loop below relies
        ' on this order.
        emptyGroups.Sort(AddressOf OMREMPTY_CompareHierarchyNodes)

        Dim membersByEmptyId As New Dictionary(Of String, List(Of ListViewItem))(StringComparer.OrdinalIgnoreCase)
        For Each groupItem As OMRDesignGroupLayoutItem In emptyGroups
            Dim folderTag As String = OMRHIER_CreateFolderTag(groupItem.Id)
            ' An empty is shown as a folder row carrying OMRHIER_CreateFolderTag(Id); an empty
            ' with no such row has no block and is skipped in every later pass.
            Dim emptyItem As ListViewItem = OMREMPTY_FindLayerRowByTag(folderTag)
            If emptyItem Is Nothing Then
                Continue For
            End If

            Dim memberItems As New List(Of ListViewItem)
            memberItems.Add(emptyItem)

            ' The block is the empty's row plus the contiguous rows after it, up to the next
            ' hierarchy-tagged row. Rows [Empty A, obj1, obj2, Folder F] give A the block [Empty
            ' A, obj1, obj2].
            Dim index As Integer = emptyItem.Index + 1
            While index < OMRLIST_ListViewDesignerObjects.Items.Count
                Dim currentItem As ListViewItem = OMRLIST_ListViewDesignerObjects.Items(index)
                If OMRHIER_IsHierarchyTag((TryCast(currentItem.Tag, String) & "").Trim()) Then
                    Exit While
                End If

                memberItems.Add(currentItem)
                index += 1
            End While

            ' Keys ignore case, so a second empty whose Id differs only by case replaces the first
            ' one's entry.
            membersByEmptyId(groupItem.Id) = memberItems
        Next

        ' Every block is removed before any is reinserted, so the parent Index values read below
        ' describe the list without the moved rows.
        For Each groupItem As OMRDesignGroupLayoutItem In emptyGroups
            If Not membersByEmptyId.ContainsKey(groupItem.Id) Then
                Continue For
            End If

            Dim memberItems As List(Of ListViewItem) = membersByEmptyId(groupItem.Id)
            For removeIndex As Integer = memberItems.Count - 1 To 0 Step -1
                OMRLIST_ListViewDesignerObjects.Items.Remove(memberItems(removeIndex))
            Next
        Next

        ' Walking the groups backwards and inserting each block directly after its parent row
        ' leaves siblings in ascending order. For A (SortOrder 1) and B (SortOrder 2) under F, B
        ' goes in first, then A lands between F and B.
        For groupIndex As Integer = emptyGroups.Count - 1 To 0 Step -1
            Dim groupItem As OMRDesignGroupLayoutItem = emptyGroups(groupIndex)
            If Not membersByEmptyId.ContainsKey(groupItem.Id) Then
                Continue For
            End If

            Dim parentFolderId As String = (groupItem.ParentFolderId & "").Trim()
            ' A block whose parent Id is blank, whose parent is collapsed, or whose parent has no
            ' row is not reinserted, so it stays out of the list.
            If parentFolderId.Length = 0 OrElse OMRHIER_CollapsedFolderIds.Contains(parentFolderId) Then
                Continue For
            End If

            Dim parentItem As ListViewItem = OMREMPTY_FindLayerRowByTag(OMRHIER_CreateFolderTag(parentFolderId))
            If parentItem Is Nothing Then
                Continue For
            End If

            Dim memberItems As List(Of ListViewItem) = membersByEmptyId(groupItem.Id)
            If memberItems.Count = 0 Then
                Continue For
            End If

            ' Header text becomes four spaces, the name and the member count, e.g. "    Empty 1
            ' (3)". Member rows are trimmed and given a fixed 16-space indent, so earlier padding
            ' does not build up.
            If memberItems(0).SubItems.Count > 2 Then
                memberItems(0).SubItems(2).Text = "    " & groupItem.Name & " (" & OMRDesignHierarchy.GetGroupMemberCount(layout, groupItem.Id).ToString() & ")"
            End If

            For memberIndex As Integer = 1 To memberItems.Count - 1
                Dim objectItem As ListViewItem = memberItems(memberIndex)
                If objectItem.SubItems.Count > 2 Then
                    objectItem.SubItems(2).Text = ("                " & objectItem.SubItems(2).Text.Trim())
                End If
            Next

            ' The block's rows go in consecutively from just below the parent, keeping the header
            ' first.
            Dim insertIndex As Integer = parentItem.Index + 1
            For itemIndex As Integer = 0 To memberItems.Count - 1
                OMRLIST_ListViewDesignerObjects.Items.Insert(insertIndex + itemIndex, memberItems(itemIndex))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Nothing sorts after any item. Otherwise items sort by ascending SortOrder, with ties broken
    ''' by Name ignoring case.
    ''' </summary>
    Private Shared Function OMREMPTY_CompareHierarchyNodes(ByVal leftItem As OMRDesignGroupLayoutItem,
                                                           ByVal rightItem As OMRDesignGroupLayoutItem) As Integer
        If leftItem Is Nothing AndAlso rightItem Is Nothing Then
            Return 0
        ElseIf leftItem Is Nothing Then
            Return 1
        ElseIf rightItem Is Nothing Then
            Return -1
        End If

        Dim sortCompare As Integer = leftItem.SortOrder.CompareTo(rightItem.SortOrder)
        If sortCompare <> 0 Then
            Return sortCompare
        End If

        Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
    End Function

    ''' <summary>
    ''' Linear scan that returns the first row whose Tag string matches ignoring case. Tags that are
    ''' not strings compare as "", and a blank tagValue is refused up front.
    ''' </summary>
    Private Function OMREMPTY_FindLayerRowByTag(ByVal tagValue As String) As ListViewItem
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse String.IsNullOrWhiteSpace(tagValue) Then
            Return Nothing
        End If

        For Each itemValue As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            If String.Equals((TryCast(itemValue.Tag, String)) & "", tagValue, StringComparison.OrdinalIgnoreCase) Then
                Return itemValue
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' For an ordinary group it inserts one "Add Empty Object" entry into the existing menu. For an
    ''' empty node it hands the whole menu to OMREMPTY_BuildEmptyNodeContextMenu.
    ''' </summary>
    Private Sub OMREMPTY_AppendHierarchyContextItems(ByVal groupId As String)
        If OMRHIER_ContextMenu Is Nothing OrElse OMRHIER_ContextMenu.IsDisposed OrElse String.IsNullOrWhiteSpace(groupId) Then
            Exit Sub
        End If

        Dim groupItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), groupId)
        If groupItem Is Nothing Then
            Exit Sub
        End If

        OMREMPTY_LoadImages()
        If groupItem.IsEmptyObject Then
            OMREMPTY_BuildEmptyNodeContextMenu(groupItem)
            Exit Sub
        End If

        Dim addEmptyMenuItem As New ToolStripMenuItem("Add Empty Object")
        addEmptyMenuItem.Name = "OMREmptyAddObject"
        addEmptyMenuItem.Tag = groupItem.Id
        ' Clone gives the menu item its own image, so disposing the menu's images leaves the
        ' cached OMREMPTY_ImageEmpty usable.
        addEmptyMenuItem.Image = If(OMREMPTY_ImageEmpty Is Nothing, Nothing, CType(OMREMPTY_ImageEmpty.Clone(), Image))
        addEmptyMenuItem.ImageScaling = ToolStripItemImageScaling.SizeToFit
        AddHandler addEmptyMenuItem.Click, AddressOf OMREMPTY_AddEmptyObject_Click
        ' Inserts at position 1 so the menu's first entry stays on top; on an empty menu Min
        ' yields 0.
        Dim insertIndex As Integer = Math.Min(1, OMRHIER_ContextMenu.Items.Count)
        OMRHIER_ContextMenu.Items.Insert(insertIndex, addEmptyMenuItem)
    End Sub

    ''' <summary>
    ''' Maps each preset to a fixed, fully opaque RGB color; any value not listed falls back to the
    ''' Blue color.
    ''' </summary>
    Private Shared Function OMREMPTY_GetPresetColor(ByVal preset As OMREmptyObjectDisplayColor) As Color
        Select Case preset
            Case OMREmptyObjectDisplayColor.Blue
                Return Color.FromArgb(66, 133, 244)
            Case OMREmptyObjectDisplayColor.Green
                Return Color.FromArgb(52, 168, 83)
            Case OMREmptyObjectDisplayColor.Gold
                Return Color.FromArgb(255, 214, 102)
            Case OMREmptyObjectDisplayColor.Orange
                Return Color.FromArgb(242, 140, 40)
            Case OMREmptyObjectDisplayColor.Pink
                Return Color.FromArgb(233, 106, 168)
            Case OMREmptyObjectDisplayColor.Purple
                Return Color.FromArgb(142, 108, 209)
            Case Else
                Return Color.FromArgb(66, 133, 244)
        End Select
    End Function

    ''' <summary>
    ''' Picks the preset with the smallest squared RGB distance, ignoring alpha; a tie keeps the
    ''' earlier enum value because the test is strict. For RGB (250,200,100), Gold scores
    ''' 25+196+4=225 and Orange 64+3600+3600=7264, so Gold wins.
    ''' </summary>
    Private Shared Function OMREMPTY_GetNearestPreset(ByVal argbValue As Integer) As OMREmptyObjectDisplayColor
        Dim colorValue As Color = Color.FromArgb(argbValue)
        Dim nearestPreset As OMREmptyObjectDisplayColor = OMREmptyObjectDisplayColor.Blue
        Dim nearestDistance As Long = Long.MaxValue

        For Each preset As OMREmptyObjectDisplayColor In [Enum].GetValues(GetType(OMREmptyObjectDisplayColor))
            Dim presetColor As Color = OMREMPTY_GetPresetColor(preset)
            Dim redDelta As Long = CLng(colorValue.R) - CLng(presetColor.R)
            Dim greenDelta As Long = CLng(colorValue.G) - CLng(presetColor.G)
            Dim blueDelta As Long = CLng(colorValue.B) - CLng(presetColor.B)
            Dim distance As Long = redDelta * redDelta + greenDelta * greenDelta + blueDelta * blueDelta
            If distance < nearestDistance Then
                nearestDistance = distance
                nearestPreset = preset
            End If
        Next

        Return nearestPreset
    End Function

    ''' <summary>
    ''' Picks a random preset for a new empty, preferring colors that no other empty in the layout
    ''' already shows.
    ''' </summary>
    Private Shared Function OMREMPTY_GetAutomaticDisplayColor(ByVal layout As OMRTemplateLayoutDefinition,
                                                              ByVal excludeEmptyId As String) As OMREmptyObjectDisplayColor
        Dim allPresets As New List(Of OMREmptyObjectDisplayColor)
        For Each preset As OMREmptyObjectDisplayColor In [Enum].GetValues(GetType(OMREmptyObjectDisplayColor))
            allPresets.Add(preset)
        Next

        If allPresets.Count = 0 Then
            Return OMREmptyObjectDisplayColor.Blue
        End If

        Dim usedPresets As New HashSet(Of OMREmptyObjectDisplayColor)()
        Dim mostRecentPreset As OMREmptyObjectDisplayColor? = Nothing

        If layout IsNot Nothing AndAlso layout.ObjectGroups IsNot Nothing Then
            For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
                If groupItem Is Nothing OrElse Not groupItem.IsEmptyObject Then
                    Continue For
                End If

                ' Leaving out the new empty's own Id stops its not-yet-chosen color from counting
                ' as used.
                If String.Equals(If(groupItem.Id, String.Empty), If(excludeEmptyId, String.Empty), StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                ' Stored colors are mapped to their nearest preset, so even a custom color marks
                ' one preset as used.
                Dim currentPreset As OMREmptyObjectDisplayColor = OMREMPTY_GetNearestPreset(groupItem.ColorArgb)
                usedPresets.Add(currentPreset)
                ' Holds the preset of the last empty in ObjectGroups order.
                mostRecentPreset = currentPreset
            Next
        End If

        ' E.g. with Blue and Green in use, the draw is among the remaining presets only.
        Dim unusedPresets As New List(Of OMREmptyObjectDisplayColor)()
        For Each preset As OMREmptyObjectDisplayColor In allPresets
            If Not usedPresets.Contains(preset) Then
                unusedPresets.Add(preset)
            End If
        Next

        ' When every preset is used, any preset except the most recent one may be drawn, so the
        ' new empty differs from the last one listed.
        If unusedPresets.Count = 0 Then
            For Each preset As OMREmptyObjectDisplayColor In allPresets
                If Not mostRecentPreset.HasValue OrElse preset <> mostRecentPreset.Value Then
                    unusedPresets.Add(preset)
                End If
            Next
        End If

        ' Happens only when the enum has a single value equal to mostRecentPreset; then that value
        ' is used.
        If unusedPresets.Count = 0 Then
            unusedPresets.AddRange(allPresets)
        End If

        ' The Random is shared, and Random is not thread-safe, hence the lock. Next's upper bound
        ' is exclusive, so every index is valid.
        SyncLock OMREMPTY_ColorRandom
            Return unusedPresets(OMREMPTY_ColorRandom.Next(0, unusedPresets.Count))
        End SyncLock
    End Function

    ''' <summary>
    ''' Formats the RGB part as hex and drops alpha. The Blue preset gives "#4285F4".
    ''' InvariantCulture keeps the format independent of the user's locale.
    ''' </summary>
    Private Shared Function OMREMPTY_ColorArgbToHtml(ByVal argbValue As Integer) As String
        Dim colorValue As Color = Color.FromArgb(argbValue)
        Return String.Format(CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}", colorValue.R, colorValue.G, colorValue.B)
    End Function

    ''' <summary>
    ''' Returns a new 20x20 bitmap that the caller owns. It has a 16x16 color square inset 2px on a
    ''' transparent background.
    ''' </summary>
    Private Shared Function OMREMPTY_CreateColorSwatch(ByVal colorValue As Color) As Image
        Dim swatch As New Bitmap(20, 20)
        Using graphics As Graphics = Graphics.FromImage(swatch)
            graphics.Clear(Color.Transparent)
            Using solidBrush As New SolidBrush(colorValue)
                graphics.FillRectangle(solidBrush, New Rectangle(2, 2, 16, 16))
            End Using
            Using borderPen As New Pen(Color.FromArgb(95, 95, 95), 1)
                ' DrawRectangle covers width+1 pixels, so a 15x15 rectangle outlines exactly the
                ' 16x16 filled square.
                graphics.DrawRectangle(borderPen, New Rectangle(2, 2, 15, 15))
            End Using
        End Using
        Return swatch
    End Function

    Private Function OMREMPTY_CreateColorMenu(ByVal emptyItem As OMRDesignGroupLayoutItem) As ToolStripMenuItem
        Dim displayColorMenu As New ToolStripMenuItem("Display Color")
        displayColorMenu.Name = "OMREmptyDisplayColor"

        ' The current color is matched to its nearest preset, so an empty with a custom color
        ' still shows one checked entry.
        Dim currentPreset As OMREmptyObjectDisplayColor = OMREMPTY_GetNearestPreset(emptyItem.ColorArgb)
        For Each preset As OMREmptyObjectDisplayColor In [Enum].GetValues(GetType(OMREmptyObjectDisplayColor))
            Dim presetColor As Color = OMREMPTY_GetPresetColor(preset)
            Dim colorItem As New ToolStripMenuItem(preset.ToString())
            colorItem.Name = "OMREmptyDisplayColor_" & preset.ToString()
            colorItem.Checked = (preset = currentPreset)
            ' Clicking does not toggle the check; the check only reflects the stored color when
            ' the menu is built.
            colorItem.CheckOnClick = False
            colorItem.Image = OMREMPTY_CreateColorSwatch(presetColor)
            colorItem.ImageScaling = ToolStripItemImageScaling.None
            ' The Tag carries both the empty's Id and the preset, so one shared handler serves
            ' every color entry.
            colorItem.Tag = New OMREMPTY_ColorMenuTarget() With {
                .EmptyId = emptyItem.Id,
                .Preset = preset
            }
            AddHandler colorItem.Click, AddressOf OMREMPTY_DisplayColor_Click
            displayColorMenu.DropDownItems.Add(colorItem)
        Next

        Return displayColorMenu
    End Function

    Private Sub OMREMPTY_DisplayColor_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedColorMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If selectedColorMenuItem Is Nothing Then
            Exit Sub
        End If

        Dim targetInfo As OMREMPTY_ColorMenuTarget = TryCast(selectedColorMenuItem.Tag, OMREMPTY_ColorMenuTarget)
        If targetInfo Is Nothing OrElse String.IsNullOrWhiteSpace(targetInfo.EmptyId) Then
            Exit Sub
        End If

        ' The Id is resolved again when clicked, so a menu left open after its empty was deleted,
        ' or is no longer an empty, does nothing.
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        Dim emptyItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, targetInfo.EmptyId)
        If layout Is Nothing OrElse emptyItem Is Nothing OrElse Not emptyItem.IsEmptyObject Then
            Exit Sub
        End If

        OMREMPTY_SetDisplayColor(emptyItem, targetInfo.Preset, "Change Empty Object display color")
    End Sub

    Private Sub OMREMPTY_SetDisplayColor(ByVal emptyItem As OMRDesignGroupLayoutItem,
                                         ByVal preset As OMREmptyObjectDisplayColor,
                                         ByVal description As String)
        If emptyItem Is Nothing Then
            Exit Sub
        End If

        Dim newArgb As Integer = OMREMPTY_GetPresetColor(preset).ToArgb()
        ' Choosing the color already stored returns early, with no commit and no re-render.
        If emptyItem.ColorArgb = newArgb Then
            Exit Sub
        End If

        emptyItem.ColorArgb = newArgb
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout IsNot Nothing Then
            ' Raises SchemaVersion to at least 28 and never lowers a higher value.
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        End If

        ' The empty is selected on the canvas and in the hierarchy before the commit is queued
        ' under the given description.
        OMREMPTY_SelectedCanvasEmptyId = emptyItem.Id
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(emptyItem.Id)
        OMRHIER_QueueHierarchyPropertyCommit(description)
        OMREMPTY_RenderCanvasEmptyObjectsAsync()
    End Sub

    Private Sub OMREMPTY_BuildEmptyNodeContextMenu(ByVal emptyItem As OMRDesignGroupLayoutItem)
        ' Runs before Items.Clear, while the previous items are still in the menu.
        OMRHIER_DisposeContextMenuImages()
        OMRHIER_ContextMenu.Items.Clear()

        Dim renameMenu As New ToolStripMenuItem("Rename Empty Object")
        renameMenu.Name = "OMREmptyRenameObject"
        renameMenu.Tag = emptyItem.Id
        ' ShortcutKeyDisplayString only shows "F2" beside the entry; it does not bind the key.
        renameMenu.ShortcutKeyDisplayString = "F2"
        AddHandler renameMenu.Click, AddressOf OMREMPTY_RenameEmpty_Click

        ' Labels and icons show the action opposite to the current state, e.g. "Hide" while the
        ' contents are visible.
        Dim visibilityMenu As New ToolStripMenuItem(If(emptyItem.IsVisible, "Hide Empty Contents", "Show Empty Contents"))
        visibilityMenu.Name = "OMREmptyVisibility"
        visibilityMenu.Tag = emptyItem.Id
        visibilityMenu.Image = OMRHIER_CloneImage(If(emptyItem.IsVisible, OMRLIST_ImageVisible, OMRLIST_ImageHidden))
        visibilityMenu.ImageScaling = ToolStripItemImageScaling.SizeToFit
        AddHandler visibilityMenu.Click, AddressOf OMREMPTY_ToggleVisibility_Click

        Dim lockMenu As New ToolStripMenuItem(If(emptyItem.IsLocked, "Unlock Empty Contents", "Lock Empty Contents"))
        lockMenu.Name = "OMREmptyLock"
        lockMenu.Tag = emptyItem.Id
        lockMenu.Image = OMRHIER_CloneImage(If(emptyItem.IsLocked, OMRLIST_ImageLocked, OMRLIST_ImageUnlocked))
        lockMenu.ImageScaling = ToolStripItemImageScaling.SizeToFit
        AddHandler lockMenu.Click, AddressOf OMREMPTY_ToggleLock_Click

        Dim collapseMenu As ToolStripMenuItem = Nothing
        ' Collapse state lives in OMRHIER_CollapsedFolderIds under the empty's Id, the same set
        ' PostProcessHierarchyRows reads.
        Dim isCollapsed As Boolean = OMRHIER_CollapsedFolderIds.Contains(emptyItem.Id)
        collapseMenu = New ToolStripMenuItem(If(isCollapsed, "Expand Empty Object", "Collapse Empty Object"))
        collapseMenu.Name = "OMREmptyCollapse"
        collapseMenu.Tag = emptyItem.Id
        AddHandler collapseMenu.Click, AddressOf OMREMPTY_ToggleCollapse_Click

        Dim deleteMenu As New ToolStripMenuItem("Delete Empty Object")
        deleteMenu.Name = "OMREmptyDeleteObject"
        deleteMenu.Tag = emptyItem.Id
        deleteMenu.ShortcutKeyDisplayString = "Del"
        AddHandler deleteMenu.Click, AddressOf OMREMPTY_DeleteEmpty_Click

        Dim colorMenu As ToolStripMenuItem = OMREMPTY_CreateColorMenu(emptyItem)

        ' Final order: rename, color, separator, visibility, lock, collapse, separator, delete.
        OMRHIER_ContextMenu.Items.Add(renameMenu)
        OMRHIER_ContextMenu.Items.Add(colorMenu)
        OMRHIER_ContextMenu.Items.Add(New ToolStripSeparator())
        OMRHIER_ContextMenu.Items.Add(visibilityMenu)
        OMRHIER_ContextMenu.Items.Add(lockMenu)
        OMRHIER_ContextMenu.Items.Add(collapseMenu)
        OMRHIER_ContextMenu.Items.Add(New ToolStripSeparator())
        OMRHIER_ContextMenu.Items.Add(deleteMenu)
    End Sub

    Private Sub OMREMPTY_AddEmptyObject_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim menuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If menuItem Is Nothing Then
            Exit Sub
        End If

        ' The Tag holds the group Id set by OMREMPTY_AppendHierarchyContextItems. That Id is both
        ' the folder searched for a free name and the insertAfterId given to CreateEmptyObject.
        Dim insertAfterId As String = (TryCast(menuItem.Tag, String) & "").Trim()

        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing OrElse insertAfterId.Length = 0 Then
            Exit Sub
        End If

        Dim newEmptyName As String = OMREMPTY_GetNextEmptyName(layout, insertAfterId)
        Dim createdItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.CreateEmptyObject(layout, insertAfterId, newEmptyName)
        If createdItem Is Nothing Then
            Exit Sub
        End If

        ' The color is chosen after creation, with the new Id left out, so it is compared only
        ' against the other empties.
        Dim automaticDisplayColor As OMREmptyObjectDisplayColor = OMREMPTY_GetAutomaticDisplayColor(layout, createdItem.Id)
        createdItem.ColorArgb = OMREMPTY_GetPresetColor(automaticDisplayColor).ToArgb()

        ' The new node's tag is selected before the commit.
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(createdItem.Id)
        UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Create Empty Object")
        OMREMPTY_RenderCanvasEmptyObjectsAsync()
    End Sub

    ''' <summary>
    ''' Returns "Empty n" for the smallest n from 1 that no empty in the folder uses. Names are
    ''' trimmed and compared ignoring case, so "Empty 1" and "empty 3" give "Empty 2". The loop ends
    ''' because the set of names is finite.
    ''' </summary>
    Private Function OMREMPTY_GetNextEmptyName(ByVal layout As OMRTemplateLayoutDefinition, ByVal folderId As String) As String
        Dim existingNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each groupItem As OMRDesignGroupLayoutItem In OMRDesignHierarchy.GetEmptyObjectsInFolder(layout, folderId)
            If groupItem Is Nothing OrElse String.IsNullOrWhiteSpace(groupItem.Name) Then
                Continue For
            End If

            existingNames.Add(groupItem.Name.Trim())
        Next

        Dim sequence As Integer = 1
        While True
            Dim candidateName As String = "Empty " & sequence.ToString()
            If Not existingNames.Contains(candidateName) Then
                Return candidateName
            End If

            sequence += 1
        End While
    End Function

    Private Sub OMREMPTY_RenameEmpty_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim emptyItem As OMRDesignGroupLayoutItem = OMREMPTY_GetEmptyFromMenuItem(sender)
        If emptyItem Is Nothing Then
            Exit Sub
        End If

        ' InputBox returns "" on Cancel, which the length check below treats as no change.
        Dim newName As String = InputBox("Enter a new Empty Object name:", "Rename Empty Object", emptyItem.Name).Trim()
        ' The ordinal compare lets a case-only rename such as "empty 1" to "Empty 1" go through.
        If newName.Length = 0 OrElse String.Equals(newName, emptyItem.Name, StringComparison.Ordinal) Then
            Exit Sub
        End If

        emptyItem.Name = newName
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout IsNot Nothing Then
            ' Same rule as a color change: SchemaVersion goes up to 28 and never down.
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        End If

        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(emptyItem.Id)
        UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Rename Empty Object")
    End Sub

    ''' <summary>
    ''' This and the lock, collapse and delete handlers resolve the empty from the menu item and
    ''' pass only its Id on; an unresolved item does nothing.
    ''' </summary>
    Private Sub OMREMPTY_ToggleVisibility_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim emptyItem As OMRDesignGroupLayoutItem = OMREMPTY_GetEmptyFromMenuItem(sender)
        If emptyItem Is Nothing Then
            Exit Sub
        End If

        OMRHIER_ToggleFolderVisibility(emptyItem.Id)
    End Sub

    Private Sub OMREMPTY_ToggleLock_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim emptyItem As OMRDesignGroupLayoutItem = OMREMPTY_GetEmptyFromMenuItem(sender)
        If emptyItem Is Nothing Then
            Exit Sub
        End If

        OMRHIER_ToggleFolderLock(emptyItem.Id)
    End Sub

    Private Sub OMREMPTY_ToggleCollapse_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim emptyItem As OMRDesignGroupLayoutItem = OMREMPTY_GetEmptyFromMenuItem(sender)
        If emptyItem Is Nothing Then
            Exit Sub
        End If

        OMRHIER_ToggleFolderCollapsed(emptyItem.Id)
    End Sub

    Private Sub OMREMPTY_DeleteEmpty_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim emptyItem As OMRDesignGroupLayoutItem = OMREMPTY_GetEmptyFromMenuItem(sender)
        If emptyItem Is Nothing Then
            Exit Sub
        End If

        OMREMPTY_DeleteEmptyById(emptyItem.Id)
    End Sub

#End Region

End Class
