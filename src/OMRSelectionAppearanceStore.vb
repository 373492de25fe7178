' Stores the look of the selection border and its handles as indented JSON in user storage, and
' checks template layouts for a student-name QR code before printing. The store keeps one shared
' settings object behind a lock and loads it on first access. Save replaces that object with a
' clamped copy and then writes the file. Loading falls back to defaults when the file is absent,
' unreadable or yields nothing. The print rules scan a layout's machine codes and throw when none
' qualifies.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text.Json

Public NotInheritable Class OMRSelectionAppearanceSettings
    ''' <summary>
    ''' Colours are kept as ARGB integers, so they serialize as plain numbers in the JSON file.
    ''' </summary>
    Public Property BorderColorArgb As Integer = Color.FromArgb(0, 120, 212).ToArgb()
    Public Property BorderWidthPx As Decimal = 2D
    Public Property BorderStyle As OMRSelectionBorderStyle = OMRSelectionBorderStyle.Dashed
    Public Property BorderOpacityPercent As Integer = 100
    Public Property MovableSelectionBorder As Boolean = False
    Public Property AnimationSpeed As Integer = 5
    Public Property ShowHandles As Boolean = True
    Public Property HandleSizePx As Decimal = 8D
    Public Property HandleFillColorArgb As Integer = Color.White.ToArgb()
    Public Property HandleBorderColorArgb As Integer = Color.FromArgb(0, 120, 212).ToArgb()
    Public Property HandleBorderWidthPx As Decimal = 2D

    ''' <summary>
    ''' Copies all eleven properties. Save clamps this copy, so the caller's instance is left
    ''' unchanged and later edits to it do not reach the cache.
    ''' </summary>
    Public Function Clone() As OMRSelectionAppearanceSettings
        Return New OMRSelectionAppearanceSettings With {
            .BorderColorArgb = BorderColorArgb,
            .BorderWidthPx = BorderWidthPx,
            .BorderStyle = BorderStyle,
            .BorderOpacityPercent = BorderOpacityPercent,
            .MovableSelectionBorder = MovableSelectionBorder,
            .AnimationSpeed = AnimationSpeed,
            .ShowHandles = ShowHandles,
            .HandleSizePx = HandleSizePx,
            .HandleFillColorArgb = HandleFillColorArgb,
            .HandleBorderColorArgb = HandleBorderColorArgb,
            .HandleBorderWidthPx = HandleBorderWidthPx
        }
    End Function
End Class

Public NotInheritable Class OMRSelectionAppearanceStore
    Private Shared _current As OMRSelectionAppearanceSettings
    Private Shared ReadOnly SyncRoot As New Object()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the cached instance itself, not a copy. The file is read only when the cache is
    ''' empty, and the check runs under the lock so two first readers do not both load it.
    ''' </summary>
    Public Shared ReadOnly Property Current As OMRSelectionAppearanceSettings
        Get
            SyncLock SyncRoot
                If _current Is Nothing Then
                    _current = LoadSettings()
                End If
                Return _current
            End SyncLock
        End Get
    End Property

    Public Shared Sub Save(settings As OMRSelectionAppearanceSettings)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        SyncLock SyncRoot
            ' Clamping happens before caching and writing, so a border width of 12 is both cached
            ' and saved as 8.
            _current = Normalize(settings.Clone())
            Dim settingsPath = BuildSettingsFilePath()
            Dim settingsDirectory = Path.GetDirectoryName(settingsPath)
            If Not String.IsNullOrWhiteSpace(settingsDirectory) Then Directory.CreateDirectory(settingsDirectory)

            Dim options = New JsonSerializerOptions With {.WriteIndented = True}
            Dim json = JsonSerializer.Serialize(_current, options)
            ' The cache is replaced before the write. If the write throws, Current still returns
            ' the new values for the rest of the session.
            File.WriteAllText(settingsPath, json)
        End SyncLock
    End Sub

    Public Shared Function ResetToDefaults() As OMRSelectionAppearanceSettings
        ' Writes the defaults to disk, then hands back a copy so callers can edit it without
        ' touching the cache.
        Save(New OMRSelectionAppearanceSettings())
        Return Current.Clone()
    End Function

    Private Shared Function LoadSettings() As OMRSelectionAppearanceSettings
        Try
            Dim settingsPath = BuildSettingsFilePath()
            ' If the file does not exist, or the JSON is literally null, the method returns
            ' defaults. Properties missing from the JSON keep their initializer values.
            If File.Exists(settingsPath) Then
                Dim loaded = JsonSerializer.Deserialize(Of OMRSelectionAppearanceSettings)(File.ReadAllText(settingsPath))
                If loaded IsNot Nothing Then Return Normalize(loaded)
            End If
        Catch
        End Try
        Return New OMRSelectionAppearanceSettings()
    End Function

    ''' <summary>
    ''' Clamps only the numeric sizes, opacity and speed. For example, AnimationSpeed 0 becomes 1
    ''' and HandleSizePx 30 becomes 24. Colours, style and flags pass through unchecked.
    ''' </summary>
    Private Shared Function Normalize(settings As OMRSelectionAppearanceSettings) As OMRSelectionAppearanceSettings
        If settings Is Nothing Then settings = New OMRSelectionAppearanceSettings()

        settings.BorderWidthPx = Math.Max(0.5D, Math.Min(8D, settings.BorderWidthPx))
        settings.BorderOpacityPercent = Math.Max(10, Math.Min(100, settings.BorderOpacityPercent))
        settings.AnimationSpeed = Math.Max(1, Math.Min(10, settings.AnimationSpeed))
        settings.HandleSizePx = Math.Max(4D, Math.Min(24D, settings.HandleSizePx))
        settings.HandleBorderWidthPx = Math.Max(0.5D, Math.Min(6D, settings.HandleBorderWidthPx))
        Return settings
    End Function

    Private Shared Function BuildSettingsFilePath() As String
        Return OMRUserStorage.IniPath("selection_appearance.json")
    End Function
End Class

Public NotInheritable Class OMRStudentNameQrPrintRules
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True at the first QR code that takes its data from StudentName, is visible, and has
    ''' positive opacity, width and height. A null layout or a null code list gives False, and null
    ''' entries are skipped.
    ''' </summary>
    Public Shared Function HasRequiredStudentNameQr(layout As OMRTemplateLayoutDefinition) As Boolean
        If layout Is Nothing OrElse layout.MachineCodes Is Nothing Then Return False
        For Each code In layout.MachineCodes
            If code Is Nothing Then Continue For
            If code.CodeType = OMRMachineCodeType.QRCode AndAlso
               code.DataSource = OMRMachineCodeDataSource.StudentName AndAlso
               code.IsVisible AndAlso
               code.Opacity > 0 AndAlso
               code.WidthMm > 0 AndAlso
               code.HeightMm > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Sub RequireStudentNameQr(layout As OMRTemplateLayoutDefinition,
                                           Optional sourceDescription As String = "Answer sheet")
        ' sourceDescription becomes the subject of the exception message, for example "Answer
        ' sheet has no visible QR code…".
        If Not HasRequiredStudentNameQr(layout) Then
            Throw New IO.InvalidDataException($"{sourceDescription} has no visible QR code whose DataSource is StudentName. Add a QR code to the answer sheet or set DataSource = StudentName, then save the model before printing.")
        End If
    End Sub
End Class
