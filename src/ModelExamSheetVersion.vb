' Holds one exam sheet version record: class, section and subject labels, a subject name, a title,
' an answer sheet template id and an Integer code_4_digits, on top of the ModelExamRecord fields.
' The constructor empties the strings and sets the base weight to -1, the same start a
' ModelExamQuestionBlock gets, and each property passes its value through unchanged. Option
' Explicit On requires every variable in the file to be declared.
Option Explicit On
Public Class ModelExamSheetVersion
    Inherits ModelExamRecord

    ''' <summary>
    ''' Hides the base _database_id, and _title below hides the base _title, so values set here are
    ''' not seen through a ModelExamRecord reference.
    ''' </summary>
    Private _database_id As Long

    Private _full_class_name As String

    Private _college_class_name As String

    Private _section_name As String

    Private _subject_code As String

    Private _subject_name As String

    Private _title As String

    Private _template_Id As String

    ''' <summary>
    ''' Not set by the constructor, so it stays 0 until assigned; as an Integer it keeps no leading
    ''' zeros, so 0042 reads back as 42.
    ''' </summary>
    Private _code_4_digits As Integer

    Public Sub New()
        MyBase.New()
        _database_id = 0
        ' Writes the base class's _weight, which this class does not hide.
        _weight = -1
        _full_class_name = ""
        _college_class_name = ""
        _section_name = ""
        _subject_code = ""
        _subject_name = ""
        _title = ""
        _template_Id = ""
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

    Public Property subject_name() As String
        Get
            Return _subject_name
        End Get
        Set(value As String)
            _subject_name = value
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

    Public Property code_4_digits() As Integer
        Get
            Return _code_4_digits
        End Get
        Set(value As Integer)
            _code_4_digits = value
        End Set
    End Property

End Class
