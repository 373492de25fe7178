' Keeps the user's list of bubble-grid presets in a JSON file under the local application data
' folder, and repairs the presets on both load and save. LoadPresets reads the file and falls back
' to a single built-in preset when the file is missing, holds no presets, cannot be read or is not
' valid JSON. SavePresets refuses an empty list. Both paths run NormalizePresets, which edits the
' presets in place: it clamps values, resets undefined enum values and rebuilds derived fields
' through OMRBubblePresetLayout, so a load returns at least one preset. Every path lookup also
' creates the folder.
Imports System.IO
Imports System.Text.Json

Friend NotInheritable Class OMRBubbleGridPresetStore
    ''' <summary>
    ''' Used for both reading and writing: property names match regardless of case when loading, and
    ''' saved files are indented.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As JsonSerializerOptions = New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    Private Sub New()
    End Sub

    Private Shared Function GetPresetFilePath() As String
        ' Because the folder is created here, any caller may create it as a side effect, including
        ' HasSavedPresetFile and DeleteSavedPresetFile; CreateDirectory does nothing when the
        ' folder already exists.
        Dim folderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OMRSheetDesigner")
        Directory.CreateDirectory(folderPath)
        Return Path.Combine(folderPath, "BubbleGridPresets.json")
    End Function

    ''' <summary>
    ''' LoadPresets returns the default list when no file exists, so this check lets a caller tell
    ''' that case apart from presets that were actually stored.
    ''' </summary>
    Public Shared Function HasSavedPresetFile() As Boolean
        Return File.Exists(GetPresetFilePath())
    End Function

    Public Shared Function LoadPresets() As List(Of OMRBubbleGridPreset)
        Dim filePath = GetPresetFilePath()
        If Not File.Exists(filePath) Then
            Return CreateDefaultList()
        End If

        ' Only I/O, access and JSON errors are turned into defaults; any other exception from
        ' reading or deserializing reaches the caller.
        Try
            Dim loadedPresets = JsonSerializer.Deserialize(Of List(Of OMRBubbleGridPreset))(File.ReadAllText(filePath), JsonOptions)
            ' A file holding null or an empty array is treated like a missing file, so the result
            ' is never empty.
            If loadedPresets Is Nothing OrElse loadedPresets.Count = 0 Then
                Return CreateDefaultList()
            End If

            ' Normalization can drop null entries; if that empties the list, it adds the default
            ' preset back.
            NormalizePresets(loadedPresets)
            Return loadedPresets
        Catch ex As IOException
            Return CreateDefaultList()
        Catch ex As UnauthorizedAccessException
            Return CreateDefaultList()
        Catch ex As JsonException
            Return CreateDefaultList()
        End Try
    End Function

    Public Shared Sub DeleteSavedPresetFile()
        Dim filePath = GetPresetFilePath()
        If File.Exists(filePath) Then
            File.Delete(filePath)
        End If
    End Sub

    Public Shared Sub SavePresets(presets As List(Of OMRBubbleGridPreset))
        ' Null or empty input is rejected before anything is written, so an existing file is not
        ' replaced by an empty list.
        If presets Is Nothing OrElse presets.Count = 0 Then
            Throw New ArgumentException("At least one saved bubble preset is required.", NameOf(presets))
        End If

        ' Normalizes the caller's own list and preset objects in place, so the caller sees the
        ' clamped values after saving.
        NormalizePresets(presets)

        Dim serialized = JsonSerializer.Serialize(presets, JsonOptions)
        OMRBubblePresetPersistence.WriteAllTextAtomic(GetPresetFilePath(), serialized)
    End Sub

    ''' <summary>
    ''' Builds a new preset on each call, so a caller can edit the result without changing later
    ''' defaults. Its single question range, 1 to 10 in one column, gives ten rows once normalized.
    ''' </summary>
    Private Shared Function CreateDefaultList() As List(Of OMRBubbleGridPreset)
        Dim defaultPreset As New OMRBubbleGridPreset With {
            .ShowRowLabels = True,
            .RowLabelNumberingType = OMRBubbleNumberingType.Custom,
            .ShowColumnLabels = True,
            .ColumnLabelNumberingType = OMRBubbleNumberingType.Custom,
            .ColumnLabelStartValue = 1,
            .RowLabelPosition = OMRBubbleRowLabelPosition.Left,
            .ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid,
            .RowLabelSource = OMRBubblePresetRowLabelSource.QuestionRanges,
            .RowLabelStyle = OMRBubblePresetRowLabelStyle.Plain,
            .QuestionColumnCount = 1,
            .QuestionColumnGapMm = 5.0R,
            .QuestionRanges = New List(Of OMRBubblePresetQuestionRange) From {
                New OMRBubblePresetQuestionRange With {.StartNumber = 1, .EndNumber = 10}
            },
            .FrameStyle = OMRBubblePresetFrameStyle.None,
            .FrameColorArgb = Color.FromArgb(120, 120, 120).ToArgb(),
            .FrameWidthMm = 0.25R,
            .BubbleDiameterMm = 4.0R,
            .LabelFontFamily = "Segoe UI",
            .LabelFontSizePt = 8.0R,
            .LabelBold = False,
            .HorizontalBubbleGapMm = 2.8R,
            .VerticalBubbleGapMm = 2.3R,
            .BorderWidthMm = 0.6R,
            .RowLabelTextColorArgb = Color.Black.ToArgb(),
            .ColumnLabelTextColorArgb = Color.Black.ToArgb(),
            .HasSeparatedTextColors = True
        }

        Return New List(Of OMRBubbleGridPreset) From {defaultPreset}
    End Function

    ''' <summary>
    ''' Repairs each preset in place. Null entries are removed and a blank name gets a numbered
    ''' default. Numeric fields are clamped, enums outside their defined values are reset, and
    ''' fields that depend on other fields (row count, label visibility and text colors) are
    ''' recomputed from them.
    ''' </summary>
    Private Shared Sub NormalizePresets(presets As List(Of OMRBubbleGridPreset))
        ' Walks backwards so that RemoveAt only shifts entries that were already visited; index
        ' therefore stays the entry's original position, which the default name below uses.
        For index = presets.Count - 1 To 0 Step -1
            Dim preset = presets(index)
            If preset Is Nothing Then
                presets.RemoveAt(index)
                Continue For
            End If

            preset.Name = If(preset.Name, String.Empty).Trim()
            If preset.Name.Length = 0 Then
                ' Example: a blank name on the third entry becomes "Bubble Preset 3".
                preset.Name = $"Bubble Preset {index + 1}"
            End If

            ' This clamp is later overwritten by the total of the question ranges.
            preset.RowCount = Math.Max(1, Math.Min(1000, preset.RowCount))
            preset.ColumnCount = Math.Max(1, Math.Min(30, preset.ColumnCount))
            ' An out-of-range score is reset to 1 rather than clamped, so 1500 becomes 1, not
            ' 1000.
            If preset.ScorePerQuestion < 0D OrElse preset.ScorePerQuestion > 1000D Then
                preset.ScorePerQuestion = 1D
            End If
            If Not [Enum].IsDefined(GetType(OMRBubbleFlowDirection), preset.FlowDirection) Then
                preset.FlowDirection = OMRBubbleFlowDirection.DownThenAcross
            End If
            If Not [Enum].IsDefined(GetType(OMRBubbleHorizontalDirection), preset.HorizontalDirection) Then
                preset.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight
            End If
            If Not [Enum].IsDefined(GetType(OMRBubbleVerticalDirection), preset.VerticalDirection) Then
                preset.VerticalDirection = OMRBubbleVerticalDirection.TopToBottom
            End If
            If Not [Enum].IsDefined(GetType(OMRBubbleAnswerOrientation), preset.AnswerOrientation) Then
                preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical
            End If
            If Not [Enum].IsDefined(GetType(OMRBubbleStyleScope), preset.StyleScope) Then
                preset.StyleScope = OMRBubbleStyleScope.General
            End If
            If Not [Enum].IsDefined(GetType(OMRBubbleRowLabelPosition), preset.RowLabelPosition) Then
                preset.RowLabelPosition = OMRBubbleRowLabelPosition.Left
            End If
            If Not [Enum].IsDefined(GetType(OMRBubblePresetColumnLabelPlacement), preset.ColumnLabelPlacement) Then
                preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid
            End If
            ' Row label numbering is forced to Custom on every preset, whatever value was stored.
            preset.RowLabelNumberingType = OMRBubbleNumberingType.Custom
            If Not [Enum].IsDefined(GetType(OMRBubbleNumberingType), preset.ColumnLabelNumberingType) Then
                preset.ColumnLabelNumberingType = OMRBubbleNumberingType.Custom
            End If
            preset.ColumnLabelStartValue = Math.Max(-999999, Math.Min(999999, preset.ColumnLabelStartValue))
            ' An unknown row label source falls back to CustomText, whereas CreateDefaultList uses
            ' QuestionRanges.
            If Not [Enum].IsDefined(GetType(OMRBubblePresetRowLabelSource), preset.RowLabelSource) Then
                preset.RowLabelSource = OMRBubblePresetRowLabelSource.CustomText
            End If
            If Not [Enum].IsDefined(GetType(OMRBubblePresetRowLabelStyle), preset.RowLabelStyle) Then
                preset.RowLabelStyle = OMRBubblePresetRowLabelStyle.Plain
            End If
            If Not [Enum].IsDefined(GetType(OMRBubblePresetFrameStyle), preset.FrameStyle) Then
                preset.FrameStyle = OMRBubblePresetFrameStyle.None
            End If

            ' Ranges must be normalized first because the row count is taken from their total; for
            ' example, three columns of ten questions give RowCount 30.
            OMRBubblePresetLayout.NormalizeRangesOnPreset(preset)
            preset.RowCount = OMRBubblePresetLayout.GetTotalQuestionRows(preset)
            ' The visibility flags are derived from style and placement, so a stored flag that
            ' disagrees is overwritten: RowLabelStyle None hides row labels, and only AboveGrid
            ' shows column labels.
            preset.ShowRowLabels = preset.RowLabelStyle <> OMRBubblePresetRowLabelStyle.None
            preset.ShowColumnLabels = preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid
            preset.RowLabelCustomSequence = If(preset.RowLabelCustomSequence, String.Empty).Trim()
            If preset.RowLabelCustomSequence.Length = 0 Then
                preset.RowLabelCustomSequence = "1,2,3,4,5,6,7,8,9,10"
            End If
            preset.ColumnLabelCustomSequence = If(preset.ColumnLabelCustomSequence, String.Empty).Trim()
            If preset.ColumnLabelCustomSequence.Length = 0 Then
                preset.ColumnLabelCustomSequence = "A,B,C,D,E"
            End If
            preset.BubbleDiameterMm = OMRBubblePresetSizing.ClampBubbleDiameterMm(preset.BubbleDiameterMm)
            preset.LabelFontFamily = OMRBubbleTextSizing.NormalizeFontFamilyName(preset.LabelFontFamily)
            preset.LabelFontSizePt = OMRBubblePresetSizing.ClampLabelFontSizePt(preset.LabelFontSizePt)
            preset.HorizontalBubbleGapMm = Math.Max(0.0R, Math.Min(20.0R, preset.HorizontalBubbleGapMm))
            preset.VerticalBubbleGapMm = Math.Max(0.0R, Math.Min(20.0R, preset.VerticalBubbleGapMm))
            preset.BorderWidthMm = OMRBubblePresetSizing.ClampBorderWidthMm(preset.BorderWidthMm)
            ' A preset that only has the single TextColorArgb gets it copied into both label
            ' colors once; the flag then marks it as converted, so later passes keep the two
            ' colors apart.
            If Not preset.HasSeparatedTextColors Then
                preset.RowLabelTextColorArgb = preset.TextColorArgb
                preset.ColumnLabelTextColorArgb = preset.TextColorArgb
                preset.HasSeparatedTextColors = True
            End If
            ' After conversion, TextColorArgb is kept equal to the row label color.
            preset.TextColorArgb = preset.RowLabelTextColorArgb
        Next

        ' If every entry was null, the list is refilled with the default preset, so it is never
        ' left empty.
        If presets.Count = 0 Then
            Dim defaults = CreateDefaultList()
            presets.Add(defaults(0))
        End If
    End Sub
End Class
