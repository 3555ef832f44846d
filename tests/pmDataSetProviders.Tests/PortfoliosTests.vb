Imports pmDataSetProviders
Imports pmStruct.pmData
Imports TradeStation.MarketData.Common

''' <summary>
''' Portfolios with their strategy groups, allocation, constraints, stops, parameters, instruments
''' and portfolio files, on the installed database.
''' </summary>
Public Class PortfoliosTests

    ''' <summary>The seeded instrument category "Stock".</summary>
    Private Const Stock As Integer = 2
    Private Shared ReadOnly mDay As New Date(2020, 1, 6)

    Public Sub New()
        TestData.Root()
    End Sub

    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    Private Shared Function Scalar(ByVal sql As String) As Object
        Return Data.DatabasePool.Instance("pmDB.sdf").ExecuteScalar(sql)
    End Function

    ''' <summary>A stock of the platform's price source.</summary>
    Private Shared Function NewStock(ByVal symbol As String) As Integer
        Return New dspInstrument().Add(New InstrumentRecord With {.Symbol = symbol, .SymbolRoot = symbol, .Description = "Stock " & symbol,
            .Exchange = "NYSE", .InstrumentCategory = Stock, .BaseCurrency = "USD", .PointValue = 1, .MinMove = 0.01, .Margin = 1,
            .PriceSourceID = PriceSourceID.TradeStation, .RegularSession = "10930011600"})
    End Function

    ''' <summary>A symbol list holding the given symbols.</summary>
    Private Shared Function NewList(ByVal ParamArray symbols As String()) As Integer
        Dim name As String = Unique("PL")
        Dim lists As New dspInstrumentList
        Dim listID As Integer = lists.Add(New InstrumentListRecord With {.ID = -1, .Name = name, .Type = dspBase.enumSymbolListTypes.QuadaRoCustom})
        Dim members As New DataTable
        members.Columns.Add("Symbol")
        members.Columns.Add("Exchange")
        For Each symbol As String In symbols
            members.Rows.Add(symbol, "NYSE")
        Next
        lists.SaveCustomList(name, members)
        Return listID
    End Function

    ''' <summary>A daily strategy group with one strategy (parameter Length) on the given list.</summary>
    Private Shared Function NewGroup(ByVal listID As Integer) As Integer
        Dim instance As New dspStrategyInstance
        instance.NewELStrategyInstance(Unique("SI"), {New ParameterRecord With {.Name = "Length", .Type = enumParamType.exNumeric, .Value = "14", .DefaultValue = "14", .CurVal = 14}}, Now)
        Dim group As New dspSystemGroup
        group.StrategyInstanceIDs = {instance.DetailId}
        group.InstrumentListIDs = {listID}
        Return group.Save(New SystemGroupRecord With {.ID = -1, .Name = Unique("SG"), .Compression = 3, .CompressionName = "Daily", .VolumeType = 1, .AssetClass = 3})
    End Function

    ''' <summary>A new portfolio of the given groups, saved as the host program does.</summary>
    Private Shared Function NewPortfolio(ByVal ParamArray groupIDs As Integer()) As dspPortfolio
        Dim portfolio As New dspPortfolio
        portfolio.InitializeCurrentRecord()
        portfolio.SystemGroupIDs = groupIDs
        portfolio.Add(New PortfolioRecord With {.ID = -1, .Name = Unique("PF"), .Currency = "USD"})
        portfolio.LoadDetails(portfolio.DetailId, True)
        Return portfolio
    End Function

    <Fact>
    Public Sub PortfolioIsAddedLoadedSavedRenamedListedAndDeletedWithItsExecutions()
        Dim groupID As Integer = NewGroup(NewList(Unique("S")))
        Dim name As String = Unique("J39")
        Dim portfolio As New dspPortfolio
        portfolio.InitializeCurrentRecord()
        portfolio.SystemGroupIDs = {groupID}
        Dim id As Integer = portfolio.Add(New PortfolioRecord With {.ID = -1, .Name = name, .Currency = "EUR"})
        Assert.True(id > 0)
        portfolio.SystemGroupsAllocation = {New SystemGroupAllocationRecord With {.SysGrpID = groupID, .AllocationType = 2,
            .AllocationParms = {New ParameterRecord With {.Name = "Weight", .Description = "Weight", .Type = enumParamType.exNumeric, .Value = 0.4}}}}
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
        Assert.True(loaded.SaveDetails(prompt:=False))
        byName.LoadDetails(id, True)
        Assert.Equal({"CHF"}, {byName.Currency})
        Assert.Equal({groupID}, byName.SystemGroupIDs)

        Dim newName As String = Unique("J39R")
        loaded.Rename(id, newName)
        Assert.Equal(newName, loaded.Portfolios()(id))
        Assert.False(dspPortfolio.IsPortfolioNameUnique(newName))
        Assert.True(dspPortfolio.IsPortfolioNameUnique(name))
        Dim found As DataSet = loaded.SearchDetailList("Name='" & newName & "'")
        Assert.Equal(id, CInt(found.Tables("Portfolios").Rows.Cast(Of DataRow)().Single()("ID")))
        Dim processed As DateTime = loaded.UpdatePortfolioLastProcessed(id)
        byName.LoadDetails(id, True)
        Assert.Equal(processed, CDate(byName.GetInfoValue("LASTPROCESSED")), TimeSpan.FromSeconds(1))

        Dim executions As New dspExecution(loaded)
        Dim executionID As Integer = executions.Add(New ExecutionRecord With {.ID = -1, .Name = Unique("EX"), .PortfolioID = id, .Type = "Backtest", .StartDate = mDay, .EndDate = mDay.AddDays(30)})
        Assert.True(executionID > 0)
        loaded.DeleteDetailItem(False, id)
        Assert.False(loaded.DetailExists(id))
        Assert.Equal(0, executions.ExecutionList(-1, id, "").Tables(0).Rows.Count)
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM Portfolio_SystemGroup WHERE PortfolioID=" & id)))
    End Sub

End Class
