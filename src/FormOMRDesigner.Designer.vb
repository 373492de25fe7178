Partial Class FormOMRDesigner

    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormOMRDesigner))
        PanelTop = New Panel()
        TableLayoutPanel6 = New TableLayoutPanel()
        TableLayoutPanel7 = New TableLayoutPanel()
        TableLayoutPanel9 = New TableLayoutPanel()
        btnSaveCorrectionMapJson = New Button()
        Button3 = New Button()
        ButtonNewTemplate = New Button()
        ButtonOpenTemplate = New Button()
        ButtonSaveTemplate = New Button()
        ButtonSaveTemplateAs = New Button()
        ButtonPrintSheet = New Button()
        ButtonExportToPdf = New Button()
        ButtonOpenAutoSaveRecovery = New Button()
        ButtonSaveCorrectionMapPdf = New Button()
        TableLayoutPanel11 = New TableLayoutPanel()
        ButtonTogglePageInheritance = New Button()
        ButtonPublishSingleCorrectionMap = New Button()
        ButtonFloatingMagnifier = New Button()
        TableLayoutPanel10 = New TableLayoutPanel()
        ButtonSendToBack = New Button()
        ButtonBringToFront = New Button()
        ButtonDelete = New Button()
        ButtonDuplicate = New Button()
        ButtonPaste = New Button()
        ButtonCopy = New Button()
        ButtonCut = New Button()
        TableLayoutPanel8 = New TableLayoutPanel()
        ButtonUndo = New Button()
        ButtonRedo = New Button()
        TableLayoutPanel5 = New TableLayoutPanel()
        LabelTopWorkspaceResizeHandle = New Label()
        ButtonAIJsonGenerator = New Button()
        PanelBottom = New Panel()
        TableLayoutPanel1 = New TableLayoutPanel()
        TableLayoutPanel2 = New TableLayoutPanel()
        PictureBoxAlt = New PictureBox()
        PictureBoxctrl = New PictureBox()
        PictureBoxshift = New PictureBox()
        chkTutorialKeystrokes = New CheckBox()
        PanelLeft = New Panel()
        TableLayoutPanel4 = New TableLayoutPanel()
        LabelLeftWorkspaceResizeHandle = New Label()
        PanelLeftToolboxHost = New Panel()
        TableLayoutPanel12 = New TableLayoutPanel()
        ButtonQuestionBankManager = New Button()
        ButtonQuestionPaper = New Button()
        ButtonAnswerSheet = New Button()
        ButtonProgramPreferences = New Button()
        ButtonStudentsManager = New Button()
        ButtonOpenLocalGradingServer = New Button()
        ButtonReports = New Button()
        PanelRight = New Panel()
        TableLayoutPanel3 = New TableLayoutPanel()
        LabelRightWorkspaceResizeHandle = New Label()
        TableLayoutPanel13 = New TableLayoutPanel()
        PanelRightInspectorHost = New Panel()
        Panel1 = New Panel()
        PanelWorkspace = New Panel()
        TabPageSheetDesigner = New TabPage()
        TabPageAnswerKey = New TabPage()
        PanelTop.SuspendLayout()
        TableLayoutPanel6.SuspendLayout()
        TableLayoutPanel7.SuspendLayout()
        TableLayoutPanel9.SuspendLayout()
        TableLayoutPanel11.SuspendLayout()
        TableLayoutPanel10.SuspendLayout()
        TableLayoutPanel8.SuspendLayout()
        PanelBottom.SuspendLayout()
        TableLayoutPanel1.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        CType(PictureBoxAlt, ComponentModel.ISupportInitialize).BeginInit()
        CType(PictureBoxctrl, ComponentModel.ISupportInitialize).BeginInit()
        CType(PictureBoxshift, ComponentModel.ISupportInitialize).BeginInit()
        PanelLeft.SuspendLayout()
        TableLayoutPanel4.SuspendLayout()
        PanelLeftToolboxHost.SuspendLayout()
        TableLayoutPanel12.SuspendLayout()
        PanelRight.SuspendLayout()
        TableLayoutPanel3.SuspendLayout()
        TableLayoutPanel13.SuspendLayout()
        SuspendLayout()
        ' PanelTop
        PanelTop.BackColor = SystemColors.ActiveBorder
        PanelTop.Controls.Add(TableLayoutPanel6)
        PanelTop.Controls.Add(LabelTopWorkspaceResizeHandle)
        PanelTop.Dock = DockStyle.Top
        PanelTop.Location = New Point(0, 0)
        PanelTop.Margin = New Padding(2)
        PanelTop.Name = "PanelTop"
        PanelTop.Size = New Size(1410, 226)
        PanelTop.TabIndex = 0
        ' TableLayoutPanel6
        TableLayoutPanel6.BackColor = SystemColors.AppWorkspace
        TableLayoutPanel6.ColumnCount = 1
        TableLayoutPanel6.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel6.Controls.Add(TableLayoutPanel7, 0, 1)
        TableLayoutPanel6.Dock = DockStyle.Fill
        TableLayoutPanel6.Location = New Point(0, 0)
        TableLayoutPanel6.Margin = New Padding(2)
        TableLayoutPanel6.Name = "TableLayoutPanel6"
        TableLayoutPanel6.RowCount = 2
        TableLayoutPanel6.RowStyles.Add(New RowStyle(SizeType.Percent, 60F))
        TableLayoutPanel6.RowStyles.Add(New RowStyle(SizeType.Percent, 40F))
        TableLayoutPanel6.Size = New Size(1410, 218)
        TableLayoutPanel6.TabIndex = 2
        ' TableLayoutPanel7
        TableLayoutPanel7.BackColor = Color.Gray
        TableLayoutPanel7.ColumnCount = 4
        TableLayoutPanel7.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel7.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel7.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel7.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel7.Controls.Add(TableLayoutPanel9, 0, 0)
        TableLayoutPanel7.Controls.Add(TableLayoutPanel11, 3, 0)
        TableLayoutPanel7.Controls.Add(TableLayoutPanel10, 2, 0)
        TableLayoutPanel7.Controls.Add(TableLayoutPanel8, 1, 0)
        TableLayoutPanel7.Dock = DockStyle.Fill
        TableLayoutPanel7.Location = New Point(2, 132)
        TableLayoutPanel7.Margin = New Padding(2)
        TableLayoutPanel7.Name = "TableLayoutPanel7"
        TableLayoutPanel7.RowCount = 1
        TableLayoutPanel7.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel7.RowStyles.Add(New RowStyle(SizeType.Absolute, 83F))
        TableLayoutPanel7.Size = New Size(1406, 84)
        TableLayoutPanel7.TabIndex = 2
        ' TableLayoutPanel9
        TableLayoutPanel9.BackColor = Color.Gray
        TableLayoutPanel9.ColumnCount = 9
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.11111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        TableLayoutPanel9.Controls.Add(btnSaveCorrectionMapJson, 4, 0)
        TableLayoutPanel9.Controls.Add(Button3, 0, 1)
        TableLayoutPanel9.Controls.Add(ButtonNewTemplate, 0, 0)
        TableLayoutPanel9.Controls.Add(ButtonOpenTemplate, 1, 0)
        TableLayoutPanel9.Controls.Add(ButtonSaveTemplate, 2, 0)
        TableLayoutPanel9.Controls.Add(ButtonSaveTemplateAs, 3, 0)
        TableLayoutPanel9.Controls.Add(ButtonPrintSheet, 7, 0)
        TableLayoutPanel9.Controls.Add(ButtonExportToPdf, 5, 0)
        TableLayoutPanel9.Controls.Add(ButtonOpenAutoSaveRecovery, 8, 0)
        TableLayoutPanel9.Controls.Add(ButtonSaveCorrectionMapPdf, 6, 0)
        TableLayoutPanel9.Dock = DockStyle.Fill
        TableLayoutPanel9.Location = New Point(2, 2)
        TableLayoutPanel9.Margin = New Padding(2)
        TableLayoutPanel9.Name = "TableLayoutPanel9"
        TableLayoutPanel9.RowCount = 2
        TableLayoutPanel9.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel9.RowStyles.Add(New RowStyle(SizeType.Absolute, 14F))
        TableLayoutPanel9.Size = New Size(347, 80)
        TableLayoutPanel9.TabIndex = 5
        ' btnSaveCorrectionMapJson
        btnSaveCorrectionMapJson.BackgroundImage = CType(resources.GetObject("btnSaveCorrectionMapJson.BackgroundImage"), Image)
        btnSaveCorrectionMapJson.BackgroundImageLayout = ImageLayout.Zoom
        btnSaveCorrectionMapJson.Dock = DockStyle.Fill
        btnSaveCorrectionMapJson.FlatStyle = FlatStyle.Flat
        btnSaveCorrectionMapJson.Location = New Point(152, 0)
        btnSaveCorrectionMapJson.Margin = New Padding(0)
        btnSaveCorrectionMapJson.Name = "btnSaveCorrectionMapJson"
        btnSaveCorrectionMapJson.Size = New Size(38, 66)
        btnSaveCorrectionMapJson.TabIndex = 17
        btnSaveCorrectionMapJson.UseVisualStyleBackColor = True
        ' Button3
        Button3.BackgroundImage = CType(resources.GetObject("Button3.BackgroundImage"), Image)
        Button3.BackgroundImageLayout = ImageLayout.Zoom
        Button3.CausesValidation = False
        Button3.Dock = DockStyle.Fill
        Button3.FlatStyle = FlatStyle.Flat
        Button3.Location = New Point(7, 68)
        Button3.Margin = New Padding(7, 2, 2, 2)
        Button3.Name = "Button3"
        Button3.Size = New Size(29, 10)
        Button3.TabIndex = 16
        Button3.UseVisualStyleBackColor = True
        ' ButtonNewTemplate
        ButtonNewTemplate.BackgroundImage = CType(resources.GetObject("ButtonNewTemplate.BackgroundImage"), Image)
        ButtonNewTemplate.BackgroundImageLayout = ImageLayout.Zoom
        ButtonNewTemplate.Dock = DockStyle.Fill
        ButtonNewTemplate.FlatStyle = FlatStyle.Flat
        ButtonNewTemplate.Location = New Point(0, 0)
        ButtonNewTemplate.Margin = New Padding(0)
        ButtonNewTemplate.Name = "ButtonNewTemplate"
        ButtonNewTemplate.Size = New Size(38, 66)
        ButtonNewTemplate.TabIndex = 1
        ButtonNewTemplate.UseVisualStyleBackColor = True
        ' ButtonOpenTemplate
        ButtonOpenTemplate.BackgroundImage = CType(resources.GetObject("ButtonOpenTemplate.BackgroundImage"), Image)
        ButtonOpenTemplate.BackgroundImageLayout = ImageLayout.Zoom
        ButtonOpenTemplate.Dock = DockStyle.Fill
        ButtonOpenTemplate.FlatStyle = FlatStyle.Flat
        ButtonOpenTemplate.Location = New Point(38, 0)
        ButtonOpenTemplate.Margin = New Padding(0)
        ButtonOpenTemplate.Name = "ButtonOpenTemplate"
        ButtonOpenTemplate.Size = New Size(38, 66)
        ButtonOpenTemplate.TabIndex = 0
        ButtonOpenTemplate.UseVisualStyleBackColor = True
        ' ButtonSaveTemplate
        ButtonSaveTemplate.BackgroundImage = CType(resources.GetObject("ButtonSaveTemplate.BackgroundImage"), Image)
        ButtonSaveTemplate.BackgroundImageLayout = ImageLayout.Zoom
        ButtonSaveTemplate.Dock = DockStyle.Fill
        ButtonSaveTemplate.FlatStyle = FlatStyle.Flat
        ButtonSaveTemplate.Location = New Point(76, 0)
        ButtonSaveTemplate.Margin = New Padding(0)
        ButtonSaveTemplate.Name = "ButtonSaveTemplate"
        ButtonSaveTemplate.Size = New Size(38, 66)
        ButtonSaveTemplate.TabIndex = 1
        ButtonSaveTemplate.UseVisualStyleBackColor = True
        ' ButtonSaveTemplateAs
        ButtonSaveTemplateAs.BackgroundImage = CType(resources.GetObject("ButtonSaveTemplateAs.BackgroundImage"), Image)
        ButtonSaveTemplateAs.BackgroundImageLayout = ImageLayout.Zoom
        ButtonSaveTemplateAs.Dock = DockStyle.Fill
        ButtonSaveTemplateAs.FlatStyle = FlatStyle.Flat
        ButtonSaveTemplateAs.Location = New Point(114, 0)
        ButtonSaveTemplateAs.Margin = New Padding(0)
        ButtonSaveTemplateAs.Name = "ButtonSaveTemplateAs"
        ButtonSaveTemplateAs.Size = New Size(38, 66)
        ButtonSaveTemplateAs.TabIndex = 0
        ButtonSaveTemplateAs.UseVisualStyleBackColor = True
        ' ButtonPrintSheet
        ButtonPrintSheet.BackgroundImage = CType(resources.GetObject("ButtonPrintSheet.BackgroundImage"), Image)
        ButtonPrintSheet.BackgroundImageLayout = ImageLayout.Zoom
        ButtonPrintSheet.CausesValidation = False
        ButtonPrintSheet.Dock = DockStyle.Fill
        ButtonPrintSheet.FlatStyle = FlatStyle.Flat
        ButtonPrintSheet.Location = New Point(268, 2)
        ButtonPrintSheet.Margin = New Padding(2)
        ButtonPrintSheet.Name = PrintCommandButtonName
        ButtonPrintSheet.Size = New Size(34, 62)
        ButtonPrintSheet.TabIndex = 5
        ButtonPrintSheet.UseVisualStyleBackColor = True
        ' ButtonExportToPdf
        ButtonExportToPdf.BackgroundImage = CType(resources.GetObject("ButtonExportToPdf.BackgroundImage"), Image)
        ButtonExportToPdf.BackgroundImageLayout = ImageLayout.Zoom
        ButtonExportToPdf.CausesValidation = False
        ButtonExportToPdf.Dock = DockStyle.Fill
        ButtonExportToPdf.FlatStyle = FlatStyle.Flat
        ButtonExportToPdf.Location = New Point(192, 2)
        ButtonExportToPdf.Margin = New Padding(2)
        ButtonExportToPdf.Name = PdfExportPreferredButtonName
        ButtonExportToPdf.Size = New Size(34, 62)
        ButtonExportToPdf.TabIndex = 14
        ButtonExportToPdf.UseVisualStyleBackColor = True
        ' ButtonOpenAutoSaveRecovery
        ButtonOpenAutoSaveRecovery.BackgroundImage = CType(resources.GetObject("ButtonOpenAutoSaveRecovery.BackgroundImage"), Image)
        ButtonOpenAutoSaveRecovery.BackgroundImageLayout = ImageLayout.Stretch
        ButtonOpenAutoSaveRecovery.CausesValidation = False
        ButtonOpenAutoSaveRecovery.Dock = DockStyle.Fill
        ButtonOpenAutoSaveRecovery.FlatStyle = FlatStyle.Flat
        ButtonOpenAutoSaveRecovery.Location = New Point(306, 2)
        ButtonOpenAutoSaveRecovery.Margin = New Padding(2)
        ButtonOpenAutoSaveRecovery.Name = "ButtonOpenAutoSaveRecovery"
        ButtonOpenAutoSaveRecovery.Size = New Size(39, 62)
        ButtonOpenAutoSaveRecovery.TabIndex = 4
        ButtonOpenAutoSaveRecovery.UseVisualStyleBackColor = True
        ' ButtonSaveCorrectionMapPdf
        ButtonSaveCorrectionMapPdf.BackgroundImage = CType(resources.GetObject("ButtonSaveCorrectionMapPdf.BackgroundImage"), Image)
        ButtonSaveCorrectionMapPdf.BackgroundImageLayout = ImageLayout.Zoom
        ButtonSaveCorrectionMapPdf.CausesValidation = False
        ButtonSaveCorrectionMapPdf.Dock = DockStyle.Fill
        ButtonSaveCorrectionMapPdf.FlatStyle = FlatStyle.Flat
        ButtonSaveCorrectionMapPdf.Location = New Point(235, 2)
        ButtonSaveCorrectionMapPdf.Margin = New Padding(7, 2, 2, 2)
        ButtonSaveCorrectionMapPdf.Name = CorrectionMapPdfButtonName
        ButtonSaveCorrectionMapPdf.Size = New Size(29, 62)
        ButtonSaveCorrectionMapPdf.TabIndex = 15
        ButtonSaveCorrectionMapPdf.Text = "="
        ButtonSaveCorrectionMapPdf.UseVisualStyleBackColor = True
        ' TableLayoutPanel11
        TableLayoutPanel11.BackColor = Color.Gray
        TableLayoutPanel11.ColumnCount = 4
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel11.Controls.Add(ButtonTogglePageInheritance, 3, 0)
        TableLayoutPanel11.Controls.Add(ButtonPublishSingleCorrectionMap, 2, 0)
        TableLayoutPanel11.Controls.Add(ButtonFloatingMagnifier, 0, 0)
        TableLayoutPanel11.Dock = DockStyle.Fill
        TableLayoutPanel11.Location = New Point(1055, 2)
        TableLayoutPanel11.Margin = New Padding(2)
        TableLayoutPanel11.Name = "TableLayoutPanel11"
        TableLayoutPanel11.RowCount = 1
        TableLayoutPanel11.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel11.RowStyles.Add(New RowStyle(SizeType.Absolute, 79F))
        TableLayoutPanel11.Size = New Size(349, 80)
        TableLayoutPanel11.TabIndex = 7
        ' ButtonTogglePageInheritance
        ButtonTogglePageInheritance.BackColor = Color.Transparent
        ButtonTogglePageInheritance.BackgroundImage = CType(resources.GetObject("ButtonTogglePageInheritance.BackgroundImage"), Image)
        ButtonTogglePageInheritance.BackgroundImageLayout = ImageLayout.Center
        ButtonTogglePageInheritance.CausesValidation = False
        ButtonTogglePageInheritance.Dock = DockStyle.Fill
        ButtonTogglePageInheritance.FlatStyle = FlatStyle.Flat
        ButtonTogglePageInheritance.Location = New Point(263, 2)
        ButtonTogglePageInheritance.Margin = New Padding(2)
        ButtonTogglePageInheritance.Name = "ButtonTogglePageInheritance"
        ButtonTogglePageInheritance.Size = New Size(84, 76)
        ButtonTogglePageInheritance.TabIndex = 13
        ButtonTogglePageInheritance.UseVisualStyleBackColor = False
        ' ButtonPublishSingleCorrectionMap
        ButtonPublishSingleCorrectionMap.BackColor = Color.Transparent
        ButtonPublishSingleCorrectionMap.BackgroundImage = CType(resources.GetObject("ButtonPublishSingleCorrectionMap.BackgroundImage"), Image)
        ButtonPublishSingleCorrectionMap.BackgroundImageLayout = ImageLayout.Center
        ButtonPublishSingleCorrectionMap.CausesValidation = False
        ButtonPublishSingleCorrectionMap.Dock = DockStyle.Fill
        ButtonPublishSingleCorrectionMap.FlatStyle = FlatStyle.Flat
        ButtonPublishSingleCorrectionMap.Location = New Point(176, 2)
        ButtonPublishSingleCorrectionMap.Margin = New Padding(2)
        ButtonPublishSingleCorrectionMap.Name = "ButtonPublishSingleCorrectionMap"
        ButtonPublishSingleCorrectionMap.Size = New Size(83, 76)
        ButtonPublishSingleCorrectionMap.TabIndex = 16
        ButtonPublishSingleCorrectionMap.UseVisualStyleBackColor = False
        ' ButtonFloatingMagnifier
        ButtonFloatingMagnifier.BackColor = Color.Tan
        ButtonFloatingMagnifier.BackgroundImage = CType(resources.GetObject("ButtonFloatingMagnifier.BackgroundImage"), Image)
        ButtonFloatingMagnifier.BackgroundImageLayout = ImageLayout.Zoom
        ButtonFloatingMagnifier.CausesValidation = False
        ButtonFloatingMagnifier.Dock = DockStyle.Fill
        ButtonFloatingMagnifier.FlatStyle = FlatStyle.Flat
        ButtonFloatingMagnifier.Location = New Point(2, 2)
        ButtonFloatingMagnifier.Margin = New Padding(2)
        ButtonFloatingMagnifier.Name = "ButtonFloatingMagnifier"
        ButtonFloatingMagnifier.Size = New Size(83, 76)
        ButtonFloatingMagnifier.TabIndex = 15
        ButtonFloatingMagnifier.UseVisualStyleBackColor = False
        ' TableLayoutPanel10
        TableLayoutPanel10.BackColor = Color.Gray
        TableLayoutPanel10.ColumnCount = 8
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel10.Controls.Add(ButtonSendToBack, 6, 0)
        TableLayoutPanel10.Controls.Add(ButtonBringToFront, 5, 0)
        TableLayoutPanel10.Controls.Add(ButtonDelete, 4, 0)
        TableLayoutPanel10.Controls.Add(ButtonDuplicate, 3, 0)
        TableLayoutPanel10.Controls.Add(ButtonPaste, 2, 0)
        TableLayoutPanel10.Controls.Add(ButtonCopy, 1, 0)
        TableLayoutPanel10.Controls.Add(ButtonCut, 0, 0)
        TableLayoutPanel10.Dock = DockStyle.Fill
        TableLayoutPanel10.Location = New Point(704, 2)
        TableLayoutPanel10.Margin = New Padding(2)
        TableLayoutPanel10.Name = "TableLayoutPanel10"
        TableLayoutPanel10.RowCount = 1
        TableLayoutPanel10.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel10.Size = New Size(347, 80)
        TableLayoutPanel10.TabIndex = 6
        ' ButtonSendToBack
        ButtonSendToBack.BackgroundImage = CType(resources.GetObject("ButtonSendToBack.BackgroundImage"), Image)
        ButtonSendToBack.BackgroundImageLayout = ImageLayout.Zoom
        ButtonSendToBack.CausesValidation = False
        ButtonSendToBack.Dock = DockStyle.Fill
        ButtonSendToBack.FlatStyle = FlatStyle.Flat
        ButtonSendToBack.Location = New Point(260, 2)
        ButtonSendToBack.Margin = New Padding(2)
        ButtonSendToBack.Name = "ButtonSendToBack"
        ButtonSendToBack.Size = New Size(39, 76)
        ButtonSendToBack.TabIndex = 12
        ButtonSendToBack.UseVisualStyleBackColor = True
        ' ButtonBringToFront
        ButtonBringToFront.BackgroundImage = CType(resources.GetObject("ButtonBringToFront.BackgroundImage"), Image)
        ButtonBringToFront.BackgroundImageLayout = ImageLayout.Zoom
        ButtonBringToFront.CausesValidation = False
        ButtonBringToFront.Dock = DockStyle.Fill
        ButtonBringToFront.FlatStyle = FlatStyle.Flat
        ButtonBringToFront.Location = New Point(217, 2)
        ButtonBringToFront.Margin = New Padding(2)
        ButtonBringToFront.Name = "ButtonBringToFront"
        ButtonBringToFront.Size = New Size(39, 76)
        ButtonBringToFront.TabIndex = 11
        ButtonBringToFront.UseVisualStyleBackColor = True
        ' ButtonDelete
        ButtonDelete.BackgroundImage = CType(resources.GetObject("ButtonDelete.BackgroundImage"), Image)
        ButtonDelete.BackgroundImageLayout = ImageLayout.Zoom
        ButtonDelete.CausesValidation = False
        ButtonDelete.Dock = DockStyle.Fill
        ButtonDelete.FlatStyle = FlatStyle.Flat
        ButtonDelete.Location = New Point(174, 2)
        ButtonDelete.Margin = New Padding(2)
        ButtonDelete.Name = "ButtonDelete"
        ButtonDelete.Size = New Size(39, 76)
        ButtonDelete.TabIndex = 10
        ButtonDelete.UseVisualStyleBackColor = True
        ' ButtonDuplicate
        ButtonDuplicate.BackgroundImage = CType(resources.GetObject("ButtonDuplicate.BackgroundImage"), Image)
        ButtonDuplicate.BackgroundImageLayout = ImageLayout.Zoom
        ButtonDuplicate.CausesValidation = False
        ButtonDuplicate.Dock = DockStyle.Fill
        ButtonDuplicate.FlatStyle = FlatStyle.Flat
        ButtonDuplicate.Location = New Point(131, 2)
        ButtonDuplicate.Margin = New Padding(2)
        ButtonDuplicate.Name = "ButtonDuplicate"
        ButtonDuplicate.Size = New Size(39, 76)
        ButtonDuplicate.TabIndex = 9
        ButtonDuplicate.UseVisualStyleBackColor = True
        ' ButtonPaste
        ButtonPaste.BackgroundImage = CType(resources.GetObject("ButtonPaste.BackgroundImage"), Image)
        ButtonPaste.BackgroundImageLayout = ImageLayout.Zoom
        ButtonPaste.CausesValidation = False
        ButtonPaste.Dock = DockStyle.Fill
        ButtonPaste.FlatStyle = FlatStyle.Flat
        ButtonPaste.Location = New Point(88, 2)
        ButtonPaste.Margin = New Padding(2)
        ButtonPaste.Name = "ButtonPaste"
        ButtonPaste.Size = New Size(39, 76)
        ButtonPaste.TabIndex = 8
        ButtonPaste.UseVisualStyleBackColor = True
        ' ButtonCopy
        ButtonCopy.BackgroundImage = CType(resources.GetObject("ButtonCopy.BackgroundImage"), Image)
        ButtonCopy.BackgroundImageLayout = ImageLayout.Zoom
        ButtonCopy.CausesValidation = False
        ButtonCopy.Dock = DockStyle.Fill
        ButtonCopy.FlatStyle = FlatStyle.Flat
        ButtonCopy.Location = New Point(45, 2)
        ButtonCopy.Margin = New Padding(2)
        ButtonCopy.Name = "ButtonCopy"
        ButtonCopy.Size = New Size(39, 76)
        ButtonCopy.TabIndex = 7
        ButtonCopy.UseVisualStyleBackColor = True
        ' ButtonCut
        ButtonCut.BackgroundImage = CType(resources.GetObject("ButtonCut.BackgroundImage"), Image)
        ButtonCut.BackgroundImageLayout = ImageLayout.Zoom
        ButtonCut.CausesValidation = False
        ButtonCut.Dock = DockStyle.Fill
        ButtonCut.FlatStyle = FlatStyle.Flat
        ButtonCut.Location = New Point(2, 2)
        ButtonCut.Margin = New Padding(2)
        ButtonCut.Name = "ButtonCut"
        ButtonCut.Size = New Size(39, 76)
        ButtonCut.TabIndex = 6
        ButtonCut.UseVisualStyleBackColor = True
        ' TableLayoutPanel8
        TableLayoutPanel8.BackColor = Color.Gray
        TableLayoutPanel8.ColumnCount = 5
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 19.999994F))
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20.000008F))
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel8.Controls.Add(ButtonUndo, 0, 0)
        TableLayoutPanel8.Controls.Add(ButtonRedo, 1, 0)
        TableLayoutPanel8.Controls.Add(TableLayoutPanel5, 3, 0)
        TableLayoutPanel8.Dock = DockStyle.Fill
        TableLayoutPanel8.Location = New Point(353, 2)
        TableLayoutPanel8.Margin = New Padding(2)
        TableLayoutPanel8.Name = "TableLayoutPanel8"
        TableLayoutPanel8.RowCount = 1
        TableLayoutPanel8.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel8.Size = New Size(347, 80)
        TableLayoutPanel8.TabIndex = 4
        ' ButtonUndo
        ButtonUndo.BackgroundImage = CType(resources.GetObject("ButtonUndo.BackgroundImage"), Image)
        ButtonUndo.BackgroundImageLayout = ImageLayout.Center
        ButtonUndo.CausesValidation = False
        ButtonUndo.Dock = DockStyle.Fill
        ButtonUndo.FlatStyle = FlatStyle.Flat
        ButtonUndo.Location = New Point(2, 2)
        ButtonUndo.Margin = New Padding(2)
        ButtonUndo.Name = "ButtonUndo"
        ButtonUndo.Size = New Size(65, 76)
        ButtonUndo.TabIndex = 5
        ButtonUndo.UseVisualStyleBackColor = True
        ' ButtonRedo
        ButtonRedo.BackgroundImage = CType(resources.GetObject("ButtonRedo.BackgroundImage"), Image)
        ButtonRedo.BackgroundImageLayout = ImageLayout.Center
        ButtonRedo.CausesValidation = False
        ButtonRedo.Dock = DockStyle.Fill
        ButtonRedo.FlatStyle = FlatStyle.Flat
        ButtonRedo.Location = New Point(71, 2)
        ButtonRedo.Margin = New Padding(2)
        ButtonRedo.Name = "ButtonRedo"
        ButtonRedo.Size = New Size(65, 76)
        ButtonRedo.TabIndex = 4
        ButtonRedo.UseVisualStyleBackColor = True
        ' TableLayoutPanel5
        TableLayoutPanel5.ColumnCount = 3
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 80F))
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        TableLayoutPanel5.Dock = DockStyle.Fill
        TableLayoutPanel5.Location = New Point(209, 2)
        TableLayoutPanel5.Margin = New Padding(2)
        TableLayoutPanel5.Name = "TableLayoutPanel5"
        TableLayoutPanel5.RowCount = 3
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 10.526316F))
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 84.210526F))
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 5.263158F))
        TableLayoutPanel5.Size = New Size(65, 76)
        TableLayoutPanel5.TabIndex = 5
        ' LabelTopWorkspaceResizeHandle
        LabelTopWorkspaceResizeHandle.BackColor = Color.Gray
        LabelTopWorkspaceResizeHandle.Dock = DockStyle.Bottom
        LabelTopWorkspaceResizeHandle.Location = New Point(0, 218)
        LabelTopWorkspaceResizeHandle.Margin = New Padding(2, 0, 2, 0)
        LabelTopWorkspaceResizeHandle.Name = "LabelTopWorkspaceResizeHandle"
        LabelTopWorkspaceResizeHandle.Size = New Size(1410, 8)
        LabelTopWorkspaceResizeHandle.TabIndex = 0
        ' ButtonAIJsonGenerator
        ButtonAIJsonGenerator.BackColor = Color.Silver
        ButtonAIJsonGenerator.BackgroundImage = CType(resources.GetObject("ButtonAIJsonGenerator.BackgroundImage"), Image)
        ButtonAIJsonGenerator.BackgroundImageLayout = ImageLayout.Zoom
        ButtonAIJsonGenerator.Dock = DockStyle.Fill
        ButtonAIJsonGenerator.Location = New Point(2, 428)
        ButtonAIJsonGenerator.Margin = New Padding(2)
        ButtonAIJsonGenerator.Name = "ButtonAIJsonGenerator"
        ButtonAIJsonGenerator.Size = New Size(287, 67)
        ButtonAIJsonGenerator.TabIndex = 3
        ButtonAIJsonGenerator.UseVisualStyleBackColor = False
        ' PanelBottom
        PanelBottom.BackColor = Color.Gray
        PanelBottom.Controls.Add(TableLayoutPanel1)
        PanelBottom.Dock = DockStyle.Bottom
        PanelBottom.Location = New Point(0, 802)
        PanelBottom.Margin = New Padding(2)
        PanelBottom.Name = "PanelBottom"
        PanelBottom.Size = New Size(1410, 72)
        PanelBottom.TabIndex = 1
        ' TableLayoutPanel1
        TableLayoutPanel1.ColumnCount = 4
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel1.Controls.Add(TableLayoutPanel2, 0, 0)
        TableLayoutPanel1.Controls.Add(chkTutorialKeystrokes, 1, 0)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Margin = New Padding(2)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(1410, 72)
        TableLayoutPanel1.TabIndex = 0
        ' TableLayoutPanel2
        TableLayoutPanel2.ColumnCount = 3
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333321F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333321F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333321F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel2.Controls.Add(PictureBoxAlt, 0, 0)
        TableLayoutPanel2.Controls.Add(PictureBoxctrl, 1, 0)
        TableLayoutPanel2.Controls.Add(PictureBoxshift, 2, 0)
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.Location = New Point(2, 2)
        TableLayoutPanel2.Margin = New Padding(2)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        TableLayoutPanel2.RowCount = 1
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel2.Size = New Size(348, 68)
        TableLayoutPanel2.TabIndex = 0
        ' PictureBoxAlt
        PictureBoxAlt.BackgroundImageLayout = ImageLayout.Zoom
        PictureBoxAlt.BorderStyle = BorderStyle.FixedSingle
        PictureBoxAlt.Dock = DockStyle.Fill
        PictureBoxAlt.Location = New Point(2, 2)
        PictureBoxAlt.Margin = New Padding(2)
        PictureBoxAlt.Name = "PictureBoxAlt"
        PictureBoxAlt.Size = New Size(112, 64)
        PictureBoxAlt.TabIndex = 2
        PictureBoxAlt.TabStop = False
        ' PictureBoxctrl
        PictureBoxctrl.BackgroundImageLayout = ImageLayout.Zoom
        PictureBoxctrl.BorderStyle = BorderStyle.FixedSingle
        PictureBoxctrl.Dock = DockStyle.Fill
        PictureBoxctrl.Location = New Point(118, 2)
        PictureBoxctrl.Margin = New Padding(2)
        PictureBoxctrl.Name = "PictureBoxctrl"
        PictureBoxctrl.Size = New Size(112, 64)
        PictureBoxctrl.TabIndex = 0
        PictureBoxctrl.TabStop = False
        ' PictureBoxshift
        PictureBoxshift.BackgroundImageLayout = ImageLayout.Stretch
        PictureBoxshift.BorderStyle = BorderStyle.FixedSingle
        PictureBoxshift.Dock = DockStyle.Fill
        PictureBoxshift.Location = New Point(234, 2)
        PictureBoxshift.Margin = New Padding(2)
        PictureBoxshift.Name = "PictureBoxshift"
        PictureBoxshift.Size = New Size(112, 64)
        PictureBoxshift.TabIndex = 1
        PictureBoxshift.TabStop = False
        ' chkTutorialKeystrokes
        chkTutorialKeystrokes.AutoSize = True
        chkTutorialKeystrokes.Dock = DockStyle.Fill
        chkTutorialKeystrokes.Location = New Point(355, 3)
        chkTutorialKeystrokes.Name = "chkTutorialKeystrokes"
        chkTutorialKeystrokes.Size = New Size(346, 66)
        chkTutorialKeystrokes.TabIndex = 1
        chkTutorialKeystrokes.Text = "Show Keystrokes"
        chkTutorialKeystrokes.UseVisualStyleBackColor = True
        ' PanelLeft
        PanelLeft.BackColor = Color.FromArgb(64, 64, 64)
        PanelLeft.Controls.Add(TableLayoutPanel4)
        PanelLeft.Dock = DockStyle.Left
        PanelLeft.Location = New Point(0, 226)
        PanelLeft.Margin = New Padding(2)
        PanelLeft.Name = "PanelLeft"
        PanelLeft.Size = New Size(317, 576)
        PanelLeft.TabIndex = 2
        ' TableLayoutPanel4
        TableLayoutPanel4.BackColor = Color.FromArgb(64, 64, 64)
        TableLayoutPanel4.ColumnCount = 2
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 22F))
        TableLayoutPanel4.Controls.Add(LabelLeftWorkspaceResizeHandle, 1, 0)
        TableLayoutPanel4.Controls.Add(PanelLeftToolboxHost, 0, 0)
        TableLayoutPanel4.Dock = DockStyle.Fill
        TableLayoutPanel4.Location = New Point(0, 0)
        TableLayoutPanel4.Margin = New Padding(2)
        TableLayoutPanel4.Name = "TableLayoutPanel4"
        TableLayoutPanel4.RowCount = 1
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel4.Size = New Size(317, 576)
        TableLayoutPanel4.TabIndex = 0
        ' LabelLeftWorkspaceResizeHandle
        LabelLeftWorkspaceResizeHandle.AutoSize = True
        LabelLeftWorkspaceResizeHandle.BackColor = Color.Gray
        LabelLeftWorkspaceResizeHandle.Dock = DockStyle.Fill
        LabelLeftWorkspaceResizeHandle.Location = New Point(297, 0)
        LabelLeftWorkspaceResizeHandle.Margin = New Padding(2, 0, 2, 0)
        LabelLeftWorkspaceResizeHandle.Name = "LabelLeftWorkspaceResizeHandle"
        LabelLeftWorkspaceResizeHandle.Size = New Size(18, 576)
        LabelLeftWorkspaceResizeHandle.TabIndex = 0
        ' PanelLeftToolboxHost
        PanelLeftToolboxHost.BackColor = Color.FromArgb(64, 64, 64)
        PanelLeftToolboxHost.Controls.Add(TableLayoutPanel12)
        PanelLeftToolboxHost.Dock = DockStyle.Fill
        PanelLeftToolboxHost.Location = New Point(2, 2)
        PanelLeftToolboxHost.Margin = New Padding(2)
        PanelLeftToolboxHost.Name = "PanelLeftToolboxHost"
        PanelLeftToolboxHost.Size = New Size(291, 572)
        PanelLeftToolboxHost.TabIndex = 1
        ' TableLayoutPanel12
        TableLayoutPanel12.BackColor = SystemColors.AppWorkspace
        TableLayoutPanel12.ColumnCount = 1
        TableLayoutPanel12.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel12.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel12.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 15F))
        TableLayoutPanel12.Controls.Add(ButtonAIJsonGenerator, 0, 6)
        TableLayoutPanel12.Controls.Add(ButtonQuestionBankManager, 0, 2)
        TableLayoutPanel12.Controls.Add(ButtonQuestionPaper, 0, 0)
        TableLayoutPanel12.Controls.Add(ButtonAnswerSheet, 0, 1)
        TableLayoutPanel12.Controls.Add(ButtonProgramPreferences, 0, 7)
        TableLayoutPanel12.Controls.Add(ButtonStudentsManager, 0, 3)
        TableLayoutPanel12.Controls.Add(ButtonOpenLocalGradingServer, 0, 5)
        TableLayoutPanel12.Controls.Add(ButtonReports, 0, 4)
        TableLayoutPanel12.Dock = DockStyle.Fill
        TableLayoutPanel12.Location = New Point(0, 0)
        TableLayoutPanel12.Margin = New Padding(2)
        TableLayoutPanel12.Name = "TableLayoutPanel12"
        TableLayoutPanel12.RowCount = 8
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 12.5F))
        TableLayoutPanel12.Size = New Size(291, 572)
        TableLayoutPanel12.TabIndex = 5
        ' ButtonQuestionBankManager
        ButtonQuestionBankManager.BackColor = SystemColors.AppWorkspace
        ButtonQuestionBankManager.BackgroundImage = CType(resources.GetObject("ButtonQuestionBankManager.BackgroundImage"), Image)
        ButtonQuestionBankManager.BackgroundImageLayout = ImageLayout.Zoom
        ButtonQuestionBankManager.Dock = DockStyle.Fill
        ButtonQuestionBankManager.ImageAlign = ContentAlignment.MiddleRight
        ButtonQuestionBankManager.Location = New Point(7, 149)
        ButtonQuestionBankManager.Margin = New Padding(7)
        ButtonQuestionBankManager.Name = "ButtonQuestionBankManager"
        ButtonQuestionBankManager.Size = New Size(277, 57)
        ButtonQuestionBankManager.TabIndex = 4
        ButtonQuestionBankManager.UseVisualStyleBackColor = False
        ' ButtonQuestionPaper
        ButtonQuestionPaper.BackColor = SystemColors.AppWorkspace
        ButtonQuestionPaper.BackgroundImage = CType(resources.GetObject("ButtonQuestionPaper.BackgroundImage"), Image)
        ButtonQuestionPaper.BackgroundImageLayout = ImageLayout.Zoom
        ButtonQuestionPaper.Dock = DockStyle.Fill
        ButtonQuestionPaper.ImageAlign = ContentAlignment.MiddleRight
        ButtonQuestionPaper.Location = New Point(7, 7)
        ButtonQuestionPaper.Margin = New Padding(7)
        ButtonQuestionPaper.Name = "ButtonQuestionPaper"
        ButtonQuestionPaper.Size = New Size(277, 57)
        ButtonQuestionPaper.TabIndex = 2
        ButtonQuestionPaper.UseVisualStyleBackColor = False
        ' ButtonAnswerSheet
        ButtonAnswerSheet.BackColor = Color.Gray
        ButtonAnswerSheet.BackgroundImage = CType(resources.GetObject("ButtonAnswerSheet.BackgroundImage"), Image)
        ButtonAnswerSheet.BackgroundImageLayout = ImageLayout.Zoom
        ButtonAnswerSheet.Dock = DockStyle.Fill
        ButtonAnswerSheet.ImageAlign = ContentAlignment.MiddleRight
        ButtonAnswerSheet.Location = New Point(7, 78)
        ButtonAnswerSheet.Margin = New Padding(7)
        ButtonAnswerSheet.Name = "ButtonAnswerSheet"
        ButtonAnswerSheet.Size = New Size(277, 57)
        ButtonAnswerSheet.TabIndex = 3
        ButtonAnswerSheet.UseVisualStyleBackColor = False
        ' ButtonProgramPreferences
        ButtonProgramPreferences.BackColor = Color.Gray
        ButtonProgramPreferences.BackgroundImage = CType(resources.GetObject("ButtonProgramPreferences.BackgroundImage"), Image)
        ButtonProgramPreferences.BackgroundImageLayout = ImageLayout.Zoom
        ButtonProgramPreferences.Dock = DockStyle.Fill
        ButtonProgramPreferences.ImageAlign = ContentAlignment.MiddleRight
        ButtonProgramPreferences.Location = New Point(7, 504)
        ButtonProgramPreferences.Margin = New Padding(7)
        ButtonProgramPreferences.Name = "ButtonProgramPreferences"
        ButtonProgramPreferences.Size = New Size(277, 61)
        ButtonProgramPreferences.TabIndex = 5
        ButtonProgramPreferences.UseVisualStyleBackColor = False
        ' ButtonStudentsManager
        ButtonStudentsManager.BackColor = Color.Gray
        ButtonStudentsManager.BackgroundImage = CType(resources.GetObject("ButtonStudentsManager.BackgroundImage"), Image)
        ButtonStudentsManager.BackgroundImageLayout = ImageLayout.Zoom
        ButtonStudentsManager.Dock = DockStyle.Fill
        ButtonStudentsManager.ImageAlign = ContentAlignment.MiddleRight
        ButtonStudentsManager.Location = New Point(7, 170)
        ButtonStudentsManager.Margin = New Padding(7)
        ButtonStudentsManager.Name = "ButtonStudentsManager"
        ButtonStudentsManager.Size = New Size(277, 57)
        ButtonStudentsManager.TabIndex = 1
        ButtonStudentsManager.UseVisualStyleBackColor = False
        ' ButtonOpenLocalGradingServer
        ButtonOpenLocalGradingServer.BackColor = Color.Gray
        ButtonOpenLocalGradingServer.BackgroundImage = CType(resources.GetObject("ButtonOpenLocalGradingServer.BackgroundImage"), Image)
        ButtonOpenLocalGradingServer.BackgroundImageLayout = ImageLayout.Zoom
        ButtonOpenLocalGradingServer.Dock = DockStyle.Fill
        ButtonOpenLocalGradingServer.ImageAlign = ContentAlignment.MiddleRight
        ButtonOpenLocalGradingServer.Location = New Point(7, 362)
        ButtonOpenLocalGradingServer.Margin = New Padding(7)
        ButtonOpenLocalGradingServer.Name = "ButtonOpenLocalGradingServer"
        ButtonOpenLocalGradingServer.Size = New Size(277, 57)
        ButtonOpenLocalGradingServer.TabIndex = 0
        ButtonOpenLocalGradingServer.UseVisualStyleBackColor = False
        ' ButtonReports
        ButtonReports.BackColor = Color.Silver
        ButtonReports.BackgroundImage = CType(resources.GetObject("ButtonReports.BackgroundImage"), Image)
        ButtonReports.BackgroundImageLayout = ImageLayout.Zoom
        ButtonReports.Dock = DockStyle.Fill
        ButtonReports.ImageAlign = ContentAlignment.MiddleRight
        ButtonReports.Location = New Point(7, 291)
        ButtonReports.Margin = New Padding(7)
        ButtonReports.Name = "ButtonReports"
        ButtonReports.Size = New Size(277, 57)
        ButtonReports.TabIndex = 6
        ButtonReports.UseVisualStyleBackColor = False
        ' PanelRight
        PanelRight.BackColor = Color.FromArgb(64, 64, 64)
        PanelRight.Controls.Add(TableLayoutPanel3)
        PanelRight.Dock = DockStyle.Right
        PanelRight.Location = New Point(1004, 226)
        PanelRight.Margin = New Padding(2)
        PanelRight.Name = "PanelRight"
        PanelRight.Padding = New Padding(6)
        PanelRight.Size = New Size(406, 576)
        PanelRight.TabIndex = 3
        ' TableLayoutPanel3
        TableLayoutPanel3.ColumnCount = 2
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 22F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel3.Controls.Add(LabelRightWorkspaceResizeHandle, 0, 0)
        TableLayoutPanel3.Controls.Add(TableLayoutPanel13, 1, 0)
        TableLayoutPanel3.Dock = DockStyle.Fill
        TableLayoutPanel3.Location = New Point(6, 6)
        TableLayoutPanel3.Margin = New Padding(2)
        TableLayoutPanel3.Name = "TableLayoutPanel3"
        TableLayoutPanel3.RowCount = 1
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel3.Size = New Size(394, 564)
        TableLayoutPanel3.TabIndex = 0
        ' LabelRightWorkspaceResizeHandle
        LabelRightWorkspaceResizeHandle.AutoSize = True
        LabelRightWorkspaceResizeHandle.BackColor = Color.Gray
        LabelRightWorkspaceResizeHandle.Dock = DockStyle.Fill
        LabelRightWorkspaceResizeHandle.Location = New Point(2, 0)
        LabelRightWorkspaceResizeHandle.Margin = New Padding(2, 0, 2, 0)
        LabelRightWorkspaceResizeHandle.Name = "LabelRightWorkspaceResizeHandle"
        LabelRightWorkspaceResizeHandle.Size = New Size(18, 564)
        LabelRightWorkspaceResizeHandle.TabIndex = 0
        ' TableLayoutPanel13
        TableLayoutPanel13.ColumnCount = 1
        TableLayoutPanel13.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel13.Controls.Add(PanelRightInspectorHost, 0, 0)
        TableLayoutPanel13.Controls.Add(Panel1, 0, 1)
        TableLayoutPanel13.Dock = DockStyle.Fill
        TableLayoutPanel13.Location = New Point(24, 2)
        TableLayoutPanel13.Margin = New Padding(2)
        TableLayoutPanel13.Name = "TableLayoutPanel13"
        TableLayoutPanel13.RowCount = 2
        TableLayoutPanel13.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel13.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel13.Size = New Size(368, 560)
        TableLayoutPanel13.TabIndex = 1
        ' PanelRightInspectorHost
        PanelRightInspectorHost.BackColor = Color.FromArgb(64, 64, 64)
        PanelRightInspectorHost.Dock = DockStyle.Fill
        PanelRightInspectorHost.Location = New Point(2, 2)
        PanelRightInspectorHost.Margin = New Padding(2)
        PanelRightInspectorHost.Name = "PanelRightInspectorHost"
        PanelRightInspectorHost.Size = New Size(364, 276)
        PanelRightInspectorHost.TabIndex = 1
        ' Panel1
        Panel1.BackColor = Color.FromArgb(64, 64, 64)
        Panel1.Dock = DockStyle.Fill
        Panel1.Location = New Point(2, 282)
        Panel1.Margin = New Padding(2)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(364, 276)
        Panel1.TabIndex = 2
        ' PanelWorkspace
        PanelWorkspace.BackColor = SystemColors.ControlDark
        PanelWorkspace.BackgroundImageLayout = ImageLayout.Zoom
        PanelWorkspace.BorderStyle = BorderStyle.FixedSingle
        PanelWorkspace.Dock = DockStyle.Fill
        PanelWorkspace.Location = New Point(317, 226)
        PanelWorkspace.Margin = New Padding(2)
        PanelWorkspace.Name = "PanelWorkspace"
        PanelWorkspace.Size = New Size(687, 576)
        PanelWorkspace.TabIndex = 4
        ' TabPageSheetDesigner
        TabPageSheetDesigner.BackColor = SystemColors.Control
        TabPageSheetDesigner.Location = New Point(0, 0)
        TabPageSheetDesigner.Name = "TabPageSheetDesigner"
        TabPageSheetDesigner.Padding = New Padding(3)
        TabPageSheetDesigner.Size = New Size(699, 856)
        TabPageSheetDesigner.TabIndex = 0
        TabPageSheetDesigner.Text = "TabPage1"
        ' TabPageAnswerKey
        TabPageAnswerKey.BackColor = SystemColors.Control
        TabPageAnswerKey.Location = New Point(0, 0)
        TabPageAnswerKey.Name = "TabPageAnswerKey"
        TabPageAnswerKey.Padding = New Padding(3)
        TabPageAnswerKey.Size = New Size(699, 856)
        TabPageAnswerKey.TabIndex = 1
        TabPageAnswerKey.Text = "TabPage2"
        ' FormOMRDesigner
        AutoScaleDimensions = New SizeF(17F, 41F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1410, 874)
        Controls.Add(PanelWorkspace)
        Controls.Add(PanelRight)
        Controls.Add(PanelLeft)
        Controls.Add(PanelBottom)
        Controls.Add(PanelTop)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(2)
        Name = "FormOMRDesigner"
        StartPosition = FormStartPosition.CenterScreen
        Text = "OMR Sheet Designer"
        WindowState = FormWindowState.Maximized
        PanelTop.ResumeLayout(False)
        TableLayoutPanel6.ResumeLayout(False)
        TableLayoutPanel7.ResumeLayout(False)
        TableLayoutPanel9.ResumeLayout(False)
        TableLayoutPanel11.ResumeLayout(False)
        TableLayoutPanel10.ResumeLayout(False)
        TableLayoutPanel8.ResumeLayout(False)
        PanelBottom.ResumeLayout(False)
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        TableLayoutPanel2.ResumeLayout(False)
        CType(PictureBoxAlt, ComponentModel.ISupportInitialize).EndInit()
        CType(PictureBoxctrl, ComponentModel.ISupportInitialize).EndInit()
        CType(PictureBoxshift, ComponentModel.ISupportInitialize).EndInit()
        PanelLeft.ResumeLayout(False)
        TableLayoutPanel4.ResumeLayout(False)
        TableLayoutPanel4.PerformLayout()
        PanelLeftToolboxHost.ResumeLayout(False)
        TableLayoutPanel12.ResumeLayout(False)
        PanelRight.ResumeLayout(False)
        TableLayoutPanel3.ResumeLayout(False)
        TableLayoutPanel3.PerformLayout()
        TableLayoutPanel13.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
