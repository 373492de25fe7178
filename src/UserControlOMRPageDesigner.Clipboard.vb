' Provides copy, cut, paste, duplicate and delete for objects on the runtime OMR page designer,
' triggered by Ctrl+C, Ctrl+X, Ctrl+V and Delete from the web view. Copying serializes each
' matched layout item to JSON in a payload tagged with its kind. The payload goes into a
' single-item clipboard field, plus a batch list when more than one object is copied. Pasting
' deserializes the payload, gives it a fresh id, name and z-index, shifts it by an offset, adds it
' to the current layout and checks it by exporting the layout. Multi-object deletes and
' single-object pastes end in CommitLayoutChangeAndRefreshPageInPlace, which records undo history
' and redraws the page without a reload.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.Json

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Clears the single and multi-selection state on the host side. It then tells the page script
    ''' to clear its own selection and resets the overlap-click tracking globals, so the two sides
    ''' agree. Each script call checks that the function exists first, so a page without the
    ''' designer script is left as it is.
    ''' </summary>
    Public Sub ClearRuntimeDesignerObjectSelection()
        _selectedRuntimeDesignerObjectId = String.Empty
        _runtimeDesignerMultiSelectionPrimaryObjectId = String.Empty
        _runtimeDesignerMultiSelectedObjectIds.Clear()
        ExecuteScriptSafely("if(window.clearOmrRuntimeDesignerObjectSelection){window.clearOmrRuntimeDesignerObjectSelection();}window.__omrRuntimeDesignerOverlapLastClick=null;window.__omrRuntimeDesignerOverlapPointerDown=null;")
    End Sub

    ''' <summary>
    ''' The order matters. Bubble correction markers are synchronized before listeners hear of the
    ''' commit. History is recorded after both, so the snapshot includes their changes. The surface
    ''' is told of the layout change before the SVG is redrawn in place. Without a page surface
    ''' nothing is recorded at all.
    ''' </summary>
    Private Sub CommitLayoutChangeAndRefreshPageInPlace(Optional historyDescription As String = "Edit design")
        If _pageSurface Is Nothing Then Return

        SynchronizeAllBubbleCorrectionMarkers()

        ' Exceptions from event handlers are swallowed so a faulty subscriber cannot stop the
        ' history record and refresh that follow.
        Try
            RaiseEvent RuntimeDesignerLayoutCommitting(Me, EventArgs.Empty)
        Catch
        End Try

        RecordUndoRedoHistory(historyDescription)
        _pageSurface.NotifyLayoutChangedWithoutReload()
        RefreshCurrentSvgPageInPlace()
    End Sub

    ''' <summary>
    ''' Lets a host that edited an object's properties directly push that change through the same
    ''' history-and-refresh path as edits made in the designer.
    ''' </summary>
    Public Sub CommitExternalDesignerObjectStateChange(Optional historyDescription As String = "Change object properties")
        CommitLayoutChangeAndRefreshPageInPlace(historyDescription)
    End Sub

    ''' <summary>
    ''' Any key combination with Alt is ignored. Ctrl+C, Ctrl+X and Ctrl+V act on the whole current
    ''' selection, and Delete counts only without Ctrl. The key is marked handled only when the
    ''' operation returned True, so a failed copy or paste lets the key pass through to the web
    ''' view.
    ''' </summary>
    Private Sub WebView_DesignerShortcutPressed(sender As Object, e As KeyEventArgs)
        If e Is Nothing OrElse e.Alt Then Return

        Dim handled As Boolean = False
        If e.Control Then
            Select Case e.KeyCode
                Case Keys.C
                    handled = CopyCurrentRuntimeDesignerSelection()
                Case Keys.X
                    handled = CutCurrentRuntimeDesignerSelection()
                Case Keys.V
                    handled = PasteRuntimeDesignerObject()
            End Select
        ElseIf e.KeyCode = Keys.Delete Then
            handled = DeleteCurrentRuntimeDesignerSelection()
        End If

        If handled Then
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Copies only the single selected object and ignores any multi-selection. A failed lookup
    ''' leaves the existing clipboard untouched. On success any earlier batch is dropped, so the
    ''' next paste inserts just this one object.
    ''' </summary>
    Public Function CopySelectedRuntimeDesignerObject() As Boolean
        Dim payload As RuntimeDesignerClipboardPayload = Nothing
        If Not TryCreateRuntimeDesignerClipboardPayload(_selectedRuntimeDesignerObjectId, payload) Then Return False
        _runtimeDesignerObjectClipboard = payload
        _runtimeDesignerObjectClipboardBatch = Nothing
        ' Restarts the paste counter for the new clipboard content.
        _runtimeDesignerClipboardPasteSequence = 0
        Return True
    End Function

    ''' <summary>
    ''' The copy runs first and the delete follows only if the copy succeeded, so a failed copy
    ''' never removes the object. The type name is read before the delete because the object is gone
    ''' afterwards. An empty name gives the history label "Cut object".
    ''' </summary>
    Public Function CutSelectedRuntimeDesignerObject() As Boolean
        Dim objectId = If(_selectedRuntimeDesignerObjectId, String.Empty).Trim()
        If objectId.Length = 0 Then Return False
        If Not CopySelectedRuntimeDesignerObject() Then Return False

        Dim typeName = GetRuntimeDesignerObjectTypeName(objectId)
        Return DeleteRuntimeDesignerObjectById(objectId, "Cut " & If(String.IsNullOrWhiteSpace(typeName), "object", typeName))
    End Function

    ''' <summary>
    ''' All or nothing: if any id fails to resolve, the method returns False before touching the
    ''' clipboard, so the previous clipboard content survives.
    ''' </summary>
    Public Function CopyRuntimeDesignerObjects(objectIds As IEnumerable(Of String)) As Boolean
        Dim ids = NormalizeRuntimeDesignerObjectIds(objectIds)
        If ids.Count = 0 Then Return False

        Dim payloadList As New List(Of RuntimeDesignerClipboardPayload)()
        For Each objectId In ids
            Dim payload As RuntimeDesignerClipboardPayload = Nothing
            If Not TryCreateRuntimeDesignerClipboardPayload(objectId, payload) Then Return False
            payloadList.Add(payload)
        Next

        _runtimeDesignerObjectClipboard = payloadList(0)
        ' The first payload always fills the single-item slot, and the batch list is kept only for
        ' two or more objects. For example, three ids give a three-entry batch, and the first of
        ' them also sits in the single slot.
        If payloadList.Count > 1 Then
            _runtimeDesignerObjectClipboardBatch = payloadList
        Else
            _runtimeDesignerObjectClipboardBatch = Nothing
        End If
        _runtimeDesignerClipboardPasteSequence = 0
        Return True
    End Function

    Public Function CopyCurrentRuntimeDesignerSelection() As Boolean
        Return CopyRuntimeDesignerObjects(GetRuntimeDesignerSelectionIdsForDocument())
    End Function

    ''' <summary>
    ''' A locked object blocks the whole cut before anything is copied. One object goes through the
    ''' single-delete path with a type-based label, such as "Cut Shape". Several go through the
    ''' batch delete with a count label, so four ids give "Cut 4 objects".
    ''' </summary>
    Public Function CutRuntimeDesignerObjects(objectIds As IEnumerable(Of String)) As Boolean
        Dim ids = NormalizeRuntimeDesignerObjectIds(objectIds)
        If ids.Count = 0 OrElse AnyRuntimeDesignerObjectLocked(ids) Then Return False
        If Not CopyRuntimeDesignerObjects(ids) Then Return False
        If ids.Count = 1 Then
            Dim typeName = GetRuntimeDesignerObjectTypeName(ids(0))
            Return DeleteRuntimeDesignerObjectById(ids(0), "Cut " & If(String.IsNullOrWhiteSpace(typeName), "object", typeName))
        End If

        Return DeleteRuntimeDesignerObjects(ids, "Cut " & ids.Count.ToString(CultureInfo.InvariantCulture) & " objects")
    End Function

    Public Function CutCurrentRuntimeDesignerSelection() As Boolean
        Return CutRuntimeDesignerObjects(GetRuntimeDesignerSelectionIdsForDocument())
    End Function

    ''' <summary>
    ''' Every id must resolve to a persistent object and none may be locked before anything is
    ''' removed, so an invalid batch changes nothing. A single id is handed to the single-object
    ''' delete. Several ids are removed one by one without committing and then committed once, which
    ''' gives a single undo step.
    ''' </summary>
    Public Function DeleteRuntimeDesignerObjects(objectIds As IEnumerable(Of String), Optional historyDescription As String = "") As Boolean
        Dim ids = NormalizeRuntimeDesignerObjectIds(objectIds)
        If ids.Count = 0 OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse AnyRuntimeDesignerObjectLocked(ids) Then Return False

        For Each objectId In ids
            If FindPersistentRuntimeDesignerObjectById(objectId) Is Nothing Then Return False
        Next

        If ids.Count = 1 Then
            Return DeleteRuntimeDesignerObjectById(ids(0), historyDescription)
        End If

        Dim removedCount = 0
        For Each objectId In ids
            If RemoveRuntimeDesignerObjectByIdWithoutCommit(_pageSurface.CurrentLayout, objectId) Then
                removedCount += 1
            End If
        Next

        ' If no removal succeeded, nothing is committed and the selection is kept.
        If removedCount = 0 Then Return False

        ' Selection is cleared on both the host and script sides because the removed objects can
        ' no longer be selected.
        _selectedRuntimeDesignerObjectId = String.Empty
        _runtimeDesignerMultiSelectionPrimaryObjectId = String.Empty
        _runtimeDesignerMultiSelectedObjectIds.Clear()
        ExecuteScriptSafely("if(window.clearOmrRuntimeDesignerObjectSelection){window.clearOmrRuntimeDesignerObjectSelection();}")
        ' An empty description yields "Delete object" for one removal or a count label such as
        ' "Delete 3 objects". A supplied description is trimmed.
        CommitLayoutChangeAndRefreshPageInPlace(If(String.IsNullOrWhiteSpace(historyDescription), If(removedCount = 1, "Delete object", "Delete " & removedCount.ToString(CultureInfo.InvariantCulture) & " objects"), historyDescription.Trim()))
        Return True
    End Function

    Public Function DeleteCurrentRuntimeDesignerSelection() As Boolean
        Return DeleteRuntimeDesignerObjects(GetRuntimeDesignerSelectionIdsForDocument())
    End Function

    ''' <summary>
    ''' A clipboard batch takes priority over the single payload. Otherwise the payload's kind picks
    ''' the layout item type to deserialize into. Each branch creates the target list if it is
    ''' missing and replaces the id with a new GUID in compact "N" form, so the copy never collides
    ''' with its source. It also assigns the next name and z-index and shifts the position by the
    ''' paste offset.
    ''' </summary>
    Public Function PasteRuntimeDesignerObject(Optional historyDescription As String = "") As Boolean
        If HasRuntimeDesignerClipboardBatch() Then
            Return PasteRuntimeDesignerClipboardBatch(historyDescription)
        End If

        If _runtimeDesignerObjectClipboard Is Nothing OrElse
           String.IsNullOrWhiteSpace(_runtimeDesignerObjectClipboard.ObjectKind) OrElse
           String.IsNullOrWhiteSpace(_runtimeDesignerObjectClipboard.ObjectJson) OrElse
           _pageSurface Is Nothing OrElse
           _pageSurface.CurrentLayout Is Nothing Then
            Return False
        End If

        Dim page = _pageSurface.CurrentLayout
        ' The same offset is added to both axes, so a pasted copy moves diagonally. With an offset
        ' of 5, an item at (20, 30) mm lands at (25, 35) mm.
        Dim offsetMm = GetNextRuntimeDesignerPasteOffsetMm()
        Dim pastedObjectId As String = String.Empty
        Dim pastedObjectTypeName As String = String.Empty

        Try
            Select Case _runtimeDesignerObjectClipboard.ObjectKind
                Case "Frame"
                    Dim item = JsonSerializer.Deserialize(Of OMRFrameLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    ' A frame is refused when OMRPAGE_HasFrameOrBorder reports that the page
                    ' already has a frame or border.
                    If OMRPAGE_HasFrameOrBorder(page) Then Return False
                    If page.Frames Is Nothing Then page.Frames = New List(Of OMRFrameLayoutItem)()
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentFrameName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    item.LeftMm += offsetMm
                    item.TopMm += offsetMm
                    page.Frames.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Frame"
                Case "Shape"
                    Dim item = JsonSerializer.Deserialize(Of OMRShapeLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    If page.Shapes Is Nothing Then page.Shapes = New List(Of OMRShapeLayoutItem)()
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentShapeName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    item.LeftMm += offsetMm
                    item.TopMm += offsetMm
                    page.Shapes.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Shape"
                Case "MachineCode"
                    Dim item = JsonSerializer.Deserialize(Of OMRMachineCodeLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    If page.MachineCodes Is Nothing Then page.MachineCodes = New List(Of OMRMachineCodeLayoutItem)()
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentMachineCodeName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    item.LeftMm += offsetMm
                    item.TopMm += offsetMm
                    page.MachineCodes.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Machine Code"
                Case "Image"
                    Dim item = JsonSerializer.Deserialize(Of OMRImageLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    If page.Images Is Nothing Then page.Images = New List(Of OMRImageLayoutItem)()
                    ' A tag picture is refused if the page's images already contain one, while
                    ' ordinary images paste freely.
                    If item.IsTagPicture Then
                        If page.Images.Exists(Function(existing) existing IsNot Nothing AndAlso existing.IsTagPicture) Then Return False
                    End If
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentImageName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    item.LeftMm += offsetMm
                    item.TopMm += offsetMm
                    page.Images.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Image"
                Case "RegistrationMark"
                    Dim item = JsonSerializer.Deserialize(Of OMRRegistrationMarkLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    If page.RegistrationMarks Is Nothing Then page.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentRegistrationMarkName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    item.LeftMm += offsetMm
                    item.TopMm += offsetMm
                    page.RegistrationMarks.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Registration Mark"
                Case "BubbleGrid"
                    Dim item = JsonSerializer.Deserialize(Of OMRBubbleGridLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    If page.BubbleGrids Is Nothing Then page.BubbleGrids = New List(Of OMRBubbleGridLayoutItem)()
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentBubbleGridName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    item.LeftMm += offsetMm
                    item.TopMm += offsetMm
                    page.BubbleGrids.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Bubble Grid"
                Case "Text"
                    Dim item = JsonSerializer.Deserialize(Of OMRTextLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    If page.Texts Is Nothing Then page.Texts = New List(Of OMRTextLayoutItem)()
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentTextName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    item.LeftMm += offsetMm
                    item.TopMm += offsetMm
                    page.Texts.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Text"
                Case "Line"
                    Dim item = JsonSerializer.Deserialize(Of OMRLineLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If item Is Nothing Then Return False
                    If page.Lines Is Nothing Then page.Lines = New List(Of OMRLineLayoutItem)()
                    item.Id = Guid.NewGuid().ToString("N")
                    item.Name = CreateNextPersistentLineName(page)
                    item.ZIndex = GetNextPersistentObjectZIndex(page)
                    ' Lines have no left/top pair, so both endpoints are shifted, which moves the
                    ' line without changing its length or angle.
                    item.StartXmm += offsetMm
                    item.StartYmm += offsetMm
                    item.EndXmm += offsetMm
                    item.EndYmm += offsetMm
                    page.Lines.Add(item)
                    pastedObjectId = item.Id
                    pastedObjectTypeName = "Line"
                ' A kind not listed here fails without changing the page.
                Case Else
                    Return False
            End Select
        Catch ex As JsonException
            Return False
        End Try

        ' Guards against a branch that finished without recording an id for the added object.
        If String.IsNullOrWhiteSpace(pastedObjectId) Then Return False
        ' An object the surface rejects, such as one the offset pushes past the page edge, is
        ' taken out again before anything is committed.
        Try
            ' The exported JSON is discarded; the call is made only for the ArgumentException it
            ' may raise.
            _pageSurface.ExportLayoutToJson()
        Catch ex As ArgumentException
            RemoveRuntimeDesignerObjectByIdWithoutCommit(page, pastedObjectId)
            Return False
        End Try

        ' The pasted object is selected before the commit, and the selection event is raised only
        ' after the commit and refresh. Listeners therefore react to a layout that already
        ' includes the object and its history entry.
        _selectedRuntimeDesignerObjectId = pastedObjectId
        CommitLayoutChangeAndRefreshPageInPlace(If(String.IsNullOrWhiteSpace(historyDescription), "Paste " & pastedObjectTypeName, historyDescription.Trim()))
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(pastedObjectId, pastedObjectTypeName))
        Return True
    End Function

    ''' <summary>
    ''' Reuses the paste path with a temporary clipboard. The current clipboard, batch and paste
    ''' counter are saved, replaced by a payload of the selected object, and restored in Finally.
    ''' Duplicating therefore never disturbs what the user copied, even if the paste throws.
    ''' </summary>
    Public Function DuplicateSelectedRuntimeDesignerObject() As Boolean
        Dim objectId = If(_selectedRuntimeDesignerObjectId, String.Empty).Trim()
        If objectId.Length = 0 Then Return False

        Dim payload As RuntimeDesignerClipboardPayload = Nothing
        If Not TryCreateRuntimeDesignerClipboardPayload(objectId, payload) Then Return False

        Dim originalClipboard = _runtimeDesignerObjectClipboard
        Dim originalClipboardBatch = _runtimeDesignerObjectClipboardBatch
        Dim originalClipboardPasteSequence = _runtimeDesignerClipboardPasteSequence
        ' The type name supplies the history label, such as "Duplicate Text", or "Duplicate
        ' object" when it is empty.
        Dim typeName = GetRuntimeDesignerObjectTypeName(objectId)

        Try
            _runtimeDesignerObjectClipboard = payload
            _runtimeDesignerObjectClipboardBatch = Nothing
            _runtimeDesignerClipboardPasteSequence = 0
            Return PasteRuntimeDesignerObject("Duplicate " & If(String.IsNullOrWhiteSpace(typeName), "object", typeName))
        Finally
            _runtimeDesignerObjectClipboard = originalClipboard
            _runtimeDesignerObjectClipboardBatch = originalClipboardBatch
            _runtimeDesignerClipboardPasteSequence = originalClipboardPasteSequence
        End Try
    End Function

    ''' <summary>
    ''' Repeats the single-payload check from PasteRuntimeDesignerObject but ignores the page
    ''' surface and layout. True means there is clipboard content, not that a paste will succeed.
    ''' Browsable(False) hides the property from the designer property grid.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property CanPasteRuntimeDesignerObject As Boolean
        Get
            Return HasRuntimeDesignerClipboardBatch() OrElse
                   (_runtimeDesignerObjectClipboard IsNot Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(_runtimeDesignerObjectClipboard.ObjectKind) AndAlso
                    Not String.IsNullOrWhiteSpace(_runtimeDesignerObjectClipboard.ObjectJson))
        End Get
    End Property

    ''' <summary>
    ''' Searches the current layout's object lists in a fixed order: frames, shapes, machine codes,
    ''' images, registration marks, bubble grids, texts, then lines. It builds the payload from the
    ''' first matching entry and skips null lists and null entries. It returns False for a blank id,
    ''' a missing surface or layout, or no match.
    ''' </summary>
    Private Function TryCreateRuntimeDesignerClipboardPayload(objectId As String, ByRef payload As RuntimeDesignerClipboardPayload) As Boolean
        ' Cleared first so a caller never receives a stale payload on failure.
        payload = Nothing

        Dim targetObjectId = If(objectId, String.Empty).Trim()
        If targetObjectId.Length = 0 OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return False

        Dim page = _pageSurface.CurrentLayout

        If page.Frames IsNot Nothing Then
            For Each item In page.Frames
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("Frame", item)
                    ' Besides the JSON, the payload records the source id, z-index and top-left
                    ' position as its anchor.
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.LeftMm, item.TopMm)
                    Return True
                End If
            Next
        End If

        If page.Shapes IsNot Nothing Then
            For Each item In page.Shapes
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("Shape", item)
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.LeftMm, item.TopMm)
                    Return True
                End If
            Next
        End If

        If page.MachineCodes IsNot Nothing Then
            For Each item In page.MachineCodes
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("MachineCode", item)
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.LeftMm, item.TopMm)
                    Return True
                End If
            Next
        End If

        If page.Images IsNot Nothing Then
            For Each item In page.Images
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("Image", item)
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.LeftMm, item.TopMm)
                    Return True
                End If
            Next
        End If

        If page.RegistrationMarks IsNot Nothing Then
            For Each item In page.RegistrationMarks
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("RegistrationMark", item)
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.LeftMm, item.TopMm)
                    Return True
                End If
            Next
        End If

        If page.BubbleGrids IsNot Nothing Then
            For Each item In page.BubbleGrids
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("BubbleGrid", item)
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.LeftMm, item.TopMm)
                    Return True
                End If
            Next
        End If

        If page.Texts IsNot Nothing Then
            For Each item In page.Texts
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("Text", item)
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.LeftMm, item.TopMm)
                    Return True
                End If
            Next
        End If

        If page.Lines IsNot Nothing Then
            For Each item In page.Lines
                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetObjectId) Then
                    payload = CreateRuntimeDesignerClipboardPayload("Line", item)
                    ' Lines use their start point as the anchor because they have no left/top
                    ' position.
                    PopulateRuntimeDesignerClipboardPayloadMetadata(payload, item.Id, item.ZIndex, item.StartXmm, item.StartYmm)
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Serializes with default options using the static type T. The kind string passed in must
    ''' match a case in PasteRuntimeDesignerObject for the JSON to deserialize back into the same
    ''' item type.
    ''' </summary>
    Private Shared Function CreateRuntimeDesignerClipboardPayload(Of T)(objectKind As String, item As T) As RuntimeDesignerClipboardPayload
        Return New RuntimeDesignerClipboardPayload() With {
            .ObjectKind = objectKind,
            .ObjectJson = JsonSerializer.Serialize(item)
        }
    End Function

    ''' <summary>
    ''' A null payload is ignored. A null source id is stored as an empty string, and any other id
    ''' is trimmed.
    ''' </summary>
    Private Shared Sub PopulateRuntimeDesignerClipboardPayloadMetadata(payload As RuntimeDesignerClipboardPayload, sourceObjectId As String, sourceZIndex As Integer, sourceAnchorXmm As Double, sourceAnchorYmm As Double)
        If payload Is Nothing Then Return
        payload.SourceObjectId = If(sourceObjectId, String.Empty).Trim()
        payload.SourceZIndex = sourceZIndex
        payload.SourceAnchorXmm = sourceAnchorXmm
        payload.SourceAnchorYmm = sourceAnchorYmm
    End Sub

End Class
