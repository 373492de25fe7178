Imports System.Text.Json
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Question paper designer, host side: pages, question bank drop, page settings, geometry drawing
''' and the print HTML, each through the designer's own members.
''' </summary>
Public Class QuestionPaperDesignerTests

    ''' <summary>
    ''' Counts the entries in the exported document's Pages array, which must be present or
    ''' GetProperty throws.
    ''' </summary>
    Private Shared Function ExportedPageCount(json As String) As Integer
        Using document = JsonDocument.Parse(json)
            Return document.RootElement.GetProperty("Pages").GetArrayLength()
        End Using
    End Function

    ''' <summary>The page script's editorChanged message, handed to the designer through WebView2.</summary>
    Private Shared Sub PostEditorChanged(designer As UserControlQuestionPaperDesigner, pageIndex As Integer, html As String)
        Dim webView = DirectCast(GetField(designer, "WebViewDocument"), WebView2)
        ' Serializes an anonymous object with lower-case property names, which the serializer
        ' keeps as written. This gives the type, pageIndex and html fields of the page's message.
        webView.CoreWebView2.RaiseWebMessage(JsonSerializer.Serialize(New With {.type = "editorChanged", .pageIndex = pageIndex, .html = html}))
    End Sub

    <Fact>
    Public Sub PagesAddedAndDeletedChangeModelAndExportedJson()
        ' The new designer starts with one page, so two additions give three pages.
        Using designer = NewQuestionPaperDesigner()
            designer.AddNewPage()
            designer.AddNewPage()
            Assert.Equal(3, designer.DocumentModel.Pages.Count)
            ' CurrentPageIndex is zero-based and follows the page just added, so it ends at 2.
            Assert.Equal(2, designer.CurrentPageIndex)
            Assert.Equal(3, ExportedPageCount(designer.ExportDocumentJson()))

            designer.SelectPage(0)
            designer.DeleteCurrentPage()
            Assert.Equal(2, ExportedPageCount(designer.ExportDocumentJson()))
            ' Deleting the first page renumbers the remaining pages from 1.
            Assert.Equal(New Integer() {1, 2}, designer.DocumentModel.Pages.Select(Function(p) p.PageNumber).ToArray())

            ' Undo and redo step the page list back and forth.
            Assert.True(designer.Undo())
            Assert.Equal(3, ExportedPageCount(designer.ExportDocumentJson()))
            Assert.True(designer.Redo())
            Assert.Equal(2, designer.DocumentModel.Pages.Count)

            ' The last page is never deleted.
            designer.DeleteCurrentPage()
            ' From two pages, the first delete leaves one and the second changes nothing.
            designer.DeleteCurrentPage()
            Assert.Equal(1, designer.DocumentModel.Pages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub BankQuestionDroppedForAnswerSheetNeedsOneBubbleRowPerPart()
        Dim data As New QuestionBankRepository.QuestionEditData With {
            .BankQuestionNumber = QuestionBankRepository.GetNextBankQuestionNumber(),
            .SubjectUid = "SUBJ-QP-TEST",
            .QuestionTypeCode = "Matching",
            .QuestionText = "Match each capital with its country."
        }
        For number = 1 To 3
            ' ChrW(64 + number) gives letter codes: 1 gives A, 3 gives C.
            data.Options.Add(New QuestionBankRepository.QuestionOptionData With {.OptionNumber = number, .OptionCode = ChrW(64 + number), .OptionText = "Country " & number})
            ' Each part's correct option is the option with the same number, so part 2 matches
            ' Country 2.
            data.Parts.Add(New QuestionBankRepository.QuestionPartData With {.PartNumber = number, .PartText = "Capital " & number, .ScoreValue = 1D, .CorrectOptionNumbers = New List(Of Integer) From {number}})
        Next
        ' The question is saved and loaded back, so the HTML is built from stored data rather than
        ' the in-memory copy.
        Dim stored = QuestionBankRepository.LoadQuestion(QuestionBankRepository.SaveQuestion(data))
        Dim html = QuestionPaperQuestionBankHtmlRenderer.BuildHtml(stored, True, False, "", "", True)
        Assert.Contains("qp-question-bank-matching-b", html)

        Using designer = NewQuestionPaperDesigner()
            Dim modeType = GetType(UserControlQuestionPaperDesigner).GetNestedType("QuestionBankDropAutomationMode", Flags)
            ' Mode value 1 is used for the answer-sheet drop and 0, further down, for the
            ' plain-question drop.
            Dim answerSheetHtml = CStr(CallMember(GetType(UserControlQuestionPaperDesigner), "ApplyQuestionBankAutomationTarget", html, [Enum].ToObject(modeType, 1)))
            PostEditorChanged(designer, 0, answerSheetHtml)
            Dim requirements = DirectCast(CallMember(designer, "BuildAutomaticQuestionBubbleGridRequirements"), IReadOnlyList(Of OMRQuestionBubbleGridRequirement))
            Dim grid = Assert.Single(requirements)
            Assert.Equal("Matching", grid.QuestionTypeCode)
            ' Three parts give three bubble rows, and three options give three labels per row.
            Assert.Equal(3, grid.RowCount)
            Assert.Equal(3, grid.OptionLabels.Count)

            ' Dropped as a plain question, it asks for no grid.
            Dim questionOnlyHtml = CStr(CallMember(GetType(UserControlQuestionPaperDesigner), "ApplyQuestionBankAutomationTarget", html, [Enum].ToObject(modeType, 0)))
            PostEditorChanged(designer, 0, questionOnlyHtml)
            ' After the question-only HTML replaces page 0, no bubble grid is required.
            Assert.Empty(DirectCast(CallMember(designer, "BuildAutomaticQuestionBubbleGridRequirements"), IReadOnlyList(Of OMRQuestionBubbleGridRequirement)))
        End Using
    End Sub

    <Fact>
    Public Sub BorderBackgroundAndWatermarkSurviveExportAndLoad()
        Dim exported As String
        Using designer = NewQuestionPaperDesigner()
            designer.DocumentModel.PageBorderSettings.CopyFrom(New QuestionPaperPageBorderSettings With {
                .Style = QuestionPaperPageBorderStyle.DoubleLine,
                .ColorArgb = Color.DarkBlue.ToArgb(),
                .LineThicknessMm = 0.8R,
                .DistanceFromPageEdgeMm = 12R,
                .TopMarginMm = 22R, .RightMarginMm = 18R, .BottomMarginMm = 25R, .LeftMarginMm = 19R})
            designer.DocumentPageBackgroundColor = Color.FromArgb(250, 240, 200)
            CallMember(designer, "ApplyQuestionPaperAnswerWatermarkSettings", New QuestionPaperAnswerWatermarkSettings With {
                .ShowAnswersInDesign = False,
                .ShowAnswersWhenPrinting = True,
                .ShowWatermark = True,
                .WatermarkText = "Teacher copy",
                .WatermarkPlacement = QuestionPaperWatermarkPlacement.Center,
                .WatermarkFontSizePt = 60D,
                .WatermarkOpacityPercent = 30})
            exported = designer.ExportDocumentJson()
        End Using

        Using reloaded = NewQuestionPaperDesigner()
            reloaded.LoadDocumentJson(exported)
            ' Loading and exporting again gives identical JSON, so every border, background and
            ' watermark setting survives the round trip.
            Assert.Equal(exported, reloaded.ExportDocumentJson())
            Assert.Equal(QuestionPaperPageBorderStyle.DoubleLine, reloaded.DocumentModel.PageBorderSettings.Style)
            Assert.Equal(Color.FromArgb(250, 240, 200).ToArgb(), reloaded.DocumentPageBackgroundColor.ToArgb())

            ' A document without pages is refused and leaves the open paper as it was.
            Assert.Throws(Of InvalidDataException)(Sub() reloaded.LoadDocumentJson("{""Pages"":[]}"))
            Assert.Equal(exported, reloaded.ExportDocumentJson())
        End Using
    End Sub

    <Fact>
    Public Sub LegacyBottomMarginIsMigratedOnlyForVersionOneFiles()
        ' Version 1 JSON with a 20 mm bottom margin and a 2 mm border distance.
        Dim legacyJson = "{""FileVersion"":1,""Pages"":[{""EditorHtml"":""<p>x</p>""}],""PageBorderSettings"":{""TopMarginMm"":15,""RightMarginMm"":15,""BottomMarginMm"":20,""LeftMarginMm"":15,""DistanceFromPageEdgeMm"":2}}"
        Using designer = NewQuestionPaperDesigner()
            designer.LoadDocumentJson(legacyJson)
            ' For version 1 files the 20 mm bottom margin becomes 15 mm, the same as the other
            ' sides.
            Assert.Equal(15R, designer.DocumentModel.PageBorderSettings.BottomMarginMm)
            ' The border distance is raised to the printer-safe minimum in every version.
            Assert.True(designer.DocumentModel.PageBorderSettings.DistanceFromPageEdgeMm > 2R)

            designer.LoadDocumentJson(legacyJson.Replace("""FileVersion"":1", """FileVersion"":2"))
            ' The same JSON marked version 2 keeps the 20 mm bottom margin.
            Assert.Equal(20R, designer.DocumentModel.PageBorderSettings.BottomMarginMm)
        End Using
    End Sub

    <Fact>
    Public Sub GeometryDrawingIsInsertedAsPngDataUri()
        Using dialog As New QuestionPaperGeometryDrawingDialog()
            ' Sizing and laying out the dialog gives the drawing canvas real dimensions before the
            ' mouse events are simulated.
            dialog.Size = New Size(800, 600)
            dialog.PerformLayout()
            ' Simulates a left-button drag from (60, 60) to (200, 140), drawing one shape.
            CallMember(dialog, "DrawingCanvas_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 60, 60, 0))
            CallMember(dialog, "DrawingCanvas_MouseMove", Nothing, New MouseEventArgs(MouseButtons.Left, 0, 200, 140, 0))
            CallMember(dialog, "DrawingCanvas_MouseUp", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 200, 140, 0))
            CallMember(dialog, "InsertButton_Click", Nothing, EventArgs.Empty)

            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Const prefix As String = "data:image/png;base64,"
            Assert.StartsWith(prefix, dialog.DrawingDataUri)
            Using stream As New MemoryStream(Convert.FromBase64String(dialog.DrawingDataUri.Substring(prefix.Length)))
                Using image = System.Drawing.Image.FromStream(stream)
                    ' The decoded PNG must have the pixel size the dialog reports.
                    Assert.Equal(dialog.DrawingPixelWidth, image.Width)
                    Assert.Equal(dialog.DrawingPixelHeight, image.Height)
                End Using
            End Using
        End Using
    End Sub

    ' A new line ending near a corner of a closed outline snaps there but leaves the outline whole.
    <Fact>
    Public Sub GeometryLineSnappedToAClosedOutlineKeepsTheOutline()
        Using dialog As New QuestionPaperGeometryDrawingDialog()
            dialog.Size = New Size(800, 600)
            dialog.PerformLayout()
            Dim drawSnapped = Sub(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
                                  CallMember(dialog, "DrawingCanvas_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
                                  CallMember(dialog, "DrawingCanvas_MouseMove", Nothing, New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
                                  ' The snap flag is set between move and release, so each stroke
                                  ' ends as a snapped gesture.
                                  SetField(dialog, "SnapUsedDuringGestureValue", True)
                                  CallMember(dialog, "DrawingCanvas_MouseUp", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
                              End Sub
            ' Three strokes chain end to start: 100,100 to 300,100, then near 300,100 to 200,260,
            ' then near 200,260 back near 100,100. They join into one closed shape.
            drawSnapped(100, 100, 300, 100)
            drawSnapped(320, 75, 200, 260)
            drawSnapped(200, 290, 75, 80)
            Dim shapes = DirectCast(GetField(dialog, "Shapes"), System.Collections.IList)
            Dim outline = shapes(0)
            Assert.Equal(1, shapes.Count)
            Assert.True(CBool(GetField(outline, "IsClosed")))

            ' This stroke starts near the 200,260 corner and ends far away. It must become a
            ' second shape and leave the outline unchanged.
            drawSnapped(230, 290, 400, 300)
            Assert.Equal(2, shapes.Count)
            Assert.Same(outline, shapes(0))
            Assert.True(CBool(GetField(outline, "IsClosed")))
        End Using
    End Sub

    <Fact>
    Public Sub CustomNumberingCharactersAreSavedAndSplitIntoMarkers()
        Dim designerType = GetType(UserControlQuestionPaperDesigner)
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        CallMember(designerType, "SaveCustomNumberingCharacters", "أ، ب، ج")
        Dim saved = CStr(CallMember(designerType, "LoadSavedCustomNumberingCharacters"))
        Assert.Equal("أ، ب، ج", saved)
        ' Separators and spaces are dropped, leaving the three letters as separate markers.
        Assert.Equal(New String() {"أ", "ب", "ج"}, DirectCast(CallMember(designerType, "ParseCustomNumberingMarkers", saved), List(Of String)).ToArray())
        ' Without separators every character is one marker; blank text gives none.
        Assert.Equal(New String() {"A", "B", "C"}, DirectCast(CallMember(designerType, "ParseCustomNumberingMarkers", "ABC"), List(Of String)).ToArray())
        Assert.Empty(DirectCast(CallMember(designerType, "ParseCustomNumberingMarkers", "   "), List(Of String)))
    End Sub

    <Fact>
    Public Sub PrintHtmlBlanksAnswersUnlessShowAnswersIsOn()
        ' The answer text sits in a span with the true/false correct-mark class.
        Const answerPage As String = "<p>Q1 <span class=""qp-question-bank-true-false-correct-mark"">SECRET-ANSWER</span></p>"
        Using designer = NewQuestionPaperDesigner()
            PostEditorChanged(designer, 0, answerPage)
            Dim studentCopy = designer.BuildQuestionPaperPrintPreviewHtml()
            Assert.Contains("qp-question-bank-true-false-correct-mark", studentCopy)
            ' The student copy keeps the marker span but removes its text.
            Assert.DoesNotContain("SECRET-ANSWER", studentCopy)

            CallMember(designer, "ApplyQuestionPaperAnswerWatermarkSettings", New QuestionPaperAnswerWatermarkSettings With {.ShowAnswersWhenPrinting = True})
            ' With ShowAnswersWhenPrinting set, the answer text stays in the print HTML.
            Assert.Contains("SECRET-ANSWER", designer.BuildQuestionPaperPrintPreviewHtml())
        End Using
    End Sub

    ' Blank watermark text keeps the dialog open (Mono closed it); OK with text then closes it and applies the text.
    <Fact>
    Public Sub WatermarkDialogStaysOpenOnBlankTextUntilOk()
        Using designer = NewQuestionPaperDesigner()
            Dim seen As New List(Of String)
            ' Stays -1 if the dialog handler never reaches the failed check, so the assertion
            ' below would fail.
            Dim closingsOnFailedCheck As Integer = -1
            WhenDialogOpens(Of FormQuestionPaperAnswerWatermarkSettings)(
                Sub(dialog)
                    Dim closings As Integer
                    AddHandler dialog.FormClosing, Sub() closings += 1
                    DirectCast(GetField(dialog, "CheckShowWatermark"), CheckBox).Checked = True
                    Dim text = DirectCast(GetField(dialog, "TextWatermark"), TextBox)
                    ' A single space counts as blank text and must be rejected.
                    text.Text = " "
                    Using AnswerMessageBoxes(seen)
                        DirectCast(GetField(dialog, "ButtonOk"), Button).PerformClick()
                    End Using
                    ' The closing count is recorded after the refused OK and before the valid one,
                    ' so it covers only the failed check.
                    closingsOnFailedCheck = closings
                    text.Text = "Key"
                    DirectCast(GetField(dialog, "ButtonOk"), Button).PerformClick()
                End Sub)
            ' Opening the dialog through the toolbox handler runs the handler registered above.
            CallMember(designer, "ToolboxAnswerWatermarkButton_Click", Nothing, EventArgs.Empty)
            Assert.Single(seen)
            Assert.Equal(0, closingsOnFailedCheck)
            ' The text accepted by the second OK is stored in the designer's watermark text field.
            Assert.Equal("Key", GetField(designer, "QuestionPaperWatermarkTextValue"))
        End Using
    End Sub

End Class
