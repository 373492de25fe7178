''' <summary>
''' Records one use of a question block within an exam: the exam by a Long id, the block and its
''' selected variant by string ids, and a title, grid size, first question number, answer sheet
''' template id and selected variant number held on the usage itself. The constructor sets ids to 0
''' or an empty string and the layout numbers to 1, and properties store values unchanged. It does
''' not set the base _weight, so weight stays 0 here, unlike the -1 a new ModelExamQuestionBlock
''' gets.
''' </summary>
Public Class ModelExamQuestionBlockUsage
    Inherits ModelExamRecord
    ''' <summary>
    ''' Hides the base _database_id, so a ModelExamRecord reference reads a different value from
    ''' database_id here.
    ''' </summary>
    Private _database_id As Long

    Private _exam_id As Long

    ''' <summary>
    ''' Both block ids are strings that start empty, unlike the Long exam_id, which starts at 0.
    ''' </summary>
    Private _question_block_id As String

    Private _selected_variant_id As String

    ''' <summary>
    ''' Kept under its own name, apart from the base title, which this constructor leaves as
    ''' Nothing.
    ''' </summary>
    Private _exam_question_block_title As String

    ''' <summary>
    ''' These layout values are stored on the usage itself, so changing a ModelExamQuestionBlock
    ''' object later does not change them.
    ''' </summary>
    Private _question_block_columns_number As Integer

    Private _question_block_rows_number As Integer

    Private _question_block_first_number As Integer

    Private _question_block_answer_sheet_template_id As String

    Private _question_block_selected_variant_number As Integer

    Public Sub New()
        MyBase.New()
        _database_id = 0
        _exam_id = 0
        _question_block_id = ""
        _selected_variant_id = ""
        _exam_question_block_title = ""
        _question_block_columns_number = 1
        _question_block_rows_number = 1
        _question_block_first_number = 1
        _question_block_answer_sheet_template_id = ""
        ' Starts at 1, matching the starting variant numbers of a new ModelExamQuestionBlock.
        _question_block_selected_variant_number = 1
    End Sub

    Public Property database_id() As Long
        Get
            Return _database_id
        End Get
        Set(value As Long)
            _database_id = value
        End Set
    End Property

    Public Property exam_id() As Long
        Get
            Return _exam_id
        End Get
        Set(value As Long)
            _exam_id = value
        End Set
    End Property

    Public Property question_block_id() As String
        Get
            Return _question_block_id
        End Get
        Set(value As String)
            _question_block_id = value
        End Set
    End Property

    Public Property selected_variant_id() As String
        Get
            Return _selected_variant_id
        End Get
        Set(value As String)
            _selected_variant_id = value
        End Set
    End Property

    Public Property exam_question_block_title() As String
        Get
            Return _exam_question_block_title
        End Get
        Set(value As String)
            _exam_question_block_title = value
        End Set
    End Property

    Public Property question_block_columns_number() As Integer
        Get
            Return _question_block_columns_number
        End Get
        Set(value As Integer)
            _question_block_columns_number = value
        End Set
    End Property

    Public Property question_block_rows_number() As Integer
        Get
            Return _question_block_rows_number
        End Get
        Set(value As Integer)
            _question_block_rows_number = value
        End Set
    End Property

    Public Property question_block_first_number() As Integer
        Get
            Return _question_block_first_number
        End Get
        Set(value As Integer)
            _question_block_first_number = value
        End Set
    End Property

    Public Property question_block_answer_sheet_template_id() As String
        Get
            Return _question_block_answer_sheet_template_id
        End Get
        Set(value As String)
            _question_block_answer_sheet_template_id = value
        End Set
    End Property

    Public Property question_block_selected_variant_number() As Integer
        Get
            Return _question_block_selected_variant_number
        End Get
        Set(value As Integer)
            _question_block_selected_variant_number = value
        End Set
    End Property

End Class
