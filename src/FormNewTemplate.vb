' A modal dialog that asks for a template name and a document type, then builds a new
' OMRTemplateProject from them. The constructor creates every control in code, lays them out at
' fixed pixel positions and routes clicks from each choice panel, its picture and its label to
' shared handlers. The chosen type lives in one private field, and ApplyDocumentTypeSelection
' shows it by recolouring the two panels. Create checks the trimmed name, builds a full-A4
' project, stores it in CreatedTemplate and closes with OK. Cancel closes the dialog without
' setting CreatedTemplate, so callers should read it only after an OK result.
Imports System.Globalization
Imports System.IO

Public Class FormNewTemplate

    ''' <summary>
    ''' Starts as AnswerSheet, and the constructor applies this value, so the answer sheet panel is
    ''' highlighted when the dialog opens.
    ''' </summary>
    Private SelectedDocumentTypeValue As OMRTemplateDocumentType = OMRTemplateDocumentType.AnswerSheet

    ''' <summary>
    ''' Stays Nothing until the Create handler succeeds.
    ''' </summary>
    Public Property CreatedTemplate As OMRTemplateProject
    ''' <summary>
    ''' Reset to empty on every successful Create, because this form never chooses a file location.
    ''' </summary>
    Public Property CreatedTemplateFilePath As String = String.Empty

    Public Sub New()
        Text = "New Template"
        Name = "FormNewTemplate"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' The 520x340 client area fits the buttons, which sit at y 296 with a height of 32 and so
        ' end at 328.
        ClientSize = New Size(520, 340)
        BackColor = Color.FromArgb(245, 250, 255)
        Font = New Font("Segoe UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)

        LabelTitle = CreateLabel("LabelTitle", "Create New OMR Template", New Point(20, 16), New Size(480, 28), 12.0!, FontStyle.Bold)
        LabelTemplateName = CreateLabel("LabelTemplateName", "Template Name", New Point(24, 58), New Size(160, 22), 9.0!, FontStyle.Bold)
        ' Prefilled with a timestamped name that the user may overwrite.
        TextBoxTemplateName = New TextBox() With {
            .Name = "TextBoxTemplateName",
            .Location = New Point(24, 82),
            .Size = New Size(472, 27),
            .Text = BuildDefaultTemplateName()
        }
        LabelCreatedAt = CreateLabel("LabelCreatedAt", "Created At", New Point(24, 116), New Size(160, 22), 9.0!, FontStyle.Bold)
        ' Read-only and shows the time the dialog was built. The project's CreatedAtLocal is read
        ' again when Create is pressed, so the two can differ.
        TextBoxCreatedAt = New TextBox() With {
            .Name = "TextBoxCreatedAt",
            .Location = New Point(24, 140),
            .Size = New Size(472, 27),
            .Text = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
            .ReadOnly = True,
            .BackColor = Color.White
        }
        LabelChooseSheetType = CreateLabel("LabelChooseSheetType", "Choose Document Type", New Point(24, 176), New Size(260, 22), 9.0!, FontStyle.Bold)

        ' The two panels sit side by side. The first spans x 24 to 244, and the second spans 276
        ' to 496, which matches the right edge of the text boxes (24 + 472).
        PanelQuestionPaperType = CreateSheetTypePanel("PanelQuestionPaperType", New Point(24, 206), New Size(220, 78))
        ' isHalfSheet is False for both icons, so a missing or unreadable file falls back to the
        ' tall full-page drawing.
        PictureBoxQuestionPaperType = CreateSheetTypePictureBox("PictureBoxQuestionPaperType", LoadTemplateImage("file.png", isHalfSheet:=False))
        LabelQuestionPaperType = CreateSheetTypeLabel("LabelQuestionPaperType", "Question Paper" & Environment.NewLine & "Text page · A4")

        PanelAnswerSheetType = CreateSheetTypePanel("PanelAnswerSheetType", New Point(276, 206), New Size(220, 78))
        PictureBoxAnswerSheetType = CreateSheetTypePictureBox("PictureBoxAnswerSheetType", LoadTemplateImage("layer_bubbles.png", isHalfSheet:=False))
        LabelAnswerSheetType = CreateSheetTypeLabel("LabelAnswerSheetType", "Bubble Answer Sheet" & Environment.NewLine & "OMR bubbles")

        ButtonSaveTemplate = New Button() With {
            .Name = "ButtonSaveTemplate",
            .Text = "Create",
            .Size = New Size(92, 32),
            .Location = New Point(306, 296),
            .FlatStyle = FlatStyle.Flat
        }
        ' Because DialogResult is Cancel, clicking this button closes the modal dialog without
        ' running the save handler.
        ButtonCancelTemplate = New Button() With {
            .Name = "ButtonCancelTemplate",
            .Text = "Cancel",
            .Size = New Size(92, 32),
            .Location = New Point(404, 296),
            .FlatStyle = FlatStyle.Flat,
            .DialogResult = DialogResult.Cancel
        }

        ' The picture and label cover most of each panel, so most clicks land on them rather than
        ' on the panel itself.
        PanelQuestionPaperType.Controls.Add(PictureBoxQuestionPaperType)
        PanelQuestionPaperType.Controls.Add(LabelQuestionPaperType)
        PanelAnswerSheetType.Controls.Add(PictureBoxAnswerSheetType)
        PanelAnswerSheetType.Controls.Add(LabelAnswerSheetType)

        Controls.AddRange(New Control() {
            LabelTitle,
            LabelTemplateName,
            TextBoxTemplateName,
            LabelCreatedAt,
            TextBoxCreatedAt,
            LabelChooseSheetType,
            PanelQuestionPaperType,
            PanelAnswerSheetType,
            ButtonSaveTemplate,
            ButtonCancelTemplate
        })

        ' For that reason the same handler is attached to the panel and both of its children.
        ' Otherwise clicking the icon or the text would not change the selection.
        AddHandler PanelQuestionPaperType.Click, AddressOf QuestionPaperType_Click
        AddHandler PictureBoxQuestionPaperType.Click, AddressOf QuestionPaperType_Click
        AddHandler LabelQuestionPaperType.Click, AddressOf QuestionPaperType_Click
        AddHandler PanelAnswerSheetType.Click, AddressOf AnswerSheetType_Click
        AddHandler PictureBoxAnswerSheetType.Click, AddressOf AnswerSheetType_Click
        AddHandler LabelAnswerSheetType.Click, AddressOf AnswerSheetType_Click
        ' A double-click selects that type and then presses Create in one step.
        AddHandler PanelQuestionPaperType.DoubleClick, AddressOf QuestionPaperType_DoubleClick
        AddHandler PictureBoxQuestionPaperType.DoubleClick, AddressOf QuestionPaperType_DoubleClick
        AddHandler LabelQuestionPaperType.DoubleClick, AddressOf QuestionPaperType_DoubleClick
        AddHandler PanelAnswerSheetType.DoubleClick, AddressOf AnswerSheetType_DoubleClick
        AddHandler PictureBoxAnswerSheetType.DoubleClick, AddressOf AnswerSheetType_DoubleClick
        AddHandler LabelAnswerSheetType.DoubleClick, AddressOf AnswerSheetType_DoubleClick
        AddHandler ButtonSaveTemplate.Click, AddressOf ButtonSaveTemplate_Click
        ' The icon images are created by this form, either loaded from disk or drawn, so they are
        ' disposed together with it.
        AddHandler Disposed, AddressOf FormNewTemplate_Disposed

        ' Enter triggers Create and Esc triggers Cancel.
        AcceptButton = ButtonSaveTemplate
        CancelButton = ButtonCancelTemplate
        ApplyDocumentTypeSelection()
        ' Called last, after every control has been created and added to the form.
        OMRLanguageBridge.ApplyLanguage(Me)
    End Sub

    Private Sub FormNewTemplate_Disposed(sender As Object, e As EventArgs)
        PictureBoxQuestionPaperType.Image?.Dispose()
        PictureBoxAnswerSheetType.Image?.Dispose()
    End Sub

    ''' <summary>
    ''' Each label gets its own new Font object in Segoe UI at the requested size and style.
    ''' </summary>
    Private Function CreateLabel(controlName As String, labelText As String, labelLocation As Point, labelSize As Size, fontSize As Single, labelFontStyle As FontStyle) As Label
        Return New Label() With {
            .Name = controlName,
            .Text = labelText,
            .Location = labelLocation,
            .Size = labelSize,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", fontSize, labelFontStyle, GraphicsUnit.Point)
        }
    End Function

    Private Function CreateSheetTypePanel(controlName As String, panelLocation As Point, panelSize As Size) As Panel
        Dim sheetPanel As New Panel()
        sheetPanel.Name = controlName
        sheetPanel.Location = panelLocation
        sheetPanel.Size = panelSize
        sheetPanel.BackColor = Color.White
        sheetPanel.BorderStyle = BorderStyle.FixedSingle
        sheetPanel.Cursor = Cursors.Hand
        Return sheetPanel
    End Function

    Private Function CreateSheetTypePictureBox(controlName As String, imageValue As Image) As PictureBox
        Return New PictureBox() With {
            .Name = controlName,
            .Location = New Point(10, 10),
            .Size = New Size(48, 48),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Image = imageValue,
            .Cursor = Cursors.Hand
        }
    End Function

    ''' <summary>
    ''' Placed at x 64, just to the right of the 48-pixel picture at x 10, which ends at 58. Its
    ''' 145-pixel width ends at 209, inside the 220-pixel panel.
    ''' </summary>
    Private Function CreateSheetTypeLabel(controlName As String, labelText As String) As Label
        Return New Label() With {
            .Name = controlName,
            .Text = labelText,
            .Location = New Point(64, 12),
            .Size = New Size(145, 50),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Cursor = Cursors.Hand
        }
    End Function

    Private Function BuildDefaultTemplateName() As String
        ' Invariant culture keeps the digits and separators the same on every locale. Only minutes
        ' are included, so two dialogs opened in the same minute suggest the same name.
        Return "OMR_Template_" & DateTime.Now.ToString("yyyy_MM_dd_HHmm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Looks in the Icons folder under the application directory. A missing file or any load
    ''' exception gives a drawn placeholder instead, so the caller always receives an image.
    ''' Image.FromFile keeps the file open while the image is alive.
    ''' </summary>
    Private Function LoadTemplateImage(fileName As String, isHalfSheet As Boolean) As Image
        Dim imagePath = Path.Combine(AppContext.BaseDirectory, "Icons", fileName)
        If File.Exists(imagePath) Then
            Try
                Return Image.FromFile(imagePath)
            Catch
                Return CreateFallbackSheetImage(isHalfSheet)
            End Try
        End If
        Return CreateFallbackSheetImage(isHalfSheet)
    End Function

    Private Function CreateFallbackSheetImage(isHalfSheet As Boolean) As Image
        ' Draws on a 64x64 transparent canvas and returns the bitmap, which the caller then owns.
        Dim sheetBitmap As New Bitmap(64, 64)
        Using sheetGraphics = Graphics.FromImage(sheetBitmap)
            sheetGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            sheetGraphics.Clear(Color.Transparent)
            Using outline As New Pen(Color.FromArgb(35, 45, 50), 3.0F)
                Using fold As New Pen(Color.FromArgb(90, 110, 120), 1.5F)
                    Dim pageRectangle As Rectangle
                    If isHalfSheet Then
                        pageRectangle = New Rectangle(14, 22, 36, 22)
                    Else
                        pageRectangle = New Rectangle(18, 8, 28, 48)
                    End If
                    sheetGraphics.DrawRectangle(outline, pageRectangle)
                    If isHalfSheet Then
                        sheetGraphics.DrawLine(fold, pageRectangle.Left + 5, pageRectangle.Top + 10, pageRectangle.Right - 5, pageRectangle.Top + 10)
                    Else
                        ' For the full page, Top is 8 and Bottom is 56, so y runs from 18 up to 48
                        ' in steps of 8. That draws four lines at 18, 26, 34 and 42, each from x
                        ' 23 to 41.
                        For y = pageRectangle.Top + 10 To pageRectangle.Bottom - 8 Step 8
                            sheetGraphics.DrawLine(fold, pageRectangle.Left + 5, y, pageRectangle.Right - 5, y)
                        Next
                    End If
                End Using
            End Using
        End Using
        Return sheetBitmap
    End Function

    ''' <summary>
    ''' The click handlers only change the selected type and repaint. Nothing is created until
    ''' Create is pressed.
    ''' </summary>
    Private Sub QuestionPaperType_Click(sender As Object, e As EventArgs)
        SelectedDocumentTypeValue = OMRTemplateDocumentType.QuestionPaper
        ApplyDocumentTypeSelection()
    End Sub

    Private Sub AnswerSheetType_Click(sender As Object, e As EventArgs)
        SelectedDocumentTypeValue = OMRTemplateDocumentType.AnswerSheet
        ApplyDocumentTypeSelection()
    End Sub

    Private Sub QuestionPaperType_DoubleClick(sender As Object, e As EventArgs)
        QuestionPaperType_Click(sender, e)
        ' PerformClick runs the save handler. If the name is empty, the warning appears and the
        ' dialog stays open.
        ButtonSaveTemplate.PerformClick()
    End Sub

    Private Sub AnswerSheetType_DoubleClick(sender As Object, e As EventArgs)
        AnswerSheetType_Click(sender, e)
        ButtonSaveTemplate.PerformClick()
    End Sub

    Private Sub ApplyDocumentTypeSelection()
        ' Any value other than QuestionPaper highlights the answer sheet panel.
        If SelectedDocumentTypeValue = OMRTemplateDocumentType.QuestionPaper Then
            PanelQuestionPaperType.BackColor = Color.LightSkyBlue
            PanelAnswerSheetType.BackColor = Color.White
        Else
            PanelQuestionPaperType.BackColor = Color.White
            PanelAnswerSheetType.BackColor = Color.LightPink
        End If
    End Sub

    Private Sub ButtonSaveTemplate_Click(sender As Object, e As EventArgs)
        ' Trimming means a name of only spaces counts as empty and is rejected.
        Dim templateName = TextBoxTemplateName.Text.Trim()
        If templateName.Length = 0 Then
            ' Text comes from the message keys M014 and M015, with English fallbacks.
            MessageBox.Show(Me, OMRMessageBoxText.T("M014", "Please enter a template name."), OMRMessageBoxText.T("M015", "New Template"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            TextBoxTemplateName.Focus()
            ' Returning here leaves the dialog open with focus in the name box, and
            ' CreatedTemplate is unchanged.
            Return
        End If
        ' The sheet type is always FullA4 here, whichever document type was picked. Both
        ' timestamps are taken at this moment.
        Dim template As New OMRTemplateProject With {
            .TemplateName = templateName,
            .DocumentType = SelectedDocumentTypeValue,
            .SheetType = OMRTemplateSheetType.FullA4,
            .CreatedAtLocal = DateTime.Now,
            .ModifiedAtLocal = DateTime.Now
        }
        ' Called after SheetType is set, so it works from the FullA4 value.
        template.ApplySheetDimensions()
        CreatedTemplateFilePath = String.Empty
        CreatedTemplate = template
        ' Setting DialogResult on a modal form ends ShowDialog with OK. The caller can then read
        ' CreatedTemplate.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
