' Keeps the designer's undo and redo history as whole-document snapshots, and builds the floating
' toolbox's buttons and icons. RecordQuestionPaperHistory captures the current state and compares
' it with the last committed snapshot. It then either appends an undo entry holding copies of the
' before and after states, or folds the change into a recent entry with the same merge key; either
' way it clears redo and raises UndoRedoHistoryChanged. ApplyQuestionPaperHistorySnapshot writes a
' snapshot back into the document model while IsApplyingQuestionPaperHistorySnapshot is set, so
' RecordQuestionPaperHistory returns early during the restore. It then pushes the pages into the
' WebView2 page script, or falls back to a full document reload. The icon loaders redraw images
' from disk or from embedded strings into square bitmaps of TextToolboxIconSize, and return
' Nothing when no image can be read.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports ZXing
Imports ZXing.Rendering

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Border settings go through CloneSettings rather than sharing the model's instance, so later
    ''' edits to the live model do not reach back into a stored snapshot.
    ''' </summary>
    Private Function CaptureQuestionPaperHistorySnapshot() As QuestionPaperHistorySnapshot
        Dim snapshot As New QuestionPaperHistorySnapshot() With {
            .CurrentPageIndex = CurrentPageIndexValue,
            .DefaultTextDirection = DocumentModelValue.DefaultTextDirection,
            .DefaultTextAlignment = DocumentModelValue.DefaultTextAlignment,
            .PageBorderSettings = DocumentModelValue.PageBorderSettings.CloneSettings()
        }
        snapshot.PageBackgroundArgb = DocumentModelValue.PageBackgroundColor.ToArgb()
        For Each pageModel In DocumentModelValue.Pages
            ' A page with no HTML is stored as an empty string, so the ordinal page comparison in
            ' QuestionPaperHistorySnapshotsEqual treats Nothing and empty as the same content.
            snapshot.PageHtmlValues.Add(If(pageModel.EditorHtml, String.Empty))
        Next
        Return snapshot
    End Function

    ''' <summary>
    ''' Undo entries and the committed baseline each get their own copy, because the baseline is
    ''' mutated in place (its CurrentPageIndex) and merged entries get a new AfterState. Shared
    ''' instances would let those changes leak into older entries. A snapshot without border
    ''' settings keeps Nothing rather than failing.
    ''' </summary>
    Private Shared Function CloneQuestionPaperHistorySnapshot(source As QuestionPaperHistorySnapshot) As QuestionPaperHistorySnapshot
        If source Is Nothing Then
            Return Nothing
        End If

        Dim cloned As New QuestionPaperHistorySnapshot() With {
            .CurrentPageIndex = source.CurrentPageIndex,
            .DefaultTextDirection = source.DefaultTextDirection,
            .DefaultTextAlignment = source.DefaultTextAlignment,
            .PageBorderSettings = If(source.PageBorderSettings Is Nothing, Nothing, source.PageBorderSettings.CloneSettings()),
            .PageBackgroundArgb = source.PageBackgroundArgb
        }

        For Each htmlValue In source.PageHtmlValues
            cloned.PageHtmlValues.Add(If(htmlValue, String.Empty))
        Next

        Return cloned
    End Function

    ''' <summary>
    ''' Turns border settings into a string used only for equality. Serializing with the runtime
    ''' type includes the properties of any derived settings type. When the serializer cannot handle
    ''' the type, a narrower hand-built fingerprint is used instead.
    ''' </summary>
    Private Shared Function GetQuestionPaperPageBorderHistoryFingerprint(settings As QuestionPaperPageBorderSettings) As String
        If settings Is Nothing Then
            Return String.Empty
        End If

        Try
            Return JsonSerializer.Serialize(settings, settings.GetType())
        Catch ex As NotSupportedException
            Return PageBorderHistoryFallbackFingerprint(settings)
        Catch ex As InvalidOperationException
            Return PageBorderHistoryFallbackFingerprint(settings)
        End Try
    End Function

    ''' <summary>
    ''' Encodes only visibility and the content insets. For example, visible settings with insets 5
    ''' and 2.5 give "True|5,2.5". The "0.######" format drops trailing zeros and keeps up to six
    ''' decimals. The invariant culture keeps the decimal point stable across locales.
    ''' </summary>
    Private Shared Function PageBorderHistoryFallbackFingerprint(settings As QuestionPaperPageBorderSettings) As String
        If settings Is Nothing Then
            Return String.Empty
        End If

        Dim contentInsetSpecifications = settings.GetContentInsetSidesMm()
        Dim formattedInsets As New List(Of String)()
        For Each value In contentInsetSpecifications
            formattedInsets.Add(value.ToString("0.######", CultureInfo.InvariantCulture))
        Next

        Return $"{settings.IsVisible}|{String.Join(",", formattedInsets)}"
    End Function

    ''' <summary>
    ''' CurrentPageIndex is deliberately not compared, so moving between pages without editing
    ''' counts as no change and adds no undo step.
    ''' </summary>
    Private Shared Function QuestionPaperHistorySnapshotsEqual(leftValue As QuestionPaperHistorySnapshot, rightValue As QuestionPaperHistorySnapshot) As Boolean
        If leftValue Is rightValue Then
            Return True
        End If

        If leftValue Is Nothing OrElse rightValue Is Nothing Then
            Return False
        End If

        ' The cheap scalar and page-count checks run before the border fingerprints are
        ' serialized. A matching page count is also what makes the index loop below safe.
        If leftValue.DefaultTextDirection <> rightValue.DefaultTextDirection _
            OrElse leftValue.DefaultTextAlignment <> rightValue.DefaultTextAlignment _
            OrElse leftValue.PageBackgroundArgb <> rightValue.PageBackgroundArgb _
            OrElse leftValue.PageHtmlValues.Count <> rightValue.PageHtmlValues.Count Then
            Return False
        End If

        If Not String.Equals(
            GetQuestionPaperPageBorderHistoryFingerprint(leftValue.PageBorderSettings),
            GetQuestionPaperPageBorderHistoryFingerprint(rightValue.PageBorderSettings),
            StringComparison.Ordinal) Then
            Return False
        End If

        ' Pages are compared in order with an ordinal comparison, so any difference in markup,
        ' even whitespace or case, counts as an edit.
        For index = 0 To leftValue.PageHtmlValues.Count - 1
            If Not String.Equals(leftValue.PageHtmlValues(index), rightValue.PageHtmlValues(index), StringComparison.Ordinal) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Call after a change has been made to the model. The first call after the baseline is cleared
    ''' only stores the baseline and creates no entry. forceRecord adds an entry even when nothing
    ''' differs.
    ''' </summary>
    Private Sub RecordQuestionPaperHistory(description As String, Optional mergeKey As String = "", Optional forceRecord As Boolean = False)
        ' Restoring a snapshot changes the model, and recording those changes would make undo
        ' itself add new history.
        If IsApplyingQuestionPaperHistorySnapshot Then
            Return
        End If

        Dim currentState = CaptureQuestionPaperHistorySnapshot()

        If LastCommittedQuestionPaperHistorySnapshot Is Nothing Then
            LastCommittedQuestionPaperHistorySnapshot = CloneQuestionPaperHistorySnapshot(currentState)
            Return
        End If

        ' When nothing changed, only the baseline's page index is moved forward. The next real
        ' entry's BeforeState then restores the page the user was on just before that edit.
        If Not forceRecord AndAlso QuestionPaperHistorySnapshotsEqual(LastCommittedQuestionPaperHistorySnapshot, currentState) Then
            LastCommittedQuestionPaperHistorySnapshot.CurrentPageIndex = currentState.CurrentPageIndex
            Return
        End If

        Dim normalizedDescription = If(String.IsNullOrWhiteSpace(description), "Edit question paper", description.Trim())
        Dim normalizedMergeKey = If(mergeKey, String.Empty).Trim()
        Dim nowUtc = DateTime.UtcNow
        Dim mergedWithPrevious = False

        ' Merging needs a non-empty key, an empty redo stack and an existing undo entry. Example:
        ' two calls with key "typing" 800 ms apart merge into one entry. BeforeState stays from
        ' the first call and AfterState takes the second. A third call 1600 ms after the second
        ' starts a new entry. The window is measured from the entry's last update, so a steady
        ' burst of edits keeps merging. A negative elapsed time, after a clock change, does not
        ' merge.
        If normalizedMergeKey.Length > 0 AndAlso QuestionPaperRedoHistory.Count = 0 AndAlso QuestionPaperUndoHistory.Count > 0 Then
            Dim previousEntry = QuestionPaperUndoHistory(QuestionPaperUndoHistory.Count - 1)
            Dim elapsedMilliseconds = (nowUtc - previousEntry.LastUpdatedUtc).TotalMilliseconds
            If String.Equals(previousEntry.MergeKey, normalizedMergeKey, StringComparison.Ordinal) AndAlso elapsedMilliseconds >= 0 AndAlso elapsedMilliseconds <= 1500 Then
                previousEntry.AfterState = CloneQuestionPaperHistorySnapshot(currentState)
                previousEntry.Description = normalizedDescription
                previousEntry.LastUpdatedUtc = nowUtc
                mergedWithPrevious = True
            End If
        End If

        ' A new entry's BeforeState is the last committed state, not the state captured now, so
        ' undoing it returns to what the user had before this change.
        If Not mergedWithPrevious Then
            QuestionPaperUndoHistory.Add(New QuestionPaperHistoryEntry() With {
                .Description = normalizedDescription,
                .BeforeState = CloneQuestionPaperHistorySnapshot(LastCommittedQuestionPaperHistorySnapshot),
                .AfterState = CloneQuestionPaperHistorySnapshot(currentState),
                .MergeKey = normalizedMergeKey,
                .LastUpdatedUtc = nowUtc
            })

            ' Each add is followed by at most one removal of the oldest entry, which holds the
            ' list at MaximumQuestionPaperUndoRedoHistorySteps.
            If QuestionPaperUndoHistory.Count > MaximumQuestionPaperUndoRedoHistorySteps Then
                QuestionPaperUndoHistory.RemoveAt(0)
            End If
        End If

        ' Any newly recorded change, merged or not, invalidates the redo branch.
        QuestionPaperRedoHistory.Clear()
        LastCommittedQuestionPaperHistorySnapshot = CloneQuestionPaperHistorySnapshot(currentState)
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Call after page navigation. Only the page index of the baseline changes, so the next entry's
    ''' BeforeState reopens the page that was current before the edit.
    ''' </summary>
    Private Sub UpdateQuestionPaperHistoryNavigationBaseline()
        If LastCommittedQuestionPaperHistorySnapshot Is Nothing Then
            Return
        End If

        LastCommittedQuestionPaperHistorySnapshot.CurrentPageIndex = CurrentPageIndexValue
    End Sub

    ''' <summary>
    ''' Returns True as soon as the script is queued, not when it succeeds. A later failure is
    ''' handled by asynchronously requesting a full reload on the UI thread. Returns False when the
    ''' WebView is not ready, so the caller reloads right away.
    ''' </summary>
    Private Function TryApplyQuestionPaperHistorySnapshotInPlace(snapshot As QuestionPaperHistorySnapshot) As Boolean
        If snapshot Is Nothing OrElse Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse
            WebViewDocument.IsDisposed OrElse WebViewDocument.CoreWebView2 Is Nothing Then
            Return False
        End If

        Dim borderSettings = DocumentModelValue.PageBorderSettings
        Dim pageBorderMarginMm As Double = 0.0
        ' The margin is half of the last line width in the list. Example: widths 0.5 and 1.2 give
        ' 0.6 mm; with ContentPaddingMm 3 the line border reach is 3.6 mm. A hidden border
        ' contributes 0.
        If borderSettings.IsVisible Then
            Dim lineWidths = borderSettings.GetLineWidthsMm()
            If lineWidths IsNot Nothing AndAlso lineWidths.Count > 0 Then
                pageBorderMarginMm = Math.Max(0.0, lineWidths(lineWidths.Count - 1)) / 2.0
            End If
        End If

        Dim pageLineBorderReachMm = If(borderSettings.IsVisible,
            Math.Max(0.0, borderSettings.ContentPaddingMm) + pageBorderMarginMm,
            0.0)
        ' Only the pages come from the snapshot. The page index, direction, alignment, border and
        ' background are read from the model, so the model must be updated before this is called,
        ' as ApplyQuestionPaperHistorySnapshot does.
        Dim payloadJson = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"pages", snapshot.PageHtmlValues.ToArray()},
            {"currentPageIndex", CurrentPageIndexValue},
            {"direction", TextDirectionToHtmlValue(DocumentModelValue.DefaultTextDirection)},
            {"alignment", TextAlignmentToCssValue(DocumentModelValue.DefaultTextAlignment)},
            {"contentInsetCss", PageBorderContentInsetToCss(borderSettings)},
            {"pageBorderHtml", BuildPageBorderHtml(borderSettings)},
            {"pageBorderVisible", borderSettings.IsVisible},
            {"pageBackgroundCss", PageBorderColorToCss(DocumentModelValue.PageBackgroundColor)},
            {"lineBorderReachMm", pageLineBorderReachMm},
            {"gridVisible", ViewportPageGridVisibleValue}
        })
        ' The wrapper returns false when the page has not defined the apply function. The !! turns
        ' the function's result into a strict boolean, so the JSON result text is exactly true or
        ' false.
        Dim scriptText = "(function(){if(typeof window.questionPaperApplyHistorySnapshot!=='function'){return false;}return !!window.questionPaperApplyHistorySnapshot(" & payloadJson & ");})()"

        Try
            ' The continuation runs on a thread-pool scheduler, not the UI thread. Any control
            ' work must therefore be marshalled back with BeginInvoke.
            WebViewDocument.CoreWebView2.ExecuteScriptAsync(scriptText).ContinueWith(Sub(completedTask)
                                                                                         Dim needsReload = completedTask.IsCanceled OrElse completedTask.IsFaulted
                                                                                         If Not needsReload Then
                                                                                             ' Result is read only after cancellation and faults
                                                                                             ' are ruled out. Any reply other than "true",
                                                                                             ' including an absent function, triggers the reload.
                                                                                             needsReload = Not String.Equals((If(completedTask.Result, String.Empty)).Trim(), "true", StringComparison.OrdinalIgnoreCase)
                                                                                         End If

                                                                                         If needsReload AndAlso Not IsDisposed AndAlso Not Disposing Then
                                                                                             Try
                                                                                                 BeginInvoke(CType(Sub()
                                                                                                                       ' Disposal is checked again because the control can
                                                                                                                       ' be disposed between queuing the delegate and
                                                                                                                       ' running it.
                                                                                                                       If IsDisposed OrElse Disposing Then
                                                                                                                           Return
                                                                                                                       End If

                                                                                                                       RequestDocumentReload(False)
                                                                                                                   End Sub, Action))
                                                                                             Catch ex As InvalidOperationException
                                                                                             End Try
                                                                                         End If
                                                                                     End Sub, TaskScheduler.Default)
            ' Catching InvalidOperationException around BeginInvoke covers the case where the
            ' control has no window handle to post to.
            Return True
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As InvalidOperationException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only for a Nothing snapshot; otherwise True, whether the page updated in place
    ''' or a reload was requested.
    ''' </summary>
    Private Function ApplyQuestionPaperHistorySnapshot(snapshot As QuestionPaperHistorySnapshot) As Boolean
        If snapshot Is Nothing Then
            Return False
        End If

        ' The flag stays set until the Finally block, so it is cleared even if a UI update throws.
        IsApplyingQuestionPaperHistorySnapshot = True
        Try
            DocumentModelValue.RestorePagesFromHistory(snapshot.PageHtmlValues)
            DocumentModelValue.DefaultTextDirection = snapshot.DefaultTextDirection
            DocumentModelValue.DefaultTextAlignment = snapshot.DefaultTextAlignment
            ' A snapshot without border settings leaves the current settings untouched instead of
            ' clearing them.
            If snapshot.PageBorderSettings IsNot Nothing Then
                DocumentModelValue.PageBorderSettings.CopyFrom(snapshot.PageBorderSettings)
            End If

            DocumentModelValue.PageBackgroundColor = Color.FromArgb(snapshot.PageBackgroundArgb)
            ' Clamps the saved page index to the restored page count. Example: index 4 with 3
            ' pages gives 2. With no pages, Min gives -1 and Max lifts it to 0.
            CurrentPageIndexValue = Math.Max(0, Math.Min(snapshot.CurrentPageIndex, DocumentModelValue.Pages.Count - 1))
            RefreshPageList()
            UpdatePageCommandStates()
            UpdatePageStatus()
            UpdateRulers()
            UpdateDocumentDirectionMenuChecks()
            UpdateFloatingTextToolboxVisualState(DocumentModelValue.DefaultTextDirection, DocumentModelValue.DefaultTextAlignment)
            ' The toolbox visuals are reset to match the restored model. Any open inspector and
            ' the text-object add mode are closed, since what they point at may no longer exist in
            ' the restored pages.
            ApplyTextToolboxButtonActiveVisual(ToolboxPageBorderButton, DocumentModelValue.PageBorderSettings.IsVisible)
            HideNativeTextFrameInspector()
            HideNativeLineInspector()
            HideNativeTextFormatInspector()
            TextObjectAddModeActiveValue = False
            ApplyTextToolboxButtonActiveVisual(ToolboxTextObjectButton, False)
            ' When the in-place update cannot start, a full reload rebuilds the view from the
            ' model restored above.
            If Not TryApplyQuestionPaperHistorySnapshotInPlace(snapshot) Then
                RequestDocumentReload(False)
            End If
            Return True
        Finally
            IsApplyingQuestionPaperHistorySnapshot = False
        End Try
    End Function

    ''' <summary>
    ''' fallbackCaption is shown only when no icon file is named or none loads. When an icon loads,
    ''' the text is cleared so only the image shows.
    ''' </summary>
    Private Function CreateTextToolboxButton(controlName As String, fallbackCaption As String, toolTipText As String, Optional iconFileName As String = Nothing) As Button
        Dim button As New Button() With {
            .Name = controlName,
            .Text = fallbackCaption,
            .AutoSize = False,
            .Size = New Size(TextToolboxButtonSize, TextToolboxButtonSize),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(73, 76, 81),
            .ForeColor = Color.WhiteSmoke,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ImageAlign = ContentAlignment.MiddleCenter,
            .TextImageRelation = TextImageRelation.Overlay,
            .UseVisualStyleBackColor = False,
            .TabStop = False,
            .Margin = New Padding(0)
        }
        ' Flat buttons use these colours for their own border, hover and pressed states. The base
        ' colour lies between the hover and pressed shades.
        button.FlatAppearance.BorderSize = 1
        button.FlatAppearance.BorderColor = Color.FromArgb(105, 108, 112)
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(86, 90, 95)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(42, 45, 49)

        If Not String.IsNullOrWhiteSpace(iconFileName) Then
            Dim iconImage = LoadTextToolboxIcon(iconFileName)
            If iconImage IsNot Nothing Then
                button.Image = iconImage
                button.Text = String.Empty
            End If
        End If

        ' The tooltip lookup key is built from the control's name, with toolTipText passed
        ' alongside it.
        FloatingTextToolTip.SetToolTip(button, OMRLanguageBridge.T("ToolTips." & controlName, toolTipText))
        Return button
    End Function

    ''' <summary>
    ''' Probes the Icons folder next to the application, then under the current directory, then
    ''' three and four folders above the application directory. The first file that loads wins; a
    ''' read or decode failure moves on to the next path.
    ''' </summary>
    Private Shared Function LoadTextToolboxIcon(fileName As String) As Image
        If String.IsNullOrWhiteSpace(fileName) Then
            Return Nothing
        End If

        Dim baseDirectory = AppContext.BaseDirectory
        Dim iconPaths As New List(Of String) From {
            Path.Combine(baseDirectory, "Icons", fileName),
            Path.Combine(Environment.CurrentDirectory, "Icons", fileName),
            Path.GetFullPath(Path.Combine(baseDirectory, "..", "..", "..", "Icons", fileName)),
            Path.GetFullPath(Path.Combine(baseDirectory, "..", "..", "..", "..", "Icons", fileName))
        }

        For Each iconPath In iconPaths
            If Not File.Exists(iconPath) Then
                Continue For
            End If

            Try
                ' FileShare.ReadWrite lets the file open even while another process holds it open
                ' for writing.
                Using imageStream As New FileStream(iconPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    ' The source image is drawn into a new bitmap of fixed size. The returned icon
                    ' then does not depend on the stream, which is disposed when these blocks end.
                    Using sourceImage = Image.FromStream(imageStream)
                        Dim iconBitmap As New Bitmap(TextToolboxIconSize, TextToolboxIconSize, PixelFormat.Format32bppArgb)
                        Using iconGraphics = Graphics.FromImage(iconBitmap)
                            iconGraphics.Clear(Color.Transparent)
                            iconGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                            iconGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            iconGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            iconGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                            iconGraphics.DrawImage(sourceImage, New Rectangle(0, 0, TextToolboxIconSize, TextToolboxIconSize))
                        End Using

                        Return iconBitmap
                    End Using
                End Using
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            Catch ex As ArgumentException
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A file on disk takes priority for both states. Only the armed state falls back to the
    ''' embedded image; the neutral state returns Nothing when no file is found.
    ''' </summary>
    Private Shared Function LoadQuestionPaperObjectSnapIcon(armed As Boolean) As Image
        Dim savedImage = LoadTextToolboxIcon(If(armed, ObjectSnapActiveIconFileName, ObjectSnapNeutralIconFileName))
        If savedImage IsNot Nothing Then
            Return savedImage
        End If

        If Not armed Then
            Return Nothing
        End If

        Try
            Dim imageBytes = Convert.FromBase64String(ObjectSnapActiveIconBase64)
            Using imageStream As New MemoryStream(imageBytes)
                Using sourceImage = Image.FromStream(imageStream)
                    Dim iconBitmap As New Bitmap(TextToolboxIconSize, TextToolboxIconSize, PixelFormat.Format32bppArgb)
                    Using iconGraphics = Graphics.FromImage(iconBitmap)
                        iconGraphics.Clear(Color.Transparent)
                        iconGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        iconGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        iconGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        iconGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                        iconGraphics.DrawImage(sourceImage, New Rectangle(0, 0, TextToolboxIconSize, TextToolboxIconSize))
                    End Using

                    Return iconBitmap
                End Using
            End Using
        Catch ex As FormatException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' These wrappers differ only in which embedded string they pass to
    ''' LoadEmbeddedTextToolboxIcon.
    ''' </summary>
    Private Shared Function LoadQuestionPaperTextPropertiesIcon() As Image
        Return LoadEmbeddedTextToolboxIcon(TextPropertiesIconBase64)
    End Function

    Private Shared Function LoadQuestionPaperTextObjectIcon() As Image
        Return LoadEmbeddedTextToolboxIcon(TextObjectIconBase64)
    End Function

    Private Shared Function LoadQuestionPaperPictureObjectIcon() As Image
        Return LoadEmbeddedTextToolboxIcon(PictureObjectIconBase64)
    End Function

    Private Shared Function LoadQuestionPaperGeometryDrawingIcon() As Image
        Return LoadEmbeddedTextToolboxIcon(GeometryDrawingIconBase64)
    End Function

    ''' <summary>
    ''' Same resize steps as the file loader, applied to embedded data. A malformed string raises
    ''' FormatException and data that is not an image raises ArgumentException. Both give Nothing,
    ''' so a button keeps its text caption.
    ''' </summary>
    Private Shared Function LoadEmbeddedTextToolboxIcon(base64Value As String) As Image
        Try
            Dim imageBytes = Convert.FromBase64String(base64Value)
            Using imageStream As New MemoryStream(imageBytes)
                Using sourceImage = Image.FromStream(imageStream)
                    Dim iconBitmap As New Bitmap(TextToolboxIconSize, TextToolboxIconSize, PixelFormat.Format32bppArgb)
                    Using iconGraphics = Graphics.FromImage(iconBitmap)
                        iconGraphics.Clear(Color.Transparent)
                        iconGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        iconGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        iconGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        iconGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                        iconGraphics.DrawImage(sourceImage, New Rectangle(0, 0, TextToolboxIconSize, TextToolboxIconSize))
                    End Using

                    Return iconBitmap
                End Using
            End Using
        Catch ex As FormatException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Repeats the embedded-icon steps inline for the page background icon, with the same Nothing
    ''' result on bad data.
    ''' </summary>
    Private Shared Function LoadQuestionPaperPageBackgroundIcon() As Image
        Try
            Dim imageBytes = Convert.FromBase64String(PageBackgroundIconBase64)
            Using imageStream As New MemoryStream(imageBytes)
                Using sourceImage = Image.FromStream(imageStream)
                    Dim iconBitmap As New Bitmap(TextToolboxIconSize, TextToolboxIconSize, PixelFormat.Format32bppArgb)
                    Using iconGraphics = Graphics.FromImage(iconBitmap)
                        iconGraphics.Clear(Color.Transparent)
                        iconGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        iconGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        iconGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        iconGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                        iconGraphics.DrawImage(sourceImage, New Rectangle(0, 0, TextToolboxIconSize, TextToolboxIconSize))
                    End Using

                    Return iconBitmap
                End Using
            End Using
        Catch ex As FormatException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The item's Name is the same as the suffix of its text lookup key. Tag carries the numbering
    ''' style, so whatever handles the item can read the style from the item itself.
    ''' </summary>
    Private Shared Function CreateNumberingMenuItem(itemName As String,
                                                    itemText As String,
                                                    numberingStyle As QuestionPaperNumberingStyle) As ToolStripMenuItem
        Dim menuItem As New ToolStripMenuItem(OMRLanguageBridge.T("QuestionPaper." & itemName, itemText))
        menuItem.Name = itemName
        menuItem.Tag = numberingStyle
        Return menuItem
    End Function

End Class
