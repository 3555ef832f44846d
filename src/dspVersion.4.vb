' Upgrade steps that change the schema and seed rows of the main database file and the template
' database file, one revision at a time. Each step builds SQL text and opens its own
' SqlCeConnection to DATABASENAME or TEMPLATENAME under
' dspDirectoryMapper.Instance().DatabaseFileDir. It runs the text through ExecuteSqlCeCommand, and
' inside its Try blocks it writes any exception message to PexErrorLog instead of passing it on.
' The PerformMainUpdate methods call their steps in dependency order and set mVersionUpdated.
' CheckMainUpdate15point0 and CheckTemplateUpdate15point0 choose steps by comparing mMainVersion,
' mMinorVersion and mRevision. Because failures are only logged, a failing step does not stop the
' steps called after it.
Imports pmError
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Data.SqlClient


Partial Public Class dspVersion

#Region "Database Update Versions"

    '2016-10 Version 1.1.114
    Private Sub insertBarIntervals114()
        ' Adds six minute-bar intervals to the main database: the loop runs i = 90, 120, 150, 180,
        ' 210 and 240, and i = 90 gives the row (90, '90-minute Bars'). All inserts share one Try,
        ' so an exception on any insert skips the remaining intervals and jumps to the Catch,
        ' while rows already inserted stay.
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Try
            cn.Open()
            Dim cmdline As String = ""
            For i As Integer = 90 To 240 Step 30
                cmdline = "INSERT INTO config_MinuteBars (Minutes,Name) "
                cmdline = cmdline & "VALUES (" & i.ToString & ",'" & i.ToString & "-minute Bars')"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Next
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            ' Close and Dispose run in Finally so the connection is released whether or not a
            ' statement failed; every step here ends the same way.
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '2017-02 Version 1.1.115
    Private Sub PerformMainUpdate1p0p115()
        ' Order matters: component type 22 is inserted before the two Component rows that carry
        ' ComponentType 22, and the Portfolio_Stop tables are created in the same pass. Each
        ' helper logs and swallows its own exceptions, so mVersionUpdated becomes True even when
        ' one of them failed.
        alterStrategyReference115()
        insertPortfolioStop115()
        createPortfolioStopTable()
        createPortfolioStopParameterTable()
        insertPortfolioStopComponents115()
        mVersionUpdated = True
    End Sub

    ''' <summary>
    ''' Adds the RefName column to Strategy_ReferenceInstrument and then fills it. The two
    ''' statements have separate Try blocks, so the fill still runs when the column add fails, for
    ''' example because the column is already there.
    ''' </summary>
    Private Sub alterStrategyReference115()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmdline As String = ""
        Try
            cn.Open()
            cmdline = "Alter Table Strategy_ReferenceInstrument Add RefName nvarchar(250) NULL"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            ' Only rows whose RefName is still null are filled, so a second run leaves values
            ' already set untouched. A row with DataIndex 3 gets RefName 'series3'; the cast to
            ' nvarchar(5) turns the number into text for the string concatenation.
            cmdline = "Update Strategy_ReferenceInstrument Set RefName='series' + cast(DataIndex AS nvarchar(5)) where RefName is null"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Registers component type 22, named 'Portfolio Stop', with TradingStrategy 0. The Component
    ''' rows inserted by insertPortfolioStopComponents115 refer to this ID, so this call runs before
    ''' them.
    ''' </summary>
    Private Sub insertPortfolioStop115()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmdline As String = ""
        Try
            cn.Open()
            cmdline = "INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) "
            cmdline = cmdline & "VALUES (22, 'Portfolio Stop', 0)"
            Me.ExecuteSqlCeCommand(cn, cmdline)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates Portfolio_Stop in the main database with a composite primary key on PortfolioId and
    ''' ComponentID, so a portfolio can hold a given component at most once. The SQL text is built
    ''' before the connection opens, and errors are logged with the method name as a prefix.
    ''' </summary>
    Private Sub createPortfolioStopTable()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmdline As String

        cmdline = _
        "CREATE TABLE [dbo].[Portfolio_Stop](" &
          "[PortfolioId] [int] NOT NULL," &
          "[ComponentID] [int] NOT NULL," &
          "CONSTRAINT [PK_Portfolio_Stop] PRIMARY KEY CLUSTERED (" &
          "[PortfolioId] Asc, " &
          "[ComponentID] Asc " &
          ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
          ") ON [PRIMARY]"

        Try
            cn.Open()
            Me.ExecuteSqlCeCommand(cn, cmdline)
        Catch ex As Exception
            PexErrorLog.Write("Error in createPortfolioStopTable: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates Portfolio_StopParameter, keyed on PortfolioId, ComponentID and Name, so each
    ''' component in a portfolio holds one row per named parameter. ParamValue is stored as
    ''' varchar(100) with ParamType beside it, and both may be null.
    ''' </summary>
    Private Sub createPortfolioStopParameterTable()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmdline As String

        cmdline = _
        "CREATE TABLE [dbo].[Portfolio_StopParameter](" &
          "[PortfolioId] [int] NOT NULL," &
          "[ComponentID] [int] NOT NULL," &
          "[Name] [varchar](100) NOT NULL," &
          "[ParamType] [int] NULL," &
          "[ParamValue] [varchar](100) NULL," &
          "CONSTRAINT [PK_Portfolio_StopParameter] PRIMARY KEY CLUSTERED (" &
          "[PortfolioId] Asc, " &
          "[ComponentID] Asc, " &
          "[Name] Asc " &
          ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
          ") ON [PRIMARY]"

        Try
            cn.Open()
            Me.ExecuteSqlCeCommand(cn, cmdline)
        Catch ex As Exception
            PexErrorLog.Write("Error in createPortfolioStopParameterTable: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adds two portfolio-level components, a profit target and a stop loss, both of type 22. Both
    ''' point to classes in the same component DLL, given as a relative path. Each insert has its
    ''' own Try, so the second is still attempted when the first fails.
    ''' </summary>
    Private Sub insertPortfolioStopComponents115()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdline As String = ""
        Try
            cn.Open()
            Try
                cmdline = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLClass) "
                cmdline = cmdline & "VALUES ('Portfolio Profit Target','If Equity increases to Profit Target, close all positions until next period.',"
                cmdline = cmdline & " 22,'.\Component\pmPortfolioStop.dll','pmPortfolioStop.pmPortProfitTarget')"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            Try
                cmdline = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLClass) "
                cmdline = cmdline & "VALUES ('Portfolio Stop Loss','If Equity decreases to Stop Loss, close all positions until next period.',"
                cmdline = cmdline & " 22,'.\Component\pmPortfolioStop.dll','pmPortfolioStop.pmPortStopLoss')"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '2017-03 Version 1.1.116
    Private Sub PerformMainUpdate1p0p116()
        ' Adds a nullable Description column to Portfolio_Stop, so it depends on
        ' createPortfolioStopTable from the 1.1.115 step having run earlier.
        alterPortfolioStopDescription116()
        mVersionUpdated = True
    End Sub

    ''' <summary>
    ''' The inner Try logs an ALTER failure with its plain message. The outer Try sees only failures
    ''' from opening the connection, and it prefixes the method name.
    ''' </summary>
    Private Sub alterPortfolioStopDescription116()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmdline As String = "alter table Portfolio_Stop add Description nvarchar(1024) NULL"
        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            PexErrorLog.Write("Error in alterPortfolioStopDescription116: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '2017-04 Version 1.1.117
    Private Sub PerformMainUpdate1p0p117()
        ' Renames the price source with ID 1 in a single statement. Unlike the other revision
        ' steps, mVersionUpdated is set inside the Try right after the statement, so it stays
        ' unchanged when the open or the update throws.
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdline As String = ""
        Try
            cn.Open()
            cmdline = "Update PriceSources Set PriceSource='TradeStation 8.3 or higher' where PriceSourceID=1"
            Me.ExecuteSqlCeCommand(cn, cmdline)
            mVersionUpdated = True
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 1.0.117: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '2017-08 Version 1.1.119
    Private Sub PerformMainUpdate1p0p119()
        insertBarIntervals119()
        mVersionUpdated = True
    End Sub

    ''' <summary>
    ''' Adds the 3- and 4-minute intervals in the loop and then the 20-minute interval, giving rows
    ''' (3, '3-minute Bars'), (4, '4-minute Bars') and (20, '20-minute Bars'). As in
    ''' insertBarIntervals114, one Try covers all three inserts, so a failure skips the inserts
    ''' after it.
    ''' </summary>
    Private Sub insertBarIntervals119()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Try
            cn.Open()
            Dim cmdline As String = ""
            For i As Integer = 3 To 4
                cmdline = "INSERT INTO config_MinuteBars (Minutes,Name) "
                cmdline = cmdline & "VALUES (" & i.ToString & ",'" & i.ToString & "-minute Bars')"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Next
            cmdline = "INSERT INTO config_MinuteBars (Minutes,Name) "
            cmdline = cmdline & "VALUES (20,'20-minute Bars')"
            Me.ExecuteSqlCeCommand(cn, cmdline)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub


    '2017-08 ****** Version 1.5.120 *********
    Private Sub CheckMainUpdate15point0()

        ' Runs only while the stored version is at most 1.5, meaning both mMainVersion <= 1 and
        ' mMinorVersion <= 5. The later revision tests use '<' in independent Ifs, so the blocks
        ' add up. For example, mRevision 122 skips the equality block and runs the 1.5.123,
        ' 1.5.124 and 1.5.125 blocks in that order, while mRevision 124 runs only the 1.5.125
        ' block. ApplyingDBUpdate is raised with the version label before each block runs.
        If mMainVersion <= 1 AndAlso mMinorVersion <= 5 Then

            ' Revision 120 alone gets a rebuild of the price source list. Rows with IDs above 3
            ' are deleted first and then the rows with IDs 4 to 7 are inserted, so the inserts do
            ' not meet rows already holding those IDs.
            If mRevision = 120 Then
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.5.121")
                ClearNewPriceSources()
                AddeSignalPriceSource()
                mVersionUpdated = True
            End If

            If mRevision < 123 Then
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.5.123")
                AddSystemGroupTable1p5p123()
                AlterSpUpdateSystemGroup1p5p123()
                mVersionUpdated = True
            End If

            If mRevision < 124 Then
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.5.124")
                CreatePricePDBFiles1p5p124()
                mVersionUpdated = True
            End If

            If mRevision < 125 Then
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.5.125")
                PerformMainUpdate1p5p125()
                mVersionUpdated = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Template counterpart of CheckMainUpdate15point0, with the same version guard. A template
    ''' below revision 120 gets the CommissionPerTrade column, and mCurrentMinorVersion is set to 5
    ''' along with mVersionUpdated.
    ''' </summary>
    Private Sub CheckTemplateUpdate15point0()

        If mMainVersion <= 1 AndAlso mMinorVersion <= 5 Then
            If mRevision < 120 Then
                alterTempCommissionSlippage120()
                mVersionUpdated = True
                mCurrentMinorVersion = 5
            End If
        End If

    End Sub
    '2017-07 
    'Realistic Backtest: Store in executed trade price actual prices rather than prices net of slippage and commissions
    Private Sub alterTempCommissionSlippage120()
        ' Works on the template file (TEMPLATENAME), not the main database. It adds
        ' CommissionPerTrade to the template's Instrument table as a nullable float with no
        ' default, so existing template rows hold null in it.
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, TEMPLATENAME)))
        Dim cmdline As String = ""

        Try
            cn.Open()
            cmdline = "ALTER TABLE Instrument ADD CommissionPerTrade float"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '2017-09 ****** Version 1.1.121 *********
    '-----------------------------------------
    '2017-07 ****** Version 1.1.120 *********
    'Add commission per trade
    Private Sub alterCommissionSlippage211()

        ' Adds CommissionAmount and CommissionPercent as nullable floats to both
        ' CommissionSlippage and Instrument in the main database. Each of the four ALTERs has its
        ' own Try, so a column that already exists only logs a message and the remaining columns
        ' are still added.
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmdline As String
        Try
            cn.Open()

            cmdline = "ALTER TABLE CommissionSlippage ADD CommissionAmount float"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            cmdline = "ALTER TABLE CommissionSlippage ADD CommissionPercent float"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            cmdline = "ALTER TABLE Instrument ADD CommissionAmount float"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            cmdline = "ALTER TABLE Instrument ADD CommissionPercent float"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    'Restructure pmResultDBTemplate
    'Upgrade errors when dropping and recreating versions history table
    Private Sub createTempVersionTables()
        ' Creates the Version and VersionHistory tables in the template file. Both are keyed on
        ' MajorVersionNumber, MinorVersionNumber and ReleaseNumber, so each release appears at
        ' most once per table, and VersionHistory adds a required DateReleased. The second CREATE
        ' is attempted even when the first fails, because each has its own Try.
        Dim cmdline As String
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, TEMPLATENAME)))

        Try

            cn.Open()
            cmdline = "CREATE TABLE [dbo].[Version]( " &
                "[MajorVersionNumber] [int] NOT NULL, " &
                "[MinorVersionNumber] [int] NOT NULL, " &
                "   [ReleaseNumber] [int] NOT NULL, " &
                "	[Descr] [varchar](100) NOT NULL, " &
                " CONSTRAINT [PK_Version_1] PRIMARY KEY CLUSTERED  " &
                "	( " &
                "	 [MajorVersionNumber] Asc, " &
                "	 [MinorVersionNumber] Asc, " &
                "	 [ReleaseNumber] Asc " &
                "	)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
                "	) ON [PRIMARY] "
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)

            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            cmdline = "CREATE TABLE [dbo].[VersionHistory](" &
                "	[MajorVersionNumber] [int] NOT NULL," &
                "	[MinorVersionNumber] [int] NOT NULL," &
                "	[ReleaseNumber] [int] NOT NULL," &
                "	[Descr] [varchar](100) NOT NULL," &
                "	[DateReleased] [datetime] NOT NULL," &
                " CONSTRAINT [PK_VersionHistory] PRIMARY KEY CLUSTERED " &
                " (" &
                "  [MajorVersionNumber] Asc, " &
                "  [MinorVersionNumber] ASC, " &
                "  [ReleaseNumber] Asc " &
                " ) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
                ") ON [PRIMARY] "
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '2017-05 ****** Version 1.4.501 *********
    'Integration of eSignal Client

    '2017-07 ****** Version 1.4.506 *********
    'Upgrade Error on Update Commission/Slippage
    'Realistic Backtest: Store in executed trade price actual prices rather than prices net of slippage and commissions
    '2017-05 ****** Version 1.4 *********
    'Restructure pmResultDBTemplate
    'Upgrade errors when dropping and recreating versions history table
    Private Sub PerformMainUpdate1p5p0()
        ' Steps run in this order: add the price sources, add the CommissionPerTrade columns, then
        ' alter UpdateInstrument. The altered procedure's INSERT and UPDATE name
        ' CommissionPerTrade, so they rely on the Instrument column added just before.
        ' mCurrentMinorVersion is then set to 5.
        AddeSignalPriceSource()
        alterCommissionSlippage120()
        AlterSpUpdateInstrument120()
        mVersionUpdated = True
        mCurrentMinorVersion = 5
    End Sub

    ''' <summary>
    ''' Inserts four price sources with fixed IDs 4, 5, 6 and 7, each with SourceEnabled 1 and with
    ''' CurrencyConversionSource and MapFiles set to 0. Every insert has its own Try, so a row that
    ''' cannot be inserted only logs and the rest are still attempted. ClearNewPriceSources deletes
    ''' this same ID range when the list is rebuilt.
    ''' </summary>
    Private Sub AddeSignalPriceSource()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdline As String = ""
        Try
            cn.Open()

            Try
                cmdline = "INSERT INTO PriceSources (PriceSourceID,PriceSource,SourceEnabled,CurrencyConversionSource,MapFiles) VALUES (4,'Bloomberg',1,0,0)"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdline = "INSERT INTO PriceSources (PriceSourceID,PriceSource,SourceEnabled,CurrencyConversionSource,MapFiles) VALUES (5,'eSignal',1,0,0)"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdline = "INSERT INTO PriceSources (PriceSourceID,PriceSource,SourceEnabled,CurrencyConversionSource,MapFiles) VALUES (6,'Interactive Brokers',1,0,0)"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdline = "INSERT INTO PriceSources (PriceSourceID,PriceSource,SourceEnabled,CurrencyConversionSource,MapFiles) VALUES (7,'CQG',1,0,0)"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Adds CommissionPerTrade as a NOT NULL float. DEFAULT with WITH VALUES writes the default
    ''' into rows that already exist, so existing CommissionSlippage rows get 0 and existing
    ''' Instrument rows get -1, and no existing row breaks the NOT NULL rule.
    ''' </summary>
    Private Sub alterCommissionSlippage120()

        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmdline As String
        Try
            cn.Open()

            cmdline = "ALTER TABLE CommissionSlippage ADD CommissionPerTrade float not Null DEFAULT(0) WITH Values"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            cmdline = "ALTER TABLE Instrument ADD CommissionPerTrade float not Null DEFAULT(-1) WITH Values"
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Sub AlterSpUpdateInstrument120()

        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdline As String
        ' Inside the procedure, @instID starts as the ID found for the symbol and price source,
        ' and COALESCE turns a miss into -1. On -1 a new row is inserted and
        ' IDENT_CURRENT('Instrument') supplies the new ID, falling back to -2 if that is null;
        ' otherwise the found row is updated by ID. For example, a symbol already stored with ID
        ' 42 is updated in place and 42 is returned. The vbCrLf pieces only add line breaks to the
        ' SQL text.
        cmdline = "ALTER PROCEDURE [dbo].[UpdateInstrument] " & vbCrLf & vbCrLf & vbCrLf &
              "	@Symbol nvarchar(100), " & vbCrLf & vbCrLf & vbCrLf &
              "   @SymbolRoot nvarchar(100), " & vbCrLf & vbCrLf & vbCrLf &
              "   @Description nvarchar(100), " & vbCrLf & vbCrLf & vbCrLf &
              "   @Exchange nvarchar(20), " & vbCrLf & vbCrLf & vbCrLf &
              "   @Category int, " & vbCrLf &
              "	@PointValue float, " & vbCrLf &
              "	@MinMove float, " & vbCrLf &
              " @Margin float, " & vbCrLf &
              " @InvestmentType int," & vbCrLf &
              " @BaseCurrency nvarchar(10), " & vbCrLf &
              " @CommissionPerContract float, " & vbCrLf &
              " @CommissionBasisPoints float, " & vbCrLf &
              " @CommissionPerTrade float, " & vbCrLf &
              " @SlippageTickMove int, " & vbCrLf &
              " @SlippageBasisPoints float, " & vbCrLf &
              " @TextFile nvarchar(255), " & vbCrLf &
              " @FirstBarDate datetime, " & vbCrLf &
              " @LastBarDate datetime, " & vbCrLf &
              " @PriceSourceID int, " & vbCrLf &
              " @SessionStartTime int, " & vbCrLf &
              " @SessionEndTime int " & vbCrLf &
              " AS " & vbCrLf &
              "     BEGIN " & vbCrLf &
              " DECLARE @instID int " & vbCrLf &
              " SELECT @instID=ID FROM Instrument WHERE [Name]=@Symbol AND PriceSourceID=@PriceSourceID " & vbCrLf &
              " SET @instID=COALESCE(@instID,-1) " & vbCrLf &
              " IF @instID = -1 " & vbCrLf &
              " BEGIN " & vbCrLf &
              " INSERT INTO Instrument (Modified,[Name],SymbolRoot,Description,Exchange,InstrumentCategory, " & vbCrLf &
              " PointValue,MinMove,Margin,InvestmentType, " & vbCrLf &
              " BaseCurrency,CommissionPerContract,CommissionBasisPoints,CommissionPerTrade,SlippageTickMove,SlippageBasisPoints,TextFile, " & vbCrLf &
              " FirstBarDate,LastBarDate,PriceSourceID,SessionStartTime,SessionEndTime) " & vbCrLf &
              " VALUES (GetDate(),@Symbol,@SymbolRoot,@Description,@Exchange,@Category, " & vbCrLf &
              " @PointValue,@MinMove,@Margin,@InvestmentType, " & vbCrLf &
              " @BaseCurrency,@CommissionPerContract,@CommissionBasisPoints,@CommissionPerTrade,@SlippageTickMove,@SlippageBasisPoints,@TextFile, " & vbCrLf &
              " @FirstBarDate,@LastBarDate,@PriceSourceID,@SessionStartTime,@SessionEndTime); " & vbCrLf &
              " SET @instID = IDENT_CURRENT('Instrument') " & vbCrLf &
              " SET @instID=COALESCE(@instID,-2) " & vbCrLf &
              " End" & vbCrLf &
              " ELSE " & vbCrLf &
              " BEGIN	 " & vbCrLf &
              " UPDATE Instrument  " & vbCrLf &
              " SET Modified = GetDate(),  " & vbCrLf &
              " SymbolRoot=@SymbolRoot, " & vbCrLf &
              " Description=@Description, " & vbCrLf &
              " Exchange=@Exchange, " & vbCrLf &
              " InstrumentCategory=@Category, " & vbCrLf &
              " PointValue=@PointValue, " & vbCrLf &
              " MinMove=@MinMove, " & vbCrLf &
              " Margin=@Margin, " & vbCrLf &
              " InvestmentType=@InvestmentType, " & vbCrLf &
              " BaseCurrency=@BaseCurrency, " & vbCrLf &
              " CommissionBasisPoints=@CommissionBasisPoints,  " & vbCrLf &
              " CommissionPerContract=@CommissionPerContract, " & vbCrLf &
              "  CommissionPerTrade=@CommissionPerTrade, " & vbCrLf &
              " SlippageTickMove=@SlippageTickMove,  " & vbCrLf &
              " SlippageBasisPoints=@SlippageBasisPoints, " & vbCrLf &
              " TextFile=@TextFile, " & vbCrLf &
              " FirstBarDate=@FirstBarDate, " & vbCrLf &
              " LastBarDate=@LastBarDate, " & vbCrLf &
              " PriceSourceID=@PriceSourceID, " & vbCrLf &
              " SessionStartTime=@SessionStartTime, " & vbCrLf &
              " SessionEndTime=@SessionEndTime " & vbCrLf &
              " WHERE ID = @instID; " & vbCrLf &
              " End " & vbCrLf &
              " RETURN @instID; " & vbCrLf &
              "  End "

        Try
            cn.Open()
            Try
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every price source with an ID above 3, leaving IDs 1 to 3. CheckMainUpdate15point0
    ''' calls it just before AddeSignalPriceSource so that IDs 4 to 7 are free for the new inserts.
    ''' </summary>
    Private Sub ClearNewPriceSources()
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdline As String = ""

        Try
            cn.Open()
            Try
                cmdline = "DELETE FROM PriceSources WHERE PriceSourceID > 3"
                Me.ExecuteSqlCeCommand(cn, cmdline)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
#End Region


End Class
