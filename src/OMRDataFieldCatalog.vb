' Holds the fixed list of fields that layouts can bind to, each with a key, a group, a display
' name and a design-time placeholder. The list is built once, when the class is first used, and
' lookups go through it by key without regard to letter case. GetDesignTimePlaceholder builds on
' FindField and also returns text for keys that are not in the list.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Public NotInheritable Class OMRDataFieldCatalog
    ''' <summary>
    ''' Built once and shared. Callers get a read-only wrapper or a new list of keys, so the catalog
    ''' itself cannot be changed from outside.
    ''' </summary>
    Private Shared ReadOnly _fields As List(Of OMRDataFieldDefinition) = CreateBuiltInFields()

    Private Sub New()
    End Sub

    Public Shared Function GetFields() As IReadOnlyList(Of OMRDataFieldDefinition)
        Return _fields.AsReadOnly()
    End Function

    ''' <summary>
    ''' Returns a new list on each call, in the order the fields are declared, so callers may change
    ''' it freely.
    ''' </summary>
    Public Shared Function GetFieldKeys() As List(Of String)
        Dim keys As New List(Of String)()

        For Each field In _fields
            keys.Add(field.Key)
        Next

        Return keys
    End Function

    Public Shared Function FindField(ByVal key As String) As OMRDataFieldDefinition
        ' Keys are trimmed and compared without regard to case, so " exam.name " finds
        ' "Exam.Name"; a blank key returns Nothing without a search.
        Dim normalizedKey As String = (If(key, String.Empty)).Trim()
        If normalizedKey.Length = 0 Then
            Return Nothing
        End If

        For Each field In _fields
            If String.Equals(field.Key, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return field
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A catalog entry with a non-empty placeholder wins. Otherwise a blank key gives "Data Field"
    ''' and any other key is shown in braces, so "Exam.UID" gives "{Exam.UID}".
    ''' </summary>
    Public Shared Function GetDesignTimePlaceholder(ByVal key As String) As String
        Dim fieldDefinition = FindField(key)
        If fieldDefinition IsNot Nothing AndAlso fieldDefinition.DesignTimePlaceholder.Length > 0 Then
            Return fieldDefinition.DesignTimePlaceholder
        End If

        Dim normalizedKey As String = (If(key, String.Empty)).Trim()
        If normalizedKey.Length = 0 Then
            Return "Data Field"
        End If

        Return "{" & normalizedKey & "}"
    End Function

    Private Shared Function CreateBuiltInFields() As List(Of OMRDataFieldDefinition)
        Return New List(Of OMRDataFieldDefinition) From {
            New OMRDataFieldDefinition("Student.FullName", "Student", "Student Name", "Student Name"),
            New OMRDataFieldDefinition("Student.ID", "Student", "Student ID", "Student ID"),
            New OMRDataFieldDefinition("Student.NationalID", "Student", "National ID", "National ID"),
            New OMRDataFieldDefinition("Student.Class", "Student", "Class", "Class"),
            New OMRDataFieldDefinition("Student.Section", "Student", "Section", "Section"),
            New OMRDataFieldDefinition("Exam.Name", "Exam", "Exam Name", "Exam Name"),
            New OMRDataFieldDefinition("Exam.Date", "Exam", "Exam Date", "Exam Date"),
            New OMRDataFieldDefinition("Exam.Code", "Exam", "Exam Code", "Exam Code"),
            New OMRDataFieldDefinition("Subject.Name", "Subject", "Subject Name", "Subject Name"),
            New OMRDataFieldDefinition("Subject.Code", "Subject", "Subject Code", "Subject Code"),
            New OMRDataFieldDefinition("Sheet.Version", "Sheet", "Sheet Version", "Sheet Version"),
            New OMRDataFieldDefinition("Sheet.Number", "Sheet", "Sheet Number", "Sheet Number"),
            New OMRDataFieldDefinition("Sheet.SerialNumber", "Sheet", "Sheet Serial Number", "Sheet Serial Number")
        }
    End Function
End Class
