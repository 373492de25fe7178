''' <summary>
''' Works out the text a layout item shows, either from its own fixed text or from values in an
''' OMRDataBindingContext. For data-bound items it tries the context, then the item's fallback text,
''' then, at design time only, a placeholder from OMRDataFieldCatalog, and otherwise returns an
''' empty string. Machine-code items map each data source to a main key and an optional second key,
''' and composite items fill four fixed tokens in a template. No input, including Nothing, makes
''' these methods throw; a missing value always becomes an empty string or a placeholder.
''' </summary>
Public NotInheritable Class OMRDataBindingResolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Order of precedence for a data field: a context value, even an empty one, then the item's
    ''' non-empty FallbackText, then the design-time placeholder, then an empty string.
    ''' </summary>
    Public Shared Function ResolveTextContent(ByVal textItem As OMRTextLayoutItem, ByVal dataContext As OMRDataBindingContext, ByVal useDesignTimePlaceholder As Boolean) As String
        If textItem Is Nothing Then
            Return String.Empty
        End If

        If textItem.ContentSource <> OMRTextContentSource.DataField Then
            Return If(textItem.Text, String.Empty)
        End If

        ' A blank key makes TryGetText fail, so the code moves on to the fallback text and
        ' placeholder.
        Dim dataFieldKey As String = (If(textItem.DataFieldKey, String.Empty)).Trim()

        Dim resolvedText As String = String.Empty
        If dataContext IsNot Nothing AndAlso dataContext.TryGetText(dataFieldKey, resolvedText) Then
            Return resolvedText
        End If

        Dim fallbackText As String = If(textItem.FallbackText, String.Empty)
        If fallbackText.Length > 0 Then
            Return fallbackText
        End If

        If useDesignTimePlaceholder Then
            Return OMRDataFieldCatalog.GetDesignTimePlaceholder(dataFieldKey)
        End If

        Return String.Empty
    End Function

    Public Shared Function ResolveMachineCodeContent(ByVal codeItem As OMRMachineCodeLayoutItem, ByVal dataContext As OMRDataBindingContext, ByVal useDesignTimePlaceholder As Boolean) As String
        If codeItem Is Nothing Then
            Return String.Empty
        End If

        Select Case codeItem.DataSource
            Case OMRMachineCodeDataSource.StudentUID
                ' The UID is read from "Student.UID" first and from "Student.ID" only if that is
                ' missing; the placeholder comes from the catalog entry for "Student.ID", which is
                ' "Student ID".
                Return ResolveMachineCodeField(dataContext, "Student.UID", "Student.ID", OMRDataFieldCatalog.GetDesignTimePlaceholder("Student.ID"), useDesignTimePlaceholder)
            Case OMRMachineCodeDataSource.StudentName
                Return ResolveMachineCodeField(dataContext, "Student.FullName", Nothing, OMRDataFieldCatalog.GetDesignTimePlaceholder("Student.FullName"), useDesignTimePlaceholder)
            Case OMRMachineCodeDataSource.ExamUID
                ' "Exam.UID" and "Template.UID" have no catalog entry, so literal placeholder text
                ' is passed here instead of the catalog's "{key}" form.
                Return ResolveMachineCodeField(dataContext, "Exam.UID", Nothing, "Exam UID", useDesignTimePlaceholder)
            Case OMRMachineCodeDataSource.TemplateUID
                Return ResolveMachineCodeField(dataContext, "Template.UID", Nothing, "Template UID", useDesignTimePlaceholder)
            Case OMRMachineCodeDataSource.Composite
                Return ResolveMachineCodeTemplate(If(codeItem.CompositeTemplate, String.Empty), dataContext, useDesignTimePlaceholder)
            Case Else
                ' Any other data source shows the item's FixedText.
                Return If(codeItem.FixedText, String.Empty)
        End Select
    End Function

    ''' <summary>
    ''' Returns the value under the main key, else the value under the trimmed second key, else
    ''' designTimeToken at design time, else an empty string.
    ''' </summary>
    Private Shared Function ResolveMachineCodeField(ByVal dataContext As OMRDataBindingContext, ByVal primaryKey As String, ByVal fallbackKey As String, ByVal designTimeToken As String, ByVal useDesignTimePlaceholder As Boolean) As String
        Dim resolvedValue As String = String.Empty

        If dataContext IsNot Nothing AndAlso dataContext.TryGetText(primaryKey, resolvedValue) Then
            Return resolvedValue
        End If

        Dim normalizedFallbackKey As String = (If(fallbackKey, String.Empty)).Trim()
        If normalizedFallbackKey.Length > 0 AndAlso dataContext IsNot Nothing AndAlso dataContext.TryGetText(normalizedFallbackKey, resolvedValue) Then
            Return resolvedValue
        End If

        If useDesignTimePlaceholder Then
            Return If(designTimeToken, String.Empty)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' All four fields are resolved whether or not their tokens appear. With Exam.UID "E1" and only
    ''' Student.ID 42 set, "{{ExamUID}}-{{StudentUID}}" becomes "E1-42".
    ''' </summary>
    Private Shared Function ResolveMachineCodeTemplate(ByVal templateText As String, ByVal dataContext As OMRDataBindingContext, ByVal useDesignTimePlaceholder As Boolean) As String
        Dim resolvedText As String = If(templateText, String.Empty)
        resolvedText = ReplaceMachineCodeToken(resolvedText, "{{StudentUID}}", ResolveMachineCodeField(dataContext, "Student.UID", "Student.ID", OMRDataFieldCatalog.GetDesignTimePlaceholder("Student.ID"), useDesignTimePlaceholder))
        resolvedText = ReplaceMachineCodeToken(resolvedText, "{{StudentName}}", ResolveMachineCodeField(dataContext, "Student.FullName", Nothing, OMRDataFieldCatalog.GetDesignTimePlaceholder("Student.FullName"), useDesignTimePlaceholder))
        resolvedText = ReplaceMachineCodeToken(resolvedText, "{{ExamUID}}", ResolveMachineCodeField(dataContext, "Exam.UID", Nothing, "Exam UID", useDesignTimePlaceholder))
        resolvedText = ReplaceMachineCodeToken(resolvedText, "{{TemplateUID}}", ResolveMachineCodeField(dataContext, "Template.UID", Nothing, "Template UID", useDesignTimePlaceholder))
        Return resolvedText
    End Function

    Private Shared Function ReplaceMachineCodeToken(ByVal sourceText As String, ByVal token As String, ByVal replacement As String) As String
        If String.IsNullOrEmpty(sourceText) OrElse String.IsNullOrEmpty(token) Then
            Return If(sourceText, String.Empty)
        End If

        ' String.Replace matches the token by exact characters and case, so "{{studentuid}}" stays
        ' unchanged.
        Return sourceText.Replace(token, If(replacement, String.Empty))
    End Function

    Public Shared Function ResolveDesignTimeText(ByVal textItem As OMRTextLayoutItem) As String
        ' Passing no context means every data field falls through to its fallback text or its
        ' placeholder.
        Return ResolveTextContent(textItem, Nothing, True)
    End Function
End Class
