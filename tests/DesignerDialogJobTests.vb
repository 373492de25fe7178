Imports System.Drawing.Imaging
Imports System.Text.Json

''' <summary>
''' Designer dialogs opened from the main window's toolboxes (symbol picker, tag picture, eyedropper,
''' selection appearance, smart fields), driven through their own controls in a shown main window.
''' </summary>
Public Class DesignerDialogJobTests
    Implements IDisposable

    ''' <summary>
    ''' The main window is created and shown for each test, and Dispose closes it, so no window or
    ''' designer state carries over from one test to the next.
    ''' </summary>
    Private ReadOnly _form As FormOMRDesigner
    Private ReadOnly _designer As UserControlOMRPageDesigner

    Public Sub New()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        _form = New FormOMRDesigner()
        _form.Show()
        _designer = _form.UserControlomrPageDesigner1
        ' Waits for the page's web view with a limit of 15000; the assertion then fails
        ' construction, and so the test, if the page never becomes ready.
        PumpUntil(Function() _designer.IsWebViewReady, 15000)
        Assert.True(_designer.IsWebViewReady)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Close()
        _form.Dispose()
    End Sub

    ''' <summary>Clicks a main-window tool button, found by name once the window has installed it.</summary>
    Private Sub ClickTool(name As String)
        ' The button may be added after the window shows, so the search is retried; Single throws
        ' on no match or on duplicates, and OnClick is invoked directly.
        PumpUntil(Function() _form.Controls.Find(name, True).Length > 0, 8000)
        CallMember(_form.Controls.Find(name, True).Single(), "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Read fresh on each use, so asserts made after a page message see the layout as it stands
    ''' then.
    ''' </summary>
    Private ReadOnly Property Layout As OMRTemplateLayoutDefinition
        Get
            Return _designer.PageSurface.CurrentLayout
        End Get
    End Property

    ''' <summary>
    ''' Searches every control under owner; Single throws on no match or on duplicates, and
    ''' DirectCast throws if the control is not a T.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(owner As Control, name As String) As T
        Return DirectCast(owner.Controls.Find(name, True).Single(), T)
    End Function

    ' Symbols clicked in the picker become a text block placed where the page reports the click.
    <Fact>
    Public Sub SymbolPicker_ClickedSymbolsArePlacedAsTextBlock()
        ' Set up before the tool click that opens the picker; "±" is clicked before "√", and that
        ' order is the character order expected in the placed text.
        WhenDialogOpens(Of FormOMRSymbolPicker)(
            Sub(picker)
                Dim symbols = DirectCast(GetField(picker, "_panels"), Dictionary(Of String, FlowLayoutPanel))("Mathematics").Controls.OfType(Of Button)().ToList()
                symbols.First(Function(b) b.Text = "±").PerformClick()
                symbols.First(Function(b) b.Text = "√").PerformClick()
                DirectCast(GetField(picker, "_insert"), Button).PerformClick()
            End Sub)
        ClickTool("ObjectToolboxButton_SymbolPicker")
        ' The chosen text is placed only when the page reports a click, here at x 50, y 60.
        PostPageMessage(_designer, "{""type"":""omrRichTextBlockPlace"",""x"":50,""y"":60}")

        Dim placed As OMRTextLayoutItem = Layout.Texts.Single()
        Assert.Equal("±√", placed.Text)
        Assert.Equal("Cambria Math", placed.FontFamily)
        ' The two symbols appear in the HTML as decimal character references: 177 for U+00B1 and
        ' 8730 for U+221A.
        Assert.Contains(">&#177;&#8730;</tspan>", _designer.PageSurface.BuildHtmlDocument())
    End Sub

    ' A picture chosen from Icons/picturetag is placed as the page's one TagPicture and saved with the layout.
    <Fact>
    Public Sub TagPicture_ChosenFromLibraryIsPlacedAndSaved()
        ' A one-colour 48 by 48 PNG is written into the library so the picker offers a known file;
        ' Finally deletes it whatever the asserts do.
        Dim library As String = OMRTagPictureService.LibraryDirectory()
        Directory.CreateDirectory(library)
        Dim picture As String = Path.Combine(library, "model-a.png")
        Using bitmap As New Bitmap(48, 48)
            Using g As Graphics = Graphics.FromImage(bitmap)
                g.Clear(Color.SteelBlue)
            End Using
            bitmap.Save(picture, ImageFormat.Png)
        End Using
        Try
            WhenDialogOpens(Of OMRTagPicturePicker)(
                Sub(picker) picker.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().First(Function(b) CStr(b.Tag) = picture).PerformClick())
            ClickTool("ButtonTagPictureTool")

            Dim tag As OMRImageLayoutItem = Layout.Images.Single()
            Assert.True(tag.IsTagPicture)
            Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(picture)), tag.TagPictureSourceBase64)
            ' 64 × 25.4 / 96 ≈ 16.933 mm, which is not the bitmap's 48 pixel size; compared to six
            ' decimals.
            Assert.Equal(64 * 25.4 / 96.0, tag.WidthMm, 6)
            ' Centred on a 210 mm page: (210 − 16.933) / 2 ≈ 96.533 mm.
            Assert.Equal((210.0 - tag.WidthMm) / 2.0, tag.LeftMm, 6)
            ' A fresh surface loads the exported JSON, so the tag flag and the image data must
            ' survive a save and load.
            Dim reloaded As New OMRPageSurface()
            reloaded.LoadLayoutFromJson(_designer.PageSurface.ExportLayoutToJson())
            Dim saved As OMRImageLayoutItem = reloaded.CurrentLayout.Images.Single()
            Assert.True(saved.IsTagPicture)
            Assert.Equal(tag.ImageDataBase64, saved.ImageDataBase64)
        Finally
            File.Delete(picture)
        End Try
    End Sub

    ' A right-click sample sets the secondary colour and a swatch; clicking the swatch applies it as primary; both are stored.
    <Fact>
    Public Sub Eyedropper_PickedColourIsStoredAndAppliedFromItsSwatch()
        Dim picked As Color = Color.FromArgb(255, 12, 140, 77)
        DirectCast(GetField(_designer, "_webView"), Microsoft.Web.WebView2.WinForms.WebView2).DefaultBackgroundColor = picked
        ' Read before sampling, because the sample saves into the swatch at this index, and that
        ' index is checked in the stored file below.
        Dim swatch As Integer = OMRDesignerColorPaletteStore.Current.NextSavedColorIndex
        ClickTool("ObjectToolboxButton_Eyedropper")
        ' The sample message is posted only after the eyedropper bridge flag is set.
        PumpUntil(Function() CBool(GetField(_designer, "_omrEyedropperBridgeInstalled")), 5000)
        PostPageMessage(_designer, "{""type"":""omrEyedropperSample"",""clientX"":20,""clientY"":20,""viewportWidth"":100,""viewportHeight"":100,""button"":""right"",""saveToSwatch"":true}")
        PumpUntil(Function() OMRDesignerColorPaletteStore.SecondaryColor.ToArgb() = picked.ToArgb(), 5000)

        Dim palette As Control = _form.Controls.Find("ObjectToolboxEyedropperPalette", True).Single()
        ' CalculateRectangles is invoked by reflection; the third slot goes in as Nothing and
        ' comes back holding the swatch rectangles.
        Dim rects As Object() = {Rectangle.Empty, Rectangle.Empty, Nothing, Rectangle.Empty}
        CallMember(palette, "CalculateRectangles", rects)
        Dim target As Rectangle = DirectCast(rects(2), Rectangle())(swatch)
        ' Presses at the swatch centre using integer halves, e.g. X 40 and width 15 give 40 + 7 =
        ' 47.
        CallMember(palette, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, target.X + target.Width \ 2, target.Y + target.Height \ 2, 0))

        Assert.Equal(picked.ToArgb(), OMRDesignerColorPaletteStore.PrimaryColor.ToArgb())
        ' The palette file is read from disk, so the swatch and both colours are already written
        ' when the click returns.
        Dim stored = JsonSerializer.Deserialize(Of OMRDesignerColorPaletteState)(File.ReadAllText(OMRUserStorage.IniPath("omr_designer_color_palette.json")))
        Assert.Equal(picked.ToArgb(), stored.SavedColorsArgb(swatch))
        Assert.Equal(picked.ToArgb(), stored.PrimaryColorArgb)
        Assert.Equal(picked.ToArgb(), stored.SecondaryColorArgb)
    End Sub

    ' Settings changed in the window are saved, read back from the file and shown again when it reopens.
    <Fact>
    Public Sub SelectionAppearance_SettingsAreSavedAndReadBack()
        ClickTool("ButtonSelectionAppearance")
        ' Found among the open forms after the click returns, so the window opens without
        ' blocking; Single fails if two are open.
        Dim window As FormSelectionAppearance = Application.OpenForms.OfType(Of FormSelectionAppearance)().Single()
        DirectCast(GetField(window, "_comboBorderStyle"), ComboBox).SelectedIndex = CInt(OMRSelectionBorderStyle.DashDot)
        DirectCast(GetField(window, "_numericBorderWidth"), NumericUpDown).Value = 3.5D
        DirectCast(GetField(window, "_checkShowHandles"), CheckBox).Checked = False
        DirectCast(GetField(window, "_buttonClose"), Button).PerformClick()

        ' Clearing the cached _current makes Current load again instead of returning the object
        ' the window edited.
        SetField(GetType(OMRSelectionAppearanceStore), "_current", Nothing)
        Dim readBack As OMRSelectionAppearanceSettings = OMRSelectionAppearanceStore.Current
        Assert.Equal(OMRSelectionBorderStyle.DashDot, readBack.BorderStyle)
        Assert.Equal(3.5D, readBack.BorderWidthPx)
        Assert.False(readBack.ShowHandles)

        ' Disposed so the reopen below leaves one open instance.
        window.Dispose()
        ClickTool("ButtonSelectionAppearance")
        window = Application.OpenForms.OfType(Of FormSelectionAppearance)().Single()
        Assert.Equal(3.5D, DirectCast(GetField(window, "_numericBorderWidth"), NumericUpDown).Value)
        Assert.Equal(CInt(OMRSelectionBorderStyle.DashDot), DirectCast(GetField(window, "_comboBorderStyle"), ComboBox).SelectedIndex)
        ' Restores the defaults so later tests start from them.
        OMRSelectionAppearanceStore.ResetToDefaults()
    End Sub

    ' A word added in the Smart Fields manager is saved to SmartFields.json and becomes the text the page creates.
    <Fact>
    Public Sub SmartFields_AddedWordIsSavedAndDrawnOnThePage()
        ' The random suffix keeps this word apart from entries that earlier runs left in the saved
        ' list.
        Dim word As String = "Student code " & Guid.NewGuid().ToString("N").Substring(0, 6)
        WhenDialogOpens(Of FormSmartFieldsManager)(
            Sub(manager)
                Find(Of TextBox)(manager, "TextBoxSmartFieldWord").Text = word
                Find(Of Button)(manager, "ButtonSmartFieldAdd").PerformClick()
                ' Draw is pressed after Add, so the drawn text is the word just added.
                Find(Of Button)(manager, "ButtonSmartFieldDraw").PerformClick()
            End Sub)
        ClickTool("ButtonAnswerSheetSmartFields")
        ' The create event with objectId sf1 adds the text item that is looked up below by that
        ' id.
        PostPageMessage(_designer, "{""type"":""runtimeDesignerText"",""eventName"":""create"",""objectId"":""sf1"",""left"":20,""top"":30,""width"":60}")

        Assert.Contains(SmartFieldsStore.LoadEntries(), Function(entry) entry.Text = word)
        Assert.Equal(word, Layout.Texts.Single(Function(t) t.Id = "sf1").Text)
    End Sub

End Class
