' Stores answer-sheet templates in the AnswerSheetTemplates SQLite table. Each public write method
' first passes the operation kind and a label to OMRLicenseOperationMonitor.Observe, then asks
' TryBlockOperation, and throws the monitor's explanation when blocked. Otherwise it hands off to
' a Friend method that normalizes and validates every input before running parameterized SQL.
' Every call opens and disposes its own connection from OMRDatabaseManager. Deactivation is a soft
' delete that clears Is_Active, and GetActiveTemplates lists only active rows, while
' GetTemplateByID returns a row whatever its active state.
Imports System.Collections.Generic
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

Public NotInheritable Class AnswerSheetTemplateRepository
    ''' <summary>
    ''' The private constructor prevents instances, so every member is reached through the class
    ''' name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no active template exists.
    ''' </summary>
    Public Shared Function GetActiveTemplates() As List(Of AnswerSheetTemplateRecord)
        Dim records As New List(Of AnswerSheetTemplateRecord)()
        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using command As SqliteCommand = connection.CreateCommand()
                ' The column order here must match the fixed ordinals in ReadTemplateRecord. The
                ' ORDER BY sorts names case-insensitively, and Template_ID breaks ties so that
                ' templates with equal names keep a stable order.
                command.CommandText =
                    "SELECT " &
                    "    Template_ID, " &
                    "    Template_UID, " &
                    "    Template_Name, " &
                    "    Page_Profile, " &
                    "    Logical_Width_Mm, " &
                    "    Logical_Height_Mm, " &
                    "    Layout_Definition_JSON, " &
                    "    Template_Status, " &
                    "    Is_Locked, " &
                    "    Is_Active, " &
                    "    Created_At, " &
                    "    Updated_At " &
                    "FROM AnswerSheetTemplates " &
                    "WHERE Is_Active = 1 " &
                    "ORDER BY " &
                    "    Template_Name COLLATE NOCASE, " &
                    "    Template_ID;"

                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        records.Add(ReadTemplateRecord(reader))
                    End While
                End Using
            End Using
        End Using

        Return records
    End Function

    Public Shared Function GetTemplateByID(templateID As Integer) As AnswerSheetTemplateRecord
        ' Zero and negative IDs are rejected before any connection is opened.
        If templateID <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(templateID), "The template ID is invalid.")
        End If

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText =
                    "SELECT " &
                    "    Template_ID, " &
                    "    Template_UID, " &
                    "    Template_Name, " &
                    "    Page_Profile, " &
                    "    Logical_Width_Mm, " &
                    "    Logical_Height_Mm, " &
                    "    Layout_Definition_JSON, " &
                    "    Template_Status, " &
                    "    Is_Locked, " &
                    "    Is_Active, " &
                    "    Created_At, " &
                    "    Updated_At " &
                    "FROM AnswerSheetTemplates " &
                    "WHERE Template_ID = $templateID " &
                    "LIMIT 1;"
                command.Parameters.AddWithValue("$templateID", templateID)

                Using reader As SqliteDataReader = command.ExecuteReader()
                    ' A missing ID gives Nothing rather than an exception, so callers must test
                    ' the result.
                    If Not reader.Read() Then
                        Return Nothing
                    End If

                    Return ReadTemplateRecord(reader)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Observe is called before the block check, so an attempt is reported to the monitor even when
    ''' it is then refused.
    ''' </summary>
    Public Shared Function AddTemplate(
        templateName As String,
        pageProfile As String,
        logicalWidthMm As Double,
        logicalHeightMm As Double,
        layoutDefinitionJson As String,
        templateStatus As String,
        isLocked As Boolean) As Integer

        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "AnswerSheetTemplates.Add")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "AnswerSheetTemplates.Add") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)
        End If

        Return InsertTemplate(templateName, pageProfile, logicalWidthMm, logicalHeightMm, layoutDefinitionJson, templateStatus, isLocked)
    End Function

    ''' <summary>
    ''' This skips the license gate that AddTemplate applies. All validation finishes before the
    ''' connection opens, so bad input never reaches the database. The first failure in the order
    ''' name, page profile, width, height, JSON, status decides which error is raised.
    ''' </summary>
    Friend Shared Function InsertTemplate(
        templateName As String,
        pageProfile As String,
        logicalWidthMm As Double,
        logicalHeightMm As Double,
        layoutDefinitionJson As String,
        templateStatus As String,
        isLocked As Boolean) As Integer

        Dim normalizedName = NormalizeRequiredText(
            templateName,
            "Template name is required.")
        Dim normalizedPageProfile = NormalizePageProfile(pageProfile)
        ValidateLogicalDimension(logicalWidthMm, NameOf(logicalWidthMm), "Logical width must be greater than zero.")
        ValidateLogicalDimension(logicalHeightMm, NameOf(logicalHeightMm), "Logical height must be greater than zero.")
        Dim normalizedLayoutJson = NormalizeAndValidateJson(layoutDefinitionJson)
        Dim normalizedStatus = NormalizeTemplateStatus(templateStatus)
        ' Each insert gets a fresh GUID in "D" form, which is 36 characters of hyphenated hex.
        Dim templateUID = Guid.NewGuid().ToString("D")

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using command As SqliteCommand = connection.CreateCommand()
                ' Is_Active is fixed at 1 and both timestamps come from SQLite's
                ' CURRENT_TIMESTAMP, so the caller cannot set them. RETURNING hands the generated
                ' Template_ID back through the same command.
                command.CommandText =
                    "INSERT INTO AnswerSheetTemplates ( " &
                    "    Template_UID, " &
                    "    Template_Name, " &
                    "    Page_Profile, " &
                    "    Logical_Width_Mm, " &
                    "    Logical_Height_Mm, " &
                    "    Layout_Definition_JSON, " &
                    "    Template_Status, " &
                    "    Is_Locked, " &
                    "    Is_Active, " &
                    "    Created_At, " &
                    "    Updated_At " &
                    ") VALUES ( " &
                    "    $templateUID, " &
                    "    $templateName, " &
                    "    $pageProfile, " &
                    "    $logicalWidthMm, " &
                    "    $logicalHeightMm, " &
                    "    $layoutDefinitionJson, " &
                    "    $templateStatus, " &
                    "    $isLocked, " &
                    "    1, " &
                    "    CURRENT_TIMESTAMP, " &
                    "    CURRENT_TIMESTAMP " &
                    ") RETURNING Template_ID;"
                command.Parameters.AddWithValue("$templateUID", templateUID)
                command.Parameters.AddWithValue("$templateName", normalizedName)
                command.Parameters.AddWithValue("$pageProfile", normalizedPageProfile)
                command.Parameters.AddWithValue("$logicalWidthMm", logicalWidthMm)
                command.Parameters.AddWithValue("$logicalHeightMm", logicalHeightMm)
                command.Parameters.AddWithValue("$layoutDefinitionJson", normalizedLayoutJson)
                command.Parameters.AddWithValue("$templateStatus", normalizedStatus)
                ' The flag is stored as 1 or 0 because ReadTemplateRecord treats only 1 as True.
                command.Parameters.AddWithValue("$isLocked", If(isLocked, 1, 0))

                Dim insertedTemplateID = command.ExecuteScalar()
                ' ExecuteScalar reads the single RETURNING value, and this guard turns a missing
                ' value into a clear error.
                If insertedTemplateID Is Nothing OrElse insertedTemplateID Is DBNull.Value Then
                    Throw New InvalidOperationException("The new template ID could not be retrieved.")
                End If

                ' SQLite integers come back as 64-bit values, so the ID is converted to Integer
                ' here.
                Return Convert.ToInt32(insertedTemplateID)
            End Using
        End Using
    End Function

    Public Shared Sub UpdateTemplate(
        templateID As Integer,
        templateName As String,
        pageProfile As String,
        logicalWidthMm As Double,
        logicalHeightMm As Double,
        layoutDefinitionJson As String,
        templateStatus As String,
        isLocked As Boolean)

        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "AnswerSheetTemplates.Update")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "AnswerSheetTemplates.Update") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)
        End If

        SaveTemplateChanges(templateID, templateName, pageProfile, logicalWidthMm, logicalHeightMm, layoutDefinitionJson, templateStatus, isLocked)
    End Sub

    ''' <summary>
    ''' This applies the same normalization as InsertTemplate and bypasses the license gate.
    ''' Template_UID, Is_Active and Created_At are never touched. The WHERE clause checks only the
    ''' ID, so an inactive template can still be edited.
    ''' </summary>
    Friend Shared Sub SaveTemplateChanges(
        templateID As Integer,
        templateName As String,
        pageProfile As String,
        logicalWidthMm As Double,
        logicalHeightMm As Double,
        layoutDefinitionJson As String,
        templateStatus As String,
        isLocked As Boolean)

        If templateID <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(templateID), "The template ID is invalid.")
        End If

        Dim normalizedName = NormalizeRequiredText(
            templateName,
            "Template name is required.")
        Dim normalizedPageProfile = NormalizePageProfile(pageProfile)
        ValidateLogicalDimension(logicalWidthMm, NameOf(logicalWidthMm), "Logical width must be greater than zero.")
        ValidateLogicalDimension(logicalHeightMm, NameOf(logicalHeightMm), "Logical height must be greater than zero.")
        Dim normalizedLayoutJson = NormalizeAndValidateJson(layoutDefinitionJson)
        Dim normalizedStatus = NormalizeTemplateStatus(templateStatus)

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText =
                    "UPDATE AnswerSheetTemplates " &
                    "SET " &
                    "    Template_Name = $templateName, " &
                    "    Page_Profile = $pageProfile, " &
                    "    Logical_Width_Mm = $logicalWidthMm, " &
                    "    Logical_Height_Mm = $logicalHeightMm, " &
                    "    Layout_Definition_JSON = " &
                    "        $layoutDefinitionJson, " &
                    "    Template_Status = $templateStatus, " &
                    "    Is_Locked = $isLocked, " &
                    "    Updated_At = CURRENT_TIMESTAMP " &
                    "WHERE Template_ID = $templateID;"
                command.Parameters.AddWithValue("$templateName", normalizedName)
                command.Parameters.AddWithValue("$pageProfile", normalizedPageProfile)
                command.Parameters.AddWithValue("$logicalWidthMm", logicalWidthMm)
                command.Parameters.AddWithValue("$logicalHeightMm", logicalHeightMm)
                command.Parameters.AddWithValue("$layoutDefinitionJson", normalizedLayoutJson)
                command.Parameters.AddWithValue("$templateStatus", normalizedStatus)
                command.Parameters.AddWithValue("$isLocked", If(isLocked, 1, 0))
                command.Parameters.AddWithValue("$templateID", templateID)

                Dim affectedRows = command.ExecuteNonQuery()
                ' Zero affected rows means no template has this ID, and that is reported as an
                ' error rather than ignored.
                If affectedRows <> 1 Then
                    Throw New InvalidOperationException("The requested answer-sheet template was not found.")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This uses the DeleteExisting operation kind even though the row is kept and only flagged
    ''' inactive.
    ''' </summary>
    Public Shared Sub DeactivateTemplate(templateID As Integer)
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "AnswerSheetTemplates.Deactivate")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "AnswerSheetTemplates.Deactivate") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)
        End If

        MarkTemplateInactive(templateID)
    End Sub

    Friend Shared Sub MarkTemplateInactive(templateID As Integer)

        ' The ID check comes before the connection opens, so an invalid ID never reaches the
        ' database.
        If templateID <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(templateID), "The template ID is invalid.")
        End If

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using command As SqliteCommand = connection.CreateCommand()
                ' The extra Is_Active = 1 condition makes a repeat call affect 0 rows and throw,
                ' so deactivating twice is an error rather than a silent no-op.
                command.CommandText =
                    "UPDATE AnswerSheetTemplates " &
                    "SET " &
                    "    Is_Active = 0, " &
                    "    Updated_At = CURRENT_TIMESTAMP " &
                    "WHERE Template_ID = $templateID " &
                    "  AND Is_Active = 1;"
                command.Parameters.AddWithValue("$templateID", templateID)

                Dim affectedRows = command.ExecuteNonQuery()
                If affectedRows <> 1 Then
                    Throw New InvalidOperationException("The template was not found or is already inactive.")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fields are read by position 0 to 11, matching both SELECT lists, and every column is assumed
    ''' to be non-NULL. A stored flag value other than 1, such as 2, reads as False.
    ''' </summary>
    Private Shared Function ReadTemplateRecord(
        reader As SqliteDataReader) As AnswerSheetTemplateRecord

        Return New AnswerSheetTemplateRecord() With {
            .TemplateID = reader.GetInt32(0),
            .TemplateUID = reader.GetString(1),
            .TemplateName = reader.GetString(2),
            .PageProfile = reader.GetString(3),
            .LogicalWidthMm = reader.GetDouble(4),
            .LogicalHeightMm = reader.GetDouble(5),
            .LayoutDefinitionJson = reader.GetString(6),
            .TemplateStatus = reader.GetString(7),
            .IsLocked = reader.GetInt32(8) = 1,
            .IsActive = reader.GetInt32(9) = 1,
            .CreatedAt = reader.GetString(10),
            .UpdatedAt = reader.GetString(11)
        }
    End Function

    ''' <summary>
    ''' Nothing is treated as empty and the text is trimmed, so "   " becomes "" and raises an
    ''' ArgumentException that carries the given message but no parameter name.
    ''' </summary>
    Private Shared Function NormalizeRequiredText(
        value As String,
        errorMessage As String) As String

        Dim normalizedValue = (If(value, String.Empty)).Trim()
        If normalizedValue.Length = 0 Then
            Throw New ArgumentException(errorMessage)
        End If

        Return normalizedValue
    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces, and the canonical spelling is returned, so "
    ''' a4_half " is stored as "A4_Half". The dimensions are not checked against the chosen profile.
    ''' </summary>
    Private Shared Function NormalizePageProfile(pageProfile As String) As String
        Dim normalizedValue = NormalizeRequiredText(
            pageProfile,
            "Page profile is required.")

        If String.Equals(normalizedValue, "A4_Full", StringComparison.OrdinalIgnoreCase) Then
            Return "A4_Full"
        End If

        If String.Equals(normalizedValue, "A4_Half", StringComparison.OrdinalIgnoreCase) Then
            Return "A4_Half"
        End If

        Throw New ArgumentException("Page profile must be A4_Full or A4_Half.")
    End Function

    ''' <summary>
    ''' This works like NormalizePageProfile: "ready" is stored as "Ready", and any value outside
    ''' the three statuses throws.
    ''' </summary>
    Private Shared Function NormalizeTemplateStatus(templateStatus As String) As String
        Dim normalizedStatus = NormalizeRequiredText(
            templateStatus,
            "Template status is required.")

        If String.Equals(normalizedStatus, "Draft", StringComparison.OrdinalIgnoreCase) Then
            Return "Draft"
        End If

        If String.Equals(normalizedStatus, "Ready", StringComparison.OrdinalIgnoreCase) Then
            Return "Ready"
        End If

        If String.Equals(normalizedStatus, "Archived", StringComparison.OrdinalIgnoreCase) Then
            Return "Archived"
        End If

        Throw New ArgumentException("Template status must be Draft, Ready, or Archived.")
    End Function

    ''' <summary>
    ''' NaN, both infinities, zero and negatives are rejected, so 0.0 fails while 0.001 passes;
    ''' there is no upper limit.
    ''' </summary>
    Private Shared Sub ValidateLogicalDimension(
        dimensionValue As Double,
        parameterName As String,
        errorMessage As String)

        If Double.IsNaN(dimensionValue) OrElse
           Double.IsInfinity(dimensionValue) OrElse
           dimensionValue <= 0.0R Then

            Throw New ArgumentOutOfRangeException(parameterName, errorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only input becomes "{}". Parsing only checks the text, and the document
    ''' is disposed at once. The trimmed original text is what gets stored, so its formatting is
    ''' kept. Any JSON value passes, so "[]" or "42" is accepted as well as an object.
    ''' </summary>
    Private Shared Function NormalizeAndValidateJson(layoutDefinitionJson As String) As String
        Dim normalizedJson As String

        If String.IsNullOrWhiteSpace(layoutDefinitionJson) Then
            normalizedJson = "{}"
        Else
            normalizedJson = layoutDefinitionJson.Trim()
        End If

        Try
            Using document As JsonDocument = JsonDocument.Parse(normalizedJson)
            End Using
        Catch ex As JsonException
            ' The parser error is wrapped as an ArgumentException with the original JsonException
            ' as its inner exception.
            Throw New ArgumentException(
                "The layout definition does not contain valid JSON.",
                NameOf(layoutDefinitionJson),
                ex)
        End Try

        Return normalizedJson
    End Function
End Class
