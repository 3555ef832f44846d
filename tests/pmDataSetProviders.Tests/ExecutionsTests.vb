Imports pmDataSetProviders
Imports pmDataSetProviders.Data
Imports pmStruct.pmData
Imports TradeStation.MarketData.Common
Imports TradeStation.MarketData.Interop.CAL

''' <summary>
''' Executions: their records in pmDB.sdf, a run's results database, the engine's readers and the
''' trade-stream files.
''' </summary>
Public Class ExecutionsTests

    ''' <summary>
    ''' Appends a space and eight hex digits of a new GUID, so every record saved in a test has a
    ''' name no earlier run used.
    ''' </summary>
    Private Shared Function Unique(ByVal theName As String) As String
        Return theName & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' A new, empty portfolio saved as the host program saves one.
    ''' </summary>
    Private Shared Function NewPortfolio() As dspPortfolio
        ' Must run before anything touches the database.
        TestData.Root()
        Dim aPortfolio As New dspPortfolio
        aPortfolio.InitializeCurrentRecord()
        aPortfolio.DetailName = Unique("Portfolio")
        aPortfolio.Currency = "USD"
        ' DetailId is reset to 0 before saving. Callers then read the saved portfolio's DetailId
        ' as its key.
        aPortfolio.DetailId = 0
        aPortfolio.SaveDetails(prompt:=False)
        Return aPortfolio
    End Function

    ''' <summary>
    ''' A new execution of thePortfolio, saved under theName with theDescription.
    ''' </summary>
    Private Shared Function NewExecution(ByVal thePortfolio As dspPortfolio, ByVal theDescription As String, Optional ByVal theType As String = "Price") As dspExecution
        ' The portfolio is passed to the constructor and its DetailId is also stored in Portfolio.
        ' theType defaults to "Price", and every run covers January 2024 with 25000 capital.
        Dim anExecution As New dspExecution(thePortfolio)
        anExecution.InitializeCurrentRecord()
        anExecution.DetailName = Unique("Run")
        anExecution.Description = theDescription
        anExecution.Portfolio = thePortfolio.DetailId
        anExecution.ExecutionType = theType
        anExecution.InitialCapital = 25000
        anExecution.StartDate = New Date(2024, 1, 2)
        anExecution.EndDate = New Date(2024, 1, 31)
        anExecution.SaveDetails(prompt:=False)
        Return anExecution
    End Function

    ''' <summary>
    ''' Reads one value from pmDB.sdf through the shared pool, for checking columns that the classes
    ''' under test do not expose.
    ''' </summary>
    Private Shared Function Scalar(ByVal theSql As String) As Object
        Return DatabasePool.Instance("pmDB.sdf").ExecuteScalar(theSql)
    End Function

    <Fact>
    Public Sub ExecutionIsAddedLoadedListedRenamedLockedAndDeleted()
        Dim aPortfolio As dspPortfolio = NewPortfolio()
        Dim aDescription As String = Unique("Backtest")
        ' After SaveDetails, DetailId holds the key of the new row.
        Dim anID As Integer = NewExecution(aPortfolio, aDescription).DetailId
        Assert.True(anID > 0)

        Dim aReader As New dspExecution(aPortfolio)
        aReader.LoadDetails(anID)
        Assert.Equal(aDescription, aReader.Description)
        Assert.Equal(25000.0, aReader.InitialCapital)
        Assert.Equal(New Date(2024, 1, 31), aReader.EndDate)
        Assert.Equal(aPortfolio.DetailId, aReader.ExecutionByID(anID).PortfolioID)
        Dim aLater As Integer = NewExecution(aPortfolio, Unique("Later")).DetailId
        ' Of the portfolio's two Price executions, the later-saved one is the most recent.
        Assert.Equal(aLater, aReader.MostRecentExecutionByPortfolio(aPortfolio.DetailId).ID)
        ' No WalkForward execution exists, so the result carries ID 0 rather than Nothing.
        Assert.Equal(0, aReader.MostRecentExecutionByPortfolio(aPortfolio.DetailId, bWalkForwardOnly:=True).ID)
        ' Unlike MostRecentExecutionByPortfolio, this loads the found execution into the reader
        ' itself.
        aReader.LoadMostRecentPortfolioExecution(aPortfolio.DetailId)
        Assert.Equal(aLater, aReader.DetailId)

        ' Passing -1 as the execution argument lists every execution of the portfolio.
        Dim aTable As DataTable = aReader.ExecutionList(-1, aPortfolio.DetailId).Tables("Executions")
        Assert.Equal(2, aTable.Rows.Count)
        Assert.Equal(aPortfolio.DetailName, aTable.Rows(0)("PortfolioName"))
        ' The list carries a PortfolioName column and fmtInitialCapital, the capital formatted as
        ' en-US currency. Both rows hold the same capital, so row order does not matter here.
        Assert.Equal(25000.0.ToString("C", New Globalization.CultureInfo("en-US")), aTable.Rows(0)("fmtInitialCapital"))
        ' The third argument is a quoted, comma-separated list of execution types. Neither
        ' execution is WalkForward, so nothing is listed.
        Assert.Equal(0, aReader.ExecutionList(anID, -1, "'WalkForward'").Tables(0).Rows.Count)

        ' FindExecutionByName matches the Description, not the generated DetailName, within one
        ' portfolio. It returns -1 when nothing matches.
        Assert.Equal(anID, dspExecution.FindExecutionByName(aDescription, "", aPortfolio.DetailId))
        Assert.True(aReader.RenameExecutionDescription("Renamed " & aDescription, anID))
        Assert.Equal(anID, dspExecution.FindExecutionByName("Renamed " & aDescription, "", aPortfolio.DetailId))
        Assert.Equal(-1, dspExecution.FindExecutionByName(aDescription, "", aPortfolio.DetailId))

        ' An Analysis row tied to the execution lets the test check that NotPurge and the delete
        ' both reach dependent rows.
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql("INSERT INTO Analysis (Name, ExecutionID, Modified) VALUES ('A', " & anID & ", GetDate())")
        ' The single-ID overload sets NotPurge on the execution and on its Analysis rows. The
        ' array overload below clears it again.
        aReader.UpdateAutoPurgeField(anID, True)
        Assert.True(CBool(Scalar("SELECT NotPurge FROM Execution WHERE ID=" & anID)))
        Assert.True(CBool(Scalar("SELECT NotPurge FROM Analysis WHERE ExecutionID=" & anID)))
        aReader.UpdateAutoPurgeField({anID}, False)
        Assert.False(CBool(Scalar("SELECT NotPurge FROM Execution WHERE ID=" & anID)))

        aReader.ResultsID = anID
        ' By this point a results database named pexResultDB plus the ID exists in
        ' DatabaseResultsDir.
        Dim aResultsFile As String = Path.Combine(dspDirectoryMapper.Instance.DatabaseResultsDir, "pexResultDB" & anID & ".sdf")
        Assert.True(File.Exists(aResultsFile))
        ' A log folder named Backtest- plus the ID is created so the test can see that the delete
        ' removes it.
        Dim aLogFolder As String = Directory.CreateDirectory(Path.Combine(dspDirectoryMapper.Instance.LogDir, "Backtest-" & anID)).FullName
        ' Deleting removes the results file, the log folder, the Analysis rows and the Execution
        ' row, but leaves the portfolio's other execution.
        aReader.DeleteDetailItem(prompt:=False, ID:=anID)
        Assert.False(File.Exists(aResultsFile))
        Assert.False(Directory.Exists(aLogFolder))
        Assert.Equal(0, CInt(Scalar("SELECT Count(*) FROM Analysis WHERE ExecutionID=" & anID)))
        Assert.False(aReader.DetailExists(anID))
        Assert.True(aReader.DetailExists(aLater))
    End Sub

    <Fact>
    Public Sub DuplicateNamesAreFoundPerPortfolioAndType()
        Dim aPortfolio As dspPortfolio = NewPortfolio()
        Dim aDescription As String = Unique("Same")
        Dim aFirst As dspExecution = NewExecution(aPortfolio, aDescription)
        Dim aSecond As dspExecution = NewExecution(aPortfolio, Unique("Other"))

        ' The second execution cannot take a description the first already uses in the same
        ' portfolio and type. The call returns False instead of throwing.
        Assert.False(aSecond.RenameExecutionDescription(aDescription, aSecond.DetailId))
        ' Renaming an execution to its own current description succeeds, so the record's own name
        ' is not treated as a duplicate.
        Assert.True(aFirst.RenameExecutionDescription(aDescription, aFirst.DetailId))

        Dim aChecker As New dspExecution(aPortfolio)
        aChecker.InitializeCurrentRecord()
        aChecker.ExecutionType = AnalysisType.Price.ToString
        ' CheckNameForDupe throws DuplicateDetailName on a clash within the record's type. It also
        ' leaves the clashing execution's ID in the checker's DetailId, as the next assertion
        ' shows.
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() aChecker.CheckNameForDupe(aDescription))
        Assert.Equal(aFirst.DetailId, aChecker.DetailId)
        aChecker.ExecutionType = AnalysisType.WalkForward.ToString
        ' The same description under WalkForward raises nothing, because duplicates are only
        ' counted per type.
        aChecker.CheckNameForDupe(aDescription)
        ' The same description in a different portfolio does not change what the search within the
        ' first portfolio finds.
        NewExecution(NewPortfolio(), aDescription)
        Assert.Equal(aFirst.DetailId, dspExecution.FindExecutionByName(aDescription, "", aPortfolio.DetailId))

        ' existingExecutionNames returns the generated DetailNames, sorted, and returns Nothing
        ' rather than an empty array when the type has no executions.
        Dim aNames As String() = aChecker.existingExecutionNames(aPortfolio.DetailId, AnalysisType.Price)
        Assert.Equal({aFirst.DetailName, aSecond.DetailName}.OrderBy(Function(n) n), aNames)
        Assert.Null(aChecker.existingExecutionNames(aPortfolio.DetailId, AnalysisType.WalkForward))
    End Sub

    Private Shared Function Parm(ByVal theName As String, ByVal theValue As String, Optional ByVal theMin As Double = 0,
                                 Optional ByVal theMax As Double = 0, Optional ByVal theStep As Double = 0) As ParameterRecord
        ' Ranged is True only when a step is given. For example, Parm("Len", "1", 1, 5, 2) gives a
        ' ranged parameter over 1, 3, 5, while Parm("Mode", "7") is a fixed value.
        Return New ParameterRecord With {.Name = theName, .Description = theName, .Type = enumParamType.IntValue, .Value = theValue,
            .DefaultValue = theValue, .Ranged = theStep <> 0, .Min = theMin, .Max = theMax, .ParmStep = theStep}
    End Function

    ''' <summary>
    ''' A portfolio as the host program builds one: a EUR stock with a daily price row, in a symbol list,
    ''' traded by one strategy group with one strategy of two inputs (run by a second instance too when asked).
    ''' </summary>
    Private Shared Function NewRunPortfolio(ByRef thePriceID As Integer, Optional ByVal theSecondInstance As Boolean = False) As dspPortfolio
        TestData.Root()
        ' The space that Unique inserts is removed so the symbol is a single token.
        Dim aSymbol As String = Unique("S").Replace(" ", "")
        Dim anInstrumentID As Integer = New dspInstrument().Add(New InstrumentRecord With {.Symbol = aSymbol, .SymbolRoot = aSymbol,
            .Description = "Stock", .Exchange = "XETR", .InstrumentCategory = 2, .BaseCurrency = "EUR", .PointValue = 1, .MinMove = 0.01,
            .AssetClass = dspSystemGroup.DEFAULT_ASSETCLASS, .PriceSourceID = 1, .RegularSession = "10930011600", .CommissionMethod = 2, .CommissionAmount = 1.5})
        ' The price ID returned by AddPrice is handed back through the ByRef argument. The test
        ' later finds it among the group's trading instruments.
        thePriceID = New dspPrice(True, 400, 250).AddPrice(anInstrumentID, New Date(2024, 1, 2), New Date(2024, 1, 31), 3, 0, 1, False)
        Dim aListName As String = Unique("List")
        Dim aLists As New dspInstrumentList
        ' ID -1 marks a new list, and Add returns the ID assigned to it.
        Dim aListID As Integer = aLists.Add(New InstrumentListRecord With {.ID = -1, .Name = aListName, .Type = dspBase.enumSymbolListTypes.QuadaRoCustom})
        Dim aMembers As New DataTable
        aMembers.Columns.Add("Symbol")
        aMembers.Columns.Add("Exchange")
        aMembers.Rows.Add(aSymbol, "XETR")
        ' The list's members are given as a Symbol/Exchange table and saved under the list's name.
        aLists.SaveCustomList(aListName, aMembers)

        Dim aStrategy As New dspStrategy
        aStrategy.InitializeCurrentRecord()
        ' The strategy has two IntValue inputs, Len and Mode, neither of them ranged.
        aStrategy.SetStrategy(New StrategyRecord With {.Name = Unique("Cross"), .Type = "EasyLanguage", .Version = "TS 8 or above",
            .EasyLanguage = "Buy next bar at market;"}, {Parm("Len", "10"), Parm("Mode", "1")})
        aStrategy.SaveDetails(prompt:=False)
        Dim anInstance As New dspStrategyInstance
        anInstance.NewStrategyInstance(Unique("Fast"), aStrategy.DetailId)
        Dim aSlow As New dspStrategyInstance
        ' aSlow is constructed either way, but only becomes a saved instance when a second
        ' instance is asked for.
        If theSecondInstance Then aSlow.NewStrategyInstance(Unique("Slow"), aStrategy.DetailId)

        Dim aGroup As New dspSystemGroup
        aGroup.InitializeCurrentRecord()
        aGroup.DetailName = Unique("Group")
        aGroup.InstrumentListIDs = {aListID}
        aGroup.StrategyInstanceIDs = If(theSecondInstance, {anInstance.DetailId, aSlow.DetailId}, {anInstance.DetailId})
        ' As with the portfolio, DetailId is reset to 0 before saving.
        aGroup.DetailId = 0
        aGroup.SaveDetails(prompt:=False)

        Dim aPortfolio As dspPortfolio = NewPortfolio()
        aPortfolio.SystemGroupIDs = {aGroup.DetailId}
        ' The portfolio is saved a second time, now with the group attached.
        aPortfolio.SaveDetails(prompt:=False)
        ' A freshly loaded copy is returned so that SystemGroups, Instruments and strategy
        ' parameters come from the database rather than from the objects built here.
        Dim aLoaded As New dspPortfolio
        aLoaded.LoadDetails(aPortfolio.DetailId)
        Return aLoaded
    End Function

    <Fact>
    Public Sub PrepareExecutionCopiesThePortfolioSetupThatTheReadersReadBack()
        Dim aPriceID As Integer
        Dim aPortfolio As dspPortfolio = NewRunPortfolio(aPriceID)
        Dim aGroupID As Integer = aPortfolio.SystemGroupIDs.Single()
        aPortfolio.Constraints = New List(Of PortfolioConstraint) From {New PortfolioConstraint(enumConstraintType.PositionLimit, 3)}
        aPortfolio.PortfolioStops = New List(Of PortfolioStop) From {New PortfolioStop(New PortfolioStopStrategy With {.ComponentID = 9,
            .ComponentName = "Stop", .DLLName = "stop.dll", .DLLClass = "Stops.Loss", .ComponentDescr = "Loss", .Parms = {Parm("Loss", "1")}})}

        ' Overrides: Len ranged over 1, 3, 5; Mode set to 7; a parameter of another group is left out.
        Dim aParameters As New List(Of PortfolioParameterRecord)(aPortfolio.GetAllStrategyParameters())
        ' The first two records are assumed to be Len and Mode of the single instance, and both
        ' are replaced.
        Dim anInstanceID As Integer = aParameters(0).StrategyInstanceId
        aParameters(0) = New PortfolioParameterRecord With {.SystemGroupId = aGroupID, .StrategyInstanceId = anInstanceID, .Parm = Parm("Len", "1", 1, 5, 2)}
        aParameters(1) = New PortfolioParameterRecord With {.SystemGroupId = aGroupID, .StrategyInstanceId = anInstanceID, .Parm = Parm("Mode", "7")}
        ' This parameter names a group the portfolio does not have. The results below show it
        ' neither stored for that group nor counted among the optimisation parameters.
        aParameters.Add(New PortfolioParameterRecord With {.SystemGroupId = aGroupID + 1, .StrategyInstanceId = anInstanceID, .Parm = Parm("Other", "1", 1, 9, 1)})
        Dim aMM As PortfolioParameterRecord() = {New PortfolioParameterRecord With {.SystemGroupId = aGroupID, .Parm = Parm("Risk", "0.1", 0.1, 0.3, 0.1)}}
        Dim aRanking As PortfolioParameterRecord() = {New PortfolioParameterRecord With {.SystemGroupId = aGroupID, .Parm = Parm("Top", "4", 1, 4, 0)}}
        ' For these portfolio-level entries, the first carries SystemGroupId 0 with the constraint
        ' type in StrategyInstanceId. The second carries SystemGroupId 1 with the stop's
        ' ComponentID 9.
        Dim aPortParams As PortfolioParameterRecord() = {
            New PortfolioParameterRecord With {.SystemGroupId = 0, .StrategyInstanceId = enumConstraintType.PositionLimit, .StrategyName = "Limit", .Parm = Parm("Limit", "3", 2, 4, 1)},
            New PortfolioParameterRecord With {.SystemGroupId = 1, .StrategyInstanceId = 9, .Parm = Parm("Loss", "1", 1, 2, 1)}}
        ' The EUR instrument later reads back ConversionRateID 4, the ExchangeRateID of this
        ' EUR-based rate.
        Dim aRates As CurrencyExchangeRecord() = {New CurrencyExchangeRecord With {.ExchangeRateID = 4, .ExchangeSymbol = "USD", .BaseSymbol = "EUR",
            .IsDailyRate = True, .Symbol1 = "EURUSD", .PriceID1 = 51}}
        Dim aRolls As RollRateRequest() = {New RollRateRequest With {.rrID = 11, .Symbol = "ESH24"}}

        Dim anExecution As dspExecution = NewExecution(aPortfolio, Unique("Optimize"))
        ' PrepareExecution returns the execution's own DetailId.
        Assert.Equal(anExecution.DetailId, anExecution.PrepareExecution(aParameters.ToArray(), aMM, aRanking, aPortParams,
                                                                         aPortfolio.Instruments, aRates, aRolls))

        ' 3 (Len) x 3 (Risk) x 1 (Top, step 0) x 3 (Limit) x 2 (Loss)
        Dim aRecord As PortfolioExecutionRecord = anExecution.GetPortfolioExecutionRecord()
        ' The counts match (Max - Min) / Step + 1 for each ranged parameter: Len (5 - 1) / 2 + 1 =
        ' 3, Risk 3, Limit 3, Loss 2. Top, with step 0, counts once.
        Assert.Equal({aPortfolio.DetailId, 54}, {aRecord.PortfolioID, aRecord.ParameterIterations})
        Assert.Equal(aPortfolio.DetailName, aRecord.Name)
        Assert.Equal(25000.0, aRecord.InitCapital)
        Assert.Equal({aGroupID}, anExecution.GetExecSystemGroupIDS())
        Dim aGroup As ExecSystemGroup = anExecution.GetExecSysGrp(aGroupID)
        Assert.Equal(aPortfolio.SystemGroups(0).DetailName, aGroup.SGName)
        Assert.Equal(3, aGroup.DataCompression)

        Dim aStrategy As SystemGroupStrategy = anExecution.GetSysGrpStrategies(aGroupID).Single()
        Assert.Equal(anInstanceID, aStrategy.StrategyInstId)
        ' Len keeps its instance value 1 with 3 iterations. Mode takes the override 7 with a
        ' single iteration.
        Assert.Equal({"Len:1:3", "Mode:7:1"}, aStrategy.Parameters.Select(Function(p) p.Name & ":" & p.InstanceValue & ":" & p.Iterations))
        ' These three getters take the results connection as an argument, so it is opened before
        ' them and closed with CloseResultsConnection afterwards.
        anExecution.ResultsConnection.Open()
        Assert.Empty(anExecution.GetSysGrpStrategyParameters(anExecution.ResultsConnection, aGroupID + 1, anInstanceID))
        ' Max times 10 is compared to 6 decimal places, because 0.3 is not exact as a Double.
        Assert.Equal(3, anExecution.GetSysGrpMMParameters(anExecution.ResultsConnection, aGroupID).Single().Max * 10, 6)
        Assert.Equal("4", anExecution.GetSysGrpRankingParameters(anExecution.ResultsConnection, aGroupID).Single().Value)
        Assert.Single(anExecution.GetExecPortfolioGroupAllocation())
        anExecution.CloseResultsConnection()
        ' The strategy group configuration carries a PosLimMax entry for the portfolio's position
        ' limit.
        Assert.True(anExecution.GetStrategyGroupConfig(aGroupID).ContainsKey("PosLimMax"))

        Dim aStop As PortfolioStopStrategy = anExecution.GetPortfolioStops().Single()
        Assert.Equal({"9", "Stops.Loss", "Loss"}, {aStop.ComponentID.ToString(), aStop.DLLClass, aStop.Parms.Single().Name})
        Assert.Equal(enumConstraintType.PositionLimit, anExecution.GetExecPortfolioConstraints().Single().ConstraintType)

        ' The group trades exactly the price row NewRunPortfolio created.
        Assert.Equal({aPriceID}, anExecution.GetSysGrpTradingInsts(aGroupID))
        Dim anInstrument As InstrumentRecord = anExecution.GetPortfolioInstruments().Single()
        Assert.Equal(anExecution.GetSysGrpPrices(aGroupID).Single().InstrumentID, anInstrument.ID)
        ' CommissionAmount is formatted with the invariant culture so the decimal point reads
        ' "1.5" under any locale.
        Assert.Equal({"EUR", "4", "2", "1.5"}, {anInstrument.BaseCurrency, anInstrument.ConversionRateID.ToString(),
                                                anInstrument.CommissionMethod.ToString(), anInstrument.CommissionAmount.ToString(Globalization.CultureInfo.InvariantCulture)})
        Assert.Equal("EURUSD", anExecution.GetPortfolioConversionRates().Single().Symbol1)
        Assert.Equal("ESH24", anExecution.GetPortfolioRollRates().Single().Symbol)
        ' Only parameters with more than one iteration appear: Top and Mode are absent, and so is
        ' Other. The order is strategy, money management, stop, then constraint.
        Assert.Equal({"Len:3", "Risk:3", "Loss:2", "Limit:3"},
                     anExecution.GetPortfolioOptimizationParameters().Select(Function(p) p.PName & ":" & p.Iterations))
    End Sub

    <Fact>
    Public Sub OptimizationAndGeneticAlgorithmRunsAreSavedAndListed()
        Dim aPortfolio As dspPortfolio = NewPortfolio()
        NewExecution(aPortfolio, Unique("Optimize"), "Optimization")
        Dim aGenetic As dspExecution = NewExecution(aPortfolio, Unique("Evolve"), "GeneticAlgorithm")
        Dim aReader As New dspExecution(aPortfolio)
        aReader.LoadDetails(aGenetic.DetailId)
        Assert.Equal("GeneticAlgorithm", aReader.ExecutionType)
        ' The type filter accepts several quoted types at once, so both runs are listed.
        Assert.Equal(2, aReader.ExecutionList(-1, aPortfolio.DetailId, "'Optimization','GeneticAlgorithm'").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub GroupAllocationSavedWithThePortfolioIsLoadedAndCopiedToTheRun()
        ' Passing the literal 0 to the ByRef price argument makes VB pass a temporary, so the
        ' price ID is discarded.
        Dim aPortfolio As dspPortfolio = NewRunPortfolio(0, theSecondInstance:=True)
        Dim aGroupID As Integer = aPortfolio.SystemGroupIDs.Single()
        aPortfolio.SystemGroupsAllocation = {New SystemGroupAllocationRecord With {.SysGrpID = aGroupID, .AllocationType = 2, .AllocationParms = {Parm("Weight", "0.6")}}}
        ' SaveSystemGroupsAllocation writes through a connection the caller has opened. The Using
        ' block disposes it, after which the portfolio hands out a fresh one.
        Using aConnection As SqlServerCe.SqlCeConnection = aPortfolio.Connection
            aConnection.Open()
            aPortfolio.SaveSystemGroupsAllocation(aConnection, aPortfolio.DetailId)
        End Using
        ' If(..., {}) treats a missing parameter array as empty, so a record without parameters
        ' still formats.
        Dim Show As Func(Of SystemGroupAllocationRecord, String) = Function(r) r.SysGrpID & "/" & r.AllocationType & ":" & String.Join(",", If(r.AllocationParms, {}).Select(Function(p) p.Name & "=" & CStr(p.Value)))
        Dim aLoaded As New dspPortfolio
        aLoaded.LoadDetails(aPortfolio.DetailId)
        Assert.Equal({aGroupID & "/2:Weight=0.6"}, If(aLoaded.SystemGroupsAllocation, {}).Select(Show))

        Dim anExecution As dspExecution = NewExecution(aLoaded, Unique("Allocated"))
        ' MM, ranking, portfolio parameters, rates and rolls are all empty, so only the
        ' portfolio's own setup is copied.
        anExecution.PrepareExecution(aLoaded.GetAllStrategyParameters(), {}, {}, {}, aLoaded.Instruments, {}, {})
        anExecution.ResultsConnection.Open()
        Assert.Equal({aGroupID & "/2:Weight=0.6"}, anExecution.GetExecPortfolioGroupAllocation().Select(Show))
        anExecution.CloseResultsConnection()
        Dim anOrder As DataTable = DatabasePool.Instance().ResultDatabase(anExecution.DetailId).ExecuteDataSet("SELECT ProcessOrder FROM SystemGroupStrategy ORDER BY ProcessOrder", "Order").Tables(0)
        ' The two strategy instances of the group get ProcessOrder 1 and 2 in the run's results
        ' database.
        Assert.Equal({1, 2}, anOrder.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
    End Sub

    <Fact>
    Public Sub AnIntradayGroupBeforeADailyOneMakesTheRunIntraday()
        Dim aPortfolio As dspPortfolio = NewRunPortfolio(0)
        Dim aDaily As dspSystemGroup = aPortfolio.SystemGroups(0)
        Dim aMinute As New dspSystemGroup
        aMinute.InitializeCurrentRecord()
        aMinute.DetailName = Unique("Minute")
        aMinute.Compression = "Min"
        aMinute.InstrumentListIDs = aDaily.InstrumentListIDs
        aMinute.StrategyInstanceIDs = aDaily.StrategyInstanceIDs
        aMinute.DetailId = 0
        aMinute.SaveDetails(prompt:=False)
        ' The minute group is listed before the daily group.
        aPortfolio.SystemGroupIDs = {aMinute.DetailId, aDaily.DetailId}
        aPortfolio.SaveDetails(prompt:=False)
        aPortfolio.LoadDetails(aPortfolio.DetailId)
        Dim anExecution As dspExecution = NewExecution(aPortfolio, Unique("Intraday"))
        anExecution.PrepareExecution(aPortfolio.GetAllStrategyParameters(), {}, {}, {}, aPortfolio.Instruments, {}, {})
        ' With the minute group first, the copied run is flagged as intraday trading.
        Assert.True(anExecution.GetPortfolioExecutionRecord().IntradayTrading)
    End Sub

    <Fact>
    Public Sub ReadersReturnWhatTheEngineStoredInTheResultsDatabase()
        Dim anExecution As dspExecution = NewExecution(NewPortfolio(), Unique("Engine"))
        Dim anID As Integer = anExecution.DetailId
        anExecution.ResultsID = anID
        Dim aResults As IPmDatabase = DatabasePool.Instance().ResultDatabase(anID)
        ' These rows stand in for what the engine writes. WalkForwardBacktestResults gets a [Net
        ' Profit] column so that it can be queried by the objective's name below.
        For Each aSql As String In {"INSERT INTO Bars (BarID, BarDate) VALUES (1, '2024-01-02')", "INSERT INTO Bars (BarID, BarDate) VALUES (2, '2024-01-03')",
                                    "INSERT INTO SystemGroupBars (SystemGroupID, SystemGroupBarID, BarID) VALUES (5, 1, 1)",
                                    "INSERT INTO SystemGroupBars (SystemGroupID, SystemGroupBarID, BarID) VALUES (5, 2, 2)",
                                    "INSERT INTO SystemGroupPriceBars (SystemGroupID, SystemGroupBarID, PriceID, OpenPrice, HighPrice, LowPrice, ClosePrice, Volume, OpenInterest) VALUES (5, 2, 8, 1, 3, 0.5, 2, 100, 7)",
                                    "ALTER TABLE WalkForwardBacktestResults ADD [Net Profit] float",
                                    "INSERT INTO WalkForwardBacktestResults (WFBacktestPeriodID, WFIteration, [Net Profit]) VALUES (1, 2, 50)",
                                    "INSERT INTO WalkForwardBacktestResults (WFBacktestPeriodID, WFIteration, [Net Profit]) VALUES (1, 3, 75.5)",
                                    "INSERT INTO WalkForwardBacktestResults (WFBacktestPeriodID, WFIteration, [Net Profit]) VALUES (2, 4, 99)",
                                    "INSERT INTO SystemGroupTradingInstruments (SystemGroupID, SystemGroupTradingInstIDX, PriceID, SessionName) VALUES (5, 1, 8, 'Pos')",
                                    "INSERT INTO SystemGroupTradingInstruments (SystemGroupID, SystemGroupTradingInstIDX, PriceID, SessionName) VALUES (5, 2, 8, 'End')"}
            aResults.ExecuteNonQuerySql(aSql)
        Next
        ' The pool's results connection is disconnected before the execution's own readers run.
        aResults.Disconnect()

        ' Bar dates are indexed by BarID. Slot 0 holds Date.MinValue, and BarIDs 1 and 2 fill
        ' slots 1 and 2.
        Assert.Equal({Date.MinValue, New Date(2024, 1, 2), New Date(2024, 1, 3)}, anExecution.GetExecPortfolioBarDates())
        Dim aDates As Date() = Nothing
        ' The dates come back through the ByRef argument in the same BarID-indexed layout.
        Assert.Equal({0, 1, 2}, anExecution.GetSysGrpBars(5, aDates))
        Assert.Equal(New Date(2024, 1, 3), aDates(2))
        Dim aBars As SystemGroupPBar() = anExecution.GetSysGrpPriceBars(5, 8)
        ' Only bar 2 has a price row, so bar 1 is marked missing while bar 2 carries close 2 and
        ' open interest 7.
        Assert.True(aBars(1).IsMissing)
        Assert.Equal({False, True}, {aBars(2).IsMissing, aBars(2).Close = 2 AndAlso aBars(2).OpenInterest = 7})
        ' A group with no bars gives Nothing rather than an empty array.
        Assert.Null(anExecution.GetSysGrpBars(6, aDates))
        Dim aSessions As Dictionary(Of Integer, String) = Nothing
        Assert.Equal({8, 8}, anExecution.GetStratGrpTradingInsts(5, aSessions))
        ' Session names are keyed by zero-based position: SystemGroupTradingInstIDX 1 becomes key
        ' 0.
        Assert.Equal({"0:Pos", "1:End"}, aSessions.Select(Function(s) s.Key & ":" & s.Value))

        Dim anObjective As String = "Best "
        ' Within period 1, iteration 3 has the highest Net Profit, 75.5 against 50. Period 2's 99
        ' is not considered.
        Assert.Equal(3, anExecution.GetWFBacktestOptimumParameters(1, "Net Profit", anObjective))
        ' The best value is appended to the ByRef objective text in the "#0.0###" format, giving
        ' "Best 75.5".
        Assert.Equal("Best " & (75.5).ToString("#0.0###"), anObjective)

        anExecution.AddExecTraceLog(12, 1, 2, 3, "traced")
        ' The first argument of AddExecTraceLog is stored as the TraceLog row's AnalysisID.
        Assert.Equal("traced", CStr(DatabasePool.Instance().ResultDatabase(anID).ExecuteScalar("SELECT LogText FROM TraceLog WHERE AnalysisID=12")))
    End Sub

    <Fact>
    Public Sub PrepareExchangeRatesFetchesTheRateBarsAndStopsAtAFailedFetch()
        Dim aFolder As String = Path.Combine(TestData.Root(), "MarketData")
        Directory.CreateDirectory(Path.Combine(aFolder, "Bars"))
        ' These files give the market data provider a currency symbol and 30 daily bars, from 2
        ' January onward, to serve the rate from.
        File.AppendAllLines(Path.Combine(aFolder, "Symbols.csv"),
            {"EURGBP,EURGBP,Euro / Pound,FX," & CInt(BBGLCategory.Currency) & ",EUR,0,0.0001,100000,,0/2200/7200"})
        File.WriteAllLines(Path.Combine(aFolder, "Bars", "EURGBP.csv"),
            Enumerable.Range(0, 30).Select(Function(d) New Date(2024, 1, 2).AddDays(d).ToString("yyyy-MM-dd") & " 10:00:00,0.85,0.86,0.84,0.855,5,7"))
        ' The random ID keeps this rate clear of data left by earlier runs. The ask price ID is
        ' the bid ID plus 1.
        Dim aRate As New CurrencyExchangeRecord With {.ExchangeRateID = New Random().Next(100000, 900000), .IsDailyRate = True,
            .ExchangeSymbol = "GBP", .BaseSymbol = "EUR", .Symbol1 = "EURGBP", .SymbolAsk1 = "EURGBP", .PriceID1 = .ExchangeRateID, .PriceAskID1 = .ExchangeRateID + 1}
        Dim aStart As New Date(2024, 1, 10)
        Dim anEnd As New Date(2024, 1, 20)
        ' No portfolio is needed to prepare exchange rates.
        Dim anExecution As New dspExecution(Nothing)

        ' The provider instance is dropped so the logon below starts fresh with the entitlement
        ' just granted.
        dspMarketDataProvider.DisposeInstance()
        CALUserEntitlements.Granted.Add(New Entitlements With {.AppId = 23, .Id = 200, .Value = 1})
        Try
            dspMarketDataProvider.Instance.Logon("tester")
            Assert.False(New dspCurrency().ExchangeDataExistsForDateRange(aRate.ExchangeRateID, True, aStart, anEnd))
            ' After the fetch, rate bars exist for the whole requested range, where none did
            ' before.
            anExecution.PrepareExchangeRates({aRate}, aStart, anEnd)
            Assert.True(New dspCurrency().ExchangeDataExistsForDateRange(aRate.ExchangeRateID, True, aStart, anEnd))

            Dim aMissing As CurrencyExchangeRecord = aRate
            aMissing.ExchangeRateID += 2
            aMissing.Symbol1 = "NOSUCH"
            ' An unknown symbol makes the fetch fail. The exception reaches the caller, and no
            ' data is stored under the new rate ID.
            Assert.ThrowsAny(Of Exception)(Sub() anExecution.PrepareExchangeRates({aMissing}, aStart, anEnd))
            Assert.False(New dspCurrency().ExchangeDataExistsForDateRange(aMissing.ExchangeRateID, True, aStart, anEnd))
        Finally
            ' The entitlement and the logged-on provider are cleared even on failure so later
            ' tests start without them.
            CALUserEntitlements.Granted.Clear()
            dspMarketDataProvider.DisposeInstance()
        End Try
    End Sub

    Private Shared Function NewTrade(ByVal theNumber As Integer, ByVal theType As String) As TradeRecord
        ' Fields derive from theNumber so each trade is distinct: price 100 + n, profit 5n, roll
        ' 1.5n, instrument 40 + n, position 70 + n. TradeDate carries 250 milliseconds.
        Return New TradeRecord With {.TradeNumber = theNumber, .TradeDate = New Date(2024, 3, theNumber, 14, 30, 15).AddMilliseconds(250),
            .SignalDate = New Date(2024, 3, theNumber), .Symbol = "IBM", .InstrumentCat = 2, .AssetClass = 3, .TradeTypeDesc = theType,
            .Price = 100 + theNumber, .Contracts = 10, .Profit = 5 * theNumber, .BarsInTrade = theNumber, .StrategyName = "Cross",
            .SubStrategy = "", .WinLoss = "W", .InstrumentID = 40 + theNumber, .TimeInTrade = TimeSpan.FromHours(theNumber),
            .RunupDate = New Date(2024, 3, 9), .MoneyManagementType = "", .MoneyManagement = "Fixed", .Constraint = "",
            .GroupIndex = 2, .StrategyIndex = 3, .RollAmount = 1.5 * theNumber, .PositionID = 70 + theNumber}
    End Function

    <Fact>
    Public Sub TradesWrittenAreReadBackByOffsetIndexAndTable()
        TestData.Root()
        Dim anExecID As Integer = New Random().Next(100000, 900000)
        Dim anOffsets As New List(Of Long)
        Using aWriter As New dspTradesWriter(7, anExecID, False)
            ' SaveTrade returns the byte offset at which the record starts, and the index refers
            ' to that offset.
            anOffsets.Add(aWriter.SaveTrade(NewTrade(1, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_ENTRY)))
            anOffsets.Add(aWriter.SaveTrade(NewTrade(2, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_EXIT)))
        End Using
        Dim aFile As String = dspAnalysisCfgHelper.GenerateDataStreamName(7, anExecID, False, dspAnalysisCfgHelper.FileFormat.FormatVersion3)
        ' The stream name joins the execution ID, "T", the analysis ID and "V3". A .tlx index file
        ' sits beside the .tlf.
        Assert.Equal(anExecID & "_T_7_V3_.tlf", Path.GetFileName(aFile))
        Assert.True(File.Exists(Path.ChangeExtension(aFile, ".tlx")))

        Using aReader As New dspTradesReader(7, anExecID, False)
            Assert.Equal(2, aReader.NumberOfTradeRecords())
            ' A second reader on the same files can open while the first is still open.
            Using aSecondReader As New dspTradesReader(7, anExecID, False)
                Assert.Equal(2, aSecondReader.NumberOfTradeRecords())
            End Using
            ' The index is zero-based, so 1 selects the second trade: its offset, position 72 and
            ' instrument 42.
            Dim anIndex As TradeFileIndex = aReader.LoadTradeIdx(1)
            Assert.Equal({anOffsets(1), 72L, 42L}, {anIndex.RecPos, CLng(anIndex.PositionID), CLng(anIndex.InstrumentID)})
            Dim aTrade As TradeRecord = aReader.LoadTrade(anIndex.RecPos)
            Assert.Equal(2, aTrade.TradeNumber)
            ' The 250 milliseconds are not kept, so TradeDate returns to whole seconds.
            Assert.Equal(New Date(2024, 3, 2, 14, 30, 15), aTrade.TradeDate)
            Assert.True(aTrade.IsExit)
            ' The trade type is derived from the TradeTypeDesc resource text the writer was given.
            Assert.Equal(TradeType.LongExit, aTrade.Type)
            Assert.Equal({3.0, 2, 3}, {aTrade.RollAmount, aTrade.GroupIndex, aTrade.StrategyIndex})
            Assert.Equal(TimeSpan.FromHours(2), aTrade.TimeInTrade)
            ' Without an argument LoadTrade reads the next record. Past the last one it returns a
            ' trade with TradeNumber 0.
            Assert.Equal(0, aReader.LoadTrade().TradeNumber)
            aTrade = aReader.LoadTrade(anOffsets(0))
            Assert.Equal(TradeType.LongEntry, aTrade.Type)
            Assert.Equal("Fixed", aTrade.MoneyManagement)
        End Using

        Using aReader As New dspTradesReader(7, anExecID, False)
            ' Every trade is loaded into a table that carries the analysis ID. Fields left unset,
            ' such as DrawdownDate and ConstraintInfo, come back as DBNull.
            Dim aTable As DataTable = aReader.LoadTradeMemoryStream()
            Assert.Equal(2, aTable.Rows.Count)
            Assert.Equal(7, aTable.Rows(1)("AnalysisID"))
            Assert.Equal(3.0, aTable.Rows(1)("RollAmount"))
            Assert.Equal(New Date(2024, 3, 9), aTable.Rows(0)("RunupDate"))
            Assert.Equal(DBNull.Value, aTable.Rows(0)("DrawdownDate"))
            Assert.Equal(DBNull.Value, aTable.Rows(0)("ConstraintInfo"))
        End Using
        Using aReader As New dspTradesReader(7, anExecID, False)
            ' With arguments (2, 2) only the second trade is returned. In this table TradeDate
            ' holds the date without its time.
            Dim aBatch As DataTable = aReader.LoadTradeMemoryStreamBatch(2, 2)
            Assert.Equal(1, aBatch.Rows.Count)
            Assert.Equal(2, aBatch.Rows(0)("TradeNumber"))
            Assert.Equal(New Date(2024, 3, 2), aBatch.Rows(0)("TradeDate"))
        End Using
    End Sub

    <Fact>
    Public Sub TradeFileOfTheFirstVersionIsReadWithoutIndexAndTheNewestVersionWins()
        TestData.Root()
        Dim anExecID As Integer = New Random().Next(100000, 900000)
        Dim aV1 As String = dspAnalysisCfgHelper.GenerateDataStreamName(8, anExecID, True, dspAnalysisCfgHelper.FileFormat.FormatVersion1)
        ' A walk-forward stream in the first format is named with "WF" after the analysis ID and
        ' has no version tag.
        Assert.Equal(anExecID & "_T_8WF_.tlf", Path.GetFileName(aV1))
        Using aWriter As New dspTradesWriter(8, anExecID, aV1)
            ' useNewFormat:=False writes the first format to the explicit path given to the
            ' writer.
            aWriter.SaveTrade(NewTrade(1, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_ENTRY), useNewFormat:=False)
            aWriter.SaveTrade(NewTrade(2, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_EXIT), useNewFormat:=False)
        End Using
        Using aReader As New dspTradesReader(8, anExecID, True)
            ' The first format has no index, so the count is 0 and an index lookup gives RecPos
            ' -1. Sequential LoadTrade still reads the records.
            Assert.Equal(0, aReader.NumberOfTradeRecords())
            Assert.Equal(-1L, aReader.LoadTradeIdx(0).RecPos)
            Assert.Equal(TradeType.ShortEntry, aReader.LoadTrade().Type)
            Dim aTrade As TradeRecord = aReader.LoadTrade()
            ' The first format does not hold RollAmount or GroupIndex, so both read back as 0.
            Assert.Equal({2.0, 0, 0}, {aTrade.Price - 100, aTrade.RollAmount, aTrade.GroupIndex})
            Assert.True(aTrade.IsExit)
        End Using

        ' Once a newer-format stream exists for the same analysis, the reader opens it rather than
        ' the first-format file.
        Using aWriter As New dspTradesWriter(8, anExecID, True)
            aWriter.SaveTrade(NewTrade(5, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_ENTRY))
        End Using
        Using aReader As New dspTradesReader(8, anExecID, True)
            Assert.Equal(1, aReader.NumberOfTradeRecords())
            Assert.Equal(5, aReader.LoadTrade().TradeNumber)
        End Using
    End Sub

End Class
