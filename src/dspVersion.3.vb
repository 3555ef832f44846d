' Upgrades the local SQL Server Compact database schema and seed data one version at a time, as
' part of the dspVersion class. Each PerformMainUpdate1p0p1xx routine calls its steps in a fixed
' order and then sets the shared mVersionUpdated flag. It sets the flag once the calls return,
' whatever they did. Most steps open their own SqlCeConnection to the database file under
' dspDirectoryMapper.Instance.DatabaseFileDir, run SQL through ExecuteSqlCeCommand, log and absorb
' any error, and close and dispose the connection in Finally. Currency rows go through
' DatabasePool.Instance(DATABASENAME) instead. Within a version, columns are added before the
' procedures that reference them.
Imports System.Data.SqlServerCe
Imports TradeStudio.DataProviders
Imports pmError
Imports pmError.PexErrorLog
Imports TradeStudio.Utilities
Imports pmInstall
Imports System.IO
Imports pmDataProviderInterface
Imports pmResources
Imports TradeStudio.DataTypes
Imports pmStruct
Imports pmStruct.FiscalYearMonth
Imports System.Runtime.InteropServices
Imports pmCurrencyIf
Imports pmDataSetProviders.Data
Imports pmMessageBoxes
Imports pmUtilities
Imports pmDscp
Imports PMWarehouseIf
Imports pmStruct.Constants
Imports TsShare.Net.Interfaces
Imports TsShare.Net.Interfaces.DataModificationStamp.EnumDc

Partial Public Class dspVersion

    Private Sub createUpdatePriceFileFormatSp()
        ' The connection string is rebuilt from the database directory and DATABASENAME on every
        ' call. Each step in this class follows the same pattern and opens its own connection.
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String = "CREATE PROCEDURE [dbo].[UpdatePriceFileFormat] 
          @FileFormatID int, 
          @FileFormat nvarchar(250), 
          @DateFmt nvarchar(50), 
          @TimeFmt nvarchar(50), 
          @NumberFmt nvarchar(50), 
          @Separator nvarchar(20), 
          @Delimited bit, 
          @FormatDef nvarchar(100) 
AS 
  BEGIN 
    SET NOCOUNT ON; 
    DECLARE @Id int; 
    Set @ID=@FileFormatID; 
    IF @Id = -1 
       BEGIN 
	     -- Insert: 
          INSERT INTO PriceFileFormat (FileFormat, DateFmt, TimeFmt, NumberFmt, Separator, Delimited, FormatDef) 
           VALUES (@FileFormat, @DateFmt, @TimeFmt, @NumberFmt, @Separator, @Delimited, @FormatDef) 
	             SELECT @ID = IDENT_CURRENT('PriceFileFormat') 
               SET @Id=COALESCE(@Id,-1) 
       End 
    Else 
       BEGIN 
	     -- Update: 
          UPDATE PriceFileFormat 
              SET  FileFormat = @FileFormat, DateFmt=@DateFmt,TimeFmt=@TimeFmt,NumberFmt=@NumberFmt, 
	                  Separator=@Separator, Delimited=@Delimited ,FormatDef=@FormatDef 
              WHERE FileFormatID = @Id;  
        End 
    RETURN @Id 
  End"
        ' Any failure, such as the procedure already existing, is logged with the method name and
        ' swallowed. Finally closes and disposes the connection in every case.
        Try
            dbConnection.Open()
            ExecuteSqlCeCommand(dbConnection, sSQL)
        Catch ex As Exception
            PexErrorLog.Write("Error in createUpdatePriceFileFormatSp: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Redefines UpdateInstrumentFirstBarDate so that setting FirstBarDate also stamps Modified
    ''' with the server's current time. An ID that matches no row changes nothing and raises no
    ''' error.
    ''' </summary>
    Private Sub alterUpdateInstrumentFirstBarDateSp()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String = "ALTER PROCEDURE [dbo].[UpdateInstrumentFirstBarDate] 
          @ID int, 
          @FirstBarDate datetime 
AS 
  BEGIN 
	 -- Update: 
      UPDATE Instrument 
          SET Modified = GetDate(), [FirstBarDate] = @FirstBarDate 
          WHERE ID = @Id;  
  End"
        Try
            dbConnection.Open()
            ExecuteSqlCeCommand(dbConnection, sSQL)
        Catch ex As Exception
            PexErrorLog.Write("Error in alterUpdateInstrumentFirstBarDateSp: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Version 1.0.109 upgrade. alterUpdateInstrumentSp and alterInstrumentIndex109 both treat
    ''' Name, PriceSourceID and InstrumentCategory together as an instrument's identity, so the
    ''' procedure's lookup and the unique index agree.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p109()
        alterUpdateInstrumentSp()
        alterInstrumentIndex109()
        updatePriceSourcesTable109()
        alterUpdateStrategySp()

        mVersionUpdated = True
    End Sub

    Private Sub alterUpdateInstrumentSp()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String = "ALTER PROCEDURE [dbo].[UpdateInstrument] 
@Symbol nvarchar(100), 
@SymbolRoot nvarchar(100), 
@Description nvarchar(100), 
@Exchange nvarchar(20), 
@Category int, 
@PointValue float, 
@MinMove float, 
@Margin float, 
@InvestmentType int, 
@BaseCurrency nvarchar(10), 
@CommissionPerContract float, 
@CommissionBasisPoints float, 
@SlippageTickMove int, 
@SlippageBasisPoints float, 
@TextFile nvarchar(255), 
@FirstBarDate datetime, 
@LastBarDate datetime, 
@PriceSourceID int, 
@SessionStartTime int, 
@SessionEndTime int 
AS 
BEGIN 
 DECLARE @instID int 
 SELECT @instID=ID FROM Instrument WHERE [Name]=@Symbol AND PriceSourceID=@PriceSourceID AND InstrumentCategory=@Category 
 SET @instID=COALESCE(@instID,-1) 
 IF @instID = -1 
  BEGIN 
   INSERT INTO Instrument (Modified,[Name],SymbolRoot,Description,Exchange,InstrumentCategory, 
     PointValue,MinMove,Margin,InvestmentType, 
     BaseCurrency,CommissionPerContract,CommissionBasisPoints,SlippageTickMove,SlippageBasisPoints,TextFile, 
     FirstBarDate,LastBarDate,PriceSourceID,SessionStartTime,SessionEndTime) 
   VALUES (GetDate(),@Symbol,@SymbolRoot,@Description,@Exchange,@Category, 
     @PointValue,@MinMove,@Margin,@InvestmentType, 
     @BaseCurrency,@CommissionPerContract,@CommissionBasisPoints,@SlippageTickMove,@SlippageBasisPoints,@TextFile, 
     @FirstBarDate,@LastBarDate,@PriceSourceID,@SessionStartTime,@SessionEndTime); 
   SET @instID = IDENT_CURRENT('Instrument') 
   SET @instID=COALESCE(@instID,-2) 
  End 
 ELSE 
  BEGIN 
   UPDATE Instrument  
     SET Modified = GetDate(),  
         SymbolRoot=@SymbolRoot, 
         Description=@Description, 
         Exchange=@Exchange, 
         InstrumentCategory=@Category, 
         PointValue=@PointValue, 
         MinMove=@MinMove, 
         Margin=@Margin, 
         InvestmentType=@InvestmentType, 
         BaseCurrency=@BaseCurrency, 
         CommissionBasisPoints=@CommissionBasisPoints, 
         CommissionPerContract=@CommissionPerContract, 
         SlippageTickMove=@SlippageTickMove, 
         SlippageBasisPoints=@SlippageBasisPoints, 
         TextFile=@TextFile, 
         FirstBarDate=@FirstBarDate, 
         LastBarDate=@LastBarDate, 
         PriceSourceID=@PriceSourceID, 
         SessionStartTime=@SessionStartTime, 
         SessionEndTime=@SessionEndTime 
     WHERE ID = @instID; 
  End 
 RETURN @instID; 
End "
        Try
            dbConnection.Open()
            ExecuteSqlCeCommand(dbConnection, sSQL)
        Catch ex As Exception
            PexErrorLog.Write("Error in alterUpdateInstrumentSp: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds IX_Instrument as a unique index over Name, PriceSourceID and InstrumentCategory, so
    ''' one symbol may exist once per price source and category.
    ''' </summary>
    Private Sub alterInstrumentIndex109()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String

        sSQL = "DROP INDEX IX_Instrument ON Instrument"
        Try
            dbConnection.Open()
            ' The DROP and the CREATE share one Try. If the DROP throws, for instance because
            ' IX_Instrument does not exist, the CREATE is never reached and only the drop error is
            ' logged.
            ExecuteSqlCeCommand(dbConnection, sSQL)

            sSQL = "CREATE UNIQUE NONCLUSTERED INDEX IX_Instrument ON Instrument 
( 
[Name] Asc, 
[PriceSourceID] ASC,
[InstrumentCategory] Asc  
) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, 
IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            ' If existing rows already repeat a Name, PriceSourceID and InstrumentCategory
            ' combination, this fails and is logged. The table is then left with no IX_Instrument
            ' index, since the old one was already dropped.
            ExecuteSqlCeCommand(dbConnection, sSQL)

        Catch ex As Exception
            PexErrorLog.Write("Error in alterInstrumentIndex109: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Marks every PriceSources row as enabled by setting SourceEnabled to 1; no other column is
    ''' touched.
    ''' </summary>
    Private Sub updatePriceSourcesTable109()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String = ""

        Try
            dbConnection.Open()

            sSQL = "Update PriceSources SET SourceEnabled=1"
            ExecuteSqlCeCommand(dbConnection, sSQL)

        Catch ex As Exception
            PexErrorLog.Write("Error in alterPriceSourcesTable109: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Version 1.0.110 upgrade. The KRatio column must exist before UpdateAnalysis is redefined to
    ''' write it, so alterAnalysisTable110 runs first.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p110()

        alterAnalysisTable110()
        alterUpdateAnalysisSp110()

        updateInstrumentTable110()

        mVersionUpdated = True
    End Sub

    Private Sub alterAnalysisTable110()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String

        sSQL = "Alter Table Analysis ADD KRatio float NULL"
        Try
            dbConnection.Open()

            ' The inner Try logs an ALTER failure, such as KRatio already existing from an earlier
            ' run, without the method-name prefix. The outer handler therefore only sees failures
            ' from opening the connection.
            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write("Error in alterAnalysisTable110: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try

    End Sub

    Private Sub alterUpdateAnalysisSp110()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String = "ALTER PROCEDURE [dbo].[UpdateAnalysis] 
@ID int, 
@Name nvarchar(100), 
@ExecutionID int, 
@TotalReturn float, 
@NumTrades int, 
@AvgTrade float, 
@AvgDrawdown float, 
@MaxDrawdown float, 
@Sharpe float, 
@KRatio float, 
@Description nvarchar(200), 
@Parms nvarchar(2048), 
@MMParms nvarchar(2048), 
@LastBarDate datetime 
AS 
BEGIN 
 DECLARE @aID int 
 SET @aID=COALESCE(@ID,-1) 
 IF @aID > 0 
  BEGIN 
   UPDATE Analysis  
     SET Modified = GetDate(), 
     [Name]=@Name, 
     ExecutionID=@ExecutionID, 
     TotalReturn=@TotalReturn, 
     NumTrades=@NumTrades, 
     AvgTrade=@AvgTrade, 
     AvgDrawdown=@AvgDrawdown, 
     MaxDrawdown=@MaxDrawdown, 
     Sharpe=@Sharpe,  
     KRatio=@KRatio, 
     Description=@Description, 
     Parameters=@Parms, 
     MMParameters=@MMParms, 
     LastBarDate=@LastBarDate 
     WHERE ID = @aID 
  End 
 ELSE 
  BEGIN 
     INSERT INTO Analysis (Modified,[Name],ExecutionID,TotalReturn,NumTrades,AvgTrade,AvgDrawdown, 
     MaxDrawdown,Sharpe,KRatio,Description,Parameters,MMParameters,LastBarDate) 
     VALUES (GetDate(),@Name,@ExecutionID,@TotalReturn,@NumTrades,@AvgTrade,@AvgDrawdown, 
     @MaxDrawdown,@Sharpe,@KRatio,@Description,@Parms,@MMParms,@LastBarDate) 
     SET @aID = IDENT_CURRENT('Analysis') 
     SET @aID=COALESCE(@aID,-2) 
  End 
 RETURN @aID; 
End "
        Try
            dbConnection.Open()
            ExecuteSqlCeCommand(dbConnection, sSQL)
        Catch ex As Exception
            PexErrorLog.Write("Error in alterUpdateAnalysisSp110: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Resets InvestmentType to 0 for instruments whose InstrumentCategory is 0 or 12; rows in
    ''' other categories keep their value.
    ''' </summary>
    Private Sub updateInstrumentTable110()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String = ""

        Try
            dbConnection.Open()
            sSQL = "Update Instrument SET InvestmentType=0 Where InstrumentCategory in (0,12)"
            ExecuteSqlCeCommand(dbConnection, sSQL)
        Catch ex As Exception
            PexErrorLog.Write("Error in updateInstrument110: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Version 1.0.111 upgrade: seeds additional rows into config_Currency.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p111()
        AddCurrencyList111()

        mVersionUpdated = True
    End Sub

    Private Sub AddCurrencyList111()
        ' Each entry is four tab-separated fields: code, description, symbol, and a format string
        ' with a positive section and, after the semicolon, a parenthesised negative section. Each
        ' AddCurrencySymbol call logs its own errors, so one bad entry does not stop the rest. The
        ' outer Catch discards anything else without logging.
        Try
            Dim sCurrency As String

            sCurrency = "ALL" & vbTab & "Albanian Leke" & vbTab & "Lek" & vbTab & "Lek#,##0.00;(Lek#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "BRL" & vbTab & "Brazilian Real" & vbTab & "R$" & vbTab & "R$#,##0.00;(R$#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "CLP" & vbTab & "Chilean Peso" & vbTab & "$" & vbTab & "$#,##0.00;($#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "CYP" & vbTab & "Cyprus Pound" & vbTab & "£C" & vbTab & "£C#,##0.00;(£C#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "CZK" & vbTab & "Czech Koruny" & vbTab & "Kc" & vbTab & "Kc#,##0.00;(Kc#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "DKK" & vbTab & "Denish Kroner" & vbTab & "kr" & vbTab & "kr.#,##0.00;(kr.#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "HKD" & vbTab & "Hong Kong Dollar" & vbTab & "HK$" & vbTab & "HK$#,##0.00;(HK$#,##0.00)"
            AddCurrencySymbol(sCurrency)
            ' Some formats put the symbol after the number, as here with Ft, and others before it.
            ' The string is stored exactly as written.
            sCurrency = "HUF" & vbTab & "Hungarian Forint" & vbTab & "Ft" & vbTab & "#,##0.00 Ft;(#,##0.00 Ft)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "IDR" & vbTab & "Indonesian Rupiah" & vbTab & "Rp" & vbTab & "Rp#,##0.00;(Rp#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "KRW" & vbTab & "South Korea Won" & vbTab & "W" & vbTab & "W#,##0.00;(W#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "LTL" & vbTab & "Lithuanian Litai" & vbTab & "Lt" & vbTab & "#,##0.00 Lt;(#,##0.00 Lt)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "LVL" & vbTab & "Latvian Lati" & vbTab & "Ls" & vbTab & "Ls#,##0.00;(Ls#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "MXN" & vbTab & "Mexican Peso" & vbTab & "$" & vbTab & "$#,##0.00;($#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "MYR" & vbTab & "Malaysian Ringgits" & vbTab & "RM" & vbTab & "RM#,##0.00;(RM#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "NOK" & vbTab & "Norwegian Krone" & vbTab & "kr" & vbTab & "kr#,##0.00;(kr#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "NZD" & vbTab & "New Zealand Dollar" & vbTab & "$" & vbTab & "$#,##0.00;($#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "PHP" & vbTab & "Philippines, Peso" & vbTab & "P" & vbTab & "P#,##0.00;(P#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "PLN" & vbTab & "Polish Zlotych" & vbTab & "zł" & vbTab & "#,##0.00 zł;(#,##0.00 zł)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "SEK" & vbTab & "Swedish Kronor" & vbTab & "kr" & vbTab & "#,##0.00 kr;(#,##0.00 kr)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "SGD" & vbTab & "Singapore Dollar" & vbTab & "$" & vbTab & "$#,##0.00;($#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "SIT" & vbTab & "Slovanian Tolar" & vbTab & "€" & vbTab & "#,##0.00 €;(#,##0.00 €)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "SKK" & vbTab & "Slovakian Koruny" & vbTab & "Sk" & vbTab & "#,##0.00 Sk;(#,##0.00 Sk)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "THB" & vbTab & "Thai Baht" & vbTab & "฿" & vbTab & "฿#,##0.00;(฿#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "TWD" & vbTab & "Taiwan New Dollar" & vbTab & "NT$" & vbTab & "NT$#,##0.00;(NT$#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "VEB" & vbTab & "Venezuela Bolivare" & vbTab & "Bs" & vbTab & "Bs#,##0.00;(Bs#,##0.00)"
            AddCurrencySymbol(sCurrency)
            sCurrency = "ZAR" & vbTab & "South African Rand" & vbTab & "R" & vbTab & "R#,##0.00;(R#,##0.00)"
            AddCurrencySymbol(sCurrency)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Splits one tab-separated entry and inserts it as a non-major currency. The split must give
    ''' exactly four parts. For example, ZAR, South African Rand, R and R#,##0.00;(R#,##0.00) pass,
    ''' while an entry with an extra or missing tab is logged with its full text and skipped.
    ''' </summary>
    Private Sub AddCurrencySymbol(ByRef sCurrency As String)

        Dim sVals As String() = Split(sCurrency, vbTab)

        If sVals.Length <> 4 Then
            PexErrorLog.Write("Unable to Add Currency: Invalid number of colums (" & sCurrency & ")")
            Exit Sub
        End If

        Try
            ' bMajor is passed as False, so every currency added through this overload gets
            ' MajorCurrency=0.
            AddCurrencySymbol(sVals(0), sVals(1), sVals(2), sVals(3), False)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the INSERT by concatenation, doubling each single quote inside the text values so
    ''' they stay within their SQL literals. For example, Cote d'Ivoire Franc is sent as 'Cote
    ''' d''Ivoire Franc'. Database errors are logged and not rethrown.
    ''' </summary>
    Private Sub AddCurrencySymbol(ByRef sName As String, ByRef sDesc As String, ByRef sSymbol As String, ByRef sFormat As String, ByRef bMajor As Boolean)

        Try
            Dim sSQL As String

            sSQL = "INSERT INTO config_Currency (Name,CurrencyDesc,CurrencySymbol,CurrencyFormat,MajorCurrency) "
            Dim iMajor As Integer = 0
            ' MajorCurrency is written as the integer 1 or 0, not as a Boolean literal.
            If bMajor Then iMajor = 1
            sSQL = sSQL & "VALUES ('" & Replace(sName, "'", "''") & "','" & Replace(sDesc, "'", "''") & "','" & Replace(sSymbol, "'", "''") & "','" & Replace(sFormat, "'", "''") & "'," & iMajor.ToString & ")"

            ' Runs through the shared DatabasePool entry for DATABASENAME rather than a private
            ' SqlCeConnection like the schema steps.
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sets CurrencyCulture and AllowPerformanceReporting on every config_Currency row whose Name
    ''' matches, using the same quote doubling as the insert. A name with no row updates nothing and
    ''' raises no error.
    ''' </summary>
    Private Sub UpdateCurrencyCulture(ByRef sName As String, ByRef sCulture As String, ByRef iAllowPerformanceReporting As Integer)

        Try
            Dim sSQL As String

            sSQL = "UPDATE config_Currency Set CurrencyCulture='" & Replace(sCulture, "'", "''") & "', AllowPerformanceReporting=" & iAllowPerformanceReporting.ToString & " WHERE Name='" & Replace(sName, "'", "''") & "'"

            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSQL)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Version 1.0.112 upgrade.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p112()

        ' up the field size
        alterParameterName112()

        mVersionUpdated = True

    End Sub

    ''' <summary>
    ''' Widens the Name column of five parameter tables to nvarchar(100) NOT NULL. Each ALTER has
    ''' its own Try, so a failure on one table is logged and the remaining tables are still altered
    ''' on the same open connection.
    ''' </summary>
    Private Sub alterParameterName112()

        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim sSQL As String = "alter table Portfolio_ConstraintParameter alter column [Name] nvarchar(100) not null"

        Try

            dbConnection.Open()

            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            sSQL = "alter table Strategy_Parameter alter column [Name] nvarchar(100) not null"
            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            sSQL = "alter table StrategyInstance_Parameter alter column [Name] nvarchar(100) not null"
            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            sSQL = "alter table StrategyInstance_MMParameter alter column [Name] nvarchar(100) not null"
            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            sSQL = "alter table SystemGroup_RankingParameter alter column [Name] nvarchar(100) not null"
            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write("Error in alterParameterName112: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Version 1.0.113 upgrade. The Scaling column is added before UpdateSystemGroup is redefined
    ''' to read and write it.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p113()

        alterSystemGroupTable113()
        AlterSpUpdateSystemGroup()

        mVersionUpdated = True

    End Sub

    Private Sub alterSystemGroupTable113()
        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        ' WITH VALUES fills the new column with the default 0 in existing rows, which the NOT NULL
        ' constraint requires.
        Dim sSQL As String = "Alter Table SystemGroup ADD Scaling bit NOT NULL DEFAULT(0) WITH VALUES"

        Try

            dbConnection.Open()

            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write("Error in alterSystemGroupTable113: " & ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try

    End Sub

    Private Sub AlterSpUpdateSystemGroup()

        Dim dbConnection As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, dspVersion.DATABASENAME)))
        Dim cmd As New SqlCeCommand

        Dim sSQL As String = "ALTER PROCEDURE [dbo].[UpdateSystemGroup]

 @SystemGroupID int,
 	@SystemGroupName nvarchar(50),
 	@Compression int,
 	@Minutes int,
 	@RankingComponentID int,
     @RankingCompression int,
     @RankingMinuteBars int,
     @RankingCalcCompression int,
     @RankingCalcMinuteBars int,
     @RankingFilterMethod int,
     @RankingFilterLimit float,
 	@Scaling bit
 AS
         BEGIN
 	DECLARE @sysgrpID int

 	IF @SystemGroupID > 0
 	   SELECT @sysgrpID=ID FROM SystemGroup WHERE ID=@SystemGroupID ;
 	ELSE
 	   SELECT @sysgrpID=ID FROM SystemGroup WHERE [Name]=@SystemGroupName ;

     SET @sysgrpID=COALESCE(@sysgrpID,-1)
 	IF @sysgrpID = -1
 		BEGIN
 			-- Insert:
 			INSERT INTO SystemGroup (Modified,[Name],Compression,Minutes,
 				 RankingComponentID,RankingCompression,RankingMinuteBars,
 				 RankingCalcCompression,RankingCalcMinuteBars,RankingFilterMethod,
 				 RankingFilterLimit,Scaling)
 			VALUES (GetDate(),@SystemGroupName,@Compression,@Minutes,
 				 @RankingComponentID,@RankingCompression,@RankingMinuteBars,
 				 @RankingCalcCompression,@RankingCalcMinuteBars,@RankingFilterMethod,
 				 @RankingFilterLimit,@Scaling);
 			SET @sysgrpID = IDENT_CURRENT('SystemGroup')
 			SET @sysgrpID=COALESCE(@sysgrpID,-2)
                         End
 	ELSE
 		BEGIN	
 			-- Update:
 			UPDATE SystemGroup 
 			SET Modified = GetDate(),
 			    [Name] = @SystemGroupName,
 			    Compression = @Compression,
 		        Minutes=@Minutes,
 				RankingComponentID=@RankingComponentID,
 				RankingCompression=@RankingCompression,
 				RankingMinuteBars=@RankingMinuteBars,
 				RankingCalcCompression=@RankingCalcCompression,
 				RankingCalcMinuteBars=@RankingCalcMinuteBars,
 				RankingFilterMethod=@RankingFilterMethod,
 				RankingFilterLimit=@RankingFilterLimit,
 				Scaling=@Scaling
 			WHERE ID = @sysgrpID; 
                         End
 	RETURN @sysgrpID;
                         End"


        Try

            dbConnection.Open()

            Try
                ExecuteSqlCeCommand(dbConnection, sSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Version 1.0.114 upgrade; mVersionUpdated is set once insertBarIntervals114 returns.
    ''' </summary>
    Private Sub PerformMainUpdate1p0p114()
        insertBarIntervals114()

        mVersionUpdated = True
    End Sub


End Class
