''' <summary>
''' Rendering switches; by default paper fill, page border and answer selections are on and the
''' margin guide is off.
''' </summary>
Friend NotInheritable Class OMRRenderOptions
    Public Property FillPaperBackground As Boolean = True
    Public Property ShowPageBorder As Boolean = True
    Public Property ShowMarginGuide As Boolean = False
    Public Property ShowAnswerSelections As Boolean = True
End Class
