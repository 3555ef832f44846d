' Reads, writes and summarises analysis results for the dspAnalysis class. It lists analysis rows
' from the database pooled as "pmDB.sdf", as a flat list or as a related three-table DataSet, and
' reads trace logs from the result database of the current execution. It also inserts placeholder
' analysis rows, clears them and renames them. For the current run it exposes settings, equity
' bars and trade figures. Periodic and drawdown figures come from mReportGen, which the Periodic*
' members create on first use through setReportGen, while QuickValue expects it to exist already.
' Trade figures read mTradeResults, where entry 0 holds the totals and entries from 1 onward hold
' one instrument each.
Imports System.Data.SqlServerCe
Imports pmStruct.Data
Imports pmEngineWrapper.pmWarehouse
Imports pmStruct.pmData
Imports pmInterface.pmInstrumentData
Imports pmReports
Imports pmError
Imports pmDataSetProviders.Data

Partial Public Class dspAnalysis
    Inherits dspBase

    ''' <summary>
    ''' Builds the WHERE clause one filter at a time: the first active filter starts it with "Where
    ''' " and each later one adds "And ". An id or executionID of zero or less switches that filter
    ''' off. For example, id=5 with the other defaults gives "Where Analysis.Id=5 And ResultsSaved=1
    ''' ".
    ''' </summary>
    Public Function AnalysisList(Optional ByVal id As Integer = -1, Optional ByVal executionID As Integer = -1, _
                                Optional ByVal aType As String = "", _
                                Optional ByVal savedResultsOnly As Boolean = True) As DataSet


        Dim MySelectQuery As String = String.Empty
        Dim MyWhereClause As String = ""
        If id > 0 Then
            MyWhereClause = "Where Analysis.Id=" & id.ToString() & " "
        End If
        If executionID > 0 Then
            If MyWhereClause = "" Then
                MyWhereClause = "Where "
            Else
                MyWhereClause = MyWhereClause & "And "
            End If
            MyWhereClause = MyWhereClause & "Analysis.ExecutionID=" & executionID.ToString() & " "
        End If

        If aType <> "" Then
            If MyWhereClause = "" Then
                MyWhereClause = "Where "
            Else
                MyWhereClause = MyWhereClause & "And "
            End If
            ' "Optimization" is widened to include GeneticAlgorithm executions, so both kinds are
            ' listed together.
            If aType = "Optimization" Then
                MyWhereClause = MyWhereClause & "Execution.Type IN ('Optimization','GeneticAlgorithm')"
            Else
                ' Single quotes are doubled so that the type name stays inside the SQL string
                ' literal.
                MyWhereClause = MyWhereClause & "Execution.Type='" & aType.Replace("'", "''") & "' "
            End If
        End If
        If savedResultsOnly Then
            If MyWhereClause = "" Then
                MyWhereClause = "Where ResultsSaved=1 "
            Else
                MyWhereClause = MyWhereClause & "And ResultsSaved=1 "
            End If
        End If

        MySelectQuery = "Select Portfolio.ID as PortfolioID, Portfolio.Name as PortfolioName,"
        MySelectQuery &= "Execution.Description as Optimization, Execution.Type as ExecutionType, Execution.InitialCapital, Execution.RiskFreeRate, "
        MySelectQuery &= "Execution.StartDate,Execution.EndDate,Execution.IntradayTrading, "
        MySelectQuery &= "Execution.CurrencyName,Execution.CurrencySymbol,Execution.CurrencyFormat, "
        ' NetPrftMaxDD is total return divided by the absolute maximum drawdown, so TotalReturn
        ' 1500 with MaxDrawdown -500 gives 3. A zero drawdown yields NULL rather than a division
        ' by zero.
        MySelectQuery &= "Analysis.*, CASE Analysis.MaxDrawdown When 0 THEN NULL ELSE Analysis.TotalReturn/ABS(Analysis.MaxDrawdown) END as NetPrftMaxDD "
        MySelectQuery &= "From Analysis inner Join Execution on Analysis.ExecutionID = Execution.ID "
        MySelectQuery &= "Inner Join Portfolio on Execution.PortfolioID = Portfolio.ID "
        MySelectQuery &= MyWhereClause
        MySelectQuery &= "Order By Portfolio.Name, Portfolio.ID, Execution.Name, Execution.id, Analysis.Name"

        ' If the pooled database returns Nothing, that Nothing is passed straight back to the
        ' caller without the translation loop.
        Dim result As DataSet = DatabasePool.Instance.Item("pmDB.sdf").ExecuteDataSet(MySelectQuery, "Analysis")
        If result IsNot Nothing Then
            ' Each row's ExecutionType is overwritten with the text from GetRegionalExecutionType.
            ' The returned column therefore holds display text, not the value stored in
            ' Execution.Type.
            For Each t As DataRow In result.Tables(0).Rows
                Dim myType As String = GetDBString(t, "ExecutionType")
                t.BeginEdit()
                t.Item("ExecutionType") = GetRegionalExecutionType(myType)
                t.EndEdit()
            Next
        End If
        Return result

    End Function
    ''' <summary>
    ''' Fills three tables on one connection, portfolios, then executions, then analyses, and links
    ''' them with two relations so they can be walked parent to child.
    ''' </summary>
    Public Function HierarchicalAnalysisList(Optional ByVal id As Integer = -1) As DataSet

        Dim MySelectQuery As String
        Dim MyPortfolioCommand As New SqlCeCommand
        Dim MyExecCommand As New SqlCeCommand
        Dim MyAnalysisCommand As New SqlCeCommand
        Dim MyDataAdapter As SqlCeDataAdapter
        Dim MyDataSet As New DataSet()
        'moved out of Try block so that it can be closed in Finally
        Dim MyConnection As SqlCeConnection = Me.Connection
        Try
            ' The inner joins keep only portfolios that have at least one analysis, and Distinct
            ' collapses the repeats that several analyses per portfolio would produce.
            MySelectQuery = "Select Distinct Portfolio.ID, Portfolio.Name as PortfolioName "
            MySelectQuery &= "From Analysis inner Join Execution on Analysis.ExecutionID = Execution.ID "
            MySelectQuery &= "Inner Join Portfolio on Execution.PortfolioID = Portfolio.ID "
            MySelectQuery &= "Order By Portfolio.Name, Portfolio.ID"

            MyConnection.Open()
            MyPortfolioCommand.Connection = MyConnection
            MyPortfolioCommand.CommandType = CommandType.Text
            MyPortfolioCommand.CommandText = MySelectQuery
            MyDataAdapter = New SqlCeDataAdapter()
            MyDataAdapter.SelectCommand = MyPortfolioCommand
            MyDataAdapter.Fill(MyDataSet, "Portfolios")
            MyPortfolioCommand.Dispose()

            'the second table in the hierarchy is the Execution result set
            MySelectQuery = "Select Execution.PortfolioID, Execution.ID, Execution.Name as ExecutionName,"
            MySelectQuery &= "Execution.Type as ExecutionType, Execution.InitialCapital, Execution.RiskFreeRate, "
            MySelectQuery &= "Execution.StartDate,Execution.EndDate, Execution.IntradayTrading "
            MySelectQuery &= "From Execution "
            MySelectQuery &= "Inner Join Portfolio on Execution.PortfolioID = Portfolio.ID "
            ' The subquery keeps only executions that have analyses, so every PortfolioID here
            ' also appears in the Portfolios table filled above. The relation added later needs
            ' this, because a child row without a parent would make Relations.Add throw.
            MySelectQuery &= "Where Execution.ID IN (Select ExecutionID From Analysis) "
            MySelectQuery &= "Order By Portfolio.Name, Portfolio.ID, Execution.Name, Execution.id"


            MyExecCommand.Connection = MyConnection
            MyExecCommand.CommandType = CommandType.Text
            MyExecCommand.CommandText = MySelectQuery
            MyDataAdapter = New SqlCeDataAdapter()
            MyDataAdapter.SelectCommand = MyExecCommand
            MyDataAdapter.Fill(MyDataSet, "Execution")
            MyExecCommand.Dispose()

            'the 3rd table in the hierarachy will be the Analysis results.
            MySelectQuery = "Select Analysis.*"
            ' No Where clause here, so every analysis row is loaded and then attached to its
            ' execution by the second relation.
            MySelectQuery &= "From Analysis inner Join Execution on Analysis.ExecutionID = Execution.ID "
            MySelectQuery &= "Inner Join Portfolio on Execution.PortfolioID = Portfolio.ID "
            MySelectQuery &= "Order By Portfolio.Name, Portfolio.ID, Execution.Name, Execution.id, Analysis.Name"

            MyAnalysisCommand.Connection = MyConnection
            MyAnalysisCommand.CommandType = CommandType.Text
            MyAnalysisCommand.CommandText = MySelectQuery
            MyDataAdapter = New SqlCeDataAdapter()
            MyDataAdapter.SelectCommand = MyAnalysisCommand
            MyDataAdapter.Fill(MyDataSet, "Analysis")
            MyAnalysisCommand.Dispose()

            'Now, setup the releationship between the Portfolio and Execution tables.
            MyDataSet.Relations.Add("Base_Relation", MyDataSet.Tables("Portfolios").Columns("ID"), MyDataSet.Tables("Execution").Columns("PortfolioID"))
            ' Relations.Add creates foreign-key constraints by default. Every Analysis.ExecutionID
            ' must therefore match a loaded Execution.ID, which the IN filter on the execution
            ' query provides.
            MyDataSet.Relations.Add("Base_Relation2", MyDataSet.Tables("Execution").Columns("ID"), MyDataSet.Tables("Analysis").Columns("ExecutionID"))

            Return MyDataSet

        Catch ex As Exception
            ' The failure is logged and then rethrown unchanged, and the Finally block closes the
            ' connection on both the return path and the throw path.
            PexErrorLog.Write("dspAnalysis.HierarchicalAnalysisList failed to execute a query, " & ex.Message)
            Throw
        Finally
            MyConnection.Close()
        End Try

    End Function


    ''' <summary>
    ''' An id of -1 falls back to CurrentRecord.ID. If that is also -1, the method returns Nothing
    ''' without querying.
    ''' </summary>
    Public Function TraceLogList(ByVal traceLogType As Integer, Optional ByVal id As Integer = -1) As DataTable

        Dim analysID As Integer = id
        If analysID = -1 Then
            analysID = CurrentRecord.ID
        End If
        If analysID = -1 Then Return Nothing

        Dim MySelectQuery As String
        MySelectQuery = "SELECT LogContextID, LogContext2ID, LogText, BarDate "
        ' The join to Bars supplies BarDate, which is used for the ordering. Log rows whose
        ' LogContextID has no matching BarID are dropped.
        MySelectQuery &= "FROM TraceLog Inner Join Bars on TraceLog.LogContextID=Bars.BarID "
        MySelectQuery &= "Where LogTypeID=" & traceLogType.ToString() & " and AnalysisID=" & analysID.ToString() & " "
        MySelectQuery &= "Order by BarDate"

        ' Reads from the result database chosen by ExecutionId rather than from pmDB.sdf.
        Dim ds As DataSet = DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteDataSet(MySelectQuery, "TraceLog")
        Return ds.Tables("TraceLog")

    End Function
    ''' <summary>
    ''' Counts analysis rows, either all of them or only those of one execution when execID is
    ''' positive.
    ''' </summary>
    Private Function AnalysisCount(Optional ByVal execID As Integer = -1) As Integer
        Dim count As Integer = 0
        Dim MySelectQuery As String = "SELECT Count([ID]) as DetailCount From Analysis"
        If execID > 0 Then MySelectQuery &= " Where ExecutionID=" & execID.ToString

        DatabasePool.Instance.Item("pmDB.sdf").ExecuteReader(MySelectQuery, _
        Function(ByVal reader As System.Data.IDataReader) As Boolean
            ' The callback stores the count from the row it is given. If the reader never calls
            ' it, count stays 0.
            count = Convert.ToInt32(reader.ReaderValue("DetailCount"))
            Return True
        End Function)
        Return count
    End Function

    ''' <summary>
    ''' Copies summary figures into CurrentRecord, storing a NaN total return as 0. QuickValue does
    ''' not create the report generator, so mReportGen must already be set before this call.
    ''' </summary>
    Public Sub SetCurrentRecordResults()
        CurrentRecord.TotalReturn = CType(IIf(Double.IsNaN(TotalReturn), 0.0, TotalReturn), Double)
        CurrentRecord.NumTrades = QuickValue(QuickValueType.NumTrades)
        CurrentRecord.AvgTrade = QuickValue(QuickValueType.AverageTrade)
        CurrentRecord.AvgDrawdown = QuickValue(QuickValueType.AvgDrawdown)
        CurrentRecord.MaxDrawdown = QuickValue(QuickValueType.MaxDrawdown)
        CurrentRecord.Sharpe = QuickValue(QuickValueType.SharpeRatio)
        CurrentRecord.Kratio = QuickValue(QuickValueType.KRatio)
    End Sub

    ''' <summary>
    ''' Takes the return and trade figures from the supplied record, adding NetProfit 1000 and
    ''' OpenPositionProfit 250 to get 1250. The drawdown and ratio figures still come from the
    ''' report generator.
    ''' </summary>
    Public Sub SetCurrentRecordResults(ByVal iv As TradeResultRecord)
        CurrentRecord.TotalReturn = iv.NetProfit + iv.OpenPositionProfit
        If Double.IsNaN(CurrentRecord.TotalReturn) Then CurrentRecord.TotalReturn = 0
        CurrentRecord.NumTrades = iv.NumTrades
        CurrentRecord.AvgTrade = iv.AverageTrade
        CurrentRecord.AvgDrawdown = QuickValue(QuickValueType.AvgDrawdown)
        CurrentRecord.MaxDrawdown = QuickValue(QuickValueType.MaxDrawdown)
        CurrentRecord.Sharpe = QuickValue(QuickValueType.SharpeRatio)
        CurrentRecord.Kratio = QuickValue(QuickValueType.KRatio)
    End Sub

    Public Function SettingStrValue(ByVal valName As String) As String
        ' Returns the String value of a setting from the Execution table of the pmResult.sdf database.
        If SettingsTable Is Nothing Then Return String.Empty
        ' Every row with a matching Name contributes its value, joined by commas, so rows "A" and
        ' "B" give "A,B". No match gives an empty string.
        Dim filteredRowsSetting() As DataRow = SettingsTable.Select("Name='" & valName & "'")
        Dim strValue As New System.Text.StringBuilder
        For Each row As DataRow In filteredRowsSetting
            If strValue.Length > 0 Then
                strValue.Append(",")
            End If
            strValue.Append(row("Value"))
        Next
        Return strValue.ToString
    End Function
    Function SettingValue(ByVal valName As String) As Double

        ' Returns the Double value of the setting from the Execution table of the pmResult.sdf database.
        If SettingsTable Is Nothing Then Return 0.0
        Dim filteredRowsSetting() As DataRow = SettingsTable.Select("Name='" & valName & "'")
        'We need to return a single value from a variable length array
        If filteredRowsSetting Is Nothing OrElse filteredRowsSetting.Length <> 1 Then
            Return 0.0
        End If

        Dim valueStr As String = Convert.ToString(filteredRowsSetting(0)("Value"))
        Dim result As Double = 0.0

        If Not String.IsNullOrEmpty(valueStr) Then
            ' A percentage keeps its scale: "12.5 %" has the trailing '%' and spaces trimmed and
            ' parses as 12.5, not 0.125.
            If valueStr.EndsWith("%") Then
                'chop the % and we are good.
                Dim eatme() As Char = {"%"c, " "c}
                If Not Double.TryParse(valueStr.TrimEnd(eatme), result) Then
                    result = 0.0
                End If
            Else
                ' The currency symbol is stripped from the front; a trailing symbol instead has
                ' every occurrence of it removed. With symbol "$", "$1,000.50" becomes "1,000.50".
                If valueStr.StartsWith(CurrentRecord.CurrencySymbol) Then
                    valueStr = valueStr.Substring(CurrentRecord.CurrencySymbol.Length)
                End If
                If Not String.IsNullOrEmpty(CurrentRecord.CurrencySymbol) AndAlso valueStr.EndsWith(CurrentRecord.CurrencySymbol) Then
                    valueStr = valueStr.Replace(CurrentRecord.CurrencySymbol, "")
                End If
                ' Parsing tries the Currency style first and then the Number style, both in the
                ' current culture. In a culture using "," as the group separator, "1,000.50" gives
                ' 1000.5, and text neither style accepts gives 0.
                If Not Double.TryParse(valueStr, System.Globalization.NumberStyles.Currency, System.Globalization.CultureInfo.CurrentCulture, result) AndAlso _
                    Not Double.TryParse(valueStr, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture, result) Then
                    result = 0.0
                End If
            End If
        End If
        Return result
    End Function
    Public ReadOnly Property InitialCapital() As Double
        Get
            Return CurrentRecord.InitialCapital
        End Get
    End Property
    ''' <summary>
    ''' Counts rows of the equity table; the count is 0 when the table is Nothing.
    ''' </summary>
    Public ReadOnly Property BarCount() As Integer
        Get
            If Not IsNothing(EquityTable(True, -1)) Then
                Return EquityTable(True, -1).Rows.Count
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Any failure, such as a missing table or an index outside the rows, is logged. Nothing is
    ''' then returned, which as a DateTime is DateTime.MinValue.
    ''' </summary>
    Public Function BarDate(ByVal barIdx As Integer) As DateTime
        Try
            Return CDate(EquityTable(True, -1).Rows(barIdx)("EquityDate"))
        Catch ex As Exception
            PexErrorLog.Write("dspAnalysis.BarDate - Failed to get value for BarIndex " & barIdx)
            PexErrorLog.Write(vbTab & "Error details: " & ex.Message)
            Return Nothing
        End Try
    End Function
    Public Function Equity(ByVal bar As Integer, ByVal allowLastAvailable As Boolean) As Double
        ' A bar at or past the end is clamped to the last bar when allowed. With 250 bars, bar 300
        ' reads row 249. An empty table leaves no row to clamp to, so the row lookup fails.
        If bar >= BarCount() Then
            If allowLastAvailable Then
                ' adjust for current or future bar
                bar = BarCount() - 1
            Else
                Throw New Exception("Tried to reference a future equity value.")
            End If
        End If
        Return EquityTable(True, -1).Rows(bar)("Equity")

    End Function
    Public Function EquityCashOnHand(ByVal bar As Integer) As Double
        ' The index is not range-checked here, so a bar outside the table throws.
        Return Convert.ToDouble(EquityTable(True, -1).Rows(bar)("Cash"))
    End Function
    ''' <summary>
    ''' Each Periodic member creates the report generator on first use. If creation still leaves it
    ''' Nothing, the member returns a neutral value (0.0, Nothing or a zero TimeSpan) instead of
    ''' throwing.
    ''' </summary>
    Public Function PeriodicResult(ByVal typ As ReportPeriodic.PeriodResultType) As Double
        If mReportGen Is Nothing Then setReportGen()
        If mReportGen Is Nothing Then
            Return 0.0
        End If
        Return mReportGen.PeriodicResults.PeriodBasedResult(typ)
    End Function
    Public Function PeriodicRUDDResult(ByVal typ As ReportPeriodic.PeriodRUDDResultType) As Double
        If mReportGen Is Nothing Then setReportGen()
        If mReportGen Is Nothing Then
            Return 0.0
        End If
        Return mReportGen.PeriodicResults.PeriodRUDDResult(typ)
    End Function
    ''' <summary>
    ''' Uses the same PeriodRUDDResult lookup as the Double version but converts the result to
    ''' DateTime, so it suits result types whose value is a date.
    ''' </summary>
    Public Function PeriodicRUDDDateResult(ByVal typ As ReportPeriodic.PeriodRUDDResultType) As DateTime
        If mReportGen Is Nothing Then setReportGen()
        If mReportGen Is Nothing Then
            Return Nothing
        End If
        Return mReportGen.PeriodicResults.PeriodRUDDResult(typ)
    End Function
    ''' <summary>
    ''' The result is cast to TimeSpan, so the requested type must produce a TimeSpan or the cast
    ''' fails.
    ''' </summary>
    Public Function PeriodicRUDDTimeSpan(ByVal typ As ReportPeriodic.PeriodRUDDResultType) As TimeSpan
        If mReportGen Is Nothing Then setReportGen()
        If mReportGen Is Nothing Then
            Return TimeSpan.FromTicks(0)
        End If
        Return CType(mReportGen.PeriodicResults.PeriodRUDDResult(typ), TimeSpan)
    End Function
    ''' <summary>
    ''' The result is cast to EquityPeriod, so this overload suits result types that return a period
    ''' rather than a number.
    ''' </summary>
    Public Function PeriodicResultAsPeriod(ByVal typ As ReportPeriodic.PeriodResultType) As ReportPeriodic.EquityPeriod
        If mReportGen Is Nothing Then setReportGen()
        If mReportGen Is Nothing Then
            Return Nothing
        End If
        Return CType(mReportGen.PeriodicResults.PeriodBasedResult(typ), ReportPeriodic.EquityPeriod)
    End Function
    Public Function PeriodTable(ByVal typ As PeriodType) As DataTable
        ' build the period table with period type  typ 
        If mReportGen Is Nothing Then setReportGen()
        If mReportGen Is Nothing Then
            Return Nothing
        End If
        ' The table is built by the report generator for the requested period type.
        Return mReportGen.MakePeriodTable(typ)
    End Function
    ''' <summary>
    ''' The four period-list properties share the same lazy creation and return the generator's list
    ''' itself, or Nothing when no generator could be created.
    ''' </summary>
    Public ReadOnly Property MonthlyData() As List(Of ReportPeriodic.EquityPeriod)
        Get
            If mReportGen Is Nothing Then setReportGen()
            If mReportGen Is Nothing Then
                Return Nothing
            End If
            Return mReportGen.PeriodicResults.MonthlyData
        End Get
    End Property
    Public ReadOnly Property AnnualData() As List(Of ReportPeriodic.EquityPeriod)
        Get
            If mReportGen Is Nothing Then setReportGen()
            If mReportGen Is Nothing Then
                Return Nothing
            End If
            Return mReportGen.PeriodicResults.AnnualData
        End Get
    End Property
    Public ReadOnly Property DailyData() As List(Of ReportPeriodic.EquityPeriod)
        Get
            If mReportGen Is Nothing Then setReportGen()
            If mReportGen Is Nothing Then
                Return Nothing
            End If
            Return mReportGen.PeriodicResults.DailyData
        End Get
    End Property
    Public ReadOnly Property WeeklyData() As List(Of ReportPeriodic.EquityPeriod)
        Get
            If mReportGen Is Nothing Then setReportGen()
            If mReportGen Is Nothing Then
                Return Nothing
            End If
            Return mReportGen.PeriodicResults.WeeklyData
        End Get
    End Property
    Public ReadOnly Property NetProfit() As Double
        Get
            Try
                ' Entry 0 of the trade results holds the total figures. Exceptions raised while
                ' reading it are swallowed and give 0.
                If Not IsNothing(mTradeResults) AndAlso (mTradeResults.Count > 0) Then
                    Return mTradeResults.Item(0).NetProfit
                End If
            Catch ex As Exception
                ' an exception was throw by pmOptimizer... let it pass
            End Try
            Return 0.0
        End Get
    End Property
    Public ReadOnly Property TotalReturn() As Double
        Get
            Try
                If Not IsNothing(mTradeResults) AndAlso (mTradeResults.Count > 0) Then
                    ' Total return is realised profit plus open-position profit, so NetProfit 1000
                    ' with OpenPositionProfit 250 gives 1250.
                    Return mTradeResults.Item(0).NetProfit + mTradeResults.Item(0).OpenPositionProfit
                End If
            Catch ex As Exception
                ' an exception was throw by pmOptimizer... let it pass
            End Try
            Return 0.0
        End Get
    End Property
    Public Function InstrumentNetProfit(ByVal i As Integer) As Double
        Try
            If Not IsNothing(mTradeResults) AndAlso mTradeResults.Count > 0 Then
                ' Instrument indexes are shifted by one past the total entry, so instrument 0
                ' reads item 1. An out-of-range index is caught and gives 0.
                Return mTradeResults.Item(i + 1).NetProfit
            End If
        Catch ex As Exception
        End Try
        Return 0.0
    End Function
    Public ReadOnly Property InstrumentCount() As Integer
        Get
            Dim res As Integer = 0
            If Not mTradeResults Is Nothing Then
                ' The total entry is excluded from the count, so a list of 4 records reports 3
                ' instruments. An empty list gives -1.
                res = mTradeResults.Count - 1
            End If
            Return res
        End Get
    End Property
    Public Function InstrumentSymbol(ByVal i As Integer) As String
        Try
            ' Without a null check, a Nothing list or an out-of-range index both end in the catch
            ' and give an empty string.
            Return mTradeResults.Item(i + 1).Symbol
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function
    Public Function InstrumentID(ByVal i As Integer) As Integer
        Try
            If Not mTradeResults Is Nothing AndAlso mTradeResults.Count > 0 Then
                Return mTradeResults.Item(i + 1).InstrumentID
            End If
        Catch ex As Exception
        End Try
        Return 0
    End Function
    Public ReadOnly Property TradeResults() As List(Of TradeResultRecord)
        Get
            ' Returns the same list object that SetTradeResults stored, so changes to it by either
            ' side are shared.
            Return mTradeResults
        End Get
    End Property
    Public Sub SetTradeResults(ByVal tr As List(Of TradeResultRecord))
        mTradeResults = tr
    End Sub
    Public Function InstrumentList() As dspPortfolio.PortfolioInstrumentCollection
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps each quick-value type to a figure in the report generator. The figure is returned as
    ''' Object and an unlisted type throws. The generator is used directly, not created on demand.
    ''' </summary>
    Public Overloads Function QuickValue(ByVal typ As QuickValueType) As Object
        Select Case typ
            Case QuickValueType.AverageTrade
                Return mReportGen.TotalResults.AvgTrade
            Case QuickValueType.MaxDrawdown
                Return mReportGen.PeriodicResults.PeriodRUDDResult(ReportPeriodic.PeriodRUDDResultType.MaxDrawdown)
            Case QuickValueType.NumTrades
                Return mReportGen.TotalResults.NumTrades
            Case QuickValueType.AvgDrawdown
                Return mReportGen.PeriodicResults.PeriodRUDDResult(ReportPeriodic.PeriodRUDDResultType.AverageDrawDown)
            Case QuickValueType.SharpeRatio
                Return mReportGen.PeriodicResults.PeriodBasedResult(ReportPeriodic.PeriodResultType.SharpeRatio)
            Case QuickValueType.KRatio
                Return mReportGen.PeriodicResults.PeriodBasedResult(ReportPeriodic.PeriodResultType.KRatio)
            Case Else
                Throw New Exception("Unknown QuickValue")
        End Select
    End Function


    Public Function PreAdd(ByVal a As AnalysisRecord) As Integer

        Dim intAnalysisID As Object = Nothing
        ' Inserts a placeholder row carrying only name, timestamp and execution ID. TotalReturn
        ' stays NULL, which is how ClearPreAddedAnalyses recognises rows whose results were never
        ' saved.
        Using MyCommand As New SqlCeCommand("INSERT INTO Analysis ([Name],Modified,ExecutionID) VALUES (@Name,GetDate(),@ExecutionID)")

            MyCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = a.Name
            MyCommand.Parameters.Add("@ExecutionID", SqlDbType.Int).Value = a.ExecutionID
            DatabasePool.Instance.Item("pmDB.sdf").ExecuteNonQueryCmd(MyCommand)

            'Get the Identity value
            intAnalysisID = DatabasePool.Instance.Item("pmDB.sdf").ExecuteScalar("SELECT @@IDENTITY AS ['ID']")
        End Using

        If Not IsNothing(intAnalysisID) Then
            DetailId = CInt(intAnalysisID)
            Return DetailId
        End If

        ' When no identity comes back, DetailId is reset to 0 and -2 is returned, so callers can
        ' tell failure from a real ID.
        DetailId = 0
        Return -2

    End Function

    Public Sub ClearPreAddedAnalyses(ByVal iExecID As Integer)
        ' Removes only this execution's rows that still have no TotalReturn, meaning placeholders
        ' that were never filled with results.
        Dim sCmdText As String = "Delete From Analysis WHERE (ExecutionID=" & iExecID.ToString & ") and (TotalReturn IS NULL)"
        DatabasePool.Instance.Item("pmDB.sdf").ExecuteNonQuerySql(sCmdText)

    End Sub

    Public Function RenameReport(ByVal newName As String, ByVal id As Integer) As Boolean

        ' The Using block disposes the connection on every path, including the early return when
        ' the name is taken.
        Using Connection
            ' The new name is checked against the Description of every other analysis. Reusing the
            ' row's own current name is allowed because its ID is excluded.
            Dim cmdText As String = "SELECT [ID] FROM Analysis WHERE Description=@Name AND [ID]<>@ID"
            Connection.Open()
            Using MyCommand As New SqlCeCommand(cmdText, Connection)
                MyCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = newName
                MyCommand.Parameters.Add("@ID", SqlDbType.Int).Value = id
                Dim existingId As Object = MyCommand.ExecuteScalar
                If existingId IsNot Nothing Then
                    Return False
                End If
            End Using
            ' Name and Description both receive the new name, keeping them equal so that the
            ' duplicate check above stays meaningful.
            cmdText = "UPDATE Analysis SET [Name]=@Name, Description=@Name "
            cmdText &= "WHERE ID = @ID"
            Using MyCommand As New SqlCeCommand(cmdText, Connection)
                MyCommand.Parameters.Add("@ID", SqlDbType.Int).Value = id
                MyCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = newName
                MyCommand.ExecuteNonQuery()
            End Using
        End Using
        Return True
    End Function


End Class
