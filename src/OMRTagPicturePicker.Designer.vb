Partial Class OMRTagPicturePicker
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            For Each image As Image In _icons
                image.Dispose()
            Next
            _icons.Clear()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
