' Upgrades the program's SQL Server Compact database schema and seed data for successive versions:
' it creates tables and indexes, adds columns, seeds rows, rewrites stored procedures, and adds a
' version column to each per-execution results database. Every step opens its own connection from
' the directory mapper's database folder and DATABASENAME and closes it in a Finally block. Each
' SQL statement runs through ExecuteSqlCeCommand, usually inside its own Try, so a failing
' statement is logged to PexErrorLog and the statements after it still run. The PerformMainUpdate
' methods call the steps in a fixed order, because later steps use columns, tables or procedures
' created by earlier ones, and then set mVersionUpdated.
Imports System.IO
Imports System.Data.SqlServerCe
Imports pmBusinessLogic
Imports pmStructs.dstempExecutionLibrary


Partial Public Class dspVersion

    REM -------------------------------------------------------------------------------------- REM
    Private Sub CreatePriceSourcesTable()
        ' The connection is built from the database directory and DATABASENAME; every method here
        ' follows this pattern and releases the connection in its Finally block.
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As SqlCeCommand = New SqlCeCommand()
        Dim strSql As String
        'create the table
        strSql = "CREATE TABLE [dbo].[PriceSources](" & _
                 " [PriceSourceID] [int] NOT NULL," & _
                 " [PriceSource] [nvarchar](50) NOT NULL " & _
                 ") ON [PRIMARY] "

        ' The outer Try catches only a failure to open the connection; each statement has its own
        ' Try, so the inserts still run when the CREATE fails, for example when the table already
        ' exists.
        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try
            
            'insert the data
            Try
                ' PriceSourceID is not an identity column, so the IDs 1, 2 and 3 are fixed here;
                ' alterPriceSourcesTable targets ID 1, and alterPriceSourcesTable108 targets IDs 2
                ' and 3 by these values. Nothing checks for existing rows before inserting.
                strSql = "INSERT INTO PriceSources (PriceSourceID,PriceSource) VALUES (1,'TradeStation 8.3')"
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            Try
                strSql = "INSERT INTO PriceSources (PriceSourceID,PriceSource) VALUES (2,'CSI')"
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            Try
                strSql = "INSERT INTO PriceSources (PriceSourceID,PriceSource) VALUES (3,'Text File')"
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try


        Catch exc As Exception
            pmError.PexErrorLog.Write(exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
    REM -------------------------------------------------------------------------------------- REM
    Private Sub AlterSpUpdateInstrument()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As SqlCeCommand = New SqlCeCommand()
        Dim strSql As String

        ' The procedure upserts an instrument keyed by Symbol plus PriceSourceID. If no row
        ' matches, COALESCE turns the NULL lookup into -1, a new row is inserted, and the identity
        ' from IDENT_CURRENT is returned, or -2 if that is NULL. If a row with ID 7 matches, row 7
        ' is updated in place (Name is never rewritten) and 7 is returned.
        strSql = "ALTER PROCEDURE [dbo].[UpdateInstrument] " & vbCrLf & vbCrLf & vbCrLf & vbTab & "@Symbol nvarchar(100), " & vbCrLf & vbCrLf & vbCrLf & "   @SymbolRoot nvarchar(100), " & vbCrLf & vbCrLf & vbCrLf & "   @Description nvarchar(100), " & vbCrLf & vbCrLf & vbCrLf & "   @Exchange nvarchar(20), " & vbCrLf & vbCrLf & vbCrLf & "   @Category int, " & vbCrLf & vbTab & "@PointValue float, " & vbCrLf & vbTab & "@MinMove float, " & vbCrLf & " @Margin float, " & vbCrLf & " @InvestmentType int," & vbCrLf & " @BaseCurrency nvarchar(10), " & vbCrLf & " @CommissionPerContract float, " & vbCrLf & " @CommissionBasisPoints float, " & vbCrLf & " @SlippageTickMove int, " & vbCrLf & " @SlippageBasisPoints float, " & vbCrLf & " @TextFile nvarchar(255), " & vbCrLf & " @FirstBarDate datetime, " & vbCrLf & " @LastBarDate datetime, " & vbCrLf & " @PriceSourceID int, " & vbCrLf & " @SessionStartTime int, " & vbCrLf & " @SessionEndTime int " & vbCrLf & " AS " & vbCrLf & "     BEGIN " & vbCrLf & " DECLARE @instID int " & vbCrLf & " SELECT @instID=ID FROM Instrument WHERE [Name]=@Symbol AND PriceSourceID=@PriceSourceID " & vbCrLf & " SET @instID=COALESCE(@instID,-1) " & vbCrLf & " IF @instID = -1 " & vbCrLf & " BEGIN " & vbCrLf & " INSERT INTO Instrument (Modified,[Name],SymbolRoot,Description,Exchange,InstrumentCategory, " & vbCrLf & " PointValue,MinMove,Margin,InvestmentType, " & vbCrLf & " BaseCurrency,CommissionPerContract,CommissionBasisPoints,SlippageTickMove,SlippageBasisPoints,TextFile, " & vbCrLf & " FirstBarDate,LastBarDate,PriceSourceID,SessionStartTime,SessionEndTime) " & vbCrLf & " VALUES (GetDate(),@Symbol,@SymbolRoot,@Description,@Exchange,@Category, " & vbCrLf & " @PointValue,@MinMove,@Margin,@InvestmentType, " & vbCrLf & " @BaseCurrency,@CommissionPerContract,@CommissionBasisPoints,@SlippageTickMove,@SlippageBasisPoints,@TextFile, " & vbCrLf & " @FirstBarDate,@LastBarDate,@PriceSourceID,@SessionStartTime,@SessionEndTime); " & vbCrLf & " SET @instID = IDENT_CURRENT('Instrument') " & vbCrLf & " SET @instID=COALESCE(@instID,-2) " & vbCrLf & " End" & Chr(13) & Chr(10) & " ELSE " & vbCrLf & " BEGIN" & Chr(9) & " " & vbCrLf & " UPDATE Instrument  " & vbCrLf & " SET Modified = GetDate(),  " & vbCrLf & " SymbolRoot=@SymbolRoot, " & vbCrLf & " Description=@Description, " & vbCrLf & " Exchange=@Exchange, " & vbCrLf & " InstrumentCategory=@Category, " & vbCrLf & " PointValue=@PointValue, " & vbCrLf & " MinMove=@MinMove, " & vbCrLf & " Margin=@Margin, " & vbCrLf & " InvestmentType=@InvestmentType, " & vbCrLf & " BaseCurrency=@BaseCurrency, " & vbCrLf & " CommissionBasisPoints=@CommissionBasisPoints,  " & vbCrLf & " CommissionPerContract=@CommissionPerContract, " & vbCrLf & " SlippageTickMove=@SlippageTickMove,  " & vbCrLf & " SlippageBasisPoints=@SlippageBasisPoints, " & vbCrLf & " TextFile=@TextFile, " & vbCrLf & " FirstBarDate=@FirstBarDate, " & vbCrLf & " LastBarDate=@LastBarDate, " & vbCrLf & " PriceSourceID=@PriceSourceID, " & vbCrLf & " SessionStartTime=@SessionStartTime, " & vbCrLf & " SessionEndTime=@SessionEndTime " & vbCrLf & " WHERE ID = @instID; " & vbCrLf & " End " & vbCrLf & " RETURN @instID; " & vbCrLf & "  End "

        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

        Catch exc As Exception
            pmError.PexErrorLog.Write(exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
    REM -------------------------------------------------------------------------------------- REM

    Private Sub RemoveUnreferencedInstruments106()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As SqlCeCommand = New SqlCeCommand()
        Dim strSql As String

        ' A temporary bit column acts as a mark for a mark-and-sweep cleanup of instruments; it is
        ' dropped again at the end.
        strSql = "Alter Table Instrument ADD removeinstrument bit"

        Try
            cn.Open()
            ' This statement is not in its own Try. If adding the marker column fails, the outer
            ' Catch logs the error and none of the updates or the delete runs, so no delete ever
            ' depends on a column that is missing.
            Me.ExecuteSqlCeCommand(cn, strSql)
            'updating this version
            strSql = "Delete from instrumentlist_instrument "
            strSql += "where instrumentlistid in "
            strSql += " (select distinct instrumentlistid "
            strSql += "   from instrumentlist_instrument "
            strSql += "   left join instrumentlist on instrumentlist_instrument.instrumentlistid=instrumentlist.id "
            strSql += "  where instrumentlist.name Is null) "
            ' Link rows whose instrumentlistid has no matching instrumentlist row are removed
            ' first, so they cannot protect instruments in the unmark step below. A list row whose
            ' name is NULL matches the same IS NULL test and its links are removed too.
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            ' Every instrument starts marked for removal; the next statements clear the mark on
            ' any instrument that is still in use.
            strSql = "update instrument set removeinstrument=1"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            ' Instruments in category 12 are always kept, whether or not anything references them.
            strSql = "update instrument set removeinstrument=0 where instrumentcategory=12"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try
            ' Instruments that appear in any remaining list link are kept.
            strSql = "update instrument set removeinstrument=0 where id in (select distinct instrumentid from instrumentlist_instrument)"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try
            ' Instruments referenced by strategy instances, through either reference table, are
            ' also kept; an instrument found by any one of these checks survives.
            strSql = "update instrument set removeinstrument=0 where id in (select distinct instrumentid from strategyinstance_referenceinstrument)"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try
            strSql = "update instrument set removeinstrument=0 where id in (select distinct referenceinstrumentid from strategyinstance_refinstpertradinginst)"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            ' Only rows still marked 1 are deleted. If an unmark statement failed and was only
            ' logged, the instruments it should have kept are deleted as well.
            strSql = "delete from instrument where removeinstrument=1"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try


            ' If the drop fails, the column stays, and a later run of this method stops at the ADD
            ' above through the outer Catch.
            strSql = "Alter Table Instrument DROP COLUMN removeinstrument "
           
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try
        Catch exc As Exception
            pmError.PexErrorLog.Write(exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the 1.0.107 upgrade. Instrument_Files is created before the procedure that writes to
    ''' it, and Strategy.Version is added before UpdateStrategy is altered to use it. Each step
    ''' catches and logs its own errors, so mVersionUpdated is set even when some statements fail.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p107()
        CreateInstrumentFilesTable()
        alterInstrumentTableIndex()
        createUpdateInstrumentFileSp()
        alterPriceSourcesTable()
        alterStrategyTable()
        alterUpdateStrategySp()
        UpdateResultsDB1p0p107()
        mVersionUpdated = True
    End Sub


#Region "Version 1.0.107"

    ''' <summary>
    ''' Creates the table that maps an instrument, compression and minutes to a price file. The
    ''' unique index is created in a separate Try, so a failed table create is logged and the index
    ''' is still attempted.
    ''' </summary>
    Private Sub CreateInstrumentFilesTable()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String
        'create the new table
        strSql = "CREATE TABLE [dbo].[Instrument_Files]([ID] [int] IDENTITY(1,1) NOT NULL," & _
        "[InstrumentID] [int] NOT NULL," & _
        "[CompressionID] [int] NOT NULL," & _
        "[Minutes] [int] NOT NULL," & _
        "[FullFileName] [nvarchar](250) NULL," & _
        "[FileFormatID] [int] NULL," & _
        "CONSTRAINT [PK_Instrument_Files] PRIMARY KEY CLUSTERED ([ID] Asc )WITH " & _
        "(PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]) ON" & _
        " [PRIMARY]"

        Try

            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            ' This unique key on InstrumentID, CompressionID and Minutes is the same key that
            ' UpdateInstrumentFile uses to choose between insert and update, so at most one file
            ' row exists per combination.
            strSql = "CREATE UNIQUE NONCLUSTERED INDEX IX_Instrument_Files " & _
                     " ON Instrument_Files(InstrumentID,CompressionID,Minutes); "
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in CreateInstrumentFilesTable: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the existing IX_Instrument with a unique index on Name plus PriceSourceID, the same
    ''' pair UpdateInstrument uses for its lookup.
    ''' </summary>
    Private Sub alterInstrumentTableIndex()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String

        ' DROP_EXISTING requires an index named IX_Instrument to exist already. The unique build
        ' fails if two rows share a Name and PriceSourceID; any such error is logged with the
        ' method name.
        strSql = "CREATE UNIQUE NONCLUSTERED INDEX IX_Instrument " & _
                 " ON Instrument(Name,PriceSourceID) " & _
                 " WITH (DROP_EXISTING = ON); "

        Try

            cn.Open()
            Me.ExecuteSqlCeCommand(cn, strSql)
        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in alterInstrumentTableIndex: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The connection and statement share one Try, so any failure, including an existing procedure,
    ''' is logged with the method name.
    ''' </summary>
    Private Sub createUpdateInstrumentFileSp()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String

        ' The procedure upserts a file row keyed by InstrumentID, CompressionID and Minutes;
        ' FileFormatID defaults to 1 when omitted. An update changes only FullFileName and
        ' FileFormatID. An insert returns the new identity, or -1 if IDENT_CURRENT gives NULL, so
        ' -1 is also what the caller sees when the insert identity cannot be read.
        strSql = "CREATE PROCEDURE [dbo].[UpdateInstrumentFile] " & _
                 "@InstrumentID int, " & _
                 "@CompressionID int, " & _
                 "@Minutes int, " & _
                 "@FullFileName nvarchar(250), " & _
                 "@FileFormatID int=1 " & _
                 "AS " & _
                 "BEGIN " & _
                 "SET NOCOUNT ON; " & _
                 "DECLARE @ID     int " & _
                 "SELECT @ID=ID FROM Instrument_Files Where InstrumentID=@InstrumentID AND CompressionID=@CompressionID AND Minutes=@Minutes " & _
                 "   SET @ID=COALESCE(@ID,-1) " & _
                 "IF @ID = -1 " & _
                 "BEGIN " & _
                 "INSERT INTO Instrument_Files (InstrumentID, CompressionID, Minutes,FullFileName,FileFormatID) " & _
                 "VALUES (@InstrumentID,  @CompressionID, @Minutes,@FullFileName,@FileFormatID) " & _
                 " SELECT @ID = IDENT_CURRENT('Instrument_Files') " & _
                 "SET @ID=COALESCE(@ID,-1) " & _
                 " End " & _
                 "ELSE " & _
                 "BEGIN " & _
                 "UPDATE Instrument_Files  " & _
                 "SET  " & _
                 "FullFileName = @FullFileName, " & _
                 "FileFormatID=@FileFormatID  " & _
                 " WHERE ID = @ID; " & _
                 "End " & _
                 "RETURN @ID ; " & _
                 "End "

        Try

            cn.Open()
            Me.ExecuteSqlCeCommand(cn, strSql)
        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in createUpdateInstrumentFileSp: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adds two flags to the price sources created by CreatePriceSourcesTable, so that table must
    ''' exist first.
    ''' </summary>
    Private Sub alterPriceSourcesTable()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String

        ' DEFAULT with WITH VALUES fills the new NOT NULL columns on existing rows: every source
        ' becomes enabled (1) and not a conversion source (0).
        strSql = "Alter Table PriceSources ADD SourceEnabled bit NOT NULL DEFAULT(1) WITH VALUES, " & _
                 "CurrencyConversionSource bit NOT NULL DEFAULT(0) WITH VALUES"

        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            'Set the currency conversion source
            strSql = "Update PriceSources SET CurrencyConversionSource=1 Where PriceSourceID=1 "
            ' Exactly one row, PriceSourceID 1, is flagged as the currency conversion source; if
            ' no row has ID 1, no source is flagged.
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            'Set all sources to be enabled
            strSql = "Update PriceSources SET SourceEnabled=1"
            ' Sets every row to enabled explicitly, whatever value the column add left.
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in alterPriceSourcesTable: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Sub alterStrategyTable()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String

        ' The column is nullable, so rows not covered by the two updates below keep NULL.
        strSql = "Alter Table Strategy ADD Version nvarchar(20) NULL"

        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            ' Only Type values 1 and 2 get a label; any other Type stays NULL.
            strSql = "Update Strategy SET Version='PM Trading' Where [Type]=1"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            strSql = "Update Strategy SET Version='TS 8' Where [Type]=2"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in alterStrategyTable: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Sub alterUpdateStrategySp()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String

        ' The altered procedure looks up the strategy by ID rather than by name. A missing ID
        ' inserts a new row, ignores the passed StrategyID, and returns the new identity (or -2 if
        ' IDENT_CURRENT is NULL); an existing ID has every field overwritten, including the new
        ' Version, and returns the same ID.
        strSql = "ALTER PROCEDURE [dbo].[UpdateStrategy] " & vbCrLf & _
                    "          @StrategyID     int, " & vbCrLf & _
                    "          @StrategyName" & vbTab & "nvarchar(100), " & vbCrLf & _
                    "          @Type" & vbTab & vbTab & "    int, " & vbCrLf & _
                    "          @Version        nvarchar(20), " & vbCrLf & _
                    "          @ComponentID    int, " & vbCrLf & _
                    "          @EasyLanguage" & vbTab & "text " & vbCrLf & _
                    "AS " & vbCrLf & _
                    "  BEGIN " & vbCrLf & _
                    "    SET NOCOUNT ON; " & vbCrLf & _
                    "    DECLARE @Id int; " & vbCrLf & _
                    "    SELECT @Id=ID FROM Strategy WHERE ID=@StrategyID ; " & vbCrLf & _
                    "    SET @Id=COALESCE(@Id,-1) " & vbCrLf & _
                    "    IF @Id = -1 " & vbCrLf & _
                    "       BEGIN " & vbCrLf & _
                    vbTab & "     -- Insert: " & vbCrLf & _
                    "          INSERT INTO Strategy ([Name],Modified,[Type],Version,ComponentID,EasyLanguage) " & vbCrLf & _
                    "           VALUES (@StrategyName,GetDate(),@Type,@Version,@ComponentID,@EasyLanguage) " & vbCrLf & _
                    vbTab & "             SET @Id = IDENT_CURRENT('Strategy') " & vbCrLf & _
                    "               SET @Id=COALESCE(@Id,-2) " & vbCrLf & _
                    "       End " & vbCrLf & _
                    "    Else " & vbCrLf & _
                    "       BEGIN " & vbCrLf & _
                    vbTab & "     -- Update: " & vbCrLf & _
                    "          Update Strategy " & vbCrLf & _
                    "              SET Modified = GetDate(),  " & vbCrLf & _
                    "                  [Name] = @StrategyName, " & vbCrLf & _
                    vbTab & "                [Type] = @Type, " & vbCrLf & _
                    "                  Version = @Version, " & vbCrLf & _
                    "                  ComponentID = @ComponentID, " & vbCrLf & _
                    vbTab & "                EasyLanguage=@EasyLanguage " & vbCrLf & _
                     "              WHERE ID = @Id;  " & vbCrLf & _
                     "        End " & vbCrLf & _
                     "    RETURN @Id " & vbCrLf & _
                     "  End"


        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in alterUpdateStrategySp: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the strategy version column to each execution's results database, one file per
    ''' execution ID.
    ''' </summary>
    Private Sub UpdateResultsDB1p0p107()
        Dim aExecutionIDs As Integer() = GetExecutionIDs()
        ' When GetExecutionIDs returns Nothing, no results database is touched; an empty array
        ' also loops zero times.
        If Not (aExecutionIDs Is Nothing) Then
            For i As Integer = 0 To aExecutionIDs.Length - 1
                alterResultsStrategyTable(aExecutionIDs(i))
            Next i
        End If
    End Sub

    Private Sub alterResultsStrategyTable(ByVal ExecutionID As Integer)
        ' Each execution has its own file under the Results folder; execution ID 5 maps to
        ' DatabaseFileDir\Results\pexResultDB5.sdf.
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "Results", "pexResultDB" & ExecutionID.ToString & ".sdf")))
        Dim strSql As String

        strSql = "Alter Table SystemGroupStrategy ADD StrategyVersion nvarchar(20) NULL"


        ' Unlike the main-database steps, the outer Catch here is empty, so a results file that
        ' cannot be opened is skipped without a log entry, and the loop moves on to the next ID.
        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            'set the version to 'Std'
            strSql = "Update SystemGroupStrategy SET StrategyVersion='Std'"
            ' Every existing results row is labelled 'Std', including rows that had a value before
            ' this update.
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

        Catch exc As Exception
            'do nothing.. it may not be there
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

#End Region

#Region "Version 1.0.108"

    ''' <summary>
    ''' Runs the 1.0.108 upgrade in order: the file-format table, then the new price-source column,
    ''' then the two procedures. As in 1.0.107, each step handles its own errors, so the version
    ''' flag is set regardless.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p108()
        CreatePriceFileFormatTable()
        alterPriceSourcesTable108()
        createUpdatePriceFileFormatSp()
        alterUpdateInstrumentFirstBarDateSp()
        mVersionUpdated = True
    End Sub


    ''' <summary>
    ''' The statement runs without an inner Try, so an open failure and a create failure are both
    ''' logged with the method name through the same Catch.
    ''' </summary>
    Private Sub CreatePriceFileFormatTable()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String
        ' FileFormatID is an identity column, unlike PriceSourceID in PriceSources, so rows added
        ' later get their IDs assigned.
        strSql = "CREATE TABLE [dbo].[PriceFileFormat]([FileFormatID] [int] IDENTITY(1,1) NOT NULL," & _
            "[FileFormat] [nvarchar](250) NOT NULL," & _
            "[DateFmt] [nvarchar](50) NULL," & _
            "[TimeFmt] [nvarchar](50) NULL," & _
            "[NumberFmt] [nvarchar](50) NULL," & _
            "[Separator] [nvarchar](20) NULL," & _
            "[Delimited] [bit] NULL," & _
            "[FormatDef] [nvarchar](100) NULL," & _
            "CONSTRAINT [PK_PriceFileFormat] PRIMARY KEY CLUSTERED ([FileFormatID] Asc )WITH " & _
            "(PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]) ON" & _
            " [PRIMARY]"

        Try
            cn.Open()
            Me.ExecuteSqlCeCommand(cn, strSql)

        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in CreatePriceFileFormatTable: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Depends on the rows with IDs 2 and 3 seeded by CreatePriceSourcesTable and on the
    ''' SourceEnabled column added by alterPriceSourcesTable.
    ''' </summary>
    Private Sub alterPriceSourcesTable108()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim strSql As String

        ' WITH VALUES sets MapFiles to 0 on all existing rows; the next statement then turns it on
        ' for selected sources.
        strSql = "Alter Table PriceSources ADD " & _
                    "MapFiles bit NOT NULL DEFAULT(0) WITH VALUES"

        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            ' Only sources 2 and 3 get MapFiles=1; source 1 and any other rows keep 0.
            strSql = "Update PriceSources SET MapFiles=1 Where PriceSourceID in (2,3)"
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            'Change the CSI name
            strSql = "Update PriceSources SET PriceSource='CSI (CSV Format)' Where PriceSourceID= 2"
            ' Only the display label of source 2 changes; its ID stays the same, so rows that
            ' reference it by PriceSourceID are unaffected.
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try

            'Set all sources to be enabled
            strSql = "Update PriceSources SET SourceEnabled=1"
            ' Re-enables every source, so any source disabled since 1.0.107 is enabled again by
            ' this upgrade.
            Try
                Me.ExecuteSqlCeCommand(cn, strSql)
            Catch e As System.Exception
                pmError.PexErrorLog.Write(e.Message)
            End Try
        Catch exc As Exception
            pmError.PexErrorLog.Write("Error in alterPriceSourcesTable108: " & exc.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

#End Region

End Class
