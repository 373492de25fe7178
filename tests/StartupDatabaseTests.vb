''' <summary>
''' The start: the shipped seed becomes the working database in the user profile.
''' </summary>
Public Class StartupDatabaseTests

    <Fact>
    Public Sub EnsureDatabaseReadyTurnsTheShippedSeedIntoAWorkingDatabase()
        ' Clearing IsInitialized makes EnsureDatabaseReady set the working database up again
        ' instead of returning early.
        ForgetDatabaseInitialization()
        OMRDatabaseManager.EnsureDatabaseReady()
        Using connection = OMRDatabaseManager.OpenConnection(), command = connection.CreateCommand()
            command.CommandText = "SELECT Database_Type FROM DatabaseSchema WHERE Schema_ID = 1"
            ' Schema row 1 reads Working once the seed has been turned into the profile database.
            Assert.Equal("Working", CStr(command.ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Public Sub EnsureDatabaseReadyRefusesAMissingSeed()
        Dim seed = OMRDatabaseManager.FactoryDatabasePath
        Dim aside = seed & ".aside"
        ForgetDatabaseInitialization()
        ' With the seed moved aside, the Finally block restores it and clears the flag, so later
        ' tests start again from the seed.
        File.Move(seed, aside)
        Try
            Assert.Throws(Of FileNotFoundException)(Sub() OMRDatabaseManager.EnsureDatabaseReady())
        Finally
            File.Move(aside, seed)
            ForgetDatabaseInitialization()
        End Try
    End Sub

End Class
