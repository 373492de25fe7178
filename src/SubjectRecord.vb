''' <summary>
''' Holds one Subjects row as read by SubjectRepository; SubjectCode and SubjectDescription stay
''' Nothing for NULL columns.
''' </summary>
Public Class SubjectRecord

    Public Property SubjectID As Integer

    Public Property SubjectUID As String = String.Empty

    Public Property SubjectCode As String

    Public Property SubjectName As String = String.Empty

    Public Property SubjectDescription As String

    Public Property IsActive As Boolean

    Public Property CreatedAt As String = String.Empty

    Public Property UpdatedAt As String = String.Empty

End Class
