Imports System.ComponentModel

''' <summary>
''' Reports which tool a toolbox click concerned and whether that tool is now active.
''' </summary>
Public Class OMRToolboxToolSelectedEventArgs
    Inherits EventArgs

    ' Contains the currently selected tool type.
    Private _SelectedTool As OMRToolboxToolType

    ' Determines whether the selected tool is currently active.
    Private _IsActive As Boolean

    ' Gets the selected tool type.
    Public ReadOnly Property SelectedTool() As OMRToolboxToolType
        Get
            Return Me._SelectedTool
        End Get
    End Property

    ''' <summary>
    ''' False only when the click deselected the already active tool. The constructor defaults it to
    ''' True.
    ''' </summary>
    Public ReadOnly Property IsActive() As Boolean
        Get
            Return Me._IsActive
        End Get
    End Property

    ' Initializes an instance of the class
    Public Sub New(ByVal selectedToolValue As OMRToolboxToolType, Optional ByVal isActiveValue As Boolean = True)
        ' Initialization.
        Me._SelectedTool = selectedToolValue
        Me._IsActive = isActiveValue

        ' Finished.
        Return
    End Sub
End Class
