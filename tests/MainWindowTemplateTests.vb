Imports System.Reflection
Imports System.Text.Json

''' <summary>
''' Main window template and correction-map jobs. New, Save and export sit behind the licence gate,
''' so these tests call the code that runs after the check.
''' </summary>
Public Class MainWindowTemplateTests

    Private Shared Function CallPrivate(target As FormOMRDesigner, name As String, ParamArray args() As Object) As Object
        Return GetType(FormOMRDesigner).GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    Private Shared Sub SetPrivate(target As FormOMRDesigner, name As String, value As Object)
        GetType(FormOMRDesigner).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    Private Shared Function PaperDesigner(form As FormOMRDesigner) As UserControlQuestionPaperDesigner
        Return DirectCast(GetType(FormOMRDesigner).GetField("QuestionPaperDesigner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form), UserControlQuestionPaperDesigner)
    End Function

    ''' <summary>
    ''' One bubble grid, one registration mark and one pink correction over the grid's first bubbles.
    ''' </summary>
    Private Shared Function LayoutWithBubbleGrid() As OMRTemplateLayoutDefinition
        Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
        layout.BubbleGrids.Add(New OMRBubbleGridLayoutItem() With {.Name = "Answers"})
        layout.RegistrationMarks.Add(New OMRRegistrationMarkLayoutItem())
        layout.Shapes.Add(New OMRShapeLayoutItem() With {.Id = "bubblehighlight_1", .LeftMm = 10, .TopMm = 10, .WidthMm = 20, .HeightMm = 20})
        Return layout
    End Function

    Private Shared Function TempFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "omr-h3-" & Guid.NewGuid().ToString("N") & extension)
    End Function

    <Fact>
    Public Sub SavedTemplate_OpensWithSameLayoutAndQuestionPaper()
        Using form As New FormOMRDesigner()
            SetPrivate(form, "_currentTemplateProject", New OMRTemplateProject() With {.TemplateName = "Round trip", .DocumentType = OMRTemplateDocumentType.QuestionPaper})
            Dim paper As UserControlQuestionPaperDesigner = PaperDesigner(form)
            Dim surface As OMRPageSurface = form.UserControlomrPageDesigner1.PageSurface
            paper.LoadDocumentJson("{""Pages"":[{""EditorHtml"":""<p>Question 1</p>""},{""EditorHtml"":""<p>Question 2</p>""}]}")
            surface.LoadLayout(LayoutWithBubbleGrid())
            Dim savedPaper As String = paper.ExportDocumentJson()
            Dim savedLayout As String = surface.ExportLayoutToJson()
            Dim templatePath As String = TempFile(OMRTemplateStorage.TemplateFileExtension)

            CallPrivate(form, "OMRTP_WriteTemplateFile", templatePath)
            paper.ResetToNewDocument()
            surface.ClearPage()
            CallPrivate(form, "OMRTP_OpenTemplateProject", OMRTemplateStorage.LoadTemplate(templatePath), templatePath)

            Assert.Equal(savedPaper, paper.ExportDocumentJson())
            Assert.Equal(savedLayout, surface.ExportLayoutToJson())
            Assert.False(CBool(CallPrivate(form, "OMRTP_IsCurrentTemplateDirty")))
            Assert.Equal("OMR Sheet Designer - Round trip [Question Paper]", form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OpenTemplate_RejectsQuestionPaperWithoutPages_AndKeepsOpenDocument()
        Using form As New FormOMRDesigner()
            Dim current As New OMRTemplateProject() With {.TemplateName = "Current"}
            SetPrivate(form, "_currentTemplateProject", current)
            Dim broken As New OMRTemplateProject() With {.TemplateName = "Broken", .DocumentType = OMRTemplateDocumentType.QuestionPaper, .QuestionPaperJson = "{""Pages"":[]}"}

            Dim thrown = Assert.Throws(Of TargetInvocationException)(Sub() CallPrivate(form, "OMRTP_OpenTemplateProject", broken, "broken.omrtemplate"))

            Assert.IsType(Of InvalidDataException)(thrown.InnerException)
            Assert.Same(current, GetType(FormOMRDesigner).GetField("_currentTemplateProject", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form))
        End Using
    End Sub

    <Fact>
    Public Async Function Autosave_WritesSnapshotThatRecoveryRestores() As Task
        Using form As New FormOMRDesigner()
            Dim session As OMRAutoSaveRecoverySession = OMRAutoSaveRecoveryService.BeginSession()
            Dim surface As OMRPageSurface = form.UserControlomrPageDesigner1.PageSurface
            SetPrivate(form, "_currentTemplateProject", New OMRTemplateProject() With {.TemplateName = "Unsaved"})
            SetPrivate(form, "_isTemplateOpen", True)
            SetPrivate(form, "OMRASR_Session", session)
            CallPrivate(form, "OMRTP_CaptureSavedBaseline")
            surface.LoadLayout(LayoutWithBubbleGrid())
            Dim editedLayout As String = surface.ExportLayoutToJson()

            Await DirectCast(CallPrivate(form, "OMRASR_SaveRecoverySnapshotAsync", editedLayout, String.Empty), Task)
            Dim snapshot As OMRAutoSaveRecoverySnapshotInfo = OMRAutoSaveRecoveryService.GetAvailableSnapshots().Single(Function(item) item.Package.SessionId = session.SessionId)
            surface.ClearPage()
            CallPrivate(form, "OMRASR_ApplyRecoveredSnapshot", snapshot)

            Assert.Equal(editedLayout, surface.ExportLayoutToJson())
            Assert.True(CBool(CallPrivate(form, "OMRTP_IsCurrentTemplateDirty")))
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

            OMRCorrectionMapPdfExporter.Save(pdfPath, surface.CurrentLayout)
            Assert.StartsWith("%PDF", File.ReadAllText(pdfPath))

            CallPrivate(form, "InstallOptionalJsonExportCommand")
            OMRMultiModelGradingSessionStore.PublishSingle(form.BuildSingleMobileGradingPackageJson())
            CallPrivate(form, "OptionalJsonExport_RefreshEnabled", form, EventArgs.Empty)
            Assert.True(form.btnSaveCorrectionMapJson.Enabled)
            Using package As JsonDocument = JsonDocument.Parse(OMRMultiModelGradingSessionStore.ActivePackageJson)
                Assert.Equal(1, package.RootElement.GetProperty("bubbleGrids").GetArrayLength())
                Assert.Equal(1, package.RootElement.GetProperty("correctBubbleIds").GetArrayLength())
            End Using
        End Using
    End Sub

End Class
