Partial Class FrmTutorialKeystrokes
	Inherits System.Windows.Forms.Form

	''' <summary>Disposes of the form and its resources.</summary>
	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			RemoveHandler tutorialDisplayTimer.Tick, AddressOf OnTutorialDisplayTimerTick
			tutorialDisplayTimer.Stop()
			tutorialDisplayTimer.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

End Class
