Partial Class FormLayersNewFolderDialog
  Inherits Form

  Private ReadOnly PictureObjectType As New PictureBox
  Private ReadOnly LabelObjectType As New Label
  Private ReadOnly ComboObjectType As New ComboBox
  Private ReadOnly LabelFolderName As New Label
  Private ReadOnly TextFolderName As New TextBox
  Private ReadOnly ButtonCreate As New Button
  Private ReadOnly ButtonCancelDialog As New Button

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      Me.PictureObjectType.Image = Nothing

      For Each typeOption As OMRLayersFolderTypeOption In _options
        If typeOption.IconImage IsNot Nothing Then
          typeOption.IconImage.Dispose()
        End If
      Next

      _options.Clear()
    End If

    MyBase.Dispose(disposing)
  End Sub
End Class
