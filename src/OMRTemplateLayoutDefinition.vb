''' <summary>
''' Gathers a template's page and every layout item collection, each list starting empty so items
''' can be added without null checks. The page is pinned to a full A4 portrait sheet: the Page
''' getter and setter both re-impose 210 x 297 mm and the A4Full profile. PageProfile discards
''' assigned values and always reports A4Full, so any other size or profile set on the page is
''' overwritten at the next access.
''' </summary>
Public Class OMRTemplateLayoutDefinition
    Public Property SchemaVersion As Integer = 24

    Private _page As New OMRPageLayoutItem()

    Public Property Page As OMRPageLayoutItem
        Get
            ' If the field has become Nothing, a new page is created here, so callers never
            ' receive a null page.
            If _page Is Nothing Then
                _page = New OMRPageLayoutItem()
            End If
            _page.WidthMm = 210
            _page.HeightMm = 297
            _page.PageProfile = OMRPageProfile.A4Full
            Return _page
        End Get
        Set(value As OMRPageLayoutItem)
            ' Assigning Nothing stores a fresh default page instead of a null one.
            _page = If(value, New OMRPageLayoutItem())
            _page.WidthMm = 210
            _page.HeightMm = 297
            _page.PageProfile = OMRPageProfile.A4Full
        End Set
    End Property

    Public Property PageProfile As OMRPageProfile
        Get
            Page.PageProfile = OMRPageProfile.A4Full
            Return OMRPageProfile.A4Full
        End Get
        Set(value As OMRPageProfile)
            Page.PageProfile = OMRPageProfile.A4Full
        End Set
    End Property

    Public Property ObjectGroups As New List(Of OMRDesignGroupLayoutItem)
    Public Property ObjectGroupAssignments As New List(Of OMRObjectGroupAssignment)

    Public Property HeaderBlock As New OMRHeaderBlockLayoutItem()
    Public Property QuestionBlocks As New List(Of OMRQuestionBlockLayoutItem)
    Public Property Lines As New List(Of OMRLineLayoutItem)
    Public Property Frames As New List(Of OMRFrameLayoutItem)
    Public Property Shapes As New List(Of OMRShapeLayoutItem)
    Public Property Tables As New List(Of OMRTableLayoutItem)
    Public Property BubbleGrids As New List(Of OMRBubbleGridLayoutItem)
    Public Property RegistrationMarks As New List(Of OMRRegistrationMarkLayoutItem)
    Public Property MachineCodes As New List(Of OMRMachineCodeLayoutItem)
    Public Property Images As New List(Of OMRImageLayoutItem)
    Public Property Texts As New List(Of OMRTextLayoutItem)
    Public Property Questions As New List(Of OMRQuestionLayoutItem)
End Class
