Partial Class FormReports

    Private _examCombo As ComboBox
    Private _chartDataCombo As ComboBox
    Private _chartTypeCombo As ComboBox
    Private _refreshButton As Button
    Private _deleteAllResultsButton As Button
    Private _mobileResultsButton As Button
    Private _sessionGradesButton As Button
    Private _closeButton As Button
    Private _statusLabel As Label
    Private _chartSurface As ReportsChartSurface
    Private _questionGrid As DataGridView
    Private _filtersPanel As Panel
    Private _reportContentSplit As SplitContainer
    Private _questionCountValue As Label
    Private _sheetCountValue As Label
    Private _resultCountValue As Label
    Private _averageValue As Label
    Private _passRateValue As Label
    Private _reviewValue As Label

End Class
