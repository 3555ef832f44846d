Imports pmDataSetProviders
Imports pmInterface
Imports pmStruct.pmData

''' <summary>
''' Portfolios with their strategy groups, allocation, constraints, stops, parameters, instruments
''' and portfolio files, on the installed database with the plug-ins of components/.
''' </summary>
Public Class PortfoliosTests

    ''' <summary>The seeded instrument category "Stock".</summary>
    Private Const Stock As Integer = 2
    ''' <summary>
    ''' Fixed anchor date for every bar, price range and execution in these tests. Expected dates
    ''' are written as offsets from it; for example, firstDay 5 and count 25 cover mDay+5 through
    ''' mDay+29.
    ''' </summary>
    Private Shared ReadOnly mDay As New Date(2020, 1, 6)

    ''' <summary>
    ''' Sets up the data folder.
    ''' </summary>
    Public Sub New()
        ' xUnit creates a new instance of the class for each fact, so the data folder is prepared
        ' before every test.
        TestData.Root()
    End Sub

    ''' <summary>
    ''' Appends the first 8 hex digits of a new GUID, upper-cased, to the prefix: "PL" gives a
    ''' 10-character name. Records in the shared installed database therefore never collide across
    ''' tests or runs, which the name lookups, Single() calls and uniqueness checks below depend on.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Runs raw SQL on the pooled pmDB.sdf connection and returns the first column of the first
    ''' row. Tests use it to check stored rows directly, without going through the providers.
    ''' </summary>
    Private Shared Function Scalar(ByVal sql As String) As Object
        Return Data.DatabasePool.Instance("pmDB.sdf").ExecuteScalar(sql)
    End Function

    ''' <summary>A stock of the platform's price source.</summary>
    Private Shared Function NewStock(ByVal symbol As String) As Integer
        ' Returns the new instrument ID. No price row or bar file is created, so a stock made only
        ' here stays unpriced, as the common-range test needs.
        Return New dspInstrument().Add(New InstrumentRecord With {.Symbol = symbol, .SymbolRoot = symbol, .Description = "Stock " & symbol,
            .Exchange = "NYSE", .InstrumentCategory = Stock, .BaseCurrency = "USD", .PointValue = 1, .MinMove = 0.01, .Margin = 1,
            .PriceSourceID = PriceSourceID.TradeStation, .RegularSession = "10930011600"})
    End Function

    ''' <summary>A stock with a daily price row and its bar file of count days from mDay + firstDay.</summary>
    Private Shared Function NewPricedStock(ByVal symbol As String, ByVal firstDay As Integer, ByVal count As Integer) As Integer
        Dim id As Integer = NewStock(symbol)
        ' The price row covers firstDay through firstDay+count-1 inclusive: 0 and 20 give mDay to
        ' mDay+19, the AvailableStartDate/AvailableEndDate asserted later. Its returned ID is what
        ' PriceBar opens.
        Dim priceID As Integer = New dspPrice().AddPrice(id, mDay.AddDays(firstDay), mDay.AddDays(firstDay + count - 1), 3, 0, 1, False)
        Using bars As New PriceBar(priceID)
            ' The file must be created before any bar is appended. A failed creation fails the
            ' test here rather than later as a missing range.
            Assert.True(bars.CreatePriceFile())
            ' One bar per consecutive calendar day, weekends included, all with the same prices.
            ' Only the dates matter to the range checks.
            For i As Integer = firstDay To firstDay + count - 1
                bars.AppendBar(mDay.AddDays(i), 10, 11, 9, 10, 100, 0)
            Next
            ' The file is closed explicitly before the Using block disposes the bar object.
            bars.ClosePriceFile()
        End Using
        Return id
    End Function

    ''' <summary>A symbol list holding the given symbols.</summary>
    Private Shared Function NewList(ByVal ParamArray symbols As String()) As Integer
        ' The same generated name is given to Add and to SaveCustomList, because the members are
        ' saved under the list's name, not its ID.
        Dim name As String = Unique("PL")
        Dim lists As New dspInstrumentList
        ' ID -1 is passed for a record not yet stored, and the value returned by Add is used as
        ' the list ID.
        Dim listID As Integer = lists.Add(New InstrumentListRecord With {.ID = -1, .Name = name, .Type = dspBase.enumSymbolListTypes.QuadaRoCustom})
        ' Rows.Add fills columns by position, so the column order Symbol, Exchange must match the
        ' values added below.
        Dim members As New DataTable
        members.Columns.Add("Symbol")
        members.Columns.Add("Exchange")
        ' With no symbols the list is saved empty. NewList() at 362 relies on this to obtain a
        ' fresh list ID without members.
        For Each symbol As String In symbols
            members.Rows.Add(symbol, "NYSE")
        Next
        lists.SaveCustomList(name, members)
        Return listID
    End Function

    ''' <summary>
    ''' Value and default are the same string, and the name doubles as the description. This is why
    ''' loaded stop parameters show the plug-in's description instead.
    ''' </summary>
    Private Shared Function Param(ByVal name As String, ByVal value As String) As ParameterRecord
        Return New ParameterRecord With {.Name = name, .Type = enumParamType.exNumeric, .Value = value, .DefaultValue = value, .Description = name}
    End Function

    ''' <summary>An instance of a verified strategy of the platform's warehouse with these inputs.</summary>
    Private Shared Function NewInstance(ByVal ParamArray parms As ParameterRecord()) As dspStrategyInstance
        ' The warehouse file is written before NewELStrategyInstance so the named strategy is
        ' present when the instance is created. Param("Length","14") becomes the line
        ' "Input=Length,Numeric,14" after "Flags=Verified".
        Dim name As String = Unique("SI")
        ' CreateDirectory also returns the folder when it already exists, so the path is valid on
        ' the first and later calls.
        Dim folder As String = Directory.CreateDirectory(TsShareNet.QuadaRoEnvironment.GetFolderPath(TsShareNet.SpecialFolder.WarehouseData)).FullName
        File.WriteAllLines(Path.Combine(folder, name & ".txt"),
                           {"Flags=Verified"}.Concat(parms.Select(Function(p) "Input=" & p.Name & ",Numeric," & CStr(p.Value))))
        Dim instance As New dspStrategyInstance
        instance.NewELStrategyInstance(name, parms, Now)
        Return instance
    End Function

    ''' <summary>A daily strategy group with one strategy (parameter Length) on the given list.</summary>
    Private Shared Function NewGroup(ByVal listID As Integer) As Integer
        Dim group As New dspSystemGroup
        ' Both the instance IDs and the list IDs are set before Save, which stores the group with
        ' its links and returns its new ID.
        group.StrategyInstanceIDs = {NewInstance(Param("Length", "14")).DetailId}
        group.InstrumentListIDs = {listID}
        Return group.Save(New SystemGroupRecord With {.ID = -1, .Name = Unique("SG"), .Compression = 3, .VolumeType = 1, .AssetClass = 3})
    End Function

    ''' <summary>
    ''' Finds a registered component by type and exact name. Single throws when no component or more
    ''' than one matches, so the name must be unique within its type.
    ''' </summary>
    Private Shared Function ComponentID(ByVal type As enumComponentType, ByVal name As String) As Integer
        Return (From r In New dspStrategy().ComponentsByType(type).Tables(0).Rows.Cast(Of DataRow)() Where CStr(r("ComponentName")) = name Select CInt(r("ComponentID"))).Single()
    End Function

    ''' <summary>A stop the host picks from the portfolio-stop plug-ins, with the given stored parameters.</summary>
    Private Shared Function NewStop(ByVal name As String, ByVal ParamArray parms As ParameterRecord()) As PortfolioStop
        ' The parameters set here are the ones stored with the portfolio. On load they are
        ' reconciled with the plug-in's declared parameters, as the test at 184 shows.
        Dim strategy As PortfolioStopStrategy = New dspStrategy().GetAllPortfolioStopStrategies().Single(Function(s) s.ComponentName = name)
        strategy.Parms = parms
        Return New PortfolioStop(strategy)
    End Function

    ''' <summary>A new portfolio of the given groups, saved and loaded as the host program does.</summary>
    Private Shared Function NewPortfolio(ByVal ParamArray groupIDs As Integer()) As dspPortfolio
        ' Follows the host's order: initialise, set the group IDs, Add, then LoadDetails with
        ' True. The returned object is therefore filled from the stored record that DetailId
        ' points at after Add.
        Dim portfolio As New dspPortfolio
        portfolio.InitializeCurrentRecord()
        portfolio.SystemGroupIDs = groupIDs
        portfolio.Add(New PortfolioRecord With {.ID = -1, .Name = Unique("PF"), .Currency = "USD"})
        portfolio.LoadDetails(portfolio.DetailId, True)
        Return portfolio
    End Function

    ''' <summary>
    ''' Covers one portfolio's whole life: adding it, saving the group allocation, loading by ID and
    ''' name, saving, renaming, listing and searching, and deleting it together with its execution
    ''' and group links.
    ''' </summary>
    <Fact>
    Public Sub PortfolioIsAddedLoadedSavedRenamedListedAndDeletedWithItsExecutions()
        Dim groupID As Integer = NewGroup(NewList(Unique("S")))
        Dim name As String = Unique("J39")
        Dim portfolio As New dspPortfolio
        portfolio.InitializeCurrentRecord()
        portfolio.SystemGroupIDs = {groupID}
        ' A positive ID means the row was stored. The group link comes from SystemGroupIDs, set
        ' before Add.
        Dim id As Integer = portfolio.Add(New PortfolioRecord With {.ID = -1, .Name = name, .Currency = "EUR"})
        Assert.True(id > 0)
        ' Allocation is stored by its own call on an opened connection, not by Add. The SQL check
        ' looks for weight 0.4 under allocation type 2 for this portfolio and group.
        portfolio.SystemGroupsAllocation = {New SystemGroupAllocationRecord With {.SysGrpID = groupID, .AllocationType = 2, .AllocationParms = {Param("Weight", "0.4")}}}
        ' The connection is taken from the portfolio and opened here, and the Using block disposes
        ' of it after the save.
        Using connection As SqlServerCe.SqlCeConnection = portfolio.Connection
            connection.Open()
            portfolio.SaveSystemGroupsAllocation(connection, id)
        End Using
        Assert.Equal("0.4", CStr(Scalar("SELECT InstanceValue FROM Portfolio_SystemGroup_AllocationType_Parameter WHERE PortfolioID=" & id & " AND SystemGroupID=" & groupID & " AND AllocationType=2")))

        Dim loaded As New dspPortfolio
        loaded.LoadDetails(id)
        Assert.Equal({name, "EUR"}, {loaded.DetailName, loaded.Currency})
        Assert.Equal({groupID}, loaded.SystemGroupIDs)
        Dim byName As New dspPortfolio
        byName.LoadPortfolioByName(name)
        Assert.Equal(id, byName.DetailId)

        loaded.Currency = "CHF"
        ' prompt:=False saves without asking. byName is then reloaded with True so it reads the
        ' stored CHF rather than keeping its earlier EUR state.
        Assert.True(loaded.SaveDetails(prompt:=False))
        byName.LoadDetails(id, True)
        Assert.Equal("CHF", byName.Currency)
        Assert.Equal({groupID}, byName.SystemGroupIDs)

        Dim newName As String = Unique("J39R")
        ' After the rename, Portfolios() maps the ID to the new name. Uniqueness flips: the new
        ' name is taken, and the old one is free again.
        loaded.Rename(id, newName)
        Assert.Equal(newName, loaded.Portfolios()(id))
        Assert.False(dspPortfolio.IsPortfolioNameUnique(newName))
        Assert.True(dspPortfolio.IsPortfolioNameUnique(name))
        ' CheckNameForDupe throws on a name already in use instead of returning a flag.
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() loaded.CheckNameForDupe(newName))
        ' The returned time is compared with the stored LastProcessed within one second rather
        ' than exactly.
        Dim processed As DateTime = loaded.UpdatePortfolioLastProcessed(id)
        ' SearchDetailList takes a filter expression. Single expects exactly one match, which the
        ' unique name guarantees.
        Dim found As DataRow = loaded.SearchDetailList("Name='" & newName & "'").Tables("Portfolios").Rows.Cast(Of DataRow)().Single()
        Assert.Equal(id, CInt(found("ID")))
        Assert.Equal(processed, CDate(found("LastProcessed")), TimeSpan.FromSeconds(1))

        Dim executions As New dspExecution(loaded)
        ' An execution linked to the portfolio lets the test check that deleting the portfolio
        ' also removes it.
        Dim executionID As Integer = executions.Add(New ExecutionRecord With {.ID = -1, .Name = Unique("EX"), .PortfolioID = id, .Type = "Backtest", .StartDate = mDay, .EndDate = mDay.AddDays(30)})
        Assert.True(executionID > 0)
        ' Deletion is checked three ways: the detail no longer exists, no execution lists the
        ' portfolio, and no Portfolio_SystemGroup rows remain. SQL COUNT(*) comes back as a Long.
        loaded.DeleteDetailItem(False, id)
        Assert.False(loaded.DetailExists(id))
        Assert.Equal(0, executions.ExecutionList(-1, id, "").Tables(0).Rows.Count)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM Portfolio_SystemGroup WHERE PortfolioID=" & id)))
    End Sub

    <Fact>
    Public Sub ConstraintsAndStopsAreSavedAndLoadedWithThePortfolio()
        Dim portfolio As dspPortfolio = NewPortfolio()
        Dim id As Integer = portfolio.DetailId
        ' MarginToEquity is created without a value; after the round trip it reads 0.5, the value
        ' asserted at 175.
        portfolio.Constraints = New List(Of PortfolioConstraint) From {New PortfolioConstraint(enumConstraintType.PositionLimit, 5), New PortfolioConstraint(enumConstraintType.MarginToEquity)}
        portfolio.PortfolioStops = New List(Of PortfolioStop) From {
            NewStop("Portfolio Stop Loss", Param("stoploss", "2500"), Param("Retired", "1")),
            NewStop("Portfolio Profit Target")}
        Assert.True(portfolio.SaveDetails(prompt:=False))

        Dim loaded As New dspPortfolio
        loaded.LoadDetails(id)
        Dim limit As PortfolioConstraint = loaded.Constraints.Single(Function(c) c.ConstraintType = enumConstraintType.PositionLimit)
        Dim margin As PortfolioConstraint = loaded.Constraints.Single(Function(c) c.ConstraintType = enumConstraintType.MarginToEquity)
        Assert.Equal({5.0, 0.5}, {limit.Ratio, margin.Ratio})
        Assert.Equal(pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT, limit.DisplayParameterName)
        Assert.Equal(String.Format(pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_ADVANCED, pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_MARGIN_TO_EQUITY,
                                   pmResources.Properties.Resources.STR_CONSTRAINT_TYPE_RATIO, 0.5), margin.Description)
        Assert.Equal(pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_MAX_NUMBER_OPEN_POSITIONS, loaded.ConstraintList()(CInt(enumConstraintType.PositionLimit)))

        ' Stored values stay and take the plug-in's description and default; the plug-in adds its
        ' missing parameters and drops the ones it does not declare.
        Dim stopLoss As PortfolioStop = loaded.PortfolioStops.Single(Function(s) s.ComponentName = "Portfolio Stop Loss")
        ' The value was stored under "stoploss" but matched the plug-in's "StopLoss" parameter,
        ' taking its description "Stop Loss" and default 10000. "Retired" is not declared by the
        ' plug-in, so only one parameter is left.
        Assert.Equal({"stoploss=2500 (Stop Loss, 10000)"}, stopLoss.Parms.Select(Function(p) p.Name & "=" & CStr(p.Value) & " (" & p.Description & ", " & CStr(p.DefaultValue) & ")").ToArray())
        Dim target As PortfolioStop = loaded.PortfolioStops.Single(Function(s) s.ComponentName = "Portfolio Profit Target")
        ' Profit Target was saved without parameters, so after load it carries the plug-in's
        ' ProfitTarget at its default 10000.
        Assert.Equal({"ProfitTarget=10000"}, target.Parms.Select(Function(p) p.Name & "=" & CStr(p.Value)).ToArray())

        ' Saving one stop or constraint again replaces its rows and leaves the other constraint's.
        stopLoss.Parms(0) = Param("StopLoss", "800")
        ' Saving one stop by portfolio ID rewrites only that stop's rows. PortfolioStop.Load then
        ' sees the single replacement parameter with value 800.
        stopLoss.Save(id)
        Assert.Equal("800", CStr(PortfolioStop.Load(id, stopLoss.ComponentID).Parms.Single().Value))
        ' Only the PositionLimit constraint is saved again. MarginToEquity keeping 0.5 at 195
        ' shows the other constraint's rows were left alone.
        limit.Ratio = 7
        limit.Save(id)
        Assert.Equal(7.0, PortfolioConstraint.Load(id, enumConstraintType.PositionLimit).Ratio)
        Assert.Equal(0.5, PortfolioConstraint.Load(id, enumConstraintType.MarginToEquity).Ratio)
    End Sub

    <Fact>
    Public Sub ConstraintRatioIsRoundedForLimitsAndRejectedWhenNotPositive()
        Dim limit As New PortfolioConstraint(enumConstraintType.MaxPositionPerSymbol)
        ' A limit type rounds its ratio to a whole number, so 2.6 is stored as 3.0. The same 2.6
        ' fails IsValidParameter and the format string has no decimals.
        limit.Ratio = 2.6
        Assert.Equal(3.0, limit.Ratio)
        Assert.False(limit.IsValidParameter(2.6))
        Assert.Equal("0", limit.GetParameterFormatString())
        ' The rejected value throws, and the earlier ratio 3.0 stays in place.
        Assert.Throws(Of ArgumentException)(Sub() limit.Ratio = 0.5)
        Assert.Equal(3.0, limit.Ratio)

        ' A ratio type keeps fractions: 0.125 is stored as given, 0.001 is valid, zero throws, and
        ' values are formatted with three decimals.
        Dim ratio As New PortfolioConstraint(enumConstraintType.GrossOpenToEquity)
        ratio.Ratio = 0.125
        Assert.Equal(0.125, ratio.Ratio)
        Assert.True(ratio.IsValidParameter(0.001))
        Assert.Throws(Of ArgumentException)(Sub() ratio.Ratio = 0)
        Assert.Equal("0.000", ratio.GetParameterFormatString())

        ' Every enum value, None included, must survive a round trip through its name string and
        ' back.
        For Each aType As enumConstraintType In [Enum].GetValues(GetType(enumConstraintType))
            Assert.Equal(aType, PortfolioConstraint.StringToConstraintType(PortfolioConstraint.ConstraintTypeNameToString(aType)))
        Next
        Assert.Equal(String.Empty, New PortfolioConstraint(enumConstraintType.None).Description)
    End Sub

    <Fact>
    Public Sub StopWhosePlugInIsMissingIsRefusedAndSkippedOnLoad()
        Dim registry As New dspStrategy
        Dim dllName As String = Unique("pmGone")
        ' Registers a portfolio-stop component whose DLL file name comes from a unique name, so no
        ' such file is present.
        registry.SaveComponent(New ComponentInfo With {.Name = dllName, .Description = "gone", .ComponentType = CInt(enumComponentType.ePortfolioStop),
                                                      .DLLName = ".\" & dllName & ".dll", .DLLClass = dllName & ".Stop"})
        ' Takes the highest ComponentID as the one just saved, which holds only if IDs increase
        ' and nothing else inserts in between.
        Dim goneID As Integer = CInt(Scalar("SELECT MAX(ComponentID) FROM Component"))
        Dim portfolio As dspPortfolio = NewPortfolio()
        ' A stop holding only the ComponentID is enough to store its row for the portfolio.
        Call New PortfolioStop With {.ComponentID = goneID}.Save(portfolio.DetailId)
        ' Loading that stop directly throws. Loading the whole portfolio skips it and leaves
        ' PortfolioStops empty.
        Assert.Throws(Of dspBase.DLLNameNotFoundException)(Function() PortfolioStop.Load(portfolio.DetailId, goneID))
        portfolio.LoadDetails(portfolio.DetailId, True)
        Assert.Empty(portfolio.PortfolioStops)
    End Sub

    <Fact>
    Public Sub ParametersInstrumentsAndChecksAreGatheredFromTheGroups()
        Dim early As String = Unique("E")
        Dim late As String = Unique("L")
        ' early has bars on days 0–19 and late on days 5–29, so the two overlap from mDay+5 to
        ' mDay+19.
        Dim earlyID As Integer = NewPricedStock(early, 0, 20)
        NewPricedStock(late, 5, 25)
        Dim instance As dspStrategyInstance = NewInstance(Param("Length", "14"), Param("Stop", "2"))
        Dim mmID As Integer = ComponentID(enumComponentType.eMoneyManagement, "Quantity per Amount")
        Dim rankingID As Integer = ComponentID(enumComponentType.eEntryRankingMethod, "Volatility Std Dev")
        Dim group As New dspSystemGroup
        group.StrategyInstanceIDs = {instance.DetailId}
        group.InstrumentListIDs = {NewList(early, late)}
        group.RankingParms = {Param("Period", "20")}
        ' Only Quantity is stored with the group. Amount is added at its plug-in default 10000, as
        ' the money-management assert at 260 shows.
        group.AddMoneyManagementParameter("Quantity", enumParamType.IntValue, "2", "Quantity to purchase", False)
        ' A reference series for data2 with no symbol set is what GetUndefinedReferenceSymbols
        ' reports as "<group name> data2".
        group.ReferenceSeries = {New ReferenceSeriesRecord With {.DataIndex = 2, .Compression = 3}}
        Dim groupName As String = Unique("SG")
        Dim groupID As Integer = group.Save(New SystemGroupRecord With {.ID = -1, .Name = groupName, .Compression = 3, .VolumeType = 1, .AssetClass = 3,
                                                                        .MoneyManagementComponentID = mmID, .RankingComponentID = rankingID})
        Dim portfolio As dspPortfolio = NewPortfolio(groupID)
        portfolio.Constraints = New List(Of PortfolioConstraint) From {New PortfolioConstraint(enumConstraintType.PositionLimit, 5)}
        portfolio.PortfolioStops = New List(Of PortfolioStop) From {NewStop("Portfolio Stop Loss", Param("StopLoss", "2500"))}

        ' Formats each record as group/id/name:parameter=value. For strategies the id is the
        ' instance ID; for money management and ranking it is the component ID.
        Dim Show As Func(Of PortfolioParameterRecord, String) = Function(r) String.Format("{0}/{1}/{2}:{3}={4}", r.SystemGroupId, r.StrategyInstanceId, r.StrategyName, r.Parm.Name, r.Parm.Value)
        Assert.Equal({groupID & "/" & instance.DetailId & "/" & instance.DetailName & ":Length=14", groupID & "/" & instance.DetailId & "/" & instance.DetailName & ":Stop=2"},
                     portfolio.GetAllStrategyParameters().Select(Show).ToArray())
        Assert.Equal({groupID & "/" & mmID & "/Quantity per Amount:Quantity=2", groupID & "/" & mmID & "/Quantity per Amount:Amount=10000"},
                     portfolio.MoneyManagementParameters.Select(Show).ToArray())
        Assert.Equal({groupID & "/" & rankingID & "/Volatility Std Dev:Period=20"}, portfolio.RankingParameters.Select(Show).ToArray())
        Dim stopID As Integer = portfolio.PortfolioStops(0).ComponentID
        Dim limitName As String = pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_MAX_NUMBER_OPEN_POSITIONS
        Dim limitParameter As String = pmResources.Properties.Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT
        Dim portfolioParameters As PortfolioParameterRecord() = portfolio.PortfolioParameters
        ' Portfolio-level parameters list constraints first, with 0 in the group slot and the
        ' constraint type number as ID. Stops follow, with 1 in the group slot and the stop's
        ' component ID.
        Assert.Equal({"0/" & CInt(enumConstraintType.PositionLimit) & "/" & limitName & ":" & limitParameter & "=5", "1/" & stopID & "/Portfolio Stop Loss:StopLoss=2500"},
                     portfolioParameters.Select(Show).ToArray())
        ' Each portfolio-level parameter's Min and Max both equal its current value, 5 and 2500
        ' here.
        Assert.Equal({5.0, 5.0, 2500.0, 2500.0}, {portfolioParameters(0).Parm.Min, portfolioParameters(0).Parm.Max, portfolioParameters(1).Parm.Min, portfolioParameters(1).Parm.Max})

        ' Symbols has one row per listed symbol in the group. early's available dates come from
        ' its price row, mDay to mDay+19.
        Dim symbols As DataTable = portfolio.InstrumentDS().Tables("Symbols")
        Dim earlyRow As DataRow = symbols.Rows.Cast(Of DataRow)().Single(Function(r) CStr(r("Symbol")) = early)
        Assert.Equal({CObj(False), groupID, earlyID, mDay, mDay.AddDays(19)},
                     {earlyRow("Excluded"), earlyRow("SystemGroupID"), earlyRow("InstrumentID"), earlyRow("AvailableStartDate"), earlyRow("AvailableEndDate")})
        Assert.Equal(2, symbols.Rows.Count)
        Dim instruments As dspPortfolio.PortfolioInstrumentCollection = portfolio.Instruments
        ' The common range is the latest start and earliest end of the included instruments:
        ' max(mDay, mDay+5) and min(mDay+19, mDay+29).
        instruments.CalculateCommonDateRange(False, "", "")
        Assert.Equal({mDay.AddDays(5), mDay.AddDays(19)}, {instruments.CommonStartDate, instruments.CommonEndDate})

        Assert.Equal(enumCompressionTypes.EndOfDay, portfolio.GetMinimumCompression())
        Assert.Equal(groupName & " data2", portfolio.GetUndefinedReferenceSymbols())
        ' Validate returns a list of messages, empty for a complete portfolio. A portfolio without
        ' groups gets exactly the missing-groups message.
        Assert.Empty(portfolio.Validate())
        Dim empty As New dspPortfolio
        empty.InitializeCurrentRecord()
        Assert.Equal({pmResources.Properties.Resources.ERROR_PORTFOLIO_MISSING_STRATEGY_GROUPS}, empty.Validate())
    End Sub

    <Fact>
    Public Sub CommonDateRangeNeedsAPriceFileForEveryIncludedInstrumentAndAnOverlap()
        Dim first As String = Unique("A")
        Dim apart As String = Unique("B")
        Dim unpriced As String = Unique("C")
        ' first spans days 0–19 and apart spans days 30–39, so they never overlap. unpriced has no
        ' price file.
        NewPricedStock(first, 0, 20)
        NewPricedStock(apart, 30, 10)
        NewStock(unpriced)
        Dim minuteGroup As New dspSystemGroup
        minuteGroup.StrategyInstanceIDs = {NewInstance(Param("Length", "3")).DetailId}
        minuteGroup.InstrumentListIDs = {NewList(unpriced)}
        ' Adding this group makes GetMinimumCompression report Minute for the portfolio, even
        ' though the other group gives EndOfDay.
        minuteGroup.Save(New SystemGroupRecord With {.ID = -1, .Name = Unique("SG"), .Compression = 2, .Minutes = 5, .VolumeType = 1, .AssetClass = 3})
        Dim portfolio As dspPortfolio = NewPortfolio(NewGroup(NewList(first, apart)), minuteGroup.DetailId)
        Assert.Equal(enumCompressionTypes.Minute, portfolio.GetMinimumCompression())

        Dim instruments As dspPortfolio.PortfolioInstrumentCollection = portfolio.Instruments
        ' Marks every instrument Excluded unless its symbol is in included, recomputes the range,
        ' and returns the start and end dates.
        Dim Range As Func(Of String(), Date()) = Function(included)
                                                    For Each instrument As dspPortfolio.PortfolioInstrument In instruments
                                                        instrument.Excluded = Not included.Contains(instrument.Symbol)
                                                    Next
                                                    instruments.CalculateCommonDateRange(False, "", "")
                                                    Return {instruments.CommonStartDate, instruments.CommonEndDate}
                                                End Function
        ' With only first included, its whole range mDay to mDay+19 is the result.
        Assert.Equal({mDay, mDay.AddDays(19)}, Range({first}))
        ' Two included instruments with no overlap give Date.MinValue for both ends, as do an
        ' included instrument without a price file and an empty selection.
        Assert.Equal({Date.MinValue, Date.MinValue}, Range({first, apart}))
        Assert.Equal({Date.MinValue, Date.MinValue}, Range({first, unpriced}))
        Assert.Equal({Date.MinValue, Date.MinValue}, Range({}))
    End Sub

    <Fact>
    Public Sub PortfolioFileIsImportedUnderNewNamesAndIDsEachTime()
        Dim symbol As String = Unique("X")
        NewPricedStock(symbol, 0, 10)
        Dim groupID As Integer = NewGroup(NewList(symbol))
        Dim portfolio As dspPortfolio = NewPortfolio(groupID)
        portfolio.Constraints = New List(Of PortfolioConstraint) From {New PortfolioConstraint(enumConstraintType.PositionLimit, 4)}
        portfolio.PortfolioStops = New List(Of PortfolioStop) From {NewStop("Portfolio Stop Loss", Param("StopLoss", "900"))}
        portfolio.SaveDetails(prompt:=False)
        ' Written under the test data root with the .pmp extension the share provider reads.
        Dim fileName As String = Path.Combine(TestData.Root(), Unique("PF") & ".pmp")

        Dim share As New dspPortfolioShare
        ' The version string passed to Save is what GetVersion reads back, and it is then handed
        ' to Load.
        share.Save(portfolio.DetailId, fileName, "4.3.1")
        Dim version As String = share.GetVersion(fileName)
        Assert.Equal("4.3.1", version)
        ' Each import of the same file creates new records. The first gets "_1" appended to the
        ' portfolio and group names, the second "_2".
        For Each suffix As String In {"_1", "_2"}
            Dim name As String = Nothing
            Dim id As Integer
            ' Load returns an empty string on success and gives the new name and ID through its
            ' ByRef arguments.
            Assert.Equal("", share.Load(fileName, name, id, version))
            Assert.Equal(portfolio.DetailName & suffix, name)
            Dim imported As New dspPortfolio
            imported.LoadDetails(id)
            Assert.Equal(name, imported.DetailName)
            Dim group As dspSystemGroup = imported.SystemGroups.Single()
            Assert.NotEqual(groupID, group.DetailId)
            Assert.Equal(portfolio.SystemGroups(0).DetailName & suffix, group.DetailName)
            ' The imported list still holds the original symbol, while the strategy instance is
            ' new and keeps its Length value of 14.
            Assert.Equal({symbol}, group.InstrumentLists.Single().Instruments.Select(Function(i) i.Symbol).ToArray())
            Assert.NotEqual(portfolio.SystemGroups(0).StrategyInstanceIDs(0), group.StrategyInstanceIDs(0))
            Assert.Equal("14", CStr(group.StrategyInstances(0).Parameters.Single().Value))
            Assert.Equal(4.0, imported.Constraints.Single().Ratio)
            Assert.Equal("900", CStr(imported.PortfolioStops.Single().Parms.Single().Value))
        Next

        ' A file holding anything but a portfolio data set is refused before it is read.
        Dim other As String = Path.Combine(TestData.Root(), Unique("PF") & ".pmp")
        ' Any other serialized object written the same way makes GetVersion throw
        ' SerializationException.
        WriteFile(other, New List(Of Integer) From {1})
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() share.GetVersion(other))

        ' A file from another database, where the second group and the second list hold the IDs
        ' that the first ones get here.
        Dim symbols As String() = {Unique("X"), Unique("X")}
        Dim lists As Integer() = symbols.Select(Function(s) NewList(s)).ToArray()
        Array.ForEach(symbols, Sub(s) NewStock(s))
        ' GenerateDS builds the data set for a new portfolio with one group on each of the two
        ' fresh lists.
        Dim file As DataSet = share.GenerateDS(NewPortfolio(lists.Select(Function(l) NewGroup(l)).ToArray()).DetailId, Nothing)
        ' NewGroup here exists only to learn the latest group ID. If it returns 50, the file's
        ' second group becomes 51, the ID the import's first new group is then expected to get.
        ' NewList() does the same for lists.
        Renumber(file, "SystemGroup", {"SystemGroupId", "StrategyGroupId"}, NewGroup(lists(0)) + 1)
        Renumber(file, "InstrumentList", {"InstrumentListId"}, NewList() + 1)
        ' The version travels as DataSetName, and the data set is serialized in binary remoting
        ' format like the file saved at 329.
        file.DataSetName = version
        file.RemotingFormat = SerializationFormat.Binary
        WriteFile(other, file)
        Dim otherName As String = Nothing
        Dim otherID As Integer
        Assert.Equal("", share.Load(other, otherName, otherID, version))
        Dim otherImport As New dspPortfolio
        otherImport.LoadDetails(otherID)
        ' Each imported group must still resolve to its own symbol despite the ID clash. Both
        ' sides are sorted because group order is not asserted.
        Assert.Equal(symbols.OrderBy(Function(s) s), otherImport.SystemGroups.Select(Function(g) g.InstrumentLists.Single().Instruments.Single().Symbol).OrderBy(Function(s) s))
        share.Dispose()
    End Sub

    ''' <summary>Writes graph to fileName as the BinaryFormatter writes a portfolio file.</summary>
    Private Shared Sub WriteFile(ByVal fileName As String, ByVal graph As Object)
        ' FileMode.Create overwrites, so the same path can be rewritten at 365 after the failed
        ' read.
        Using stream As New FileStream(fileName, FileMode.Create)
            Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, graph)
        End Using
    End Sub

    ''' <summary>Gives the second row of a file's table the ID newID, there and in the link columns.</summary>
    Private Shared Sub Renumber(ByVal file As DataSet, ByVal table As String, ByVal links As String(), ByVal newID As Integer)
        ' Uses the second row (index 1) of the table. Every column in any table whose name matches
        ' a link name, ignoring case, has its oldID values rewritten to newID. DataTable.Select
        ' returns an array, so assigning inside the loop does not disturb the iteration.
        Dim oldID As Integer = CInt(file.Tables(table).Rows(1)("Id"))
        file.Tables(table).Rows(1)("Id") = newID
        For Each link As DataColumn In From t In file.Tables.Cast(Of DataTable)() From c In t.Columns.Cast(Of DataColumn)() Where links.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase) Select c
            For Each row As DataRow In link.Table.Select(link.ColumnName & "=" & oldID)
                row(link) = newID
            Next
        Next
    End Sub

    <Fact>
    Public Sub VersionThreeFileGivesEachGroupTheMoneyManagementOfItsFirstStrategy()
        Dim mmID As Integer = ComponentID(enumComponentType.eMoneyManagement, "Quantity per Amount")
        Dim first As dspStrategyInstance = NewInstance(Param("Length", "1"))
        Dim second As dspStrategyInstance = NewInstance(Param("Length", "2"))
        Dim group As New dspSystemGroup
        group.StrategyInstanceIDs = {first.DetailId, second.DetailId}
        group.InstrumentListIDs = {NewList(Unique("V"))}
        Dim groupName As String = Unique("SG")
        Dim groupID As Integer = group.Save(New SystemGroupRecord With {.ID = -1, .Name = groupName, .Compression = 3, .VolumeType = 1, .AssetClass = 3})
        Dim portfolio As dspPortfolio = NewPortfolio(groupID)

        ' A version-3 file keeps money management per strategy instance, not per group.
        Dim share As New dspPortfolioShare
        ' Builds a current-format file, then reshapes it into the version-3 layout. The name
        ' becomes "3.6.0", MMType moves from the group table to each instance row, and the group
        ' parameter table becomes a per-instance one.
        Dim file As DataSet = share.GenerateDS(portfolio.DetailId, Nothing)
        file.DataSetName = "3.6.0"
        file.Tables("SystemGroup").Columns.Remove("MMType")
        file.Tables("StrategyInstance").Rows.Cast(Of DataRow)().ToList().ForEach(Sub(r) r("MMType") = mmID)
        ' Clone copies only the schema, so the renamed table starts empty and takes the rows added
        ' below.
        Dim parameters As DataTable = file.Tables("StrategyGroup_MMParameter").Clone()
        parameters.TableName = "StrategyInstance_MMParameter"
        parameters.Columns("StrategyGroupID").ColumnName = "StrategyInstanceId"
        For Each instance As dspStrategyInstance In {first, second}
            For Each name As String In {"Quantity", "Amount"}
                ' Values fill columns by position. The last one is the instance ID followed by the
                ' name's length ("Quantity" has 8 letters, "Amount" 6), so instance 42 gets "428"
                ' and "426", telling the two instances' values apart.
                parameters.Rows.Add(instance.DetailId, name, name, CInt(enumParamType.exNumeric), False, "1", CStr(instance.DetailId) & name.Length)
            Next
        Next
        ' The old group table is removed before the renamed copy is added.
        file.Tables.Remove("StrategyGroup_MMParameter")
        file.Tables.Add(parameters)
        file.RemotingFormat = SerializationFormat.Binary
        Dim fileName As String = Path.Combine(TestData.Root(), Unique("PF") & ".pmp")
        WriteFile(fileName, file)

        Dim version As String = share.GetVersion(fileName)
        Assert.Equal("3.6.0", version)
        Dim portfolioName As String = Nothing
        Dim id As Integer
        Assert.Equal("", share.Load(fileName, portfolioName, id, version))
        share.Dispose()
        Dim importedGroup As New dspSystemGroup
        ' The imported group is found by its name with "_1" appended. Its parameter values carry
        ' the first instance's ID, showing the group took the first strategy's money management
        ' and ignored the second's.
        importedGroup.LoadDetails(group.SystemGroups().Single(Function(g) g.Value = groupName & "_1").Key)
        Assert.Equal(mmID, importedGroup.MoneyManagementComponentID)
        Assert.Equal({"Quantity=" & first.DetailId & "8", "Amount=" & first.DetailId & "6"},
                     importedGroup.MoneyManagementParameters.Select(Function(p) p.Name & "=" & CStr(p.Value)).ToArray())
        Dim imported As New dspPortfolio
        imported.LoadDetails(id)
        ' The imported portfolio links only to that newly imported group.
        Assert.Equal({importedGroup.DetailId}, imported.SystemGroupIDs)
    End Sub

End Class
