Imports System.Threading
Imports pmDataSetProviders
Imports pmInterface
Imports pmInterface.pmExData
Imports pmStruct.pmData
Imports TradeStation.MarketData.Common
Imports TradeStation.MarketData.Common.Exceptions
Imports TradeStation.MarketData.Interop.CAL

''' <summary>
''' The platform's market data, strategy warehouse and sessions, through the library's classes, on
''' the stand-ins' data files under the test platform folder.
''' </summary>
Public Class MarketDataTests
    Implements IDisposable

    ''' <summary>
    ''' The test range is all of January 2024, so the EURUSD bar of 1 February written below always
    ''' falls outside it, and the later counts rely on that.
    ''' </summary>
    Private Shared ReadOnly mStart As New Date(2024, 1, 1)
    Private Shared ReadOnly mEnd As New Date(2024, 1, 31)

    ''' <summary>
    ''' Writes the market-data files: three symbols, trades of EURUSD, roll rates and one list.
    ''' </summary>
    Private Shared Sub WriteMarketData()
        ' Every file goes under the folder from TestData.Root(), so each test that calls
        ' WriteMarketData rewrites the same files before reading them.
        Dim aFolder As String = Path.Combine(TestData.Root(), "MarketData")
        Directory.CreateDirectory(Path.Combine(aFolder, "Bars"))
        Directory.CreateDirectory(Path.Combine(aFolder, "Lists"))
        ' The last field holds the sessions. The session test expects IBM's "1/1430/390
        ' 2/1430/390" to come back as two sessions: one opening at 14:30 UTC on the Monday of 7
        ' May 2012 and one on the Tuesday of 8 May 2012, each lasting 390 minutes.
        File.WriteAllLines(Path.Combine(aFolder, "Symbols.csv"), {
            "# Symbol,Root,Description,Exchange,Category,Currency,DisplayType,MinMove,PointValue,Margin,Sessions",
            "IBM,IBM,International Business Machines,NYSE," & CInt(BBGLCategory.Stock) & ",USD,0,0.01,1,,1/1430/390 2/1430/390",
            "ESH24,ES,E-mini S&P 500 Mar 2024,CME," & CInt(BBGLCategory.Future) & ",USD,1,2.5,50,12000,0/2300/1380",
            "EURUSD,EURUSD,Euro / US Dollar,FX," & CInt(BBGLCategory.Currency) & ",EUR,0,0.0001,100000,,0/2200/7200"})
        ' Each tick line ends with two volume fields. The zero-price line of 3 January and the
        ' out-of-range line of 1 February test the filtering, and the 4 January bar is the only
        ' one whose open, high, low and close differ.
        File.WriteAllLines(Path.Combine(aFolder, "Bars", "EURUSD.csv"), {
            "2024-01-02 10:00:00,1.1000,1.1000,1.1000,1.1000,5,7",
            "2024-01-02 10:00:01,1.1010,1.1010,1.1010,1.1010,3,7",
            "2024-01-02 10:00:02,1.1005,1.1005,1.1005,1.1005,2,7",
            "2024-01-02 10:00:03,1.1008,1.1008,1.1008,1.1008,4,8",
            "2024-01-03 10:00:00,0,0,0,0,1,8",
            "2024-01-04 09:00:00,1.2000,1.2100,1.1900,1.2050,6,9",
            "2024-02-01 09:00:00,1.3000,1.3000,1.3000,1.3000,1,9"})
        ' The rows give X_LNG and X_SHT per date in mixed order, plus an X_DIV row and a June row,
        ' so the roll-rate test can show that only the long and short values inside the request
        ' range are kept.
        File.WriteAllLines(Path.Combine(aFolder, "Fundamentals.csv"), {
            "EURUSD,2012-05-06,X_LNG,1.5", "EURUSD,2012-05-06,X_SHT,-0.5", "EURUSD,2012-05-07,X_SHT,-0.6",
            "EURUSD,2012-05-07,X_LNG,1.4", "EURUSD,2012-05-07,X_DIV,3", "EURUSD,2012-06-01,X_LNG,9"})
        ' The list file holds only symbols. The list test expects this file to appear under the
        ' name "Majors (2)", with the symbol count appended.
        File.WriteAllLines(Path.Combine(aFolder, "Lists", "Majors.txt"), {"EURUSD", "IBM"})
    End Sub

    ''' <summary>
    ''' A fresh provider logged on as "tester"; entitled only when the caller asks, and only for this logon.
    ''' </summary>
    Friend Shared Function LogOn(ByVal entitled As Boolean) As dspMarketDataProvider
        ' The data files are written before the provider is created, so the new instance reads
        ' this content.
        WriteMarketData()
        ' Dropping the shared instance makes Instance build a new provider, so no logon or
        ' entitlement carries over from an earlier test.
        dspMarketDataProvider.DisposeInstance()
        If entitled Then
            ' The grant has to be present while Logon runs, because the entitlement is read during
            ' the logon.
            CALUserEntitlements.Granted.Add(New Entitlements With {.AppId = 23, .Id = 200, .Value = 1})
        End If
        Try
            dspMarketDataProvider.Instance.Logon("tester")
        Finally
            ' Clearing in Finally keeps the grant from reaching any later logon, even when Logon
            ' throws.
            CALUserEntitlements.Granted.Clear()
        End Try
        ' The instance that just logged on is returned, and the same shared instance is what the
        ' data classes under test use.
        Return dspMarketDataProvider.Instance
    End Function

    ''' <summary>
    ''' The test framework disposes the class after each test, so the shared provider is reset
    ''' between tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dspMarketDataProvider.DisposeInstance()
    End Sub

    <Fact>
    Public Sub LogonConnectsReadsTheEntitlementAndLogsOnAgainAfterDispose()
        ' The same instance slot is reused for both passes of the loop, first without and then
        ' with the entitlement.
        WriteMarketData()
        For Each entitled As Boolean In {False, True}
            dspMarketDataProvider.DisposeInstance()
            Dim aProvider As dspMarketDataProvider = dspMarketDataProvider.Instance
            Dim heard As New List(Of Boolean)
            ' The handler is attached before Logon so the connection event raised during the logon
            ' is recorded.
            AddHandler aProvider.ConnectionStatusChanged, Sub(connected) heard.Add(connected)
            If entitled Then CALUserEntitlements.Granted.Add(New Entitlements With {.AppId = 23, .Id = 200, .Value = 17})
            Assert.Equal(entitled, aProvider.Logon("tester"))
            CALUserEntitlements.Granted.Clear()
            ' Exactly one event with True is expected in both passes: the connection comes up even
            ' when the entitlement is missing and the logon returns False.
            Assert.Equal({True}, heard)
            Assert.Equal(entitled, aProvider.IsLoggedOn)
            Assert.Equal(entitled, aProvider.IsEntitled)
            ' Without an entitlement the product id is expected to be -2. With one, it matches
            ' ProductId.EasyLanguage.
            Assert.Equal(If(entitled, CInt(ProductId.EasyLanguage), -2), aProvider.ProductID)
            If entitled Then
                aProvider.EnsureValidEntitlementOrThrow()
                ' The connection is still up, so a second logon keeps the entitlement it read.
                Assert.True(aProvider.Logon("tester"))
            Else
                ' With no entitlement, the guard throws dspNotAuthorized rather than returning a
                ' value.
                Assert.Throws(Of dspNotAuthorized)(Sub() aProvider.EnsureValidEntitlementOrThrow())
            End If
        Next
        ' A new instance after disposal starts logged off but still reports the user name
        ' "tester".
        dspMarketDataProvider.DisposeInstance()
        Assert.False(dspMarketDataProvider.Instance.IsLoggedOn)
        Assert.Equal("tester", dspMarketDataProvider.Instance.UserName)
    End Sub

    <Fact>
    Public Sub WithoutEntitlementEveryDataCallIsRefused()
        ' The provider is connected but not entitled, so every call below must fail on the
        ' entitlement check.
        Dim aProvider As dspMarketDataProvider = LogOn(False)
        Dim aStart As Date = mStart
        Dim symbols As New Dictionary(Of String, Integer) From {{"IBM", 1}}
        ' The list covers price bars, roll rates, instrument lookups, sessions, searches and
        ' symbol lists. Each call is built with arguments that would succeed when entitled, so a
        ' throw comes only from the missing entitlement.
        Dim calls As Action() = {
            Sub() aProvider.GetPriceBars("EURUSD", enumCompressionTypes.Daily, enumVolumeType.Shares, 1, mStart, mEnd, 1),
            Sub() aProvider.GetRollRates("EURUSD", aStart, aStart, 1),
            Sub() aProvider.GetInstrumentRecord("IBM"),
            Sub() aProvider.GetInstrumentRecords({"IBM"}, CancellationToken.None),
            Sub() aProvider.GetInstrumentDisplayTypes(symbols),
            Sub() aProvider.GetExchange("IBM"),
            Sub() aProvider.GetRawTradingSession("IBM"),
            Sub() aProvider.SearchInstrumentsByName("I", SymbolCategory.Stock),
            Sub() aProvider.SearchInstrumentByDescription("Machines", SymbolCategory.Stock),
            Sub() aProvider.RetrieveSymbolLists(),
            Sub() aProvider.GetSymbolsInList("Majors (2)")}
        For Each aCall As Action In calls
            Assert.Throws(Of dspNotAuthorized)(aCall)
        Next
    End Sub

    <Fact>
    Public Sub ExchangeRatePricesAreWrittenWithTheVolumeFieldsOfTheVolumeType()
        LogOn(True)
        Dim aManager As New dspPriceManager("")
        ' Each case pairs vol with openInterest per bar. Daily Consolidated gives {14,8, 6,9}: 2
        ' January sums 5+3+2+4=14 and keeps the last field, 8. UpDown puts a tick's volume in vol
        ' when the price rises and in openInterest when it falls: ticks of 5 and 3 up, 2 down,
        ' then 4 and 6 up. UpTicks_DownTicks gives the count 1 instead of the volume.
        Dim cases = {
            (enumCompressionTypes.Daily, enumVolumeType.Consolidated, 0, {14.0, 8.0, 6.0, 9.0}),
            (enumCompressionTypes.Ticks, enumVolumeType.UpDown, 1, {5.0, 0.0, 3.0, 0.0, 0.0, 2.0, 4.0, 0.0, 6.0, 0.0}),
            (enumCompressionTypes.Ticks, enumVolumeType.UpTicks_DownTicks, 2, {1.0, 0.0, 1.0, 0.0, 0.0, 1.0, 1.0, 0.0, 1.0, 0.0})}
        For Each c In cases
            Dim aSymbol As String = "EURUSD", aCompression As enumCompressionTypes = c.Item1, aVolume As enumVolumeType = c.Item2
            ' Each case writes to its own id from 900 upward, so the daily bars under 900 can
            ' still be read after the loop.
            Dim anInterval As Integer = 1, aStart As Date = mStart, anEnd As Date = mEnd, anID As Integer = 900 + c.Item3
            ' An empty string from RetrieveTSPrices is the success result.
            Assert.Equal("", aManager.RetrieveTSPrices(aSymbol, aCompression, aVolume, anInterval, aStart, anEnd, anID))
            ' the zero-close bar of 3 January is left out
            Dim bars As PriceBarRecord() = New PriceBar(anID).GetAllBars()
            ' The pairs list holds two values per bar, so its length halved is the expected bar
            ' count.
            Assert.Equal(c.Item4.Length \ 2, bars.Length)
            Assert.Equal(c.Item4, bars.SelectMany(Function(b) {b.vol, b.openInterest}).ToArray())
            Assert.DoesNotContain(bars, Function(b) b.closePrice = 0)
        Next
        Dim daily As PriceBarRecord() = New PriceBar(900).GetAllBars()
        ' The daily bar takes the time of the day's last tick, 10:00:03, read as UTC and shown in
        ' local time.
        Assert.Equal(New Date(2024, 1, 2, 10, 0, 3, DateTimeKind.Utc).ToLocalTime(), daily(0).PriceDate)
        ' Open is the first tick, high the 1.1010 tick, low the first tick and close the last tick
        ' of 2 January.
        Assert.Equal({1.1, 1.101, 1.1, 1.1008}, {daily(0).openPrice, daily(0).highPrice, daily(0).lowPrice, daily(0).closePrice})
    End Sub

    <Fact>
    Public Sub MinuteBarsFollowTheIntervalAndAnUnknownSymbolIsRefused()
        Dim aProvider As dspMarketDataProvider = LogOn(True)
        ' With 60-minute bars the 2 January ticks fall into one bar. Unlike RetrieveTSPrices, this
        ' call keeps the zero-close bar of 3 January, so three closes come back.
        Dim bars As IList(Of IntradayBar) = aProvider.GetPriceBars("EURUSD", enumCompressionTypes.Minutes, enumVolumeType.Shares, 60, mStart, mEnd, 1)
        Assert.Equal({1.1008D, 0D, 1.205D}, bars.Select(Function(b) b.Close).ToArray())
        ' The 2 to 4 January bars fall in one week and the 1 February bar in another, giving two
        ' weekly bars.
        Assert.Equal(2, aProvider.GetPriceBars("EURUSD", enumCompressionTypes.Weekly, enumVolumeType.Shares, 1, mStart, New Date(2024, 12, 31), 1).Count)
        ' Each lookup reports an unknown symbol with its own exception type.
        Assert.Throws(Of InvalidInstrumentException)(Function() aProvider.GetPriceBars("NOSUCH", enumCompressionTypes.Daily, enumVolumeType.Shares, 1, mStart, mEnd, 1))
        Assert.Throws(Of KeyNotFoundException)(Function() aProvider.GetInstrumentRecord("NOSUCH"))
        Assert.Throws(Of Runtime.InteropServices.ExternalException)(Function() aProvider.GetRawTradingSession("NOSUCH"))
    End Sub

    <Fact>
    Public Sub RollRatesAreDownloadedIntoTheRollRateFile()
        LogOn(True)
        Dim aRequest As New RollRateRequest With {.Symbol = "EURUSD", .rrID = 31}
        Dim aManager As New dspPriceManager("")
        ' The range May 2012 keeps the rows of 6 and 7 May and drops the June row.
        aManager.executeRollRateRequest(aRequest, New Date(2012, 5, 1), New Date(2012, 5, 31))
        Dim rates As RollRateRecord() = New RollRateFactors(31).GetAllBars()
        ' One record per date, each pairing X_LNG as the long rate with X_SHT as the short rate
        ' whatever their order in the file. The X_DIV row adds nothing.
        Assert.Equal({New Date(2012, 5, 6), New Date(2012, 5, 7)}, rates.Select(Function(r) r.RateDate).ToArray())
        Assert.Equal({1.5, -0.5, 1.4, -0.6}, rates.SelectMany(Function(r) {r.LongRate, r.ShortRate}).ToArray())
    End Sub

    <Fact>
    Public Sub SessionsAreElevenCharactersPerSessionInLocalTime()
        Dim aProvider As dspMarketDataProvider = LogOn(True)
        ' Each session end is five digits: the day-of-week number, then hour and minute, as in 1
        ' and 1430 giving "11430".
        Dim code As Func(Of Date, String) = Function(d) (CInt(d.DayOfWeek) * 10000 + d.Hour * 100 + d.Minute).ToString("00000")
        Dim expected As String = ""
        For Each aDay As Integer In {7, 8}
            Dim aStart As Date = New Date(2012, 5, aDay, 14, 30, 0, DateTimeKind.Utc).ToLocalTime()
            ' A session is a leading "1" plus start and end codes, 11 characters, with the end 390
            ' minutes after the start.
            expected &= "1" & code(aStart) & code(aStart.AddMinutes(390))
        Next
        Assert.Equal(expected, aProvider.GetRawTradingSession("IBM"))
        ' Two sessions at 11 characters each give 22.
        Assert.Equal(22, expected.Length)
    End Sub

    <Fact>
    Public Sub SymbolListsCarryTheirCountAndListTheirSymbols()
        Dim aProvider As dspMarketDataProvider = LogOn(True)
        ' The list name carries its symbol count in brackets.
        Assert.Equal({"Majors (2)"}, aProvider.RetrieveSymbolLists())
        ' The list is found both with and without the count suffix.
        For Each aName As String In {"Majors (2)", "Majors"}
            Dim symbols As IList(Of InstrumentRecord) = aProvider.GetSymbolsInList(aName)
            Assert.Equal({"EURUSD", "IBM"}, symbols.Select(Function(s) s.Symbol))
            Assert.Equal("NYSE", symbols(1).Exchange)
        Next
        ' An unknown list gives Nothing, not an empty list.
        Assert.Null(aProvider.GetSymbolsInList("Minors (2)"))
    End Sub

    <Fact>
    Public Sub InstrumentsAreDefinedFromQuotesAndFoundByNameOrDescription()
        Dim aProvider As dspMarketDataProvider = LogOn(True)
        Dim es As InstrumentRecord = dspTradeStation.GetInstrumentRecord("ESH24")
        Assert.Equal({"ESH24", "ES", "E-mini S&P 500 Mar 2024", "CME", "USD"}, {es.Symbol, es.SymbolRoot, es.Description, es.Exchange, es.BaseCurrency})
        ' The file's MinMove of 2.5 on this display type 1 entry is expected back as 0.25.
        Assert.Equal({0.25, 50.0, 12000.0}, {es.MinMove, es.PointValue, es.Margin})
        Assert.Equal(CInt(BBGLCategory.Future), es.InstrumentCategory)
        Assert.Equal(11, es.RegularSession.Length)
        Assert.Equal("FX", dspTradeStation.GetExchange("EURUSD"))
        Assert.Equal("EUR", aProvider.GetInstrumentRecord("EURUSD").BaseCurrency)
        ' The unknown symbol is skipped without an error, and results come back in the file's
        ' order, not the request's order.
        Assert.Equal({"EURUSD", "IBM"}, aProvider.GetInstrumentRecords({"IBM", "NOSUCH", "EURUSD"}, CancellationToken.None).Select(Function(r) r.Symbol))
        Dim displayTypes As New Dictionary(Of String, Integer) From {{"ESH24", 4}, {"NOSUCH", 5}}
        ' The values passed in are overwritten: ESH24 gets its display type 1 and the unknown
        ' symbol gets 0.
        Assert.Equal({1, 0}, aProvider.GetInstrumentDisplayTypes(displayTypes).Values)
        ' The name search ignores case and stays within the category: "es" finds the future ESH24,
        ' while no stock matches it.
        Assert.Equal({"ESH24"}, dspTradeStation.SearchFutureByName("es").Select(Function(r) r.Symbol))
        Assert.Empty(dspTradeStation.SearchStockByName("es"))
        Assert.Equal({"EURUSD"}, dspTradeStation.SearchForexByDescription("euro").Select(Function(r) r.Symbol))
        Assert.Equal("IBM", dspTradeStation.SearchStockByDescription("business")(0).Symbol)
    End Sub

    <Fact>
    Public Sub GetQuoteSavesAnUnknownSymbolAsANewInstrumentForTheStandardLists()
        LogOn(True)
        ' GetQuote saves the instrument on first use and returns a positive id.
        Dim aQuote As InstrumentRecord = dspInstrumentList.GetQuote("IBM")
        Assert.True(aQuote.ID > 0)
        ' A second lookup returns the saved row instead of adding a duplicate.
        Assert.Equal(aQuote.ID, dspInstrumentList.GetQuote("IBM").ID)
        Assert.Equal("International Business Machines", New dspInstrument().InstrumentByID(aQuote.ID).Description)
        Assert.Throws(Of KeyNotFoundException)(Function() dspInstrumentList.GetQuote("NOSUCH"))

        Dim lists As New dspInstrumentList()
        ' An id of -1 makes Add create a new list and return its id. Its name ties it to the
        ' market-data list read above.
        Dim aList As Integer = lists.Add(New InstrumentListRecord With {.ID = -1, .Name = "Majors (2)", .Type = dspBase.enumSymbolListTypes.QuadaRoStandard})
        lists.InstrumentListByID(aList)
        Assert.Equal({"EURUSD", "IBM"}, lists.Instruments.Select(Function(i) i.Symbol))
        ' The list's IBM entry reuses the instrument GetQuote saved earlier.
        Assert.Equal(aQuote.ID, lists.Instruments(1).ID)
        ' Deleting the list keeps it out of later tests that share the data store.
        lists.DeleteDetailItem(False, aList)
    End Sub

    <Fact>
    Public Sub PriceRequestsDownloadBarsAndUpdateThePriceRow()
        LogOn(True)
        Dim anInstrument As InstrumentRecord = dspInstrumentList.GetQuote("EURUSD")
        Dim prices As New dspPrice()
        Dim aManager As New dspPriceManager("")
        ' The request is added inside a persistent connection on the price table, which is closed
        ' again before the requests run.
        prices.OpenPersistentConnection()
        aManager.addRequest(prices, 0, anInstrument.ID, "EURUSD", anInstrument.InstrumentCategory, PriceSourceID.TradeStation,
                            CInt(enumCompressionTypes.Daily), 0, CInt(enumVolumeType.Shares), mStart, mEnd)
        prices.ClosePersistentConnection()
        aManager.executeRequests(False, Function() False)
        Dim aPrice As PriceRecord = prices.PriceIdByCompressionID(anInstrument.ID, CInt(enumCompressionTypes.Daily), 0, CInt(enumVolumeType.Shares))
        ' The price row records the requested range, not the dates of the bars received.
        Assert.Equal({mStart, mEnd}, {aPrice.StartDate, aPrice.EndDate})
        ' Two daily bars in January remain once the zero-close bar and the February bar are
        ' dropped.
        Assert.Equal({1.1008, 1.205}, New PriceBar(aPrice.ID).GetAllBars().Select(Function(b) b.closePrice))
        prices.RemovePrice(aPrice.ID)
    End Sub

    ''' <summary>
    ''' The user's open-data plug-in: two bars of any symbol, one with a zero close.
    ''' </summary>
    Public Class OpenDataPlugIn
        Implements IpmOpenData

        ''' <summary>
        ''' Initialize and Dispose do nothing, since the plug-in holds no state.
        ''' </summary>
        Public Sub Initialize() Implements IpmOpenData.Initialize
        End Sub

        Public ReadOnly Property Name As String Implements IpmOpenData.Name
            Get
                Return "Test data"
            End Get
        End Property

        ''' <summary>
        ''' The bars come back out of date order and the second has a zero close, so the download
        ''' has to drop it. Both dates are offsets from the start of the request.
        ''' </summary>
        Public Function RetrieveBars(symbol As String, compression As enumCompressionTypes, interval As Integer, startDate As Date, endDate As Date) As List(Of exPriceBarRecord) Implements IpmOpenData.RetrieveBars
            Return New List(Of exPriceBarRecord) From {
                New exPriceBarRecord With {.PriceDate = startDate.AddDays(2), .openPrice = 3, .highPrice = 4, .lowPrice = 2, .closePrice = 3.5, .vol = 10},
                New exPriceBarRecord With {.PriceDate = startDate.AddDays(1), .closePrice = 0}}
        End Function

        ''' <summary>
        ''' Nothing is returned, so any instrument details have to come from elsewhere.
        ''' </summary>
        Public Function RetrieveInstrumentRecord(symbol As String) As InstrumentRecord Implements IpmOpenData.RetrieveInstrumentRecord
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    <Fact>
    Public Sub OpenDataPlugInBarsAreDownloadedForItsPriceSource()
        LogOn(True)
        Dim strategies As New dspStrategy()
        ' The component points at this test assembly and the nested plug-in class, which the
        ' open-data manager then loads by path and class name.
        strategies.SaveComponent(New ComponentInfo With {.Name = "Test data", .Description = "", .ComponentType = enumComponentType.ePriceSource,
                                 .DLLName = GetType(OpenDataPlugIn).Assembly.Location, .DLLClass = GetType(OpenDataPlugIn).FullName})
        ' DetailId holds the id of the component just saved, which serves as the price-source id.
        Dim aSource As Integer = strategies.DetailId
        Call New dspInstrument().SavePriceSource(aSource, "Test data")
        ' The plug-in is loaded through the price-source id and reports its own name.
        Assert.Equal("Test data", dspOpenDataManager.GetOpenDataAPI(aSource).Name)
        Dim anInstrument As InstrumentRecord = dspInstrumentList.GetQuote("IBM")
        Dim prices As New dspPrice()
        Dim aManager As New dspPriceManager("")
        prices.OpenPersistentConnection()
        aManager.addRequest(prices, 0, anInstrument.ID, "IBM", anInstrument.InstrumentCategory, aSource,
                            CInt(enumCompressionTypes.Daily), 0, CInt(enumVolumeType.Shares), mStart, mEnd)
        prices.ClosePersistentConnection()
        aManager.executeRequests(False, Function() False)
        Dim aPrice As PriceRecord = prices.PriceIdByCompressionID(anInstrument.ID, CInt(enumCompressionTypes.Daily), 0, CInt(enumVolumeType.Shares))
        Dim bars As PriceBarRecord() = New PriceBar(aPrice.ID).GetAllBars()
        Assert.Equal({3.5}, bars.Select(Function(b) b.closePrice))
        ' Unlike the TradeStation download, the price row's start is the kept bar's date, two days
        ' after the request start, in local time.
        Assert.Equal(mStart.AddDays(2).ToLocalTime(), aPrice.StartDate)
        prices.RemovePrice(aPrice.ID)
        ' The loaded plug-ins are released so the next test loads them again.
        dspOpenDataManager.DisposeAll()
    End Sub

    <Fact>
    Public Sub PlatformStrategiesSessionsVersionAndRegistry()
        Dim aFolder As String = Path.Combine(TestData.Root(), "WarehouseData")
        Directory.CreateDirectory(aFolder)
        ' Each strategy file is a list of key=value lines. Input lines give name, type and
        ' default. The default " 9 " is expected back trimmed to "9", and the two Notes lines are
        ' joined with a line break.
        File.WriteAllLines(Path.Combine(aFolder, "MovAvg Cross.txt"), {
            "Date=2024-01-05", "Time=10:30:00", "Flags=Verified Buy Sell", "Input=Length,numeric, 9 ", "Input=UseStop,boolean,true",
            "Notes=Crosses of two averages.", "Notes=Long and flat."})
        File.WriteAllLines(Path.Combine(aFolder, "Gap Open.txt"), {"Flags=Verified UsesOpenNextBar Short Cover", "Input=Name,string,gap"})
        File.WriteAllLines(Path.Combine(aFolder, "Locked.txt"), {"Flags=Protected"})
        File.WriteAllLines(Path.Combine(TestData.Root(), "Sessions.txt"), {"US Equities", "", "CME Globex"})

        Dim inputs As List(Of ParameterRecord) = dspTradeStation.GetELInputs("MovAvg Cross")
        Assert.Equal({"Length", "UseStop"}, inputs.Select(Function(p) p.Name))
        Assert.Equal({"9", "true"}, inputs.Select(Function(p) CStr(p.DefaultValue)))
        Assert.Equal(enumParamType.eParamBoolean, inputs(1).Type)
        Assert.Null(dspTradeStation.GetELInputs("No Such"))
        Assert.Equal("Crosses of two averages." & Environment.NewLine & "Long and flat.", dspTradeStation.GetELNotes("MovAvg Cross"))
        ' A strategy flagged Protected returns empty notes.
        Assert.Equal("", dspTradeStation.GetELNotes("Locked"))

        Dim loaded As StrategyRecord = dspTradeStation.LoadElStrategies({"Gap Open"})(0)
        Assert.Equal({"Gap Open", "EasyLanguage", "gap"}, {loaded.Name, loaded.Type, CStr(loaded.InputParameters(0).Value)})
        Dim mine As String() = {"Gap Open", "Locked", "MovAvg Cross"}
        ' The filter drops "Gap Open", the only strategy here flagged UsesOpenNextBar. Results are
        ' narrowed to this test's files, since the warehouse may hold others.
        Dim all As StrategyRecord() = dspTradeStation.LoadAllELStrategies(dspTradeStation.StrategyFilterUsesOpenNextBar).Where(Function(s) mine.Contains(s.Name)).ToArray()
        Assert.Equal({"Locked", "MovAvg Cross"}, all.Select(Function(s) s.Name))
        Assert.Equal(pmResources.Properties.Resources.STR_STATUS_PROTECTED, all(0).Status)
        ' The Buy and Sell flags map to Buy and Sell, and the missing Short flag leaves SellShort
        ' False.
        Assert.True(all(1).Buy AndAlso all(1).Sell AndAlso Not all(1).SellShort)
        Assert.Equal(3, dspTradeStation.LoadAllELStrategies(dspTradeStation.StrategyFilterNone).Count(Function(s) mine.Contains(s.Name)))
        dspTradeStation.CloseMD()

        ' The blank line of the sessions file is left out of the list.
        Assert.Equal({"US Equities", "CME Globex"}, dspTradeStation.GetCustomSessionList())

        Assert.Equal("9.5.0.0", dspTradeStation.TSVersion)
        Assert.Equal({9, 5, 0, 0}, {dspTradeStation.TSMajorVersion, dspTradeStation.TSMinorVersion1, dspTradeStation.TSMinorVersion2, dspTradeStation.TSBuildVersion})
        Assert.True(dspTradeStation.QualifiedTSInstalled)
        ' The expected result -888 is checked as is for a version with a non-numeric part.
        Assert.Equal(-888, dspTradeStation.TSVersionComparer("9.x", "9.5"))
        dspTradeStation.CheckForMarketDataDLLReg()

        dspTradeStation.SetRegistryValue("MarketDataTestText", "abc")
        dspTradeStation.SetRegistryValue("MarketDataTestNumber", 42)
        Assert.Equal("abc", dspTradeStation.GetRegistryString("MarketDataTestText"))
        Assert.Equal(42, dspTradeStation.GetRegistryInt("MarketDataTestNumber"))
        ' A missing registry value yields the default passed in, both for numbers and for strings.
        Assert.Equal(7, dspTradeStation.GetRegistryInt("MarketDataTestMissing", 7))
        Assert.Equal("d", dspTradeStation.GetTSRegistryString("Settings", "MarketDataTestMissing", "d"))
    End Sub

End Class
