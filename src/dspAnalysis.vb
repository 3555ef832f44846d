' Holds one analysis record of a results execution in memory and works on it. It creates the
' record, reads and writes its columns by name, fills its summary figures from trade and period
' results, and deletes analyses from the results database and the main pmDB.sdf database. AddNew
' fills CurrentRecord and resolves its currency culture before PreAdd assigns the ID. DetailId,
' DetailName, GetInfoValue and SetInfoValue all read or write that same record. DeleteDetailItem
' either hands the whole execution to dspExecution or removes the analysis's rows and files
' itself, switching ResultsID to the analysis's execution while it works.
#Region "Imports"

Imports System.Data.SqlServerCe
Imports System.Globalization
Imports System.ComponentModel
Imports System.IO
Imports pmDataSetProviders.Data
Imports pmStruct.pmData
Imports pmReports
Imports pmError

#End Region

Partial Public Class dspAnalysis
    Inherits dspBase

    ''' <summary>
    ''' The single in-memory analysis that AddNew fills, the accessors read and write, and
    ''' DeleteDetailItem treats as "current" when its ID matches the one being deleted.
    ''' </summary>
    Private CurrentRecord As New pmStruct.pmData.AnalysisRecord
    Private analysisTableNames As New ArrayList
    Private mTraceLogMM As ArrayList = Nothing
    Private mTraceLogConst As ArrayList = Nothing
    Private mTraceLogRank As ArrayList = Nothing
    Private mTraceLogPS As ArrayList = Nothing
    Private mTradeResults As List(Of TradeResultRecord)
    ''' <summary>
    ''' Exposed through loadTrades and defaults to True; nothing in this class reads it apart from
    ''' that property.
    ''' </summary>
    Private mLoadTrades As Boolean = True
    Private mUseNewTradeFormat As Boolean = False
    Private mUseNewTradeFormat3 As Boolean = False
    Private mNumTradeRecords As Integer = 0

    Private mReportGen As ReportGenerator

    ''' <summary>
    ''' Culture info for the currency corresponding to the currency format of the
    ''' analysis.
    ''' </summary>
    Private mCurrencyCulture As CultureInfo

    ''' <summary>
    ''' Provides a list of currency cultures, identified by their ISO symbol
    ''' </summary>
    Private mCurrencyCultureList As Dictionary(Of String, CultureInfo) = Nothing

    ''' <summary>
    ''' Stores  analysis symbol -> currency ISO symbol or currencyformat
    ''' </summary>
    Private mSymbolCurrency As Dictionary(Of String, String) = Nothing

    Public Event CalculateResults As CalculateResultsEventHandler
    Public Event SaveResults As SaveResultsEventHandler

    ''' <summary>
    ''' Exposed through saveAnalysisRecordOnly and defaults to False.
    ''' </summary>
    Private mSaveAnalysisRecordOnly As Boolean = False

#Region "Dataset and adapter creation"

    Private tblTrades As DataTable = Nothing
    Private tblEquityCurve As DataTable = Nothing
    Private tblInstruments As DataTable = Nothing
    ''' <summary>Analysis symbol -> display type</summary>
    Private mSymbolDisplayType As Dictionary(Of String, Integer)

    ''' <summary>Analysis symbol -> Currency symbol</summary>
    Private mSymbolCurrencySymbol As Dictionary(Of String, String)

    Private tblSettings As DataTable = Nothing
    Private tblWFSettings As DataTable = Nothing
    Private tblPositions As DataTable = Nothing
    Private tblRunup As DataTable = Nothing
    Private tblDrawdown As DataTable = Nothing
    Private tblActivities As DataTable = Nothing
    Private tblExecutedActivities As DataTable = Nothing
    Private tblCancelledActivities As DataTable = Nothing
    Private tblOrders As DataTable = Nothing
    Private tblSystemGroups As DataTable = Nothing
    Private tblStrategies As DataTable = Nothing
    Private tblTradeResult As DataTable = Nothing
    Private tblEqResults As DataTable = Nothing
    Private tblSummary As DataTable = Nothing

#End Region

    Private mUseTradeBatch As Boolean = False
    Private mSummVals As Dictionary(Of Integer, String)
    Private mFormatter As ReportFormatter
    Private Const PADDING As String = "   "
    Private Const DATA_VERSION As Integer = 1

#Region " InitialCapital, NetProfit, TotalReturn, Description"

    ''' <summary>
    ''' Calls the base AddNew first, then sets ResultsID to the execution ID so later
    ''' results-connection work targets that execution, and fills every field of CurrentRecord from
    ''' the arguments.
    ''' </summary>
    Public Sub AddNew(ByVal ExecutionID As Integer, _
                      ByVal AnalysisName As String, _
                      ByVal dInitialCapital As Double, _
                      ByVal bIntradayTrading As Boolean, _
                      ByVal currName As String, _
                      ByVal currSymbol As String, _
                      ByVal currFormat As String, _
                      ByVal parmStr As String, _
                      ByVal mmparmStr As String)

        MyBase.AddNew()

        ResultsID = ExecutionID
        CurrentRecord.ExecutionID = ExecutionID

        CurrentRecord.Name = AnalysisName
        CurrentRecord.InitialCapital = dInitialCapital
        CurrentRecord.IntradayTrading = bIntradayTrading
        ' New analyses always start with UsesSecondsBars cleared, whatever the caller passes.
        CurrentRecord.UsesSecondsBars = False

        CurrentRecord.CurrencyName = currName
        CurrentRecord.CurrencySymbol = currSymbol
        CurrentRecord.CurrencyFormat = currFormat
        ' The culture is derived from the format string. SetInfoValue("CURRENCYFORMAT") repeats
        ' this step, so the culture follows every format change.
        mCurrencyCulture = GetCurrencyCultureInfo(currFormat)

        CurrentRecord.Parameters = parmStr
        CurrentRecord.MMParameters = mmparmStr

        ' PreAdd runs last, once the record is complete, and the value it returns becomes the
        ' record's ID, which DetailId then reports.
        CurrentRecord.ID = PreAdd(CurrentRecord)

    End Sub

    Public Property loadTrades() As Boolean
        Get
            Return mLoadTrades
        End Get
        Set(ByVal Value As Boolean)
            mLoadTrades = Value
        End Set
    End Property

    Public Property saveAnalysisRecordOnly() As Boolean
        Get
            Return mSaveAnalysisRecordOnly
        End Get
        Set(ByVal Value As Boolean)
            mSaveAnalysisRecordOnly = Value
        End Set
    End Property

    Public ReadOnly Property NumberOfTradeRecords() As Integer
        Get
            Return mNumTradeRecords
        End Get
    End Property

    ''' <summary>
    ''' Copies summary figures into CurrentRecord. Total return adds net profit and open position
    ''' profit, so a net profit of 1200 with an open loss of -200 gives 1000.
    ''' </summary>
    Public Sub SetCurrentRecordResults(ByVal iv As pmStruct.pmData.TradeResultRecord,
                                       ByVal pr As pmStruct.pmData.PeriodResult)

        CurrentRecord.TotalReturn = iv.NetProfit + iv.OpenPositionProfit
        ' Only NaN is replaced by 0; infinite values pass through. The figures copied below are
        ' taken unchanged, without any NaN check.
        If Double.IsNaN(CurrentRecord.TotalReturn) Then
            CurrentRecord.TotalReturn = 0
        End If
        CurrentRecord.NumTrades = iv.NumTrades
        CurrentRecord.AvgTrade = iv.AverageTrade
        CurrentRecord.AvgDrawdown = pr.AvgEquityDrawdown
        CurrentRecord.MaxDrawdown = pr.MaxEquityDrawdown
        CurrentRecord.Sharpe = pr.SharpeRatio
        CurrentRecord.Kratio = pr.KRatio

    End Sub

#End Region

    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Analysis"
        End Get
    End Property

    ''' <summary>
    ''' Passing plural selects the plural resource string; the default gives the singular one.
    ''' </summary>
    Public Overloads Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String
        If plural Then
            Return pmResources.Properties.Resources.STR_PERFORMANCE_REPORTS
        Else
            Return pmResources.Properties.Resources.STR_PERFORMANCE_REPORT
        End If
    End Function

    ''' <summary>
    ''' Deletes the Analysis row from the main pmDB.sdf database, not from the results database. Any
    ''' negative ID, such as the default -1 passed through from DeleteDetailItem, skips the delete;
    ''' 0 still runs it.
    ''' </summary>
    Public Sub removeAnalysis(ByVal analysisID As Integer)
        If analysisID > -1 Then
            Dim selectSql As String

            selectSql = "Delete From Analysis WHERE ID=" + analysisID.ToString
            DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(selectSql)

        End If
    End Sub

    ''' <summary>
    '''     Deletes the analysis with the given id
    ''' </summary>
    ''' <param name="ID">the ID of the analysis to be deleted
    ''' If id is less than 1 then the current analysis is to be deleted.
    ''' </param>
    ''' <returns>Null, since nothing is returned</returns>
    ''' <exception cref="">Lets any exceptions propogate up the stack</exception>
    ''' <remarks>
    '''     If the execution contains only one analysis then
    '''     the whole execution is deleted.
    '''     
    '''     Otherwise the records of the analysis are deleted from the results database:
    '''     Activity, Orders, WalkForwardTradingSettings, Drawdown, ResultsTables or EquityCurve,
    '''     Position, Runup, Settings, Trades (old format only), Analysis.
    '''     Also deletes the external result files and chart files of the analysis.
    ''' </remarks>
    Public Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet

        ' iExecutionCount holds the execution ID of the analysis being deleted, not a count. It
        ' stays -1 until one of the branches below sets it.
        Dim iAnalysis As Integer = -1
        Dim iExecutionCount As Integer = -1
        Dim bIsCurrentAnalysis As Boolean = False

        ' Any ID of 0 or less means the current record. An explicit ID equal to the current
        ' record's ID is also treated as current, so the Finally block resets CurrentRecord in
        ' both cases.
        If ID <= 0 Then
            iAnalysis = CurrentRecord.ID
            iExecutionCount = CurrentRecord.ExecutionID
            bIsCurrentAnalysis = True
        Else
            iAnalysis = ID
            If ID <> CurrentRecord.ID Then
                iExecutionCount = AnalysisByID(iAnalysis).ExecutionID
            Else
                '   is current analysis
                iExecutionCount = CurrentRecord.ExecutionID
                bIsCurrentAnalysis = True
            End If

        End If

        ' A record that was never tied to an execution (ExecutionID of 0 or less) returns Nothing
        ' without deleting anything.
        If iExecutionCount <= 0 Then
            Return Nothing
        End If

        ' When this is the execution's only analysis, dspExecution deletes the whole execution
        ' without prompting. In that branch CurrentRecord is not reinitialized, and none of the
        ' per-table deletes below run.
        If AnalysisCount(iExecutionCount) = 1 Then
            Dim exdisp As New dspExecution(Nothing)
            exdisp.DeleteDetailItem(False, iExecutionCount)
        Else
            '   worry about resultsId and resultsConnection if iAnalysis belongs to a different results db
            Dim holdId As Integer = ResultsID
            ' ResultsID is switched so that ResultsConnection targets the database of the
            ' analysis's own execution. The Finally block restores the old value only when a
            ' non-current analysis was deleted.
            ResultsID = iExecutionCount

            Dim rsCon As SqlCeConnection = ResultsConnection

            Dim cmd As SqlCeCommand = Nothing
            Dim cmdT As SqlCeCommand = Nothing
            Dim cmdSet As SqlCeCommand = Nothing
            Dim cmdPos As SqlCeCommand = Nothing
            Dim cmdRunup As SqlCeCommand = Nothing
            Dim cmdDD As SqlCeCommand = Nothing
            Dim cmdEq As SqlCeCommand = Nothing
            Dim cmdAct As SqlCeCommand = Nothing
            Dim cmdOrd As SqlCeCommand = Nothing
            Dim cmdWFSet As SqlCeCommand = Nothing
            Dim SQL As String = ""
            Try

                ' The connection opened here is closed by CloseResultsConnection in the Finally
                ' block, even when a delete throws.
                rsCon.Open()
                ' The database format decides which tables hold results: the new format keeps
                ' equity data in ResultsTables and has no Trades rows to remove.
                Dim bNewFormat As Boolean = existResTable(rsCon)

                SQL = "Delete From Activity WHERE AnalysisID=" + iAnalysis.ToString
                cmdAct = New SqlCeCommand(SQL, rsCon)
                cmdAct.ExecuteNonQuery()

                SQL = "Delete From Orders WHERE AnalysisID=" + iAnalysis.ToString
                cmdOrd = New SqlCeCommand(SQL, rsCon)
                cmdOrd.ExecuteNonQuery()

                ' This delete has no WHERE clause, so it empties WalkForwardTradingSettings for
                ' the whole results database, not just for this analysis.
                SQL = "Delete From WalkForwardTradingSettings"
                cmdWFSet = New SqlCeCommand(SQL, rsCon)
                cmdWFSet.ExecuteNonQuery()

                SQL = "Delete From Drawdown WHERE AnalysisID=" + iAnalysis.ToString
                cmdDD = New SqlCeCommand(SQL, rsCon)
                cmdDD.ExecuteNonQuery()

                If bNewFormat Then
                    SQL = "Delete From ResultsTables WHERE AnalysisID=" + iAnalysis.ToString
                Else
                    SQL = "Delete From EquityCurve WHERE AnalysisID=" + iAnalysis.ToString
                End If
                cmdEq = New SqlCeCommand(SQL, rsCon)
                cmdEq.ExecuteNonQuery()

                SQL = "Delete From Position WHERE AnalysisID=" + iAnalysis.ToString
                cmdPos = New SqlCeCommand(SQL, rsCon)
                cmdPos.ExecuteNonQuery()

                SQL = "Delete From Runup WHERE AnalysisID=" + iAnalysis.ToString
                cmdRunup = New SqlCeCommand(SQL, rsCon)
                cmdRunup.ExecuteNonQuery()

                SQL = "Delete From Settings WHERE AnalysisID=" + iAnalysis.ToString
                cmdSet = New SqlCeCommand(SQL, rsCon)
                cmdSet.ExecuteNonQuery()

                If Not bNewFormat Then
                    SQL = "Delete From Trades WHERE AnalysisID=" + iAnalysis.ToString
                    cmdT = New SqlCeCommand(SQL, rsCon)
                    cmdT.ExecuteNonQuery()
                End If

                ' File removal is best effort. A failure to list files or to delete a single file
                ' is logged and swallowed, so the database deletes that follow still run.
                Try
                    ' Files are listed in the execution's external files folder by
                    ' "<execution>_*_<analysis>*.*" and kept when IsAnalysisFile finds the
                    ' analysis's ID in their analysis field.
                    Dim files As String() = Directory.GetFiles(dspBase.ResultsExternalFilesPath(iExecutionCount), iExecutionCount.ToString() + "_*_" + iAnalysis.ToString() + "*.*").Where(Function(f) IsAnalysisFile(f, iAnalysis)).ToArray()
                    For Each fileName As String In files
                        Try
                            PexErrorLog.WriteArgs("  Purge: Deleting ", fileName)
                            File.Delete(fileName)
                        Catch ex As Exception
                            PexErrorLog.WriteArgs("  Purge: Failed to delete ", fileName)
                        End Try
                    Next
                Catch ex As Exception
                    PexErrorLog.WriteArgs("Purge: Failed to get list of files to purge; ", ex.Message)
                End Try

                Try
                    ' Chart file removal is also best effort: its errors are logged and do not
                    ' stop the delete of the Analysis row.
                    DeleteExternalChartFiles(iExecutionCount, iAnalysis)
                Catch ex As Exception
                    PexErrorLog.WriteArgs("Purge: Failed purge external chart files; ", ex.Message)
                End Try

                ' The Analysis row in the results database goes last, after its child rows and
                ' files.
                SQL = "Delete From Analysis WHERE ID=" + iAnalysis.ToString
                cmd = New SqlCeCommand(SQL, rsCon)
                cmd.ExecuteNonQuery()

                ' This uses the caller's ID as given, so with the default -1 it does nothing; the
                ' current record's row is then removed in the Finally block through DetailId. When
                ' ID equals the current record's ID, both calls run and the second deletes no
                ' rows.
                removeAnalysis(ID)

            Catch ex As Exception
                PexErrorLog.WriteArgs("Purge: Exception while purging records")
                PexErrorLog.Write(ex)
                ' The exception is logged and rethrown; the Finally block still disposes the
                ' commands, closes the connection and, for the current analysis, resets
                ' CurrentRecord.
                Throw

            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If cmdT IsNot Nothing Then cmdT.Dispose()
                If cmdSet IsNot Nothing Then cmdSet.Dispose()
                If cmdPos IsNot Nothing Then cmdPos.Dispose()
                If cmdRunup IsNot Nothing Then cmdRunup.Dispose()
                If cmdEq IsNot Nothing Then cmdEq.Dispose()
                If cmdDD IsNot Nothing Then cmdDD.Dispose()
                If cmdWFSet IsNot Nothing Then cmdWFSet.Dispose()
                If cmdAct IsNot Nothing Then cmdAct.Dispose()
                If cmdOrd IsNot Nothing Then cmdOrd.Dispose()

                CloseResultsConnection()

                ' For the current analysis, removal from the main database and the reset of
                ' CurrentRecord happen even after a failed purge. Their own errors are only
                ' logged, so they do not replace an exception that is already propagating.
                If bIsCurrentAnalysis Then
                    Try
                        removeAnalysis(DetailId)
                        InitializeCurrentRecord()
                    Catch
                        PexErrorLog.Write("Purge: Exception while removing analysis")
                    End Try
                Else
                    ResultsID = holdId
                End If
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' DetailId is the current record's ID.
    ''' </summary>
    Public Overrides Property DetailId() As Integer
        Get
            Return CurrentRecord.ID
        End Get
        Set(ByVal Value As Integer)
            CurrentRecord.ID = Value
        End Set
    End Property

    Public Overrides Property DetailName() As String
        Get
            Return CurrentRecord.Name
        End Get
        Set(ByVal Value As String)
            CurrentRecord.Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Unknown symbols give display type 0. The dictionary is declared without New, so it must be
    ''' filled before this is called, or ContainsKey throws on Nothing.
    ''' </summary>
    Public Function SymbolDisplayType(ByRef symb As String) As Integer
        Dim result As Integer = 0

        If mSymbolDisplayType.ContainsKey(symb) Then
            result = mSymbolDisplayType(symb)
        End If

        Return result
    End Function

    ''' <summary>
    ''' As with SymbolDisplayType, mSymbolCurrencySymbol must be filled before this call.
    ''' </summary>
    Public Function SymbolCurrencySymbol(ByRef symb As String) As String

        ' Symbols with no entry fall back to the user's currency symbol from teldeviaCustomization.
        Dim result As String = teldeviaCustomization.Instance.UserCurrencySymbol

        If mSymbolCurrencySymbol.ContainsKey(symb) Then
            result = mSymbolCurrencySymbol(symb)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Column names match case-insensitively through ToUpper. Any name not listed, including
    ''' PARAMETERS and MMPARAMETERS, falls through to the record's ID.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpper
            Case "NAME" : Return CurrentRecord.Name
            Case "MODIFIED" : Return CurrentRecord.Modified
            Case "LASTBARDATE" : Return CurrentRecord.LastBarDate
            Case "EXECUTIONID" : Return CurrentRecord.ExecutionID
            Case "TOTALRETURN" : Return CurrentRecord.TotalReturn
            Case "NUMTRADES" : Return CurrentRecord.NumTrades
            Case "AVGTRADE" : Return CurrentRecord.AvgTrade
            Case "AVGDRAWDOWN" : Return CurrentRecord.AvgDrawdown
            Case "MAXDRAWDOWN" : Return CurrentRecord.MaxDrawdown
            Case "SHARPE" : Return CurrentRecord.Sharpe
            Case "KRATIO" : Return CurrentRecord.Kratio
            Case "DESCRIPTION" : Return CurrentRecord.Description
            Case "INITIALCAPITAL" : Return CurrentRecord.InitialCapital
            Case "INTRADAYTRADING" : Return CurrentRecord.IntradayTrading
            Case "CURRENCYNAME" : Return CurrentRecord.CurrencyName
            Case "CURRENCYSYMBOL" : Return CurrentRecord.CurrencySymbol
            Case "CURRENCYFORMAT" : Return CurrentRecord.CurrencyFormat
            Case "CUSTOMRESULT" : Return CurrentRecord.CustomResult
            Case "CUSTOMRESULTNAME" : Return CurrentRecord.CustomResultName

            Case Else : Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' Values are converted with CStr, CInt, CDbl, CDate and CBool, so a value that cannot convert
    ''' throws. Unknown columns, and MODIFIED, are ignored without error.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Select Case sColumn.ToUpper
            Case "NAME" : CurrentRecord.Name = CStr(sValue)
            Case "EXECUTIONID" : CurrentRecord.ExecutionID = CInt(sValue)
            Case "TOTALRETURN" : CurrentRecord.TotalReturn = CDbl(sValue)
            Case "NUMTRADES" : CurrentRecord.NumTrades = CInt(sValue)
            Case "AVGTRADE" : CurrentRecord.AvgTrade = CDbl(sValue)
            Case "AVGDRAWDOWN" : CurrentRecord.AvgDrawdown = CDbl(sValue)
            Case "MAXDRAWDOWN" : CurrentRecord.MaxDrawdown = CDbl(sValue)
            Case "SHARPE" : CurrentRecord.Sharpe = CDbl(sValue)
            Case "KRATIO" : CurrentRecord.Kratio = CDbl(sValue)
            Case "DESCRIPTION" : CurrentRecord.Description = CStr(sValue)
            Case "LASTBARDATE" : CurrentRecord.LastBarDate = CDate(sValue)
            Case "PARAMETERS" : CurrentRecord.Parameters = CStr(sValue)
            Case "MMPARAMETERS" : CurrentRecord.MMParameters = CStr(sValue)
            Case "CURRENCYSYMBOL" : CurrentRecord.CurrencySymbol = CStr(sValue)
            ' Changing the format also recomputes mCurrencyCulture, keeping it consistent with the
            ' stored format just as AddNew does.
            Case "CURRENCYFORMAT"
                CurrentRecord.CurrencyFormat = CStr(sValue)
                mCurrencyCulture = GetCurrencyCultureInfo(CurrentRecord.CurrencyFormat)

            Case "CURRENCYNAME" : CurrentRecord.CurrencyName = CStr(sValue)
            Case "INITIALCAPITAL" : CurrentRecord.InitialCapital = CDbl(sValue)
            Case "INTRADAYTRADING" : CurrentRecord.IntradayTrading = CBool(sValue)
            Case "CUSTOMRESULT" : CurrentRecord.CustomResult = CDbl(sValue)
            Case "CUSTOMRESULTNAME" : CurrentRecord.CustomResultName = CStr(sValue)
        End Select
    End Function


End Class
