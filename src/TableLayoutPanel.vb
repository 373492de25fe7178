''' <summary>
''' The forms create their tables as TableLayoutPanel, which is this class. When a form scales, the
''' framework on Windows scales the absolute row and column styles too; Mono's Windows Forms does
''' not, and this does it there.
''' </summary>
Friend Class TableLayoutPanel
    Inherits System.Windows.Forms.TableLayoutPanel

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            For Each style As ColumnStyle In ColumnStyles
                If style.SizeType = SizeType.Absolute Then style.Width *= factor.Width
            Next
            For Each style As RowStyle In RowStyles
                If style.SizeType = SizeType.Absolute Then style.Height *= factor.Height
            Next
        End If
        MyBase.ScaleControl(factor, specified)
    End Sub
End Class
