' STAND-IN for Microsoft.Web.WebView2 (Microsoft.Web.WebView2.WinForms and Microsoft.Web.WebView2.Core).
' The real control hosts the Edge runtime, a renderer that needs Windows and is not rebuilt here.
' This plain stand-in renders nothing and runs no script. It lets the program's code run:
' initialisation and navigation complete, script calls answer as an engine with nothing loaded
' would ("null"), and the events exist so that messages can be raised. Only the members that the
' program calls are present.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        Private _coreWebView2 As CoreWebView2
        Private _source As Uri

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of CoreWebView2InitializationCompletedEventArgs)
        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        Public ReadOnly Property CoreWebView2 As CoreWebView2
            Get
                Return _coreWebView2
            End Get
        End Property

        Public Property ZoomFactor As Double = 1.0R
        Public Property DefaultBackgroundColor As Color = Color.White
        Public Property AllowExternalDrop As Boolean = True

        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                If value IsNot Nothing Then
                    ' Unlike the real control, setting a non-null Source here creates the core at
                    ' once and navigates without loading anything.
                    EnsureCore(Nothing).Navigate(value.ToString())
                End If
            End Set
        End Property

        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            ' Initialization finishes before this returns, and CoreWebView2InitializationCompleted
            ' is raised only on the first call. The real control initializes asynchronously and
            ' raises it later.
            If _coreWebView2 Is Nothing Then
                EnsureCore(environment)
                RaiseEvent CoreWebView2InitializationCompleted(Me, New CoreWebView2InitializationCompletedEventArgs())
            End If
            Return Task.FromResult(True)
        End Function

        Public Sub NavigateToString(htmlContent As String)
            ' The real control throws when CoreWebView2 is not yet initialized. This stub creates
            ' the core implicitly instead.
            EnsureCore(Nothing).NavigateToString(htmlContent)
        End Sub

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            ' The real control throws when CoreWebView2 is not yet initialized. This stub creates
            ' the core implicitly and runs nothing.
            Return EnsureCore(Nothing).ExecuteScriptAsync(javaScript)
        End Function

        Private Function EnsureCore(environment As CoreWebView2Environment) As CoreWebView2
            If _coreWebView2 Is Nothing Then
                ' This environment has no user data folder, and no runtime is looked up.
                _coreWebView2 = New CoreWebView2(Me, If(environment, New CoreWebView2Environment(Nothing)))
            End If
            Return _coreWebView2
        End Function

        Friend Sub RaiseNavigation(uri As String)
            Dim starting As New CoreWebView2NavigationStartingEventArgs(uri)
            RaiseEvent NavigationStarting(Me, starting)
            ' A cancelled navigation raises no NavigationCompleted here. The real control still
            ' completes it with IsSuccess false and OperationCanceled.
            If starting.Cancel Then Return
            Dim completed As New CoreWebView2NavigationCompletedEventArgs(True)
            RaiseEvent NavigationCompleted(Me, completed)
            _coreWebView2.RaiseNavigationCompleted(completed)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using brush As New SolidBrush(DefaultBackgroundColor)
                e.Graphics.FillRectangle(brush, ClientRectangle)
            End Using
        End Sub
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2CapturePreviewImageFormat
        Png = 0
        Jpeg = 1
    End Enum

    Public Enum CoreWebView2WebErrorStatus
        Unknown = 0
        OperationCanceled = 14
    End Enum

    Public Enum CoreWebView2PrintStatus
        Succeeded = 0
        PrinterUnavailable = 1
        OtherError = 2
    End Enum

    Public Enum CoreWebView2PrintDialogKind
        Browser = 0
        System = 1
    End Enum

    Public Enum CoreWebView2PrintColorMode
        [Default] = 0
        Color = 1
        Grayscale = 2
    End Enum

    Public Enum CoreWebView2PrintDuplex
        [Default] = 0
        OneSided = 1
        TwoSidedLongEdge = 2
        TwoSidedShortEdge = 3
    End Enum

    Public Enum CoreWebView2PrintMediaSize
        [Default] = 0
        Custom = 1
    End Enum

    Public Enum CoreWebView2PrintOrientation
        Portrait = 0
        Landscape = 1
    End Enum

    Public Class CoreWebView2Environment
        Public ReadOnly Property UserDataFolder As String

        Friend Sub New(userDataFolder As String)
            Me.UserDataFolder = userDataFolder
        End Sub

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing,
                                           Optional userDataFolder As String = Nothing,
                                           Optional options As Object = Nothing) As Task(Of CoreWebView2Environment)
            ' The browser folder and options are ignored. Creation always succeeds, even where the
            ' real call would fail for a missing runtime.
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder))
        End Function

        Public Function CreatePrintSettings() As CoreWebView2PrintSettings
            Return New CoreWebView2PrintSettings()
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property IsWebMessageEnabled As Boolean = True
        Public Property IsScriptEnabled As Boolean = True
        Public Property AreBrowserAcceleratorKeysEnabled As Boolean = True
    End Class

    Public Class CoreWebView2PrintSettings
        Public Property Orientation As CoreWebView2PrintOrientation
        Public Property ScaleFactor As Double = 1.0R
        Public Property PageWidth As Double = 8.5R
        Public Property PageHeight As Double = 11.0R
        Public Property MarginTop As Double = 0.4R
        Public Property MarginBottom As Double = 0.4R
        Public Property MarginLeft As Double = 0.4R
        Public Property MarginRight As Double = 0.4R
        Public Property ShouldPrintBackgrounds As Boolean
        Public Property ShouldPrintSelectionOnly As Boolean
        Public Property ShouldPrintHeaderAndFooter As Boolean
        Public Property PageRanges As String = ""
        Public Property PagesPerSide As Integer = 1
        Public Property Copies As Integer = 1
        Public Property ColorMode As CoreWebView2PrintColorMode
        Public Property Duplex As CoreWebView2PrintDuplex
        Public Property MediaSize As CoreWebView2PrintMediaSize
        Public Property PrinterName As String = ""
    End Class

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Initialization always reports success here, with no exception.
        ''' </summary>
        Public ReadOnly Property IsSuccess As Boolean = True
        Public ReadOnly Property InitializationException As Exception
    End Class

    Public Class CoreWebView2NavigationStartingEventArgs
        Inherits EventArgs
        Public Sub New(uri As String)
            Me.Uri = uri
        End Sub
        Public ReadOnly Property Uri As String
        Public Property Cancel As Boolean
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public Sub New(isSuccess As Boolean)
            Me.IsSuccess = isSuccess
        End Sub
        Public ReadOnly Property IsSuccess As Boolean
        ''' <summary>
        ''' This stays Unknown in this stub, because no completion carries an error.
        ''' </summary>
        Public ReadOnly Property WebErrorStatus As CoreWebView2WebErrorStatus
    End Class

    ''' <summary>A message as the page posts it with window.chrome.webview.postMessage (already JSON).</summary>
    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Public Sub New(webMessageAsJson As String, Optional source As String = "about:blank")
            Me.WebMessageAsJson = webMessageAsJson
            Me.Source = source
        End Sub
        Public ReadOnly Property WebMessageAsJson As String
        Public ReadOnly Property Source As String

        Public Function TryGetWebMessageAsString() As String
            Using document = System.Text.Json.JsonDocument.Parse(WebMessageAsJson)
                If document.RootElement.ValueKind <> System.Text.Json.JsonValueKind.String Then
                    Throw New ArgumentException("The message posted is not a string.")
                End If
                Return document.RootElement.GetString()
            End Using
        End Function
    End Class

    Public Class CoreWebView2
        Private ReadOnly _owner As WinForms.WebView2
        Private ReadOnly _context As SynchronizationContext

        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        Public Custom Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
            AddHandler(value As EventHandler(Of CoreWebView2NavigationStartingEventArgs))
                AddHandler _owner.NavigationStarting, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of CoreWebView2NavigationStartingEventArgs))
                RemoveHandler _owner.NavigationStarting, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
            End RaiseEvent
        End Event

        Friend Sub New(owner As WinForms.WebView2, environment As CoreWebView2Environment)
            _owner = owner
            _context = SynchronizationContext.Current
            Me.Environment = environment
        End Sub

        Public ReadOnly Property Environment As CoreWebView2Environment
        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public ReadOnly Property Source As String = "about:blank"

        Public Sub Navigate(uri As String)
            _Source = uri
            Complete(uri)
        End Sub

        Public Sub NavigateToString(htmlContent As String)
            _Source = "about:blank"
            ' The HTML is discarded, and nothing is parsed or rendered.
            Complete("about:blank")
        End Sub

        ''' <summary>No script runs here: the answer is what an engine with nothing loaded gives.</summary>
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            ' The script text is ignored.
            Return Task.FromResult("null")
        End Function

        ''' <summary>Raises WebMessageReceived as a page's postMessage would (used by the program's tests).</summary>
        Public Sub RaiseWebMessage(webMessageAsJson As String)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(webMessageAsJson, Source))
        End Sub

        ''' <summary>Nothing is rendered: the capture is a blank image of the control's size.</summary>
        Public Function CapturePreviewAsync(imageFormat As CoreWebView2CapturePreviewImageFormat, imageStream As Stream) As Task
            Using bitmap As New Bitmap(Math.Max(1, _owner.Width), Math.Max(1, _owner.Height))
                Using graphics = System.Drawing.Graphics.FromImage(bitmap)
                    graphics.Clear(_owner.DefaultBackgroundColor)
                End Using
                bitmap.Save(imageStream, If(imageFormat = CoreWebView2CapturePreviewImageFormat.Jpeg, Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
            End Using
            Return Task.FromResult(True)
        End Function

        ''' <summary>There is no renderer, so there is nothing to print to PDF.</summary>
        Public Function PrintToPdfAsync(resultFilePath As String, Optional printSettings As CoreWebView2PrintSettings = Nothing) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Public Function PrintAsync(printSettings As CoreWebView2PrintSettings) As Task(Of CoreWebView2PrintStatus)
            ' Nothing is printed, and the result is always PrinterUnavailable.
            Return Task.FromResult(CoreWebView2PrintStatus.PrinterUnavailable)
        End Function

        ''' <summary>
        ''' No dialog is shown, unlike the real control.
        ''' </summary>
        Public Sub ShowPrintUI(Optional printDialogKind As CoreWebView2PrintDialogKind = CoreWebView2PrintDialogKind.Browser)
        End Sub

        Friend Sub RaiseNavigationCompleted(e As CoreWebView2NavigationCompletedEventArgs)
            RaiseEvent NavigationCompleted(Me, e)
        End Sub

        ' Navigation completes after the call returns, as it does in the real control.
        Private Sub Complete(uri As String)
            If _context IsNot Nothing Then
                _context.Post(Sub(state) _owner.RaiseNavigation(uri), Nothing)
            Else
                ' Without a synchronization context, navigation events fire before Navigate
                ' returns, unlike the real control.
                _owner.RaiseNavigation(uri)
            End If
        End Sub
    End Class

End Namespace
