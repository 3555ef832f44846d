Imports pmDataSetProviders
Imports pmDataSetProviders.Data
Imports pmStruct.pmData

''' <summary>
''' Executions: their records in pmDB.sdf, a run's results database, the engine's readers and the
''' trade-stream files.
''' </summary>
Public Class ExecutionsTests

    Private Shared Function Unique(ByVal theName As String) As String
        Return theName & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' A new, empty portfolio saved as the host program saves one.
    ''' </summary>
    Private Shared Function NewPortfolio() As dspPortfolio
        TestData.Root()
        Dim aPortfolio As New dspPortfolio
        aPortfolio.InitializeCurrentRecord()
        aPortfolio.DetailName = Unique("Portfolio")
        aPortfolio.Currency = "USD"
        aPortfolio.DetailId = 0
        aPortfolio.SaveDetails(prompt:=False)
        Return aPortfolio
    End Function

    ''' <summary>
    ''' A new execution of thePortfolio, saved under theName with theDescription.
    ''' </summary>
    Private Shared Function NewExecution(ByVal thePortfolio As dspPortfolio, ByVal theDescription As String) As dspExecution
        Dim anExecution As New dspExecution(thePortfolio)
        anExecution.InitializeCurrentRecord()
        anExecution.DetailName = Unique("Run")
        anExecution.Description = theDescription
        anExecution.Portfolio = thePortfolio.DetailId
        anExecution.ExecutionType = AnalysisType.Price.ToString
        anExecution.InitialCapital = 25000
        anExecution.StartDate = New Date(2024, 1, 2)
        anExecution.EndDate = New Date(2024, 1, 31)
        anExecution.SaveDetails(prompt:=False)
        Return anExecution
    End Function

    Private Shared Function Scalar(ByVal theSql As String) As Object
        Return DatabasePool.Instance("pmDB.sdf").ExecuteScalar(theSql)
    End Function

    <Fact>
    Public Sub ExecutionIsAddedLoadedListedRenamedLockedAndDeleted()
        Dim aPortfolio As dspPortfolio = NewPortfolio()
        Dim aDescription As String = Unique("Backtest")
        Dim anID As Integer = NewExecution(aPortfolio, aDescription).DetailId
        Assert.True(anID > 0)

        Dim aReader As New dspExecution(aPortfolio)
        aReader.LoadDetails(anID)
        Assert.Equal(aDescription, aReader.Description)
        Assert.Equal(25000.0, aReader.InitialCapital)
        Assert.Equal(New Date(2024, 1, 31), aReader.EndDate)
        Assert.Equal(aPortfolio.DetailId, aReader.ExecutionByID(anID).PortfolioID)
        Dim aLater As Integer = NewExecution(aPortfolio, Unique("Later")).DetailId
        Assert.Equal(aLater, aReader.MostRecentExecutionByPortfolio(aPortfolio.DetailId).ID)
        Assert.Equal(0, aReader.MostRecentExecutionByPortfolio(aPortfolio.DetailId, bWalkForwardOnly:=True).ID)
        aReader.LoadMostRecentPortfolioExecution(aPortfolio.DetailId)
        Assert.Equal(aLater, aReader.DetailId)

        Dim aTable As DataTable = aReader.ExecutionList(-1, aPortfolio.DetailId).Tables("Executions")
        Assert.Equal(2, aTable.Rows.Count)
        Assert.Equal(aPortfolio.DetailName, aTable.Rows(0)("PortfolioName"))
        Assert.Equal(25000.0.ToString("C", New Globalization.CultureInfo("en-US")), aTable.Rows(0)("fmtInitialCapital"))
        Assert.Equal(0, aReader.ExecutionList(anID, -1, "'WalkForward'").Tables(0).Rows.Count)

        Assert.Equal(anID, dspExecution.FindExecutionByName(aDescription, "", aPortfolio.DetailId))
        Assert.True(aReader.RenameExecutionDescription("Renamed " & aDescription, anID))
        Assert.Equal(anID, dspExecution.FindExecutionByName("Renamed " & aDescription, "", aPortfolio.DetailId))
        Assert.Equal(-1, dspExecution.FindExecutionByName(aDescription, "", aPortfolio.DetailId))

        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql("INSERT INTO Analysis (Name, ExecutionID, Modified) VALUES ('A', " & anID & ", GetDate())")
        aReader.UpdateAutoPurgeField(anID, True)
        Assert.True(CBool(Scalar("SELECT NotPurge FROM Execution WHERE ID=" & anID)))
        Assert.True(CBool(Scalar("SELECT NotPurge FROM Analysis WHERE ExecutionID=" & anID)))
        aReader.UpdateAutoPurgeField({anID}, False)
        Assert.False(CBool(Scalar("SELECT NotPurge FROM Execution WHERE ID=" & anID)))

        aReader.ResultsID = anID
        Dim aResultsFile As String = Path.Combine(dspDirectoryMapper.Instance.DatabaseResultsDir, "pexResultDB" & anID & ".sdf")
        Assert.True(File.Exists(aResultsFile))
        Dim aLogFolder As String = Directory.CreateDirectory(Path.Combine(dspDirectoryMapper.Instance.LogDir, "Backtest-" & anID)).FullName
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

        Assert.False(aSecond.RenameExecutionDescription(aDescription, aSecond.DetailId))
        Assert.True(aFirst.RenameExecutionDescription(aDescription, aFirst.DetailId))

        Dim aChecker As New dspExecution(aPortfolio)
        aChecker.InitializeCurrentRecord()
        aChecker.ExecutionType = AnalysisType.Price.ToString
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() aChecker.CheckNameForDupe(aDescription))
        Assert.Equal(aFirst.DetailId, aChecker.DetailId)
        aChecker.ExecutionType = AnalysisType.WalkForward.ToString
        aChecker.CheckNameForDupe(aDescription)
        NewExecution(NewPortfolio(), aDescription)
        Assert.Equal(aFirst.DetailId, dspExecution.FindExecutionByName(aDescription, "", aPortfolio.DetailId))

        Dim aNames As String() = aChecker.existingExecutionNames(aPortfolio.DetailId, AnalysisType.Price)
        Assert.Equal({aFirst.DetailName, aSecond.DetailName}.OrderBy(Function(n) n), aNames)
        Assert.Null(aChecker.existingExecutionNames(aPortfolio.DetailId, AnalysisType.WalkForward))
    End Sub

    Private Shared Function NewTrade(ByVal theNumber As Integer, ByVal theType As String) As TradeRecord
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
            anOffsets.Add(aWriter.SaveTrade(NewTrade(1, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_ENTRY)))
            anOffsets.Add(aWriter.SaveTrade(NewTrade(2, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_EXIT)))
        End Using
        Dim aFile As String = dspAnalysisCfgHelper.GenerateDataStreamName(7, anExecID, False, dspAnalysisCfgHelper.FileFormat.FormatVersion3)
        Assert.Equal(anExecID & "_T_7_V3_.tlf", Path.GetFileName(aFile))
        Assert.True(File.Exists(Path.ChangeExtension(aFile, ".tlx")))

        Using aReader As New dspTradesReader(7, anExecID, False)
            Assert.Equal(2, aReader.NumberOfTradeRecords())
            Dim anIndex As TradeFileIndex = aReader.LoadTradeIdx(1)
            Assert.Equal({anOffsets(1), 72L, 42L}, {anIndex.RecPos, CLng(anIndex.PositionID), CLng(anIndex.InstrumentID)})
            Dim aTrade As TradeRecord = aReader.LoadTrade(anIndex.RecPos)
            Assert.Equal(2, aTrade.TradeNumber)
            Assert.Equal(New Date(2024, 3, 2, 14, 30, 15), aTrade.TradeDate)
            Assert.True(aTrade.IsExit)
            Assert.Equal(TradeType.LongExit, aTrade.Type)
            Assert.Equal({3.0, 2, 3}, {aTrade.RollAmount, aTrade.GroupIndex, aTrade.StrategyIndex})
            Assert.Equal(TimeSpan.FromHours(2), aTrade.TimeInTrade)
            Assert.Equal(0, aReader.LoadTrade().TradeNumber)
            aTrade = aReader.LoadTrade(anOffsets(0))
            Assert.Equal(TradeType.LongEntry, aTrade.Type)
            Assert.Equal("Fixed", aTrade.MoneyManagement)
        End Using

        Using aReader As New dspTradesReader(7, anExecID, False)
            Dim aTable As DataTable = aReader.LoadTradeMemoryStream()
            Assert.Equal(2, aTable.Rows.Count)
            Assert.Equal(7, aTable.Rows(1)("AnalysisID"))
            Assert.Equal(3.0, aTable.Rows(1)("RollAmount"))
            Assert.Equal(New Date(2024, 3, 9), aTable.Rows(0)("RunupDate"))
            Assert.Equal(DBNull.Value, aTable.Rows(0)("DrawdownDate"))
            Assert.Equal(DBNull.Value, aTable.Rows(0)("ConstraintInfo"))
        End Using
        Using aReader As New dspTradesReader(7, anExecID, False)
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
        Assert.Equal(anExecID & "_T_8WF_.tlf", Path.GetFileName(aV1))
        Using aWriter As New dspTradesWriter(8, anExecID, aV1)
            aWriter.SaveTrade(NewTrade(1, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_ENTRY), useNewFormat:=False)
            aWriter.SaveTrade(NewTrade(2, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_EXIT), useNewFormat:=False)
        End Using
        Using aReader As New dspTradesReader(8, anExecID, True)
            Assert.Equal(0, aReader.NumberOfTradeRecords())
            Assert.Equal(-1L, aReader.LoadTradeIdx(0).RecPos)
            Assert.Equal(TradeType.ShortEntry, aReader.LoadTrade().Type)
            Dim aTrade As TradeRecord = aReader.LoadTrade()
            Assert.Equal({2.0, 0, 0}, {aTrade.Price - 100, aTrade.RollAmount, aTrade.GroupIndex})
            Assert.True(aTrade.IsExit)
        End Using

        Using aWriter As New dspTradesWriter(8, anExecID, True)
            aWriter.SaveTrade(NewTrade(5, pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_ENTRY))
        End Using
        Using aReader As New dspTradesReader(8, anExecID, True)
            Assert.Equal(1, aReader.NumberOfTradeRecords())
            Assert.Equal(5, aReader.LoadTrade().TradeNumber)
        End Using
    End Sub

End Class
