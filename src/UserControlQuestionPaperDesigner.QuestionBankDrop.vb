' Adds content to the question paper shown in the WebView: geometry drawings from a dialog, and
' question bank questions dropped onto the page. Questions arrive in one of two ways: a standard
' DragDrop on the WebView control, or a drag that a timer tracks by polling the cursor and the
' left mouse button. Both ways load the question by id and convert the screen point to WebView
' client coordinates. They then pick an automation mode from the modifier keys and pass everything
' to InsertQuestionBankQuestionAsync, showing a warning box if loading or inserting fails.
Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    Private Async Sub ToolboxGeometryDrawingButton_Click(sender As Object, e As EventArgs)
        If Not Me.IsWebViewReadyValue Then Return

        ' The dialog is owned by the parent form when there is one, and by this control otherwise.
        Dim owner As IWin32Window = Me
        Dim parentForm = Me.FindForm()
        If parentForm IsNot Nothing Then owner = parentForm

        Using drawingDialog As New QuestionPaperGeometryDrawingDialog()
            ' A cancelled dialog, or one that returns no drawing, inserts nothing.
            If drawingDialog.ShowDialog(owner) <> DialogResult.OK OrElse String.IsNullOrWhiteSpace(drawingDialog.DrawingDataUri) Then
                Return
            End If

            ' The && guard makes the script do nothing if the page has not defined the insert
            ' function. The strings are JSON-serialized so they become quoted JavaScript literals,
            ' and the sizes use the invariant culture so they are always written as plain
            ' integers.
            Dim scriptText As String = "window.questionPaperInsertImage&&window.questionPaperInsertImage(" &
                System.Text.Json.JsonSerializer.Serialize(drawingDialog.DrawingDataUri) & "," &
                System.Text.Json.JsonSerializer.Serialize("geometric-drawing.png") & "," &
                drawingDialog.DrawingPixelWidth.ToString(CultureInfo.InvariantCulture) & "," &
                drawingDialog.DrawingPixelHeight.ToString(CultureInfo.InvariantCulture) & ");"

            Await Me.ExecuteScriptSafelyAsync(scriptText)
        End Using
    End Sub

    ''' <summary>
    ''' Tracks a manual drag on each tick and treats release of the left button as the drop.
    ''' </summary>
    Private Async Sub QuestionBankDragTimer_Tick(sender As Object, e As EventArgs)
        If Not Me.QuestionBankDragActiveValue Then
            Me.QuestionBankDragTimer.Stop()
            Return
        End If

        Dim currentScreenPoint As Point = Cursor.Position
        If (Control.MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then
            ' The id and started flag are read before StopQuestionBankDrag runs, so the insert
            ' uses this drag's own state whatever that call changes.
            Dim questionId As Integer = Me.QuestionBankDragQuestionIdValue
            ' A release outside the question paper, or before the drag passed the threshold, ends
            ' the drag without inserting anything.
            Dim dragStarted As Boolean = Me.QuestionBankDragStartedValue AndAlso Me.IsScreenPointInsideQuestionPaper(currentScreenPoint)
            Me.StopQuestionBankDrag()

            If dragStarted Then
                Dim automationMode As QuestionBankDropAutomationMode = GetQuestionBankDropAutomationMode(Control.ModifierKeys)
                Await Me.InsertQuestionBankQuestionAtScreenPointAsync(questionId, currentScreenPoint, automationMode)
            End If

            Return
        End If

        ' The drag starts only once the cursor moves at least the system drag size from where it
        ' started. For example, with a 4x4 drag size, moving 3 px across and 2 px down keeps
        ' waiting, while moving 4 px on either axis starts the drag.
        If Not Me.QuestionBankDragStartedValue Then
            Dim deltaX As Integer = Math.Abs(currentScreenPoint.X - Me.QuestionBankDragStartScreenPoint.X)
            Dim deltaY As Integer = Math.Abs(currentScreenPoint.Y - Me.QuestionBankDragStartScreenPoint.Y)
            If deltaX < SystemInformation.DragSize.Width AndAlso deltaY < SystemInformation.DragSize.Height Then Return
            Me.QuestionBankDragStartedValue = True
        End If

        Cursor.Current = Cursors.SizeAll
    End Sub

    Private Async Function InsertQuestionBankQuestionAtScreenPointAsync(questionId As Integer, screenPoint As Point, automationMode As QuestionBankDropAutomationMode) As Task
        Try
            Dim questionData As QuestionBankRepository.QuestionEditData = QuestionBankRepository.LoadQuestion(questionId)
            If questionData Is Nothing Then
                MessageBox.Show(Me.FindForm(), OMRMessageBoxText.T("M144", "Could not load the selected question from the question bank."), OMRMessageBoxText.T("M145", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Converts the screen point to the WebView's client coordinates, which
            ' InsertQuestionBankQuestionAsync receives as the drop position.
            Dim clientPoint As Point = Me.WebViewDocument.PointToClient(screenPoint)
            Await Me.InsertQuestionBankQuestionAsync(questionData, clientPoint, automationMode)
        Catch ex As Exception
            MessageBox.Show(Me.FindForm(), OMRMessageBoxText.F("M146", "Unable to insert question: {0}", ex.Message), OMRMessageBoxText.T("M145", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub WebViewDocument_DragDrop(sender As Object, e As DragEventArgs)
        Dim questionId As Integer
        ' Drag data that carries no question bank id is ignored, with no message.
        If Not TryGetQuestionBankIdFromDragData(e.Data, questionId) Then Return

        Try
            Dim questionData As QuestionBankRepository.QuestionEditData = QuestionBankRepository.LoadQuestion(questionId)
            If questionData Is Nothing Then
                MessageBox.Show(Me.FindForm(), OMRMessageBoxText.T("M144", "Could not load the selected question from the question bank."), OMRMessageBoxText.T("M145", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' DragEventArgs gives X and Y in screen coordinates, so they are converted the same
            ' way as in the timer path.
            Dim dropPoint As Point = Me.WebViewDocument.PointToClient(New Point(e.X, e.Y))
            Dim automationMode As QuestionBankDropAutomationMode = GetQuestionBankDropAutomationModeFromKeyState(e.KeyState)
            Await Me.InsertQuestionBankQuestionAsync(questionData, dropPoint, automationMode)
        Catch ex As Exception
            MessageBox.Show(Me.FindForm(), OMRMessageBoxText.F("M146", "Unable to insert question: {0}", ex.Message), OMRMessageBoxText.T("M145", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
