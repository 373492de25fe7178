' Changes where the selected designer object sits in the page layout's stacking order, and sends
' the current selection to the hosted web document as script. Bring-to-front and send-to-back both
' look up the selected id in the current layout's object collections. They read and write the
' found object's ZIndex through reflection, then commit the layout change with a text label and
' refresh the page in place. The selection sync builds script strings that first check whether
' each window function exists. It uses the set-selection call when more than one id is selected.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Reflection
Imports System.Text.Json

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns False, and commits nothing, when there is no selection or layout, the id matches no
    ''' object, the object has no readable Integer ZIndex, or the object already counts as on top.
    ''' </summary>
    Public Function BringSelectedRuntimeDesignerObjectToFront() As Boolean

        Dim selectedObjectId As String = (If(_selectedRuntimeDesignerObjectId, String.Empty)).Trim()

        If selectedObjectId.Length = 0 OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then

            Return False

        End If

        Dim objectModel As Object = FindPersistentRuntimeDesignerObjectById(selectedObjectId)

        Dim currentZIndex As Integer = 0

        If objectModel Is Nothing OrElse Not TryGetPersistentObjectZIndex(objectModel, currentZIndex) Then

            Return False

        End If

        Dim topZIndex As Integer = GetNextPersistentObjectZIndex(_pageSurface.CurrentLayout)

        ' The object counts as topmost when its index is at least one less than the value from
        ' GetNextPersistentObjectZIndex. For example, with a top of 5, an index of 4 returns
        ' False, while an index of 2 is set to 5.
        If currentZIndex >= topZIndex - 1 Then

            Return False

        End If

        ' Stopping here when the write fails means no layout change is committed or refreshed.
        If Not TrySetPersistentObjectZIndex(objectModel, topZIndex) Then

            Return False

        End If

        Dim typeName As String = GetRuntimeDesignerObjectTypeName(selectedObjectId)

        ' A blank type name falls back to the word "object", giving the label "Bring object to
        ' front".
        CommitLayoutChangeAndRefreshPageInPlace("Bring " & If(String.IsNullOrWhiteSpace(typeName), "object", typeName) & " to front")

        Return True

    End Function

    ''' <summary>
    ''' Puts the object one below the layout's lowest index, so indexes can go negative. For
    ''' example, with a minimum of 0, an index of 3 becomes -1. An object already at the minimum
    ''' returns False, even when other objects share that index.
    ''' </summary>
    Public Function SendSelectedRuntimeDesignerObjectToBack() As Boolean

        Dim selectedObjectId As String = (If(_selectedRuntimeDesignerObjectId, String.Empty)).Trim()

        If selectedObjectId.Length = 0 OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then

            Return False

        End If

        Dim objectModel As Object = FindPersistentRuntimeDesignerObjectById(selectedObjectId)

        Dim currentZIndex As Integer = 0

        If objectModel Is Nothing OrElse Not TryGetPersistentObjectZIndex(objectModel, currentZIndex) Then

            Return False

        End If

        Dim bottomZIndex As Integer = GetMinimumPersistentObjectZIndex(_pageSurface.CurrentLayout)

        If currentZIndex <= bottomZIndex Then

            Return False

        End If

        If Not TrySetPersistentObjectZIndex(objectModel, bottomZIndex - 1) Then

            Return False

        End If

        Dim typeName As String = GetRuntimeDesignerObjectTypeName(selectedObjectId)

        CommitLayoutChangeAndRefreshPageInPlace("Send " & If(String.IsNullOrWhiteSpace(typeName), "object", typeName) & " to back")

        Return True

    End Function

    ''' <summary>
    ''' Scans the collections in a fixed order: Frames, Shapes, Tables, MachineCodes, Images,
    ''' RegistrationMarks, BubbleGrids, Texts, Lines. It returns the first item whose id matches, so
    ''' a duplicate id in a later collection is never reached. Null collections and null items are
    ''' skipped. The result is typed Object because the item classes differ, which is why the ZIndex
    ''' helpers use reflection.
    ''' </summary>
    Private Function FindPersistentRuntimeDesignerObjectById(objectId As String) As Object

        Dim targetId As String = (If(objectId, String.Empty)).Trim()

        If targetId.Length = 0 OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then

            Return Nothing

        End If

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout

        If layout.Frames IsNot Nothing Then

            For Each item As OMRFrameLayoutItem In layout.Frames

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.Shapes IsNot Nothing Then

            For Each item As OMRShapeLayoutItem In layout.Shapes

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.Tables IsNot Nothing Then

            For Each item As OMRTableLayoutItem In layout.Tables

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.MachineCodes IsNot Nothing Then

            For Each item As OMRMachineCodeLayoutItem In layout.MachineCodes

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.Images IsNot Nothing Then

            For Each item As OMRImageLayoutItem In layout.Images

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.RegistrationMarks IsNot Nothing Then

            For Each item As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.BubbleGrids IsNot Nothing Then

            For Each item As OMRBubbleGridLayoutItem In layout.BubbleGrids

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.Texts IsNot Nothing Then

            For Each item As OMRTextLayoutItem In layout.Texts

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        If layout.Lines IsNot Nothing Then

            For Each item As OMRLineLayoutItem In layout.Lines

                If item IsNot Nothing AndAlso RuntimeDesignerObjectIdsMatch(item.Id, targetId) Then
                    Return item
                End If

            Next

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Accepts only a public instance property named ZIndex whose type is exactly Integer, so a
    ''' Long or Nullable(Of Integer) property fails. zIndex is reset to 0 first, so every False path
    ''' leaves it at 0.
    ''' </summary>
    Private Shared Function TryGetPersistentObjectZIndex(objectModel As Object, ByRef zIndex As Integer) As Boolean

        zIndex = 0

        If objectModel Is Nothing Then

            Return False

        End If

        Dim propertyInfo As PropertyInfo = objectModel.GetType().GetProperty("ZIndex", BindingFlags.Instance Or BindingFlags.Public)

        If propertyInfo Is Nothing OrElse Not propertyInfo.CanRead OrElse propertyInfo.PropertyType IsNot GetType(Integer) Then

            Return False

        End If

        Dim value As Object = propertyInfo.GetValue(objectModel)

        If value Is Nothing Then

            Return False

        End If

        zIndex = CInt(value)

        Return True

    End Function

    ''' <summary>
    ''' Uses the same lookup rule as the getter, but requires a setter instead of a getter, so a
    ''' read-only ZIndex returns False.
    ''' </summary>
    Private Shared Function TrySetPersistentObjectZIndex(objectModel As Object, zIndex As Integer) As Boolean

        If objectModel Is Nothing Then

            Return False

        End If

        Dim propertyInfo As PropertyInfo = objectModel.GetType().GetProperty("ZIndex", BindingFlags.Instance Or BindingFlags.Public)

        If propertyInfo Is Nothing OrElse Not propertyInfo.CanWrite OrElse propertyInfo.PropertyType IsNot GetType(Integer) Then

            Return False

        End If

        propertyInfo.SetValue(objectModel, zIndex)

        Return True

    End Function

    ''' <summary>
    ''' An empty selection also clears the multi-selection primary id and the id set. This keeps the
    ''' stored state in line with the cleared document selection.
    ''' </summary>
    Private Sub ApplyRuntimeDesignerSelectionToDocument()

        If String.IsNullOrWhiteSpace(_selectedRuntimeDesignerObjectId) Then

            _runtimeDesignerMultiSelectionPrimaryObjectId = String.Empty

            _runtimeDesignerMultiSelectedObjectIds.Clear()

            ExecuteScriptSafely("if(window.clearOmrRuntimeDesignerObjectSelection){window.clearOmrRuntimeDesignerObjectSelection();}")

            Return

        End If

        Dim selectedIds As List(Of String) = GetRuntimeDesignerSelectionIdsForDocument()

        If selectedIds.Count > 1 Then

            ' The id list is serialized to a JSON array and inserted as a JavaScript array
            ' literal. The primary id is passed separately as an escaped string. If the page has
            ' no set-selection function, only the primary object is selected.
            Dim selectedIdsJson As String = JsonSerializer.Serialize(selectedIds)

            ExecuteScriptSafely("if(window.setOmrRuntimeDesignerObjectSelectionSet){window.setOmrRuntimeDesignerObjectSelectionSet('" & EscapeJavaScriptString(_selectedRuntimeDesignerObjectId) & "'," & selectedIdsJson & ");}else if(window.selectOmrRuntimeDesignerObject){window.selectOmrRuntimeDesignerObject('" & EscapeJavaScriptString(_selectedRuntimeDesignerObjectId) & "');}")

            Return

        End If

        ' A single selection is sent as one escaped id. If selectOmrRuntimeDesignerObject is not
        ' defined, the script does nothing.
        ExecuteScriptSafely("if(window.selectOmrRuntimeDesignerObject){window.selectOmrRuntimeDesignerObject('" & EscapeJavaScriptString(_selectedRuntimeDesignerObjectId) & "');}")

    End Sub

End Class
