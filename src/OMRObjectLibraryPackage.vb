' Data holders for an object library package: package metadata plus a list of items, each keeping
' one object's kind, source identity, z-order and JSON text.
Imports System
Imports System.Collections.Generic

Public Class OMRObjectLibraryPackage
    Public Property LibraryFormatVersion As Integer = 1
    ''' <summary>
    ''' Each new package gets a fresh identifier formatted as 32 hex digits without hyphens.
    ''' </summary>
    Public Property LibraryItemId As String = Guid.NewGuid().ToString("N")
    Public Property DisplayName As String = String.Empty
    Public Property Category As String = String.Empty
    Public Property CreatedUtc As Date = Date.UtcNow
    Public Property SourceLayoutSchemaVersion As Integer = 17
    Public Property SourcePageWidthMm As Double = 210.0
    Public Property SourcePageHeightMm As Double = 297.0
    Public Property OriginXmm As Double = 0.0
    Public Property OriginYmm As Double = 0.0
    ''' <summary>
    ''' Kept separately from Items; nothing here keeps it equal to Items.Count.
    ''' </summary>
    Public Property ObjectCount As Integer = 0
    Public Property ThumbnailPngBase64 As String = String.Empty
    Public Property Items As List(Of OMRObjectLibraryItem) = New List(Of OMRObjectLibraryItem)()
End Class

Public Class OMRObjectLibraryItem
    Public Property ObjectKind As String = String.Empty
    Public Property SourceId As String = String.Empty
    Public Property SourceName As String = String.Empty
    Public Property SourceZIndex As Integer = 0
    Public Property ObjectJson As String = String.Empty
End Class
