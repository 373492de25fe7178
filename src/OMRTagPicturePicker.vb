' Shows the PNG files in the tag-picture library folder as buttons, each with a 64x64 preview and
' its file name. Clicking a button stores that file's full path in SelectedFile and closes the
' form with DialogResult.OK. All of the UI is built in the constructor. If the folder is missing
' or has no PNGs, a message label appears instead of buttons, so SelectedFile stays empty. Callers
' should read SelectedFile only after an OK result.
Imports System.IO

Partial Public NotInheritable Class OMRTagPicturePicker

    ''' <summary>
    ''' Keeps the scaled previews that the buttons display, so they stay referenced for as long as
    ''' the form exists.
    ''' </summary>
    Private ReadOnly _icons As New List(Of Image)()
    ''' <summary>
    ''' Stays empty until a button with a non-blank Tag is clicked.
    ''' </summary>
    Public Property SelectedFile As String = String.Empty

    Public Sub New()
        Text = "TagPicture - Choose a model marker"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(390, 348)
        MinimumSize = New Size(350, 300)
        ShowInTaskbar = False
        FormBorderStyle = FormBorderStyle.Sizable
        BackColor = Color.FromArgb(238, 240, 243)

        Dim dir As String = OMRTagPictureService.LibraryDirectory()
        Dim title As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 44,
            .Text = "Choose one picture (one TagPicture per page)",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(title)

        Dim panel As New FlowLayoutPanel()
        panel.Dock = DockStyle.Fill
        panel.AutoScroll = True
        panel.FlowDirection = FlowDirection.LeftToRight
        panel.WrapContents = True
        panel.Padding = New Padding(8)
        Controls.Add(panel)
        panel.BringToFront()
        title.BringToFront()

        ' A missing folder gets a message label in place of buttons and returns early, so nothing
        ' can be picked.
        If Not Directory.Exists(dir) Then
            panel.Controls.Add(New Label() With {.AutoSize = False, .Size = New Size(540, 90), .Text = "No icon library found:" & Environment.NewLine & dir})
            Return
        End If

        ' Only top-level files are listed, sorted by ordinal case-insensitive comparison so the
        ' order does not depend on the current culture.
        Dim files() As String = Directory.GetFiles(dir, "*.png", SearchOption.TopDirectoryOnly)
        Array.Sort(files, StringComparer.OrdinalIgnoreCase)
        If files.Length = 0 Then
            panel.Controls.Add(New Label() With {.Text = "No PNG images found in " & dir, .AutoSize = True})
            Return
        End If

        For Each file As String In files
            ' Any file that fails to load or scale is silently skipped and gets no button.
            Try
                Dim preview As Image
                ' The original is disposed right after it is copied into a new 64x64 bitmap.
                ' Image.FromFile keeps the file locked until disposal, so this frees the library
                ' file while the preview lives on.
                Using original As Image = Image.FromFile(file)
                    preview = New Bitmap(original, New Size(64, 64))
                End Using
                _icons.Add(preview)
                ' Tag carries the full file path, which Picture_Click reads back.
                Dim button As New Button() With {
                    .Width = 96,
                    .Height = 104,
                    .FlatStyle = FlatStyle.Flat,
                    .Text = Path.GetFileNameWithoutExtension(file),
                    .TextImageRelation = TextImageRelation.ImageAboveText,
                    .Image = preview,
                    .Tag = file,
                    .Margin = New Padding(4),
                    .Font = New Font("Segoe UI", 7),
                    .UseVisualStyleBackColor = True
                }
                AddHandler button.Click, AddressOf Picture_Click
                panel.Controls.Add(button)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Serves as the shared click handler for every preview button. It reads the path from the
    ''' button's Tag, and only a non-blank path closes the dialog with OK; otherwise the dialog
    ''' stays open.
    ''' </summary>
    Private Sub Picture_Click(sender As Object, e As EventArgs)
        Dim button As Button = TryCast(sender, Button)
        If button Is Nothing Then Return
        SelectedFile = TryCast(button.Tag, String)
        If Not String.IsNullOrWhiteSpace(SelectedFile) Then
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

End Class
