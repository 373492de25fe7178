' Configures the application framework and shows a splash while the database is prepared at
' startup. If preparation fails, the splash is closed, the error is reported with the working
' database path, and startup is cancelled so the main form is never created.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Class MyApplication

        Public Sub New()
            MyBase.New(AuthenticationMode.Windows)
            Me.IsSingleInstance = True
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = FormOMRDesigner
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
            OMRStartupSplashCoordinator.Start()

            Try
                ' Stages 1 and 2 bracket the database preparation, so the splash reaches stage 2
                ' only after it succeeds.
                OMRStartupSplashCoordinator.SetStage(1)
                OMRDatabaseManager.EnsureDatabaseReady()
                OMRStartupSplashCoordinator.SetStage(2)
            Catch ex As Exception
                ' The splash is closed before the message box so it cannot stay over the error.
                OMRStartupSplashCoordinator.CloseSplash()
                MessageBox.Show(
                    OMRMessageBoxText.F("M001", "The program could not start because of a database problem.\n\n{0}\n\nWorking database path:\n{1}", ex.Message, OMRDatabaseManager.WorkingDatabasePath),
                    OMRMessageBoxText.T("M002", "Database Error"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
                ' Cancelling the Startup event ends the application.
                e.Cancel = True
            End Try

        End Sub

        Protected Overrides Function OnInitialize(commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
            ' Zero adds no minimum display wait for a splash screen.
            MyBase.MinimumSplashScreenDisplayTime = 0
            Return MyBase.OnInitialize(commandLineArgs)
        End Function

    End Class
End Namespace
