' Persists and restores the results of one analysis. SaveDrawdown, SaveActivities and SaveOrders
' replace an analysis's rows in the result database with the rows of the in-memory tables. The
' stream methods write and read fixed-order binary files kept under
' ResultsExternalFilesPath(ExecutionId). Trade results go from mTradeResults into a per-detail
' file and are read back into mTradeResults, while equity curve and trace log files are read into
' new DataTables built by defineEquityTable and defineTraceLogTable. Trace logs are appended batch
' by batch to a temporary file by saveTempLog, then saveTraceLogMemoryStream moves that file to
' the name loadTraceLogMemoryStream looks for. Each reader must read fields in exactly the order
' and types they were written in, and each stops at a leading -1 or an unreadable leading integer.
Imports System.Data.SqlServerCe
Imports Microsoft.VisualBasic.FileIO
Imports pmSharedTypes
Imports pmStruct.pmData
Imports pmReports
Imports System.IO
Imports pmDataBase.colDbProperties
Imports pmError
Imports pmMessageBoxes
Imports pmDataSetProviders.Data

Partial Public Class dspAnalysis
    Inherits dspBase
#Region "Private data"


#End Region

#Region "Private methods"
    ''' <summary>
    ''' Replaces the Drawdown rows of analysis aID with the rows of tblDrawdown. The delete runs
    ''' before the Nothing check, so a missing table still clears the old rows and writes none. An
    ''' empty table has the same effect.
    ''' </summary>
    Private Sub SaveDrawdown(ByVal aID As Integer)

        '
        ' Clean up table for the executionID/detailID
        '
        DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQuerySql("DELETE FROM Drawdown Where AnalysisId=" & aID)

        If tblDrawdown Is Nothing Then
            Return
        End If

        ' One parameterised command is built once and reused. Only the parameter values change per
        ' row, and each row is sent in its own ExecuteNonQueryCmd call.
        Using lCmd As SqlServerCe.SqlCeCommand = New SqlServerCe.SqlCeCommand("INSERT INTO Drawdown " &
                     "(AnalysisID,StartDate,EndDate,RecoveryDate,High,Low) VALUES " &
                     "(@AnalysisID,@StartDate,@EndDate,@RecoveryDate,@High,@Low)")

            '<AnalysisID, StartDate, EndDate, RecoveryDate, High, Low>
            lCmd.Parameters.Add("@AnalysisID", SqlDbType.Int)
            ' The three date parameters accept NULL, so a row without a date is stored as a
            ' database NULL rather than as a placeholder date.
            lCmd.Parameters.Add("@StartDate", SqlDbType.DateTime)
            lCmd.Parameters("@StartDate").IsNullable = True
            lCmd.Parameters.Add("@EndDate", SqlDbType.DateTime)
            lCmd.Parameters("@EndDate").IsNullable = True
            lCmd.Parameters.Add("@RecoveryDate", SqlDbType.DateTime)
            lCmd.Parameters("@RecoveryDate").IsNullable = True
            lCmd.Parameters.Add("@High", SqlDbType.Float)
            lCmd.Parameters.Add("@Low", SqlDbType.Float)

            ' Date.MinValue is the "no date" marker in the checks below. aDate is reassigned
            ' before every check, so no date carries over from one column or row to the next.
            Dim aDate As DateTime = Date.MinValue

            For Each aRow As DataRow In tblDrawdown.Rows
                lCmd.Parameters("@AnalysisID").Value = aID
                ' StartDate and EndDate come from GetDBDateOrNull and are compared with
                ' Date.MinValue exactly. Only a value equal to it is written as NULL.
                aDate = GetDBDateOrNull(aRow, "StartDate")
                If aDate = Date.MinValue Then
                    lCmd.Parameters("@StartDate").Value = DBNull.Value
                Else
                    lCmd.Parameters("@StartDate").Value = aDate
                End If
                aDate = GetDBDateOrNull(aRow, "EndDate")
                If aDate = Date.MinValue Then
                    lCmd.Parameters("@EndDate").Value = DBNull.Value
                Else
                    lCmd.Parameters("@EndDate").Value = aDate
                End If
                ' RecoveryDate is read with GetDBDate and tested by year instead, so any date in
                ' year 1 is written as NULL, not only Date.MinValue itself.
                aDate = GetDBDate(aRow, "RecoveryDate")
                If aDate.Year = 1 Then
                    lCmd.Parameters("@RecoveryDate").Value = DBNull.Value
                Else
                    lCmd.Parameters("@RecoveryDate").Value = aDate
                End If
                ' High and Low are always written as values taken from GetDBDouble. These two
                ' parameters are not marked nullable.
                lCmd.Parameters("@High").Value = GetDBDouble(aRow, "High")
                lCmd.Parameters("@Low").Value = GetDBDouble(aRow, "Low")
                DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(lCmd)
            Next

        End Using

    End Sub

    ''' <summary>
    ''' Replaces the Activity rows of analysis aID with the rows of tblActivities, using the same
    ''' delete-then-insert order as SaveDrawdown. The delete still runs when tblActivities is
    ''' Nothing.
    ''' </summary>
    Private Sub SaveActivities(ByVal aID As Integer)

        '
        ' Clean up table for the executionID/detailID
        '
        DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQuerySql("DELETE FROM Activity Where AnalysisId=" & Convert.ToString(aID))

        If tblActivities Is Nothing Then
            Return
        End If

        Dim aCmdText As String = "INSERT INTO Activity " &
                                 "(AnalysisID,InstrumentID, Description, ActivityType, Symbol, SystemGroupName, Price, Quantity, " &
                                 " SubStrategy, Interval, StrategyName, Reason, ActionDate) VALUES " &
                                 "(@AnalysisID, @InstrumentID, @Description, @ActivityType, @Symbol, @SystemGroupName, @Price, @Quantity, " &
                                 "@SubStrategy, @Interval, @StrategyName, @Reason, @ActionDate)"

        ' Each @ placeholder in aCmdText needs a parameter of the same name added below. A new
        ' column needs both a placeholder in the SQL text and a matching Parameters.Add.
        Using lCmd As SqlServerCe.SqlCeCommand = New SqlServerCe.SqlCeCommand(aCmdText)

            '<AnalysisID, InstrumentID, Description, ActivityType, Symbol, SystemGroupName, Price, Quantity, SignalName, SubStrategy, Interval, StrategyName, Reason, ActionDate>
            lCmd.Parameters.Add("@AnalysisID", SqlDbType.Int)
            lCmd.Parameters.Add("@InstrumentID", SqlDbType.Int)
            ' The NVarChar sizes here bound what each text column receives. This method does not
            ' shorten the GetDBString values itself.
            lCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 200)
            lCmd.Parameters.Add("@ActivityType", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@Symbol", SqlDbType.NVarChar, 20)
            lCmd.Parameters.Add("@SystemGroupName", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@Price", SqlDbType.Float)
            lCmd.Parameters.Add("@Quantity", SqlDbType.Float)
            lCmd.Parameters.Add("@SubStrategy", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@Interval", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@StrategyName", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@Reason", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@ActionDate", SqlDbType.DateTime)
            lCmd.Parameters("@ActionDate").IsNullable = True

            Dim aDate As DateTime = Date.MinValue

            ' Each row of tblActivities becomes one INSERT. Every parameter is reassigned on every
            ' pass, so no value is left over from the previous row.
            For Each aRow As DataRow In tblActivities.Rows
                lCmd.Parameters("@AnalysisID").Value = aID
                lCmd.Parameters("@InstrumentID").Value = GetDBInteger(aRow, "InstrumentID")
                lCmd.Parameters("@Description").Value = GetDBString(aRow, "Description")
                lCmd.Parameters("@ActivityType").Value = GetDBString(aRow, "ActivityType")
                lCmd.Parameters("@Symbol").Value = GetDBString(aRow, "Symbol")
                lCmd.Parameters("@SystemGroupName").Value = GetDBString(aRow, "SystemGroupName")
                lCmd.Parameters("@Price").Value = GetDBDouble(aRow, "Price")
                lCmd.Parameters("@Quantity").Value = GetDBInteger(aRow, "Quantity")
                ' The SubStrategy column is filled from the row's SignalName field. The in-memory
                ' table and the Activity table use different names for this value.
                lCmd.Parameters("@SubStrategy").Value = GetDBString(aRow, "SignalName")
                lCmd.Parameters("@Interval").Value = GetDBString(aRow, "Interval")
                ' 
                ' For compatibility with old results databases. Don't delete 
                '
                lCmd.Parameters("@StrategyName").Value = ""
                lCmd.Parameters("@Reason").Value = GetDBString(aRow, "Reason")
                ' ActionDate follows the same rule as StartDate in SaveDrawdown: a value equal to
                ' Date.MinValue is stored as NULL.
                aDate = GetDBDateOrNull(aRow, "ActionDate")
                If aDate = Date.MinValue Then
                    lCmd.Parameters("@ActionDate").Value = DBNull.Value
                Else
                    lCmd.Parameters("@ActionDate").Value = aDate
                End If
                DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(lCmd)
            Next

        End Using

    End Sub


    ''' <summary>
    ''' Replaces the Orders rows of analysis aID with the rows of tblOrders, deleting first as the
    ''' other save methods do. Unlike SaveActivities, SignalName is written to its own column, and
    ''' there is no SubStrategy or StrategyName.
    ''' </summary>
    Private Sub SaveOrders(ByVal aID As Integer)

        '
        ' Clean up table for the executionID/detailID
        '
        DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQuerySql("DELETE FROM Orders Where AnalysisId=" & Convert.ToString(aID))

        If tblOrders Is Nothing Then
            Return
        End If

        Dim aCmdText As String = "INSERT INTO Orders " &
                                 "(AnalysisID,InstrumentID, Description, ActivityType, Symbol, SystemGroupName, Price, Quantity, " &
                                 "Interval, SignalName, ActionDate) VALUES " &
                                 "(@AnalysisID, @InstrumentID, @Description, @ActivityType, @Symbol, @SystemGroupName, @Price, @Quantity, " &
                                 "@Interval, @SignalName, @ActionDate)"

        Using lCmd As SqlServerCe.SqlCeCommand = New SqlServerCe.SqlCeCommand(aCmdText)

            '<AnalysisID, InstrumentID, Description, ActivityType, Symbol, SystemGroupName, Price, Quantity, SignalName, Interval, ActionDate>
            lCmd.Parameters.Add("@AnalysisID", SqlDbType.Int)
            lCmd.Parameters.Add("@InstrumentID", SqlDbType.Int)
            lCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 200)
            lCmd.Parameters.Add("@ActivityType", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@Symbol", SqlDbType.NVarChar, 20)
            lCmd.Parameters.Add("@SystemGroupName", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@Price", SqlDbType.Float)
            lCmd.Parameters.Add("@Quantity", SqlDbType.Float)
            lCmd.Parameters.Add("@Interval", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@SignalName", SqlDbType.NVarChar, 50)
            lCmd.Parameters.Add("@ActionDate", SqlDbType.DateTime)
            lCmd.Parameters("@ActionDate").IsNullable = True

            For Each aRow As DataRow In tblOrders.Rows
                lCmd.Parameters("@AnalysisID").Value = aID
                lCmd.Parameters("@InstrumentID").Value = GetDBInteger(aRow, "InstrumentID")
                lCmd.Parameters("@Description").Value = GetDBString(aRow, "Description")
                lCmd.Parameters("@ActivityType").Value = GetDBString(aRow, "ActivityType")
                lCmd.Parameters("@Symbol").Value = GetDBString(aRow, "Symbol")
                lCmd.Parameters("@SystemGroupName").Value = GetDBString(aRow, "SystemGroupName")
                lCmd.Parameters("@Price").Value = GetDBDouble(aRow, "Price")
                lCmd.Parameters("@Quantity").Value = GetDBInteger(aRow, "Quantity")
                lCmd.Parameters("@Interval").Value = GetDBString(aRow, "Interval")
                lCmd.Parameters("@SignalName").Value = GetDBString(aRow, "SignalName")
                ' aDate is declared inside the loop here, but the rule is the same: Date.MinValue
                ' becomes NULL, and any other date is stored as is.
                Dim aDate As DateTime = GetDBDateOrNull(aRow, "ActionDate")
                If aDate = Date.MinValue Then
                    lCmd.Parameters("@ActionDate").Value = DBNull.Value
                Else
                    lCmd.Parameters("@ActionDate").Value = aDate
                End If
                DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(lCmd)
            Next

        End Using

    End Sub

    ' Function returns trades writer object
    Public Function CreateTradesWriter(Optional ByVal isWalkForwardOptRun As Boolean = False) As dspTradesWriter
        ' Builds a dspTradesWriter for the current DetailId and ExecutionId, passing
        ' isWalkForwardOptRun through unchanged.
        Return New dspTradesWriter(DetailId, ExecutionId, isWalkForwardOptRun)
    End Function

    ''' <summary>
    ''' Overload that hands the writer an explicit path name in place of the walk-forward flag.
    ''' </summary>
    Public Function CreateTradesWriter(thePathname As String) As dspTradesWriter
        Return New dspTradesWriter(DetailId, ExecutionId, thePathname)
    End Function

    ' Function returns trades reader object
    Public Function CreateTradesReader() As dspTradesReader
        ' Reader counterpart for the same DetailId and ExecutionId, always created with the flag
        ' argument False.
        Return New dspTradesReader(DetailId, ExecutionId, False)
    End Function

    ''' <summary>
    ''' Writes mTradeResults to &lt;ExecutionId&gt;_TR_&lt;DetailId&gt;.trf; for example,
    ''' ExecutionId 12 and DetailId 7 give 12_TR_7.trf. The old file is deleted first, so when
    ''' mTradeResults is Nothing no file remains. An empty list leaves an empty file.
    ''' </summary>
    Public Sub saveTradesResultsStream()
        Dim aSourceTradesFn As String = Path.Combine(ResultsExternalFilesPath(ExecutionId),
                                                     Convert.ToString(ExecutionId) & "_TR_" & Convert.ToString(DetailId) & ".trf")
        PexErrorLog.Write("dspAnalysis.saveTradesResultsStream to " & aSourceTradesFn)

        If File.Exists(aSourceTradesFn) Then File.Delete(aSourceTradesFn)
        If Me.mTradeResults Is Nothing Then Exit Sub
        ' Each record starts with DetailId as an Int32, which loadTradeResultsStream reads first
        ' and checks against -1. The fields after it must keep the same order and types as the
        ' reads there, or every later record is misread.
        Using aWriter As BinaryWriter = New BinaryWriter(New FileStream(aSourceTradesFn, FileMode.Create))
            For lIdx As Integer = 0 To ((Me.mTradeResults.Count) - 1)
                aWriter.Write(Me.DetailId)
                aWriter.Write(Me.mTradeResults(lIdx).InstrumentID)
                aWriter.Write(Me.mTradeResults(lIdx).Symbol)
                aWriter.Write(Me.mTradeResults(lIdx).AverageTrade)
                aWriter.Write(Me.mTradeResults(lIdx).AverageTradeBars)
                ' TimeSpan values are written as their Int64 tick counts and are restored with
                ' TimeSpan.FromTicks.
                aWriter.Write(Me.mTradeResults(lIdx).AverageTradeTime.Ticks)
                aWriter.Write(Me.mTradeResults(lIdx).AverageWinTradeTime.Ticks)
                aWriter.Write(Me.mTradeResults(lIdx).AverageLoseTradeTime.Ticks)
                aWriter.Write(Me.mTradeResults(lIdx).AverageTradePercent)
                aWriter.Write(Me.mTradeResults(lIdx).MaxConsecutiveLosers)
                aWriter.Write(Me.mTradeResults(lIdx).MaxConsecutiveWinners)
                aWriter.Write(Me.mTradeResults(lIdx).NumLosingTrades)
                aWriter.Write(Me.mTradeResults(lIdx).NumWinningTrades)
                aWriter.Write(Me.mTradeResults(lIdx).MaxLoss)
                aWriter.Write(Me.mTradeResults(lIdx).MaxWin)
                aWriter.Write(Me.mTradeResults(lIdx).MaxWinPct)
                aWriter.Write(Me.mTradeResults(lIdx).MaxLossPct)
                aWriter.Write(Me.mTradeResults(lIdx).NetProfit)
                aWriter.Write(Me.mTradeResults(lIdx).PercentProfitable)
                aWriter.Write(Me.mTradeResults(lIdx).ProfitFactor)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevTrade)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevTradePct)
                aWriter.Write(Me.mTradeResults(lIdx).SumTradePercent)
                aWriter.Write(Me.mTradeResults(lIdx).GrossLoss)
                aWriter.Write(Me.mTradeResults(lIdx).GrossProfit)
                aWriter.Write(Me.mTradeResults(lIdx).NumTrades)
                aWriter.Write(Me.mTradeResults(lIdx).WinLossRatio)
                aWriter.Write(Me.mTradeResults(lIdx).CommissionPaid)
                aWriter.Write(Me.mTradeResults(lIdx).CommissionPaidOnFutures)
                aWriter.Write(Me.mTradeResults(lIdx).CommissionPaidOnEquities)
                aWriter.Write(Me.mTradeResults(lIdx).CommissionPaidOnCurrencies)
                aWriter.Write(Me.mTradeResults(lIdx).OpenPositionGrossProfit)
                aWriter.Write(Me.mTradeResults(lIdx).OpenPositionGrossLoss)
                aWriter.Write(Me.mTradeResults(lIdx).OpenPositionProfit)
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeRunup)
                ' DateTime values use ToBinary, so DateTime.FromBinary in the loader restores both
                ' the ticks and the Kind.
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeRunupDate.ToBinary())
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeRunupPct)
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeRunupPctDate.ToBinary())
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeDrawdown)
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeDrawdownDate.ToBinary())
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeDrawdownPct)
                aWriter.Write(Me.mTradeResults(lIdx).MaxTradeDrawdownPctDate.ToBinary())
                aWriter.Write(Me.mTradeResults(lIdx).AverageTradeRunup)
                aWriter.Write(Me.mTradeResults(lIdx).AverageTradeRunupPct)
                aWriter.Write(Me.mTradeResults(lIdx).AverageTradeDrawdown)
                aWriter.Write(Me.mTradeResults(lIdx).AverageTradeDrawdownPct)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevTradeRunup)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevTradeRunupPct)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevTradeDrawdown)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevTradeDrawdownPct)
                aWriter.Write(Me.mTradeResults(lIdx).AverageTotalEfficiency)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevTotalEfficiency)
                aWriter.Write(Me.mTradeResults(lIdx).AverageEntryEfficiency)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevEntryEfficiency)
                aWriter.Write(Me.mTradeResults(lIdx).AverageExitEfficiency)
                aWriter.Write(Me.mTradeResults(lIdx).StdDevExitEfficiency)

            Next
            ' Pushes the buffered bytes to the file before the Using block disposes the writer and
            ' the FileStream under it.
            aWriter.Flush()

        End Using

    End Sub

    ''' <summary>
    ''' Rebuilds mTradeResults from &lt;ExecutionId&gt;_TR_&lt;analysisID&gt;.trf. mTradeResults
    ''' becomes Nothing when the file is absent and an empty list when the file is empty. The name
    ''' uses the analysisID argument, while saveTradesResultsStream uses DetailId, so the caller
    ''' must pass the id the file was saved under.
    ''' </summary>
    Private Sub loadTradeResultsStream(ByVal analysisID As Integer)
        Dim aSourceTradesFn As String = Path.Combine(ResultsExternalFilesPath(ExecutionId),
                                                     ExecutionId.ToString & "_TR_" & analysisID.ToString & ".trf")
        Me.mTradeResults = Nothing
        If File.Exists(aSourceTradesFn) Then
            ' The capacity of 255 is only a starting size; the list grows past it as records are
            ' added.
            Me.mTradeResults = New List(Of TradeResultRecord)(255)
            Dim lStream As New FileStream(aSourceTradesFn, FileMode.Open)
            Using aReader As BinaryReader = New BinaryReader(lStream)
                Dim iVersion As Integer
                ' The loop ends when the position reaches the stream length, on a leading -1, or
                ' on any read failure.
                While lStream.Position < lStream.Length
                    Try
                        ' This Int32 is the value saveTradesResultsStream wrote as DetailId. It is
                        ' compared only with -1 and otherwise discarded.
                        iVersion = aReader.ReadInt32
                        If iVersion = -1 Then Exit While
                    Catch ex As Exception
                        ' A record cut short here or in the fields below ends the read. The
                        ' records already added stay in mTradeResults.
                        Exit While  'terminated because incomplete record (usually, got killed)
                    End Try

                    Try
                        ' The record is filled completely before Add, so a read that fails midway
                        ' drops that record instead of adding a half-filled one.
                        Dim tmpTradeResult As New TradeResultRecord
                        tmpTradeResult.InstrumentID = aReader.ReadInt32
                        ' Symbol is read in BinaryReader's length-prefixed string format, which
                        ' matches BinaryWriter.Write(String) on the save side.
                        tmpTradeResult.Symbol = aReader.ReadString
                        tmpTradeResult.AverageTrade = aReader.ReadDouble
                        tmpTradeResult.AverageTradeBars = aReader.ReadDouble
                        tmpTradeResult.AverageTradeTime = TimeSpan.FromTicks(aReader.ReadInt64)
                        tmpTradeResult.AverageWinTradeTime = TimeSpan.FromTicks(aReader.ReadInt64)
                        tmpTradeResult.AverageLoseTradeTime = TimeSpan.FromTicks(aReader.ReadInt64)
                        tmpTradeResult.AverageTradePercent = aReader.ReadDouble
                        tmpTradeResult.MaxConsecutiveLosers = aReader.ReadInt32
                        tmpTradeResult.MaxConsecutiveWinners = aReader.ReadInt32
                        tmpTradeResult.NumLosingTrades = aReader.ReadInt32
                        tmpTradeResult.NumWinningTrades = aReader.ReadInt32
                        tmpTradeResult.MaxLoss = aReader.ReadDouble
                        tmpTradeResult.MaxWin = aReader.ReadDouble
                        tmpTradeResult.MaxWinPct = aReader.ReadDouble
                        tmpTradeResult.MaxLossPct = aReader.ReadDouble
                        tmpTradeResult.NetProfit = aReader.ReadDouble
                        tmpTradeResult.PercentProfitable = aReader.ReadDouble
                        tmpTradeResult.ProfitFactor = aReader.ReadDouble
                        tmpTradeResult.StdDevTrade = aReader.ReadDouble
                        tmpTradeResult.StdDevTradePct = aReader.ReadDouble
                        tmpTradeResult.SumTradePercent = aReader.ReadDouble
                        tmpTradeResult.GrossLoss = aReader.ReadDouble
                        tmpTradeResult.GrossProfit = aReader.ReadDouble
                        tmpTradeResult.NumTrades = aReader.ReadInt32
                        tmpTradeResult.WinLossRatio = aReader.ReadDouble
                        tmpTradeResult.CommissionPaid = aReader.ReadDouble
                        tmpTradeResult.CommissionPaidOnFutures = aReader.ReadDouble
                        tmpTradeResult.CommissionPaidOnEquities = aReader.ReadDouble
                        tmpTradeResult.CommissionPaidOnCurrencies = aReader.ReadDouble
                        tmpTradeResult.OpenPositionGrossProfit = aReader.ReadDouble
                        tmpTradeResult.OpenPositionGrossLoss = aReader.ReadDouble
                        tmpTradeResult.OpenPositionProfit = aReader.ReadDouble
                        tmpTradeResult.MaxTradeRunup = aReader.ReadDouble
                        tmpTradeResult.MaxTradeRunupDate = DateTime.FromBinary(aReader.ReadInt64)
                        tmpTradeResult.MaxTradeRunupPct = aReader.ReadDouble
                        tmpTradeResult.MaxTradeRunupPctDate = DateTime.FromBinary(aReader.ReadInt64)
                        tmpTradeResult.MaxTradeDrawdown = aReader.ReadDouble
                        tmpTradeResult.MaxTradeDrawdownDate = DateTime.FromBinary(aReader.ReadInt64)
                        tmpTradeResult.MaxTradeDrawdownPct = aReader.ReadDouble
                        tmpTradeResult.MaxTradeDrawdownPctDate = DateTime.FromBinary(aReader.ReadInt64)
                        tmpTradeResult.AverageTradeRunup = aReader.ReadDouble
                        tmpTradeResult.AverageTradeRunupPct = aReader.ReadDouble
                        tmpTradeResult.AverageTradeDrawdown = aReader.ReadDouble
                        tmpTradeResult.AverageTradeDrawdownPct = aReader.ReadDouble
                        tmpTradeResult.StdDevTradeRunup = aReader.ReadDouble
                        tmpTradeResult.StdDevTradeRunupPct = aReader.ReadDouble
                        tmpTradeResult.StdDevTradeDrawdown = aReader.ReadDouble
                        tmpTradeResult.StdDevTradeDrawdownPct = aReader.ReadDouble
                        tmpTradeResult.AverageTotalEfficiency = aReader.ReadDouble
                        tmpTradeResult.StdDevTotalEfficiency = aReader.ReadDouble
                        tmpTradeResult.AverageEntryEfficiency = aReader.ReadDouble
                        tmpTradeResult.StdDevEntryEfficiency = aReader.ReadDouble
                        tmpTradeResult.AverageExitEfficiency = aReader.ReadDouble
                        tmpTradeResult.StdDevExitEfficiency = aReader.ReadDouble

                        Me.mTradeResults.Add(tmpTradeResult)
                    Catch ex As Exception
                        Exit While  'terminated because incomplete record (usually, got killed)
                    End Try
                End While
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Reads &lt;ExecutionId&gt;_E_&lt;analysisID&gt;.tlf into a new table from defineEquityTable.
    ''' It returns Nothing when the file does not exist and a table with no rows when the file is
    ''' empty.
    ''' </summary>
    Private Function loadEquityCurveStream(ByVal analysisID As Integer, ByVal dataformatid As Integer, ByVal formatCurrency As Boolean) As DataTable
        Dim aOutputEqFn As String = Path.Combine(ResultsExternalFilesPath(ExecutionId),
                                                 ExecutionId.ToString & "_E_" & analysisID.ToString & ".tlf")
        Dim aRowNumber As Integer = 0
        Dim aEqCrvAmt As Double = 0.0

        If Not File.Exists(aOutputEqFn) Then Return Nothing

        Dim lEqCrvTable As DataTable = defineEquityTable(dataformatid, formatCurrency)

        ' The FileStream is closed when the Using block disposes the BinaryReader wrapped around
        ' it.
        Dim lStream As New FileStream(aOutputEqFn, FileMode.Open)
        Using aReader As BinaryReader = New BinaryReader(lStream)
            While lStream.Position < lStream.Length
                Dim iVersion As Integer = 0
                Dim eqCrvRow As DataRow = lEqCrvTable.NewRow()

                ' Only the leading Int32 read is guarded here. A -1 or a failure there jumps to
                ' NoGood and keeps the rows already added. A failure in the later reads of the
                ' same record is not caught in this method and reaches the caller.
                Try
                    iVersion = aReader.ReadInt32
                    If iVersion = -1 Then
                        GoTo NoGood
                    End If

                Catch ex As Exception
                    GoTo NoGood
                End Try
                ' The leading Int32 is stored as the row's AnalysisID, so rows carry the id found
                ' in the file rather than the analysisID argument.
                eqCrvRow.Item("AnalysisID") = iVersion
                eqCrvRow.Item("EquityDate") = DateTime.FromBinary(aReader.ReadInt64)

                ' Both branches read the same Double fields in the same order. formatCurrency only
                ' decides whether each value passes through aEqCrvAmt first, so the byte layout is
                ' the same either way.
                If formatCurrency Then
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("AmtChg") = aEqCrvAmt
                Else
                    eqCrvRow.Item("AmtChg") = aReader.ReadDouble
                End If

                eqCrvRow.Item("PctChg") = aReader.ReadDouble
                eqCrvRow.Item("PctFromPrev") = aReader.ReadDouble

                If formatCurrency Then
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("Equity") = aEqCrvAmt
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("Cash") = aEqCrvAmt
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenNet") = aEqCrvAmt
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenLong") = aEqCrvAmt
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenShort") = aEqCrvAmt
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenGross") = aEqCrvAmt
                    aEqCrvAmt = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenProfit") = aEqCrvAmt
                Else
                    eqCrvRow.Item("Equity") = aReader.ReadDouble
                    eqCrvRow.Item("Cash") = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenNet") = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenLong") = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenShort") = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenGross") = aReader.ReadDouble
                    eqCrvRow.Item("EqOpenProfit") = aReader.ReadDouble
                End If

                ' RowID numbers rows from 0 in file order. aRowNumber is not advanced for the
                ' record that ends the read.
                eqCrvRow.Item("RowID") = aRowNumber
                lEqCrvTable.Rows.Add(eqCrvRow)

                aRowNumber += 1
            End While
        End Using

' Reached both by the GoTo jumps and by the normal end of the loop. Leaving the Using block by
' GoTo still disposes the reader.
NoGood:

        Return lEqCrvTable

    End Function

    ''' <summary>
    ''' Reads a trace log file into a new table from defineTraceLogTable. Only the four ResDataType
    ''' values in the Select Case map to a log type. Any other value returns Nothing, and so does a
    ''' missing file.
    ''' </summary>
    Private Function loadTraceLogMemoryStream(ByVal analysisID As Integer, ByVal dataformatID As Integer, ByVal TLType As ResDataType) As DataTable
        '2010Jul15: Fixed problem when handling huge results (e.g. reading/saving Trace and Audit Log from badly formed bindary file)
        '> More robust reading from files
        '> Exit while loop when the record is only partially read (e.g. program was killed when writing)
        '> Catch and log if there is any unhandled error (NOTE: can't disable unhandled error catching on RET exe file)
        Dim aenumTLType As enumTraceLogType = enumTraceLogType.TraceLogNone

        Select Case TLType
            Case ResDataType.TRACE_LOG_MM
                aenumTLType = enumTraceLogType.TraceLogMoneyManagement
            Case ResDataType.TRACE_LOG_CONST
                aenumTLType = enumTraceLogType.TraceLogCustom
            Case ResDataType.TRACELOG_RANK
                aenumTLType = enumTraceLogType.TraceLogRanking
            Case ResDataType.TRACE_LOG_PS
                aenumTLType = enumTraceLogType.TraceLogPosSizing
            Case Else
                Return Nothing
        End Select


        ' The name is <ExecutionId>_<log type number>_<analysisID>.tlf, the same name
        ' saveTraceLogMemoryStream renames its temporary file to.
        Dim outputFn As String = Path.Combine(ResultsExternalFilesPath(ExecutionId),
                                              ExecutionId.ToString & "_" & CInt(aenumTLType).ToString &
                                              "_" & analysisID.ToString & ".tlf")
        Dim lstream As FileStream
        Dim lReader As BinaryReader
        If File.Exists(outputFn) = False Then
            Return Nothing
        End If

        lstream = New FileStream(outputFn, FileMode.Open, FileAccess.Read)

        lReader = New BinaryReader(lstream)


        Dim loadTable As DataTable = defineTraceLogTable(dataformatID)
        ' Position is set to 0 before reading; a stream that has just been opened already starts
        ' there.
        lstream.Position = 0
        ' The Finally closes the reader, and the stream with it, on every way out, including an
        ' exception from the unguarded reads after the leading integer.
        Try
            While lstream.Position < lstream.Length
                Dim loadRow As DataRow
                loadRow = loadTable.NewRow
                Try
                    ' This Int32 is the execution id that saveTempLog writes first. It is only
                    ' checked for -1 here.
                    Dim iVersion As Integer = lReader.ReadInt32
                    If iVersion = -1 Then Exit While

                Catch ex As Exception
                    Exit While  'terminated because incomplete record (usually, got killed)
                End Try

                ' AnalysisID and LogTypeID come from the arguments, not the file. The other four
                ' columns follow saveTempLog's write order: context id, context 2 id, bar date,
                ' then text.
                loadRow.Item("AnalysisID") = analysisID
                loadRow.Item("LogContextID") = lReader.ReadInt32
                loadRow.Item("LogContext2ID") = lReader.ReadInt32
                loadRow.Item("BarDate") = DateTime.FromBinary(lReader.ReadInt64)
                loadRow.Item("LogTypeID") = CInt(aenumTLType)
                loadRow.Item("LogText") = lReader.ReadString

                loadTable.Rows.Add(loadRow)
            End While
        Finally
            lReader.Close()
        End Try


        Return loadTable

    End Function

    ' When managing high number of records (L4 trace log or L3 audit trail for example ) in memory is not feasible because of
    ' OutOfMemory exceptions even in x64 O/S. So we save the content of a trace log file to disk as soon a it is ready (i.e. a
    ' trace log is send to Simulator host to replay after reporting) to file.
    Public Shared Sub saveTempLog(ByVal log As ArrayList, ByVal fn As String, ByVal execID As Integer)
        ' An empty log returns before the file is opened, so no empty file is created.
        If log.Count = 0 Then Exit Sub
        ' FileMode.Append creates the file when it is absent and otherwise writes at its end, so
        ' repeated calls with the same fn build one file out of many batches.
        Dim fstream As New FileStream(fn, FileMode.Append, FileAccess.Write)
        Dim lWriter As BinaryWriter = New BinaryWriter(fstream)

        For i As Integer = 0 To log.Count - 1                               ' For each clsLogText record in the log
            Try
                ' CType throws when an element is not a TraceLogRecord, and that failure goes to
                ' the same Catch as a failed write.
                Dim logRecord As TraceLogRecord = CType(log.Item(i), TraceLogRecord)
                lWriter.Write(execID)                                       ' 1) Execution ID of the Simulation
                lWriter.Write(logRecord.ContextID)                          ' 2) Log Context ID
                lWriter.Write(logRecord.Context2ID)                         ' 3) Log Context 2 ID
                lWriter.Write(logRecord.BarDate.ToBinary)                   ' 4) Bar date
                lWriter.Write(logRecord.LogString)                          ' 5) Log Text message
                ' Flushing after every record means a failure leaves all earlier records of this
                ' batch complete on disk.
                lWriter.Flush()
            Catch ex As Exception
                ' The writer is closed before the rethrow so the file is not left open. Throw
                ' passes the original exception to the caller unchanged.
                PexErrorLog.Write("Error Saving Temp Trace Log - " & fn & ". Record " & (i + 1).ToString &
                                  " of " & log.Count.ToString)
                lWriter.Close()
                Throw
            End Try
        Next
        lWriter.Close()
    End Sub

    ''' <summary>
    ''' Moves this execution's temporary trace log of the given type into the results folder as the
    ''' file for analysisID. The Select Case maps the log type to its ResDataType, and any other
    ''' type returns before anything is touched.
    ''' </summary>
    Private Sub saveTraceLogMemoryStream(ByVal analysisID As Integer, ByVal versionID As Integer,
                                         ByVal TLType As enumTraceLogType)
        Dim aResTlStream As ResDataType = ResDataType.TRACE_LOG_MM

        Select Case TLType
            Case enumTraceLogType.TraceLogMoneyManagement
                aResTlStream = ResDataType.TRACE_LOG_MM
            Case enumTraceLogType.TraceLogCustom
                aResTlStream = ResDataType.TRACE_LOG_CONST
            Case enumTraceLogType.TraceLogRanking
                aResTlStream = ResDataType.TRACELOG_RANK
            Case enumTraceLogType.TraceLogPosSizing
                aResTlStream = ResDataType.TRACE_LOG_PS
            Case Else
                Exit Sub
        End Select

        ' When saving/replacing old execution, OK to delete and recreate memory stream in local database
        ' as the External results files that are being used will not be deleted
        clearResData(analysisID, aResTlStream)

        ' The temporary file is <ExecutionId>_<log type number>_0.tmp in TempDir. When it is
        ' absent the method returns here, after clearResData has already run, and leaves any
        ' results file for analysisID in place.
        Dim tempTraceLogFn As String = Path.Combine(dspDirectoryMapper.Instance().TempDir,
                                                    ExecutionId.ToString & "_" & CInt(TLType).ToString & "_0.tmp")
        If File.Exists(tempTraceLogFn) = False Then Exit Sub

        Dim outputFn As String = Path.Combine(ResultsExternalFilesPath(ExecutionId),
                                              ExecutionId.ToString & "_" & CInt(TLType).ToString & "_" &
                                              analysisID.ToString & ".tlf")
        ' If the delete fails and the old file is still there, the Rename below raises an error to
        ' the caller, because Rename does not overwrite an existing file.
        If File.Exists(outputFn) Then
            Try
                Kill(outputFn)
            Catch ex As Exception
                'Ignore any deletion errors
                PexErrorLog.Write("dspAnalysis.saveTraceLogMemoryStream: Failed to delete " & outputFn & ": " &
                                  ex.Message)
            End Try
        End If
        ' Rename moves the file rather than copying it. The temporary file is gone afterwards, so
        ' a second call for the same type returns early at the existence check.
        Rename(tempTraceLogFn, outputFn)
    End Sub

#End Region

End Class
