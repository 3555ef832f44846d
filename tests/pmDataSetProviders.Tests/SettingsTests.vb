Imports System.Data.SqlServerCe
Imports System.Globalization
Imports pmDataSetProviders
Imports pmInterface.Config
Imports pmStruct
Imports pmStruct.pmData

''' <summary>
''' Settings, strategy-group settings, margins, customization, session templates and currencies on
''' the installed database.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' The prefix is followed by the first 8 hex digits of a new GUID, so each run writes keys and
    ''' names that do not clash with rows already in the installed database.
    ''' </summary>
    Private Shared Function NewKey(ByVal thePrefix As String) As String
        Return thePrefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Random.Next excludes its upper bound, so IDs fall between 700001 and 799998. The same helper
    ''' also supplies price IDs for the session test.
    ''' </summary>
    Private Shared Function NewGroupID() As Integer
        Return 700000 + New Random().Next(1, 99999)
    End Function

    <Fact>
    Public Sub BackupCopyGetsFixedPriceDates()
        ' Work happens on a copy of the installed pmDB.sdf, not on the file itself. The Price
        ' table of that copy is then emptied and given one known row.
        Dim aRoot As String = TestData.Root()
        Dim aSource As String = Path.Combine(aRoot, NewKey("src") & ".sdf")
        Dim aCopy As String = Path.Combine(aRoot, NewKey("copy") & ".sdf")
        File.Copy(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "pmDB.sdf"), aSource)
        Using aConnection As New SqlCeConnection("Data Source='" & aSource & "'")
            aConnection.Open()
            ' With every other row deleted, the single Read below is guaranteed to see the row
            ' inserted here.
            Call New SqlCeCommand("DELETE FROM Price", aConnection).ExecuteNonQuery()
            Using aCommand As New SqlCeCommand("INSERT INTO Price (Modified, InstrumentID, StartDate, EndDate, Compression, Minutes, VolumeType) VALUES (GETDATE(), 1, @Start, @End, 3, 0, 1)", aConnection)
                aCommand.Parameters.Add("@Start", SqlDbType.DateTime).Value = New DateTime(2010, 1, 4)
                aCommand.Parameters.Add("@End", SqlDbType.DateTime).Value = New DateTime(2020, 6, 30)
                aCommand.ExecuteNonQuery()
            End Using
        End Using

        ' The duplicated database must end up with the placeholder dates 1899-01-01 to 1900-01-01
        ' in its Price row, while the source keeps 2010-01-04 to 2020-06-30.
        Call New dspBackup().CleanPriceInfoInDuplicatedPexDB(aSource, aCopy)

        ' Each tuple holds a database file, its expected StartDate and its expected EndDate.
        For Each aCase In {Tuple.Create(aCopy, New DateTime(1899, 1, 1), New DateTime(1900, 1, 1)),
                           Tuple.Create(aSource, New DateTime(2010, 1, 4), New DateTime(2020, 6, 30))}
            Using aConnection As New SqlCeConnection("Data Source='" & aCase.Item1 & "'")
                aConnection.Open()
                Using aReader As SqlCeDataReader = New SqlCeCommand("SELECT StartDate, EndDate FROM Price", aConnection).ExecuteReader()
                    Assert.True(aReader.Read())
                    Assert.Equal(aCase.Item2, aReader.GetDateTime(0))
                    Assert.Equal(aCase.Item3, aReader.GetDateTime(1))
                End Using
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SettingsFallBackToDefaultsAndAreUpdatedOrInserted()
        TestData.Root()
        Dim aConfig As New dspConfig()
        Dim aKey As String = NewKey("h11Key")
        Dim anotherKey As String = NewKey("h11Key")

        ' An unknown key reads as "", while known keys that have no stored row return their
        ' defaults, "Monthly" and "60".
        Assert.Equal("", aConfig.GetInfoValue(aKey))
        Assert.Equal("Monthly", aConfig.GetInfoValue("SharpeRatioPeriod"))
        Assert.Equal("60", aConfig.GetInfoValue("AutoPurgePeriod"))
        ' The first SetInfoValue inserts the integer 5 and the second overwrites it with "7".
        ' CreateInfoValue then refuses the existing key, and the Config table still holds exactly
        ' one row for it.
        Assert.True(aConfig.SetInfoValue(aKey, 5))
        Assert.True(aConfig.SetInfoValue(aKey, "7"))
        Assert.Equal("7", aConfig.GetInfoValue(aKey))
        Assert.False(aConfig.CreateInfoValue(aKey, "8"))
        Assert.Single(aConfig.DetailList().Tables("Config").Select("ConfigKey = '" & aKey & "'"))

        ' Saving two values returns the count 2, and the Boolean is stored as "True". Reading them
        ' back, PeriodsToPrint yields its default "50", and the fourth key, which was never saved,
        ' is expected to be the last value, "".
        Dim aValues As New Dictionary(Of String, Object) From {{aKey, 9}, {anotherKey, True}}
        Assert.Equal(2, aConfig.SaveMultipleInfoValues(aValues))
        Dim aRead As IDictionary(Of String, String) = aConfig.GetMultipleInfoValues({aKey, anotherKey, "PeriodsToPrint", NewKey("h11None")})
        Assert.Equal({"9", "True", "50", ""}, {aRead(aKey), aRead(anotherKey), aRead("PeriodsToPrint"), aRead.Values.Last()})
    End Sub

    <Fact>
    Public Sub StrategyGroupSettingsAreSavedAndReadBack()
        TestData.Root()
        Dim anID As Integer = NewGroupID()
        ' A new futures group starts with the futures trade-size default (quantity 1) and a
        ' position size limit of 50000. Its commission comes from the configured futures
        ' commission and slippage defaults.
        Dim aGroup As New pcStrategyGroupProperties(anID, pmIF.iASSET_CLASS_FUTURES)
        Dim aFutures As pcTradeSize = pcTradeSize.DefaultTradeSizeFutures
        Assert.Equal(aFutures, aGroup.TradeSize)
        Assert.Equal(1, aFutures.Quantity)
        Assert.Equal(50000, aGroup.PosLimMaxSize)
        Dim aDefaults As InstrumentCommissionSlippageDefaultRecord1 = New dspConfig().CommissionSlippageForAssetClass(pmIF.iASSET_CLASS_FUTURES)
        Assert.Equal(aDefaults.CommissionAmount, aGroup.Commission.Amount)

        ' Each changed property has to survive Save and a fresh load by the same ID. The MaxBars
        ' value is also visible in the raw group config list as "77" under MaxBarsReferenced.
        aGroup.MaxBars = 77
        aFutures.Quantity = 3
        aGroup.TradeSize = aFutures
        aGroup.LimitOrderFillType = pmOrderFillType.VolumeBased
        aGroup.LookInsideBarCfg = New dspLookInsideBarSettings(True, enumCompressionTypes.eSecond, 45)
        aGroup.Save()

        Dim aRead As New pcStrategyGroupProperties(anID, pmIF.iASSET_CLASS_FUTURES)
        Assert.Equal(77, aRead.MaxBars)
        Assert.Equal(3, aRead.TradeSize.Quantity)
        Assert.True(aRead.LimitOrderFillType = pmOrderFillType.VolumeBased)
        Assert.True(dspLookInsideBarSettings.IsEqual(aGroup.LookInsideBarCfg, aRead.LookInsideBarCfg))
        Assert.Equal("77", New dspConfig().GetStrategyGroupConfigList(anID)("MaxBarsReferenced"))

        ' CopyTo copies every checked value except the ID. The target keeps anID + 1 but takes on
        ' the futures asset class and MaxBars 77, and it receives its own look-inside-bar object,
        ' not a shared one.
        Dim aCopy As pcStrategyGroupProperties = pcStrategyGroupProperties.CreateDefault(anID + 1, pmIF.iASSET_CLASS_STOCKS)
        aRead.CopyTo(aCopy)
        Assert.Equal(anID + 1, aCopy.ID)
        Assert.Equal(pmIF.iASSET_CLASS_FUTURES, aCopy.AssetClass)
        Assert.Equal(77, aCopy.MaxBars)
        Assert.NotSame(aRead.LookInsideBarCfg, aCopy.LookInsideBarCfg)

        ' A 45-second look-inside-bar setting on a 1-minute chart is narrowed to 30. The
        ' volume-based fill type stays for Shares volume (returns False) but falls back to Legacy
        ' for Trades volume (returns True).
        aRead.AdjustLIBRange(enumCompressionTypes.Minute, 1)
        Assert.Equal(30, aRead.LookInsideBarCfg.Resolution)
        Assert.False(aRead.AdjustLimitOrderFillType(enumVolumeType.Shares))
        Assert.True(aRead.AdjustLimitOrderFillType(enumVolumeType.Trades))
        Assert.True(aRead.LimitOrderFillType = pmOrderFillType.Legacy)

        ' Switching to forex also replaces the trade size with the forex default and raises the
        ' position size limit to 10,000,000.
        aRead.ChangeAssetType(pmIF.iASSET_CLASS_FOREX)
        Assert.Equal(pmIF.iASSET_CLASS_FOREX, aRead.AssetClass)
        Assert.Equal(pcTradeSize.DefaultTradeSizeForex, aRead.TradeSize)
        Assert.Equal(10000000, aRead.PosLimMaxSize)

        ' The group wizard's rows: a value that does not convert keeps the default, other groups' rows are skipped.
        Dim aTable As New DataTable()
        aTable.Columns.Add("StrategyGroupID", GetType(Integer))
        aTable.Columns.Add("ConfigKey")
        aTable.Columns.Add("ConfigValue")
        aTable.Rows.Add(anID, "MaxBarsReferenced", "many")
        aTable.Rows.Add(anID, "PosLimMaxOrders", "9")
        aTable.Rows.Add(anID + 1, "PosLimMaxOrders", "4")
        ' Built from wizard rows, MaxBars keeps the stocks default of 50 because "many" is not a
        ' number. PosLimMaxOrders takes 9 from this group's row and ignores the 4 that belongs to
        ' anID + 1.
        Dim aWizard As New pcStrategyGroupProperties(anID, pmIF.iASSET_CLASS_STOCKS, aTable.DefaultView)
        Assert.Equal({50, 9}, {aWizard.MaxBars, aWizard.PosLimMaxOrders})
    End Sub

    <Fact>
    Public Sub TradeSizeDefaultsFollowTheirAssetClassKeys()
        TestData.Root()
        Dim aConfig As New dspConfig()
        ' The stocks default is compared as a whole value: fixed size, 100 shares, 10000 dollars,
        ' rounded down to 100, minimum 100.
        Assert.Equal(New pcTradeSize With {.IsFixed = True, .Quantity = 100, .QuantityDollars = 10000, .RoundDownTo = 100, .MinQuantity = 100}, pcTradeSize.DefaultTradeSizeStocks)
        Dim aForex As pcTradeSize = pcTradeSize.DefaultTradeSizeForex
        Assert.Equal(100000, aForex.Quantity)
        Assert.Equal(100000, aForex.MinQuantity)
        ' The forex default quantity is read from the DefaultQtyCurrency setting, while futures
        ' stay at 1. The Finally block writes back the old value because the setting lives in the
        ' shared installed database.
        Dim anOld As String = CStr(aConfig.GetInfoValue("DefaultQtyCurrency"))
        Try
            aConfig.SetInfoValue("DefaultQtyCurrency", "250000")
            Assert.Equal(250000, pcTradeSize.DefaultTradeSizeForex.Quantity)
            Assert.Equal(1, pcTradeSize.DefaultTradeSizeFutures.Quantity)
        Finally
            aConfig.SetInfoValue("DefaultQtyCurrency", anOld)
        End Try
    End Sub

    <Fact>
    Public Sub LookInsideBarRowsAreSavedLoadedAndDeletedAlone()
        TestData.Root()
        Dim anID As Integer = NewGroupID()
        Dim aConfig As New dspConfig()
        ' A plain config row is saved first so the test can show that Delete removes only the
        ' look-inside-bar data.
        aConfig.SaveStrategyGroupConfigList(anID, New Dictionary(Of String, String) From {{"MaxBarsReferenced", "60"}})
        Dim aConnection As New SqlCeConnection(dspBase.ConnectString)
        Call New dspLookInsideBarSettings(True, enumCompressionTypes.eTick, 7).Save(anID, aConnection)

        Dim aRead As New dspLookInsideBarSettings()
        ' Load must close the connection it was given once it has read the settings.
        aRead.Load(anID, aConnection)
        Assert.True(dspLookInsideBarSettings.IsEqual(New dspLookInsideBarSettings(True, enumCompressionTypes.eTick, 7), aRead))
        Assert.Equal(ConnectionState.Closed, aConnection.State)

        ' After Delete, loading the same group gives a disabled setting, while the earlier
        ' MaxBarsReferenced row is still there with its value "60".
        Call New dspLookInsideBarSettings().Delete(anID, aConnection)
        aRead = New dspLookInsideBarSettings()
        aRead.Load(anID, aConnection)
        Assert.False(aRead.IsEnabled)
        Assert.Equal(New Dictionary(Of String, String) From {{"MaxBarsReferenced", "60"}}, aConfig.GetStrategyGroupConfigList(anID))

        ' The general default is disabled at 1 minute, and the daily default renders as "1 Day".
        Assert.True(dspLookInsideBarSettings.IsEqual(New dspLookInsideBarSettings(False, enumCompressionTypes.eMinute, 1), dspLookInsideBarSettings.GetDefault()))
        Assert.Equal("1 Day", dspLookInsideBarSettings.GetDefaultDaily().ToString())
    End Sub

    <Fact>
    Public Sub CommissionSlippageAndMarginSettingsAreSavedAndReadBack()
        TestData.Root()
        Dim aConfig As New dspConfig()
        ' The first commission record is raised by 1.25, saved, and read back through its own
        ' category. Margin settings are replaced with 40, 3 and 6. The Finally block restores both
        ' the original commission and the original margins.
        Dim aList As InstrumentCommissionSlippageDefaultRecord1() = aConfig.CommissionSlippageList()
        Dim anOld As Double = aList(0).CommissionAmount
        Dim aMargins As MarginSettingsRecord = aConfig.MarginSettings()
        Try
            aList(0).CommissionAmount = anOld + 1.25
            aConfig.SaveCommissionSlippage(aList)
            Assert.Equal(anOld + 1.25, aConfig.CommissionSlippageForAssetClass(aList(0).CSCategory).CommissionAmount)

            Assert.True(aConfig.SaveMarginSettings(New MarginSettingsRecord With {.EquitiesMarginPercent = 40, .MajorCurrencyMargin = 3, .MinorCurrencyMargin = 6}))
            Dim aRead As MarginSettingsRecord = aConfig.MarginSettings()
            Assert.Equal({40.0, 3.0, 6.0}, {aRead.EquitiesMarginPercent, aRead.MajorCurrencyMargin, aRead.MinorCurrencyMargin})
        Finally
            aList(0).CommissionAmount = anOld
            aConfig.SaveCommissionSlippage(aList)
            aConfig.SaveMarginSettings(aMargins)
        End Try

        ' The copy constructor keeps the currency even when the margin is overridden. ToString
        ' gives the currency code, a space, and the margin in the default Double format.
        Dim anInfo As New MarginInfo("ESZ20", "ES", "E-mini S&P", "CME", 2500, "USD")
        Dim aCopy As New MarginInfo(anInfo) With {.Margin = 3000}
        Assert.Equal("USD " & 2500.0.ToString(), anInfo.ToString())
        Assert.Equal("USD", aCopy.Currency)
    End Sub

    <Fact>
    Public Sub SymbolRootMarginsKeepUserOverrides()
        TestData.Root()
        Dim aRoot As String = NewKey("R")
        Dim aStandard As String = NewKey("S")
        ' A second add for an existing root is refused and does not change the stored 2500. A new
        ' record is not a user override and carries a modification time within the last hour.
        Assert.True(dspConfig.AddSymbolRootMargin(aRoot, 2500, "Test root", "USD"))
        Assert.False(dspConfig.AddSymbolRootMargin(aRoot, 9999, "Again", "USD"))
        Assert.True(dspConfig.AddSymbolRootMargin(aStandard, 1200, "Standard root", "EUR"))

        Dim aRecord As MarginRecord = dspConfig.ReadMarginInfo(aRoot)
        Assert.Equal(2500, aRecord.Margin)
        Assert.False(aRecord.IsUserOverride)
        Assert.True(Math.Abs((Date.Now - aRecord.Modified).TotalHours) < 1)
        ' Older than 23 hours: the refresh finds no entitlement, so the stored margin stays as it is.
        Dim anOld As Date = Date.Now.AddDays(-2)
        ' DateModified is set directly through the database pool so the record appears two days
        ' old.
        Using anAging As New SqlCeCommand("UPDATE SymbolRootMargin SET DateModified=@Modified WHERE SymbolRoot=@Root")
            anAging.Parameters.Add("@Modified", SqlDbType.DateTime).Value = anOld
            anAging.Parameters.Add("@Root", SqlDbType.NVarChar, 50).Value = aRoot
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(anAging)
        End Using
        Assert.Equal(2500, dspConfig.GetSymbolRootMargin(aRoot))
        ' The timestamps are compared in the sortable "s" format, which is precise to the second.
        Assert.Equal(anOld.ToString("s"), dspConfig.ReadMarginInfo(aRoot).Modified.ToString("s"))

        ' Saving with the override flag stores 3000 and marks the root as user-overridden. Saving
        ' to a root that does not exist returns False.
        Assert.True(dspConfig.SaveSymbolRootMargin(aRoot, 3000, True))
        Assert.True(dspConfig.IsSymbolRootMarginUserOverride(aRoot))
        Assert.Equal(3000, dspConfig.GetSymbolRootMargin(aRoot))
        Assert.False(dspConfig.SaveSymbolRootMargin(NewKey("N"), 1, True))
        Dim aRow As DataRow = dspConfig.SymbolRootMarginList().Tables(0).Select("SymbolRoot = '" & aRoot & "'").Single()
        ' DisplayMargin is the currency code followed directly by the margin with group
        ' separators, giving "USD3,000" under a comma separator.
        Assert.Equal("USD" & 3000.ToString("#,##0"), aRow("DisplayMargin"))

        ' After both removals, only the first root is expected to be gone: aStandard still exists.
        ' The missing root reads as Nothing, and GetSymbolRootMargin throws MissingItemException
        ' for it.
        dspConfig.RemoveSymbolRootMargin(aRoot)
        dspConfig.RemoveSymbolRootMargin(aStandard)
        Assert.False(dspConfig.IsRootMarginExist(aRoot))
        Assert.True(dspConfig.IsRootMarginExist(aStandard))
        Assert.Null(dspConfig.ReadMarginInfo(aRoot))
        Assert.Throws(Of dspExceptions.MissingItemException)(Function() dspConfig.GetSymbolRootMargin(aRoot))
    End Sub

    <Fact>
    Public Sub CustomizationStartsAndFormatsInTheUserCulture()
        TestData.Root()
        Dim aCustomization As teldeviaCustomization = teldeviaCustomization.Instance()
        Dim aCulture As CultureInfo = CultureInfo.CurrentCulture
        ' The expected user culture is the current culture, except that a neutral or invariant
        ' culture is replaced by en-US. The UI locale must still equal the current culture.
        If aCulture.IsNeutralCulture OrElse aCulture.LCID = CultureInfo.InvariantCulture.LCID Then aCulture = CultureInfo.GetCultureInfo("en-US")
        Assert.Equal(aCulture.LCID, aCustomization.UserCulture.LCID)
        Assert.Equal(CultureInfo.CurrentCulture.LCID, aCustomization.UILocaleID)
        Assert.False(aCustomization.IsMaestroEnabled)
        Assert.Equal(New Uri("http://localhost/"), aCustomization.HostURL)
        Assert.Equal({Drawing.Color.FromArgb(0, 255, 0).ToArgb(), Drawing.Color.FromArgb(255, 0, 0).ToArgb()}, {aCustomization.ColorPositiveValue.ToArgb(), aCustomization.ColorNegativeValue.ToArgb()})

        ' Numbers use the user culture with the requested decimals. NaN and an unset Date produce
        ' the supplied fallback text. FormatPercentage reads 25 as 25% (shown as 0.25 "P"), and
        ' 101 falls back to "bad".
        Assert.Equal(1234.5.ToString("0.00", aCulture), aCustomization.Format(1234.5, 2))
        Assert.Equal("n/a", aCustomization.Format(Double.NaN, "n/a"))
        Assert.Equal(New Date(2020, 3, 1).ToString("d", aCulture), aCustomization.Format(New Date(2020, 3, 1)))
        Assert.Equal("-", aCustomization.Format(CType(Nothing, Date), "-"))
        Assert.Equal(0.25.ToString("P", aCulture), aCustomization.FormatPercentage(25))
        Assert.Equal("bad", aCustomization.FormatPercentage(101, "bad"))
        Assert.Contains("€", aCustomization.FormatCurrency(12.5, CultureInfo.GetCultureInfo("de-DE")))
    End Sub

    <Fact>
    Public Sub SessionTemplatesAreKeptAndLinkedToSymbols()
        TestData.Root()
        Dim aSessions As New dspSession()
        Dim aName As String = NewKey("Tmpl")
        Dim aNewName As String = NewKey("Tmpl")
        Dim aPriceID As Integer = NewGroupID()
        ' The second Add under the same name is what remains afterwards: two 11-character
        ' sessions. Linking the template to price ID 5 is what makes the rename checks below
        ' possible.
        aSessions.Add(aName, "00000000000")
        aSessions.Add(aName, "01093011600" & "12080021700")
        Assert.True(aSessions.Exists(aName))
        Assert.Single(aSessions.GetAllTemplateNames().Select("Name = '" & aName & "'"))
        aSessions.SaveSessionsForSymbol(aPriceID, 5, aName)

        ' Renaming carries the price ID 5 link and its session string over to the new name.
        aSessions.Rename(aName, aNewName)
        Assert.False(aSessions.Exists(aName))
        Assert.Equal(aNewName, aSessions.GetSessionsTemplateName(aPriceID, 5))
        Assert.Equal("01093011600" & "12080021700", aSessions.GetSessions(aPriceID, 5))
        ' The session table has one row per 11-character session. The first row starts Monday
        ' 09:30, the second ends Tuesday 17:00, and only the second has SEOC set.
        Dim aTable As DataTable = aSessions.GetSessionTable(aNewName)
        Assert.Equal(2, aTable.Rows.Count)
        Assert.Equal("Monday " & New DateTime(1, 1, 1, 9, 30, 0).ToString("hh:mm tt"), aTable.Rows(0)("Start"))
        Assert.Equal("Tuesday " & New DateTime(1, 1, 1, 17, 0, 0).ToString("hh:mm tt"), aTable.Rows(1)("End"))
        Assert.Equal({False, True}, {CBool(aTable.Rows(0)("SEOC")), CBool(aTable.Rows(1)("SEOC"))})

        ' Unlinking price ID 5 clears its template name. Deleting the template also clears the
        ' link from price ID 6 and leaves no session rows.
        aSessions.DeleteSessionsForSymbol(aPriceID, 5)
        Assert.Equal("", aSessions.GetSessionsTemplateName(aPriceID, 5))
        aSessions.SaveSessionsForSymbol(aPriceID, 6, aNewName)
        aSessions.Delete(aNewName)
        Assert.False(aSessions.Exists(aNewName))
        Assert.Equal("", aSessions.GetSessionsTemplateName(aPriceID, 6))
        Assert.Equal(0, aSessions.GetSessionTable(aNewName).Rows.Count)
    End Sub

    <Fact>
    Public Sub SortSessionsOrdersByStartDayAndTime()
        Dim aSessions As New dspSession()
        ' Three 11-character sessions are reordered by start day and time. A string shorter than
        ' one session comes back unchanged, and Nothing returns Nothing.
        Assert.Equal("00170011600" & "10830011600" & "11093051600", aSessions.SortSessions("11093051600" & "00170011600" & "10830011600"))
        Assert.Equal("123", aSessions.SortSessions("123"))
        Assert.Null(aSessions.SortSessions(Nothing))
    End Sub

    <Fact>
    Public Sub CurrencyCatalogueListsAndMarksMajors()
        TestData.Root()
        Dim aCurrency As New dspCurrency()
        ' USD appears exactly once in the catalogue. A currency's DisplayValue is its name
        ' followed by its description in parentheses.
        Assert.Single(aCurrency.getCurrencies().Tables("Currencies").Select("Name = 'USD'"))
        Dim anInfo As CurrencyInfo = aCurrency.GetCurrenciesInfo().Single(Function(c) c.Name = "EUR")
        Assert.Equal("EUR (" & anInfo.Description & ")", anInfo.DisplayValue)

        ' Loading USD fills in its name, its "$" symbol and "en-US" as its format string. Loading
        ' the unknown XYZ leaves DetailName as "".
        aCurrency.LoadCurrency("USD")
        Assert.Equal({"USD", "$", "en-US"}, {aCurrency.DetailName, aCurrency.Symbol, aCurrency.FormatString})
        aCurrency.LoadCurrency("XYZ")
        Assert.Equal("", aCurrency.DetailName)
        Assert.Equal("en-US", aCurrency.GetCurrencyCultureInfos()("USD").Name)

        ' With EUR marked as major, EURUSD counts as a major pair. A pair that repeats one
        ' currency, and a five-letter string, both fail.
        Assert.True(aCurrency.IsMajorCurrency("EURUSD"))
        Assert.False(aCurrency.IsMajorCurrency("USDUSD"))
        Assert.False(aCurrency.IsMajorCurrency("EURUS"))
        ' EUR is unmarked only for this check, and the Finally block marks it as major again.
        Try
            aCurrency.updateCurrencyMajorDesignation("EUR", False)
            Assert.False(aCurrency.IsMajorCurrency("EURUSD"))
        Finally
            aCurrency.updateCurrencyMajorDesignation("EUR", True)
        End Try

        Dim aSymbol As String = Nothing
        ' EUR resolves to "€", while the unknown QQQ returns False.
        Assert.True(dspCurrency.TryGetCurrencySymbol("EUR", aSymbol))
        Assert.Equal("€", aSymbol)
        Assert.False(dspCurrency.TryGetCurrencySymbol("QQQ", aSymbol))
    End Sub

    <Fact>
    Public Sub ConversionRateDefinitionsAreAddedAndUpdated()
        TestData.Root()
        Dim aCurrency As New dspCurrency()
        Dim aBase As String = NewKey("B")
        Dim anExchange As String = NewKey("E")
        ' Random currency codes have no rate definition. A currency paired with itself also has
        ' none, and its ID is 0.
        Assert.False(aCurrency.ExchangeRateExists(aBase, anExchange))
        Assert.False(aCurrency.ExchangeRateExists(aBase, aBase))
        Assert.Equal(0, aCurrency.GetExchangeRateID(aBase, aBase))

        ' Passing True as the third argument prefixes "!" to the symbol added with a True flag,
        ' and every symbol is followed by ",1". The ID overload returns the same entries without
        ' the prefix.
        aCurrency.addConversionRate(aBase, anExchange, "RATE1", True, 1, "RATE2", False)
        Assert.True(aCurrency.ExchangeRateExists(aBase, anExchange))
        Dim anID As Integer = aCurrency.GetExchangeRateID(aBase, anExchange)
        Assert.True(anID > 0)
        Assert.Equal({"!RATE1,1", "RATE2,1"}, aCurrency.ExchangeRateSymbols(aBase, anExchange, True))
        Assert.Equal({"RATE1,1", "RATE2,1"}, aCurrency.ExchangeRateSymbols(anID))

        ' After the update, the first symbol becomes "RATE3,2" and the empty second symbol reads
        ' as "". Asking for the reversed pair of currencies throws.
        aCurrency.updateConversionRate(anID, "RATE3", False, 2, "", True)
        Assert.Equal({"RATE3,2", ""}, aCurrency.ExchangeRateSymbols(anID, True))
        Assert.Single(aCurrency.ConversionRates().Tables("ConversionRates").Select("ID = " & anID))
        Assert.ThrowsAny(Of Exception)(Function() aCurrency.ExchangeRateSymbols(anExchange, aBase))
    End Sub

End Class
