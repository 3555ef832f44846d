' Maintains the SQL Server Compact database through a series of numbered update steps, each run
' through the shared DatabasePool instance for DATABASENAME. One step removes Price rows and their
' .pb data files and then adds a unique index. Other steps drop and add Instrument columns,
' normalise SystemGroup values, and add Config rows. One step writes ConversionRate rows through
' an insert-or-update helper. Another creates the strategy-group tables and must finish before
' ConvertMMToGroupLevel copies per-instance money management parameters up to group level. Most
' steps log failures and carry on; the Price cleanup logs and then rethrows.
Imports System.Data.SqlServerCe

#Region " Version Classes (V to Z) "

Partial Public Class dspVersion

    ''' <summary>
    ''' Upserts one ConversionRate row keyed by ExchangeCurrency, BaseCurrency and PriceSourceID. It
    ''' looks the key up first, then builds either an INSERT or an UPDATE by ID as literal SQL.
    ''' Every text value has its single quotes doubled so the statement stays well formed. Any
    ''' failure is rethrown as a new Exception naming both currencies. The caller's single Try
    ''' therefore stops at the first failing rate.
    ''' </summary>
    Private Sub AddConversionRate(ByVal sToCurrency As String, ByVal sFromCurrency As String, ByVal sSymbol As String, _
                                  ByVal bInverse As Boolean, Optional ByVal sSymbol2 As String = "", Optional ByVal bInverse2 As Boolean = False, Optional ByVal iPriceSourceID As Integer = 1)
        Try
            ' Holds the key lookup. A Nothing result means no row exists for this key, so the
            ' insert branch is taken.
            Dim sSQL As String = "SELECT ID FROM ConversionRate WHERE ExchangeCurrency='" & Replace(sToCurrency, "'", "''") & "' AND BaseCurrency='" & Replace(sFromCurrency, "'", "''") & "' AND PriceSourceID=" & iPriceSourceID.ToString
            Dim objVal As Object = pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteScalar(sSQL)
            Dim iID As Integer

            If IsNothing(objVal) Then
                'Couldn't find this id add it
                sSQL = "INSERT INTO ConversionRate (Modified,ExchangeCurrency,BaseCurrency,Symbol,Inverse,"
                ' The Symbol2 and Inverse2 columns are named only when a second symbol is given.
                ' An insert without one leaves those columns at whatever the table defaults them
                ' to.
                If sSymbol2 <> "" Then
                    sSQL += "Symbol2,Inverse2,"
                End If
                sSQL += "PriceSourceID) "
                ' GetDate() stamps Modified on the database side. For example,
                ' ("USD","EUR","EURUSD",True) produces VALUES
                ' (GetDate(),'USD','EUR','EURUSD',1,1).
                sSQL += "VALUES (GetDate(),'" & Replace(sToCurrency, "'", "''") & "','" & Replace(sFromCurrency, "'", "''") & "','" & Replace(sSymbol, "'", "''") & "',"
                If bInverse Then
                    sSQL += "1,"
                Else
                    sSQL += "0,"
                End If
                ' bInverse2 is written only alongside a non-empty sSymbol2. Without a second
                ' symbol, the flag is ignored whatever its value.
                If sSymbol2 <> "" Then
                    sSQL += "'" & Replace(sSymbol2, "'", "''") & "',"
                    If bInverse2 Then
                        sSQL += "1,"
                    Else
                        sSQL += "0,"
                    End If
                End If
                sSQL += iPriceSourceID.ToString & ")" 'price source id
            Else
                'Update
                iID = CType(objVal, Int32)
                ' The update rewrites every column, including the key columns, with the same
                ' values used for the lookup. The WHERE clause uses the ID found above.
                sSQL = "Update ConversionRate SET Modified = GetDate(), ExchangeCurrency='" & Replace(sToCurrency, "'", "''") & "',"
                sSQL += "BaseCurrency='" & Replace(sFromCurrency, "'", "''") & "',Symbol='" & Replace(sSymbol, "'", "''") & "', Inverse="
                If bInverse Then
                    sSQL += "1,"
                Else
                    sSQL += "0,"
                End If
                If sSymbol2 <> "" Then
                    sSQL += "Symbol2='" & Replace(sSymbol2, "'", "''") & "',Inverse2="
                    If bInverse2 Then
                        sSQL += "1,"
                    Else
                        sSQL += "0,"
                    End If
                Else
                    ' Unlike the insert branch, an update with no second symbol explicitly clears
                    ' Symbol2 and Inverse2 to Null. A row that previously had a second symbol
                    ' loses it.
                    sSQL += "Symbol2=Null," & sSymbol2 & "Inverse2=Null,"
                End If
                sSQL += "PriceSourceID=" & iPriceSourceID.ToString & " "
                sSQL += "WHERE ID = " & iID.ToString
            End If
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
        Catch ex As Exception
            Throw New Exception("Error performing Database Update Version 2.0.169 - Unable to add conversion rate for " & sToCurrency & ", " & sFromCurrency & ": " & ex.Message)
        End Try
    End Sub

    'Clean Database
    Private Sub PerformMainUpdate2p0p170()
        ' Finds every (InstrumentId, Compression, Minutes, VolumeType) combination with more than
        ' one Price row. It then deletes Price rows and their data files so that a unique index on
        ' those four columns can be created. Errors are logged and rethrown, unlike most other
        ' update steps.
        Dim sSQL As String = ""
        Dim iInstrumentID As Integer = 0
        Dim colInstrumentIds As New List(Of Integer)
        Dim iPriceID As Integer = 0
        Dim colPriceIds As New List(Of Integer)

        Try
            sSQL = "SELECT COUNT(Id) AS Expr1, InstrumentId, Compression, Minutes, VolumeType "
            sSQL &= "FROM Price GROUP BY InstrumentId, Compression, Minutes, VolumeType HAVING COUNT(Id) > 1"

            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteReader(sSQL, _
                             Function(dr As IDataReader) As Boolean
                                 ' Column 0 is the COUNT (Expr1), so index 1 is InstrumentId. An
                                 ' instrument with several duplicated combinations is added once
                                 ' per combination.
                                 colInstrumentIds.Add(CInt(dr(1)))
                                 Return True
                             End Function)
            For Each iInstrumentID In colInstrumentIds
                ' Selects every Price Id for the instrument, not only the rows in the duplicated
                ' combination. Each of those Ids is then passed to ClearDuplicatePrices.
                sSQL = "SELECT Id FROM Price Where InstrumentId = " & CStr(iInstrumentID)
                pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteReader(sSQL, _
                             Function(dr As IDataReader) As Boolean
                                 colPriceIds.Add(CInt(dr.Item(0)))
                                 Return True
                             End Function)
            Next
            For Each iPriceID In colPriceIds
                ClearDuplicatePrices(iPriceID)
            Next

            ' Runs after the deletions. If rows with the same four values still remain, CREATE
            ' UNIQUE INDEX fails and the Catch below logs and rethrows.
            sSQL = "CREATE UNIQUE INDEX IX_ICMV ON Price (InstrumentID, " & _
                             " Compression, Minutes, VolumeType)"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error clearing duplicate price records: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes one Price row and then its data file. Each step has its own Try, so the file is
    ''' still attempted when the row delete fails. Failures are only logged, never thrown.
    ''' </summary>
    Private Sub ClearDuplicatePrices(iPriceID As Integer)
        Dim sSQL As String
        Dim sPriceFilePath As String

        sSQL = "DELETE FROM Price WHERE id = " & iPriceID.ToString
        Try
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Unable to delete price with id " & iPriceID.ToString & " - " & ex.Message)
        End Try

        'Now delete the corresponding file
        sPriceFilePath = mInstallDataPath & "DataFiles\" & "pex-" & iPriceID & ".pb"
        Try
            If System.IO.File.Exists(sPriceFilePath) Then
                System.IO.File.Delete(sPriceFilePath)
            Else
                pmError.PexErrorLog.Write("Price file with id " & iPriceID.ToString & " does not exist.")
            End If
        Catch ex As Exception
            pmError.PexErrorLog.Write("Unable to delete price file with id " & iPriceID.ToString & " - " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the eight session start/end columns on Instrument with a single nullable
    ''' RegularSession text column.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p171()
        Dim sSQL As String = ""
        Try
            ' All statements share one Try. If one drop fails, for example because the column is
            ' already gone, the remaining drops and the RegularSession add are skipped and only a
            ' log entry is written.
            sSQL = "Alter Table Instrument Drop Column SessionStartTime0 "
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Drop Column SessionStartTime1 "
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Drop Column SessionStartTime2 "
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Drop Column SessionStartTime3 "
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Drop Column SessionEndTime0 "
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Drop Column SessionEndTime1 "
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Drop Column SessionEndTime2 "
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Drop Column SessionEndTime3"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table Instrument Add RegularSession nvarchar(300) NULL"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.171: " & ex.Message)
        End Try
    End Sub

    Private Sub PerformMainUpdate2p0p172()
        Try
            Dim sSQL As String

            ' Moves every SystemGroup row with VolumeType 0 to VolumeType 1. Rows with other
            ' values are untouched.
            sSQL = "Update SystemGroup Set VolumeType=1 Where VolumeType=0"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.172: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Seeds ConversionRate through AddConversionRate in the order listed. Each call takes the
    ''' exchange currency, base currency, symbol and inverse flag, optionally followed by a second
    ''' symbol and its flag.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p173()
        Dim fullPath As String
        Dim cnDB As SqlCeConnection
        Dim cmd As SqlCeCommand

        fullPath = System.IO.Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)
        cnDB = New SqlCeConnection(ConnectString(fullPath))
        cmd = New SqlCeCommand
        Try
            ' Because every call sits in one Try, the first exception skips all later rates. The
            ' exception is logged, not rethrown.
            AddConversionRate("USD", "EUR", "EURUSD", True)

            ' A call with a second symbol but no sixth argument stores Inverse2 as 0. Here the row
            ' is HKD/AUD with Symbol AUDUSD, Inverse 0, Symbol2 USDHKD and Inverse2 0.
            AddConversionRate("HKD", "AUD", "AUDUSD", False, "USDHKD")
            AddConversionRate("HKD", "DKK", "USDDKK", True, "USDHKD")
            AddConversionRate("HKD", "CAD", "USDCAD", True, "USDHKD")
            AddConversionRate("HKD", "CHF", "USDCHF", True, "USDHKD")
            AddConversionRate("HKD", "EUR", "EURUSD", False, "USDHKD")
            AddConversionRate("HKD", "GBP", "GBPUSD", False, "USDHKD")
            AddConversionRate("HKD", "JPY", "USDJPY", True, "USDHKD")
            AddConversionRate("HKD", "MXN", "USDMXN", True, "USDHKD")
            AddConversionRate("HKD", "NOK", "USDNOK", True, "USDHKD")
            AddConversionRate("HKD", "NZD", "NZDUSD", False, "USDHKD")
            AddConversionRate("HKD", "SEK", "USDSEK", True, "USDHKD")
            AddConversionRate("HKD", "SGD", "USDSGD", True, "USDHKD")
            AddConversionRate("HKD", "USD", "USDHKD", False)

            AddConversionRate("CAD", "AUD", "AUDCAD", False)
            AddConversionRate("CAD", "EUR", "EURCAD", False)
            AddConversionRate("CAD", "CHF", "CADCHF", True)
            AddConversionRate("CAD", "DKK", "USDDKK", True, "USDCAD")
            AddConversionRate("CAD", "GBP", "GBPCAD", False)
            AddConversionRate("CAD", "HKD", "USDHKD", True, "USDCAD")
            AddConversionRate("CAD", "JPY", "CADJPY", True)
            AddConversionRate("CAD", "MXN", "USDMXN", True, "USDCAD")
            AddConversionRate("CAD", "NOK", "USDNOK", True, "USDCAD")
            AddConversionRate("CAD", "NZD", "NZDCAD", False)
            AddConversionRate("CAD", "PLN", "EURPLN", True, "EURCAD")
            AddConversionRate("CAD", "SEK", "USDSEK", True, "USDCAD")
            AddConversionRate("CAD", "SGD", "USDSGD", True, "USDCAD")
            AddConversionRate("CAD", "USD", "USDCAD", False)

            AddConversionRate("CHF", "AUD", "AUDCHF", False)
            AddConversionRate("CHF", "CAD", "CADCHF", False)
            AddConversionRate("CHF", "JPY", "CHFJPY", True)
            AddConversionRate("CHF", "DKK", "USDDKK", True, "USDCHF")
            AddConversionRate("CHF", "EUR", "EURCHF", False)
            AddConversionRate("CHF", "GBP", "GBPCHF", False)
            AddConversionRate("CHF", "HKD", "USDHKD", True, "USDCHF")
            AddConversionRate("CHF", "MXN", "USDMXN", True, "USDCHF")
            AddConversionRate("CHF", "NOK", "USDNOK", True, "USDCHF")
            AddConversionRate("CHF", "NZD", "NZDCHF", False)
            AddConversionRate("CHF", "PLN", "EURPLN", True, "EURCHF")
            AddConversionRate("CHF", "SEK", "USDSEK", True, "USDCHF")
            AddConversionRate("CHF", "SGD", "USDSGD", True, "USDCHF")
            AddConversionRate("CHF", "USD", "USDCHF", False)

            AddConversionRate("GBP", "AUD", "GBPAUD", True)
            AddConversionRate("GBP", "CAD", "GBPCAD", True)
            AddConversionRate("GBP", "CHF", "GBPCHF", True)
            AddConversionRate("GBP", "JPY", "GBPJPY", True)
            ' Here both flags are passed explicitly, giving GBP/DKK with Symbol USDDKK, Inverse 1,
            ' Symbol2 GBPUSD and Inverse2 1.
            AddConversionRate("GBP", "DKK", "USDDKK", True, "GBPUSD", True)
            AddConversionRate("GBP", "EUR", "EURGBP", False)
            AddConversionRate("GBP", "HKD", "USDHKD", True, "GBPUSD", True)
            AddConversionRate("GBP", "MXN", "USDMXN", True, "GBPUSD", True)
            AddConversionRate("GBP", "NOK", "USDNOK", True, "GBPUSD", True)
            AddConversionRate("GBP", "NZD", "GBPNZD", True)
            AddConversionRate("GBP", "PLN", "EURPLN", True, "EURGBP")
            AddConversionRate("GBP", "SEK", "USDSEK", True, "GBPUSD", True)
            AddConversionRate("GBP", "SGD", "SGDJPY", False, "GBPUSD", True)
            AddConversionRate("GBP", "USD", "GBPUSD", True)

            AddConversionRate("AUD", "GBP", "GBPAUD", False)
            AddConversionRate("AUD", "CAD", "AUDCAD", True)
            AddConversionRate("AUD", "CHF", "AUDCHF", True)
            AddConversionRate("AUD", "JPY", "AUDJPY", True)
            AddConversionRate("AUD", "DKK", "USDDKK", True, "AUDUSD", True)
            AddConversionRate("AUD", "EUR", "EURAUD", False)
            AddConversionRate("AUD", "HKD", "USDHKD", True, "AUDUSD", True)
            AddConversionRate("AUD", "MXN", "USDMXN", True, "AUDUSD", True)
            AddConversionRate("AUD", "NOK", "USDNOK", True, "AUDUSD", True)
            AddConversionRate("AUD", "NZD", "AUDNZD", True)
            AddConversionRate("AUD", "PLN", "EURPLN", True, "EURAUD")
            AddConversionRate("AUD", "SEK", "USDSEK", True, "AUDUSD", True)
            AddConversionRate("AUD", "SGD", "SGDJPY", False, "AUDUSD", True)
            AddConversionRate("AUD", "USD", "AUDUSD", True)

            AddConversionRate("NZD", "AUD", "AUDNZD", False)
            AddConversionRate("NZD", "CAD", "NZDCAD", True)
            AddConversionRate("NZD", "CHF", "NZDCHF", True)
            AddConversionRate("NZD", "JPY", "NZDJPY", True)
            AddConversionRate("NZD", "DKK", "USDDKK", True, "NZDUSD", True)
            AddConversionRate("NZD", "EUR", "EURNZD", False)
            AddConversionRate("NZD", "HKD", "USDHKD", True, "NZDUSD", True)
            AddConversionRate("NZD", "MXN", "USDMXN", True, "NZDUSD", True)
            AddConversionRate("NZD", "NOK", "USDNOK", True, "NZDUSD", True)
            AddConversionRate("NZD", "GBP", "GBPNZD", False)
            AddConversionRate("NZD", "PLN", "EURPLN", True, "EURNZD")
            AddConversionRate("NZD", "SEK", "USDSEK", True, "NZDUSD", True)
            AddConversionRate("NZD", "SGD", "SGDJPY", False, "NZDUSD", True)
            AddConversionRate("NZD", "USD", "NZDUSD", True)

        Catch ex As Exception
            pmError.PexErrorLog.Write(ex.Message)
        Finally
            cmd.Dispose()
            cnDB.Dispose()
        End Try
    End Sub

    'Create the strategy group tables for money management and reference series: reference instruments, reference instruments per trading instrument and money management parameters
    Private Sub PerformMainUpdate2p0p174()
        ' Each table declares its own primary key constraint name.
        Dim sSQL As String = "CREATE TABLE [StrategyGroup_ReferenceInstrument]([StrategyGroupId] [int] NOT NULL,[DataIndex] [int] NOT NULL,[InstrumentID] [int] NOT NULL,[UseTradingInstrument] [bit] NULL,[OverrideDefaultInterval] [bit] NULL,[Compression] [int] NOT NULL,[Minutes] [int] NOT NULL, CONSTRAINT PK_StrategyGroup_ReferenceInstrument PRIMARY KEY ( StrategyGroupId, DataIndex))"
        ' Table creation, the MMType column and the Set MMType=0 default must all complete before
        ' ConvertMMToGroupLevel. That method updates MMType and inserts into
        ' StrategyGroup_MMParameter. Any failure skips every later statement, including both
        ' conversion calls.
        Try
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "CREATE TABLE [StrategyGroup_RefInstPerTradingInst]([StrategyGroupId] [int] NOT NULL,[DataIndex] [int] NOT NULL,[TradingInstrumentID] [int] NOT NULL,[ReferenceInstrumentID] [int] NOT NULL,[UseDefault] [bit] NULL, CONSTRAINT PK_StrategyGroup_RefInstPerTradingInst PRIMARY KEY ( StrategyGroupId, DataIndex, TradingInstrumentID))"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "Alter Table SystemGroup "
            sSQL &= "Add MMType Int NULL"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            ' Gives every existing SystemGroup row MMType 0. Groups whose instances carry money
            ' management get a non-zero type later, in ConvertMMToGroupLevel.
            sSQL = "Update SystemGroup "
            sSQL &= "Set MMType=0"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            sSQL = "CREATE TABLE [StrategyGroup_MMParameter]([StrategyGroupId] [int] NOT NULL,[Name] [nvarchar](100) NOT NULL,[Descr] [nvarchar](100) NOT NULL,[ParamType] [int] NOT NULL,[AllowValuePerSymbol] [bit] NULL,[DefaultValue] [nvarchar](100) NOT NULL,[InstanceValue] [nvarchar](100) NOT NULL, CONSTRAINT PK_StrategyGroup_MMParameter PRIMARY KEY ( StrategyGroupId, Name))"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

            ConvertMMToGroupLevel()
            ConvertRefDataToGroupLevel()

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error creating Strategy Group Money Management and Reference Series: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each INSERT has no column list, so its two values must match Config's columns in order. If a
    ''' row fails, the second insert is skipped when the first one throws.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p175()
        'Add two new AppSettings for handling break through orders
        Try
            Dim sSQL As String

            sSQL = "INSERT INTO [Config] VALUES('BreakThroughLimit', 'False')"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
            sSQL = "INSERT INTO [Config] VALUES('ForceReversal', 'False')"
            pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error adding default config values (update 2.0.175): " & ex.Message)
        End Try
    End Sub

    ' We need to convert the MM settings to Group Level.
    Private Sub ConvertMMToGroupLevel()
        ' Copies money management parameters from strategy instances (MMType > 0) up to their
        ' SystemGroup. It relies on the query's ordering by group, then instance, then parameter
        ' name. lastGroupId starts at -1 so that the first row always counts as a new group.
        Dim sSQL As String
        Dim cmd As SqlCeCommand = Nothing
        Dim ds As System.Data.DataSet
        Dim lastGroupId As Integer = -1
        Dim lastSIId As Integer = -1
        Dim sInsertSQL As String

        Try
            sSQL = "SELECT StrategyInstance_MMParameter.*, StrategyInstance.MMType, SystemGroup_StrategyInstance.SystemGroupId "
            sSQL &= "FROM StrategyInstance INNER JOIN "
            sSQL &= "SystemGroup_StrategyInstance ON StrategyInstance.Id = SystemGroup_StrategyInstance.StrategyInstanceId INNER JOIN "
            sSQL &= "SystemGroup ON SystemGroup_StrategyInstance.SystemGroupId = SystemGroup.Id INNER JOIN "
            sSQL &= "StrategyInstance_MMParameter ON StrategyInstance.Id = StrategyInstance_MMParameter.StrategyInstanceId "
            sSQL &= "WHERE (StrategyInstance.MMType > 0) "
            sSQL &= "ORDER BY SystemGroup_StrategyInstance.SystemGroupId, StrategyInstance_MMParameter.StrategyInstanceId, StrategyInstance_MMParameter.Name"

            ' One row per parameter per instance in a group. Instances with MMType 0, or with no
            ' parameters, produce no rows.
            ds = pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteDataSet(sSQL, "MMParms")

            sInsertSQL = "Insert INTO StrategyGroup_MMParameter (StrategyGroupID, Name, Descr, ParamType, AllowValuePerSymbol, DefaultValue, InstanceValue) "
            sInsertSQL &= "Values(@StrategyGroupID, @Name, @Descr, @ParamType, @AllowValuePerSymbol, @DefaultValue, @InstanceValue)"

            For Each drRow As System.Data.DataRow In ds.Tables(0).Rows
                Dim iMMType As Integer = GetDBInteger(drRow, "MMType")
                Dim iSystemGroupId As Integer = GetDBInteger(drRow, "SystemGroupId")

                ' On the first row of each group, this block writes that row's MMType to the
                ' group. It then rebuilds the parameterised insert command and records the group's
                ' first instance Id in lastSIId.
                If iSystemGroupId <> lastGroupId Then
                    lastGroupId = iSystemGroupId
                    'We need to set the system group setting
                    Try
                        ' We take the MM type from the first strategy instance (each one shoul have the same).
                        pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("Update SystemGroup Set MMType=" & iMMType.ToString & " WHERE ID=" & iSystemGroupId.ToString)

                        ' The previous group's command is disposed before it is replaced. The
                        ' Finally block disposes the last one.
                        If cmd IsNot Nothing Then cmd.Dispose()

                        cmd = New SqlCeCommand(sInsertSQL)
                        cmd.Parameters.Add("@StrategyGroupID", SqlDbType.Int)
                        cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                        cmd.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
                        cmd.Parameters.Add("@ParamType", SqlDbType.Int)
                        cmd.Parameters.Add("@AllowValuePerSymbol", SqlDbType.Bit)
                        cmd.Parameters.Add("@DefaultValue", SqlDbType.NVarChar, 100)
                        cmd.Parameters.Add("@InstanceValue", SqlDbType.NVarChar, 100)
                        lastSIId = GetDBInteger(drRow, "StrategyInstanceId")
                    Catch ex As Exception
                        pmError.PexErrorLog.Write(ex.Message)
                    End Try
                End If
                If CInt(drRow("StrategyInstanceId")) = lastSIId Then
                    Try
                        cmd.Parameters("@StrategyGroupID").Value = iSystemGroupId
                        cmd.Parameters("@Name").Value = GetDBString(drRow, "Name")
                        cmd.Parameters("@Descr").Value = GetDBString(drRow, "Descr")
                        cmd.Parameters("@ParamType").Value = GetDBInteger(drRow, "ParamType")
                        ' Any non-zero AllowValuePerSymbol is stored as bit 1, and 0 stays 0.
                        If GetDBInteger(drRow, "AllowValuePerSymbol") = 0 Then
                            cmd.Parameters("@AllowValuePerSymbol").Value = 0
                        Else
                            cmd.Parameters("@AllowValuePerSymbol").Value = 1
                        End If
                        cmd.Parameters("@DefaultValue").Value = GetDBString(drRow, "DefaultValue")
                        cmd.Parameters("@InstanceValue").Value = GetDBString(drRow, "InstanceValue")

                        ' Each insert has its own Try, so one failing parameter is logged and the
                        ' loop continues with the next row.
                        pmDataSetProviders.Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(cmd)
                    Catch ex As Exception
                        pmError.PexErrorLog.Write(ex.Message)
                    End Try
                End If

            Next

        Catch ex As Exception
            pmError.PexErrorLog.Write(ex.Message)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

    End Sub

End Class

#End Region ' Version Classes
