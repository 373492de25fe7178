' Moves values between the form's combo boxes, date picker and status label and plain strings or
' integers. Each Get function casts the selected item to its expected item class. It falls back to
' an empty string, or to level 3 for difficulty, when nothing of that class is selected. Each
' Select routine does the reverse: it scans the items in order and selects the first one whose key
' matches. The small item classes at the end supply those keys and the display text that a
' ComboBox shows through ToString.
Imports System.Globalization

Partial Public Class FormQuestionBankManager
    Inherits System.Windows.Forms.Form

    Private Function GetSelectedSubjectUid(combo As System.Windows.Forms.ComboBox) As String
        Dim item As SubjectComboItem
        item = TryCast(combo.SelectedItem, SubjectComboItem)
        Dim result As String
        ' An empty combo, no selection or an item of another class makes TryCast yield Nothing, so
        ' an empty string is returned instead of an exception.
        If item Is Nothing Then
            result = String.Empty
        Else
            result = item.Uid
        End If
        Return result
    End Function

    Private Shared Function GetSelectedLookupValue(combo As System.Windows.Forms.ComboBox) As String
        Dim item As QuestionBankRepository.LookupItem
        item = TryCast(combo.SelectedItem, QuestionBankRepository.LookupItem)
        Dim result As String
        If item Is Nothing Then
            result = String.Empty
        Else
            result = item.Value
        End If
        Return result
    End Function

    Private Function GetSelectedDifficultyLevel() As Integer
        Dim item As QuestionBankRepository.DifficultyItem
        item = TryCast(ComboBoxDifficulty.SelectedItem, QuestionBankRepository.DifficultyItem)
        Dim result As Integer
        If item Is Nothing Then
            ' The fallback of 3 equals QuestionEditorDefaults.Difficulty, so an unselected combo
            ' reads the same as a fresh editor default.
            result = 3
        Else
            result = item.Level
        End If
        Return result
    End Function

    Private Shared Function GetSelectedTextValue(combo As System.Windows.Forms.ComboBox) As String
        Dim item As TextValueItem
        item = TryCast(combo.SelectedItem, TextValueItem)
        Dim result As String
        If item Is Nothing Then
            result = String.Empty
        Else
            result = item.Value
        End If
        Return result
    End Function

    Private Sub SelectSubject(uid As String)
        For index = 0 To ComboBoxSubject.Items.Count - 1
            Dim item As SubjectComboItem
            item = TryCast(ComboBoxSubject.Items(index), SubjectComboItem)
            ' The match is ordinal and ignores case, so a stored "abc" selects an item whose Uid
            ' is "ABC".
            If item IsNot Nothing AndAlso String.Equals(item.Uid, uid, StringComparison.OrdinalIgnoreCase) Then
                ComboBoxSubject.SelectedIndex = index
                ' Returning at the first match means duplicate keys resolve to the earliest index.
                ' When nothing matches, SelectedIndex is left as it was rather than cleared.
                Return
            End If
        Next
    End Sub

    Private Shared Sub SelectLookup(combo As System.Windows.Forms.ComboBox, value As String)
        For index = 0 To combo.Items.Count - 1
            Dim item As QuestionBankRepository.LookupItem
            item = TryCast(combo.Items(index), QuestionBankRepository.LookupItem)
            If item IsNot Nothing AndAlso String.Equals(item.Value, value, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    Private Sub SelectDifficulty(level As Integer)
        For index = 0 To ComboBoxDifficulty.Items.Count - 1
            Dim item As QuestionBankRepository.DifficultyItem
            item = TryCast(ComboBoxDifficulty.Items(index), QuestionBankRepository.DifficultyItem)
            ' Levels must be equal. For example, asking for 4 when only levels 1 to 3 are listed
            ' leaves the selection unchanged.
            If item IsNot Nothing AndAlso item.Level = level Then
                ComboBoxDifficulty.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    Private Shared Sub SelectTextValue(combo As System.Windows.Forms.ComboBox, value As String)
        For index = 0 To combo.Items.Count - 1
            Dim item As TextValueItem
            item = TryCast(combo.Items(index), TextValueItem)
            If item IsNot Nothing AndAlso String.Equals(item.Value, value, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    Private Shared Sub SetPickerDate(picker As System.Windows.Forms.DateTimePicker, databaseValue As String)
        Dim parsed As DateTime
        ' Parsing with the invariant culture keeps the result independent of the user's regional
        ' settings. Empty, Nothing or unparsable text falls back to today's date.
        If DateTime.TryParse(databaseValue, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            picker.Value = parsed
        Else
            picker.Value = DateTime.Today
        End If
    End Sub

    Private Shared Function QbText(key As String, fallbackValue As String) As String
        ' The form name is prefixed to the key, so QbText("Title", "x") asks the bridge for
        ' "FormQuestionBankManager.Title", with "x" as its fallback.
        Return OMRLanguageBridge.T("FormQuestionBankManager." & key, fallbackValue)
    End Function

    Private Sub SetStatus(textValue As String)
        LabelStatus.Text = textValue
    End Sub

    ''' <summary>
    ''' Initial values for the question editor. Both dictionaries are keyed by question type code
    ''' without regard to case, so "MC" and "mc" share one entry.
    ''' </summary>
    Public NotInheritable Class QuestionEditorDefaults
        Public Property SubjectUid As String = String.Empty
        Public Property TypeCode As String = String.Empty
        Public Property Difficulty As Integer = 3
        Public Property Score As Decimal = 1D
        Public Property Status As String = "Ready"
        Public Property HasDate As Boolean
        Public Property QuestionDate As DateTime = DateTime.Today
        Public Property TextByType As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property OptionsByType As New Dictionary(Of String, List(Of EditorOptionDefault))(StringComparer.OrdinalIgnoreCase)
    End Class

    Public NotInheritable Class EditorOptionDefault
        Public Property Number As String = String.Empty
        Public Property Code As String = String.Empty
        Public Property Text As String = String.Empty
    End Class

    Private NotInheritable Class SubjectComboItem
        Public Property Uid As String = String.Empty
        Public Property Name As String = String.Empty
        ''' <summary>
        ''' The ComboBox displays ToString, so users see Name while Uid stays the key read by
        ''' GetSelectedSubjectUid and matched by SelectSubject.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Private NotInheritable Class TextValueItem
        Public Property Value As String = String.Empty
        Public Property Display As String = String.Empty
        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    Private NotInheritable Class CorrectAnswerChoiceItem
        Public Property Value As String = String.Empty
        Public Property Code As String = String.Empty
        Public Property AnswerText As String = String.Empty
        Public ReadOnly Property Display As String
            Get
                ' A blank or whitespace answer text shows the code alone. Otherwise code "A" with
                ' text "Paris" displays as "A — Paris".
                Return If(String.IsNullOrWhiteSpace(AnswerText), Code, Code & " — " & AnswerText)
            End Get
        End Property
    End Class

End Class
