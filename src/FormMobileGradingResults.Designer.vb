Partial Class FormMobileGradingResults
    Inherits Form

    Private _resultsGrid As DataGridView
    Private _detailsBox As RichTextBox
    Private _statusLabel As Label
    Private _refreshButton As Button
    Private _reportsButton As Button
    Private _closeButton As Button
    Private _contentSplit As SplitContainer
End Class
