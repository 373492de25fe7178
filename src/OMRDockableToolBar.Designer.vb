Partial Class OMRDockableToolBar
    Inherits UserControl

    Private ReadOnly _gripControl As OMRToolBarGrip
    Private ReadOnly _toolItemsHost As FlowLayoutPanel
    Private ReadOnly _toolTip As ToolTip

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RestoreDockHandleColors()
            DetachHostEvents()

            RemoveHandler _gripControl.MouseDown, AddressOf GripControl_MouseDown
            RemoveHandler _gripControl.MouseMove, AddressOf GripControl_MouseMove
            RemoveHandler _gripControl.MouseUp, AddressOf GripControl_MouseUp

            _toolTip.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
