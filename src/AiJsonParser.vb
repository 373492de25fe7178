' Turns AI-produced JSON into an AiImportPayload and rejects documents that do not fit the
' expected import kind. The input bytes first go through AiPromptTemplateService.NormalizeUtf8.
' The root is then checked for schemaVersion, dataType, school, grade and classSection, and one of
' three row parsers fills the payload list that matches the kind. Problems with the document's
' shape surface as a FormatException that names the field, and each array's length is capped
' before it is walked. The shared helpers GetArray and ReadOptionalString require their property
' to be present with the right JSON type.
Imports System.Text
Imports System.Text.Json

Public NotInheritable Class AiJsonParser
    ''' <summary>
    ''' Upper bound on top-level rows per import. It is checked against the array length before any
    ''' row is built, so 5000 rows pass and 5001 are rejected.
    ''' </summary>
    Private Const MaxJsonRows As Integer = 5000

    Private Sub New()
    End Sub

    Public Shared Function Parse(text As String, expectedKind As AiImportKind) As AiImportPayload
        ' A null string is read as empty, and the text is encoded to UTF-8 so both overloads share
        ' one parsing path.
        Return Parse(System.Text.Encoding.UTF8.GetBytes(If(text, String.Empty)), expectedKind)
    End Function

    Public Shared Function Parse(utf8Bytes As Byte(), expectedKind As AiImportKind) As AiImportPayload
        ' Strips a UTF-8 BOM and re-encodes the bytes. Input over MaxJsonBytes throws
        ' ArgumentOutOfRangeException here, and invalid UTF-8 comes back as an empty array, which
        ' JsonDocument.Parse then rejects.
        Dim normalized = AiPromptTemplateService.NormalizeUtf8(utf8Bytes)
        ' The document is disposed at End Using, so every value is copied out as a String before
        ' the payload is returned; no JsonElement can be kept in the payload.
        Using document = JsonDocument.Parse(normalized)
            Dim root = document.RootElement
            If root.ValueKind <> JsonValueKind.Object Then Throw New FormatException("Expected a JSON object at the root.")
            If Not root.TryGetProperty("schemaVersion", Nothing) OrElse root.GetProperty("schemaVersion").ValueKind <> JsonValueKind.Number Then Throw New FormatException("schemaVersion must be the number 1.")
            ' Decimal comparison is by value, so 1 and 1.0 both pass while 2 or 1.5 fail.
            If AiPromptTemplateService.SchemaVersion.CompareTo(root.GetProperty("schemaVersion").GetDecimal()) <> 0 Then Throw New FormatException("schemaVersion must be 1.")
            Dim declaredKind As AiImportKind
            If Not root.TryGetProperty("dataType", Nothing) OrElse Not AiImportKinds.TryFromJsonValue(root.GetProperty("dataType").GetString(), declaredKind) Then Throw New FormatException("The dataType field is missing or invalid.")
            ' A valid file of another kind is refused here rather than parsed with the wrong row
            ' rules, and the message shows both JSON names.
            If declaredKind <> expectedKind Then Throw New FormatException($"JSON dataType is '{declaredKind.JsonValue()}'. The selected type requires '{expectedKind.JsonValue()}'.")
            ' school, grade and classSection must exist as strings even though they are only
            ' labels; a missing one throws inside ReadOptionalString.
            Dim payload As New AiImportPayload With {
                .Kind = expectedKind,
                .SchoolName = ReadOptionalString(root, "school"),
                .GradeName = ReadOptionalString(root, "grade"),
                .ClassSection = ReadOptionalString(root, "classSection")
            }
            ' Students and TrueFalse have dedicated parsers; every other kind goes to
            ' ParseStructured.
            If expectedKind = AiImportKind.Students Then
                ParseStudents(root, payload.Students)
            ElseIf expectedKind = AiImportKind.TrueFalse Then
                ParseTrueFalse(root, payload.TrueFalseQuestions)
            Else
                ParseStructured(root, expectedKind, payload.StructuredQuestions)
            End If
            Return payload
        End Using
    End Function

    Private Shared Sub ParseStudents(root As JsonElement, output As List(Of AiStudentRow))
        Dim items = GetArray(root, "students")
        If items.GetArrayLength() > MaxJsonRows Then Throw New FormatException($"Limit exceeded: {MaxJsonRows} records per import.")
        For Each item In items.EnumerateArray()
            ' output.Count + 1 is the 1-based position of the failing item, because every earlier
            ' item has already been added.
            If item.ValueKind <> JsonValueKind.Object OrElse Not item.TryGetProperty("name", Nothing) OrElse item.GetProperty("name").ValueKind <> JsonValueKind.String Then Throw New FormatException($"Student {output.Count + 1} must contain a string 'name'.")
            output.Add(New AiStudentRow() With {.Name = item.GetProperty("name").GetString()})
        Next
    End Sub
    Private Shared Sub ParseTrueFalse(root As JsonElement, output As List(Of AiTrueFalseRow))
        Dim items = GetArray(root, "questions")
        If items.GetArrayLength() > MaxJsonRows Then Throw New FormatException($"Limit exceeded: {MaxJsonRows} records per import.")
        For Each item In items.EnumerateArray()
            If item.ValueKind <> JsonValueKind.Object OrElse Not item.TryGetProperty("text", Nothing) OrElse item.GetProperty("text").ValueKind <> JsonValueKind.String Then Throw New FormatException($"Question {output.Count + 1} must contain a string 'text'.")
            ' CorrectAnswer is True only for a JSON true; false, a missing key, or a string such
            ' as "true" all give False.
            output.Add(New AiTrueFalseRow() With {.QuestionText = item.GetProperty("text").GetString(), .CorrectAnswer = item.TryGetProperty("correctAnswer", Nothing) AndAlso item.GetProperty("correctAnswer").ValueKind = JsonValueKind.True})
        Next
    End Sub
    Private Shared Sub ParseStructured(root As JsonElement, expectedKind As AiImportKind, output As List(Of AiStructuredQuestionRow))
        Dim items = GetArray(root, "questions")
        If items.GetArrayLength() > MaxJsonRows Then Throw New FormatException($"Limit exceeded: {MaxJsonRows} records per import.")
        For Each item In items.EnumerateArray()
            If item.ValueKind <> JsonValueKind.Object Then Throw New FormatException("A question must be a JSON object.")
            Dim row As New AiStructuredQuestionRow()
            ' Unlike in the true/false parser, text and correctAnswer are both required strings
            ' here, and correctAnswer is kept as a string rather than a boolean.
            row.QuestionText = ReadOptionalString(item, "text")
            row.CorrectAnswer = ReadOptionalString(item, "correctAnswer")
            ' MultipleChoice and WordBank read an 'options' array of code/text objects; any other
            ' kind reaching here must provide a 'pairs' array of left/right objects instead.
            If expectedKind = AiImportKind.MultipleChoice OrElse expectedKind = AiImportKind.WordBank Then
                Dim options = GetArray(item, "options")
                ' The option cap applies to each question on its own, separate from the
                ' MaxJsonRows cap on questions.
                If options.GetArrayLength() > AiContentConstraints.MaxOptions Then Throw New FormatException($"'options' must be an array of no more than {AiContentConstraints.MaxOptions} options.")
                For Each [option] In options.EnumerateArray()
                    If [option].ValueKind <> JsonValueKind.Object Then Throw New FormatException("Each option must be an object.")
                    row.Options.Add(New AiChoiceOption() With {.Code = ReadOptionalString([option], "code"), .Text = ReadOptionalString([option], "text")})
                Next
            Else
                Dim pairs = GetArray(item, "pairs")
                ' Pairs share the MaxOptions limit used for options.
                If pairs.GetArrayLength() > AiContentConstraints.MaxOptions Then Throw New FormatException($"'pairs' must be an array of no more than {AiContentConstraints.MaxOptions} pairs.")
                For Each pair In pairs.EnumerateArray()
                    If pair.ValueKind <> JsonValueKind.Object Then Throw New FormatException("Each pair must be an object.")
                    row.Pairs.Add(New AiMatchingPair() With {.Left = ReadOptionalString(pair, "left"), .Right = ReadOptionalString(pair, "right")})
                Next
            End If
            If expectedKind = AiImportKind.Students OrElse expectedKind = AiImportKind.TrueFalse Then Throw New FormatException("Unsupported structured question type.")
            output.Add(row)
        Next
    End Sub
    Private Shared Function GetArray(element As JsonElement, propertyName As String) As JsonElement
        Dim value As JsonElement
        ' A missing property and a present value that is not an array give the same message.
        If Not element.TryGetProperty(propertyName, value) OrElse value.ValueKind <> JsonValueKind.Array Then Throw New FormatException($"The '{propertyName}' array is missing.")
        Return value
    End Function
    Private Shared Function ReadOptionalString(element As JsonElement, propertyName As String) As String
        Dim value As JsonElement
        ' The property is mandatory: an absent, null or non-string value throws, because JSON null
        ' does not count as a string.
        If Not element.TryGetProperty(propertyName, value) OrElse value.ValueKind <> JsonValueKind.String Then Throw New FormatException($"'{propertyName}' must be a string.")
        Return If(value.GetString(), String.Empty)
    End Function

End Class
