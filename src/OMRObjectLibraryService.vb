' Saves chosen objects from a template layout as a reusable library file on disk. SaveSelection is
' the entry point. It normalizes the selected ids, then lets one Add helper per object kind copy
' matching objects into a package, each serialized to its own JSON string. For answer-key marks it
' instead copies every registration mark and highlight shape in the layout. It then orders the
' items, records the selection's top-left origin in millimetres by re-finding each item in the
' layout, and writes the package as indented JSON into a per-category folder under local
' application data.
Imports System.IO
Imports System.Text
Imports System.Text.Json

Public NotInheritable Class OMRObjectLibraryService

    ''' <summary>
    ''' Private constructor: every member is shared, so no instance is needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Recomputed on each read as LocalApplicationData\OMRSheetDesigner\ObjectLibrary; each saved
    ''' package goes into a category subfolder below it.
    ''' </summary>
    Public Shared ReadOnly Property LibraryRootFolder As String
        Get
            Return System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "OMRSheetDesigner",
                "ObjectLibrary")
        End Get
    End Property

    ''' <summary>
    ''' Returns True only after a file has been written, with savedFilePath and savedObjectCount
    ''' filled in. Returns False without writing when layout or the id list is null, no usable id
    ''' remains, the filter matches nothing, or an answer-key save lacks either a registration mark
    ''' or a highlight shape. File system and serialization errors are not caught here and reach the
    ''' caller.
    ''' </summary>
    Public Shared Function SaveSelection(
        layout As OMRTemplateLayoutDefinition,
        selectedObjectIds As IEnumerable(Of String),
        filter As OMRObjectLibrarySaveFilter,
        displayName As String,
        ByRef savedFilePath As String,
        ByRef savedObjectCount As Integer) As Boolean

        ' Outputs are reset first, so each False return leaves an empty path and a zero count.
        savedFilePath = String.Empty
        savedObjectCount = 0

        If layout Is Nothing OrElse selectedObjectIds Is Nothing Then Return False

        ' Ids are trimmed, blanks are dropped and duplicates merge ignoring case, so " Q1 " and
        ' "q1" count once. Layout ids are matched as stored, without trimming.
        Dim selectedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each id In selectedObjectIds
            Dim normalizedId = If(id, String.Empty).Trim()

            If normalizedId.Length > 0 Then
                selectedIds.Add(normalizedId)
            End If
        Next

        ' Even the answer-key save, which ignores which ids were chosen, needs at least one
        ' non-blank id to get past here.
        If selectedIds.Count = 0 Then Return False

        ' The category sets both the stored category and the subfolder. A blank name is replaced
        ' later, once the item count is known, because the default name includes it.
        Dim package As New OMRObjectLibraryPackage() With {
            .DisplayName = If(displayName, String.Empty).Trim(),
            .Category = GetCategoryName(filter),
            .CreatedUtc = DateTime.UtcNow,
            .SourceLayoutSchemaVersion = layout.SchemaVersion
        }

        ' Answer-key saves take all registration marks and highlight shapes in the layout
        ' regardless of selection. Other filters go through every kind helper, and each helper
        ' decides from the filter whether it contributes.
        If filter = OMRObjectLibrarySaveFilter.AnswerKeyMarks Then
            AddCompleteAnswerKeyPackage(package.Items, layout)
        Else
            AddFrames(package.Items, layout.Frames, selectedIds, filter)
            AddShapes(package.Items, layout.Shapes, selectedIds, filter)
            AddRegistrationMarks(package.Items, layout.RegistrationMarks, selectedIds, filter)
            AddMachineCodes(package.Items, layout.MachineCodes, selectedIds, filter)
            AddImages(package.Items, layout.Images, selectedIds, filter)
            AddBubbleGrids(package.Items, layout.BubbleGrids, selectedIds, filter)
            AddTexts(package.Items, layout.Texts, selectedIds, filter)
            AddLines(package.Items, layout.Lines, selectedIds, filter)
        End If

        ' An answer-key package needs both parts: at least one registration mark and at least one
        ' shape whose id or name starts with the highlight prefix. Otherwise nothing is saved.
        If filter = OMRObjectLibrarySaveFilter.AnswerKeyMarks Then
            Dim answerKeyRegistrationMarkCount = 0
            Dim answerKeyShapeMarkCount = 0

            For Each packageItem In package.Items
                If packageItem Is Nothing Then Continue For

                If String.Equals(packageItem.ObjectKind, "RegistrationMark", StringComparison.OrdinalIgnoreCase) Then
                    answerKeyRegistrationMarkCount += 1
                ElseIf String.Equals(packageItem.ObjectKind, "Shape", StringComparison.OrdinalIgnoreCase) AndAlso
                       (If(packageItem.SourceId, String.Empty).StartsWith("bubblehighlight_", StringComparison.OrdinalIgnoreCase) OrElse
                        If(packageItem.SourceName, String.Empty).StartsWith("BubbleHighlight_", StringComparison.OrdinalIgnoreCase)) Then
                    answerKeyShapeMarkCount += 1
                End If
            Next

            If answerKeyRegistrationMarkCount = 0 OrElse answerKeyShapeMarkCount = 0 Then
                Return False
            End If
        End If

        ' Catches a filter that matched none of the selected objects, e.g. the Lines filter when
        ' only frames were selected.
        If package.Items.Count = 0 Then Return False

        ' Orders items by ascending z-index, then by name ignoring case, with null entries last.
        ' For example (z1 "Z"), (z2 "B"), (z1 "a") sort as a, Z, B.
        package.Items.Sort(Function(leftItem, rightItem)
                               If leftItem Is Nothing AndAlso rightItem Is Nothing Then Return 0
                               If leftItem Is Nothing Then Return 1
                               If rightItem Is Nothing Then Return -1

                               Dim zCompare = leftItem.SourceZIndex.CompareTo(rightItem.SourceZIndex)
                               If zCompare <> 0 Then Return zCompare

                               Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.SourceName, rightItem.SourceName)
                           End Function)

        Dim originFound As Boolean = False
        Dim originX As Double = 0
        Dim originY As Double = 0

        ' The origin is the smallest left and smallest top among items still found in the layout.
        ' If none resolve, the package keeps its default origin values.
        CalculateSelectionOrigin(layout, package.Items, originFound, originX, originY)

        If originFound Then
            package.OriginXmm = originX
            package.OriginYmm = originY
        End If

        ' The count is taken after filtering and checks, so it matches the items actually written.
        package.ObjectCount = package.Items.Count

        If package.DisplayName.Length = 0 Then
            package.DisplayName = CreateDefaultDisplayName(filter, package.ObjectCount)
        End If

        ' Directory.CreateDirectory does nothing when the folder exists, so repeated saves reuse
        ' the category folder.
        Dim categoryFolder = Path.Combine(LibraryRootFolder, package.Category)
        Directory.CreateDirectory(categoryFolder)

        Dim baseFileName = SanitizeFileName(package.DisplayName)
        ' Keeps a non-empty base name so the file never consists of the extension alone.
        If baseFileName.Length = 0 Then baseFileName = "SavedObject"

        ' Existing files are never overwritten; a clashing name gets a numeric suffix instead.
        Dim filePath = CreateUniqueFilePath(categoryFolder, baseFileName, ".omrobject")

        Dim options As New JsonSerializerOptions() With {
            .WriteIndented = True
        }

        ' The package is written as indented JSON in UTF-8 without a byte-order mark. Each item's
        ' object data sits inside it as a nested JSON string.
        Dim serializedJson = JsonSerializer.Serialize(package, options)
        File.WriteAllText(filePath, serializedJson, New UTF8Encoding(False))

        savedFilePath = filePath
        savedObjectCount = package.ObjectCount

        Return True
    End Function

    ''' <summary>
    ''' Fills an answer-key package from the whole layout rather than the selection. It adds all
    ''' non-null registration marks first, then every shape IsAnswerKeyMarkShape accepts. If the
    ''' layout has no shape list, only the marks are added.
    ''' </summary>
    Private Shared Sub AddCompleteAnswerKeyPackage(
        target As List(Of OMRObjectLibraryItem),
        layout As OMRTemplateLayoutDefinition)

        If target Is Nothing OrElse layout Is Nothing Then Exit Sub

        If layout.RegistrationMarks IsNot Nothing Then
            For Each item In layout.RegistrationMarks
                If item Is Nothing Then Continue For

                target.Add(CreateItem(
                    "RegistrationMark",
                    item.Id,
                    item.Name,
                    item.ZIndex,
                    item))
            Next
        End If

        If layout.Shapes Is Nothing Then Exit Sub

        For Each item In layout.Shapes
            If item Is Nothing OrElse Not IsAnswerKeyMarkShape(item) Then Continue For

            target.Add(CreateItem(
                "Shape",
                item.Id,
                item.Name,
                item.ZIndex,
                item))
        Next
    End Sub

    ''' <summary>
    ''' Frames are included only by the AllSelected filter; no other filter reaches them.
    ''' </summary>
    Private Shared Sub AddFrames(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRFrameLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        If filter <> OMRObjectLibrarySaveFilter.AllSelected OrElse source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For
            target.Add(CreateItem("Frame", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' Shapes split into plain shapes and answer-key highlights. The Shapes filter takes only plain
    ''' ones, AnswerKeyMarks only highlights, and AllSelected both. Other filters contribute no
    ''' shapes.
    ''' </summary>
    Private Shared Sub AddShapes(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRShapeLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        Select Case filter
            Case OMRObjectLibrarySaveFilter.AllSelected,
                 OMRObjectLibrarySaveFilter.Shapes,
                 OMRObjectLibrarySaveFilter.AnswerKeyMarks
                ' Supported.
            Case Else
                Exit Sub
        End Select

        If source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For

            Dim isAnswerKeyMark = IsAnswerKeyMarkShape(item)

            If filter = OMRObjectLibrarySaveFilter.Shapes AndAlso isAnswerKeyMark Then Continue For
            If filter = OMRObjectLibrarySaveFilter.AnswerKeyMarks AndAlso Not isAnswerKeyMark Then Continue For

            target.Add(CreateItem("Shape", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' A highlight is recognized when its trimmed id or name starts with the highlight prefix,
    ''' compared ignoring case. So an id of "  BUBBLEHIGHLIGHT_3" qualifies.
    ''' </summary>
    Private Shared Function IsAnswerKeyMarkShape(item As OMRShapeLayoutItem) As Boolean
        If item Is Nothing Then Return False

        Dim itemId = If(item.Id, String.Empty).Trim()
        Dim itemName = If(item.Name, String.Empty).Trim()

        Return itemId.StartsWith("bubblehighlight_", StringComparison.OrdinalIgnoreCase) OrElse
               itemName.StartsWith("BubbleHighlight_", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Adds selected registration marks under AllSelected, RegistrationMarks or AnswerKeyMarks;
    ''' other filters add none.
    ''' </summary>
    Private Shared Sub AddRegistrationMarks(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRRegistrationMarkLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        If filter <> OMRObjectLibrarySaveFilter.AllSelected AndAlso
           filter <> OMRObjectLibrarySaveFilter.RegistrationMarks AndAlso
           filter <> OMRObjectLibrarySaveFilter.AnswerKeyMarks Then
            Exit Sub
        End If

        If source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For
            target.Add(CreateItem("RegistrationMark", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' Adds selected machine codes only under AllSelected or MachineCodes.
    ''' </summary>
    Private Shared Sub AddMachineCodes(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRMachineCodeLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        If filter <> OMRObjectLibrarySaveFilter.AllSelected AndAlso
           filter <> OMRObjectLibrarySaveFilter.MachineCodes Then
            Exit Sub
        End If

        If source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For
            target.Add(CreateItem("MachineCode", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' Adds selected images only under AllSelected or Images.
    ''' </summary>
    Private Shared Sub AddImages(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRImageLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        If filter <> OMRObjectLibrarySaveFilter.AllSelected AndAlso
           filter <> OMRObjectLibrarySaveFilter.Images Then
            Exit Sub
        End If

        If source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For
            target.Add(CreateItem("Image", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' Adds selected bubble grids only under AllSelected or BubbleGrids.
    ''' </summary>
    Private Shared Sub AddBubbleGrids(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRBubbleGridLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        If filter <> OMRObjectLibrarySaveFilter.AllSelected AndAlso
           filter <> OMRObjectLibrarySaveFilter.BubbleGrids Then
            Exit Sub
        End If

        If source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For
            target.Add(CreateItem("BubbleGrid", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' Text objects are saved under the Labels filter and category, but their stored kind is
    ''' "Text".
    ''' </summary>
    Private Shared Sub AddTexts(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRTextLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        If filter <> OMRObjectLibrarySaveFilter.AllSelected AndAlso
           filter <> OMRObjectLibrarySaveFilter.Labels Then
            Exit Sub
        End If

        If source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For
            target.Add(CreateItem("Text", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' Adds selected lines only under AllSelected or Lines.
    ''' </summary>
    Private Shared Sub AddLines(
        target As List(Of OMRObjectLibraryItem),
        source As List(Of OMRLineLayoutItem),
        selectedIds As HashSet(Of String),
        filter As OMRObjectLibrarySaveFilter)

        If filter <> OMRObjectLibrarySaveFilter.AllSelected AndAlso
           filter <> OMRObjectLibrarySaveFilter.Lines Then
            Exit Sub
        End If

        If source Is Nothing Then Exit Sub

        For Each item In source
            If item Is Nothing OrElse Not selectedIds.Contains(item.Id) Then Continue For
            target.Add(CreateItem("Line", item.Id, item.Name, item.ZIndex, item))
        Next
    End Sub

    ''' <summary>
    ''' Wraps one layout object as a library item: a kind label, id and name (null becomes empty),
    ''' the z-index used for sorting, and the object serialized with default options as a compact
    ''' JSON string using type T. The kind label must match a case in CalculateSelectionOrigin, or
    ''' the item adds nothing to the origin.
    ''' </summary>
    Private Shared Function CreateItem(Of T)(
        objectKind As String,
        sourceId As String,
        sourceName As String,
        sourceZIndex As Integer,
        modelObject As T) As OMRObjectLibraryItem

        Return New OMRObjectLibraryItem() With {
            .ObjectKind = objectKind,
            .SourceId = If(sourceId, String.Empty),
            .SourceName = If(sourceName, String.Empty),
            .SourceZIndex = sourceZIndex,
            .ObjectJson = JsonSerializer.Serialize(modelObject)
        }
    End Function

    ''' <summary>
    ''' Finds the selection's top-left corner in millimetres. It looks each item up again in the
    ''' layout by kind and id, then takes the minimum left and minimum top separately. For example,
    ''' a frame at left 10, top 30 and a line from (25, 5) to (15, 40) give an origin of (10, 5).
    ''' Items with an unknown kind or an id no longer in the layout are skipped.
    ''' </summary>
    Private Shared Sub CalculateSelectionOrigin(
        layout As OMRTemplateLayoutDefinition,
        items As List(Of OMRObjectLibraryItem),
        ByRef originFound As Boolean,
        ByRef originX As Double,
        ByRef originY As Double)

        originFound = False
        originX = 0
        originY = 0

        If layout Is Nothing OrElse items Is Nothing Then Exit Sub

        For Each item In items
            If item Is Nothing Then Continue For

            Dim x As Double = 0
            Dim y As Double = 0
            Dim hasOrigin As Boolean = False

            ' Kind names are compared case-sensitively here, so they must equal the exact labels
            ' passed to CreateItem.
            Select Case item.ObjectKind
                Case "Frame"
                    Dim source = FindFrame(layout, item.SourceId)
                    If source IsNot Nothing Then
                        x = source.LeftMm
                        y = source.TopMm
                        hasOrigin = True
                    End If

                Case "Shape"
                    Dim source = FindShape(layout, item.SourceId)
                    If source IsNot Nothing Then
                        x = source.LeftMm
                        y = source.TopMm
                        hasOrigin = True
                    End If

                Case "RegistrationMark"
                    Dim source = FindRegistrationMark(layout, item.SourceId)
                    If source IsNot Nothing Then
                        x = source.LeftMm
                        y = source.TopMm
                        hasOrigin = True
                    End If

                Case "MachineCode"
                    Dim source = FindMachineCode(layout, item.SourceId)
                    If source IsNot Nothing Then
                        x = source.LeftMm
                        y = source.TopMm
                        hasOrigin = True
                    End If

                Case "Image"
                    Dim source = FindImage(layout, item.SourceId)
                    If source IsNot Nothing Then
                        x = source.LeftMm
                        y = source.TopMm
                        hasOrigin = True
                    End If

                Case "BubbleGrid"
                    Dim source = FindBubbleGrid(layout, item.SourceId)
                    If source IsNot Nothing Then
                        x = source.LeftMm
                        y = source.TopMm
                        hasOrigin = True
                    End If

                Case "Text"
                    Dim source = FindText(layout, item.SourceId)
                    If source IsNot Nothing Then
                        x = source.LeftMm
                        y = source.TopMm
                        hasOrigin = True
                    End If

                ' Lines have no left/top, so their origin is the smaller X and smaller Y of the
                ' two endpoints, whichever direction the line runs.
                Case "Line"
                    Dim source = FindLine(layout, item.SourceId)

                    If source IsNot Nothing Then
                        x = Math.Min(source.StartXmm, source.EndXmm)
                        y = Math.Min(source.StartYmm, source.EndYmm)
                        hasOrigin = True
                    End If
            End Select

            If Not hasOrigin Then Continue For

            ' The first resolved item seeds the minimum, so the starting zeros never pull the
            ' result toward the page corner.
            If Not originFound Then
                originX = x
                originY = y
                originFound = True

            Else
                originX = Math.Min(originX, x)
                originY = Math.Min(originY, y)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each Find helper returns the first non-null object whose id matches ignoring case, or
    ''' Nothing when the list is missing or has no match. Each needs a non-null layout, which
    ''' CalculateSelectionOrigin has already checked.
    ''' </summary>
    Private Shared Function FindFrame(layout As OMRTemplateLayoutDefinition, id As String) As OMRFrameLayoutItem
        If layout.Frames Is Nothing Then Return Nothing

        For Each item In layout.Frames
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function FindShape(layout As OMRTemplateLayoutDefinition, id As String) As OMRShapeLayoutItem
        If layout.Shapes Is Nothing Then Return Nothing

        For Each item In layout.Shapes
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function FindRegistrationMark(layout As OMRTemplateLayoutDefinition, id As String) As OMRRegistrationMarkLayoutItem
        If layout.RegistrationMarks Is Nothing Then Return Nothing

        For Each item In layout.RegistrationMarks
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function FindMachineCode(layout As OMRTemplateLayoutDefinition, id As String) As OMRMachineCodeLayoutItem
        If layout.MachineCodes Is Nothing Then Return Nothing

        For Each item In layout.MachineCodes
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function FindImage(layout As OMRTemplateLayoutDefinition, id As String) As OMRImageLayoutItem
        If layout.Images Is Nothing Then Return Nothing

        For Each item In layout.Images
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function FindBubbleGrid(layout As OMRTemplateLayoutDefinition, id As String) As OMRBubbleGridLayoutItem
        If layout.BubbleGrids Is Nothing Then Return Nothing

        For Each item In layout.BubbleGrids
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function FindText(layout As OMRTemplateLayoutDefinition, id As String) As OMRTextLayoutItem
        If layout.Texts Is Nothing Then Return Nothing

        For Each item In layout.Texts
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function FindLine(layout As OMRTemplateLayoutDefinition, id As String) As OMRLineLayoutItem
        If layout.Lines Is Nothing Then Return Nothing

        For Each item In layout.Lines
            If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the filter to the name used for both the folder and the package category. AllSelected
    ''' and any unlisted value map to Components.
    ''' </summary>
    Private Shared Function GetCategoryName(filter As OMRObjectLibrarySaveFilter) As String
        Select Case filter
            Case OMRObjectLibrarySaveFilter.Lines : Return "Lines"
            Case OMRObjectLibrarySaveFilter.Labels : Return "Labels"
            Case OMRObjectLibrarySaveFilter.BubbleGrids : Return "BubbleGrids"
            Case OMRObjectLibrarySaveFilter.MachineCodes : Return "MachineCodes"
            Case OMRObjectLibrarySaveFilter.Shapes : Return "Shapes"
            Case OMRObjectLibrarySaveFilter.Images : Return "Images"
            Case OMRObjectLibrarySaveFilter.RegistrationMarks : Return "RegistrationMarks"
            Case OMRObjectLibrarySaveFilter.AnswerKeyMarks : Return "AnswerKeyMarks"
            Case Else : Return "Components"
        End Select
    End Function

    ''' <summary>
    ''' One object gives the category with trailing "s" characters removed plus " Preset", e.g.
    ''' Lines becomes "Line Preset". Otherwise the name shows the count, e.g. three shapes give
    ''' "Shapes - 3 Objects".
    ''' </summary>
    Private Shared Function CreateDefaultDisplayName(filter As OMRObjectLibrarySaveFilter, objectCount As Integer) As String
        Dim category = GetCategoryName(filter)

        If objectCount = 1 Then
            Return category.TrimEnd("s"c) & " Preset"
        End If

        Return category & " - " & objectCount.ToString() & " Objects"
    End Function

    ''' <summary>
    ''' Replaces each character the platform forbids in file names with an underscore, then trims,
    ''' e.g. "Q1/Q2" becomes "Q1_Q2".
    ''' </summary>
    Private Shared Function SanitizeFileName(value As String) As String
        Dim result = If(value, String.Empty).Trim()
        Dim invalidChars = Path.GetInvalidFileNameChars()

        For Each invalidChar In invalidChars
            result = result.Replace(invalidChar, "_"c)
        Next

        Return result.Trim()
    End Function

    ''' <summary>
    ''' Tries the plain name first, then base_2, base_3 and so on, returning the first path not
    ''' currently on disk. With "Shapes Preset.omrobject" and "Shapes Preset_2.omrobject" present,
    ''' it returns "Shapes Preset_3.omrobject". The loop ends only when a free name is found.
    ''' </summary>
    Private Shared Function CreateUniqueFilePath(folder As String, baseFileName As String, extension As String) As String
        Dim candidate = Path.Combine(folder, baseFileName & extension)
        If Not File.Exists(candidate) Then Return candidate

        Dim counter = 2

        Do
            candidate = Path.Combine(folder, baseFileName & "_" & counter.ToString() & extension)

            If Not File.Exists(candidate) Then
                Return candidate
            End If

            counter += 1
        Loop
    End Function

End Class
