''' <summary>
''' Holds one student's identity, placement and status fields. New records start active with empty
''' UID, name and timestamps, while the other text fields start as Nothing.
''' </summary>
Public Class StudentRecord
    Public Property StudentID As Integer
    Public Property StudentUID As String = String.Empty
    Public Property StudentNumber As String
    Public Property StudentName As String = String.Empty
    Public Property SeatNumber As String
    Public Property GradeName As String
    Public Property ClassName As String
    Public Property SchoolName As String
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String = String.Empty
    Public Property UpdatedAt As String = String.Empty
End Class
