' Pushes designer tool state and cursor images into the WebView page by running short scripts,
' adds registration marks, machine codes and images to the page surface's current layout, and
' handles JSON messages sent back from the page about selection, context menus and editing
' commands. Each insertion path edits the layout's lists, stores the new object's id in
' _selectedRuntimeDesignerObjectId, commits through CommitLayoutChangeAndRefreshPageInPlace and
' only then raises the selection event. Image insertion takes two calls in order:
' PreparePendingImageForInsertion fills the _pendingImage fields, and CreateDefaultPersistentImage
' consumes and clears them. Each incoming message is tested with a cheap substring check before
' its handler parses it.
#Region "Imports"

Imports SkiaSharp
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json

#End Region

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

#Region "Page Surface"

#End Region

#Region "Private Class Fields"

#End Region

#Region "Runtime JavaScript Helpers"

#End Region

#Region "Designer Visual Refresh"

    ''' <summary>
    ''' Sends the active tool name to the page. Like every Apply method here, it does nothing until
    ''' the WebView is ready and installs the bridge script before running its own script. The page
    ''' function is only called when it exists, and the name is passed through
    ''' EscapeJavaScriptString because it lands inside a single-quoted literal.
    ''' </summary>
    Private Sub ApplyRuntimeDesignerToolToDocument()
        If Not IsWebViewReady Then Return
        InstallRuntimeDesignerMouseBridgeScript()
        ExecuteScriptSafely("if(window.setOmrRuntimeDesignerTool){window.setOmrRuntimeDesignerTool('" & EscapeJavaScriptString(_runtimeDesignerToolName) & "');}")
    End Sub
    Private Sub ApplyRuntimeResizeToolStateToDocument()
        If Not IsWebViewReady Then Return
        InstallRuntimeDesignerMouseBridgeScript()
        ' The flag is spelled as a lowercase JavaScript literal because VB's Boolean.ToString
        ' would give "True", which is not valid script.
        Dim stateText As String = If(_runtimeResizeToolEnabled, "true", "false")
        ' When the page setter is missing, the flag is still stored on window so page code that
        ' reads __omrRuntimeResizeToolEnabled later sees the current state.
        ExecuteScriptSafely("if(window.__omrSetRuntimeResizeToolEnabled){window.__omrSetRuntimeResizeToolEnabled(" & stateText & ");}else{window.__omrRuntimeResizeToolEnabled=" & stateText & ";}")
    End Sub
    Private Sub ApplyRuntimeMoveCursorResourcesToDocument()
        If Not IsWebViewReady Then Return
        InstallRuntimeDesignerMouseBridgeScript()
        ' Sets all three move-cursor data URIs as page globals, then asks the page to redraw its
        ' move visual, passing null, if that refresh function is defined.
        ExecuteScriptSafely("window.__omrRuntimeMoveCursorFreeData='" & EscapeJavaScriptString(_runtimeMoveCursorFreeDataUri) & "';window.__omrRuntimeMoveCursorHorizontalData='" & EscapeJavaScriptString(_runtimeMoveCursorHorizontalDataUri) & "';window.__omrRuntimeMoveCursorVerticalData='" & EscapeJavaScriptString(_runtimeMoveCursorVerticalDataUri) & "';if(window.__omrRefreshRuntimeMoveVisual){window.__omrRefreshRuntimeMoveVisual(null);}")
    End Sub
    Private Sub ApplyRuntimeSelectCursorResourceToDocument()
        If Not IsWebViewReady Then Return
        InstallRuntimeDesignerMouseBridgeScript()
        ' Stores the select-cursor image as a page global and refreshes the cursor only when the
        ' page has defined the refresh function.
        ExecuteScriptSafely("window.__omrRuntimeSelectCursorData='" & EscapeJavaScriptString(_runtimeSelectCursorDataUri) & "';if(window.__omrRefreshRuntimeOfficialCursor){window.__omrRefreshRuntimeOfficialCursor();}")
    End Sub
    Private Sub ApplyRuntimeMultiSelectCursorResourceToDocument()
        If Not IsWebViewReady Then Return
        InstallRuntimeDesignerMouseBridgeScript()
        ' Same pattern as the select cursor, for the cursor shown during multi-selection.
        ExecuteScriptSafely("window.__omrRuntimeMultiSelectCursorData='" & EscapeJavaScriptString(_runtimeMultiSelectCursorDataUri) & "';if(window.__omrRefreshRuntimeMultiSelectCursor){window.__omrRefreshRuntimeMultiSelectCursor();}")
    End Sub
    Private Sub ApplyRuntimeMoveToolStateToDocument()
        If Not IsWebViewReady Then Return
        InstallRuntimeDesignerMouseBridgeScript()
        ' Mirrors the resize-tool method: a JavaScript boolean literal, with a fallback global
        ' when the setter is absent.
        Dim stateText As String = If(_runtimeMoveToolEnabled, "true", "false")
        ExecuteScriptSafely("if(window.__omrSetRuntimeMoveToolEnabled){window.__omrSetRuntimeMoveToolEnabled(" & stateText & ");}else{window.__omrRuntimeMoveToolEnabled=" & stateText & ";}")
    End Sub
#End Region

#Region "Object Insertion Helpers"

    ''' <summary>
    ''' Adds up to four 8 mm ArUco corner marks inside the active design bounds. A corner whose role
    ''' is already present is skipped, so calling this twice adds nothing the second time. Selection
    ''' goes to the first mark added, or else to the first existing one.
    ''' </summary>
    Public Sub AddStandardRegistrationMarks()
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Dim layout = _pageSurface.CurrentLayout
        If layout.RegistrationMarks Is Nothing Then
            layout.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
        End If

        Dim activeBounds = _pageSurface.GetActiveDesignBoundsMillimeters()
        Dim leftMm = activeBounds.Left
        Dim topMm = activeBounds.Top
        ' Subtracting the 8 mm mark size puts the right and bottom marks fully inside the bounds.
        ' Example: bounds 10..200 by 10..287 give rightMm 192 and bottomMm 279, then insets of 16,
        ' 186, 16 and 273.
        Dim rightMm = Math.Max(leftMm, activeBounds.Right - 8.0R)
        Dim bottomMm = Math.Max(topMm, activeBounds.Bottom - 8.0R)
        ' The Min and Max pairs keep every position inside the bounds even when they are too
        ' narrow. With left 10 and right 15, rightMm becomes 10, and both inside positions
        ' collapse to 10 instead of crossing over.
        Dim xInsideLeftMm = Math.Min(rightMm, leftMm + 6.0R)
        Dim xInsideRightMm = Math.Max(leftMm, rightMm - 6.0R)
        Dim yInsideTopMm = Math.Min(bottomMm, topMm + 6.0R)
        Dim yInsideBottomMm = Math.Max(topMm, bottomMm - 6.0R)

        Dim roles As OMRRegistrationMarkRole() =
        {
        OMRRegistrationMarkRole.TopLeft,
        OMRRegistrationMarkRole.TopRight,
        OMRRegistrationMarkRole.BottomLeft,
        OMRRegistrationMarkRole.BottomRight
    }

        ' Parallel to roles by index: TopLeft gets marker 0, TopRight 1, BottomLeft 3 and
        ' BottomRight 2, so the ids run clockwise from the top left.
        Dim quadrants As Integer() = {0, 1, 3, 2}
        ' Index i pairs each role with its left and top position: left column for indices 0 and 2,
        ' top row for 0 and 1.
        Dim markLeftsMm As Double() = {xInsideLeftMm, xInsideRightMm, xInsideLeftMm, xInsideRightMm}
        Dim markTopsMm As Double() = {yInsideTopMm, yInsideTopMm, yInsideBottomMm, yInsideBottomMm}

        Dim firstAddedMark As OMRRegistrationMarkLayoutItem = Nothing
        Dim firstExistingMark As OMRRegistrationMarkLayoutItem = Nothing
        Dim addedAnyMark As Boolean = False

        For i As Integer = 0 To roles.Length - 1
            Dim role As OMRRegistrationMarkRole = roles(i)
            Dim existingMark As OMRRegistrationMarkLayoutItem = Nothing

            ' Linear search by role. The first non-null match wins, and null entries in the list
            ' are skipped.
            For Each mark In layout.RegistrationMarks
                If mark IsNot Nothing AndAlso mark.Role = role Then
                    existingMark = mark
                    Exit For
                End If
            Next

            ' An existing corner is left untouched, but the first one found is remembered as the
            ' selection fallback when nothing new is added.
            If existingMark IsNot Nothing Then
                If firstExistingMark Is Nothing Then firstExistingMark = existingMark
                Continue For
            End If

            ' Name and ZIndex are computed from the list as it stands. Each added mark is appended
            ' before the next pass, so marks added in one call get consecutive names and ascending
            ' ZIndex values.
            Dim registrationMark As New OMRRegistrationMarkLayoutItem() With {
            .Id = Guid.NewGuid().ToString("N"),
            .Name = CreateNextPersistentRegistrationMarkName(layout),
            .LeftMm = markLeftsMm(i),
            .TopMm = markTopsMm(i),
            .SizeMm = 8.0R,
            .MarkType = OMRRegistrationMarkType.ArUco,
            .ArucoDictionary = OMRArucoDictionary.DICT_4X4_50,
            .ArucoMarkerId = quadrants(i),
            .Shape = OMRRegistrationMarkShape.SolidSquare,
            .Role = role,
            .ColorArgb = Color.Black.ToArgb(),
            .StrokeWidthMm = 0.7R,
            .Opacity = 100.0R,
            .IsVisible = True,
            .IsLocked = False,
            .ZIndex = GetNextPersistentRegistrationMarkZIndex(layout)
        }

            layout.RegistrationMarks.Add(registrationMark)
            addedAnyMark = True
            If firstAddedMark Is Nothing Then firstAddedMark = registrationMark
            If firstExistingMark Is Nothing Then firstExistingMark = registrationMark
        Next

        ' Two-argument If returns the first non-Nothing value, which prefers a newly added mark.
        Dim selectedMark = If(firstAddedMark, firstExistingMark)
        If selectedMark IsNot Nothing Then
            _selectedRuntimeDesignerObjectId = selectedMark.Id
        End If

        ' When all four roles already exist, no layout change is committed; only the selection is
        ' pushed to the page.
        If addedAnyMark Then
            CommitLayoutChangeAndRefreshPageInPlace("Add registration marks")
        Else
            ApplyRuntimeDesignerSelectionToDocument()
        End If

        If selectedMark IsNot Nothing Then
            RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(selectedMark.Id, "Registration Mark"))
        End If
    End Sub

    ''' <summary>
    ''' Creates one 4 mm generic mark centred on the requested point. The defaults (10, 10) give
    ''' left and top of 8 mm.
    ''' </summary>
    Private Sub CreateDefaultPersistentRegistrationMark(
    Optional ByVal requestedCenterXmm As Double = 10.0R,
    Optional ByVal requestedCenterYmm As Double = 10.0R
)
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Dim layout = _pageSurface.CurrentLayout
        If layout.RegistrationMarks Is Nothing Then
            layout.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
        End If

        Dim item As New OMRRegistrationMarkLayoutItem() With {
        .Id = Guid.NewGuid().ToString("N"),
        .Name = CreateNextPersistentRegistrationMarkName(layout),
        .LeftMm = requestedCenterXmm - 2.0R,
        .TopMm = requestedCenterYmm - 2.0R,
        .SizeMm = 4.0R,
        .Shape = OMRRegistrationMarkShape.SolidSquare,
        .Role = OMRRegistrationMarkRole.Generic,
        .ColorArgb = Color.Black.ToArgb(),
        .StrokeWidthMm = 0.7R,
        .Opacity = 100.0R,
        .IsVisible = True,
        .IsLocked = False,
        .ZIndex = GetNextPersistentRegistrationMarkZIndex(layout)
    }

        ' Clamps the mark to a 210 x 297 mm page. Example: centre x 209 gives left 207, which Min
        ' lowers to 206. Max is applied last, so 0 wins if the size ever exceeds the page.
        item.LeftMm = Math.Max(0.0R, Math.Min(210.0R - item.SizeMm, item.LeftMm))
        item.TopMm = Math.Max(0.0R, Math.Min(297.0R - item.SizeMm, item.TopMm))

        layout.RegistrationMarks.Add(item)
        _selectedRuntimeDesignerObjectId = item.Id
        CommitLayoutChangeAndRefreshPageInPlace("Add registration mark")

        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(item.Id, "Registration Mark"))
    End Sub
#End Region

#Region "Registration Marks"

    ''' <summary>
    ''' Numbers marks from the current count plus one, padded to three digits with invariant
    ''' culture. Two existing marks give "Mark_003"; counts past 999 simply use more digits.
    ''' </summary>
    Private Shared Function CreateNextPersistentRegistrationMarkName(ByVal layout As OMRTemplateLayoutDefinition) As String
        Dim nextNumber As Integer = 1
        If layout IsNot Nothing AndAlso layout.RegistrationMarks IsNot Nothing Then
            nextNumber = layout.RegistrationMarks.Count + 1
        End If
        Return "Mark_" & nextNumber.ToString("000", CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Returns one more than the highest ZIndex among frames, shapes, registration marks, bubble
    ''' grids, texts and lines, ignoring null lists and null items. A layout with none of these
    ''' gives 0, because the maximum starts at -1. A null layout also gives 0.
    ''' </summary>
    Private Shared Function GetNextPersistentRegistrationMarkZIndex(ByVal layout As OMRTemplateLayoutDefinition) As Integer
        If layout Is Nothing Then
            Return 0
        End If

        Dim maxZIndex As Integer = -1

        If layout.Frames IsNot Nothing Then
            For Each item In layout.Frames
                If item IsNot Nothing Then
                    maxZIndex = Math.Max(maxZIndex, item.ZIndex)
                End If
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each item In layout.Shapes
                If item IsNot Nothing Then
                    maxZIndex = Math.Max(maxZIndex, item.ZIndex)
                End If
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each item In layout.RegistrationMarks
                If item IsNot Nothing Then
                    maxZIndex = Math.Max(maxZIndex, item.ZIndex)
                End If
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each item In layout.BubbleGrids
                If item IsNot Nothing Then
                    maxZIndex = Math.Max(maxZIndex, item.ZIndex)
                End If
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each item In layout.Texts
                If item IsNot Nothing Then
                    maxZIndex = Math.Max(maxZIndex, item.ZIndex)
                End If
            Next
        End If

        If layout.Lines IsNot Nothing Then
            For Each item In layout.Lines
                If item IsNot Nothing Then
                    maxZIndex = Math.Max(maxZIndex, item.ZIndex)
                End If
            Next
        End If

        Return maxZIndex + 1
    End Function
#End Region

#Region "Runtime Designer Messages"

    ''' <summary>
    ''' A plain substring test for the quoted marker, with no parsing. Any payload containing that
    ''' quoted text anywhere is routed to the multi-selection handler.
    ''' </summary>
    Private Shared Function IsRuntimeDesignerMultiSelectionMessage(ByVal jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerMultiSelection""")
    End Function
    ''' <summary>
    ''' Builds the selection with the primary id first, followed by unique non-empty trimmed string
    ''' ids, compared case-insensitively. Example: primary "A" with objectIds ["a", "B", "", 5, "B"]
    ''' yields ["A", "B"]. An empty primary id returns without touching the current selection.
    ''' </summary>
    Private Sub HandleRuntimeDesignerMultiSelectionMessage(ByVal jsonMessage As String)
        Try
            Using document = JsonDocument.Parse(jsonMessage)
                Dim root = document.RootElement
                Dim primaryObjectId = ReadJsonString(root, "primaryObjectId").Trim()
                If primaryObjectId.Length = 0 Then Return

                Dim objectIds As New List(Of String)()
                Dim uniqueObjectIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                objectIds.Add(primaryObjectId)
                uniqueObjectIds.Add(primaryObjectId)

                Dim objectIdsElement As JsonElement
                If root.TryGetProperty("objectIds", objectIdsElement) AndAlso objectIdsElement.ValueKind = JsonValueKind.Array Then
                    For Each objectIdElement In objectIdsElement.EnumerateArray()
                        If objectIdElement.ValueKind <> JsonValueKind.String Then Continue For
                        Dim objectId = (If(objectIdElement.GetString(), String.Empty)).Trim()
                        If objectId.Length = 0 OrElse Not uniqueObjectIds.Add(objectId) Then Continue For
                        objectIds.Add(objectId)
                    Next
                End If

                ' Selection state is replaced only after the id list is complete, so a payload
                ' rejected earlier leaves the previous selection as it was.
                _selectedRuntimeDesignerObjectId = primaryObjectId
                _runtimeDesignerMultiSelectionPrimaryObjectId = primaryObjectId
                _runtimeDesignerMultiSelectedObjectIds.Clear()

                For Each objectId In objectIds
                    _runtimeDesignerMultiSelectedObjectIds.Add(objectId)
                Next

                ' The event receives the same list that was copied into
                ' _runtimeDesignerMultiSelectedObjectIds.
                RaiseEvent RuntimeDesignerMultiSelectionChanged(Me, New OMRDesignerMultiSelectionChangedEventArgs(primaryObjectId, objectIds))
            End Using
        Catch ex As JsonException
            ' Ignore malformed selection payloads.
        End Try
    End Sub
    Private Shared Function IsRuntimeDesignerSelectionClearedMessage(ByVal jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerSelectionCleared""")
    End Function
    ''' <summary>
    ''' Resets every single, bubble and multi-selection field together. A bubble index of -1 and
    ''' cleared geometry mean no bubble is selected. The event is raised after the state is clear,
    ''' so handlers see it empty.
    ''' </summary>
    Private Sub HandleRuntimeDesignerSelectionClearedMessage()
        _selectedRuntimeDesignerObjectId = String.Empty
        _selectedRuntimeBubbleGeometryValid = False
        _selectedRuntimeBubbleLeftMm = 0.0R
        _selectedRuntimeBubbleTopMm = 0.0R
        _selectedRuntimeBubbleWidthMm = 0.0R
        _selectedRuntimeBubbleHeightMm = 0.0R
        _selectedRuntimeBubbleObjectId = String.Empty
        _selectedRuntimeBubbleGridId = String.Empty
        _selectedRuntimeBubbleIndex = -1
        _selectedRuntimeBubbleName = String.Empty
        _runtimeDesignerMultiSelectionPrimaryObjectId = String.Empty
        _runtimeDesignerMultiSelectedObjectIds.Clear()
        RaiseEvent RuntimeDesignerSelectionCleared(Me, EventArgs.Empty)
    End Sub
    Private Shared Function IsRuntimeDesignerContextMenuMessage(ByVal jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerContextMenu""")
    End Function
    ''' <summary>
    ''' The id must resolve to a known object type; unknown or empty ids are ignored. An object
    ''' already in the current selection keeps that selection, so right-clicking inside a
    ''' multi-selection does not collapse it. Otherwise the object alone is selected and a selection
    ''' event is raised before the context-menu event, and both events share one event-args
    ''' instance.
    ''' </summary>
    Private Sub HandleRuntimeDesignerContextMenuMessage(ByVal jsonMessage As String)
        Try
            Using document = JsonDocument.Parse(jsonMessage)
                Dim root = document.RootElement
                Dim objectId = ReadJsonString(root, "objectId").Trim()
                If String.IsNullOrWhiteSpace(objectId) Then Return

                Dim selectedTypeName = GetRuntimeDesignerObjectTypeName(objectId)
                If String.IsNullOrWhiteSpace(selectedTypeName) Then Return

                Dim isObjectAlreadySelected = IsRuntimeDesignerObjectInCurrentSelection(objectId)
                Dim selectionEventArgs As New OMRDesignerObjectSelectionChangedEventArgs(objectId, selectedTypeName)

                If Not isObjectAlreadySelected Then
                    SelectRuntimeDesignerObject(objectId)
                    RaiseEvent RuntimeDesignerObjectSelected(Me, selectionEventArgs)
                End If

                RaiseEvent RuntimeDesignerObjectContextMenuRequested(Me, selectionEventArgs)
            End Using
        Catch ex As JsonException
            ' Ignore malformed context-menu payloads.
        End Try
    End Sub
    Private Function IsRuntimeDesignerCommandMessage(ByVal jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerCommand""")
    End Function
    ''' <summary>
    ''' Without an objectId the command targets the current selection. A target outside the current
    ''' selection is selected first, so the command applies to what was clicked.
    ''' </summary>
    Private Sub HandleRuntimeDesignerCommandMessage(ByVal jsonMessage As String)
        Try
            Using document = JsonDocument.Parse(jsonMessage)
                Dim root = document.RootElement
                Dim commandName = ReadJsonString(root, "commandName")
                Dim objectId = ReadJsonString(root, "objectId")

                If String.IsNullOrWhiteSpace(objectId) Then
                    objectId = _selectedRuntimeDesignerObjectId
                End If

                If Not String.IsNullOrWhiteSpace(objectId) AndAlso Not IsRuntimeDesignerObjectInCurrentSelection(objectId) Then
                    SelectRuntimeDesignerObject(objectId)
                End If

                ' Command names match case-insensitively; unrecognised commands fall through and
                ' do nothing. Paste is given an empty string.
                Select Case commandName.ToLowerInvariant()
                    Case "delete-selected"
                        DeleteCurrentRuntimeDesignerSelection()

                    Case "copy-selected"
                        CopyCurrentRuntimeDesignerSelection()

                    Case "cut-selected"
                        CutCurrentRuntimeDesignerSelection()

                    Case "paste"
                        PasteRuntimeDesignerObject("")
                End Select
            End Using
        Catch ex As JsonException
            ' Ignore malformed command payloads.
        End Try
    End Sub
#End Region

#Region "Runtime Image Objects"

    ''' <summary>
    ''' Asks the user for an image file, re-encodes it as PNG and stores it as base64, with its file
    ''' name and pixel size, in the pending fields for the next image placement. Returns False when
    ''' the dialog is cancelled, the PNG is too large, or loading fails; in those cases the pending
    ''' fields are not written.
    ''' </summary>
    Private Function PreparePendingImageForInsertion() As Boolean
        Using dialog As New OpenFileDialog()
            dialog.Title = "Choose Image"
            dialog.Filter = "Image files (*.png;*.jpg;*.jpeg;*.bmp;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.gif|All files (*.*)|*.*"
            dialog.CheckFileExists = True
            dialog.Multiselect = False

            If dialog.ShowDialog(FindForm()) <> DialogResult.OK Then
                Return False
            End If

            Try
                Using originalImage As Image = Image.FromFile(dialog.FileName)
                    ' Copying into a new Bitmap lets any format that Image.FromFile loads be saved
                    ' as PNG. Disposing the original through Using releases the file, which GDI+
                    ' keeps open while the Image lives.
                    Using imageBitmap As New Bitmap(originalImage)
                        Using pngStream As New MemoryStream()
                            imageBitmap.Save(pngStream, Imaging.ImageFormat.Png)

                            ' The 15 MB limit (15,728,640 bytes) applies to the re-encoded PNG,
                            ' not the source file, so a small JPEG can still be rejected once
                            ' converted.
                            If pngStream.Length > 15 * 1024 * 1024 Then
                                MessageBox.Show(FindForm(), OMRMessageBoxText.T("M134", "The embedded image is larger than 15 MB. Choose a smaller image."), OMRMessageBoxText.T("M135", "Image Too Large"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return False
                            End If

                            _pendingImageDataBase64 = Convert.ToBase64String(pngStream.ToArray())
                            _pendingImageFileName = Path.GetFileName(dialog.FileName)
                            _pendingImagePixelWidth = imageBitmap.Width
                            _pendingImagePixelHeight = imageBitmap.Height
                        End Using
                    End Using
                End Using

                Return True
            Catch ex As Exception
                MessageBox.Show(FindForm(), OMRMessageBoxText.F("M136", "Unable to load the selected image.\n{0}", ex.Message), OMRMessageBoxText.T("M137", "Image Load Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Inserts a 28 x 28 mm QR code centred on the point, clamped to the 210 x 297 mm page.
    ''' Example: centre (5, 5) gives -9, which is clamped to 0. Selection is set before the commit,
    ''' and the creation tool is completed only after the selection event.
    ''' </summary>
    Private Sub CreateDefaultPersistentMachineCode(ByVal requestedCenterXmm As Double, ByVal requestedCenterYmm As Double)
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Dim layout = _pageSurface.CurrentLayout
        If layout.MachineCodes Is Nothing Then
            layout.MachineCodes = New List(Of OMRMachineCodeLayoutItem)()
        End If

        Dim item As New OMRMachineCodeLayoutItem() With {
        .Id = Guid.NewGuid().ToString("N"),
        .Name = CreateNextPersistentMachineCodeName(layout),
        .WidthMm = 28.0R,
        .HeightMm = 28.0R,
        .CodeType = OMRMachineCodeType.QRCode,
        .DataSource = OMRMachineCodeDataSource.StudentName,
        .FixedText = "OMR",
        .CompositeTemplate = "T={{TemplateUID}};E={{ExamUID}};S={{StudentUID}}",
        .ForeColorArgb = Color.Black.ToArgb(),
        .BackColorArgb = Color.White.ToArgb(),
        .ShowBackground = True,
        .Opacity = 100.0R,
        .IsVisible = True,
        .IsLocked = False,
        .ZIndex = GetNextPersistentObjectZIndex(layout)
    }

        item.LeftMm = Math.Max(0.0R, Math.Min(210.0R - item.WidthMm, requestedCenterXmm - item.WidthMm / 2.0R))
        item.TopMm = Math.Max(0.0R, Math.Min(297.0R - item.HeightMm, requestedCenterYmm - item.HeightMm / 2.0R))

        layout.MachineCodes.Add(item)
        _selectedRuntimeDesignerObjectId = item.Id
        CommitLayoutChangeAndRefreshPageInPlace("Add machine code")

        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(item.Id, "Machine Code"))
        CompleteRuntimeDesignerCreationTool()
    End Sub

    ''' <summary>
    ''' Places the image prepared by PreparePendingImageForInsertion. Without pending base64 data it
    ''' returns and changes nothing, so the preparation step must succeed first.
    ''' </summary>
    Private Sub CreateDefaultPersistentImage(ByVal requestedCenterXmm As Double, ByVal requestedCenterYmm As Double)
        If String.IsNullOrWhiteSpace(_pendingImageDataBase64) OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return
        End If

        Dim layout = _pageSurface.CurrentLayout
        If layout.Images Is Nothing Then
            layout.Images = New List(Of OMRImageLayoutItem)()
        End If

        Dim widthMm As Double = 40.0R
        Dim heightMm As Double = 25.0R

        ' Landscape and square images are 40 mm wide, portrait ones 30 mm tall, with the other
        ' side scaled and kept at 5 mm or more. Examples: 1600 x 900 gives 40 x 22.5; 600 x 1200
        ' gives 15 x 30; 4000 x 100 gives 40 x 5. Unknown pixel sizes keep the 40 x 25 default.
        If _pendingImagePixelWidth > 0 AndAlso _pendingImagePixelHeight > 0 Then
            Dim aspectRatio = _pendingImagePixelWidth / CDbl(_pendingImagePixelHeight)
            If aspectRatio >= 1.0R Then
                widthMm = 40.0R
                heightMm = Math.Max(5.0R, widthMm / aspectRatio)
            Else
                heightMm = 30.0R
                widthMm = Math.Max(5.0R, heightMm * aspectRatio)
            End If
        End If

        Dim item As New OMRImageLayoutItem() With {
        .Id = Guid.NewGuid().ToString("N"),
        .Name = CreateNextPersistentImageName(layout),
        .WidthMm = widthMm,
        .HeightMm = heightMm,
        .PixelWidth = _pendingImagePixelWidth,
        .PixelHeight = _pendingImagePixelHeight,
        .OriginalFileName = _pendingImageFileName,
        .MimeType = "image/png",
        .ImageDataBase64 = _pendingImageDataBase64,
        .FitMode = OMRImageFitMode.Contain,
        .KeepAspectRatio = True,
        .Opacity = 100.0R,
        .IsVisible = True,
        .IsLocked = False,
        .ZIndex = GetNextPersistentObjectZIndex(layout)
    }

        ' Centres the image on the requested point, then clamps it to the 210 x 297 mm page, as
        ' for machine codes.
        item.LeftMm = Math.Max(0.0R, Math.Min(210.0R - item.WidthMm, requestedCenterXmm - item.WidthMm / 2.0R))
        item.TopMm = Math.Max(0.0R, Math.Min(297.0R - item.HeightMm, requestedCenterYmm - item.HeightMm / 2.0R))

        layout.Images.Add(item)
        _selectedRuntimeDesignerObjectId = item.Id
        ' The pending fields are cleared once the item holds the data, so a second placement finds
        ' no pending image and returns early.
        _pendingImageDataBase64 = String.Empty
        _pendingImageFileName = String.Empty
        _pendingImagePixelWidth = 0
        _pendingImagePixelHeight = 0
        _lastImageToolPreparedUtc = Date.MinValue
        ' The tool is switched back to Select before the commit and sent to the page right after
        ' it, so the page leaves image-placement mode.
        _runtimeDesignerToolName = "Select"
        CommitLayoutChangeAndRefreshPageInPlace("Add image")
        ApplyRuntimeDesignerToolToDocument()

        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(item.Id, "Image"))
        ' Raises the completion event directly, since the tool reset has already been done above.
        RaiseEvent RuntimeDesignerCreationToolCompleted(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Same count-plus-one, three-digit scheme as marks: one existing code gives "Code_002".
    ''' </summary>
    Private Shared Function CreateNextPersistentMachineCodeName(ByVal layout As OMRTemplateLayoutDefinition) As String
        Dim nextNumber As Integer = 1
        If layout IsNot Nothing AndAlso layout.MachineCodes IsNot Nothing Then
            nextNumber = layout.MachineCodes.Count + 1
        End If
        Return "Code_" & nextNumber.ToString("000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Same numbering for images: an empty or null list gives "Image_001".
    ''' </summary>
    Private Shared Function CreateNextPersistentImageName(ByVal layout As OMRTemplateLayoutDefinition) As String
        Dim nextNumber As Integer = 1
        If layout IsNot Nothing AndAlso layout.Images IsNot Nothing Then
            nextNumber = layout.Images.Count + 1
        End If
        Return "Image_" & nextNumber.ToString("000", CultureInfo.InvariantCulture)
    End Function
#End Region

End Class
