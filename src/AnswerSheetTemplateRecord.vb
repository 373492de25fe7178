''' <summary>
''' Holds one row of the AnswerSheetTemplates table as the repository reads it. A new instance
''' describes a locked, active Draft template on a full A4 page of 210 by 297 mm, with an empty JSON
''' object as its layout.
''' </summary>
Public Class AnswerSheetTemplateRecord
    Public Property TemplateID As Integer
    Public Property TemplateUID As String = String.Empty
    Public Property TemplateName As String = String.Empty
    Public Property PageProfile As String = "A4_Full"
    Public Property LogicalWidthMm As Double = 210.0R
    Public Property LogicalHeightMm As Double = 297.0R
    Public Property LayoutDefinitionJson As String = "{}"
    Public Property TemplateStatus As String = "Draft"
    Public Property IsLocked As Boolean = True
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String = String.Empty
    Public Property UpdatedAt As String = String.Empty
End Class
