''' <summary>
''' Control.DeviceDpi came with .NET Framework 4.7, and Mono's Windows Forms does not have it. The
''' controls ask here instead: the framework's own value where it exists, else the screen's DPI.
''' </summary>
Friend Module ControlDpi
    Friend Function DeviceDpiOf(control As Control) As Integer
        Dim deviceDpi = GetType(Control).GetProperty("DeviceDpi")
        If deviceDpi IsNot Nothing Then Return CInt(deviceDpi.GetValue(control))
        Using screen = Graphics.FromHwnd(IntPtr.Zero)
            Return CInt(Math.Round(screen.DpiX))
        End Using
    End Function
End Module
