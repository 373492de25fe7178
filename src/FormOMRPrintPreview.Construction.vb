' Builds and runs the OMR print preview window. The constructor checks the printable HTML, stores
' the optional content, repair and refresh delegates, then builds four stacked top bars (command
' bar, student selection bar, preview tools), a status label and a WebView2 host, and wires every
' event handler once all controls exist. The grade and class combos are owner-drawn so their
' stored English "all" captions can be shown in the current language, and a language-change
' subscription re-applies captions until FormClosed detaches it. LoadStudentPrintSelection resets
' the three student lists and the current index, loads and sorts active students, then repopulates
' the grade and class lists and candidates with _updatingStudentSelectionUi raised. On close, the
' language hooks are removed, the WebView2 is disposed and temporary print HTML files are cleaned
' up.
Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits Form

    ''' <summary>
    ''' ReadOnly and set only in the constructor, where Nothing becomes String.Empty, so it is never
    ''' Nothing afterwards; whitespace-only text is kept as given.
    ''' </summary>
    Private ReadOnly _questionPaperHtml As String = String.Empty

    ''' <summary>
    ''' Starts as the bubble answer sheet alone until the content selector changes it.
    ''' </summary>
    Private _printContentMode As PrintContentMode = PrintContentMode.BubbleAnswerSheetOnly
    Private _updatingPrintContentUi As Boolean = False
    Private _applyingPrintPreviewLocalization As Boolean = False

    ''' <summary>
    ''' All active students as loaded and sorted by CompareStudentRecords; the three lists are
    ''' ReadOnly, so they are cleared and refilled in place rather than replaced.
    ''' </summary>
    Private ReadOnly _activeStudents As New List(Of StudentRecord)()
    Private ReadOnly _candidateStudents As New List(Of StudentRecord)()
    Private ReadOnly _printStudents As New List(Of StudentRecord)()
    ''' <summary>
    ''' -1 means no current student; LoadStudentPrintSelection resets it to -1 before every reload.
    ''' </summary>
    Private _currentStudentIndex As Integer = -1
    Private _updatingStudentSelectionUi As Boolean = False
    ''' <summary>
    ''' Becomes True only after GetActiveStudents returns without throwing and the sort completes; a
    ''' Nothing result still counts as available with an empty list.
    ''' </summary>
    Private _studentDatabaseAvailable As Boolean = False
    Private _displayingBatchDocument As Boolean = False

    ''' <summary>
    ''' Both start False, matching the Print, zoom and fit buttons, which are created disabled.
    ''' </summary>
    Private _previewReady As Boolean = False
    Private _isPrinting As Boolean = False
    ' Temporary print HTML files; they are deleted when the form closes.
    Private ReadOnly _temporaryPrintHtmlFiles As New List(Of String)()

    ''' <summary>
    ''' Print preview page hosting the WebView2 used as the OMR print pipeline.
    ''' </summary>
    ''' <param name="printHtml">A complete, printable HTML document.</param>
    ''' <param name="printHtmlFactory">
    ''' Optional content factory used by the student selector.
    ''' </param>
    Public Sub New(printHtml As String, Optional printHtmlFactory As Func(Of OMRDataBindingContext, String) = Nothing, Optional questionPaperHtml As String = Nothing, Optional autoRepairMarks As Func(Of Double, Double, Double, Double, Boolean) = Nothing, Optional freshPrintHtml As Func(Of String) = Nothing)
        ' Nothing, empty or whitespace-only HTML throws before any control is built, so no form
        ' instance exists without printable content.
        If String.IsNullOrWhiteSpace(printHtml) Then
            Throw New ArgumentException("Printable HTML is required.", NameOf(printHtml))
        End If

        _printHtml = printHtml
        _printHtmlFactory = printHtmlFactory
        _autoRepairMarks = autoRepairMarks
        _freshPrintHtml = freshPrintHtml
        ' Only Nothing is converted; an empty or whitespace string passes through unchanged.
        _questionPaperHtml = If(questionPaperHtml, String.Empty)

        Text = "OMR Print Preview"
        StartPosition = FormStartPosition.CenterParent
        ' Opens maximized; the 960 × 680 minimum stops the stacked bars from squeezing the preview
        ' host to nothing when restored.
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(960, 680)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.FromArgb(68, 70, 74)
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        ' KeyPreview lets form-level key events see keystrokes before the focused child control
        ' does.
        KeyPreview = True

        ' Command bar.
        PanelCommandBar = New Panel With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .BackColor = Color.FromArgb(242, 242, 242),
            .Padding = New Padding(0)
        }

        ' WrapContents False with AutoScroll True keeps the command controls on one row and
        ' scrolls horizontally on narrow windows; its 42 px plus the 26 px bottom label fit inside
        ' the 72 px command bar.
        FlowCommandControls = New FlowLayoutPanel With {
            .Name = "FlowCommandControls",
            .Dock = DockStyle.Top,
            .Height = 42,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = True,
            .BackColor = Color.FromArgb(242, 242, 242),
            .Padding = New Padding(8, 5, 8, 4)
        }

        LabelPrinter = CreateCaptionLabel("Printer", 10, 8, 56)
        ' The Left and Top values here and on the other command-bar controls are ignored once the
        ' control sits in FlowCommandControls; the flow panel places controls by the order they
        ' are added.
        ComboBoxPrinter = New ComboBox With {
            .Name = "ComboBoxPrinter",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Left = 66,
            .Top = 7,
            .Width = 270,
            .Height = 26,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        ButtonRefreshPrinters = New Button With {
            .Name = "ButtonRefreshPrinters",
            .Text = "Refresh",
            .Left = 342,
            .Top = 6,
            .Width = 72,
            .Height = 28
        }

        LabelCopies = CreateCaptionLabel("Copies", 430, 8, 50)
        ' Copies are limited to 1 through 999 and start at 1, so a zero or negative copy count
        ' cannot be entered.
        NumericCopies = New NumericUpDown With {
            .Name = "NumericCopies",
            .Left = 480,
            .Top = 7,
            .Width = 58,
            .Height = 26,
            .Minimum = 1D,
            .Maximum = 999D,
            .Value = 1D,
            .TextAlign = HorizontalAlignment.Center
        }

        LabelColor = CreateCaptionLabel("Color", 554, 8, 44)
        ComboBoxColorMode = New ComboBox With {
            .Name = "ComboBoxColorMode",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Left = 598,
            .Top = 7,
            .Width = 120,
            .Height = 26
        }
        ComboBoxColorMode.Items.AddRange(New Object() {"Printer default", "Color", "Grayscale"})
        ' Index 0 selects "Printer default", so colour is not forced unless the user picks Color
        ' or Grayscale.
        ComboBoxColorMode.SelectedIndex = 0

        LabelDuplex = CreateCaptionLabel("Sides", 734, 8, 42)
        ComboBoxDuplex = New ComboBox With {
            .Name = "ComboBoxDuplex",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Left = 776,
            .Top = 7,
            .Width = 146,
            .Height = 26
        }
        ComboBoxDuplex.Items.AddRange(New Object() {"One-sided", "Printer default", "Two-sided (long edge)", "Two-sided (short edge)"})
        ' Index 0 here is "One-sided", not "Printer default", so single-sided output is the
        ' starting choice.
        ComboBoxDuplex.SelectedIndex = 0

        LabelGeometry = CreateCaptionLabel("Geometry", 930, 8, 64)
        ComboBoxGeometryMode = New ComboBox With {
            .Name = "ComboBoxGeometryMode",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Left = 994,
            .Top = 7,
            .Width = 190,
            .Height = 26
        }
        ComboBoxGeometryMode.Items.AddRange(New Object() {"OMR exact 100% (printer safe)", "OMR safe scale (legacy)", "Exact 100% (borderless only)"})
        ' Index 0 makes "OMR exact 100% (printer safe)" the starting geometry mode.
        ComboBoxGeometryMode.SelectedIndex = 0

        ButtonAdvancedPrint = New Button With {
            .Name = "ButtonAdvancedPrint",
            .Text = "Advanced...",
            .Left = 938,
            .Top = 6,
            .Width = 96,
            .Height = 28,
            .Enabled = False
        }
        ' This button goes into PanelPreviewTools, not the command bar, and Dock Right pins it to
        ' the right edge of that strip while the zoom controls keep absolute positions on the
        ' left; like Print and Advanced it starts disabled.
        ButtonAutoRepairMarks = New Button With {
            .Name = "ButtonAutoRepairMarks",
            .Text = "Auto-fix marks",
            .Width = 132,
            .Height = 28,
            .Dock = DockStyle.Right,
            .BackColor = Color.FromArgb(240, 214, 248),
            .ForeColor = Color.FromArgb(40, 30, 45),
            .Enabled = False
        }
        ButtonPrint = New Button With {
            .Name = "ButtonPrint",
            .Text = "Print",
            .Left = 1042,
            .Top = 6,
            .Width = 90,
            .Height = 28,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Enabled = False
        }
        ' DialogResult Cancel plus CancelButton below make Esc and this button close the dialog
        ' with DialogResult.Cancel.
        ButtonClose = New Button With {
            .Name = "ButtonClose",
            .Text = "Close",
            .Left = 1140,
            .Top = 6,
            .Width = 80,
            .Height = 28,
            .DialogResult = DialogResult.Cancel
        }
        ' Docked to the bottom of PanelCommandBar below the 42 px flow row; the contract text is
        ' fixed English here.
        LabelPrintContract = New Label With {
            .Name = "LabelPrintContract",
            .Dock = DockStyle.Bottom,
            .AutoSize = False,
            .Height = 26,
            .Padding = New Padding(10, 0, 10, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Text = "A4 portrait 210 × 297 mm  •  Vector SVG  •  OMR Exact 100% keeps OMR scale fixed and moves only enough to protect Registration Marks  •  Pink correction marks excluded"
        }

        ' Runs after every command-bar control has been created and before any of them is added to
        ' the flow panel.
        InitializePrintContentSelector()

        ' Add order is the left-to-right order in the flow row: printer, copies, colour, sides,
        ' geometry, then Advanced, Print and Close.
        FlowCommandControls.Controls.Add(LabelPrinter)
        FlowCommandControls.Controls.Add(ComboBoxPrinter)
        FlowCommandControls.Controls.Add(ButtonRefreshPrinters)
        FlowCommandControls.Controls.Add(LabelCopies)
        FlowCommandControls.Controls.Add(NumericCopies)
        FlowCommandControls.Controls.Add(LabelColor)
        FlowCommandControls.Controls.Add(ComboBoxColorMode)
        FlowCommandControls.Controls.Add(LabelDuplex)
        FlowCommandControls.Controls.Add(ComboBoxDuplex)
        FlowCommandControls.Controls.Add(LabelGeometry)
        FlowCommandControls.Controls.Add(ComboBoxGeometryMode)
        FlowCommandControls.Controls.Add(ButtonAdvancedPrint)
        FlowCommandControls.Controls.Add(ButtonPrint)
        FlowCommandControls.Controls.Add(ButtonClose)
        ' In a docked layout the control added later is docked first, so FlowCommandControls
        ' claims the top strip and the contract label then takes the bottom.
        PanelCommandBar.Controls.Add(LabelPrintContract)
        PanelCommandBar.Controls.Add(FlowCommandControls)

        ' Student selection bar.
        PanelStudentPrintBar = New Panel With {
            .Name = "PanelStudentPrintBar",
            .Dock = DockStyle.Top,
            .Height = 46,
            .BackColor = Color.FromArgb(232, 234, 237),
            .Padding = New Padding(0)
        }

        FlowStudentPrintControls = New FlowLayoutPanel With {
            .Name = "FlowStudentPrintControls",
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(8, 6, 8, 4),
            .BackColor = Color.FromArgb(232, 234, 237)
        }

        ' Position 0,0 is passed because the flow panel arranges these controls; the helper still
        ' supplies size, margin and colour.
        LabelPrintFor = CreateCaptionLabel("Print for", 0, 0, 54)
        ComboBoxPrintScope = New ComboBox With {
            .Name = "ComboBoxPrintScope",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 110,
            .Height = 26,
            .Margin = New Padding(3, 1, 10, 3)
        }
        ComboBoxPrintScope.Items.AddRange(New Object() {"One student", "Class", "Grade", "Grading session"})
        ' Scope order matters: PopulateGradeItems adds the All Grades entry only while index 0,
        ' "One student", is selected.
        ComboBoxPrintScope.SelectedIndex = 0

        LabelGrade = CreateCaptionLabel("Grade", 0, 0, 42)
        ComboBoxGrade = New ComboBox With {
            .Name = "ComboBoxGrade",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 110,
            .Height = 26,
            .Margin = New Padding(3, 1, 10, 3)
        }

        LabelClass = CreateCaptionLabel("Class", 0, 0, 38)
        ComboBoxClass = New ComboBox With {
            .Name = "ComboBoxClass",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 100,
            .Height = 26,
            .Margin = New Padding(3, 1, 10, 3)
        }

        LabelStudent = CreateCaptionLabel("Student", 0, 0, 50)
        ComboBoxStudent = New ComboBox With {
            .Name = "ComboBoxStudent",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 250,
            .Height = 26,
            .Margin = New Padding(3, 1, 8, 3)
        }

        ButtonPreviousStudent = New Button With {
            .Name = "ButtonPreviousStudent",
            .Text = "‹",
            .Width = 30,
            .Height = 28,
            .Margin = New Padding(2, 0, 2, 2),
            .Enabled = False
        }
        ' Shows "0 of 0" until a student list exists.
        LabelStudentPosition = New Label With {
            .Name = "LabelStudentPosition",
            .AutoSize = False,
            .Width = 76,
            .Height = 26,
            .Margin = New Padding(2, 1, 2, 2),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.FromArgb(55, 55, 55),
            .Text = "0 of 0"
        }
        ButtonNextStudent = New Button With {
            .Name = "ButtonNextStudent",
            .Text = "›",
            .Width = 30,
            .Height = 28,
            .Margin = New Padding(2, 0, 10, 2),
            .Enabled = False
        }
        ' Placeholder text; LoadStudentPrintSelection overwrites it with the template, unavailable
        ' or summary text.
        LabelStudentSelectionSummary = New Label With {
            .Name = "LabelStudentSelectionSummary",
            .AutoSize = False,
            .Width = 190,
            .Height = 26,
            .Margin = New Padding(3, 1, 3, 2),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(45, 45, 45),
            .Text = "Loading students..."
        }

        FlowStudentPrintControls.Controls.Add(LabelPrintFor)
        FlowStudentPrintControls.Controls.Add(ComboBoxPrintScope)
        FlowStudentPrintControls.Controls.Add(LabelGrade)
        FlowStudentPrintControls.Controls.Add(ComboBoxGrade)
        FlowStudentPrintControls.Controls.Add(LabelClass)
        FlowStudentPrintControls.Controls.Add(ComboBoxClass)
        FlowStudentPrintControls.Controls.Add(LabelStudent)
        FlowStudentPrintControls.Controls.Add(ComboBoxStudent)
        FlowStudentPrintControls.Controls.Add(ButtonPreviousStudent)
        FlowStudentPrintControls.Controls.Add(LabelStudentPosition)
        FlowStudentPrintControls.Controls.Add(ButtonNextStudent)
        FlowStudentPrintControls.Controls.Add(LabelStudentSelectionSummary)
        PanelStudentPrintBar.Controls.Add(FlowStudentPrintControls)

        ' Preview tools.
        PanelPreviewTools = New Panel With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .BackColor = Color.FromArgb(79, 81, 86),
            .Padding = New Padding(10, 6, 10, 6)
        }

        ' PanelPreviewTools is a plain Panel, so these Left and Top values are used as given; its
        ' Padding does not move absolutely placed children.
        ButtonFit = New Button With {
            .Name = "ButtonFit",
            .Text = "Fit Page",
            .Left = 10,
            .Top = 6,
            .Width = 84,
            .Height = 28,
            .Enabled = False
        }
        ButtonZoomOut = New Button With {
            .Name = "ButtonZoomOut",
            .Text = "−",
            .Left = 102,
            .Top = 6,
            .Width = 36,
            .Height = 28,
            .Enabled = False
        }
        LabelZoom = New Label With {
            .Name = "LabelZoom",
            .AutoSize = False,
            .Left = 144,
            .Top = 9,
            .Width = 60,
            .Height = 22,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.White,
            .Text = "100%"
        }
        ButtonZoomIn = New Button With {
            .Name = "ButtonZoomIn",
            .Text = "+",
            .Left = 210,
            .Top = 6,
            .Width = 36,
            .Height = 28,
            .Enabled = False
        }

        PanelPreviewTools.Controls.Add(ButtonFit)
        PanelPreviewTools.Controls.Add(ButtonZoomOut)
        PanelPreviewTools.Controls.Add(LabelZoom)
        PanelPreviewTools.Controls.Add(ButtonZoomIn)
        PanelPreviewTools.Controls.Add(ButtonAutoRepairMarks)

        LabelStatus = New Label With {
            .Name = "LabelStatus",
            .Dock = DockStyle.Bottom,
            .Height = 28,
            .BackColor = Color.FromArgb(242, 242, 242),
            .ForeColor = Color.FromArgb(55, 55, 55),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 10, 0),
            .Text = "Preparing vector print preview..."
        }

        ' Preview host.
        PanelPreviewHost = New Panel With {
            .Name = "PanelPreviewHost",
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(86, 89, 94),
            .Padding = New Padding(0)
        }

        ' DefaultBackgroundColor matches the host panel's grey, so the area around the page and
        ' any not-yet-loaded view stay the same colour.
        WebViewPrintPreview = New Microsoft.Web.WebView2.WinForms.WebView2 With {
            .Name = "WebViewPrintPreview",
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(86, 89, 94),
            .DefaultBackgroundColor = Color.FromArgb(86, 89, 94)
        }

        PanelPreviewHost.Controls.Add(WebViewPrintPreview)

        ' Docking runs from the last-added control to the first: PanelCommandBar docks topmost,
        ' then the student bar, then the preview tools, LabelStatus takes the bottom, and
        ' PanelPreviewHost, added first, fills whatever space is left.
        Controls.Add(PanelPreviewHost)
        Controls.Add(LabelStatus)
        Controls.Add(PanelPreviewTools)
        Controls.Add(PanelStudentPrintBar)
        Controls.Add(PanelCommandBar)

        ' Enter triggers ButtonPrint and Esc triggers ButtonClose through the form's accept and
        ' cancel handling.
        AcceptButton = ButtonPrint
        CancelButton = ButtonClose

        ' Handlers are attached only after every SelectedIndex default above has been set, so
        ' those initial selections raise no handler calls.
        AddHandler Me.Shown, AddressOf FormOMRPrintPreview_Shown
        AddHandler Me.FormClosed, AddressOf FormOMRPrintPreview_FormClosed
        AddHandler ButtonRefreshPrinters.Click, AddressOf ButtonRefreshPrinters_Click
        AddHandler ComboBoxPrinter.SelectedIndexChanged, AddressOf ComboBoxPrinter_SelectedIndexChanged
        AddHandler ComboBoxGeometryMode.SelectedIndexChanged, AddressOf ComboBoxGeometryMode_SelectedIndexChanged
        AddHandler ButtonFit.Click, AddressOf ButtonFit_Click
        AddHandler ButtonZoomOut.Click, AddressOf ButtonZoomOut_Click
        AddHandler ButtonZoomIn.Click, AddressOf ButtonZoomIn_Click
        AddHandler ButtonAdvancedPrint.Click, AddressOf ButtonAdvancedPrint_Click
        AddHandler ButtonAutoRepairMarks.Click, AddressOf ButtonAutoRepairMarks_Click
        AddHandler ButtonPrint.Click, AddressOf ButtonPrint_Click
        AddHandler ButtonClose.Click, AddressOf ButtonClose_Click
        AddHandler ComboBoxPrintScope.SelectedIndexChanged, AddressOf ComboBoxPrintScope_SelectedIndexChanged
        AddHandler ComboBoxGrade.SelectedIndexChanged, AddressOf ComboBoxGrade_SelectedIndexChanged
        AddHandler ComboBoxClass.SelectedIndexChanged, AddressOf ComboBoxClass_SelectedIndexChanged
        AddHandler ComboBoxStudent.SelectedIndexChanged, AddressOf ComboBoxStudent_SelectedIndexChanged
        AddHandler ButtonPreviousStudent.Click, AddressOf ButtonPreviousStudent_Click
        AddHandler ButtonNextStudent.Click, AddressOf ButtonNextStudent_Click

        ' Paired with RemovePrintPreviewLanguageBridge in FormOMRPrintPreview_FormClosed.
        InstallPrintPreviewLanguageBridge()
        ' Localize each grade/class entry in place (keeping the underlying
        ' data English for filtering) and re-apply the captions when the language changes.
        ComboBoxGrade.DrawMode = DrawMode.OwnerDrawFixed
        ComboBoxClass.DrawMode = DrawMode.OwnerDrawFixed
        AddHandler ComboBoxGrade.DrawItem, AddressOf DrawLocalizedStudentFilterItem
        AddHandler ComboBoxClass.DrawItem, AddressOf DrawLocalizedStudentFilterItem
        ' The subscription is removed in FormOMRPrintPreview_FormClosed; until then each language
        ' change updates the Auto-fix caption and repaints both filter combos.
        AddHandler OMRLanguageBridge.LanguageChanged,
            AddressOf RefreshStudentFilterDisplayCaptions
        ' Called once directly so the Auto-fix caption matches the current language from the
        ' start, not only after the first change.
        RefreshStudentFilterDisplayCaptions(Me, EventArgs.Empty)

    End Sub


    ' Renders one grade/class entry using the localized caption; data stays English.
    Private Sub DrawLocalizedStudentFilterItem(sender As Object,
                                               e As DrawItemEventArgs)
        ' DrawItem can arrive with Index -1, for example when the edit area of an empty combo is
        ' painted, so out-of-range indexes are skipped.
        Dim combo As ComboBox = TryCast(sender, ComboBox)
        If combo Is Nothing OrElse e.Index < 0 OrElse
           e.Index >= combo.Items.Count Then Return

        ' Concatenating String.Empty turns a Nothing from ToString into "" in Visual Basic, so
        ' itemText is never Nothing.
        Dim itemText As String = combo.Items(e.Index).ToString() & String.Empty
        ' Only the exact "all" sentinel, compared ordinally, is translated; ordinary grade and
        ' class names such as "Grade 7" are drawn exactly as stored, so filters can match them.
        If ReferenceEquals(combo, ComboBoxGrade) AndAlso
           String.Equals(itemText, AllGradesCaption, System.StringComparison.Ordinal) Then
            itemText = PrintText("AllGrades", AllGradesCaption)
        ElseIf ReferenceEquals(combo, ComboBoxClass) AndAlso
               String.Equals(itemText, AllClassesCaption, System.StringComparison.Ordinal) Then
            itemText = PrintText("AllClasses", AllClassesCaption)
        End If

        ' DrawBackground paints the highlight colour for selected items and the normal back colour
        ' otherwise.
        e.DrawBackground()
        Dim flags As System.Windows.Forms.TextFormatFlags =
            System.Windows.Forms.TextFormatFlags.VerticalCenter Or
            System.Windows.Forms.TextFormatFlags.Left Or
            System.Windows.Forms.TextFormatFlags.EndEllipsis Or
            System.Windows.Forms.TextFormatFlags.NoPrefix
        ' For right-to-left combos, text is right-aligned and laid out right-to-left instead of
        ' left-aligned.
        If combo.RightToLeft = RightToLeft.Yes Then
            flags = flags Or System.Windows.Forms.TextFormatFlags.RightToLeft Or
                System.Windows.Forms.TextFormatFlags.Right
        End If
        ' A disabled combo always uses GrayText, even for the selected item; otherwise a selected
        ' item uses HighlightText to contrast with the highlight background.
        Dim foreColor As Color = combo.ForeColor
        If Not combo.Enabled Then
            foreColor = SystemColors.GrayText
        ElseIf (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
            foreColor = SystemColors.HighlightText
        End If
        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, itemText, e.Font,
            e.Bounds, foreColor, flags)
        ' Draws the focus rectangle only when the item state calls for it, after the text, so the
        ' rectangle is not painted over.
        e.DrawFocusRectangle()
    End Sub

    ' Handles OMRLanguageBridge.LanguageChanged to refresh the Auto-fix button's
    ' caption and redraw the grade/class lists in the chosen language.
    Private Sub RefreshStudentFilterDisplayCaptions(sender As Object, e As EventArgs)
        ' The language event can fire after the form is disposed or while it is disposing;
        ' touching controls then would fail, so it returns early.
        If IsDisposed OrElse Disposing Then Return
        ButtonAutoRepairMarks.Text = PrintText("ButtonAutoRepairMarks", "Auto-fix marks")
        ' Invalidate forces both combos to repaint through DrawLocalizedStudentFilterItem, which
        ' reads the caption for the new language.
        ComboBoxGrade.Invalidate()
        ComboBoxClass.Invalidate()
    End Sub

    ''' <summary>
    ''' AutoSize is off, so text longer than widthValue is clipped; Left and Top only take effect
    ''' when the label sits in a plain Panel rather than a flow panel.
    ''' </summary>
    Private Shared Function CreateCaptionLabel(textValue As String, leftValue As Integer, topValue As Integer, widthValue As Integer) As Label
        Return New Label With {
            .AutoSize = False,
            .Text = textValue,
            .Left = leftValue,
            .Top = topValue,
            .Width = widthValue,
            .Height = 24,
            .Margin = New Padding(3, 3, 3, 3),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(45, 45, 45)
        }
    End Function

    ''' <summary>
    ''' Language hooks are detached first so no language change can reach controls that are about to
    ''' be disposed.
    ''' </summary>
    Private Sub FormOMRPrintPreview_FormClosed(sender As Object, e As FormClosedEventArgs)
        RemovePrintPreviewLanguageBridge()
        RemoveHandler OMRLanguageBridge.LanguageChanged,
            AddressOf RefreshStudentFilterDisplayCaptions

        ' Any exception from disposing the WebView2 is caught and ignored, so the temporary file
        ' cleanup after it still runs.
        Try
            WebViewPrintPreview.Dispose()
        Catch ex As Exception
        End Try

        CleanupTemporaryPrintHtmlFiles()
    End Sub

    ''' <summary>
    ''' Loads the active students for the student selector. Without a content
    ''' factory the preview shows the template only.
    ''' </summary>
    Private Sub LoadStudentPrintSelection()
        ' Every reload starts from empty lists and index -1, so a failed or template-only load
        ' leaves no students from an earlier load.
        _activeStudents.Clear()
        _candidateStudents.Clear()
        _printStudents.Clear()
        _currentStudentIndex = -1
        _studentDatabaseAvailable = False

        ' Without a content factory there is nothing per student to render, so the repository is
        ' not queried and the selector stays in template mode.
        If _printHtmlFactory Is Nothing Then
            LabelStudentSelectionSummary.Text = "Template preview"
            UpdateStudentSelectionControlState()
            Return
        End If

        Try
            Dim studentsFromDatabase As List(Of StudentRecord) =
                StudentRepository.GetActiveStudents()

            ' A Nothing result is treated as an empty list, not as a failure.
            If studentsFromDatabase IsNot Nothing Then
                _activeStudents.AddRange(studentsFromDatabase)
            End If

            _activeStudents.Sort(AddressOf CompareStudentRecords)
            _studentDatabaseAvailable = True
        Catch ex As Exception
            _studentDatabaseAvailable = False
            LabelStudentSelectionSummary.Text = "Student data unavailable • template only"
            UpdateStudentSelectionControlState()
            Return
        End Try

        ' The flag stays raised while the grade, class and candidate lists are rebuilt; the
        ' Finally lowers it even if one of those calls throws.
        _updatingStudentSelectionUi = True

        Try
            PopulateGradeItems()
            PopulateClassItems()
            RebuildStudentCandidates()
        Finally
            _updatingStudentSelectionUi = False
        End Try

        ' Control state, summary and Print button are updated only after the flag is lowered and
        ' all three lists are rebuilt.
        UpdateStudentSelectionControlState()
        UpdateStudentSelectionSummary()
        UpdatePrintButtonState()
    End Sub

    ''' <summary>
    ''' Sorts students by grade, class, name, and ID for predictable filters and
    ''' batch browsing. Null items sort to the end.
    ''' </summary>
    Private Shared Function CompareStudentRecords(
        leftStudent As StudentRecord,
        rightStudent As StudentRecord
    ) As Integer
        ' Nothing entries sort after every real student: left Nothing returns 1 and right Nothing
        ' returns -1.
        If leftStudent Is Nothing AndAlso rightStudent Is Nothing Then
            Return 0
        End If

        If leftStudent Is Nothing Then
            Return 1
        End If

        If rightStudent Is Nothing Then
            Return -1
        End If

        ' Text keys compare case-insensitively under the current culture, with Nothing treated as
        ' "". Because grades compare as text, "10" sorts before "9".
        Dim comparer As StringComparer = StringComparer.CurrentCultureIgnoreCase
        Dim result As Integer

        result = comparer.Compare(
            If(leftStudent.GradeName, String.Empty),
            If(rightStudent.GradeName, String.Empty)
        )

        If result <> 0 Then
            Return result
        End If

        result = comparer.Compare(
            If(leftStudent.ClassName, String.Empty),
            If(rightStudent.ClassName, String.Empty)
        )

        If result <> 0 Then
            Return result
        End If

        result = comparer.Compare(
            If(leftStudent.StudentName, String.Empty),
            If(rightStudent.StudentName, String.Empty)
        )

        If result <> 0 Then
            Return result
        End If

        ' StudentID is the final tie-breaker, so two students with the same grade, class and name
        ' still have a fixed order.
        Return leftStudent.StudentID.CompareTo(rightStudent.StudentID)
    End Function

    ''' <summary>
    ''' Builds the grade list. All Grades is offered first when the first
    ''' print scope is selected.
    ''' </summary>
    Private Sub PopulateGradeItems()
        ' The current selection is read before Items.Clear so it can be restored afterwards; a
        ' Nothing selection becomes "".
        Dim previousGrade As String =
            (If(ComboBoxGrade.SelectedItem, String.Empty)).ToString()

        Dim grades As New List(Of String)()

        For Each student As StudentRecord In _activeStudents
            If student Is Nothing Then
                Continue For
            End If

            ' Names are trimmed, and blank names are skipped, so "  7A " and "7A" count as one
            ' grade and no empty entry appears.
            Dim gradeName As String = (If(student.GradeName, String.Empty)).Trim()

            If gradeName.Length = 0 Then
                Continue For
            End If

            ' ContainsTextValue keeps each grade name in the list once.
            If Not ContainsTextValue(grades, gradeName) Then
                grades.Add(gradeName)
            End If
        Next

        ' Culture-aware, case-insensitive sort; the All Grades entry is added separately so it
        ' stays first.
        grades.Sort(StringComparer.CurrentCultureIgnoreCase)

        ComboBoxGrade.Items.Clear()

        ' With scope index 0 ("One student") the list is e.g. All Grades, 10, 11, 9; any other
        ' scope lists only real grades.
        If ComboBoxPrintScope.SelectedIndex = 0 Then
            ComboBoxGrade.Items.Add(AllGradesCaption)
        End If

        For Each gradeName As String In grades
            ComboBoxGrade.Items.Add(gradeName)
        Next

        ' Restores the earlier grade by its text when it still exists in the rebuilt list.
        SelectComboItemByText(ComboBoxGrade, previousGrade)

        ' If the earlier grade is gone, index 0 is chosen: All Grades under scope 0, otherwise the
        ' first sorted grade. With no items the combo stays at -1.
        If ComboBoxGrade.SelectedIndex < 0 AndAlso ComboBoxGrade.Items.Count > 0 Then
            ComboBoxGrade.SelectedIndex = 0
        End If
    End Sub

End Class
