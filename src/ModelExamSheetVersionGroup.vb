''' <summary>
''' Holds one group within a sheet version: group and variant numbers, student and question counts,
''' a sync status with its last sync time, and a random_control value. The constructor starts group
''' and variant numbers at 1 and the counts and status at 0, and each property stores its value
''' unchanged.
''' </summary>
Public Class ModelExamSheetVersionGroup
    Inherits ModelExamRecord

    ''' <summary>
    ''' Hides the base _database_id, so a ModelExamRecord reference sees a different value.
    ''' </summary>
    Dim _database_id As Long

    Dim _group_number As Integer

    Dim _variant_number As Integer

    Dim _students_count As Integer

    ''' <summary>
    ''' Plain Integer starting at 0; this class gives its values no meaning and does not check them.
    ''' </summary>
    Dim _db_sync_status As Integer

    ''' <summary>
    ''' Not set in the constructor, so last_sync_time reads DateTime.MinValue until assigned; Date
    ''' and DateTime are the same type, so the Date property matches this field.
    ''' </summary>
    Dim _last_sync_time As DateTime

    Dim _questions_count As Integer

    Dim _random_control As Integer

    Public Sub New()
        MyBase.New()
        _database_id = 0
        _group_number = 1
        _variant_number = 1
        ' Counts are whatever callers assign; unlike cells_count in ModelExamQuestionBlock,
        ' nothing here derives them from a list.
        _students_count = 0
        _db_sync_status = 0
        _questions_count = 0
        _random_control = 0
    End Sub

    Public Property database_id() As Long
        Get
            Return _database_id
        End Get
        Set(value As Long)
            _database_id = value
        End Set
    End Property

    Public Property group_number() As Integer
        Get
            Return _group_number
        End Get
        Set(value As Integer)
            _group_number = value
        End Set
    End Property

    Public Property variant_number() As Integer
        Get
            Return _variant_number
        End Get
        Set(value As Integer)
            _variant_number = value
        End Set
    End Property

    Public Property students_count() As Integer
        Get
            Return _students_count
        End Get
        Set(value As Integer)
            _students_count = value
        End Set
    End Property

    Public Property db_sync_status() As Integer
        Get
            Return _db_sync_status
        End Get
        Set(value As Integer)
            _db_sync_status = value
        End Set
    End Property

    Public Property last_sync_time() As Date
        Get
            Return _last_sync_time
        End Get
        Set(value As Date)
            _last_sync_time = value
        End Set
    End Property

    Public Property questions_count() As Integer
        Get
            Return _questions_count
        End Get
        Set(value As Integer)
            _questions_count = value
        End Set
    End Property

    Public Property random_control() As Integer
        Get
            Return _random_control
        End Get
        Set(value As Integer)
            _random_control = value
        End Set
    End Property

End Class
