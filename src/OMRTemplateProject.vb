' Holds a template's serializable state and repairs it into a consistent shape before use.
' EnsureProjectIdentity replaces unparsable IDs, null lists and too-low version numbers.
' EnsureComponentManifest calls it, then works out which component entries must exist from the
' JSON text fields, the present manifest entries and DocumentType. It leaves at most one entry per
' component type and syncs ComponentId with the main component's entry. ApplySheetDimensions fixes
' the page size from SheetType and then rebuilds the manifest, so calling it alone leaves the
' object fully normalized.
Imports System.Text.Json

Public Class OMRTemplateProject
    ''' <summary>
    ''' The defaults already meet the minimums that EnsureProjectIdentity enforces, so a fresh
    ''' instance needs no version repair.
    ''' </summary>
    Public Property FileVersion As Integer = 3
    Public Property PackageVersion As Integer = 1
    ''' <summary>
    ''' IDs are kept as GUID text in the hyphenated "D" format; text that fails Guid.TryParse is
    ''' replaced with a new GUID during normalization.
    ''' </summary>
    Public Property ProjectId As String = Guid.NewGuid().ToString("D")
    Public Property ComponentId As String = Guid.NewGuid().ToString("D")
    Public Property TemplateName As String = String.Empty
    Public Property DocumentType As OMRTemplateDocumentType = OMRTemplateDocumentType.AnswerSheet
    Public Property SheetType As OMRTemplateSheetType = OMRTemplateSheetType.FullA4
    ''' <summary>
    ''' Uses local time; SaveTemplate resets ModifiedAtLocal on every save.
    ''' </summary>
    Public Property CreatedAtLocal As DateTime = DateTime.Now
    Public Property ModifiedAtLocal As DateTime = DateTime.Now
    ''' <summary>
    ''' ApplySheetDimensions overwrites both values: the width is always 210 and the height is 297,
    ''' or 148.5 for HalfA4.
    ''' </summary>
    Public Property PageWidthMm As Double = 210
    Public Property PageHeightMm As Double = 297
    ''' <summary>
    ''' Blank text or "[]" counts as no bubble-sheet content; an object with a Shapes array is also
    ''' scanned for answer-key markers.
    ''' </summary>
    Public Property ObjectsJson As String = "[]"
    Public Property QuestionPaperJson As String = String.Empty
    Public Property AnswerKeyJson As String = String.Empty
    Public Property ComponentManifest As New List(Of OMRTemplateComponentManifestEntry)()
    Public Property ComponentLinks As New List(Of OMRTemplateComponentLink)()

    ''' <summary>
    ''' Safe to repeat. Math.Max only raises versions, so a FileVersion of 2 becomes 3 and a 5 stays
    ''' 5.
    ''' </summary>
    Public Sub EnsureProjectIdentity()
        Dim parsedProjectId As Guid
        If Not Guid.TryParse(ProjectId, parsedProjectId) Then
            ProjectId = Guid.NewGuid().ToString("D")
        End If

        Dim parsedComponentId As Guid
        If Not Guid.TryParse(ComponentId, parsedComponentId) Then
            ComponentId = Guid.NewGuid().ToString("D")
        End If

        If ComponentManifest Is Nothing Then
            ComponentManifest = New List(Of OMRTemplateComponentManifestEntry)()
        End If

        If ComponentLinks Is Nothing Then
            ComponentLinks = New List(Of OMRTemplateComponentLink)()
        End If

        FileVersion = Math.Max(FileVersion, 3)
        PackageVersion = Math.Max(PackageVersion, 1)
    End Sub

    ''' <summary>
    ''' A component counts as present if its content field is non-blank or a present entry already
    ''' lists it. An entry with Present True therefore survives even after its content is cleared,
    ''' while an absent, contentless entry is removed.
    ''' </summary>
    Public Sub EnsureComponentManifest()
        EnsureProjectIdentity()

        Dim hasQuestionPaperContent = Not String.IsNullOrWhiteSpace(QuestionPaperJson)
        Dim normalizedObjectsJson = If(ObjectsJson, String.Empty).Trim()
        Dim hasBubbleSheetContent = normalizedObjectsJson.Length > 0 AndAlso Not String.Equals(normalizedObjectsJson, "[]", StringComparison.Ordinal)
        Dim hasAnswerKeyContent = Not String.IsNullOrWhiteSpace(AnswerKeyJson) OrElse ContainsAnswerKeyMarkers(normalizedObjectsJson)

        hasQuestionPaperContent = hasQuestionPaperContent OrElse HasManifestComponent(OMRTemplateComponentType.QuestionPaper)
        hasBubbleSheetContent = hasBubbleSheetContent OrElse HasManifestComponent(OMRTemplateComponentType.BubbleAnswerSheet)
        hasAnswerKeyContent = hasAnswerKeyContent OrElse HasManifestComponent(OMRTemplateComponentType.AnswerKeyMap)

        ' The main component is always forced present: QuestionPaper forces the question-paper
        ' entry, and any other DocumentType forces the bubble-sheet entry.
        If DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            hasQuestionPaperContent = True
        Else
            hasBubbleSheetContent = True
        End If

        ' Only the main component is offered ComponentId as its preferred ID; the other entries
        ' keep a valid ID or get a new one, and AnswerKeyMap never gets a preferred ID.
        EnsureManifestEntry(OMRTemplateComponentType.QuestionPaper, hasQuestionPaperContent, If(DocumentType = OMRTemplateDocumentType.QuestionPaper, ComponentId, String.Empty))
        EnsureManifestEntry(OMRTemplateComponentType.BubbleAnswerSheet, hasBubbleSheetContent, If(DocumentType = OMRTemplateDocumentType.AnswerSheet, ComponentId, String.Empty))
        EnsureManifestEntry(OMRTemplateComponentType.AnswerKeyMap, hasAnswerKeyContent, String.Empty)

        ' This reads the ID back in canonical form. If DocumentType is neither QuestionPaper nor
        ' AnswerSheet, the bubble-sheet entry keeps its own ID and ComponentId takes that value
        ' instead.
        If DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            ComponentId = GetManifestComponentId(OMRTemplateComponentType.QuestionPaper, ComponentId)
        Else
            ComponentId = GetManifestComponentId(OMRTemplateComponentType.BubbleAnswerSheet, ComponentId)
        End If
    End Sub

    ''' <summary>
    ''' Null entries and entries with Present False are ignored.
    ''' </summary>
    Private Function HasManifestComponent(componentType As OMRTemplateComponentType) As Boolean
        For Each entry In ComponentManifest
            If entry IsNot Nothing AndAlso entry.Present AndAlso entry.ComponentType = componentType Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Expects a root object whose Shapes property, matched in any casing, is an array. It returns
    ''' True at the first shape with IsAnswerMapMarker set to the JSON literal true, or with a
    ''' non-blank string BubbleCorrectionSourceBubbleId.
    ''' </summary>
    Private Function ContainsAnswerKeyMarkers(layoutJson As String) As Boolean
        If String.IsNullOrWhiteSpace(layoutJson) OrElse String.Equals(layoutJson.Trim(), "[]", StringComparison.Ordinal) Then
            Return False
        End If

        ' Malformed JSON counts as having no markers, so normalization does not fail on bad layout
        ' text.
        Try
            Using doc = JsonDocument.Parse(layoutJson)
                Dim shapesElement As JsonElement
                If Not TryGetJsonPropertyIgnoreCase(doc.RootElement, "Shapes", shapesElement) OrElse shapesElement.ValueKind <> JsonValueKind.Array Then
                    Return False
                End If

                For Each shapeElement In shapesElement.EnumerateArray()
                    Dim answerMapMarkerElement As JsonElement
                    If TryGetJsonPropertyIgnoreCase(shapeElement, "IsAnswerMapMarker", answerMapMarkerElement) AndAlso answerMapMarkerElement.ValueKind = JsonValueKind.True Then
                        Return True
                    End If

                    Dim sourceBubbleIdElement As JsonElement
                    If TryGetJsonPropertyIgnoreCase(shapeElement, "BubbleCorrectionSourceBubbleId", sourceBubbleIdElement) AndAlso sourceBubbleIdElement.ValueKind = JsonValueKind.String AndAlso
                       Not String.IsNullOrWhiteSpace(sourceBubbleIdElement.GetString()) Then
                        Return True
                    End If
                Next
            End Using
        Catch
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Matching ignores case, and the first match in document order wins; for a non-object element
    ''' the method returns False and leaves value untouched.
    ''' </summary>
    Private Shared Function TryGetJsonPropertyIgnoreCase(element As JsonElement, propertyName As String, ByRef value As JsonElement) As Boolean
        If element.ValueKind <> JsonValueKind.Object Then
            Return False
        End If

        For Each child In element.EnumerateObject()
            If String.Equals(child.Name, propertyName, StringComparison.OrdinalIgnoreCase) Then
                value = child.Value
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Leaves zero or one entry of componentType and keeps the position of the first occurrence.
    ''' Example for type A: [A, null, B, A] becomes [A, B, A] after null removal, the first A is at
    ''' index 0, and the later A is removed, giving [A, B].
    ''' </summary>
    Private Sub EnsureManifestEntry(componentType As OMRTemplateComponentType, shouldBePresent As Boolean, preferredComponentId As String)
        Dim existingIndex = -1
        ' Removes items back to front, so a removal does not shift indexes that have not yet been
        ' visited.
        For index = ComponentManifest.Count - 1 To 0 Step -1
            If ComponentManifest(index) Is Nothing Then
                ComponentManifest.RemoveAt(index)
            End If
        Next

        For index = 0 To ComponentManifest.Count - 1
            If ComponentManifest(index).ComponentType = componentType Then
                existingIndex = index
                Exit For
            End If
        Next

        If existingIndex >= 0 Then
            ' Stopping at existingIndex + 1 removes the duplicates without moving the kept entry,
            ' so existingIndex stays valid.
            For index = ComponentManifest.Count - 1 To existingIndex + 1 Step -1
                If ComponentManifest(index).ComponentType = componentType Then
                    ComponentManifest.RemoveAt(index)
                End If
            Next
        End If

        If Not shouldBePresent Then
            If existingIndex >= 0 AndAlso existingIndex < ComponentManifest.Count Then
                ComponentManifest.RemoveAt(existingIndex)
            End If
            Return
        End If

        Dim entry As OMRTemplateComponentManifestEntry
        If existingIndex >= 0 AndAlso existingIndex < ComponentManifest.Count Then
            entry = ComponentManifest(existingIndex)
        Else
            ' New entries are appended at the end of the manifest.
            entry = New OMRTemplateComponentManifestEntry() With {.ComponentType = componentType}
            ComponentManifest.Add(entry)
        End If

        Dim parsedComponentId As Guid
        ' A valid preferred ID always wins and is stored in "D" form; otherwise an existing valid
        ' ID is kept, or a fresh GUID is assigned.
        If Guid.TryParse(preferredComponentId, parsedComponentId) Then
            entry.ComponentId = parsedComponentId.ToString("D")
        Else
            Dim existingComponentId As Guid
            If Not Guid.TryParse(entry.ComponentId, existingComponentId) Then
                entry.ComponentId = Guid.NewGuid().ToString("D")
            End If
        End If

        ' A reused entry that was marked absent is switched back to present.
        entry.Present = True
    End Sub

    ''' <summary>
    ''' Returns the first present entry of the type, or fallbackId if there is none.
    ''' </summary>
    Private Function GetManifestComponentId(componentType As OMRTemplateComponentType, fallbackId As String) As String
        For Each entry In ComponentManifest
            If entry IsNot Nothing AndAlso entry.Present AndAlso entry.ComponentType = componentType Then
                Return entry.ComponentId
            End If
        Next

        Return fallbackId
    End Function

    ''' <summary>
    ''' A QuestionPaper is always forced to FullA4. HalfA4 gives 148.5 mm, half of 297. The method
    ''' ends by rebuilding the manifest.
    ''' </summary>
    Public Sub ApplySheetDimensions()
        EnsureProjectIdentity()

        If DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            SheetType = OMRTemplateSheetType.FullA4
        End If

        PageWidthMm = 210.0R
        PageHeightMm = If(SheetType = OMRTemplateSheetType.HalfA4, 148.5R, 297.0R)
        EnsureComponentManifest()
    End Sub
End Class
