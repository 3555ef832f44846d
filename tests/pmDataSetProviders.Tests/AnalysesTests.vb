Imports System.Globalization
Imports pmDataSetProviders
Imports pmReports
Imports pmStruct.Data
Imports pmStruct.pmData

''' <summary>
''' Analyses of a run: the records, the result tables and files the engine leaves, the report tables,
''' the statistics, and the equity-curve correlation and t-test. The tests play the engine's part.
''' </summary>
Public Class AnalysesTests

    ''' <summary>
    ''' Tests of run analyses: NewRun stores a portfolio and a run, then NewAnalysis plays the
    ''' engine through a callback that fills result tables and files before the analysis is saved.
    ''' Most tests then reload the analysis into a fresh dspAnalysis with LoadDetails, so a check
    ''' passes only when saving and loading agree. Names carry a new GUID so analyses and runs made
    ''' by different tests keep apart. EquityCurve, SummaryValues and Table build engine-shaped
    ''' DataTables; ResultsScalar and Files look straight into the stored results. US is passed as
    ''' the culture of stored values, while display strings are expected in the user culture.
    ''' </summary>
    Private Shared ReadOnly US As CultureInfo = CultureInfo.GetCultureInfo("en-US")

    ''' <summary>A portfolio and a run of it, prepared through dspExecution; returns the run's ID.</summary>
    Private Shared Function NewRun(Optional ByVal intraday As Boolean = False, Optional ByVal symbol As String = "$", Optional ByVal format As String = "en-US") As Integer
        TestData.Root()
        Dim aPortfolio As New dspPortfolio()
        ' The GUID keeps the name unique; the rename test shows that a duplicate analysis name is
        ' refused.
        Dim aName As String = "h16 " & Guid.NewGuid().ToString("N")
        aPortfolio.AddNew()
        aPortfolio.Add(New PortfolioRecord With {.ID = -1, .Name = aName, .Currency = "USD"})
        Dim aRun As New dspExecution(aPortfolio)
        ' Symbol and format are parameters so a test can store a run with a blank currency symbol
        ' and format and check that its values still parse.
        aRun.Add(New ExecutionRecord With {.Name = aName, .Description = aName, .PortfolioID = aPortfolio.DetailId, .Type = "Price",
                 .InitialCapital = 100000, .StartDate = #1/1/2021#, .EndDate = #12/31/2021#, .IntradayTrading = intraday,
                 .CurrencyName = "USD", .CurrencySymbol = symbol, .CurrencyFormat = format, .ResultsSaved = True,
                 .Objective = "", .PortfolioXML = "", .CommissionDesc = "", .SlippageDesc = ""})
        ' ResultsID is set to the run's own DetailId, the ID that ResultsScalar and Files later
        ' use to reach the stored results.
        aRun.ResultsID = aRun.DetailId
        Return aRun.DetailId
    End Function

    ''' <summary>The engine's equity curve: one row per (date, equity); the capital before it is 100000.</summary>
    Private Shared Function EquityCurve(ParamArray thePoints As Object()) As DataTable
        Dim aTable As New DataTable("EquityCurve")
        aTable.Columns.Add("EquityDate", GetType(Date))
        ' Columns follow the engine's equity-curve layout; only EquityDate, AmtChg, PctChg, Equity
        ' and Cash get real values, the rest are 0.
        For Each aName As String In {"AmtChg", "PctChg", "PctFromPrev", "Equity", "Cash", "EqOpenNet", "EqOpenLong", "EqOpenShort", "EqOpenGross", "EqOpenProfit"}
            aTable.Columns.Add(aName, GetType(Double))
        Next
        ' Points come as date, equity pairs, so an odd count fails on thePoints(i + 1). Example:
        ' (#1/4/2021#, 101000) gives AmtChg 1000, PctChg 0.01 and Equity and Cash 101000.
        For i As Integer = 0 To thePoints.Length - 1 Step 2
            Dim anEquity As Double = CDbl(thePoints(i + 1))
            aTable.Rows.Add(thePoints(i), anEquity - 100000, (anEquity - 100000) / 100000, 0, anEquity, anEquity, 0, 0, 0, 0, 0)
        Next
        Return aTable
    End Function

    ''' <summary>A new analysis of the run, saved with the given equity curve.</summary>
    Private Shared Function NewAnalysis(ByVal theRun As Integer, ByVal theEquity As DataTable, Optional ByVal theEngine As Action(Of dspAnalysis) = Nothing) As dspAnalysis
        Dim anAnalysis As New dspAnalysis()
        ' The initial capital 100000 is the base that EquityCurve measures its changes from.
        anAnalysis.AddNew(theRun, "Report " & Guid.NewGuid().ToString("N"), 100000, False, "USD", "$", "en-US", "Len=10", "")
        anAnalysis.TableEquity = theEquity
        ' The Using block disposes the writer before SaveDetails, so the single trade with profit
        ' 250 is written out first; a test reads it back as TradeTable's first row.
        Using aWriter As dspTradesWriter = anAnalysis.CreateTradesWriter()
            aWriter.SaveTrade(New TradeRecord With {.TradeNumber = 1, .TradeDate = #1/4/2021#, .SignalDate = #1/4/2021#, .Symbol = "MSFT",
                              .TradeTypeDesc = "", .StrategyName = "", .SubStrategy = "", .WinLoss = "", .MoneyManagementType = "",
                              .MoneyManagement = "", .Constraint = "", .Profit = 250, .InstrumentID = 1})
        End Using
        ' The callback runs before SaveDetails so every table and file it sets is stored with the
        ' analysis.
        If theEngine IsNot Nothing Then theEngine(anAnalysis)
        anAnalysis.SaveDetails(prompt:=False)
        Return anAnalysis
    End Function

    ''' <summary>The engine's summary values: FieldID and Value pairs.</summary>
    Private Shared Function SummaryValues(ParamArray thePairs As Object()) As DataTable
        Dim aTable As New DataTable("Summary")
        aTable.Columns.Add("FieldID", GetType(Integer))
        aTable.Columns.Add("Value", GetType(String))
        ' Arguments alternate FieldID and value; values stay strings, as the Value column is typed
        ' String.
        For i As Integer = 0 To thePairs.Length - 1 Step 2
            aTable.Rows.Add(thePairs(i), thePairs(i + 1))
        Next
        Return aTable
    End Function

    Private Shared Function ResultsScalar(ByVal theRun As Integer, ByVal theSql As String) As Object
        Return Data.DatabasePool.Instance.ResultDatabase(theRun).ExecuteScalar(theSql)
    End Function

    Private Shared Function Files(ByVal theRun As Integer, ByVal theAnalysis As Integer) As String()
        ' The pattern matches every file of the run whose name ends in _<analysis>, which also
        ' catches another analysis's file that names this one as its entity, such as the second
        ' analysis's _E_ curve for the first.
        Return Directory.GetFiles(dspBase.ResultsExternalFilesPath(theRun), theRun & "_*_" & theAnalysis & ".*")
    End Function

    <Fact>
    Public Sub AnalysisIsSavedListedRenamedAndDeleted()
        Dim aRun As Integer = NewRun()
        Dim aCurve As DataTable = EquityCurve(#1/4/2021#, 101000, #1/5/2021#, 99000)
        Dim aFirst As dspAnalysis = NewAnalysis(aRun, aCurve, Sub(a) a.TableSummary = SummaryValues(1000, "5"))
        ' The second analysis has a curve of entity aFirst.DetailId, and the host a chart of each analysis.
        Dim aSecond As dspAnalysis = NewAnalysis(aRun, aCurve, Sub(a) a.SaveInstrumentEquityCurve(aFirst.DetailId, {1.0}))
        ' The chart folder is created here because the test writes its chart files into it by
        ' hand.
        Dim aCharts As String = Directory.CreateDirectory(dspDirectoryMapper.Instance.DatabaseResultsCDataDir).FullName
        Dim aKept As String() = {Path.Combine(dspBase.ResultsExternalFilesPath(aRun), aRun & "_E_" & aSecond.DetailId & "_" & aFirst.DetailId & ".tlf"),
                                 Path.Combine(aCharts, aRun & "_C_" & aSecond.DetailId & "_" & aFirst.DetailId & ".png")}
        ' Only the chart is written here; the _E_ curve in aKept comes from the
        ' SaveInstrumentEquityCurve call in the second analysis's callback.
        File.WriteAllText(aKept(1), "")
        File.WriteAllText(Path.Combine(aCharts, aRun & "_C_" & aFirst.DetailId & ".png"), "")
        Dim aPortfolio As Integer = CInt(aFirst.AnalysisList(aFirst.DetailId).Tables(0).Rows(0)("PortfolioID"))

        Dim aList As DataTable = aFirst.AnalysisList(-1, aRun).Tables(0)
        ' Both analyses of the run are listed; IDs are sorted before comparing since the list's
        ' order isn't checked.
        Assert.Equal({aFirst.DetailId, aSecond.DetailId}, aList.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).OrderBy(Function(i) i))
        Assert.Equal("Price", aList.Rows(0)("ExecutionType"))
        Assert.Equal(aFirst.DetailName, ResultsScalar(aRun, "SELECT Name FROM Analysis WHERE ID=" & aFirst.DetailId))
        Dim aTree As DataSet = aFirst.HierarchicalAnalysisList()
        ' The tree nests portfolios, runs and analyses through Base_Relation and Base_Relation2;
        ' the portfolio's single run holds both analyses.
        Assert.Equal(2, aTree.Tables("Portfolios").Select("ID=" & aPortfolio)(0).GetChildRows("Base_Relation")(0).GetChildRows("Base_Relation2").Length)
        Assert.Equal(2, aFirst.PortfolioAnalysisList(aPortfolio).Count)

        Dim aLoaded As New dspAnalysis()
        aLoaded.LoadDetails(aSecond.DetailId)
        Assert.Equal(aSecond.DetailName, aLoaded.GetInfoValue("Name"))
        Assert.Equal(aRun, aLoaded.ExecutionId)
        Assert.Equal(100000.0, aLoaded.InitialCapital)

        Dim aName As String = "Renamed " & Guid.NewGuid().ToString("N")
        ' aLoaded holds the second analysis, yet renames the first by ID; giving the second the
        ' same name then returns False.
        Assert.True(aLoaded.RenameReport(aName, aFirst.DetailId))
        Assert.False(aLoaded.RenameReport(aName, aSecond.DetailId))
        Assert.Equal(aName, aLoaded.AnalysisByID(aFirst.DetailId).Name)

        ' Deleting one analysis of two removes its rows and files and leaves the other's.
        aLoaded.DeleteDetailItem(False, aFirst.DetailId)
        Assert.False(aLoaded.DetailExists(aFirst.DetailId))
        Assert.Null(ResultsScalar(aRun, "SELECT ID FROM Analysis WHERE ID=" & aFirst.DetailId))
        Assert.Equal(0L, Convert.ToInt64(ResultsScalar(aRun, "SELECT COUNT(*) FROM ResultsTables WHERE AnalysisID=" & aFirst.DetailId)))
        ' Except(aKept) drops the second analysis's files that Files also matches because their
        ' names end in the first's ID; those must outlive the delete.
        Assert.Empty(Files(aRun, aFirst.DetailId).Except(aKept))
        Assert.Empty(Directory.GetFiles(aCharts, aRun & "_C_" & aFirst.DetailId & ".*"))
        Assert.NotEmpty(Files(aRun, aSecond.DetailId))
        Assert.True(aKept.All(AddressOf File.Exists))
        ' Deleting another analysis leaves the loaded object on the second one.
        Assert.Equal(aSecond.DetailId, aLoaded.DetailId)

        ' The last analysis of a run takes the run with it.
        aLoaded.DeleteDetailItem(False, aSecond.DetailId)
        Assert.False(aLoaded.DetailExists(aSecond.DetailId))
        ' With no analyses left, the run's Execution row in pmDB.sdf is gone too.
        Assert.Equal(0, Convert.ToInt32(Data.DatabasePool.Instance("pmDB.sdf").ExecuteScalar("SELECT COUNT(*) FROM Execution WHERE ID=" & aRun)))
        Assert.Empty(Files(aRun, aSecond.DetailId))
    End Sub

    ''' <summary>A table with the given name, columns (name:type, type d = Date, n = Double, i = Integer, else String) and rows.</summary>
    Private Shared Function Table(ByVal theName As String, ByVal theColumns As String, ParamArray theRows As Object()()) As DataTable
        Dim aTable As New DataTable(theName)
        For Each aColumn As String In theColumns.Split(","c)
            Dim aPart As String() = aColumn.Split(":"c)
            ' Type letters: d Date, n Double, i Integer; any other letter, such as s, gives
            ' String. Example: "Price:n" adds a Double column named Price.
            aTable.Columns.Add(aPart(0), If(aPart(1) = "d", GetType(Date), If(aPart(1) = "n", GetType(Double), If(aPart(1) = "i", GetType(Integer), GetType(String)))))
        Next
        For Each aRow As Object() In theRows
            ' Each row's values must follow the column order given in theColumns.
            aTable.Rows.Add(aRow)
        Next
        Return aTable
    End Function

    <Fact>
    Public Sub StoredResultTablesAndFilesAreReadBack()
        Dim aRun As Integer = NewRun()
        Dim aTotals As New TradeResultRecord With {.Symbol = "", .NetProfit = 900, .OpenPositionProfit = -100, .NumTrades = 3}
        Dim anActivity As String = "InstrumentID:i,Description:s,ActivityType:s,Symbol:s,SystemGroupName:s,Price:n,Quantity:n,SignalName:s,Interval:s,Reason:s,ActionDate:d"
        Dim aLog As New ArrayList From {New TraceLogRecord With {.ContextID = 7, .Context2ID = 8, .BarDate = #1/4/2021#, .LogString = "size 100"}}
        ' The trace log goes to the temp folder as <run>_1_0.tmp before the analysis exists;
        ' TraceLogTable later returns its text and context ID.
        dspAnalysis.saveTempLog(aLog, Path.Combine(dspDirectoryMapper.Instance().TempDir, aRun & "_1_0.tmp"), aRun)
        Dim aSaved As dspAnalysis = NewAnalysis(aRun, EquityCurve(#1/4/2021#, 101000, #1/5/2021#, 99000),
            Sub(a)
                a.TableSettings = Table("Settings", "FieldID:i,Name:s,Value:s,Value2:s", {5, "", "", "100000"}, {9, "", "", "2.5"}, {10, "", "", "2"})
                ' Only MSFT has IsOpen 1, and only MSFT comes back in PositionsTable, so the
                ' closed IBM position is left out.
                a.TablePositions = Table("Position", "Symbol:s,InstrumentID:i,EntryDate:d,ExitDate:d,OpenProfit:n,IsOpen:i,Type:s,Price:n,Quantity:n,Strategy:s,Group:s,CurrentDate:d,CurrentPrice:n,RollAmount:n",
                                         {"MSFT", 1, #1/4/2021#, DBNull.Value, 50, 1, "Long", 200, 10, "S", "G", #1/5/2021#, 205, 0},
                                         {"IBM", 2, #1/4/2021#, #1/5/2021#, 0, 0, "Long", 100, 10, "S", "G", #1/5/2021#, 101, 0})
                ' Reason splits the activities: MSFT's Executed row and IBM's Cancelled row land
                ' in separate tables.
                a.TableActivities = Table("Activity", anActivity, {1, "Buy", "Entry", "MSFT", "G", 200, 10, "Sig", "Daily", "Executed", #1/4/2021#},
                                          {2, "Buy", "Entry", "IBM", "G", 100, 10, "Sig", "Daily", "Cancelled", #1/4/2021#})
                a.TableOrders = Table("Orders", anActivity.Replace(",Reason:s", ""), {1, "Buy", "Entry", "MSFT", "G", 200, 10, "Sig", "Daily", #1/4/2021#})
                a.TableDrawdown = Table("Drawdown", "StartDate:d,EndDate:d,RecoveryDate:d,High:n,Low:n", {#1/4/2021#, #1/5/2021#, DBNull.Value, 101000, 99000})
                a.TableSummary = SummaryValues(1000, "800")
                a.TableTradeResults = Table("TradeResults", "FieldID:i,All:s", {2001, "800"})
                a.TableEquityResults = Table("EquityResults", "FieldID:i,Amount:s,Pct:s,Fixed:s", {3002, "10", "0.1", "0.1"})
                a.SetTradeResults(New List(Of TradeResultRecord) From {aTotals})
                a.saveTradesResultsStream()
                a.SaveInstrumentEquityCurve(1, {1000.0, -2000.0})
            End Sub)
        ' Walk-forward settings of period 3 go to WalkForwardTradingSettings; the last assert
        ' reads them back by WFPeriodID.
        aSaved.AddExecWFSettings(aRun, 3, #1/1/2021#, #6/30/2021#, "Len=12")
        ' A last trade-results record cut short after its leading Int32 ends the read.
        Dim aTrf As String = Path.Combine(dspBase.ResultsExternalFilesPath(aRun), aRun & "_TR_" & aSaved.DetailId & ".trf")
        ' Appends the analysis ID as a 4-byte Int32 plus two stray bytes, a record too short to
        ' complete; TradeResults.Single() with 3 trades shows the read stops there without failing
        ' or adding a record.
        File.WriteAllBytes(aTrf, File.ReadAllBytes(aTrf).Concat(BitConverter.GetBytes(aSaved.DetailId)).Concat({CByte(1), CByte(0)}).ToArray())

        Dim r As New dspAnalysis()
        r.LoadDetails(aSaved.DetailId)
        Assert.Equal({"MSFT"}, r.PositionsTable.Rows.Cast(Of DataRow).Select(Function(x) x("Symbol")))
        Assert.Equal(2, r.ActivitiesTable.Rows.Count)
        Assert.Equal("MSFT", r.ExecutedActivitiesTable.Rows(0)("Symbol"))
        Assert.Equal("IBM", r.CancelledActivitiesTable.Rows(0)("Symbol"))
        Assert.Equal("Sig", r.OrdersTable.Rows(0)("SignalName"))
        Assert.Equal("800", r.SummaryTable.Select("FieldID=1000")(0)("Value"))
        Assert.Equal("800", r.TradeResultTable.Rows(0)("All"))
        Assert.Equal("0.1", r.EquityResultTable.Rows(0)("Pct"))
        ' Settings field 5 holds the initial capital and field 9 the risk-free rate, both in
        ' Value2.
        Assert.Equal(100000.0, r.SettingValue(pmResources.Properties.Resources.STR_INITIAL_CAPITAL))
        Assert.Equal(2.5, r.SettingValue(pmResources.Properties.Resources.STR_RISK_FREE_RATE))
        ' A run without a currency symbol or format parses its values too.
        Dim aBare As New dspAnalysis()
        aBare.LoadDetails(NewAnalysis(NewRun(symbol:="", format:=""), EquityCurve(#1/4/2021#, 101000), Sub(a) a.TableSettings = Table("Settings", "FieldID:i,Name:s,Value:s,Value2:s", {5, "", "", "100000"})).DetailId)
        Assert.Equal(100000.0, aBare.SettingValue(pmResources.Properties.Resources.STR_INITIAL_CAPITAL))
        Assert.Equal(0, r.SystemGroups.Rows.Count + r.Strategies.Rows.Count)
        Assert.Equal(250.0, CDbl(r.TradeTable.Rows(0)("Profit")))
        Assert.Equal(800.0, r.TotalReturn)
        Assert.Equal(3, r.TradeResults.Single().NumTrades)
        ' EquityTable(True, 1) yields only the 99000 row of 1/5/2021, the curve's last point.
        Assert.Equal({99000.0}, r.EquityTable(True, 1).Rows.Cast(Of DataRow).Select(Function(x) CDbl(x("Equity"))))
        Assert.Equal({1000.0, -2000.0}, r.LoadInstrumentEquityCurve(1))
        Dim aTrace As DataTable = r.TraceLogTable(enumTraceLogType.MoneyManagement)
        Assert.Equal("size 100", aTrace.Rows(0)("LogText"))
        Assert.Equal(7, aTrace.Rows(0)("LogContextID"))
        Assert.Equal("Len=12", ResultsScalar(aRun, "SELECT ParmSettings FROM WalkForwardTradingSettings WHERE WFPeriodID=3"))
    End Sub

    <Fact>
    Public Sub StatisticsComeFromTheEquityCurveAndTrades()
        Dim aRun As Integer = NewRun()
        ' Month-end points, plus 5/14, which adds a second drawdown inside May.
        Dim aCurve As DataTable = EquityCurve(#1/29/2021#, 110000, #2/26/2021#, 99000, #3/31/2021#, 108900, #4/30/2021#, 120000, #5/14/2021#, 114000, #5/31/2021#, 121000)
        ' Trade profits 300, -100 and 400 feed the trade statistics.
        Dim aReport As New ReportPeriodic(aCurve, {300.0, -100.0, 400.0}, PeriodType.Monthly, 0.0)
        Dim aSaved As dspAnalysis = NewAnalysis(aRun, aCurve,
            Sub(a)
                a.TableSettings = Table("Settings", "FieldID:i,Name:s,Value:s,Value2:s", {9, "", "", "0"}, {10, "", "", "2"})
                a.SetTradeResults(New List(Of TradeResultRecord) From {New TradeResultRecord With {.Symbol = "", .NetProfit = 20000, .OpenPositionProfit = 1000}})
                a.GenerateResults(aReport, Nothing, Nothing, Nothing, 0, 0, 0, 0)
                a.SetCurrentRecordResults()
            End Sub)
        Assert.Equal(0.473, CDbl(aSaved.QuickValue(dspAnalysis.QuickValueType.SharpeRatio)), 3)
        Assert.Equal(20000.0, aSaved.NetProfit)

        Dim aRow As DataRow = aSaved.AnalysisList(aSaved.DetailId).Tables(0).Rows(0)
        ' TotalReturn 21000 = 121000 - 100000; AvgTrade 200 = (300 - 100 + 400) / 3; drawdowns
        ' 110000 to 99000 (-11000) and 120000 to 114000 (-6000) give max -11000 and average -8500;
        ' NetPrftMaxDD is 21000 / 11000.
        Assert.Equal({21000.0, 3, 200.0, -11000.0, -8500.0}, {CDbl(aRow("TotalReturn")), CInt(aRow("NumTrades")), CDbl(aRow("AvgTrade")), CDbl(aRow("MaxDrawdown")), CDbl(aRow("AvgDrawdown"))})
        Assert.Equal(0.473, CDbl(aRow("Sharpe")), 3)
        Assert.Equal(1.2616, CDbl(aRow("KRatio")), 4)
        Assert.Equal(21000.0 / 11000.0, CDbl(aRow("NetPrftMaxDD")), 6)

        ' A loaded analysis computes the same figures from its stored curve and settings.
        Dim r As New dspAnalysis()
        r.LoadDetails(aSaved.DetailId)
        ' The loaded analysis must match the stored Sharpe ratio to 9 decimals.
        Assert.Equal(CDbl(aRow("Sharpe")), r.PeriodicResult(ReportPeriodic.PeriodResultType.SharpeRatio), 9)
        Assert.Equal(-11000.0, r.PeriodicRUDDResult(ReportPeriodic.PeriodRUDDResultType.MaxDrawdown))
        ' The six points span one year, five months, six distinct weeks and six days.
        Assert.Equal({1, 5, 6, 6}, {r.AnnualData.Count, r.MonthlyData.Count, r.WeeklyData.Count, r.DailyData.Count})
        Dim aMonths As DataTable = r.PeriodTable(PeriodType.Monthly)
        ' 110000 / 100000 - 1 = 0.1, 99000 / 110000 - 1 = -0.1, 108900 / 99000 - 1 = 0.1; rounding
        ' removes floating-point noise.
        Assert.Equal({0.1, -0.1, 0.1}, aMonths.Rows.Cast(Of DataRow).Take(3).Select(Function(x) Math.Round(CDbl(x("PercentChange")), 9)))
        ' The February row starts on the first of the month, not on the previous curve date.
        Assert.Equal(#2/1/2021#, aMonths.Rows(1)("StartDate"))
    End Sub

    <Fact>
    Public Sub ReportTablesAreFormattedForDisplay()
        Dim a As New dspAnalysis()
        Dim aUser As CultureInfo = teldeviaCustomization.Instance().UserCulture
        ' Formats in the user culture, then swaps its currency symbol for $, the analysis's
        ' symbol, so the expectation holds under any machine culture.
        Dim Money As Func(Of Double, String) = Function(x) x.ToString("C", aUser).Replace(aUser.NumberFormat.CurrencySymbol, "$")
        ' Five stored values expand to a 10-row table; only rows with a Summary label carry a
        ' value.
        Dim aSummary As DataTable = a.LoadSummaryTable(SummaryValues(1, "2", 1000, "1234.5", 1005, "3", 1008, "0.5", 1017, "0.25"), US)
        Assert.Equal(10, aSummary.Rows.Count)
        ' Field 1000 shows as money, 1005 as an integer, 1008 as a percent with two decimals and
        ' 1017 with four decimals.
        Assert.Equal({Money(1234.5), "3", (0.5).ToString("P2", aUser), (0.25).ToString("N4", aUser)}, aSummary.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Summary")) <> "").Select(Function(x) CStr(x("Value"))))
        Assert.Contains("Monthly", CStr(aSummary.Select("ValueDec = 0.25")(0)("TooltipText")))

        Dim aTrades As DataTable = a.LoadTradeResultsTable(Table("TradeResults", "FieldID:i,All:s,MSFT:s", {2001, "1000.5", "400"}, {2006, "3", "2"}), US)
        ' Besides the value columns, the table adds Variables, TooltipText, CurrencyField and
        ' DirectionalColor in this order.
        Assert.Equal({"Variables", "All", "MSFT", "TooltipText", "CurrencyField", "DirectionalColor"}, aTrades.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Dim aTotal As DataRow = aTrades.Select("Variables = '" & pmResources.Properties.Resources.STR_REPORT_TOTAL_RETURN & "'")(0)
        Assert.Equal({Money(1000.5), Money(400)}, {aTotal("All"), aTotal("MSFT")})
        ' The first row is a section heading, not a value.
        Assert.Equal(pmResources.Properties.Resources.STR_REPORT_STRATEGY_ANALYSIS, aTrades.Rows(0)("Variables"))

        Dim anEquity As DataTable = a.LoadEquityResultsTable(Table("EquityResults", "FieldID:i,A:s,B:s,C:s", {3002, "1500", "0.015", "0.02"}, {3032, "0", "0", "0"}, {3037, "0", "0", "0"}), US)
        Assert.Equal(pmResources.Properties.Resources.STR_REPORT_ANNUAL_RETURNS, anEquity.Rows(3)("Variables"))
        ' Row 3 is the annual returns heading: no tooltip, not currency, no directional color.
        Assert.Equal({"", False, False}, {anEquity.Rows(3)("TooltipText"), anEquity.Rows(3)("CurrencyField"), anEquity.Rows(3)("DirectionalColor")})
        ' A drawdown and a run-up date stored as 0 are blank.
        Dim aDates As DataRow() = anEquity.Select("Variables LIKE '*Date'")
        ' The rows whose name ends in Date hold 0 and come out blank: two rows by three columns
        ' give the six empty strings.
        Assert.Equal(Enumerable.Repeat("", 6), aDates.SelectMany(Function(x) {CStr(x("Amount")), CStr(x("Amount (%)")), CStr(x("Percent of Fixed Capital"))}))
        ' Row 4 holds field 3002: money, then two percents.
        Assert.Equal({Money(1500), (0.015).ToString("P2", aUser), (0.02).ToString("P2", aUser)}, {anEquity.Rows(4)("Amount"), anEquity.Rows(4)("Amount (%)"), anEquity.Rows(4)("Percent of Fixed Capital")})

        Dim aSettings As DataTable = a.LoadSettingsTable(Table("Settings", "FieldID:i,Name:s,Value:s,Value2:s", {5, "", "", "100000"}, {9, "", "", "2.5"}, {10, "", "", "1"}), US)
        ' Field 10 = 1 shows as Weekly; 2.5 shows as 2.50%.
        Assert.Equal({Money(100000), (0.025).ToString("P2", aUser), "Weekly"}, aSettings.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("Value"))))
    End Sub

    <Fact>
    Public Sub CommissionRowsFollowTheAssetClassFlags()
        ' Reads the private forex flag so the test can switch forex support off.
        Dim aFlag As Reflection.FieldInfo = GetType(teldeviaCustomization).GetField("m_ForexSupported", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim a As New dspAnalysis()
        Dim aValues As DataTable = Table("TradeResults", "FieldID:i,All:s", {2029, "2"}, {2030, "1"}, {2031, "3"}, {2032, "6"})
        Dim aCount As Func(Of Integer) = Function() a.LoadTradeResultsTable(aValues, US).Select("Variables LIKE '*Commissions*'").Length
        ' With the flag on, each of the four commission fields 2029 to 2032 gives a row.
        Assert.Equal(4, aCount())
        aFlag.SetValue(teldeviaCustomization.Instance(), False)
        Try
            Dim aTrades As DataTable = a.LoadTradeResultsTable(aValues, US)
            ' With it off, the currency commission row is dropped, leaving three.
            Assert.Empty(aTrades.Select("Variables LIKE '*" & pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_CURRENCIES & "'"))
            Assert.Equal(3, aCount())
        Finally
            ' The shared instance is set back to True in Finally so later tests see forex support
            ' on even when an assert fails.
            aFlag.SetValue(teldeviaCustomization.Instance(), True)
        End Try
    End Sub

    <Fact>
    Public Sub EquityCurvesCorrelateAndTTest()
        Dim aRun As Integer = NewRun()
        ' The curve moves by 10, -5, 20, 0, 15 and -10, the values of aChanges.
        Dim aCurve As DataTable = EquityCurve(#1/4/2021#, 100010, #1/5/2021#, 100005, #1/6/2021#, 100025, #1/7/2021#, 100025, #1/8/2021#, 100040, #1/11/2021#, 100030)
        Dim aChanges As Double() = {10, -5, 20, 0, 15, -10}
        Dim aSaved As dspAnalysis = NewAnalysis(aRun, aCurve,
            Sub(a)
                a.SaveInstrumentEquityCurve(1, aChanges)
                ' Instrument 2 mirrors instrument 1, so their correlation is -1.
                a.SaveInstrumentEquityCurve(2, aChanges.Select(Function(x) -x).ToArray())
                ' Price changes are the equity changes minus 10: 0, -15, 10, -10, 5, -20.
                a.SaveInstrumentPriceChanges(1, aChanges.Select(Function(x) x - 10).ToArray())
                a.SaveGroupEquityCurve(5, aChanges)
                ' A strategy curve written by hand as raw 8-byte doubles; its running total ends
                ' at 10 - 5 + 20 + 0 + 15 - 10 = 30.
                File.WriteAllBytes(Path.Combine(dspBase.ResultsExternalFilesPath(aRun), aRun & "_ES_" & a.DetailId & "_4.tlf"),
                                   aChanges.SelectMany(Function(x) BitConverter.GetBytes(x)).ToArray())
            End Sub)
        Dim r As New dspAnalysis()
        r.LoadDetails(aSaved.DetailId)

        ' False returns running totals of the changes: 10, 5, 25, 25, 40, 30.
        Assert.Equal({10.0, 5, 25, 25, 40, 30}, r.InstrumentEquityArray(1, False))
        Assert.Equal({-10.0, 15}, r.InstrumentEquityArray(1, True, False, 2))
        Assert.Equal(aChanges, r.GroupEquityArray(5, True))
        Assert.Equal(30.0, r.StrategyEquityArray(4, False).Last())
        Assert.Equal(1.0, r.InstrumentsCorrelation(1, 1, PeriodType.Daily), 9)
        Assert.Equal(-1.0, r.InstrumentsCorrelation(1, 2, PeriodType.Weekly), 9)
        Assert.Equal(-1.0, r.ECurveCorrelation(1, 2, PeriodType.Daily, dspAnalysis.ResDataType.INSTRUMENTEQUITYCURVE, #1/4/2021#, #1/12/2021#), 9)

        ' The equity changes run 10 above the price changes, with the same spread: Welch's t.
        Dim df As Integer
        ' Both samples have variance 700 / 5 = 140 and means 5 and -5, so t = 10 / sqrt(140 / 6 +
        ' 140 / 6) ≈ 1.46385, with 6 + 6 - 2 = 10 degrees of freedom.
        Assert.Equal(1.46385, r.ECurveTTest(1, #1/4/2021#, #1/12/2021#, df), 5)
        Assert.Equal(10, df)
        Assert.Equal(1.46385, r.ECurveTTest("MSFT", aChanges, r.LoadInstrumentPriceChanges(1), #1/4/2021#, #1/12/2021#, df), 5)
        ' A date range with no data returns Double.MinValue and sets df to 0.
        Assert.Equal(Double.MinValue, r.ECurveTTest(1, #2/1/2021#, #2/2/2021#, df))
        Assert.Equal(0, df)
    End Sub

    <Fact>
    Public Sub WeeksAfterAWeekWithoutRowsAreCalendarWeeks()
        ' Two days, a week without rows, then two weeks of two days: the second instrument's weekly sums are twice the first's.
        Dim aCurve As DataTable = EquityCurve(New Date(2021, 1, 4), 100001, New Date(2021, 1, 5), 100003, New Date(2021, 1, 18), 100006,
                                              New Date(2021, 1, 20), 100007, New Date(2021, 1, 25), 100009, New Date(2021, 1, 26), 100014)
        Dim aSaved As dspAnalysis = NewAnalysis(NewRun(), aCurve,
            Sub(a)
                a.SaveInstrumentEquityCurve(1, {1.0, 2, 3, 1, 2, 5})
                a.SaveInstrumentEquityCurve(2, {3.0, 3, 0, 8, 4, 10})
            End Sub)
        Dim r As New dspAnalysis()
        r.LoadDetails(aSaved.DetailId)
        ' By calendar week, instrument 1 sums to 3, 4 and 7 and instrument 2 to 6, 8 and 14; the
        ' exact doubling gives correlation 1.
        Assert.Equal(1.0, r.InstrumentsCorrelation(1, 2, PeriodType.Weekly), 9)
    End Sub

    <Fact>
    Public Sub EquityTableKeepsOneRowADayUnlessIntraday()
        Dim aCurve As DataTable = EquityCurve(#1/4/2021 9:30:00 AM#, 100500, #1/4/2021 4:00:00 PM#, 101000, #1/5/2021 10:00:00 AM#, 101500,
                                              #1/5/2021 4:00:00 PM#, 102000, #1/6/2021 4:00:00 PM#, 103000)
        Dim aDaily As New dspAnalysis()
        aDaily.LoadDetails(NewAnalysis(NewRun(), aCurve).DetailId)
        ' A daily run keeps the last row of each day, newest first: 103000, 102000, 101000.
        Assert.Equal({103000.0, 102000, 101000}, aDaily.EquityTable(False).Rows.Cast(Of DataRow).Select(Function(x) CDbl(x("Equity"))))
        ' Ascending with a limit of 4 still gives all three days, as only three day rows exist.
        Assert.Equal({#1/4/2021#, #1/5/2021#, #1/6/2021#}, aDaily.EquityTable(True, 4).Rows.Cast(Of DataRow).Select(Function(x) CDate(x("EquityDate")).Date))
        ' With no arguments all five stored rows come back.
        Assert.Equal(5, aDaily.EquityTable().Rows.Count)

        Dim anIntraday As New dspAnalysis()
        anIntraday.LoadDetails(NewAnalysis(NewRun(intraday:=True), aCurve).DetailId)
        ' An intraday run keeps every row, so the limit of 4 now cuts five rows to four.
        Assert.Equal(5, anIntraday.EquityTable(False).Rows.Count)
        Assert.Equal(4, anIntraday.EquityTable(True, 4).Rows.Count)
    End Sub

    <Fact>
    Public Sub PurgeSparesALockedAnalysis()
        Dim aRun As Integer = NewRun()
        Dim aCurve As DataTable = EquityCurve(#1/4/2021#, 101000)
        Dim aLocked As dspAnalysis = NewAnalysis(aRun, aCurve)
        Dim anOld As dspAnalysis = NewAnalysis(aRun, aCurve)
        Dim aKept As dspAnalysis = NewAnalysis(aRun, aCurve)
        ' aLocked gets the auto-purge field True, the two others False.
        aLocked.UpdateAutoPurgeField(aLocked.DetailId, True)
        aLocked.UpdateAutoPurgeField({anOld.DetailId, aKept.DetailId}, False)

        ' With argument 0, anOld isn't among the records returned.
        Assert.DoesNotContain(aLocked.GetAutoPurgeRecords(0).Rows.Cast(Of DataRow), Function(r) CInt(r("ID")) = anOld.DetailId)
        ' With -1, anOld is listed but the locked analysis is not.
        Dim aDue As DataTable = aLocked.GetAutoPurgeRecords(-1)
        Dim anIDs As Integer() = aDue.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray()
        Assert.Contains(anOld.DetailId, anIDs)
        Assert.DoesNotContain(aLocked.DetailId, anIDs)

        ' A clone holding only anOld's row limits the purge to it, so aKept stays.
        Dim aMine As DataTable = aDue.Clone()
        aMine.ImportRow(aDue.Select("ID=" & anOld.DetailId)(0))
        aLocked.Purge(aMine)
        Assert.False(aLocked.DetailExists(anOld.DetailId))
        Assert.True(aLocked.DetailExists(aLocked.DetailId))
        Assert.True(aLocked.DetailExists(aKept.DetailId))
    End Sub

End Class
