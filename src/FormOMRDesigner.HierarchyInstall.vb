' Adds a folder hierarchy to the designer's layers list view. Once the form is shown, it loads the
' hierarchy icons, adds a New Folder header button and hooks the list view's selection, drag, key,
' mouse and owner-draw events, plus the page surface's layout events. It keeps a snapshot of
' object ids for one layout instance. When the runtime designer commits a layout, any id not in
' that snapshot counts as newly inserted and is moved into the active insertion folder or into the
' default folder for its type. Layout changes reseed the snapshot and queue one deferred refresh
' through BeginInvoke, which rebuilds the layer rows and keeps the top visible row in place.
Imports System.Drawing.Drawing2D
Imports OMRSheetDesigner.My
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports SkiaSharp
Imports System.Security.Cryptography
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.IO.Compression
Imports ZXing
Imports System.Net.Http

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Icon file names passed to OMRLIST_LoadLayerIcon by OMRHIER_LoadHierarchyImages, one for each
    ''' cached image field below.
    ''' </summary>
    Private Const OMRHIER_PageIconFile As String = ""
    Private Const OMRHIER_FolderClosedIconFile As String = ""
    Private Const OMRHIER_FolderOpenIconFile As String = ""
    Private Const OMRHIER_FolderAddIconFile As String = ""
    Private Const OMRHIER_FolderColorIconFile As String = ""
    Private Const OMRHIER_DefaultFolderIconFile As String = ""
    Private Const OMRHIER_AnswerMapFolderIconFile As String = ""
    Private Const OMRHIER_ChevronRightIconFile As String = ""
    Private Const OMRHIER_ChevronDownIconFile As String = ""
    ''' <summary>
    ''' Base64 image data. The answer-map value is decoded only when loading the answer-map icon
    ''' file returns Nothing; the child badge is always decoded from its string.
    ''' </summary>
    Private Const OMRHIER_AnswerMapFolderIconFallbackBase64 As String = BlankPlaceholderIconBase64
    Private Const OMRHIER_ChildBadgePngBase64 As String = BlankPlaceholderIconBase64
    ''' <summary>
    ''' Cached images, each loaded once and shared by the list view drawing and the header button.
    ''' FormClosed disposes each one and sets it back to Nothing.
    ''' </summary>
    Private OMRHIER_ImagePage As Image
    Private OMRHIER_ImageFolderClosed As Image
    Private OMRHIER_ImageFolderOpen As Image
    Private OMRHIER_ImageFolderAdd As Image
    Private OMRHIER_ImageFolderColor As Image
    Private OMRHIER_ImageAnswerMapFolder As Image
    Private OMRHIER_ImageChevronRight As Image
    Private OMRHIER_ImageChevronDown As Image
    Private OMRHIER_ContextFolderId As String = String.Empty
    ''' <summary>
    ''' Layout instance whose ids OMRHIER_KnownObjectIds holds. A commit on a different instance
    ''' only reseeds the snapshot and reparents nothing.
    ''' </summary>
    Private OMRHIER_TrackedLayoutInstance As OMRTemplateLayoutDefinition
    ''' <summary>
    ''' Layout instance that OMRHIER_ActiveInsertionFolderId belongs to. The folder id is used only
    ''' while the current layout is this same instance, compared by reference.
    ''' </summary>
    Private OMRHIER_ActiveInsertionLayoutInstance As OMRTemplateLayoutDefinition
    ''' <summary>
    ''' Trimmed ids seen at the last snapshot, compared case-insensitively. A commit compares the
    ''' current ids against this set to find inserted objects.
    ''' </summary>
    Private ReadOnly OMRHIER_KnownObjectIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' True only while OMRHIER_RefreshAllLayers runs. It stops nested refreshes and makes the
    ''' LayoutChanged handler ignore layout events the refresh itself raises.
    ''' </summary>
    Private OMRHIER_RefreshAllActive As Boolean
    ''' <summary>
    ''' True from the time a refresh is queued until the queued callback runs or a direct refresh
    ''' starts, so a burst of layout changes queues only one refresh.
    ''' </summary>
    Private OMRHIER_ApplyPending As Boolean

    Friend WithEvents ButtonAIJsonGenerator As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel5 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents chkTutorialKeystrokes As System.Windows.Forms.CheckBox
    Friend WithEvents btnSaveCorrectionMapJson As System.Windows.Forms.Button

    ''' <summary>
    ''' Installation is posted with BeginInvoke so it runs after the Shown event returns. If the
    ''' handle has gone away by then, InvalidOperationException is swallowed and nothing is
    ''' installed.
    ''' </summary>
    Private Sub FormOMRDesigner_DesignHierarchy_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If IsDisposed OrElse Not IsHandleCreated Then Return
        Try
            BeginInvoke(New MethodInvoker(AddressOf OMRHIER_InstallHierarchyBridge))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Of the handlers added at install, only the commit handler is removed here. Images are
    ''' disposed ByRef, so each field ends as Nothing.
    ''' </summary>
    Private Sub FormOMRDesigner_DesignHierarchy_FormClosed(sender As Object,
                                                           e As FormClosedEventArgs) Handles Me.FormClosed
        If OMRHIER_ContextMenu IsNot Nothing Then
            OMRHIER_ContextMenu.Dispose()
            OMRHIER_ContextMenu = Nothing
        End If

        If UserControlomrPageDesigner1 IsNot Nothing Then
            RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerLayoutCommitting,
                          AddressOf OMRHIER_RuntimeDesignerLayoutCommitting
        End If

        OMRHIER_DisposeHierarchyImage(OMRHIER_ImagePage)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageFolderClosed)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageFolderOpen)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageFolderAdd)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageFolderColor)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageDefaultFolder)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageAnswerMapFolder)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageChevronRight)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageChevronDown)
        OMRHIER_DisposeHierarchyImage(OMRHIER_ImageChildBadge)
    End Sub

    ''' <summary>
    ''' The OMRHIER_Installed guard attaches the handlers at most once. If the list view or the page
    ''' surface is not ready yet, the method returns and leaves the flag unset, so a later call can
    ''' still install.
    ''' </summary>
    Private Sub OMRHIER_InstallHierarchyBridge()
        If OMRHIER_Installed OrElse
           IsDisposed OrElse
           OMRLIST_ListViewDesignerObjects Is Nothing OrElse
           OMRLIST_ListViewDesignerObjects.IsDisposed OrElse
           UserControlomrPageDesigner1 Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface Is Nothing Then
            Return
        End If

        ' Images are loaded before the header button is created because the button uses
        ' OMRHIER_ImageFolderAdd as its background image.
        OMRHIER_LoadHierarchyImages()
        OMRHIER_InstallNewFolderHeaderButton()

        OMRLIST_ListViewDesignerObjects.AllowDrop = True
        AddHandler OMRLIST_ListViewDesignerObjects.SelectedIndexChanged,
                   AddressOf OMRHIER_ListView_SelectedIndexChanged
        AddHandler OMRLIST_ListViewDesignerObjects.ItemDrag,
                   AddressOf OMRHIER_ListView_ItemDrag
        AddHandler OMRLIST_ListViewDesignerObjects.DragEnter,
                   AddressOf OMRHIER_ListView_DragEnter
        AddHandler OMRLIST_ListViewDesignerObjects.DragOver,
                   AddressOf OMRHIER_ListView_DragOver
        AddHandler OMRLIST_ListViewDesignerObjects.DragLeave,
                   AddressOf OMRHIER_ListView_DragLeave
        AddHandler OMRLIST_ListViewDesignerObjects.DragDrop,
                   AddressOf OMRHIER_ListView_DragDrop
        AddHandler OMRLIST_ListViewDesignerObjects.KeyDown,
                   AddressOf OMRHIER_ListView_KeyDown
        AddHandler OMRLIST_ListViewDesignerObjects.MouseUp,
                   AddressOf OMRHIER_ListView_MouseUp
        AddHandler OMRLIST_ListViewDesignerObjects.MouseDoubleClick,
                   AddressOf OMRHIER_ListView_MouseDoubleClick
        AddHandler OMRLIST_ListViewDesignerObjects.DrawSubItem,
                   AddressOf OMRHIER_ListView_DrawSubItem
        AddHandler OMRLIST_ListViewDesignerObjects.DrawItem,
                   AddressOf OMRHIER_ListView_DrawItem
        AddHandler UserControlomrPageDesigner1.PageSurface.LayoutChanged,
                   AddressOf OMRHIER_PageSurface_LayoutChanged
        AddHandler UserControlomrPageDesigner1.RuntimeDesignerLayoutCommitting,
                   AddressOf OMRHIER_RuntimeDesignerLayoutCommitting

        ' Seeding the known ids here means objects already in the layout are never treated as
        ' insertions at the first commit.
        OMRHIER_Installed = True
        OMRHIER_ResetKnownObjectIds(OMRHIER_GetCurrentLayout())
        OMRHIER_ApplyHierarchyRows()
    End Sub

    ''' <summary>
    ''' Adds a New Folder button beside the lock-all and hide-all buttons of the layers header.
    ''' </summary>
    Private Sub OMRHIER_InstallNewFolderHeaderButton()
        ' The header panel is found as the parent of the lock-all button. Checking for the button
        ' by name makes repeat calls add nothing.
        Dim headerActions As TableLayoutPanel = TryCast(OMRLIST_ButtonLockAll?.Parent, TableLayoutPanel)
        If headerActions Is Nothing OrElse headerActions.Controls.ContainsKey("ButtonLayersNewFolder") Then Return

        Dim newFolderButton As New Button With {
            .Name = "ButtonLayersNewFolder",
            .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = OMRLIST_ColorSectionHeader,
            .BackgroundImage = OMRHIER_ImageFolderAdd,
            .BackgroundImageLayout = ImageLayout.Zoom,
            .Margin = New Padding(2),
            .TabStop = False,
            .Cursor = Cursors.Hand
        }
        newFolderButton.FlatAppearance.BorderSize = 0
        ' Adds one 25-pixel absolute column and widens the panel by the same 25 so the existing
        ' columns keep their widths. For example, ColumnCount goes from 2 to 3 and the button goes
        ' into column index 2, row 0.
        headerActions.ColumnCount += 1
        headerActions.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 25.0!))
        headerActions.Width += 25
        headerActions.Controls.Add(newFolderButton, headerActions.ColumnCount - 1, 0)
        AddHandler newFolderButton.Click, AddressOf OMRHIER_NewFolderHeaderButton_Click
        OMRLIST_LayersHeaderToolTip?.SetToolTip(newFolderButton, "New Folder (Ctrl+Shift+N)")
    End Sub

    ''' <summary>
    ''' Each field is loaded only while it is Nothing, so calling this again neither reloads nor
    ''' leaks an image that is already cached.
    ''' </summary>
    Private Sub OMRHIER_LoadHierarchyImages()
        If OMRHIER_ImagePage Is Nothing Then
            OMRHIER_ImagePage = OMRLIST_LoadLayerIcon(OMRHIER_PageIconFile)
        End If
        If OMRHIER_ImageFolderClosed Is Nothing Then
            OMRHIER_ImageFolderClosed = OMRLIST_LoadLayerIcon(OMRHIER_FolderClosedIconFile)
        End If
        If OMRHIER_ImageFolderOpen Is Nothing Then
            OMRHIER_ImageFolderOpen = OMRLIST_LoadLayerIcon(OMRHIER_FolderOpenIconFile)
        End If
        If OMRHIER_ImageFolderAdd Is Nothing Then
            OMRHIER_ImageFolderAdd = OMRLIST_LoadLayerIcon(OMRHIER_FolderAddIconFile)
        End If
        If OMRHIER_ImageFolderColor Is Nothing Then
            OMRHIER_ImageFolderColor = OMRLIST_LoadLayerIcon(OMRHIER_FolderColorIconFile)
        End If
        If OMRHIER_ImageDefaultFolder Is Nothing Then
            OMRHIER_ImageDefaultFolder = OMRLIST_LoadLayerIcon(OMRHIER_DefaultFolderIconFile)
        End If
        If OMRHIER_ImageAnswerMapFolder Is Nothing Then
            OMRHIER_ImageAnswerMapFolder = OMRLIST_LoadLayerIcon(OMRHIER_AnswerMapFolderIconFile)

            ' The answer-map folder is the only icon that has an embedded fallback when its file
            ' does not load.
            If OMRHIER_ImageAnswerMapFolder Is Nothing Then
                OMRHIER_ImageAnswerMapFolder = ClassicCreateImageFromBase64(
                    OMRHIER_AnswerMapFolderIconFallbackBase64)
            End If
        End If
        If OMRHIER_ImageChevronRight Is Nothing Then
            OMRHIER_ImageChevronRight = OMRLIST_LoadLayerIcon(OMRHIER_ChevronRightIconFile)
        End If
        If OMRHIER_ImageChevronDown Is Nothing Then
            OMRHIER_ImageChevronDown = OMRLIST_LoadLayerIcon(OMRHIER_ChevronDownIconFile)
        End If
        If OMRHIER_ImageChildBadge Is Nothing Then
            OMRHIER_ImageChildBadge = OMRHIER_LoadEmbeddedChildBadgeImage()
        End If
    End Sub

    ''' <summary>
    ''' The decoded image is copied into a new Bitmap so the result no longer needs the
    ''' MemoryStream, which is disposed when the Using block ends. An ArgumentException or
    ''' OutOfMemoryException from GDI+ on bad image data yields Nothing.
    ''' </summary>
    Private Shared Function OMRHIER_LoadEmbeddedChildBadgeImage() As Image
        Try
            Dim rawBytes As Byte() = Convert.FromBase64String(OMRHIER_ChildBadgePngBase64)
            Using ms As New IO.MemoryStream(rawBytes, False)
                Using source As Image = Image.FromStream(ms)
                    Return New Bitmap(source)
                End Using
            End Using
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As OutOfMemoryException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ByRef lets the caller's field be cleared, so it cannot be disposed twice or used after
    ''' disposal.
    ''' </summary>
    Private Shared Sub OMRHIER_DisposeHierarchyImage(ByRef imageValue As Image)
        If imageValue IsNot Nothing Then
            imageValue.Dispose()
            imageValue = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ignores layout events raised during a full refresh or a numeric drag. Otherwise it reseeds
    ''' the known ids, so surface edits are not counted as insertions at the next commit, and queues
    ''' one refresh.
    ''' </summary>
    Private Sub OMRHIER_PageSurface_LayoutChanged(sender As Object, e As EventArgs)
        If OMRHIER_RefreshAllActive OrElse OMRLIST_NumericDragActive Then Return
        OMRHIER_ResetKnownObjectIds(OMRHIER_GetCurrentLayout())
        OMRHIER_ScheduleHierarchyRows()
    End Sub

    ''' <summary>
    ''' Worked case: known ids are {A, B} and the committed layout holds {A, B, C}, so only C is
    ''' inserted and parented. Known ids {A, B, C} with current {A, B} gives no insertions; removals
    ''' are only dropped from the snapshot.
    ''' </summary>
    Private Sub OMRHIER_RuntimeDesignerLayoutCommitting(sender As Object,
                                                        e As EventArgs)
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return

        Dim currentIds As HashSet(Of String) = OMRHIER_CollectCurrentObjectIds(layout)
        ' A new or different layout instance is tracked from now on, and its current ids become
        ' the baseline without any reparenting.
        If OMRHIER_TrackedLayoutInstance Is Nothing OrElse
           Not Object.ReferenceEquals(OMRHIER_TrackedLayoutInstance, layout) Then
            OMRHIER_TrackedLayoutInstance = layout
            OMRHIER_ReplaceKnownObjectIds(currentIds)
            Return
        End If

        Dim insertedIds As New List(Of String)()
        For Each objectId As String In currentIds
            If Not OMRHIER_KnownObjectIds.Contains(objectId) Then insertedIds.Add(objectId)
        Next
        ' The snapshot is replaced before any reparenting, so the same objects are not handled
        ' again at the next commit.
        OMRHIER_ReplaceKnownObjectIds(currentIds)
        If insertedIds.Count = 0 Then Return

        For Each insertedId As String In insertedIds
            Dim targetFolder As OMRDesignGroupLayoutItem =
                OMRHIER_ResolveInsertionFolderForObject(layout, insertedId)
            If targetFolder Is Nothing Then Continue For
            ' Folder overrides apply only when the hierarchy actually changed the object's parent.
            ' An object with no resolvable folder stays where it is.
            If OMRDesignHierarchy.SetObjectParentGroup(layout,
                                                       insertedId,
                                                       targetFolder.Id) Then
                OMRHIER_ApplyTargetFolderOverrides(targetFolder,
                                                   insertedId,
                                                   False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tries the active insertion folder first, but only if it belongs to this layout instance,
    ''' still exists and accepts the object. Otherwise it falls back to the default folder for the
    ''' object's type.
    ''' </summary>
    Private Function OMRHIER_ResolveInsertionFolderForObject(
        ByVal layout As OMRTemplateLayoutDefinition,
        ByVal objectId As String) As OMRDesignGroupLayoutItem
        If layout Is Nothing OrElse
           String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        If Object.ReferenceEquals(OMRHIER_ActiveInsertionLayoutInstance, layout) AndAlso
           Not String.IsNullOrWhiteSpace(OMRHIER_ActiveInsertionFolderId) Then
            Dim activeFolder As OMRDesignGroupLayoutItem =
                OMRDesignHierarchy.FindGroupById(layout, OMRHIER_ActiveInsertionFolderId)
            ' A folder id whose folder is gone is cleared, so later insertions skip it. A folder
            ' that exists but refuses the object stays active for other objects.
            If activeFolder Is Nothing Then
                OMRHIER_ClearActiveInsertionFolder(layout)
            ElseIf OMRDesignHierarchy.CanFolderAcceptObject(layout,
                                                            activeFolder,
                                                            objectId) Then
                Return activeFolder
            End If
        End If

        Dim objectTypeKey As String =
            OMRDesignHierarchy.GetObjectTypeKey(layout, objectId)
        ' An empty type key means no default folder applies, so the object is left unparented.
        If objectTypeKey.Length = 0 Then Return Nothing
        Return OMRDesignHierarchy.FindDefaultFolderForObjectType(layout, objectTypeKey)
    End Function

    ''' <summary>
    ''' A different layout instance clears the active insertion folder. The same instance keeps it,
    ''' so reseeding after edits does not lose the user's chosen folder.
    ''' </summary>
    Private Sub OMRHIER_ResetKnownObjectIds(ByVal layout As OMRTemplateLayoutDefinition)
        If Not Object.ReferenceEquals(OMRHIER_ActiveInsertionLayoutInstance, layout) Then
            OMRHIER_ActiveInsertionLayoutInstance = layout
            OMRHIER_ActiveInsertionFolderId = String.Empty
        End If
        OMRHIER_TrackedLayoutInstance = layout
        ' A Nothing layout leaves an empty snapshot, so every id on the next tracked commit would
        ' count as new.
        If layout Is Nothing Then
            OMRHIER_KnownObjectIds.Clear()
            Return
        End If
        OMRHIER_ReplaceKnownObjectIds(OMRHIER_CollectCurrentObjectIds(layout))
    End Sub

    ''' <summary>
    ''' Stores the Id of the group that FindGroupById found, not the string passed in. A blank id, a
    ''' Nothing layout or a missing folder clears the selection instead.
    ''' </summary>
    Private Sub OMRHIER_SetActiveInsertionFolder(
        ByVal layout As OMRTemplateLayoutDefinition,
        ByVal folderId As String)
        If layout Is Nothing OrElse
           String.IsNullOrWhiteSpace(folderId) Then
            OMRHIER_ClearActiveInsertionFolder(layout)
            Return
        End If

        Dim targetFolder As OMRDesignGroupLayoutItem =
            OMRDesignHierarchy.FindGroupById(layout, folderId)
        If targetFolder Is Nothing Then
            OMRHIER_ClearActiveInsertionFolder(layout)
            Return
        End If

        OMRHIER_ActiveInsertionLayoutInstance = layout
        OMRHIER_ActiveInsertionFolderId = targetFolder.Id
    End Sub

    Private Sub OMRHIER_ClearActiveInsertionFolder(
        ByVal layout As OMRTemplateLayoutDefinition)
        ' Binding the cleared state to this layout keeps the instance check in the resolver true
        ' while the folder id stays empty.
        OMRHIER_ActiveInsertionLayoutInstance = layout
        OMRHIER_ActiveInsertionFolderId = String.Empty
    End Sub

    ''' <summary>
    ''' Blank entries are skipped and the rest are trimmed, so with the case-insensitive set "Q1"
    ''' and " q1 " count as one id.
    ''' </summary>
    Private Sub OMRHIER_ReplaceKnownObjectIds(
        ByVal sourceIds As IEnumerable(Of String))
        OMRHIER_KnownObjectIds.Clear()
        If sourceIds Is Nothing Then Return

        For Each objectId As String In sourceIds
            If Not String.IsNullOrWhiteSpace(objectId) Then
                OMRHIER_KnownObjectIds.Add(objectId.Trim())
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gathers ids from nine object collections and skips Nothing collections, Nothing items and
    ''' blank ids. Ids are trimmed and case-insensitive, so an id repeated across collections
    ''' appears once.
    ''' </summary>
    Private Shared Function OMRHIER_CollectCurrentObjectIds(
        ByVal layout As OMRTemplateLayoutDefinition) As HashSet(Of String)
        Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If layout Is Nothing Then Return ids

        If layout.Lines IsNot Nothing Then
            For Each objectLayout As OMRLineLayoutItem In layout.Lines
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.Frames IsNot Nothing Then
            For Each objectLayout As OMRFrameLayoutItem In layout.Frames
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each objectLayout As OMRShapeLayoutItem In layout.Shapes
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each objectLayout As OMRTextLayoutItem In layout.Texts
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each objectLayout As OMRBubbleGridLayoutItem In layout.BubbleGrids
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each objectLayout As OMRTableLayoutItem In layout.Tables
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each objectLayout As OMRImageLayoutItem In layout.Images
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.MachineCodes IsNot Nothing Then
            For Each objectLayout As OMRMachineCodeLayoutItem In layout.MachineCodes
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each objectLayout As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
                If objectLayout IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(objectLayout.Id) Then
                    ids.Add(objectLayout.Id.Trim())
                End If
            Next
        End If

        Return ids
    End Function

    Private Sub OMRHIER_RefreshAllLayers()
        ' Skipped while question-paper UI visibility is changing or active, before install, during
        ' another refresh, or once the form or list view is disposed.
        If QuestionPaperUiVisibilityTransitioning OrElse
           QuestionPaperUiVisibilityActive OrElse
           Not OMRHIER_Installed OrElse
           OMRHIER_RefreshAllActive OrElse
           IsDisposed OrElse
           OMRLIST_ListViewDesignerObjects Is Nothing OrElse
           OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Return
        End If

        Dim listView As ListView = OMRLIST_ListViewDesignerObjects
        ' The top row's tag is captured before the rows are rebuilt so the same row can be
        ' scrolled back to the top afterward. An item with no string tag leaves it empty and skips
        ' restoring.
        Dim topItemTag As String = String.Empty
        If listView.IsHandleCreated AndAlso listView.Items.Count > 0 Then
            Try
                Dim topItem As ListViewItem = listView.TopItem
                If topItem IsNot Nothing Then
                    topItemTag = If(TryCast(topItem.Tag, String), String.Empty)
                End If
            Catch ex As InvalidOperationException
            End Try
        End If

        OMRHIER_RefreshAllActive = True
        ' Clearing the pending flag makes any already queued callback return without a second
        ' refresh.
        OMRHIER_ApplyPending = False
        Try
            ' BeginUpdate is paired with EndUpdate in Finally, so drawing resumes even if the
            ' rebuild throws.
            listView.BeginUpdate()
            Try
                OMRLIST_RefreshFlatLayersCore()
                OMRHIER_ApplyHierarchyRows()
                ' Tags are matched case-insensitively and only the first match is used. If the row
                ' no longer exists, the scroll position stays wherever the rebuild left it.
                If topItemTag.Length > 0 Then
                    For Each item As ListViewItem In listView.Items
                        If String.Equals(TryCast(item.Tag, String),
                                         topItemTag,
                                         StringComparison.OrdinalIgnoreCase) Then
                            Try
                                listView.TopItem = item
                            Catch ex As InvalidOperationException
                            End Try
                            Exit For
                        End If
                    Next
                End If
            Finally
                listView.EndUpdate()
            End Try
        Finally
            ' The outer Finally always clears the active flag, so a failed refresh does not block
            ' later refreshes or layout events.
            OMRHIER_RefreshAllActive = False
        End Try
    End Sub

    ''' <summary>
    ''' At most one refresh is queued at a time. Nothing is queued before the handle exists or after
    ''' disposal.
    ''' </summary>
    Private Sub OMRHIER_ScheduleHierarchyRows()
        If OMRHIER_ApplyPending OrElse
           IsDisposed OrElse
           Not IsHandleCreated Then
            Return
        End If

        OMRHIER_ApplyPending = True
        Try
            BeginInvoke(New MethodInvoker(
                AddressOf OMRHIER_ApplyScheduledHierarchyRows))
        Catch ex As InvalidOperationException
            ' If posting fails, the flag is reset so a later layout change can queue again.
            OMRHIER_ApplyPending = False
        End Try
    End Sub

    Private Sub OMRHIER_ApplyScheduledHierarchyRows()
        ' A direct refresh that ran first has already cleared the flag, so this callback exits.
        ' The flag is also cleared before refreshing, so changes after this point can queue a new
        ' refresh.
        If Not OMRHIER_ApplyPending Then Return
        OMRHIER_ApplyPending = False
        If IsDisposed Then Return
        OMRHIER_RefreshAllLayers()
    End Sub

End Class
