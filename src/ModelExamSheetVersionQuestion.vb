''' <summary>
''' Holds answer data for one question number and one student database id: several strings for
''' answer texts, ids and positions, a point count and a selection value. It does not inherit
''' ModelExamRecord, so it has no list id, code, title, dates or weight, and database_id is its only
''' own id. The constructor empties every string and sets every number to 0 except question_number,
''' which starts at 1.
''' </summary>
Public Class ModelExamSheetVersionQuestion
    Dim _database_id As Long

    Dim _question_number As Integer

    ''' <summary>
    ''' 0 until a caller assigns the student's id.
    ''' </summary>
    Dim _student_database_id As Long

    ''' <summary>
    ''' This string and answer_texts_with_positions are kept apart; neither is computed from the
    ''' other in this class.
    ''' </summary>
    Dim _answer_text_positions As String

    Dim _answer_texts_with_positions As String

    ''' <summary>
    ''' Integer starting at 0, stored as given.
    ''' </summary>
    Dim _answer_point_times As Integer

    Dim _answer_value_text As String

    ''' <summary>
    ''' answer_ids and answer_positions start empty and are stored unchanged.
    ''' </summary>
    Dim _answer_ids As String

    Dim _answer_positions As String

    ''' <summary>
    ''' Integer starting at 0; no member of this class reads it.
    ''' </summary>
    Dim _answer_selection As Integer

    Public Sub New()
        _database_id = 0
        _question_number = 1
        _student_database_id = 0
        _answer_text_positions = ""
        _answer_texts_with_positions = ""
        _answer_point_times = 0
        _answer_value_text = ""
        _answer_ids = ""
        _answer_positions = ""
        _answer_selection = 0
    End Sub

    Public Property database_id() As Long
        Get
            Return _database_id
        End Get
        Set(value As Long)
            _database_id = value
        End Set
    End Property

    Public Property question_number() As Integer
        Get
            Return _question_number
        End Get
        Set(value As Integer)
            _question_number = value
        End Set
    End Property

    Public Property student_database_id() As Long
        Get
            Return _student_database_id
        End Get
        Set(value As Long)
            _student_database_id = value
        End Set
    End Property

    Public Property answer_text_positions() As String
        Get
            Return _answer_text_positions
        End Get
        Set(value As String)
            _answer_text_positions = value
        End Set
    End Property

    Public Property answer_texts_with_positions() As String
        Get
            Return _answer_texts_with_positions
        End Get
        Set(value As String)
            _answer_texts_with_positions = value
        End Set
    End Property

    Public Property answer_point_times() As Integer
        Get
            Return _answer_point_times
        End Get
        Set(value As Integer)
            _answer_point_times = value
        End Set
    End Property

    Public Property answer_value_text() As String
        Get
            Return _answer_value_text
        End Get
        Set(value As String)
            _answer_value_text = value
        End Set
    End Property

    Public Property answer_ids() As String
        Get
            Return _answer_ids
        End Get
        Set(value As String)
            _answer_ids = value
        End Set
    End Property

    Public Property answer_positions() As String
        Get
            Return _answer_positions
        End Get
        Set(value As String)
            _answer_positions = value
        End Set
    End Property

    Public Property answer_selection() As Integer
        Get
            Return _answer_selection
        End Get
        Set(value As Integer)
            _answer_selection = value
        End Set
    End Property

End Class
