''' <summary>
''' A TabControl subclass whose constructor only calls the base constructor.
''' </summary>
Friend Class HeaderlessWorkspaceTabControl
    Inherits TabControl

    Public Sub New()
        MyBase.New()
    End Sub

End Class
