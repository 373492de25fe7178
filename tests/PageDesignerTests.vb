Imports System.Text.RegularExpressions

''' <summary>
''' The answer-sheet designer hosted in a shown form, as the main window hosts it. Page messages go
''' through the WebView2 stand-in to the designer's own message handler.
''' </summary>
Public Class PageDesignerTests
    Implements IDisposable

    ''' <summary>
    ''' Test classes get a new instance for each test, so every test gets its own shown host form
    ''' and designer, closed again in Dispose.
    ''' </summary>
    Private ReadOnly _host As Form
    Private ReadOnly _designer As UserControlOMRPageDesigner

    Public Sub New()
        ' The designer comes back already hosted in a shown form, and FindForm reaches that form
        ' so Dispose can close it.
        _designer = ShowPageDesigner()
        _host = _designer.FindForm()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Close comes before Dispose, so the shown form goes through its normal closing path
        ' first.
        _host.Close()
        _host.Dispose()
    End Sub

    Private Sub Post(json As String)
        PostPageMessage(_designer, json)
    End Sub

    Private Shared Sub Click(target As Object, handlerName As String)
        ' Handlers are called with a Nothing sender and empty arguments, so any handler driven
        ' this way must work without a sender.
        CallMember(target, handlerName, Nothing, EventArgs.Empty)
    End Sub

    Private ReadOnly Property Layout As OMRTemplateLayoutDefinition
        Get
            ' Each access reads CurrentLayout anew, so after an undo, redo or reload tests see the
            ' current object rather than one captured earlier.
            Return _designer.PageSurface.CurrentLayout
        End Get
    End Property

    Private Function PageHtml() As String
        ' The whole page is rendered to an HTML string, and assertions search it as plain text.
        Return _designer.PageSurface.BuildHtmlDocument()
    End Function

    Private Shared Function CountOf(text As String, fragment As String) As Integer
        ' Regex.Escape makes the fragment match literally, quotes and equals signs included.
        ' Matches counts non-overlapping occurrences.
        Return Regex.Matches(text, Regex.Escape(fragment)).Count
    End Function

    ''' <summary>
    ''' The table designer produces a template, the page designer arms it, the Table tool is chosen,
    ''' and the page's create message places it at (100, 150). Single throws if the layout ends up
    ''' with more or fewer than one table.
    ''' </summary>
    Private Function PlaceTableFromDesigner() As OMRTableLayoutItem
        Dim template As OMRTableLayoutItem
        Using form As New FormOMRTableDesigner(Nothing, _designer.GetTableBubbleGridRowMatchOptions(Nothing))
            Click(form, "ButtonDrawOnPage_Click")
            template = form.RequestedTableTemplate
            _designer.ArmTableForDrawing(template, form.RequestedBubbleGridMatchId)
        End Using
        ' The tool is chosen after arming, and the create message that follows places the armed
        ' table.
        _designer.SetRuntimeDesignerTool("Table")
        Post("{""type"":""runtimeDesignerTable"",""eventName"":""create"",""x"":100,""y"":150}")
        Return Layout.Tables.Single()
    End Function

    ' A preset from the preset designer, placed through the page's create message.
    <Fact>
    Public Sub BubbleGridPresetFromDesignerIsPlacedAndRenderedWithItsBubbles()
        Dim preset As OMRBubbleGridPreset
        Using form As New FormBubbleGridPresetDesigner()
            Click(form, "DrawOnPage_Click")
            preset = form.RequestedPreset
        End Using
        ' A null preset would mean DrawOnPage_Click did not produce a request, and every check
        ' below would be meaningless.
        Assert.NotNull(preset)
        _designer.ArmBubbleGridPresetForDrawing(preset)
        Post("{""type"":""runtimeDesignerBubbleGrid"",""eventName"":""create"",""x"":100,""y"":150}")

        Dim grid As OMRBubbleGridLayoutItem = Layout.BubbleGrids.Single()
        Assert.Equal(preset.ColumnCount, grid.ColumnCount)
        Dim html As String = PageHtml()
        ' Plain string search, so the attribute order and quoting must be exactly as written.
        Assert.Contains("data-runtime-object=""bubble-grid"" data-object-id=""" & grid.Id & """", html)
        ' One bubble element per cell; for example, 5 rows and 4 columns give 20. The closing
        ' quote after bubble keeps the grid's own "bubble-grid" element out of the count.
        Assert.Equal(grid.RowCount * grid.ColumnCount, CountOf(html, "data-runtime-object=""bubble"" "))
        ' Placement through the page message is recorded in the undo history.
        Assert.True(_designer.CanUndo)
    End Sub

    ' A table from the table designer, placed through the page's create message.
    <Fact>
    Public Sub TableFromDesignerIsPlacedAndRenderedWithItsGridLines()
        Dim table As OMRTableLayoutItem = PlaceTableFromDesigner()
        Dim html As String = PageHtml()
        ' Ordinal search for the exact attribute pair of this table's group.
        Dim start As Integer = html.IndexOf("data-runtime-object=""table"" data-object-id=""" & table.Id & """", StringComparison.Ordinal)
        Assert.True(start >= 0)
        ' The slice runs from the table's marker to the first "</g>" after it, so only lines in
        ' that stretch are counted.
        Dim group As String = html.Substring(start, html.IndexOf("</g>", start, StringComparison.Ordinal) - start)
        ' The count equals the internal lines, rows − 1 plus columns − 1. For example, 4 rows and
        ' 3 columns give 3 + 2 = 5 "<line " elements, so the outer border is not among them.
        Assert.Equal(table.RowCount - 1 + table.ColumnCount - 1, CountOf(group, "<line "))
    End Sub

    ' A preset file that could not be read is not overwritten by the next save unless the user agrees.
    <Fact>
    Public Sub TablePresetFileThatCouldNotBeReadIsKeptWhenSavingIsDeclined()
        ' This is the preset library in the user's LocalApplicationData folder; the directory is
        ' created in case it does not exist yet.
        Dim presetPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OMRSheetDesigner", "TablePresets.json")
        Directory.CreateDirectory(Path.GetDirectoryName(presetPath))
        ' The JSON is cut off mid-object so the library cannot be parsed.
        File.WriteAllText(presetPath, "[{""Name"":""Exam grid"",""Table"":{")
        Dim seen As New List(Of String)()
        Try
            ' Every message box is answered No, and the shown messages are collected in seen.
            Using form As New FormOMRTableDesigner(Nothing, _designer.GetTableBubbleGridRowMatchOptions(Nothing)), boxes = AnswerMessageBoxes(seen, DialogResult.No)
                CallMember(form, "SavePresetLibrary")
            End Using
            ' The unreadable file is left exactly as written.
            Assert.Equal("[{""Name"":""Exam grid"",""Table"":{", File.ReadAllText(presetPath))
            ' Exactly one prompt is shown before the save is declined.
            Assert.Single(seen)
        Finally
            ' Finally deletes the file even when an assertion fails, so the broken library does
            ' not reach later runs.
            File.Delete(presetPath)
        End Try
    End Sub

    ' A rich text block from the editor, placed where the page reports the click.
    <Fact>
    Public Sub TextBlockFromEditorIsPlacedAndRendered()
        Dim item As OMRTextLayoutItem
        Using form As New FormOMRTextBlockEditor(Nothing)
            ' The editor is reached by field name and filled before confirming, so CreatedItem
            ' holds this text.
            DirectCast(GetField(form, "Editor"), RichTextBox).Text = "Name of the student"
            Click(form, "ConfirmTextBlock")
            item = form.CreatedItem
        End Using
        ' Placement mode is entered first; the page's place message then supplies the position
        ' (40, 60).
        _designer.BeginPersistentTextBlockPlacement(item)
        Post("{""type"":""omrRichTextBlockPlace"",""x"":40,""y"":60}")

        Dim placed As OMRTextLayoutItem = Layout.Texts.Single()
        Assert.True(placed.IsTextBlock)
        Assert.Contains("Name of the student", PageHtml())
    End Sub

    ' A QR code placed by the page, then switched to Code 128; both render as SVG paths.
    <Fact>
    Public Sub MachineCodeRendersQrAndCode128AsSvgPaths()
        ' A machine code created from the page starts as QRCode, as the next assertion requires.
        Post("{""type"":""runtimeDesignerMachineCode"",""eventName"":""create"",""x"":50,""y"":50}")
        Dim code As OMRMachineCodeLayoutItem = Layout.MachineCodes.Single()
        Assert.Equal(OMRMachineCodeType.QRCode, code.CodeType)
        ' The pattern is the element with the code type, then an optional background rect, then a
        ' path whose data begins with an "M" move command.
        Assert.Matches("data-code-type=""QRCode""[^>]*>\s*(<rect[^>]*>\s*)?<path d=""M", PageHtml())

        code.CodeType = OMRMachineCodeType.Code128
        code.WidthMm = 60
        code.HeightMm = 15
        code.DataSource = OMRMachineCodeDataSource.FixedText
        code.FixedText = "EXAM-2026"
        ' The item's properties were changed directly, so the surface is told before rendering
        ' again.
        _designer.PageSurface.NotifyLayoutChanged()
        Assert.Matches("data-code-type=""Code128""[^>]*>\s*(<rect[^>]*>\s*)?<path d=""M", PageHtml())
    End Sub

    <Fact>
    Public Sub Code128RejectsNonAsciiTextButQrTakesIt()
        Dim code As New OMRMachineCodeLayoutItem() With {.CodeType = OMRMachineCodeType.Code128}
        ' Code128 throws ArgumentException for non-ASCII text, while QR encodes the same text into
        ' non-empty path data.
        Assert.Throws(Of ArgumentException)(Function() OMRMachineCodeSvgEncoder.Encode(code, "طالب"))
        code.CodeType = OMRMachineCodeType.QRCode
        Assert.NotEmpty(OMRMachineCodeSvgEncoder.Encode(code, "طالب").PathData)
    End Sub

    ' The layout's JSON keeps every kind of object the designer places.
    <Fact>
    Public Sub LayoutJsonRoundTripKeepsEveryKindOfObject()
        ' Texts, shapes and the first line come from page messages; lines and shapes use draw-end
        ' with their coordinates, the others create.
        Post("{""type"":""runtimeDesignerText"",""eventName"":""create"",""objectId"":""t1"",""left"":20,""top"":20,""width"":50}")
        Post("{""type"":""runtimeDesignerLine"",""eventName"":""draw-end"",""objectId"":""l1"",""x1"":10,""y1"":100,""x2"":80,""y2"":100}")
        Post("{""type"":""runtimeDesignerShape"",""eventName"":""draw-end"",""objectId"":""s1"",""left"":100,""top"":20,""width"":30,""height"":20}")
        Post("{""type"":""runtimeDesignerBubbleGrid"",""eventName"":""create"",""x"":60,""y"":200}")
        Post("{""type"":""runtimeDesignerRegistrationMark"",""eventName"":""create"",""x"":10,""y"":10}")
        Post("{""type"":""runtimeDesignerMachineCode"",""eventName"":""create"",""x"":170,""y"":40}")
        PlaceTableFromDesigner()
        ' Frames and images are added straight to the layout, so NotifyLayoutChanged follows them.
        Layout.Frames.Add(New OMRFrameLayoutItem() With {.Id = "f1", .LeftMm = 5, .TopMm = 5, .WidthMm = 200, .HeightMm = 287})
        Layout.Images.Add(New OMRImageLayoutItem() With {.Id = "i1", .LeftMm = 150, .TopMm = 250, .WidthMm = 20, .HeightMm = 20, .ImageDataBase64 = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAAC0lEQVR4nGNgAAIAAAUAAXpeqz8AAAAASUVORK5CYII="})
        _designer.PageSurface.NotifyLayoutChanged()

        Dim json As String = _designer.PageSurface.ExportLayoutToJson()
        ' A separate surface proves the JSON alone carries every object.
        Dim reloaded As New OMRPageSurface()
        reloaded.LoadLayoutFromJson(json)
        Dim copy As OMRTemplateLayoutDefinition = reloaded.CurrentLayout
        Assert.Equal(1, copy.Texts.Count)
        Assert.Equal(1, copy.Lines.Count)
        Assert.Equal(1, copy.Shapes.Count)
        Assert.Equal(1, copy.BubbleGrids.Count)
        Assert.Equal(1, copy.RegistrationMarks.Count)
        Assert.Equal(1, copy.MachineCodes.Count)
        Assert.Equal(1, copy.Tables.Count)
        Assert.Equal(1, copy.Frames.Count)
        Assert.Equal(1, copy.Images.Count)
        ' Exporting the reloaded layout must give identical JSON, so load and export lose and
        ' reorder nothing.
        Assert.Equal(json, reloaded.ExportLayoutToJson())
    End Sub

    ' On the answer sheet: undo removes a placed object, redo brings it back.
    <Fact>
    Public Sub UndoAndRedoRestoreAPlacedObject()
        Post("{""type"":""runtimeDesignerRegistrationMark"",""eventName"":""create"",""x"":10,""y"":10}")
        Dim markId As String = Layout.RegistrationMarks.Single().Id

        ' Undo returns True when it reversed a step; here it removes the mark placed by the page
        ' message.
        Assert.True(_designer.Undo())
        Assert.Empty(Layout.RegistrationMarks)
        Assert.True(_designer.CanRedo)
        Assert.True(_designer.Redo())
        Assert.Equal(markId, Layout.RegistrationMarks.Single().Id)
        ' Redo returns False once there is nothing left to redo.
        Assert.False(_designer.Redo())
    End Sub

    ' A double page border draws two lines; undo takes it away again.
    <Fact>
    Public Sub AnswerSheetPageBorderDrawsItsLinesAndUndoes()
        Dim settings As QuestionPaperPageBorderSettings = _designer.GetAnswerSheetPageBorderSettings()
        settings.Style = QuestionPaperPageBorderStyle.DoubleLine
        _designer.ApplyAnswerSheetPageBorderSettings(settings)
        ' The DoubleLine style renders two elements carrying the border attribute.
        Assert.Equal(2, CountOf(PageHtml(), "data-answer-sheet-page-border=""true"""))

        Assert.True(_designer.Undo())
        ' The border change is a single undo step, and it restores the starting style, None.
        Assert.Equal(QuestionPaperPageBorderStyle.None, Layout.Page.PageBorderStyle)
        Assert.Equal(0, CountOf(PageHtml(), "data-answer-sheet-page-border=""true"""))
    End Sub

    <Fact>
    Public Sub LayoutJsonWithNullCollectionsLoadsAsEmptyLists()
        Dim surface As New OMRPageSurface()
        ' The collections arrive as null in the JSON, but the loaded layout holds non-null lists
        ' and still renders an svg.
        surface.LoadLayoutFromJson("{""SchemaVersion"":24,""Lines"":null,""Texts"":null,""Tables"":null,""BubbleGrids"":null}")
        Assert.NotNull(surface.CurrentLayout.Lines)
        Assert.NotNull(surface.CurrentLayout.Texts)
        Assert.NotNull(surface.CurrentLayout.Tables)
        Assert.NotNull(surface.CurrentLayout.BubbleGrids)
        Assert.Contains("<svg", surface.BuildHtmlDocument())
    End Sub

    ' The page's edit-request on a table, like the layers list, asks the host to open the table designer.
    <Fact>
    Public Sub TableEditRequestFromThePageAsksForTheTableDesignerUnlessLocked()
        Dim table As OMRTableLayoutItem = PlaceTableFromDesigner()
        Dim requested As New List(Of String)()
        ' The handler records each requested id, so the list shows how many requests the page
        ' message caused.
        AddHandler _designer.RuntimeDesignerTableEditRequested, Sub(sender, e) requested.Add(e.ObjectId)
        Dim message As String = "{""type"":""runtimeDesignerTable"",""eventName"":""edit-request"",""objectId"":""" & table.Id & """}"

        Post(message)
        Assert.Equal(New String() {table.Id}, requested.ToArray())

        ' A locked table ignores the same message, so the list still holds one id.
        table.IsLocked = True
        Post(message)
        Assert.Single(requested)
    End Sub

    ' Editing a preset: the layers list asks for the grid's preset, the preset designer changes it, the grid follows.
    <Fact>
    Public Sub BubbleGridEditedThroughThePresetDesignerChangesTheGrid()
        Post("{""type"":""runtimeDesignerBubbleGrid"",""eventName"":""create"",""x"":60,""y"":200}")
        Dim grid As OMRBubbleGridLayoutItem = Layout.BubbleGrids.Single()
        Dim snapshot As OMRBubbleGridPreset = Nothing
        ' The edit request carries a preset snapshot built from the grid, which seeds the preset
        ' designer.
        AddHandler _designer.RuntimeDesignerBubbleGridEditRequested, Sub(sender, e) snapshot = e.PresetSnapshot
        _designer.RequestBubbleGridDesignerEditFromLayers(grid.Id)
        Assert.Equal(grid.ColumnCount, snapshot.ColumnCount)

        Dim edited As OMRBubbleGridPreset
        Using form As New FormBubbleGridPresetDesigner(snapshot)
            ' One column is added in the preset designer before requesting the draw.
            DirectCast(GetField(form, "NumericColumns"), NumericUpDown).Value = grid.ColumnCount + 1
            Click(form, "DrawOnPage_Click")
            edited = form.RequestedPreset
        End Using
        ' The column count is read before applying, in case the apply changes the same object.
        Dim columnsBefore As Integer = grid.ColumnCount
        Assert.True(_designer.ApplyBubbleGridDesignerEdits(grid.Id, edited))
        ' The grid is read again from the layout rather than through the old reference.
        Dim after As OMRBubbleGridLayoutItem = Layout.BubbleGrids.Single()
        Assert.Equal(columnsBefore + 1, after.ColumnCount)
        Assert.Equal(after.RowCount * after.ColumnCount, CountOf(PageHtml(), "data-runtime-object=""bubble"" "))
    End Sub

    ' A duplicate the page edge would cut off is refused, and the layout can still be saved.
    <Fact>
    Public Sub DuplicateOfAMarkAtThePageEdgeLeavesTheLayoutSavable()
        ' At x = 208 the mark sits at the page's right edge, where a shifted duplicate would be
        ' cut off, so the duplicate returns False.
        Post("{""type"":""runtimeDesignerRegistrationMark"",""eventName"":""create"",""x"":208,""y"":20}")
        Assert.False(_designer.DuplicateSelectedRuntimeDesignerObject())
        Assert.Single(Layout.RegistrationMarks)
        ' Export must not throw after the refused duplicate.
        _designer.PageSurface.ExportLayoutToJson()
    End Sub

    ' A new size in the text block editor leaves the text a font that can still be drawn.
    <Fact>
    Public Sub TextBlockEditorSizeChangeLeavesALiveFont()
        Using form As New FormOMRTextBlockEditor(Nothing)
            Dim editor = DirectCast(GetField(form, "Editor"), RichTextBox)
            editor.Text = "Class"
            DirectCast(GetField(form, "FontSizeValue"), NumericUpDown).Value = 20
            ' SelectionFont returns Nothing when the selection mixes fonts, so a 20 pt result
            ' across SelectAll shows the whole text took the new size.
            editor.SelectAll()
            Assert.Equal(20.0F, editor.SelectionFont.SizeInPoints)
            ' GetHeight fails on a disposed Font, so a positive height shows the text kept a
            ' usable font.
            Assert.True(editor.SelectionFont.GetHeight() > 0)
        End Using
    End Sub

    ' The page grid switched on is drawn with an opacity that shows it.
    <Fact>
    Public Sub PageGridSwitchedOnIsVisible()
        _designer.ToggleViewportPageGrid()
        Assert.True(_designer.ViewportPageGridVisible)
        ' InRange is inclusive, so 5 and 90 both pass.
        Assert.InRange(_designer.ViewportPageGridOpacityPercent, 5, 90)
    End Sub

    ' A fill-in question with options, added to the answer sheet, shows the sheet's running number.
    <Fact>
    Public Sub FillInQuestionWithOptionsShowsTheSheetNumber()
        ' Bank number 12 and sheet number 3 differ, so the check can tell which number the HTML
        ' shows.
        Dim question As New QuestionBankRepository.QuestionEditData() With {.BankQuestionNumber = 12, .QuestionTypeCode = "FillBlank", .QuestionText = "The sun rises in the ____."}
        question.Options.Add(New QuestionBankRepository.QuestionOptionData() With {.OptionNumber = 1, .OptionCode = "A", .OptionText = "east"})
        question.Options.Add(New QuestionBankRepository.QuestionOptionData() With {.OptionNumber = 2, .OptionCode = "B", .OptionText = "west"})

        ' The method is Shared and is invoked on the type, with 3 as the sheet's running number.
        Dim html As String = CStr(CallMember(GetType(UserControlOMRPageDesigner), "BuildQuestionBankAnswerSheetHtmlSnapshot", question, 3))

        Assert.Contains(">3.</span>", html)
        Assert.DoesNotContain(">12.</span>", html)
    End Sub

    ' The editor's physical Left/Right choice maps to Start/End by direction, and reopening keeps it.
    <Theory>
    <InlineData(0, 0)>
    <InlineData(0, 2)>
    <InlineData(1, 0)>
    <InlineData(1, 2)>
    Public Sub TextBlockAlignmentSurvivesReopeningTheEditor(directionIndex As Integer, alignIndex As Integer)
        Dim first As OMRTextLayoutItem = EditTextBlock(Nothing, directionIndex, alignIndex)
        ' Direction index 0 is right-to-left, and alignment index 0 is physical Right. Start
        ' results when the two agree, so right-to-left with Right gives Start and left-to-right
        ' with Right gives End.
        Dim isRightToLeft As Boolean = directionIndex = 0
        Dim physicalRight As Boolean = alignIndex = 0
        Assert.Equal(If(isRightToLeft = physicalRight, OMRTextAlignment.Start, OMRTextAlignment.End), first.TextAlignment)

        ' The -1 indices are ignored, because an existing block is loaded into the editor instead.
        Dim reopened As OMRTextLayoutItem = EditTextBlock(first, -1, -1)
        Assert.Equal(first.TextAlignment, reopened.TextAlignment)
    End Sub

    ''' <summary>
    ''' For a new block the text, direction and alignment choosers are set. For an existing block
    ''' LoadExistingBlock fills the controls. Both paths confirm and return the CreatedItem.
    ''' </summary>
    Private Shared Function EditTextBlock(existing As OMRTextLayoutItem, directionIndex As Integer, alignIndex As Integer) As OMRTextLayoutItem
        Using form As New FormOMRTextBlockEditor(existing)
            If existing Is Nothing Then
                DirectCast(GetField(form, "Editor"), RichTextBox).Text = "Class"
                DirectCast(GetField(form, "DirectionChooser"), ComboBox).SelectedIndex = directionIndex
                DirectCast(GetField(form, "AlignChooser"), ComboBox).SelectedIndex = alignIndex
            Else
                CallMember(form, "LoadExistingBlock")
            End If
            Click(form, "ConfirmTextBlock")
            Return form.CreatedItem
        End Using
    End Function
End Class
