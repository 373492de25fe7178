' Builds a dialog that assembles one grading session from several answer-key maps, each imported
' from saved templates grouped by a tag value, with each student assigned to at most one map.
' OnShown loads students, class names, tag choices and a fresh session. Each handler then changes
' _session, sets _dirty and calls RefreshSessionView, which rebuilds the map cards, button states,
' tag previews and the student list. Every save or publish first passes RequireTagLinkedSession,
' which checks each map against the templates currently on disk. Three flags (_populating,
' _settingSessionFields, _populatingTagChoices) silence handlers while the code itself fills
' controls.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms

Public NotInheritable Class FormOMRMultiModelGradingSession
    Inherits Form

    ''' <summary>
    ''' Shared by every instance of the form, so it outlives a closed dialog. It is set when a
    ''' session is opened, created, imported into or saved. When the form closes without saving, it
    ''' is reset from the store. GetActiveSessionForPrinting reads it.
    ''' </summary>
    Private Shared _activeSession As OMRMultiModelSessionData
    ''' <summary>
    ''' Callback given by the caller; it is Nothing when the parameterless constructor is used.
    ''' </summary>
    Private ReadOnly _snapshotProvider As Func(Of String)

    ''' <summary>
    ''' Session being edited. It stays Nothing until OnShown runs, so handlers that can fire earlier
    ''' check it before use.
    ''' </summary>
    Private _session As OMRMultiModelSessionData
    ''' <summary>
    ''' Map whose students fill the checked list. It is compared by reference with the items of
    ''' _session.Maps, so it must be the same instance held in that list, or Nothing.
    ''' </summary>
    Private _selectedMap As OMRMultiModelMapData
    ''' <summary>
    ''' Set by any edit to the name, thumbnail, maps or student assignments, and cleared by open,
    ''' new, delete-current and a successful save. ConfirmSwitchSession, OnDeleteSavedSessionClick
    ''' and OnClosing read it to decide whether to warn.
    ''' </summary>
    Private _dirty As Boolean
    ''' <summary>
    ''' True while PopulateStudents refills the checked list. Adding an item with a checked state
    ''' raises ItemCheck, and OnStudentItemCheck must not treat that as a user edit.
    ''' </summary>
    Private _populating As Boolean
    ''' <summary>
    ''' All active students, loaded once in OnShown. PopulateStudents filters this list by the
    ''' chosen class on every refresh, without querying again.
    ''' </summary>
    Private _allStudents As New List(Of StudentRecord)

    Private ReadOnly _sessionName As New TextBox()
    Private ReadOnly _sessionThumbnail As New PictureBox()
    Private ReadOnly _changeThumbnailButton As New Button()
    Private ReadOnly _sessionIdHint As New Label()
    Private ReadOnly _savedSessionsHost As New FlowLayoutPanel()
    Private ReadOnly _savedSessionCount As New Label()
    ''' <summary>
    ''' Id of the session last opened or saved. OnOpenSessionClick reopens it; when it is empty,
    ''' that handler falls back to the first session the store lists.
    ''' </summary>
    Private _selectedSavedSessionId As String = String.Empty
    ''' <summary>
    ''' Raised while RefreshSessionView writes the session name into the text box, so
    ''' OnSessionNameChanged does not count that write as an edit.
    ''' </summary>
    Private _settingSessionFields As Boolean
    Private ReadOnly _classCombo As New ComboBox()
    Private ReadOnly _tagCombo As New ComboBox()
    Private ReadOnly _tagInfo As New Label()
    Private ReadOnly _tagPreviewGallery As New FlowLayoutPanel()
    ''' <summary>
    ''' Holds the bitmaps shown in the tag preview tiles, so RenderTagPicturePreviews can dispose
    ''' them together before each rebuild, separately from the tiles.
    ''' </summary>
    Private ReadOnly _tagPreviewImages As New List(Of Image)()
    ''' <summary>
    ''' Template index entries found by the last RefreshTagChoices. They are looked up by tag value
    ''' for imports and previews, and by file path to match existing maps.
    ''' </summary>
    Private _savedTaggedTemplates As List(Of OMRTagPictureSavedTemplateIndex.Entry) = New List(Of OMRTagPictureSavedTemplateIndex.Entry)()
    ''' <summary>
    ''' Suppresses OnTagChoiceChanged while RefreshTagChoices clears and refills the tag combo, so
    ''' rebuilding the list never starts an import.
    ''' </summary>
    Private _populatingTagChoices As Boolean
    Private ReadOnly _studentList As New CheckedListBox()
    Private ReadOnly _mapsHost As New FlowLayoutPanel()
    Private ReadOnly _mapCount As New Label()
    Private ReadOnly _selectionCount As New Label()
    Private ReadOnly _mapTitle As New Label()
    Private ReadOnly _saveButton As New Button()
    Private ReadOnly _openButton As New Button()
    Private ReadOnly _newButton As New Button()
    Private ReadOnly _deleteMapButton As New Button()
    Private ReadOnly _sendButton As New Button()
    Private ReadOnly _singleModelButton As New Button()

    Private ReadOnly _ink As Color = Color.FromArgb(44, 57, 70)
    Private ReadOnly _pink As Color = Color.FromArgb(223, 80, 140)
    Private ReadOnly _muted As Color = Color.FromArgb(104, 113, 123)
    Private ReadOnly _palePink As Color = Color.FromArgb(255, 239, 246)

    ''' <summary>
    ''' Item placed in the tag combo. ToString gives the visible text; for example, tag value Math
    ''' with 3 templates shows as "Math  (3 templates)" with the English fallback.
    ''' </summary>
    Private NotInheritable Class TagChoice
        Public Property TagName As String = String.Empty
        Public Property TemplateCount As Integer

        Public Overrides Function ToString() As String
            Return String.Format(Tr("TagChoiceCount", "{0}  ({1} templates)"),
                                 TagName,
                                 TemplateCount)
        End Function
    End Class

    ''' <summary>
    ''' Looks up a localized string under the form's name as a key prefix, falling back to the
    ''' English text. The fallback's leading and trailing spaces are put back if a translation
    ''' dropped them, because callers join these strings directly to values.
    ''' </summary>
    Private Shared Function Tr(key As String, englishFallback As String) As String
        Dim translated As String = OMRLanguageBridge.T("FormOMRMultiModelGradingSession." & key, englishFallback)
        ' The count of leading spaces is the fallback length minus its trimmed length. For "
        ' [Assigned to {0}]" that is 2, so two spaces are added in front of a translation that has
        ' none.
        If englishFallback.StartsWith(" ", StringComparison.Ordinal) AndAlso Not translated.StartsWith(" ", StringComparison.Ordinal) Then translated = New String(" "c, englishFallback.Length - englishFallback.TrimStart(" "c).Length) & translated
        If englishFallback.EndsWith(" ", StringComparison.Ordinal) AndAlso Not translated.EndsWith(" ", StringComparison.Ordinal) Then translated &= " "
        ' Translations and fallbacks write line breaks as the two characters backslash and n; they
        ' become real line breaks here so message boxes show separate lines.
        Return translated.Replace("\n", Environment.NewLine)
    End Function

    ''' <summary>
    ''' Prefers the session kept in memory by this form. Only when none is held does it ask the
    ''' store for its saved session.
    ''' </summary>
    Public Shared Function GetActiveSessionForPrinting() As OMRMultiModelSessionData
        Return If(_activeSession, OMRMultiModelGradingSessionStore.ReadSaved())
    End Function

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Builds a two-column layout: a fixed 275-pixel sidebar of saved sessions and a workspace that
    ''' takes the rest. Handlers are attached after the controls exist. The session itself is
    ''' created only in OnShown, so the constructor does no loading.
    ''' </summary>
    Public Sub New(snapshotProvider As Func(Of String))
        _snapshotProvider = snapshotProvider
        Name = "FormOMRMultiModelGradingSession"
        Text = Tr("Text", "Set Up Multi-Model Grading Session")
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(1270, 870)
        MinimumSize = New Size(1080, 760)
        Font = New Font("Segoe UI", 10.0F)
        ' The form reads right to left, but the outer layout and several inner containers set
        ' RightToLeft.No. Columns therefore keep their left-to-right positions while labels and
        ' text boxes still align text to the right.
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        BackColor = Color.FromArgb(246, 247, 249)
        ShowInTaskbar = False

        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .RightToLeft = RightToLeft.No,
            .Padding = New Padding(12)
        }
        With layout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 275))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End With
        Controls.Add(layout)
        layout.Controls.Add(CreateSidebar(), 0, 0)
        layout.Controls.Add(CreateWorkspace(), 1, 0)

        AddHandler Shown, AddressOf OnShown
        AddHandler FormClosing, AddressOf OnClosing
        AddHandler _classCombo.SelectedIndexChanged, AddressOf OnClassChanged
        AddHandler _studentList.ItemCheck, AddressOf OnStudentItemCheck
        AddHandler _sessionName.TextChanged, AddressOf OnSessionNameChanged
    End Sub

    ''' <summary>
    ''' Labels fill their cell and align text to the right to suit the right-to-left form; bold is
    ''' used for section captions.
    ''' </summary>
    Private Shared Function MakeLabel(caption As String, Optional bold As Boolean = False) As Label
        Return New Label With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 10.0F, If(bold, FontStyle.Bold, FontStyle.Regular))
        }
    End Function

    ''' <summary>
    ''' Shared flat look for the action buttons. Callers change color or margin afterwards where
    ''' needed, as the sidebar's New Session button does.
    ''' </summary>
    Private Shared Sub StyleButton(target As Button, caption As String)
        target.Text = caption
        target.Dock = DockStyle.Fill
        target.Margin = New Padding(4)
        target.FlatStyle = FlatStyle.Flat
        target.BackColor = Color.White
        target.ForeColor = Color.FromArgb(44, 57, 70)
        target.FlatAppearance.BorderColor = Color.FromArgb(207, 210, 216)
    End Sub

    ''' <summary>
    ''' Three rows: a fixed header with the title and saved count, a scrolling column of
    ''' saved-session cards filled by RefreshSavedSessions, and a New Session button. That button
    ''' uses the same handler as the one in the workspace.
    ''' </summary>
    Private Function CreateSidebar() As Control
        Dim panel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.FromArgb(255, 240, 248),
            .Padding = New Padding(8),
            .Margin = New Padding(0, 0, 10, 0),
            .RightToLeft = RightToLeft.No
        }
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 62))

        Dim header As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 1
        }
        With header
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 29))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        End With
        Dim title As Label = MakeLabel(Tr("SavedSessionsTitle", "Saved Sessions"), True)
        title.TextAlign = ContentAlignment.MiddleCenter
        _savedSessionCount.TextAlign = ContentAlignment.MiddleCenter
        _savedSessionCount.Dock = DockStyle.Fill
        _savedSessionCount.ForeColor = _muted
        header.Controls.Add(title, 0, 0)
        header.Controls.Add(_savedSessionCount, 0, 1)
        panel.Controls.Add(header, 0, 0)

        _savedSessionsHost.Name = "FlowLayoutPanelSavedGradingSessions"
        _savedSessionsHost.Dock = DockStyle.Fill
        ' Top-down flow without wrapping, plus AutoScroll, gives one vertical column of cards with
        ' a scrollbar once they outgrow the panel.
        _savedSessionsHost.FlowDirection = FlowDirection.TopDown
        _savedSessionsHost.WrapContents = False
        _savedSessionsHost.AutoScroll = True
        _savedSessionsHost.BackColor = Color.FromArgb(255, 245, 250)
        _savedSessionsHost.RightToLeft = RightToLeft.No
        panel.Controls.Add(_savedSessionsHost, 0, 1)

        Dim newButton As New Button()
        StyleButton(newButton, Tr("ButtonNewGradingSession", "New Session"))
        newButton.BackColor = Color.FromArgb(255, 218, 234)
        AddHandler newButton.Click, AddressOf OnNewSessionClick
        panel.Controls.Add(newButton, 0, 2)
        Return panel
    End Function

    ''' <summary>
    ''' Seven stacked rows: title, name and thumbnail box, new and open buttons, tag picker with
    ''' preview strip, class filter, the maps and students pair that takes the remaining height, and
    ''' the action buttons.
    ''' </summary>
    Private Function CreateWorkspace() As Control
        Dim panel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 7,
            .RightToLeft = RightToLeft.Yes,
            .Padding = New Padding(7, 0, 5, 0),
            .Margin = New Padding(6, 0, 0, 0)
        }

        With panel
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 96))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 109))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 45))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 75))
        End With

        Dim title As Label = MakeLabel(Tr("Text", "Set Up Multi-Model Grading Session"), True)
        title.Font = New Font("Segoe UI", 14.0F, FontStyle.Bold)
        panel.Controls.Add(title, 0, 0)

        Dim sessionBox As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 3,
            .ColumnCount = 3,
            .Padding = New Padding(10, 2, 10, 3),
            .BackColor = Color.White,
            .RightToLeft = RightToLeft.No
        }
        With sessionBox
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 75))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 142))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 33))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End With
        Dim sessionLabel As Label = MakeLabel(Tr("SessionNameLabelEditable", "Session Name (editable)"), True)
        sessionLabel.ForeColor = _pink
        _sessionName.Name = "TextBoxMultiModelSessionName"
        _sessionName.Dock = DockStyle.Fill
        _sessionName.MaxLength = 150
        _sessionName.BackColor = Color.White
        _sessionName.TextAlign = HorizontalAlignment.Right

        _sessionThumbnail.Name = "PictureBoxSessionThumbnail64"
        _sessionThumbnail.Dock = DockStyle.Fill
        _sessionThumbnail.SizeMode = PictureBoxSizeMode.Zoom
        _sessionThumbnail.BackColor = Color.FromArgb(255, 233, 241)
        _sessionThumbnail.BorderStyle = BorderStyle.FixedSingle
        _sessionThumbnail.Cursor = Cursors.Hand
        ' Clicking the picture and clicking the button both open the picture chooser; the
        ' right-click menu is the only way to clear the picture.
        AddHandler _sessionThumbnail.Click, AddressOf OnChooseThumbnailClick
        Dim thumbnailMenu As New ContextMenuStrip()
        thumbnailMenu.Items.Add(Tr("RemoveSessionThumbnail", "Remove picture"), Nothing, AddressOf OnRemoveThumbnailClick)
        _sessionThumbnail.ContextMenuStrip = thumbnailMenu
        StyleButton(_changeThumbnailButton, Tr("ChooseSessionThumbnail", "Picture 64x64..."))
        _changeThumbnailButton.Name = "ButtonChooseSessionThumbnail"
        AddHandler _changeThumbnailButton.Click, AddressOf OnChooseThumbnailClick

        _sessionIdHint.Dock = DockStyle.Fill
        _sessionIdHint.ForeColor = _muted
        _sessionIdHint.Font = New Font("Segoe UI", 8.0F)
        _sessionIdHint.TextAlign = ContentAlignment.MiddleRight
        sessionBox.Controls.Add(_sessionThumbnail, 0, 0)
        ' The thumbnail spans all three rows of the first column, while the caption, name box and
        ' id hint stack in the second column.
        sessionBox.SetRowSpan(_sessionThumbnail, 3)
        sessionBox.Controls.Add(sessionLabel, 1, 0)
        sessionBox.Controls.Add(_sessionName, 1, 1)
        sessionBox.Controls.Add(_changeThumbnailButton, 2, 1)
        sessionBox.Controls.Add(_sessionIdHint, 1, 2)
        sessionBox.SetColumnSpan(_sessionIdHint, 2)
        panel.Controls.Add(sessionBox, 0, 1)

        Dim fileButtons As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(7, 3, 7, 3)
        }
        With fileButtons
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        End With
        StyleButton(_newButton, Tr("ButtonNewGradingSession", "New Session"))
        StyleButton(_openButton, Tr("ButtonOpenGradingSession", "Open Saved Session"))
        _newButton.Name = "ButtonNewGradingSession"
        _openButton.Name = "ButtonOpenGradingSession"
        AddHandler _newButton.Click, AddressOf OnNewSessionClick
        AddHandler _openButton.Click, AddressOf OnOpenSessionClick
        fileButtons.Controls.Add(_newButton, 0, 0)
        fileButtons.Controls.Add(_openButton, 1, 0)
        panel.Controls.Add(fileButtons, 0, 2)

        Dim tagRow As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 2,
            .Padding = New Padding(9, 1, 9, 1)
        }
        With tagRow
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 138))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End With
        Dim tagLabel As Label = MakeLabel(Tr("TagLabel", "Model Tag:"), True)
        _tagCombo.Name = "ComboBoxSessionTagPicture"
        _tagCombo.Dock = DockStyle.Fill
        ' DropDownList blocks typing, so SelectedItem is always a TagChoice or Nothing, which is
        ' what OnTagChoiceChanged and RenderTagPicturePreviews expect.
        _tagCombo.DropDownStyle = ComboBoxStyle.DropDownList
        _tagCombo.Margin = New Padding(2)
        Dim refreshTag As New Button()
        StyleButton(refreshTag, Tr("ButtonRefreshSessionTags", "Refresh"))
        refreshTag.Name = "ButtonRefreshSessionTags"
        refreshTag.Margin = New Padding(2)
        AddHandler refreshTag.Click, AddressOf RefreshTagChoices_Click
        ' Choosing a tag starts an import right away; there is no separate confirm button.
        AddHandler _tagCombo.SelectedIndexChanged, AddressOf OnTagChoiceChanged
        _tagInfo.TextAlign = ContentAlignment.MiddleRight
        _tagInfo.ForeColor = _muted
        _tagInfo.AutoEllipsis = True
        _tagInfo.Dock = DockStyle.Fill
        _tagInfo.Text = Tr("TagInitialHint", "Select a tag to import saved maps")
        Dim tagInfoRow As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = Padding.Empty,
            .Margin = Padding.Empty
        }
        With tagInfoRow
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End With
        _tagInfo.Font = New Font("Segoe UI", 8.5F)

        _tagPreviewGallery.Name = "FlowLayoutPanelSessionTagPicturePreviews"
        _tagPreviewGallery.Dock = DockStyle.Fill
        _tagPreviewGallery.FlowDirection = FlowDirection.LeftToRight
        ' One horizontal strip of fixed-size tiles that scrolls sideways when a tag has more
        ' templates than fit.
        _tagPreviewGallery.WrapContents = False
        _tagPreviewGallery.AutoScroll = True
        _tagPreviewGallery.BackColor = Color.FromArgb(255, 250, 252)
        _tagPreviewGallery.RightToLeft = RightToLeft.No
        _tagPreviewGallery.Margin = New Padding(0)
        tagInfoRow.Controls.Add(_tagInfo, 0, 0)
        tagInfoRow.Controls.Add(_tagPreviewGallery, 0, 1)

        tagRow.Controls.Add(tagLabel, 0, 0)
        tagRow.Controls.Add(_tagCombo, 1, 0)
        tagRow.Controls.Add(refreshTag, 2, 0)
        tagRow.Controls.Add(tagInfoRow, 0, 1)
        tagRow.SetColumnSpan(tagInfoRow, 3)
        panel.Controls.Add(tagRow, 0, 3)

        Dim classRow As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(9, 8, 9, 5)
        }
        With classRow
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 138))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        End With
        Dim classLabel As Label = MakeLabel(Tr("ClassLabel", "Class / Section:"))
        _classCombo.Name = "ComboBoxSessionClass"
        _classCombo.Dock = DockStyle.Fill
        ' Items are plain strings, with "All classes" first. PopulateStudents compares the
        ' selection with that translated text to decide whether to filter.
        _classCombo.DropDownStyle = ComboBoxStyle.DropDownList
        _classCombo.Margin = New Padding(2)
        classRow.Controls.Add(classLabel, 0, 0)
        classRow.Controls.Add(_classCombo, 1, 0)
        panel.Controls.Add(classRow, 0, 4)

        Dim pickerArea As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 3,
            .ColumnCount = 1,
            .Padding = New Padding(9, 2, 9, 4),
            .BackColor = Color.FromArgb(255, 235, 213)
        }
        With pickerArea
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        End With
        _mapTitle.Dock = DockStyle.Fill
        _mapTitle.ForeColor = _ink
        _mapTitle.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        _mapTitle.TextAlign = ContentAlignment.MiddleRight
        pickerArea.Controls.Add(_mapTitle, 0, 0)

        _studentList.Name = "CheckedListBoxSessionStudents"
        _studentList.Dock = DockStyle.Fill
        ' CheckOnClick toggles an item with a single click; each toggle raises ItemCheck, which
        ' OnStudentItemCheck turns into a change to the selected map.
        _studentList.CheckOnClick = True
        _studentList.IntegralHeight = False
        _studentList.RightToLeft = RightToLeft.Yes
        _studentList.BackColor = Color.White
        _studentList.BorderStyle = BorderStyle.FixedSingle
        pickerArea.Controls.Add(_studentList, 0, 1)
        _selectionCount.Dock = DockStyle.Fill
        _selectionCount.TextAlign = ContentAlignment.MiddleRight
        _selectionCount.ForeColor = _muted
        pickerArea.Controls.Add(_selectionCount, 0, 2)

        Dim mapsArea As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 1,
            .Padding = New Padding(5),
            .BackColor = Color.FromArgb(255, 250, 229)
        }
        With mapsArea
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 41))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End With
        Dim mapCounter As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2
        }
        With mapCounter
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 125))
        End With
        _mapCount.Dock = DockStyle.Fill
        _mapCount.TextAlign = ContentAlignment.MiddleRight
        _mapCount.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        StyleButton(_deleteMapButton, Tr("ButtonDeleteSelectedSessionMap", "Delete Map"))
        _deleteMapButton.Name = "ButtonDeleteSelectedSessionMap"
        AddHandler _deleteMapButton.Click, AddressOf OnDeleteMapClick
        mapCounter.Controls.Add(_mapCount, 0, 0)
        mapCounter.Controls.Add(_deleteMapButton, 1, 0)
        mapsArea.Controls.Add(mapCounter, 0, 0)
        _mapsHost.Name = "FlowLayoutPanelSessionMaps"
        _mapsHost.Dock = DockStyle.Fill
        _mapsHost.FlowDirection = FlowDirection.TopDown
        _mapsHost.WrapContents = False
        _mapsHost.AutoScroll = True
        _mapsHost.BackColor = Color.FromArgb(255, 253, 241)
        _mapsHost.RightToLeft = RightToLeft.No
        mapsArea.Controls.Add(_mapsHost, 0, 1)

        Dim pair As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        With pair
            ' Maps list on the left at 43% and the student picker on the right at 57% of the
            ' shared row.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57))
            .Controls.Add(mapsArea, 0, 0)
            .Controls.Add(pickerArea, 1, 0)
        End With
        panel.Controls.Add(pair, 0, 5)

        Dim actions As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Padding = New Padding(8, 9, 8, 5)
        }
        With actions
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 27))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 29))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16))
        End With
        StyleButton(_saveButton, Tr("ButtonSaveGradingSession", "Save Session to Disk"))
        StyleButton(_sendButton, Tr("ButtonSendGradingSession", "Publish Session to Server"))
        StyleButton(_singleModelButton, Tr("ButtonDeactivateMultiModelSession", "Return to Single Model"))
        ' The icon comes from an Icons folder beside the executable. The stream is opened with
        ' read sharing and the picture is copied into a new Bitmap, so the file is released once
        ' the Using block ends. Any failure leaves a text-only button.
        With _sendButton
            Dim publishIconPath As String = Path.Combine(AppContext.BaseDirectory, "Icons", "PublishMultiModelSession.png")
            If File.Exists(publishIconPath) Then
                Try
                    Using stream As New FileStream(publishIconPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Using source As Image = Image.FromStream(stream)
                            .Image = New Bitmap(source)
                        End Using
                    End Using
                    .ImageAlign = ContentAlignment.MiddleLeft
                    .TextImageRelation = TextImageRelation.ImageBeforeText
                Catch
                End Try
            End If
        End With
        Dim closeButton As New Button()
        StyleButton(closeButton, Tr("ButtonCloseGradingSession", "Close"))
        _saveButton.Name = "ButtonSaveGradingSession"
        _sendButton.Name = "ButtonSendGradingSession"
        _singleModelButton.Name = "ButtonDeactivateMultiModelSession"
        closeButton.Name = "ButtonCloseGradingSession"
        ' Returning Cancel and acting as CancelButton lets Escape close the form too. Every close
        ' still passes through OnClosing, which can stop it when there are unsaved changes.
        closeButton.DialogResult = DialogResult.Cancel
        AddHandler _saveButton.Click, AddressOf OnSaveSessionClick
        AddHandler _sendButton.Click, AddressOf OnSendSessionClick
        AddHandler _singleModelButton.Click, AddressOf OnUseSingleModelClick
        actions.Controls.Add(_saveButton, 0, 0)
        actions.Controls.Add(_sendButton, 1, 0)
        actions.Controls.Add(_singleModelButton, 2, 0)
        actions.Controls.Add(closeButton, 3, 0)
        panel.Controls.Add(actions, 0, 6)
        CancelButton = closeButton
        Return panel
    End Function


    ''' <summary>
    ''' The typed name is copied into the session only when it differs by ordinal comparison, so
    ''' setting the same text does not mark the session dirty. It is ignored while
    ''' RefreshSessionView writes the box and before any session exists.
    ''' </summary>
    Private Sub OnSessionNameChanged(sender As Object, e As EventArgs)
        If _settingSessionFields OrElse _session Is Nothing Then Return
        If Not String.Equals(_session.SessionName, _sessionName.Text, StringComparison.Ordinal) Then
            _session.SessionName = _sessionName.Text
            _dirty = True
        End If
    End Sub

    ''' <summary>
    ''' The previous bitmap is detached and disposed first, so repeated refreshes do not pile up
    ''' images. An empty or whitespace value leaves the box blank. Invalid Base64 (FormatException)
    ''' and undecodable image data (ArgumentException) are swallowed, also leaving it blank.
    ''' </summary>
    Private Sub ShowSessionThumbnail(base64 As String)
        Dim oldImage As Image = _sessionThumbnail.Image
        _sessionThumbnail.Image = Nothing
        If oldImage IsNot Nothing Then oldImage.Dispose()

        If String.IsNullOrWhiteSpace(base64) Then Return

        Try
            Dim bytes As Byte() = Convert.FromBase64String(base64)
            Using stream As New MemoryStream(bytes, writable:=False)
                Using loaded As Image = Image.FromStream(stream)
                    ' The decoded image is copied into a new Bitmap so the shown picture no longer
                    ' depends on the memory stream that the Using block closes.
                    _sessionThumbnail.Image = New Bitmap(loaded)
                End Using
            End Using
        Catch ex As FormatException
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Needs a session to write into. The chosen file is scaled to fit a 64 by 64 transparent
    ''' square with its aspect ratio kept and centered, then stored in the session as PNG Base64.
    ''' </summary>
    Private Sub OnChooseThumbnailClick(sender As Object, e As EventArgs)
        If _session Is Nothing Then Return

        Using dialog As New OpenFileDialog()
            dialog.Title = Tr("ChooseSessionPictureTitle", "Choose a picture for this session")
            dialog.Filter = "Image files|*.png;*.jpg;*.jpeg;*.bmp;*.gif|All files|*.*"
            dialog.CheckFileExists = True
            dialog.Multiselect = False
            Dim sessionArtFolder As String = Path.Combine(AppContext.BaseDirectory, "Icons", "SessionArt")
            If Directory.Exists(sessionArtFolder) Then dialog.InitialDirectory = sessionArtFolder
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Using loaded As Image = Image.FromFile(dialog.FileName)
                    Using icon As New Bitmap(64, 64, PixelFormat.Format32bppArgb)
                        Using g As Graphics = Graphics.FromImage(icon)
                            g.Clear(Color.Transparent)
                            g.InterpolationMode = InterpolationMode.HighQualityBicubic
                            g.SmoothingMode = SmoothingMode.HighQuality
                            ' The smaller of the two ratios is used so both sides fit. A 200 by
                            ' 100 picture gets min(0.32, 0.64) = 0.32 and is drawn 64 by 32 at
                            ' offset (0, 16).
                            Dim scale As Single = Math.Min(64.0F / loaded.Width, 64.0F / loaded.Height)
                            ' Max(1, ...) keeps a very thin picture at least one pixel thick. A
                            ' 1000 by 2 picture scales by 0.064, so its height of 0.128 rounds to
                            ' 0 and is raised to 1.
                            Dim width As Integer = Math.Max(1, CInt(loaded.Width * scale))
                            Dim height As Integer = Math.Max(1, CInt(loaded.Height * scale))
                            g.DrawImage(loaded, (64 - width) \ 2, (64 - height) \ 2, width, height)
                        End Using

                        Using ms As New MemoryStream()
                            icon.Save(ms, ImageFormat.Png)
                            _session.ThumbnailPngBase64 = Convert.ToBase64String(ms.ToArray())
                        End Using
                    End Using
                End Using
                ' Dirty is set and the picture shown only after encoding succeeds. A file that
                ' cannot be loaded as an image goes to the warning instead.
                _dirty = True
                ShowSessionThumbnail(_session.ThumbnailPngBase64)
            Catch ex As Exception
                MessageBox.Show(Me, Tr("SessionThumbnailError", "Could not open the selected picture: ") & ex.Message, Tr("SessionTitle", "Grading Session"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' An empty string means no picture, both for ShowSessionThumbnail and for the saved-session
    ''' cards, which skip whitespace thumbnails.
    ''' </summary>
    Private Sub OnRemoveThumbnailClick(sender As Object, e As EventArgs)
        If _session Is Nothing Then Return
        _session.ThumbnailPngBase64 = String.Empty
        _dirty = True
        ShowSessionThumbnail(String.Empty)
    End Sub

    ''' <summary>
    ''' CreatedUtc is parsed as a DateTimeOffset and shown in local time as yyyy/MM/dd. A null or
    ''' unparsable value gives an empty string, so the card shows only the map count.
    ''' </summary>
    Private Shared Function FormatSessionDate(session As OMRMultiModelSessionData) As String
        Dim created As DateTimeOffset
        If DateTimeOffset.TryParse(If(session.CreatedUtc, String.Empty), created) Then
            Return created.ToLocalTime().ToString("yyyy/MM/dd")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Rebuilds every sidebar card from the store's list on each call. Each card and all its
    ''' children carry the SessionId in Tag, so one handler per action serves every click target.
    ''' The open session's card is highlighted by a case-insensitive id match. Layout is resumed in
    ''' Finally even if building fails.
    ''' </summary>
    Private Sub RefreshSavedSessions()
        Dim sessions As List(Of OMRMultiModelSessionData) = OMRMultiModelGradingSessionStore.ListSavedSessions()
        _savedSessionCount.Text = String.Format(Tr("SavedSessionCount", "{0} saved"), sessions.Count)

        _savedSessionsHost.SuspendLayout()
        Try
            ' Removes index 0 repeatedly instead of looping with For Each, because the collection
            ' shrinks as each card is taken out.
            While _savedSessionsHost.Controls.Count > 0
                Dim oldControl As Control = _savedSessionsHost.Controls(0)
                _savedSessionsHost.Controls.RemoveAt(0)
                ' A picture box does not dispose its image, so each card's thumbnail is released here.
                For Each child As Control In oldControl.Controls
                    Dim oldThumb As PictureBox = TryCast(child, PictureBox)
                    If oldThumb IsNot Nothing AndAlso oldThumb.Image IsNot Nothing Then
                        Dim oldImage As Image = oldThumb.Image
                        oldThumb.Image = Nothing
                        oldImage.Dispose()
                    End If
                Next
                oldControl.Dispose()
            End While
            For Each sessionItem As OMRMultiModelSessionData In sessions
                Dim card As New TableLayoutPanel With {
                    .Name = "SavedSession_" & sessionItem.SessionId,
                    .Tag = sessionItem.SessionId,
                    .ColumnCount = 3,
                    .RowCount = 2,
                    .Size = New Size(232, 103),
                    .Margin = New Padding(2, 5, 2, 5),
                    .Padding = New Padding(3),
                    .RightToLeft = RightToLeft.No,
                    .BackColor = If(_session IsNot Nothing AndAlso String.Equals(_session.SessionId, sessionItem.SessionId, StringComparison.OrdinalIgnoreCase), Color.FromArgb(242, 199, 225), Color.White)
                }
                With card
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 64))
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 35))
                    .RowStyles.Add(New RowStyle(SizeType.Percent, 62))
                    .RowStyles.Add(New RowStyle(SizeType.Percent, 38))
                End With
                AddHandler card.Click, AddressOf OnSavedSessionCardClick

                Dim thumb As New PictureBox With {
                    .Dock = DockStyle.Fill,
                    .Tag = sessionItem.SessionId,
                    .BackColor = Color.FromArgb(255, 222, 234),
                    .SizeMode = PictureBoxSizeMode.Zoom,
                    .Cursor = Cursors.Hand
                }
                ' A thumbnail that cannot be decoded is skipped silently; the card still appears
                ' with the plain background.
                If Not String.IsNullOrWhiteSpace(sessionItem.ThumbnailPngBase64) Then
                    Try
                        Dim bytes As Byte() = Convert.FromBase64String(sessionItem.ThumbnailPngBase64)
                        Using buffer As New MemoryStream(bytes, False)
                            Using image As Image = Image.FromStream(buffer)
                                thumb.Image = New Bitmap(image)
                            End Using
                        End Using
                    Catch
                    End Try
                End If
                AddHandler thumb.Click, AddressOf OnSavedSessionCardClick
                card.Controls.Add(thumb, 0, 0)
                card.SetRowSpan(thumb, 2)

                Dim nameLabel As Label = New Label() With {
                    .Dock = DockStyle.Fill,
                    .Text = If(sessionItem.SessionName, String.Empty),
                    .Tag = sessionItem.SessionId,
                    .AutoEllipsis = True,
                    .RightToLeft = RightToLeft.Yes,
                    .TextAlign = ContentAlignment.MiddleRight,
                    .Cursor = Cursors.Hand,
                    .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
                }
                AddHandler nameLabel.Click, AddressOf OnSavedSessionCardClick
                card.Controls.Add(nameLabel, 1, 0)

                Dim dateLabel As Label = New Label()
                dateLabel.Dock = DockStyle.Fill
                ' Second line reads as the date, a bar, then the map count, for example "  | 3
                ' maps" when the creation date cannot be parsed.
                dateLabel.Text = FormatSessionDate(sessionItem) & "  | " & sessionItem.Maps.Count.ToString() & " " & Tr("SessionMapsShort", "maps")
                dateLabel.Tag = sessionItem.SessionId
                dateLabel.AutoEllipsis = True
                dateLabel.RightToLeft = RightToLeft.Yes
                dateLabel.TextAlign = ContentAlignment.MiddleRight
                dateLabel.Cursor = Cursors.Hand
                dateLabel.Font = New Font("Segoe UI", 8.0F)
                dateLabel.ForeColor = _muted
                AddHandler dateLabel.Click, AddressOf OnSavedSessionCardClick
                card.Controls.Add(dateLabel, 1, 1)

                ' The star shows the saved IsFavorite value; OnToggleFavoriteSessionClick flips it
                ' through the store and rebuilds the cards.
                Dim favoriteButton As New Button() With {
                    .Tag = sessionItem.SessionId,
                    .Dock = DockStyle.Fill,
                    .FlatStyle = FlatStyle.Flat,
                    .Text = If(sessionItem.IsFavorite, "★", "☆"),
                    .ForeColor = Color.FromArgb(199, 126, 0),
                    .Font = New Font("Segoe UI Symbol", 14.0F),
                    .BackColor = Color.White,
                    .Margin = New Padding(1)
                }
                favoriteButton.FlatAppearance.BorderSize = 0
                favoriteButton.AccessibleName = Tr("FavoriteSession", "Favorite session")
                AddHandler favoriteButton.Click, AddressOf OnToggleFavoriteSessionClick
                card.Controls.Add(favoriteButton, 2, 0)

                Dim deleteButton As New Button() With {
                    .Tag = sessionItem.SessionId,
                    .Dock = DockStyle.Fill,
                    .FlatStyle = FlatStyle.Flat,
                    .Text = "×",
                    .ForeColor = Color.DarkRed,
                    .Font = New Font("Segoe UI", 13.0F),
                    .BackColor = Color.White,
                    .Margin = New Padding(1)
                }
                deleteButton.FlatAppearance.BorderSize = 0
                deleteButton.AccessibleName = Tr("DeleteSavedSession", "Delete saved session")
                AddHandler deleteButton.Click, AddressOf OnDeleteSavedSessionClick
                card.Controls.Add(deleteButton, 2, 1)

                _savedSessionsHost.Controls.Add(card)
            Next
        Finally
            _savedSessionsHost.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when nothing would be lost, when the user chose No (discard), or when saving
    ''' worked. It returns False on Cancel, on Yes with no maps, or when validation or saving fails,
    ''' so the caller keeps the current session. Saving goes through RequireTagLinkedSession first.
    ''' </summary>
    Private Function ConfirmSwitchSession() As Boolean
        If Not _dirty Then Return True

        Dim answer As DialogResult = MessageBox.Show(
            Me,
            Tr("UnsavedChangesPrompt", "There are unsaved changes to the session. Save before closing?"),
            Tr("SaveSessionTitle", "Save Session"),
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question)

        If answer = DialogResult.Cancel Then Return False
        If answer = DialogResult.Yes Then
            If _session Is Nothing OrElse _session.Maps.Count = 0 Then
                MessageBox.Show(Me, Tr("EmptySessionCannotSave", "The session contains no maps and cannot be saved yet."), Tr("SaveSessionTitle", "Save Session"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Try
                RequireTagLinkedSession()
                OMRMultiModelGradingSessionStore.Save(_session)
            Catch ex As Exception
                MessageBox.Show(Me, Tr("SaveSessionError", "Could not save the session: ") & ex.Message, Tr("ErrorTitle", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Asks about unsaved work before reading anything. Only after the load succeeds does it tell
    ''' the store to unpublish and to select the loaded session, and then it replaces all form
    ''' state. The first map, if any, is selected. Any exception leaves the form on the previous
    ''' session.
    ''' </summary>
    Private Sub OpenSavedSession(sessionId As String)
        If Not ConfirmSwitchSession() Then Return

        Try
            Dim loaded As OMRMultiModelSessionData = OMRMultiModelGradingSessionStore.ReadSavedById(sessionId)
            If loaded Is Nothing Then
                MessageBox.Show(Me, Tr("NoSavedSession", "No session has been saved to disk."), Tr("OpenSessionTitle", "Open Session"))
                Return
            End If

            OMRMultiModelGradingSessionStore.Unpublish()
            OMRMultiModelGradingSessionStore.SelectCurrent(loaded)
            _session = loaded
            _activeSession = loaded
            _selectedSavedSessionId = loaded.SessionId
            _selectedMap = If(loaded.Maps.Count > 0, loaded.Maps(0), Nothing)
            _dirty = False
            ' Clears the tag choice so the previews show the loaded session's maps rather than the
            ' last tag's templates. The SelectedIndexChanged this raises reaches
            ' OnTagChoiceChanged, which returns because no TagChoice is selected.
            _tagCombo.SelectedIndex = -1
            RefreshSessionView()
            RefreshSavedSessions()
        Catch ex As Exception
            MessageBox.Show(Me, Tr("OpenSessionError", "Could not open session: ") & ex.Message, Tr("ErrorTitle", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Name label, date label, picture and card all route here through their Tag. Clicking the
    ''' session that is already open does nothing, so it is not read again from disk.
    ''' </summary>
    Private Sub OnSavedSessionCardClick(sender As Object, e As EventArgs)
        Dim control As Control = TryCast(sender, Control)
        Dim savedSessionId As String = If(control Is Nothing, String.Empty, TryCast(control.Tag, String))
        If String.IsNullOrWhiteSpace(savedSessionId) Then Return
        If _session IsNot Nothing AndAlso String.Equals(_session.SessionId, savedSessionId, StringComparison.OrdinalIgnoreCase) Then Return
        OpenSavedSession(savedSessionId)
    End Sub

    ''' <summary>
    ''' Reads the saved copy to decide the new value, so the toggle follows the disk state. It is
    ''' mirrored into the open session when the ids match, so a later save of that session keeps the
    ''' new favorite flag.
    ''' </summary>
    Private Sub OnToggleFavoriteSessionClick(sender As Object, e As EventArgs)
        Dim control As Control = TryCast(sender, Control)
        Dim sessionId As String = If(control Is Nothing, String.Empty, TryCast(control.Tag, String))
        If String.IsNullOrWhiteSpace(sessionId) Then Return

        Try
            Dim savedSession As OMRMultiModelSessionData = OMRMultiModelGradingSessionStore.ReadSavedById(sessionId)
            If savedSession Is Nothing Then Return
            Dim makeFavorite As Boolean = Not savedSession.IsFavorite
            OMRMultiModelGradingSessionStore.UpdateFavorite(sessionId, makeFavorite)
            If _session IsNot Nothing AndAlso String.Equals(_session.SessionId, sessionId, StringComparison.OrdinalIgnoreCase) Then _session.IsFavorite = makeFavorite
            RefreshSavedSessions()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Tr("ErrorTitle", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Deleting the open session is refused while it has unsaved changes. After confirmation, with
    ''' No as the default button, the open session is unpublished and then deleted, and the form
    ''' moves to a fresh empty session. Deleting any other session only rebuilds the sidebar.
    ''' </summary>
    Private Sub OnDeleteSavedSessionClick(sender As Object, e As EventArgs)
        Dim control As Control = TryCast(sender, Control)
        Dim sessionId As String = If(control Is Nothing, String.Empty, TryCast(control.Tag, String))
        If String.IsNullOrWhiteSpace(sessionId) Then Return

        Dim isCurrentSession As Boolean = _session IsNot Nothing AndAlso String.Equals(_session.SessionId, sessionId, StringComparison.OrdinalIgnoreCase)
        If isCurrentSession AndAlso _dirty Then
            MessageBox.Show(Me, Tr("SaveOrDiscardBeforeDelete", "Save or discard your current changes before deleting this session."), Tr("DeleteSavedSession", "Delete saved session"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If MessageBox.Show(Me,
                            Tr("ConfirmDeleteSavedSession", "Permanently delete this saved session? Other sessions will not be affected."),
                            Tr("DeleteSavedSession", "Delete saved session"),
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Warning,
                            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Try
            If isCurrentSession Then OMRMultiModelGradingSessionStore.Unpublish()
            OMRMultiModelGradingSessionStore.DeleteSavedSession(sessionId)
            If isCurrentSession Then
                _session = OMRMultiModelGradingSessionStore.NewSession()
                _activeSession = _session
                _selectedMap = Nothing
                _dirty = False
                _selectedSavedSessionId = String.Empty
                _tagCombo.SelectedIndex = -1
                RefreshSessionView()
            End If
            RefreshSavedSessions()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Tr("ErrorTitle", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the form is first shown rather than in the constructor, so load errors appear over
    ''' a visible form. Class names are trimmed, blanks are dropped and duplicates merged regardless
    ''' of case, then sorted under "All classes".
    ''' </summary>
    Private Sub OnShown(sender As Object, e As EventArgs)
        Try
            _allStudents = StudentRepository.GetActiveStudents()
            Dim classes As New SortedSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
            For Each student In _allStudents
                Dim label As String = If(student.ClassName, String.Empty).Trim()
                If label.Length > 0 Then classes.Add(label)
            Next
            _classCombo.Items.Clear()
            _classCombo.Items.Add(Tr("AllClasses", "All classes"))
            For Each className In classes
                _classCombo.Items.Add(className)
            Next
            ' Selecting index 0 raises OnClassChanged, which returns at once because _session is
            ' still Nothing; the session is created next and the views are filled afterwards.
            _classCombo.SelectedIndex = 0
            _session = OMRMultiModelGradingSessionStore.NewSession()
            _selectedMap = Nothing
            _dirty = False
            RefreshTagChoices()
            RefreshSessionView()
            RefreshSavedSessions()
        Catch ex As Exception
            MessageBox.Show(Me, Tr("InitializeSessionError", "Could not initialize session: ") & ex.Message, Tr("SessionTitle", "Grading Session"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub RefreshTagChoices_Click(sender As Object, e As EventArgs)
        RefreshTagChoices()
    End Sub

    ''' <summary>
    ''' Groups discovered entries by tag value ignoring case, sorts the groups, and adds one
    ''' TagChoice per group with its template count. Discover reports unreadable files through the
    ''' ByRef counter, which is appended to the hint. On error the entry list is emptied. Previews
    ''' are drawn after the flag is cleared.
    ''' </summary>
    Private Sub RefreshTagChoices()
        _populatingTagChoices = True
        Try
            _tagCombo.Items.Clear()
            Dim unreadableFiles As Integer = 0
            _savedTaggedTemplates = OMRTagPictureSavedTemplateIndex.Discover(unreadableFiles)
            For Each group In _savedTaggedTemplates _
                                .GroupBy(Function(item) item.TagValue, StringComparer.OrdinalIgnoreCase) _
                                .OrderBy(Function(g) g.Key, StringComparer.OrdinalIgnoreCase)
                _tagCombo.Items.Add(New TagChoice() With {
                    .TagName = group.Key,
                    .TemplateCount = group.Count()
                               })
            Next
            ' With no tag selected, RenderTagPicturePreviews shows the templates linked to the
            ' current maps instead of a tag's templates.
            _tagCombo.SelectedIndex = -1
            _tagInfo.Text = If(_tagCombo.Items.Count = 0,
                              Tr("TagNoSavedTemplates", "No saved TagPicture was found in the Templates folder."),
                              Tr("TagChooseHint", "Select a tag to add its saved model maps. Tags do not assign students automatically."))
            If unreadableFiles > 0 Then
                _tagInfo.Text &= String.Format(Tr("TagUnreadableFiles", " (Unreadable files: {0})"), unreadableFiles)
            End If
        Catch ex As Exception
            _savedTaggedTemplates.Clear()
            _tagInfo.Text = Tr("TagFilesReadError", "Could not read model files: ") & ex.Message
        Finally
            _populatingTagChoices = False
        End Try
        RenderTagPicturePreviews()
    End Sub

    ''' <summary>
    ''' Old tiles and their bitmaps are disposed first. With a tag selected, every template with
    ''' that tag value is shown. Otherwise only templates whose file path matches a current map's
    ''' SourceTemplatePath appear, so unlinked maps or maps whose template was not found get no
    ''' tile.
    ''' </summary>
    Private Sub RenderTagPicturePreviews()
        While _tagPreviewGallery.Controls.Count > 0
            Dim old As Control = _tagPreviewGallery.Controls(0)
            _tagPreviewGallery.Controls.RemoveAt(0)
            old.Dispose()
        End While
        For Each image In _tagPreviewImages
            image.Dispose()
        Next
        _tagPreviewImages.Clear()

        Dim selectedChoice As TagChoice = TryCast(_tagCombo.SelectedItem, TagChoice)
        Dim previewEntries As New List(Of OMRTagPictureSavedTemplateIndex.Entry)()
        If selectedChoice IsNot Nothing Then
            previewEntries.AddRange(_savedTaggedTemplates.Where(Function(item) String.Equals(item.TagValue, selectedChoice.TagName, StringComparison.OrdinalIgnoreCase)))
        ElseIf _session IsNot Nothing AndAlso _session.Maps IsNot Nothing Then
            For Each map In _session.Maps
                Dim currentTemplatePath As String = If(map.SourceTemplatePath, String.Empty)
                ' Exact case-insensitive match between the stored path and the path reported by
                ' the index; the first matching entry is used.
                Dim entry As OMRTagPictureSavedTemplateIndex.Entry = _savedTaggedTemplates.FirstOrDefault(Function(item) String.Equals(item.FilePath, currentTemplatePath, StringComparison.OrdinalIgnoreCase))
                If entry IsNot Nothing Then previewEntries.Add(entry)
            Next
        End If

        For Each entry In previewEntries
            Dim tile As New Panel()
            tile.Width = 174
            tile.Height = 65
            tile.Margin = New Padding(4, 3, 4, 2)
            tile.BackColor = Color.White
            tile.BorderStyle = BorderStyle.FixedSingle

            Dim thumb As New PictureBox()
            thumb.Left = 3
            thumb.Top = 3
            thumb.Width = 56
            thumb.Height = 56
            thumb.SizeMode = PictureBoxSizeMode.Zoom
            thumb.BackColor = Color.White
            If Not String.IsNullOrWhiteSpace(entry.PreviewImageBase64) Then
                Try
                    Dim imageBytes As Byte() = Convert.FromBase64String(entry.PreviewImageBase64)
                    Using ms As New MemoryStream(imageBytes)
                        Using original As Image = Image.FromStream(ms)
                            ' The clone is kept in _tagPreviewImages so it can be disposed on the
                            ' next rebuild; the original dies with its stream.
                            Dim clone As Image = New Bitmap(original)
                            _tagPreviewImages.Add(clone)
                            thumb.Image = clone
                        End Using
                    End Using
                Catch ex As ArgumentException
                Catch ex As FormatException
                Catch ex As IO.IOException
                End Try
            End If

            ' A missing or blank letter shows as "?" in the caption, marking templates that cannot
            ' be imported until a letter is added.
            Dim tagCode As String = If(entry.TagLetter, String.Empty).Trim()
            Dim caption As New Label()
            caption.Left = 63
            caption.Top = 3
            caption.Width = 106
            caption.Height = 56
            caption.Text = entry.TemplateName & Environment.NewLine & entry.TagValue & "  [" & If(tagCode.Length > 0, tagCode, "?") & "]"
            caption.Font = New Font("Segoe UI", 8.0F)
            caption.ForeColor = _ink
            caption.TextAlign = ContentAlignment.MiddleLeft
            caption.AutoEllipsis = True

            tile.Controls.Add(thumb)
            tile.Controls.Add(caption)
            _tagPreviewGallery.Controls.Add(tile)
        Next
    End Sub

    ''' <summary>
    ''' Imports every template with the chosen tag, all or nothing. An entry is skipped if its file
    ''' is already linked. It is an error if it has no letter, repeats a tag and letter pair, fails
    ''' inspection, or differs in question count or total score from the reference. An entry whose
    ''' fingerprint matches an unlinked map relinks that map. Any error leaves the session
    ''' unchanged.
    ''' </summary>
    Private Sub OnTagChoiceChanged(sender As Object, e As EventArgs)
        If _populatingTagChoices OrElse _session Is Nothing Then Return
        Dim choice As TagChoice = TryCast(_tagCombo.SelectedItem, TagChoice)
        If choice Is Nothing Then Return

        Dim selectedEntries As List(Of OMRTagPictureSavedTemplateIndex.Entry) = _savedTaggedTemplates.Where(Function(entry) String.Equals(entry.TagValue, choice.TagName, StringComparison.OrdinalIgnoreCase)).ToList()
        Dim addedMaps As New List(Of OMRMultiModelMapData)()
        Dim existingMapsToLink As New List(Of KeyValuePair(Of OMRMultiModelMapData, String))()
        Dim relinkedMapIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim errors As New List(Of String)()
        ' -1 means no reference yet. With an empty session, the first entry that passes inspection
        ' sets the question count and total score that every later entry must match.
        Dim expectedRowCount As Integer = -1
        Dim expectedMaxScore As Double = -1
        If _session.Maps.Count > 0 Then
            expectedRowCount = _session.Maps(0).RowCount
            expectedMaxScore = _session.Maps(0).MaxScore
        End If
        Dim skipped As Integer = 0
        Dim seenTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Seeds seenTags with the tag and letter pairs of maps already in the session, keyed like
        ' "Math|B", so an imported model cannot reuse a letter another map holds under the same
        ' tag.
        For Each current In _session.Maps
            Dim currentTemplatePath As String = If(current.SourceTemplatePath, String.Empty)
            Dim saved As OMRTagPictureSavedTemplateIndex.Entry = _savedTaggedTemplates.FirstOrDefault(Function(item) String.Equals(item.FilePath, currentTemplatePath, StringComparison.OrdinalIgnoreCase))
            If saved IsNot Nothing AndAlso saved.TagLetter.Trim().Length > 0 Then seenTags.Add(saved.TagValue.Trim() & "|" & saved.TagLetter.Trim())
        Next
        For Each entry In selectedEntries
            Dim entryFilePath As String = Path.GetFullPath(entry.FilePath)
            ' Compares full paths so two spellings of the same file count as one. A match is
            ' counted as skipped rather than as an error.
            Dim sourceAlreadyPresent As Boolean = _session.Maps.Any(Function(m) Not String.IsNullOrWhiteSpace(m.SourceTemplatePath) AndAlso String.Equals(Path.GetFullPath(m.SourceTemplatePath), entryFilePath, StringComparison.OrdinalIgnoreCase))
            If sourceAlreadyPresent Then
                skipped += 1
                Continue For
            End If
            If String.IsNullOrWhiteSpace(entry.TagLetter) Then
                errors.Add(entry.TemplateName & ": " & Tr("TagLetterRequired", "Add a unique letter to the model TagPicture and save the Answer Sheet first."))
                Continue For
            End If
            Dim tagLetterKey As String = entry.TagValue.Trim() & "|" & entry.TagLetter.Trim()
            If Not seenTags.Add(tagLetterKey) Then
                errors.Add(entry.TemplateName & ": " & Tr("TagLetterDuplicate", "This TagPicture tag and model letter are already used by another model."))
                Continue For
            End If

            Try
                Dim snapshot As String = OMRTagPictureSavedTemplateIndex.BuildGradingSnapshot(entry)
                Dim questionCount As Integer = 0
                Dim totalScore As Double = 0.0R
                Dim inspectionError As String = String.Empty
                If Not OMRMultiModelGradingSessionStore.InspectSnapshot(snapshot, questionCount, totalScore, inspectionError) Then
                    errors.Add(entry.TemplateName & ": " & inspectionError)
                    Continue For
                End If
                If expectedRowCount < 0 Then
                    expectedRowCount = questionCount
                    expectedMaxScore = totalScore
                ElseIf questionCount <> expectedRowCount OrElse Math.Abs(totalScore - expectedMaxScore) > 0.0001R Then
                    errors.Add(String.Format(Tr("TagMismatchQuestionCount", "{0}: question count or total score differs"), entry.TemplateName))
                    Continue For
                End If
                Dim fingerprint As String = OMRMultiModelGradingSessionStore.Fingerprint(snapshot)
                Dim capturedEntryFilePath As String = entryFilePath
                ' Only maps with no source path can be relinked, and relinkedMapIds stops two
                ' entries from claiming the same map. The pair is recorded now and applied only
                ' after every entry has passed.
                Dim existing As OMRMultiModelMapData = _session.Maps.FirstOrDefault(
                    Function(m)
                        Return String.IsNullOrWhiteSpace(m.SourceTemplatePath) _
                            AndAlso Not relinkedMapIds.Contains(m.MapId) _
                            AndAlso String.Equals(m.Fingerprint, fingerprint, StringComparison.OrdinalIgnoreCase)
                    End Function)
                If existing IsNot Nothing Then
                    relinkedMapIds.Add(existing.MapId)
                    existingMapsToLink.Add(New KeyValuePair(Of OMRMultiModelMapData, String)(existing, capturedEntryFilePath))
                    Continue For
                End If
                addedMaps.Add(New OMRMultiModelMapData() With {
                    .MapId = Guid.NewGuid().ToString("N"),
                    .MapName = entry.TemplateName,
                    .Fingerprint = fingerprint,
                    .SourceTemplatePath = capturedEntryFilePath,
                    .GradingPackageJson = snapshot,
                    .RowCount = questionCount,
                    .MaxScore = totalScore
                    })
            Catch ex As Exception
                errors.Add(entry.TemplateName & ": " & ex.Message)
            End Try
        Next
        ' Only the first five errors are listed. Returning here, before relinks or additions are
        ' applied, is what keeps a failed import from changing the session.
        If errors.Count > 0 Then
            MessageBox.Show(Me,
                           Tr("TagValidationFailed", "No maps were added because some models are incompatible:") & Environment.NewLine & String.Join(Environment.NewLine, errors.Take(5)),
                           Tr("TagValidationTitle", "TagPicture validation"),
                           MessageBoxButtons.OK,
                           MessageBoxIcon.Warning)
            Return
        End If
        For Each pair In existingMapsToLink
            pair.Key.SourceTemplatePath = pair.Value
        Next

        ' New maps go after the existing ones, and the first new map becomes selected so its
        ' student list opens at once.
        _session.Maps.AddRange(addedMaps)
        If existingMapsToLink.Count > 0 OrElse addedMaps.Count > 0 Then _activeSession = _session
        If addedMaps.Count > 0 Then _selectedMap = addedMaps(0)
        If existingMapsToLink.Count > 0 OrElse addedMaps.Count > 0 Then
            _dirty = True
            RefreshSessionView()
        End If
        ' "Already present" adds skipped entries and relinked maps. For example, 2 skipped, 1
        ' relinked and 1 new gives "added 1, already present 3".
        _tagInfo.Text = String.Format(Tr("TagImportSummary", "{0}: added {1}, already present {2} models."), choice.TagName, addedMaps.Count, skipped + existingMapsToLink.Count)
        If addedMaps.Count > 0 OrElse existingMapsToLink.Count > 0 Then
            MessageBox.Show(Me,
                           String.Format(Tr("TagImportedMessage", "Saved maps were linked to tag {0}.\nAssign students to each map, then save and publish the session to the server."), choice.TagName),
                           OMRMessageBoxText.T("M058", "TagPicture"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Central redraw after any change. It writes name, id and thumbnail under
    ''' _settingSessionFields and rebuilds the map cards with MapId in Tag. It sets which buttons
    ''' are enabled, then redraws previews and the student list. The store's saved list and publish
    ''' state are read on every call.
    ''' </summary>
    Private Sub RefreshSessionView()
        If _session Is Nothing Then Return

        _settingSessionFields = True
        Try
            _sessionName.Text = _session.SessionName
            _sessionIdHint.Text = "ID: " & _session.SessionId
            ShowSessionThumbnail(_session.ThumbnailPngBase64)
        Finally
            _settingSessionFields = False
        End Try

        _mapCount.Text = String.Format(Tr("MapCount", "{0} maps"), _session.Maps.Count)
        _mapsHost.SuspendLayout()
        Try
            While _mapsHost.Controls.Count > 0
                Dim oldControl As Control = _mapsHost.Controls(0)
                _mapsHost.Controls.RemoveAt(0)
                oldControl.Dispose()
            End While
            ' An empty session shows a placeholder label instead of cards, so the list area never
            ' looks broken.
            If _session.Maps.Count = 0 Then
                Dim empty As Label = MakeLabel(Tr("NoSessionMaps", "No maps have been added yet."))
                empty.ForeColor = _muted
                empty.Width = 195
                empty.Height = 78
                empty.TextAlign = ContentAlignment.MiddleCenter
                _mapsHost.Controls.Add(empty)
            Else
                For Each mapItem In _session.Maps
                    Dim button As New Button() With {
                        .Name = "ButtonSessionMap_" & mapItem.MapId,
                        .Text = mapItem.MapName & Environment.NewLine &
                                String.Format(Tr("MapCardCounts", "{0} students | {1} items"), mapItem.Students.Count, mapItem.RowCount),
                        .Size = New Size(195, 100),
                        .Margin = New Padding(5, 5, 5, 5),
                        .FlatStyle = FlatStyle.Flat,
                        .BackColor = If(ReferenceEquals(mapItem, _selectedMap), Color.FromArgb(245, 200, 220), _palePink),
                        .ForeColor = _ink,
                        .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
                    }
                    button.FlatAppearance.BorderColor = _pink
                    button.Tag = mapItem.MapId
                    AddHandler button.Click, AddressOf OnMapCardClick
                    _mapsHost.Controls.Add(button)
                Next
            End If
        Finally
            _mapsHost.ResumeLayout(True)
        End Try

        ' Delete needs a selected map; save and publish need at least one map; open needs a saved
        ' session on disk; return to single model needs the store to report a published session.
        _deleteMapButton.Enabled = _selectedMap IsNot Nothing
        _saveButton.Enabled = _session.Maps.Count > 0
        _openButton.Enabled = OMRMultiModelGradingSessionStore.ListSavedSessions().Count > 0
        _sendButton.Enabled = _session.Maps.Count > 0
        _sendButton.Text = Tr("ButtonSendGradingSession", "Publish Session to Server")
        _singleModelButton.Enabled = OMRMultiModelGradingSessionStore.HasPublishedSession
        RenderTagPicturePreviews()
        PopulateStudents()
    End Sub

    ''' <summary>
    ''' The map is found from the card's Tag by case-insensitive id. An id that no longer matches
    ''' makes _selectedMap Nothing, which disables the student list on refresh.
    ''' </summary>
    Private Sub OnMapCardClick(sender As Object, e As EventArgs)
        Dim selectedButton As Button = TryCast(sender, Button)
        If selectedButton Is Nothing OrElse _session Is Nothing Then Return
        Dim selectedMapId As String = TryCast(selectedButton.Tag, String)
        _selectedMap = _session.Maps.FirstOrDefault(Function(m) String.Equals(m.MapId, selectedMapId, StringComparison.OrdinalIgnoreCase))
        RefreshSessionView()
    End Sub

    ''' <summary>
    ''' Lists students from the chosen class, or all students, checking each one whose StudentID is
    ''' already in the selected map. A student held by another map is tagged with the first such
    ''' map's name, which blocks checking. With no map selected, the list is emptied and disabled.
    ''' </summary>
    Private Sub PopulateStudents()
        _populating = True
        Try
            _studentList.Items.Clear()
            _studentList.Enabled = _selectedMap IsNot Nothing
            If _selectedMap Is Nothing Then
                _mapTitle.Text = Tr("OpenMapForStudents", "Open a grading map to assign students to it")
                _selectionCount.Text = Tr("SelectedStudentsZero", "Selected students: 0")
                Return
            End If

            _mapTitle.Text = String.Format(Tr("MapStudentsTitle", "Students in {0} — change selections, then save the session"), _selectedMap.MapName)
            Dim selected As New HashSet(Of Integer)(_selectedMap.Students.Select(Function(s) s.StudentID))
            ' With no class selected, the filter falls back to the "All classes" text, so every
            ' student is listed.
            Dim selectedClass As String = If(TryCast(_classCombo.SelectedItem, String), Tr("AllClasses", "All classes"))
            For Each student In _allStudents
                If selectedClass <> Tr("AllClasses", "All classes") AndAlso
                   Not String.Equals((If(student.ClassName, String.Empty)).Trim(), selectedClass, StringComparison.CurrentCultureIgnoreCase) Then
                    Continue For
                End If
                Dim [option] As New StudentOption(student)
                ' The selected map itself is skipped, so only assignments in other maps mark a
                ' student as taken.
                For Each assigned As OMRMultiModelMapData In _session.Maps
                    If ReferenceEquals(assigned, _selectedMap) Then Continue For
                    Dim capturedStudentId As Integer = student.StudentID
                    If assigned.Students.Any(Function(s) s.StudentID = capturedStudentId) Then
                        [option].OtherMapName = assigned.MapName
                        Exit For
                    End If
                Next
                _studentList.Items.Add([option], selected.Contains(student.StudentID))
            Next

            UpdateSelectionCount()
        Finally
            _populating = False
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a student for the checked list. ToString appends the number and any other map; a
    ''' student numbered 17 who is held by map M shows as the name followed by "  (17)  [Assigned to
    ''' M]".
    ''' </summary>
    Private NotInheritable Class StudentOption
        Public ReadOnly Property Student As StudentRecord
        Public Property OtherMapName As String = String.Empty
        Public Sub New(student As StudentRecord)
            _Student = student
        End Sub
        Public Overrides Function ToString() As String
            Dim number As String = If(Student.StudentNumber, String.Empty)
            Dim description As String = If(Student.StudentName, String.Empty)
            If number.Length > 0 Then description &= "  (" & number & ")"
            If OtherMapName.Length > 0 Then description &= String.Format(Tr("StudentOtherMap", "  [Assigned to {0}]"), OtherMapName)
            Return description
        End Function
    End Class

    ''' <summary>
    ''' Changing the class only refilters the list; assignments in maps are not changed by the
    ''' filter.
    ''' </summary>
    Private Sub OnClassChanged(sender As Object, e As EventArgs)
        If _session Is Nothing Then Return
        PopulateStudents()
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the state changes, so the handler reads e.NewValue and can cancel it
    ''' by resetting it. Checking a student held by another map is reverted and explained. Otherwise
    ''' a check adds a copy of the student's fields and an uncheck removes every entry with that id.
    ''' The card is then updated in place instead of calling RefreshSessionView, so the list is not
    ''' refilled inside its own event.
    ''' </summary>
    Private Sub OnStudentItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _populating OrElse _selectedMap Is Nothing Then Return
        Dim [option] As StudentOption = TryCast(_studentList.Items(e.Index), StudentOption)
        If [option] Is Nothing OrElse e.NewValue = e.CurrentValue Then Return
        If e.NewValue = CheckState.Checked AndAlso [option].OtherMapName.Length > 0 Then
            e.NewValue = e.CurrentValue
            MessageBox.Show(Me, String.Format(Tr("DuplicateStudentMessage", "This student is already assigned to {0}. Remove that assignment first."), [option].OtherMapName), Tr("DuplicateStudentTitle", "Duplicate student assignment"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim studentId As Integer = [option].Student.StudentID
        If e.NewValue = CheckState.Checked Then
            ' Null text fields from the student record are stored as empty strings in the map's
            ' copy.
            _selectedMap.Students.Add(New OMRMultiModelStudentData() With {
                .StudentID = studentId,
                .StudentUID = If([option].Student.StudentUID, String.Empty),
                .StudentNumber = If([option].Student.StudentNumber, String.Empty),
                .StudentName = If([option].Student.StudentName, String.Empty)
            })
        Else
            _selectedMap.Students.RemoveAll(Function(s) s.StudentID = studentId)
        End If
        _dirty = True
        UpdateSelectionCount()
        ' The map count gains an unsaved marker that stays until the next RefreshSessionView
        ' rewrites the label.
        _mapCount.Text = String.Format(Tr("MapCountUnsaved", "{0} maps | unsaved changes"), _session.Maps.Count)
        ' Only the selected map's card text is rewritten, found by the name given to it in
        ' RefreshSessionView.
        For Each mapButtonControl As Control In _mapsHost.Controls
            If String.Equals(mapButtonControl.Name, "ButtonSessionMap_" & _selectedMap.MapId, StringComparison.OrdinalIgnoreCase) Then
                mapButtonControl.Text = _selectedMap.MapName & Environment.NewLine &
                                        String.Format(Tr("MapCardCounts", "{0} students | {1} items"), _selectedMap.Students.Count, _selectedMap.RowCount)
                Exit For
            End If
        Next
    End Sub

    Private Sub UpdateSelectionCount()
        _selectionCount.Text = If(_selectedMap Is Nothing,
                                Tr("SelectedStudentsZero", "Selected students: 0"),
                                String.Format(Tr("SelectedMapStudentsCount", "Students in selected map: {0}"), _selectedMap.Students.Count))
    End Sub

    ''' <summary>
    ''' After the map is removed, selection moves to the first remaining map or to Nothing. Students
    ''' who were in the removed map become free, because PopulateStudents works out OtherMapName
    ''' again.
    ''' </summary>
    Private Sub OnDeleteMapClick(sender As Object, e As EventArgs)
        If _selectedMap Is Nothing OrElse _session Is Nothing Then Return
        Dim answer As DialogResult = MessageBox.Show(
            Me,
            String.Format(Tr("ConfirmDeleteMapMessage", "Delete {0} and its student assignments from this session?"), _selectedMap.MapName),
            Tr("ConfirmDeleteMapTitle", "Confirm map deletion"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)
        If answer <> DialogResult.Yes Then Return
        _session.Maps.Remove(_selectedMap)
        _selectedMap = If(_session.Maps.Count > 0, _session.Maps(0), Nothing)
        _dirty = True
        RefreshSessionView()
    End Sub

    ''' <summary>
    ''' Always asks, with No as the default, whether or not there are unsaved changes. On Yes it
    ''' unpublishes and starts a fresh session; saved sessions on disk stay as they are.
    ''' </summary>
    Private Sub OnNewSessionClick(sender As Object, e As EventArgs)
        If MessageBox.Show(Me,
                            Tr("ConfirmNewSessionMessageSafe", "Start a new empty session? Unsaved changes will be discarded. The previously saved session will remain available through Open Saved Session."),
                            Tr("ReplaceSessionTitle", "Replace Existing Session"),
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Warning,
                            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Try
            OMRMultiModelGradingSessionStore.Unpublish()
            _session = OMRMultiModelGradingSessionStore.NewSession()
            _activeSession = _session
            _selectedMap = Nothing
            _selectedSavedSessionId = String.Empty
            _dirty = False
            _tagCombo.SelectedIndex = -1
            RefreshSessionView()
            RefreshSavedSessions()
        Catch ex As Exception
            MessageBox.Show(Me, Tr("CreateSessionError", "Could not create a new session: ") & ex.Message, Tr("ErrorTitle", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reopens the session last opened or saved; failing that, the first session in the store's
    ''' list. OpenSavedSession still asks about unsaved changes before switching.
    ''' </summary>
    Private Sub OnOpenSessionClick(sender As Object, e As EventArgs)
        Dim sessionIdToOpen As String = _selectedSavedSessionId
        If String.IsNullOrWhiteSpace(sessionIdToOpen) Then
            Dim latest As OMRMultiModelSessionData = OMRMultiModelGradingSessionStore.ListSavedSessions().FirstOrDefault()
            If latest Is Nothing Then
                MessageBox.Show(Me, Tr("NoSavedSession", "No session has been saved to disk."), Tr("OpenSessionTitle", "Open Session"))
                Return
            End If
            sessionIdToOpen = latest.SessionId
        End If
        OpenSavedSession(sessionIdToOpen)
    End Sub

    ''' <summary>
    ''' Gate run before every save and publish. It throws InvalidDataException naming the first map
    ''' that breaks a rule, and callers show the message. Each map must link to a discovered
    ''' template whose file exists, use a file no other map uses, have a letter whose tag and letter
    ''' pair is unique, and keep its imported fingerprint.
    ''' </summary>
    Private Sub RequireTagLinkedSession()
        If _session Is Nothing OrElse _session.Maps Is Nothing Then
            Throw New InvalidDataException("No grading session is available.")
        End If

        Dim unreadableFiles As Integer = 0
        Dim savedEntries As List(Of OMRTagPictureSavedTemplateIndex.Entry) = OMRTagPictureSavedTemplateIndex.Discover(unreadableFiles)
        Dim modelPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim modelTagLetters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each currentMap In _session.Maps
            If currentMap Is Nothing OrElse String.IsNullOrWhiteSpace(currentMap.SourceTemplatePath) Then
                Throw New InvalidDataException("Map is not linked to a saved TagPicture model: " & If(currentMap Is Nothing, "?", currentMap.MapName))
            End If

            ' The full path is used both for the lookup among discovered entries and for the
            ' duplicate-file check, so two spellings of one file are caught.
            Dim modelPath As String = Path.GetFullPath(currentMap.SourceTemplatePath)
            Dim entry As OMRTagPictureSavedTemplateIndex.Entry = savedEntries.FirstOrDefault(Function(item) String.Equals(item.FilePath, modelPath, StringComparison.OrdinalIgnoreCase))
            If entry Is Nothing OrElse Not File.Exists(modelPath) Then
                Throw New InvalidDataException("Saved TagPicture model is missing: " & currentMap.MapName)
            End If
            If Not modelPaths.Add(modelPath) Then
                Throw New InvalidDataException("The same model file is linked twice: " & currentMap.MapName)
            End If
            If String.IsNullOrWhiteSpace(entry.TagLetter) Then
                Throw New InvalidDataException("Model TagPicture needs a letter: " & currentMap.MapName)
            End If
            If Not modelTagLetters.Add(entry.TagValue.Trim() & "|" & entry.TagLetter.Trim()) Then
                Throw New InvalidDataException("The model TagPicture letter is duplicated: " & currentMap.MapName)
            End If

            ' The snapshot is rebuilt from the template as it is now. A template edited after
            ' import gives a different fingerprint and blocks saving until it is imported again.
            Dim freshFingerprint As String = OMRMultiModelGradingSessionStore.Fingerprint(OMRTagPictureSavedTemplateIndex.BuildGradingSnapshot(entry))
            If Not String.Equals(currentMap.Fingerprint, freshFingerprint, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("The saved model changed after import; refresh its TagPicture map: " & currentMap.MapName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A session with no maps is refused up front. After validation and saving, it becomes the
    ''' active session, its id is kept for Open, and the views are rebuilt so the sidebar shows it.
    ''' The message includes the store's folder path.
    ''' </summary>
    Private Sub OnSaveSessionClick(sender As Object, e As EventArgs)
        If _session Is Nothing OrElse _session.Maps.Count = 0 Then
            MessageBox.Show(Me, Tr("NoMapsToSave", "There is no grading map to save."), Tr("SaveSessionTitle", "Save Session"))
            Return
        End If

        Try
            RequireTagLinkedSession()
            OMRMultiModelGradingSessionStore.Save(_session)
            _activeSession = _session
            _dirty = False
            _selectedSavedSessionId = _session.SessionId
            RefreshSessionView()
            RefreshSavedSessions()
            MessageBox.Show(Me,
                           Tr("SessionSaved", "The session was saved to disk successfully.") & Environment.NewLine &
                           OMRMultiModelGradingSessionStore.SavedSessionsFolder,
                           Tr("SaveSessionTitle", "Save Session"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, Tr("SaveSessionError", "Could not save the session: ") & ex.Message, Tr("ErrorTitle", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes after the same validation as saving. _dirty is not touched, so publishing does not
    ''' count as saving. The refresh enables the return-to-single-model button once the store
    ''' reports a published session.
    ''' </summary>
    Private Sub OnSendSessionClick(sender As Object, e As EventArgs)
        If _session Is Nothing OrElse _session.Maps.Count = 0 Then Return
        Try
            RequireTagLinkedSession()
            OMRMultiModelGradingSessionStore.Publish(_session)
            RefreshSessionView()
            MessageBox.Show(Me, String.Format(Tr("PublishedSessionMessage", "The session is now the server's active grading source.\nMaps: {0}\nPlease do not use an older mobile app for this session until it supports this format."), _session.Maps.Count), Tr("PublishSessionTitle", "Publish Multi-Model Session"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, Tr("PublishSessionError", "Could not publish session: ") & ex.Message, Tr("SessionDataErrorTitle", "Session Data Error"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Only unpublishes after confirmation; the session open in the form and its copy on disk are
    ''' both kept.
    ''' </summary>
    Private Sub OnUseSingleModelClick(sender As Object, e As EventArgs)
        If Not OMRMultiModelGradingSessionStore.HasPublishedSession Then Return
        If MessageBox.Show(Me, Tr("ConfirmSingleModelMessage", "Return to single-model grading and stop serving this session from the server?\nThe saved session on disk will not be deleted."), Tr("StopSessionTitle", "Stop Session"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        OMRMultiModelGradingSessionStore.Unpublish()
        RefreshSessionView()
        MessageBox.Show(Me, Tr("SingleModelRestored", "The server has returned to the open single-model grading map."), Tr("SingleModelTitle", "Single-Model Grading"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' A clean form closes straight away. Yes saves after validation; a failure or an empty session
    ''' cancels the close. No drops the edits in memory by resetting _activeSession to what the
    ''' store reads as saved, or to Nothing if that read fails, so printing does not use discarded
    ''' changes.
    ''' </summary>
    Private Sub OnClosing(sender As Object, e As FormClosingEventArgs)
        If Not _dirty Then Return
        Dim answer As DialogResult = MessageBox.Show(
            Me,
            Tr("UnsavedChangesPrompt", "There are unsaved changes to the session. Save before closing?"),
            Tr("SaveSessionTitle", "Save Session"),
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question)
        If answer = DialogResult.Cancel Then
            e.Cancel = True
        ElseIf answer = DialogResult.Yes Then
            If _session IsNot Nothing AndAlso _session.Maps.Count > 0 Then
                Try
                    RequireTagLinkedSession()
                    OMRMultiModelGradingSessionStore.Save(_session)
                    _activeSession = _session
                    _dirty = False
                Catch ex As Exception
                    MessageBox.Show(Me, Tr("SaveFailed", "Could not save: ") & ex.Message, Tr("ErrorTitle", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    e.Cancel = True
                End Try
            Else
                MessageBox.Show(Me, Tr("EmptySessionCannotSave", "The session contains no maps and cannot be saved yet."), Tr("SaveSessionTitle", "Save Session"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                e.Cancel = True
            End If
        Else
            Try
                _activeSession = OMRMultiModelGradingSessionStore.ReadSaved()
            Catch ex As Exception
                _activeSession = Nothing
            End Try
        End If
    End Sub

End Class
