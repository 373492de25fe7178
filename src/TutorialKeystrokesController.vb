''' <summary>Drives the keystroke overlay (FrmTutorialKeystrokes) for the main window.</summary>
Public NotInheritable Class TutorialKeystrokesController
End Class
