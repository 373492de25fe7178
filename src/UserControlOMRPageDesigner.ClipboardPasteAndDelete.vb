' Pastes copied canvas objects from a shared clipboard batch into the current template layout and
' deletes objects from it, and checks object locks to screen incoming WebView messages. A paste
' copies the batch and orders it by source z-index. It then turns each payload into a new layout
' item with a fresh id, name, z-index and shifted position, and removes the earlier inserts again
' if any one fails. Only a batch that fully succeeds is committed as one history step, selected
' and announced through RuntimeDesignerObjectSelected. The shift comes either from a cascading
' counter or from the distance between the first payload's anchor and a target page point, and the
' second way resets that counter. The clipboard batch and the paste counter are Shared, so every
' instance of the control uses the same values.
Imports System.Drawing.Drawing2D
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports ZXing.Common

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns true when the clipboard holds a batch of more than one copied object.
    ''' </summary>
    Private Shared Function HasRuntimeDesignerClipboardBatch() As Boolean
        ' A Count of exactly one is not a batch, so with a single entry every batch paste method
        ' in this class returns False and changes nothing.
        Return _runtimeDesignerObjectClipboardBatch IsNot Nothing AndAlso _runtimeDesignerObjectClipboardBatch.Count > 1
    End Function

    ''' <summary>
    ''' Trims the requested object ids and drops empty and duplicate entries.
    ''' </summary>
    Private Shared Function NormalizeRuntimeDesignerObjectIds(objectIds As IEnumerable(Of String)) As List(Of String)
        ' The result keeps first-seen order and the casing of the first occurrence, while
        ' duplicate detection ignores case, so " A1 ", "a1" and "A1" collapse to the single entry
        ' "A1".
        Dim normalizedIds As New List(Of String)()
        Dim seenIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Null input yields an empty list rather than Nothing, so callers can iterate the result
        ' without a check.
        If objectIds Is Nothing Then
            Return normalizedIds
        End If

        For Each objectId In objectIds
            ' Null entries become empty strings here and are then skipped by the length test.
            Dim trimmedId As String = If(objectId, String.Empty).Trim()
            ' HashSet.Add returns False for a repeat, so this one test filters out both blank and
            ' already-seen ids.
            If trimmedId.Length <> 0 AndAlso seenIds.Add(trimmedId) Then
                normalizedIds.Add(trimmedId)
            End If
        Next

        Return normalizedIds
    End Function

    ''' <summary>
    ''' Returns true when a WebView message targets a locked canvas object and should be discarded.
    ''' </summary>
    Private Function ShouldRejectLockedRuntimeDesignerMutation(jsonMessage As String) As Boolean
        ' Blank messages are never rejected here; they go on to whatever invalid-message handling
        ' the caller applies.
        If String.IsNullOrWhiteSpace(jsonMessage) Then
            Return False
        End If

        Try
            Using jsonDoc As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(jsonMessage)
                Dim rootElement As System.Text.Json.JsonElement = jsonDoc.RootElement
                Dim objectIdElement As System.Text.Json.JsonElement
                ' A message without a string objectId targets no object, so the lock rule does not
                ' apply to it.
                If Not rootElement.TryGetProperty("objectId", objectIdElement) OrElse objectIdElement.ValueKind <> System.Text.Json.JsonValueKind.String Then
                    Return False
                End If

                Dim objectId As String = If(objectIdElement.GetString(), String.Empty).Trim()
                ' Unlocked objects, and ids that resolve to no locked object, let the message
                ' through.
                If objectId.Length = 0 OrElse Not IsRuntimeDesignerObjectLocked(objectId) Then
                    Return False
                End If

                Dim eventNameElement As System.Text.Json.JsonElement
                Dim eventName As String = String.Empty
                ' A missing or non-string eventName leaves the name empty, and for a locked target
                ' that falls through to rejection.
                If rootElement.TryGetProperty("eventName", eventNameElement) AndAlso eventNameElement.ValueKind = System.Text.Json.JsonValueKind.String Then
                    eventName = If(eventNameElement.GetString(), String.Empty).Trim()
                End If

                ' Selection is the only event still allowed on a locked object, so it can be
                ' clicked and inspected, while any other name, e.g. "move", returns True and the
                ' message is dropped.
                If String.Equals(eventName, "select", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                Return True
            End Using
        Catch ex As System.Text.Json.JsonException
            ' Allow the caller to treat malformed payloads the same way as current invalid-message handling.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns true when at least one requested object is locked.
    ''' </summary>
    Private Function AnyRuntimeDesignerObjectLocked(objectIds As IEnumerable(Of String)) As Boolean
        If objectIds Is Nothing Then
            Return False
        End If

        ' Returns at the first locked id; a null or empty sequence gives False.
        For Each objectId In objectIds
            If IsRuntimeDesignerObjectLocked(objectId) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns true when the requested canvas object is flagged as locked.
    ''' </summary>
    Private Function IsRuntimeDesignerObjectLocked(objectId As String) As Boolean
        ' Each persistent item type is tried in turn and its own IsLocked flag is read; an id that
        ' finds no object, or an object of a type not tested here, counts as unlocked.
        Dim persistentObject = FindPersistentRuntimeDesignerObjectById(objectId)
        Dim frame = TryCast(persistentObject, OMRFrameLayoutItem)
        If frame IsNot Nothing Then
            Return frame.IsLocked
        End If

        Dim shape = TryCast(persistentObject, OMRShapeLayoutItem)
        If shape IsNot Nothing Then
            Return shape.IsLocked
        End If

        Dim machineCode = TryCast(persistentObject, OMRMachineCodeLayoutItem)
        If machineCode IsNot Nothing Then
            Return machineCode.IsLocked
        End If

        Dim image = TryCast(persistentObject, OMRImageLayoutItem)
        If image IsNot Nothing Then
            Return image.IsLocked
        End If

        Dim registrationMark = TryCast(persistentObject, OMRRegistrationMarkLayoutItem)
        If registrationMark IsNot Nothing Then
            Return registrationMark.IsLocked
        End If

        Dim bubbleGrid = TryCast(persistentObject, OMRBubbleGridLayoutItem)
        If bubbleGrid IsNot Nothing Then
            Return bubbleGrid.IsLocked
        End If

        Dim textObject = TryCast(persistentObject, OMRTextLayoutItem)
        If textObject IsNot Nothing Then
            Return textObject.IsLocked
        End If

        Dim line = TryCast(persistentObject, OMRLineLayoutItem)
        If line IsNot Nothing Then
            Return line.IsLocked
        End If

        Return False
    End Function

    ''' <summary>
    ''' Detaches one object from its type's collection in the given layout without recording history
    ''' or refreshing, so a larger operation can commit once; the result is that of List.Remove,
    ''' False when the list does not hold that instance.
    ''' </summary>
    Private Function RemoveRuntimeDesignerObjectByIdWithoutCommit(layout As OMRTemplateLayoutDefinition, objectId As String) As Boolean
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return False
        End If
        ' The object is found by id, then removed by reference from the matching collection of the
        ' layout passed in.
        Dim persistentObject = FindPersistentRuntimeDesignerObjectById(objectId)
        Dim frame = TryCast(persistentObject, OMRFrameLayoutItem)
        ' The first type that matches decides the outcome; if that type's collection is Nothing,
        ' the later casts cannot match and the method ends with False.
        If frame IsNot Nothing AndAlso layout.Frames IsNot Nothing Then
            Return layout.Frames.Remove(frame)
        End If
        Dim shape = TryCast(persistentObject, OMRShapeLayoutItem)
        If shape IsNot Nothing AndAlso layout.Shapes IsNot Nothing Then
            Return layout.Shapes.Remove(shape)
        End If
        Dim machineCode = TryCast(persistentObject, OMRMachineCodeLayoutItem)
        If machineCode IsNot Nothing AndAlso layout.MachineCodes IsNot Nothing Then
            Return layout.MachineCodes.Remove(machineCode)
        End If
        Dim image = TryCast(persistentObject, OMRImageLayoutItem)
        If image IsNot Nothing AndAlso layout.Images IsNot Nothing Then
            Return layout.Images.Remove(image)
        End If
        Dim registrationMark = TryCast(persistentObject, OMRRegistrationMarkLayoutItem)
        If registrationMark IsNot Nothing AndAlso layout.RegistrationMarks IsNot Nothing Then
            Return layout.RegistrationMarks.Remove(registrationMark)
        End If
        Dim bubbleGrid = TryCast(persistentObject, OMRBubbleGridLayoutItem)
        If bubbleGrid IsNot Nothing AndAlso layout.BubbleGrids IsNot Nothing Then
            Return layout.BubbleGrids.Remove(bubbleGrid)
        End If
        Dim textObject = TryCast(persistentObject, OMRTextLayoutItem)
        If textObject IsNot Nothing AndAlso layout.Texts IsNot Nothing Then
            Return layout.Texts.Remove(textObject)
        End If
        Dim line = TryCast(persistentObject, OMRLineLayoutItem)
        If line IsNot Nothing AndAlso layout.Lines IsNot Nothing Then
            Return layout.Lines.Remove(line)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Pastes the clipboard batch with a cascading offset.
    ''' </summary>
    Private Function PasteRuntimeDesignerClipboardBatch(Optional historyDescription As String = "") As Boolean
        If Not HasRuntimeDesignerClipboardBatch() Then
            Return False
        End If

        ' Every call advances the shared sequence, so repeated pastes of the same batch land
        ' progressively further from the source, shifted by the same amount on both axes.
        Dim offsetMm As Double = GetNextRuntimeDesignerPasteOffsetMm()
        Return PasteRuntimeDesignerClipboardBatchWithDelta(offsetMm, offsetMm, historyDescription, False)
    End Function

    ''' <summary>
    ''' Pastes the clipboard batch so that its anchor lands on the requested page point.
    ''' </summary>
    Private Function PasteRuntimeDesignerClipboardBatchAtPagePoint(pageXmm As Double, pageYmm As Double, Optional historyDescription As String = "") As Boolean
        If Not HasRuntimeDesignerClipboardBatch() Then
            Return False
        End If

        ' The first batch entry is the anchor, and the one delta moves every payload, so the
        ' spacing between objects is kept; e.g. anchor (20, 30) and target (50, 40) give a delta
        ' of (30, 10).
        Dim anchorPayload As RuntimeDesignerClipboardPayload = _runtimeDesignerObjectClipboardBatch(0)
        Dim deltaXmm As Double = pageXmm - anchorPayload.SourceAnchorXmm
        Dim deltaYmm As Double = pageYmm - anchorPayload.SourceAnchorYmm
        ' Passing True resets the cascade counter, so the next plain paste starts again at step 1.
        Return PasteRuntimeDesignerClipboardBatchWithDelta(deltaXmm, deltaYmm, historyDescription, True)
    End Function

    ''' <summary>
    ''' Inserts every clipboard payload moved by the given delta; rolls back the inserted objects when one insert fails.
    ''' </summary>
    Private Function PasteRuntimeDesignerClipboardBatchWithDelta(deltaXmm As Double, deltaYmm As Double, historyDescription As String, resetPasteSequence As Boolean) As Boolean
        If Not HasRuntimeDesignerClipboardBatch() OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return False
        End If

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
        ' The primary source id is read from the first clipboard entry before sorting, because
        ' sorting reorders the entries.
        Dim primarySourceObjectId As String = If(_runtimeDesignerObjectClipboardBatch(0).SourceObjectId, String.Empty).Trim()
        ' Sorting a copy leaves the shared clipboard order intact, so entry 0 stays the anchor for
        ' later pastes.
        Dim orderedPayloads As New List(Of RuntimeDesignerClipboardPayload)(_runtimeDesignerObjectClipboardBatch)
        ' Ascending SourceZIndex with null payloads last; each insert takes the next z-index in
        ' the layout, so inserting the lowest first reproduces the source stacking. List.Sort is
        ' not stable, so payloads with equal SourceZIndex may be inserted in either order.
        orderedPayloads.Sort(Function(leftPayload As RuntimeDesignerClipboardPayload, rightPayload As RuntimeDesignerClipboardPayload) As Integer
                                 If leftPayload Is Nothing AndAlso rightPayload Is Nothing Then
                                     Return 0
                                 ElseIf leftPayload Is Nothing Then
                                     Return 1
                                 ElseIf rightPayload Is Nothing Then
                                     Return -1
                                 Else
                                     Return leftPayload.SourceZIndex.CompareTo(rightPayload.SourceZIndex)
                                 End If
                             End Function)

        Dim insertedObjectIds As New List(Of String)()
        Dim primaryObjectId As String = String.Empty
        Dim primaryObjectType As String = String.Empty

        For Each payload In orderedPayloads
            Dim newObjectId As String = String.Empty
            Dim newObjectType As String = String.Empty
            ' A null payload, an unknown kind or any refused insert fails this call and ends the
            ' whole paste.
            If Not TryInsertRuntimeDesignerClipboardPayload(layout, payload, deltaXmm, deltaYmm, newObjectId, newObjectType) Then
                ' Each object already added during this call is removed again without a commit, so
                ' no history entry is written and the selection is left as it was.
                For Each insertedObjectId In insertedObjectIds
                    RemoveRuntimeDesignerObjectByIdWithoutCommit(layout, insertedObjectId)
                Next
                Return False
            End If

            insertedObjectIds.Add(newObjectId)
            ' A case-insensitive match maps the clipboard's first source object onto its new copy,
            ' which becomes the primary selection.
            If String.Equals(payload.SourceObjectId, primarySourceObjectId, StringComparison.OrdinalIgnoreCase) Then
                primaryObjectId = newObjectId
                primaryObjectType = newObjectType
            End If
        Next

        If insertedObjectIds.Count = 0 Then
            Return False
        End If

        ' If no payload matched the primary source id, for example because its SourceObjectId was
        ' blank, the lowest-z inserted object becomes primary and its type name is looked up by
        ' id.
        If String.IsNullOrWhiteSpace(primaryObjectId) Then
            primaryObjectId = insertedObjectIds(0)
            primaryObjectType = GetRuntimeDesignerObjectTypeName(primaryObjectId)
        End If

        If resetPasteSequence Then
            _runtimeDesignerClipboardPasteSequence = 0
        End If

        ' The selection collapses to the primary object alone; the other pasted objects are in the
        ' layout but not selected.
        _selectedRuntimeDesignerObjectId = primaryObjectId
        _runtimeDesignerMultiSelectionPrimaryObjectId = primaryObjectId
        _runtimeDesignerMultiSelectedObjectIds.Clear()
        _runtimeDesignerMultiSelectedObjectIds.Add(primaryObjectId)

        Dim resolvedHistoryDescription As String
        If Not String.IsNullOrWhiteSpace(historyDescription) Then
            resolvedHistoryDescription = historyDescription.Trim()
        Else
            ' The default label counts inserted objects with invariant digits, e.g. "Paste 3
            ' objects".
            resolvedHistoryDescription = "Paste " & insertedObjectIds.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " objects"
        End If

        ' The commit comes after all inserts, so the whole batch is one history step, and the
        ' selection event is raised only after that commit.
        CommitLayoutChangeAndRefreshPageInPlace(resolvedHistoryDescription)
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(primaryObjectId, primaryObjectType))
        Return True
    End Function

    ''' <summary>
    ''' Deserializes one clipboard payload into a new layout object with a fresh id, name and z-order.
    ''' </summary>
    Private Function TryInsertRuntimeDesignerClipboardPayload(layout As OMRTemplateLayoutDefinition, payload As RuntimeDesignerClipboardPayload, deltaXmm As Double, deltaYmm As Double, ByRef newObjectId As String, ByRef newObjectType As String) As Boolean
        ' Both outputs are cleared first, so every early return reports empty values.
        newObjectId = String.Empty
        newObjectType = String.Empty
        ' A blank kind or blank JSON rejects the payload before any deserialization.
        If layout Is Nothing OrElse payload Is Nothing OrElse String.IsNullOrWhiteSpace(payload.ObjectKind) OrElse String.IsNullOrWhiteSpace(payload.ObjectJson) Then
            Return False
        End If

        Try
            ' Kind keys are compact ("MachineCode"), while newObjectType gets display names with
            ' spaces ("Machine Code"); any kind not listed here, for example "Table", goes to Case
            ' Else and fails.
            Select Case payload.ObjectKind
                Case "Frame"
                    Dim frame As OMRFrameLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRFrameLayoutItem)(payload.ObjectJson)
                    ' Deserialize returns Nothing for the JSON literal null, which counts as a
                    ' failed insert.
                    If frame Is Nothing Then
                        Return False
                    End If
                    ' A frame is refused whenever OMRPAGE_HasFrameOrBorder reports true for the
                    ' target layout, and that failure rolls back the whole batch.
                    If OMRPAGE_HasFrameOrBorder(layout) Then
                        Return False
                    End If
                    If layout.Frames Is Nothing Then
                        layout.Frames = New List(Of OMRFrameLayoutItem)()
                    End If
                    ' A new 32-character hex id ("N" format, no hyphens) keeps the copy apart from
                    ' its source; name and z-index are regenerated, and every other deserialized
                    ' property stays as copied.
                    frame.Id = Guid.NewGuid().ToString("N")
                    frame.Name = CreateNextPersistentFrameName(layout)
                    frame.ZIndex = GetNextPersistentObjectZIndex(layout)
                    ' Only position moves by the delta; size is untouched.
                    frame.LeftMm += deltaXmm
                    frame.TopMm += deltaYmm
                    layout.Frames.Add(frame)
                    newObjectId = frame.Id
                    newObjectType = "Frame"

                Case "Shape"
                    Dim shape As OMRShapeLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRShapeLayoutItem)(payload.ObjectJson)
                    If shape Is Nothing Then
                        Return False
                    End If
                    If layout.Shapes Is Nothing Then
                        layout.Shapes = New List(Of OMRShapeLayoutItem)()
                    End If
                    shape.Id = Guid.NewGuid().ToString("N")
                    shape.Name = CreateNextPersistentShapeName(layout)
                    shape.ZIndex = GetNextPersistentObjectZIndex(layout)
                    shape.LeftMm += deltaXmm
                    shape.TopMm += deltaYmm
                    layout.Shapes.Add(shape)
                    newObjectId = shape.Id
                    newObjectType = "Shape"

                Case "MachineCode"
                    Dim machineCode As OMRMachineCodeLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRMachineCodeLayoutItem)(payload.ObjectJson)
                    If machineCode Is Nothing Then
                        Return False
                    End If
                    If layout.MachineCodes Is Nothing Then
                        layout.MachineCodes = New List(Of OMRMachineCodeLayoutItem)()
                    End If
                    machineCode.Id = Guid.NewGuid().ToString("N")
                    machineCode.Name = CreateNextPersistentMachineCodeName(layout)
                    machineCode.ZIndex = GetNextPersistentObjectZIndex(layout)
                    machineCode.LeftMm += deltaXmm
                    machineCode.TopMm += deltaYmm
                    layout.MachineCodes.Add(machineCode)
                    newObjectId = machineCode.Id
                    newObjectType = "Machine Code"

                Case "Image"
                    Dim image As OMRImageLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRImageLayoutItem)(payload.ObjectJson)
                    If image Is Nothing Then
                        Return False
                    End If
                    If layout.Images Is Nothing Then
                        layout.Images = New List(Of OMRImageLayoutItem)()
                    End If
                    ' A layout may hold only one tag picture, so pasting another fails this
                    ' insert.
                    If image.IsTagPicture Then
                        ' Exists also sees images inserted earlier in the same batch, so a batch
                        ' holding two tag pictures fails on the second.
                        If layout.Images.Exists(Function(existing As OMRImageLayoutItem) existing IsNot Nothing AndAlso existing.IsTagPicture) Then
                            Return False
                        End If
                    End If
                    image.Id = Guid.NewGuid().ToString("N")
                    image.Name = CreateNextPersistentImageName(layout)
                    image.ZIndex = GetNextPersistentObjectZIndex(layout)
                    image.LeftMm += deltaXmm
                    image.TopMm += deltaYmm
                    layout.Images.Add(image)
                    newObjectId = image.Id
                    newObjectType = "Image"

                Case "RegistrationMark"
                    Dim registrationMark As OMRRegistrationMarkLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRRegistrationMarkLayoutItem)(payload.ObjectJson)
                    If registrationMark Is Nothing Then
                        Return False
                    End If
                    If layout.RegistrationMarks Is Nothing Then
                        layout.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
                    End If
                    registrationMark.Id = Guid.NewGuid().ToString("N")
                    registrationMark.Name = CreateNextPersistentRegistrationMarkName(layout)
                    registrationMark.ZIndex = GetNextPersistentObjectZIndex(layout)
                    registrationMark.LeftMm += deltaXmm
                    registrationMark.TopMm += deltaYmm
                    layout.RegistrationMarks.Add(registrationMark)
                    newObjectId = registrationMark.Id
                    newObjectType = "Registration Mark"

                Case "BubbleGrid"
                    Dim bubbleGrid As OMRBubbleGridLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRBubbleGridLayoutItem)(payload.ObjectJson)
                    If bubbleGrid Is Nothing Then
                        Return False
                    End If
                    If layout.BubbleGrids Is Nothing Then
                        layout.BubbleGrids = New List(Of OMRBubbleGridLayoutItem)()
                    End If
                    bubbleGrid.Id = Guid.NewGuid().ToString("N")
                    bubbleGrid.Name = CreateNextPersistentBubbleGridName(layout)
                    bubbleGrid.ZIndex = GetNextPersistentObjectZIndex(layout)
                    bubbleGrid.LeftMm += deltaXmm
                    bubbleGrid.TopMm += deltaYmm
                    layout.BubbleGrids.Add(bubbleGrid)
                    newObjectId = bubbleGrid.Id
                    newObjectType = "Bubble Grid"

                Case "Text"
                    Dim textObject As OMRTextLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRTextLayoutItem)(payload.ObjectJson)
                    If textObject Is Nothing Then
                        Return False
                    End If
                    If layout.Texts Is Nothing Then
                        layout.Texts = New List(Of OMRTextLayoutItem)()
                    End If
                    textObject.Id = Guid.NewGuid().ToString("N")
                    textObject.Name = CreateNextPersistentTextName(layout)
                    textObject.ZIndex = GetNextPersistentObjectZIndex(layout)
                    textObject.LeftMm += deltaXmm
                    textObject.TopMm += deltaYmm
                    layout.Texts.Add(textObject)
                    newObjectId = textObject.Id
                    newObjectType = "Text"

                Case "Line"
                    Dim line As OMRLineLayoutItem = System.Text.Json.JsonSerializer.Deserialize(Of OMRLineLayoutItem)(payload.ObjectJson)
                    If line Is Nothing Then
                        Return False
                    End If
                    If layout.Lines Is Nothing Then
                        layout.Lines = New List(Of OMRLineLayoutItem)()
                    End If
                    line.Id = Guid.NewGuid().ToString("N")
                    line.Name = CreateNextPersistentLineName(layout)
                    line.ZIndex = GetNextPersistentObjectZIndex(layout)
                    ' Lines have no Left/Top, so both endpoints shift by the same delta, which
                    ' keeps length and angle unchanged.
                    line.StartXmm += deltaXmm
                    line.StartYmm += deltaYmm
                    line.EndXmm += deltaXmm
                    line.EndYmm += deltaYmm
                    layout.Lines.Add(line)
                    newObjectId = line.Id
                    newObjectType = "Line"

                Case Else
                    Return False
            End Select
        Catch ex As System.Text.Json.JsonException
            ' Only JSON errors are turned into False here; other exceptions propagate to the
            ' caller.
            Return False
        End Try

        ' True only when one of the cases assigned an id.
        Return Not String.IsNullOrWhiteSpace(newObjectId)
    End Function

    Private Shared Function RuntimeDesignerObjectIdsMatch(candidateId As String, requestedId As String) As Boolean
        ' A blank candidate never matches, not even a blank request; otherwise the comparison
        ' ignores case, like the other id lookups here.
        Return Not String.IsNullOrWhiteSpace(candidateId) AndAlso String.Equals(candidateId, requestedId, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the next cascading paste offset, cycling through six steps of 3 mm.
    ''' </summary>
    Private Shared Function GetNextRuntimeDesignerPasteOffsetMm() As Double
        ' The counter is Shared and is reset only by the at-point paste; sequences 1 to 6 give
        ' steps 1 to 6, and the 7th gives (7 - 1) Mod 6 + 1 = 1 again.
        _runtimeDesignerClipboardPasteSequence += 1
        Dim cycleStep As Integer = (_runtimeDesignerClipboardPasteSequence - 1) Mod 6 + 1
        ' The offset is RuntimeDesignerPasteOffsetMm multiplied by the step, applied equally to X
        ' and Y by the caller.
        Return RuntimeDesignerPasteOffsetMm * cycleStep
    End Function

    ''' <summary>
    ''' Removes the currently selected WebView runtime object from the canvas and active pool.
    ''' </summary>
    Public Function DeleteSelectedRuntimeDesignerObject() As Boolean
        ' An empty description lets the delete build its own "Delete ..." label.
        Return DeleteRuntimeDesignerObjectById(_selectedRuntimeDesignerObjectId, "")
    End Function

    ''' <summary>
    ''' Removes an object from whichever persistent layout collection owns the requested object id.
    ''' </summary>
    Public Function DeleteRuntimeDesignerObjectById(objectId As String, Optional historyDescription As String = "") As Boolean
        ' A null or whitespace id trims to empty and returns False before any license check or
        ' layout search.
        Dim resolvedObjectId As String = If(objectId, String.Empty).Trim()
        If resolvedObjectId.Length = 0 OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return False
        End If

        ' Observe records the attempt first; TryBlockOperation then decides, and when it blocks, a
        ' notice is shown against this control and nothing is removed.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "Canvas.DeleteObject")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "Canvas.DeleteObject") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return False
        End If

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
        ' The type name is read before removal, while the object is still in the layout, so the
        ' history label can name it.
        Dim deletedObjectTypeName As String = GetRuntimeDesignerObjectTypeName(resolvedObjectId)
        Dim removed As Boolean = False

        ' Collections are searched in a fixed order: Frames, Shapes, Tables, MachineCodes, Images,
        ' RegistrationMarks, BubbleGrids, Texts, Lines. The removed flag stops the search at the
        ' first hit, so only one object goes even if an id repeats. Each loop runs from last to
        ' first, so within a list the last matching entry is the one removed.
        If layout.Frames IsNot Nothing Then
            For index As Integer = layout.Frames.Count - 1 To 0 Step -1
                Dim frame = layout.Frames(index)
                If frame IsNot Nothing AndAlso String.Equals(frame.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.Frames.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        If Not removed AndAlso layout.Shapes IsNot Nothing Then
            For index As Integer = layout.Shapes.Count - 1 To 0 Step -1
                Dim shape = layout.Shapes(index)
                If shape IsNot Nothing AndAlso String.Equals(shape.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.Shapes.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        ' Tables are searched here as well, so table ids can be deleted through this method.
        If Not removed AndAlso layout.Tables IsNot Nothing Then
            For index As Integer = layout.Tables.Count - 1 To 0 Step -1
                Dim table = layout.Tables(index)
                If table IsNot Nothing AndAlso String.Equals(table.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.Tables.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        If Not removed AndAlso layout.MachineCodes IsNot Nothing Then
            For index As Integer = layout.MachineCodes.Count - 1 To 0 Step -1
                Dim machineCode = layout.MachineCodes(index)
                If machineCode IsNot Nothing AndAlso String.Equals(machineCode.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.MachineCodes.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        If Not removed AndAlso layout.Images IsNot Nothing Then
            For index As Integer = layout.Images.Count - 1 To 0 Step -1
                Dim image = layout.Images(index)
                If image IsNot Nothing AndAlso String.Equals(image.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.Images.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        If Not removed AndAlso layout.RegistrationMarks IsNot Nothing Then
            For index As Integer = layout.RegistrationMarks.Count - 1 To 0 Step -1
                Dim registrationMark = layout.RegistrationMarks(index)
                If registrationMark IsNot Nothing AndAlso String.Equals(registrationMark.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.RegistrationMarks.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        If Not removed AndAlso layout.BubbleGrids IsNot Nothing Then
            For index As Integer = layout.BubbleGrids.Count - 1 To 0 Step -1
                Dim bubbleGrid = layout.BubbleGrids(index)
                If bubbleGrid IsNot Nothing AndAlso String.Equals(bubbleGrid.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.BubbleGrids.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        If Not removed AndAlso layout.Texts IsNot Nothing Then
            For index As Integer = layout.Texts.Count - 1 To 0 Step -1
                Dim textObject = layout.Texts(index)
                If textObject IsNot Nothing AndAlso String.Equals(textObject.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.Texts.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        If Not removed AndAlso layout.Lines IsNot Nothing Then
            For index As Integer = layout.Lines.Count - 1 To 0 Step -1
                Dim line = layout.Lines(index)
                If line IsNot Nothing AndAlso String.Equals(line.Id, resolvedObjectId, StringComparison.OrdinalIgnoreCase) Then
                    layout.Lines.RemoveAt(index)
                    removed = True
                    Exit For
                End If
            Next
        End If

        ' An unknown id changes nothing: no selection change, no script call, no history entry.
        If Not removed Then
            Return False
        End If

        ' The local selection is cleared, and the WebView selection is cleared too when the page
        ' script defines that function; the existence check avoids a script error when it does
        ' not.
        _selectedRuntimeDesignerObjectId = String.Empty
        ExecuteScriptSafely("if(window.clearOmrRuntimeDesignerObjectSelection){window.clearOmrRuntimeDesignerObjectSelection();}")

        ' The default label is "Delete " plus the type name, e.g. "Delete Shape", or "Delete
        ' object" when no name was found; a supplied description is trimmed and used as given.
        CommitLayoutChangeAndRefreshPageInPlace(If(String.IsNullOrWhiteSpace(historyDescription), "Delete " & If(String.IsNullOrWhiteSpace(deletedObjectTypeName), "object", deletedObjectTypeName), historyDescription.Trim()))
        Return True
    End Function


End Class
