' Stands in for SQL Server Compact's connection, transaction and engine (System.Data.SqlServerCe), over SQLite.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    ''' <summary>A connection to one database file (a SQLite file named by the SQL CE connection string).</summary>
    Public Class SqlCeConnection
        Inherits DbConnection

        Private mConnectionString As String = ""
        Private mSqlite As SqliteConnection

        ''' <summary>A connection with no connection string yet.</summary>
        Public Sub New()
        End Sub

        ''' <summary>A connection for the given SQL CE connection string.</summary>
        Public Sub New(ByVal connectionString As String)
            mConnectionString = connectionString
        End Sub

        ''' <summary>The SQL CE connection string: Data Source='path'; other keywords are ignored.</summary>
        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(value As String)
                mConnectionString = If(value, "")
            End Set
        End Property

        ''' <summary>The database file path.</summary>
        Public Overrides ReadOnly Property Database As String
            Get
                Return DataSource
            End Get
        End Property

        ''' <summary>The database file path (Data Source, quotes stripped, with this system's separators).</summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return FilePath(mConnectionString)
            End Get
        End Property

        ''' <summary>The engine version.</summary>
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "4.0.0.0"
            End Get
        End Property

        ''' <summary>Open or Closed.</summary>
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(mSqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        ''' <summary>The open SQLite connection (Nothing when closed).</summary>
        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                Return mSqlite
            End Get
        End Property

        ''' <summary>Opens an existing database file; a missing file or one that is no database throws.</summary>
        Public Overrides Sub Open()
            If mSqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already Open (state=Open).")
            Dim aPath As String = DataSource
            If Not File.Exists(aPath) Then
                Throw New SqlCeException("The database file cannot be found. Check the path to the database. [ Data Source = " & aPath & " ]", 25046)
            End If
            CheckFormat(aPath)
            Dim aBuilder As New SqliteConnectionStringBuilder()
            aBuilder.DataSource = aPath
            ' SQL CE writes to disk lazily too: no flush on each commit.
            aBuilder.SyncMode = SynchronizationModes.Off
            Dim aConnection As New SqliteConnection(aBuilder.ConnectionString)
            Try
                aConnection.Open()
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, CInt(ex.ErrorCode))
            End Try
            mSqlite = aConnection
        End Sub

        ''' <summary>Closes the connection; it may be opened again.</summary>
        Public Overrides Sub Close()
            If mSqlite IsNot Nothing Then
                mSqlite.Dispose()
                mSqlite = Nothing
            End If
        End Sub

        ''' <summary>Starts a transaction on the open connection.</summary>
        Public Shadows Function BeginTransaction() As SqlCeTransaction
            Return DirectCast(BeginDbTransaction(IsolationLevel.Unspecified), SqlCeTransaction)
        End Function

        ''' <summary>Not supported by SQL CE.</summary>
        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            If mSqlite Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
            Return New SqlCeTransaction(Me, mSqlite.BeginTransaction())
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand("", Me)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>The file path named by Data Source in a SQL CE connection string.</summary>
        Friend Shared Function FilePath(ByVal connectionString As String) As String
            Dim aBuilder As New DbConnectionStringBuilder()
            aBuilder.ConnectionString = connectionString
            Dim aValue As Object = Nothing
            If Not aBuilder.TryGetValue("Data Source", aValue) Then Return ""
            Return CStr(aValue).Trim().Trim("'"c, """"c).Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>Throws SqlCeInvalidDatabaseFormatException when the file is not a (SQLite) database.</summary>
        Friend Shared Sub CheckFormat(ByVal thePath As String)
            Dim aHeader(15) As Byte
            Dim aCount As Integer
            Using aStream As New FileStream(thePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                aCount = aStream.Read(aHeader, 0, 16)
            End Using
            If aCount > 0 AndAlso Text.Encoding.ASCII.GetString(aHeader, 0, aCount) <> "SQLite format 3" & ChrW(0) Then
                Throw New SqlCeInvalidDatabaseFormatException("The database file is not a database or has an unknown format. [ Db name = " & thePath & " ]")
            End If
        End Sub

    End Class

    ''' <summary>A transaction on a SqlCeConnection.</summary>
    Public Class SqlCeTransaction
        Inherits DbTransaction

        Private mConnection As SqlCeConnection
        Private mSqlite As SqliteTransaction

        Friend Sub New(ByVal theConnection As SqlCeConnection, ByVal theTransaction As SqliteTransaction)
            mConnection = theConnection
            mSqlite = theTransaction
        End Sub

        ''' <summary>Serializable, as SQLite runs it.</summary>
        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return IsolationLevel.Serializable
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
        End Property

        ''' <summary>Commits the work.</summary>
        Public Overrides Sub Commit()
            mSqlite.Commit()
        End Sub

        ''' <summary>Undoes the work.</summary>
        Public Overrides Sub Rollback()
            mSqlite.Rollback()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then mSqlite.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>Creates and upgrades database files.</summary>
    Public Class SqlCeEngine
        Implements IDisposable

        ''' <summary>An engine for no database yet.</summary>
        Public Sub New()
        End Sub

        ''' <summary>An engine for the database named by the connection string.</summary>
        Public Sub New(ByVal connectionString As String)
            LocalConnectionString = connectionString
        End Sub

        ''' <summary>The connection string of the database.</summary>
        Public Property LocalConnectionString As String

        ''' <summary>Creates an empty database file; throws if the file exists.</summary>
        Public Sub CreateDatabase()
            Dim aPath As String = SqlCeConnection.FilePath(LocalConnectionString)
            If File.Exists(aPath) Then
                Throw New SqlCeException("The database file already exists. [ Database name = " & aPath & " ]", 25114)
            End If
            File.Create(aPath).Dispose()
        End Sub

        ''' <summary>Upgrades the file to the current format: a current file is left as it is.</summary>
        Public Sub Upgrade()
            Using aConnection As New SqlCeConnection(LocalConnectionString)
                aConnection.Open()
            End Using
        End Sub

        ''' <summary>As Upgrade(); the destination is the same file.</summary>
        Public Sub Upgrade(ByVal destConnectionString As String)
            Upgrade()
        End Sub

        ''' <summary>Nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
