Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D

Partial Public Class ProjectDashboardControl
End Class
