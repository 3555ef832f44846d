Imports pmStruct.pmData
Imports TradeStation.MarketData
Imports TradeStation.MarketData.Common
Imports TradeStation.MarketData.Interop
Imports TradeStation.MarketData.Interop.CAL
Imports TradeStation.MarketData.Interop.CAL.Fundamentals
Imports pmError
Imports TsShareNet

Partial Public NotInheritable Class dspMarketDataProvider
    Implements IDisposable

    Public Event ConnectionStatusChanged(isConnected As Boolean)

    Private Shared m_Lock As Object = New Object
    Private Shared m_Instance As dspMarketDataProvider = Nothing

    Private m_UserName As String = Nothing
    Private m_ProductID As Integer = -1

    Private mInstrumentRecordCache As Dictionary(Of String, InstrumentRecord) = New Dictionary(Of String, InstrumentRecord)
    Private mSymbolListCache As SortedList(Of String, SymbolList)

    Private m24HrSession As New Sessions(SessionType.IntraDay)

    Private Const MAX_WAIT_TIME As Integer = 5000

    ''' <summary>
    ''' Created lazily under m_Lock. After DisposeInstance, the next call builds a new instance with
    ''' a new connection.
    ''' </summary>
    Public Shared Function Instance() As dspMarketDataProvider

        SyncLock m_Lock
            If IsNothing(m_Instance) Then
                m_Instance = New dspMarketDataProvider
            End If
        End SyncLock

        Return m_Instance

    End Function

    Public Shared Sub DisposeInstance()

        SyncLock m_Lock
            If Not IsNothing(m_Instance) Then
                m_Instance.Dispose()
                m_Instance = Nothing
            End If
        End SyncLock

    End Sub

#Region "CAL properties"

    Private WithEvents mCALConnection As CALConnection = Nothing
    Private WithEvents mConnectionStatus As MarketDataConnectionStatusObserver = Nothing

    ' This variable keeps track of the provider which is responsible for data access.
    Private mCalMarketDataProvider As CALMarketDataProvider

    ' Provider for the user's symbol lists.
    Private mSymbolListProvider As CALSymbolListProvider

    ' Provider for fundamental data.
    Private mFundamentalsProvider As CALFundamentalsProvider


    ' Event signalled when authentication process changes (successful or unsuccessful).
    Private mAuthenticationChangedEvt As New System.Threading.AutoResetEvent(False)

#End Region

    ''' <summary>
    ''' Unless the connection is already up, ProductID is forced to -2 first, so IsEntitled stays
    ''' false until a connection event sets it.
    ''' A timeout or a missing entitlement clears the providers and returns False. A COMException is
    ''' rethrown, while any other exception is logged and returns False. The connection is kept and
    ''' reused on the next logon.
    ''' </summary>
    Public Function Logon(Optional ByVal theUserName As String = "") As Boolean

        Try
            Dim alreadyConnected As Boolean = Not IsNothing(mConnectionStatus) AndAlso mConnectionStatus.IsConnected
            If Not alreadyConnected Then
                m_ProductID = -2
            End If
            m_UserName = theUserName

            'save the UserName on registry so it is used as the default one next time
            dspTradeStation.SetRegistryValue("USERNAME", m_UserName)

            If IsNothing(mCALConnection) Then

                mCALConnection = New TradeStation.MarketData.Interop.CAL.CALConnection(theUserName, String.Empty, False)
                ' Subscribe to the observer which receives the connectivity status.
                mConnectionStatus = New MarketDataConnectionStatusObserver
                mCALConnection.Status.Subscribe(mConnectionStatus)

            End If

            ' By around 5 seconds, should know whether we are entitled.
            ' Entitlement is tested only after the connection status arrives.
            If (Not alreadyConnected AndAlso Not mAuthenticationChangedEvt.WaitOne(MAX_WAIT_TIME)) OrElse Not IsEntitled Then
                Cleanup()
            Else

                ' Providers exist only after a successful logon.
                mCalMarketDataProvider = New CALMarketDataProvider(mCALConnection, False, Nothing)
                mSymbolListProvider = New CALSymbolListProvider(mCALConnection, Nothing)
                mFundamentalsProvider = New CALFundamentalsProvider(mCALConnection, Nothing)

            End If

        Catch Interop As System.Runtime.InteropServices.COMException

            PexErrorLog.Write("Fatal Error: CAL Layer is down. MarketData failed: " & Interop.Message)
            Throw

        Catch ex As Exception

            PexErrorLog.Write("Fatal Error: User logon failed: " & ex.Message)
            Return False

        End Try

        Return IsLoggedOn

    End Function

    ''' <summary>
    ''' Only AggregateException is caught here. Other exceptions from disposing the provider
    ''' propagate to the caller.
    ''' </summary>
    Private Sub Cleanup()

        Try

            If Not IsNothing(mCALConnection) Then
                ClearProviders()
            End If

        Catch ex As AggregateException

            PexErrorLog.Write("Exception during cleanup: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Checks the product entitlement only, not the connection. Methods that need the connection
    ''' also test IsLoggedOn.
    ''' </summary>
    Public Sub EnsureValidEntitlementOrThrow()

        'The caller should have entitled to access dsp Market data methods
        If Not IsEntitled Then
            ' Not authorized due to invalid entitlement.
            Throw New dspNotAuthorized("Not logged on in Tradestation Network", -1)
        End If

    End Sub

    ''' <summary>
    ''' Builds the all-days session that GetPriceBars uses only for minute bars.
    ''' </summary>
    Private Sub CreateDefault24HourSessions()

        m24HrSession = New Sessions(SessionType.IntraDay)

        Dim days As New List(Of DayOfWeek)

        days.Add(DayOfWeek.Sunday)
        days.Add(DayOfWeek.Monday)
        days.Add(DayOfWeek.Tuesday)
        days.Add(DayOfWeek.Wednesday)
        days.Add(DayOfWeek.Thursday)
        days.Add(DayOfWeek.Friday)
        days.Add(DayOfWeek.Saturday)

        Dim newSession As New Session
        ' Start hour is local midnight expressed in UTC hours, matching the UTC reading of session
        ' times; at UTC-5 this is 5. Only the whole-hour part of the offset is kept, and the
        ' offset is read once, when the session is built.
        newSession.Hour = (24 - TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).Hours) Mod 24
        newSession.Minutes = 00
        ' 1439 minutes is 23 hours 59 minutes, so the session spans each day from local midnight
        ' to 23:59.
        newSession.Duration = 1439
        newSession.Settlement = 0
        newSession.Dribble = 0
        newSession.Reset = True

        Dim sessionsLst As New List(Of Session)
        sessionsLst.Add(newSession)

        m24HrSession.Add_Sessions(days, sessionsLst)

    End Sub

    ' Handles connection events.
    Private Sub dspMarketDataAccess_ConnectionEvent(ByVal theNewStateConnected As Boolean) Handles mConnectionStatus.ConnectionEvent

        ' Reset the entitlement until it is determined again.
        m_ProductID = -2

        ' When disconnected, the product stays -2, so IsEntitled and IsLoggedOn are false and the
        ' data calls throw dspNotAuthorized.
        If theNewStateConnected Then
            'Need to call this api again to update the account type after logout and subsequent log on
            'This call will return Product Id for the account logged in.
            Dim calUserEntitlement As IList(Of Entitlements) = (New CALUserEntitlements(mCALConnection)).GetEntitlements()

            ' App ID = 23, entitlement ID = 200
            Dim calEntitlement = calUserEntitlement.FirstOrDefault(Function(x) (x.AppId = 23 AndAlso x.Id = 200))
            If Not IsNothing(calEntitlement) Then
                ' Only values 1 and 17 grant a product. Any other value, or no matching
                ' entitlement, leaves -2.
                Select Case calEntitlement.Value
                    Case 1
                        'signify entitlement of both ESys and ELearn
                        m_ProductID = Global.pmStruct.pmData.ProductId.ProSystem
                    Case 17
                        m_ProductID = Global.pmStruct.pmData.ProductId.EasyLanguage
                    Case Else
                        m_ProductID = -2
                End Select
            End If

            ' set the entitlement based on Customization dll for testing purposes 
            If m_ProductID < 0 AndAlso teldeviaCustomization.Instance.IsMaestroEnabled Then
                PexErrorLog.Write("Entitlement set through Customization dll")
                m_ProductID = Global.pmStruct.pmData.ProductId.ProSystem
            End If

            PexErrorLog.Write("Entitled to Product ID " & m_ProductID)
        End If

        ' The event is raised before the wait handle is set, so ConnectionStatusChanged handlers
        ' run before Logon resumes and already see the new entitlement.
        RaiseEvent ConnectionStatusChanged(theNewStateConnected)
        mAuthenticationChangedEvt.Set()

    End Sub ' dspMarketDataAccess_ConnectionEvent

    ''' <summary>
    ''' Retrieve Rollover rates for given instrument.
    ''' </summary>
    ''' <param name="theSymbol"></param>
    ''' <param name="theStartDate"></param>
    ''' <param name="theEndDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRollRates(ByVal theSymbol As String, ByRef theStartDate As Date, ByRef theEndDate As Date, rrid As Integer) As IDictionary(Of Integer, RollRateRecord)

        EnsureValidEntitlementOrThrow()

        ' Returns Nothing when Logon has not created the fundamentals provider. The ByRef dates
        ' are only read, never changed.
        If IsNothing(FundamentalsProvider) Then
            Return Nothing
        End If

        Dim fundamentalRecords As IEnumerable(Of FundamentalRecord) = Nothing

        ' This flag is set on the shared market data provider and stays set for later bar
        ' requests.
        mCalMarketDataProvider.ContinueOnInvalidBars = True

        Try
            Dim criteria As FundamentalQueryCriteria = FundamentalQueryCriteria.Create(theStartDate, theEndDate, Nothing, Nothing, Nothing, Nothing)
            Dim fields As IEnumerable(Of FundamentalField) = FundamentalsProvider.GetAllFields(System.Globalization.CultureInfo.GetCultureInfo("en-US"), New System.Globalization.RegionInfo("US")).Where(Function(f) f.Name = "X_LNG" OrElse f.Name = "X_SHT").Select(Function(g) g).ToList
            fundamentalRecords = FundamentalsProvider.GetFundamentalRecords(theSymbol, fields, criteria)
        Catch ex As Exception
            PexErrorLog.Write("dspTradeStation.RetrieveRollRates: Exception in MarketData.dll")
            PexErrorLog.WriteArgs("  while retrieving the rollrates for ", theSymbol, "DateRange ", Convert.ToString(theStartDate), "-", Convert.ToString(theEndDate))
            PexErrorLog.Write(ex)
            Throw
        End Try

        Dim dictionary As New Dictionary(Of Integer, RollRateRecord)
        Dim parsedInstrumentQuote As New RollRateRecord
        Dim key As Integer

        For Each rrecord As FundamentalRecord In fundamentalRecords

            'get the rollratedata for currently parsed record
            parsedInstrumentQuote = New RollRateRecord

            ' A record without a reporting date aborts the whole call, and no partial dictionary
            ' is returned.
            If Not rrecord.ReportingPeriodDate.HasValue Then
                Throw New NullReferenceException("Roll Rate period is not defined")
            End If

            ' Date key in yyyymmdd form. 6 May 2012 gives 2012*10000 + 5*100 + 6 = 20120506, so
            ' the long and short records of one date merge into a single RollRateRecord.
            key = rrecord.ReportingPeriodDate.Value.Date.Year * 10000 + rrecord.ReportingPeriodDate.Value.Date.Month * 100 + rrecord.ReportingPeriodDate.Value.Date.Day

            'check if dictionary holding processed records contains key that is identical with currently parsed record
            If dictionary.ContainsKey(key) Then
                'retrieve data from the dictionary to update them
                parsedInstrumentQuote = dictionary.Item(key)

                Select Case rrecord.Field.Name
                    Case "X_LNG"
                        parsedInstrumentQuote.LongRate = rrecord.Value
                    Case "X_SHT"
                        parsedInstrumentQuote.ShortRate = rrecord.Value
                End Select

                dictionary.Item(key) = parsedInstrumentQuote
            Else
                parsedInstrumentQuote.RateDate = New Date(rrecord.ReportingPeriodDate.Value.Date.Year, rrecord.ReportingPeriodDate.Value.Date.Month, rrecord.ReportingPeriodDate.Value.Date.Day)

                ' The first record seen for a date sets the other rate to 0. A later record for
                ' the other field fills it in. Only X_LNG and X_SHT are requested, so other names
                ' do not occur.
                Select Case rrecord.Field.Name
                    Case "X_LNG"
                        parsedInstrumentQuote.LongRate = rrecord.Value
                        parsedInstrumentQuote.ShortRate = 0
                    Case "X_SHT"
                        parsedInstrumentQuote.LongRate = 0
                        parsedInstrumentQuote.ShortRate = rrecord.Value
                End Select
                dictionary.Add(key, parsedInstrumentQuote)
            End If

        Next 'rrecord

        Return dictionary

    End Function ' GetRollRates

    Public Function GetPriceBars(ByVal symbol As String, ByVal compression As enumCompressionTypes, ByVal volType As enumVolumeType, ByVal interval As Integer, ByVal startTime As Date, ByVal endTime As Date, ByVal pbid As Integer) As IList(Of IntradayBar)

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        Try
            ' So that when the caller asks for a bar during the after-hours, we return nothing for the
            ' requested period instead of returning null (invalid) bar(s) to the caller.
            mCalMarketDataProvider.ContinueOnInvalidBars = True

            ' Only minute compression uses interval. Day, week and tick bars are always requested
            ' with interval 1.
            Dim chartInterval As Integer = 1
            Dim chartUnit As ChartResolutionUnit = ChartResolutionUnit.Day

            Select Case compression
                Case enumCompressionTypes._TYPE_DAY
                    chartUnit = ChartResolutionUnit.Day
                Case enumCompressionTypes._TYPE_MINUTE
                    chartInterval = interval
                    chartUnit = ChartResolutionUnit.Minute
                Case enumCompressionTypes._TYPE_TICK
                    chartUnit = ChartResolutionUnit.Tick
                Case enumCompressionTypes._TYPE_WEEK
                    chartUnit = ChartResolutionUnit.Week
                Case Else
                    ' Any other compression value is rejected here, before CAL is queried.
                    Throw New System.IndexOutOfRangeException("Compression argument does not represent a valid compression value: " & Convert.ToString(CInt(compression)))
            End Select

            Dim marketDataCriteria As BarQueryCriteria
            ' Minute bars use the all-days local session, and the other compressions pass no
            ' session.
            If compression = enumCompressionTypes._TYPE_MINUTE Then
                marketDataCriteria = New BarQueryCriteria(chartInterval, chartUnit, ChartType.StandardBar, Nothing, 0, startTime, endTime, m24HrSession, 0, 0, 0)
            Else
                marketDataCriteria = New BarQueryCriteria(chartInterval, chartUnit, ChartType.StandardBar, Nothing, 0, startTime, endTime, Nothing, 0, 0, 0)
            End If
            Dim mdStrm As IObservable(Of IntradayBar) = mCalMarketDataProvider.GetBars(Of IntradayBar)(symbol, marketDataCriteria)

            Dim mdbuilder As New TMarketDataListBuilder(Of IntradayBar)
            mdStrm.Subscribe(mdbuilder)
            Dim marketDataBars As IList(Of IntradayBar) = mdbuilder.GetBarsWithWait

            Return marketDataBars

        Catch ex As TradeStation.MarketData.Common.Exceptions.InvalidInstrumentException

            PexErrorLog.Write("dspTradeStation.RetrieveBars: Exception in MarketData.dll")
            PexErrorLog.Write(ex)

            Throw ex
        Catch ex As Exception

            PexErrorLog.Write("dspTradeStation.RetrieveBars: General Exception in MarketData.dll")
            PexErrorLog.Write(ex)

            Throw ex
        End Try

    End Function ' GetPriceBars

    Public Sub ClearCALLogfile()

        Dim sCALLogfilename As String = IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.Logs), "CAL.LOG")

        If IO.File.Exists(sCALLogfilename) Then
            IO.File.Delete(sCALLogfilename)
        End If

    End Sub ' ClearCALLogfile

    Public Sub RenameCALLogfile(ByVal sym As String)

        Dim sCALLogfilename As String = IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.Logs), "CAL.LOG")
        Dim sCALNewLogfilename As String = IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.Logs), "CAL_" & sym & ".LOG")

        ' An existing CAL_sym.LOG is deleted first, since File.Move fails when the target exists.
        If IO.File.Exists(sCALNewLogfilename) Then
            IO.File.Delete(sCALNewLogfilename)
        End If

        If IO.File.Exists(sCALLogfilename) Then
            IO.File.Move(sCALLogfilename, sCALNewLogfilename)
        End If

    End Sub 'RenameCALLogfile

    Public Function GetInstrumentRecords(ByVal theSymbols As IEnumerable(Of String), theCancellationToken As Threading.CancellationToken) As List(Of InstrumentRecord)

        EnsureValidEntitlementOrThrow()

        Dim symbolsToQuery As New List(Of String)
        Dim returnList As New List(Of InstrumentRecord)

        ' we are only going to query things that we don't have in the cache.
        For Each sym As String In theSymbols

            ' Cached records come first, in input order, and the queried ones follow in CAL's
            ' order, so the result is not in input order. Records fetched here are not added to
            ' the cache. Symbols whose quote has an error are logged and left out.
            If mInstrumentRecordCache.ContainsKey(sym) Then
                returnList.Add(mInstrumentRecordCache(sym))
            Else
                symbolsToQuery.Add(sym)
            End If

            ' Check for cancellation ONLY in the loop
            If Not IsNothing(theCancellationToken) And theCancellationToken.IsCancellationRequested Then
                ' This loop is outside the Try, so cancellation here reaches the caller as
                ' TaskCanceledException.
                Throw New Threading.Tasks.TaskCanceledException
            End If

        Next

        Dim qAllQuotes As IList(Of Quote)

        Try
            qAllQuotes = Nothing
            qAllQuotes = mCalMarketDataProvider.GetQuote((New QuoteQueryCriteria(GetCALFieldArray(), Nothing, 0)), symbolsToQuery.ToArray)

            ' Check for cancellation while converting the results.
            ' In the case of multiple quote symbols, the call is blocking,
            ' so checking earlier has no benefit.
            For Each qSymbol As Quote In qAllQuotes

                If String.IsNullOrEmpty(qSymbol.Error) Then
                    returnList.Add(CommonQuoteToInstrumentRecord(qSymbol))
                Else
                    PexErrorLog.Write("dspTradestation.GetInstrumentRecord - No quote for " & qSymbol.Symbol)
                End If


                ' This runs inside the Try, so cancellation here reaches the caller as
                ' ExternalException, with the OperationCanceledException as inner.
                If Not IsNothing(theCancellationToken) Then
                    theCancellationToken.ThrowIfCancellationRequested()
                End If

            Next qSymbol

        Catch ex As Exception

            PexErrorLog.WriteArgs("dspTradestation.GetInstrumentRecords() MD Query failed: ", ex.Message)
            Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve instrument record has failed. See the log for details.", ex)

        End Try

        Return returnList

    End Function

    Public Function GetInstrumentRecord(ByVal theSymbol As String) As InstrumentRecord

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        ' Also rejects the call with this ArgumentException when not logged on.
        If String.IsNullOrEmpty(theSymbol) OrElse Not IsLoggedOn Then
            PexErrorLog.Write("dspTradestation.GetInstrumentRecord - Ignored, known invalid symbol: " & theSymbol)
            Throw New ArgumentException("The instrument symbol is null or empty")
        End If

        If Not mInstrumentRecordCache.ContainsKey(theSymbol) Then

            Dim qAllQuotes As IList(Of Quote) = Nothing

            Try
                qAllQuotes = mCalMarketDataProvider.GetQuote((New QuoteQueryCriteria(GetCALFieldArray(), Nothing, 0)), New String() {theSymbol})
            Catch Ex As Exception
                PexErrorLog.WriteArgs("dspTradestation.GetInstrumentRecord (", theSymbol, ") CAL Query failed: ", Ex.Message)
                Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve instrument record has failed. See the log for details.", Ex)
            End Try

            If Not String.IsNullOrEmpty(qAllQuotes.First.Error) Then
                PexErrorLog.Write("dspTradestation.GetInstrumentRecord - No quote for " & theSymbol)
                PexErrorLog.Write("   Error Details: " & qAllQuotes.First.Error)
                ' A failed symbol is cached as Nothing. Later calls take the cache branch, where a
                ' record with an empty Symbol throws KeyNotFoundException without querying CAL
                ' again. Entries stay until ClearProviders replaces the dictionary.
                mInstrumentRecordCache.Add(theSymbol, Nothing)
                Throw New KeyNotFoundException("" & theSymbol & " is invalid or not accessible from this account")
            End If

            Dim newRecord As InstrumentRecord = CommonQuoteToInstrumentRecord(qAllQuotes.First)
            mInstrumentRecordCache.Add(theSymbol, newRecord)
            Return newRecord

        Else

            Dim iRecord As InstrumentRecord = mInstrumentRecordCache.Item(theSymbol)

            If String.IsNullOrEmpty(iRecord.Symbol) Then
                Throw New KeyNotFoundException("" & theSymbol & " is not valid or not accessible from this account")
            End If

            Return iRecord
        End If

    End Function

    ' This private accessory routine will convert the TS Currency Code into
    ' a string that we can use in pmscrip and elsewhere.
    Private Function CurrencyCodeToString(ByVal theCode As Integer) As String
        ' Undefined codes and 0 map to USD. Other members drop the first character of their name,
        ' so a member named cXXX yields XXX.
        If System.Enum.IsDefined(GetType(TSCurrency), theCode) Then
            If theCode = 0 Then
                Return "USD"
            End If
            Return (CType(theCode, TSCurrency).ToString.Substring(1))
        End If
        ' return USD by default for backwards compatibility
        Return "USD"
    End Function

    ''' <summary>
    ''' The quote fields that CommonQuoteToInstrumentRecord reads.
    ''' </summary>
    Private Function GetCALFieldArray() As CALField()
        Return {CALField.Category, CALField.Currency, CALField.FullDescription, CALField.Exchange, CALField.DisplayType,
                CALField.MinMove, CALField.PointValue, CALField.Root, CALField.SPANMargin}
    End Function

    ''' <summary>
    ''' Looks symbols up by name, or by the given field, within an asset class.
    ''' </summary>
    Private Function Search(ByVal theText As String, ByVal theCategory As TradeStation.MarketData.Common.SymbolCategory, ByVal theField As LookupField?, ByVal theCancellationToken As Threading.CancellationToken) As IEnumerable(Of InstrumentRecord)
        Dim aRecords As New List(Of InstrumentRecord)
        For Each aQuote As FullQuote In mCalMarketDataProvider.LookupSymbols(theText, theCategory, theField)
            theCancellationToken.ThrowIfCancellationRequested()
            aRecords.Add(FullQuoteToInstrumentRecord(aQuote))
        Next
        Return aRecords
    End Function

    Private Function CommonQuoteToInstrumentRecord(ByVal symb As Quote) As InstrumentRecord

        Dim instRec As InstrumentRecord = Nothing

        With symb.Fields

            instRec.InstrumentCategory = .Item(CALField.Category)
            instRec.BaseCurrency = CurrencyCodeToString(.Item(CALField.Currency))

            instRec.Description = .Item(CALField.FullDescription)
            instRec.Exchange = .Item(CALField.Exchange)
            instRec.DisplayType = .Item(CALField.DisplayType)

            Dim minmove As Decimal = .Item(CALField.MinMove)

            Dim min As Double = 0.01
            Dim pv As Double = 1.0

            ' With a MinMove of 0 the record keeps the defaults, 0.01 and point value 1, and
            ' PointValue is not read.
            If minmove <> 0 Then

                min = minmove

                ' Scales MinMove by display type. Under ThirtySeconds, a MinMove of 1 gives 1 *
                ' 1/100 = 0.01, and Halves divides by 10. Other display types keep MinMove
                ' unchanged.
                Dim divisor As Double = 1.0

                Select Case instRec.DisplayType
                    Case pmDataSetProviders.DisplayType.Halves
                        divisor = 1.0 / 10.0
                    Case pmDataSetProviders.DisplayType.ThirtySeconds
                        divisor = 1.0 / 100.0
                    Case pmDataSetProviders.DisplayType.OneHundredSixTeenths
                        divisor = 1.0 / 1000.0
                    Case pmDataSetProviders.DisplayType.TwoHundredFiftySixths
                        divisor = 1.0 / (100.0 * 100.0)
                    Case pmDataSetProviders.DisplayType.SixHundredFourtyFifths
                        divisor = 1.0 / (100.0 * 1000.0)
                    Case pmDataSetProviders.DisplayType.FiveHundredTwelfths
                        divisor = 1.0 / (100.0 * 100.0 * 100.0)
                End Select

                min = min * divisor

                If instRec.InstrumentCategory = BBGLCategory.Index Then

                    'Usually the Point value is picked up from CAL (Tradestation's database). 
                    'However some indices do not have the point value set correctly,
                    'hence set the point value to 1 specifically for Index values
                    pv = 1.0
                Else
                    pv = .Item(CALField.PointValue)
                End If
            End If

            ' AssetClass must be set before the Cash check below, which reads it.
            instRec.AssetClass = dspInstrument.getInstrumentCategory(instRec.InstrumentCategory).CSCategory
            instRec.PriceSourceID = KnownPriceSources.TradeStation_PriceSource_id
            instRec.PriceSource = "TradeStation"
            instRec.MinMove = min
            instRec.PointValue = pv
            instRec.Symbol = symb.Symbol
            instRec.SymbolRoot = Convert.ToString(.Item(CALField.Root))

            'fix for symbols like LRC-M10,etc(cash instruments) that doesn't have a symbolroot.For these symbols simply reassign the symbol to symbol root.
            If instRec.AssetClass = AssetClassification.Cash AndAlso String.IsNullOrWhiteSpace(instRec.SymbolRoot) Then
                instRec.SymbolRoot = instRec.Symbol
            End If

            instRec.TextFile = String.Empty


            ' Margin is 0 when the quote carries no SPANMargin field.
            instRec.Margin = If(.ContainsKey(CALField.SPANMargin), Convert.ToDouble(.Item(CALField.SPANMargin)), 0.0)
            instRec.SessionStartTime = 0
            instRec.SessionEndTime = 2359
            ' Through GetRawTradingSession, each record costs one more CAL call and requires
            ' entitlement.
            instRec.RegularSession = GetRawTradingSession(symb.Symbol)

        End With

        Return instRec

    End Function 'CommonQuoteToInstrumentRecord

    ''' <summary>
    ''' Unlike CommonQuoteToInstrumentRecord, this leaves AssetClass and Margin unset.
    ''' </summary>
    Private Function FullQuoteToInstrumentRecord(ByVal symb As FullQuote) As InstrumentRecord

        Dim instRec As InstrumentRecord = Nothing

        instRec.InstrumentCategory = CInt(symb.Category)

        ' Enum names carry a c prefix, so the currency is checked as "c" plus the code. An unknown
        ' code becomes USD.
        If System.Enum.IsDefined(GetType(TSCurrency), "c" & symb.Currency) Then
            instRec.BaseCurrency = symb.Currency
        Else
            instRec.BaseCurrency = "USD"
        End If

        instRec.Description = symb.Description
        instRec.Exchange = symb.Exchange
        instRec.DisplayType = CInt(symb.DisplayType)

        Dim min As Double = 0.01
        Dim pv As Double = 1.0

        If symb.MinMove <> 0 Then

            min = symb.MinMove
            Dim divisor As Double = 1.0

            Select Case instRec.DisplayType
                Case pmDataSetProviders.DisplayType.Halves
                    divisor = 1.0 / 10.0
                Case pmDataSetProviders.DisplayType.ThirtySeconds
                    divisor = 1.0 / 100.0
                Case pmDataSetProviders.DisplayType.OneHundredSixTeenths
                    divisor = 1.0 / 1000.0
                Case pmDataSetProviders.DisplayType.TwoHundredFiftySixths
                    divisor = 1.0 / (100.0 * 100.0)
                Case pmDataSetProviders.DisplayType.SixHundredFourtyFifths
                    divisor = 1.0 / (100.0 * 1000.0)
                Case pmDataSetProviders.DisplayType.FiveHundredTwelfths
                    divisor = 1.0 / (100.0 * 100.0 * 100.0)
            End Select

            min = min * divisor

            If symb.Category = BBGLCategory.Index Then

                'Usually the Point value is picked up from CAL (Tradestation's database). 
                'However some indices do not have the point value set correctly,
                'hence set the point value to 1 specifically for Index values
                pv = 1.0
            Else
                pv = symb.PointValue
            End If

        End If

        instRec.PriceSourceID = KnownPriceSources.TradeStation_PriceSource_id
        instRec.PriceSource = "TradeStation"
        instRec.MinMove = min
        instRec.PointValue = pv
        instRec.SymbolRoot = symb.SymbolRoot
        instRec.Symbol = symb.Symbol
        instRec.TextFile = String.Empty

        instRec.SessionStartTime = 0
        instRec.SessionEndTime = 2359
        instRec.RegularSession = GetRawTradingSession(symb.Symbol)

        Return instRec

    End Function 'FullQuoteToInstrumentRecord

    Private Function GetCALDescTypeField() As CALField()

        Dim fields() As CALField = New CALField() {CALField.DisplayType}

        Return fields

    End Function 'GetCALDescTypeField

    Public Function GetInstrumentDisplayTypes(ByRef lstSymbols As Dictionary(Of String, Integer)) As Dictionary(Of Integer, Integer)

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        Dim dictPriceFormats As New Dictionary(Of Integer, Integer)
        Dim lstQueries As List(Of String)
        Dim intQueryCount As Integer

        For Each kvp As KeyValuePair(Of String, Integer) In lstSymbols
            ' The values of lstSymbols must be unique, or Add throws. Each id starts at 0, and
            ' keeps 0 for symbols that CAL does not return or returns with an error.
            dictPriceFormats.Add(kvp.Value, 0)
        Next kvp

        ' This array contains keys for request.
        lstQueries = New List(Of String)

        intQueryCount = 0

        For i As Integer = 0 To lstSymbols.Count - 1

            lstQueries.Add(lstSymbols.Keys.ElementAtOrDefault(i))
            intQueryCount += 1

            ' Queries CAL in batches of at most 200 symbols, and sends the last, smaller batch
            ' when the final key is reached. For example, 450 symbols go out as 200, 200 and 50.
            If intQueryCount = 200 Or i = lstSymbols.Count - 1 Then

                ' Get all the quotes now.  Pass in the array of symbols
                Dim qAllQuotes As IList(Of Quote) = Nothing

                Try
                    qAllQuotes = mCalMarketDataProvider.GetQuote((New QuoteQueryCriteria(GetCALDescTypeField(), Nothing, 0)), lstQueries.ToArray)
                Catch Ex As Exception
                    PexErrorLog.WriteArgs("dspTradestation.GetInstrumentDisplayTypes (", lstQueries.Item(0), ") CAL Query failed: ", Ex.Message)
                    Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve instrument record has failed. See the log for details.", Ex)
                End Try

                Dim idx As Integer = 0

                For Each qSymbol As Quote In qAllQuotes

                    If qSymbol.Error Is Nothing Then

                        'This code gets the symbol id in the original lstSymbols array
                        ' The count returned by CAL can be different from what we have requested.
                        ' Therefore, look up each symbol returned from CAL.
                        idx = lstSymbols.Item(qSymbol.Symbol)
                        dictPriceFormats.Item(idx) = qSymbol.Fields.Item(CALField.DisplayType)

                    End If

                Next qSymbol

                lstQueries.Clear()
                intQueryCount = 0

            End If

        Next

        Return dictPriceFormats

    End Function 'GetInstrumentDisplayTypes

    Public Function SearchInstrumentsByName(ByVal theName As String, theAssetClass As TradeStation.MarketData.Common.SymbolCategory) As Generic.IEnumerable(Of InstrumentRecord)

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        ' Search instruments by it's name.
        Dim aRecords As List(Of InstrumentRecord) = New List(Of InstrumentRecord)

        If IsLoggedOn Then

            Try

                Return Search(theName, theAssetClass, Nothing, Nothing)

            Catch Ex As Exception
                PexErrorLog.WriteArgs("dspTradestation.SearchInstrumentByName (", theName, ") - MD Query failed: ", Ex.Message)
                Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve symbol data has failed. See the log for details.", Ex)
            End Try

        Else

            Throw New System.AccessViolationException("SearchInstrumentByDescription: CAL Market Data is not initialized")

        End If

    End Function

    ' I am not sure that this entire routine belongs in MarketData, but perhaps here is
    ' better for now than in server code.
    Public Function SearchInstrumentByDescription(ByVal str As String, assetClass As TradeStation.MarketData.Common.SymbolCategory) As InstrumentRecord()

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        Try

            Return Search(str, assetClass, LookupField.Description, Nothing).ToArray()

        Catch Ex As Exception
            PexErrorLog.WriteArgs("dspTradestation.SearchInstrumentByDescription (", str, ") - MD Query failed: ", Ex.Message)
            Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve symbol data has failed. See the log for details.", Ex)
        End Try

    End Function ' SearchInstrumentByDescription

    ' Retrieve symbol lists from CAL and return a Collection object to the client.
    Public Function RetrieveSymbolLists() As IList(Of String)

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        If IsNothing(mSymbolListCache) OrElse mSymbolListCache.Count = 0 Then
            RefreshSymbolListCache()
        End If

        ' Convert symbol list to a List of symbol list path names
        Dim lListNames As IList(Of String) = New List(Of String)
        For Each lListnfo As SymbolList In mSymbolListCache.Values
            lListNames.Add(lListnfo.Path)
        Next

        ' construct and return the list
        Return lListNames

    End Function ' RetrieveSymbolLists

    Public Function GetSymbolsInList(ByVal path As String) As IList(Of pmStruct.pmData.InstrumentRecord)

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        ' Refresh cache of symbol lists as needed.
        If IsNothing(mSymbolListCache) OrElse mSymbolListCache.Count = 0 Then
            RefreshSymbolListCache()
        End If

        ' Remove (n) from end of the symbol list name for the lookup at the cache
        Dim sPath As String = StripSymbolCountFromName(path)

        If mSymbolListCache.ContainsKey(sPath) Then

            Try
                ' Get the SymbolListID
                Dim sSymbolListId As String = mSymbolListCache(sPath).ID

                Dim lstSymbols As IEnumerable(Of SymbolDescriptor) = mSymbolListProvider.GetSymbols(sSymbolListId).ToList

                Dim dblInstrumentList As New List(Of InstrumentRecord)(lstSymbols.Count + 1)
                For Each descriptor As SymbolDescriptor In lstSymbols
                    ' Only Symbol, Description and Exchange are filled. The method returns Nothing
                    ' when no list matches the stripped path.
                    Dim instr As InstrumentRecord = Nothing
                    instr.Symbol = descriptor.Name
                    instr.Description = descriptor.Description
                    instr.Exchange = descriptor.Exchange
                    dblInstrumentList.Add(instr)
                Next

                ' Return with symbol list
                Return dblInstrumentList

            Catch Ex As Exception
                PexErrorLog.WriteArgs("dspTradestation.GetSymbolsInList - MD GetSymbolsInList(", Convert.ToString(path), ") query failed: ", Ex.Message)
                Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve symbol information has failed. See the log for details.", Ex)
            End Try

        End If

        ' if we got here then the list doesn't exist.
        Return Nothing

    End Function ' GetSymbolsInList

    Private Sub RefreshSymbolListCache()

        ' The cache is cleared first, so a failed or skipped refresh leaves it Nothing and a later
        ' call refreshes again.
        mSymbolListCache = Nothing

        If Not IsNothing(SymbolListProvider) Then
            Dim sListsSorted As IQueryable(Of SymbolList)

            Try
                sListsSorted = SymbolListProvider.GetAllSymbolLists(SymbolListType.UserDefined, System.Globalization.CultureInfo.GetCultureInfo("en-US"), New System.Globalization.RegionInfo("US"))

                ' The SortedList orders lists by stripped name, and RetrieveSymbolLists returns
                ' paths in that order.
                mSymbolListCache = New SortedList(Of String, SymbolList)

                Dim sName As String = String.Empty

                For Each sList As SymbolList In sListsSorted
                    sName = StripSymbolCountFromName(sList.Path)

                    'Since name is always unique except for old lists, we check if the name is found
                    'before adding it to the collection. This resolves the issue of unhandled exception on adding duplicate td
                    If Not mSymbolListCache.ContainsKey(sName) Then
                        mSymbolListCache.Add(key:=sName, value:=sList)
                    End If

                Next
            Catch Ex As Exception
                PexErrorLog.WriteArgs("dspTradestation.RefreshSymbolListCache - MD query failed: ", Ex.Message)
                Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve symbol list has failed. See the log for details.", Ex)
            End Try
        End If

    End Sub 'RefreshSymbolListCache

    ' This routine assumes that a symbol list name is nn(nn) where the number is the count of elements.
    ' Note, might actually have ' () ' periods in the path name.
    Private Function StripSymbolCountFromName(ByRef sSymbolName As String) As String

        Dim k As Integer = -1
        Dim x As Integer = -1

        ' For "My List (25)", the last "(" is at 8 and the last space at 7, giving "My List".
        ' "Stocks(25)" has no space before "(" and is unchanged, as is "A (1) B", whose last space
        ' follows the "(". A "(" at index 0 is never stripped.
        k = sSymbolName.LastIndexOf("(")
        If k > 0 Then
            x = sSymbolName.LastIndexOf(" ")
            If x > 0 And x < k Then
                Return (sSymbolName.Substring(0, k).Trim)
            End If
        End If

        Return sSymbolName

    End Function 'StripSymbolCountFromName

    ' Get the tradings info
    Public Function GetRawTradingSession(ByVal symbol As String) As String

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        ' Initialize code string to empty string
        Dim code As String = String.Empty

        Try

            ' When not logged on, returns an empty string instead of throwing.
            If IsLoggedOn Then

                ' build the code into a buffer 1 for every presumably open session.
                ' after the 1 put the session start stop times (converting day of week and newyork time to
                ' day of week and local time).  Format each time up as day of week tens of thousands plus
                ' hours of day times 100 plus minutes in the local day for a five character numeric string.

                Dim mySession As Sessions = mCalMarketDataProvider.GetTradingSessions(symbol)
                For Each sess As Session In mySession

                    '' Day of week zero is ok because it gets added as part of a series of day of week numbers
                    Dim start As DateTime = New Date(2012, 5, 6, sess.Hour, sess.Minutes, 0)
                    ' ToLocalTime treats this date, whose Kind is Unspecified, as UTC. The session
                    ' hour and minute are therefore read as UTC and shifted to the machine's zone,
                    ' which can move the day of week.
                    start = start.AddDays(CInt(sess.Day)).ToLocalTime()

                    Dim stop1 As DateTime = start.AddMinutes(sess.Duration)

                    ' Each session adds 11 characters: "1", then start and stop, each as day*10000
                    ' + hour*100 + minute padded to five digits. Monday 09:30 to 16:00 gives
                    ' "11093011600", and a Sunday 18:00 start is "01800". Stop is start plus
                    ' Duration minutes, so it may fall on the next day.
                    code = code & "1" & CInt((start.DayOfWeek * 10000) + (start.Hour * 100) + start.Minute).ToString("00000") & CInt((stop1.DayOfWeek * 10000) + (stop1.Hour * 100) + stop1.Minute).ToString("00000")

                Next

            End If

        Catch Ex As Exception
            PexErrorLog.WriteArgs("dspTradestation.GetRawTradingSession (", symbol, ") CAL Query failed: ", Ex.Message)
            Throw New Runtime.InteropServices.ExternalException("Remote call to retrieve trading session info has failed. See the log for details.", Ex)
        End Try

        Return code

    End Function 'GetRawTradingSession

    Public Function GetExchange(ByVal theSymbol As String) As String

        'The caller should have entitled to access dsp Market data methods
        EnsureValidEntitlementOrThrow()

        ' If the symbol is invalid then GetInstrumentRecord() will throw an exception.
        Dim tmpinst As InstrumentRecord = GetInstrumentRecord(theSymbol)

        If Not IsNothing(tmpinst) Then
            Return tmpinst.Exchange
        End If

        Return String.Empty

    End Function ' GetExchange

    Public ReadOnly Property IsLoggedOn() As Boolean
        Get
            ' true only when connected and authenticated (entitled)
            Return Not IsNothing(mConnectionStatus) AndAlso mConnectionStatus.IsConnected AndAlso IsEntitled
        End Get
    End Property

    Public ReadOnly Property IsEntitled() As Boolean
        Get
            ' Check for both ProSystem and EL entitlement
            Return m_ProductID = Global.pmStruct.pmData.ProductId.ProSystem OrElse m_ProductID = Global.pmStruct.pmData.ProductId.EasyLanguage
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the registry value that Logon saves, so the last user name is available before
    ''' any logon.
    ''' </summary>
    Public ReadOnly Property UserName() As String
        Get
            If String.IsNullOrWhiteSpace(m_UserName) Then
                m_UserName = dspTradeStation.GetRegistryString("USERNAME", String.Empty)
            End If
            Return m_UserName
        End Get
    End Property

    Public ReadOnly Property ProductID() As Integer
        Get
            Return m_ProductID
        End Get
    End Property

    Private ReadOnly Property SymbolListProvider As CALSymbolListProvider
        Get
            Return mSymbolListProvider
        End Get
    End Property

    Private ReadOnly Property FundamentalsProvider As CALFundamentalsProvider
        Get
            Return mFundamentalsProvider
        End Get
    End Property

    ''' <summary>
    ''' Cached instruments and symbol lists are dropped along with the providers. The connection
    ''' itself is kept.
    ''' </summary>
    Private Sub ClearProviders()

        mInstrumentRecordCache = New Dictionary(Of String, InstrumentRecord)
        mSymbolListCache = Nothing
        mSymbolListProvider = Nothing
        mFundamentalsProvider = Nothing

        If Not IsNothing(mCalMarketDataProvider) Then
            mCalMarketDataProvider.Dispose()
        End If
        mCalMarketDataProvider = Nothing

    End Sub

    ''' <summary>
    ''' Private, so only Instance creates it. The saved user name is read so that UserName works
    ''' before Logon.
    ''' </summary>
    Private Sub New()

        m_UserName = dspTradeStation.GetRegistryString("USERNAME", String.Empty)

        CreateDefault24HourSessions()

    End Sub

    Private mDisposedValue As Boolean        ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.mDisposedValue Then
            If disposing Then

                Try
                    ' We have to clean up other resources first. Those the
                    ' unmanaged layers depend on.
                    Cleanup()

                    ' Disposed after Cleanup, because the providers are built on this connection.
                    If Not IsNothing(mCALConnection) Then
                        mCALConnection.Dispose()
                    End If
                    mCALConnection = Nothing

                Catch FatalCALException As TradeStation.MarketData.Interop.CAL.CALInteropException

                    ' Only CALInteropException is swallowed. Any other exception still propagates
                    ' from Dispose.
                    PexErrorLog.Write("Dispose Error: Marketdata Fatal Interop Exception: " & FatalCALException.Message)

                    ' We chose not to rethrow the exception, as we are disposing.
                End Try

            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.mDisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
