Imports Microsoft.Data.Sqlite

''' <summary>
''' Manages preparation and opening of the writable OMR database stored in the user profile.
''' </summary>
Public NotInheritable Class OMRDatabaseManager
  Private Shared ReadOnly InitializationLock As New Object()
  ''' <summary>
  ''' Set only after every preparation step succeeds, so a failed attempt is retried on the next
  ''' call.
  ''' </summary>
  Private Shared IsInitialized As Boolean

  Private Const ExpectedSchemaVersion As Integer = 1
  Private Const ExpectedWorkingDatabaseType As String = "Working"
  Private Const ExpectedFactoryDatabaseType As String = "Factory"
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Gets the writable database folder in the user profile.
  ''' </summary>
  Public Shared ReadOnly Property DatabaseFolderPath As String
    Get
      Return IO.Path.Combine(OMRUserStorage.Root, "database")
    End Get
  End Property

  ''' <summary>
  ''' Gets the writable working database path in the user profile.
  ''' </summary>
  Public Shared ReadOnly Property WorkingDatabasePath As String
    Get
      Return IO.Path.Combine(DatabaseFolderPath, "OMRSheetDesigner.db")
    End Get
  End Property

  ''' <summary>
  ''' Gets the read-only factory template database path inside the application directory.
  ''' </summary>
  Public Shared ReadOnly Property FactoryDatabasePath As String
    Get
      Return IO.Path.Combine(AppContext.BaseDirectory, "database", "OMRSheetDesigner.Template.db")
    End Get
  End Property

  ''' <summary>
  ''' Creates bootstrap databases on first launch and validates core identities.
  ''' </summary>
  Public Shared Sub EnsureDatabaseReady()
    ' Checked once outside the lock to skip locking after success, and again inside because
    ' another thread may have finished meanwhile.
    If IsInitialized Then
      Return
    End If

    SyncLock InitializationLock
      If IsInitialized Then
        Return
      End If

      IO.Directory.CreateDirectory(DatabaseFolderPath)

      If Not IO.File.Exists(FactoryDatabasePath) Then
        Throw New IO.FileNotFoundException("The factory database template was not found.", FactoryDatabasePath)
      End If

      ' The template is opened read-only and must be a Factory database with the expected schema
      ' version.
      ValidateDatabaseIdentity(FactoryDatabasePath, ExpectedFactoryDatabaseType)
      OMRUserStorage.EnsureDatabase("OMRSheetDesigner.db", FactoryDatabasePath)
      ' A file that still carries the Factory type is relabelled as Working. This connection does
      ' not create files, so opening a missing file throws.
      If IsFactoryIdentity(WorkingDatabasePath) Then
        MarkDatabaseAsWorking()
      End If
      ' Runs last, so a missing file or a wrong type or version here stops initialization.
      ValidateDatabaseIdentity(WorkingDatabasePath, ExpectedWorkingDatabaseType)

      IsInitialized = True
    End SyncLock
  End Sub

  ''' <summary>
  ''' Opens a configured connection to the working OMR database in the user profile.
  ''' </summary>
  ''' <returns>Opened SQLite connection.</returns>
  Public Shared Function OpenConnection() As SqliteConnection
    EnsureDatabaseReady()

    Dim Connection As SqliteConnection = CreateConnection(WorkingDatabasePath)

    Try
      Connection.Open()
      ' SQLite keeps foreign-key enforcement per connection, so it must be enabled after every
      ' open.
      EnableForeignKeys(Connection)
      Return Connection
    Catch
      Connection.Dispose()
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Determines whether the writable database still has the factory identity.
  ''' </summary>
  Private Shared Function IsFactoryIdentity(ByVal databasePath As String) As Boolean
    Using Connection As SqliteConnection = CreateConnection(databasePath)
      Connection.Open()

      Using Command As SqliteCommand = Connection.CreateCommand()
        Command.CommandText = "SELECT Database_Type FROM DatabaseSchema WHERE Schema_ID = 1 LIMIT 1;"
        ' A missing row or a NULL converts to an empty string, which counts as not Factory.
        Return String.Equals(Convert.ToString(Command.ExecuteScalar()), ExpectedFactoryDatabaseType, StringComparison.OrdinalIgnoreCase)
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Converts a copied factory database into a writable working database.
  ''' </summary>
  Private Shared Sub MarkDatabaseAsWorking()
    Using Connection As SqliteConnection = CreateConnection(WorkingDatabasePath)
      Connection.Open()

      Using Command As SqliteCommand = Connection.CreateCommand()
        Command.CommandText = "UPDATE DatabaseSchema SET Database_Type = 'Working', Updated_At = CURRENT_TIMESTAMP WHERE Schema_ID = 1;"
        ' Exactly one row must change; 0 means the Schema_ID 1 row is missing.
        If Command.ExecuteNonQuery() <> 1 Then
          Throw New InvalidOperationException("Could not initialize the working database.")
        End If
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Copies the factory database to the writable folder and marks the copy as working.
  ''' </summary>
  Private Shared Sub CreateWorkingDatabaseFromFactory()
    ' With overwrite False an existing working file raises an error before the Try, so an existing
    ' database is never deleted below.
    IO.File.Copy(FactoryDatabasePath, WorkingDatabasePath, overwrite:=False)

    Try
      Using Connection As SqliteConnection = CreateConnection(WorkingDatabasePath)
        Connection.Open()
        EnableForeignKeys(Connection)

        Using Command As SqliteCommand = Connection.CreateCommand()
          Command.CommandText =
            "UPDATE DatabaseSchema " &
            "SET Database_Type = 'Working', " &
            "    Updated_At = CURRENT_TIMESTAMP " &
            "WHERE Schema_ID = 1;"

          If Command.ExecuteNonQuery() <> 1 Then
            Throw New InvalidOperationException("The copied working database could not be initialized.")
          End If
        End Using
      End Using
    Catch
      ' Removes a partial copy, ignoring any failure to delete, so the original exception is the
      ' one rethrown.
      Try
        If IO.File.Exists(WorkingDatabasePath) Then
          IO.File.Delete(WorkingDatabasePath)
        End If
      Catch
      End Try
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Validates the identity values stored in the DatabaseSchema table.
  ''' </summary>
  ''' <param name="databasePath">Path to the database file.</param>
  ''' <param name="expectedDatabaseType">Expected database type value.</param>
  Private Shared Sub ValidateDatabaseIdentity(ByVal databasePath As String, ByVal expectedDatabaseType As String)
    If Not IO.File.Exists(databasePath) Then
      Throw New IO.FileNotFoundException("The required SQLite database was not found.", databasePath)
    End If

    ' The factory template uses a read-only, unpooled connection, so the pool keeps no handle on
    ' the template file.
    Using Connection As SqliteConnection = If(String.Equals(expectedDatabaseType, ExpectedFactoryDatabaseType, StringComparison.OrdinalIgnoreCase), CreateReadOnlyConnection(databasePath), CreateConnection(databasePath))
      Connection.Open()
      EnableForeignKeys(Connection)

      Using Command As SqliteCommand = Connection.CreateCommand()
        Command.CommandText = "SELECT Schema_Version, Database_Type FROM DatabaseSchema WHERE Schema_ID = 1 LIMIT 1;"

        Using Reader As SqliteDataReader = Command.ExecuteReader()
          If Not Reader.Read() Then
            Throw New InvalidOperationException("The DatabaseSchema record was not found.")
          End If

          ' Both reads throw if the stored value is NULL.
          Dim SchemaVersion As Integer = Reader.GetInt32(0)
          Dim DatabaseType As String = Reader.GetString(1)

          If SchemaVersion <> ExpectedSchemaVersion Then
            Throw New InvalidOperationException(
              "Unsupported database schema version. " &
              String.Format("Expected {0}, ", ExpectedSchemaVersion) &
              String.Format("but found {0}.", SchemaVersion))
          End If

          If Not String.Equals(DatabaseType, expectedDatabaseType, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(
              "Invalid database type. " &
              String.Format("Expected '{0}', ", expectedDatabaseType) &
              String.Format("but found '{0}'.", DatabaseType))
          End If
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Creates a configured read-write SQLite connection with a shared cache.
  ''' </summary>
  ''' <param name="databasePath">Path to the database file.</param>
  Private Shared Function CreateConnection(ByVal databasePath As String) As SqliteConnection
    ' ReadWrite mode opens only existing files and does not create a missing one.
    Dim Builder As New SqliteConnectionStringBuilder With {
      .DataSource = databasePath,
      .Mode = SqliteOpenMode.ReadWrite,
      .Cache = SqliteCacheMode.Shared
    }

    Return New SqliteConnection(Builder.ConnectionString)
  End Function

  Private Shared Function CreateReadOnlyConnection(ByVal databasePath As String) As SqliteConnection
    Dim Builder As New SqliteConnectionStringBuilder With {
      .DataSource = databasePath,
      .Mode = SqliteOpenMode.ReadOnly,
      .Cache = SqliteCacheMode.Private,
      .Pooling = False
    }

    Return New SqliteConnection(Builder.ToString())
  End Function

  ''' <summary>
  ''' Enables SQLite foreign key enforcement for the supplied connection.
  ''' </summary>
  ''' <param name="connection">Opened SQLite connection.</param>
  Private Shared Sub EnableForeignKeys(ByVal connection As SqliteConnection)
    Using Command As SqliteCommand = connection.CreateCommand()
      Command.CommandText = "PRAGMA foreign_keys = ON;"
      Command.ExecuteNonQuery()
    End Using
  End Sub

End Class
