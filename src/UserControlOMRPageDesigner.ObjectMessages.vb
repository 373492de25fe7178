' Handles JSON messages from the runtime designer surface for machine codes, images and
' registration marks, creates default bubble grids, and computes z-order bounds and id lookups
' over the page layout. The Is...Message checks only look for a quoted marker string, while the
' Handle...Message routines parse the JSON and branch on eventName: "create" adds a default object
' at x/y, "move-end" or "geometry-end" finds the item in _pageSurface.CurrentLayout, clamps it to
' the 210 x 297 mm page and commits it, and any other event selects the object. Every branch that
' targets an existing object stores its id in _selectedRuntimeDesignerObjectId.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Collections.Generic
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

#Region "FieldsEventsPropertiesConstructor"

#End Region

#Region "RuntimeDesignerObjectExoticActions"
    ''' <summary>
    ''' Returns one more than the highest ZIndex found across nine layout collections, so a new
    ''' object stacks above every existing one. A null layout returns 0. Null collections and null
    ''' entries are skipped. Example: frames at 2 and 4 and a text at 7 give 8.
    ''' </summary>
    Private Shared Function GetNextPersistentObjectZIndex(layout As OMRTemplateLayoutDefinition) As Integer
        If layout Is Nothing Then
            Return 0
        End If

        ' Starting at -1 means a layout with no non-null items in any collection returns 0, the
        ' same as a null layout.
        Dim maxZIndex As Integer = -1

        If layout.Frames IsNot Nothing Then
            For Each item In layout.Frames
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each item In layout.Shapes
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each item In layout.Tables
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each item In layout.RegistrationMarks
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each item In layout.BubbleGrids
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        If layout.MachineCodes IsNot Nothing Then
            For Each item In layout.MachineCodes
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each item In layout.Images
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each item In layout.Texts
                If item Is Nothing Then
                    Continue For
                End If

                maxZIndex = Math.Max(maxZIndex, item.ZIndex)
            Next
        End If

        ' Lines go through the same max step as the other collections. The local variable does not
        ' change the result.
        If layout.Lines IsNot Nothing Then
            For Each item In layout.Lines
                If item Is Nothing Then
                    Continue For
                End If

                Dim lineZIndex As Integer = item.ZIndex

                maxZIndex = Math.Max(maxZIndex, lineZIndex)
            Next
        End If

        ' Every ZIndex that was scanned ends up below this value, so an object given it is drawn
        ' on top.
        Return maxZIndex + 1
    End Function

    ''' <summary>
    ''' Mirrors GetNextPersistentObjectZIndex, but returns the lowest ZIndex across the same nine
    ''' collections. It returns 0 when the layout is null or holds no non-null items.
    ''' </summary>
    Private Shared Function GetMinimumPersistentObjectZIndex(layout As OMRTemplateLayoutDefinition) As Integer
        If layout Is Nothing Then
            Return 0
        End If

        ' Integer.MaxValue acts as a sentinel for "nothing found". Any real ZIndex will be lower
        ' or equal, so the first item replaces it.
        Dim minimumZIndex As Integer = Integer.MaxValue

        If layout.Frames IsNot Nothing Then
            For Each item In layout.Frames
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each item In layout.Shapes
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each item In layout.Tables
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each item In layout.RegistrationMarks
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each item In layout.BubbleGrids
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.MachineCodes IsNot Nothing Then
            For Each item In layout.MachineCodes
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each item In layout.Images
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each item In layout.Texts
                If item Is Nothing Then
                    Continue For
                End If

                minimumZIndex = Math.Min(minimumZIndex, item.ZIndex)
            Next
        End If

        If layout.Lines IsNot Nothing Then
            For Each item In layout.Lines
                If item Is Nothing Then
                    Continue For
                End If

                Dim lineZIndex As Integer = item.ZIndex

                minimumZIndex = Math.Min(minimumZIndex, lineZIndex)
            Next
        End If

        ' The sentinel is still in place, so no item was seen. 0 is returned instead of
        ' Integer.MaxValue.
        If minimumZIndex = Integer.MaxValue Then
            Return 0
        End If

        Return minimumZIndex
    End Function
#End Region

#Region "RuntimeDesignerMachineCode(QRCodeDataMatrixCodeBarCodeC39)Actions"

    ''' <summary>
    ''' This is a plain substring test with no JSON parsing. String.Contains is ordinal and
    ''' case-sensitive, so only the exact quoted token matches. The token can appear as a property
    ''' name or as a string value anywhere in the message.
    ''' </summary>
    Private Function IsRuntimeDesignerMachineCodeMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then
            Return False
        End If

        Return jsonMessage.Contains("""runtimeDesignerMachineCode""")
    End Function

    ''' <summary>
    ''' This is the same substring test as the machine-code check, using the image marker.
    ''' </summary>
    Private Function IsRuntimeDesignerImageMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then
            Return False
        End If

        Return jsonMessage.Contains("""runtimeDesignerImage""")
    End Function

    ''' <summary>
    ''' Returns the first non-null machine code whose Id matches, ignoring case. It returns Nothing
    ''' when the layout, the collection or the id is missing, or when nothing matches.
    ''' </summary>
    Private Shared Function FindPersistentMachineCodeById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRMachineCodeLayoutItem
        If layout Is Nothing OrElse layout.MachineCodes Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each item In layout.MachineCodes
            If item IsNot Nothing AndAlso String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function FindPersistentImageById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRImageLayoutItem
        If layout Is Nothing OrElse layout.Images Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each item In layout.Images
            If item IsNot Nothing AndAlso String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Parses one machine-code message and acts on its eventName. Malformed JSON raises
    ''' JsonException, which is caught and ignored, so a bad message changes nothing. Other
    ''' exception types are not caught here.
    ''' </summary>
    Private Sub HandleRuntimeDesignerMachineCodeMessage(jsonMessage As String)
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root = document.RootElement
                Dim eventName = ReadJsonString(root, "eventName")

                ' Creation needs no objectId. The x and y values are passed straight to the
                ' creation routine.
                If String.Equals(eventName, "create", StringComparison.OrdinalIgnoreCase) Then
                    CreateDefaultPersistentMachineCode(ReadJsonDouble(root, "x"), ReadJsonDouble(root, "y"))
                    Return
                End If

                Dim objectId = ReadJsonString(root, "objectId")
                ' Every non-create event targets an existing object, so a message without an id is
                ' dropped.
                If String.IsNullOrWhiteSpace(objectId) Then
                    Return
                End If

                If String.Equals(eventName, "move-end", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                    ' An id that is not in the current layout ends the handler without selecting
                    ' anything and without raising an event.
                    Dim item = FindPersistentMachineCodeById(_pageSurface.CurrentLayout, objectId)
                    If item Is Nothing Then
                        Return
                    End If

                    ' The geometry is captured before any change so that the comparison below can
                    ' tell whether a commit is needed.
                    Dim previousLeft = item.LeftMm
                    Dim previousTop = item.TopMm
                    Dim previousWidth = item.WidthMm
                    Dim previousHeight = item.HeightMm

                    ' A resize message applies the new size first. The position clamp below then
                    ' uses that new width and height.
                    If String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                        ' The size coming from the designer is forced to at least 3 mm on each
                        ' side.
                        Dim runtimeWidth = Math.Max(3.0R, ReadJsonDouble(root, "width"))
                        Dim runtimeHeight = Math.Max(3.0R, ReadJsonDouble(root, "height"))

                        ' QR and DataMatrix codes are kept square using the smaller side, capped
                        ' at 210 mm, which is the smaller page dimension. Example: 40 x 25 becomes
                        ' 25 x 25, and 300 x 250 becomes 210 x 210.
                        If item.CodeType = OMRMachineCodeType.QRCode OrElse item.CodeType = OMRMachineCodeType.DataMatrix Then
                            Dim squareSize = Math.Min(Math.Min(runtimeWidth, runtimeHeight), Math.Min(210.0R, 297.0R))

                            item.WidthMm = squareSize
                            item.HeightMm = squareSize
                        Else
                            ' Other code types keep their aspect ratio from the message. Each side
                            ' is capped on its own, at 210 mm for width and 297 mm for height.
                            item.WidthMm = Math.Min(210.0R, runtimeWidth)
                            item.HeightMm = Math.Min(297.0R, runtimeHeight)
                        End If
                    End If

                    ' The position is clamped so the item stays on the page, between 0 and the
                    ' page size minus the item size. Example: with a width of 50, a left of 180
                    ' becomes 160 and a left of -5 becomes 0. A plain move-end uses the stored
                    ' size for this clamp.
                    item.LeftMm = Math.Max(0.0R, Math.Min(210.0R - item.WidthMm, ReadJsonDouble(root, "left")))
                    item.TopMm = Math.Max(0.0R, Math.Min(297.0R - item.HeightMm, ReadJsonDouble(root, "top")))
                    ' The moved object becomes the selection even when the clamped geometry ends
                    ' up unchanged.
                    _selectedRuntimeDesignerObjectId = objectId

                    ' Any difference at or below 0.0001 mm counts as no change. This keeps
                    ' floating-point noise from triggering a commit.
                    Const geometryTolerance = 0.0001R

                    ' The change is committed only when at least one of the four values really
                    ' moved. A click-release that leaves the object in place therefore produces no
                    ' commit.
                    If Math.Abs(item.LeftMm - previousLeft) > geometryTolerance OrElse
                       Math.Abs(item.TopMm - previousTop) > geometryTolerance OrElse
                       Math.Abs(item.WidthMm - previousWidth) > geometryTolerance OrElse
                       Math.Abs(item.HeightMm - previousHeight) > geometryTolerance Then
                        CommitLayoutChangeAndRefreshPageInPlace("Move or resize machine code")
                    End If

                    Return
                End If

                ' Any other eventName, including an empty one, is treated as a selection. The id
                ' is stored and listeners are told the kind of object.
                _selectedRuntimeDesignerObjectId = objectId
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Machine Code"))
            End Using
        Catch ex As JsonException
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same flow as the machine-code handler, with three differences: the minimum size
    ''' is 1 mm, there is no square rule, and the commit has its own description.
    ''' </summary>
    Private Sub HandleRuntimeDesignerImageMessage(jsonMessage As String)
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root = document.RootElement
                Dim eventName = ReadJsonString(root, "eventName")

                If String.Equals(eventName, "create", StringComparison.OrdinalIgnoreCase) Then
                    CreateDefaultPersistentImage(ReadJsonDouble(root, "x"), ReadJsonDouble(root, "y"))
                    Return
                End If

                Dim objectId = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then
                    Return
                End If

                If String.Equals(eventName, "move-end", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                    Dim item = FindPersistentImageById(_pageSurface.CurrentLayout, objectId)
                    If item Is Nothing Then
                        Return
                    End If

                    Dim previousLeft = item.LeftMm
                    Dim previousTop = item.TopMm
                    Dim previousWidth = item.WidthMm
                    Dim previousHeight = item.HeightMm

                    If String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                        ' An image may be as small as 1 mm per side.
                        Dim runtimeWidth = Math.Max(1.0R, ReadJsonDouble(root, "width"))
                        Dim runtimeHeight = Math.Max(1.0R, ReadJsonDouble(root, "height"))

                        ' Width and height are capped on their own, so an image can take any
                        ' aspect ratio that fits on the page.
                        item.WidthMm = Math.Min(210.0R, runtimeWidth)
                        item.HeightMm = Math.Min(297.0R, runtimeHeight)
                    End If

                    ' The position is clamped with the same rule as machine codes, using the
                    ' image's current size.
                    item.LeftMm = Math.Max(0.0R, Math.Min(210.0R - item.WidthMm, ReadJsonDouble(root, "left")))
                    item.TopMm = Math.Max(0.0R, Math.Min(297.0R - item.HeightMm, ReadJsonDouble(root, "top")))
                    _selectedRuntimeDesignerObjectId = objectId

                    Const geometryTolerance = 0.0001R

                    If Math.Abs(item.LeftMm - previousLeft) > geometryTolerance OrElse
                       Math.Abs(item.TopMm - previousTop) > geometryTolerance OrElse
                       Math.Abs(item.WidthMm - previousWidth) > geometryTolerance OrElse
                       Math.Abs(item.HeightMm - previousHeight) > geometryTolerance Then
                        ' The commit happens only when the geometry changed beyond the tolerance.
                        CommitLayoutChangeAndRefreshPageInPlace("Move or resize image")
                    End If

                    Return
                End If

                _selectedRuntimeDesignerObjectId = objectId
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Image"))
            End Using
        Catch ex As JsonException
        End Try
    End Sub
#End Region

#Region "RuntimeDesignerRegistrationMarkActions"
    ''' <summary>
    ''' This is a substring test for the registration-mark marker. It has the same ordinal,
    ''' case-sensitive behaviour as the other checks.
    ''' </summary>
    Private Function IsRuntimeDesignerRegistrationMarkMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then
            Return False
        End If

        Return jsonMessage.Contains("""runtimeDesignerRegistrationMark""")
    End Function

    ''' <summary>
    ''' Returns the first non-null registration mark whose Id matches, ignoring case, or Nothing.
    ''' </summary>
    Private Shared Function FindPersistentRegistrationMarkById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRRegistrationMarkLayoutItem
        If layout Is Nothing OrElse layout.RegistrationMarks Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each item In layout.RegistrationMarks
            If item IsNot Nothing AndAlso String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Registration marks support create, move-end and selection only. A "geometry-end" message has
    ''' no branch of its own, so it falls through to selection.
    ''' </summary>
    Private Sub HandleRuntimeDesignerRegistrationMarkMessage(jsonMessage As String)
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root = document.RootElement
                Dim eventName = ReadJsonString(root, "eventName")

                If String.Equals(eventName, "create", StringComparison.OrdinalIgnoreCase) Then
                    ' A new registration mark is created at the message's x/y position.
                    CreateDefaultPersistentRegistrationMark(ReadJsonDouble(root, "x"), ReadJsonDouble(root, "y"))
                    Return
                End If

                Dim objectId = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then
                    Return
                End If

                If String.Equals(eventName, "move-end", StringComparison.OrdinalIgnoreCase) Then
                    Dim item = FindPersistentRegistrationMarkById(_pageSurface.CurrentLayout, objectId)
                    If item Is Nothing Then
                        Return
                    End If

                    ' A mark is clamped as a square of SizeMm on both axes. Example: a SizeMm of
                    ' 10 limits left to 0..200 and top to 0..287.
                    item.LeftMm = Math.Max(0.0R, Math.Min(210.0R - item.SizeMm, ReadJsonDouble(root, "left")))
                    item.TopMm = Math.Max(0.0R, Math.Min(297.0R - item.SizeMm, ReadJsonDouble(root, "top")))
                    _selectedRuntimeDesignerObjectId = objectId
                    ' Unlike the machine-code and image handlers, there is no change check here.
                    ' History is recorded on every move-end, and then the surface is notified
                    ' without a reload.
                    RecordUndoRedoHistory("Move registration mark")
                    _pageSurface.NotifyLayoutChangedWithoutReload()

                    Return
                End If

                ' Any other event selects the mark and raises the selection event with the
                ' "Registration Mark" kind.
                _selectedRuntimeDesignerObjectId = objectId
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Registration Mark"))
            End Using
        Catch ex As JsonException
        End Try
    End Sub
#End Region

#Region "RuntimeDesignerBubblesActions"

    ''' <summary>
    ''' Builds a 10 x 5 bubble grid with fixed defaults, lets the shared style adjust it, and clamps
    ''' it on the page using its measured size and visual margins. It then adds the grid, selects
    ''' it, commits, raises the selection event and ends the creation tool. Nothing happens when
    ''' there is no page surface or layout.
    ''' </summary>
    Private Sub CreateDefaultPersistentBubbleGrid(Optional requestedLeftMm As Double = 20.0R, Optional requestedTopMm As Double = 20.0R)
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return
        End If

        Dim layout = _pageSurface.CurrentLayout
        ' The collection is created on demand so that the Add below always has a list.
        If layout.BubbleGrids Is Nothing Then
            layout.BubbleGrids = New List(Of OMRBubbleGridLayoutItem)()
        End If

        Dim bubbleGrid As New OMRBubbleGridLayoutItem()
        ' The "N" format gives 32 hex digits with no hyphens.
        bubbleGrid.Id = Guid.NewGuid().ToString("N")
        ' The name is computed before the grid is added, so the count used is the number of
        ' existing grids.
        bubbleGrid.Name = CreateNextPersistentBubbleGridName(layout)
        bubbleGrid.LeftMm = requestedLeftMm
        bubbleGrid.TopMm = requestedTopMm
        bubbleGrid.RowCount = 10
        bubbleGrid.ColumnCount = 5
        bubbleGrid.FlowDirection = OMRBubbleFlowDirection.DownThenAcross
        bubbleGrid.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight
        bubbleGrid.VerticalDirection = OMRBubbleVerticalDirection.TopToBottom
        bubbleGrid.NumberingType = OMRBubbleNumberingType.NumericZeroToNine
        bubbleGrid.NumberingMode = OMRBubbleNumberingMode.RepeatPerColumn
        bubbleGrid.StartNumber = 1
        bubbleGrid.CustomSequence = "A,B,C,D"
        bubbleGrid.ShowRowLabels = True
        bubbleGrid.RowLabelNumberingType = OMRBubbleNumberingType.NumericOneToN
        bubbleGrid.RowLabelStartValue = 1
        bubbleGrid.RowLabelCustomSequence = "1,2,3,4,5,6,7,8,9,10"
        bubbleGrid.RowLabelColorArgb = Color.Black.ToArgb()
        bubbleGrid.RowLabelPosition = OMRBubbleRowLabelPosition.Left
        bubbleGrid.ShowColumnLabels = True
        bubbleGrid.ColumnLabelNumberingType = OMRBubbleNumberingType.UppercaseAtoZ
        bubbleGrid.ColumnLabelStartValue = 1
        bubbleGrid.ColumnLabelCustomSequence = "A,B,C,D,E"
        bubbleGrid.ColumnLabelColorArgb = Color.Black.ToArgb()
        bubbleGrid.ColumnLabelPosition = OMRBubbleColumnLabelPosition.Top
        bubbleGrid.BubbleShape = OMRBubbleShape.Circle
        bubbleGrid.BubbleDiameterMm = 4.0R
        bubbleGrid.HorizontalCenterSpacingMm = 7.0R
        bubbleGrid.VerticalCenterSpacingMm = 6.5R
        bubbleGrid.BorderColorArgb = Color.Black.ToArgb()
        bubbleGrid.BorderWidthMm = 0.8R
        bubbleGrid.FillColorArgb = Color.White.ToArgb()
        bubbleGrid.ShowLabels = False
        bubbleGrid.LabelFontFamily = "Segoe UI"
        bubbleGrid.LabelFontSizePt = 8.0R
        bubbleGrid.LabelColorArgb = Color.Black.ToArgb()
        bubbleGrid.LabelBold = False
        bubbleGrid.Opacity = 100
        bubbleGrid.IsVisible = True
        bubbleGrid.IsLocked = False
        ' The z-order comes from GetNextPersistentBubbleGridZIndex. That method scans Frames,
        ' Shapes, RegistrationMarks, BubbleGrids, Texts and Lines. It does not scan Tables,
        ' MachineCodes or Images.
        bubbleGrid.ZIndex = GetNextPersistentBubbleGridZIndex(layout)
        ' The shared style is applied after the defaults, so it can override them. It is also
        ' applied before the measurements below, so the size and margins reflect the styled grid.
        ApplySharedStyleToNewDefaultBubbleGrid(bubbleGrid)

        ' The size and the visual margins, such as room for labels, are read from the page surface
        ' for the fully configured grid.
        Dim gridWidth = OMRPageSurface.GetBubbleGridWidthMillimeters(bubbleGrid)
        Dim gridHeight = OMRPageSurface.GetBubbleGridHeightMillimeters(bubbleGrid)
        Dim leftMargin = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
        Dim rightMargin = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
        Dim topMargin = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
        Dim bottomMargin = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)

        ' The left edge is clamped between leftMargin and 210 minus the width minus rightMargin.
        ' Example: with a width of 35 and margins of 5 and 2, the range is 5..173, so a requested
        ' 200 becomes 173. If the grid is too wide, Math.Max wins and the left edge equals
        ' leftMargin.
        bubbleGrid.LeftMm = Math.Max(leftMargin, Math.Min(210.0R - gridWidth - rightMargin, bubbleGrid.LeftMm))
        bubbleGrid.TopMm = Math.Max(topMargin, Math.Min(297.0R - gridHeight - bottomMargin, bubbleGrid.TopMm))
        ' The grid is added only after clamping. The selection is set before the commit, and the
        ' event is raised after it.
        layout.BubbleGrids.Add(bubbleGrid)
        _selectedRuntimeDesignerObjectId = bubbleGrid.Id
        CommitLayoutChangeAndRefreshPageInPlace("Add bubble grid")
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(bubbleGrid.Id, "Bubble Grid"))
        CompleteRuntimeDesignerCreationTool()
    End Sub

    ''' <summary>
    ''' Builds the name from the grid count plus one, padded to at least three digits. Example: two
    ''' existing grids give "Bubbles_003", and 999 grids give "Bubbles_1000". The name depends only
    ''' on the count and is not compared with existing names.
    ''' </summary>
    Private Shared Function CreateNextPersistentBubbleGridName(layout As OMRTemplateLayoutDefinition) As String
        Dim nextIndex As Integer = 1

        If layout IsNot Nothing AndAlso layout.BubbleGrids IsNot Nothing Then
            nextIndex = layout.BubbleGrids.Count + 1
        End If

        Return "Bubbles_" & nextIndex.ToString("000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns one more than the highest ZIndex over six collections, skipping null collections and
    ''' entries. It returns 0 for a null or empty layout.
    ''' </summary>
    Private Shared Function GetNextPersistentBubbleGridZIndex(layout As OMRTemplateLayoutDefinition) As Integer
        If layout Is Nothing Then
            Return 0
        End If

        Dim maxZIndex As Integer = -1
        If layout.Frames IsNot Nothing Then
            For Each frame In layout.Frames
                If frame Is Nothing Then
                    Continue For
                End If
                maxZIndex = Math.Max(maxZIndex, frame.ZIndex)
            Next
        End If
        If layout.Shapes IsNot Nothing Then
            For Each shape In layout.Shapes
                If shape Is Nothing Then
                    Continue For
                End If
                maxZIndex = Math.Max(maxZIndex, shape.ZIndex)
            Next
        End If
        If layout.RegistrationMarks IsNot Nothing Then
            For Each registrationMark In layout.RegistrationMarks
                If registrationMark Is Nothing Then
                    Continue For
                End If
                maxZIndex = Math.Max(maxZIndex, registrationMark.ZIndex)
            Next
        End If
        If layout.BubbleGrids IsNot Nothing Then
            For Each bubbleGrid In layout.BubbleGrids
                If bubbleGrid Is Nothing Then
                    Continue For
                End If
                maxZIndex = Math.Max(maxZIndex, bubbleGrid.ZIndex)
            Next
        End If
        If layout.Texts IsNot Nothing Then
            For Each textItem In layout.Texts
                If textItem Is Nothing Then
                    Continue For
                End If
                maxZIndex = Math.Max(maxZIndex, textItem.ZIndex)
            Next
        End If
        If layout.Lines IsNot Nothing Then
            For Each line In layout.Lines
                If line Is Nothing Then
                    Continue For
                End If
                maxZIndex = Math.Max(maxZIndex, line.ZIndex)
            Next
        End If

        Return maxZIndex + 1
    End Function

    ''' <summary>
    ''' This is a substring test for the bubble-grid marker. It has the same ordinal, case-sensitive
    ''' behaviour as the other checks.
    ''' </summary>
    Private Function IsRuntimeDesignerBubbleGridMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then
            Return False
        End If
        Return jsonMessage.Contains("""runtimeDesignerBubbleGrid""")
    End Function

    ''' <summary>
    ''' Returns the first non-null grid whose Id matches, ignoring case, or Nothing.
    ''' </summary>
    Private Shared Function FindPersistentBubbleGridById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRBubbleGridLayoutItem
        If layout Is Nothing OrElse layout.BubbleGrids Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If
        For Each bubbleGrid In layout.BubbleGrids
            If bubbleGrid IsNot Nothing AndAlso String.Equals(bubbleGrid.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return bubbleGrid
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches the grids in list order and returns the first bubble that
    ''' OMRPageSurface.FindBubbleObjectById finds for the id. It returns Nothing when the inputs are
    ''' missing or no grid holds a match.
    ''' </summary>
    Private Shared Function FindPersistentBubbleObjectById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRBubbleLayoutItem
        If layout Is Nothing OrElse layout.BubbleGrids Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If
        For Each bubbleGrid In layout.BubbleGrids
            Dim foundBubble = OMRPageSurface.FindBubbleObjectById(bubbleGrid, objectId)
            If foundBubble IsNot Nothing Then
                Return foundBubble
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a bubble by grid id and zero-based position in BubbleItems. A negative index, a
    ''' missing grid or list, or an index of Count or more returns Nothing.
    ''' </summary>
    Private Shared Function FindPersistentBubbleObjectByGridIndex(layout As OMRTemplateLayoutDefinition, gridId As String, bubbleIndex As Integer) As OMRBubbleLayoutItem
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(gridId) OrElse bubbleIndex < 0 Then
            Return Nothing
        End If
        Dim bubbleGrid = FindPersistentBubbleGridById(layout, gridId)
        If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleItems Is Nothing OrElse bubbleIndex >= bubbleGrid.BubbleItems.Count Then
            Return Nothing
        End If
        ' The entry is returned as stored, so a null slot in the list also comes back as Nothing.
        Return bubbleGrid.BubbleItems(bubbleIndex)
    End Function

#End Region

End Class
