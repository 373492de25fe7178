''' <summary>
''' Holds one version of an exam sheet: the exam and source template it comes from, their display
''' names, a version number and name, a snapshot of page profile, logical size in millimetres and
''' layout JSON, plus status, current and lock fields. New instances default to version 1, "A4_Full"
''' at 210 × 297 mm, an empty JSON object, "Draft" and current.
''' </summary>
Public Class ExamSheetVersionRecord
    Public Property ExamSheetVersionID As Integer
    Public Property ExamSheetVersionUID As String = String.Empty
    Public Property ExamID As Integer
    Public Property SubjectName As String = String.Empty
    Public Property ExamTitle As String = String.Empty
    Public Property SourceTemplateID As Integer
    Public Property SourceTemplateName As String = String.Empty
    Public Property VersionNumber As Integer = 1
    Public Property VersionName As String
    Public Property PageProfileSnapshot As String = "A4_Full"
    Public Property LogicalWidthMmSnapshot As Double = 210.0
    Public Property LogicalHeightMmSnapshot As Double = 297.0
    Public Property LayoutDefinitionSnapshotJson As String = "{}"
    Public Property VersionStatus As String = "Draft"
    Public Property IsCurrent As Boolean = True
    Public Property IsLocked As Boolean
    Public Property CreatedAt As String = String.Empty
    Public Property LockedAt As String
End Class
