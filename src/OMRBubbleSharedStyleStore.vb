' Stores one shared bubble style in its own JSON file beside the presets. LoadStyle returns the
' stored style when it reads cleanly. Otherwise it builds a style from the given preset,
' normalizes it and tries to write it, so a later load can read that file. SaveStyle and both load
' paths pass the style through NormalizeStyle, which clamps sizes and resets undefined label
' positions.
Imports System.IO
Imports System.Text.Json

Friend NotInheritable Class OMRBubbleSharedStyleStore
    Private Shared ReadOnly JsonOptions As JsonSerializerOptions = New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    Private Sub New()
    End Sub

    Private Shared Function GetStyleFilePath() As String
        Dim folderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OMRSheetDesigner")
        Directory.CreateDirectory(folderPath)
        Return Path.Combine(folderPath, "BubbleGridSharedStyle.json")
    End Function

    Public Shared Function LoadStyle(fallbackPreset As OMRBubbleGridPreset) As OMRBubbleSharedStyle
        Dim filePath As String = GetStyleFilePath()
        ' A null result or an I/O, access or JSON error falls through to the fallback below
        ' instead of failing.
        If File.Exists(filePath) Then
            Try
                Dim loadedStyle As OMRBubbleSharedStyle = JsonSerializer.Deserialize(Of OMRBubbleSharedStyle)(File.ReadAllText(filePath), JsonOptions)
                If loadedStyle IsNot Nothing Then
                    NormalizeStyle(loadedStyle)
                    Return loadedStyle
                End If
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            Catch ex As JsonException
            End Try
        End If

        Dim fallbackStyle As OMRBubbleSharedStyle = OMRBubbleSharedStyle.FromPreset(fallbackPreset)
        NormalizeStyle(fallbackStyle)

        ' A failed write of the fallback is ignored for I/O and access errors; the style is
        ' returned either way.
        Try
            SaveStyle(fallbackStyle)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try

        Return fallbackStyle
    End Function

    Public Shared Sub SaveStyle(styleValue As OMRBubbleSharedStyle)
        ' A null style throws instead of being written.
        If styleValue Is Nothing Then
            Throw New ArgumentNullException(NameOf(styleValue))
        End If

        ' Normalizes the caller's object in place before serializing it.
        NormalizeStyle(styleValue)
        Dim serialized As String = JsonSerializer.Serialize(styleValue, JsonOptions)
        OMRBubblePresetPersistence.WriteAllTextAtomic(GetStyleFilePath(), serialized)
    End Sub

    ''' <summary>
    ''' Covers only sizes, the font and the two label-position enums; unlike NormalizePresets, it
    ''' leaves ranges and colors alone.
    ''' </summary>
    Private Shared Sub NormalizeStyle(styleValue As OMRBubbleSharedStyle)
        styleValue.BubbleDiameterMm = OMRBubblePresetSizing.ClampBubbleDiameterMm(styleValue.BubbleDiameterMm)
        styleValue.HorizontalBubbleGapMm = Math.Max(0.0R, Math.Min(20.0R, styleValue.HorizontalBubbleGapMm))
        styleValue.VerticalBubbleGapMm = Math.Max(0.0R, Math.Min(20.0R, styleValue.VerticalBubbleGapMm))
        styleValue.BorderWidthMm = OMRBubblePresetSizing.ClampBorderWidthMm(styleValue.BorderWidthMm)
        styleValue.LabelFontFamily = OMRBubbleTextSizing.NormalizeFontFamilyName(styleValue.LabelFontFamily)
        styleValue.LabelFontSizePt = OMRBubblePresetSizing.ClampLabelFontSizePt(styleValue.LabelFontSizePt)

        If Not [Enum].IsDefined(GetType(OMRBubbleRowLabelPosition), styleValue.RowLabelPosition) Then
            styleValue.RowLabelPosition = OMRBubbleRowLabelPosition.Left
        End If

        If Not [Enum].IsDefined(GetType(OMRBubblePresetColumnLabelPlacement), styleValue.ColumnLabelPlacement) Then
            styleValue.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid
        End If
    End Sub
End Class
