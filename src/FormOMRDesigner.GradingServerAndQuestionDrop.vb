' Sends the current layout's empty-object groups to a WebView canvas as JSON through a bridge
' script, inserts questions dropped from the question bank into the answer-sheet designer, and
' starts the local grading server when the form is first shown. The grading server window is
' created on first need and reused afterwards. The Shown handler and the open-button click share
' one helper, so each starts the server before doing anything else. Empty-object rendering reads
' the selected and reference ids from form fields, and clears the reference id when no group
' matches it.
Imports System.Runtime.InteropServices
Imports System.Text.Json
Partial Public Class FormOMRDesigner
    Inherits Form

    Public Delegate Sub BlenderViewportFloatingButtonClickedEventHandler(sender As Object, e As OMRBlenderViewportButtonEventArgs)

    ''' <summary>
    ''' Sequential layout keeps the fields in their declared order so the structure can be marshaled
    ''' to native code.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeIconInfo
        Public fIcon As Boolean
        Public xHotspot As UInteger
        Public yHotspot As UInteger
        Public hbmMask As IntPtr
        Public hbmColor As IntPtr
    End Structure

    ''' <summary>
    ''' Records which side panel a resize drag applies to; None is the zero default.
    ''' </summary>
    Private Enum SidePanelResizeTarget As Integer
        None = 0
        LeftPanel = 1
        RightPanel = 2
    End Enum

    ''' <summary>
    ''' Builds one canvas item per visible-or-hidden empty group, including its allowed move range
    ''' and member ids, then calls the page's render function with items, selection and reference.
    ''' </summary>
    Private Async Function OMREMPTY_RenderCanvasEmptyObjectsAsync() As Task
        ' Exits without rendering until the WebView and its core are ready.
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing Then Exit Function
        Dim template = OMRHIER_GetCurrentLayout()
        If template Is Nothing Then Exit Function
        Dim emptyItems As New List(Of OMREMPTY_CanvasItem)()
        ' Starts True when no reference id is set, so a blank id is left alone; otherwise it turns
        ' True only when some group's id matches, case-insensitively.
        Dim hasReferenceItem As Boolean = String.IsNullOrWhiteSpace(OMREMPTY_ReferenceCanvasEmptyId)
        If template.ObjectGroups IsNot Nothing Then
            For Each group In template.ObjectGroups
                If group Is Nothing OrElse Not group.IsEmptyObject Then Continue For
                Dim moveRange = OMREMPTY_GetAllowedMoveRange(template, group)
                If String.Equals(group.Id, OMREMPTY_ReferenceCanvasEmptyId, StringComparison.OrdinalIgnoreCase) Then
                    hasReferenceItem = True
                End If
                emptyItems.Add(New OMREMPTY_CanvasItem() With {
                    .Id = group.Id,
                    .Name = group.Name,
                    .X = group.EmptyLeftMm,
                    .Y = group.EmptyTopMm,
                    .Width = Math.Max(2.0, group.EmptyWidthMm),
                    .Height = Math.Max(2.0, group.EmptyHeightMm),
                    .ColorHex = OMREMPTY_ColorArgbToHtml(group.ColorArgb),
                    .Locked = group.IsLocked,
                    .Visible = group.IsVisible,
                    .MinDeltaX = moveRange.MinDeltaX,
                    .MaxDeltaX = moveRange.MaxDeltaX,
                    .MinDeltaY = moveRange.MinDeltaY,
                    .MaxDeltaY = moveRange.MaxDeltaY,
                    .ChildIds = OMRDesignHierarchy.GetGroupMemberObjectIds(template, group.Id)
                })
            Next
        End If
        ' A reference id whose group is gone is cleared so later renders stop sending it.
        If Not hasReferenceItem Then
            OMREMPTY_ReferenceCanvasEmptyId = String.Empty
        End If
        Dim emptyJson = JsonSerializer.Serialize(emptyItems)
        ' Null ids are sent as empty strings, so the script always receives a JSON string.
        Dim selectedJson = JsonSerializer.Serialize(If(OMREMPTY_SelectedCanvasEmptyId, String.Empty))
        Dim referenceJson = JsonSerializer.Serialize(If(OMREMPTY_ReferenceCanvasEmptyId, String.Empty))
        ' The bridge script is prepended on every call, and the render function is only invoked if
        ' the page defines it.
        Dim script = OMREMPTY_GetCanvasBridgeScript() & Environment.NewLine &
                     "if(window.__omrEmptyRender){window.__omrEmptyRender(" & emptyJson & "," & selectedJson & "," & referenceJson & ");}"
        ' Disposal or invalid-state errors while the WebView is closing are ignored.
        Try
            Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex1 As ObjectDisposedException
        Catch ex2 As InvalidOperationException
        End Try
    End Function


    ''' <summary>
    ''' As an Async Sub, any exception escaping here could not be awaited by the caller, so load and
    ''' insert failures are shown in a message box instead.
    ''' </summary>
    Private Async Sub RuntimeAnswerSheetQuestionBankWindow_QuestionDropRequested(sender As Object, e As OMRAnswerSheetQuestionDropEventArgs)
        If e Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Exit Sub
        Try
            Dim editData = QuestionBankRepository.LoadQuestion(e.QuestionId)
            If editData Is Nothing Then
                MessageBox.Show(Me, OMRLanguageBridge.T("QuestionBank.AnswerSheetQuestionLoadError", "Unable to load the selected question from the Question Bank."), OMRLanguageBridge.T("QuestionBank.AnswerSheetWindowTitle", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Await UserControlomrPageDesigner1.InsertQuestionBankAnswerAtScreenPointAsync(editData, e.ScreenPoint, e.CreateAnswerAutomation, e.FontSizePt)
        Catch ex As Exception
            MessageBox.Show(Me, OMRLanguageBridge.T("QuestionBank.AnswerSheetDropError", "Unable to insert the question into the answer sheet.") & Environment.NewLine & ex.Message, OMRLanguageBridge.T("QuestionBank.AnswerSheetWindowTitle", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' The button is configured before the await, so it is set up even while the server is still
    ''' starting.
    ''' </summary>
    Private Async Sub FormOMRDesigner_LocalGradingServerBridge_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        OMRGS_ConfigureLocalGradingServerButton()
        Await OMRGS_EnsureLocalServerStartedAsync()
    End Sub


    Private Async Function OMRGS_EnsureLocalServerStartedAsync() As Task
        ' The FormClosed handler is attached only when a new window is created, so it is never
        ' registered twice on one window.
        If OMRGS_LocalServerWindow Is Nothing OrElse OMRGS_LocalServerWindow.IsDisposed Then
            OMRGS_LocalServerWindow = New FormLocalGradingServer()
            AddHandler OMRGS_LocalServerWindow.FormClosed, AddressOf OMRGS_LocalServerWindow_FormClosed
        End If
        Await OMRGS_LocalServerWindow.StartServerInBackgroundAsync(Me)
    End Function


    Private Async Sub OMRGS_OpenLocalGradingServer_Click(sender As Object, e As EventArgs)
        Await OMRGS_EnsureLocalServerStartedAsync()
        ' After starting, the window is shown if hidden, restored if minimized, and brought to the
        ' front.
        If Not OMRGS_LocalServerWindow.Visible Then OMRGS_LocalServerWindow.Show(Me)
        If OMRGS_LocalServerWindow.WindowState = FormWindowState.Minimized Then OMRGS_LocalServerWindow.WindowState = FormWindowState.Normal
        OMRGS_LocalServerWindow.BringToFront()
        OMRGS_LocalServerWindow.Activate()
    End Sub


End Class

Public Class OMRBlenderViewportButtonEventArgs
    Inherits EventArgs

    Public ReadOnly Property ButtonIcon As OMRBlenderViewportButtonIcon
    Public sub New(byval buttonIconValue As OMRBlenderViewportButtonIcon)
        ' Assigns the backing field of the read-only auto-property.
        me._ButtonIcon = buttonIconValue
    End Sub

End Class
