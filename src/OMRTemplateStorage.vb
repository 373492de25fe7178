' Reads and writes template projects as indented UTF-8 JSON files in the folder reported by
' OMRUserStorage. SaveTemplate normalizes the project, stamps ModifiedAtLocal and serializes it.
' LoadTemplate normalizes each project after deserializing, so callers get a repaired object. File
' names come from the template name through SanitizeFileName plus the .omrtemplate extension.
' SaveNewTemplate refuses to overwrite an existing file, while SaveTemplate writes to whatever
' path it is given.
Imports System.IO
Imports System.Text
Imports System.Text.Json

Public NotInheritable Class OMRTemplateStorage
    Public Const TemplateFileExtension As String = ".omrtemplate"

    ''' <summary>
    ''' The private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Calls OMRUserStorage.EnsureTemplatesMigrated on every call before returning the folder.
    ''' </summary>
    Public Shared Function GetTemplatesFolderPath() As String
        OMRUserStorage.EnsureTemplatesMigrated()
        Return OMRUserStorage.TemplatesFolder
    End Function

    Public Shared Sub EnsureTemplatesFolderExists()
        Directory.CreateDirectory(GetTemplatesFolderPath())
    End Sub

    ''' <summary>
    ''' Example: "Math / Term 1" becomes "Math _ Term 1", then "Math___Term_1", then "Math_Term_1"
    ''' once the underscores collapse. Blank input becomes "OMR_Template".
    ''' </summary>
    Public Shared Function SanitizeFileName(templateName As String) As String
        Dim text = If(templateName, String.Empty).Trim()
        If text.Length = 0 Then
            text = "OMR_Template"
        End If

        Dim invalidChars = Path.GetInvalidFileNameChars()
        For Each invalidChar In invalidChars
            text = text.Replace(invalidChar, "_"c)
        Next

        text = text.Replace(" "c, "_"c)
        ' The loop is needed because one Replace pass turns "___" into "__".
        While text.Contains("__")
            text = text.Replace("__", "_")
        End While

        Return text.Trim("_"c)
    End Function

    Public Shared Function BuildTemplateFilePath(templateName As String) As String
        EnsureTemplatesFolderExists()
        Dim fileName = SanitizeFileName(templateName)
        Return Path.Combine(GetTemplatesFolderPath(), $"{fileName}{TemplateFileExtension}")
    End Function

    Public Shared Function SaveNewTemplate(templateProject As OMRTemplateProject) As String
        If templateProject Is Nothing Then
            Throw New ArgumentNullException(NameOf(templateProject))
        End If

        templateProject.ApplySheetDimensions()
        templateProject.EnsureComponentManifest()
        ' The existence check uses the sanitized name, so names that differ only in spaces or
        ' invalid characters collide; for example, "A B" and "A_B" map to the same file.
        Dim templatePath = BuildTemplateFilePath(templateProject.TemplateName)
        If File.Exists(templatePath) Then
            Throw New IOException("A template with this name already exists.")
        End If

        SaveTemplate(templateProject, templatePath)
        Return templatePath
    End Function

    Public Shared Sub SaveTemplate(templateProject As OMRTemplateProject, templatePath As String)
        If templateProject Is Nothing Then
            Throw New ArgumentNullException(NameOf(templateProject))
        End If

        If String.IsNullOrWhiteSpace(templatePath) Then
            Throw New ArgumentException("Template path is empty.", NameOf(templatePath))
        End If

        templateProject.EnsureProjectIdentity()
        templateProject.ModifiedAtLocal = DateTime.Now
        templateProject.ApplySheetDimensions()
        templateProject.EnsureComponentManifest()
        EnsureTemplatesFolderExists()

        Dim jsonOptions As New JsonSerializerOptions() With {
            .WriteIndented = True
        }

        ' Default options write the property names unchanged and write enums as numbers.
        Dim json = JsonSerializer.Serialize(templateProject, jsonOptions)
        File.WriteAllText(templatePath, json, Encoding.UTF8)
    End Sub

    Public Shared Function LoadTemplate(templatePath As String) As OMRTemplateProject
        If String.IsNullOrWhiteSpace(templatePath) Then
            Throw New ArgumentException("Template path is empty.", NameOf(templatePath))
        End If

        If Not File.Exists(templatePath) Then
            Throw New FileNotFoundException("Template file was not found.", templatePath)
        End If

        Dim json = File.ReadAllText(templatePath, Encoding.UTF8)
        ' Properties missing from the file keep their initializer values, such as fresh GUIDs, and
        ' a JSON null yields Nothing.
        Dim templateProject = JsonSerializer.Deserialize(Of OMRTemplateProject)(json)
        If templateProject Is Nothing Then
            Throw New InvalidDataException("Template file is empty or invalid.")
        End If

        templateProject.EnsureProjectIdentity()
        ' This also rebuilds the manifest, so loaded projects are normalized the same way as saved
        ' ones; nothing is written back to disk.
        templateProject.ApplySheetDimensions()
        Return templateProject
    End Function
End Class
