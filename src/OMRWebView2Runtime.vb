' Gives every WebView2 control one shared CoreWebView2Environment whose user data sits in the
' folder from OMRUserStorage.WebView2Folder, and creates it on first use. EnsureReadyAsync runs
' initialization for a given view one caller at a time, using a semaphore per view, and re-checks
' disposal after each await.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public NotInheritable Class OMRWebView2Runtime
    ''' <summary>
    ''' ExecutionAndPublication makes CreateEnvironmentAsync run once, and every caller awaits the
    ''' same task.
    ''' </summary>
    Private Shared ReadOnly SharedEnvironment As New Lazy(Of Task(Of CoreWebView2Environment))(Function() CreateEnvironmentAsync(), LazyThreadSafetyMode.ExecutionAndPublication)
    ''' <summary>
    ''' The weak table keys on the view without keeping it alive, so its semaphore can be collected
    ''' along with the control.
    ''' </summary>
    Private Shared ReadOnly ViewLocks As New ConditionalWeakTable(Of WebView2, SemaphoreSlim)()

    Private Sub New()
    End Sub

    Private Shared Async Function CreateEnvironmentAsync() As Task(Of CoreWebView2Environment)
        Dim webView2Folder As String = OMRUserStorage.WebView2Folder

        ' The folder is created before CreateAsync, which is given it as the user data folder.
        Directory.CreateDirectory(webView2Folder)
        Return Await CoreWebView2Environment.CreateAsync(Nothing, webView2Folder, Nothing)
    End Function

    Public Shared Async Function EnsureReadyAsync(view As WebView2) As Task
        If view Is Nothing OrElse view.IsDisposed Then
            Return
        End If

        ' GetValue creates the semaphore atomically on first request, so concurrent callers for
        ' one view share a single lock.
        Dim viewLock As SemaphoreSlim = ViewLocks.GetValue(view, Function(v) New SemaphoreSlim(1, 1))

        Await viewLock.WaitAsync()
        Try
            If view.IsDisposed Then
                Return
            End If

            Dim environment As CoreWebView2Environment = Await SharedEnvironment.Value
            ' The view can be disposed while the environment is being created, so disposal is
            ' checked again before use.
            If view.IsDisposed Then
                Return
            End If

            Await view.EnsureCoreWebView2Async(environment)
        Finally
            viewLock.Release()
        End Try
    End Function
End Class
