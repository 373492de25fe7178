' A floating right-to-left tool window lists question-bank entries as clickable cards, filtered by
' a question-type list and a search box, and lets the user drag one card out of the window. The
' constructor builds the layout, fills the type list from GetQuestionTypes and then loads cards;
' the _loading flag mutes the change handlers so cards are built only once at the end. Each
' refresh disposes the existing cards before calling SearchQuestions and building new ones.
' Dragging uses a timer that polls the cursor, not WinForms drag-and-drop; on release past the
' drag threshold it raises QuestionDropRequested. Language changes rewrite captions through
' OMRLanguageBridge and rebuild the cards.
Imports OMRSheetDesigner.QuestionBankRepository

Partial Friend NotInheritable Class OMRAnswerSheetQuestionBankWindow

    Private Shared ReadOnly HeaderBackColor As Color = Color.FromArgb(61, 61, 61)
    Private Shared ReadOnly QuestionBackColor As Color = Color.FromArgb(205, 205, 205)
    Private Shared ReadOnly CardBorderColor As Color = Color.FromArgb(30, 30, 30)
    ''' <summary>
    ''' Cards take colors in turn by list position, so the card at index 7 gets 7 Mod 5 = 2, the
    ''' third color.
    ''' </summary>
    Private Shared ReadOnly CardPastelColors As Color() =
    {
        Color.FromArgb(239, 139, 181),
        Color.FromArgb(128, 201, 195),
        Color.FromArgb(196, 137, 207),
        Color.FromArgb(244, 196, 116),
        Color.FromArgb(127, 183, 214)
    }
    ''' <summary>
    ''' Zero means "Default"; otherwise the value is 8 to 20. It is read only when a drop event is
    ''' raised.
    ''' </summary>
    Private QuestionFontSizePt As Integer = 0
    ''' <summary>
    ''' Set on mouse-down and cleared by StopQuestionDrag; while it is False the timer stops itself
    ''' on its next tick.
    ''' </summary>
    Private QuestionDragActive As Boolean = False
    ''' <summary>
    ''' Becomes True only after the cursor leaves the system drag rectangle. A plain click therefore
    ''' never raises a drop.
    ''' </summary>
    Private QuestionDragStarted As Boolean = False
    Private QuestionDragQuestionId As Integer = 0
    ''' <summary>
    ''' Kept in screen coordinates so it can be compared with Cursor.Position, whichever part of the
    ''' card was pressed.
    ''' </summary>
    Private QuestionDragStartScreenPoint As Point = Point.Empty
    ''' <summary>
    ''' The event carries a screen point, so handlers must convert it into their own client
    ''' coordinates.
    ''' </summary>
    Public Event QuestionDropRequested As EventHandler(Of OMRAnswerSheetQuestionDropEventArgs)
    Private _loading As Boolean = False

    Public Sub New()
        InitializeQuestionBankWindow()
        LoadQuestionTypes()
        AddHandler OMRLanguageBridge.LanguageChanged, AddressOf FloatingQuestionBank_LanguageChanged
    End Sub

    Private Sub FloatingQuestionBank_LanguageChanged(sender As Object, e As EventArgs)
        ' Notifications can arrive after the window has closed. BeginInvoke needs a window handle,
        ' so a disposed window or one without a handle ignores them.
        If IsDisposed OrElse Not IsHandleCreated Then Return

        ' Captions may only be touched on the UI thread, so calls from other threads are queued
        ' asynchronously.
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ApplyFloatingQuestionBankLanguage))
            Return
        End If

        ApplyFloatingQuestionBankLanguage()
    End Sub

    Private Sub ApplyFloatingQuestionBankLanguage()
        If IsDisposed Then Return

        Text = OMRLanguageBridge.T("QuestionBank.AnswerSheetWindowTitle", "Question Bank")
        HeaderLabel.Text = OMRLanguageBridge.T("QuestionBank.AnswerSheetHeader", "Question Bank")
        SetCueBanner(TextBoxSearch, OMRLanguageBridge.T("QuestionBank.AnswerSheetSearchPlaceholder", "Search questions..."))

        ' DisplayName is changed on the existing items instead of re-adding them, so the current
        ' selection is kept; Refresh repaints the list with the new ToString text.
        For Each item As QuestionTypeItem In ComboBoxQuestionType.Items.OfType(Of QuestionTypeItem)()
            item.DisplayName = OMRLanguageBridge.T("QuestionBank.Type." & item.Code, GetEnglishQuestionTypeCaption(item.Code))
        Next

        ComboBoxQuestionType.Refresh()

        ' During loading, LoadQuestionTypes performs the refresh itself once the list is filled.
        If Not _loading Then RefreshQuestionCards()
    End Sub

    Private Sub InitializeQuestionBankWindow()
        Text = OMRLanguageBridge.T("QuestionBank.AnswerSheetWindowTitle", "Question Bank")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        ShowInTaskbar = False
        MinimizeBox = False
        MaximizeBox = False
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        AutoScaleMode = AutoScaleMode.Dpi
        Font = New Font("Segoe UI", 10.0F, FontStyle.Regular)
        BackColor = Color.FromArgb(245, 245, 245)
        MinimumSize = New Size(300, 250)
        Size = New Size(344, 283)

        HeaderPanel.Dock = DockStyle.Top
        HeaderPanel.Height = 46
        HeaderPanel.Padding = New Padding(13, 0, 13, 0)
        HeaderPanel.BackColor = HeaderBackColor

        HeaderLabel.Dock = DockStyle.Fill
        HeaderLabel.Text = OMRLanguageBridge.T("QuestionBank.AnswerSheetHeader", "Question Bank")
        HeaderLabel.ForeColor = Color.White
        HeaderLabel.Font = New Font("Segoe UI", 16.0F, FontStyle.Regular)
        HeaderLabel.TextAlign = ContentAlignment.MiddleRight
        HeaderPanel.Controls.Add(HeaderLabel)

        ComboBoxQuestionType.Dock = DockStyle.Top
        ComboBoxQuestionType.Height = 34
        ComboBoxQuestionType.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxQuestionType.FlatStyle = FlatStyle.System
        ComboBoxQuestionType.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        ComboBoxQuestionType.Margin = Padding.Empty

        TextBoxSearch.Dock = DockStyle.Top
        TextBoxSearch.Height = 30
        TextBoxSearch.BorderStyle = BorderStyle.FixedSingle

        TextBoxSearch.Font = New Font("Segoe UI", 10.5F, FontStyle.Regular)
        SetCueBanner(TextBoxSearch, OMRLanguageBridge.T("QuestionBank.AnswerSheetSearchPlaceholder", "Search questions..."))

        PanelSearchAndFontSize.Dock = DockStyle.Top
        PanelSearchAndFontSize.Height = 32
        PanelSearchAndFontSize.RightToLeft = RightToLeft.No

        ComboBoxQuestionFontSize.Name = "ComboBoxAnswerBankFontSize"
        ComboBoxQuestionFontSize.Dock = DockStyle.Right
        ComboBoxQuestionFontSize.Width = 82
        ComboBoxQuestionFontSize.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxQuestionFontSize.Font = New Font("Segoe UI", 9.0F)
        ComboBoxQuestionFontSize.RightToLeft = RightToLeft.No
        ' QuestionFontSizeChanged parses these texts by removing " pt"; "Default" fails the parse
        ' and gives 0.
        ComboBoxQuestionFontSize.Items.AddRange(New Object() _
{
    "Default",
    "8 pt",
    "9 pt",
    "10 pt",
    "11 pt",
    "12 pt",
    "14 pt",
    "16 pt",
    "18 pt",
    "20 pt"
})
        ComboBoxQuestionFontSize.SelectedIndex = 0

        ' Inside the search row the box fills whatever the right-docked size list leaves. The row
        ' itself is left-to-right, so the size list stays at the right edge.
        TextBoxSearch.Dock = DockStyle.Fill
        TextBoxSearch.RightToLeft = RightToLeft.Yes

        PanelSearchAndFontSize.Controls.Add(TextBoxSearch)
        PanelSearchAndFontSize.Controls.Add(ComboBoxQuestionFontSize)

        QuestionToolTip.SetToolTip(ComboBoxQuestionFontSize, "New question font size")
        AddHandler ComboBoxQuestionFontSize.SelectedIndexChanged, AddressOf QuestionFontSizeChanged

        LabelQuestionCount.Dock = DockStyle.Bottom
        LabelQuestionCount.Height = 30
        LabelQuestionCount.Padding = New Padding(12, 0, 12, 0)
        LabelQuestionCount.TextAlign = ContentAlignment.MiddleRight
        LabelQuestionCount.ForeColor = Color.FromArgb(93, 93, 93)
        LabelQuestionCount.Font = New Font("Segoe UI", 10.0F, FontStyle.Regular)

        QuestionCardsHost.Dock = DockStyle.Fill
        QuestionCardsHost.AutoScroll = True
        QuestionCardsHost.WrapContents = False
        QuestionCardsHost.FlowDirection = FlowDirection.TopDown
        QuestionCardsHost.Padding = New Padding(8, 4, 8, 4)
        QuestionCardsHost.Margin = Padding.Empty
        QuestionCardsHost.BackColor = Color.FromArgb(238, 238, 238)

        LabelEmptyState.AutoSize = False
        LabelEmptyState.Height = 52
        LabelEmptyState.TextAlign = ContentAlignment.MiddleCenter
        LabelEmptyState.ForeColor = Color.DimGray
        LabelEmptyState.BackColor = Color.Transparent
        LabelEmptyState.Visible = False

        ' A short initial delay and a 15-second display time let the full wrapped question text be
        ' read while hovering.
        QuestionToolTip.InitialDelay = 250
        QuestionToolTip.ReshowDelay = 100
        QuestionToolTip.AutoPopDelay = 15000
        QuestionToolTip.ShowAlways = True
        QuestionToolTip.IsBalloon = True
        QuestionToolTip.BackColor = Color.FromArgb(255, 255, 225)
        QuestionToolTip.ForeColor = Color.Black

        ' At 35 ms per tick, the cursor position and button state are sampled often enough for a
        ' drag to feel smooth.
        QuestionDragTimer.Interval = 35
        AddHandler QuestionDragTimer.Tick, AddressOf QuestionDragTimer_Tick

        ' Controls added later are docked first. The header therefore sits topmost, then the type
        ' list, then the search row, with the count label at the bottom and the card host filling
        ' the rest.
        Controls.Add(QuestionCardsHost)
        Controls.Add(LabelQuestionCount)
        Controls.Add(PanelSearchAndFontSize)
        Controls.Add(ComboBoxQuestionType)
        Controls.Add(HeaderPanel)

        AddHandler ComboBoxQuestionType.SelectedIndexChanged, AddressOf QuestionTypeChanged
        AddHandler TextBoxSearch.TextChanged, AddressOf SearchTextChanged
        AddHandler QuestionCardsHost.ClientSizeChanged, AddressOf QuestionCardsHost_ClientSizeChanged
    End Sub

    Private Sub LoadQuestionTypes()
        ' Clearing the items and setting SelectedIndex both raise SelectedIndexChanged; with this
        ' flag set, those handlers return early.
        _loading = True
        Try
            ComboBoxQuestionType.Items.Clear()

            For Each item As LookupItem In GetQuestionTypes()
                ' Only the trimmed copy is used for the comparison; the stored Code keeps the
                ' original value, and GetEnglishQuestionTypeCaption trims on its own.
                Dim code As String = If(item.Value, String.Empty).Trim()
                If code = "TrueFalse" OrElse
                   code = "MultipleChoice" OrElse
                   code = "Matching" OrElse
                   code = "WordBank" OrElse
                   code = "Essay" Then
                    ComboBoxQuestionType.Items.Add(New QuestionTypeItem With {
                        .Code = item.Value,
                        .DisplayName = OMRLanguageBridge.T("QuestionBank.Type." & item.Value, GetEnglishQuestionTypeCaption(item.Value))
                    })
                End If
            Next

            If ComboBoxQuestionType.Items.Count > 0 Then ComboBoxQuestionType.SelectedIndex = 0
        Catch ex As Exception
            ' On failure the error replaces the cards, and Return skips the refresh; Finally still
            ' clears _loading.
            ShowLoadMessage(OMRLanguageBridge.T("QuestionBank.AnswerSheetLoadTypesError", "Unable to load question types.") & " " & ex.Message)
            Return
        Finally
            _loading = False
        End Try

        RefreshQuestionCards()
    End Sub


    Private Sub QuestionFontSizeChanged(sender As Object, e As EventArgs)
        Dim selectedText As String = TryCast(ComboBoxQuestionFontSize.SelectedItem, String)

        If selectedText Is Nothing Then
            selectedText = "Default"
        End If

        ' Reset first so that any entry that does not parse, such as "Default", leaves 0.
        QuestionFontSizePt = 0

        Dim parsedSize As Integer
        If Integer.TryParse(selectedText.Replace(" pt", String.Empty), parsedSize) Then
            ' "14 pt" becomes "14", then 14; the clamp keeps any parsed value within 8 to 20.
            QuestionFontSizePt = Math.Max(8, Math.Min(20, parsedSize))
        End If

        ' Do not refresh visible question cards here.
        ' The next dragged question will read this value through QuestionFontSizePt.

    End Sub
    Private Sub QuestionTypeChanged(sender As Object, e As EventArgs)
        If _loading Then Return
        RefreshQuestionCards()
    End Sub

    Private Sub SearchTextChanged(sender As Object, e As EventArgs)
        If _loading Then Return
        RefreshQuestionCards()
    End Sub

    Private Sub RefreshQuestionCards()
        ' The constructor's first refresh and the language handler can both arrive here while a
        ' load is running.
        If _loading Then Return

        Dim selectedType As QuestionTypeItem = TryCast(ComboBoxQuestionType.SelectedItem, QuestionTypeItem)
        ' There is no selection only when no supported type was loaded.
        If selectedType Is Nothing Then
            ShowLoadMessage(OMRLanguageBridge.T("QuestionBank.AnswerSheetNoTypes", "No question types available."))
            Return
        End If

        ' Suspending layout avoids a relayout for every added card; Finally resumes it even when
        ' the search throws.
        QuestionCardsHost.SuspendLayout()
        Try
            ClearQuestionCards()
            ' Passes the trimmed search text and the selected type's Code.
            Dim questions As List(Of QuestionListItem) = SearchQuestions(TextBoxSearch.Text.Trim(), String.Empty, selectedType.Code, Nothing)

            ' The loop index is also the color index for each card.
            For index As Integer = 0 To questions.Count - 1
                QuestionCardsHost.Controls.Add(CreateQuestionCard(questions(index), index))
            Next

            LabelQuestionCount.Text = String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("QuestionBank.AnswerSheetCount", "Questions: {0}"), questions.Count)

            ' The empty-state label is added only when there are no results. The next
            ' ClearQuestionCards removes it from the host without disposing it.
            If questions.Count = 0 Then
                LabelEmptyState.Text = OMRLanguageBridge.T("QuestionBank.AnswerSheetNoQuestions", "No matching questions.")
                LabelEmptyState.Width = CalculateCardWidth()
                LabelEmptyState.Visible = True
                QuestionCardsHost.Controls.Add(LabelEmptyState)
            Else
                LabelEmptyState.Visible = False
            End If
        Catch ex As Exception
            ShowLoadMessage(OMRLanguageBridge.T("QuestionBank.AnswerSheetLoadError", "Unable to read the question bank.") & " " & ex.Message)
        Finally
            QuestionCardsHost.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row, two-column table: a fixed 118-pixel type column and a preview column
    ''' taking the remaining width. The dark table background shows through the 1-pixel padding and
    ''' the type label's 2-pixel right margin as a border. The question object is stored in the Tag
    ''' of the card and of both labels, so a press on any of them finds the question. The name
    ''' prefix lets the resize and clear routines recognise cards.
    ''' </summary>
    Private Function CreateQuestionCard(question As QuestionListItem, questionIndex As Integer) As Control
        Dim card As New TableLayoutPanel With {
            .Name = "QuestionBankCard_" & question.QuestionId.ToString(System.Globalization.CultureInfo.InvariantCulture),
            .Tag = question,
            .Width = CalculateCardWidth(),
            .Height = 23,
            .Margin = New Padding(0, 0, 0, 2),
            .Padding = New Padding(1),
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = CardBorderColor,
            .RightToLeft = RightToLeft.No,
            .Cursor = Cursors.Hand
        }
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 118.0F))
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim typeLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 2, 0),
            .Padding = New Padding(4, 0, 4, 0),
            .Text = GetEnglishQuestionTypeCaption(question.QuestionTypeCode),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(28, 28, 28),
            .BackColor = CardPastelColors(questionIndex Mod CardPastelColors.Length),
            .AutoEllipsis = True,
            .RightToLeft = RightToLeft.No,
            .Tag = question,
            .Cursor = Cursors.Hand
        }

        ' The text is flattened to one line once and used both for the short preview and for the
        ' tooltip.
        Dim answerText As String = NormalizeQuestionPreview(question.QuestionText)

        Dim answerLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .Padding = New Padding(5, 0, 5, 0),
            .Text = BuildShortQuestionPreview(answerText, 5),
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(72, 72, 72),
            .BackColor = QuestionBackColor,
            .AutoEllipsis = True,
            .RightToLeft = RightToLeft.Yes,
            .Tag = question,
            .Cursor = Cursors.Hand
        }

        ' Each of the three controls receives its own mouse events, so all three are wired to
        ' start a drag.
        AddHandler card.MouseDown, AddressOf QuestionCard_MouseDown
        AddHandler typeLabel.MouseDown, AddressOf QuestionCard_MouseDown
        AddHandler answerLabel.MouseDown, AddressOf QuestionCard_MouseDown

        card.Controls.Add(typeLabel, 0, 0)
        card.Controls.Add(answerLabel, 1, 0)

        ' One wrapped text is shared by the card and both labels, so hovering anywhere shows the
        ' same tooltip.
        Dim tooltipText As String = BuildQuestionToolTipText(answerText)
        QuestionToolTip.SetToolTip(card, tooltipText)
        QuestionToolTip.SetToolTip(typeLabel, tooltipText)
        QuestionToolTip.SetToolTip(answerLabel, tooltipText)

        Return card
    End Function

    Private Sub QuestionCard_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only the left button starts a drag; other buttons are ignored.
        If e.Button <> MouseButtons.Left Then Return

        Dim clickedControl As Control = TryCast(sender, Control)
        Dim question As QuestionListItem = If(clickedControl Is Nothing, Nothing, TryCast(clickedControl.Tag, QuestionListItem))
        If question Is Nothing Then Return

        QuestionDragActive = True
        QuestionDragStarted = False
        QuestionDragQuestionId = question.QuestionId
        QuestionDragStartScreenPoint = Cursor.Position
        ' Releasing capture stops the pressed label from holding the mouse. From here on, the
        ' timer follows the global cursor position and button state instead of control events.
        clickedControl.Capture = False
        QuestionDragTimer.Start()
    End Sub

    Private Sub QuestionDragTimer_Tick(sender As Object, e As EventArgs)
        If Not QuestionDragActive Then
            QuestionDragTimer.Stop()
            Return
        End If

        Dim screenPoint As Point = Cursor.Position

        ' Control.MouseButtons is the live global button state, so the button release is detected
        ' by polling even outside this window.
        If (MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then
            ' Copied before StopQuestionDrag resets the id to 0 and the started flag to False.
            Dim questionId As Integer = QuestionDragQuestionId
            Dim wasDragging As Boolean = QuestionDragStarted
            ' Holding Shift when the button is released asks for the answer bubble grid to be
            ' created with the question.
            Dim createAnswerAutomation As Boolean = (ModifierKeys And Keys.Shift) = Keys.Shift

            StopQuestionDrag()

            ' A press and release without enough movement counts as a click and raises nothing.
            If wasDragging Then
                RaiseEvent QuestionDropRequested(Me, New OMRAnswerSheetQuestionDropEventArgs(questionId, screenPoint, createAnswerAutomation, QuestionFontSizePt))
            End If

            Return
        End If

        If Not QuestionDragStarted Then
            ' Both offsets must stay below the drag size to keep waiting. With a 4 × 4 size,
            ' moving 3 pixels right and 2 down still waits, while moving 4 pixels right starts the
            ' drag.
            Dim dragWidth As Integer = SystemInformation.DragSize.Width
            Dim dragHeight As Integer = SystemInformation.DragSize.Height

            If Math.Abs(screenPoint.X - QuestionDragStartScreenPoint.X) < dragWidth AndAlso
               Math.Abs(screenPoint.Y - QuestionDragStartScreenPoint.Y) < dragHeight Then
                Return
            End If

            QuestionDragStarted = True
        End If

        ' Applied on every tick while dragging, because Cursor.Current lasts only until the system
        ' next updates the cursor.
        Cursor.Current = Cursors.SizeAll
    End Sub

    Private Sub StopQuestionDrag()
        QuestionDragActive = False
        QuestionDragStarted = False
        QuestionDragQuestionId = 0
        QuestionDragTimer.Stop()
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Also covers codes that LoadQuestionTypes leaves out, since it labels cards too. An unknown
    ''' code is returned trimmed, and a null or blank code returns "Question".
    ''' </summary>
    Private Shared Function GetEnglishQuestionTypeCaption(typeCode As String) As String
        Select Case If(typeCode, String.Empty).Trim()
            Case "TrueFalse"
                Return "True / False"
            Case "MultipleChoice"
                Return "Multiple Choice"
            Case "MultipleResponse"
                Return "Multiple Response"
            Case "FillBlank"
                Return "Fill in the Blank"
            Case "WordBank"
                Return "Word Bank"
            Case "Matching"
                Return "Matching"
            Case "ShortAnswer"
                Return "Short Answer"
            Case "Essay"
                Return "Essay"
            Case Else
                Return If(String.IsNullOrWhiteSpace(typeCode), "Question", typeCode.Trim())
        End Select
    End Function

    ''' <summary>
    ''' CR and LF each become a space, so CRLF leaves two spaces; the later word splits drop the
    ''' empty entries.
    ''' </summary>
    Private Shared Function NormalizeQuestionPreview(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return value.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>
    ''' With a limit of 5, "What is the capital city of France" (7 words) becomes "What is the
    ''' capital city…". Text of 5 words or fewer is returned unchanged, spacing included.
    ''' </summary>
    Private Shared Function BuildShortQuestionPreview(fullQuestionText As String, maximumWords As Integer) As String
        If String.IsNullOrWhiteSpace(fullQuestionText) Then Return String.Empty

        Dim words() As String = fullQuestionText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length <= maximumWords Then Return fullQuestionText
        Return String.Join(" ", words, 0, maximumWords) & "…"
    End Function

    ''' <summary>
    ''' Greedy wrapping: words are added to the current line until the next one would push it past
    ''' 46 characters, and then a new line starts.
    ''' </summary>
    Private Shared Function BuildQuestionToolTipText(fullQuestionText As String) As String
        If String.IsNullOrWhiteSpace(fullQuestionText) Then Return String.Empty

        Dim words() As String = fullQuestionText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim lines As New List(Of String)()
        Dim currentLine As String = String.Empty

        For Each word As String In words
            Dim nextLine As String = If(currentLine.Length = 0, word, currentLine & " " & word)
            ' The length check on currentLine ensures the first word of a line is always placed,
            ' so a word longer than 46 characters stands alone on its own line, unbroken.
            If currentLine.Length > 0 AndAlso nextLine.Length > 46 Then
                lines.Add(currentLine)
                currentLine = word
            Else
                currentLine = nextLine
            End If
        Next

        If currentLine.Length > 0 Then lines.Add(currentLine)
        Return String.Join(Environment.NewLine, lines)
    End Function

    Private Function CalculateCardWidth() As Integer
        ' Client width minus 28, but never under 260: a width of 344 gives 316, and a width of 250
        ' gives 260.
        Return Math.Max(260, QuestionCardsHost.ClientSize.Width - 28)
    End Function

    ''' <summary>
    ''' Only cards and the empty-state label are resized; controls are not rebuilt.
    ''' </summary>
    Private Sub QuestionCardsHost_ClientSizeChanged(sender As Object, e As EventArgs)
        Dim cardWidth As Integer = CalculateCardWidth()
        For Each child As Control In QuestionCardsHost.Controls
            If child Is LabelEmptyState OrElse child.Name.StartsWith("QuestionBankCard_", StringComparison.Ordinal) Then
                child.Width = cardWidth
            End If
        Next
    End Sub

    Private Sub ClearQuestionCards()
        ' A snapshot is taken because Clear empties the live collection that the loop goes on to
        ' visit.
        Dim removed As Control() = QuestionCardsHost.Controls.Cast(Of Control)().ToArray()
        QuestionCardsHost.Controls.Clear()
        For Each card As Control In removed
            ' The empty-state label is kept for reuse, and controls without the card prefix are
            ' left alone.
            If card Is LabelEmptyState OrElse Not card.Name.StartsWith("QuestionBankCard_", StringComparison.Ordinal) Then Continue For
            For Each part As Control In card.Controls.Cast(Of Control)().ToArray()
                ' Each tooltip registration is removed before disposal, so the tooltip keeps no
                ' reference to disposed controls.
                QuestionToolTip.SetToolTip(part, Nothing)
                ' Each label was given its own new Font in CreateQuestionCard. That font is read
                ' before the label is disposed and released right after it.
                Dim partFont As Font = part.Font
                part.Dispose()
                partFont.Dispose()
            Next
            QuestionToolTip.SetToolTip(card, Nothing)
            card.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Errors and the no-types case reuse the empty-state label in place of the card list, and the
    ''' count text is cleared.
    ''' </summary>
    Private Sub ShowLoadMessage(messageText As String)
        QuestionCardsHost.SuspendLayout()
        Try
            ClearQuestionCards()
            LabelEmptyState.Text = messageText
            LabelEmptyState.Width = CalculateCardWidth()
            LabelEmptyState.Visible = True
            QuestionCardsHost.Controls.Add(LabelEmptyState)
            LabelQuestionCount.Text = String.Empty
        Finally
            QuestionCardsHost.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' The type list shows ToString, which returns DisplayName. DisplayName can be changed, so a
    ''' language change can relabel items in place while Code stays the value sent to
    ''' SearchQuestions.
    ''' </summary>
    Private NotInheritable Class QuestionTypeItem
        Public Property Code As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class
End Class
