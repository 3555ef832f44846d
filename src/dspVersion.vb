' Brings the application's SQL Server Compact database up to the schema version this code expects.
' CheckDBUpdates is the entry point. It imports a database from an earlier installation when none
' exists and converts an old file format. It then reads the Version row into the mMainVersion,
' mMinorVersion and mRevision fields, deletes dated-out prices and runs the version checks oldest
' first. The shown update steps set mVersionUpdated when they apply, and only then are the Version
' and VersionHistory tables rewritten with the mCurrent values. ApplyingDBUpdate is raised before
' each step and once with two empty strings at the end.
Imports System.Data.SqlServerCe
Imports System.IO
Imports pmDataSetProviders.Data
Imports pmError
Imports pmMessageBoxes


Imports System.Windows.Forms
Imports pmInterface
Imports Microsoft.Deployment.WindowsInstaller
Imports pmInterface.Interfaces
Imports pmStruct.DBStruct


Partial Public Class dspVersion
    Private mPriceRetriever As String = "RalroRen.PriceManager"
    ''' <summary>
    ''' File name of the main database inside DatabaseFileDir; the same name is the key passed to
    ''' DatabasePool.Instance.
    ''' </summary>
    Public Const DATABASENAME As String = "pmDB.sdf"
    ''' <summary>
    ''' Results template database, read only by CheckResultsDBUpdates.
    ''' </summary>
    Public Const TEMPLATENAME As String = "pmResultDBTemplate.sdf"

    Private WithEvents pMgr As IpmPriceManager = Nothing
    Private mInstallDataPath As String = ""
    Private mComponentsPath As String = ""

    ''' <summary>
    ''' Raised with an area and a version label, such as "Database" and "Version 1.0.105", before a
    ''' step runs, and with two empty strings when CheckDBUpdates finishes.
    ''' </summary>
    Public Event ApplyingDBUpdate As ApplyingDBUpdateEventHandler


    ''' <summary>
    ''' Version read from the database. If the Version table has no row the reader callback never
    ''' runs, so these keep 1.0.0 and every 1.0.x step is applied.
    ''' </summary>
    Private mMainVersion As Integer = 1
    Private mMinorVersion As Integer = 0
    Private mRevision As Integer = 0
    Private mRevDescr As String = ""

    ''' <summary>
    ''' Target version written by UpdateMainVersionHistory. mCurrentRevDescr is placed between
    ''' single quotes in SQL text, so it must contain no single quote.
    ''' </summary>
    Private mCurrentMainVersion As Integer = 2
    Private mCurrentMinorVersion As Integer = 0
    Private mCurrentRevision As Integer = 214
    Private mCurrentRevDescr As String = "Add LastProcessed field to Portfolio Table"
    ''' <summary>
    ''' Set by an update step once it has applied; decides whether the version tables are rewritten.
    ''' </summary>
    Private mVersionUpdated As Boolean = False

    Private bFramework20Installed As Boolean = False
    Private bFramework30Installed As Boolean = False
    Private bFramework35Installed As Boolean = False
    Private bFramework35SP1Installed As Boolean = False


    ''' <summary>
    ''' Caches the mapper's folders once; mInstallDataPath is used to find the current database
    ''' file.
    ''' </summary>
    Public Sub New()
        mInstallDataPath = dspDirectoryMapper.Instance.DatabaseFileDir
        mComponentsPath = dspDirectoryMapper.Instance.ComponentDir
    End Sub
    ''' <summary>
    ''' Asks Windows Installer for an installed component by its component code and treats its key
    ''' path as the old database file. That file is copied into DatabaseFileDir and the Results
    ''' folder beside it into DatabaseResultsDir. Returns False after showing an error box when the
    ''' copy fails, the file is missing or the component is not registered.
    ''' </summary>
    Private Function UpgradeFromStandaloneMaestro() As Boolean
        Dim ProductGUId As String = Nothing
        Dim comp As New ComponentInstallation("{FFDE4FD9-F236-5255-A2C2-85482EC2B69B}", ProductGUId)
        If Not IsNothing(comp) Then
            Dim PMLocation As String = comp.Path
            Dim PMDir As String = System.IO.Path.GetDirectoryName(PMLocation)
            If IO.File.Exists(PMLocation) Then
                '-- this means we have old installation
                Dim NewLocation As String = System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)
                Dim BaseDBFile As System.IO.FileInfo = New System.IO.FileInfo(NewLocation)
                ' Only IOException is handled here. Other failures, such as denied access, reach
                ' CheckDatabaseMigration, which logs them.
                Try
                    ' File.Copy does not overwrite, so this relies on CheckDatabaseMigration
                    ' having found no database at the target.
                    System.IO.File.Copy(PMLocation, NewLocation)
                    Dim oldResultPath As String = System.IO.Path.Combine(PMDir, "Results\")
                    pmError.PexErrorLog.Write("Copying old results from " & oldResultPath & " into " & dspDirectoryMapper.Instance.DatabaseResultsDir)

                    If Not IO.Directory.Exists(dspDirectoryMapper.Instance.DatabaseResultsDir) Then IO.Directory.CreateDirectory(dspDirectoryMapper.Instance.DatabaseResultsDir)
                    Dim PMComputer As New Microsoft.VisualBasic.Devices.Computer
                    ' CopyDirectory without overwrite raises IOException on a name clash. The
                    ' database copied above stays in place when that happens.
                    PMComputer.FileSystem.CopyDirectory(oldResultPath, dspDirectoryMapper.Instance.DatabaseResultsDir)
                Catch ex As System.IO.IOException
                    pmError.PexErrorLog.Write("Database import has failed because of the following error: " & ex.Message)
                    DialogMgr.Instance.ErrorBox(Global.pmResources.Properties.Resources.ERROR_IMPORT_FAILED_TITLE, Global.pmResources.Properties.Resources.ERROR_IMPORT_FAILED_MESSAGE & ex.Message)
                    Return False
                End Try
            Else
                DialogMgr.Instance.ErrorBox(Global.pmResources.Properties.Resources.ERROR_IMPORT_FAILED_TITLE, Global.pmResources.Properties.Resources.ERROR_IMPORT_FAILED_BAD_SETUP)
                Return False
            End If
        Else
            DialogMgr.Instance.ErrorBox(Global.pmResources.Properties.Resources.ERROR_IMPORT_FAILED_TITLE, Global.pmResources.Properties.Resources.ERROR_IMPORT_REGISTRATION_ERROR)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Searches the 32-bit Program Files tree for every folder named DataFiles and treats its
    ''' parent as an installation. The parent counts when it holds the database file, other than the
    ''' current one, or a pexDB.sdf file. Folders that cannot be read make GetDirectories throw, and
    ''' the exception reaches the caller.
    ''' </summary>
    Private Function GetPreviousPMInstalls() As List(Of String)
        Dim Folder As String = ProgramFilesx86()
        Dim dir As New DirectoryInfo(Folder)
        Dim dataFolders() As DirectoryInfo = dir.GetDirectories("DataFiles", SearchOption.AllDirectories)
        Dim Installations As New List(Of String)
        ' Upper-cased so the comparison below ignores letter case in paths.
        Dim CurrentInstallationMDB As String = Path.Combine(mInstallDataPath, DATABASENAME).ToUpper
        For Each df As DirectoryInfo In dataFolders
            ' The ".." is resolved by FileInfo, so DirectoryName is the parent of DataFiles.
            Dim mdbLoc As String = Path.Combine(df.FullName, "..\" & DATABASENAME)
            Dim mdbFile As New FileInfo(mdbLoc)
            Dim pexDB As String = Path.Combine(df.FullName, "..\pexDB.sdf")
            Dim pexFile As New FileInfo(pexDB)
            Dim CompanyName As String = ""
            If mdbFile.Exists Then
                If mdbFile.FullName.ToUpper <> CurrentInstallationMDB Then
                    ' Drops the last five characters of that folder path; for example
                    ' "C:\Apps\Firm\Tools" becomes "C:\Apps\Firm\".
                    CompanyName = mdbFile.DirectoryName.Substring(0, mdbFile.DirectoryName.Length - 5)
                    Installations.Add(CompanyName)
                End If
            ElseIf pexFile.Exists Then
                CompanyName = pexFile.DirectoryName.Substring(0, pexFile.DirectoryName.Length - 5)
                Installations.Add(CompanyName)
            End If
        Next
        Return Installations
    End Function

    ''' <summary>
    ''' A 64-bit process (pointer size 8) or a 32-bit process on 64-bit Windows
    ''' (PROCESSOR_ARCHITEW6432 set) gets the x86 folder. A 32-bit process on 32-bit Windows gets
    ''' ProgramFiles, which is the only one there.
    ''' </summary>
    Private Function ProgramFilesx86() As String
        If 8 = IntPtr.Size Or (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))) Then
            Return Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        End If

        Return Environment.GetEnvironmentVariable("ProgramFiles")
    End Function

    ''' <summary>
    ''' When the data folder has no database yet, imports the one of an earlier stand-alone
    ''' installation. Without Windows Installer nothing is imported, and the missing database
    ''' is then reported when its version is read.
    ''' </summary>
    Private Sub CheckDatabaseMigration()
        If File.Exists(Path.Combine(mInstallDataPath, DATABASENAME)) Then Exit Sub
        Try
            UpgradeFromStandaloneMaestro()
        Catch ex As Exception
            PexErrorLog.Write("No earlier installation to import the database from: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the earlier installations found beside this one; the database in use stays the one
    ''' whose version was just read. A failed search is logged and changes nothing.
    ''' </summary>
    Private Sub CheckForReinstallation()
        Try
            For Each installation As String In GetPreviousPMInstalls()
                PexErrorLog.Write("Earlier installation found: " & installation)
            Next
        Catch ex As Exception
            PexErrorLog.Write("No earlier installation found: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Migration must come first, because GetVersionNumber rethrows when the database cannot be
    ''' opened.
    ''' </summary>
    Public Sub CheckDBUpdates()
        CheckDatabaseMigration()

        GetVersionNumber(DATABASENAME)
        CheckForReinstallation()
        ' Runs on every call, whatever version the database has.
        MakeStandardChecks()
        '-- Perform the updates sequentially
        CheckMainUpdate1point0()
        CheckMainUpdate15point0()
        CheckMainUpdate16point1()
        CheckMainUpdate16point2()
        CheckMainUpdate17point1()
        CheckMainUpdate20point0()

        ' A database that needed no step keeps its Version and VersionHistory rows untouched.
        If mVersionUpdated Then
            UpdateMainVersionHistory(DATABASENAME)
        End If
        RaiseEvent ApplyingDBUpdate("", "")
    End Sub

    ''' <summary>
    ''' Resets the version fields to 1.0.0 before reading the template, so values from the main
    ''' database are not carried over. Any error while reading is discarded.
    ''' </summary>
    Public Sub CheckResultsDBUpdates()
        mVersionUpdated = False
        mMainVersion = 1
        mMinorVersion = 0
        mRevision = 0
        Try
            GetVersionNumber(TEMPLATENAME)
        Catch ex As Exception

        End Try
        If mVersionUpdated Then
            UpdateMainVersionHistory(TEMPLATENAME)
        End If

    End Sub

    ''' <summary>
    ''' First opens and closes a connection to test the file. SqlCeInvalidDatabaseFormatException
    ''' means the file was made by an older engine, and SqlCeEngine.Upgrade converts it in place.
    ''' The first Version row is then read through the pool. Errors are logged and rethrown, so the
    ''' caller stops.
    ''' </summary>
    Sub GetVersionNumber(ByVal fname As String)
        Dim Conn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, fname)))
        Try
            Try
                Conn.Open()
                Conn.Close()
            Catch sqlClientGrover As SqlCeInvalidDatabaseFormatException

                Dim sqlmessage As String = sqlClientGrover.Message
                Dim esql As New SqlCeEngine(Conn.ConnectionString)
                esql.Upgrade(Conn.ConnectionString)
                Conn.Close()
            Catch ex As System.Exception
                PexErrorLog.Write("Unable to open connection to Portfolio Maestro database : " & ex.Message)
                Throw ex
            End Try


            ' The callback returns False after the first row, while readers that want every row,
            ' like GetExecutionIDs, return True.
            DatabasePool.Instance(fname).ExecuteReader("Select top (1) * from Version",
                                                                      Function(reader As System.Data.IDataReader) As Boolean
                                                                          mMainVersion = GetDBInteger(reader, "MajorVersionNumber")
                                                                          mMinorVersion = GetDBInteger(reader, "MinorVersionNumber")
                                                                          mRevision = GetDBInteger(reader, "ReleaseNumber")
                                                                          mRevDescr = GetDBString(reader, "Descr")
                                                                          Return False
                                                                      End Function)
        Catch ex As Exception
            PexErrorLog.Write("Error getting Database Version for " & fname & " : " & ex.Message)
            Throw
        End Try

        ' Logged only when the version was read without error.
        PexErrorLog.Write(String.Format("Database Version: {0}.{1}.{2}, {3}", mMainVersion, mMinorVersion, mRevision, fname))
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the Execution table has no rows, so callers must
    ''' test for Nothing.
    ''' </summary>
    Private Function GetExecutionIDs() As Integer()
        Dim sSQL As String = "Select ID from Execution"

        Dim Ids As New List(Of Integer)
        Dim cnt As Integer = 0
        Try
            DatabasePool.Instance(DATABASENAME).ExecuteReader(sSQL,
                          Function(reader As System.Data.IDataReader) As Boolean
                              Ids.Add(GetDBInteger(reader, "ID"))
                              Return True
                          End Function)
        Catch ex As Exception
            PexErrorLog.Write("Error getting Database Version: " & ex.Message)
            Throw
        End Try

        Return If(Ids.Count = 0, Nothing, Ids.ToArray)
    End Function

    ''' <summary>
    ''' Unlike GetExecutionIDs, returns an empty list when no rows exist.
    ''' </summary>
    Private Function GetStrategyInstanceIDs() As List(Of Integer)
        Dim sSQL As String = "Select ID from StrategyInstance"
        Dim Results As New List(Of Integer)
        Dim cnt As Integer = 0
        Try

            DatabasePool.Instance(DATABASENAME).ExecuteReader(sSQL,
                                    Function(reader As System.Data.IDataReader) As Boolean
                                        Results.Add(GetDBInteger(reader, "ID"))
                                        Return True
                                    End Function)
        Catch ex As Exception
            PexErrorLog.Write("Error getting Database Version: " & ex.Message)
            Throw
        End Try


        Return Results
    End Function

    ''' <summary>
    ''' The path is wrapped in single quotes. Max Database Size is in megabytes, so files may grow
    ''' to 2048 MB.
    ''' </summary>
    Private Function ConnectString(ByVal sDBFile As String) As String
        Return "Data Source='" & sDBFile & "'; Max Database Size = 2048"
    End Function


    ''' <summary>
    ''' DBNull and values CInt cannot convert both give 0, so 0 cannot be told apart from a missing
    ''' value. For example "12" gives 12 and "abc" gives 0. A column name the reader lacks fails in
    ''' the DBNull test, outside the Try, and throws.
    ''' </summary>
    Private Function GetDBInteger(ByVal dr As IDataReader, ByVal f As String) As Integer
        GetDBInteger = 0
        If dr(f).GetType Is GetType(System.DBNull) Then Exit Function
        Try
            GetDBInteger = CInt(dr(f))
        Catch ex As Exception
            GetDBInteger = 0
        End Try
    End Function

    ''' <summary>
    ''' Same rules as GetDBInteger, using CDbl: DBNull or an unconvertible value gives 0.
    ''' </summary>
    Private Function GetDBDouble(ByVal dr As IDataReader, ByVal f As String) As Double
        GetDBDouble = 0
        If dr(f).GetType Is GetType(System.DBNull) Then Exit Function
        Try
            GetDBDouble = CDbl(dr(f))
        Catch ex As Exception
            GetDBDouble = 0
        End Try
    End Function

    ''' <summary>
    ''' DBNull and conversion failures give an empty string, never Nothing.
    ''' </summary>
    Private Function GetDBString(ByVal dr As IDataReader, ByVal f As String) As String
        GetDBString = String.Empty
        If dr(f).GetType Is GetType(System.DBNull) Then Exit Function
        Try
            GetDBString = Convert.ToString(dr(f))
        Catch ex As Exception
            GetDBString = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Inside this class the name resolves to this method, not to the Visual Basic runtime function
    ''' of the same name.
    ''' </summary>
    Private Function IsDBNull(ByVal dr As DataRow, ByVal f As String) As Boolean
        IsDBNull = False
        If dr(f).GetType Is GetType(System.DBNull) Then
            IsDBNull = True
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' DataRow form of GetDBInteger with the same rules; an unknown column name throws before the
    ''' Try.
    ''' </summary>
    Private Function GetDBInteger(ByVal dr As DataRow, ByVal f As String) As Integer
        GetDBInteger = 0
        If dr(f).GetType Is GetType(System.DBNull) Then Exit Function
        Try
            GetDBInteger = CInt(dr(f))
        Catch ex As Exception
            GetDBInteger = 0
        End Try
    End Function

    Private Function GetDBString(ByVal dr As DataRow, ByVal f As String) As String
        GetDBString = String.Empty
        If dr(f).GetType Is GetType(System.DBNull) Then Exit Function
        Try
            GetDBString = Convert.ToString(dr(f))
        Catch ex As Exception
            GetDBString = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the connection, which must already be open; only the command is disposed
    ''' here.
    ''' </summary>
    Private Sub ExecuteSqlCeCommand(ByVal Conn As SqlCeConnection, ByVal sSQL As String)
        Using Cmd As New SqlCeCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Same ownership rule as ExecuteSqlCeCommand; returns the first column of the first row.
    ''' </summary>
    Private Function ExecuteSQLScalar(ByVal Conn As SqlCeConnection, ByVal sSQL As String) As Object
        Using Cmd As New SqlCeCommand(sSQL, Conn)
            Return Cmd.ExecuteScalar()
        End Using
    End Function


    ''' <summary>
    ''' Writes the mCurrent target values, not the values read from the file. With no Version row,
    ''' one is inserted. Otherwise the Update has no WHERE clause and sets every row. Each statement
    ''' has its own handler, so a failed Version write still lets the VersionHistory insert run.
    ''' Errors are logged only.
    ''' </summary>
    Private Sub UpdateMainVersionHistory(fname As String)
        Dim Cmd As New SqlCeCommand()
        Dim sSQL As String = ""

        Try
            Try
                sSQL = "Select Count(*) From Version"
                If Convert.ToInt32(DatabasePool.Instance(DATABASENAME).ExecuteScalar(sSQL)) = 0 Then
                    sSQL = "Insert INTO Version (MajorVersionNumber,MinorVersionNumber,ReleaseNumber,Descr) "
                    sSQL &= "VALUES(" & mCurrentMainVersion.ToString & "," & mCurrentMinorVersion.ToString & "," & mCurrentRevision.ToString & ",'" & mCurrentRevDescr & "')"
                Else
                    sSQL = "Update Version Set MajorVersionNumber=" & mCurrentMainVersion.ToString & ", MinorVersionNumber=" & mCurrentMinorVersion.ToString & ", "
                    sSQL &= "ReleaseNumber=" & mCurrentRevision.ToString & ", Descr='" & mCurrentRevDescr & "'"
                End If

                DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
            Catch ex As Exception
                PexErrorLog.Write("Error updating Database Version: " & ex.Message)
            End Try

            Try
                sSQL = "Insert INTO VersionHistory (MajorVersionNumber,MinorVersionNumber,ReleaseNumber,Descr,DateReleased) "
                ' GetDate() is evaluated by the database engine, so the history row carries the
                ' time of the update.
                sSQL &= "VALUES(" & mCurrentMainVersion.ToString & "," & mCurrentMinorVersion.ToString & "," & mCurrentRevision.ToString & ",'" & mCurrentRevDescr & "',GetDate())"
                DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
            Catch ex As Exception
                PexErrorLog.Write("Error updating Database Version History: " & ex.Message)
            End Try
        Catch ex As Exception
            PexErrorLog.Write("Error updating Database Version: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Checks that run on every start, before the version steps, so the tables they use must exist
    ''' in every schema version.
    ''' </summary>
    Private Sub MakeStandardChecks()
        ClearMissingPrices()
    End Sub

    Private Sub ClearMissingPrices()
        ' Style 102 is the ANSI yyyy.mm.dd format. Only rows whose StartDate is exactly 1800-01-01
        ' at midnight are deleted.
        Dim sSQL As String = "DELETE FROM Price WHERE (StartDate = CONVERT(DATETIME, '1800-01-01 00:00:00', 102))"
        DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
    End Sub

    ''' <summary>
    ''' Applies only to 1.0.x databases: main version 2 or minor version 5 exits at once. Each test
    ''' compares against the revision read at start. For example 1.0.110 fails the tests up to 110
    ''' and passes the ten tests for 111 to 120.
    ''' </summary>
    Private Sub CheckMainUpdate1point0()
        If mMainVersion > 1 OrElse mMinorVersion > 0 Then Exit Sub
        If mRevision < 104 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.104")
            PerformMainUpdate1p0p104()
        End If
        If mRevision < 105 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.105")
            PerformMainUpdate1p0p105()
        End If
        If mRevision < 106 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.106")
            PerformMainUpdate1p0p106()
        End If
        If mRevision < 107 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.107")
            PerformMainUpdate1p0p107()
        End If
        If mRevision < 108 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.108")
            PerformMainUpdate1p0p108()
        End If
        If mRevision < 109 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.109")
            PerformMainUpdate1p0p109()
        End If
        If mRevision < 110 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.110")
            PerformMainUpdate1p0p110()
        End If
        If mRevision < 111 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.111")
            PerformMainUpdate1p0p111()
        End If
        If mRevision < 112 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.112")
            PerformMainUpdate1p0p112()
        End If
        If mRevision < 113 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.113")
            PerformMainUpdate1p0p113()
        End If
        If mRevision < 114 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.114")
            PerformMainUpdate1p0p114()
        End If
        If mRevision < 115 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.115")
            PerformMainUpdate1p0p115()
        End If
        If mRevision < 116 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.116")
            PerformMainUpdate1p0p116()
        End If
        If mRevision < 117 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.117")
            PerformMainUpdate1p0p117()
        End If
        If mRevision < 118 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.118")
            PerformMainUpdate1p0p117()
        End If
        If mRevision < 119 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.119")
            PerformMainUpdate1p0p119()
        End If
        If mRevision < 120 Then
            RaiseEvent ApplyingDBUpdate("Database", "Version 1.0.120")
            PerformMainUpdate1p5p0()
        End If
    End Sub
    ''' <summary>
    ''' Runs all statements on one connection. The four new columns are nullable and are then filled
    ''' with 0, so existing rows hold no nulls. On error the message is logged and the run goes on
    ''' to later steps without setting mVersionUpdated.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p104()
        Dim Conn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim Cmd As New SqlCeCommand()
        Dim sSQL As String = ""
        Try
            Conn.Open()

            sSQL = "Alter Table StrategyInstance_ReferenceInstrument "
            sSQL &= "Add UseTradingInstrument bit NULL,"
            sSQL &= "OverrideDefaultInterval bit NULL,"
            sSQL &= "Compression int null, Minutes int NULL"
            ExecuteSqlCeCommand(Conn, sSQL)

            ' Without this fill, existing rows would keep NULL in the columns just added.
            sSQL = "Update StrategyInstance_ReferenceInstrument Set UseTradingInstrument=0, OverrideDefaultInterval=0, "
            sSQL &= "Compression=0, Minutes=0"
            ExecuteSqlCeCommand(Conn, sSQL)

            sSQL = "Update Instrument Set MinMove=0.001 where [Name] in ('AUDJPY','CADJPY','CHFJPY')"
            ExecuteSqlCeCommand(Conn, sSQL)

            sSQL = "Update Instrument Set MinMove=0.00001 where [Name] in ('AUDUSD')"
            ExecuteSqlCeCommand(Conn, sSQL)

            mVersionUpdated = True


        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 1.0.104: " & ex.Message)
            Exit Try
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the StrategyFunction table with an identity key and a unique index on Name. Unlike
    ''' the 1.0.104 step, an error is rethrown after the connection is closed, which ends the whole
    ''' CheckDBUpdates run.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p105()
        Dim Conn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim Cmd As New SqlCeCommand()
        Dim sSQL As String = ""
        Try
            Conn.Open()

            sSQL = "CREATE TABLE [dbo].[StrategyFunction]("
            sSQL &= vbTab & "[Id] [int] IDENTITY(1,1) NOT NULL,"
            sSQL &= vbTab & "[Name] [nvarchar](100) NOT NULL,"
            sSQL &= vbTab & "[Modified] [datetime] NOT NULL,"
            sSQL &= vbTab & "[Type] [int] NOT NULL,"
            sSQL &= vbTab & "[FunctionText] [nvarchar](max) NULL,"
            sSQL &= " CONSTRAINT [PK_Function] PRIMARY KEY CLUSTERED ([Id] ASC) "
            sSQL &= "   WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, "
            sSQL &= "         ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]) ON [PRIMARY] "
            ExecuteSqlCeCommand(Conn, sSQL)

            ' The unique index makes a second function with the same Name fail on insert.
            sSQL = "CREATE UNIQUE NONCLUSTERED INDEX [IX_StrategyFunction] ON [dbo].[StrategyFunction] ([Name] ASC)"
            sSQL &= "   WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, "
            sSQL &= "         IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, "
            sSQL &= "   ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]"
            ExecuteSqlCeCommand(Conn, sSQL)

            mVersionUpdated = True


        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 1.0.105: " & ex.Message)
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Calls helpers that each open their own connection. The two shown helpers log and swallow
    ''' their errors. mVersionUpdated is set once the calls return, whether or not every change
    ''' applied.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p106()
        alterInstrumentTable()
        alterConversionRateTable()
        CreatePriceSourcesTable()
        AlterSpUpdateInstrument()

        RemoveUnreferencedInstruments106()

        mVersionUpdated = True
    End Sub

    ''' <summary>
    ''' Adds three nullable columns and sets PriceSourceID to 1 for every existing instrument. If
    ''' the ALTER fails, for example because a column already exists, the Update does not run and
    ''' the error is only logged.
    ''' </summary>
    Private Sub alterInstrumentTable()
        Dim Conn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim Cmd As New SqlCeCommand()
        Dim sSQL As String = "Alter Table Instrument ADD PriceSourceID int NULL,SessionStartTime int NULL,SessionEndTime int NULL"
        Try
            Conn.Open()

            ExecuteSqlCeCommand(Conn, sSQL)

            sSQL = "Update Instrument Set PriceSourceID=1"
            ExecuteSqlCeCommand(Conn, sSQL)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for ConversionRate: adds PriceSourceID and sets it to 1 on every existing row.
    ''' Errors are logged and not rethrown.
    ''' </summary>
    Private Sub alterConversionRateTable()
        Dim Conn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim Cmd As New SqlCeCommand()
        Dim sSQL As String = "Alter Table ConversionRate ADD PriceSourceID int NULL"
        Try
            Conn.Open()

            ExecuteSqlCeCommand(Conn, sSQL)

            sSQL = "Update ConversionRate Set PriceSourceID=1"
            ExecuteSqlCeCommand(Conn, sSQL)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try

    End Sub

End Class
