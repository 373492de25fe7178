Imports System.Reflection

''' <summary>
''' The start: the shipped seed becomes the working database in the user profile.
''' </summary>
Public Class StartupDatabaseTests

    Private Shared Sub ForgetInitialization()
        GetType(OMRDatabaseManager).GetField("IsInitialized", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, False)
    End Sub

    <Fact>
    Public Sub EnsureDatabaseReadyTurnsTheShippedSeedIntoAWorkingDatabase()
        ForgetInitialization()
        OMRDatabaseManager.EnsureDatabaseReady()
        Using connection = OMRDatabaseManager.OpenConnection(), command = connection.CreateCommand()
            command.CommandText = "SELECT Database_Type FROM DatabaseSchema WHERE Schema_ID = 1"
            Assert.Equal("Working", CStr(command.ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Public Sub EnsureDatabaseReadyRefusesAMissingSeed()
        Dim seed = OMRDatabaseManager.FactoryDatabasePath
        Dim aside = seed & ".aside"
        ForgetInitialization()
        File.Move(seed, aside)
        Try
            Assert.Throws(Of FileNotFoundException)(Sub() OMRDatabaseManager.EnsureDatabaseReady())
        Finally
            File.Move(aside, seed)
            ForgetInitialization()
        End Try
    End Sub

End Class
