' Hosts the OMR page designer control and keeps its undo/redo history and its page-inheritance
' copies. Undo and Redo move history entries between two stacks and restore a serialized layout
' and selection through ApplyUndoRedoLayoutSnapshot. When inheritance is on,
' SynchronizePageInheritanceBeforeHistoryCommit runs before a history commit: it mirrors each
' object above the 148.5 mm line into a copy shifted 148.5 mm down, with a derived id. A
' per-source JSON baseline and a set of linked source ids decide which copies are written. Turning
' inheritance on or off, or resetting history, clears both. Object properties are read and written
' by reflection, so any layout object type with matching property names takes part.
Option Explicit On
Option Strict Off

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    Private _viewportFocusAnchorValid As Boolean = False
    Private _viewportFocusWheelBusy As Boolean = False
    Private _viewportFocusMessageHooked As Boolean = False
    Private _viewportFocusNavigationHooked As Boolean = False

    ''' <summary>
    ''' The page surface is created before ResetUndoRedoHistory because the reset reads
    ''' _pageSurface.CurrentLayout for the first committed snapshot. Inside the Visual Studio
    ''' designer the constructor returns after showing a placeholder, so the Disposed handler is
    ''' never attached there.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _pageSurface = New OMRPageSurface()
        _pageSurface.AttachHost(Me)
        ResetUndoRedoHistory()
        ConfigurePageViewport()
        If IsRunningInsideVisualStudioDesigner() Then
            ShowDesignTimePlaceholder()
            Return
        End If
        AddHandler Me.Disposed, AddressOf UserControlOMRPageDesigner_Disposed
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PageSurface As OMRPageSurface
        Get
            Return _pageSurface
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SelectedRuntimeDesignerObjectId As String
        Get
            Return _selectedRuntimeDesignerObjectId
        End Get
    End Property

    ''' <summary>
    ''' Returns the primary id first, then every multi-selected id. Ids are trimmed, blanks are
    ''' dropped and duplicates are removed case-insensitively. Example: primary " A ",
    ''' multi-selection {"a", "B", ""} gives {"A", "B"}. The primary falls back to
    ''' _selectedRuntimeDesignerObjectId when no multi-selection primary is set.
    ''' </summary>
    <Browsable(False)>
    Public Function GetRuntimeDesignerSelectionSnapshot() As String()
        Dim selectionIds As New List(Of String)()
        Dim primaryId As String = If(_runtimeDesignerMultiSelectionPrimaryObjectId, String.Empty).Trim()
        If primaryId.Length = 0 Then
            primaryId = If(_selectedRuntimeDesignerObjectId, String.Empty).Trim()
        End If
        If primaryId.Length > 0 Then
            selectionIds.Add(primaryId)
        End If
        For Each objectId As String In _runtimeDesignerMultiSelectedObjectIds
            Dim normalizedId As String = If(objectId, String.Empty).Trim()
            If normalizedId.Length = 0 Then
                Continue For
            End If
            Dim alreadyListed As Boolean = False
            For Each existingId As String In selectionIds
                If String.Equals(existingId, normalizedId, StringComparison.OrdinalIgnoreCase) Then
                    alreadyListed = True
                    Exit For
                End If
            Next
            If Not alreadyListed Then
                selectionIds.Add(normalizedId)
            End If
        Next
        Return selectionIds.ToArray()
    End Function

    <Browsable(False)>
    Public Property RuntimeResizeToolEnabled As Boolean
        Get
            Return _runtimeResizeToolEnabled
        End Get
        Set(value As Boolean)
            ' The state is pushed to the document even when the value is unchanged, so setting the
            ' same value re-syncs the document.
            If _runtimeResizeToolEnabled = value Then
                ApplyRuntimeResizeToolStateToDocument()
                Return
            End If
            _runtimeResizeToolEnabled = value
            ApplyRuntimeResizeToolStateToDocument()
        End Set
    End Property

    <Browsable(False)>
    Public Property RuntimeMoveToolEnabled As Boolean
        Get
            Return _runtimeMoveToolEnabled
        End Get
        Set(value As Boolean)
            ' As with the resize tool, an unchanged value still re-applies the move-tool state to
            ' the document.
            If _runtimeMoveToolEnabled = value Then
                ApplyRuntimeMoveToolStateToDocument()
                Return
            End If
            _runtimeMoveToolEnabled = value
            ApplyRuntimeMoveToolStateToDocument()
        End Set
    End Property

    ''' <summary>
    ''' Null arguments are stored as empty strings before the cursor resources are pushed to the
    ''' document.
    ''' </summary>
    Public Sub ConfigureRuntimeMoveCursorDataUris(freeDataUri As String, horizontalDataUri As String, verticalDataUri As String)
        _runtimeMoveCursorFreeDataUri = If(freeDataUri, String.Empty)
        _runtimeMoveCursorHorizontalDataUri = If(horizontalDataUri, String.Empty)
        _runtimeMoveCursorVerticalDataUri = If(verticalDataUri, String.Empty)
        ApplyRuntimeMoveCursorResourcesToDocument()
    End Sub

    Public Sub ConfigureRuntimeSelectCursorDataUri(cursorDataUri As String)
        _runtimeSelectCursorDataUri = If(cursorDataUri, String.Empty)
        ApplyRuntimeSelectCursorResourceToDocument()
    End Sub

    Public Sub ConfigureRuntimeMultiSelectCursorDataUri(cursorDataUri As String)
        _runtimeMultiSelectCursorDataUri = If(cursorDataUri, String.Empty)
        ApplyRuntimeMultiSelectCursorResourceToDocument()
    End Sub

    <Browsable(False)>
    Public ReadOnly Property IsWebViewReady As Boolean
        Get
            ' Ready only when the ready flag is set and the WebView2 core has been created, so the
            ' flag alone is not enough.
            Return _isWebViewReady AndAlso _webView IsNot Nothing AndAlso _webView.CoreWebView2 IsNot Nothing
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoHistory.Count > 0
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoHistory.Count > 0
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IsPageInheritanceEnabled As Boolean
        Get
            Return _isPageInheritanceEnabled
        End Get
    End Property

    ''' <summary>
    ''' Any real toggle discards the baseline and the linked-source set. When enabling, the current
    ''' state becomes the baseline, so existing page-one objects are not copied unless a copy
    ''' already exists or they change later.
    ''' </summary>
    Public Sub SetPageInheritanceEnabled(isEnabled As Boolean)
        If _isPageInheritanceEnabled = isEnabled Then
            Return
        End If
        _isPageInheritanceEnabled = isEnabled
        _pageInheritanceBaselineBySourceId.Clear()
        _pageInheritanceLinkedSourceIds.Clear()
        If _isPageInheritanceEnabled Then
            CaptureCurrentUpperPageInheritanceBaseline()
        End If
        RaiseEvent PageInheritanceStateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns descriptions newest first, because the stack's top is the end of the list.
    ''' </summary>
    Public Function GetUndoHistoryDescriptions() As IReadOnlyList(Of String)
        Dim descriptions As New List(Of String)(_undoHistory.Count)
        For index As Integer = _undoHistory.Count - 1 To 0 Step -1
            descriptions.Add(_undoHistory(index).Description)
        Next
        Return descriptions.AsReadOnly()
    End Function

    Public Function GetRedoHistoryDescriptions() As IReadOnlyList(Of String)
        Dim descriptions As New List(Of String)(_redoHistory.Count)
        For index As Integer = _redoHistory.Count - 1 To 0 Step -1
            descriptions.Add(_redoHistory(index).Description)
        Next
        Return descriptions.AsReadOnly()
    End Function

    ''' <summary>
    ''' Turns inheritance off as well as clearing both stacks, because a baseline cannot outlive the
    ''' history it was compared against. The current layout and selection become the last committed
    ''' state. PageInheritanceStateChanged is raised only if inheritance was actually on.
    ''' </summary>
    Public Sub ResetUndoRedoHistory()
        Dim wasInheritanceEnabled As Boolean = _isPageInheritanceEnabled
        _isPageInheritanceEnabled = False
        _pageInheritanceBaselineBySourceId.Clear()
        _pageInheritanceLinkedSourceIds.Clear()
        _undoHistory.Clear()
        _redoHistory.Clear()
        _lastCommittedLayoutJson = SerializeCurrentLayoutForHistory()
        _lastCommittedSelectedObjectId = If(_selectedRuntimeDesignerObjectId, String.Empty)
        If _pageSurface Is Nothing Then
            _historyLayoutInstance = Nothing
        Else
            _historyLayoutInstance = _pageSurface.CurrentLayout
        End If
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
        If wasInheritanceEnabled Then
            RaiseEvent PageInheritanceStateChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Applies the Before snapshot of the oldest entry being undone, then moves the entries one by
    ''' one to the redo stack. Example: five undo entries and Undo(2) give targetIndex 3, restore
    ''' entry 3's Before state and push entry 4 then entry 3, so entry 3 is the next redo. If the
    ''' snapshot cannot be applied, both stacks stay unchanged.
    ''' </summary>
    Public Function Undo(Optional stepCount As Integer = 1) As Boolean
        If stepCount <= 0 OrElse _undoHistory.Count = 0 Then
            Return False
        End If
        Dim stepsToApply As Integer = Math.Min(stepCount, _undoHistory.Count)
        Dim targetIndex As Integer = _undoHistory.Count - stepsToApply
        Dim targetEntry As OMRDesignerHistoryEntry = _undoHistory(targetIndex)
        If Not ApplyUndoRedoLayoutSnapshot(targetEntry.BeforeLayoutJson, targetEntry.BeforeSelectedObjectId) Then
            Return False
        End If
        For stepIndex As Integer = 1 To stepsToApply
            Dim lastIndex As Integer = _undoHistory.Count - 1
            Dim movedEntry As OMRDesignerHistoryEntry = _undoHistory(lastIndex)
            _undoHistory.RemoveAt(lastIndex)
            _redoHistory.Add(movedEntry)
        Next
        _lastCommittedLayoutJson = targetEntry.BeforeLayoutJson
        _lastCommittedSelectedObjectId = targetEntry.BeforeSelectedObjectId
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Mirrors Undo. With redo [..., e4, e3], Redo(2) targets e4, applies its After state and moves
    ''' e3 then e4 back onto the undo stack, restoring the original order.
    ''' </summary>
    Public Function Redo(Optional stepCount As Integer = 1) As Boolean
        If stepCount <= 0 OrElse _redoHistory.Count = 0 Then
            Return False
        End If
        Dim stepsToApply As Integer = Math.Min(stepCount, _redoHistory.Count)
        Dim targetIndex As Integer = _redoHistory.Count - stepsToApply
        Dim targetEntry As OMRDesignerHistoryEntry = _redoHistory(targetIndex)
        If Not ApplyUndoRedoLayoutSnapshot(targetEntry.AfterLayoutJson, targetEntry.AfterSelectedObjectId) Then
            Return False
        End If
        For stepIndex As Integer = 1 To stepsToApply
            Dim lastIndex As Integer = _redoHistory.Count - 1
            Dim movedEntry As OMRDesignerHistoryEntry = _redoHistory(lastIndex)
            _redoHistory.RemoveAt(lastIndex)
            _undoHistory.Add(movedEntry)
        Next
        _lastCommittedLayoutJson = targetEntry.AfterLayoutJson
        _lastCommittedSelectedObjectId = targetEntry.AfterSelectedObjectId
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Records the JSON of every page-one object as its baseline. A source counts as linked only if
    ''' its derived page-two id already exists in the layout.
    ''' </summary>
    Private Sub CaptureCurrentUpperPageInheritanceBaseline()
        _pageInheritanceBaselineBySourceId.Clear()
        _pageInheritanceLinkedSourceIds.Clear()
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return
        End If
        For Each objectCollection As IList In GetPageInheritanceObjectCollections(_pageSurface.CurrentLayout)
            For Each objectModel As Object In objectCollection
                If objectModel IsNot Nothing AndAlso IsPageOneInheritanceSource(objectModel) Then
                    Dim sourceId As String = GetPersistentObjectStringProperty(objectModel, "Id")
                    If sourceId.Length <> 0 Then
                        Dim sourceJson As String = SerializePersistentObjectForPageInheritance(objectModel)
                        If sourceJson.Length > 0 Then
                            _pageInheritanceBaselineBySourceId(sourceId) = sourceJson
                        End If
                    End If
                End If
            Next
        Next
        For Each sourceId As String In _pageInheritanceBaselineBySourceId.Keys
            If FindPersistentRuntimeDesignerObjectById(CreatePageTwoInheritanceObjectId(sourceId)) IsNot Nothing Then
                _pageInheritanceLinkedSourceIds.Add(sourceId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Skipped while a snapshot is being applied or a sync is already running, so restoring history
    ''' or writing copies does not re-enter this method.
    ''' </summary>
    Private Sub SynchronizePageInheritanceBeforeHistoryCommit()
        If Not (_isPageInheritanceEnabled AndAlso Not _isApplyingUndoRedoSnapshot AndAlso Not _isSynchronizingPageInheritance AndAlso _pageSurface IsNot Nothing AndAlso _pageSurface.CurrentLayout IsNot Nothing) Then
            Return
        End If
        _isSynchronizingPageInheritance = True
        Try
            Dim currentSourceIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim objectCollections As List(Of IList) = GetPageInheritanceObjectCollections(_pageSurface.CurrentLayout)
            For Each objectCollection As IList In objectCollections
                ' Sources are gathered into a separate list first, because copies are added to
                ' objectCollection inside the loop and changing a collection while enumerating it
                ' would throw.
                Dim pageOneSources As New List(Of Object)()
                For Each objectModel As Object In objectCollection
                    If objectModel IsNot Nothing AndAlso IsPageOneInheritanceSource(objectModel) Then
                        pageOneSources.Add(objectModel)
                    End If
                Next
                For Each sourceObject As Object In pageOneSources
                    Dim sourceId As String = GetPersistentObjectStringProperty(sourceObject, "Id")
                    If sourceId.Length = 0 Then
                        Continue For
                    End If
                    ' The id is recorded as current before the JSON check, so a source whose
                    ' serialization is empty keeps its baseline and copy rather than being treated
                    ' as removed.
                    currentSourceIds.Add(sourceId)
                    Dim sourceJson As String = SerializePersistentObjectForPageInheritance(sourceObject)
                    If sourceJson.Length = 0 Then
                        Continue For
                    End If
                    Dim targetId As String = CreatePageTwoInheritanceObjectId(sourceId)
                    Dim existingIndex As Integer = FindPersistentObjectIndexById(objectCollection, targetId)
                    Dim baselineJson As String = String.Empty
                    ' The source counts as changed when it has no baseline yet or its JSON differs
                    ' ordinally from the baseline.
                    Dim hasChanged As Boolean = Not _pageInheritanceBaselineBySourceId.TryGetValue(sourceId, baselineJson) OrElse Not String.Equals(sourceJson, baselineJson, StringComparison.Ordinal)
                    If existingIndex >= 0 Then
                        _pageInheritanceLinkedSourceIds.Add(sourceId)
                    End If
                    ' A copy is rewritten when one exists, when the source was linked before, or
                    ' when the source changed. Once a source is linked, a deleted copy is
                    ' recreated at the next commit. An existing copy is replaced in place so its
                    ' position in the collection is kept.
                    If existingIndex >= 0 OrElse _pageInheritanceLinkedSourceIds.Contains(sourceId) OrElse hasChanged Then
                        Dim pageTwoObject As Object = CreatePageTwoInheritanceObject(sourceObject, sourceJson, targetId)
                        If pageTwoObject IsNot Nothing Then
                            If existingIndex >= 0 Then
                                objectCollection(existingIndex) = pageTwoObject
                            Else
                                objectCollection.Add(pageTwoObject)
                            End If
                            _pageInheritanceLinkedSourceIds.Add(sourceId)
                        End If
                    End If
                    ' The baseline is refreshed on every pass, so the next commit compares against
                    ' this commit's state.
                    _pageInheritanceBaselineBySourceId(sourceId) = sourceJson
                Next
            Next
            ' Removed ids are collected before deleting, because the dictionary cannot be changed
            ' while its Keys are enumerated. Copies whose source is gone are removed from every
            ' collection.
            Dim removedSourceIds As New List(Of String)()
            For Each baselineSourceId As String In _pageInheritanceBaselineBySourceId.Keys
                If Not currentSourceIds.Contains(baselineSourceId) Then
                    removedSourceIds.Add(baselineSourceId)
                End If
            Next
            For Each removedSourceId As String In removedSourceIds
                RemovePersistentObjectByIdFromCollections(objectCollections, CreatePageTwoInheritanceObjectId(removedSourceId))
                _pageInheritanceBaselineBySourceId.Remove(removedSourceId)
                _pageInheritanceLinkedSourceIds.Remove(removedSourceId)
            Next
        Catch ex As InvalidOperationException
        Catch ex As JsonException
        Finally
            ' Exceptions of either caught type end the pass without rethrowing. The flag is still
            ' cleared here so later commits can synchronize.
            _isSynchronizingPageInheritance = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the layout's live collections, not copies, so callers that add or replace items
    ''' change the layout itself. Null collections are skipped, and an empty list is returned for a
    ''' null layout.
    ''' </summary>
    Private Shared Function GetPageInheritanceObjectCollections(layout As OMRTemplateLayoutDefinition) As List(Of IList)
        Dim collections As New List(Of IList)()
        If layout Is Nothing Then
            Return collections
        End If
        If layout.Frames IsNot Nothing Then
            collections.Add(layout.Frames)
        End If
        If layout.Shapes IsNot Nothing Then
            collections.Add(layout.Shapes)
        End If
        If layout.Tables IsNot Nothing Then
            collections.Add(layout.Tables)
        End If
        If layout.MachineCodes IsNot Nothing Then
            collections.Add(layout.MachineCodes)
        End If
        If layout.Images IsNot Nothing Then
            collections.Add(layout.Images)
        End If
        If layout.RegistrationMarks IsNot Nothing Then
            collections.Add(layout.RegistrationMarks)
        End If
        If layout.BubbleGrids IsNot Nothing Then
            collections.Add(layout.BubbleGrids)
        End If
        If layout.Texts IsNot Nothing Then
            collections.Add(layout.Texts)
        End If
        If layout.Lines IsNot Nothing Then
            collections.Add(layout.Lines)
        End If
        Return collections
    End Function

    ''' <summary>
    ''' TopMm takes precedence; objects without it, such as lines, use the midpoint of StartYmm and
    ''' EndYmm. Example: 140 and 160 give a midpoint of 150, so the object is not a source. Objects
    ''' with neither form are never sources. Copies of sources with a non-negative top land at or
    ''' below 148.5 and are not picked up again.
    ''' </summary>
    Private Shared Function IsPageOneInheritanceSource(objectModel As Object) As Boolean
        Dim topMm As Double = 0
        If TryGetPersistentObjectDoubleProperty(objectModel, "TopMm", topMm) Then
            Return topMm < 148.5
        End If
        Dim startYmm As Double = 0
        Dim endYmm As Double = 0
        If TryGetPersistentObjectDoubleProperty(objectModel, "StartYmm", startYmm) AndAlso TryGetPersistentObjectDoubleProperty(objectModel, "EndYmm", endYmm) Then
            Return (startYmm + endYmm) / 2 < 148.5
        End If
        Return False
    End Function

    ''' <summary>
    ''' Makes a deep copy by round-tripping the source JSON into the source's runtime type. The copy
    ''' gets the target id and a " (Page 2)" name suffix, but only when the source has a name, and
    ''' is shifted down 148.5 mm. Example: TopMm 20 becomes 168.5.
    ''' </summary>
    Private Shared Function CreatePageTwoInheritanceObject(sourceObject As Object, sourceJson As String, targetId As String) As Object
        If sourceObject Is Nothing OrElse String.IsNullOrWhiteSpace(sourceJson) OrElse String.IsNullOrWhiteSpace(targetId) Then
            Return Nothing
        End If
        Dim pageTwoObject As Object = JsonSerializer.Deserialize(sourceJson, sourceObject.GetType())
        If pageTwoObject Is Nothing Then
            Return Nothing
        End If
        SetPersistentObjectProperty(pageTwoObject, "Id", targetId)
        Dim sourceName As String = GetPersistentObjectStringProperty(sourceObject, "Name")
        If sourceName.Length > 0 Then
            SetPersistentObjectProperty(pageTwoObject, "Name", sourceName & " (Page 2)")
        End If
        OffsetPersistentObjectVerticalGeometry(pageTwoObject, 148.5)
        Return pageTwoObject
    End Function

    Private Shared Function CreatePageTwoInheritanceObjectId(sourceId As String) As String
        ' Hashes the UTF-8 source id plus the class salt with SHA-256 and keeps the first 32
        ' lowercase hex characters, which are 16 bytes. The same source id always yields the same
        ' copy id, so a copy can be found again after reload. A null id is hashed as empty.
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(If(sourceId, String.Empty) & PageInheritanceIdentitySalt))).Replace("-", String.Empty).Substring(0, 32).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Only TopMm is shifted when it exists; otherwise each of StartYmm and EndYmm is shifted if
    ''' present.
    ''' </summary>
    Private Shared Sub OffsetPersistentObjectVerticalGeometry(objectModel As Object, verticalOffsetMm As Double)
        Dim topMm As Double = 0
        If TryGetPersistentObjectDoubleProperty(objectModel, "TopMm", topMm) Then
            SetPersistentObjectProperty(objectModel, "TopMm", topMm + verticalOffsetMm)
            Return
        End If
        Dim startYmm As Double = 0
        Dim endYmm As Double = 0
        If TryGetPersistentObjectDoubleProperty(objectModel, "StartYmm", startYmm) Then
            SetPersistentObjectProperty(objectModel, "StartYmm", startYmm + verticalOffsetMm)
        End If
        If TryGetPersistentObjectDoubleProperty(objectModel, "EndYmm", endYmm) Then
            SetPersistentObjectProperty(objectModel, "EndYmm", endYmm + verticalOffsetMm)
        End If
    End Sub

    Private Shared Function SerializePersistentObjectForPageInheritance(objectModel As Object) As String
        If objectModel Is Nothing Then
            Return String.Empty
        End If
        Return JsonSerializer.Serialize(objectModel, objectModel.GetType())
    End Function

    ''' <summary>
    ''' Reads a public instance property by name and converts it with the invariant culture, then
    ''' trims it. A missing or unreadable property, or a null value, yields an empty string, so
    ''' callers test Length instead of Nothing.
    ''' </summary>
    Private Shared Function GetPersistentObjectStringProperty(objectModel As Object, propertyName As String) As String
        If objectModel Is Nothing Then
            Return String.Empty
        End If
        Dim targetProperty As PropertyInfo = objectModel.GetType().GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public)
        If targetProperty Is Nothing OrElse Not targetProperty.CanRead Then
            Return String.Empty
        End If
        Return If(Convert.ToString(targetProperty.GetValue(objectModel), CultureInfo.InvariantCulture), String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Returns False, with the value left at 0, when the object is null or the property is missing,
    ''' unreadable or null. Otherwise the value is converted to Double with the invariant culture.
    ''' </summary>
    Private Shared Function TryGetPersistentObjectDoubleProperty(objectModel As Object, propertyName As String, ByRef propertyValue As Double) As Boolean
        propertyValue = 0
        If objectModel Is Nothing Then
            Return False
        End If
        Dim targetProperty As PropertyInfo = objectModel.GetType().GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public)
        If targetProperty Is Nothing OrElse Not targetProperty.CanRead Then
            Return False
        End If
        Dim rawValue As Object = targetProperty.GetValue(objectModel)
        If rawValue Is Nothing Then
            Return False
        End If
        propertyValue = Convert.ToDouble(rawValue, CultureInfo.InvariantCulture)
        Return True
    End Function

End Class
