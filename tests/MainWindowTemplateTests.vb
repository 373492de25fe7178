Imports System.Reflection
Imports System.Text.Json

''' <summary>
''' Main window template and correction-map tasks. New, Save and export sit behind the licence gate,
''' so these tests call the code that runs after the check.
''' </summary>
Public Class MainWindowTemplateTests

    ''' <summary>
    ''' Reads the form's QuestionPaperDesigner field by that exact name. Renaming the field breaks
    ''' every test that calls this. DirectCast throws if the field holds any other type.
    ''' </summary>
    Private Shared Function PaperDesigner(form As FormOMRDesigner) As UserControlQuestionPaperDesigner
        Return DirectCast(GetField(form, "QuestionPaperDesigner"), UserControlQuestionPaperDesigner)
    End Function

    ''' <summary>
    ''' One bubble grid, one registration mark and one pink correction over the grid's first bubbles.
    ''' </summary>
    Private Shared Function LayoutWithBubbleGrid() As OMRTemplateLayoutDefinition
        ' Starts from the blank layout the surface creates, then adds exactly one item to each of
        ' three collections. Later assertions rely on those counts, such as a single grid or one
        ' correct bubble id.
        Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
        layout.BubbleGrids.Add(New OMRBubbleGridLayoutItem() With {.Name = "Answers"})
        layout.RegistrationMarks.Add(New OMRRegistrationMarkLayoutItem())
        ' The bubblehighlight_ id prefix, the 10 mm origin and the 20 mm square make this shape
        ' the correction over the grid's first bubbles. The correction-map test expects exactly
        ' one correct bubble id from it.
        layout.Shapes.Add(New OMRShapeLayoutItem() With {.Id = "bubblehighlight_1", .LeftMm = 10, .TopMm = 10, .WidthMm = 20, .HeightMm = 20})
        Return layout
    End Function

    Private Shared Function TempFile(extension As String) As String
        ' A GUID in "N" format (32 hex digits, no hyphens) makes each name unique in the temp
        ' folder, so repeated runs do not collide.
        Return Path.Combine(Path.GetTempPath(), "omr-h3-" & Guid.NewGuid().ToString("N") & extension)
    End Function

    <Fact>
    Public Sub SavedTemplate_OpensWithSameLayoutAndQuestionPaper()
        Using form As New FormOMRDesigner()
            ' The project is set directly, because New sits behind the licence gate. The title
            ' assertion at the end expects the matching "[Question Paper]" suffix.
            SetField(form, "_currentTemplateProject", New OMRTemplateProject() With {.TemplateName = "Round trip", .DocumentType = OMRTemplateDocumentType.QuestionPaper})
            Dim paper As UserControlQuestionPaperDesigner = PaperDesigner(form)
            Dim surface As OMRPageSurface = form.UserControlomrPageDesigner1.PageSurface
            ' Two pages are loaded, so the round trip must keep the page count and order, not only
            ' the first page.
            paper.LoadDocumentJson("{""Pages"":[{""EditorHtml"":""<p>Question 1</p>""},{""EditorHtml"":""<p>Question 2</p>""}]}")
            surface.LoadLayout(LayoutWithBubbleGrid())
            ' Both exports are taken before writing, so after reopening the comparison is against
            ' exactly what was on screen at save time.
            Dim savedPaper As String = paper.ExportDocumentJson()
            Dim savedLayout As String = surface.ExportLayoutToJson()
            ' The GUID suffix keeps the template name unique, so the gallery search below finds
            ' this run's card.
            Dim templatePath As String = OMRTemplateStorage.BuildTemplateFilePath("Round trip " & Guid.NewGuid().ToString("N"))

            ' Writes the file directly, skipping the licence-gated Save command.
            CallMember(form, "OMRTP_WriteTemplateFile", templatePath)
            ' Both editors are emptied, so equal exports after reopening can only come from the
            ' file just written.
            paper.ResetToNewDocument()
            surface.ClearPage()
            ' The handler is registered before the open command runs, because the gallery is shown
            ' from inside that call.
            WhenDialogOpens(Of FormOpenTemplate)(
                Sub(gallery)
                    ' Cards are matched by the FilePath property of their Tag, read by name,
                    ' because templates from other runs in the same folder can appear too. First
                    ' throws if no card matches.
                    Dim card As Control = gallery.Controls.Find("PanelTemplateCard", True).First(Function(c) String.Equals(CStr(c.Tag.GetType().GetProperty("FilePath").GetValue(c.Tag)), templatePath))
                    CallMember(gallery, "TemplateCard_DoubleClick", card, EventArgs.Empty)
                End Sub)
            CallMember(form, "OMRTP_OpenTemplate_Click", form.ButtonOpenTemplate, EventArgs.Empty)

            ' Exact string equality, so any change in ordering or formatting of the saved JSON
            ' fails here.
            Assert.Equal(savedPaper, paper.ExportDocumentJson())
            Assert.Equal(savedLayout, surface.ExportLayoutToJson())
            ' After opening, the saved baseline equals the loaded content, so the template must
            ' report clean.
            Assert.False(CBool(CallMember(form, "OMRTP_IsCurrentTemplateDirty")))
            Assert.Equal("OMR Sheet Designer - Round trip [Question Paper]", form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAs_WithoutLeaseIsRefusedAndKeepsTheTemplateName()
        Using form As New FormOMRDesigner()
            Dim project As New OMRTemplateProject() With {.TemplateName = "Before"}
            SetField(form, "_currentTemplateProject", project)
            Dim newName As String = "After " & Guid.NewGuid().ToString("N")
            WhenDialogOpens(Of FormSaveAsTemplate)(
                Sub(dialog)
                    dialog.Controls.Find("TextBoxTemplateName", True)(0).Text = newName
                    DirectCast(dialog.Controls.Find("ButtonSaveTemplateName", True)(0), Button).PerformClick()
                End Sub)

            ' A member invoked through reflection has its error wrapped in
            ' TargetInvocationException. The real failure is checked as its InnerException.
            Dim thrown = Assert.Throws(Of TargetInvocationException)(Sub() CallMember(form, "OMRTP_SaveTemplateAs", False))

            Assert.IsType(Of InvalidOperationException)(thrown.InnerException)
            ' The same project instance keeps its old name, and no file exists at the new path.
            ' The refusal therefore comes before any state is committed, even though a name was
            ' already typed and confirmed in the dialog.
            Assert.Equal("Before", project.TemplateName)
            Assert.False(File.Exists(OMRTemplateStorage.BuildTemplateFilePath(newName)))
        End Using
    End Sub

    <Fact>
    Public Sub OpenTemplate_RejectsQuestionPaperWithoutPages_AndKeepsOpenDocument()
        Using form As New FormOMRDesigner()
            Dim current As New OMRTemplateProject() With {.TemplateName = "Current"}
            SetField(form, "_currentTemplateProject", current)
            ' An empty Pages array is the invalid case; the project is passed in memory with a
            ' file name used only as its label.
            Dim broken As New OMRTemplateProject() With {.TemplateName = "Broken", .DocumentType = OMRTemplateDocumentType.QuestionPaper, .QuestionPaperJson = "{""Pages"":[]}"}

            Dim thrown = Assert.Throws(Of TargetInvocationException)(Sub() CallMember(form, "OMRTP_OpenTemplateProject", broken, "broken.omrtemplate"))

            Assert.IsType(Of InvalidDataException)(thrown.InnerException)
            ' Assert.Same checks identity, so the open document must not be replaced by the failed
            ' open, not even with an equal copy.
            Assert.Same(current, GetField(form, "_currentTemplateProject"))
        End Using
    End Sub

    <Fact>
    Public Sub NewTemplate_CommitsBlankLayoutAsUnsavedCleanDocument()
        Using form As New FormOMRDesigner()
            ' A HalfA4 sheet type with no document type set; the title below reads "[Bubble Answer
            ' Sheet]".
            SetField(form, "_currentTemplateProject", New OMRTemplateProject() With {.TemplateName = "Fresh", .SheetType = OMRTemplateSheetType.HalfA4})
            ' A non-blank layout is loaded first, so the empty BubbleGrids assertion proves the
            ' commit replaced it.
            form.UserControlomrPageDesigner1.PageSurface.LoadLayout(LayoutWithBubbleGrid())

            ' These are the steps that follow the licence check, in order: commit the blank JSON
            ' with an empty path (never saved), apply it to the designer, then refresh the title.
            CallMember(form, "OMRTP_CommitNewTemplateDocument", String.Empty, CallMember(form, "OMRTP_CreateBlankTemplateJson", OMRTemplateSheetType.HalfA4))
            CallMember(form, "ApplyActiveTemplateToDesigner")
            CallMember(form, "OMRTP_UpdateWindowTitle")

            Assert.Empty(form.UserControlomrPageDesigner1.PageSurface.CurrentLayout.BubbleGrids)
            Assert.False(CBool(CallMember(form, "OMRTP_IsCurrentTemplateDirty")))
            Assert.Equal("OMR Sheet Designer - Fresh [Bubble Answer Sheet]", form.Text)
            ' Any layout change after the commit marks the document dirty. The dirty state shows
            ' as " *" inside the title's brackets, and the title updates without another explicit
            ' refresh.
            form.UserControlomrPageDesigner1.PageSurface.LoadLayout(LayoutWithBubbleGrid())
            Assert.Equal("OMR Sheet Designer - Fresh [Bubble Answer Sheet *]", form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WorkspaceButtons_SwitchBetweenQuestionPaperAndAnswerSheet()
        Using form As New FormOMRDesigner()
            CallMember(form, "ButtonQuestionPaper_Click", form.ButtonQuestionPaper, EventArgs.Empty)
            Assert.Same(form.TabPageSheetDesigner, form.TabControlWorkspacePages.SelectedTab)
            ' The answer-sheet button's handler is named Button4_Click and is called by that name.
            ' Note that the question-paper button selects TabPageSheetDesigner, while the
            ' answer-sheet button selects TabPageAnswerKey.
            CallMember(form, "Button4_Click", form.ButtonAnswerSheet, EventArgs.Empty)
            Assert.Same(form.TabPageAnswerKey, form.TabControlWorkspacePages.SelectedTab)
        End Using
    End Sub

    <Fact>
    Public Sub EditButtons_DuplicateAndCopyPasteTheSelectedObject()
        Using form As New FormOMRDesigner()
            Dim designer As UserControlOMRPageDesigner = form.UserControlomrPageDesigner1
            designer.PageSurface.LoadLayout(LayoutWithBubbleGrid())
            Dim gridId As String = designer.PageSurface.CurrentLayout.BubbleGrids(0).Id

            designer.SelectRuntimeDesignerObject(gridId)
            CallMember(form, "RuntimeButtonDuplicate_Click", form.ButtonDuplicate, EventArgs.Empty)
            ' Selecting the original grid by id again makes copy act on it, whatever the duplicate
            ' left selected.
            designer.SelectRuntimeDesignerObject(gridId)
            CallMember(form, "RuntimeButtonCopy_Click", form.ButtonCopy, EventArgs.Empty)
            CallMember(form, "RuntimeButtonPaste_Click", form.ButtonPaste, EventArgs.Empty)

            ' One original, one duplicate and one pasted copy give 3.
            Assert.Equal(3, designer.PageSurface.CurrentLayout.BubbleGrids.Count)
        End Using
    End Sub

    <Fact>
    Public Sub UndoAndRedoButtons_StepTheAnswerSheetHistory()
        Using form As New FormOMRDesigner()
            Dim designer As UserControlOMRPageDesigner = form.UserControlomrPageDesigner1
            designer.PageSurface.LoadLayout(LayoutWithBubbleGrid())
            ' History is cleared after loading, so the first undo reverses the duplicate and not
            ' the load.
            designer.ResetUndoRedoHistory()
            ' The answer-key tab is made active so that the form's undo and redo buttons step the
            ' answer-sheet history.
            form.TabControlWorkspacePages.SelectedTab = form.TabPageAnswerKey
            designer.SelectRuntimeDesignerObject(designer.PageSurface.CurrentLayout.BubbleGrids(0).Id)
            CallMember(form, "RuntimeButtonDuplicate_Click", form.ButtonDuplicate, EventArgs.Empty)

            CallMember(form, "RuntimeButtonUndo_Click", form.ButtonUndo, EventArgs.Empty)
            Assert.Single(designer.PageSurface.CurrentLayout.BubbleGrids)
            CallMember(form, "RuntimeButtonRedo_Click", form.ButtonRedo, EventArgs.Empty)
            Assert.Equal(2, designer.PageSurface.CurrentLayout.BubbleGrids.Count)
        End Using
    End Sub

    <Fact>
    Public Async Function Autosave_WritesSnapshotThatRecoveryRestores() As Task
        Using form As New FormOMRDesigner()
            ' The session id tags the snapshot, then selects it below and deletes it at the end.
            Dim session As OMRAutoSaveRecoverySession = OMRAutoSaveRecoveryService.BeginSession()
            Dim surface As OMRPageSurface = form.UserControlomrPageDesigner1.PageSurface
            SetField(form, "_currentTemplateProject", New OMRTemplateProject() With {.TemplateName = "Unsaved"})
            SetField(form, "_isTemplateOpen", True)
            SetField(form, "OMRASR_Session", session)
            ' The baseline is captured before the edit, so the edited layout counts as unsaved and
            ' the recovered state must report dirty.
            CallMember(form, "OMRTP_CaptureSavedBaseline")
            surface.LoadLayout(LayoutWithBubbleGrid())
            Dim editedLayout As String = surface.ExportLayoutToJson()

            ' Reflection returns the Task as Object, so it is cast before awaiting; the snapshot
            ' must be written before it is looked up.
            Await DirectCast(CallMember(form, "OMRASR_SaveRecoverySnapshotAsync", editedLayout, String.Empty), Task)
            ' Filtering by SessionId picks this session's snapshot among any others. Single throws
            ' if none or several match.
            Dim snapshot As OMRAutoSaveRecoverySnapshotInfo = OMRAutoSaveRecoveryService.GetAvailableSnapshots().Single(Function(item) item.Package.SessionId = session.SessionId)
            surface.ClearPage()
            CallMember(form, "OMRASR_ApplyRecoveredSnapshot", snapshot)

            Assert.Equal(editedLayout, surface.ExportLayoutToJson())
            ' Recovered content differs from the saved baseline, so recovery leaves the document
            ' dirty rather than treating it as saved.
            Assert.True(CBool(CallMember(form, "OMRTP_IsCurrentTemplateDirty")))
            ' The snapshot is deleted before the session ends.
            OMRAutoSaveRecoveryService.DeleteSnapshotsForSession(session.SessionId)
            OMRAutoSaveRecoveryService.EndSession(session)
        End Using
    End Function

    <Fact>
    Public Sub CorrectionMap_PdfAndJsonAreWrittenFromLayoutWithBubbleGrid()
        Using form As New FormOMRDesigner()
            Dim surface As OMRPageSurface = form.UserControlomrPageDesigner1.PageSurface
            surface.LoadLayout(LayoutWithBubbleGrid())
            Dim pdfPath As String = TempFile(".pdf")

            ' The exporter takes the layout directly, without the form or the licence-gated export
            ' command.
            OMRCorrectionMapPdfExporter.Save(pdfPath, surface.CurrentLayout)
            ' Only the "%PDF" header at the start of the file is checked.
            Assert.StartsWith("%PDF", File.ReadAllText(pdfPath))

            ' The optional JSON command is installed before anything is published; the refresh
            ' handler below then enables its button.
            CallMember(form, "InstallOptionalJsonExportCommand")
            ' The store's members are Shared, so the published package stays visible to later code
            ' in the same process.
            OMRMultiModelGradingSessionStore.PublishSingle(form.BuildSingleMobileGradingPackageJson())
            CallMember(form, "OptionalJsonExport_RefreshEnabled", form, EventArgs.Empty)
            Assert.True(form.btnSaveCorrectionMapJson.Enabled)
            Using package As JsonDocument = JsonDocument.Parse(OMRMultiModelGradingSessionStore.ActivePackageJson)
                ' One grid comes from the layout, and one correct bubble id comes from the single
                ' bubblehighlight_ correction shape.
                Assert.Equal(1, package.RootElement.GetProperty("bubbleGrids").GetArrayLength())
                Assert.Equal(1, package.RootElement.GetProperty("correctBubbleIds").GetArrayLength())
            End Using
        End Using
    End Sub

End Class
