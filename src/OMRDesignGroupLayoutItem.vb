' Plain data records for restoring saved folder layouts. A folder record holds its identity,
' flags, an optional parent folder id, millimetre geometry for the empty-object case, a colour,
' and visibility and lock flags, plus lists of per-child saved states. A separate record ties one
' object id to one group id with its empty-containment settings.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Drawing

''' <summary>
''' Pairs an object id with one saved boolean, so a folder can put back each child's earlier visible
''' or locked value.
''' </summary>
Public Class OMRFolderChildStateRecord
    Public Property ObjectId As String = String.Empty
    Public Property State As Boolean
End Class

''' <summary>
''' Stores the persisted layout information required to recreate a schema
''' folder from a saved preset or load flow.
''' </summary>
Public Class OMRDesignGroupLayoutItem
    ''' <summary>
    ''' Each new instance gets a fresh GUID written as 32 hex digits without hyphens; loaded data
    ''' may overwrite it.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Folder"
    Public Property SemanticKey As String = String.Empty
    Public Property ObjectTypeKey As String = String.Empty
    Public Property IsDefaultFolder As Boolean = False
    Public Property IsGeneralFolder As Boolean = False
    Public Property IsEmptyObject As Boolean = False
    Public Property ParentFolderId As String = String.Empty
    Public Property EmptyLeftMm As Double = 0.0R
    Public Property EmptyTopMm As Double = 0.0R
    Public Property EmptyWidthMm As Double = 12.0R
    Public Property EmptyHeightMm As Double = 12.0R
    Public Property SortOrder As Integer
    ''' <summary>
    ''' Kept as a packed ARGB integer; the three-argument FromArgb sets alpha to 255, so the default
    ''' is opaque RGB 255, 214, 102.
    ''' </summary>
    Public Property ColorArgb As Integer = Color.FromArgb(255, 214, 102).ToArgb()
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property VisibilityRestoreStates As New List(Of OMRFolderChildStateRecord)()
    Public Property LockRestoreStates As New List(Of OMRFolderChildStateRecord)()
End Class

''' <summary>
''' Persists one child assignment for custom folder containment.
''' </summary>
Public Class OMRObjectGroupAssignment
    Public Property ObjectId As String = String.Empty
    Public Property GroupId As String = String.Empty
    Public Property EmptyContainmentArmed As Boolean = False
    Public Property EmptyDockMode As OMREmptyChildDockMode = OMREmptyChildDockMode.None
End Class
