' Checks a multi-model grading session against its linked template files and the active students,
' and produces a plan that maps each student to the model that prints their sheet. Create goes
' through each map in order. It checks the map ID, the file path, the layout JSON, the fingerprint
' and every assigned student, then builds one ModelSnapshot per map that holds the file's SHA-256
' and a loaded page surface. Every student of that map shares that snapshot. Any failed check
' throws, so no partial plan is returned. Before printing, VerifySourceFilesUnchanged rehashes the
' files, and BuildStudentAnswerSheet renders one student's HTML from their model's surface.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Public NotInheritable Class OMRGradingSessionPrintPlan
    ''' <summary>
    ''' Keyed by student ID. Students of the same map all point to one shared snapshot, and this key
    ''' set is what StudentCount and ContainsStudent report.
    ''' </summary>
    Private ReadOnly _studentModels As Dictionary(Of Integer, ModelSnapshot) = New Dictionary(Of Integer, ModelSnapshot)()
    ''' <summary>
    ''' Holds one entry per map, in session order, so that each model file is rehashed once rather
    ''' than once per student.
    ''' </summary>
    Private ReadOnly _modelSnapshots As List(Of ModelSnapshot) = New List(Of ModelSnapshot)()

    ''' <summary>
    ''' The constructor is private, so a plan only comes from Create, which fills both collections
    ''' while it validates.
    ''' </summary>
    Private Sub New()
    End Sub

    Public ReadOnly Property StudentCount As Integer
        Get
            Return _studentModels.Count
        End Get
    End Property

    Public Function ContainsStudent(studentId As Integer) As Boolean
        Return _studentModels.ContainsKey(studentId)
    End Function

    Public Function ModelNameForStudent(studentId As Integer) As String
        Dim snapshot As ModelSnapshot = Nothing

        ' An unknown ID gives an empty string instead of throwing.
        Return If(_studentModels.TryGetValue(studentId, snapshot), snapshot.ModelName, String.Empty)
    End Function

    Public Shared Function Create(session As OMRMultiModelSessionData, activeStudents As IEnumerable(Of StudentRecord)) As OMRGradingSessionPrintPlan
        If session Is Nothing OrElse session.Maps Is Nothing OrElse session.Maps.Count = 0 Then
            Throw New InvalidDataException("No multi-model grading session with correction maps was found.")
        End If

        ' Index of the active students from the database. Null entries and non-positive IDs are
        ' skipped, and a repeated positive ID stops the whole build.
        Dim studentsById = New Dictionary(Of Integer, StudentRecord)()

        If activeStudents IsNot Nothing Then

            For Each student In activeStudents
                If student IsNot Nothing AndAlso student.StudentID > 0 Then
                    If studentsById.ContainsKey(student.StudentID) Then Throw New InvalidDataException("A duplicate student ID was found in the database.")
                    studentsById.Add(student.StudentID, student)
                End If
            Next
        End If

        Dim plan As New OMRGradingSessionPrintPlan()
        ' These four sets span all maps, so uniqueness is enforced across the whole session, not
        ' per map. For example, "Ann Lee" in one map and "ann lee" in another fail the name check
        ' below.
        Dim mapIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim studentNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim studentNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim modelFilePaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each map In session.Maps
            If map Is Nothing OrElse String.IsNullOrWhiteSpace(map.MapId) OrElse
               Not mapIds.Add(map.MapId) Then Throw New InvalidDataException("The grading session contains invalid map IDs.")

            If map.Students Is Nothing OrElse map.Students.Count = 0 Then Throw New InvalidDataException("No students are assigned to model: " & map.MapName)
            If String.IsNullOrWhiteSpace(map.SourceTemplatePath) Then Throw New InvalidDataException("Model '" & map.MapName & "' is not linked to a saved exam file. Link it using TagPicture first.")

            ' Normalizing to a full path lets the duplicate check below catch the same file
            ' reached through a relative and an absolute path.
            Dim sourcePath = Path.GetFullPath(map.SourceTemplatePath)

            If Not String.Equals(Path.GetExtension(sourcePath), ".omrtemplate", StringComparison.OrdinalIgnoreCase) OrElse
               Not File.Exists(sourcePath) Then Throw New FileNotFoundException("Model file is missing or is not an exam file: " & sourcePath)

            If Not modelFilePaths.Add(sourcePath) Then Throw New InvalidDataException("One model file is linked to two different maps in the session.")

            ' By default the whole file text is the layout JSON. If the root has an ObjectsJson
            ' string property, that inner string replaces it.
            Dim objectsJson = File.ReadAllText(sourcePath, Encoding.UTF8)

            Using currentDocument = JsonDocument.Parse(objectsJson, New JsonDocumentOptions())
                Dim root = currentDocument.RootElement

                If root.ValueKind <> JsonValueKind.Object Then Throw New InvalidDataException("Model file is not a valid JSON object: " & map.MapName)

                Dim objectsElement As JsonElement

                ' The name is matched exactly first, then ignoring case. When the property is
                ' absent, the file itself is treated as the layout.
                If TryReadProperty(currentDocument.RootElement, "ObjectsJson", objectsElement) Then
                    If objectsElement.ValueKind <> JsonValueKind.String Then Throw New InvalidDataException("Model file has no valid ObjectsJson: " & map.MapName)
                    ' A JSON null becomes an empty string, and the deserializer then rejects that
                    ' as empty input.
                    objectsJson = If(objectsElement.GetString(), String.Empty)
                End If
            End Using

            Dim layout = JsonSerializer.Deserialize(Of OMRTemplateLayoutDefinition)(objectsJson,
                                                                         New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})

            ' At least one non-null image must be flagged as the TagPicture.
            If layout Is Nothing OrElse layout.Images Is Nothing OrElse
               Not layout.Images.Any(Function(item) item IsNot Nothing AndAlso item.IsTagPicture) Then _
                Throw New InvalidDataException("Model has no valid TagPicture: " & map.MapName)

            ValidateRegistrationMarks(layout)
            OMRStudentNameQrPrintRules.RequireStudentNameQr(layout, "Model '" & map.MapName & "'")

            Dim currentPackageJson = OMRGradingPackageJsonExporter.BuildJson(layout)
            ' The map's stored package JSON is fingerprinted here and then checked two ways. It
            ' must match the stored Fingerprint, and it must match the fingerprint of a package
            ' rebuilt from today's layout. Editing either the session record or the template file
            ' after the map was added therefore blocks printing.
            Dim currentFingerprint = OMRMultiModelGradingSessionStore.Fingerprint(map.GradingPackageJson)

            If String.IsNullOrWhiteSpace(map.GradingPackageJson) OrElse
               Not String.Equals(currentFingerprint, map.Fingerprint, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(OMRMultiModelGradingSessionStore.Fingerprint(currentPackageJson), currentFingerprint, StringComparison.OrdinalIgnoreCase) Then _
                Throw New InvalidDataException("Model map '" & map.MapName &
                                               "' changed after being added to the session. Refresh the map before printing.")

            ' One surface is built per map and reused for every student assigned to it.
            Dim surface = New OMRPageSurface()
            surface.LoadLayoutFromJson(objectsJson)
            ' The hash is uppercase hex with BitConverter's dashes removed. For example, bytes 0A
            ' 1B give "0A-1B", which becomes "0A1B".
            Dim snapshot = New ModelSnapshot() With {.ModelName = If(map.MapName, String.Empty), .FilePath = sourcePath,
                                                          .FileSha256 = BitConverter.ToString(SHA256.Create().ComputeHash(File.ReadAllBytes(sourcePath))).Replace("-", String.Empty),
                                                          .Surface = surface}
            plan._modelSnapshots.Add(snapshot)

            For Each student In map.Students
                If student Is Nothing OrElse student.StudentID <= 0 Then
                    Throw New InvalidDataException("Session contains an invalid student assignment: " & map.MapName)
                End If

                Dim storedStudent As StudentRecord = Nothing

                If Not studentsById.TryGetValue(student.StudentID, storedStudent) Then _
                    Throw New InvalidDataException("Student ID " & student.StudentID.ToString() & " was not found among active students.")

                ' Name and number are compared trimmed and ignoring case, with null treated as
                ' empty. The UID is compared only when the session holds one, so a blank session
                ' UID accepts any stored UID.
                If Not String.Equals((If(student.StudentName, String.Empty)).Trim(), (If(storedStudent.StudentName, String.Empty)).Trim(),
                                        StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals((If(student.StudentNumber, String.Empty)).Trim(), (If(storedStudent.StudentNumber, String.Empty)).Trim(),
                                        StringComparison.OrdinalIgnoreCase) OrElse
                   (Not String.IsNullOrWhiteSpace(student.StudentUID) AndAlso
                    Not String.Equals(student.StudentUID, storedStudent.StudentUID, StringComparison.OrdinalIgnoreCase)) Then _
                    Throw New InvalidDataException("Student data for '" & storedStudent.StudentName & "' differs from the session. Review the assignment before printing.")

                ' The dictionary is plan-wide, so this catches an ID repeated in two maps as well
                ' as within one map.
                If plan._studentModels.ContainsKey(student.StudentID) Then _
                    Throw New InvalidDataException("Student '" & storedStudent.StudentName & "' is assigned to more than one model.")

                Dim studentName = (If(storedStudent.StudentName, String.Empty)).Trim()
                Dim studentNumber = (If(storedStudent.StudentNumber, String.Empty)).Trim()

                ' The stored database values are used here. A name is required and must be unique,
                ' while a number is optional but must be unique when present. Two students with
                ' blank numbers pass, but two with "12" fail.
                If studentName.Length = 0 OrElse Not studentNames.Add(studentName) OrElse (studentNumber.Length > 0 AndAlso Not studentNumbers.Add(studentNumber)) Then _
                    Throw New InvalidDataException("Student data is duplicated or incomplete: " & storedStudent.StudentName)

                plan._studentModels.Add(student.StudentID, snapshot)
            Next
        Next

        If plan.StudentCount = 0 Then Throw New InvalidDataException("The grading session contains no students to print.")

        Return plan
    End Function

    ''' <summary>
    ''' Rehashes every model file and throws on the first missing or changed one. The hex text is always
    ''' uppercase, so an ordinal compare matches equal hashes.
    ''' </summary>
    Public Sub VerifySourceFilesUnchanged()
        For Each snapshot In _modelSnapshots

            If Not File.Exists(snapshot.FilePath) OrElse Not String.Equals(snapshot.FileSha256,
                                                                            BitConverter.ToString(SHA256.Create().ComputeHash(File.ReadAllBytes(snapshot.FilePath))).Replace("-", String.Empty),
                                                                            StringComparison.Ordinal) Then _
                Throw New InvalidDataException("File '" & snapshot.ModelName & "' changed after the print preview was prepared. Select the grading session again.")
        Next
    End Sub


    ''' <summary>
    ''' The model is found only by the record's StudentID, and the record's name is used only in the
    ''' error message. Per-student data comes from the binding context, and the shared surface's
    ''' HTML then goes through the designer's print-preview preparation.
    ''' </summary>
    Public Function BuildStudentAnswerSheet(student As StudentRecord, bindingContext As OMRDataBindingContext) As String
        If student Is Nothing Then Throw New ArgumentNullException(NameOf(student))

        Dim snapshot As ModelSnapshot = Nothing

        If Not _studentModels.TryGetValue(student.StudentID, snapshot) Then Throw New InvalidDataException("No model was found for student: " & student.StudentName)

        Return UserControlOMRPageDesigner.PrepareOmrPrintPreviewHtml(snapshot.Surface.BuildHtmlDocumentForDataBindingContext(bindingContext))
    End Function

    ''' <summary>
    ''' Exactly four marks must count. Null entries, hidden marks and marks with opacity of zero or
    ''' less are ignored, so five visible marks fail just as three do.
    ''' </summary>
    Private Shared Sub ValidateRegistrationMarks(layout As OMRTemplateLayoutDefinition)
        If layout.RegistrationMarks Is Nothing Then Throw New InvalidDataException("One of the models has no registration marks.")
        Dim visibleCount = 0

        For Each registrationMark In layout.RegistrationMarks
            If registrationMark IsNot Nothing AndAlso registrationMark.IsVisible AndAlso registrationMark.Opacity > 0 Then visibleCount += 1
        Next

        If visibleCount <> 4 Then Throw New InvalidDataException("Every model must have four visible registration marks for safe printing.")
    End Sub

    ''' <summary>
    ''' Tries an exact-case lookup first, then the first property whose name matches ignoring case,
    ''' in document order. The caller has already ensured that root is an object, which
    ''' EnumerateObject needs.
    ''' </summary>
    Private Shared Function TryReadProperty(root As JsonElement, name As String, ByRef value As JsonElement) As Boolean
        If root.TryGetProperty(name, value) Then Return True

        For Each [property] In root.EnumerateObject()
            If String.Equals([property].Name, name, StringComparison.OrdinalIgnoreCase) Then
                value = [property].Value
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Per-map record of the display name, full file path, file hash taken during Create, and
    ''' loaded surface. VerifySourceFilesUnchanged and BuildStudentAnswerSheet read it later.
    ''' </summary>
    Private NotInheritable Class ModelSnapshot
        Public Property ModelName As String = String.Empty
        Public Property FilePath As String = String.Empty
        Public Property FileSha256 As String = String.Empty
        Public Property Surface As OMRPageSurface
    End Class

End Class
