''' <summary>
''' TextBox.PlaceholderText came with newer .NET. On net48 the grey hint of an empty box is the
''' EM_SETCUEBANNER (&amp;H1501) message. Its text goes as a pointer: under Mono, a String argument to
''' this call fails to bind.
''' </summary>
Friend Module TextBoxCueBanner
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Friend Sub SetCueBanner(box As TextBox, hint As String)
        Dim hintPointer As IntPtr = Runtime.InteropServices.Marshal.StringToHGlobalUni(hint)
        Try
            SendMessage(box.Handle, &H1501, New IntPtr(1), hintPointer)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(hintPointer)
        End Try
    End Sub
End Module
