' Keeps the folder hierarchy of a template layout consistent. Folders in layout.ObjectGroups may
' be typed to one object kind and flagged as that type's default, and one of them is the General
' folder. Empty objects sit one level under a folder and can themselves hold objects. Each layout
' object has at most one group assignment in layout.ObjectGroupAssignments. EnsureLayoutHierarchy
' repairs all of this in a fixed order, and most public operations that count or change the
' hierarchy call it first, so they see repaired ids and valid assignments. Each successful change
' raises layout.SchemaVersion to at least CurrentHierarchySchemaVersion and never lowers it.
Option Strict On
Option Explicit On

''' <summary>
''' Holds no state of its own: every member is Shared and works on the OMRTemplateLayoutDefinition
''' passed in, editing its lists in place.
''' </summary>
Public NotInheritable Class OMRDesignHierarchy

    ''' <summary>
    ''' Plural keys name object collections. NormalizeFolderObjectTypeKey accepts them as aliases
    ''' and maps each to the singular FolderObjectType* value below, which is the form stored on
    ''' folders.
    ''' </summary>
    Public Const SemanticFrames As String = "frames"
    Public Const SemanticShapes As String = "shapes"
    Public Const SemanticMarks As String = "marks"
    Public Const SemanticBubbleGrids As String = "bubble-grids"
    Public Const SemanticTexts As String = "texts"
    Public Const SemanticLines As String = "lines"
    Public Const SemanticMachineCodes As String = "machine-codes"
    Public Const SemanticImages As String = "images"
    ''' <summary>
    ''' The singular keys are the canonical folder type values. GetObjectTypeKey returns the same
    ''' values, so a folder type and an object type can be compared directly with string equality.
    ''' </summary>
    Public Const FolderObjectTypeLine As String = "line"
    Public Const FolderObjectTypeBubbleGrid As String = "bubble-grid"
    Public Const FolderObjectTypeShape As String = "shape"
    Public Const FolderObjectTypeFrame As String = "frame"
    Public Const FolderObjectTypeText As String = "text"
    Public Const FolderObjectTypeTable As String = "table"
    Public Const FolderObjectTypeImage As String = "image"
    Public Const FolderObjectTypeMachineCode As String = "machine-code"
    Public Const FolderObjectTypeRegistrationMark As String = "registration-mark"
    ''' <summary>
    ''' Mutating calls apply Math.Max with this value, so a layout carrying a higher number keeps
    ''' it. EnsureLayoutHierarchy reads the stored value first to decide whether the pre-25
    ''' empty-object migration applies.
    ''' </summary>
    Public Const CurrentHierarchySchemaVersion As Integer = 28
    ''' <summary>
    ''' Marks the General folder in SemanticKey. FindGeneralFolder checks this key before the
    ''' IsGeneralFolder flag, and EnsureGeneralFolder writes both.
    ''' </summary>
    Public Const GeneralFolderSemanticKey As String = "system.general"
    ''' <summary>
    ''' Computed once from RGB 255, 214, 102 with full alpha. It is used for new folders and to
    ''' replace a folder color of 0, because 0 means no color was set.
    ''' </summary>
    Private Shared ReadOnly DefaultFolderColorArgb As Integer = Color.FromArgb(255, 214, 102).ToArgb()

    ''' <summary>
    ''' Private, so the type cannot be instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Entry point for normalization, run at the start of most public operations here; unlike the
    ''' query helpers it throws for a null layout. It fills in page defaults, repairs folders,
    ''' guarantees a General folder, migrates old empty positions, then rebuilds assignments and
    ''' restore lists. This order must be kept: assignments depend on the final set of group ids,
    ''' and restore lists depend on the final assignments.
    ''' </summary>
    Public Shared Sub EnsureLayoutHierarchy(layout As OMRTemplateLayoutDefinition)
        If layout Is Nothing Then
            Throw New ArgumentNullException(NameOf(layout))
        End If

        If layout.Page Is Nothing Then
            layout.Page = New OMRPageLayoutItem()
        End If

        ' A blank page id gets a fresh GUID in the 32-hex-digit "N" format, the same format used
        ' for folder ids.
        If String.IsNullOrWhiteSpace(layout.Page.Id) Then
            layout.Page.Id = Guid.NewGuid().ToString("N")
        End If

        If String.IsNullOrWhiteSpace(layout.Page.Name) Then
            layout.Page.Name = "Page 1"
        End If

        ' A serial of zero or below counts as unset and is replaced by a newly generated one.
        If layout.Page.SerialNumber <= 0 Then
            layout.Page.SerialNumber = OMRPageLayoutItem.CreateNumericSerialNumber()
        End If

        ' Page size and profile are overwritten on every call, not only when missing. Any other
        ' size stored on the page is therefore reset to A4 portrait, 210 × 297 mm, each time the
        ' hierarchy is normalized.
        layout.Page.WidthMm = 210.0R
        layout.Page.HeightMm = 297.0R
        layout.Page.PageProfile = OMRPageProfile.A4Full

        ' Both lists must exist before the normalizers run, because NormalizeFolders and
        ' NormalizeAssignments iterate them without checking for Nothing.
        If layout.ObjectGroups Is Nothing Then
            layout.ObjectGroups = New List(Of OMRDesignGroupLayoutItem)()
        End If

        If layout.ObjectGroupAssignments Is Nothing Then
            layout.ObjectGroupAssignments = New List(Of OMRObjectGroupAssignment)()
        End If

        ' Read before normalization because the migration below keys on the version the layout
        ' arrived with, and the last line of this method raises it.
        Dim originalSchemaVersion As Integer = layout.SchemaVersion

        ' Folders go first: ids are made unique and empties are re-parented, and both
        ' EnsureGeneralFolder and NormalizeAssignments rely on that.
        NormalizeFolders(layout)
        ' Runs after NormalizeFolders, so a General folder it adds is already in ObjectGroups when
        ' NormalizeAssignments collects the valid group ids.
        EnsureGeneralFolder(layout)

        ' Applies only to layouts stored with schema versions 1 to 24. An empty object whose left
        ' and top are both within 1e-7 mm of 0 is moved to 105, 148.5 mm, which is half of the 210
        ' × 297 page set above. Version 0 or below, and version 25 or higher, skip this step.
        If originalSchemaVersion > 0 AndAlso originalSchemaVersion < 25 Then
            For Each emptyItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
                If emptyItem IsNot Nothing AndAlso
                   emptyItem.IsEmptyObject AndAlso
                   Math.Abs(emptyItem.EmptyLeftMm) < 0.0000001R AndAlso
                   Math.Abs(emptyItem.EmptyTopMm) < 0.0000001R Then
                    emptyItem.EmptyLeftMm = 105.0R
                    emptyItem.EmptyTopMm = 148.5R
                End If
            Next
        End If
        ' Assignments are rebuilt only after every group exists, the General folder included,
        ' because an assignment whose group id is unknown at this point is dropped.
        NormalizeAssignments(layout)
        ' Needs the rebuilt assignments, because restore lists are trimmed to the ids currently
        ' assigned to each folder or to the empties under it.
        NormalizeFolderRestoreStates(layout)
        layout.SchemaVersion = Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
    End Sub

    ''' <summary>
    ''' Creates a top-level folder and appends it; a folder made here is never default or General.
    ''' Example: CreateFolder(layout, "  ", 0, "Labels") gives a folder named "Folder" with the
    ''' default color and type "text". An unknown type key becomes the empty string, which makes the
    ''' folder untyped and able to accept any object.
    ''' </summary>
    Public Shared Function CreateFolder(layout As OMRTemplateLayoutDefinition, folderName As String, Optional colorArgb As Integer = 0, Optional objectTypeKey As String = "") As OMRDesignGroupLayoutItem
        If layout Is Nothing Then
            Throw New ArgumentNullException(NameOf(layout))
        End If

        ' Normalizing first means GetNextFolderSortOrder sees repaired sort orders, so the new
        ' folder sorts after all existing groups.
        EnsureLayoutHierarchy(layout)

        Dim resolvedName As String = If(folderName, String.Empty).Trim()
        If resolvedName.Length = 0 Then
            resolvedName = "Folder"
        End If

        Dim resolvedColorArgb As Integer = colorArgb
        ' 0 is the optional default and means no color was chosen. It is replaced by the shared
        ' folder color, the same rule NormalizeFolders applies.
        If resolvedColorArgb = 0 Then
            resolvedColorArgb = DefaultFolderColorArgb
        End If

        Dim resolvedObjectTypeKey As String = NormalizeFolderObjectTypeKey(objectTypeKey)

        Dim item As New OMRDesignGroupLayoutItem() With {
            .Id = Guid.NewGuid().ToString("N"),
            .Name = resolvedName,
            .SemanticKey = String.Empty,
            .ObjectTypeKey = resolvedObjectTypeKey,
            .IsDefaultFolder = False,
            .IsGeneralFolder = False,
            .IsEmptyObject = False,
            .ParentFolderId = String.Empty,
            .EmptyLeftMm = 0.0R,
            .EmptyTopMm = 0.0R,
            .SortOrder = GetNextFolderSortOrder(layout),
            .ColorArgb = resolvedColorArgb,
            .IsVisible = True,
            .IsLocked = False,
            .VisibilityRestoreStates = New List(Of OMRFolderChildStateRecord)(),
            .LockRestoreStates = New List(Of OMRFolderChildStateRecord)()
        }
        layout.ObjectGroups.Add(item)
        layout.SchemaVersion = Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
        Return item
    End Function

    ''' <summary>
    ''' Adds an empty object under a folder and returns it, or returns Nothing for a null layout.
    ''' The parent falls back to the General folder when the id is blank, unknown or names another
    ''' empty object. As a result, empties always sit directly under a folder and never inside each
    ''' other.
    ''' </summary>
    Public Shared Function CreateEmptyObject(layout As OMRTemplateLayoutDefinition, parentFolderId As String, Optional emptyName As String = "") As OMRDesignGroupLayoutItem
        If layout Is Nothing Then
            Return Nothing
        End If

        EnsureLayoutHierarchy(layout)

        Dim parentFolder As OMRDesignGroupLayoutItem = Nothing
        Dim resolvedParentFolderId As String = If(parentFolderId, String.Empty).Trim()
        If resolvedParentFolderId.Length > 0 Then
            parentFolder = FindGroupById(layout, resolvedParentFolderId)
        End If

        If parentFolder Is Nothing OrElse parentFolder.IsEmptyObject Then
            parentFolder = FindGeneralFolder(layout)
        End If

        If parentFolder Is Nothing Then
            Return Nothing
        End If

        Dim resolvedName As String = If(emptyName, String.Empty).Trim()
        If resolvedName.Length = 0 Then
            resolvedName = "Empty"
        End If

        ' The position 105, 148.5 mm is half of the A4 page size set by EnsureLayoutHierarchy. The
        ' 12 × 12 mm size matches the values NormalizeFolders uses to repair invalid numbers. The
        ' fixed color here is not DefaultFolderColorArgb.
        Dim item As New OMRDesignGroupLayoutItem() With {
            .Id = Guid.NewGuid().ToString("N"),
            .Name = resolvedName,
            .SemanticKey = String.Empty,
            .ObjectTypeKey = String.Empty,
            .IsDefaultFolder = False,
            .IsGeneralFolder = False,
            .IsEmptyObject = True,
            .ParentFolderId = parentFolder.Id,
            .EmptyLeftMm = 105.0R,
            .EmptyTopMm = 148.5R,
            .EmptyWidthMm = 12.0R,
            .EmptyHeightMm = 12.0R,
            .SortOrder = GetNextFolderSortOrder(layout),
            .ColorArgb = Color.FromArgb(232, 236, 242).ToArgb(),
            .IsVisible = True,
            .IsLocked = False,
            .VisibilityRestoreStates = New List(Of OMRFolderChildStateRecord)(),
            .LockRestoreStates = New List(Of OMRFolderChildStateRecord)()
        }
        layout.ObjectGroups.Add(item)
        layout.SchemaVersion = Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
        Return item
    End Function

    ''' <summary>
    ''' Deletes an empty object and moves its direct members up to the empty's parent folder through
    ''' SetObjectParentGroup. When that parent id is blank, the move removes the assignment and
    ''' leaves the object ungrouped. Returns False and changes nothing when the id is blank or
    ''' unknown, or when it names a real folder.
    ''' </summary>
    Public Shared Function DeleteEmptyObject(layout As OMRTemplateLayoutDefinition, emptyId As String) As Boolean
        If layout Is Nothing OrElse
           String.IsNullOrWhiteSpace(emptyId) Then
            Return False
        End If

        EnsureLayoutHierarchy(layout)

        Dim emptyObject As OMRDesignGroupLayoutItem =
            FindGroupById(layout, emptyId)
        If emptyObject Is Nothing OrElse
           Not emptyObject.IsEmptyObject Then
            Return False
        End If

        Dim parentFolderId As String =
            If(emptyObject.ParentFolderId, String.Empty).Trim()
        ' The ids are copied into a new list before the loop, so SetObjectParentGroup can rewrite
        ' assignments, and even replace layout.ObjectGroupAssignments through normalization, while
        ' this loop runs.
        Dim directMemberIds As List(Of String) =
            GetDirectGroupMemberObjectIds(layout, emptyObject.Id)

        ' If the parent folder's type rejects an object, SetObjectParentGroup returns False and
        ' the assignment still points at the removed empty. The next EnsureLayoutHierarchy drops
        ' it, because its group id no longer exists.
        For Each objectId As String In directMemberIds
            SetObjectParentGroup(layout, objectId, parentFolderId)
        Next

        layout.ObjectGroups.Remove(emptyObject)
        layout.SchemaVersion =
            Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
        Return True
    End Function

    ''' <summary>
    ''' Lists the empty objects whose ParentFolderId matches folderId, ignoring case. The id is
    ''' compared without trimming, so a padded id finds nothing.
    ''' </summary>
    Public Shared Function GetEmptyObjectsInFolder(layout As OMRTemplateLayoutDefinition, folderId As String) As List(Of OMRDesignGroupLayoutItem)
        Dim result As New List(Of OMRDesignGroupLayoutItem)()
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(folderId) Then
            Return result
        End If

        EnsureLayoutHierarchy(layout)

        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item Is Nothing OrElse Not item.IsEmptyObject Then
                Continue For
            End If

            If String.Equals(If(item.ParentFolderId, String.Empty), folderId, StringComparison.OrdinalIgnoreCase) Then
                result.Add(item)
            End If
        Next

        ' Orders by SortOrder and then by case-insensitive name. The Nothing branches would put
        ' missing items last, but the filter above never adds any.
        result.Sort(Function(leftItem As OMRDesignGroupLayoutItem, rightItem As OMRDesignGroupLayoutItem) As Integer
                        If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                            Return 0
                        End If

                        If leftItem Is Nothing Then
                            Return 1
                        End If

                        If rightItem Is Nothing Then
                            Return -1
                        End If

                        Dim sortCompare As Integer = leftItem.SortOrder.CompareTo(rightItem.SortOrder)
                        If sortCompare <> 0 Then
                            Return sortCompare
                        End If

                        Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                    End Function)
        Return result
    End Function

    ''' <summary>
    ''' Removes a folder without deleting the layout objects in it. Their assignments are deleted,
    ''' along with those of objects inside the folder's empties, which leaves those objects
    ''' ungrouped, and the folder's empties are removed too. The General folder cannot be deleted.
    ''' Returns whether the folder was actually removed from ObjectGroups.
    ''' </summary>
    Public Shared Function DeleteFolderMoveChildrenToPage(layout As OMRTemplateLayoutDefinition, folderId As String) As Boolean
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(folderId) Then
            Return False
        End If
        EnsureLayoutHierarchy(layout)
        Dim normalizedFolderId As String = folderId.Trim()
        Dim folderItem As OMRDesignGroupLayoutItem = FindGroupById(layout, normalizedFolderId)
        If folderItem Is Nothing OrElse folderItem.IsGeneralFolder Then
            Return False
        End If

        ' Ids of the empties parented by this folder, collected before any removal so their
        ' members' assignments can be cleared in the same RemoveAll pass. If folderId names an
        ' empty object itself, this set stays empty, because empties are never parents.
        Dim groupedEmptyIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item Is Nothing OrElse Not item.IsEmptyObject Then
                Continue For
            End If

            If String.Equals(If(item.ParentFolderId, String.Empty), normalizedFolderId, StringComparison.OrdinalIgnoreCase) Then
                groupedEmptyIds.Add(item.Id)
            End If
        Next

        ' An assignment whose GroupId is Nothing is compared as an empty string, which matches
        ' neither the folder id nor any empty id.
        layout.ObjectGroupAssignments.RemoveAll(Function(assignment As OMRObjectGroupAssignment) _
            assignment IsNot Nothing AndAlso
            (String.Equals(If(assignment.GroupId, String.Empty), normalizedFolderId, StringComparison.OrdinalIgnoreCase) OrElse
             groupedEmptyIds.Contains(If(assignment.GroupId, String.Empty))))

        ' Empties are removed before the folder itself; the objects that were inside them already
        ' lost their assignments above.
        If groupedEmptyIds.Count > 0 Then
            layout.ObjectGroups.RemoveAll(Function(groupItem As OMRDesignGroupLayoutItem) _
                groupItem IsNot Nothing AndAlso groupedEmptyIds.Contains(groupItem.Id))
        End If

        Dim removed As Boolean = layout.ObjectGroups.Remove(folderItem)
        If removed Then
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
        End If

        Return removed
    End Function

    ''' <summary>
    ''' Returns the group id from the first assignment whose object id matches, ignoring case, or an
    ''' empty string when the object is ungrouped. Normalization keeps at most one assignment per
    ''' object, so the first match is the only one. The object id is compared as given, without
    ''' trimming.
    ''' </summary>
    Public Shared Function GetObjectParentGroupId(layout As OMRTemplateLayoutDefinition, objectId As String) As String
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return String.Empty
        End If

        EnsureLayoutHierarchy(layout)

        For Each assignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
            If assignment Is Nothing Then
                Continue For
            End If

            If String.Equals(assignment.ObjectId, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return If(assignment.GroupId, String.Empty)
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Moves an object into a folder or empty, or ungroups it when groupId is blank, and returns
    ''' True only when something changed. It returns False for an object id not found in the
    ''' layout's item collections, an unknown group, or a typed folder that rejects the object's
    ''' type. It also returns False when ungrouping an object that has no assignment, or when
    ''' assigning the group the object already has.
    ''' </summary>
    Public Shared Function SetObjectParentGroup(layout As OMRTemplateLayoutDefinition, objectId As String, groupId As String) As Boolean
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return False
        End If

        EnsureLayoutHierarchy(layout)

        Dim normalizedObjectId As String = objectId.Trim()
        Dim normalizedGroupId As String = If(groupId, String.Empty).Trim()

        ' Only ids of real layout items may be assigned; NormalizeAssignments drops any other id
        ' on its next run.
        If Not BuildObjectIdSet(layout).Contains(normalizedObjectId) Then
            Return False
        End If

        If normalizedGroupId.Length > 0 Then
            Dim groupItem As OMRDesignGroupLayoutItem = FindGroupById(layout, normalizedGroupId)
            If groupItem Is Nothing OrElse
               Not CanFolderAcceptObject(layout, groupItem, normalizedObjectId) Then
                Return False
            End If
        End If

        Dim assignment As OMRObjectGroupAssignment = Nothing
        For Each currentAssignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
            If currentAssignment Is Nothing Then
                Continue For
            End If

            If String.Equals(currentAssignment.ObjectId, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                assignment = currentAssignment
                Exit For
            End If
        Next

        ' A blank group id means ungroup: the assignment is removed rather than kept with an empty
        ' group.
        If normalizedGroupId.Length = 0 Then
            If assignment Is Nothing Then
                Return False
            End If

            layout.ObjectGroupAssignments.Remove(assignment)
            layout.SchemaVersion =
                Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
            Return True
        End If

        ' Changing the group resets the containment flag and dock mode, because they belong to the
        ' previous group. NormalizeAssignments keeps them only on assignments to empties.
        If assignment IsNot Nothing Then
            If String.Equals(assignment.GroupId, normalizedGroupId, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            assignment.GroupId = normalizedGroupId
            assignment.EmptyContainmentArmed = False
            assignment.EmptyDockMode = OMREmptyChildDockMode.None
        Else
            layout.ObjectGroupAssignments.Add(
                New OMRObjectGroupAssignment() With {
                    .ObjectId = normalizedObjectId,
                    .GroupId = normalizedGroupId,
                    .EmptyContainmentArmed = False,
                    .EmptyDockMode = OMREmptyChildDockMode.None
                })
        End If

        layout.SchemaVersion = Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
        Return True
    End Function

    ''' <summary>
    ''' Read-only lookup. Unlike GetObjectParentGroupId it does not run EnsureLayoutHierarchy, so it
    ''' returns the stored assignment instance without normalizing the layout first. It trims the id
    ''' before comparing.
    ''' </summary>
    Public Shared Function FindObjectGroupAssignment(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRObjectGroupAssignment
        If layout Is Nothing OrElse
           layout.ObjectGroupAssignments Is Nothing OrElse
           String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        Dim normalizedObjectId As String = objectId.Trim()
        For Each assignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
            If assignment Is Nothing Then
                Continue For
            End If

            If String.Equals(assignment.ObjectId, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                Return assignment
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Maps any accepted spelling of an object type, in any case and with surrounding spaces, to
    ''' its singular folder key. Anything else gives the empty string, which means an untyped
    ''' folder. Example: "  Barcodes " is trimmed and lowered to "barcodes" and returns
    ''' "machine-code", while "circle" returns "".
    ''' </summary>
    Public Shared Function NormalizeFolderObjectTypeKey(objectTypeKey As String) As String
        Dim normalizedKey As String = If(objectTypeKey, String.Empty).Trim().ToLowerInvariant()
        Select Case normalizedKey
            Case FolderObjectTypeLine, SemanticLines
                Return FolderObjectTypeLine
            Case FolderObjectTypeBubbleGrid, "bubble", "bubbles", SemanticBubbleGrids
                Return FolderObjectTypeBubbleGrid
            Case FolderObjectTypeShape, SemanticShapes
                Return FolderObjectTypeShape
            Case FolderObjectTypeFrame, SemanticFrames
                Return FolderObjectTypeFrame
            Case FolderObjectTypeText, SemanticTexts, "label", "labels"
                Return FolderObjectTypeText
            Case FolderObjectTypeTable, "tables"
                Return FolderObjectTypeTable
            Case FolderObjectTypeImage, SemanticImages
                Return FolderObjectTypeImage
            Case FolderObjectTypeMachineCode, SemanticMachineCodes, "barcode", "barcodes"
                Return FolderObjectTypeMachineCode
            Case FolderObjectTypeRegistrationMark, "registration-marks"
                Return FolderObjectTypeRegistrationMark
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Finds the collection that holds the id and returns that collection's singular type key, or
    ''' an empty string when none does. Collections are searched in a fixed order starting with
    ''' lines, so if one id appeared in two collections, the earlier one decides. No normalization
    ''' runs here.
    ''' </summary>
    Public Shared Function GetObjectTypeKey(layout As OMRTemplateLayoutDefinition, objectId As String) As String
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return String.Empty
        End If

        Dim normalizedObjectId As String = objectId.Trim()

        If layout.Lines IsNot Nothing Then
            For Each item As OMRLineLayoutItem In layout.Lines
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeLine
                End If
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each item As OMRBubbleGridLayoutItem In layout.BubbleGrids
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeBubbleGrid
                End If
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each item As OMRShapeLayoutItem In layout.Shapes
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeShape
                End If
            Next
        End If

        If layout.Frames IsNot Nothing Then
            For Each item As OMRFrameLayoutItem In layout.Frames
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeFrame
                End If
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each item As OMRTextLayoutItem In layout.Texts
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeText
                End If
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each item As OMRTableLayoutItem In layout.Tables
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeTable
                End If
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each item As OMRImageLayoutItem In layout.Images
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeImage
                End If
            Next
        End If

        If layout.MachineCodes IsNot Nothing Then
            For Each item As OMRMachineCodeLayoutItem In layout.MachineCodes
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeMachineCode
                End If
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each item As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
                If item IsNot Nothing AndAlso String.Equals(item.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return FolderObjectTypeRegistrationMark
                End If
            Next
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Empty objects accept any object, and so do untyped folders. A typed folder accepts only an
    ''' object found in the layout whose type key equals the folder's. A "bubble-grid" folder
    ''' therefore rejects a text id and any id missing from the collections.
    ''' </summary>
    Public Shared Function CanFolderAcceptObject(layout As OMRTemplateLayoutDefinition, folderItem As OMRDesignGroupLayoutItem, objectId As String) As Boolean
        If layout Is Nothing OrElse folderItem Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return False
        End If

        If folderItem.IsEmptyObject Then
            Return True
        End If

        ' The stored key is normalized again, so a folder that has not yet passed through
        ' NormalizeFolders still compares by its canonical type.
        Dim folderType As String = NormalizeFolderObjectTypeKey(folderItem.ObjectTypeKey)
        If folderType.Length = 0 Then
            Return True
        End If

        Dim objectType As String = GetObjectTypeKey(layout, objectId)
        Return objectType.Length > 0 AndAlso
               String.Equals(folderType, objectType, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the first folder flagged default for the given type. Returns Nothing when the type
    ''' key is not recognised or no folder of that type is default. NormalizeFolders clears the flag
    ''' on all but the first default per type, so at most one folder can match.
    ''' </summary>
    Public Shared Function FindDefaultFolderForObjectType(layout As OMRTemplateLayoutDefinition, objectTypeKey As String) As OMRDesignGroupLayoutItem
        If layout Is Nothing Then
            Return Nothing
        End If

        EnsureLayoutHierarchy(layout)

        Dim normalizedType As String = NormalizeFolderObjectTypeKey(objectTypeKey)
        If normalizedType.Length = 0 Then
            Return Nothing
        End If

        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item Is Nothing OrElse item.IsEmptyObject Then
                Continue For
            End If

            If item.IsDefaultFolder AndAlso
               String.Equals(NormalizeFolderObjectTypeKey(item.ObjectTypeKey), normalizedType, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets or clears the default flag of one folder and reports whether any flag changed. An
    ''' untyped folder can never be default: for it the call only clears a stale flag, and returns
    ''' True only when it did so.
    ''' </summary>
    Public Shared Function SetDefaultFolder(layout As OMRTemplateLayoutDefinition, folderId As String, isDefault As Boolean) As Boolean
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(folderId) Then
            Return False
        End If

        EnsureLayoutHierarchy(layout)

        Dim folderItem As OMRDesignGroupLayoutItem = FindGroupById(layout, folderId)
        If folderItem Is Nothing Then
            Return False
        End If

        Dim normalizedType As String = NormalizeFolderObjectTypeKey(folderItem.ObjectTypeKey)
        If normalizedType.Length = 0 Then
            If folderItem.IsDefaultFolder Then
                folderItem.IsDefaultFolder = False
                layout.SchemaVersion = Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
                Return True
            End If
            Return False
        End If

        Dim changed As Boolean = False
        ' Setting a default walks every group of the same type and sets the flag on this folder
        ' alone, so the previous default is cleared in the same pass. Empty objects have no type
        ' key after normalization, so they are never touched.
        If isDefault Then
            For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
                If item Is Nothing OrElse
                   Not String.Equals(NormalizeFolderObjectTypeKey(item.ObjectTypeKey), normalizedType, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim newValue As Boolean = String.Equals(item.Id, folderItem.Id, StringComparison.OrdinalIgnoreCase)
                If item.IsDefaultFolder <> newValue Then
                    item.IsDefaultFolder = newValue
                    changed = True
                End If
            Next
        ElseIf folderItem.IsDefaultFolder Then
            folderItem.IsDefaultFolder = False
            changed = True
        End If

        If changed Then
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, CurrentHierarchySchemaVersion)
        End If

        Return changed
    End Function

    ''' <summary>
    ''' Linear search by id, ignoring case. It does not trim the id or normalize the layout, and it
    ''' returns Nothing when layout.ObjectGroups has not been created yet.
    ''' </summary>
    Public Shared Function FindGroupById(layout As OMRTemplateLayoutDefinition, groupId As String) As OMRDesignGroupLayoutItem
        If layout Is Nothing OrElse
           layout.ObjectGroups Is Nothing OrElse
           String.IsNullOrWhiteSpace(groupId) Then
            Return Nothing
        End If

        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item IsNot Nothing AndAlso
               String.Equals(item.Id, groupId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches SemanticKey ignoring case, without trimming either side. FindGeneralFolder, by
    ''' contrast, trims the stored key.
    ''' </summary>
    Public Shared Function FindGroupBySemanticKey(layout As OMRTemplateLayoutDefinition, semanticKey As String) As OMRDesignGroupLayoutItem
        If layout Is Nothing OrElse
           layout.ObjectGroups Is Nothing OrElse
           String.IsNullOrWhiteSpace(semanticKey) Then
            Return Nothing
        End If

        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item IsNot Nothing AndAlso
               String.Equals(If(item.SemanticKey, String.Empty), semanticKey, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Counts direct assignments plus, for a real folder, one per empty object inside it; objects
    ''' held by those empties are not counted. Example: a folder with two assigned objects and one
    ''' empty holding three objects gives 3, while GetGroupMemberObjectIds returns five ids.
    ''' </summary>
    Public Shared Function GetGroupMemberCount(layout As OMRTemplateLayoutDefinition, groupId As String) As Integer
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(groupId) Then
            Return 0
        End If

        EnsureLayoutHierarchy(layout)

        Dim groupItem As OMRDesignGroupLayoutItem =
            FindGroupById(layout, groupId)
        If groupItem Is Nothing Then
            Return 0
        End If

        Dim memberCount As Integer =
            GetDirectGroupMemberObjectIds(layout, groupItem.Id).Count

        If Not groupItem.IsEmptyObject Then
            memberCount += GetEmptyObjectsInFolder(layout, groupItem.Id).Count
        End If

        Return memberCount
    End Function

    Public Shared Function GetGroupMemberObjectIds(layout As OMRTemplateLayoutDefinition, groupId As String) As List(Of String)
        ' A null layout or blank id gives an empty list, returned before normalization
        ' runs.
        Dim result As New List(Of String)()
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(groupId) Then
            Return result
        End If

        EnsureLayoutHierarchy(layout)
        ' Direct members come first. For a folder, the members of each of its empties follow, in
        ' the empties' sort order.
        result = GetDirectGroupMemberObjectIds(layout, groupId)

        Dim folderItem As OMRDesignGroupLayoutItem =
            FindGroupById(layout, groupId)
        If folderItem Is Nothing OrElse folderItem.IsEmptyObject Then
            Return result
        End If

        For Each emptyItem As OMRDesignGroupLayoutItem In GetEmptyObjectsInFolder(layout, folderItem.Id)
            For Each objectId As String In GetDirectGroupMemberObjectIds(layout, emptyItem.Id)
                ' Case-insensitive duplicate check by a linear scan of the result, so an id is
                ' listed once even if several sources name it.
                Dim alreadyAdded As Boolean = False
                For Each existingObjectId As String In result
                    If String.Equals(existingObjectId, objectId, StringComparison.OrdinalIgnoreCase) Then
                        alreadyAdded = True
                        Exit For
                    End If
                Next

                If Not alreadyAdded Then
                    result.Add(objectId)
                End If
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Collects the trimmed object ids of assignments to exactly this group id. It skips
    ''' normalization, so callers that need consistent data run EnsureLayoutHierarchy first. An
    ''' assignment whose GroupId is Nothing never matches.
    ''' </summary>
    Private Shared Function GetDirectGroupMemberObjectIds(layout As OMRTemplateLayoutDefinition, groupId As String) As List(Of String)
        Dim result As New List(Of String)()
        If layout Is Nothing OrElse
           layout.ObjectGroupAssignments Is Nothing OrElse
           String.IsNullOrWhiteSpace(groupId) Then
            Return result
        End If

        For Each assignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
            If assignment Is Nothing OrElse
               String.IsNullOrWhiteSpace(assignment.ObjectId) Then
                Continue For
            End If

            If String.Equals(assignment.GroupId, groupId, StringComparison.OrdinalIgnoreCase) Then
                result.Add(assignment.ObjectId.Trim())
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Looks up a saved child state by object id, ignoring case but without trimming. On a miss it
    ''' returns False and leaves stateValue unchanged, so its value means nothing then.
    ''' </summary>
    Public Shared Function TryGetFolderRestoreState(records As List(Of OMRFolderChildStateRecord),
                                                    objectId As String,
                                                    ByRef stateValue As Boolean) As Boolean
        If records Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return False
        End If

        For Each record As OMRFolderChildStateRecord In records
            If record IsNot Nothing AndAlso
               String.Equals(record.ObjectId, objectId, StringComparison.OrdinalIgnoreCase) Then
                stateValue = record.State
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Updates the first record for the trimmed id or appends a new one, so repeated calls never
    ''' add duplicates for the same id.
    ''' </summary>
    Public Shared Sub SetFolderRestoreState(records As List(Of OMRFolderChildStateRecord),
                                            objectId As String,
                                            stateValue As Boolean)
        If records Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return
        End If

        Dim normalizedObjectId As String = objectId.Trim()
        For Each record As OMRFolderChildStateRecord In records
            If record IsNot Nothing AndAlso
               String.Equals(record.ObjectId, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                record.State = stateValue
                Return
            End If
        Next

        records.Add(New OMRFolderChildStateRecord() With {
            .ObjectId = normalizedObjectId,
            .State = stateValue
        })
    End Sub

    ''' <summary>
    ''' Removes every record for the id and, in the same pass, any Nothing entries in the list.
    ''' </summary>
    Public Shared Sub RemoveFolderRestoreState(records As List(Of OMRFolderChildStateRecord),
                                               objectId As String)
        If records Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return
        End If

        Dim normalizedObjectId As String = objectId.Trim()
        records.RemoveAll(Function(record As OMRFolderChildStateRecord) _
            record Is Nothing OrElse
            String.Equals(If(record.ObjectId, String.Empty), normalizedObjectId, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' Recognises a shape as a bubble correction highlight by any of three markers, checked in
    ''' order. These are a non-blank BubbleCorrectionSourceBubbleId, an id starting with
    ''' "bubblehighlight_", or a name starting with "BubbleHighlight_". Both prefixes are compared
    ''' ignoring case.
    ''' </summary>
    Public Shared Function IsPinkCorrectionShape(shapeItem As OMRShapeLayoutItem) As Boolean
        If shapeItem Is Nothing Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(shapeItem.BubbleCorrectionSourceBubbleId) Then
            Return True
        End If

        If Not String.IsNullOrWhiteSpace(shapeItem.Id) AndAlso
           shapeItem.Id.StartsWith("bubblehighlight_", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return Not String.IsNullOrWhiteSpace(shapeItem.Name) AndAlso
               shapeItem.Name.StartsWith("BubbleHighlight_", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Two passes, so the semantic key wins over the IsGeneralFolder flag: when an unnormalized
    ''' layout has the two on different groups, the keyed folder is returned. Empty objects are
    ''' never returned. Nothing is normalized here, so on a raw layout this can return Nothing.
    ''' </summary>
    Public Shared Function FindGeneralFolder(layout As OMRTemplateLayoutDefinition) As OMRDesignGroupLayoutItem
        If layout Is Nothing OrElse layout.ObjectGroups Is Nothing Then
            Return Nothing
        End If

        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item IsNot Nothing AndAlso
               Not item.IsEmptyObject AndAlso
               String.Equals(If(item.SemanticKey, String.Empty).Trim(), GeneralFolderSemanticKey, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item IsNot Nothing AndAlso
               Not item.IsEmptyObject AndAlso
               item.IsGeneralFolder Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs only the General folder repair, not the full EnsureLayoutHierarchy. It guarantees a
    ''' General folder without touching ids, assignments, page size or schema version.
    ''' </summary>
    Public Shared Function GetOrCreateGeneralFolder(layout As OMRTemplateLayoutDefinition) As OMRDesignGroupLayoutItem
        If layout Is Nothing Then
            Return Nothing
        End If

        If layout.ObjectGroups Is Nothing Then
            layout.ObjectGroups = New List(Of OMRDesignGroupLayoutItem)()
        End If

        EnsureGeneralFolder(layout)
        Return FindGeneralFolder(layout)
    End Function

    ''' <summary>
    ''' Guarantees that exactly one non-empty group carries the General role. The first group
    ''' flagged or keyed as General keeps the role and later ones are demoted. Failing that, an
    ''' untyped folder named "General" is adopted; failing that, a new one is created. The chosen
    ''' folder's fields are then forced to their General values.
    ''' </summary>
    Private Shared Sub EnsureGeneralFolder(layout As OMRTemplateLayoutDefinition)
        If layout Is Nothing Then
            Return
        End If

        If layout.ObjectGroups Is Nothing Then
            layout.ObjectGroups = New List(Of OMRDesignGroupLayoutItem)()
        End If

        Dim generalFolder As OMRDesignGroupLayoutItem = Nothing
        For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If item Is Nothing OrElse item.IsEmptyObject Then
                Continue For
            End If

            If item.IsGeneralFolder OrElse
               String.Equals(If(item.SemanticKey, String.Empty).Trim(), GeneralFolderSemanticKey, StringComparison.OrdinalIgnoreCase) Then
                If generalFolder Is Nothing Then
                    generalFolder = item
                Else
                    item.IsGeneralFolder = False
                    If String.Equals(If(item.SemanticKey, String.Empty).Trim(), GeneralFolderSemanticKey, StringComparison.OrdinalIgnoreCase) Then
                        item.SemanticKey = String.Empty
                    End If
                End If
            End If
        Next

        If generalFolder Is Nothing Then
            ' Adoption by name: an untyped folder named "General", in any case, takes the role
            ' before a new folder would be added.
            For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
                If item IsNot Nothing AndAlso
                   Not item.IsEmptyObject AndAlso
                   NormalizeFolderObjectTypeKey(item.ObjectTypeKey).Length = 0 AndAlso
                   String.Equals(If(item.Name, String.Empty).Trim(), "General", StringComparison.OrdinalIgnoreCase) Then
                    generalFolder = item
                    generalFolder.IsGeneralFolder = True
                    Exit For
                End If
            Next
        End If

        ' SortOrder 1 places a newly created General folder ahead of folders numbered by
        ' NormalizeFolders, which start at 10.
        If generalFolder Is Nothing Then
            generalFolder = New OMRDesignGroupLayoutItem() With {
                .Id = Guid.NewGuid().ToString("N"),
                .Name = "General",
                .SemanticKey = GeneralFolderSemanticKey,
                .ObjectTypeKey = String.Empty,
                .IsDefaultFolder = False,
                .IsGeneralFolder = True,
                .IsEmptyObject = False,
                .ParentFolderId = String.Empty,
                .EmptyLeftMm = 0.0R,
                .EmptyTopMm = 0.0R,
                .SortOrder = 1,
                .ColorArgb = DefaultFolderColorArgb,
                .IsVisible = True,
                .IsLocked = False,
                .VisibilityRestoreStates = New List(Of OMRFolderChildStateRecord)(),
                .LockRestoreStates = New List(Of OMRFolderChildStateRecord)()
            }
            layout.ObjectGroups.Add(generalFolder)
        End If

        ' These assignments run for every chosen folder, so an adopted or flagged folder also ends
        ' up with no type, no parent and no default flag.
        generalFolder.IsEmptyObject = False
        generalFolder.ParentFolderId = String.Empty
        generalFolder.SemanticKey = GeneralFolderSemanticKey
        generalFolder.ObjectTypeKey = String.Empty
        generalFolder.IsDefaultFolder = False
        generalFolder.IsGeneralFolder = True
    End Sub

    ''' <summary>
    ''' Rebuilds ObjectGroups in three passes. The first drops Nothing entries and repairs ids,
    ''' names, type keys, default flags, colors and sort orders. The second separates folders from
    ''' empties and repairs empty sizes and positions. The third checks each empty's parent. Folders
    ''' are kept flat, with ParentFolderId cleared.
    ''' </summary>
    Private Shared Sub NormalizeFolders(layout As OMRTemplateLayoutDefinition)
        Dim normalizedGroups As New List(Of OMRDesignGroupLayoutItem)()
        Dim usedFolderIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim defaultTypeSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim nextSortOrder As Integer = 10

        For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If groupItem Is Nothing Then
                Continue For
            End If

            ' Blank or repeated ids get a new GUID. The first group with a given id keeps it and
            ' later duplicates are renamed, so assignments that refer to that id stay with the
            ' first group.
            Dim groupId As String = If(groupItem.Id, String.Empty).Trim()
            If groupId.Length = 0 OrElse usedFolderIds.Contains(groupId) Then
                groupId = CreateUniqueFolderId(usedFolderIds)
                groupItem.Id = groupId
            End If
            usedFolderIds.Add(groupId)

            Dim groupName As String = If(groupItem.Name, String.Empty).Trim()
            If groupName.Length = 0 Then
                groupName = "Folder"
            End If
            groupItem.Name = groupName
            groupItem.ObjectTypeKey = NormalizeFolderObjectTypeKey(groupItem.ObjectTypeKey)
            ' At most one default per type survives: the first flagged folder of a type, in list
            ' order, keeps the flag. A group flagged General here is also forced to be a folder
            ' with no type.
            If groupItem.IsGeneralFolder Then
                groupItem.IsEmptyObject = False
                groupItem.ParentFolderId = String.Empty
                groupItem.ObjectTypeKey = String.Empty
                groupItem.IsDefaultFolder = False
            ElseIf groupItem.ObjectTypeKey.Length = 0 Then
                groupItem.IsDefaultFolder = False
            ElseIf groupItem.IsDefaultFolder Then
                If defaultTypeSet.Contains(groupItem.ObjectTypeKey) Then
                    groupItem.IsDefaultFolder = False
                Else
                    defaultTypeSet.Add(groupItem.ObjectTypeKey)
                End If
            End If
            If groupItem.ColorArgb = 0 Then
                groupItem.ColorArgb = DefaultFolderColorArgb
            End If

            ' Missing sort orders come from a running counter that always stays 10 above the
            ' largest value seen so far. Example: sort orders 0, 50, 0 become 10, 50, 60, and the
            ' counter ends at 70.
            If groupItem.SortOrder <= 0 Then
                groupItem.SortOrder = nextSortOrder
            End If
            nextSortOrder = Math.Max(nextSortOrder + 10, groupItem.SortOrder + 10)
            normalizedGroups.Add(groupItem)
        Next

        ' The list object itself is replaced, so a reference to the old layout.ObjectGroups held
        ' elsewhere no longer sees later changes.
        layout.ObjectGroups = normalizedGroups
        Dim folderIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If groupItem Is Nothing Then
                Continue For
            End If

            ' Only non-empty groups go into folderIds, so an empty can be parented by a folder but
            ' never by another empty.
            If Not groupItem.IsEmptyObject Then
                folderIds.Add(groupItem.Id)
                groupItem.ParentFolderId = String.Empty
                If groupItem.IsGeneralFolder Then
                    groupItem.ObjectTypeKey = String.Empty
                    groupItem.IsDefaultFolder = False
                End If
                Continue For
            End If

            groupItem.IsGeneralFolder = False
            groupItem.ObjectTypeKey = String.Empty
            groupItem.IsDefaultFolder = False
            If String.IsNullOrWhiteSpace(groupItem.Name) Then
                groupItem.Name = "Empty"
            End If
            ' NaN, infinite and non-positive sizes fall back to 12 mm. Positions only need to be
            ' finite, so a negative or zero position is left as it is.
            If Double.IsNaN(groupItem.EmptyWidthMm) OrElse
               Double.IsInfinity(groupItem.EmptyWidthMm) OrElse
               groupItem.EmptyWidthMm <= 0.0R Then
                groupItem.EmptyWidthMm = 12.0R
            End If
            If Double.IsNaN(groupItem.EmptyHeightMm) OrElse
               Double.IsInfinity(groupItem.EmptyHeightMm) OrElse
               groupItem.EmptyHeightMm <= 0.0R Then
                groupItem.EmptyHeightMm = 12.0R
            End If
            If Double.IsNaN(groupItem.EmptyLeftMm) OrElse
               Double.IsInfinity(groupItem.EmptyLeftMm) Then
                groupItem.EmptyLeftMm = 105.0R
            End If
            If Double.IsNaN(groupItem.EmptyTopMm) OrElse
               Double.IsInfinity(groupItem.EmptyTopMm) Then
                groupItem.EmptyTopMm = 148.5R
            End If
        Next

        For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If groupItem Is Nothing OrElse
               Not groupItem.IsEmptyObject Then
                Continue For
            End If

            ' A parent that is blank, the empty itself, or not a folder id is cleared rather than
            ' redirected to the General folder.
            Dim parentFolderId As String = If(groupItem.ParentFolderId, String.Empty).Trim()
            If parentFolderId.Length = 0 OrElse
               String.Equals(parentFolderId, groupItem.Id, StringComparison.OrdinalIgnoreCase) OrElse
               Not folderIds.Contains(parentFolderId) Then
                groupItem.ParentFolderId = String.Empty
            Else
                groupItem.ParentFolderId = parentFolderId
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the assignment list, keeping an entry only when both trimmed ids are non-blank, the
    ''' object exists in the layout's collections and the group exists. An object already assigned
    ''' is skipped, so the first assignment for an object wins. Each kept entry is a new object, so
    ''' references to old assignment instances are detached.
    ''' </summary>
    Private Shared Sub NormalizeAssignments(layout As OMRTemplateLayoutDefinition)
        ' Holds the ids of every group, folders and empties alike, so an object may be assigned
        ' directly to either.
        Dim validFolderIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If groupItem IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(groupItem.Id) Then
                validFolderIds.Add(groupItem.Id)
            End If
        Next

        Dim validEmptyIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If groupItem IsNot Nothing AndAlso
               groupItem.IsEmptyObject AndAlso
               Not String.IsNullOrWhiteSpace(groupItem.Id) Then
                validEmptyIds.Add(groupItem.Id)
            End If
        Next

        Dim validObjectIds As HashSet(Of String) = BuildObjectIdSet(layout)
        Dim assignedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim normalizedAssignments As New List(Of OMRObjectGroupAssignment)()

        For Each assignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
            If assignment Is Nothing Then
                Continue For
            End If

            Dim objectId As String = If(assignment.ObjectId, String.Empty).Trim()
            Dim groupId As String = If(assignment.GroupId, String.Empty).Trim()
            If objectId.Length = 0 OrElse
               groupId.Length = 0 OrElse
               Not validObjectIds.Contains(objectId) OrElse
               Not validFolderIds.Contains(groupId) OrElse
               assignedIds.Contains(objectId) Then
                Continue For
            End If

            Dim normalizedDockMode As OMREmptyChildDockMode = assignment.EmptyDockMode
            ' Undefined enum values, such as an out-of-range stored number, are reset to None.
            If Not [Enum].IsDefined(GetType(OMREmptyChildDockMode), normalizedDockMode) Then
                normalizedDockMode = OMREmptyChildDockMode.None
            End If

            ' Containment and dock settings survive only when the group is an empty object; for a
            ' folder they become False and None. Example: an armed, docked record pointing at an
            ' empty keeps both, while the same record pointing at a folder loses them.
            Dim normalizedContainmentArmed As Boolean = validEmptyIds.Contains(groupId)

            normalizedAssignments.Add(
                New OMRObjectGroupAssignment() With {
                    .ObjectId = objectId,
                    .GroupId = groupId,
                    .EmptyContainmentArmed =
                        normalizedContainmentArmed AndAlso
                        assignment.EmptyContainmentArmed,
                    .EmptyDockMode =
                        If(normalizedContainmentArmed,
                           normalizedDockMode,
                           OMREmptyChildDockMode.None)
                })
            assignedIds.Add(objectId)
        Next

        layout.ObjectGroupAssignments = normalizedAssignments
    End Sub

    ''' <summary>
    ''' Brings each group's visibility and lock restore lists in line with its current state and
    ''' members. A visible group keeps no visibility list and an unlocked group no lock list, so
    ''' those are cleared. Otherwise the list is reconciled against the group's members.
    ''' </summary>
    Private Shared Sub NormalizeFolderRestoreStates(layout As OMRTemplateLayoutDefinition)
        If layout Is Nothing OrElse layout.ObjectGroups Is Nothing Then
            Return
        End If

        For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
            If groupItem Is Nothing Then
                Continue For
            End If

            If groupItem.VisibilityRestoreStates Is Nothing Then
                groupItem.VisibilityRestoreStates = New List(Of OMRFolderChildStateRecord)()
            End If
            If groupItem.LockRestoreStates Is Nothing Then
                groupItem.LockRestoreStates = New List(Of OMRFolderChildStateRecord)()
            End If

            ' Members are the objects assigned to this group and, for a folder, the objects
            ' assigned to any empty whose parent is this folder.
            Dim memberIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If layout.ObjectGroupAssignments IsNot Nothing Then
                For Each assignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
                    If assignment Is Nothing OrElse
                       String.IsNullOrWhiteSpace(assignment.ObjectId) Then
                        Continue For
                    End If

                    If String.Equals(assignment.GroupId, groupItem.Id, StringComparison.OrdinalIgnoreCase) Then
                        memberIds.Add(assignment.ObjectId.Trim())
                        Continue For
                    End If

                    ' An empty object never has empties under it, so its members are only its
                    ' direct assignments.
                    If groupItem.IsEmptyObject Then
                        Continue For
                    End If

                    For Each emptyItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
                        If emptyItem Is Nothing OrElse
                           Not emptyItem.IsEmptyObject Then
                            Continue For
                        End If

                        If String.Equals(If(emptyItem.ParentFolderId, String.Empty), groupItem.Id, StringComparison.OrdinalIgnoreCase) AndAlso
                           String.Equals(assignment.GroupId, emptyItem.Id, StringComparison.OrdinalIgnoreCase) Then
                            memberIds.Add(assignment.ObjectId.Trim())
                            Exit For
                        End If
                    Next
                Next
            End If

            ' For a hidden group, members with no saved record get State True. For a locked group,
            ' they get State False.
            If groupItem.IsVisible Then
                groupItem.VisibilityRestoreStates.Clear()
            Else
                NormalizeFolderRestoreList(groupItem.VisibilityRestoreStates, memberIds, True)
            End If

            If Not groupItem.IsLocked Then
                groupItem.LockRestoreStates.Clear()
            Else
                NormalizeFolderRestoreList(groupItem.LockRestoreStates, memberIds, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps the first record for each trimmed member id, with its stored state, and drops records
    ''' for non-members, blank ids and duplicates. It then appends a record with defaultState for
    ''' each member that had none. Clearing and refilling keeps the same list instance attached to
    ''' its group. Example: members A and B with records B=False, C=True, B=True and default True
    ''' give B=False, A=True.
    ''' </summary>
    Private Shared Sub NormalizeFolderRestoreList(records As List(Of OMRFolderChildStateRecord),
                                                  memberIds As HashSet(Of String),
                                                  defaultState As Boolean)
        If records Is Nothing OrElse memberIds Is Nothing Then
            Return
        End If

        Dim normalized As New List(Of OMRFolderChildStateRecord)()
        Dim usedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each record As OMRFolderChildStateRecord In records
            If record Is Nothing Then
                Continue For
            End If

            Dim objectId As String = If(record.ObjectId, String.Empty).Trim()
            If objectId.Length = 0 OrElse
               Not memberIds.Contains(objectId) OrElse
               usedIds.Contains(objectId) Then
                Continue For
            End If

            normalized.Add(New OMRFolderChildStateRecord() With {
                .ObjectId = objectId,
                .State = record.State
            })
            usedIds.Add(objectId)
        Next

        For Each objectId As String In memberIds
            If usedIds.Contains(objectId) Then
                Continue For
            End If

            normalized.Add(New OMRFolderChildStateRecord() With {
                .ObjectId = objectId,
                .State = defaultState
            })
        Next

        records.Clear()
        records.AddRange(normalized)
    End Sub

    ''' <summary>
    ''' Returns 10 more than the largest SortOrder among all groups, empties included. The maximum
    ''' starts at 0, so it stays 0 when there are no groups or all are negative. Example: sort
    ''' orders 1, 10, 30 give 40, and an empty list gives 10.
    ''' </summary>
    Private Shared Function GetNextFolderSortOrder(layout As OMRTemplateLayoutDefinition) As Integer
        Dim maximumValue As Integer
        If layout IsNot Nothing AndAlso layout.ObjectGroups IsNot Nothing Then
            For Each item As OMRDesignGroupLayoutItem In layout.ObjectGroups
                If item Is Nothing Then
                    Continue For
                End If
                maximumValue = Math.Max(maximumValue, item.SortOrder)
            Next
        End If
        Return maximumValue + 10
    End Function

    ''' <summary>
    ''' Regenerates until the GUID is not in the set, so the returned id is never one already used.
    ''' </summary>
    Private Shared Function CreateUniqueFolderId(usedIds As HashSet(Of String)) As String
        Dim candidateId As String
        Do
            candidateId = Guid.NewGuid().ToString("N")
        Loop While usedIds IsNot Nothing AndAlso usedIds.Contains(candidateId)
        Return candidateId
    End Function

    ''' <summary>
    ''' Union of the trimmed ids from all nine item collections, compared ignoring case; Nothing
    ''' items and blank ids are skipped. It decides which object ids may hold an assignment.
    ''' </summary>
    Private Shared Function BuildObjectIdSet(layout As OMRTemplateLayoutDefinition) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If layout Is Nothing Then
            Return result
        End If

        If layout.Frames IsNot Nothing Then
            For Each item As OMRFrameLayoutItem In layout.Frames
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each item As OMRShapeLayoutItem In layout.Shapes
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each item As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each item As OMRBubbleGridLayoutItem In layout.BubbleGrids
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each item As OMRTextLayoutItem In layout.Texts
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each item As OMRTableLayoutItem In layout.Tables
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.Lines IsNot Nothing Then
            For Each item As OMRLineLayoutItem In layout.Lines
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.MachineCodes IsNot Nothing Then
            For Each item As OMRMachineCodeLayoutItem In layout.MachineCodes
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each item As OMRImageLayoutItem In layout.Images
                AddObjectId(result, If(item Is Nothing, Nothing, item.Id))
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Trims before adding, so ids padded with spaces still match trimmed assignment ids.
    ''' </summary>
    Private Shared Sub AddObjectId(target As HashSet(Of String), objectId As String)
        If target IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objectId) Then
            target.Add(objectId.Trim())
        End If
    End Sub

End Class
