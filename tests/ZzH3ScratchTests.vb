Imports System.Reflection
Public Class ZzH3ScratchTests
    Private Shared Function C(o As Object, n As String, ParamArray a() As Object) As Object
        Return GetType(FormOMRDesigner).GetMethod(n, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(o, a)
    End Function
    <Fact>
    Public Sub Probe()
        Using form As New FormOMRDesigner()
            Dim d = form.UserControlomrPageDesigner1
            Dim surface = d.PageSurface
            Dim layout = OMRPageSurface.CreateBlankLayoutDefinition()
            Dim g As New OMRBubbleGridLayoutItem()
            layout.BubbleGrids.Add(g)
            surface.LoadLayout(layout)
            d.ResetUndoRedoHistory()
            d.SelectRuntimeDesignerObject(g.Id)
            C(form, "RuntimeButtonDuplicate_Click", Nothing, EventArgs.Empty)
            Console.WriteLine("grids after dup " & surface.CurrentLayout.BubbleGrids.Count & " canundo " & d.CanUndo)
            C(form, "RuntimeButtonUndo_Click", Nothing, EventArgs.Empty)
            Console.WriteLine("grids after undo " & surface.CurrentLayout.BubbleGrids.Count & " canredo " & d.CanRedo)
            C(form, "RuntimeButtonRedo_Click", Nothing, EventArgs.Empty)
            Console.WriteLine("grids after redo " & surface.CurrentLayout.BubbleGrids.Count)
            d.SelectRuntimeDesignerObject(g.Id)
            C(form, "RuntimeButtonCopy_Click", Nothing, EventArgs.Empty)
            C(form, "RuntimeButtonPaste_Click", Nothing, EventArgs.Empty)
            Console.WriteLine("grids after copy/paste " & surface.CurrentLayout.BubbleGrids.Count)
            d.SelectRuntimeDesignerObject(g.Id)
            C(form, "RuntimeButtonDelete_Click", Nothing, EventArgs.Empty)
            Console.WriteLine("grids after delete " & surface.CurrentLayout.BubbleGrids.Count)
        End Using
    End Sub
End Class
