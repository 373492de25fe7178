''' <summary>
''' Holds one cell of a question block grid: its place by sub_row and sub_column, its question
''' number, and its own question, answer and points data. The constructor starts the place at 1,1,
''' the question number at 1 and points at 10 and leaves the texts empty; properties pass values
''' through without checks.
''' </summary>
Public Class ModelExamQuestionBlockCell
    Inherits ModelExamRecord

    ''' <summary>
    ''' Hides the base class's _database_id, so through a ModelExamRecord reference the base value,
    ''' not this one, is seen.
    ''' </summary>
    Dim _database_id As Long

    ''' <summary>
    ''' Like the block's columns_number and rows_number, the constructor starts sub_row and
    ''' sub_column at 1.
    ''' </summary>
    Dim _sub_row As Integer

    Dim _sub_column As Integer

    Dim _question_number As Integer

    Dim _question_text As String

    Dim _question_type As Integer

    Dim _answer_texts As String

    Dim _answer_is_correct As String

    Dim _points As Integer

    Dim _answers_common_properties As String

    Dim _random_control As Integer

    Public Sub New()
        MyBase.New()
        _database_id = 0
        _sub_row = 1
        _sub_column = 1
        _question_number = 1
        _question_text = ""
        _question_type = 1
        _answer_texts = ""
        _answer_is_correct = ""
        ' Left empty here instead of being built from ProgramLocalData as in
        ' ModelExamQuestionBlock, so a new cell has no scoring string until a caller sets one.
        _answers_common_properties = ""
        ' Starts at 10, the same as a new block's points; the two are separate fields.
        _points = 10
        ' Starts at 0 and is stored as given; no member of this class reads it.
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

    Public Property sub_row() As Integer
        Get
            Return _sub_row
        End Get
        Set(value As Integer)
            _sub_row = value
        End Set
    End Property

    Public Property sub_column() As Integer
        Get
            Return _sub_column
        End Get
        Set(value As Integer)
            _sub_column = value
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

    Public Property question_text() As String
        Get
            Return _question_text
        End Get
        Set(value As String)
            _question_text = value
        End Set
    End Property

    Public Property question_type() As Integer
        Get
            Return _question_type
        End Get
        Set(value As Integer)
            _question_type = value
        End Set
    End Property

    Public Property answer_texts() As String
        Get
            Return _answer_texts
        End Get
        Set(value As String)
            _answer_texts = value
        End Set
    End Property

    Public Property answer_is_correct() As String
        Get
            Return _answer_is_correct
        End Get
        Set(value As String)
            _answer_is_correct = value
        End Set
    End Property

    Public Property answers_common_properties() As String
        Get
            Return _answers_common_properties
        End Get
        Set(value As String)
            _answers_common_properties = value
        End Set
    End Property

    Public Property points() As Integer
        Get
            Return _points
        End Get
        Set(value As Integer)
            _points = value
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
