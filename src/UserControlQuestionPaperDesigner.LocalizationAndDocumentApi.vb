' Localizes the designer's labels, menu items, cue banner and tool tips through
' OMRLanguageBridge.T, passing an English fallback with each key, and reapplies all of them when
' the language changes. It also gives the host editor a document API. ExportDocumentJson copies
' the model and the watermark and answer settings into a persisted document and serializes it.
' LoadDocumentJson and ResetToNewDocument rewrite the model while
' IsApplyingQuestionPaperHistorySnapshot is set, then refresh the page views, reset undo history
' and request a reload. Undo and Redo move entries between two lists used as stacks, apply one
' snapshot per multi-step jump, and keep LastCommittedQuestionPaperHistorySnapshot equal to the
' state they restored.
Imports System.IO
Imports System.Text.Json

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Tool strip items get their text through ToolTipText, while floating toolbox controls go
    ''' through the shared FloatingTextToolTip component; both helpers add the "ToolTips." prefix to
    ''' the key. The text frame and line inspectors reuse the same bring-to-front and send-to-back
    ''' keys, so one translation serves both.
    ''' </summary>
    Public Sub ApplyLocalizedToolTips()
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorFillButton, "ButtonQuestionPaperTextFrameFill", "Fill color")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorNoFillButton, "ButtonQuestionPaperTextFrameNoFill", "No Fill / restore fill")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorBorderButton, "ButtonQuestionPaperTextFrameBorderColor", "Border color")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorThicknessHost, "HostQuestionPaperTextFrameWidth", "Border width (mm)")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorBorderStyle, "ComboQuestionPaperTextFrameBorderStyle", "Border style")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorCornerStyle, "ComboQuestionPaperTextFrameCornerStyle", "Corner style")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorCornerSizeHost, "HostQuestionPaperTextFrameCornerSize", "Corner size (mm)")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorPaddingHost, "HostQuestionPaperTextFramePadding", "Internal padding (mm)")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorFrontButton, "ButtonBringToFront", "Bring to Front")
        ApplyQuestionPaperToolStripToolTip(TextFrameInspectorBackButton, "ButtonSendToBack", "Send to Back")
        ApplyQuestionPaperToolStripToolTip(LineInspectorColorButton, "ButtonQuestionPaperLineColor", "Stroke color")
        ApplyQuestionPaperToolStripToolTip(LineInspectorWidthHost, "HostQuestionPaperLineWidth", "Stroke width (mm)")
        ApplyQuestionPaperToolStripToolTip(LineInspectorStyleCombo, "ComboQuestionPaperLineStyle", "Line style")
        ApplyQuestionPaperToolStripToolTip(LineInspectorTypeCombo, "ComboQuestionPaperLineType", "Line type")
        ApplyQuestionPaperToolStripToolTip(LineInspectorGapHost, "HostQuestionPaperLineGap", "Double line gap (mm)")
        ApplyQuestionPaperToolStripToolTip(LineInspectorStartCapCombo, "ComboQuestionPaperLineStartCap", "Start cap")
        ApplyQuestionPaperToolStripToolTip(LineInspectorEndCapCombo, "ComboQuestionPaperLineEndCap", "End cap")
        ApplyQuestionPaperToolStripToolTip(LineInspectorOpacityHost, "HostQuestionPaperLineOpacity", "Opacity (%)")
        ApplyQuestionPaperToolStripToolTip(LineInspectorFrontButton, "ButtonBringToFront", "Bring to Front")
        ApplyQuestionPaperToolStripToolTip(LineInspectorBackButton, "ButtonSendToBack", "Send to Back")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorStyle, "ComboQuestionPaperTextStyle", "Text style - selection or upcoming typing")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorFontFamily, "ComboQuestionPaperSelectedTextFontFamily", "Font family - selection or upcoming typing")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorFontSize, "ComboQuestionPaperSelectedTextFontSize", "Font size (pt) - selection or upcoming typing")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorBoldButton, "ButtonQuestionPaperSelectedTextBold", "Bold - selection or upcoming typing")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorItalicButton, "ButtonQuestionPaperSelectedTextItalic", "Italic - selection or upcoming typing")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorUnderlineButton, "ButtonQuestionPaperSelectedTextUnderline", "Underline - selection or upcoming typing")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorStrikeButton, "ButtonQuestionPaperSelectedTextStrike", "Strikethrough - selection or upcoming typing")
        ApplyQuestionPaperToolStripToolTip(TextFormatInspectorColorButton, "ButtonQuestionPaperSelectedTextColor", "Text color - selection or upcoming typing")

        ApplyQuestionPaperFloatingToolTip(FloatingTextToolboxGrip, "QuestionPaperTextToolboxGrip", "Drag toolbox")
        ApplyQuestionPaperFloatingToolTip(ToolboxDirectionRtlButton, "ButtonQuestionPaperTextRtl", "Right-to-left paragraph direction")
        ApplyQuestionPaperFloatingToolTip(ToolboxDirectionAutoButton, "ButtonQuestionPaperTextAuto", "Automatic paragraph direction")
        ApplyQuestionPaperFloatingToolTip(ToolboxDirectionLtrButton, "ButtonQuestionPaperTextLtr", "Left-to-right paragraph direction")
        ApplyQuestionPaperFloatingToolTip(ToolboxAlignLeftButton, "ButtonQuestionPaperAlignLeft", "Align left")
        ApplyQuestionPaperFloatingToolTip(ToolboxAlignCenterButton, "ButtonQuestionPaperAlignCenter", "Align center")
        ApplyQuestionPaperFloatingToolTip(ToolboxAlignRightButton, "ButtonQuestionPaperAlignRight", "Align right")
        ApplyQuestionPaperFloatingToolTip(ToolboxAlignJustifyButton, "ButtonQuestionPaperAlignJustify", "Justify / stretch selected paragraph")
        ApplyQuestionPaperFloatingToolTip(ToolboxNumberingButton, "ButtonQuestionPaperNumbering", "Number selected paragraphs")
        ApplyQuestionPaperFloatingToolTip(ToolboxTextPropertiesButton, "ButtonQuestionPaperTextProperties", "Text Properties - selected text only")
        ApplyQuestionPaperFloatingToolTip(ToolboxPageBackgroundButton, "ButtonQuestionPaperPageBackground", "Page Background Color - applies to all pages")
        ApplyQuestionPaperFloatingToolTip(ToolboxPageBorderButton, "ButtonQuestionPaperPageBorder", "Page Border and Writing Margins - applies to all pages")
        ApplyQuestionPaperFloatingToolTip(ToolboxTextFrameButton, "ButtonQuestionPaperTextFrame", "Draw Text Frame")
        ApplyQuestionPaperFloatingToolTip(ToolboxTextObjectButton, "ButtonQuestionPaperTextObject", "Add Text Object - click page to place; double-click object to edit")
        ApplyQuestionPaperFloatingToolTip(ToolboxPictureObjectButton, "ButtonQuestionPaperPictureObject", "Add Picture - choose an image file")
        ApplyQuestionPaperFloatingToolTip(ToolboxGeometryDrawingButton, "ButtonQuestionPaperGeometryDrawing", "Open geometry drawing tools")
        ApplyQuestionPaperFloatingToolTip(ToolboxLineButton, "ButtonQuestionPaperLine", "Draw Line")
        ApplyQuestionPaperFloatingToolTip(ToolboxObjectSnapButton, "ButtonObjectSnap", "Object Snap - click ON/OFF | hold Alt to arm")
        ' Runs after the generic loop above, so the object snap button's tool tip is written a
        ' second time here, together with its accessible name and description from the same key.
        ApplyQuestionPaperObjectSnapAccessibilityText()
        ' Runs last, after every tool tip above has been set, so any text it writes for the page
        ' background button replaces the generic one set earlier.
        UpdatePageBackgroundButtonToolTip()

    End Sub

    ''' <summary>
    ''' Captions here use the "QuestionPaper." prefix. Each control is checked for Nothing first, so
    ''' the method can run before all panels exist. The search box gets a cue banner instead of
    ''' Text, so no placeholder string ends up in the search value.
    ''' </summary>
    Public Sub ApplyLocalizedText()
        If LabelPagesTitle IsNot Nothing Then LabelPagesTitle.Text = OMRLanguageBridge.T("QuestionPaper.LabelQuestionPaperPagesTitle", "Question Pages")
        If LabelQuestionBankTitle IsNot Nothing Then LabelQuestionBankTitle.Text = OMRLanguageBridge.T("QuestionPaper.LabelQuestionPaperQuestionBankTitle", "Question Bank")
        If TextBoxQuestionBankSearch IsNot Nothing Then SetCueBanner(TextBoxQuestionBankSearch, OMRLanguageBridge.T("QuestionPaper.TextBoxQuestionPaperQuestionBankSearch", "Search questions..."))

        ApplyQuestionPaperMenuText(TextFormatInspectorCopyMenuItem, "MenuQuestionPaperTextCopy", "Copy")
        ApplyQuestionPaperMenuText(TextFormatInspectorCutMenuItem, "MenuQuestionPaperTextCut", "Cut")
        ApplyQuestionPaperMenuText(TextFormatInspectorDeleteMenuItem, "MenuQuestionPaperTextDelete", "Delete")
        ApplyQuestionPaperMenuText(TextFormatInspectorClearSelectedMenuItem, "MenuQuestionPaperTextClearSelected", "Clear selected text")
        ApplyQuestionPaperMenuText(TextFormatInspectorPasteFormattedMenuItem, "MenuQuestionPaperTextPasteFormatted", "Paste with formatting")
        ApplyQuestionPaperMenuText(TextFormatInspectorPastePlainMenuItem, "MenuQuestionPaperTextPastePlain", "Paste without formatting")
        ApplyQuestionPaperMenuText(TextFormatInspectorSelectAllMenuItem, "MenuQuestionPaperTextSelectAll", "Select All")
        ApplyQuestionPaperMenuText(TextFormatInspectorClearAllMenuItem, "MenuQuestionPaperTextClearAll", "Clear all text")
        ApplyQuestionPaperMenuText(DocumentDirectionRtlMenuItem, "MenuQuestionPaperDocumentDirectionRtl", "Default document direction: right-to-left")
        ApplyQuestionPaperMenuText(DocumentDirectionAutoMenuItem, "MenuQuestionPaperDocumentDirectionAuto", "Default document direction: automatic")
        ApplyQuestionPaperMenuText(DocumentDirectionLtrMenuItem, "MenuQuestionPaperDocumentDirectionLtr", "Default document direction: left-to-right")
        ApplyQuestionPaperMenuText(NumberingCustomizeMenuItem, "MenuQuestionPaperNumberingCustomize", "Customize...")
        ApplyQuestionPaperNumberingMenuText()

        ' Re-draw the page list rows so the local DrawItem label follows the selected OMR language.
        If ListBoxPages IsNot Nothing Then ListBoxPages.Invalidate()

        ' Page status and bank type captions are rebuilt after the static text, so they are
        ' refreshed in the same language pass.
        UpdatePageStatus()

        RefreshQuestionBankTypeCaptions()

        ' Repaint bank cards so the localized answer-label width is recalculated.
        If FlowQuestionBankQuestions IsNot Nothing AndAlso Not FlowQuestionBankQuestions.IsDisposed Then
            RefreshQuestionBankQuestions()
        End If

    End Sub

    ''' <summary>
    ''' Replaces every item with a new object instead of changing DisplayName in place, so the combo
    ''' shows the new captions. Each Code is kept as it was, and the selection is restored by code
    ''' rather than by index. Items that are not QuestionPaperQuestionBankTypeItem are dropped from
    ''' the rebuilt list.
    ''' </summary>
    Private Sub RefreshQuestionBankTypeCaptions()

        ' The Types combo keeps its type codes in each item's Code, but
        ' displays the localized folder button label.
        If ComboBoxQuestionBankType Is Nothing OrElse ComboBoxQuestionBankType.IsDisposed OrElse ComboBoxQuestionBankType.Items.Count = 0 Then Return
        ' The selected code is read before Items.Clear removes the selection. It is empty when
        ' nothing is selected or when the selected item is of another type.
        Dim selectedCode As String = If(TryCast(ComboBoxQuestionBankType.SelectedItem, QuestionPaperQuestionBankTypeItem) Is Nothing, String.Empty, DirectCast(ComboBoxQuestionBankType.SelectedItem, QuestionPaperQuestionBankTypeItem).Code)
        Dim refreshedItems As New List(Of QuestionPaperQuestionBankTypeItem)()
        For Each item As Object In ComboBoxQuestionBankType.Items
            Dim typeItem As QuestionPaperQuestionBankTypeItem = TryCast(item, QuestionPaperQuestionBankTypeItem)
            If typeItem Is Nothing Then Continue For
            refreshedItems.Add(New QuestionPaperQuestionBankTypeItem() With {
                .Code = typeItem.Code,
                .DisplayName = GetQuestionBankTypeButtonCaption(typeItem.Code, typeItem.DisplayName)
            })
        Next

        ' The loading flag covers the Clear and the SelectedIndex change, so code that checks
        ' QuestionBankPanelLoading treats the rebuild as loading. The earlier value, not False, is
        ' restored afterwards, so a caller that was already loading keeps its flag set.
        Dim wasLoading As Boolean = QuestionBankPanelLoading
        QuestionBankPanelLoading = True
        ComboBoxQuestionBankType.BeginUpdate()
        Try
            ComboBoxQuestionBankType.Items.Clear()
            Dim selectedIndex As Integer = -1
            For Each typeItem As QuestionPaperQuestionBankTypeItem In refreshedItems
                Dim insertedIndex As Integer = ComboBoxQuestionBankType.Items.Add(typeItem)
                ' The match ignores case, and if two items share a code the later one wins. If
                ' nothing was selected, only an item whose Code is an empty string matches.
                If String.Equals(typeItem.Code, selectedCode, StringComparison.OrdinalIgnoreCase) Then selectedIndex = insertedIndex
            Next
            ' With no match, the combo is left with no selection after the Clear.
            If selectedIndex >= 0 Then ComboBoxQuestionBankType.SelectedIndex = selectedIndex
        Finally
            ' EndUpdate and the flag restore run even if adding an item throws, so the combo is
            ' not left frozen.
            ComboBoxQuestionBankType.EndUpdate()
            QuestionBankPanelLoading = wasLoading
        End Try
    End Sub

    ''' <summary>
    ''' Menu captions use the "QuestionPaper." section of the language keys. Items that do not exist
    ''' are skipped.
    ''' </summary>
    Private Sub ApplyQuestionPaperMenuText(item As ToolStripMenuItem, key As String, fallbackValue As String)
        If item Is Nothing Then Return
        item.Text = OMRLanguageBridge.T("QuestionPaper." & key, fallbackValue)
    End Sub

    ''' <summary>
    ''' The fallback captions include sample markers after the label, so a missing translation still
    ''' shows what each numbering style looks like.
    ''' </summary>
    Private Sub ApplyQuestionPaperNumberingMenuText()
        ApplyQuestionPaperMenuText(NumberingDecimalMenuItem, "MenuQuestionPaperNumberingDecimal", "Western Numbers    1. 2. 3. 4.")
        ApplyQuestionPaperMenuText(NumberingUpperLatinMenuItem, "MenuQuestionPaperNumberingUpperLatin", "Uppercase Letters    A. B. C. D.")
        ApplyQuestionPaperMenuText(NumberingLowerLatinMenuItem, "MenuQuestionPaperNumberingLowerLatin", "Lowercase Letters    a. b. c. d.")
        ApplyQuestionPaperMenuText(NumberingUpperRomanMenuItem, "MenuQuestionPaperNumberingUpperRoman", "Uppercase Roman    I. II. III. IV.")
        ApplyQuestionPaperMenuText(NumberingLowerRomanMenuItem, "MenuQuestionPaperNumberingLowerRoman", "Lowercase Roman    i. ii. iii. iv.")
        ApplyQuestionPaperMenuText(NumberingBulletMenuItem, "MenuQuestionPaperNumberingBullet", "Bullet    ●")
        ApplyQuestionPaperMenuText(NumberingDiamondMenuItem, "MenuQuestionPaperNumberingDiamond", "Diamond    ❖")
        ApplyQuestionPaperMenuText(NumberingSquareMenuItem, "MenuQuestionPaperNumberingSquare", "Square    □")
    End Sub

    ''' <summary>
    ''' The guard keeps a language change raised while the control is disposing, or after it, from
    ''' touching disposed child controls. Text is applied before tool tips, so the object snap and
    ''' page background updates at the end of the tool tip pass run last.
    ''' </summary>
    Private Sub OMRLanguageBridge_LanguageChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Disposing Then Return
        ApplyLocalizedText()
        ApplyLocalizedToolTips()
    End Sub

    ''' <summary>
    ''' Writes ToolStripItem.ToolTipText directly, so no ToolTip component is needed for inspector
    ''' items.
    ''' </summary>
    Private Sub ApplyQuestionPaperToolStripToolTip(item As ToolStripItem, key As String, fallbackValue As String)
        If item Is Nothing Then Return
        item.ToolTipText = OMRLanguageBridge.T("ToolTips." & key, fallbackValue)
    End Sub

    ''' <summary>
    ''' Floating controls are plain Controls, so their tips need FloatingTextToolTip. Nothing is set
    ''' if that component is missing or the control is disposed.
    ''' </summary>
    Private Sub ApplyQuestionPaperFloatingToolTip(control As Control, key As String, fallbackValue As String)
        If FloatingTextToolTip Is Nothing OrElse control Is Nothing OrElse control.IsDisposed Then Return
        FloatingTextToolTip.SetToolTip(control, OMRLanguageBridge.T("ToolTips." & key, fallbackValue))
    End Sub

    ''' <summary>
    ''' Uses the same key and fallback as the object snap tool tip, so screen readers announce the
    ''' same text that hovering shows.
    ''' </summary>
    Private Sub ApplyQuestionPaperObjectSnapAccessibilityText()
        If ToolboxObjectSnapButton Is Nothing OrElse ToolboxObjectSnapButton.IsDisposed Then Return
        Dim text As String = OMRLanguageBridge.T("ToolTips.ButtonObjectSnap", "Object Snap - click ON/OFF | hold Alt to arm")
        ToolboxObjectSnapButton.AccessibleName = text
        ToolboxObjectSnapButton.AccessibleDescription = text
        If FloatingTextToolTip IsNot Nothing Then FloatingTextToolTip.SetToolTip(ToolboxObjectSnapButton, text)
    End Sub

    ' Question Paper import/export links for the host editor.
    Public ReadOnly Property DocumentModel As QuestionPaperDocumentModel
        Get
            ' Returns the live model reference, so callers that change it change the designer's
            ' document directly.
            Return DocumentModelValue
        End Get
    End Property

    ''' <summary>
    ''' Builds a separate persisted snapshot rather than serializing the live model. Colors are
    ''' stored as ARGB integers through ToArgb, and each border field is copied one by one into
    ''' QuestionPaperPersistedBorder.
    ''' </summary>
    Public Function ExportDocumentJson() As String
        Dim documentSnapshot As New QuestionPaperPersistedDocument() With {
            .CurrentPageIndex = CurrentPageIndexValue,
            .DefaultTextDirection = DocumentModelValue.DefaultTextDirection,
            .DefaultTextAlignment = DocumentModelValue.DefaultTextAlignment,
            .PageBackgroundArgb = DocumentModelValue.PageBackgroundColor.ToArgb(),
            .ShowAnswersInDesign = QuestionPaperShowAnswersInDesignValue,
            .ShowAnswersWhenPrinting = QuestionPaperShowAnswersWhenPrintingValue,
            .ShowWatermark = QuestionPaperWatermarkEnabledValue,
            .WatermarkText = QuestionPaperWatermarkTextValue,
            .WatermarkPlacement = QuestionPaperWatermarkPlacementValue,
            .WatermarkFontSizePt = QuestionPaperWatermarkFontSizePtValue,
            .WatermarkOpacityPercent = QuestionPaperWatermarkOpacityPercentValue,
            .PageBorderSettings = New QuestionPaperPersistedBorder() With {
                .Style = DocumentModelValue.PageBorderSettings.Style,
                .ColorArgb = DocumentModelValue.PageBorderSettings.ColorArgb,
                .LineThicknessMm = DocumentModelValue.PageBorderSettings.LineThicknessMm,
                .BorderGapMm = DocumentModelValue.PageBorderSettings.BorderGapMm,
                .DistanceFromPageEdgeMm = DocumentModelValue.PageBorderSettings.DistanceFromPageEdgeMm,
                .ContentPaddingMm = DocumentModelValue.PageBorderSettings.ContentPaddingMm,
                .TopMarginMm = DocumentModelValue.PageBorderSettings.TopMarginMm,
                .RightMarginMm = DocumentModelValue.PageBorderSettings.RightMarginMm,
                .BottomMarginMm = DocumentModelValue.PageBorderSettings.BottomMarginMm,
                .LeftMarginMm = DocumentModelValue.PageBorderSettings.LeftMarginMm
            }
        }

        ' Pages are written in model order. A page whose EditorHtml is Nothing is saved as an
        ' empty paragraph, so every saved page has markup to load.
        For Each pageItem As QuestionPaperPageModel In DocumentModelValue.Pages
            documentSnapshot.Pages.Add(New QuestionPaperPersistedPage() With {
                .PageNumber = pageItem.PageNumber,
                .EditorHtml = If(pageItem.EditorHtml, "<p><br></p>")
            })
        Next

        ' Default serializer options keep the declared property names. LoadDocumentJson reads them
        ' without regard to case.
        Return JsonSerializer.Serialize(documentSnapshot)
    End Function

    ''' <summary>
    ''' Every check runs before the model is touched. Blank text or a document with no pages throws
    ''' InvalidDataException, and malformed JSON throws JsonException from Deserialize. In each case
    ''' the current document stays as it was.
    ''' </summary>
    Public Sub LoadDocumentJson(jsonText As String)
        If String.IsNullOrWhiteSpace(jsonText) Then Throw New InvalidDataException("The Question Paper document is empty.")

        Dim loadOptions As New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}
        Dim importedDocument As QuestionPaperPersistedDocument = JsonSerializer.Deserialize(Of QuestionPaperPersistedDocument)(jsonText, loadOptions)
        If importedDocument Is Nothing OrElse importedDocument.Pages Is Nothing OrElse importedDocument.Pages.Count = 0 Then
            Throw New InvalidDataException("The Question Paper document does not contain any pages.")
        End If

        Dim importedHtmlPages As New List(Of String)()
        For Each pageItem As QuestionPaperPersistedPage In importedDocument.Pages
            ' Only the HTML of each page is used, in file order; the stored PageNumber is not
            ' read. A null or blank page becomes an empty paragraph, so the page count matches the
            ' file.
            importedHtmlPages.Add(If(pageItem Is Nothing OrElse String.IsNullOrWhiteSpace(pageItem.EditorHtml), "<p><br></p>", pageItem.EditorHtml))
        Next

        ' The flag marks the block as a snapshot apply. Finally clears it even if a step throws
        ' partway through.
        IsApplyingQuestionPaperHistorySnapshot = True
        Try
            ' RestorePagesFromHistory is the native Question Paper model loader.
            DocumentModelValue.RestorePagesFromHistory(importedHtmlPages)
            DocumentModelValue.DefaultTextDirection = importedDocument.DefaultTextDirection
            DocumentModelValue.DefaultTextAlignment = importedDocument.DefaultTextAlignment

            If importedDocument.PageBorderSettings IsNot Nothing Then
                ' Normalize older/foreign files to a printer-safe margin area and content gap.
                Dim importedBorder As New QuestionPaperPageBorderSettings() With {
                    .Style = importedDocument.PageBorderSettings.Style,
                    .ColorArgb = importedDocument.PageBorderSettings.ColorArgb,
                    .LineThicknessMm = importedDocument.PageBorderSettings.LineThicknessMm,
                    .BorderGapMm = importedDocument.PageBorderSettings.BorderGapMm,
                    .DistanceFromPageEdgeMm = importedDocument.PageBorderSettings.DistanceFromPageEdgeMm,
                    .ContentPaddingMm = importedDocument.PageBorderSettings.ContentPaddingMm,
                    .TopMarginMm = importedDocument.PageBorderSettings.TopMarginMm,
                    .RightMarginMm = importedDocument.PageBorderSettings.RightMarginMm,
                    .BottomMarginMm = importedDocument.PageBorderSettings.BottomMarginMm,
                    .LeftMarginMm = importedDocument.PageBorderSettings.LeftMarginMm
                }
                ' The argument is True only for files whose FileVersion is 1 or lower, including a
                ' missing value that deserializes as 0.
                importedBorder.NormalizeForSafeA4(importedDocument.FileVersion <= 1)
                DocumentModelValue.PageBorderSettings.CopyFrom(importedBorder)
            Else
                ' A file without border settings gets a new default
                ' QuestionPaperPageBorderSettings, so the previous document's border does not
                ' carry over.
                DocumentModelValue.PageBorderSettings.CopyFrom(New QuestionPaperPageBorderSettings())
            End If

            ' Restore the persisted whole-document settings here.
            Try
                ' If the conversion throws, the page background falls back to white instead of
                ' failing the whole load.
                DocumentModelValue.PageBackgroundColor = System.Drawing.Color.FromArgb(importedDocument.PageBackgroundArgb)
            Catch ex As Exception
                DocumentModelValue.PageBackgroundColor = System.Drawing.Color.White
            End Try
            QuestionPaperShowAnswersInDesignValue = importedDocument.ShowAnswersInDesign
            QuestionPaperShowAnswersWhenPrintingValue = importedDocument.ShowAnswersWhenPrinting
            QuestionPaperWatermarkEnabledValue = importedDocument.ShowWatermark
            ' A missing watermark text becomes an empty string, and surrounding spaces are
            ' trimmed.
            QuestionPaperWatermarkTextValue = If(importedDocument.WatermarkText, String.Empty).Trim()
            QuestionPaperWatermarkPlacementValue = importedDocument.WatermarkPlacement
            ' Clamped to 12–120 pt, so a stored 0 loads as 12 and 200 loads as 120. Opacity below
            ' is clamped to 5–100, so 0 becomes 5.
            QuestionPaperWatermarkFontSizePtValue = Math.Max(12D, Math.Min(120D, importedDocument.WatermarkFontSizePt))
            QuestionPaperWatermarkOpacityPercentValue = Math.Max(5, Math.Min(100, importedDocument.WatermarkOpacityPercent))
            ' Clamped to the pages actually restored. For example, index 7 with 3 pages becomes 2,
            ' and -1 becomes 0.
            CurrentPageIndexValue = Math.Max(0, Math.Min(importedDocument.CurrentPageIndex, DocumentModelValue.Pages.Count - 1))
        Finally
            IsApplyingQuestionPaperHistorySnapshot = False
        End Try

        ' The page views refresh only after the flag is cleared, so they read the finished model.
        RefreshPageList()
        UpdatePageCommandStates()
        UpdatePageStatus()
        UpdateRulers()

        ' History is reset after every setting is applied, so the new baseline snapshot is the
        ' loaded document. Undo cannot step back into the document that was open before the
        ' import.
        ResetUndoRedoHistory()

        ' Reload through the same page HTML path that Undo/Redo uses, so an imported
        ' document is rebuilt page by page.
        RequestDocumentReload(False)
    End Sub

    ''' <summary>
    ''' Follows the same order as LoadDocumentJson: model changes under the flag, then view refresh,
    ''' history reset and reload, but with fixed defaults instead of file values. The watermark is
    ''' off by default; its text, placement, size and opacity are ready for when it is turned on.
    ''' </summary>
    Public Sub ResetToNewDocument()
        IsApplyingQuestionPaperHistorySnapshot = True
        Try
            DocumentModelValue.RestorePagesFromHistory(New List(Of String) From {"<p><br></p>"})
            ' Fresh papers default to RTL/right alignment.
            DocumentModelValue.DefaultTextDirection = QuestionPaperTextDirection.Rtl
            DocumentModelValue.DefaultTextAlignment = QuestionPaperTextAlignment.Right
            DocumentModelValue.PageBorderSettings.CopyFrom(New QuestionPaperPageBorderSettings())
            DocumentModelValue.PageBackgroundColor = System.Drawing.Color.White
            QuestionPaperShowAnswersInDesignValue = True
            QuestionPaperShowAnswersWhenPrintingValue = False
            QuestionPaperWatermarkEnabledValue = False
            QuestionPaperWatermarkTextValue = "Answer Key"
            QuestionPaperWatermarkPlacementValue = QuestionPaperWatermarkPlacement.Center
            QuestionPaperWatermarkFontSizePtValue = 42D
            QuestionPaperWatermarkOpacityPercentValue = 18
            CurrentPageIndexValue = 0
        Finally
            IsApplyingQuestionPaperHistorySnapshot = False
        End Try

        RefreshPageList()
        UpdatePageCommandStates()
        UpdatePageStatus()
        UpdateRulers()
        ResetUndoRedoHistory()

        ' Set after the history baseline is captured, and only on this path, not on load.
        HideFirstQuestionPaperFrameValue = True

        RequestDocumentReload(False)
    End Sub

    Public ReadOnly Property CurrentPageIndex As Integer
        Get
            Return CurrentPageIndexValue
        End Get
    End Property

    Public ReadOnly Property CurrentPage As QuestionPaperPageModel
        Get
            ' Returns Nothing instead of throwing when the index is outside the page list.
            If CurrentPageIndexValue < 0 OrElse CurrentPageIndexValue >= DocumentModelValue.Pages.Count Then Return Nothing
            Return DocumentModelValue.Pages(CurrentPageIndexValue)
        End Get
    End Property

    Public ReadOnly Property PageNavigationPanel As Panel
        Get
            Return PanelPages
        End Get
    End Property

    Public ReadOnly Property QuestionBankPanelControl As Panel
        Get
            Return PanelQuestionBank
        End Get
    End Property

    ''' <summary>
    ''' Moves PanelQuestionBank into the given host control and docks it to fill the host.
    ''' The inherited right inspector host is refused so its inspector stacks stay visible.
    ''' </summary>
    Public Function AttachQuestionBankPanelToHost(host As Control) As Boolean
        ' Refuses a null or disposed host and the panel itself, returning False without moving
        ' anything.
        If host Is Nothing OrElse host.IsDisposed OrElse ReferenceEquals(host, PanelQuestionBank) Then Return False
        ' The designer section host is permanently occupied by the inherited Answer Key
        ' inspector stacks. Do not cover them with the Question Bank surface.
        If String.Equals(host.Name, "PanelRightInspectorHost", StringComparison.OrdinalIgnoreCase) Then Return False

        ' The panel is detached from any other parent first. When it already sits in this host it
        ' is not removed, and the Add below is skipped.
        If PanelQuestionBank.Parent IsNot Nothing AndAlso Not ReferenceEquals(PanelQuestionBank.Parent, host) Then
            PanelQuestionBank.Parent.Controls.Remove(PanelQuestionBank)
        End If

        PanelQuestionBank.Dock = DockStyle.Fill
        PanelQuestionBank.Margin = New Padding(0)
        ' Remembers the host so other code can find where the bank panel now lives.
        QuestionBankPanelHostValue = host
        If Not host.Controls.Contains(PanelQuestionBank) Then host.Controls.Add(PanelQuestionBank)
        ' BringToFront moves the panel to the top of the host's z-order, so it is drawn over any
        ' other children.
        PanelQuestionBank.BringToFront()
        Return True
    End Function

    Public ReadOnly Property CanUndo As Boolean
        Get
            ' True while at least one committed action can be undone.
            Return QuestionPaperUndoHistory.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return QuestionPaperRedoHistory.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The undo list is stored oldest-first, with new entries appended at the end. For [A, B, C]
    ''' this returns C, B, A, so the item at position i matches Undo(i + 1).
    ''' </summary>
    Public Function GetUndoHistoryDescriptions() As IReadOnlyList(Of String)
        ' Menu order must place the newest action first.
        Dim descriptions As New List(Of String)(QuestionPaperUndoHistory.Count)
        For itemIndex As Integer = QuestionPaperUndoHistory.Count - 1 To 0 Step -1
            descriptions.Add(QuestionPaperUndoHistory(itemIndex).Description)
        Next
        Return descriptions.AsReadOnly()
    End Function

    ''' <summary>
    ''' After Undo(2) on [A, B, C, D], the redo list is [D, C]. This returns C, D, matching Redo(1)
    ''' and Redo(2).
    ''' </summary>
    Public Function GetRedoHistoryDescriptions() As IReadOnlyList(Of String)
        ' Redo entries are stored oldest-first in the stack.  Present them
        ' in reverse so the next redo action (the top stack entry) reads first.
        Dim descriptions As New List(Of String)(QuestionPaperRedoHistory.Count)
        For itemIndex As Integer = QuestionPaperRedoHistory.Count - 1 To 0 Step -1
            descriptions.Add(QuestionPaperRedoHistory(itemIndex).Description)
        Next
        Return descriptions.AsReadOnly()
    End Function

    ''' <summary>Clears the undo/redo queues and seeds the post-load/defaults baseline.</summary>
    Public Sub ResetUndoRedoHistory()
        ' Both lists are emptied and the current state becomes the baseline that the next commit
        ' is compared against. The event lets host menus refresh their undo and redo states.
        QuestionPaperUndoHistory.Clear()
        QuestionPaperRedoHistory.Clear()
        LastCommittedQuestionPaperHistorySnapshot = CaptureQuestionPaperHistorySnapshot()
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Undoes up to <paramref name="stepCount"/> committed Question Paper actions.</summary>
    ''' <returns>True when at least one prior state was restored; otherwise False.</returns>
    Public Function Undo(Optional stepCount As Integer = 1) As Boolean
        ' Example: with undo list [A, B, C, D], Undo(2) targets index 2 (C) and applies
        ' C.BeforeState, which is the state after B. A request of 10 is clamped to 4 and targets
        ' A. If the apply fails, both lists stay unchanged and False is returned.
        If stepCount <= 0 OrElse QuestionPaperUndoHistory.Count = 0 Then Return False

        Dim actualStepCount As Integer = Math.Min(stepCount, QuestionPaperUndoHistory.Count)
        Dim targetHistoryIndex As Integer = QuestionPaperUndoHistory.Count - actualStepCount
        Dim targetEntry As QuestionPaperHistoryEntry = QuestionPaperUndoHistory(targetHistoryIndex)

        If Not ApplyQuestionPaperHistorySnapshot(targetEntry.BeforeState) Then Return False

        ' Entries are popped newest-first, so the redo list gains D and then C. This leaves C on
        ' top, and C is the next one redo reapplies.
        For stepNumber As Integer = 1 To actualStepCount
            Dim lastIndex As Integer = QuestionPaperUndoHistory.Count - 1
            Dim historyEntry As QuestionPaperHistoryEntry = QuestionPaperUndoHistory(lastIndex)
            QuestionPaperUndoHistory.RemoveAt(lastIndex)
            QuestionPaperRedoHistory.Add(historyEntry)
        Next

        ' The baseline is set to the state just restored, held as a clone rather than the entry's
        ' own snapshot object.
        LastCommittedQuestionPaperHistorySnapshot = CloneQuestionPaperHistorySnapshot(targetEntry.BeforeState)
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>Redoes up to <paramref name="stepCount"/> Question Paper actions.</summary>
    ''' <returns>True when at least one undone action was reapplied; otherwise False.</returns>
    Public Function Redo(Optional stepCount As Integer = 1) As Boolean
        ' Mirrors Undo. With redo list [D, C], Redo(2) targets index 0 (D) and applies
        ' D.AfterState. Popping C and then D returns the undo list to [A, B, C, D] in its original
        ' order.
        If stepCount <= 0 OrElse QuestionPaperRedoHistory.Count = 0 Then Return False

        Dim actualStepCount As Integer = Math.Min(stepCount, QuestionPaperRedoHistory.Count)
        Dim targetHistoryIndex As Integer = QuestionPaperRedoHistory.Count - actualStepCount
        Dim targetEntry As QuestionPaperHistoryEntry = QuestionPaperRedoHistory(targetHistoryIndex)

        If Not ApplyQuestionPaperHistorySnapshot(targetEntry.AfterState) Then Return False

        For stepNumber As Integer = 1 To actualStepCount
            Dim lastIndex As Integer = QuestionPaperRedoHistory.Count - 1
            Dim historyEntry As QuestionPaperHistoryEntry = QuestionPaperRedoHistory(lastIndex)
            QuestionPaperRedoHistory.RemoveAt(lastIndex)
            QuestionPaperUndoHistory.Add(historyEntry)
        Next

        ' The baseline is set to the state just reapplied, so the next edit is compared against
        ' what is now on screen.
        LastCommittedQuestionPaperHistorySnapshot = CloneQuestionPaperHistorySnapshot(targetEntry.AfterState)
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
        Return True
    End Function

End Class
