Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports pmDataSetProviders

''' <summary>
''' Plays the host program's part: points the platform's folders at a folder, puts the database files
''' in place as the installer did on Windows, then calls a few jobs of the library and prints what
''' came back.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        ' The first argument names the root folder; without one a pmExample folder under the
        ' system temp path is used, and GetFullPath turns a relative argument into an absolute
        ' one.
        Dim root As String = Path.GetFullPath(If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "pmExample")))
        ' Set before the directory mapper is fetched and before any provider is created, so every
        ' step below runs against this one root.
        Environment.SetEnvironmentVariable("PM_PLATFORM_ROOT", root)

        Dim folders As dspDirectoryMapper = dspDirectoryMapper.Instance()
        folders.CreateDataDirectories()
        Console.WriteLine("Platform root:     " & root)
        Console.WriteLine("Program folder:    " & folders.TSProgramDir)
        Console.WriteLine("Database folder:   " & folders.DatabaseFileDir)
        Console.WriteLine("Results folder:    " & folders.DatabaseResultsDir)
        Console.WriteLine("Components folder: " & folders.ComponentDir)
        Console.WriteLine("Log folder:        " & folders.LogDir)
        Console.WriteLine("Temp folder:       " & folders.TempDir)
        Console.WriteLine("Custom lists:      " & folders.TSCustomListDir)

        ' Only a missing pmDB.sdf triggers installation, so a second run on the same root keeps
        ' the data of earlier runs; the result template is installed in the same step.
        If Not File.Exists(Path.Combine(folders.DatabaseFileDir, "pmDB.sdf")) Then
            Install(folders.DatabaseFileDir, "pmDB")
            Install(folders.DatabaseFileDir, "pmResultDBTemplate")
        End If
        ' The handler prints each update message while CheckDBUpdates runs, and Using disposes the
        ' version provider afterwards.
        Using version As New dspVersion()
            AddHandler version.ApplyingDBUpdate, Sub(source, message) Console.WriteLine("ApplyingDBUpdate:  '{0}' '{1}'", source, message)
            version.CheckDBUpdates()
        End Using
        ' The callback prints the Version table row by row and returns True for each row.
        Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader("SELECT * FROM Version",
            Function(row)
                Console.WriteLine("Database version:  {0}.{1}.{2} {3}", row("MajorVersionNumber"), row("MinorVersionNumber"), row("ReleaseNumber"), row("Descr"))
                Return True
            End Function)

        Dim config As New dspConfig()
        ' The value is written and then read back through the same config provider to show the
        ' round trip.
        config.SetInfoValue("PeriodsToPrint", "60")
        Console.WriteLine("PeriodsToPrint:    " & CStr(config.GetInfoValue("PeriodsToPrint")))

        Dim instruments As New dspInstrument
        ' Add returns the new instrument's ID, which the price record and the bar file below are
        ' keyed by.
        Dim instrumentID As Integer = instruments.Add(New pmStruct.pmData.InstrumentRecord With {.Symbol = "IBM", .Description = "IBM", .Exchange = "NYSE", .InstrumentCategory = 2,
            .BaseCurrency = "USD", .PointValue = 1, .MinMove = 0.01, .PriceSourceID = 1, .RegularSession = "10930011600"})
        Dim prices As New dspPrice
        Dim priceID As Integer = prices.AddPrice(instrumentID, New Date(2024, 1, 2), New Date(2024, 1, 4), 3, 0, 1, False)
        ' Bars can only be appended between CreatePriceFile and ClosePriceFile. Each of the three
        ' days closes one point higher: 100.5, 101.5 and 102.5.
        Using bars As New PriceBar(priceID)
            bars.CreatePriceFile()
            For day As Integer = 0 To 2
                bars.AppendBar(New Date(2024, 1, 2).AddDays(day), 100, 101, 99, 100.5 + day, 1000, 0)
            Next
            bars.ClosePriceFile()
        End Using
        Dim firstBar, lastBar As Date
        ' firstBar and lastBar are filled by the call and printed as the span of the bars just
        ' written.
        prices.GetAvailablePrices(priceID, firstBar, lastBar)
        Console.WriteLine("Bars of {0}:       {1:yyyy-MM-dd} - {2:yyyy-MM-dd}", instruments.InstrumentByID(instrumentID).Symbol, firstBar, lastBar)

        Dim lists As New dspInstrumentList
        ' ID -1 marks a new list and QuadaRoCustom is type 1. Its members are then saved by the
        ' list's name as Symbol and Exchange pairs.
        Dim listID As Integer = lists.Add(New InstrumentListRecord With {.ID = -1, .Name = "Example list", .Type = dspBase.enumSymbolListTypes.QuadaRoCustom})
        Dim members As New DataTable
        members.Columns.Add("Symbol")
        members.Columns.Add("Exchange")
        members.Rows.Add("IBM", "NYSE")
        lists.SaveCustomList("Example list", members)

        ' The platform's strategy, as its warehouse lists it.
        Directory.CreateDirectory(folders.TSWarehouseDataDir)
        ' The warehouse file is written under the same name as the strategy record saved next.
        File.WriteAllLines(Path.Combine(folders.TSWarehouseDataDir, "Demo strategy.txt"), {"Flags=Verified Buy Sell"})
        Dim strategy As New dspStrategy
        strategy.SetStrategy(New pmStruct.pmData.StrategyRecord With {.Name = "Demo strategy", .Type = "EasyLanguage", .Version = "TS 8 or above", .EasyLanguage = ""}, Nothing)
        strategy.SaveDetails(prompt:=False)
        Dim instance As New dspStrategyInstance
        ' The instance is built from strategy.DetailId, so SaveDetails must run first.
        instance.NewStrategyInstance("Demo strategy", strategy.DetailId)
        Dim group As New dspSystemGroup
        group.StrategyInstanceIDs = {instance.DetailId}
        group.InstrumentListIDs = {listID}
        ' The instance and list IDs must be set before Save. Compression 3 is Daily in dspBase's
        ' compression table.
        group.Save(New pmStruct.pmData.SystemGroupRecord With {.Name = "Demo group", .Compression = 3, .AssetClass = 3, .VolumeType = 1})
        ' Rereading the saved group makes its name and status come from the stored record.
        group.LoadDetails(group.DetailId, forceReload:=True)
        Console.WriteLine("Strategy group:    " & group.DetailName & ", status " & group.GetStatus().ToString())

        Dim portfolio As New dspPortfolio
        ' Resets DetailId to -1 so that Add stores a new portfolio rather than changing the
        ' current one.
        portfolio.InitializeCurrentRecord()
        portfolio.SystemGroupIDs = {group.DetailId}
        Dim portfolioID As Integer = portfolio.Add(New pmStruct.pmData.PortfolioRecord With {.ID = -1, .Name = "Example portfolio", .Currency = "USD"})
        Dim portfolioFile As String = Path.Combine(root, "Example.pmp")
        Dim share As New dspPortfolioShare
        ' The portfolio is exported to a file and imported again. Load returns the name and ID
        ' through its ByRef arguments, and an empty message counts as success.
        share.Save(portfolioID, portfolioFile, "4.3.1")
        Dim importedName As String = Nothing
        Dim importedID As Integer
        Dim importMessage As String = share.Load(portfolioFile, importedName, importedID, share.GetVersion(portfolioFile))
        share.Dispose()
        Console.WriteLine("Imported portfolio: {0} (ID {1}) {2}", importedName, importedID, If(importMessage = "", "OK", importMessage))

        ' Reloaded so that the execution sees the portfolio together with its strategy group.
        portfolio.LoadDetails(portfolioID, forceReload:=True)
        Dim execution As New dspExecution(portfolio)
        execution.InitializeCurrentRecord()
        execution.DetailName = "Example run"
        execution.Description = "Example run"
        execution.Portfolio = portfolioID
        ' Saving first gives the execution its DetailId before PrepareExecution and before the
        ' analysis refers to it.
        execution.SaveDetails(prompt:=False)
        execution.PrepareExecution(portfolio.GetAllStrategyParameters(), portfolio.MoneyManagementParameters, portfolio.RankingParameters,
                                   portfolio.PortfolioParameters, portfolio.Instruments, Nothing, Nothing)
        Dim run As pmStruct.pmData.PortfolioExecutionRecord = execution.GetPortfolioExecutionRecord()
        Console.WriteLine("Execution {0}:      portfolio {1} '{2}', {3} iteration(s)", execution.DetailId, run.PortfolioID, run.Name, run.ParameterIterations)
        Console.WriteLine("Strategy groups:   " & String.Join(",", execution.GetExecSystemGroupIDS()))

        ' The engine's part: a few made-up trades and their equity curve, then the analysis is saved.
        Dim analysis As New dspAnalysis()
        ' The starting equity of 100000 is also the base the curve rows below are measured from.
        analysis.AddNew(execution.DetailId, "Example report", 100000, False, "USD", "$", "en-US", "", "")
        Dim profits As Double() = {500, -200, 800}
        Dim curve As New DataTable("EquityCurve")
        curve.Columns.Add("EquityDate", GetType(Date))
        For Each column As String In {"AmtChg", "PctChg", "PctFromPrev", "Equity", "Cash", "EqOpenNet", "EqOpenLong", "EqOpenShort", "EqOpenGross", "EqOpenProfit"}
            curve.Columns.Add(column, GetType(Double))
        Next
        Dim equity As Double = 100000
        Using writer As dspTradesWriter = analysis.CreateTradesWriter()
            For i As Integer = 0 To profits.Length - 1
                Dim day As Date = New Date(2024, 1, 2).AddDays(i)
                writer.SaveTrade(New pmStruct.pmData.TradeRecord With {.TradeNumber = i + 1, .TradeDate = day, .SignalDate = day, .Symbol = "IBM", .Profit = profits(i),
                                 .TradeTypeDesc = "", .StrategyName = "", .SubStrategy = "", .WinLoss = "", .MoneyManagementType = "", .MoneyManagement = "", .Constraint = ""})
                equity += profits(i)
                ' Profits 500, -200 and 800 give equity 100500, 100300 and 101100, AmtChg 500, 300
                ' and 1100, and PctChg 0.005, 0.003 and 0.011. PctFromPrev divides each profit by
                ' the equity before it: 500/100000, -200/100500 and 800/100300. Cash equals equity
                ' and the open-equity columns stay 0.
                curve.Rows.Add(day, equity - 100000, (equity - 100000) / 100000, profits(i) / (equity - profits(i)), equity, equity, 0, 0, 0, 0, 0)
            Next
        End Using
        Dim summary As New DataTable("Summary")
        summary.Columns.Add("FieldID", GetType(Integer))
        summary.Columns.Add("Value", GetType(String))
        ' The values are 1100, 3 and 366.666…; the invariant culture keeps the decimal point
        ' regardless of the user's settings.
        summary.Rows.Add(1000, profits.Sum().ToString(Globalization.CultureInfo.InvariantCulture))
        summary.Rows.Add(1005, profits.Length.ToString())
        summary.Rows.Add(1009, profits.Average().ToString(Globalization.CultureInfo.InvariantCulture))
        analysis.TableEquity = curve
        analysis.SetTradeResults(New List(Of pmStruct.pmData.TradeResultRecord) From {New pmStruct.pmData.TradeResultRecord With {.Symbol = "", .NetProfit = profits.Sum()}})
        ' Results must be generated before SetCurrentRecordResults and SaveDetails, which store
        ' them.
        analysis.GenerateResults(New pmReports.ReportPeriodic(curve, profits, pmStruct.Data.PeriodType.Daily, 0), Nothing, Nothing, summary, 0, 0, 0, 0)
        analysis.SetCurrentRecordResults()
        analysis.SaveDetails(prompt:=False)

        Dim report As New dspAnalysis()
        ' A fresh provider loads the analysis by ID, so what prints comes from the saved record;
        ' rows with a blank Summary are skipped.
        report.LoadDetails(analysis.DetailId)
        For Each row As DataRow In report.LoadSummaryTable(report.SummaryTable, Globalization.CultureInfo.GetCultureInfo("en-US")).Rows
            If CStr(row("Summary")) <> "" Then Console.WriteLine("{0,-19}{1}", row("Summary"), row("Value"))
        Next
    End Sub

    ''' <summary>
    ''' Creates theName.sdf in theFolder from the library's script theName.sql.
    ''' </summary>
    Private Sub Install(ByVal theFolder As String, ByVal theName As String)
        ' The same connection string is used both to create the file and to run the script against
        ' it.
        Dim connectString As String = "Data Source='" & Path.Combine(theFolder, theName & ".sdf") & "'"
        Using engine As New SqlCeEngine(connectString)
            engine.CreateDatabase()
        End Using
        ' The script is read from the Data folder beside the running executable.
        Dim script As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", theName & ".sql"))
        Using connection As New SqlCeConnection(connectString)
            connection.Open()
            ' A line holding only GO separates batches, because the engine runs one statement per
            ' command.
            For Each chunk As String In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline)
                ' Whole-line "--" comments are removed so that a chunk made only of comments trims
                ' to "" and is skipped.
                Dim statement As String = Regex.Replace(chunk, "^\s*--.*$", "", RegexOptions.Multiline).Trim()
                If statement <> "" Then
                    Using command As New SqlCeCommand(statement, connection)
                        command.ExecuteNonQuery()
                    End Using
                End If
            Next
        End Using
        Console.WriteLine("Installed:         " & theName & ".sdf")
    End Sub

End Module
