Imports pmDataSetProviders
Imports pmInterface
Imports pmInterface.pmExData
Imports pmStruct.pmData
Imports TradeStation.MarketData.Common
Imports TradeStation.MarketData.Interop.CAL

''' <summary>
''' Instruments, symbol lists, price rows, bar, roll-rate and exchange-rate files, through the
''' library's classes on the installed database and the data folder.
''' </summary>
Public Class InstrumentsTests

    ''' <summary>The seeded instrument category "Stock" (asset class Stocks).</summary>
    Private Const Stock As Integer = 2
    ''' <summary>
    ''' One generator shared by every test in the class, so that successive calls to FileID keep
    ''' drawing new values instead of restarting the same sequence.
    ''' </summary>
    Private Shared ReadOnly mRandom As New Random()
    ''' <summary>
    ''' Fixed first day for every bar, rate and price row the tests write. Other dates are built
    ''' from it with AddDays and AddHours, so each expected value can be read as an offset from this
    ''' day.
    ''' </summary>
    Private Shared ReadOnly mDay As New Date(2020, 1, 6)

    Public Sub New()
        ' xUnit builds a new instance of the class for each test, so this call runs before every
        ' test body.
        TestData.Root()
    End Sub

    Private Shared Function Unique(ByVal prefix As String) As String
        ' Appends the first eight hex digits of a new GUID in upper case; for example,
        ' Unique("J16") gives "J16" followed by eight such characters. Names and symbols stay
        ' distinct between runs and between tests on the shared database.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>An ID no row of the database uses, for files only.</summary>
    Private Shared Function FileID() As Integer
        ' Random.Next excludes its upper bound, so IDs fall between 100000 and 899999. Bar,
        ' roll-rate and exchange-rate files are named from these IDs.
        Return mRandom.Next(100000, 900000)
    End Function

    ''' <summary>
    ''' A stock of the platform's price source; its session is given, so saving it asks the platform
    ''' nothing.
    ''' </summary>
    Private Shared Function NewStock(ByVal symbol As String) As InstrumentRecord
        ' The session string is passed through unchanged. Every field the tests compare later
        ' (description, currency, point value, min move and category) is set here.
        Return New InstrumentRecord With {.Symbol = symbol, .SymbolRoot = symbol, .Description = "Stock " & symbol,
            .Exchange = "NYSE", .InstrumentCategory = Stock, .BaseCurrency = "USD", .PointValue = 1, .MinMove = 0.01,
            .PriceSourceID = PriceSourceID.TradeStation, .RegularSession = "10930011600"}
    End Function

    ''' <summary>Daily bars from mDay on, closing at firstClose, firstClose + 1, ...</summary>
    Private Shared Sub WriteBars(ByVal priceID As Integer, ByVal count As Integer, Optional ByVal firstClose As Double = 10)
        ' The Using disposes the PriceBar even if an assertion inside fails.
        Using bars As New PriceBar(priceID)
            Assert.True(bars.CreatePriceFile())
            For i As Integer = 0 To count - 1
                ' The bar for day i is dated mDay + i, with open at firstClose, high one above it,
                ' low one below it, close at firstClose + i and volume 100 + i. With count 3 and
                ' firstClose 10, the closes are 10, 11 and 12 on the first three days.
                bars.AppendBar(mDay.AddDays(i), firstClose, firstClose + 1, firstClose - 1, firstClose + i, 100 + i, 7)
            Next
            bars.ClosePriceFile()
        End Using
    End Sub

    Private Shared Function Scalar(ByVal sql As String) As Integer
        ' Converts the scalar with CInt, so the query must return one numeric cell, such as a
        ' COUNT or a Max(ID).
        Return CInt(Data.DatabasePool.Instance("pmDB.sdf").ExecuteScalar(sql))
    End Function

    Private Shared Sub Execute(ByVal sql As String)
        Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sql)
    End Sub

    Private Shared Function NewList(ByVal name As String) As Integer
        ' Passes ID -1 so that Add creates a new row. The value returned is the ID that Add gives
        ' back.
        Return New dspInstrumentList().Add(New InstrumentListRecord With {.ID = -1, .Name = name, .Type = dspBase.enumSymbolListTypes.QuadaRoCustom})
    End Function

    <Fact>
    Public Sub InstrumentIsAddedLoadedSavedListedAndDeletedWithWhatDependsOnIt()
        Dim symbol As String = Unique("J16")
        Dim instruments As New dspInstrument
        Dim record As InstrumentRecord = NewStock(symbol)
        ' The test depends on the returned ID being positive whenever a new row is created.
        Dim id As Integer = instruments.Add(record)
        Assert.True(id > 0)

        instruments.LoadDetails(id)
        Assert.Equal(symbol, instruments.DetailName)
        instruments.Description = "Edited"
        instruments.FirstBarDate = mDay
        instruments.LastBarDate = mDay.AddDays(9)
        ' Passing prompt:=False saves without asking the user anything, which a test run needs.
        Assert.True(instruments.SaveDetails(prompt:=False))
        instruments.FirstBarDate = mDay.AddDays(-3)
        ' Only the first bar date is changed after the save. The stored record below must
        ' therefore show this newer first date next to the last date saved before.
        instruments.UpdateInstrumentFirstBarDate()
        Dim stored As InstrumentRecord = New dspInstrument().InstrumentByID(id)
        Assert.Equal("Edited", stored.Description)
        Assert.Equal(mDay.AddDays(-3), stored.FirstBarDate)
        Assert.Equal(mDay.AddDays(9), stored.LastBarDate)
        Assert.Contains(instruments.DetailList(Stock).Tables(0).Rows.Cast(Of DataRow), Function(r) CStr(r("Name")) = symbol)
        Assert.Equal(pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_INSTRUMENT, instruments.PrettyType())

        Dim listID As Integer = NewList(Unique("J16L"))
        ' The list membership is inserted straight into the table, so the delete below is tested
        ' against a row that only the database knows about.
        Execute("INSERT INTO InstrumentList_Instrument (InstrumentListID, InstrumentID) VALUES (" & listID & "," & id & ")")
        Dim prices As New dspPrice
        Dim priceID As Integer = prices.AddPrice(id, mDay, mDay.AddDays(2), 3, 0, 1, False)
        WriteBars(priceID, 3)
        ' The compression 3 file registration is created only so that the delete has a registered
        ' file to remove.
        instruments.saveInstrumentFile(New InstrumentFileRecord With {.InstrumentID = id, .CompressionID = 3, .FullFileName = "daily.txt"})

        ' Passing False performs the deletion, not only the dependency check. The assertions that
        ' follow show that the price row, its bar file, the list membership and the file
        ' registration all go with the instrument.
        instruments.DeleteDetailItem(False, id)
        Assert.False(instruments.DetailExists(id))
        Assert.False(prices.DetailExists(priceID))
        Assert.False(New PriceBar(priceID).PriceFileExists())
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM InstrumentList_Instrument WHERE InstrumentID=" & id))
        ' When no file is registered, the lookup returns a record with InstrumentID -1 rather than
        ' Nothing.
        Assert.Equal(-1, instruments.InstrumentFileByCompression(id, 3, 0).InstrumentID)
    End Sub

    <Fact>
    Public Sub AddIsAnUpsertOnNameAndPriceSourceAndDeleteReportsListMemberships()
        Dim symbol As String = Unique("UPS")
        Dim instruments As New dspInstrument
        Dim record As InstrumentRecord = NewStock(symbol)
        Dim id As Integer = instruments.Add(record)
        record.Description = "Again"
        ' Adding a record with the same symbol and price source returns the existing ID and
        ' updates that row in place, as the next line checks.
        Assert.Equal(id, instruments.Add(record))
        Assert.Equal("Again", instruments.InstrumentByID(id).Description)

        ' Takes one more than the highest price source ID already defined, so the new source
        ' cannot clash with an existing one.
        Dim sourceID As Integer = instruments.GetDefinedInstrumentPriceSources().Values.Max() + 1
        instruments.SavePriceSource(sourceID, Unique("Source"))
        record.PriceSourceID = sourceID
        ' The same symbol under a different price source becomes a second instrument.
        Dim other As Integer = instruments.Add(record)
        Assert.NotEqual(id, other)
        Assert.Equal(other, instruments.GetInstrumentBySymbol(symbol, sourceID).ID)

        ' The name is already in use, so the check throws. A fresh unique name passes silently.
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() instruments.CheckNameForDupe(symbol))
        instruments.CheckNameForDupe(Unique("FREE"))
        record.BaseCurrency = " "
        ' A base currency that is only a blank makes Add throw.
        Assert.Throws(Of Exception)(Function() instruments.Add(record))

        Dim listName As String = Unique("DEP")
        Dim listID As Integer = NewList(listName)
        Execute("INSERT INTO InstrumentList_Instrument (InstrumentListID, InstrumentID) VALUES (" & listID & "," & id & ")")
        ' Passing True only reports the dependencies. The instrument still exists afterwards, as
        ' asserted two lines below.
        Dim report As DataSet = instruments.DeleteDetailItem(True, id)
        Assert.Equal(1, instruments.GetDependencyCount(report))
        Assert.Equal(listID, CInt(report.Tables("Dependencies").Rows(0)("ID")))
        ' The assertion only requires that the dependency's Name contains the list name, not that
        ' it equals it.
        Assert.Contains(listName, CStr(report.Tables("Dependencies").Rows(0)("Name")))
        Assert.True(instruments.DetailExists(id))
        ' Only the first instrument is in a list, so checking both IDs still gives one dependency.
        Assert.Equal(1, instruments.GetDependencyCount(instruments.GetDependenciesForList({id, other})))
    End Sub

    <Fact>
    Public Sub InstrumentsAreFoundByIdSymbolPriceSourceAndList()
        Dim symbols As String() = {Unique("LKA"), Unique("LKB")}
        Dim instruments As New dspInstrument
        ' ToArray runs the Select at once, so both instruments exist before any lookup is made.
        Dim ids As Integer() = symbols.Select(Function(s) instruments.Add(NewStock(s))).ToArray()

        Assert.Equal(symbols(0), instruments.InstrumentByID(ids(0)).Symbol)
        Assert.Equal(ids(1), instruments.GetInstrumentBySymbol(symbols(1), PriceSourceID.TradeStation).ID)
        ' An unknown symbol makes the lookup throw rather than return Nothing.
        Assert.Throws(Of KeyNotFoundException)(Function() instruments.GetInstrumentBySymbol(Unique("NONE"), PriceSourceID.TradeStation))
        ' The ID list is a comma-separated string. The results are sorted before comparing because
        ' the test does not rely on their order. An empty string gives Nothing.
        Assert.Equal(ids, instruments.InstrumentsByIDList(ids(0) & "," & ids(1)).Select(Function(r) r.ID).OrderBy(Function(i) i))
        Assert.Null(instruments.InstrumentsByIDList(""))
        Assert.Equal(ids(0), instruments.GetInstrumentID(symbols(0), PriceSourceID.TradeStation, -1))
        Assert.Equal(ids(0), instruments.IDFromSymbol(symbols(0), PriceSourceID.TradeStation, Stock))
        ' The lookup with -1 finds the stock, but the same lookup with category 0 returns 0.
        Assert.Equal(0, instruments.GetInstrumentID(symbols(0), PriceSourceID.TradeStation, 0))

        Dim listID As Integer = NewList(Unique("LKL"))
        For Each id As Integer In ids
            Execute("INSERT INTO InstrumentList_Instrument (InstrumentListID, InstrumentID) VALUES (" & listID & "," & id & ")")
        Next
        Assert.Equal(symbols.OrderBy(Function(s) s), instruments.InstrumentsByInstrumentLists({listID}).Select(Function(r) r.Symbol))
    End Sub

    <Fact>
    Public Sub CategoriesAndCommissionDefaultsComeWithTheInstrument()
        Dim instruments As New dspInstrument
        Assert.Equal("Stock", dspInstrument.getInstrumentCategory(Stock).InstrumentCategoryName)
        Assert.Contains(instruments.GetAllInstrumentCategories(), Function(c) c.InstrumentCategoryName = "Currency")
        instruments.Add(NewStock(Unique("CAT")))
        Assert.Contains(instruments.GetDefinedInstrumentCategories(), Function(c) c.InstrumentCategory = Stock)

        Dim fx As New InstrumentRecord With {.InstrumentCategory = 12}
        ' The record has only category 12 set. The assertion shows that SetInvestmentType then
        ' fills Margin 100, MarginType 2 and InvestmentType 0.
        instruments.SetInvestmentType(fx)
        Assert.Equal({100.0, 2, 0}, {fx.Margin, fx.MarginType, fx.InvestmentType})

        Dim config As New dspConfig
        Dim defaults As InstrumentCommissionSlippageDefaultRecord1() = config.CommissionSlippageList()
        Dim stocks As InstrumentCommissionSlippageDefaultRecord1 = defaults.First(Function(c) c.CSCategory = enumCSCategory.Stock)
        Dim saved As Double() = {stocks.CommissionAmount, stocks.SlippageTradeAmount}
        ' The commission and slippage defaults are stored settings shared by other tests, so the
        ' Finally block writes the saved values back even when an assertion fails.
        Try
            stocks.CommissionAmount = 7.5
            stocks.SlippageTradeAmount = 2
            config.SaveCommissionSlippage(defaults)
            Dim record As InstrumentRecord = NewStock("ANY")
            ' Commission amount and slippage are set to -1 and get the category defaults, 7.5 and
            ' 2. The commission percent of 0.1 is not -1 and stays as it is.
            record.CommissionAmount = -1
            record.CommissionPercent = 0.1
            record.SlippageTradeAmount = -1
            instruments.GetInstrumentCommissionSlippageValues(record)
            Assert.Equal({7.5, 0.1, 2.0}, {record.CommissionAmount, record.CommissionPercent, record.SlippageTradeAmount})
        Finally
            stocks.CommissionAmount = saved(0)
            stocks.SlippageTradeAmount = saved(1)
            config.SaveCommissionSlippage(defaults)
        End Try
    End Sub

    ''' <summary>
    ''' Logs on to the platform, which knows the symbols; the import asks it for each one's trading
    ''' sessions.
    ''' </summary>
    Private Shared Sub LogOnKnowing(ByVal symbols As IEnumerable(Of String))
        Dim marketData As String = Path.Combine(TestData.Root(), "MarketData")
        Directory.CreateDirectory(marketData)
        ' Appends rather than overwrites, so symbols added by earlier tests remain known to the
        ' platform.
        File.AppendAllLines(Path.Combine(marketData, "Symbols.csv"),
                            symbols.Select(Function(s) s & "," & s & ",Stock," & "NYSE," & CInt(BBGLCategory.Stock) & ",USD,0,0.25,50,,1/1430/390"))
        ' Dropping the current instance makes the next Instance call build a new provider, which
        ' then logs on with the updated symbol file.
        dspMarketDataProvider.DisposeInstance()
        ' The entitlement is granted only for the length of the Logon call and is cleared straight
        ' after, so other tests start without it.
        CALUserEntitlements.Granted.Add(New Entitlements With {.AppId = 23, .Id = 200, .Value = 1})
        dspMarketDataProvider.Instance.Logon("tester")
        CALUserEntitlements.Granted.Clear()
    End Sub

    <Fact>
    Public Sub SymbolsAreImportedFromTheSymbolFilesAndThroughThePlugIn()
        Dim symbols As String() = {Unique("IMA"), Unique("IMB"), Unique("IMC")}
        Dim instruments As New dspInstrument
        Dim symbolFile As String = Path.Combine(instruments.SymbolRequestDir, "pmSymbolList.txt")
        ' The thirteenth and later dash-separated parts make up the description. The assertion
        ' below expects "Crude-Oil" with its dash intact, and the first bar date of the first of
        ' March 2001 taken from the parts "3" and "2001".
        Dim lines As String() = symbols.Select(Function(s) s & "-" & s & "-NYSE-2-" & (0.25).ToString() & "-50-930-1600-3-2001-6-2002-Crude-Oil").ToArray()

        ' The first symbol is padded with spaces and a blank line follows it. The import returns
        ' only the first two symbols, trimmed and without the blank line, and then deletes the
        ' file.
        File.WriteAllLines(symbolFile, {"  " & symbols(0) & " ", "", symbols(1)})
        Assert.Equal(symbols.Take(2), instruments.ProcessSymbolListFile(symbolFile))
        Assert.False(File.Exists(symbolFile))

        LogOnKnowing(symbols)
        Dim plugIn As String = Path.Combine(dspDirectoryMapper.Instance().Base, "PriceManager.dll")
        Try
            ' The "too-short" line has too few parts for the pattern above, and the import still
            ' completes.
            File.WriteAllLines(symbolFile, {lines(0), "too-short"})
            instruments.ProcessSymbolInfoFile(symbolFile)
            Dim imported As InstrumentRecord = instruments.GetInstrumentBySymbol(symbols(0), PriceSourceID.TradeStation)
            Assert.Equal("Crude-Oil", imported.Description)
            Assert.Equal({0.25, 50.0}, {imported.MinMove, imported.PointValue})
            Assert.Equal(New Date(2001, 3, 1), imported.FirstBarDate)
            Assert.False(File.Exists(symbolFile))

            ' The plug-in lives in the program folder (the test host's here); the library's closing
            ' message box needs a display, which a test run lacks, so it ends each call with an exception.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PriceManager.dll"), plugIn, True)
            File.WriteAllLines(symbolFile, lines.Skip(1))
            ' Asks for the second symbol and for one the platform does not know. Only the known
            ' one is checked afterwards.
            Assert.ThrowsAny(Of Exception)(Function() instruments.GetInstrumentsFromSymbolManager({symbols(1), Unique("NONE")}, PriceSourceID.TradeStation, Stock))
            Assert.Equal("Crude-Oil", instruments.GetInstrumentBySymbol(symbols(1), PriceSourceID.TradeStation).Description)
            ' Before the import below, the third symbol is not yet in the database even though it
            ' is in the symbol file.
            Assert.Equal(0, instruments.GetInstrumentID(symbols(2), PriceSourceID.TradeStation, -1))
            Assert.ThrowsAny(Of Exception)(Function() instruments.importInstrumentsWithoutExecution(PriceSourceID.TradeStation))
            Assert.True(instruments.GetInstrumentID(symbols(2), PriceSourceID.TradeStation, Stock) > 0)
        Finally
            dspMarketDataProvider.DisposeInstance()
            File.Delete(symbolFile)
            ' The plug-in is deleted only when it was copied into a folder other than the test
            ' host's, so the copy the tests read from is left in place.
            If Path.GetDirectoryName(plugIn) <> AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) Then File.Delete(plugIn)
        End Try
    End Sub

    <Fact>
    Public Sub EachSymbolLineImportsFromItsOwnCategoryAndTheSymbolFileIsWhereThePlugInReadsIt()
        Dim symbols As String() = {Unique("FUA"), Unique("STK"), Unique("FUB"), Unique("PLG")}
        Dim instruments As New dspInstrument
        ' Symbols at odd positions get the Stock category and those at even positions get category
        ' 0. Each symbol is also its own description.
        Dim lines As String() = symbols.Select(Function(s, i) s & "-" & s & "-NYMEX-" & If(i Mod 2 = 1, Stock, 0) & "-1-1-930-1600-3-2001-6-2002-" & s).ToArray()
        LogOnKnowing(symbols)
        Dim plugIn As String = Path.Combine(dspDirectoryMapper.Instance().Base, "PriceManager.dll")
        Try
            ' Writes only the first three lines. The fourth symbol is kept for the plug-in further
            ' down.
            File.WriteAllLines(instruments.SymbolDataFileName, lines.Take(3))
            instruments.ProcessSymbolInfoFile(instruments.SymbolDataFileName)
            ' The second symbol, whose line carries the Stock category, is imported with
            ' investment type 1 and a stored margin of 50.
            Assert.Equal({1, 50}, {instruments.GetInstrumentBySymbol(symbols(1), PriceSourceID.TradeStation).InvestmentType,
                                   Scalar("SELECT Margin FROM Instrument WHERE Name='" & symbols(1) & "'")})
            ' The third symbol, whose line carries category 0, is found under category 0.
            Assert.True(instruments.GetInstrumentID(symbols(2), PriceSourceID.TradeStation, 0) > 0)
            Dim master As New DataTable()
            For Each column As String In {"Name", "SymbolRoot", "BaseCurrency", "Exchange", "InstrumentCategory", "PointValue", "MinMove", "Margin", "InvestmentType", "FirstBarDate", "LastBarDate", "Description", "PriceSource", "PriceSourceID", "SessionStartTime", "SessionEndTime", "DisplayType"}
                master.Columns.Add(column, GetType(Object))
            Next
            ' Category 0, margin 10 and investment type 1; the session and display columns are
            ' DBNull.
            Dim row As DataRow = master.Rows.Add(symbols(0), symbols(0), "USD", "NYMEX", 0, 1.0, 1.0, 10.0, 1, mDay, mDay, "m", "TS", PriceSourceID.TradeStation, DBNull.Value, DBNull.Value, DBNull.Value)
            Dim fromMaster As InstrumentRecord = instruments.InstrumentFromSymbolMasterRow(row)
            ' Converting the row yields investment type 1 and margin type 1.
            Assert.Equal({1, 1}, {fromMaster.InvestmentType, fromMaster.MarginType})

            ' The plug-in reads the symbol file in the platform's Templates folder, where
            ' SymbolDataFileName puts it.
            File.WriteAllLines(instruments.SymbolDataFileName, lines.Skip(3))
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PriceManager.dll"), plugIn, True)
            ' The call ends with an exception for the reason given in the earlier test, but the
            ' assertion below shows the symbol was imported before that happened.
            Assert.ThrowsAny(Of Exception)(Function() instruments.GetInstrumentsFromSymbolManager({symbols(3)}, PriceSourceID.TradeStation, Stock))
            Assert.True(instruments.GetInstrumentID(symbols(3), PriceSourceID.TradeStation, Stock) > 0)
        Finally
            dspMarketDataProvider.DisposeInstance()
            File.Delete(instruments.SymbolDataFileName)
            If Path.GetDirectoryName(plugIn) <> AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) Then File.Delete(plugIn)
        End Try
    End Sub

    <Fact>
    Public Sub PriceFilesAreRegisteredOncePerCompressionAndTheInstrumentExportsAsXml()
        Dim symbol As String = Unique("XML")
        Dim instruments As New dspInstrument
        Dim id As Integer = instruments.Add(NewStock(symbol))
        Dim record As New InstrumentFileRecord With {.InstrumentID = id, .CompressionID = 2, .Minutes = 5, .FullFileName = "a.txt", .FileFormatID = 1}
        Dim fileID As Integer = instruments.saveInstrumentFile(record)
        record.FullFileName = "b.txt"
        ' Saving again with the same instrument, compression and minutes returns the existing file
        ' ID and replaces the file name, so there is one registration per compression.
        Assert.Equal(fileID, instruments.saveInstrumentFile(record))
        Dim found As InstrumentFileRecord = instruments.InstrumentFileByCompression(id, 2, 5)
        ' Both values are compared as strings so they fit in one array.
        Assert.Equal({fileID.ToString(), "b.txt"}, {found.InstrumentFileID.ToString(), found.FullFileName})
        ' A manually entered price is requested from the file registered for its compression.
        Dim prices As New dspPrice
        Dim priceID As Integer = prices.AddPrice(id, mDay, mDay, 2, 5, 1, False)
        Dim requests As New dspPriceManager("")
        requests.addRequest(prices, priceID, id, symbol, Stock, exPriceSource.Prc_ManualEnter, 2, 5, 1)
        ' There is no file registered for compression 2 with 15 minutes, so the request fails with
        ' a message naming the symbol.
        Dim noFile As Exception = Assert.Throws(Of Exception)(Sub() requests.addRequest(prices, priceID, id, symbol, Stock, exPriceSource.Prc_ManualEnter, 2, 15, 1))
        Assert.Contains("Price source was not defined for symbol " & symbol, noFile.Message)
        Assert.Equal(-1, instruments.InstrumentFileByCompression(id, 2, 15).InstrumentID)
        ' After the registration is cleared, the lookup reports -1, just as it does for a
        ' compression that was never registered.
        instruments.ClearInstrumentFile(fileID)
        Assert.Equal(-1, instruments.InstrumentFileByCompression(id, 2, 5).InstrumentID)

        instruments.LoadDetails(id)
        ' LoadDetails must run first, since the XML is built from the loaded details.
        Dim node As Xml.XmlNode = instruments.ToXML()
        Assert.Equal({id.ToString(), symbol, "Stock " & symbol, "USD"},
                     {node("InstrumentID").InnerText, node("Symbol").InnerText, node("Description").InnerText, node("Currency").InnerText})
    End Sub

    <Fact>
    Public Sub SymbolListIsAddedLoadedRenamedSavedAndDeletedAfterItsDependencyCheck()
        Dim name As String = Unique("J21")
        Dim symbol As String = Unique("MEM")
        Dim instrumentID As Integer = New dspInstrument().Add(NewStock(symbol))
        Dim lists As New dspInstrumentList
        Dim listID As Integer = NewList(name)
        Dim members As New DataTable
        members.Columns.Add("Symbol")
        members.Columns.Add("Exchange")
        members.Rows.Add(symbol, "NYSE")
        lists.SaveCustomList(name, members)

        lists.LoadDetails(listID)
        Assert.Equal(name, lists.DetailName)
        Assert.Equal(dspInstrumentList.enumInstrumentListStatus.Loaded, lists.Status)
        Assert.Equal({instrumentID}, lists.InstrumentIDs)
        Assert.Equal({symbol}, New dspInstrumentList().SymbolListSymbols(listID))
        Assert.Contains(lists.DetailList().Tables(0).Rows.Cast(Of DataRow), Function(r) CInt(r("ID")) = listID)
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() lists.CheckNameForDupe(name))

        lists.RenameList(name, name & "X")
        Assert.Equal(name & "X", lists.SymbolLists()(listID))
        lists.LoadDetails(listID, True)
        Assert.True(lists.SaveDetails(prompt:=False))
        Assert.Equal(listID, lists.DetailId)
        Execute("INSERT INTO InstrumentList_Instrument (InstrumentListID, InstrumentID) VALUES (" & listID & "," & instrumentID & ")")
        Assert.Equal(symbol, CStr(lists.InstrumentsByID(listID).Tables(0).Rows(0)("Name")))

        Dim group As String = Unique("GRP")
        Execute("INSERT INTO SystemGroup (Name) VALUES ('" & group & "')")
        Dim groupID As Integer = Scalar("SELECT Max(ID) FROM SystemGroup")
        Execute("INSERT INTO SystemGroup_InstrumentList (SystemGroupID, InstrumentListID) VALUES (" & groupID & "," & listID & ")")
        Dim report As DataSet = lists.DeleteDetailItem(True, listID)
        Assert.Equal({groupID.ToString(), group}, {report.Tables("Dependencies").Rows(0)("ID").ToString(), CStr(report.Tables("Dependencies").Rows(0)("Name"))})
        Assert.True(lists.DetailExists(listID))
        Assert.Equal(1, lists.GetDependencyCount(lists.HasDependency(listID)))
        lists.DeleteDetailItem(False, listID)
        Assert.False(lists.DetailExists(listID))
        Assert.Equal(0, lists.GetDependencyCount(lists.HasDependency(listID)))
    End Sub

    <Fact>
    Public Sub SymbolListFilesAreWrittenReadAndRegistered()
        Dim name As String = Unique("CSL")
        Dim lists As New dspInstrumentList
        Dim symbols As New DataTable
        symbols.Columns.Add("Symbol")
        symbols.Columns.Add("Exchange")
        symbols.Rows.Add("AAA", "NYSE")
        symbols.Rows.Add("BBB", "NASDAQ")
        lists.SaveCustomList(name, symbols)
        lists.SaveCustomList(name, symbols, 5)

        Assert.Equal({"AAA", "BBB"}, lists.CustomListSymbols(name))
        Assert.Equal({"AAA", "BBB"}, lists.CustomListSymbols(name, 5))
        Assert.Equal("NASDAQ", CStr(lists.CustomListSymbolsDataTable(name).Rows(1)("Exchange")))
        Assert.Equal(2, lists.CustomListSymbolsDataTable(name, 0).Rows.Count)
        Assert.Throws(Of FileNotFoundException)(Function() lists.CustomListSymbols(Unique("NONE")))

        Dim listID As Integer = CInt(lists.LoadCustomSymbolLists().Select("Name='" & name & "'").Single()("ID"))
        Assert.True(listID > 0)
        Assert.Equal(listID, lists.InstrumentListIDByName(enumSymbolListType.QuadaRoCustom, name))
        Assert.Equal(listID, CInt(lists.LoadCustomSymbolLists().Select("Name='" & name & "'").Single()("ID")))
        Dim openData As DataRow = lists.LoadCustomSymbolLists(True).Select("Name='" & name & "'").Single()
        Assert.Equal({CInt(enumSymbolListType.OpenData), 5}, {CInt(openData("ILType")), CInt(openData("ComponentID"))})

        lists.SaveCachedList(listID, New List(Of InstrumentRecord) From {New InstrumentRecord With {.Symbol = "AAA", .Exchange = "NYSE"}})
        Assert.Equal("""AAA"",""NYSE""", File.ReadAllLines(Path.Combine(dspDirectoryMapper.Instance().TempDir, "CSL", "StdList" & listID & ".csl")).Last())
    End Sub

    <Fact>
    Public Sub PriceRowsAreAddedFoundListedAndRemoved()
        Dim symbol As String = Unique("PRC")
        Dim instrumentID As Integer = New dspInstrument().Add(NewStock(symbol))
        Dim prices As New dspPrice
        Dim priceID As Integer = prices.AddPrice(instrumentID, mDay, mDay.AddDays(5), 2, 5, 1, False)
        Assert.True(priceID > 0)
        ' Adding the same instrument and compression again returns the existing ID and moves the
        ' end date to the ninth day, as the assertion on EndDate confirms.
        Assert.Equal(priceID, prices.AddPrice(instrumentID, mDay, mDay.AddDays(9), 2, 5, 1, False))
        Assert.Equal(priceID, prices.PriceIdByCompression(instrumentID, "Min", 5, 1).ID)
        ' Without the last argument, a missing compression gives ID 0. Passing True creates the
        ' row and gives a nonzero ID.
        Assert.Equal(0, prices.PriceIdByCompressionID(instrumentID, 2, 15, 1).ID)
        Assert.NotEqual(0, prices.PriceIdByCompressionID(instrumentID, 2, 15, 1, True).ID)
        Assert.Equal(mDay.AddDays(9), prices.PriceByID(priceID).EndDate)
        Dim row As DataRow = prices.PriceList(priceID).Tables("Prices").Rows(0)
        Assert.Equal({symbol, "5"}, {CStr(row("Symbol")), row("Minutes").ToString()})
        ' RemoveBadPrice leaves this row in place, while RemovePrice deletes it.
        prices.RemoveBadPrice(priceID)
        Assert.True(prices.DetailExists(priceID))
        prices.RemovePrice(priceID)
        Assert.False(prices.DetailExists(priceID))

        prices.OpenPersistentConnection()
        ' The quick add is given no dates. The four bars written below give the row a start on the
        ' first day and an end on the fourth, which PriceIdByCompressionQuick reports.
        Dim quickID As Integer = prices.AddPriceQuick(instrumentID, symbol, 3, "Daily", 0, 1)
        Assert.Equal(quickID, prices.GetPriceID(instrumentID, 3, 0, 1))
        WriteBars(quickID, 4)
        Dim quick As PriceRecord = prices.PriceIdByCompressionQuick(instrumentID, 3, 0, 1)
        Assert.Equal({mDay, mDay.AddDays(3)}, {quick.StartDate, quick.EndDate})
        Assert.Equal(0, prices.GetPriceID(instrumentID, 4, 0, 1))
        ' As with PriceIdByCompressionID, passing True creates the missing row.
        Assert.True(prices.GetPriceID(instrumentID, 4, 0, 1, True) > 0)
        ' The assertion that follows runs after the persistent connection has been closed.
        prices.ClosePersistentConnection()
        prices.RemoveBadPrice(quickID)
        Assert.False(prices.DetailExists(quickID))
    End Sub

    <Fact>
    Public Sub PriceRowKeepsItsVolumeTypeThroughLoadAndSave()
        Dim instrumentID As Integer = New dspInstrument().Add(NewStock(Unique("VOL")))
        ' The argument 2 before the last is the volume type. The lookup after LoadDetails and
        ' SaveDetails must still find the row by that value.
        Dim priceID As Integer = New dspPrice().AddPrice(instrumentID, mDay, mDay.AddDays(5), 3, 0, 2, False)
        Dim prices As New dspPrice
        prices.LoadDetails(priceID)
        Assert.True(prices.SaveDetails())
        Assert.Equal(priceID, prices.PriceIdByCompressionID(instrumentID, 3, 0, 2).ID)
        Dim otherID As Integer = New dspInstrument().Add(NewStock(Unique("VOL")))
        ' Changing the instrument, and then the compression, must each reach the stored row on
        ' SaveDetails.
        prices.InstrumentId = otherID
        Assert.True(prices.SaveDetails())
        Assert.Equal(otherID, prices.PriceByID(priceID).InstrumentID)
        prices.CompressionName = dspBase.GetCompressionFromID(4)
        Assert.True(prices.SaveDetails())
        Assert.Equal(4, prices.PriceByID(priceID).CompressionID)
    End Sub

    <Fact>
    Public Sub BarFilesAreWrittenAndReadByIndexAndDateRange()
        Dim priceID As Integer = FileID()
        WriteBars(priceID, 5)
        Using bars As New PriceBar(priceID)
            ' Five bars written from a first close of 10 have closes 10 to 14, so bar index 2 is
            ' the third day with close 12.
            Assert.Equal({mDay.AddDays(2).ToString(), "12"}, {bars.GetBar(2).PriceDate.ToString(), bars.GetBar(2).closePrice.ToString()})
            Assert.Equal(5, bars.GetAllBars().Length)
            Assert.Equal({11.0, 12.0, 13.0}, bars.GetBars(1, 3).Select(Function(b) b.closePrice))
            ' The range from the first day to the third returns the first and second days only, so
            ' the bar on the end date is excluded.
            Assert.Equal({mDay.AddDays(1), mDay.AddDays(2)}, bars.GetBarsForDateRange(mDay.AddDays(1), mDay.AddDays(3)).Select(Function(b) b.PriceDate))
        End Using
        Dim startDate, endDate As Date
        Dim prices As New dspPrice
        prices.GetAvailablePrices(priceID, startDate, endDate)
        ' The start and end dates come from the bar file: the first day and the fifth.
        Assert.Equal({mDay, mDay.AddDays(4)}, {startDate, endDate})

        Dim extract As Integer = FileID()
        Dim extractBars As New List(Of exPriceBarRecord) From {New exPriceBarRecord With {.PriceDate = mDay, .closePrice = 3, .vol = 9}}
        Dim extractFile As String = New PriceBar(extract).PriceFileName
        ' The extract is written to the file name the PriceBar for that ID would use, so it can be
        ' read back by ID.
        Call New PriceBar().savePriceExtract(extractFile, extract, extractBars, mDay, mDay)
        Assert.Equal({3.0, 9.0}, New PriceBar(extract).GetAllBars().SelectMany(Function(b) {b.closePrice, b.vol}))

        Dim liveFolder As String = Path.Combine(TestData.Root(), "Live")
        Directory.CreateDirectory(liveFolder)
        Using live As New PriceBar(priceID, liveFolder)
            ' An empty live file must exist before OpenLivePriceFile(False) will open it.
            File.WriteAllBytes(live.LivePriceFileName, {})
            Assert.True(live.OpenLivePriceFile(False))
            live.AppendBar(mDay.AddDays(5), 1, 2, 0.5, 1.5, 10, 0)
            live.CloseLivePriceFile()
            Assert.Equal(1.5, live.GetLiveBars().Single().closePrice)
        End Using

        ' This ID begins with the same digits as priceID, for example 123456 and 1234560. The
        ' assertions show that Delete removes only the exact file and leaves this one.
        Dim neighbour As Integer = priceID * 10
        WriteBars(neighbour, 1)
        Call New PriceBar().Delete(priceID)
        Assert.False(New PriceBar(priceID).PriceFileExists())
        Assert.True(New PriceBar(neighbour).PriceFileExists())
    End Sub

    <Fact>
    Public Sub BarIndexLookupHoldsAtTheEdgesOfTheFile()
        Dim priceID As Integer = FileID()
        WriteBars(priceID, 5)
        Dim inside As New PriceBar(priceID, mDay.AddDays(1).AddHours(1), mDay.AddDays(3).AddHours(1))
        ' The start index moves forward to the first bar at or after the start time, and the end
        ' index moves back to the last bar at or before the end time. One hour past the first and
        ' third days gives indices 2 and 3.
        Assert.Equal({2, 3}, {inside.StartPriceIdx, inside.EndPriceIdx})
        Assert.Equal({mDay.AddDays(2), mDay.AddDays(3)}, inside.GetDates())
        Dim outside As New PriceBar(priceID, mDay.AddDays(-10), mDay.AddDays(10))
        ' Dates outside the file are clamped to its first and last bars, indices 0 and 4.
        Assert.Equal({0, 4}, {outside.StartPriceIdx, outside.EndPriceIdx})
        Dim gapID As Integer = FileID()
        Using gap As New PriceBar(gapID)
            Assert.True(gap.CreatePriceFile())
            For Each day As Integer In {0, 1, 2, 5}
                gap.AppendBar(mDay.AddDays(day), 1, 1, 1, 1, 1, 1)
            Next
        End Using
        ' The bars are on days 0, 1, 2 and 5. A range ending on day 4 stops at day 2 and does not
        ' reach across the gap to day 5.
        Assert.Equal({mDay, mDay.AddDays(1), mDay.AddDays(2)}, New PriceBar(gapID, mDay, mDay.AddDays(4)).GetDates())
        Dim bars As New PriceBar(priceID)
        Assert.Equal({mDay}, bars.GetBarsForDateRange(mDay.AddDays(-10), mDay.AddDays(1)).Select(Function(b) b.PriceDate))
        ' The range lies wholly after the last bar, on day 4, so the result is Nothing. The next
        ' range ends on the first bar, which is excluded, and also gives Nothing.
        Assert.Null(bars.GetBarsForDateRange(mDay.AddDays(5), mDay.AddDays(9)))
        Assert.Null(bars.GetBarsForDateRange(mDay.AddDays(-10), mDay))
        Dim startDate, endDate As Date
        bars.GetPriceFileDateRange(FileID(), startDate, endDate)
        ' For a file that does not exist, both dates come back as Date.MaxValue.
        Assert.Equal({Date.MaxValue, Date.MaxValue}, {startDate, endDate})
    End Sub

    <Fact>
    Public Sub BarsAreAppendedAfterTheLastOneAndQueriesThatFindNoneLetTheFileGo()
        Dim priceID As Integer = FileID()
        WriteBars(priceID, 2)
        ' Each query finds no bars: a window inside the first day, a range after the file, and a
        ' range whose only bar date is excluded.
        Dim queries As Func(Of Object)() = {Function() New PriceBar(priceID, mDay.AddHours(1), mDay.AddHours(2)).GetDates(),
            Function() New PriceBar(priceID).GetBarsForDateRange(mDay.AddDays(9), mDay.AddDays(10)),
            Function() New PriceBar(priceID).GetBarsForDateRange(mDay.AddHours(1), mDay.AddDays(1))}
        For i As Integer = 0 To queries.Length - 1
            Assert.Null(queries(i)())
            ' The file opens for appending only once the query has let it go.
            Using bars As New PriceBar(priceID)
                Assert.True(bars.OpenPriceFile(False), "after query " & i)
                ' Appends days 2, 3 and 4 with closes 12 to 14 after the two written bars, whose
                ' closes are 10 and 11. This gives the five closes checked at the end.
                bars.AppendBar(mDay.AddDays(2 + i), 1, 1, 1, 12 + i, 1, 1)
            End Using
        Next
        Assert.Equal({10.0, 11.0, 12.0, 13.0, 14.0}, New PriceBar(priceID).GetAllBars().Select(Function(b) b.closePrice))
    End Sub

    <Fact>
    Public Sub RollRateFilesAreWrittenReadAndDeleted()
        Dim rateID As Integer = FileID()
        Using rates As New RollRateFactors(rateID)
            Assert.True(rates.CreateRollRateFile())
            For i As Integer = 0 To 4
                ' The rate dated i days after the first has long rate i and short rate -i.
                rates.AppendRollRate(New RollRateRecord With {.RateDate = mDay.AddDays(i), .LongRate = i, .ShortRate = -i})
            Next
            rates.CloseRollRateFile()
            ' The range from the third day to the fifth yields the records with long rates 1, 2
            ' and 3.
            Assert.Equal({1.0, 2.0, 3.0}, rates.GetRollRatesForDateRange(mDay.AddDays(2), mDay.AddDays(4)).Select(Function(r) r.LongRate))
            Assert.Equal(5, rates.GetAllBars().Length)

            Dim found As Date
            ' For one hour past the third day, True gives the record at or before that time (index
            ' 2). False gives the next record (index 3) and sets found to its date.
            Assert.Equal(2, rates.GetRollRateFileStartIdx(mDay.AddDays(2).AddHours(1), 0, True, found))
            Assert.Equal(3, rates.GetRollRateFileStartIdx(mDay.AddDays(2).AddHours(1), 0, False, found))
            Assert.Equal(mDay.AddDays(3), found)
            ' No record lies at or before the day before the file starts, so the result is -1.
            Assert.Equal(-1, rates.GetRollRateFileStartIdx(mDay.AddDays(-1), 0, True, found))
            ' An end date past the file clamps to the last record, index 4.
            Assert.Equal(4, rates.GetRollRateFileEndIdx(mDay.AddDays(9), found))
            Assert.Equal(3, rates.GetEffectiveBarIdxForDate(mDay.AddDays(3).AddHours(1), 1))
        End Using
        Dim other As New RollRateFactors()
        Assert.True(other.RollDataExistsForDateRange(rateID, mDay.AddDays(1), mDay.AddDays(3)))
        ' Data starting from the first day counts as covering a range from one hour past it. A
        ' range starting a day before the file does not.
        Assert.False(other.RollDataExistsForDateRange(rateID, mDay.AddDays(-1), mDay.AddDays(3)))
        Call New RollRateFactors().Delete(rateID)
        Assert.False(New RollRateFactors(rateID).RollRateFileExists())
    End Sub

    <Fact>
    Public Sub RollRatesAreAppendedAfterTheLastOneAndLookupsThatFindNoneLetTheFileGo()
        Dim rateID As Integer = FileID()
        Using rates As New RollRateFactors(rateID)
            Assert.True(rates.CreateRollRateFile())
            rates.AppendRollRate(New RollRateRecord With {.RateDate = mDay})
        End Using
        Dim found As Date
        ' Every lookup finds nothing. Its Boolean is False when no start index is found or when
        ' the range returns Nothing.
        Dim lookups As Func(Of Boolean)() = {Function() New RollRateFactors(rateID).GetRollRateFileStartIdx(mDay.AddDays(-1), 0, True, found) >= 0,
            Function() New RollRateFactors(rateID).GetRollRatesForDateRange(mDay.AddDays(9), mDay.AddDays(10)) IsNot Nothing,
            Function() New RollRateFactors(rateID).GetRollRatesForDateRange(mDay.AddHours(1), mDay.AddDays(1)) IsNot Nothing}
        For i As Integer = 0 To lookups.Length - 1
            Assert.False(lookups(i)())
            ' After each empty lookup, the data still covers one hour past the first day up to the
            ' last record.
            Assert.True(New RollRateFactors().RollDataExistsForDateRange(rateID, mDay.AddHours(1), mDay.AddDays(i)), "after lookup " & i)
            Using rates As New RollRateFactors(rateID)
                Assert.True(rates.OpenRollRateFile(False))
                ' Appends days 1 to 3 with long rates 1 to 3 after the first record, whose rate is
                ' 0.
                rates.AppendRollRate(New RollRateRecord With {.RateDate = mDay.AddDays(1 + i), .LongRate = 1 + i})
            End Using
        Next
        Assert.Equal({0.0, 1.0, 2.0, 3.0}, New RollRateFactors(rateID).GetAllBars().Select(Function(r) r.LongRate))
    End Sub

    <Fact>
    Public Sub ExchangeRatesAreBuiltFromBidAndAskFilesAndReadByDate()
        Dim bid As Integer = FileID()
        Dim ask As Integer = FileID()
        Dim rateID As Integer = FileID()
        ' The bid closes are 2 to 6 and the ask closes are 4 to 8 over days 0 to 4.
        WriteBars(bid, 5, 2)
        WriteBars(ask, 5, 4)
        Dim currency As New dspCurrency
        currency.CalculateExchangeRateDates(New CurrencyExchangeRecord With {.ExchangeRateID = rateID, .IsDailyRate = True,
                                            .PriceID1 = bid, .PriceAskID1 = ask, .InversePrice1 = True}, mDay, mDay.AddDays(4))
        Assert.True(currency.ExchangeDataExistsForDateRange(rateID, True, mDay.AddHours(1), mDay.AddDays(4)))
        ' A range starting exactly on the first rate date reports no data, while one starting an
        ' hour later does.
        Assert.False(currency.ExchangeDataExistsForDateRange(rateID, True, mDay, mDay.AddDays(4)))

        currency.InitializeExchangeRate(rateID, True, mDay, mDay.AddDays(4))
        currency.GetEffectiveRatesForDate(mDay.AddDays(1))
        ' With InversePrice1 set, the second day has bid 3 and ask 5, which gives a winning rate
        ' of 1/5 and a losing rate of 1/3.
        Assert.Equal({1 / 5, 1 / 3}, {currency.WinningExchangeRate, currency.LosingExchangeRate})
        currency.GetEffectiveRatesForDate(mDay.AddDays(1).AddHours(12))
        ' A time within the second day still gets that day's rate.
        Assert.Equal(1 / 5, currency.WinningExchangeRate)
        currency.GetEffectiveRatesForDate(mDay.AddDays(-1))
        ' A date before the first rate gets the first day's rates, where bid 2 and ask 4 give 1/4
        ' and 1/2.
        Assert.Equal({1 / 4, 1 / 2}, {currency.WinningExchangeRate, currency.LosingExchangeRate})
        currency.TerminateExchangeRate()

        ' Bid and ask days (the range is their overlap, days 0 to 4), then the rates built as
        ' "day:bid/ask". When one side's bars in range end first, the other side's later days still
        ' come, each once, carrying that side's last close.
        Dim cases(,) As String = {{"01234", "01256", "0:10/20 1:11/21 2:12/22 3:13/22 4:14/22"},
            {"01256", "01234", "0:10/20 1:11/21 2:12/22 3:12/23 4:12/24"}, {"0124", "01235", "0:10/20 1:11/21 2:12/22 3:12/23 4:14/23"}}
        For c As Integer = 0 To 2
            For side As Integer = 0 To 1
                Using bars As New PriceBar({bid, ask}(side))
                    Assert.True(bars.CreatePriceFile())
                    For Each day As Char In cases(c, side)
                        ' Val turns the day digit into a number. Bid closes are 10 plus the day
                        ' and ask closes are 20 plus the day, which is how each pair in the
                        ' expected strings is read.
                        bars.AppendBar(mDay.AddDays(Val(day)), 1, 1, 1, 10 + 10 * side + Val(day), 1, 1)
                    Next
                End Using
            Next
            currency.CalculateExchangeRateDates(New CurrencyExchangeRecord With {.ExchangeRateID = rateID, .IsDailyRate = True,
                                                .PriceID1 = bid, .PriceAskID1 = ask}, mDay, mDay.AddDays(4))
            ' Rates are read straight from the cached daily rate file for the rate ID.
            Dim rates As Byte() = File.ReadAllBytes(Path.Combine(dspDirectoryMapper.Instance().DataCacheDir, "pm-" & rateID & "-daily.erb"))
            ' Each record is 24 bytes: a date stored with ToBinary, then two doubles for bid and
            ' ask. Each record is printed as its day offset from mDay, then bid/ask.
            Assert.Equal(cases(c, 2), String.Join(" ", Enumerable.Range(0, rates.Length \ 24).Select(Function(i) _
                Date.FromBinary(BitConverter.ToInt64(rates, 24 * i)).Subtract(mDay).Days & ":" & BitConverter.ToDouble(rates, 24 * i + 8) & "/" & BitConverter.ToDouble(rates, 24 * i + 16))))
        Next
    End Sub

    <Fact>
    Public Sub EveryLoadedRateIsReachedAndARebuiltRateFileHoldsOnlyTheNewRates()
        Dim bid As Integer = FileID()
        Dim ask As Integer = FileID()
        Dim rate As New CurrencyExchangeRecord With {.ExchangeRateID = FileID(), .IsDailyRate = True, .PriceID1 = bid, .PriceAskID1 = ask}
        WriteBars(bid, 5, 2)
        WriteBars(ask, 5, 4)
        Dim currency As New dspCurrency
        currency.CalculateExchangeRateDates(rate, mDay, mDay.AddDays(4))
        currency.InitializeExchangeRate(rate.ExchangeRateID, True, mDay, mDay.AddDays(4))
        For Each day As Integer In {3, 4, 9}
            currency.GetEffectiveRatesForDate(mDay.AddDays(day))
            ' Without inversion, the winning rate is the bid close and the losing rate is the ask
            ' close, so a day d gives 2 + d and 4 + d. Day 9 lies past the last rate and gets day
            ' 4's rates, 6 and 8.
            Assert.Equal({2.0 + Math.Min(day, 4), 4.0 + Math.Min(day, 4)}, {currency.WinningExchangeRate, currency.LosingExchangeRate})
        Next

        ' Rebuilt from two days of prices, the file ends on the second day.
        WriteBars(bid, 2, 2)
        WriteBars(ask, 2, 4)
        ' The prices now cover only the first two days, and the rebuild drops the earlier rates
        ' for days 2 to 4.
        currency.CalculateExchangeRateDates(rate, mDay, mDay.AddDays(4))
        Assert.True(currency.ExchangeDataExistsForDateRange(rate.ExchangeRateID, True, mDay.AddHours(1), mDay.AddDays(1)))
        Assert.False(currency.ExchangeDataExistsForDateRange(rate.ExchangeRateID, True, mDay.AddHours(1), mDay.AddDays(2)))
    End Sub

    <Fact>
    Public Sub CrossRatesMultiplyBothPairsOverTheirCommonDates()
        Dim files As Integer() = {FileID(), FileID(), FileID(), FileID()}
        Dim rateID As Integer = FileID()
        WriteBars(files(0), 3, 2)
        WriteBars(files(1), 3, 3)
        WriteBars(files(2), 1, 5)
        WriteBars(files(3), 1, 7)
        Dim currency As New dspCurrency
        currency.CalculateExchangeRateDates(New CurrencyExchangeRecord With {.ExchangeRateID = rateID, .IsDailyRate = True,
            .PriceID1 = files(0), .PriceAskID1 = files(1), .PriceID2 = files(2), .PriceAskID2 = files(3)}, mDay, mDay.AddDays(2))
        Dim rates As Byte() = File.ReadAllBytes(Path.Combine(dspDirectoryMapper.Instance().DataCacheDir, "pm-" & rateID & "-daily.erb"))
        ' The second pair has a bar only on day 0, so the common dates reduce to one 24-byte
        ' record.
        Assert.Equal(24, rates.Length)
        Assert.Equal(mDay, Date.FromBinary(BitConverter.ToInt64(rates, 0)))
        ' Day 0's bids 2 and 5 multiply to 10, and its asks 3 and 7 multiply to 21.
        Assert.Equal({10.0, 21.0}, {BitConverter.ToDouble(rates, 8), BitConverter.ToDouble(rates, 16)})
    End Sub

End Class
