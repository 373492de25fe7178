''' <summary>
''' Base class for the exam model records, holding a list id, database id, code, title, dates,
''' creator and weight. It has no constructor of its own, so fields start at their type defaults: 0
''' for numbers, Nothing for strings and DateTime.MinValue for dates. Every field but _id is
''' Protected, so subclass constructors can set them directly, as ModelExamQuestionBlock and
''' ModelExamSheetVersion do with _weight.
''' </summary>
Public Class ModelExamRecord
    Private _id As Integer 'temp id in list

    ''' <summary>
    ''' Several subclasses declare their own _database_id and database_id, which hide these, so this
    ''' pair is reached only through references typed as ModelExamRecord.
    ''' </summary>
    Protected _database_id As Long

    Protected _code As String 'code name

    Protected _title As String

    Protected _creation_date As DateTime

    Protected _last_edit_date As DateTime

    Protected _created_by_name As String

    Protected _creator_id As Long

    ''' <summary>
    ''' 0 by default; the ModelExamQuestionBlock and ModelExamSheetVersion constructors set it to
    ''' -1.
    ''' </summary>
    Protected _weight As Single

    Public Property database_id() As Long
        Get
            Return _database_id
        End Get
        Set(value As Long)
            _database_id = value
        End Set
    End Property

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property code() As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
        End Set
    End Property

    Public Property title() As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property

    Public Property creation_date() As DateTime
        Get
            Return _creation_date
        End Get
        Set(value As DateTime)
            _creation_date = value
        End Set
    End Property

    Public Property last_edit_date() As DateTime
        Get
            Return _last_edit_date
        End Get
        Set(value As DateTime)
            _last_edit_date = value
        End Set
    End Property

    Public Property created_by_name() As String
        Get
            Return _created_by_name
        End Get
        Set(value As String)
            _created_by_name = value
        End Set
    End Property

    Public Property creator_id() As Long
        Get
            Return _creator_id
        End Get
        Set(value As Long)
            _creator_id = value
        End Set
    End Property

    Public Property weight() As Single
        Get
            Return _weight
        End Get
        Set(value As Single)
            _weight = value
        End Set
    End Property

End Class
