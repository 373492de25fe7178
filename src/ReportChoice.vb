''' <summary>
''' Immutable pair of a code and its display text; ToString returns the display text, so controls
''' that list objects show the label while the code stays available.
''' </summary>
Friend NotInheritable Class ReportChoice
    Private ReadOnly _Code As String
    Private ReadOnly _DisplayText As String

    Public Sub New(code As String, displayText As String)
        _Code = code
        _DisplayText = displayText
    End Sub

    Public ReadOnly Property Code As String
        Get
            Return _Code
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            Return _DisplayText
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return DisplayText
    End Function
End Class
