' Data holders for a map and the students attached to it; the grading package is kept as JSON text
' rather than objects. String properties start empty rather than Nothing.
Imports System.Collections.Generic

Public NotInheritable Class OMRMultiModelStudentData
    Public Property StudentID As Integer
    Public Property StudentUID As String = String.Empty
    Public Property StudentNumber As String = String.Empty
    Public Property StudentName As String = String.Empty
End Class

Public NotInheritable Class OMRMultiModelMapData
    Public Property MapId As String = String.Empty
    Public Property MapName As String = String.Empty
    Public Property Fingerprint As String = String.Empty
    Public Property SourceTemplatePath As String = String.Empty
    Public Property GradingPackageJson As String = String.Empty
    Public Property RowCount As Integer
    Public Property MaxScore As Double
    ''' <summary>
    ''' Each map instance creates its own empty student list, so maps never share one list.
    ''' </summary>
    Public Property Students As List(Of OMRMultiModelStudentData) = New List(Of OMRMultiModelStudentData)()
End Class
