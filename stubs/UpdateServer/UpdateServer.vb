' STAND-IN for the program's update server (the manifest at https://updates.example/Updates/windows.json,
' a placeholder domain that never resolves). It serves one manifest file over HTTP on 127.0.0.1 so
' that "Check for Updates" (Program Preferences > Software Updates) reads a real manifest.
' Use: mono OMRUpdateServer.exe [port] [manifest file]   (defaults: 8765, windows.json beside the exe)
' and point the program at it in %LOCALAPPDATA%/OMRSheetDesigner/ini/OMRSheetDesigner.ini:
'   [Updates]
'   ManifestUrl=http://127.0.0.1:8765/Updates/windows.json
' Every GET of /Updates/windows.json answers the file as it is at that moment (edit it to try a newer,
' an equal or a malformed manifest); any other path answers 404. Ctrl+C stops the server.
Imports System.IO
Imports System.Net
Imports System.Text

Module UpdateServer

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 8765)
        Dim manifestFile As String = Path.GetFullPath(If(args.Length > 1, args(1),
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "windows.json")))
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port.ToString() & "/")
            listener.Start()
            Console.WriteLine("Serving " & manifestFile & " at http://127.0.0.1:" & port.ToString() & "/Updates/windows.json")
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Dim found As Boolean = context.Request.HttpMethod = "GET" AndAlso
                    context.Request.Url.AbsolutePath = "/Updates/windows.json" AndAlso File.Exists(manifestFile)
                Dim body As Byte() = If(found, File.ReadAllBytes(manifestFile), Encoding.UTF8.GetBytes("Not found"))
                context.Response.StatusCode = If(found, 200, 404)
                context.Response.ContentType = If(found, "application/json", "text/plain")
                context.Response.ContentLength64 = body.Length
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
                Console.WriteLine(context.Request.HttpMethod & " " & context.Request.Url.AbsolutePath & " -> " & context.Response.StatusCode.ToString())
            Loop
        End Using
    End Sub

End Module
