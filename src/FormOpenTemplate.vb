' Shows a modal gallery of the template files found in the templates folder, newest first, lets
' the user pick one to open or delete, and hands the chosen project back through SelectedTemplate
' and SelectedTemplateFilePath with DialogResult.OK. The constructor builds the controls and then
' calls LoadTemplateCards, which turns each file into a TemplateListEntry through
' LoadTemplateEntry and then into a clickable card panel through CreateTemplateCard. Every card
' and every child control carries its entry in Tag, so any click resolves to the same entry
' through SelectTemplateCard. The two selection fields are the shared state that
' ApplySelectionState, OpenSelectedTemplate and the delete handler read. Card thumbnails and label
' fonts are created per card, and ClearTemplateCards releases them before each reload.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO

Partial Public Class FormOpenTemplate

    ''' <summary>
    ''' Appended to a template's file name without its extension to find its saved preview image in
    ''' the same folder, for example "exam.omrtemplate" pairs with "exam.thumbnail.png".
    ''' </summary>
    Private Const TemplateThumbnailSuffix As String = ".thumbnail.png"

    ''' <summary>
    ''' The entry and card of the current selection, always set together in SelectTemplateCard and
    ''' cleared together after a delete; both are Nothing until the first click.
    ''' </summary>
    Private _selectedEntry As TemplateListEntry
    Private _selectedCard As Panel

    ''' <summary>
    ''' Filled only by OpenSelectedTemplate just before the dialog closes with OK, so after Cancel
    ''' it stays Nothing and the file path stays empty.
    ''' </summary>
    Public Property SelectedTemplate As OMRTemplateProject = Nothing

    Public Property SelectedTemplateFilePath As String = String.Empty

    ''' <summary>
    ''' The order matters: the runtime controls must exist before the language pass and before
    ''' LoadTemplateCards fills the flow panel and sets the button states.
    ''' </summary>
    Public Sub New()
        Name = "FormOpenTemplate"
        InitializeOpenTemplateForm()
        BuildRuntimeControls()
        ' Called after BuildRuntimeControls, so every runtime control is already in Controls when
        ' it runs.
        OMRLanguageBridge.ApplyLanguage(Me)
        LoadTemplateCards()
    End Sub

    Private Sub InitializeOpenTemplateForm()
        Text = "Open Template"
        ' Fixed-size, centered dialog with no minimize or maximize box; the control positions
        ' below are absolute pixel coordinates inside the 760 x 520 client area.
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(760, 520)
        BackColor = Color.FromArgb(245, 250, 255)
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
    End Sub

    ''' <summary>
    ''' Creates all controls in code rather than through a designer; the empty-list panel is placed
    ''' exactly over the card panel, and LoadTemplateCards shows only one of them at a time.
    ''' </summary>
    Private Sub BuildRuntimeControls()
        LabelDialogTitle = New Label() With {
            .Name = "LabelDialogTitle",
            .AutoSize = False,
            .Text = "Open OMR Template",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(40, 50, 65),
            .Location = New Point(18, 14),
            .Size = New Size(420, 30)
        }

        LabelDialogHint = New Label() With {
            .Name = "LabelDialogHint",
            .AutoSize = False,
            .Text = "Choose a saved template from the fixed Templates folder.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(90, 100, 110),
            .Location = New Point(20, 48),
            .Size = New Size(610, 24)
        }

        FlowLayoutPanelTemplates = New FlowLayoutPanel With {
            .Name = "FlowLayoutPanelTemplates",
            .Location = New Point(18, 82),
            .Size = New Size(724, 370),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .AutoScroll = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Padding = New Padding(12)
        }

        ' Shares the card panel's location and size so that when no files exist the message takes
        ' the place of the list.
        PanelEmptyTemplatesMessage = New Panel With {
            .Name = "PanelEmptyTemplatesMessage",
            .Location = FlowLayoutPanelTemplates.Location,
            .Size = FlowLayoutPanelTemplates.Size,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Visible = False
        }

        LabelEmptyTemplatesMessage = New Label() With {
            .Name = "LabelEmptyTemplatesMessage",
            .Dock = DockStyle.Fill,
            .Text = "No templates were found. Create a new template first.",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 12.0F, FontStyle.Regular, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(95, 105, 115)
        }
        PanelEmptyTemplatesMessage.Controls.Add(LabelEmptyTemplatesMessage)

        ' Open and Delete start disabled; ApplySelectionState enables them once a card is
        ' selected, and Open only for a valid entry.
        ButtonOpenSelectedTemplate = New Button() With {
            .Name = "ButtonOpenSelectedTemplate",
            .Text = "Open",
            .Location = New Point(466, 466),
            .Size = New Size(86, 34),
            .Enabled = False
        }

        ButtonDeleteSelectedTemplate = New Button() With {
            .Name = "ButtonDeleteSelectedTemplate",
            .Text = "Delete",
            .Location = New Point(560, 466),
            .Size = New Size(86, 34),
            .Enabled = False
        }

        ' Its DialogResult makes the button close the dialog as Cancel, and the Click handler sets
        ' the same result again explicitly.
        ButtonCancelOpenTemplate = New Button() With {
            .Name = "ButtonCancelOpenTemplate",
            .Text = "Cancel",
            .Location = New Point(654, 466),
            .Size = New Size(86, 34),
            .DialogResult = DialogResult.Cancel
        }

        AddHandler ButtonOpenSelectedTemplate.Click, AddressOf ButtonOpenSelectedTemplate_Click
        AddHandler ButtonDeleteSelectedTemplate.Click, AddressOf ButtonDeleteSelectedTemplate_Click
        AddHandler ButtonCancelOpenTemplate.Click, AddressOf ButtonCancelOpenTemplate_Click

        ' Enter routes to the Open button and Escape to Cancel, so keyboard use follows the same
        ' paths as the buttons.
        AcceptButton = ButtonOpenSelectedTemplate
        CancelButton = ButtonCancelOpenTemplate

        Controls.Add(LabelDialogTitle)
        Controls.Add(LabelDialogHint)
        Controls.Add(FlowLayoutPanelTemplates)
        Controls.Add(PanelEmptyTemplatesMessage)
        Controls.Add(ButtonOpenSelectedTemplate)
        Controls.Add(ButtonDeleteSelectedTemplate)
        Controls.Add(ButtonCancelOpenTemplate)
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order: a null entry gives an empty string, an invalid entry always
    ''' shows the invalid text, and a question paper shows the A4 question paper text even when its
    ''' sheet type is HalfA4. A valid entry with no project, or any other sheet type, falls through
    ''' to the Full A4 answer sheet text.
    ''' </summary>
    Private Shared Function GetTranslatedDocumentType(entry As TemplateListEntry) As String
        If entry Is Nothing Then
            Return String.Empty
        End If

        If Not entry.IsValid Then
            Return OMRLanguageBridge.T("FormOpenTemplate.InvalidTemplate", "Invalid template file")
        End If

        If entry.TemplateProject IsNot Nothing AndAlso entry.TemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            Return OMRLanguageBridge.T("FormOpenTemplate.QuestionPaperA4", "Question Paper - A4 210 x 297 mm")
        End If

        If entry.TemplateProject IsNot Nothing AndAlso entry.TemplateProject.SheetType = OMRTemplateSheetType.HalfA4 Then
            Return OMRLanguageBridge.T("FormOpenTemplate.AnswerSheetHalf", "Bubble Answer Sheet - Half A4")
        End If

        Return OMRLanguageBridge.T("FormOpenTemplate.AnswerSheetFull", "Bubble Answer Sheet - Full A4")
    End Function

    ''' <summary>
    ''' Rebuilds the whole gallery; it runs at construction and again after every successful delete,
    ''' so old cards are disposed first to release their images and fonts.
    ''' </summary>
    Private Sub LoadTemplateCards()
        ClearTemplateCards()
        OMRTemplateStorage.EnsureTemplatesFolderExists()

        ' Only the top level of the folder is scanned; subfolders and files with other extensions
        ' never appear as cards.
        Dim filePaths = Directory.GetFiles(OMRTemplateStorage.GetTemplatesFolderPath(), "*.omrtemplate", SearchOption.TopDirectoryOnly)
        Array.Sort(filePaths, New Comparison(Of String)(AddressOf CompareTemplateFilesByModifiedTimeDescending))

        For Each templateFilePath In filePaths
            Dim entry = LoadTemplateEntry(templateFilePath)
            Dim templateCard = CreateTemplateCard(entry)
            FlowLayoutPanelTemplates.Controls.Add(templateCard)
        Next

        ' With zero files the message panel replaces the list; the button state is then
        ' recomputed, which after a delete disables both buttons because the selection was cleared
        ' first.
        PanelEmptyTemplatesMessage.Visible = (filePaths.Length = 0)
        FlowLayoutPanelTemplates.Visible = (filePaths.Length > 0)
        ApplySelectionState()
    End Sub

    ''' <summary>
    ''' Compares right against left so later write times sort first. Example: left written at 10:00
    ''' and right at 09:00 gives right.CompareTo(left) = -1, so the left file comes first.
    ''' </summary>
    Private Function CompareTemplateFilesByModifiedTimeDescending(leftPath As String, rightPath As String) As Integer
        Dim rightModifiedAt = File.GetLastWriteTime(rightPath)
        Dim leftModifiedAt = File.GetLastWriteTime(leftPath)
        Return rightModifiedAt.CompareTo(leftModifiedAt)
    End Function

    ''' <summary>
    ''' Never throws: any failure while loading or checking the file is caught, and the entry comes
    ''' back with IsValid False and the exception message, so a bad file still gets a card instead
    ''' of aborting the whole list.
    ''' </summary>
    Private Function LoadTemplateEntry(templateFilePath As String) As TemplateListEntry
        Dim entry As New TemplateListEntry() With {
            .FilePath = templateFilePath,
            .FileName = Path.GetFileName(templateFilePath),
            .ModifiedAtLocal = File.GetLastWriteTime(templateFilePath)
        }

        Try
            entry.TemplateProject = LoadTemplateProjectForGallery(templateFilePath)
            entry.TemplateProject.ApplySheetDimensions()

            ' A question paper with no stored document counts as invalid even though the project
            ' itself loaded.
            If entry.TemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper AndAlso String.IsNullOrWhiteSpace(entry.TemplateProject.QuestionPaperJson) Then
                Throw New InvalidDataException("The Question Paper file does not contain a saved document.")
            End If

            entry.IsValid = True
        Catch ex As Exception
            entry.IsValid = False
            entry.ErrorMessage = ex.Message
        End Try

        Return entry
    End Function

    ''' <summary>
    ''' Tries two readings of the same file. First the project loader is used, and its result is
    ''' accepted only when it is non-null and has a non-blank TemplateName. Otherwise the raw file
    ''' text is read as a page layout and wrapped in a new AnswerSheet project named after the file.
    ''' When both fail, both errors are kept in the thrown exception.
    ''' </summary>
    Private Function LoadTemplateProjectForGallery(templateFilePath As String) As OMRTemplateProject
        Dim metadataException As Exception = Nothing

        Try
            Dim loadedProject = OMRTemplateStorage.LoadTemplate(templateFilePath)
            If loadedProject IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(loadedProject.TemplateName) Then
                Return loadedProject
            End If

            ' Records why the first reading was rejected, so that this reason can travel with the
            ' layout error if the fallback also fails.
            metadataException = New InvalidDataException("The file does not contain template-project metadata.")
        Catch ex As Exception
            metadataException = ex
        End Try

        Try
            Dim layoutJson = File.ReadAllText(templateFilePath, System.Text.Encoding.UTF8)

            Dim pageSurface As New OMRPageSurface()
            pageSurface.LoadLayoutFromJson(layoutJson)

            Dim layoutProject As New OMRTemplateProject() With {
                .TemplateName = Path.GetFileNameWithoutExtension(templateFilePath),
                .DocumentType = OMRTemplateDocumentType.AnswerSheet,
                .CreatedAtLocal = File.GetCreationTime(templateFilePath),
                .ModifiedAtLocal = File.GetLastWriteTime(templateFilePath)
            }
            ' The sheet type comes from the layout's page profile: A4Half maps to HalfA4 and any
            ' other profile to FullA4; the objects are re-exported from the loaded surface rather
            ' than copied from the raw text.
            layoutProject.SheetType = If(pageSurface.PageProfile = OMRPageProfile.A4Half, OMRTemplateSheetType.HalfA4, OMRTemplateSheetType.FullA4)
            layoutProject.ObjectsJson = pageSurface.ExportLayoutToJson()
            layoutProject.ApplySheetDimensions()

            Return layoutProject
        Catch layoutException As Exception
            ' By this point metadataException is always set, either by the rejected load or by the
            ' caught exception, so the aggregate carries both causes.
            Throw New InvalidDataException("The template is neither a valid template project nor a valid OMR layout.", New AggregateException(metadataException, layoutException))
        End Try
    End Function

    ''' <summary>
    ''' Builds one 205 x 245 card whose four children all share the entry in Tag and forward clicks
    ''' and double-clicks to the card, so clicking anywhere on the card selects it.
    ''' </summary>
    Private Function CreateTemplateCard(entry As TemplateListEntry) As Panel
        Dim cardPanel As New Panel() With {
            .Name = "PanelTemplateCard",
            .Size = New Size(205, 245),
            .Margin = New Padding(10),
            .Padding = New Padding(8),
            .BackColor = Color.FromArgb(250, 252, 255),
            .BorderStyle = BorderStyle.FixedSingle,
            .Tag = entry,
            .Cursor = Cursors.Hand
        }

        Dim previewPictureBox As New PictureBox() With {
            .Name = "PictureBoxTemplatePreview",
            .Location = New Point(23, 12),
            .Size = New Size(156, 112),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Image = GenerateTemplateThumbnail(entry),
            .Tag = entry,
            .Cursor = Cursors.Hand
        }

        Dim nameLabel As New Label() With {
            .Name = "LabelTemplateName",
            .Location = New Point(10, 132),
            .Size = New Size(182, 40),
            .Text = entry.DisplayName,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(35, 45, 60),
            .AutoEllipsis = True,
            .Tag = entry,
            .Cursor = Cursors.Hand
        }

        Dim typeLabel As New Label() With {
            .Name = "LabelTemplateType",
            .Location = New Point(10, 174),
            .Size = New Size(182, 22),
            .Text = GetTranslatedDocumentType(entry),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(80, 90, 105),
            .Tag = entry,
            .Cursor = Cursors.Hand
        }

        ' Invariant culture keeps the date layout the same whatever the user's regional settings
        ' are.
        Dim dateLabel As New Label() With {
            .Name = "LabelTemplateDate",
            .Location = New Point(10, 198),
            .Size = New Size(182, 22),
            .Text = entry.ModifiedAtLocal.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Regular, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(110, 120, 130),
            .Tag = entry,
            .Cursor = Cursors.Hand
        }

        ' Invalid entries stay selectable for deletion, but their name and type are drawn in a
        ' reddish color to mark them.
        If Not entry.IsValid Then
            nameLabel.ForeColor = Color.FromArgb(160, 60, 60)
            typeLabel.ForeColor = Color.FromArgb(160, 60, 60)
        End If

        AddHandler cardPanel.Click, AddressOf TemplateCard_Click
        AddHandler previewPictureBox.Click, AddressOf TemplateCardChild_Click
        AddHandler nameLabel.Click, AddressOf TemplateCardChild_Click
        AddHandler typeLabel.Click, AddressOf TemplateCardChild_Click
        AddHandler dateLabel.Click, AddressOf TemplateCardChild_Click

        AddHandler cardPanel.DoubleClick, AddressOf TemplateCard_DoubleClick
        AddHandler previewPictureBox.DoubleClick, AddressOf TemplateCardChild_DoubleClick
        AddHandler nameLabel.DoubleClick, AddressOf TemplateCardChild_DoubleClick
        AddHandler typeLabel.DoubleClick, AddressOf TemplateCardChild_DoubleClick
        AddHandler dateLabel.DoubleClick, AddressOf TemplateCardChild_DoubleClick

        cardPanel.Controls.Add(previewPictureBox)
        cardPanel.Controls.Add(nameLabel)
        cardPanel.Controls.Add(typeLabel)
        cardPanel.Controls.Add(dateLabel)

        Return cardPanel
    End Function

    ''' <summary>
    ''' Returns a new 150 x 104 image that the card owns and ClearTemplateCards later disposes. A
    ''' complete package always gets the drawn stacked-sheets picture and never the saved thumbnail.
    ''' Other entries, invalid ones included, use a fresh saved thumbnail when one exists, and
    ''' otherwise get the drawn invalid page or a drawn sketch of the page.
    ''' </summary>
    Private Function GenerateTemplateThumbnail(entry As TemplateListEntry) As Image
        Dim canUseCompletePackagePreview = HasCompleteProjectPackage(entry)

        If Not canUseCompletePackagePreview Then
            Dim savedThumbnail = TryLoadSavedTemplateThumbnail(entry)
            If savedThumbnail IsNot Nothing Then
                Return savedThumbnail
            End If
        End If

        ' The drawing surface fits inside the 156 x 112 picture box, which zooms it while keeping
        ' its aspect ratio.
        Dim previewBitmap As New Bitmap(150, 104)

        Using previewGraphics As Graphics = Graphics.FromImage(previewBitmap)
            previewGraphics.SmoothingMode = SmoothingMode.AntiAlias
            previewGraphics.Clear(Color.FromArgb(238, 243, 248))

            ' Each early return still leaves the Using block, so the Graphics object is disposed
            ' while the bitmap goes back to the caller.
            If Not entry.IsValid Then
                DrawInvalidTemplateThumbnail(previewGraphics)
                Return previewBitmap
            End If

            If canUseCompletePackagePreview Then
                DrawCompleteProjectPackageThumbnail(previewGraphics)
                Return previewBitmap
            End If

            Dim projectTemplate = entry.TemplateProject

            Dim isQuestionPaper = projectTemplate IsNot Nothing AndAlso projectTemplate.DocumentType = OMRTemplateDocumentType.QuestionPaper
            Dim isHalfA4 = projectTemplate IsNot Nothing AndAlso projectTemplate.SheetType = OMRTemplateSheetType.HalfA4

            ' Half A4 is drawn landscape and full A4 portrait, centered with integer division. For
            ' half: (150 - 112) \ 2 = 19 and (104 - 80) \ 2 = 12; for full: (150 - 76) \ 2 = 37
            ' and (104 - 98) \ 2 = 3.
            Dim pageWidth = If(isHalfA4, 112, 76)
            Dim pageHeight = If(isHalfA4, 80, 98)
            Dim pageX = (previewBitmap.Width - pageWidth) \ 2
            Dim pageY = (previewBitmap.Height - pageHeight) \ 2

            Dim shadowRectangle = New Rectangle(pageX + 4, pageY + 4, pageWidth, pageHeight)
            Dim pageRectangle = New Rectangle(pageX, pageY, pageWidth, pageHeight)

            Using shadowBrush As New SolidBrush(Color.FromArgb(205, 212, 220))
                previewGraphics.FillRectangle(shadowBrush, shadowRectangle)
            End Using

            Using pageBrush As New SolidBrush(Color.White)
                previewGraphics.FillRectangle(pageBrush, pageRectangle)
            End Using

            Using pageBorderPen As New Pen(Color.FromArgb(90, 140, 180), 2.0F)
                previewGraphics.DrawRectangle(pageBorderPen, pageRectangle)
            End Using

            DrawTemplatePreviewDetails(previewGraphics, pageRectangle, isHalfA4, isQuestionPaper)
        End Using

        Return previewBitmap
    End Function

    ''' <summary>
    ''' True only for a valid entry whose component manifest lists a present question paper, bubble
    ''' answer sheet and answer key map. Null or not-present manifest items are skipped and repeats
    ''' of a type change nothing, while a failure to build the manifest counts as false.
    ''' </summary>
    Private Function HasCompleteProjectPackage(entry As TemplateListEntry) As Boolean
        If entry Is Nothing OrElse entry.TemplateProject Is Nothing OrElse Not entry.IsValid Then
            Return False
        End If

        Dim projectTemplate = entry.TemplateProject

        Try
            projectTemplate.EnsureComponentManifest()
        Catch
            Return False
        End Try

        Dim hasQuestionPaper = False
        Dim hasBubbleAnswerSheet = False
        Dim hasAnswerKeyMap = False

        If projectTemplate.ComponentManifest Is Nothing Then
            Return False
        End If

        For Each manifestEntry In projectTemplate.ComponentManifest
            If manifestEntry Is Nothing OrElse Not manifestEntry.Present Then Continue For

            Select Case manifestEntry.ComponentType
                Case OMRTemplateComponentType.QuestionPaper
                    hasQuestionPaper = True
                Case OMRTemplateComponentType.BubbleAnswerSheet
                    hasBubbleAnswerSheet = True
                Case OMRTemplateComponentType.AnswerKeyMap
                    hasAnswerKeyMap = True
            End Select
        Next

        Return hasQuestionPaper AndAlso hasBubbleAnswerSheet AndAlso hasAnswerKeyMap
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no path, no thumbnail file, a thumbnail older than its
    ''' template, or any load or draw error, so the caller falls back to a drawn preview.
    ''' </summary>
    Private Function TryLoadSavedTemplateThumbnail(entry As TemplateListEntry) As Image
        If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.FilePath) Then
            Return Nothing
        End If

        Dim thumbnailPath = GetTemplateThumbnailPath(entry.FilePath)
        If Not File.Exists(thumbnailPath) Then
            Return Nothing
        End If

        ' UTC times are compared so that a thumbnail written before the template's last save is
        ' treated as out of date and ignored.
        If File.GetLastWriteTimeUtc(thumbnailPath) < File.GetLastWriteTimeUtc(entry.FilePath) Then
            Return Nothing
        End If

        Try
            ' The file image is copied onto a new bitmap and then disposed, so the thumbnail file
            ' is not held open by the card and can be removed by the delete handler.
            Using loadedImage = Image.FromFile(thumbnailPath)
                Dim thumbnailBitmap As New Bitmap(150, 104)

                Using thumbnailGraphics As Graphics = Graphics.FromImage(thumbnailBitmap)
                    thumbnailGraphics.Clear(Color.FromArgb(238, 243, 248))
                    thumbnailGraphics.CompositingQuality = CompositingQuality.HighQuality
                    thumbnailGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                    thumbnailGraphics.SmoothingMode = SmoothingMode.HighQuality
                    thumbnailGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality

                    ' A 2-pixel margin leaves a 146 x 100 area, and the image is drawn
                    ' aspect-fitted inside it over a shadow offset by 3 pixels.
                    Dim availableRectangle As New Rectangle(2, 2, thumbnailBitmap.Width - 4, thumbnailBitmap.Height - 4)
                    Dim imageRectangle = GetAspectFitRectangle(loadedImage.Size, availableRectangle)

                    Using shadowBrush As New SolidBrush(Color.FromArgb(205, 212, 220))
                        thumbnailGraphics.FillRectangle(shadowBrush, New Rectangle(imageRectangle.Left + 3, imageRectangle.Top + 3, imageRectangle.Width, imageRectangle.Height))
                    End Using

                    thumbnailGraphics.DrawImage(loadedImage, imageRectangle)
                End Using

                Return thumbnailBitmap
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scales by the smaller ratio so the whole source fits, then centers it. Example: 300 x 200
    ''' into (2, 2, 146, 100) gives a scale of min(0.487, 0.5) = 0.487, a 146 x 97 size, and a
    ''' position of (2, 3). Zero or negative sizes on either side give Rectangle.Empty, and each
    ''' side is at least 1 pixel.
    ''' </summary>
    Private Function GetAspectFitRectangle(sourceSize As Size, availableRectangle As Rectangle) As Rectangle
        If sourceSize.Width <= 0 OrElse sourceSize.Height <= 0 OrElse availableRectangle.Width <= 0 OrElse availableRectangle.Height <= 0 Then
            Return Rectangle.Empty
        End If

        Dim scaleFactor = Math.Min(availableRectangle.Width / sourceSize.Width, availableRectangle.Height / sourceSize.Height)
        Dim fitWidth = Math.Max(1, CInt(sourceSize.Width * scaleFactor))
        Dim fitHeight = Math.Max(1, CInt(sourceSize.Height * scaleFactor))

        Return New Rectangle(
            availableRectangle.Left + (availableRectangle.Width - fitWidth) \ 2,
            availableRectangle.Top + (availableRectangle.Height - fitHeight) \ 2,
            fitWidth,
            fitHeight
        )
    End Function

    Private Function GetTemplateThumbnailPath(templateFilePath As String) As String
        ' The full path is resolved first, so a relative template path still yields the thumbnail
        ' in the template's own folder.
        Dim folderPath = Path.GetDirectoryName(Path.GetFullPath(templateFilePath))
        Dim fileNameWithoutExtension = Path.GetFileNameWithoutExtension(templateFilePath)
        Return Path.Combine(folderPath, fileNameWithoutExtension & TemplateThumbnailSuffix)
    End Function

    ''' <summary>
    ''' Draws a title bar and then rows that start at a fixed offset and sit 11 pixels apart: 3 rows
    ''' at +28 for half A4, giving 28, 39 and 50, and 5 rows at +34 for full A4, the last at 78.
    ''' Each row has a short number line, then a text line for question papers or four 6-pixel
    ''' bubbles 10 pixels apart for answer sheets.
    ''' </summary>
    Private Sub DrawTemplatePreviewDetails(canvas As Graphics, pageRectangle As Rectangle, isHalfA4 As Boolean, isQuestionPaper As Boolean)
        Using titleBrush As New SolidBrush(Color.FromArgb(230, 240, 248))
            canvas.FillRectangle(titleBrush, New Rectangle(pageRectangle.Left + 8, pageRectangle.Top + 8, pageRectangle.Width - 16, If(isHalfA4, 10, 12)))
        End Using

        Dim lineCount = If(isHalfA4, 3, 5)
        Dim startY = pageRectangle.Top + If(isHalfA4, 28, 34)

        For index = 0 To lineCount - 1
            Dim y = startY + index * 11

            Using linePen As New Pen(Color.FromArgb(190, 200, 210), 1.0F)
                canvas.DrawLine(linePen, pageRectangle.Left + 10, y + 4, pageRectangle.Left + 24, y + 4)
            End Using

            If isQuestionPaper Then
                Using textLinePen As New Pen(Color.FromArgb(130, 145, 160), 1.0F)
                    canvas.DrawLine(textLinePen, pageRectangle.Left + 34, y + 1, pageRectangle.Right - 10, y + 1)
                End Using
            Else
                For bubbleIndex = 0 To 3
                    Dim bubbleX = pageRectangle.Left + 34 + bubbleIndex * 10

                    Using bubblePen As New Pen(Color.FromArgb(80, 130, 170), 1.0F)
                        canvas.DrawEllipse(bubblePen, New Rectangle(bubbleX, y, 6, 6))
                    End Using
                Next
            End If
        Next

        ' The label under the sketch puts question paper first, in the same order as the type
        ' text, so a half-sized question paper reads "Question Paper".
        Dim statusText = If(isQuestionPaper, "Question Paper", If(isHalfA4, "Half A4", "Full A4"))

        Using statusBrush As New SolidBrush(Color.FromArgb(70, 90, 110))
            Using statusFont As New Font("Segoe UI", 7.0F, FontStyle.Bold, GraphicsUnit.Point)
                Using statusFormat As StringFormat = CreateCenteredStringFormat()
                    canvas.DrawString(statusText, statusFont, statusBrush, New RectangleF(pageRectangle.Left, pageRectangle.Bottom - 17, pageRectangle.Width, 14), statusFormat)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Three sheets offset by 6 pixels across and 2 down are drawn back to front so each covers the
    ''' one behind it. The front sheet spans x 36 to 112 and y 7 to 101, inside the 150 x 104
    ''' canvas, and its shadow is painted first so the sheets cover part of it.
    ''' </summary>
    Private Sub DrawCompleteProjectPackageThumbnail(canvas As Graphics)
        Dim sheetWidth = 76
        Dim sheetHeight = 94

        Dim backgroundRectangle = New Rectangle(24, 3, sheetWidth, sheetHeight)
        Dim middleRectangle = New Rectangle(30, 5, sheetWidth, sheetHeight)
        Dim frontRectangle = New Rectangle(36, 7, sheetWidth, sheetHeight)

        Using shadowBrush As New SolidBrush(Color.FromArgb(190, 198, 208))
            canvas.FillRectangle(shadowBrush, New Rectangle(frontRectangle.Left + 4, frontRectangle.Top + 4, frontRectangle.Width, frontRectangle.Height))
        End Using

        DrawPackageSheet(canvas, backgroundRectangle, Color.FromArgb(235, 240, 246), Color.FromArgb(150, 168, 185))
        DrawPackageSheet(canvas, middleRectangle, Color.FromArgb(248, 250, 252), Color.FromArgb(125, 150, 175))
        DrawPackageSheet(canvas, frontRectangle, Color.White, Color.FromArgb(80, 140, 185))

        Using titleBrush As New SolidBrush(Color.FromArgb(230, 240, 248))
            canvas.FillRectangle(titleBrush, New Rectangle(frontRectangle.Left + 8, frontRectangle.Top + 8, frontRectangle.Width - 16, 10))
        End Using

        Using linePen As New Pen(Color.FromArgb(135, 150, 165), 1.0F)
            For index = 0 To 4
                Dim y = frontRectangle.Top + 28 + index * 11
                canvas.DrawLine(linePen, frontRectangle.Left + 10, y, frontRectangle.Right - 10, y)
            Next
        End Using

        Using bubblePen As New Pen(Color.FromArgb(105, 145, 180), 1.0F)
            For index = 0 To 3
                canvas.DrawEllipse(bubblePen, New Rectangle(frontRectangle.Left + 12 + index * 13, frontRectangle.Bottom - 20, 7, 7))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The fill goes before the border so the border line is not painted over.
    ''' </summary>
    Private Sub DrawPackageSheet(canvas As Graphics, pageRectangle As Rectangle, fillColor As Color, borderColor As Color)
        Using fillBrush As New SolidBrush(fillColor)
            canvas.FillRectangle(fillBrush, pageRectangle)
        End Using

        Using borderPen As New Pen(borderColor, 1.5F)
            canvas.DrawRectangle(borderPen, pageRectangle)
        End Using
    End Sub

    Private Sub DrawInvalidTemplateThumbnail(canvas As Graphics)
        ' 86 x 76 centered on the 150 x 104 canvas: (150 - 86) / 2 = 32 and (104 - 76) / 2 = 14.
        Dim pageRectangle As New Rectangle(32, 14, 86, 76)

        Using pageBrush As New SolidBrush(Color.White)
            canvas.FillRectangle(pageBrush, pageRectangle)
        End Using

        Using borderPen As New Pen(Color.FromArgb(170, 80, 80), 2.0F)
            canvas.DrawRectangle(borderPen, pageRectangle)
        End Using

        Using labelBrush As New SolidBrush(Color.FromArgb(160, 60, 60))
            Using labelFont As New Font("Segoe UI", 8.0F, FontStyle.Bold, GraphicsUnit.Point)
                Using labelFormat As StringFormat = CreateCenteredStringFormat()
                    canvas.DrawString("Invalid", labelFont, labelBrush, pageRectangle, labelFormat)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new object on each call, and each caller disposes it with Using.
    ''' </summary>
    Private Function CreateCenteredStringFormat() As StringFormat
        Return New StringFormat() With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center
        }
    End Function

    Private Sub TemplateCard_Click(sender As Object, e As EventArgs)
        Dim cardPanel = TryCast(sender, Panel)
        SelectTemplateCard(cardPanel)
    End Sub

    Private Sub TemplateCardChild_Click(sender As Object, e As EventArgs)
        Dim childControl = TryCast(sender, Control)
        If childControl IsNot Nothing Then
            ' Child controls select their parent panel, which is the card because
            ' CreateTemplateCard adds every child directly to the card.
            SelectTemplateCard(TryCast(childControl.Parent, Panel))
        End If
    End Sub

    Private Sub TemplateCard_DoubleClick(sender As Object, e As EventArgs)
        ' Selecting first makes sure OpenSelectedTemplate acts on the double-clicked card and not
        ' on an earlier selection.
        TemplateCard_Click(sender, e)
        OpenSelectedTemplate()
    End Sub

    Private Sub TemplateCardChild_DoubleClick(sender As Object, e As EventArgs)
        TemplateCardChild_Click(sender, e)
        OpenSelectedTemplate()
    End Sub

    ''' <summary>
    ''' A null card is ignored and leaves the current selection as it is. The previous card gets its
    ''' normal background back before the new one is highlighted, so only one card is shown as
    ''' selected. A card whose Tag is not an entry leaves _selectedEntry Nothing, and both buttons
    ''' then turn off.
    ''' </summary>
    Private Sub SelectTemplateCard(card As Panel)
        If card Is Nothing Then
            Return
        End If

        If (_selectedCard IsNot Nothing) Then
            _selectedCard.BackColor = Color.FromArgb(250, 252, 255)
        End If

        _selectedCard = card
        _selectedEntry = TryCast(card.Tag, TemplateListEntry)

        If (_selectedCard IsNot Nothing) Then
            _selectedCard.BackColor = Color.FromArgb(225, 242, 255)
        End If

        ApplySelectionState()
    End Sub

    Private Sub ApplySelectionState()
        ' Delete stays available for invalid entries, so broken files can still be removed, while
        ' Open needs a valid entry.
        ButtonOpenSelectedTemplate.Enabled = (_selectedEntry IsNot Nothing AndAlso _selectedEntry.IsValid)
        ButtonDeleteSelectedTemplate.Enabled = (_selectedEntry IsNot Nothing)
    End Sub

    Private Sub OpenSelectedTemplate()
        If (_selectedEntry Is Nothing) Then
            Return
        End If

        ' Double-click can reach this path even for an invalid entry, so validity is checked here
        ' too; the warning leaves the dialog open.
        If Not _selectedEntry.IsValid OrElse _selectedEntry.TemplateProject Is Nothing Then
            MessageBox.Show(
                Me,
                OMRMessageBoxText.T("M080", "This template file is invalid and cannot be opened."),
                OMRMessageBoxText.T("M037", "Open Template"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
            Return
        End If

        SelectedTemplate = _selectedEntry.TemplateProject
        SelectedTemplateFilePath = _selectedEntry.FilePath
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub ButtonOpenSelectedTemplate_Click(sender As Object, e As EventArgs)
        OpenSelectedTemplate()
    End Sub

    ''' <summary>
    ''' The order is: an operation check that can block the delete and show a notice, then a Yes/No
    ''' confirmation that defaults to No, then the file deletes. Nothing is removed unless every
    ''' step passes.
    ''' </summary>
    Private Sub ButtonDeleteSelectedTemplate_Click(sender As Object, e As EventArgs)
        If (_selectedEntry Is Nothing) Then
            Return
        End If

        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "Template.DeleteFromBrowser")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "Template.DeleteFromBrowser") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If

        Dim result = MessageBox.Show(
            Me,
            OMRMessageBoxText.F("M081", "Delete this template?\n\n{0}\n\nThis action cannot be undone.", _selectedEntry.DisplayName),
            OMRMessageBoxText.T("M082", "Delete Template"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2
        )

        If result <> DialogResult.Yes Then
            Return
        End If

        Try
            ' The thumbnail path is built from the template path before that file is deleted, so
            ' the matching preview is removed along with it.
            Dim thumbnailPath = GetTemplateThumbnailPath(_selectedEntry.FilePath)
            File.Delete(_selectedEntry.FilePath)

            If File.Exists(thumbnailPath) Then
                File.Delete(thumbnailPath)
            End If

            ' The selection is cleared before the reload because LoadTemplateCards disposes every
            ' card, including the one that was selected.
            _selectedEntry = Nothing
            _selectedCard = Nothing
            LoadTemplateCards()
        Catch ex As Exception
            MessageBox.Show(
                Me,
                OMRMessageBoxText.F("M083", "Failed to delete the template.\n{0}", ex.Message),
                OMRMessageBoxText.T("M082", "Delete Template"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )
        End Try
    End Sub

    Private Sub ButtonCancelOpenTemplate_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Always removes index 0 until the panel is empty, so the loop does not change a collection
    ''' while walking it. Images assigned to a PictureBox are not disposed with the control, so
    ''' DisposeGeneratedImages releases them before the card itself is disposed.
    ''' </summary>
    Private Sub ClearTemplateCards()
        While FlowLayoutPanelTemplates.Controls.Count > 0
            Dim cardControl = FlowLayoutPanelTemplates.Controls(0)
            FlowLayoutPanelTemplates.Controls.RemoveAt(0)
            DisposeGeneratedImages(cardControl)
            cardControl.Dispose()
        End While
    End Sub

    ''' <summary>
    ''' Walks children depth first. It disposes each picture box image and sets it to Nothing, and
    ''' disposes each label font unless it is the form's own Font object, which the other controls
    ''' still use.
    ''' </summary>
    Private Sub DisposeGeneratedImages(parentControl As Control)
        If parentControl Is Nothing Then
            Return
        End If

        For Each childControl As Control In parentControl.Controls
            DisposeGeneratedImages(childControl)
        Next

        Dim previewBox = TryCast(parentControl, PictureBox)
        If previewBox IsNot Nothing AndAlso previewBox.Image IsNot Nothing Then
            previewBox.Image.Dispose()
            previewBox.Image = Nothing
        End If

        Dim cardLabel = TryCast(parentControl, Label)
        If cardLabel IsNot Nothing AndAlso cardLabel.Font IsNot Font Then
            cardLabel.Font.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Per-file state for one card. IsValid stays False until LoadTemplateEntry finishes without
    ''' error, and TemplateProject may hold a loaded project even when the entry is invalid.
    ''' </summary>
    Private NotInheritable Class TemplateListEntry
        Public Property FilePath As String = String.Empty
        Public Property FileName As String = String.Empty
        Public Property ModifiedAtLocal As Date = Date.MinValue
        Public Property IsValid As Boolean = False
        Public Property ErrorMessage As String = String.Empty
        Public Property TemplateProject As OMRTemplateProject

        ''' <summary>
        ''' Falls back from the project name to the file name without its extension, and then to a
        ''' fixed placeholder when both are blank.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                If TemplateProject IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(TemplateProject.TemplateName) Then
                    Return TemplateProject.TemplateName
                End If

                If Not String.IsNullOrWhiteSpace(FileName) Then
                    Return Path.GetFileNameWithoutExtension(FileName)
                End If

                Return "Unnamed Template"
            End Get
        End Property

        ''' <summary>
        ''' Follows the same order of checks as GetTranslatedDocumentType, but returns fixed English
        ''' text instead of translated text.
        ''' </summary>
        Public ReadOnly Property DisplayTypeText As String
            Get
                If Not IsValid Then
                    Return "Invalid template file"
                End If

                If TemplateProject IsNot Nothing AndAlso TemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                    Return "Question Paper - A4 210 x 297 mm"
                End If

                If TemplateProject IsNot Nothing AndAlso TemplateProject.SheetType = OMRTemplateSheetType.HalfA4 Then
                    Return "Bubble Answer Sheet - Half A4"
                End If

                Return "Bubble Answer Sheet - Full A4"
            End Get
        End Property
    End Class

End Class
