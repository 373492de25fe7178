Partial Class FormOMRFloatingMagnifier

    ' ---------- UI MEMBERS ----------

    Private ReadOnly PanelMagnifierTitleBar As Panel
    Private ReadOnly LabelMagnifierTitle As Label
    Private ReadOnly ButtonMagnifierClose As Button
    Private ReadOnly PanelMagnifierViewport As Panel
    Private ReadOnly PanelMagnifierControls As Panel
    Private ReadOnly TrackBarMagnifierZoom As TrackBar
    Private ReadOnly LabelMagnifierZoomValue As Label
    Private ReadOnly TimerMagnifierRefresh As Timer
    Private ReadOnly PanelResizeLeft As Panel
    Private ReadOnly PanelResizeRight As Panel
    Private ReadOnly PanelResizeTop As Panel
    Private ReadOnly PanelResizeBottom As Panel
    Private ReadOnly PanelResizeTopLeft As Panel
    Private ReadOnly PanelResizeTopRight As Panel
    Private ReadOnly PanelResizeBottomLeft As Panel
    Private ReadOnly PanelResizeBottomRight As Panel

End Class
