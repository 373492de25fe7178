' Holds the nested types for undo history, the saved-file layout, focus-preserving formatting
' toolbars and clipboard content, plus a method that starts smart-field text drawing in the
' WebView page. History entries pair a before snapshot with an after snapshot of the whole
' document state. The persisted classes give defaults for any value a saved file leaves out. The
' toolbar and its host form answer mouse-activation messages so that clicking a button does not
' take activation away from the editor.
Imports System.Buffers.Binary
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp
Imports WinForms = System.Windows.Forms
Imports ZXing
Imports ZXing.Common

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Captures the whole document state in one object: every page's HTML, the current page, the
    ''' default direction and alignment, the border settings, and the background colour as a packed
    ''' ARGB integer.
    ''' </summary>
    Private NotInheritable Class QuestionPaperHistorySnapshot
        Public Property PageHtmlValues As New List(Of String)
        Public Property CurrentPageIndex As Integer
        Public Property DefaultTextDirection As QuestionPaperTextDirection
        Public Property DefaultTextAlignment As QuestionPaperTextAlignment
        Public Property PageBorderSettings As QuestionPaperPageBorderSettings
        Public Property PageBackgroundArgb As Integer = Color.White.ToArgb()
    End Class

    ''' <summary>
    ''' Description and MergeKey default to empty strings. LastUpdatedUtc is stamped with the UTC
    ''' time at which the entry object is created.
    ''' </summary>
    Private NotInheritable Class QuestionPaperHistoryEntry
        Public Property Description As String = String.Empty
        Public Property BeforeState As QuestionPaperHistorySnapshot
        Public Property AfterState As QuestionPaperHistorySnapshot
        Public Property MergeKey As String = String.Empty
        Public Property LastUpdatedUtc As DateTime = DateTime.UtcNow
    End Class

    Private NotInheritable Class QuestionPaperPersistedPage
        Public Property PageNumber As Integer
        ''' <summary>
        ''' A blank page defaults to a paragraph holding a line break rather than an empty string.
        ''' </summary>
        Public Property EditorHtml As String = "<p><br></p>"
    End Class

    ''' <summary>
    ''' All lengths are in millimetres. With the defaults, no border is drawn and each of the four
    ''' margins is 15 mm.
    ''' </summary>
    Private NotInheritable Class QuestionPaperPersistedBorder
        Public Property Style As QuestionPaperPageBorderStyle = QuestionPaperPageBorderStyle.None
        Public Property ColorArgb As Integer = Color.Black.ToArgb()
        Public Property LineThicknessMm As Double = 0.5R
        Public Property BorderGapMm As Double = 1.2R
        Public Property DistanceFromPageEdgeMm As Double = 15R
        Public Property ContentPaddingMm As Double = 4R
        Public Property TopMarginMm As Double = 15R
        Public Property RightMarginMm As Double = 15R
        Public Property BottomMarginMm As Double = 15R
        Public Property LeftMarginMm As Double = 15R
    End Class

    Private NotInheritable Class QuestionPaperPersistedDocument
        ''' <summary>
        ''' New documents get version 2. When a file is read back with System.Text.Json and the
        ''' property is missing, it still reads as 2, because the initializer runs before stored
        ''' values are applied.
        ''' </summary>
        Public Property FileVersion As Integer = 2
        Public Property CurrentPageIndex As Integer
        ''' <summary>
        ''' New documents default to right-to-left text with right alignment.
        ''' </summary>
        Public Property DefaultTextDirection As QuestionPaperTextDirection = QuestionPaperTextDirection.Rtl
        Public Property DefaultTextAlignment As QuestionPaperTextAlignment = QuestionPaperTextAlignment.Right
        Public Property PageBackgroundArgb As Integer = Color.White.ToArgb()
        Public Property PageBorderSettings As New QuestionPaperPersistedBorder()
        Public Property ShowAnswersInDesign As Boolean = True
        Public Property ShowAnswersWhenPrinting As Boolean = False
        Public Property ShowWatermark As Boolean = False
        Public Property WatermarkText As String = "Answer Key"
        Public Property WatermarkPlacement As QuestionPaperWatermarkPlacement = QuestionPaperWatermarkPlacement.Center
        ''' <summary>
        ''' The font size is a Decimal in points. The opacity is a whole-number percentage, 18 by
        ''' default.
        ''' </summary>
        Public Property WatermarkFontSizePt As Decimal = 42D
        Public Property WatermarkOpacityPercent As Integer = 18
        Public Property Pages As New List(Of QuestionPaperPersistedPage)
    End Class

    Private NotInheritable Class QuestionPaperTextFormatToolStrip
        Inherits WinForms.ToolStrip

        ''' <summary>
        ''' These are the Win32 mouse-activate message and the reply that tells Windows not to
        ''' activate the window for this click.
        ''' </summary>
        Private Const WM_MOUSEACTIVATE As Integer = &H21
        Private Const MA_NOACTIVATE As Integer = 3

        Public Sub New()
            MyBase.New({})
        End Sub

        ''' <summary>
        ''' On mouse activation, the cursor position is hit-tested against this strip. Over a
        ''' ToolStripButton, the method replies MA_NOACTIVATE and skips base handling, so the click
        ''' runs the button without activating the window. Any other item, or a point outside the
        ''' strip, gets normal processing.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As WinForms.Message)
            If m.Msg = WM_MOUSEACTIVATE Then
                Dim pointInToolStrip As Point = PointToClient(WinForms.Cursor.Position)
                Dim targetItem As WinForms.ToolStripItem = Nothing
                ' Only points inside the client area are hit-tested. Outside it, targetItem stays
                ' Nothing, the TypeOf test fails, and base handling runs.
                If ClientRectangle.Contains(pointInToolStrip) Then
                    targetItem = GetItemAt(pointInToolStrip)
                End If
                If TypeOf targetItem Is WinForms.ToolStripButton Then
                    m.Result = New IntPtr(MA_NOACTIVATE)
                    Return
                End If
            End If
            MyBase.WndProc(m)
        End Sub
    End Class

    Private NotInheritable Class QuestionPaperTextFormatInspectorHostForm
        Inherits WinForms.Form

        Private Const WM_MOUSEACTIVATE As Integer = &H21
        Private Const MA_ACTIVATE As Integer = 1
        Private Const MA_ACTIVATEANDEAT As Integer = 2
        Private Const MA_NOACTIVATE As Integer = 3

        ''' <summary>
        ''' Returning True lets the form appear without taking activation from the window that
        ''' currently has it.
        ''' </summary>
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub WndProc(ByRef m As WinForms.Message)
            If m.Msg = WM_MOUSEACTIVATE Then
                Dim targetItem As WinForms.ToolStripItem = Nothing
                ' The search stops at the first direct child ToolStrip under the cursor. A strip
                ' nested inside another container is not found.
                For Each ctrl As WinForms.Control In Controls
                    If TypeOf ctrl Is WinForms.ToolStrip AndAlso Not ctrl.IsDisposed Then
                        Dim toolStripForHost As WinForms.ToolStrip = CType(ctrl, WinForms.ToolStrip)
                        Dim pointInToolStrip As Point = toolStripForHost.PointToClient(WinForms.Cursor.Position)
                        If toolStripForHost.ClientRectangle.Contains(pointInToolStrip) Then
                            targetItem = toolStripForHost.GetItemAt(pointInToolStrip)
                            Exit For
                        End If
                    End If
                Next

                If TypeOf targetItem Is WinForms.ToolStripButton Then
                    ' Keep focus in WebView while enforcing Ribbon-like HOME-tab button behavior.
                    m.Result = New IntPtr(MA_NOACTIVATE)
                    Return
                End If

                ' Default mouse-activate handling without stealing the initial click.
                MyBase.WndProc(m)
                If m.Result = New IntPtr(MA_ACTIVATEANDEAT) Then
                    ' Replace ActivateAndEat with plain Activate so the WebView can preserve
                    ' an active selection while button presses apply commands.
                    m.Result = New IntPtr(MA_ACTIVATE)
                End If
                ' Returning here keeps the message from reaching base handling a second time
                ' below.
                Return
            End If
            MyBase.WndProc(m)
        End Sub
    End Class

    ''' <summary>
    ''' Both forms of the content default to empty strings.
    ''' </summary>
    Private NotInheritable Class QuestionPaperTextClipboardPayload
        Public Property PlainText As String = String.Empty
        Public Property Html As String = String.Empty
    End Class

    ''' <summary>
    ''' This is Async Sub, so callers cannot await it or catch its exceptions. Null or whitespace
    ''' text is ignored silently, while a WebView that is not ready produces a message box.
    ''' </summary>
    Private Async Sub BeginSmartFieldTextDrawing(textToDraw As String)
        If String.IsNullOrWhiteSpace(textToDraw) Then
            Return
        End If

        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed OrElse WebViewDocument.CoreWebView2 Is Nothing Then
            MessageBox.Show(Me, LSmart("MsgNotReady", "The Question Paper page is not ready yet."), SmartFieldsDialogCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim encodedText As String = JsonSerializer.Serialize(textToDraw)
        ' The && guard calls the page function only when it exists, so a page without it does
        ' nothing instead of throwing a script error.
        Await ExecuteScriptSafelyAsync($"window.questionPaperBeginSmartFieldDraw&&window.questionPaperBeginSmartFieldDraw({encodedText});")
    End Sub

End Class
