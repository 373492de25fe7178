Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.WinForms
Imports ZXing

''' <summary>
''' The left panel without a template, Preferences from the main window, the scaled tables,
''' Preferences mobile-app and About pages, arrange and delete on the answer sheet, the designer's
''' zoom, grid and object snap, and the PDF export's print document.
''' </summary>
Public Class MainWindowJobTests

    ''' <summary>
    ''' Searches every descendant of root. Single throws when the name matches zero or several
    ''' controls, so each name used here must be unique on the form.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(root As Control, name As String) As T
        Return DirectCast(root.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Returns the stored ZIndex of the shape with this id. Single throws when the id is missing
    ''' from the layout.
    ''' </summary>
    Private Shared Function ShapeZ(layout As OMRTemplateLayoutDefinition, id As String) As Integer
        Return layout.Shapes.Single(Function(s) s.Id = id).ZIndex
    End Function

    <Fact>
    Public Sub LeftPanel_WithoutTemplate_KeepsTheManagersUsable_AndBankOnlyModeStillRestricts()
        Using form As New FormOMRDesigner()
            ' These manager buttons must stay enabled both before and after the bank-only
            ' activation check.
            Dim managers As Button() = {form.ButtonQuestionBankManager, form.ButtonAIJsonGenerator, form.ButtonStudentsManager, form.ButtonProgramPreferences}
            Assert.All(managers, Sub(button) Assert.True(button.Enabled))
            ' OrElse makes the assertion fail if either the question paper button or the answer
            ' sheet button is enabled while no template is open.
            Assert.False(form.ButtonQuestionPaper.Enabled OrElse form.ButtonAnswerSheet.Enabled)

            ' Without a lease the activation check restricts the workspace, grading and reports.
            CallMember(form, "BankOnlyAccess_Activated", form, EventArgs.Empty)
            ' The managers keep working under bank-only access; only the workspace panel, reports
            ' and local grading server are turned off.
            Assert.All(managers, Sub(button) Assert.True(button.Enabled))
            Assert.False(form.PanelTop.Enabled OrElse form.ButtonReports.Enabled OrElse form.ButtonOpenLocalGradingServer.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Preferences_OpensFromTheShownMainWindow_AndTheLayersListKeepsThePage()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Using form As New FormOMRDesigner()
            form.Show()
            ' The layers hierarchy is set up some time after Show, so the test pumps messages,
            ' with a limit of 8000, until OMRHIER_Installed is set.
            PumpUntil(Function() CBool(GetField(form, "OMRHIER_Installed")), 8000)
            ' The handler closes Preferences as soon as it opens, so the modal call started by the
            ' click handler returns.
            WhenDialogOpens(Of FormProgramPreferences)(Sub(dialog) dialog.Close())
            CallMember(form, "ButtonProgramPreferences_Click", form.ButtonProgramPreferences, EventArgs.Empty)
            ' Opening and closing Preferences must not empty the layers list, which still holds at
            ' least the page row.
            Assert.NotEmpty(DirectCast(GetField(form, "OMRLIST_ListViewDesignerObjects"), ListView).Items)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub MainWindow_ScalesTheAbsoluteRowsOfItsTablesWithTheForm()
        ' The row is 14 px at design-time AutoScaleDimensions height 41. If the current height
        ' were 82, the expected row height would be 14 × 82 / 41 = 28, compared to 3 decimal
        ' places.
        Using form As New FormOMRDesigner()
            ' Designed at AutoScaleDimensions (17, 41): the 14 px row below the template buttons scales as the form does.
            Assert.Equal(14.0R * form.CurrentAutoScaleDimensions.Height / 41.0R, CDbl(form.TableLayoutPanel9.RowStyles(1).Height), 3)
        End Using
    End Sub

    <Fact>
    Public Sub MobileAppPage_ShowsQrOfTheDownloadLinkAndOpensThatLink()
        ' A stand-in desktop opener on PATH records the address the program hands to the shell.
        Dim binFolder As String = Path.Combine(Path.GetTempPath(), "omr-jc-" & Guid.NewGuid().ToString("N"))
        ' The temporary folder name carries a fresh GUID, so parallel or repeated runs each get
        ' their own opener and record file.
        Directory.CreateDirectory(binFolder)
        Dim opened As String = Path.Combine(binFolder, "opened.txt")
        ' The script writes its first argument with printf %s, which adds no newline, so
        ' opened.txt holds exactly the address and can be compared to the QR text unchanged.
        File.WriteAllText(Path.Combine(binFolder, "xdg-open"), "#!/bin/sh" & vbLf & "printf %s ""$1"" > '" & opened & "'" & vbLf)
        ' WaitForExit makes sure the script is executable before the program can look it up on
        ' PATH.
        Process.Start("chmod", "+x " & Path.Combine(binFolder, "xdg-open")).WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' The folder is put in front of the existing PATH, with the colon used as the separator,
        ' so this xdg-open is found before any system copy.
        Environment.SetEnvironmentVariable("PATH", binFolder & ":" & oldPath)
        ' Try/Finally puts the original PATH back even when an assertion inside fails.
        Try
            Using form As New FormProgramPreferences()
                form.Show()
                ' Button3 switches the tab control to TabPage3, the mobile-app page.
                DirectCast(GetField(form, "Button3"), Button).PerformClick()
                Assert.Same(GetField(form, "TabPage3"), DirectCast(GetField(form, "TabControl1"), TabControl).SelectedTab)
                Dim qrPanel As Panel = Find(Of Panel)(form, "PanelMobileDownloadQR")
                ' The QR panel is drawn into a bitmap of its own size, and ZXing decodes that
                ' image. Decode returns Nothing when it finds no barcode, which the next assertion
                ' rejects.
                Dim shown As New Bitmap(qrPanel.Width, qrPanel.Height)
                qrPanel.DrawToBitmap(shown, qrPanel.ClientRectangle)
                Dim decoded As Result = New BarcodeReader().Decode(shown)
                Assert.NotNull(decoded)

                Dim boxes As New List(Of String)
                ' Opening the link must not raise any message box.
                Using AnswerMessageBoxes(boxes)
                    Find(Of Button)(form, "ButtonOpenMobileDownloadLink").PerformClick()
                    ' The opener runs as a separate process, so the test waits, with a limit of
                    ' 10000, until the record file exists and is non-empty.
                    PumpUntil(Function() File.Exists(opened) AndAlso New FileInfo(opened).Length > 0, 10000)
                End Using
                Assert.Empty(boxes)
                Assert.StartsWith("https://", decoded.Text)
                ' The address handed to the shell must equal the one encoded in the QR code.
                Assert.Equal(decoded.Text, File.ReadAllText(opened))
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub

    <Fact>
    Public Sub AboutPage_ShowsProductVersionAndCopyright()
        Using form As New FormProgramPreferences()
            form.Show()
            ' Button5 switches the tab control to TabPage5, the About page.
            DirectCast(GetField(form, "Button5"), Button).PerformClick()
            Assert.Same(GetField(form, "TabPage5"), DirectCast(GetField(form, "TabControl1"), TabControl).SelectedTab)
            Assert.Equal("OMR Sheet Designer", Find(Of Label)(form, "LabelAboutTitle").Text)
            ' The pattern needs at least one dotted part: "Version 1.2.3" matches, while "Version
            ' 1" and "Version 1.2 beta" do not.
            Assert.Matches(New Regex("^Version \d+(\.\d+)+$"), Find(Of Label)(form, "LabelAboutVersion").Text)
            Assert.Contains("Copyright", Find(Of Label)(form, "LabelAboutCopyrightValue").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ArrangeButtons_ReorderTheSelectedObject_AndDeleteIsRefusedWithoutLease()
        Using form As New FormOMRDesigner()
            Dim designer As UserControlOMRPageDesigner = form.UserControlomrPageDesigner1
            Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
            ' Three overlapping shapes, shape0 to shape2, start 20, 25 and 30 mm from the left
            ' with ZIndex 0, 1 and 2.
            For index As Integer = 0 To 2
                layout.Shapes.Add(New OMRShapeLayoutItem() With {.Id = "shape" & index, .LeftMm = 20 + index * 5, .TopMm = 20, .WidthMm = 30, .HeightMm = 30, .ZIndex = index})
            Next
            designer.PageSurface.LoadLayout(layout)

            ' shape0 starts lowest (0), so Bring to front has to lift it above both 1 and 2.
            designer.SelectRuntimeDesignerObject("shape0")
            CallMember(form, "RuntimeButtonBringToFront_Click", form.ButtonBringToFront, EventArgs.Empty)
            Dim current As OMRTemplateLayoutDefinition = designer.PageSurface.CurrentLayout
            Assert.True(ShapeZ(current, "shape0") > Math.Max(ShapeZ(current, "shape1"), ShapeZ(current, "shape2")))

            ' shape2 starts highest, so Send to back has to put it below both of the others.
            designer.SelectRuntimeDesignerObject("shape2")
            CallMember(form, "RuntimeButtonSendToBack_Click", form.ButtonSendToBack, EventArgs.Empty)
            current = designer.PageSurface.CurrentLayout
            Assert.True(ShapeZ(current, "shape2") < Math.Min(ShapeZ(current, "shape0"), ShapeZ(current, "shape1")))

            ' Without a lease the program runs bank-only: Delete shows the licence notice and keeps the object.
            Dim boxes As New List(Of String)
            ' Message boxes raised by Delete are recorded in boxes instead of blocking the test.
            Using AnswerMessageBoxes(boxes)
                CallMember(form, "RuntimeButtonDelete_Click", form.ButtonDelete, EventArgs.Empty)
            End Using
            ' Exactly one box is expected, reading "License required".
            Assert.Equal({"License required"}, boxes)
            ' All three shapes are still present, so the refused Delete removed nothing.
            Assert.Equal(3, designer.PageSurface.CurrentLayout.Shapes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DesignerZoomGridAndObjectSnap_ReachThePageAndTheLayout()
        ' ShowPageDesigner returns a designer placed in a host form, which the Finally block
        ' closes and disposes.
        Dim designer As UserControlOMRPageDesigner = ShowPageDesigner()
        Dim host As Form = designer.FindForm()
        Try
            ' The line is created with only an id, so its end points keep their defaults until the
            ' snap message moves them.
            Dim line As New OMRLineLayoutItem() With {.Id = "snapLine"}
            Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
            layout.Lines.Add(line)
            designer.PageSurface.LoadLayout(layout)
            ' Zoom starts at 100, so one notch gives a known result.
            designer.ZoomPercent = 100

            ' One wheel notch over the zoom bar: 5 % more, applied to the page view.
            CallMember(designer, "OMRZoomControl_MouseWheel", GetField(designer, "_zoomSlider"), New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
            ' A wheel delta of 120 is one notch: 100 + 5 = 105 %. The WebView2 ZoomFactor follows
            ' as 105 / 100 = 1.05, compared to 3 decimal places.
            Assert.Equal(105, designer.ZoomPercent)
            Assert.Equal(1.05R, DirectCast(GetField(designer, "_webView"), WebView2).ZoomFactor, 3)

            ' Toggling from the default must leave the page grid showing.
            designer.ToggleViewportPageGrid()
            Assert.True(designer.ViewportPageGridVisible)

            ' With snap on, the page's snap result moves the line's end points and can be undone.
            designer.ResetUndoRedoHistory()
            ' History is cleared first, so CanUndo can only become True through the snap step that
            ' follows.
            designer.SetRuntimeObjectSnapEnabled(True)
            ' The message arrives as the page would post it. Its x1, y1, x2, y2 values (10, 15,
            ' 90, 15) become the line's start and end in millimetres, and its snapMode "unified"
            ' becomes the designer's snap mode.
            PostPageMessage(designer, "{""type"":""runtimeObjectSnap"",""eventName"":""success"",""objectId"":""snapLine"",""snapMode"":""unified"",""x1"":10,""y1"":15,""x2"":90,""y2"":15}")
            Dim snapped As OMRLineLayoutItem = designer.PageSurface.CurrentLayout.Lines.Single()
            Assert.Equal({10.0R, 15.0R, 90.0R, 15.0R}, {snapped.StartXmm, snapped.StartYmm, snapped.EndXmm, snapped.EndYmm})
            Assert.Equal(OMRObjectSnapMode.Unified, designer.RuntimeObjectSnapMode)
            ' The applied snap is recorded as an undoable step.
            Assert.True(designer.CanUndo)
        Finally
            ' The host form is closed and then disposed, so the designer and its web view go away
            ' with it.
            host.Close()
            host.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PdfExport_PrintDocumentHoldsOnlyTheSheetSvgOnAnA4Page()
        Using form As New FormOMRDesigner()
            Dim designer As UserControlOMRPageDesigner = form.UserControlomrPageDesigner1
            Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
            layout.Shapes.Add(New OMRShapeLayoutItem() With {.Id = "printedShape", .LeftMm = 10, .TopMm = 10, .WidthMm = 20, .HeightMm = 20})
            designer.PageSurface.LoadLayout(layout)

            ' The print HTML is built straight from the loaded layout, without exporting a file.
            Dim printHtml As String = CStr(CallMember(designer, "BuildPdfExportSvgOnlyHtml"))

            ' An A4 portrait page with no margin, and the SVG forced to 210 × 297 mm with a
            ' viewBox of the same size, makes one SVG unit print as one millimetre.
            Assert.Contains("@page{size:A4 portrait;margin:0;}", printHtml)
            Assert.Contains("svg#omrSvg{display:block!important;width:210mm!important;height:297mm!important;", printHtml)
            Assert.Contains("viewBox=""0 0 210 297""", printHtml)
            ' The shape must appear in the printed SVG under its object id.
            Assert.Contains("data-object-id=""printedShape""", printHtml)
            ' Exactly one svg element must be present, and no box-shadow styling may appear in the
            ' print document.
            Assert.Equal(1, Regex.Matches(printHtml, "<svg ").Count)
            Assert.DoesNotContain("box-shadow", printHtml)
        End Using
    End Sub

End Class
