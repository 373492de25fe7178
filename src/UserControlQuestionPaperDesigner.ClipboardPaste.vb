' Moves text between the Windows clipboard and a script-driven question paper editor for its copy,
' cut, paste, delete and clear commands. Copy and cut ask the editor script for the selected text
' as a JSON object, parse it into a payload and put it on the clipboard; cut then has the script
' delete the selection. Paste reads plain text and, when formatting is kept, an HTML fragment from
' the clipboard, retrying if the clipboard is busy, and hands both to the script as JSON literals.
' Commands that run to their end give keyboard focus back to the editor.
Imports System
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Threading.Tasks
Imports System.Windows.Forms

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Returns Nothing when the script function is missing (it then yields null), the result is
    ''' blank, the JSON is malformed or the root is not an object. A missing or non-string "text" or
    ''' "html" property leaves that payload field unset rather than failing.
    ''' </summary>
    Private Async Function ReadSelectedTextClipboardPayloadAsync() As Task(Of QuestionPaperTextClipboardPayload)
        Dim json As String = Await ExecuteQuestionPaperScriptForResultAsync("window.questionPaperGetSelectedTextClipboardPayload?window.questionPaperGetSelectedTextClipboardPayload():null;")
        If String.IsNullOrWhiteSpace(json) OrElse String.Equals(json, "null", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Try
            Using document As JsonDocument = JsonDocument.Parse(json)
                Dim root As JsonElement = document.RootElement
                If root.ValueKind <> JsonValueKind.Object Then
                    Return Nothing
                End If

                Dim payload As New QuestionPaperTextClipboardPayload()
                Dim [property] As JsonElement
                If root.TryGetProperty("text", [property]) AndAlso [property].ValueKind = JsonValueKind.String Then
                    payload.PlainText = If([property].GetString(), String.Empty)
                End If

                If root.TryGetProperty("html", [property]) AndAlso [property].ValueKind = JsonValueKind.String Then
                    payload.Html = If([property].GetString(), String.Empty)
                End If

                Return payload
            End Using
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    Private Async Function PasteQuestionPaperClipboardAsync(preserveFormatting As Boolean) As Task
        Dim plainText As String = String.Empty
        Dim html As String = String.Empty
        Dim clipboardRead As Boolean = False
        ' A clipboard held by another process raises ExternalException, so up to three reads are
        ' tried with a 25 ms wait between them. Both strings are reset at the start of each
        ' attempt so a half-finished read is not carried over.
        For attempt As Integer = 1 To 3
            Dim shouldRetry As Boolean = False
            Try
                plainText = String.Empty
                html = String.Empty
                If Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
                    plainText = Clipboard.GetText(TextDataFormat.UnicodeText)
                ElseIf Clipboard.ContainsText() Then
                    plainText = Clipboard.GetText()
                End If

                ' HTML is read only when formatting is kept; the fragment is cut out of the raw
                ' clipboard HTML and sanitized before it reaches the editor.
                If preserveFormatting AndAlso Clipboard.ContainsData(System.Windows.Forms.DataFormats.Html) Then
                    Dim rawHtml As String = ClipboardDataToString(Clipboard.GetData(System.Windows.Forms.DataFormats.Html))
                    html = SanitizeExternalClipboardHtmlBeforeWebView(ExtractClipboardHtmlFragment(rawHtml))
                End If

                clipboardRead = True
                Exit For
            Catch ex As ExternalException
                ' After the third failure no wait is made, and the loop ends with clipboardRead
                ' still False.
                shouldRetry = attempt < 3
            End Try

            If shouldRetry Then
                Await Task.Delay(25)
            End If
        Next

        If Not clipboardRead Then
            SystemSounds.Beep.Play()
            Return
        End If

        ' An empty clipboard ends the paste silently, without a beep.
        If String.IsNullOrEmpty(plainText) AndAlso String.IsNullOrEmpty(html) Then
            Return
        End If

        ' Serializing gives quoted, escaped string literals, so a line break in the clipboard text
        ' becomes \n and the script call stays well formed.
        Dim encodedText As String = JsonSerializer.Serialize(plainText)
        Dim encodedHtml As String = JsonSerializer.Serialize(html)
        Dim preserveValue As String = If(preserveFormatting, "true", "false")
        Dim pasteScript As String = "window.questionPaperPasteClipboard?window.questionPaperPasteClipboard(" & encodedText & "," & encodedHtml & "," & preserveValue & "):null;"
        ' Focus goes back to the editor and the method yields once so the editor can restore its
        ' selection before the script looks for a range.
        RestoreQuestionPaperEditorKeyboardFocus()
        Await Task.Yield()
        Dim pasteResult As String = Await ExecuteQuestionPaperScriptForResultAsync(pasteScript)
        ' "no-range" means the script found no place to insert; one more try follows after 20 ms,
        ' and its result is decoded but not acted on.
        If String.Equals(DecodeQuestionPaperScriptString(pasteResult), "no-range", StringComparison.Ordinal) Then
            RestoreQuestionPaperEditorKeyboardFocus()
            Await Task.Delay(20)
            Dim retryPasteResult As String = Await ExecuteQuestionPaperScriptForResultAsync(pasteScript)
            DecodeQuestionPaperScriptString(retryPasteResult)
        End If
        RestoreQuestionPaperEditorKeyboardFocus()
    End Function

    Private Async Sub TextFormatInspectorCopyMenuItem_Click(sender As Object, e As EventArgs)
        Dim payload As QuestionPaperTextClipboardPayload = Await ReadSelectedTextClipboardPayloadAsync()
        If payload Is Nothing Then
            Return
        End If

        Try
            ' If the clipboard write fails, the user hears a beep and focus is not restored.
            SetQuestionPaperClipboard(payload.PlainText, payload.Html)
        Catch ex As ExternalException
            SystemSounds.Beep.Play()
            Return
        End Try

        RestoreQuestionPaperEditorKeyboardFocus()
    End Sub

    Private Async Sub TextFormatInspectorCutMenuItem_Click(sender As Object, e As EventArgs)
        Dim payload As QuestionPaperTextClipboardPayload = Await ReadSelectedTextClipboardPayloadAsync()
        If payload Is Nothing Then
            Return
        End If

        Try
            SetQuestionPaperClipboard(payload.PlainText, payload.Html)
        Catch ex As ExternalException
            SystemSounds.Beep.Play()
            Return
        End Try

        ' The selection is deleted only after the clipboard write succeeded, so a failed cut
        ' leaves the text in place; the string argument is the label passed to the script.
        Await ExecuteScriptSafelyAsync("window.questionPaperDeleteSelectedText&&window.questionPaperDeleteSelectedText('Cut text');")
        RestoreQuestionPaperEditorKeyboardFocus()
    End Sub

    Private Async Sub TextFormatInspectorDeleteMenuItem_Click(sender As Object, e As EventArgs)
        ' Delete and clear differ only in the label passed to the script.
        Await ExecuteScriptSafelyAsync("window.questionPaperDeleteSelectedText&&window.questionPaperDeleteSelectedText('Delete text');")
        RestoreQuestionPaperEditorKeyboardFocus()
    End Sub

    Private Async Sub TextFormatInspectorClearSelectedMenuItem_Click(sender As Object, e As EventArgs)
        Await ExecuteScriptSafelyAsync("window.questionPaperDeleteSelectedText&&window.questionPaperDeleteSelectedText('Clear selected text');")
        RestoreQuestionPaperEditorKeyboardFocus()
    End Sub

End Class
