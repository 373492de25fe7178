''' <summary>
''' Holds one question block as an in-memory record: labels for class, section and subject, a grid
''' of columns and rows, variant numbering, default question and answer data, and a list of
''' ModelExamQuestionBlockCell entries. The constructor gives every field a starting value,
''' including a fresh GUID string for question_variant_id and a scoring string built from the shared
''' ProgramLocalData points, so a new block is usable without further setup. Each property stores
''' and returns its field unchanged; only cells_count derives its value, counting the list at the
''' moment it is read.
''' </summary>
Public Class ModelExamQuestionBlock
    Inherits ModelExamRecord

    ''' <summary>
    ''' Has the same name as the base class's protected _database_id and hides it, so database_id
    ''' here reads and writes this field, while code holding the object as a ModelExamRecord reaches
    ''' the base field instead; the two values are not kept in step.
    ''' </summary>
    Private _database_id As Long

    Private _full_class_name As String

    Private _college_class_name As String

    Private _section_name As String

    Private _subject_code As String

    ''' <summary>
    ''' Likewise hides the base _title, so a title set through this class is not seen through a
    ''' ModelExamRecord reference.
    ''' </summary>
    Private _title As String

    Private _template_Id As String

    ''' <summary>
    ''' Columns and rows both start at 1, so a new block describes a 1 by 1 grid; the setters accept
    ''' any Integer, including zero or negatives.
    ''' </summary>
    Private _columns_number As Integer

    Private _rows_number As Integer

    Private _first_question_number As Integer

    ''' <summary>
    ''' maximum_variant_number and this_variant_number both start at 1, and the setters do not hold
    ''' this_variant_number within the maximum.
    ''' </summary>
    Private _maximum_variant_number As Integer

    Private _this_variant_number As Integer

    Private _question_variant_id As String

    Private _variant_name As String

    Private _variant_number As Integer

    Private _question_text As String

    Private _question_type As Integer

    Private _answer_texts As String

    Private _answer_is_correct As String

    Private _points As Integer

    Private _answers_common_properties As String

    ''' <summary>
    ''' Holds the count from the last read of cells_count and is refreshed only there, so between
    ''' reads it can differ from the list.
    ''' </summary>
    Private _cells_count As Integer

    ''' <summary>
    ''' Created empty by the constructor; the cells setter replaces the reference outright, so a
    ''' list passed in stays shared with the caller.
    ''' </summary>
    Private _cells As List(Of ModelExamQuestionBlockCell)
    Public Sub New()
        MyBase.New()
        _database_id = 0
        ' Sets the base class's _weight, which this class does not hide, so weight on a new block
        ' reads -1 instead of the 0 a bare ModelExamRecord has.
        _weight = -1
        _full_class_name = ""
        _college_class_name = ""
        _section_name = ""
        _subject_code = ""
        _title = ""
        _template_Id = ""
        _columns_number = 1
        _rows_number = 1
        _first_question_number = 1
        _maximum_variant_number = 1
        _this_variant_number = 1
        ' Every new block gets its own GUID string, so two freshly built blocks differ unless a
        ' caller overwrites the id.
        _question_variant_id = Guid.NewGuid().ToString()
        _variant_name = ""
        _variant_number = 1
        _question_text = ""
        _question_type = 1
        _answer_texts = ""
        _answer_is_correct = ""
        ' Built at construction time as correct points, wrong points and 0, joined by commas; with
        ' the defaults 1 and 0 this gives "1,0,0", and if PointsForCorrectAnswer were 2 it would
        ' give "2,0,0". Changing ProgramLocalData later leaves blocks already built unchanged.
        _answers_common_properties = ProgramLocalData.PointsForCorrectAnswer.ToString() & "," & ProgramLocalData.PointsForWrongAnswer.ToString() & ",0"
        ' Set to 10 on its own, independent of the points inside answers_common_properties;
        ' neither value is computed from the other.
        _points = 10
        _cells_count = 0
        _cells = New List(Of ModelExamQuestionBlockCell)
    End Sub

    Public Property database_id() As Long
        Get
            Return _database_id
        End Get
        Set(value As Long)
            _database_id = value
        End Set
    End Property

    Public Property full_class_name() As String
        Get
            Return _full_class_name
        End Get
        Set(value As String)
            _full_class_name = value
        End Set
    End Property

    Public Property college_class_name() As String
        Get
            Return _college_class_name
        End Get
        Set(value As String)
            _college_class_name = value
        End Set
    End Property

    Public Property section_name() As String
        Get
            Return _section_name
        End Get
        Set(value As String)
            _section_name = value
        End Set
    End Property

    Public Property subject_code() As String
        Get
            Return _subject_code
        End Get
        Set(value As String)
            _subject_code = value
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

    Public Property template_Id() As String
        Get
            Return _template_Id
        End Get
        Set(value As String)
            _template_Id = value
        End Set
    End Property

    Public Property columns_number() As Integer
        Get
            Return _columns_number
        End Get
        Set(value As Integer)
            _columns_number = value
        End Set
    End Property

    Public Property rows_number() As Integer
        Get
            Return _rows_number
        End Get
        Set(value As Integer)
            _rows_number = value
        End Set
    End Property

    Public Property first_question_number() As Integer
        Get
            Return _first_question_number
        End Get
        Set(value As Integer)
            _first_question_number = value
        End Set
    End Property

    Public Property maximum_variant_number() As Integer
        Get
            Return _maximum_variant_number
        End Get
        Set(value As Integer)
            _maximum_variant_number = value
        End Set
    End Property

    Public Property this_variant_number() As Integer
        Get
            Return _this_variant_number
        End Get
        Set(value As Integer)
            _this_variant_number = value
        End Set
    End Property

    Public Property question_variant_id() As String
        Get
            Return _question_variant_id
        End Get
        Set(value As String)
            _question_variant_id = value
        End Set
    End Property

    Public Property variant_name() As String
        Get
            Return _variant_name
        End Get
        Set(value As String)
            _variant_name = value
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

    Public Property points() As Integer
        Get
            Return _points
        End Get
        Set(value As Integer)
            _points = value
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

    ''' <summary>
    ''' If this is set to Nothing, reading cells_count throws a NullReferenceException.
    ''' </summary>
    Public Property cells() As List(Of ModelExamQuestionBlockCell)
        Get
            Return _cells
        End Get
        Set(value As List(Of ModelExamQuestionBlockCell))
            _cells = value
        End Set
    End Property


    Public ReadOnly Property cells_count() As Integer
        Get
            ' Recounts on every read, so cells added or removed show at once; an empty list gives
            ' 0.
            _cells_count = _cells.Count
            Return _cells_count
        End Get
    End Property


End Class

''' <summary>
''' Program defaults for new question blocks: 1 point for a correct answer and 0 for a wrong one.
''' </summary>
Public NotInheritable Class ProgramLocalData
    ''' <summary>
    ''' Shared by the whole program and read only when a ModelExamQuestionBlock is constructed, so a
    ''' change affects only blocks created afterwards.
    ''' </summary>
    Public Shared Property PointsForCorrectAnswer As Integer = 1
    ''' <summary>
    ''' Becomes the second value of the answers_common_properties string of each block built after
    ''' it is set.
    ''' </summary>
    Public Shared Property PointsForWrongAnswer As Integer = 0
End Class
