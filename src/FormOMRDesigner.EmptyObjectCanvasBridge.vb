' Connects the form to the WebView2 canvas inside the page designer, so that empty objects (layout
' groups flagged as empty) can be selected, referenced, moved and resized from the page.
' OMREMPTY_EnsureCanvasBridge finds the runtime WebView, subscribes to its navigation and
' web-message events, and starts a render. Every successful navigation, and every change of the
' selected or reference empty, starts another render. JSON messages from the page are routed by
' their type field to the selection, reference, frame-selected and transform handlers. A move
' shifts every member object by one shared delta, clamped so all members stay on the 210 by 297 mm
' page, and moves and resizes both end by committing through the page designer.
Imports System.Drawing.Drawing2D
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

#Region "Runtime fields"

    ''' <summary>
    ''' The WebView whose events are currently subscribed. OMREMPTY_EnsureCanvasBridge replaces it
    ''' when the designer exposes a different instance, and OMREMPTY_DetachCanvasBridge clears it.
    ''' </summary>
    Private OMREMPTY_WebView As Microsoft.Web.WebView2.WinForms.WebView2
    ''' <summary>
    ''' Id of the empty object shown as selected on the canvas, or an empty string for none. It is
    ''' compared case-insensitively so that only a real change triggers a re-render.
    ''' </summary>
    Private OMREMPTY_SelectedCanvasEmptyId As String
    ''' <summary>
    ''' Id of the reference empty set from the canvas, or an empty string once the canvas clears it.
    ''' </summary>
    Private OMREMPTY_ReferenceCanvasEmptyId As String
    ''' <summary>
    ''' While true, frame-selected requests still update the throttle timestamp but do not start
    ''' another cycle.
    ''' </summary>
    Private OMREMPTY_FrameSelectedBusy As Boolean
    ''' <summary>
    ''' Time of the last accepted frame-selected request, used for the 120 ms throttle. It starts at
    ''' the default date, so the first request always passes.
    ''' </summary>
    Private OMREMPTY_LastFrameSelectedRequestUtc As Date
    ''' <summary>
    ''' Base page zoom percent that OMREMPTY_GetFrameSelectedRelativeZoomPercent scales by a
    ''' relative percentage.
    ''' </summary>
    Private OMREMPTY_FrameSelectedPageZoomPercent As Integer

#End Region

#Region "WebView2 event mapping"

    ''' <summary>
    ''' Idempotent and safe to call repeatedly. It returns early until the designer's WebView exists
    ''' and its CoreWebView2 is initialized, so callers can simply retry later.
    ''' </summary>
    Private Sub OMREMPTY_EnsureCanvasBridge()

        If IsDisposed OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        Dim WebView As Microsoft.Web.WebView2.WinForms.WebView2 = OMREMPTY_FindRuntimeWebView(UserControlomrPageDesigner1)

        If WebView Is Nothing OrElse WebView.IsDisposed OrElse WebView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' A different WebView instance means the old one must lose its handlers first; otherwise
        ' it would keep invoking this form's handlers.
        If OMREMPTY_WebView IsNot Nothing AndAlso Not ReferenceEquals(OMREMPTY_WebView, WebView) Then
            OMREMPTY_DetachCanvasBridge()
        End If

        OMREMPTY_WebView = WebView

        ' Removing before adding keeps exactly one subscription, so repeated calls never make a
        ' navigation or message run the handler twice.
        RemoveHandler OMREMPTY_WebView.NavigationCompleted, AddressOf OMREMPTY_WebView_NavigationCompleted
        AddHandler OMREMPTY_WebView.NavigationCompleted, AddressOf OMREMPTY_WebView_NavigationCompleted

        RemoveHandler OMREMPTY_WebView.CoreWebView2.WebMessageReceived, AddressOf OMREMPTY_WebMessageReceived
        AddHandler OMREMPTY_WebView.CoreWebView2.WebMessageReceived, AddressOf OMREMPTY_WebMessageReceived

        OMREMPTY_RenderCanvasEmptyObjectsAsync()

    End Sub

    ''' <summary>
    ''' Reading CoreWebView2 on a control that is being torn down can throw. Those exceptions are
    ''' swallowed so that the field is still cleared.
    ''' </summary>
    Private Sub OMREMPTY_DetachCanvasBridge()

        If OMREMPTY_WebView IsNot Nothing Then
            Try
                RemoveHandler OMREMPTY_WebView.NavigationCompleted, AddressOf OMREMPTY_WebView_NavigationCompleted

                If OMREMPTY_WebView.CoreWebView2 IsNot Nothing Then
                    RemoveHandler OMREMPTY_WebView.CoreWebView2.WebMessageReceived, AddressOf OMREMPTY_WebMessageReceived
                End If
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try

            OMREMPTY_WebView = Nothing
        End If

    End Sub

    Private Sub OMREMPTY_WebView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)

        ' Failed navigations are ignored; only a successfully loaded page gets the empty objects
        ' drawn onto it.
        If e IsNot Nothing AndAlso e.IsSuccess Then
            OMREMPTY_RenderCanvasEmptyObjectsAsync()
        End If

    End Sub

    Private Sub OMREMPTY_LayersSelectionChanged(sender As Object, e As EventArgs)

        ' Skipped while list selection is being synchronized programmatically, so the sync itself
        ' does not feed back into the canvas.
        If OMRLIST_IsSynchronizingSelection OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then
            Exit Sub
        End If

        Dim EmptyId As String = String.Empty

        ' Only a single selected folder row whose group is an empty object yields an id. Anything
        ' else, including multi-selection or a plain object row, clears the canvas selection to an
        ' empty string.
        If OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 1 Then
            Dim SelectedTag As String = If(TryCast(OMRLIST_ListViewDesignerObjects.SelectedItems(0).Tag, String), String.Empty)

            If OMRHIER_IsFolderTag(SelectedTag) Then
                Dim FolderId As String = OMRHIER_GetFolderIdFromTag(SelectedTag)
                Dim FolderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), FolderId)

                If FolderItem IsNot Nothing AndAlso FolderItem.IsEmptyObject Then
                    EmptyId = FolderItem.Id
                End If
            End If
        End If

        ' Re-renders only on a real change. For example, going from "E1" to "e1" counts as the
        ' same id and does nothing.
        If Not String.Equals(EmptyId, OMREMPTY_SelectedCanvasEmptyId, StringComparison.OrdinalIgnoreCase) Then
            OMREMPTY_SelectedCanvasEmptyId = EmptyId
            OMREMPTY_RenderCanvasEmptyObjectsAsync()
        End If

    End Sub

    Private Sub OMREMPTY_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)

        If e Is Nothing Then
            Exit Sub
        End If

        Try
            ' The whole message is parsed as JSON. A root that is not an object, or a non-string
            ' type value, makes the element accessors throw InvalidOperationException, which is
            ' caught below along with malformed JSON, so a bad message is dropped silently.
            Using Document As JsonDocument = JsonDocument.Parse(e.WebMessageAsJson)
                Dim Root As JsonElement = Document.RootElement
                Dim TypeElement As JsonElement

                If Not Root.TryGetProperty("type", TypeElement) Then
                    Exit Sub
                End If

                Select Case If(TypeElement.GetString(), String.Empty)
                    Case "omr-empty-select"
                        OMREMPTY_SelectEmptyFromCanvas(OMREMPTY_ReadJsonString(Root, "id"))
                    Case "omr-empty-reference"
                        OMREMPTY_SetReferenceEmptyFromCanvas(OMREMPTY_ReadJsonString(Root, "id"))
                    Case "omr-frame-selected"
                        OMREMPTY_RequestFrameSelectedCycle()
                    Case "omr-empty-transform"
                        ' Missing coordinates arrive as NaN, which OMREMPTY_ApplyCanvasTransform
                        ' rejects, so a partial transform message changes nothing.
                        OMREMPTY_ApplyCanvasTransform(
                            OMREMPTY_ReadJsonString(Root, "id"),
                            OMREMPTY_ReadJsonString(Root, "mode"),
                            OMREMPTY_ReadJsonDouble(Root, "x", Double.NaN),
                            OMREMPTY_ReadJsonDouble(Root, "y", Double.NaN),
                            OMREMPTY_ReadJsonDouble(Root, "width", Double.NaN),
                            OMREMPTY_ReadJsonDouble(Root, "height", Double.NaN))
                End Select
            End Using
        Catch ex As JsonException
        Catch ex As InvalidOperationException
        End Try

    End Sub

    ''' <summary>
    ''' A blank id clears the reference. A non-blank id is accepted only if it resolves to an
    ''' existing empty object, and the stored id takes the layout's own casing rather than the
    ''' message's.
    ''' </summary>
    Private Sub OMREMPTY_SetReferenceEmptyFromCanvas(emptyId As String)

        Dim SafeEmptyId As String = If(emptyId, String.Empty).Trim()

        If SafeEmptyId.Length > 0 Then
            Dim Layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()

            If Layout Is Nothing Then Exit Sub

            Dim Item As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(Layout, SafeEmptyId)
            If Item Is Nothing OrElse Not Item.IsEmptyObject Then Exit Sub
            SafeEmptyId = Item.Id
        End If

        If Not String.Equals(OMREMPTY_ReferenceCanvasEmptyId, SafeEmptyId, StringComparison.OrdinalIgnoreCase) Then
            OMREMPTY_ReferenceCanvasEmptyId = SafeEmptyId
            OMREMPTY_RenderCanvasEmptyObjectsAsync()
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string when the property is missing or is not a JSON string, so callers
    ''' never see null.
    ''' </summary>
    Private Shared Function OMREMPTY_ReadJsonString(root As JsonElement, propertyName As String) As String

        Dim valueElement As JsonElement

        If Not root.TryGetProperty(propertyName, valueElement) Then Return String.Empty
        If valueElement.ValueKind <> JsonValueKind.String Then Return String.Empty
        Return If(valueElement.GetString(), String.Empty)

    End Function

    ''' <summary>
    ''' Returns fallbackValue when the property is absent or TryGetDouble cannot produce a double.
    ''' </summary>
    Private Shared Function OMREMPTY_ReadJsonDouble(root As JsonElement, propertyName As String, fallbackValue As Double) As Double

        Dim valueElement As JsonElement
        Dim valueNumber As Double

        If Not root.TryGetProperty(propertyName, valueElement) Then Return fallbackValue
        If valueElement.TryGetDouble(valueNumber) Then Return valueNumber
        Return fallbackValue

    End Function

    ''' <summary>
    ''' Throttles frame-selected requests: a request within 120 ms of the last accepted one is
    ''' dropped. For example, requests at 0, 50 and 130 ms start checks at 0 and 130 only.
    ''' </summary>
    Private Sub OMREMPTY_RequestFrameSelectedCycle()

        Dim NowUtc As Date = Date.UtcNow

        If (NowUtc - OMREMPTY_LastFrameSelectedRequestUtc).TotalMilliseconds < 120 Then
            Exit Sub
        End If

        ' The timestamp advances even when a cycle is already running, so a burst of requests
        ' during a cycle keeps pushing the throttle window forward.
        OMREMPTY_LastFrameSelectedRequestUtc = NowUtc

        If Not OMREMPTY_FrameSelectedBusy Then
            OMREMPTY_CycleFrameSelectedAsync()
        End If

    End Sub

    ''' <summary>
    ''' Resolves what "frame selected" should target. Priority is a single list-view row tag, then
    ''' the hierarchy's selected tag, then the designer's own selected runtime object. Returns False
    ''' when nothing usable is selected.
    ''' </summary>
    Private Function OMREMPTY_TryGetFrameSelectedTarget(ByRef selectedId As String, ByRef selectedIsEmpty As Boolean) As Boolean

        selectedId = String.Empty
        selectedIsEmpty = False

        Dim Layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()

        If Layout Is Nothing Then
            Return False
        End If

        Dim SelectedTag As String = String.Empty

        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 1 Then
            SelectedTag = If(TryCast(OMRLIST_ListViewDesignerObjects.SelectedItems(0).Tag, String), String.Empty).Trim()
        End If

        If SelectedTag.Length = 0 Then
            SelectedTag = If(OMRHIER_SelectedHierarchyTag, String.Empty).Trim()
        End If

        ' A folder tag counts only if its group is an empty object. Any other folder yields False
        ' rather than falling through to the designer selection.
        If SelectedTag.Length > 0 AndAlso OMRHIER_IsFolderTag(SelectedTag) Then
            Dim FolderId As String = OMRHIER_GetFolderIdFromTag(SelectedTag)
            Dim FolderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(Layout, FolderId)

            If FolderItem IsNot Nothing AndAlso FolderItem.IsEmptyObject Then
                selectedId = FolderItem.Id
                selectedIsEmpty = True
                Return selectedId.Length > 0
            End If

            Return False
        End If

        ' Other hierarchy tags name non-object rows and cannot be framed.
        If SelectedTag.Length > 0 AndAlso OMRHIER_IsHierarchyTag(SelectedTag) Then
            Return False
        End If

        ' Any remaining tag is treated directly as a designer object id.
        If SelectedTag.Length > 0 Then
            selectedId = SelectedTag
            selectedIsEmpty = False
            Return True
        End If

        If UserControlomrPageDesigner1 IsNot Nothing Then
            Dim DesignerSelectedId As String = If(UserControlomrPageDesigner1.SelectedRuntimeDesignerObjectId, String.Empty).Trim()

            If DesignerSelectedId.Length > 0 Then
                selectedId = DesignerSelectedId
                selectedIsEmpty = False
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the id of the empty object that directly groups the given object, but only when that
    ''' group is an empty object and is visible. In every other case, including when the selection
    ''' is itself an empty, it returns an empty string.
    ''' </summary>
    Private Function OMREMPTY_GetSelectedObjectParentEmptyId(selectedId As String, selectedIsEmpty As Boolean) As String

        If selectedIsEmpty OrElse String.IsNullOrWhiteSpace(selectedId) Then
            Return String.Empty
        End If

        Dim Layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()

        If Layout Is Nothing Then
            Return String.Empty
        End If

        Dim ParentEmptyId As String = OMRDesignHierarchy.GetObjectParentGroupId(Layout, selectedId)

        If String.IsNullOrWhiteSpace(ParentEmptyId) Then
            Return String.Empty
        End If

        Dim ParentEmpty As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(Layout, ParentEmptyId)

        If ParentEmpty Is Nothing OrElse Not ParentEmpty.IsEmptyObject OrElse Not ParentEmpty.IsVisible Then
            Return String.Empty
        End If

        Return ParentEmpty.Id

    End Function

    ''' <summary>
    ''' Scales the stored page zoom by a relative percentage, rounding halves away from zero and
    ''' never returning less than 1. For example, page zoom 80 with relative 150 gives 120, and page
    ''' zoom 80 with relative 0 is treated as 1 percent, giving 0.8, which rounds to 1.
    ''' </summary>
    Private Function OMREMPTY_GetFrameSelectedRelativeZoomPercent(relativePercent As Integer) As Integer

        Dim SafeRelativePercent As Integer = Math.Max(1, relativePercent)
        Return Math.Max(1, CInt(Math.Round(CDbl(OMREMPTY_FrameSelectedPageZoomPercent) * SafeRelativePercent / 100.0R, MidpointRounding.AwayFromZero)))

    End Function

    ''' <summary>
    ''' Applies a canvas click on an empty object to the form. It records it as the canvas selection
    ''' and hierarchy tag, makes it the active insertion folder, selects its row, and shows its
    ''' properties. Unknown ids and non-empty groups are ignored.
    ''' </summary>
    Private Sub OMREMPTY_SelectEmptyFromCanvas(emptyId As String)

        If String.IsNullOrWhiteSpace(emptyId) Then
            Exit Sub
        End If

        Dim Layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        Dim EmptyItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(Layout, emptyId)

        If EmptyItem Is Nothing OrElse Not EmptyItem.IsEmptyObject Then
            Exit Sub
        End If

        ' The canvas id is set before the row is selected. If the row selection raises
        ' OMREMPTY_LayersSelectionChanged, that handler then computes the same id and skips a
        ' redundant render.
        OMREMPTY_SelectedCanvasEmptyId = EmptyItem.Id
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(EmptyItem.Id)
        OMRHIER_SetActiveInsertionFolder(Layout, EmptyItem.Id)
        OMRHIER_SelectHierarchyRow(OMRHIER_SelectedHierarchyTag)
        OMREMPTY_ShowEmptyProperties(EmptyItem)

    End Sub

    ''' <summary>
    ''' Applies a drag or resize reported by the canvas. A locked empty, a non-empty group or any
    ''' non-finite coordinate leaves the layout untouched.
    ''' </summary>
    Private Sub OMREMPTY_ApplyCanvasTransform(emptyId As String, transformMode As String, _
                                               newX As Double, newY As Double, newWidth As Double, newHeight As Double)

        Dim Layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        Dim EmptyItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(Layout, emptyId)

        If Layout Is Nothing OrElse EmptyItem Is Nothing OrElse Not EmptyItem.IsEmptyObject OrElse EmptyItem.IsLocked Then
            Exit Sub
        End If

        If Not OMREMPTY_IsFinite(newX) OrElse Not OMREMPTY_IsFinite(newY) _
           OrElse Not OMREMPTY_IsFinite(newWidth) OrElse Not OMREMPTY_IsFinite(newHeight) Then
            Exit Sub
        End If

        ' Any mode other than "resize", compared case-insensitively, is handled as a move.
        Dim IsResize As Boolean = String.Equals(transformMode, "resize", StringComparison.OrdinalIgnoreCase)
        ' Size is clamped to between 2 mm and the page size on each axis. For example, a requested
        ' width of 300 becomes 210 and a width of 0.5 becomes 2.
        Dim SafeWidth As Double = Math.Max(2.0R, Math.Min(210.0R, newWidth))
        Dim SafeHeight As Double = Math.Max(2.0R, Math.Min(297.0R, newHeight))

        If IsResize Then
            ' In resize mode x and y are handled as the centre, clamped so half the size fits on
            ' each side. For example, width 50 and x 200 give a centre range of 25 to 185, so the
            ' centre becomes 185.
            Dim HalfWidth As Double = SafeWidth / 2.0R
            Dim HalfHeight As Double = SafeHeight / 2.0R
            Dim SafeCenterX As Double = OMREMPTY_ClampToRange(newX, HalfWidth, 210.0R - HalfWidth)
            Dim SafeCenterY As Double = OMREMPTY_ClampToRange(newY, HalfHeight, 297.0R - HalfHeight)
            Dim PositionChanged As Boolean = Math.Abs(SafeCenterX - EmptyItem.EmptyLeftMm) >= 0.0000001R _
                OrElse Math.Abs(SafeCenterY - EmptyItem.EmptyTopMm) >= 0.0000001R
            Dim SizeChanged As Boolean = Math.Abs(SafeWidth - EmptyItem.EmptyWidthMm) >= 0.0000001R _
                OrElse Math.Abs(SafeHeight - EmptyItem.EmptyHeightMm) >= 0.0000001R

            ' A resize that changes nothing beyond a 1e-7 tolerance is not committed, which avoids
            ' empty commits from jitter.
            If Not PositionChanged AndAlso Not SizeChanged Then
                Exit Sub
            End If

            EmptyItem.EmptyLeftMm = SafeCenterX
            EmptyItem.EmptyTopMm = SafeCenterY
            EmptyItem.EmptyWidthMm = SafeWidth
            EmptyItem.EmptyHeightMm = SafeHeight
        Else
            ' A move is expressed as a delta from the stored position and clamped so every member
            ' object remains on the page. The members and the empty itself are then shifted by the
            ' same clamped delta.
            Dim RequestedDeltaX As Double = newX - EmptyItem.EmptyLeftMm
            Dim RequestedDeltaY As Double = newY - EmptyItem.EmptyTopMm
            Dim SafeDeltaX As Double = RequestedDeltaX
            Dim SafeDeltaY As Double = RequestedDeltaY

            OMREMPTY_ClampMoveDelta(Layout, EmptyItem, RequestedDeltaX, RequestedDeltaY, SafeDeltaX, SafeDeltaY)

            If Not (Math.Abs(SafeDeltaX) >= 0.0000001R OrElse Math.Abs(SafeDeltaY) >= 0.0000001R) Then
                Exit Sub
            End If

            Dim MemberObjectId As String

            For Each MemberObjectId In OMRDesignHierarchy.GetGroupMemberObjectIds(Layout, EmptyItem.Id)
                OMREMPTY_MovePersistentObjectByDelta(Layout, MemberObjectId, SafeDeltaX, SafeDeltaY)
            Next

            EmptyItem.EmptyLeftMm += SafeDeltaX
            EmptyItem.EmptyTopMm += SafeDeltaY
        End If

        ' The schema version is only ever raised, never lowered, before the change is committed.
        Layout.SchemaVersion = Math.Max(Layout.SchemaVersion, 28)
        OMREMPTY_SelectedCanvasEmptyId = EmptyItem.Id
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(EmptyItem.Id)
        ' Commits through the page designer with a label naming the action, as a move or a resize.
        UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(If(IsResize, "Resize Empty Object", "Move Empty Object"))

    End Sub

    Private Shared Function OMREMPTY_IsFinite(value As Double) As Boolean

        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)

    End Function

    ''' <summary>
    ''' Clamps each axis of the requested delta to the range allowed by all member objects. For
    ''' example, a requested dx of -30 with an allowed range of -20 to 160 gives -20.
    ''' </summary>
    Private Sub OMREMPTY_ClampMoveDelta(layout As OMRTemplateLayoutDefinition, emptyItem As OMRDesignGroupLayoutItem, _
                                         requestedDeltaX As Double, requestedDeltaY As Double, _
                                         ByRef safeDeltaX As Double, ByRef safeDeltaY As Double)

        Dim Range As OMREMPTY_MoveRange = OMREMPTY_GetAllowedMoveRange(layout, emptyItem)
        safeDeltaX = OMREMPTY_ClampToRange(requestedDeltaX, Range.MinDeltaX, Range.MaxDeltaX)
        safeDeltaY = OMREMPTY_ClampToRange(requestedDeltaY, Range.MinDeltaY, Range.MaxDeltaY)

    End Sub

    ''' <summary>
    ''' Builds the allowed delta range by letting each member object narrow it. If members cannot
    ''' all fit on an axis (minimum above maximum), that axis collapses to zero so the group does
    ''' not move along it.
    ''' </summary>
    Private Function OMREMPTY_GetAllowedMoveRange(layout As OMRTemplateLayoutDefinition, emptyItem As OMRDesignGroupLayoutItem) As OMREMPTY_MoveRange

        Dim Range As New OMREMPTY_MoveRange

        If layout Is Nothing OrElse emptyItem Is Nothing Then
            Range.MinDeltaX = 0.0R
            Range.MaxDeltaX = 0.0R
            Range.MinDeltaY = 0.0R
            Range.MaxDeltaY = 0.0R
            Return Range
        End If

        Dim MemberObjectId As String

        For Each MemberObjectId In OMRDesignHierarchy.GetGroupMemberObjectIds(layout, emptyItem.Id)
            OMREMPTY_TightenMoveRangeForObject(layout, MemberObjectId, Range)
        Next

        If Range.MinDeltaX > Range.MaxDeltaX Then
            Range.MinDeltaX = 0.0R
            Range.MaxDeltaX = 0.0R
        End If

        If Range.MinDeltaY > Range.MaxDeltaY Then
            Range.MinDeltaY = 0.0R
            Range.MaxDeltaY = 0.0R
        End If

        Return Range

    End Function

    ''' <summary>
    ''' Finds the object by trimmed, case-insensitive id in a fixed order of collections and narrows
    ''' the range by its bounds. The first match ends the search, and an id found nowhere leaves the
    ''' range unchanged.
    ''' </summary>
    Private Sub OMREMPTY_TightenMoveRangeForObject(layout As OMRTemplateLayoutDefinition, objectId As String, moveRange As OMREMPTY_MoveRange)

        If layout Is Nothing OrElse moveRange Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Exit Sub
        End If

        Dim SafeId As String = objectId.Trim()
        Dim LineItem As OMRLineLayoutItem

        If layout.Lines IsNot Nothing Then
            For Each LineItem In layout.Lines
                If LineItem IsNot Nothing AndAlso String.Equals(LineItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    ' Endpoints are ordered with Min and Max, so a line drawn right-to-left or
                    ' bottom-to-top gives the same bounds.
                    OMREMPTY_TightenRangeByBounds(moveRange, _
                        Math.Min(LineItem.StartXmm, LineItem.EndXmm), _
                        Math.Min(LineItem.StartYmm, LineItem.EndYmm), _
                        Math.Max(LineItem.StartXmm, LineItem.EndXmm), _
                        Math.Max(LineItem.StartYmm, LineItem.EndYmm))
                    Exit Sub
                End If
            Next
        End If

        Dim FrameItem As OMRFrameLayoutItem

        If layout.Frames IsNot Nothing Then
            For Each FrameItem In layout.Frames
                If FrameItem IsNot Nothing AndAlso String.Equals(FrameItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    OMREMPTY_TightenRangeByRectangle(moveRange, FrameItem.LeftMm, FrameItem.TopMm, FrameItem.WidthMm, FrameItem.HeightMm)
                    Exit Sub
                End If
            Next
        End If

        Dim ShapeItem As OMRShapeLayoutItem

        If layout.Shapes IsNot Nothing Then
            For Each ShapeItem In layout.Shapes
                If ShapeItem IsNot Nothing AndAlso String.Equals(ShapeItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    OMREMPTY_TightenRangeByRectangle(moveRange, ShapeItem.LeftMm, ShapeItem.TopMm, ShapeItem.WidthMm, ShapeItem.HeightMm)
                    Exit Sub
                End If
            Next
        End If

        Dim BubbleGridItem As OMRBubbleGridLayoutItem

        If layout.BubbleGrids IsNot Nothing Then
            For Each BubbleGridItem In layout.BubbleGrids
                If BubbleGridItem IsNot Nothing AndAlso String.Equals(BubbleGridItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    ' Bubble grids are widened by their visual margins, so the drawn bubbles, not
                    ' just the grid origin, must stay on the page.
                    Dim LeftVisualMargin As Double = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(BubbleGridItem)
                    Dim RightVisualMargin As Double = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(BubbleGridItem)
                    Dim TopVisualMargin As Double = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(BubbleGridItem)
                    Dim BottomVisualMargin As Double = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(BubbleGridItem)
                    OMREMPTY_TightenRangeByRectangle(moveRange, _
                        BubbleGridItem.LeftMm - LeftVisualMargin, _
                        BubbleGridItem.TopMm - TopVisualMargin, _
                        OMRPageSurface.GetBubbleGridWidthMillimeters(BubbleGridItem) + LeftVisualMargin + RightVisualMargin, _
                        OMRPageSurface.GetBubbleGridHeightMillimeters(BubbleGridItem) + TopVisualMargin + BottomVisualMargin)
                    Exit Sub
                End If
            Next
        End If

        Dim TextItem As OMRTextLayoutItem

        If layout.Texts IsNot Nothing Then
            For Each TextItem In layout.Texts
                If TextItem IsNot Nothing AndAlso String.Equals(TextItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    Dim TextHeight As Double = OMRPageSurface.GetTextLogicalHeightMillimeters(TextItem)
                    ' Text may hang off the left or top edge as long as at least 3 mm stays on the
                    ' page, and its left or top edge may come no closer than 3 mm to the right or
                    ' bottom edge. For example, width 50 allows the left edge to go as low as -47
                    ' and as high as 207.
                    Dim MinimumX As Double = Math.Min(0.0R, 3.0R - TextItem.WidthMm)
                    Dim MaximumX As Double = 210.0R - 3.0R
                    Dim MinimumY As Double = Math.Min(0.0R, 3.0R - TextHeight)
                    Dim MaximumY As Double = 297.0R - 3.0R
                    moveRange.MinDeltaX = Math.Max(moveRange.MinDeltaX, MinimumX - TextItem.LeftMm)
                    moveRange.MaxDeltaX = Math.Min(moveRange.MaxDeltaX, MaximumX - TextItem.LeftMm)
                    moveRange.MinDeltaY = Math.Max(moveRange.MinDeltaY, MinimumY - TextItem.TopMm)
                    moveRange.MaxDeltaY = Math.Min(moveRange.MaxDeltaY, MaximumY - TextItem.TopMm)
                    Exit Sub
                End If
            Next
        End If

        Dim RegistrationMarkItem As OMRRegistrationMarkLayoutItem

        If layout.RegistrationMarks IsNot Nothing Then
            For Each RegistrationMarkItem In layout.RegistrationMarks
                If RegistrationMarkItem IsNot Nothing AndAlso String.Equals(RegistrationMarkItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    ' Registration marks are square, so SizeMm serves as both width and height.
                    OMREMPTY_TightenRangeByRectangle(moveRange, RegistrationMarkItem.LeftMm, RegistrationMarkItem.TopMm, RegistrationMarkItem.SizeMm, RegistrationMarkItem.SizeMm)
                    Exit Sub
                End If
            Next
        End If

        Dim ImageItem As OMRImageLayoutItem

        If layout.Images IsNot Nothing Then
            For Each ImageItem In layout.Images
                If ImageItem IsNot Nothing AndAlso String.Equals(ImageItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    OMREMPTY_TightenRangeByRectangle(moveRange, ImageItem.LeftMm, ImageItem.TopMm, ImageItem.WidthMm, ImageItem.HeightMm)
                    Exit Sub
                End If
            Next
        End If

        Dim MachineCodeItem As OMRMachineCodeLayoutItem

        If layout.MachineCodes IsNot Nothing Then
            For Each MachineCodeItem In layout.MachineCodes
                If MachineCodeItem IsNot Nothing AndAlso String.Equals(MachineCodeItem.Id, SafeId, StringComparison.OrdinalIgnoreCase) Then
                    OMREMPTY_TightenRangeByRectangle(moveRange, MachineCodeItem.LeftMm, MachineCodeItem.TopMm, MachineCodeItem.WidthMm, MachineCodeItem.HeightMm)
                    Exit Sub
                End If
            Next
        End If

    End Sub

    Private Shared Sub OMREMPTY_TightenRangeByRectangle(moveRange As OMREMPTY_MoveRange, leftMm As Double, topMm As Double, widthMm As Double, heightMm As Double)

        OMREMPTY_TightenRangeByBounds(moveRange, leftMm, topMm, leftMm + widthMm, topMm + heightMm)

    End Sub

    ''' <summary>
    ''' Narrows the range so the box stays within the page after moving. For example, left 20 and
    ''' right 50 limit the X delta to between -20 and 160, and repeated calls can only tighten the
    ''' range.
    ''' </summary>
    Private Shared Sub OMREMPTY_TightenRangeByBounds(moveRange As OMREMPTY_MoveRange, leftMm As Double, topMm As Double, rightMm As Double, bottomMm As Double)

        If moveRange Is Nothing Then
            Exit Sub
        End If

        moveRange.MinDeltaX = Math.Max(moveRange.MinDeltaX, -leftMm)
        moveRange.MaxDeltaX = Math.Min(moveRange.MaxDeltaX, 210.0R - rightMm)
        moveRange.MinDeltaY = Math.Max(moveRange.MinDeltaY, -topMm)
        moveRange.MaxDeltaY = Math.Min(moveRange.MaxDeltaY, 297.0R - bottomMm)

    End Sub

    ''' <summary>
    ''' Returns 0 when any input is non-finite or the range is inverted, so callers fall back to no
    ''' movement on that axis.
    ''' </summary>
    Private Shared Function OMREMPTY_ClampToRange(value As Double, minimumValue As Double, maximumValue As Double) As Double

        If Not OMREMPTY_IsFinite(value) OrElse Not OMREMPTY_IsFinite(minimumValue) OrElse Not OMREMPTY_IsFinite(maximumValue) OrElse minimumValue > maximumValue Then
            Return 0.0R
        End If

        Return Math.Max(minimumValue, Math.Min(maximumValue, value))

    End Function

#End Region

End Class
