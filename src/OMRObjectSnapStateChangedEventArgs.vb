' Immutable event payloads: one reports the object-snap mode and whether it is armed or completed,
' the other whether the scene pan hand is closed.
#Region "Alignment Guide Support"

Public NotInheritable Class OMRObjectSnapStateChangedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal mode As OMRObjectSnapMode, ByVal isArmed As Boolean, ByVal completed As Boolean)
        Me.Mode = mode
        Me.IsArmed = isArmed
        Me.Completed = completed
    End Sub

    Public ReadOnly Property Mode As OMRObjectSnapMode
    Public ReadOnly Property IsArmed As Boolean
    Public ReadOnly Property Completed As Boolean
End Class

Public NotInheritable Class OMRScenePanHandStateChangedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal isClosed As Boolean)
        Me.IsClosed = isClosed
    End Sub

    Public ReadOnly Property IsClosed As Boolean
End Class

#End Region
