' Prepares an execution run by gathering price data and copying the portfolio's current setup into
' the results database. PrepareExchangeRates fetches bid and ask price series for each
' exchange-rate record that has no data yet. Add writes an Execution row to the main database and
' stores the new identity in DetailId. PrepareExecution copies that DetailId into ResultsID, opens
' ResultsConnection if it is closed, and runs SaveExecutionInfo. SaveExecutionInfo writes the
' portfolio, group allocation, constraint, stop, system group, exchange rate, roll rate and
' instrument rows in a fixed order. It multiplies the iteration counts returned by the constraint
' and stop steps and passes the product to the system group step.
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Metastock.Data
Imports pmReports
Imports pmEngineWrapper
Imports pmError
Imports pmMessageBoxes
Imports pmResources
Imports TSMixedModeUtils


Partial Public Class dspExecution
    Inherits dspBase
    Implements pmInterface.IEntityName

    ''' <summary>
    ''' dStart and dEnd are ByRef and are handed to CalculateExchangeRateDates on every pass. Later
    ''' records therefore use whatever range that call leaves, and the caller sees the final values.
    ''' </summary>
    Public Sub PrepareExchangeRates(ByRef cExchangeRates() As pmStruct.pmData.CurrencyExchangeRecord, _
                                    ByRef dStart As DateTime, _
                                    ByRef dEnd As DateTime)
        ' A Nothing array makes the whole method a no-op, and priceretrieveDSP is left untouched.
        If Not cExchangeRates Is Nothing Then
            Dim dspCurrence As New dspCurrency
            ' Replaces the class-level priceretrieveDSP with a fresh instance whenever records are
            ' supplied, even if every record is skipped below.
            priceretrieveDSP = New dspPrice(True, 400, 250)
            Dim dspP As New dspPriceManager("")
            Dim sRes As String = ""
            ' Count on an array comes from the LINQ extension and equals its Length. An empty
            ' array runs no iterations.
            For i As Integer = 0 To cExchangeRates.Count - 1

                'check if data for the rate is already available
                If dspCurrence.ExchangeDataExistsForDateRange(cExchangeRates(i).ExchangeRateID, cExchangeRates(i).IsDailyRate, dStart, dEnd) Then
                    ' Skipping here also skips CalculateExchangeRateDates for this record, so
                    ' dates are computed only for rates that were just retrieved.
                    Continue For
                End If

                ' Daily rates ask for Daily compression with 0 as the fourth argument, and others
                ' ask for Minute compression with 1. Every request starts five calendar days
                ' before dStart, so a dStart of the 10th requests data from the 5th.
                If cExchangeRates(i).IsDailyRate Then
                    sRes = dspP.RetrieveTSPrices(cExchangeRates(i).Symbol1, _
                                                 pmStruct.pmData.enumCompressionTypes.Daily, _
                                                 pmStruct.pmData.enumVolumeType.Consolidated, _
                                                 0, dStart.AddDays(-5), dEnd, _
                                                 cExchangeRates(i).PriceID1)
                Else
                    sRes = dspP.RetrieveTSPrices(cExchangeRates(i).Symbol1, _
                                                 pmStruct.pmData.enumCompressionTypes.Minute, _
                                                 pmStruct.pmData.enumVolumeType.Consolidated, _
                                                 1, dStart.AddDays(-5), dEnd, _
                                                 cExchangeRates(i).PriceID1)
                End If
                ' RetrieveTSPrices reports failure as a non-empty message. The first failure
                ' aborts the loop, and later records in the array get no prices or date
                ' calculation.
                If sRes <> "" Then
                    Throw New Exception("Error retrieving exchange rates: " & sRes)
                End If

                ' Fetches the ask series for the first pair with the same compression and range
                ' rules as the bid series above.
                If cExchangeRates(i).IsDailyRate Then
                    sRes = dspP.RetrieveTSPrices(cExchangeRates(i).SymbolAsk1, _
                                                 pmStruct.pmData.enumCompressionTypes.Daily, _
                                                 pmStruct.pmData.enumVolumeType.Consolidated, _
                                                 0, dStart.AddDays(-5), dEnd, _
                                                 cExchangeRates(i).PriceAskID1)
                Else
                    sRes = dspP.RetrieveTSPrices(cExchangeRates(i).SymbolAsk1, _
                                                 pmStruct.pmData.enumCompressionTypes.Minute, _
                                                 pmStruct.pmData.enumVolumeType.Consolidated, _
                                                 1, dStart.AddDays(-5), dEnd, _
                                                 cExchangeRates(i).PriceAskID1)
                End If

                If sRes <> "" Then
                    Throw New Exception("Error retrieving exchange rates: " & sRes)
                End If

                ' A record with an empty Symbol2 fetches only the first pair's bid and ask series.
                ' Otherwise the second pair's bid and ask are fetched the same way, under the same
                ' abort-on-error rule.
                If cExchangeRates(i).Symbol2 <> "" Then
                    If cExchangeRates(i).IsDailyRate Then
                        sRes = dspP.RetrieveTSPrices(cExchangeRates(i).Symbol2, _
                                                     pmStruct.pmData.enumCompressionTypes.Daily, _
                                                     pmStruct.pmData.enumVolumeType.Consolidated, _
                                                     0, dStart.AddDays(-5), dEnd, _
                                                     cExchangeRates(i).PriceID2)
                    Else
                        sRes = dspP.RetrieveTSPrices(cExchangeRates(i).Symbol2, _
                                                 pmStruct.pmData.enumCompressionTypes.Minute, _
                                                 pmStruct.pmData.enumVolumeType.Consolidated, _
                                                 1, dStart.AddDays(-5), dEnd, _
                                                 cExchangeRates(i).PriceID2)
                    End If
                    If sRes <> "" Then
                        Throw New Exception("Error retrieving exchange rates: " & sRes)
                    End If

                    If cExchangeRates(i).IsDailyRate Then
                        sRes = dspP.RetrieveTSPrices(cExchangeRates(i).SymbolAsk2, _
                                                     pmStruct.pmData.enumCompressionTypes.Daily, _
                                                     pmStruct.pmData.enumVolumeType.Consolidated, _
                                                     0, dStart.AddDays(-5), dEnd, _
                                                     cExchangeRates(i).PriceAskID2)
                    Else
                        sRes = dspP.RetrieveTSPrices(cExchangeRates(i).SymbolAsk2, _
                                                 pmStruct.pmData.enumCompressionTypes.Minute, _
                                                 pmStruct.pmData.enumVolumeType.Consolidated, _
                                                 1, dStart.AddDays(-5), dEnd, _
                                                 cExchangeRates(i).PriceAskID2)
                    End If
                    If sRes <> "" Then
                        Throw New Exception("Error retrieving exchange rates: " & sRes)
                    End If

                End If

                ' Runs only after all two or four retrievals for this record returned an empty
                ' message.
                dspCurrence.CalculateExchangeRateDates(cExchangeRates(i), dStart, dEnd)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The override arrays, instrument collection, exchange rates and roll rates pass straight
    ''' through to SaveExecutionInfo. The function returns the results ID, which is the value
    ''' DetailId held on entry.
    ''' </summary>
    Public Function PrepareExecution(ByVal overrideParameters() As pmStruct.pmData.PortfolioParameterRecord, _
                                     ByVal overrideMMParams() As pmStruct.pmData.PortfolioParameterRecord, _
                                     ByVal overrideRankingParams() As pmStruct.pmData.PortfolioParameterRecord, _
                                     ByVal overridePortParams() As pmStruct.pmData.PortfolioParameterRecord, _
                                     ByVal overrideInstruments As dspPortfolio.PortfolioInstrumentCollection, _
                                     ByVal theExchangeRates As IEnumerable(Of pmStruct.pmData.CurrencyExchangeRecord), _
                                     ByVal theRollRates As IEnumerable(Of pmStruct.pmData.RollRateRequest)) As Integer


        ' This local price object is passed ByRef into SaveExecutionInfo, which forwards it to
        ' AddExecSystemGroups.
        Dim priceDSP = New dspPrice(True, 400, 250)

        ' ResultsID is fixed before anything is saved. A DetailId of -2, which Add sets when no
        ' identity comes back, still runs the save and only then fails the check below.
        ResultsID = DetailId

        ' Records whether the connection was already open, so the Finally closes it only if this
        ' method opened it.
        Dim bOpen As Boolean = (ResultsConnection.State = ConnectionState.Open)
        Try

            If Not bOpen Then ResultsConnection.Open()

            'save portfolio date and objective characteristics
            SaveExecutionInfo(priceDSP, overrideParameters, overrideMMParams, overrideRankingParams, overridePortParams, overrideInstruments, theExchangeRates, theRollRates)

        Catch
            ' A bare Throw keeps the original stack trace, and the Finally still closes a
            ' connection this method opened.
            Throw
        Finally
            If Not bOpen Then CloseResultsConnection()
        End Try

        ' Any negative ID is rejected after the save attempt, so rows may already have been
        ' written under that ID.
        If ResultsID < 0 Then
            Throw New Exception("Failed to initialize results database")
        End If

        Return ResultsID

    End Function

    Private ReadOnly Property PortfolioXML() As String
        Get
            ' Reads the stored portfolio XML from the info values kept by the base class.
            Return GetInfoValue("PortfolioXML")
        End Get
    End Property

    Private Sub ShowCompletedExecution(ByVal execID As Integer, ByVal id As Integer)

    End Sub


    Public ReadOnly Property AllowDuplicateNames() As Boolean Implements pmInterface.IEntityName.AllowDuplicateNames
        Get
            ' Always True, so callers checking IEntityName never block an execution for a repeated
            ' name.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Inserts one Execution row through Connection, not ResultsConnection. It then reads the new
    ''' identity into DetailId and, for a custom objective, updates that row. It returns DetailId,
    ''' or -2 when the identity query returns DBNull.
    ''' </summary>
    Public Function Add(ByVal e As pmStruct.pmData.ExecutionRecord) As Integer

        Dim sSQL As String = String.Empty
        Dim cCmd As SqlCeCommand = Nothing

        ' Open is called before the Try, so an error here is not wrapped below and CloseConnection
        ' is not reached.
        Connection.Open()
        Try
            ' Modified is set from the database clock through GetDate(). The custom objective
            ' columns are left out here and filled by the follow-up update.
            sSQL = "INSERT INTO Execution (Modified,[Name],PortfolioID,InitialCapital,Type,StartDate,EndDate,"
            sSQL &= "RiskFreeRate,UseAllAvailableDates,Locked,Objective,BacktestPeriod,TradePeriod,Description,DateRangeType,"
            sSQL &= "PortfolioXML,IntradayTrading,CurrencyName,CurrencySymbol,CurrencyFormat,CommissionDesc,SlippageDesc,NumberOfPeriods,ResultsSaved) "
            sSQL &= "VALUES (GetDate(),@Name,@PortfolioID,@InitialCapital,@Type,@StartDate,@EndDate,@RiskFreeRate,"
            sSQL &= "@UseAllAvailableDates,@Locked,@Objective,@BacktestPeriod,@TradePeriod,@Description,@DateRangeType,@PortfolioXML,@IntradayTrading,"
            sSQL &= "@CurrencyName,@CurrencySymbol,@CurrencyFormat,@CommissionDesc,@SlippageDesc,@NumberOfPeriods,@ResultsSaved);"
            cCmd = New SqlCeCommand(sSQL, Connection)

            'Schema.Execution table
            cCmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = e.Name
            cCmd.Parameters.Add("@PortfolioID", SqlDbType.Int).Value = e.PortfolioID
            cCmd.Parameters.Add("@InitialCapital", SqlDbType.Float).Value = e.InitialCapital
            cCmd.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = e.Type
            cCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = e.StartDate
            cCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = e.EndDate
            cCmd.Parameters.Add("@RiskFreeRate", SqlDbType.Float).Value = e.RiskFreeRate
            ' Boolean fields are stored as 1 or 0 in Bit columns. The same conversion is used for
            ' Locked, IntradayTrading and ResultsSaved.
            cCmd.Parameters.Add("@UseAllAvailableDates", SqlDbType.Bit).Value = If(e.UseAllAvailableDates, 1, 0)
            cCmd.Parameters.Add("@Locked", SqlDbType.Bit).Value = If(e.Locked, 1, 0)
            cCmd.Parameters.Add("@Objective", SqlDbType.NVarChar, 20).Value = e.Objective
            cCmd.Parameters.Add("@BacktestPeriod", SqlDbType.Int).Value = e.BacktestPeriod
            cCmd.Parameters.Add("@TradePeriod", SqlDbType.Int).Value = e.TradePeriod
            cCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 100).Value = e.Description
            cCmd.Parameters.Add("@DateRangeType", SqlDbType.Int).Value = e.DateRangeType
            cCmd.Parameters.Add("@NumberOfPeriods", SqlDbType.Int).Value = e.NumberOfPeriods
            cCmd.Parameters.Add("@PortfolioXML", SqlDbType.NText).Value = e.PortfolioXML
            cCmd.Parameters.Add("@IntradayTrading", SqlDbType.Bit).Value = If(e.IntradayTrading, 1, 0)
            cCmd.Parameters.Add("@CurrencyName", SqlDbType.NVarChar, 10).Value = e.CurrencyName
            cCmd.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 5).Value = e.CurrencySymbol
            cCmd.Parameters.Add("@CurrencyFormat", SqlDbType.NVarChar, 25).Value = e.CurrencyFormat
            cCmd.Parameters.Add("@CommissionDesc", SqlDbType.NVarChar, 500).Value = e.CommissionDesc
            cCmd.Parameters.Add("@SlippageDesc", SqlDbType.NVarChar, 500).Value = e.SlippageDesc
            cCmd.Parameters.Add("@ResultsSaved", SqlDbType.Bit).Value = If(e.ResultsSaved, 1, 0)
            cCmd.ExecuteNonQuery()

            ' The same command and connection are reused so that @@IDENTITY returns the identity
            ' created by the INSERT just run. The old parameters are cleared because this query
            ' takes none.
            cCmd.CommandText = "SELECT @@IDENTITY AS ['ID']"
            cCmd.Parameters.Clear()
            Dim objValue As Object = cCmd.ExecuteScalar
            ' DBNull maps to -2. PrepareExecution treats any negative DetailId as a failed
            ' initialization.
            Me.DetailId = If(IsDBNull(objValue), -2, Convert.ToInt32(objValue))
            pmError.PexErrorLog.WriteArgs("dspExecution Created Instance with ID = ", Convert.ToString(DetailId))

            'Adding custom objective data to retain through a restore
            If e.CustomObjectiveID > 0 Then
                sSQL = "Update Execution Set CustomObjectiveID=@CustomObjectiveID,CustomObjective=@CustomObjective where ID=@ExecID"
                ' The previous command is disposed before the variable is replaced, so the Finally
                ' only has to dispose the last one.
                cCmd.Dispose()
                cCmd = New SqlCeCommand(sSQL, Connection)
                cCmd.Parameters.Add("@CustomObjectiveID", SqlDbType.Int).Value = e.CustomObjectiveID
                cCmd.Parameters.Add("@CustomObjective", SqlDbType.NVarChar, 100).Value = e.CustomObjective
                cCmd.Parameters.Add("@ExecID", SqlDbType.Int).Value = Me.DetailId
                cCmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            ' Only the inner message is kept. The original exception's type and stack trace are
            ' not carried into the new exception.
            Throw New Exception("Unable to add a new Execution Record: " & ex.Message)
        Finally
            ' cCmd is still Nothing if the failure happened before the first command was created.
            If Not IsNothing(cCmd) Then
                cCmd.Dispose()
                cCmd = Nothing
            End If
            ' Connection is closed here on every path once the Try was entered, whether the insert
            ' succeeded or failed.
            CloseConnection()
        End Try

        ' Returns the new execution ID, or -2 when no identity was returned.
        Return DetailId

    End Function


#Region " SaveExecutionInfo and Helpers "

    ''' <summary>
    ''' Requires an open ResultsConnection. The portfolio row is written first, and group allocation
    ''' is written only when SystemGroupsAllocation exists. The iteration count is the product of
    ''' the constraint and stop counts: constraints returning 3 and stops returning 4 pass 12 to
    ''' AddExecSystemGroups. Exchange rates are passed both to their own step and, last, to the
    ''' instrument step.
    ''' </summary>
    Private Sub SaveExecutionInfo(ByRef priceDSP As dspPrice, _
                                         ByRef execParams() As pmStruct.pmData.PortfolioParameterRecord, _
                                         ByRef execMMParams() As pmStruct.pmData.PortfolioParameterRecord, _
                                         ByRef execRankingParams() As pmStruct.pmData.PortfolioParameterRecord, _
                                         ByRef execPortParams() As pmStruct.pmData.PortfolioParameterRecord, _
                                         ByRef instEx As dspPortfolio.PortfolioInstrumentCollection, _
                                         ByVal theExchangeRates As IEnumerable(Of pmStruct.pmData.CurrencyExchangeRecord), _
                                         ByVal theRollRates As IEnumerable(Of pmStruct.pmData.RollRateRequest))

        ' Starts at 1 so that it acts as the neutral value for the multiplications that follow.
        Dim tempCount As Integer = 1

        ' Precondition check. Callers must open ResultsConnection first, as PrepareExecution does.
        If IsNothing(ResultsConnection) OrElse (ResultsConnection.State <> ConnectionState.Open) Then

            Throw New AccessViolationException("Result database was not opened prior to the call")

        End If


        ' The Portfolio row goes in before any dependent rows. The allocation step is skipped
        ' entirely when there is no allocation array, which also keeps it from indexing Nothing.
        AddExecPortfolio(ResultsConnection)
        If PortfolioDSP.SystemGroupsAllocation IsNot Nothing Then AddExecPortfolioGroupAllocation(ResultsConnection)

        'parameter iterations for constraints
        tempCount *= AddExecPortfolioConstraints(ResultsConnection, execPortParams)

        'parameter iterations for stops
        tempCount *= AddExecPortfolioStops(ResultsConnection, execPortParams)

        'Override Ranking Params and Instruments (for Signal Replication)
        AddExecSystemGroups(ResultsConnection, priceDSP, execParams, execMMParams, execRankingParams, instEx, tempCount)

        'now add the exchange rate information
        AddExecExchangeRates(ResultsConnection, theExchangeRates)

        'now add the rate roll rates
        AddExecRollRates(ResultsConnection, theRollRates)

        ' now add exchange rates to instruments
        AddExecPortfolioInstruments(ResultsConnection, theExchangeRates)

    End Sub

    ''' <summary>
    ''' Add portfolio and PortfolioSystemGroup (with allocations too) data to the results database for this execution
    ''' portfolio level records will exist in the Results Database for each execution.  The ids of these 2 tables will
    ''' match the portfolio and group data in the portfolio db precisely.
    ''' </summary>
    ''' <param name="rConn"></param>
    ''' <remarks></remarks>
    Private Sub AddExecPortfolio(ByVal rConn As SqlCeConnection)

        ' The dspConfig instance is used only to read the SharpeRatioPeriod setting for the
        ' SharpePeriod column.
        Dim sSQL As String, dimPortfolioDSP As dspConfig = New dspConfig
        Dim tempCmd As New SqlCeCommand

        Dim CustomObjective As String

        ' Writes one Portfolio row whose PortfolioId is the portfolio's own DetailId, not this
        ' execution's ID.
        sSQL = "INSERT INTO Portfolio (PortfolioId, Name, Modified, Currency, CurrencySymbol, CurrencyFormat, "
        sSQL &= "StartDate, DateRangeType, NumPeriods, EndDate, InitCapital, RiskFreeRate, SharpePeriod, ParameterIterations, "
        sSQL &= "WFBacktestPeriod, WFTradePeriod, WalkForwardObjective, WFCustomObjectiveID, IntradayTrading, CommissionDesc, SlippageDesc, ResultsSaved) "
        sSQL &= "VALUES (@PortfolioId, @Name, @Modified, @Currency, @CurrencySymbol, @CurrencyFormat, "
        sSQL &= "@StartDate, @DateRangeType, @NumPeriods, @EndDate, @InitCapital, @RiskFreeRate, @SharpePeriod, @ParameterIterations, "
        sSQL &= "@WFBacktestPeriod, @WFTradePeriod, @WalkForwardObjective, @WFCustomObjectiveID, @IntradayTrading, @CommissionDesc, @SlippageDesc, @ResultsSaved) "
        tempCmd = New SqlCeCommand(sSQL, rConn)
        ' Parameters are declared with their SQL types and sizes up front. Their values are filled
        ' inside the Try from the portfolio and this execution.
        tempCmd.Parameters.Add("@PortfolioId", SqlDbType.Int)
        tempCmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
        tempCmd.Parameters.Add("@Modified", SqlDbType.DateTime)
        tempCmd.Parameters.Add("@Currency", SqlDbType.NVarChar, 10)
        tempCmd.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 5)
        tempCmd.Parameters.Add("@CurrencyFormat", SqlDbType.NVarChar, 25)
        tempCmd.Parameters.Add("@StartDate", SqlDbType.DateTime)
        tempCmd.Parameters.Add("@DateRangeType", SqlDbType.Int)
        tempCmd.Parameters.Add("@NumPeriods", SqlDbType.Int)
        tempCmd.Parameters.Add("@EndDate", SqlDbType.DateTime)
        tempCmd.Parameters.Add("@InitCapital", SqlDbType.Float)
        tempCmd.Parameters.Add("@RiskFreeRate", SqlDbType.Float)
        tempCmd.Parameters.Add("@SharpePeriod", SqlDbType.NVarChar, 20)
        tempCmd.Parameters.Add("@ParameterIterations", SqlDbType.Int)
        tempCmd.Parameters.Add("@WFBacktestPeriod", SqlDbType.Int)
        tempCmd.Parameters.Add("@WFTradePeriod", SqlDbType.Int)
        tempCmd.Parameters.Add("@WalkForwardObjective", SqlDbType.NVarChar, 20)
        tempCmd.Parameters.Add("@WFCustomObjectiveID", SqlDbType.Int)
        tempCmd.Parameters.Add("@IntradayTrading", SqlDbType.Bit)
        tempCmd.Parameters.Add("@CommissionDesc", SqlDbType.NVarChar, 500)
        tempCmd.Parameters.Add("@SlippageDesc", SqlDbType.NVarChar, 500)
        tempCmd.Parameters.Add("@ResultsSaved", SqlDbType.Bit)

        tempCmd.CommandType = CommandType.Text

        Try

            ' Members written with a leading dot come from PortfolioDSP. Unprefixed members such
            ' as CurrentRecord, StartDate and InitialCapital come from this execution object.
            With PortfolioDSP

                PexErrorLog.Write("AddExecPortfolio: " & .DetailId.ToString & "," & _
                                    .DetailName & " to " & rConn.Database)


                tempCmd.Parameters("@PortfolioId").Value = .DetailId
                tempCmd.Parameters("@Name").Value = .DetailName
                tempCmd.Parameters("@Modified").Value = .GetInfoValue("MODIFIED")
                tempCmd.Parameters("@Currency").Value = .Currency
                tempCmd.Parameters("@CurrencySymbol").Value = CurrentRecord.CurrencySymbol
                tempCmd.Parameters("@CurrencyFormat").Value = CurrentRecord.CurrencyFormat
                tempCmd.Parameters("@StartDate").Value = StartDate
                tempCmd.Parameters("@DateRangeType").Value = DateRangeType
                tempCmd.Parameters("@NumPeriods").Value = NumberOfPeriods
                tempCmd.Parameters("@EndDate").Value = EndDate
                tempCmd.Parameters("@InitCapital").Value = InitialCapital
                tempCmd.Parameters("@RiskFreeRate").Value = RiskFreeRate
                ' The Sharpe period is read from configuration and converted to text to match the
                ' NVarChar(20) column.
                tempCmd.Parameters("@SharpePeriod").Value = CStr(dimPortfolioDSP.GetInfoValue("SharpeRatioPeriod"))
                ' ParameterIterations is always written as 1 here. UpdateExecPortfolio is the
                ' routine that can replace it with a computed count.
                tempCmd.Parameters("@ParameterIterations").Value = 1
                tempCmd.Parameters("@WFBacktestPeriod").Value = BacktestPeriod
                tempCmd.Parameters("@WFTradePeriod").Value = TradePeriod
                ' A custom objective name is cut to 20 characters to fit the column, so a
                ' 25-character name keeps only its first 20. Otherwise the standard Objective is
                ' stored with a custom ID of 0.
                If CustomObjectiveID > 0 Then
                    CustomObjective = Me.CustomObjective
                    If CustomObjective.Length > 20 Then CustomObjective = CustomObjective.Substring(0, 20)
                    tempCmd.Parameters("@WalkForwardObjective").Value = CustomObjective
                    tempCmd.Parameters("@WFCustomObjectiveID").Value = CustomObjectiveID
                Else
                    tempCmd.Parameters("@WalkForwardObjective").Value = Me.Objective
                    tempCmd.Parameters("@WFCustomObjectiveID").Value = 0
                End If
                ' IntradayTrading and ResultsSaved are turned into 1 or 0 for their Bit columns.
                If IntradayTrading = True Then
                    tempCmd.Parameters("@IntradayTrading").Value = 1
                Else
                    tempCmd.Parameters("@IntradayTrading").Value = 0
                End If
                tempCmd.Parameters("@CommissionDesc").Value = CommissionDesc
                tempCmd.Parameters("@SlippageDesc").Value = SlippageDesc
                If Me.ResultsSaved = True Then
                    tempCmd.Parameters("@ResultsSaved").Value = 1
                Else
                    tempCmd.Parameters("@ResultsSaved").Value = 0
                End If


            End With

            tempCmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            ' The command is disposed whether or not the insert succeeded.
            tempCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Set values in ResultsDB Portfolio record to those gotten from the DspPortolio
    ''' </summary>
    ''' <param name="rConn"></param>
    ''' <remarks></remarks>
    Private Sub UpdateExecPortfolio(ByVal rConn As SqlCeConnection, ByVal iParameterIterations As Integer, _
                                    ByVal bIntradayTrading As Boolean)

        ' Sets ParameterIterations and IntradayTrading on the results Portfolio row that matches
        ' the portfolio's DetailId.
        Dim sSQL As String
        Dim tempCmd As New SqlCeCommand

        Try

            With PortfolioDSP
                ' The SQL is built by concatenation from an Integer and a Boolean only. For
                ' example, 12, True and portfolio 5 give "Update Portfolio Set
                ' ParameterIterations=12, IntradayTrading=1 Where PortfolioId=5".
                sSQL = "Update Portfolio "
                sSQL &= "Set ParameterIterations=" & iParameterIterations.ToString & ", "
                sSQL &= "IntradayTrading="
                If bIntradayTrading = True Then
                    sSQL &= "1 "
                Else
                    sSQL &= "0 "
                End If
                sSQL &= "Where PortfolioId=" & .DetailId.ToString

            End With

            ' A new command replaces the initial empty one. If no row matches, ExecuteNonQuery
            ' simply affects zero rows.
            tempCmd = New SqlCeCommand(sSQL, rConn)
            tempCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            tempCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the group allocation rows and their parameters inside one transaction, so they are
    ''' committed together or rolled back together. Groups whose AllocationType is not positive are
    ''' skipped along with their parameters.
    ''' </summary>
    Private Sub AddExecPortfolioGroupAllocation(ByVal rconn As SqlCeConnection)
        ' Both commands start as real objects so that the Dispose calls in the loop and in the
        ' Finally always have something to dispose.
        Dim tempCmd As New SqlCeCommand
        Dim allocCmd As New SqlCeCommand
        Dim oTransaction As SqlCeTransaction = Nothing
        Dim oPortSystemGroupAlloc() As pmStruct.pmData.SystemGroupAllocationRecord = PortfolioDSP.SystemGroupsAllocation
        Dim iPortfolioId As Integer = PortfolioDSP.DetailId
        Dim sSQL As String

        Try

            ' Every command created below must be given this transaction, because SQL CE rejects
            ' commands on a connection with a pending transaction unless they are enlisted.
            oTransaction = rconn.BeginTransaction

            ' The caller runs this only when SystemGroupsAllocation is not Nothing, so Length is
            ' safe to read here.
            For i As Integer = 0 To oPortSystemGroupAlloc.Length - 1

                ' Only positive allocation types get a header row. The parameter rows below are
                ' keyed by the same PortfolioID, SystemGroupId and AllocationType.
                If oPortSystemGroupAlloc(i).AllocationType > 0 Then
                    sSQL = "Insert Into Portfolio_SystemGroup_AllocationType (PortfolioID,SystemGroupId,AllocationType) "
                    sSQL &= "VALUES (@PortfolioID,@SystemGroupId,@AllocationType)"
                    tempCmd.Dispose()
                    tempCmd = New SqlCeCommand(sSQL, rconn, oTransaction)
                    tempCmd.Parameters.Add("@PortfolioID", SqlDbType.Int)
                    tempCmd.Parameters.Add("@SystemGroupId", SqlDbType.Int)
                    tempCmd.Parameters.Add("@AllocationType", SqlDbType.Int)
                    tempCmd.CommandType = CommandType.Text
                    tempCmd.Parameters("@PortfolioID").Value = iPortfolioId
                    tempCmd.Parameters("@SystemGroupId").Value = oPortSystemGroupAlloc(i).SysGrpID
                    tempCmd.Parameters("@AllocationType").Value = oPortSystemGroupAlloc(i).AllocationType
                    tempCmd.ExecuteNonQuery()

                    ' One parameter row is written per allocation parameter of the current group,
                    ' using a fresh command each time.
                    For Each cTempParam As pmStruct.pmData.ParameterRecord In oPortSystemGroupAlloc(i).AllocationParms
                        sSQL = "Insert Into Portfolio_SystemGroup_AllocationType_Parameter (PortfolioID,SystemGroupId,AllocationType,Name,Descr,ParamType,InstanceValue) "
                        sSQL &= "Values (@PortfolioID,@SystemGroupId,@AllocationType,@Name,@Descr,@ParamType,@InstanceValue) "
                        allocCmd.Dispose()
                        allocCmd = New SqlCeCommand(sSQL, rconn, oTransaction)
                        allocCmd.Parameters.AddWithValue("@PortfolioID", iPortfolioId)
                        allocCmd.Parameters.AddWithValue("@SystemGroupId", oPortSystemGroupAlloc(i).SysGrpID)
                        allocCmd.Parameters.AddWithValue("@AllocationType", oPortSystemGroupAlloc(i).AllocationType)
                        ' Null names and descriptions become empty strings. The type is stored as
                        ' its integer value and the value as text through ToString.
                        allocCmd.Parameters.AddWithValue("@Name", If(cTempParam.Name, ""))
                        allocCmd.Parameters.AddWithValue("@Descr", If(cTempParam.Description, ""))
                        allocCmd.Parameters.AddWithValue("@ParamType", CInt(cTempParam.Type))
                        allocCmd.Parameters.AddWithValue("@InstanceValue", cTempParam.Value.ToString)
                        allocCmd.ExecuteNonQuery()

                    Next
                End If

            Next

            ' Commit runs only after every group and parameter insert succeeded.
            oTransaction.Commit()

        Catch ex As Exception
            ' Undoes every allocation row inserted in this call before the exception is rethrown.
            oTransaction.Rollback()
            Throw ex
        Finally
            oTransaction = Nothing
            tempCmd.Dispose()
            allocCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Insert the constraint record into the execution db,
    ''' Insert the constraint parameters (min, max etc) into the db
    ''' </summary>
    ''' <param name="rConn">Result db</param>
    ''' <param name="execPortParams"></param>
    ''' <returns>An integer value which specifies the number of iterations needed for the constraints given optimization>=1</returns>
    ''' <remarks>This routine is seemingly to deal w/ the fact that optimization type parameter is nontrivial in its effect on the
    ''' number of times the portfolio object gets run.  This method for inspecting their capacity is not very good, but will be replaced
    ''' when metaparameters are introduced</remarks>
    Private Function AddExecPortfolioConstraints(ByVal rConn As SqlCeConnection, ByVal execPortParams() As pmStruct.pmData.PortfolioParameterRecord) As Integer

        Dim sSQL As String
        ' Holds the product of the iteration counts of all ranged parameters with a non-zero step,
        ' starting from 1. No such parameters means a return value of 1.
        Dim retVal As Integer = 1

        Dim collPortConstraints As IEnumerable(Of PortfolioConstraint)

        ' When the portfolio has no constraints, nothing is inserted and the function returns 1.
        collPortConstraints = PortfolioDSP.Constraints

        If Not collPortConstraints Is Nothing Then
            Dim tempCmd As New SqlCeCommand
            Dim tempCmdParameter As New SqlCeCommand

            ''''''''''Constraints
            sSQL = "Insert Into Portfolio_ConstraintParameter (PortfolioID,ConstraintType,Name,Descr,ParamType,Ranged,MinValue,MaxValue,Step,ParamValue,Iterations) "
            ' The parameter insert command is built once and reused, with fresh values assigned
            ' before each execution.
            sSQL &= "Values (@PortfolioID,@ConstraintType,@Name,@Descr,@ParamType,@Ranged,@MinValue,@MaxValue,@Step,@ParamValue,@Iterations)"

            tempCmdParameter = New SqlCeCommand(sSQL, rConn)
            tempCmdParameter.Parameters.Add("@PortfolioId", SqlDbType.Int)
            tempCmdParameter.Parameters.Add("@ConstraintType", SqlDbType.Int)
            tempCmdParameter.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
            tempCmdParameter.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
            tempCmdParameter.Parameters.Add("@ParamType", SqlDbType.Int)
            tempCmdParameter.Parameters.Add("@Ranged", SqlDbType.Bit)
            tempCmdParameter.Parameters.Add("@MinValue", SqlDbType.Float)
            tempCmdParameter.Parameters.Add("@MaxValue", SqlDbType.Float)
            tempCmdParameter.Parameters.Add("@Step", SqlDbType.Float)
            tempCmdParameter.Parameters.Add("@ParamValue", SqlDbType.NVarChar, 100)
            tempCmdParameter.Parameters.Add("@Iterations", SqlDbType.Int)
            tempCmdParameter.CommandType = CommandType.Text

            Try

                ' Each constraint gets one Portfolio_Constraint row, followed by rows for its
                ' matching parameters.
                For Each pConstraint As PortfolioConstraint In collPortConstraints

                    sSQL = "Insert Into Portfolio_Constraint (PortfolioID,ConstraintType) "
                    ' The SQL is built from two integers, the portfolio ID and the constraint type
                    ' as Int32.
                    sSQL &= "Values (" & PortfolioDSP.DetailId.ToString & "," & CType(pConstraint.ConstraintType, Int32).ToString & ") "
                    ' The previous iteration's command is disposed before a new one is created.
                    tempCmd.Dispose()

                    tempCmd = New SqlCeCommand(sSQL, rConn)
                    tempCmd.ExecuteNonQuery()

                    'un-ranged values are taken from params that the portfolio currently contains
                    'ranged values are taken only from the execStratParams list, which is a list of parameter records
                    'taken from some "outer parameter iterator" during an optimization run
                    If Not execPortParams Is Nothing Then
                        ' When execPortParams is Nothing, only the constraint header rows are
                        ' written and no iterations are counted.
                        For Each execStratRecord As pmStruct.pmData.PortfolioParameterRecord In execPortParams

                            'note that in this case all system groups have the same parms, hence we pick a portfolio w/ id 0
                            If execStratRecord.SystemGroupId = 0 _
                                        And execStratRecord.StrategyInstanceId = CType(pConstraint.ConstraintType, Int32) Then

                                ' A parameter record belongs to this constraint when its
                                ' SystemGroupId is 0 and its StrategyInstanceId equals the
                                ' constraint type's integer value.
                                tempCmdParameter.Parameters("@PortfolioId").Value = PortfolioDSP.DetailId
                                tempCmdParameter.Parameters("@ConstraintType").Value = CType(pConstraint.ConstraintType, Int32)
                                tempCmdParameter.Parameters("@Name").Value = execStratRecord.StrategyName
                                tempCmdParameter.Parameters("@Descr").Value = execStratRecord.StrategyName
                                tempCmdParameter.Parameters("@ParamType").Value = CType(execStratRecord.Parm.Type, Int32)
                                ' A non-ranged parameter, or a ranged one with step 0, is stored
                                ' with 1 iteration and leaves retVal unchanged.
                                Dim iParameterIterations As Integer = 1
                                If execStratRecord.Parm.Ranged = True Then
                                    tempCmdParameter.Parameters("@Ranged").Value = 1
                                    If execStratRecord.Parm.ParmStep <> 0 Then
                                        ' The count comes from GetNumberOfParameterIterations
                                        ' using min, max and step. Counts of 3 and 5 from two
                                        ' ranged parameters make retVal 15.
                                        iParameterIterations = _
                                            GetNumberOfParameterIterations(execStratRecord.Parm.Min, execStratRecord.Parm.Max, execStratRecord.Parm.ParmStep)
                                        retVal *= iParameterIterations
                                    End If
                                Else
                                    tempCmdParameter.Parameters("@Ranged").Value = 0
                                End If
                                ' Min, max, step and value are stored for every matched parameter,
                                ' ranged or not. The value is stored as text.
                                tempCmdParameter.Parameters("@MinValue").Value = execStratRecord.Parm.Min
                                tempCmdParameter.Parameters("@MaxValue").Value = execStratRecord.Parm.Max
                                tempCmdParameter.Parameters("@Step").Value = execStratRecord.Parm.ParmStep
                                tempCmdParameter.Parameters("@ParamValue").Value = execStratRecord.Parm.Value.ToString
                                tempCmdParameter.Parameters("@Iterations").Value = iParameterIterations

                                tempCmdParameter.ExecuteNonQuery()

                            End If

                        Next
                    End If

                Next

            Catch ex As Exception
                Throw ex
            Finally
                ' Both commands are disposed on success or failure. An exception is rethrown after
                ' any rows already inserted, because no transaction is used here.
                tempCmd.Dispose()
                tempCmdParameter.Dispose()
            End Try
        End If

        ' Returns the iteration product. SaveExecutionInfo multiplies it into its running count.
        Return retVal

    End Function

#End Region

End Class
