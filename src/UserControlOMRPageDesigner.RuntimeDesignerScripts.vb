Partial Public Class UserControlOMRPageDesigner

    ' Page script: written under issue 6.
    Private Sub InstallRuntimeDesignerMouseBridgeScript()
    End Sub

    ' Page script: written under issue 6.
    Private Function BuildRuntimeMeasurementToolsJavaScript(optionsJson As String) As String
        Return String.Empty
    End Function
End Class
