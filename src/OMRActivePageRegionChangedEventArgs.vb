''' <summary>
''' Carries the newly active page region to handlers of an active-region change event.
''' </summary>
Public NotInheritable Class OMRActivePageRegionChangedEventArgs
    Inherits EventArgs

    Public Sub New(activeRegion As OMRActivePageRegion)
        Me.ActiveRegion = activeRegion
    End Sub

    Public ReadOnly Property ActiveRegion As OMRActivePageRegion

End Class
