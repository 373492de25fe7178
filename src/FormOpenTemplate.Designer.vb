Partial Public Class FormOpenTemplate
    Inherits Form

    Private LabelDialogTitle As Label
    Private LabelDialogHint As Label
    Private FlowLayoutPanelTemplates As FlowLayoutPanel
    Private PanelEmptyTemplatesMessage As Panel
    Private LabelEmptyTemplatesMessage As Label
    Private ButtonOpenSelectedTemplate As Button
    Private ButtonDeleteSelectedTemplate As Button
    Private ButtonCancelOpenTemplate As Button

End Class
