' Defines event argument types for runtime move and resize axis changes and for designer
' multi-selection changes. The axis arguments store a missing axis as an empty string. The
' multi-selection arguments build a trimmed id list, with case-insensitive duplicates removed,
' that keeps first-seen order and puts the primary id first.
Imports System.Text.Json
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core

Public NotInheritable Class OMRRuntimeMoveAxisChangedEventArgs
    Inherits EventArgs

    Public Sub New(axis As String)
        Me.Axis = If(axis, String.Empty)
    End Sub

    Public ReadOnly Property Axis As String
End Class

Public NotInheritable Class OMRRuntimeResizeAxisChangedEventArgs
    Inherits EventArgs

    Public Sub New(axis As String)
        Me.Axis = If(axis, String.Empty)
    End Sub

    Public ReadOnly Property Axis As String
End Class

Public NotInheritable Class OMRDesignerMultiSelectionChangedEventArgs
    Inherits EventArgs

    Private ReadOnly _selectedObjectIds As List(Of String)

    ''' <summary>
    ''' For example, primary " A " with selected {"a", "B", Nothing, " b "} gives PrimaryObjectId
    ''' "A" and SelectedObjectIds ["A", "B"].
    ''' </summary>
    Public Sub New(primaryObjectId As String, selectedObjectIds As IEnumerable(Of String))
        primaryObjectId = If(primaryObjectId, String.Empty).Trim()
        Me.PrimaryObjectId = primaryObjectId
        _selectedObjectIds = New List(Of String)()

        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' A blank primary id is kept as empty and is not listed, so the list then begins with the
        ' first non-blank selected id.
        If primaryObjectId.Length > 0 Then
            seen.Add(primaryObjectId)
            _selectedObjectIds.Add(primaryObjectId)
        End If

        If selectedObjectIds IsNot Nothing Then
            For Each selectedObjectId In selectedObjectIds
                Dim normalizedSelectedObjectId = If(selectedObjectId, String.Empty).Trim()
                If normalizedSelectedObjectId.Length = 0 Then
                    Continue For
                End If

                ' HashSet.Add returns False for a repeat, so the first spelling seen is the one
                ' kept.
                If seen.Add(normalizedSelectedObjectId) Then
                    _selectedObjectIds.Add(normalizedSelectedObjectId)
                End If
            Next
        End If
    End Sub

    Public ReadOnly Property PrimaryObjectId As String

    Public ReadOnly Property SelectedObjectIds As IReadOnlyList(Of String)
        Get
            Return _selectedObjectIds
        End Get
    End Property
End Class
