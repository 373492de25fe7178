' Keeps objects assigned to an "empty" group placeholder inside, docked to, or filling that
' placeholder, and wires up the form-level UI for the feature. An object's bounds come from
' whichever layout collection holds its id. The parent's rectangle comes from the placeholder's
' centre and size, and the child is then resized (fill), snapped to an edge or the centre (dock
' modes), or clamped back inside. Each assignment's EmptyContainmentArmed and EmptyDockMode fields
' are the shared state that these methods set, clear and read to choose the branch on the next
' pass. Install runs once, deferred from Shown, and FormClosed undoes its event hookups and
' disposes the images.
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Tolerance for every millimetre comparison here; differences at or below 0.0001 mm count as
    ''' equal, so floating-point noise neither triggers a move nor reports a change.
    ''' </summary>
    Private Const OMRDOCK_ToleranceMm As Double = 0.0001

    ''' <summary>
    ''' Guards OMREMPTY_Install so it runs once; set after the handlers are attached and before the
    ''' canvas bridge is ensured.
    ''' </summary>
    Private OMREMPTY_Installed As Boolean
    ''' <summary>
    ''' Loaded by OMREMPTY_LoadImages during install and disposed in the FormClosed handler.
    ''' </summary>
    Private OMREMPTY_ImageEmpty As Image
    Private OMREMPTY_ImageParent As Image
    Private OMREMPTY_ImageUnparent As Image

    ''' <summary>
    ''' Returns the empty group that every given object is assigned to, or Nothing if any id has no
    ''' assignment or a blank group id, if the group is missing or not an empty object, or if the
    ''' ids span different groups. Example: A and B both assigned to an empty group "g1" give g1; if
    ''' B sits in a normal group the result is Nothing. An empty or null list also gives Nothing.
    ''' </summary>
    Private Function OMRDOCK_GetCommonEmptyParent(layout As OMRTemplateLayoutDefinition, objectIds As List(Of String)) As OMRDesignGroupLayoutItem
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then Return Nothing

        Dim commonId As String = Nothing
        For Each objectId As String In objectIds
            Dim assignment As OMRObjectGroupAssignment =
                OMRDesignHierarchy.FindObjectGroupAssignment(layout, objectId)
            If assignment Is Nothing OrElse String.IsNullOrWhiteSpace(assignment.GroupId) Then Return Nothing

            ' The group id is trimmed before lookup; the match below compares groupItem.Id,
            ' case-insensitively, so assignments that differ only in case or surrounding spaces
            ' still count as the same group.
            Dim groupId As String = assignment.GroupId.Trim()
            Dim groupItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, groupId)
            If groupItem Is Nothing OrElse Not groupItem.IsEmptyObject Then Return Nothing

            If commonId Is Nothing Then
                commonId = groupItem.Id
            ElseIf Not String.Equals(commonId, groupItem.Id, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
        Next

        ' The list was non-empty and every iteration either returned or set commonId, so commonId
        ' is non-null here; the group is looked up again by its own id.
        Return OMRDesignHierarchy.FindGroupById(layout, commonId)
    End Function

    ''' <summary>
    ''' Succeeds only when every id has an assignment and all share one EmptyDockMode, returned
    ''' through commonMode. Unlike OMRDOCK_GetCommonEmptyParent, it does not check whether the
    ''' assigned group is empty. commonMode is None whenever the result is False.
    ''' </summary>
    Private Function OMRDOCK_TryGetCommonDockMode(
        layout As OMRTemplateLayoutDefinition,
        objectIds As List(Of String),
        ByRef commonMode As OMREmptyChildDockMode) As Boolean
        commonMode = OMREmptyChildDockMode.None
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then Return False

        ' True here means no mode has been captured yet; it flips to False after the first
        ' assignment is read.
        Dim hasCommonMode As Boolean = True
        For Each objectId As String In objectIds
            Dim assignment As OMRObjectGroupAssignment =
                OMRDesignHierarchy.FindObjectGroupAssignment(layout, objectId)
            If assignment Is Nothing Then Return False

            If hasCommonMode Then
                commonMode = assignment.EmptyDockMode
                hasCommonMode = False
            ElseIf assignment.EmptyDockMode <> commonMode Then
                Return False
            End If
        Next

        ' At least one id was processed without an early return, so this yields True.
        Return Not hasCommonMode
    End Function

    ''' <summary>
    ''' True only when every id resolves to an object kind that fill can resize; an empty or null
    ''' list gives False.
    ''' </summary>
    Private Function OMRDOCK_AllObjectsSupportFill(
        layout As OMRTemplateLayoutDefinition,
        objectIds As List(Of String)) As Boolean
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then Return False

        For Each objectId As String In objectIds
            If Not OMRDOCK_ObjectSupportsFill(layout, objectId) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Fill is allowed only for frames, images, tables and shapes that are not pink correction
    ''' shapes. Lines, bubble grids, texts, registration marks and machine codes fall through to
    ''' False. The kinds checked must stay in step with OMRDOCK_TryFillObjectToBounds, or the UI
    ''' could offer fill for objects that the rule then rejects. The first collection containing the
    ''' id decides the result.
    ''' </summary>
    Private Function OMRDOCK_ObjectSupportsFill(layout As OMRTemplateLayoutDefinition, objectId As String) As Boolean
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return False

        Dim normalizedObjectId As String = objectId.Trim()

        If layout.Frames IsNot Nothing Then
            For Each frame As OMRFrameLayoutItem In layout.Frames
                If frame IsNot Nothing AndAlso String.Equals(frame.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each shape As OMRShapeLayoutItem In layout.Shapes
                If shape IsNot Nothing AndAlso String.Equals(shape.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    ' A matching pink correction shape stops the search with False; the later
                    ' collections are not consulted.
                    Return Not OMRDesignHierarchy.IsPinkCorrectionShape(shape)
                End If
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each image As OMRImageLayoutItem In layout.Images
                If image IsNot Nothing AndAlso String.Equals(image.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each table As OMRTableLayoutItem In layout.Tables
                If table IsNot Nothing AndAlso String.Equals(table.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Re-applies the child rule to every assigned object without forcing dock placement, and
    ''' returns True if any object or parent changed. The object ids are copied into a separate list
    ''' first, so the apply pass iterates that list rather than the assignments collection itself.
    ''' Null assignments and blank ids are skipped.
    ''' </summary>
    Private Function OMRDOCK_ApplyAllChildRules(layout As OMRTemplateLayoutDefinition) As Boolean
        If layout Is Nothing OrElse layout.ObjectGroupAssignments Is Nothing Then Return False

        Dim result As Boolean = False
        Dim objectIds As New List(Of String)()
        For Each assignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
            If assignment IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(assignment.ObjectId) Then
                objectIds.Add(assignment.ObjectId)
            End If
        Next

        For Each objectId As String In objectIds
            If OMRDOCK_ApplyChildRule(layout, objectId, False) Then result = True
        Next

        Return result
    End Function

    ''' <summary>
    ''' Enforces one object's relationship to its empty parent and returns whether the layout or the
    ''' assignment changed. The order is: drop stale state if the parent is not empty, grow the
    ''' parent to fit the object, then either fill, dock, or free-place with containment clamping.
    ''' forceDockPlacement makes a child with no mode grow its parent and get armed, but its
    ''' position is not changed.
    ''' </summary>
    Private Function OMRDOCK_ApplyChildRule(layout As OMRTemplateLayoutDefinition, objectId As String, forceDockPlacement As Boolean) As Boolean
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return False

        Dim assignment As OMRObjectGroupAssignment =
            OMRDesignHierarchy.FindObjectGroupAssignment(layout, objectId)
        If assignment Is Nothing Then Return False

        Dim emptyParent As OMRDesignGroupLayoutItem =
            OMRDesignHierarchy.FindGroupById(layout, assignment.GroupId)
        ' The object's group is missing or is a normal group, so any armed containment and dock
        ' mode are cleared; the result is True only if one of them actually changed.
        If emptyParent Is Nothing OrElse Not emptyParent.IsEmptyObject Then
            Dim result As Boolean = False
            If assignment.EmptyContainmentArmed Then
                assignment.EmptyContainmentArmed = False
                result = True
            End If
            If assignment.EmptyDockMode <> OMREmptyChildDockMode.None Then
                assignment.EmptyDockMode = OMREmptyChildDockMode.None
                result = True
            End If
            Return result
        End If

        Dim objectBounds As OMRDOCK_ObjectBounds = OMRDOCK_GetObjectBounds(layout, objectId)
        ' An unknown id or non-finite coordinates leave everything untouched.
        If objectBounds Is Nothing Then Return False

        Dim mode As OMREmptyChildDockMode = assignment.EmptyDockMode
        Dim hasDockMode As Boolean = mode <> OMREmptyChildDockMode.None
        Dim isFillMode As Boolean = mode = OMREmptyChildDockMode.Fill
        Dim parentSizeChanged As Boolean = False

        ' Outside fill mode, an armed, docked or forced child grows the parent so it fits, never
        ' below 2 mm. Example: a 30 x 5 mm child in a 20 x 10 mm parent sets the width to 30 and
        ' keeps the height, since 10 is already at least 5.
        If Not isFillMode AndAlso
                (assignment.EmptyContainmentArmed OrElse hasDockMode OrElse forceDockPlacement) Then
            Dim minimumWidth As Double = Math.Max(2, objectBounds.Width)
            Dim minimumHeight As Double = Math.Max(2, objectBounds.Height)

            If emptyParent.EmptyWidthMm < minimumWidth - OMRDOCK_ToleranceMm Then
                emptyParent.EmptyWidthMm = minimumWidth
                parentSizeChanged = True
            End If
            If emptyParent.EmptyHeightMm < minimumHeight - OMRDOCK_ToleranceMm Then
                emptyParent.EmptyHeightMm = minimumHeight
                parentSizeChanged = True
            End If
        End If

        ' EmptyLeftMm and EmptyTopMm are used as the parent's centre, and each size is floored at
        ' 2 mm. Example: centre (50, 40), size 30 x 10 gives left 35, right 65, top 35 and bottom
        ' 45, so parentWidth is 30 and parentHeight is 10.
        Dim parentLeft As Double =
            emptyParent.EmptyLeftMm - Math.Max(2, emptyParent.EmptyWidthMm) / 2.0
        Dim parentTop As Double =
            emptyParent.EmptyTopMm - Math.Max(2, emptyParent.EmptyHeightMm) / 2.0
        Dim parentRight As Double =
            emptyParent.EmptyLeftMm + Math.Max(2, emptyParent.EmptyWidthMm) / 2.0
        Dim parentBottom As Double =
            emptyParent.EmptyTopMm + Math.Max(2, emptyParent.EmptyHeightMm) / 2.0
        Dim parentWidth As Double = Math.Max(0.0, parentRight - parentLeft)
        Dim parentHeight As Double = Math.Max(0.0, parentBottom - parentTop)

        ' Fill resizes the object to the parent rectangle. Fill mode skipped the growth step
        ' above, so parentSizeChanged is always False on this path.
        If isFillMode Then
            Dim fillSupported As Boolean = False
            Dim fillChanged As Boolean =
                OMRDOCK_TryFillObjectToBounds(
                    layout,
                    objectId,
                    parentLeft,
                    parentTop,
                    parentWidth,
                    parentHeight,
                    fillSupported)
            ' The object kind cannot be filled, or its inputs were not finite, so the mode falls
            ' back to None and True is returned because the assignment changed.
            If Not fillSupported Then
                assignment.EmptyDockMode = OMREmptyChildDockMode.None
                Return True
            End If

            ' A successful fill also arms containment, so the child stays governed by the parent
            ' afterwards.
            If Not assignment.EmptyContainmentArmed Then
                assignment.EmptyContainmentArmed = True
                fillChanged = True
            End If
            Return fillChanged
        End If

        ' After growth the parent is at least as large as the object. Oversize can therefore only
        ' happen when growth was skipped (unarmed, no mode, not forced); the method then returns
        ' False and leaves the object where it is.
        Dim oversizeForMode As Boolean =
            objectBounds.Width > parentWidth + OMRDOCK_ToleranceMm OrElse
            objectBounds.Height > parentHeight + OMRDOCK_ToleranceMm
        If oversizeForMode Then Return parentSizeChanged

        ' Each dock mode snaps one axis to an edge and clamps the other inside the parent. Example
        ' with the parent 35..65 by 35..45: Left mode with an object at left 40, top 36 and height
        ' 5 gives deltaLeft -5 and deltaTop clamp(36, 35, 40) - 36 = 0. Forced placement with mode
        ' None matches no case, so the deltas stay 0 and only arming can happen.
        If hasDockMode OrElse forceDockPlacement Then
            Dim deltaLeft As Double = 0.0
            Dim deltaTop As Double = 0.0
            Select Case mode
                Case OMREmptyChildDockMode.Left
                    deltaLeft = parentLeft - objectBounds.Left
                    deltaTop = OMRDOCK_Clamp(objectBounds.Top, parentTop, parentBottom - objectBounds.Height) - objectBounds.Top
                Case OMREmptyChildDockMode.Right
                    deltaLeft = parentRight - objectBounds.Right
                    deltaTop = OMRDOCK_Clamp(objectBounds.Top, parentTop, parentBottom - objectBounds.Height) - objectBounds.Top
                Case OMREmptyChildDockMode.Center
                    ' Center aligns the object's midpoint with the parent's stored centre on both
                    ' axes.
                    deltaLeft = emptyParent.EmptyLeftMm - (objectBounds.Left + objectBounds.Right) / 2.0
                    deltaTop = emptyParent.EmptyTopMm - (objectBounds.Top + objectBounds.Bottom) / 2.0
                Case OMREmptyChildDockMode.Top
                    deltaLeft = OMRDOCK_Clamp(objectBounds.Left, parentLeft, parentRight - objectBounds.Width) - objectBounds.Left
                    deltaTop = parentTop - objectBounds.Top
                Case OMREmptyChildDockMode.Bottom
                    deltaLeft = OMRDOCK_Clamp(objectBounds.Left, parentLeft, parentRight - objectBounds.Width) - objectBounds.Left
                    deltaTop = parentBottom - objectBounds.Bottom
            End Select

            Dim placementChanged As Boolean = parentSizeChanged
            ' The object moves only when a delta exceeds the tolerance, but a parent resize still
            ' counts as a change.
            If Math.Abs(deltaLeft) > OMRDOCK_ToleranceMm OrElse
               Math.Abs(deltaTop) > OMRDOCK_ToleranceMm Then
                OMREMPTY_MovePersistentObjectByDelta(layout, objectId, deltaLeft, deltaTop)
                placementChanged = True
            End If
            If Not assignment.EmptyContainmentArmed Then
                assignment.EmptyContainmentArmed = True
                placementChanged = True
            End If
            Return placementChanged
        End If

        ' Free placement (no mode, not forced): containment uses the object's full extent against
        ' the parent, with the tolerance allowed on each edge.
        Dim inside As Boolean =
            objectBounds.Left >= parentLeft - OMRDOCK_ToleranceMm AndAlso
            objectBounds.Right <= parentRight + OMRDOCK_ToleranceMm AndAlso
            objectBounds.Top >= parentTop - OMRDOCK_ToleranceMm AndAlso
            objectBounds.Bottom <= parentBottom + OMRDOCK_ToleranceMm
        ' An unarmed child may sit anywhere; containment arms only once the child is fully inside,
        ' and from then on the child is kept inside by the clamp below.
        If Not assignment.EmptyContainmentArmed Then
            If inside Then
                assignment.EmptyContainmentArmed = True
                Return True
            End If
            Return parentSizeChanged
        End If

        ' An armed child that has moved outside is pushed back by the smallest shift. Example:
        ' parent 35..65 and a child 10 mm wide at left 60 give clamp(60, 35, 55) = 55, so it moves
        ' by -5.
        Dim clampedLeft As Double =
            OMRDOCK_Clamp(objectBounds.Left, parentLeft, parentRight - objectBounds.Width)
        Dim clampedTop As Double =
            OMRDOCK_Clamp(objectBounds.Top, parentTop, parentBottom - objectBounds.Height)
        Dim clampDeltaLeft As Double = clampedLeft - objectBounds.Left
        Dim clampDeltaTop As Double = clampedTop - objectBounds.Top
        If Math.Abs(clampDeltaLeft) <= OMRDOCK_ToleranceMm AndAlso
           Math.Abs(clampDeltaTop) <= OMRDOCK_ToleranceMm Then
            Return parentSizeChanged
        End If

        OMREMPTY_MovePersistentObjectByDelta(layout, objectId, clampDeltaLeft, clampDeltaTop)
        Return True
    End Function

    ''' <summary>
    ''' Sets the object's rectangle to the given bounds, with width and height floored at 2 mm, and
    ''' returns whether anything changed. supported reports whether the id matched a fillable kind;
    ''' a pink correction shape, an unmatched id or any non-finite input leaves it False, which
    ''' makes OMRDOCK_ApplyChildRule reset the dock mode. All four values are written together, and
    ''' only when at least one differs beyond the tolerance.
    ''' </summary>
    Private Function OMRDOCK_TryFillObjectToBounds(
        layout As OMRTemplateLayoutDefinition,
        objectId As String,
        left As Double,
        top As Double,
        width As Double,
        height As Double,
        ByRef supported As Boolean) As Boolean
        supported = False
        If layout Is Nothing OrElse
           String.IsNullOrWhiteSpace(objectId) OrElse
           Not OMREMPTY_IsFinite(left) OrElse
           Not OMREMPTY_IsFinite(top) OrElse
           Not OMREMPTY_IsFinite(width) OrElse
           Not OMREMPTY_IsFinite(height) Then Return False

        ' Only the size is floored; left and top are used as given, so a floored size would extend
        ' right and down from them.
        Dim normalizedObjectId As String = objectId.Trim()
        Dim newWidth As Double = Math.Max(2, width)
        Dim newHeight As Double = Math.Max(2, height)

        If layout.Frames IsNot Nothing Then
            For Each frame As OMRFrameLayoutItem In layout.Frames
                If frame IsNot Nothing AndAlso String.Equals(frame.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    supported = True
                    Dim changed As Boolean = Math.Abs(frame.LeftMm - left) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(frame.TopMm - top) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(frame.WidthMm - newWidth) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(frame.HeightMm - newHeight) > OMRDOCK_ToleranceMm
                    If changed Then
                        frame.LeftMm = left
                        frame.TopMm = top
                        frame.WidthMm = newWidth
                        frame.HeightMm = newHeight
                    End If
                    Return changed
                End If
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each shape As OMRShapeLayoutItem In layout.Shapes
                If shape IsNot Nothing AndAlso String.Equals(shape.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    ' Pink correction shapes return before supported is set, matching
                    ' OMRDOCK_ObjectSupportsFill.
                    If OMRDesignHierarchy.IsPinkCorrectionShape(shape) Then Return False
                    supported = True
                    Dim changed As Boolean = Math.Abs(shape.LeftMm - left) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(shape.TopMm - top) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(shape.WidthMm - newWidth) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(shape.HeightMm - newHeight) > OMRDOCK_ToleranceMm
                    If changed Then
                        shape.LeftMm = left
                        shape.TopMm = top
                        shape.WidthMm = newWidth
                        shape.HeightMm = newHeight
                    End If
                    Return changed
                End If
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each imageItem As OMRImageLayoutItem In layout.Images
                If imageItem IsNot Nothing AndAlso String.Equals(imageItem.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    supported = True
                    Dim changed As Boolean = Math.Abs(imageItem.LeftMm - left) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(imageItem.TopMm - top) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(imageItem.WidthMm - newWidth) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(imageItem.HeightMm - newHeight) > OMRDOCK_ToleranceMm
                    If changed Then
                        imageItem.LeftMm = left
                        imageItem.TopMm = top
                        imageItem.WidthMm = newWidth
                        imageItem.HeightMm = newHeight
                    End If
                    Return changed
                End If
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each tableItem As OMRTableLayoutItem In layout.Tables
                If tableItem IsNot Nothing AndAlso String.Equals(tableItem.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    supported = True
                    Dim changed As Boolean = Math.Abs(tableItem.LeftMm - left) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(tableItem.TopMm - top) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(tableItem.WidthMm - newWidth) > OMRDOCK_ToleranceMm OrElse
                        Math.Abs(tableItem.HeightMm - newHeight) > OMRDOCK_ToleranceMm
                    If changed Then
                        tableItem.LeftMm = left
                        tableItem.TopMm = top
                        tableItem.WidthMm = newWidth
                        tableItem.HeightMm = newHeight
                    End If
                    Return changed
                End If
            Next
        End If

        ' The id is not a frame, shape, image or table, so supported stays False.
        Return False
    End Function

    ''' <summary>
    ''' Returns an edge rectangle (left, top, right, bottom) for the object with the given trimmed
    ''' id, searching lines, frames, shapes, bubble grids, texts, tables, registration marks, images
    ''' and machine codes in that order; the first match wins. It returns Nothing for an unknown id
    ''' or any non-finite coordinate.
    ''' </summary>
    Private Function OMRDOCK_GetObjectBounds(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRDOCK_ObjectBounds
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing
        Dim normalizedObjectId As String = objectId.Trim()

        If layout.Lines IsNot Nothing Then
            For Each line As OMRLineLayoutItem In layout.Lines
                If line IsNot Nothing AndAlso String.Equals(line.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    ' A line's bounds are the box around its endpoints. Example: (10, 20) to (4,
                    ' 20) gives left 4, right 10 and zero height.
                    Return OMRDOCK_CreateBounds(
                        Math.Min(line.StartXmm, line.EndXmm),
                        Math.Min(line.StartYmm, line.EndYmm),
                        Math.Max(line.StartXmm, line.EndXmm),
                        Math.Max(line.StartYmm, line.EndYmm))
                End If
            Next
        End If

        If layout.Frames IsNot Nothing Then
            For Each frame As OMRFrameLayoutItem In layout.Frames
                If frame IsNot Nothing AndAlso String.Equals(frame.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return OMRDOCK_CreateRectangleBounds(frame.LeftMm, frame.TopMm, frame.WidthMm, frame.HeightMm)
                End If
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each shape As OMRShapeLayoutItem In layout.Shapes
                If shape IsNot Nothing AndAlso String.Equals(shape.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return OMRDOCK_CreateRectangleBounds(shape.LeftMm, shape.TopMm, shape.WidthMm, shape.HeightMm)
                End If
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each bubbleGrid As OMRBubbleGridLayoutItem In layout.BubbleGrids
                If bubbleGrid IsNot Nothing AndAlso String.Equals(bubbleGrid.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    ' Bubble grid bounds include the visual margins on each side, so docking and
                    ' containment use the drawn extent rather than only LeftMm and TopMm with the
                    ' grid size.
                    Dim leftVisualMargin As Double = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
                    Dim rightVisualMargin As Double = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
                    Dim topVisualMargin As Double = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
                    Dim bottomVisualMargin As Double = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)
                    Return OMRDOCK_CreateRectangleBounds(
                        bubbleGrid.LeftMm - leftVisualMargin,
                        bubbleGrid.TopMm - topVisualMargin,
                        OMRPageSurface.GetBubbleGridWidthMillimeters(bubbleGrid) + leftVisualMargin + rightVisualMargin,
                        OMRPageSurface.GetBubbleGridHeightMillimeters(bubbleGrid) + topVisualMargin + bottomVisualMargin)
                End If
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each textItem As OMRTextLayoutItem In layout.Texts
                If textItem IsNot Nothing AndAlso String.Equals(textItem.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    ' Texts use the logical height computed by OMRPageSurface rather than a stored
                    ' height.
                    Return OMRDOCK_CreateRectangleBounds(
                        textItem.LeftMm,
                        textItem.TopMm,
                        textItem.WidthMm,
                        OMRPageSurface.GetTextLogicalHeightMillimeters(textItem))
                End If
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each tableItem As OMRTableLayoutItem In layout.Tables
                If tableItem IsNot Nothing AndAlso String.Equals(tableItem.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return OMRDOCK_CreateRectangleBounds(tableItem.LeftMm, tableItem.TopMm, tableItem.WidthMm, tableItem.HeightMm)
                End If
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each registrationMark As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
                If registrationMark IsNot Nothing AndAlso String.Equals(registrationMark.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    ' Registration marks are squares of SizeMm with their top-left corner at
                    ' LeftMm and TopMm.
                    Return OMRDOCK_CreateRectangleBounds(registrationMark.LeftMm, registrationMark.TopMm, registrationMark.SizeMm, registrationMark.SizeMm)
                End If
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each image As OMRImageLayoutItem In layout.Images
                If image IsNot Nothing AndAlso String.Equals(image.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return OMRDOCK_CreateRectangleBounds(image.LeftMm, image.TopMm, image.WidthMm, image.HeightMm)
                End If
            Next
        End If

        If layout.MachineCodes IsNot Nothing Then
            For Each machineCode As OMRMachineCodeLayoutItem In layout.MachineCodes
                If machineCode IsNot Nothing AndAlso String.Equals(machineCode.Id, normalizedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    Return OMRDOCK_CreateRectangleBounds(machineCode.LeftMm, machineCode.TopMm, machineCode.WidthMm, machineCode.HeightMm)
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A negative width or height collapses to zero, so the right and bottom edges never fall
    ''' before the left and top edges.
    ''' </summary>
    Private Shared Function OMRDOCK_CreateRectangleBounds(left As Double, top As Double, width As Double, height As Double) As OMRDOCK_ObjectBounds
        Return OMRDOCK_CreateBounds(left, top, left + Math.Max(0, width), top + Math.Max(0, height))
    End Function

    ''' <summary>
    ''' Min and Max order the edges regardless of how they were passed; any non-finite coordinate
    ''' yields Nothing, which callers treat as "no bounds".
    ''' </summary>
    Private Shared Function OMRDOCK_CreateBounds(left As Double, top As Double, right As Double, bottom As Double) As OMRDOCK_ObjectBounds
        If Not OMREMPTY_IsFinite(left) OrElse Not OMREMPTY_IsFinite(top) OrElse Not OMREMPTY_IsFinite(right) OrElse Not OMREMPTY_IsFinite(bottom) Then Return Nothing
        Return New OMRDOCK_ObjectBounds With {
            .Left = Math.Min(left, right),
            .Top = Math.Min(top, bottom),
            .Right = Math.Max(left, right),
            .Bottom = Math.Max(top, bottom)
        }
    End Function

    ''' <summary>
    ''' When the range is inverted, which happens when the object is larger than the span, the value
    ''' is pinned to the minimum edge. Example: clamp(10, 35, 30) returns 35.
    ''' </summary>
    Private Shared Function OMRDOCK_Clamp(value As Double, minimumValue As Double, maximumValue As Double) As Double
        If maximumValue < minimumValue Then Return minimumValue
        Return Math.Max(minimumValue, Math.Min(maximumValue, value))
    End Function

    ''' <summary>
    ''' KeyPreview lets the form's KeyDown see keys before the focused control does. Install is
    ''' posted with BeginInvoke so it runs after the Shown handling completes, and an
    ''' InvalidOperationException from posting is ignored, leaving the feature uninstalled.
    ''' </summary>
    Private Sub FormOMRDesigner_EmptyObject_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If IsDisposed OrElse Not IsHandleCreated Then Return
        KeyPreview = True
        Try
            BeginInvoke(New MethodInvoker(AddressOf OMREMPTY_Install))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' A plain F, or Shift+F since Shift is not checked, requests the frame-selected cycle unless
    ''' the property grid or a text-editing control has focus.
    ''' </summary>
    Private Sub FormOMRDesigner_EmptyObject_FrameSelected_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e Is Nothing OrElse e.Control OrElse e.Alt OrElse e.KeyCode <> Keys.F Then Return
        If OMRLIST_PropertyGrid IsNot Nothing AndAlso
           Not OMRLIST_PropertyGrid.IsDisposed AndAlso
           OMRLIST_PropertyGrid.ContainsFocus Then Return

        ' Descends through nested container controls to reach the innermost focused control,
        ' because ActiveControl on the form may only be a container.
        Dim focusedControl As Control = ActiveControl
        Do While TypeOf focusedControl Is ContainerControl AndAlso
                 DirectCast(focusedControl, ContainerControl).ActiveControl IsNot Nothing
            focusedControl = DirectCast(focusedControl, ContainerControl).ActiveControl
        Loop
        If OMREMPTY_IsTextEditingControl(focusedControl) Then Return

        ' Marking the key handled and suppressing the key press keeps the F keystroke from also
        ' reaching the focused control.
        e.Handled = True
        e.SuppressKeyPress = True
        OMREMPTY_RequestFrameSelectedCycle()
    End Sub

    ''' <summary>
    ''' Walks up the parent chain, so a control nested inside a text box, combo box or property grid
    ''' also counts as text editing.
    ''' </summary>
    Private Shared Function OMREMPTY_IsTextEditingControl(activeControl As Control) As Boolean
        Dim current As Control = activeControl
        Do Until current Is Nothing
            If TypeOf current Is TextBoxBase OrElse
               TypeOf current Is ComboBox OrElse
               TypeOf current Is PropertyGrid Then
                Return True
            End If
            current = current.Parent
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Removes the handlers that OMREMPTY_Install attached, detaches the canvas bridge, and
    ''' disposes the three images loaded at install.
    ''' </summary>
    Private Sub FormOMRDesigner_EmptyObject_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If OMRLIST_ObjectContextMenu IsNot Nothing Then RemoveHandler OMRLIST_ObjectContextMenu.Opening, AddressOf OMREMPTY_ObjectContextMenu_Opening
        If OMRLIST_ListViewDesignerObjects IsNot Nothing Then RemoveHandler OMRLIST_ListViewDesignerObjects.SelectedIndexChanged, AddressOf OMREMPTY_LayersSelectionChanged
        If UserControlomrPageDesigner1 IsNot Nothing Then RemoveHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMREMPTY_UserControl_WebViewReady
        OMREMPTY_DetachCanvasBridge()
        OMREMPTY_DisposeImage(OMREMPTY_ImageEmpty)
        OMREMPTY_DisposeImage(OMREMPTY_ImageParent)
        OMREMPTY_DisposeImage(OMREMPTY_ImageUnparent)
    End Sub

    ''' <summary>
    ''' Removing each handler before adding it guarantees a single subscription even if the same
    ''' control is hooked again. The canvas bridge is ensured here and again on every WebViewReady
    ''' event.
    ''' </summary>
    Private Sub OMREMPTY_Install()
        If OMREMPTY_Installed OrElse IsDisposed Then Return
        OMREMPTY_LoadImages()
        OMRLIST_EnsureObjectContextMenu()
        If OMRLIST_ObjectContextMenu IsNot Nothing Then
            RemoveHandler OMRLIST_ObjectContextMenu.Opening, AddressOf OMREMPTY_ObjectContextMenu_Opening
            AddHandler OMRLIST_ObjectContextMenu.Opening, AddressOf OMREMPTY_ObjectContextMenu_Opening
        End If
        If OMRLIST_ListViewDesignerObjects IsNot Nothing Then
            RemoveHandler OMRLIST_ListViewDesignerObjects.SelectedIndexChanged, AddressOf OMREMPTY_LayersSelectionChanged
            AddHandler OMRLIST_ListViewDesignerObjects.SelectedIndexChanged, AddressOf OMREMPTY_LayersSelectionChanged
        End If
        If UserControlomrPageDesigner1 IsNot Nothing Then
            RemoveHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMREMPTY_UserControl_WebViewReady
            AddHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMREMPTY_UserControl_WebViewReady
        End If
        OMREMPTY_Installed = True
        OMREMPTY_EnsureCanvasBridge()
    End Sub

    Private Sub OMREMPTY_UserControl_WebViewReady(sender As Object, e As EventArgs)
        OMREMPTY_EnsureCanvasBridge()
    End Sub

    ''' <summary>
    ''' Depth-first search that checks the root first, then children in collection order, and
    ''' returns the first WebView2 it finds, or Nothing.
    ''' </summary>
    Private Shared Function OMREMPTY_FindRuntimeWebView(rootControl As Control) As WebView2
        If rootControl Is Nothing Then Return Nothing
        Dim webView As WebView2 = TryCast(rootControl, WebView2)
        If webView IsNot Nothing Then Return webView
        For Each childControl As Control In rootControl.Controls
            webView = OMREMPTY_FindRuntimeWebView(childControl)
            If webView IsNot Nothing Then Return webView
        Next
        Return Nothing
    End Function

End Class
