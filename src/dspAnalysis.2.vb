' Loads one analysis run and serves its result data as cached DataTables. LoadDetails reads the
' analysis row, joined to its execution, from the main connection. It then points the results
' connection at that execution and fills the tbl* fields, whose loaders read either memory streams
' or SQL against the results store (GetTable, GetResultsTable, GetSystemGroups, GetStrategies).
' InitializeCurrentRecord resets the record to USD/en-US defaults and clears every cached table,
' so TradeTable and SummaryTable reload on their next access. Report generators and the ordered
' summary display table are built from whichever tables are cached at the time.
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlServerCe
Imports pmResources
Imports pmError
Imports pmStruct
Imports MarketData.MarketDataProvider
Imports pmReports
Imports pmInterface
Imports System.IO
Imports System.Globalization

Partial Public Class dspAnalysis
    Inherits dspBase

    ''' <summary>
    ''' A negative id means "reload the current DetailId". Nothing happens while RejectLoadDetails
    ''' is set. A reload happens only when the id changes or forceReload is True; otherwise only the
    ''' loaded event is raised.
    ''' </summary>
    Public Overrides Sub LoadDetails(ByVal Optional id As Integer = -1, Optional ByVal forceReload As Boolean = False, ByVal Optional supressDetailLoadEvent As Boolean = False)
        If id < 0 Then
            id = DetailId
        End If
        ' CancelSaveFlag is cleared before the attempt event, so only a handler of that event can
        ' set it and veto switching to the new id.
        If id >= 0 AndAlso Not RejectLoadDetails Then
            CancelSaveFlag = False
            If DetailId <> id Then
                RaiseLoadDetailAttemptEvent(DetailId, id)
            End If
            If DetailId <> id Or forceReload = True Then
                ' A handler vetoed the switch, so the method returns at once: the current record
                ' and tables stay as they were, and no loaded event is raised.
                If CancelSaveFlag = True Then
                    CancelSaveFlag = False
                    Exit Sub
                End If

                Try
                    ' The record and tables are reset before the lookup so a failed load does not
                    ' leave the previous analysis's tables behind. Any exception from the query or
                    ' the culture lookup is reported as DetailNotFoundException for this id, while
                    ' a missing row just yields a record with default fields.
                    InitializeCurrentRecord()
                    CurrentRecord = AnalysisByID(id)
                    mCurrencyCulture = GetCurrencyCultureInfo(CurrentRecord.CurrencyFormat)

                Catch ex As Exception
                    Throw New dspExceptions.DetailNotFoundException(Type, id)

                End Try
                ' The execution ID must be assigned before the results connection is initialised,
                ' because the trade count and table reads below run after it.
                ResultsID = CurrentRecord.ExecutionID
                Me.InitResultsConnection()

                ' Batch mode is reset on every reload, and the trade reader is disposed right
                ' after counting records.
                mUseTradeBatch = False
                Using TR As dspTradesReader = Me.CreateTradesReader()
                    mNumTradeRecords = TR.NumberOfTradeRecords()
                End Using

                ' The order matters here: tblSystemGroups must be filled before
                ' SystemGroupUsingSeconds runs, since that function returns False when the table
                ' is Nothing.
                tblInstruments = InstrumentTable
                tblSettings = SettingsTable
                tblWFSettings = WalkForwardSettingsTable
                tblPositions = PositionsTable
                tblRunup = RunupTable
                tblDrawdown = DrawdownTable
                tblOrders = OrdersTable
                tblActivities = ActivitiesTable
                tblCancelledActivities = CancelledActivitiesTable
                tblExecutedActivities = ExecutedActivitiesTable
                tblTradeResult = TradeResultTable
                tblEqResults = EquityResultTable
                tblSummary = SummaryTable
                tblSystemGroups = SystemGroups
                tblStrategies = Strategies
                CurrentRecord.UsesSecondsBars = SystemGroupUsingSeconds()

                'setup result from results file
                loadTradeResultsStream(id)
            End If
            ' This event is raised both after a real reload and when the same id was requested
            ' without forceReload, unless the caller suppresses it.
            If Not supressDetailLoadEvent Then
                RaiseDetailLoadedEvent(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans system groups and returns True at the first one whose DataCompression equals the
    ''' seconds interval. It returns False for a Nothing or empty table.
    ''' </summary>
    Private Function SystemGroupUsingSeconds() As Boolean
        SystemGroupUsingSeconds = False
        If tblSystemGroups Is Nothing Then Exit Function
        For i As Integer = 0 To tblSystemGroups.Rows.Count - 1
            If GetDBInteger(tblSystemGroups.Rows(i), "DataCompression") = MarketData.DataInterval.Second Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds the full report generator from the equity curve data plus the cached instrument,
    ''' runup, drawdown and settings tables. When there are no equity rows, mReportGen is left as it
    ''' was. Any failure is replaced by a generic missing-data exception, so the original message is
    ''' lost.
    ''' </summary>
    Private Sub setReportGen()

        Try

            Dim equityTable As DataTable = GetTable("EquityCurveData")
            If IsNothing(equityTable) OrElse equityTable.Rows.Count <= 0 Then
                Exit Sub
            End If

            ' Money is formatted with the record's currency culture, alongside the user and US
            ' cultures from the customization singleton.
            Dim formatter As New ReportFormatter(mCurrencyCulture, teldeviaCustomization.Instance().UserCulture, teldeviaCustomization.Instance().USCulture)
            mReportGen = New ReportGenerator(formatter, equityTable, tblInstruments, tblRunup, tblDrawdown, tblSettings)

        Catch ex As Exception
            Throw New Exception("Missing data in results file.  Performance report cannot be displayed.")
        End Try
    End Sub

    ''' <summary>
    ''' SaveResults is raised with a status text before Add and with an empty text after it, so
    ''' listeners can show and then clear a progress message around the write.
    ''' </summary>
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean
        PexErrorLog.Write("dspAnalysis.SaveDetails() - AnalysisID = " & Convert.ToString(CurrentRecord.ID))

        RaiseEvent SaveResults("Result Values")

        PexErrorLog.Write("dspAnalysis.SaveDetails() - Add record")
        Me.Add(CurrentRecord)
        PexErrorLog.Write("dspAnalysis.SaveDetails() - back from Add record")

        RaiseEvent SaveResults("")
        ' The Modified stamp changes on the in-memory record only after Add has run.
        CurrentRecord.Modified = Now
        Return True
    End Function

    ''' <summary>
    ''' Resets the record to neutral defaults: zero IDs and statistics, empty strings, current time
    ''' stamps, and USD with the "en-US" format.
    ''' </summary>
    Public Overrides Sub InitializeCurrentRecord()
        CurrentRecord.ID = 0
        CurrentRecord.Name = ""
        CurrentRecord.Modified = Now
        CurrentRecord.ExecutionID = 0

        CurrentRecord.TotalReturn = 0
        CurrentRecord.NumTrades = 0
        CurrentRecord.AvgTrade = 0
        CurrentRecord.AvgDrawdown = 0
        CurrentRecord.MaxDrawdown = 0
        CurrentRecord.Sharpe = 0
        CurrentRecord.Kratio = 0
        CurrentRecord.Description = ""
        CurrentRecord.LastBarDate = DateTime.Now
        CurrentRecord.Parameters = ""
        CurrentRecord.MMParameters = ""
        CurrentRecord.InitialCapital = 0.0
        CurrentRecord.IntradayTrading = False
        CurrentRecord.CurrencyName = "USD"
        CurrentRecord.CurrencySymbol = "$"
        CurrentRecord.CurrencyFormat = "en-US"
        ' The culture is recomputed so formatting matches the reset currency format instead of the
        ' previous analysis's.
        mCurrencyCulture = GetCurrencyCultureInfo(CurrentRecord.CurrencyFormat)

        ' Setting every cached table to Nothing makes the lazy getters, such as TradeTable and
        ' SummaryTable, fetch fresh data for the next analysis.
        tblTrades = Nothing
        tblEquityCurve = Nothing
        tblInstruments = Nothing
        tblSettings = Nothing
        tblWFSettings = Nothing
        tblPositions = Nothing
        tblRunup = Nothing
        tblDrawdown = Nothing
        tblOrders = Nothing
        tblActivities = Nothing
        tblCancelledActivities = Nothing
        tblExecutedActivities = Nothing
        tblTradeResult = Nothing
        tblEqResults = Nothing
        tblSummary = Nothing
        tblSystemGroups = Nothing
        tblStrategies = Nothing
        mReportGen = Nothing

    End Sub

    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        ' names are user hidden so allow duplication
    End Sub

    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        Return AnalysisList(id, -1, "", True)
    End Function


    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Return AnalysisCount(-1)
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the query yields at least one row for the id. Failures are logged together
    ''' with the SQL text and then rethrown.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim rtn As Boolean = False
        Dim sql As String = "SELECT ID from Analysis Where id = " & id.ToString
        Try
            Using cn As SqlCeConnection = Connection
                cn.Open()
                Using cmd As New SqlCeCommand(sql, cn)
                    Using dr As SqlCeDataReader = cmd.ExecuteReader()
                        rtn = dr.Read
                    End Using
                End Using
            End Using
        Catch ex As Exception
            PexErrorLog.Write("dspPriceAnalysis.DetailExists - SQL statement failed to execute: " & sql)
            PexErrorLog.Write("  Error Details: " & ex.Message)
            Throw
        End Try
        Return rtn
    End Function


    Public Overrides Property Description() As String
        Get
            ' The value comes from the info store under the "Description" key, not from
            ' CurrentRecord.Description; Convert.ToString turns Nothing into an empty string.
            Return Convert.ToString(GetInfoValue("Description"))
        End Get
        Set(ByVal Value As String)
            SetInfoValue("Description", Value)
        End Set
    End Property

#Region "Custom Methods"
    ''' <summary>
    ''' Stores the list in the field that matches the trace log type; any type not listed is
    ''' ignored.
    ''' </summary>
    Public Sub SetTraceLog(ByVal tlType As pmStruct.pmData.enumTraceLogType, ByVal tLog As ArrayList)
        Select Case tlType
            Case pmData.enumTraceLogType.MM
                mTraceLogMM = tLog
            Case pmData.enumTraceLogType.[Const]
                mTraceLogConst = tLog
            Case pmData.enumTraceLogType.Rank
                mTraceLogRank = tLog
            Case pmData.enumTraceLogType.PortfolioStop
                mTraceLogPS = tLog
        End Select
    End Sub

#End Region

#Region "Consecutive canles methods"

    ''' <summary>
    ''' Joins Analysis to Execution so the record also carries capital, intraday flag and currency
    ''' details. If no row matches, the new record is returned with its default field values and ID
    ''' unset. CloseConnection runs in Finally whether the read succeeds or fails.
    ''' </summary>
    Public Function AnalysisByID(ByVal id As Integer) As pmStruct.pmData.AnalysisRecord
        Dim cn As SqlCeConnection = Me.Connection
        Dim AR As New pmStruct.pmData.AnalysisRecord
        Dim sql As String = "SELECT Analysis.*, Execution.IntradayTrading, Execution.InitialCapital, Execution.CurrencyName, Execution.CurrencySymbol,Execution.CurrencyFormat " & _
         "FROM Analysis Inner Join Execution On Analysis.ExecutionID=Execution.ID " & _
        "Where Analysis.id = " & id.ToString
        Try
            cn.Open()
            Using cmd As New SqlCeCommand(sql, cn)
                Using dr As SqlCeDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        AR.ID = id
                        AR.Name = GetDBString(dr, "Name")
                        AR.Modified = GetDBDate(dr, "Modified")
                        AR.ExecutionID = GetDBInteger(dr, "ExecutionID")
                        AR.InitialCapital = GetDBDouble(dr, "InitialCapital")
                        AR.TotalReturn = GetDBDouble(dr, "TotalReturn")
                        AR.NumTrades = GetDBInteger(dr, "NumTrades")
                        AR.AvgTrade = GetDBDouble(dr, "AvgTrade")
                        AR.AvgDrawdown = GetDBDouble(dr, "AvgDrawdown")
                        AR.MaxDrawdown = GetDBDouble(dr, "MaxDrawdown")
                        AR.Sharpe = GetDBDouble(dr, "Sharpe")
                        ' KRatio is read inside its own Try, so an unreadable value gives 0
                        ' instead of failing the whole lookup.
                        Try
                            AR.Kratio = GetDBDouble(dr, "KRatio")
                        Catch ex As Exception
                            AR.Kratio = 0
                        End Try
                        AR.Description = GetDBString(dr, "Description")
                        AR.LastBarDate = GetDBDate(dr, "LastBarDate")
                        AR.IntradayTrading = GetDBBit(dr, "IntradayTrading")
                        AR.CurrencyName = GetDBString(dr, "CurrencyName")
                        AR.CurrencySymbol = GetDBString(dr, "CurrencySymbol")
                        AR.CurrencyFormat = GetDBString(dr, "CurrencyFormat")
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' The SQL and the error message are logged before rethrowing, so callers still see the
            ' original exception.
            PexErrorLog.Write("dspPriceAnalysis.AnalysisByID - SQL statement failed to execute: " & sql)
            PexErrorLog.Write("  Error Details: " & ex.Message)
            Throw
        Finally
            CloseConnection()
        End Try
        Return AR
    End Function


    ' this routine returns 1 higher than the current maximum ID. It is intended to be used when adding a new AnalysisSession
    Public Function GetNextAnalysisID() As Integer
        ' Reads the maximum ID and adds one, so a maximum of 41 yields 42. Any query error returns
        ' 1 directly and skips the increment.
        Dim cn As SqlCeConnection = Me.Connection
        Dim ID As Integer = 0
        Try
            Dim sql As String = "SELECT Max(ID) as MaxID FROM Analysis "
            cn.Open()
            Using cmd As New SqlCeCommand(sql, cn)
                Using dr As SqlCeDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        ID = GetDBInteger(dr, "MaxID")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Return 1
        Finally
            CloseConnection()
        End Try
        ID += 1
        Return ID
    End Function

    ''' <summary>
    ''' Returns Nothing when no analysis is loaded (DetailId of 0 or less). Stream-backed names are
    ''' served first; every other name becomes a SQL query against the results store.
    ''' </summary>
    Private Function GetTable(tablename As String) As DataTable
        If DetailId <= 0 Then Return Nothing
        Try
            Select Case tablename
                Case "EquityCurve"
                    ' don't load AnalysisID just pass it to retrieve the ExecutionID
                    Return loadEquityCurveStream(DetailId, 0, True)
                Case "EquityCurveData"
                    ' This reads the same equity stream as "EquityCurve" but passes False as the
                    ' last argument.
                    Return loadEquityCurveStream(DetailId, 0, False)
                Case "Trades"
                    ' The reader is disposed after its in-memory trade table is returned.
                    Using Trdr As New dspTradesReader(DetailId, ExecutionId, False)
                        Return Trdr.LoadTradeMemoryStream
                    End Using
                Case "TraceLogMM"
                    ' Each trace log type reads the stream for this analysis with the argument 1
                    ' and its own result data type.
                    Return loadTraceLogMemoryStream(DetailId, 1, ResDataType.TRACE_LOG_MM)
                Case "TraceLogConst"
                    Return loadTraceLogMemoryStream(DetailId, 1, ResDataType.TRACE_LOG_CONST)
                Case "TraceLogRank"
                    Return loadTraceLogMemoryStream(DetailId, 1, ResDataType.TRACELOG_RANK)
                Case "TraceLogPortfolioStop"
                    Return loadTraceLogMemoryStream(DetailId, 1, ResDataType.TRACE_LOG_PS)
            End Select
        Catch ex As Exception
            ' A stream error yields Nothing. Names not matched above fall through to the SQL path
            ' below.
            Return Nothing
        End Try

        Dim rtn As DataTable = Nothing
        Try
            Dim sql As String
            Dim select_e As String = ""
            Dim Select_brief As String = "*"
            Dim where_clause As String = ""
            Dim where_e As String = ""
            Dim order_clause As String = ""

            ' Instrument and WalkForwardTradingSettings are read unfiltered; all other tables are
            ' limited to this analysis.
            If tablename <> "Instrument" And tablename <> "WalkForwardTradingSettings" Then
                where_clause = "Where AnalysisID=" & DetailId.ToString
            End If
            ' Position returns only open positions, so closed ones never appear.
            If tablename = "Position" Then
                where_clause &= " and IsOpen = 1"
            End If
            If tablename = "EquityCurve" Then
                order_clause = "Order By EquityDate"
            End If
            ' Both activity names map to the Activity table with a reason filter. The filter
            ' starts with "and", so it relies on where_clause being set, which holds because
            ' Activity is not an excluded name.
            If tablename = "ExecutedActivities" Then
                tablename = "Activity"
                where_e = " and reason = 'Executed'"
            End If
            If tablename = "CancelledActivities" Then
                tablename = "Activity"
                where_e = " and reason = 'Cancelled'"
            End If
            ' Settings returns only the name/value pairs, kept in their stored row order.
            If tablename = "Settings" Then
                Select_brief = "[Name],[Value]"
                order_clause = "Order By SettingsRowID"
            End If

            ' For example, "CancelledActivities" with DetailId 7 gives "SELECT  * FROM Activity
            ' Where AnalysisID=7  and reason = 'Cancelled' ".
            sql = "SELECT " & select_e & " " & Select_brief & " FROM " & tablename & " " & where_clause & " " & where_e & " " & order_clause

            ResultsConnection.Open()
            Using cmd As New SqlCeCommand
                cmd.Connection = ResultsConnection
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sql
                Dim ds As New DataSet
                Using da As New SqlCeDataAdapter
                    da.SelectCommand = cmd
                    ' The DataSet table is named after the possibly remapped name, and the first
                    ' table is returned.
                    da.Fill(ds, tablename)
                    If Not ds Is Nothing Then rtn = ds.Tables(0)
                End Using  ' Using da As New SqlCeDataAdapter
            End Using  ' Using cmd As New SqlCeCommand
        Catch ex As Exception
            ' Query errors return Nothing; the results connection is closed in Finally in every
            ' case.
            Return Nothing
        Finally
            CloseResultsConnection()
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Reads every system group row in the results store, including DataCompression, which
    ''' SystemGroupUsingSeconds checks. It returns Nothing when no analysis is loaded or when the
    ''' query fails.
    ''' </summary>
    Private Function GetSystemGroups() As DataTable
        Dim rtn As New DataTable
        If DetailId <= 0 Then Return Nothing
        Dim cn As SqlCeConnection = ResultsConnection
        Try
            Dim sql As String = "SELECT SystemGroupID,SGName,DataCompression,BarInterval FROM SystemGroups"
            Using cmd As New SqlCeCommand(sql, cn)
                Dim ds As New DataSet
                Using da As New SqlCeDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(ds, "SystemGroups")
                    If Not ds Is Nothing Then rtn = ds.Tables(0)
                End Using  ' Using da As New SqlCeDataAdapter
            End Using  ' Using cmd As New SqlCeCommand
        Catch ex As Exception
            Return Nothing
        Finally
            CloseResultsConnection()
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' StrategyInstID is aliased to StrategyID for callers. Failures are logged, then Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetStrategies() As DataTable
        Dim rtn As New DataTable
        If DetailId <= 0 Then Return Nothing
        Dim cn As SqlCeConnection = ResultsConnection
        Try
            Dim sql As String = "SELECT StrategyInstID as StrategyID,Name FROM SystemGroupStrategy"
            Using cmd As New SqlCeCommand(sql, cn)
                Dim ds As New DataSet
                Using da As New SqlCeDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(ds, "SystemGroups")
                    If Not ds Is Nothing Then rtn = ds.Tables(0)
                End Using  ' Using da As New SqlCeDataAdapter
            End Using  ' Using cmd As New SqlCeCommand
        Catch ex As Exception
            PexErrorLog.Write("dspAnalysis.GetStrategies failed to fetch data. Details: " & ex.Message)
            Return Nothing
        Finally
            CloseResultsConnection()
        End Try
        Return rtn
    End Function


    ''' <summary>
    ''' Loads a table stored as XML text for this analysis under the given table name. If no row
    ''' matches, an empty table carrying that name is returned; errors return Nothing.
    ''' </summary>
    Private Function GetResultsTable(ByVal tablename As String) As DataTable
        Dim rtn As New DataTable(tablename)
        If DetailId <= 0 Then Return Nothing
        Try
            Using cmd As New SqlCeCommand
                ResultsConnection.Open()
                cmd.Connection = ResultsConnection
                cmd.CommandType = CommandType.Text
                cmd.CommandText = "SELECT ResultsXML FROM ResultsTables Where AnalysisID=" & DetailId.ToString & " and TableName=@tableName"
                ' The table name is passed as a parameter, while the analysis ID is concatenated
                ' into the text.
                cmd.Parameters.AddWithValue("@tableName", tablename)
                Using dr As SqlCeDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        Dim xxx As String = CStr(dr.GetValue(0))
                        Dim xmldoc As Xml.XmlDocument = Nothing
                        xmldoc = New Xml.XmlDocument
                        ' With no resolver set, external references in the stored XML are not
                        ' fetched while loading.
                        xmldoc.XmlResolver = Nothing
                        xmldoc.LoadXml(xxx)
                        Using tstream As New MemoryStream
                            xmldoc.Save(tstream)
                            ' The schema and the data are read from the same stream, so it is
                            ' rewound before each read. Without the rewind, ReadXml would start at
                            ' the end and load no rows.
                            tstream.Position = 0
                            rtn.ReadXmlSchema(tstream)
                            tstream.Position = 0
                            rtn.ReadXml(tstream)
                        End Using
                    End If

                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        Finally
            CloseResultsConnection()
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' This and the following Table* properties get or set the cached fields directly. A value set
    ''' here replaces lazily loaded data until the next reset or reload.
    ''' </summary>
    Public Property TableTrades() As DataTable
        Get
            Return tblTrades
        End Get
        Set(ByVal Value As DataTable)
            tblTrades = Value
        End Set
    End Property

    Public Property TableEquity() As DataTable
        Get
            Return tblEquityCurve
        End Get
        Set(ByVal Value As DataTable)
            tblEquityCurve = Value
        End Set
    End Property

    Public Property TableInstrument() As DataTable
        Get
            Return tblInstruments
        End Get
        Set(ByVal Value As DataTable)
            tblInstruments = Value
        End Set
    End Property

    Public Property TableSettings() As DataTable
        Get
            Return tblSettings
        End Get
        Set(ByVal Value As DataTable)
            tblSettings = Value
        End Set
    End Property

    Public Property TablePositions() As DataTable
        Get
            Return tblPositions
        End Get
        Set(ByVal Value As DataTable)
            tblPositions = Value
        End Set
    End Property

    Public Property TableRunup() As DataTable
        Get
            Return tblRunup
        End Get
        Set(ByVal Value As DataTable)
            tblRunup = Value
        End Set
    End Property

    Public Property TableDrawdown() As DataTable
        Get
            Return tblDrawdown
        End Get
        Set(ByVal Value As DataTable)
            tblDrawdown = Value
        End Set
    End Property

    Public Property TableActivities() As DataTable
        Get
            Return tblActivities
        End Get
        Set(ByVal Value As DataTable)
            tblActivities = Value
        End Set
    End Property

    Public Property TableCancelledActivities() As DataTable
        Get
            Return tblCancelledActivities
        End Get
        Set(ByVal Value As DataTable)
            tblCancelledActivities = Value
        End Set
    End Property

    Public Property TableExecutedActivities() As DataTable
        Get
            Return tblExecutedActivities
        End Get
        Set(ByVal Value As DataTable)
            tblExecutedActivities = Value
        End Set
    End Property

    Public Property TableOrders() As DataTable
        Get
            Return tblOrders
        End Get
        Set(ByVal Value As DataTable)
            tblOrders = Value
        End Set
    End Property

    Public Property TableSummary() As DataTable
        Get
            Return tblSummary
        End Get
        Set(ByVal Value As DataTable)
            tblSummary = Value
        End Set
    End Property

    Public Property TableTradeResults() As DataTable
        Get
            Return tblTradeResult
        End Get
        Set(ByVal Value As DataTable)
            tblTradeResult = Value
        End Set
    End Property

    Public Property TableEquityResults() As DataTable
        Get
            Return tblEqResults
        End Get
        Set(ByVal Value As DataTable)
            tblEqResults = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the supplied result tables, lets listeners compute results, and then builds a report
    ''' generator from the periodic report plus the cached instrument and settings tables.
    ''' </summary>
    Public Sub GenerateResults(ByRef perReport As ReportPeriodic, ByVal tEquityResults As DataTable, ByVal tTradeResults As DataTable, ByVal tSummary As DataTable, ByVal CommissionOnFutures As Double, ByVal CommissionOnCurrencies As Double, ByVal CommissionOnEquities As Double, ByVal Commission As Double)
        tblTradeResult = tTradeResults
        tblEqResults = tEquityResults
        tblSummary = tSummary

        ' The event fires after the tables are assigned, so handlers see the new data. It also
        ' fires before the generator exists, so handlers cannot use the new mReportGen.
        RaiseEvent CalculateResults("Calculate")
        Dim formatter As New ReportFormatter(mCurrencyCulture, teldeviaCustomization.Instance().UserCulture, teldeviaCustomization.Instance().USCulture)
        mReportGen = New ReportGenerator(formatter, perReport, tblInstruments, tblSettings)
    End Sub

    ''' <summary>
    ''' The currency culture list is loaded once, then reused while the field stays non-Nothing.
    ''' </summary>
    Private Sub CheckCurrencyList()
        If mCurrencyCultureList Is Nothing Then
            Dim curr As New dspCurrency
            mCurrencyCultureList = curr.GetCurrencyCultureInfos
        End If
    End Sub

    ''' <summary>
    ''' LoadDetails resets this to False on every reload, so callers must set it again after
    ''' loading.
    ''' </summary>
    Public Property useTradeBatch() As Boolean
        Get
            Return mUseTradeBatch
        End Get
        Set(ByVal Value As Boolean)
            mUseTradeBatch = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads trades on first access, but only while loadTrades is True. A failed load clears
    ''' loadTrades, so later reads return Nothing without retrying until something sets the flag
    ''' again. Exceptions also return Nothing.
    ''' </summary>
    Public ReadOnly Property TradeTable() As DataTable
        Get
            Try
                If tblTrades Is Nothing Then
                    If loadTrades Then
                        tblTrades = GetTable("Trades")
                    End If

                    If tblTrades Is Nothing Then
                        loadTrades = False
                    End If
                End If
                Return tblTrades
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property UsesSecondsBars() As Boolean
        Get
            Return CurrentRecord.UsesSecondsBars
        End Get
    End Property

    ''' <summary>
    ''' The summary is cached after the first load, but a Nothing result is not cached, so the next
    ''' access tries again.
    ''' </summary>
    Public ReadOnly Property SummaryTable() As DataTable
        Get
            Try
                If tblSummary Is Nothing Then
                    tblSummary = GetResultsTable("Summary")
                End If
                Return tblSummary
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the display table for the summary grid from raw FieldID/Value rows. The FieldID 1 row
    ''' sets the period type; every other row goes into mSummVals keyed by FieldID, so a repeated
    ''' FieldID makes Dictionary.Add throw. The ByRef arguments are never reassigned.
    ''' </summary>
    Public Function LoadSummaryTable(ByRef dtSummaryValues As DataTable, ByRef currencyCulture As CultureInfo) As DataTable

        'only show these rows in the summary and in this order
        Dim rtn As New DataTable("Summary")
        Dim fieldID As Integer = 0
        Dim value As String = String.Empty
        Dim period As pmStruct.Data.PeriodType

        ' Daily is kept when no FieldID 1 row is present.
        period = pmStruct.Data.PeriodType.Daily ' default value

        ' The formatter is stored in a field, using the caller's currency culture rather than the
        ' loaded record's.
        mFormatter = New ReportFormatter(currencyCulture, teldeviaCustomization.Instance().UserCulture, teldeviaCustomization.Instance().USCulture)

        rtn.Columns.Add("Summary", GetType(String))
        rtn.Columns.Add("Value", GetType(String))
        rtn.Columns.Add("ValueDec", GetType(Double))
        rtn.Columns.Add("TooltipText", GetType(String))
        rtn.Columns.Add("CurrencyField", GetType(Boolean))
        rtn.Columns.Add("DirectionalColor", GetType(Boolean))

        ' mSummVals is rebuilt on each call, so values from a previous summary do not carry over.
        mSummVals = New Dictionary(Of Integer, String)

        'filter Summary file for rows relevant to this table and order results
        For Each sRow As DataRow In dtSummaryValues.Rows
            fieldID = GetDBInteger(sRow, "FieldID")
            value = GetDBString(sRow, "Value")

            If fieldID = 1 Then 'get periodtype
                ' CInt throws if the stored period value is not numeric, which aborts the whole
                ' table build.
                period = pmStruct.Data.PeriodType.FromInt(CInt(value))
            Else
                mSummVals.Add(fieldID, value)
            End If

        Next

        'order the summary rows as we want them to appear on form
        Dim ObservedRows As New List(Of Integer)
        ' Display order: 29 field IDs from 1000 to 1028 in seven groups, with a 0 entry between
        ' groups for each of the six separator rows.
        ObservedRows.Add(1000)
        ObservedRows.Add(1001)
        ObservedRows.Add(1002)
        ObservedRows.Add(1003)
        ObservedRows.Add(1004)
        ObservedRows.Add(0) 'blank row
        ObservedRows.Add(1005)
        ObservedRows.Add(1006)
        ObservedRows.Add(1007)
        ObservedRows.Add(1008)
        ObservedRows.Add(0)
        ObservedRows.Add(1009)
        ObservedRows.Add(1010)
        ObservedRows.Add(1011)
        ObservedRows.Add(1012)
        ObservedRows.Add(1013)
        ObservedRows.Add(1014)
        ObservedRows.Add(0)
        ObservedRows.Add(1015)
        ObservedRows.Add(1016)
        ObservedRows.Add(1017)
        ObservedRows.Add(1018)
        ObservedRows.Add(1019)
        ObservedRows.Add(0)
        ObservedRows.Add(1020)
        ObservedRows.Add(1021)
        ObservedRows.Add(0)
        ObservedRows.Add(1022)
        ObservedRows.Add(1023)
        ObservedRows.Add(1024)
        ObservedRows.Add(1025)
        ObservedRows.Add(0)
        ObservedRows.Add(1026)
        ObservedRows.Add(1027)
        ObservedRows.Add(1028)

        ' Rows are added by LoadSummaryRow in list order, after mSummVals and the period are set
        ' above.
        LoadSummaryRow(rtn, ObservedRows, period)

        Return rtn
    End Function


#End Region

End Class
