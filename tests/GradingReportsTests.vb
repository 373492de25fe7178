Imports System.Diagnostics
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

''' <summary>
''' Students, exam sheet versions, mobile results in the reports and the inbox, the session grades
''' CSV and the grading-session print plan, each through the program's own members.
''' </summary>
Public Class GradingReportsTests

    ''' <summary>
    ''' Runs one statement and returns its first column as Int32; values are bound in order as $p0,
    ''' $p1 and so on, so the placeholders in the SQL must follow that numbering. Used with INSERT …
    ''' RETURNING to get the new key.
    ''' </summary>
    Private Shared Function Scalar(sql As String, ParamArray values As Object()) As Integer
        Using connection = OMRDatabaseManager.OpenConnection(), command = connection.CreateCommand()
            command.CommandText = sql
            For index As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("$p" & index.ToString(), values(index))
            Next
            Return Convert.ToInt32(command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>A phone's result upload for one session, stored behind the licence check.</summary>
    Private Shared Sub StoreResult(sessionId As String, resultUid As String, studentId As String, studentName As String, score As Double)
        ' Every upload has 20 questions; correct is the floor of the score and wrong is the rest,
        ' so 17.5 gives 17 and 3. The three answers are correct, wrong and NeedsReview, in that
        ' order, and the question analysis counts them by that position.
        OMRMobileGradingResultRepository.StoreIncomingResultJson(JsonSerializer.Serialize(New With {
            .resultUid = resultUid, .sessionId = sessionId, .sessionName = "Session " & sessionId, .modelId = "m1", .modelName = "Model A",
            .student = New With {.id = studentId, .name = studentName},
            .summary = New With {.total = 20, .correct = CInt(Math.Floor(score)), .wrong = 20 - CInt(Math.Floor(score)), .blank = 0, .maximumScore = 20.0, .obtainedScore = score},
            .answers = {New With {.status = "correct"}, New With {.status = "wrong"}, New With {.status = "NeedsReview"}}}))
    End Sub

    <Fact>
    Public Sub StudentAddedUpdatedDeactivatedAndListed()
        ' A number unique to this run keeps rows that earlier runs left in the database from
        ' matching the Single lookups.
        Dim number As String = "T-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using form As New FormStudentsManager()
            form.Show()
            form.TextBoxStudentName.Text = "Student " & number
            ' Typed with spaces around it; finding the student by the bare number shows that the
            ' form trims it.
            form.TextBoxStudentNumber.Text = "  " & number & " "
            form.TextBoxGradeName.Text = "Grade 5"
            form.ButtonAddStudent.PerformClick()

            Dim added = StudentRepository.GetActiveStudents().Single(Function(s) s.StudentNumber = number)
            Assert.Equal("Grade 5", added.GradeName)
            ' The class box was left empty, and that is stored as Nothing rather than as an empty
            ' string.
            Assert.Null(added.ClassName)

            Dim row = form.DataGridViewStudents.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = number)
            ' Selecting the row loads it into the edit boxes and disables Add, so the update below
            ' changes this student.
            row.Selected = True
            Assert.Equal("Student " & number, form.TextBoxStudentName.Text)
            Assert.False(form.ButtonAddStudent.Enabled)
            form.TextBoxClassName.Text = "5B"
            form.ButtonUpdateStudent.PerformClick()
            ' The new class is checked in the repository, not only in the grid.
            Assert.Equal("5B", StudentRepository.GetActiveStudents().Single(Function(s) s.StudentID = added.StudentID).ClassName)

            ' The form asks Yes/No before this call.
            StudentRepository.DeactivateStudent(added.StudentID)
            ' The reloaded grid lists active students only, so the deactivated row is gone.
            form.LoadStudents()
            Assert.DoesNotContain(form.DataGridViewStudents.Rows.Cast(Of DataGridViewRow)(), Function(r) CStr(r.Cells(0).Value) = number)
            ' Deactivating the same student a second time throws.
            Assert.Throws(Of InvalidOperationException)(Sub() StudentRepository.DeactivateStudent(added.StudentID))
        End Using
    End Sub

    <Fact>
    Public Sub ExamSheetVersionAddedFromTemplateAndArchived()
        Dim unique As String = Guid.NewGuid().ToString("N")
        Dim subjectId As Integer = SubjectRepository.AddSubject("Subject " & unique, Nothing, Nothing)
        ' Exams and templates are written only with a lease, so the test puts them in directly.
        Dim examId As Integer = Scalar("INSERT INTO Exams (Exam_UID, Subject_ID, Exam_Title, Exam_Type, Maximum_Score) VALUES ($p0, $p1, 'Versioned exam', 'Quiz', 20) RETURNING Exam_ID;", unique, subjectId)
        ' A half page, 210 by 148.5 mm, with layout JSON {"rows":2}; these are the values the
        ' version's snapshot fields are asserted to copy.
        Dim templateId As Integer = Scalar("INSERT INTO AnswerSheetTemplates (Template_UID, Template_Name, Page_Profile, Logical_Width_Mm, Logical_Height_Mm, Layout_Definition_JSON, Template_Status) VALUES ($p0, 'Half sheet', 'A4_Half', 210, 148.5, '{""rows"":2}', 'Ready') RETURNING Template_ID;", unique)

        ' The Add path throws here while the Insert path below succeeds, so every version in this
        ' test is made through Insert.
        Assert.Throws(Of InvalidOperationException)(Function() ExamSheetVersionRepository.AddVersionFromTemplate(examId, templateId, "A", "Draft", True, False))

        ' " Form A " and "ready" come back as "Form A" and "Ready", so the name is trimmed and the
        ' status takes its canonical spelling.
        Dim firstId As Integer = ExamSheetVersionRepository.InsertVersionFromTemplate(examId, templateId, " Form A ", "ready", True, False)
        ' Nothing is accepted as the name; the final argument True is the only other difference,
        ' and this version is asserted to be locked with a lock time.
        Dim secondId As Integer = ExamSheetVersionRepository.InsertVersionFromTemplate(examId, templateId, Nothing, "Draft", True, True)
        Dim versions = ExamSheetVersionRepository.GetAllVersions().Where(Function(v) v.ExamID = examId).OrderBy(Function(v) v.VersionNumber).ToList()
        ' Ids in version order match the insert order, and the numbering starts at 1 for each
        ' exam.
        Assert.Equal({firstId, secondId}, versions.Select(Function(v) v.ExamSheetVersionID).ToArray())
        Assert.Equal({1, 2}, versions.Select(Function(v) v.VersionNumber).ToArray())
        Assert.Equal("Form A", versions(0).VersionName)
        Assert.Equal("Ready", versions(0).VersionStatus)
        Assert.Equal("A4_Half", versions(0).PageProfileSnapshot)
        Assert.Equal(148.5, versions(0).LogicalHeightMmSnapshot)
        Assert.Equal("{""rows"":2}", versions(0).LayoutDefinitionSnapshotJson)
        Assert.Equal("Half sheet", versions(0).SourceTemplateName)
        Assert.Equal("Versioned exam", versions(0).ExamTitle)
        ' Only the newest current version keeps the flag.
        Assert.Equal({False, True}, versions.Select(Function(v) v.IsCurrent).ToArray())
        Assert.True(versions(1).IsLocked)
        Assert.NotNull(versions(1).LockedAt)

        ' A version cannot be inserted already archived.
        Assert.Throws(Of InvalidOperationException)(Function() ExamSheetVersionRepository.InsertVersionFromTemplate(examId, templateId, Nothing, "Archived", True, False))

        ' Archiving sets the status and clears the current flag; archiving the same version again
        ' throws.
        ExamSheetVersionRepository.MarkVersionArchived(secondId)
        Dim archived = ExamSheetVersionRepository.GetAllVersions().Single(Function(v) v.ExamSheetVersionID = secondId)
        Assert.Equal("Archived", archived.VersionStatus)
        Assert.False(archived.IsCurrent)
        Assert.Throws(Of InvalidOperationException)(Sub() ExamSheetVersionRepository.MarkVersionArchived(secondId))
    End Sub

    <Fact>
    Public Sub UploadedResultStoredAndShownInSessionReportAndInbox()
        ' Without a lease the receiver refuses before storing anything.
        Assert.Throws(Of InvalidOperationException)(Function() OMRMobileGradingResultRepository.SaveIncomingResultJson("{}"))

        Dim sessionId As String = Guid.NewGuid().ToString("N")
        ' S1 uploads twice under different UIDs (10, then 15); S2 uploads 8 and then 18 under one
        ' UID.
        StoreResult(sessionId, sessionId & "-1", "S1", "Amal", 10)
        StoreResult(sessionId, sessionId & "-2", "S1", "Amal", 15)
        StoreResult(sessionId, sessionId & "-3", "S2", "Basel", 8)
        ' A resend with the same UID replaces its row.
        StoreResult(sessionId, sessionId & "-3", "S2", "Basel", 18)

        Dim reports As New ReportsRepository()
        ' The session appears as an exam whose Code is the session id and whose title is built
        ' from the session name.
        Dim session = reports.GetExams().Single(Function(e) e.Code = sessionId)
        Assert.Equal("Mobile session: Session " & sessionId, session.Title)
        Assert.True(reports.IsUnifiedMobileSessionReport(session.ExamId))
        ' One score per student: 15 is S1's later upload, and 18 is S2's because the 8 row was
        ' replaced; S1 is listed first.
        Assert.Equal({15.0, 18.0}, reports.GetUnifiedStudentResults(session.ExamId).Select(Function(r) r.ObtainedScore).ToArray())
        Dim summary = reports.GetExamSummary(session.ExamId)
        Assert.Equal(2, summary.ResultCount)
        ' Both kept scores, 15 and 18 of 20, count as passes, which gives 100.
        Assert.Equal(100.0, summary.PassRate)
        Dim questions = reports.GetQuestionAnalysis(session.ExamId)
        ' Each answer position has one response from each of the two kept results; position 0 is
        ' "correct" in both, so CorrectCount is 2.
        Assert.Equal({2L, 2L, 2L}, questions.Select(Function(q) q.ResponseCount).ToArray())
        Assert.Equal(2L, questions(0).CorrectCount)
        ' A review answer shows in the Review column, not among multiple marks.
        Assert.Equal({0L, 0L, 2L}, questions.Select(Function(q) q.ReviewCount).ToArray())

        Using inbox As New FormMobileGradingResults()
            inbox.Show()
            ' The results area docks below the toolbar, so the "Received results" caption shows.
            Assert.Equal(inbox.Controls.Cast(Of Control)().Single(Function(c) c.Dock = DockStyle.Top).Bottom, DirectCast(GetField(inbox, "_contentSplit"), Control).Top)
            ' Each grid row's Tag holds its inbox row object, and the UIDs are read from it.
            Dim grid = DirectCast(GetField(inbox, "_resultsGrid"), DataGridView)
            Dim uids = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.Tag, MobileGradingResultInboxRow).ResultUid).ToList()
            Assert.Contains(sessionId & "-1", uids)
            ' The resent UID appears once, so the resend updated its row instead of adding a
            ' second one.
            Assert.Single(uids.Where(Function(u) u = sessionId & "-3"))
        End Using
    End Sub

    <Fact>
    Public Sub SessionGradesCsvListsLatestGradePerStudent()
        Dim sessionId As String = Guid.NewGuid().ToString("N")
        ' The name contains double quotes, so the CSV's quoting can be checked.
        StoreResult(sessionId, sessionId & "-1", "S1", "Amal ""A""", 10)
        StoreResult(sessionId, sessionId & "-2", "S1", "Amal ""A""", 17.5)
        ' A unique temporary path, typed into the save dialog below and deleted after it is read.
        Dim csvPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")

        Using reportsForm As New FormReports()
            reportsForm.Show()
            ' The chart and grid area docks below the filter bar and the cards, so its top shows.
            Assert.Equal(reportsForm.Controls.Cast(Of Control)().Where(Function(c) c.Dock = DockStyle.Top).Max(Function(c) c.Bottom), DirectCast(GetField(reportsForm, "_reportContentSplit"), Control).Top)
            Dim examCombo = DirectCast(GetField(reportsForm, "_examCombo"), ComboBox)
            examCombo.SelectedItem = examCombo.Items.Cast(Of ReportExamItem)().Single(Function(e) e.Code = sessionId)
            Dim gradesButton = DirectCast(GetField(reportsForm, "_sessionGradesButton"), Button)
            Assert.True(gradesButton.Enabled)

            ' The grades window, its save dialog and the message box are modal: timers inside their
            ' loops export, type the file name and press Enter, confirm, then close the window.
            Dim seen As New List(Of String)
            ' Both timers are started before the click because the click returns only after the
            ' grades window closes, and the ticks run inside its modal loop. Using disposes the
            ' timers and the message box helper once it does.
            Using gradesTimer As New Timer() With {.Interval = 50}, saveTimer As New Timer() With {.Interval = 50}, boxes = AnswerMessageBoxes(seen)
                AddHandler saveTimer.Tick, Sub()
                                               ' The save dialog is matched by its form class name
                                               ' and only while visible; ticks before it appears
                                               ' just return.
                                               Dim saveDialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "DialogForm" AndAlso f.Visible)
                                               If saveDialog Is Nothing Then Return
                                               ' The editable drop-down combo is the file name box,
                                               ' so the path is set there before the accept button
                                               ' is pressed.
                                               saveDialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = csvPath
                                               saveDialog.AcceptButton.PerformClick()
                                           End Sub
                AddHandler gradesTimer.Tick, Sub()
                                                 ' Matched by the start of its title; the Visible
                                                 ' check skips ticks that come before it shows.
                                                 Dim gradesForm = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text.StartsWith("Session student grades", StringComparison.Ordinal))
                                                 If gradesForm Is Nothing OrElse Not gradesForm.Visible Then Return
                                                 ' Stopped first, because the click below runs the
                                                 ' save dialog's modal loop inside this handler, and
                                                 ' another tick there would press export again.
                                                 gradesTimer.Stop()
                                                 ' Single requires the grades window to hold exactly
                                                 ' one button, and that button starts the export.
                                                 gradesForm.Controls.OfType(Of Button)().Single().PerformClick()
                                                 gradesForm.Close()
                                             End Sub
                saveTimer.Start()
                gradesTimer.Start()
                gradesButton.PerformClick()
            End Using
            ' Exactly one message box was answered during the export, and it bore this caption.
            Assert.Equal({"OMR Sheet Designer"}, seen)

            Dim csv As String = File.ReadAllText(csvPath)
            File.Delete(csvPath)
            ' The byte-order mark is stripped, then the text is split on Environment.NewLine;
            ' StringSplitOptions.None keeps an empty last element, so a trailing newline would
            ' make the count 3.
            Dim lines = csv.TrimStart(ChrW(&HFEFF)).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
            Assert.StartsWith(ChrW(&HFEFF), csv)
            Assert.Equal("""Student name"",""Student ID"",""Model"",""Score"",""Percent"",""Correct"",""Incorrect"",""Blank"",""Received""", lines(0))
            ' A header and one row: S1's two uploads yield only the later 17.5.
            Assert.Equal(2, lines.Length)
            ' Embedded quotes are doubled. The percent is 17 correct of 20, which is 85%, not 17.5
            ' of 20. The received time varies, so only the prefix is compared.
            Assert.StartsWith("""Amal """"A"""""",""S1"",""Model A"",""17.5 / 20"",""85%"",""17"",""3"",""0"",", lines(1))
        End Using
    End Sub

    <Fact>
    Public Sub GradingSessionPrintPlanRefusesChangedTemplateFile()
        ' Four corner marks at 10 and 190 across, 10 and 280 down, a student-name machine code and
        ' a tag picture make the layout the package is built from.
        Dim layout As New OMRTemplateLayoutDefinition()
        For Each corner In {New PointF(10, 10), New PointF(190, 10), New PointF(10, 280), New PointF(190, 280)}
            layout.RegistrationMarks.Add(New OMRRegistrationMarkLayoutItem() With {.LeftMm = corner.X, .TopMm = corner.Y})
        Next
        layout.MachineCodes.Add(New OMRMachineCodeLayoutItem() With {.DataSource = OMRMachineCodeDataSource.StudentName})
        layout.Images.Add(New OMRImageLayoutItem() With {.IsTagPicture = True, .ImageDataBase64 = "iVBORw0KGgo="})
        Dim templatePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".omrtemplate")
        ' The package and the fingerprint below come from reading this same file back.
        File.WriteAllText(templatePath, JsonSerializer.Serialize(layout))
        ' The package is built from the file as the session store reads it.
        Dim packageJson As String = OMRGradingPackageJsonExporter.BuildJson(JsonSerializer.Deserialize(Of OMRTemplateLayoutDefinition)(File.ReadAllText(templatePath)))

        ' The roster record says "Amal" while the session's copy says "amal "; the plan still
        ' resolves ID 7 to Model A.
        Dim student As New StudentRecord() With {.StudentID = 7, .StudentName = "Amal", .StudentNumber = "S1", .StudentUID = "u7"}
        Dim session As New OMRMultiModelSessionData()
        session.Maps.Add(New OMRMultiModelMapData() With {
            .MapId = "m1", .MapName = "Model A", .SourceTemplatePath = templatePath,
            .GradingPackageJson = packageJson, .Fingerprint = OMRMultiModelGradingSessionStore.Fingerprint(packageJson),
            .Students = New List(Of OMRMultiModelStudentData) From {New OMRMultiModelStudentData() With {.StudentID = 7, .StudentName = "amal ", .StudentNumber = "S1"}}})

        ' Built from the session map, which ties model m1 to the template path and the stored
        ' fingerprint.
        Dim plan = OMRGradingSessionPrintPlan.Create(session, {student})
        Assert.Equal("Model A", plan.ModelNameForStudent(7))
        ' Passes while the file is unchanged since the plan was made.
        plan.VerifySourceFilesUnchanged()

        ' A trailing space leaves the parsed layout the same but changes the file, and the check
        ' then throws, so it compares the file itself rather than the layout.
        File.AppendAllText(templatePath, " ")
        Assert.Throws(Of InvalidDataException)(Sub() plan.VerifySourceFilesUnchanged())

        ' A template whose grading package changed after it joined the session is refused.
        layout.RegistrationMarks(3).TopMm = 150.0
        File.WriteAllText(templatePath, JsonSerializer.Serialize(layout))
        Dim refusal = Assert.Throws(Of InvalidDataException)(Function() OMRGradingSessionPrintPlan.Create(session, {student}))
        Assert.Contains("changed after being added", refusal.Message)
        File.Delete(templatePath)
    End Sub
End Class

''' <summary>
''' The local grading server over real sockets. It binds only to a private address of a real
''' interface, so it runs only inside the network namespaces that tests/grading-netns.sh makes; the
''' phone side is curl in the other namespace, named by OMR_PHONE_NETNS.
''' </summary>
Public Class GradingServerTests

    ''' <summary>
    ''' When this is unset or empty, the server test returns at once.
    ''' </summary>
    Private Shared ReadOnly PhoneNamespace As String = Environment.GetEnvironmentVariable("OMR_PHONE_NETNS")

    ''' <summary>
    ''' Runs curl inside the phone namespace through "ip netns exec" with a 10-second limit. -w
    ''' appends a newline and the HTTP code, so the code is parsed from after the last LF and the
    ''' body is everything before it.
    ''' </summary>
    Private Shared Function Curl(method As String, url As String, Optional body As String = Nothing, Optional token As String = Nothing, Optional source As String = Nothing, Optional origin As String = Nothing) As Tuple(Of Integer, String)
        Dim arguments As String = "netns exec " & PhoneNamespace & " curl -s -m 10 -X " & method & " -w ""\n%{http_code}"""
        If token IsNot Nothing Then arguments &= " -H ""Authorization: Bearer " & token & """"
        ' --interface makes curl send from the given local address.
        If source IsNot Nothing Then arguments &= " --interface " & source
        If origin IsNot Nothing Then arguments &= " -H ""Origin: " & origin & """"
        If body IsNot Nothing Then
            ' The body is sent from a temporary file with --data-binary @path, so its JSON quotes
            ' never go on the command line.
            Dim bodyPath As String = Path.GetTempFileName()
            File.WriteAllText(bodyPath, body)
            arguments &= " -H ""Content-Type: application/json"" --data-binary @" & bodyPath
        End If
        Dim startInfo As New ProcessStartInfo("ip", arguments & " " & url) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using curlProcess As Process = Process.Start(startInfo)
            Dim output As String = curlProcess.StandardOutput.ReadToEnd()
            curlProcess.WaitForExit()
            ' With no LF, cut is −1: the whole output is parsed as the code, and Math.Max(0, −1) =
            ' 0 makes the body empty.
            Dim cut As Integer = output.LastIndexOf(vbLf, StringComparison.Ordinal)
            Return Tuple.Create(Integer.Parse(output.Substring(cut + 1).Trim()), output.Substring(0, Math.Max(0, cut)))
        End Using
    End Function

    <Fact>
    Public Sub ServerPairsDeviceAnswersStatusAndPingAndRefusesWrongPin()
        If String.IsNullOrEmpty(PhoneNamespace) Then Return

        Using server As New LocalGradingServerService()
            ' Blocks until the server has started on its default port.
            server.StartAsync(LocalGradingServerService.DefaultPort).Wait()
            ' The server's side of the namespace pair; the phone's side, .2, is asserted after
            ' pairing.
            Assert.Equal("192.168.77.1", server.LocalAddress)
            Dim baseUrl As String = server.ServerAddress

            Dim status = Curl("GET", baseUrl & "/api/status")
            Assert.Equal(200, status.Item1)
            Assert.Contains("""pairingRequired"":true", status.Item2)
            ' The phone's second address lies outside the server's subnet.
            Assert.Equal(403, Curl("GET", baseUrl & "/api/status", source:="192.168.78.2").Item1)

            ' Picks a six-digit PIN that differs from the current one, whatever that is.
            Dim wrongPin As String = If(server.CurrentPin = "000000", "111111", "000000")
            Assert.Equal(401, Curl("POST", baseUrl & "/api/pair", "{""pin"":""" & wrongPin & """,""deviceName"":""Phone"",""deviceId"":""p1""}").Item1)
            Assert.False(server.HasAuthenticatedDevice)

            Dim pair = Curl("POST", baseUrl & "/api/pair", "{""pin"":""" & server.CurrentPin & """,""deviceName"":""Phone"",""deviceId"":""p1""}")
            Assert.Equal(200, pair.Item1)
            ' The token from the successful pairing is sent as a Bearer header on later calls.
            Dim token As String = JsonDocument.Parse(pair.Item2).RootElement.GetProperty("sessionToken").GetString()
            Assert.Equal("Phone", server.ConnectedDeviceName)
            Assert.Equal("192.168.77.2", server.ConnectedDeviceAddress)

            ' A ping without the token gets 401, while with it the body contains "pong".
            Assert.Equal(401, Curl("GET", baseUrl & "/api/ping").Item1)
            Dim ping = Curl("GET", baseUrl & "/api/ping", token:=token)
            Assert.Equal(200, ping.Item1)
            Assert.Contains("pong", ping.Item2)

            ' Without a lease the package and result endpoints refuse.
            Assert.Equal(403, Curl("GET", baseUrl & "/api/grading-package", token:=token).Item1)
            Assert.Equal(403, Curl("POST", baseUrl & "/api/grading-results", "{}", token).Item1)

            Assert.Equal(200, Curl("POST", baseUrl & "/api/disconnect", "{}", token).Item1)
            ' The server answers first and revokes the token right after.
            Threading.SpinWait.SpinUntil(Function() Not server.HasAuthenticatedDevice, 2000)
            Assert.False(server.HasAuthenticatedDevice)
            ' Once the server has dropped it, the old token gets 401.
            Assert.Equal(401, Curl("GET", baseUrl & "/api/ping", token:=token).Item1)

            ' A web page's request carries an Origin header and gets no token by automatic pairing.
            Assert.Equal(403, Curl("POST", baseUrl & "/api/auto-pair", "{""deviceId"":""p1"",""deviceName"":""Phone""}", origin:="http://example.test").Item1)
            Assert.False(server.HasAuthenticatedDevice)

            ' Without the PIN rule a known device pairs by itself.
            Dim autoPair = Curl("POST", baseUrl & "/api/auto-pair", "{""deviceId"":""p1"",""deviceName"":""Phone""}")
            Assert.Equal(200, autoPair.Item1)
            Assert.True(server.HasAuthenticatedDevice)
        End Using
    End Sub
End Class
