Imports System.Drawing.Imaging

''' <summary>
''' Publishing a single correction map, the multi-model grading session and the answer-sheet
''' templates manager, each opened and driven the way the program opens it.
''' </summary>
Public Class GradingSessionJobTests

    ''' <summary>One bubble grid with a pink correction over its first bubble, optionally tagged.</summary>
    Private Shared Function CorrectionMapLayout(Optional tag As String = Nothing) As OMRTemplateLayoutDefinition
        ' Builds the layout that the first two tests load into the designer. It adds one bubble
        ' grid named Answers and one 20 × 20 mm shape at 10 mm, 10 mm whose id is
        ' bubblehighlight_1. The publish test later searches the published package JSON for that
        ' id.
        Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
        layout.BubbleGrids.Add(New OMRBubbleGridLayoutItem() With {.Name = "Answers"})
        layout.Shapes.Add(New OMRShapeLayoutItem() With {.Id = "bubblehighlight_1", .LeftMm = 10, .TopMm = 10, .WidthMm = 20, .HeightMm = 20})
        ' With no tag the layout has no images. With a tag, an 8 × 8 PNG is encoded as Base64 and
        ' added as a tag picture with letter A, so the grading session dialog can list a tag entry
        ' that starts with that text.
        If tag IsNot Nothing Then
            ' The bitmap and the stream share one Using, so both are disposed once ToArray has
            ' copied the encoded bytes into the Base64 string.
            Using picture As New Bitmap(8, 8), stream As New MemoryStream()
                picture.Save(stream, ImageFormat.Png)
                layout.Images.Add(New OMRImageLayoutItem() With {.IsTagPicture = True, .TagPictureTag = tag, .TagPictureLetter = "A", .ImageDataBase64 = Convert.ToBase64String(stream.ToArray())})
            End Using
        End If
        Return layout
    End Function

    <Fact>
    Public Sub PublishSingleCorrectionMapButton_ReplacesPublishedSessionWithOpenMap()
        ' CreateDirectory does nothing when the folder already exists, so this per-user
        ' application data folder can be ensured on every run without checking first.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Using form As New FormOMRDesigner()
            form.Show()
            form.UserControlomrPageDesigner1.PageSurface.LoadLayout(CorrectionMapLayout())
            ' The package is built from the open map before anything is published, so the same
            ' JSON serves as the multi-model session's only map.
            Dim packageJson As String = form.BuildSingleMobileGradingPackageJson()
            ' Publishes a session with one map and one student under a fresh 32-hex-digit id
            ' (format "N"), so a multi-model session is published before the button is clicked.
            OMRMultiModelGradingSessionStore.Publish(New OMRMultiModelSessionData() With {.SessionId = Guid.NewGuid().ToString("N"), .Maps = New List(Of OMRMultiModelMapData) From {
                New OMRMultiModelMapData() With {.MapId = "m1", .GradingPackageJson = packageJson, .Students = New List(Of OMRMultiModelStudentData) From {New OMRMultiModelStudentData() With {.StudentID = 1, .StudentName = "S"}}}}})

            Dim seen As New List(Of String)()
            ' Every message box raised during the click is answered Yes and recorded in seen; the
            ' click is expected to raise two.
            Using AnswerMessageBoxes(seen, DialogResult.Yes)
                form.ButtonPublishSingleCorrectionMap.PerformClick()
            End Using

            ' The click must replace the published multi-model session with a single package built
            ' from the open map. A freshly built package equal to ActivePackageJson shows that
            ' building twice from an unchanged layout gives the same text.
            Assert.Equal(2, seen.Count)
            Assert.False(OMRMultiModelGradingSessionStore.HasPublishedSession)
            Assert.Contains("bubblehighlight_1", OMRMultiModelGradingSessionStore.PublishedSinglePackageJson)
            Assert.Equal(form.BuildSingleMobileGradingPackageJson(), OMRMultiModelGradingSessionStore.ActivePackageJson)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub MultiModelSession_ImportsTagAssignsStudent_SavesPublishesReopensFavouritesAndDeletes()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        ' One 32-hex-digit suffix makes the student number ("N" plus its first 8 characters),
        ' student name, model name, tag and session name distinct from any earlier run that used
        ' the same stores.
        Dim unique As String = Guid.NewGuid().ToString("N")
        ' The returned id is how the test later finds this student's row in the dialog's checked
        ' list and checks it in the reopened session.
        Dim studentId As Integer = StudentRepository.AddStudent("N" & unique.Substring(0, 8), "Student " & unique, "", "", "", "")
        Dim sessionName As String = "Session " & unique
        ' These three locals are set inside the dialog callback and checked only after the form
        ' has closed.
        Dim sessionId As String = Nothing
        Dim reopened As OMRMultiModelSessionData = Nothing
        Dim publishedJson As String = Nothing
        Dim seen As New List(Of String)()
        ' The form and the message-box scope share one Using, so every box raised while the dialog
        ' runs, including those from closing, is answered Yes and counted in seen.
        Using form As New FormOMRDesigner(), boxes = AnswerMessageBoxes(seen, DialogResult.Yes)
            form.Show()
            ' The form needs a current template project before it can write. The template file
            ' path is built from the same "Model " name, so the dialog can find the saved model
            ' and its tag picture.
            SetField(form, "_currentTemplateProject", New OMRTemplateProject() With {.TemplateName = "Model " & unique})
            form.UserControlomrPageDesigner1.PageSurface.LoadLayout(CorrectionMapLayout("Tag" & unique))
            CallMember(form, "OMRTP_WriteTemplateFile", OMRTemplateStorage.BuildTemplateFilePath("Model " & unique))

            ' The callback runs when a FormOMRMultiModelGradingSession opens. In this test the
            ' ButtonTogglePageInheritance click further down opens it, so the handler has to be
            ' registered first. Any assertion that fails inside the callback ends up in failures.
            Dim failures = WhenDialogOpens(Of FormOMRMultiModelGradingSession)(
                Sub(dialog)
                    ' _session stays Nothing until the dialog has finished loading, so no control
                    ' is touched before that.
                    PumpUntil(Function() GetField(dialog, "_session") IsNot Nothing)
                    Dim tags = DirectCast(GetField(dialog, "_tagCombo"), ComboBox)
                    ' Single fails unless exactly one tag entry starts with this run's tag, which
                    ' ties the selection to the model written above.
                    tags.SelectedItem = tags.Items.Cast(Of Object)().Single(Function(item) item.ToString().StartsWith("Tag" & unique))
                    Dim students = DirectCast(GetField(dialog, "_studentList"), CheckedListBox)
                    ' Each list item's Student field is read by reflection to match StudentID. If
                    ' no row matches, FindIndex returns -1 and SetItemChecked throws, so a missing
                    ' student fails the test here.
                    students.SetItemChecked(students.Items.Cast(Of Object)().ToList().FindIndex(Function(item) CType(GetField(GetField(item, "Student"), "StudentID"), Integer) = studentId), True)
                    DirectCast(GetField(dialog, "_sessionName"), TextBox).Text = sessionName
                    ' The id is captured before saving. The saved-session card name and the reopen
                    ' check both rely on it.
                    sessionId = DirectCast(GetField(dialog, "_session"), OMRMultiModelSessionData).SessionId
                    ' The steps run in order: save stores the session, send publishes it, the
                    ' published JSON is captured at once, and the single-model button then
                    ' withdraws the published session, which the final HasPublishedSession check
                    ' confirms.
                    DirectCast(GetField(dialog, "_saveButton"), Button).PerformClick()
                    DirectCast(GetField(dialog, "_sendButton"), Button).PerformClick()
                    publishedJson = OMRMultiModelGradingSessionStore.PublishedPackageJson
                    DirectCast(GetField(dialog, "_singleModelButton"), Button).PerformClick()

                    ' New must swap in a session with a different id, so the following Open
                    ' visibly brings back the saved one rather than leaving the current one in
                    ' place.
                    DirectCast(GetField(dialog, "_newButton"), Button).PerformClick()
                    Assert.NotEqual(sessionId, DirectCast(GetField(dialog, "_session"), OMRMultiModelSessionData).SessionId)
                    DirectCast(GetField(dialog, "_openButton"), Button).PerformClick()
                    reopened = DirectCast(GetField(dialog, "_session"), OMRMultiModelSessionData)

                    ' Saved-session cards are keyed "SavedSession_" plus the session id, so the
                    ' card is found by name in the host's Controls.
                    Dim card As Control = DirectCast(GetField(dialog, "_savedSessionsHost"), Control).Controls("SavedSession_" & sessionId)
                    card.Controls.OfType(Of Button)().Single(Function(b) b.Text = "☆").PerformClick()
                    Assert.True(OMRMultiModelGradingSessionStore.ReadSavedById(sessionId).IsFavorite)
                    ' The card is looked up again before the delete click, so the click goes to
                    ' whichever card the host holds after the favourite change.
                    card = DirectCast(GetField(dialog, "_savedSessionsHost"), Control).Controls("SavedSession_" & sessionId)
                    card.Controls.OfType(Of Button)().Single(Function(b) b.Text = "×").PerformClick()
                End Sub)
            form.ButtonTogglePageInheritance.PerformClick()
            ' An empty failures collection means every assertion inside the dialog callback
            ' passed.
            Assert.Empty(failures)
            form.Close()
        End Using

        ' Import, save, publish, new and delete show one box each, unpublish two; favourite and open none.
        Assert.Equal(7, seen.Count)
        ' The published package must carry both the student's name and the session id.
        Assert.Contains("Student " & unique, publishedJson)
        Assert.Contains(sessionId, publishedJson)
        Assert.False(OMRMultiModelGradingSessionStore.HasPublishedSession)
        Assert.Equal(sessionId, reopened.SessionId)
        Assert.Equal(sessionName, reopened.SessionName)
        ' The reopened session must hold exactly one map with exactly one student, the one checked
        ' in the dialog.
        Assert.Equal(studentId, reopened.Maps.Single().Students.Single().StudentID)
        ' After the × click the saved session can no longer be read back by its id.
        Assert.Null(OMRMultiModelGradingSessionStore.ReadSavedById(sessionId))
    End Sub

    <Fact>
    Public Sub TemplatesManager_OpenedFromVersions_AddsUpdatesAndDeactivatesJustBehindTheLicenceCheck()
        ' The unique name keeps this run's template apart from templates that earlier runs left in
        ' the repository.
        Dim name As String = "Sheet " & Guid.NewGuid().ToString("N")
        Dim seen As New List(Of String)()
        Dim templateId As Integer
        Using versions As New FormExamSheetVersionsManager(), boxes = AnswerMessageBoxes(seen, DialogResult.Yes)
            versions.Show()
            ' Registered before ButtonTemplates_Click is invoked, because that handler is what
            ' opens the templates manager in this test.
            Dim failures = WhenDialogOpens(Of FormAnswerSheetTemplatesManager)(
                Sub(dialog)
                    Dim grid = DirectCast(GetField(dialog, "DataGridViewTemplates"), DataGridView)
                    DirectCast(GetField(dialog, "TextBoxTemplateName"), TextBox).Text = name
                    ' The A4_Half profile drives the logical height checked below: 297 mm / 2 =
                    ' 148.5 mm.
                    DirectCast(GetField(dialog, "ComboBoxPageProfile"), ComboBox).SelectedItem = "A4_Half"
                    ' Without a lease the Add button is refused and nothing is written.
                    DirectCast(GetField(dialog, "ButtonAdd"), Button).PerformClick()
                    Assert.DoesNotContain(AnswerSheetTemplateRepository.GetActiveTemplates(), Function(t) t.TemplateName = name)

                    ' The refused Add wrote nothing, so the test takes the editor's validated
                    ' values and writes them through the repository itself, field by field, by
                    ' name.
                    Dim values As Object = CallMember(dialog, "ReadAndValidateEditor")
                    ' The lambda captures the variable values, not its current object. After
                    ' values is reassigned with the edited editor state, read returns the new
                    ' fields, which is what the later SaveTemplateChanges call relies on.
                    Dim read = Function(field As String) GetField(values, field)
                    templateId = AnswerSheetTemplateRepository.InsertTemplate(CStr(read("TemplateName")), CStr(read("PageProfile")), CDbl(read("LogicalWidthMm")), CDbl(read("LogicalHeightMm")), CStr(read("LayoutDefinitionJson")), CStr(read("TemplateStatus")), CBool(read("IsLocked")))
                    CallMember(dialog, "LoadActiveTemplates")
                    ' Selecting the inserted row loads it into the editor, which then shows 148.5
                    ' as the height for A4_Half.
                    grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells("ColumnTemplateID").Value) = templateId).Selected = True
                    Assert.Equal("148.5", DirectCast(GetField(dialog, "TextBoxLogicalHeightMm"), TextBox).Text)
                    DirectCast(GetField(dialog, "ComboBoxTemplateStatus"), ComboBox).SelectedItem = "Ready"
                    values = CallMember(dialog, "ReadAndValidateEditor")
                    ' _selectedTemplateID comes from the row selection, so the update and the
                    ' deactivation go to the template inserted above.
                    AnswerSheetTemplateRepository.SaveTemplateChanges(CInt(GetField(dialog, "_selectedTemplateID")), CStr(read("TemplateName")), CStr(read("PageProfile")), CDbl(read("LogicalWidthMm")), CDbl(read("LogicalHeightMm")), CStr(read("LayoutDefinitionJson")), CStr(read("TemplateStatus")), CBool(read("IsLocked")))
                    AnswerSheetTemplateRepository.MarkTemplateInactive(CInt(GetField(dialog, "_selectedTemplateID")))
                    CallMember(dialog, "LoadActiveTemplates")
                    ' Once the template is marked inactive, reloading the active templates drops
                    ' its row from the grid.
                    Assert.DoesNotContain(grid.Rows.Cast(Of DataGridViewRow)(), Function(r) CInt(r.Cells("ColumnTemplateID").Value) = templateId)
                End Sub)
            ' The versions manager's click handler is invoked directly with a Nothing sender,
            ' which opens the templates manager so the callback above runs.
            CallMember(versions, "ButtonTemplates_Click", Nothing, EventArgs.Empty)
            Assert.Empty(failures)
            versions.Close()
        End Using

        ' Exactly one message box appears over the whole run.
        Assert.Single(seen)
        Dim stored = AnswerSheetTemplateRepository.GetTemplateByID(templateId)
        ' The stored row keeps A4_Half and the status Ready that was saved through the second
        ' editor read, and deactivation leaves those values in place.
        Assert.Equal({"A4_Half", "Ready"}, {stored.PageProfile, stored.TemplateStatus})
        Assert.Equal(148.5, stored.LogicalHeightMm)
        Assert.False(stored.IsActive)
    End Sub

End Class
