' Keeps the designer's primary and secondary colours and four saved swatches in one shared state,
' loaded from a JSON settings file on first use. Each change runs under a shared lock: it edits
' the state, normalizes it, writes the file, and then raises ColorsChanged once the lock is
' released. Normalize keeps exactly four swatches and a swatch index from 0 to 3, whether the
' state came from defaults, from the file or from a change. A missing, unreadable or invalid file
' gives the default palette, and failed writes are ignored, so the in-memory colours always
' change.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class OMRDesignerColorPaletteState
    ''' <summary>
    ''' Colours are stored as ARGB integers so that the JSON serializer writes them as plain
    ''' numbers.
    ''' </summary>
    Public Property PrimaryColorArgb As Integer = Color.Black.ToArgb()

    Public Property SecondaryColorArgb As Integer = Color.White.ToArgb()

    Public Property SavedColorsArgb As List(Of Integer) = New List(Of Integer) From {
        Color.FromArgb(115, 181, 22).ToArgb(),
        Color.FromArgb(86, 188, 232).ToArgb(),
        Color.FromArgb(240, 78, 69).ToArgb(),
        Color.FromArgb(247, 220, 45).ToArgb()
    }

    ''' <summary>
    ''' Gives the swatch slot that the next save overwrites, so saves go round slots 0 to 3 in turn.
    ''' </summary>
    Public Property NextSavedColorIndex As Integer = 0

    Public Function Clone() As OMRDesignerColorPaletteState
        Return New OMRDesignerColorPaletteState() With {
            .PrimaryColorArgb = PrimaryColorArgb,
            .SecondaryColorArgb = SecondaryColorArgb,
            .SavedColorsArgb = New List(Of Integer)(SavedColorsArgb),
            .NextSavedColorIndex = NextSavedColorIndex
        }
    End Function
End Class

Friend NotInheritable Class OMRDesignerColorPaletteStore
    ''' <summary>
    ''' Guards both the lazy load and each change, so two threads cannot load the state twice or
    ''' lose each other's edits.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared _current As OMRDesignerColorPaletteState

    Public Shared Event ColorsChanged As EventHandler

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Loads the state on first access and then returns the same shared instance, not a copy.
    ''' </summary>
    Public Shared ReadOnly Property Current As OMRDesignerColorPaletteState
        Get
            SyncLock SyncRoot
                If _current Is Nothing Then
                    _current = LoadState()
                End If

                Return _current
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property PrimaryColor As Color
        Get
            Return Color.FromArgb(Current.PrimaryColorArgb)
        End Get
    End Property

    Public Shared ReadOnly Property SecondaryColor As Color
        Get
            Return Color.FromArgb(Current.SecondaryColorArgb)
        End Get
    End Property

    Public Shared Sub SetPrimaryColor(ByVal value As Color)
        SyncLock SyncRoot
            ' Alpha is forced to 255, so a translucent colour is stored as fully opaque.
            Current.PrimaryColorArgb = ForceOpaque(value).ToArgb()
            SaveState(Current)
        End SyncLock

        ' The event is raised after the lock is released, so handlers that read Current do not run
        ' while the lock is held. The sender is Nothing because the event is shared.
        RaiseEvent ColorsChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Sub SetSecondaryColor(ByVal value As Color)
        SyncLock SyncRoot
            Current.SecondaryColorArgb = ForceOpaque(value).ToArgb()
            SaveState(Current)
        End SyncLock

        RaiseEvent ColorsChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Sub SwapPrimarySecondary()
        SyncLock SyncRoot
            Dim primaryColorArgb As Integer = Current.PrimaryColorArgb
            Current.PrimaryColorArgb = Current.SecondaryColorArgb
            Current.SecondaryColorArgb = primaryColorArgb
            SaveState(Current)
        End SyncLock

        RaiseEvent ColorsChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Sub SaveSecondaryColorToNextSwatch()
        SyncLock SyncRoot
            Normalize(Current)
            ' Normalize has already clamped the index; clamping again here keeps the array access
            ' in range. With the index at 3, slot 3 is written and the next index becomes 0.
            Dim swatchIndex As Integer = Math.Max(0, Math.Min(3, Current.NextSavedColorIndex))
            Current.SavedColorsArgb(swatchIndex) = Current.SecondaryColorArgb
            Current.NextSavedColorIndex = (swatchIndex + 1) Mod 4
            SaveState(Current)
        End SyncLock

        RaiseEvent ColorsChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Sub ApplySavedColorToPrimary(ByVal index As Integer)
        Dim colorValue As Integer

        SyncLock SyncRoot
            Normalize(Current)
            ' An index outside 0 to 3 does nothing. The Return inside SyncLock releases the lock,
            ' and no event is raised.
            If index < 0 OrElse index >= Current.SavedColorsArgb.Count Then
                Return
            End If

            colorValue = Current.SavedColorsArgb(index)
            Current.PrimaryColorArgb = colorValue
            SaveState(Current)
        End SyncLock

        RaiseEvent ColorsChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Sub ApplySavedColorToSecondary(ByVal index As Integer)
        Dim colorValue As Integer

        SyncLock SyncRoot
            Normalize(Current)
            If index < 0 OrElse index >= Current.SavedColorsArgb.Count Then
                Return
            End If

            colorValue = Current.SavedColorsArgb(index)
            Current.SecondaryColorArgb = colorValue
            SaveState(Current)
        End SyncLock

        RaiseEvent ColorsChanged(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Function LoadState() As OMRDesignerColorPaletteState
        Dim filePath As String = BuildSettingsFilePath()
        If Not File.Exists(filePath) Then
            Return CreateNormalizedDefault()
        End If

        Try
            ' Properties missing from the file keep their default values from the constructor;
            ' Normalize then repairs the swatch list and the index.
            Dim loadedState = JsonSerializer.Deserialize(Of OMRDesignerColorPaletteState)(File.ReadAllText(filePath))
            If loadedState Is Nothing Then
                Return CreateNormalizedDefault()
            End If

            Normalize(loadedState)
            Return loadedState
        Catch ex As IOException
            Return CreateNormalizedDefault()
        Catch ex As UnauthorizedAccessException
            Return CreateNormalizedDefault()
        Catch ex As JsonException
            Return CreateNormalizedDefault()
        End Try
    End Function

    Private Shared Sub SaveState(ByVal state As OMRDesignerColorPaletteState)
        If state Is Nothing Then
            Return
        End If

        Normalize(state)

        Try
            Dim filePath As String = BuildSettingsFilePath()
            Dim directoryPath As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            ' The JSON goes to a temporary file with a unique name first; File.Replace or
            ' File.Move then swaps it in as a whole, so the settings file is never left half
            ' written.
            Dim temporaryPath As String = filePath & ".tmp." & Guid.NewGuid().ToString("N")
            Dim jsonText As String = JsonSerializer.Serialize(state, New JsonSerializerOptions() With {
                .WriteIndented = True
            })

            File.WriteAllText(temporaryPath, jsonText)
            ' File.Replace needs an existing target, so the first save uses File.Move instead.
            If File.Exists(filePath) Then File.Replace(temporaryPath, filePath, Nothing) Else File.Move(temporaryPath, filePath)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Private Shared Function BuildSettingsFilePath() As String
        Return OMRUserStorage.IniPath("omr_designer_color_palette.json")
    End Function

    Private Shared Function CreateNormalizedDefault() As OMRDesignerColorPaletteState
        Dim state As New OMRDesignerColorPaletteState()
        Normalize(state)
        Return state
    End Function

    ''' <summary>
    ''' Works in place. A state with two swatches gets the third and fourth defaults appended, and a
    ''' state with six keeps only the first four.
    ''' </summary>
    Private Shared Sub Normalize(ByVal state As OMRDesignerColorPaletteState)
        If state.SavedColorsArgb Is Nothing Then
            state.SavedColorsArgb = New List(Of Integer)()
        End If

        Dim defaultSavedColors As Integer() = {
            Color.FromArgb(115, 181, 22).ToArgb(),
            Color.FromArgb(86, 188, 232).ToArgb(),
            Color.FromArgb(240, 78, 69).ToArgb(),
            Color.FromArgb(247, 220, 45).ToArgb()
        }

        While state.SavedColorsArgb.Count < 4
            ' Each missing slot gets the default for that position, so the swatches that already
            ' exist keep their places.
            state.SavedColorsArgb.Add(defaultSavedColors(state.SavedColorsArgb.Count))
        End While

        If state.SavedColorsArgb.Count > 4 Then
            state.SavedColorsArgb = state.SavedColorsArgb.GetRange(0, 4)
        End If

        state.NextSavedColorIndex = Math.Max(0, Math.Min(3, state.NextSavedColorIndex))
    End Sub

    Private Shared Function ForceOpaque(ByVal value As Color) As Color
        Return Color.FromArgb(255, value.R, value.G, value.B)
    End Function
End Class
