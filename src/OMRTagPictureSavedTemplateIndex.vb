' Scans the templates folder for *.omrtemplate files and indexes each one whose layout holds an
' image flagged as a tag picture with a non-blank tag. Each such file becomes an Entry holding the
' tag, display name, full path, letter and preview data. A template file either wraps its layout
' as a JSON string in ObjectsJson or is itself the layout with Images at its root, and
' ReadLayoutJson handles both forms. Discover builds the list for browsing, and
' BuildGradingSnapshot later rereads a chosen entry's file, confirms its tag is still there and
' exports grading JSON. Property lookups go through GetProperty, which tolerates differences in
' name case.
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class OMRTagPictureSavedTemplateIndex

    ''' <summary>
    ''' Holds one row per indexed template; every string defaults to empty rather than Nothing.
    ''' </summary>
    Public NotInheritable Class Entry
        Public Property TagValue As String = String.Empty
        Public Property TemplateName As String = String.Empty
        Public Property FilePath As String = String.Empty
        Public Property TagLetter As String = String.Empty
        Public Property PreviewImageBase64 As String = String.Empty
    End Class

    ''' <summary>
    ''' The class has only shared members and cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' skipped counts the files that threw I/O, access, JSON or invalid-operation errors. Files
    ''' that lack a layout, an Images array or a qualifying tag picture are left out without being
    ''' counted, and other exception types propagate to the caller.
    ''' </summary>
    Public Shared Function Discover(ByRef skipped As Integer) As List(Of Entry)
        skipped = 0
        Dim items As New List(Of Entry)()
        Dim folder As String = OMRTemplateStorage.GetTemplatesFolderPath()
        ' A missing folder yields an empty list with skipped at zero.
        If Not Directory.Exists(folder) Then Return items

        For Each templateFile As String In Directory.EnumerateFiles(folder, "*.omrtemplate", SearchOption.TopDirectoryOnly)
            Try
                Dim text As String = File.ReadAllText(templateFile, System.Text.Encoding.UTF8)
                Dim layoutJson As String = ReadLayoutJson(text)
                If layoutJson.Length = 0 Then
                    Continue For
                End If

                Using doc As JsonDocument = JsonDocument.Parse(layoutJson)
                    Dim imagesElement As JsonElement
                    If Not GetProperty(doc.RootElement, "Images", imagesElement) OrElse imagesElement.ValueKind <> JsonValueKind.Array Then
                        Continue For
                    End If

                    Dim marker As String = String.Empty
                    Dim markerLetter As String = String.Empty
                    Dim previewBase64 As String = String.Empty
                    ' The first image wins if its IsTagPicture is the JSON literal true (not the
                    ' string "true") and its TagPictureTag is a non-blank string. Exit For ignores
                    ' any later tag pictures, while the letter and preview are optional and stay
                    ' empty when absent or not strings.
                    For Each img As JsonElement In imagesElement.EnumerateArray()
                        Dim isTagElement As JsonElement
                        If Not GetProperty(img, "IsTagPicture", isTagElement) OrElse isTagElement.ValueKind <> JsonValueKind.True Then
                            Continue For
                        End If

                        Dim tagElement As JsonElement
                        If Not GetProperty(img, "TagPictureTag", tagElement) OrElse tagElement.ValueKind <> JsonValueKind.String Then
                            Continue For
                        End If
                        ' Appending String.Empty turns a Nothing into an empty string before Trim.
                        marker = (tagElement.GetString() & String.Empty).Trim()
                        If marker.Length = 0 Then
                            Continue For
                        End If
                        Dim letterElement As JsonElement
                        If GetProperty(img, "TagPictureLetter", letterElement) AndAlso letterElement.ValueKind = JsonValueKind.String Then
                            markerLetter = (letterElement.GetString() & String.Empty).Trim()
                        End If
                        Dim dataElement As JsonElement
                        If GetProperty(img, "ImageDataBase64", dataElement) AndAlso dataElement.ValueKind = JsonValueKind.String Then
                            previewBase64 = dataElement.GetString() & String.Empty
                        End If
                        Exit For
                    Next

                    ' If no image qualified, the file produces no entry.
                    If marker.Length = 0 Then
                        Continue For
                    End If

                    ' The display name falls back to the file name without its extension. A
                    ' non-blank TemplateName at the root of the outer file text, not the layout,
                    ' overrides it.
                    Dim templateName As String = Path.GetFileNameWithoutExtension(templateFile)
                    Using metadataDoc As JsonDocument = JsonDocument.Parse(text)
                        Dim nameElement As JsonElement
                        If GetProperty(metadataDoc.RootElement, "TemplateName", nameElement) AndAlso nameElement.ValueKind = JsonValueKind.String Then
                            Dim value As String = (nameElement.GetString() & String.Empty).Trim()
                            If value.Length > 0 Then
                                templateName = value
                            End If
                        End If
                    End Using

                    ' Storing the full path lets BuildGradingSnapshot reread the file regardless
                    ' of the current directory.
                    items.Add(New Entry With {.TagValue = marker, .TemplateName = templateName, .FilePath = Path.GetFullPath(templateFile), .TagLetter = markerLetter, .PreviewImageBase64 = previewBase64})
                End Using
            Catch ex As IOException
                skipped += 1
            Catch ex As UnauthorizedAccessException
                skipped += 1
            Catch ex As JsonException
                skipped += 1
            Catch ex As InvalidOperationException
                skipped += 1
            End Try
        Next

        ' Entries are sorted by tag using ordinal ignore-case and then by name using the current
        ' culture. For example, tags "a" and "A" tie, so their template names decide the order.
        Return items _
            .OrderBy(Function(e As Entry) e.TagValue, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(e As Entry) e.TemplateName, StringComparer.CurrentCultureIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Rereads the file rather than trusting the indexed data, then deserializes the layout with
    ''' case-insensitive property names. It requires some tag picture whose trimmed tag equals
    ''' entry.TagValue ignoring case, otherwise it throws InvalidDataException, so a file edited
    ''' after Discover is never exported under a stale tag. File and JSON errors propagate.
    ''' </summary>
    Public Shared Function BuildGradingSnapshot(entry As Entry) As String
        If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
        Dim layoutJson As String = ReadLayoutJson(File.ReadAllText(entry.FilePath, System.Text.Encoding.UTF8))
        If layoutJson.Length = 0 Then
            Throw New InvalidDataException("The exam file does not contain an answer sheet design.")
        End If

        Dim layout As OMRTemplateLayoutDefinition =
            JsonSerializer.Deserialize(Of OMRTemplateLayoutDefinition)(layoutJson, New JsonSerializerOptions With {
                .PropertyNameCaseInsensitive = True
            })
        If layout Is Nothing OrElse layout.Images Is Nothing OrElse
           Not layout.Images.Any(Function(img As OMRImageLayoutItem) img IsNot Nothing AndAlso img.IsTagPicture AndAlso
                                 String.Equals((img.TagPictureTag & String.Empty).Trim(), entry.TagValue, StringComparison.OrdinalIgnoreCase)) Then
            Throw New InvalidDataException("The saved model TagPicture changed after indexing.")
        End If
        Return OMRGradingPackageJsonExporter.BuildJson(layout)
    End Function

    ''' <summary>
    ''' Returns the layout text: the string value of ObjectsJson when that property exists (empty if
    ''' it is not a string), otherwise the whole text if the root has Images, otherwise empty. For
    ''' example, {"ObjectsJson":"{\"Images\":[]}"} yields {"Images":[]}, and invalid JSON throws the
    ''' JsonException that Discover counts.
    ''' </summary>
    Private Shared Function ReadLayoutJson(fileText As String) As String
        Using doc As JsonDocument = JsonDocument.Parse(fileText)
            Dim root As JsonElement = doc.RootElement
            Dim objectsJson As JsonElement
            If root.ValueKind <> JsonValueKind.Object Then Return String.Empty
            If GetProperty(root, "ObjectsJson", objectsJson) Then
                If objectsJson.ValueKind <> JsonValueKind.String Then Return String.Empty
                Return objectsJson.GetString() & String.Empty
            End If
            Dim images As JsonElement
            If GetProperty(root, "Images", images) Then Return fileText
            Return String.Empty
        End Using
    End Function

    ''' <summary>
    ''' Tries an exact-case TryGetProperty first, then returns the first property in document order
    ''' whose name matches ignoring case. Non-object elements return False, so TryGetProperty, which
    ''' throws on non-objects, is never reached for them.
    ''' </summary>
    Private Shared Function GetProperty(element As JsonElement, name As String, ByRef result As JsonElement) As Boolean
        If element.ValueKind <> JsonValueKind.Object Then Return False
        If element.TryGetProperty(name, result) Then Return True
        For Each [property] As JsonProperty In element.EnumerateObject()
            If String.Equals([property].Name, name, StringComparison.OrdinalIgnoreCase) Then
                result = [property].Value
                Return True
            End If
        Next
        Return False
    End Function

End Class
