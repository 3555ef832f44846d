' Reads execution settings for a portfolio run from a SQL Server Compact results database: the
' portfolio record, its instruments, currency conversion and roll rates, the parameters to be
' swept in an optimization, and the best walk-forward iteration for a backtest period. Most
' readers open the shared ResultsConnection themselves and close it through CloseResultsConnection
' before returning, so each one expects that connection to be closed on entry.
' GetSysGrpRankingParameters instead works on a connection its caller supplies and leaves open.
' The bar routines build tab-separated text files, one for portfolio bars and one mapping
' system-group bars onto portfolio bars. The matching loaders bulk-insert each file and then
' delete it.
Imports pmStruct.pmData
Imports pmError.PexErrorLog
Imports pmResources.pexResourceData
Imports System.Data.SqlServerCe
Imports System.IO

Partial Public Class dspExecution
    Inherits dspBase

#Region "Get Execution Related Data"
    '************************************************************************************
    ' GetSysGrpRankingParameters - This function will 
    '                        Retrieve the Ranking parameters for the specified group id.
    '************************************************************************************
    Public Function GetSysGrpRankingParameters(ByVal rconn As SqlCeConnection, ByVal sysGrpID As Integer) As List(Of ParameterRecord)

        ' Filled field by field for each row and then added to the list, so every field is
        ' assigned again on each pass.
        Dim newParam As ParameterRecord = Nothing
        Dim listOfParam As New List(Of ParameterRecord)
        ' Rows are sorted by Name, so the returned list follows that order and not insertion
        ' order.
        Dim sCmd As String = "SELECT * FROM SystemGroup_RankingParameter Where SystemGroupId=" & sysGrpID.ToString & " Order by Name"

        ' Uses the connection passed in rather than ResultsConnection; ExecuteReader needs it
        ' already open, and this method neither opens nor closes it.
        Try
            Using MyCmd As New SqlCeCommand(sCmd, rconn)
                Using dRdr As SqlCeDataReader = MyCmd.ExecuteReader
                    While dRdr.Read
                        'Get the system parameters
                        newParam.Name = GetDBString(dRdr, "Name")
                        newParam.Description = GetDBString(dRdr, "Descr")
                        newParam.Type = GetDBInteger(dRdr, "ParamType")
                        newParam.Ranged = GetDBBit(dRdr, "Ranged")
                        newParam.Min = GetDBDouble(dRdr, "MinValue")
                        newParam.Max = GetDBDouble(dRdr, "MaxValue")
                        newParam.ParmStep = GetDBDouble(dRdr, "Step")
                        newParam.Value = GetDBString(dRdr, "ParamValue")
                        ' The value stored in the row also becomes the default, and CurVal always
                        ' starts at zero for every parameter read here.
                        newParam.DefaultValue = newParam.Value
                        newParam.CurVal = 0.0
                        listOfParam.Add(newParam)

                        '---< Write to Backtesting Log file >---
                        WriteBTLog("dspExecution.GetSysGrpRankingParameters For GroupID = " & Convert.ToString(sysGrpID), Nothing)
                        ' The group header line is written again for every row, so each ranking
                        ' parameter adds four lines to the backtesting log.
                        WriteBTLog("  Name =" & newParam.Name, Nothing)
                        WriteBTLog("  Type =" & CStr(newParam.Type), Nothing)
                        WriteBTLog("  Value=" & Convert.ToString(newParam.Value), Nothing)

                    End While
                End Using
            End Using

        Catch ex As Exception

            ' The failing SQL text and the error message are logged before the exception is passed
            ' on to the caller.
            WriteArgs("dspExecution.GetSysGrpRankingParameters - Database Query Failed: ", sCmd)
            WriteArgs("  Details: " & ex.Message)
            Throw ex

        End Try

        ' When the group has no ranking parameters, the result is an empty list, not Nothing,
        ' unlike the array readers below.
        Return listOfParam

    End Function

    '*************************************************************************************
    ' GetPortfolioExecutionRecord Function - Returns the Portfolio data from the 
    '                               ResultsConnection db and returns it
    '*************************************************************************************
    Public Function GetPortfolioExecutionRecord() As PortfolioExecutionRecord

        'SQL Command object
        Dim myCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        'Our temporary portfolio record
        Dim myPort As New PortfolioExecutionRecord

        Try

            Dim sCmd As String = "SELECT * From Portfolio "

            ' Open is called unconditionally, so ResultsConnection must be closed when this runs;
            ' the Finally block closes it again before returning.
            ResultsConnection.Open()
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            ' Only the first row is read. If the table is empty, the caller gets a new record with
            ' all fields left at their defaults.
            dr = myCmd.ExecuteReader
            'Retrieve the first row 
            If dr.Read Then
                'File the port record with values
                myPort.PortfolioID = GetDBInteger(dr, "PortfolioId")
                myPort.Name = GetDBString(dr, "Name")
                myPort.BaseCurrency = GetDBString(dr, "Currency")
                myPort.CurrencySymbol = GetDBString(dr, "CurrencySymbol")
                myPort.CurrencyFormat = GetDBString(dr, "CurrencyFormat")
                ' Date.MinValue is passed as the fallback for both StartDate and EndDate.
                myPort.StartDate = GetDBDate(dr, "StartDate", Date.MinValue)
                myPort.DateRangeType = GetDBInteger(dr, "DateRangeType")
                myPort.NumPeriods = GetDBInteger(dr, "NumPeriods")
                myPort.EndDate = GetDBDate(dr, "EndDate", Date.MinValue) 'EndDate
                myPort.InitCapital = GetDBDouble(dr, "InitCapital")
                myPort.RiskFreeRate = GetDBDouble(dr, "RiskFreeRate")
                myPort.SharpePeriod = GetDBString(dr, "SharpePeriod")
                myPort.ParameterIterations = GetDBInteger(dr, "ParameterIterations")
                myPort.BacktestPeriod = GetDBInteger(dr, "WFBacktestPeriod")
                myPort.TradePeriod = GetDBInteger(dr, "WFTradePeriod")
                myPort.Objective = GetDBString(dr, "WalkForwardObjective")
                myPort.CustomObjectiveID = GetDBInteger(dr, "WFCustomObjectiveID")
                myPort.IntradayTrading = GetDBBit(dr, "IntradayTrading")
                myPort.CommissionDesc = GetDBString(dr, "CommissionDesc")
                myPort.SlippageDesc = GetDBString(dr, "SlippageDesc")
                myPort.ResultsSaved = GetDBBit(dr, "ResultsSaved")

            End If
            'Return just the first row, which is all that is valid
        Catch ex As Exception

            Throw ex

        Finally

            ' The reader is closed and the command disposed before the connection is closed, on
            ' success and on failure alike.
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
            CloseResultsConnection()

        End Try

        Return myPort

    End Function

    '*************************************************************************************
    ' GetPortfolioInstruments Function - Returns all instruments and their description for 
    '                           instruments that are currently included in the portfolio
    '*************************************************************************************
    Public Function GetPortfolioInstruments() As InstrumentRecord()

        'Us the universe - to get the available list
        Dim myUniverse As New dspInstrument

        ' Replaced by the query command once the connection is open; the empty command created
        ' here only gives the Finally block something to dispose if an earlier step fails.
        Dim myCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim myInstruments() As InstrumentRecord = Nothing
        ' Counts the rows copied so far and is also the index of the next free slot in the array.
        Dim recnum As Integer = 0

        'Dimension our array
        ReDim myInstruments(2000)

        ' Every row of the Instrument table is read, ordered by InstrumentID. No filter is applied
        ' here, so what the table holds is what the portfolio uses.
        Try

            'SQL Command for all insts for the specified portfolio
            Dim sCmd As String = "SELECT * FROM Instrument Order by InstrumentID"
            ResultsConnection.Open()
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            ' ReDim(2000) gives 2001 slots, indices 0 to 2000. When row 2002 arrives, recnum is
            ' 2001, and ReDim Preserve(recnum * 2) grows the upper bound to 4002 while keeping the
            ' rows already copied.
            While dr.Read

                'Expand if necessary
                If recnum >= myInstruments.Length Then ReDim Preserve myInstruments(recnum * 2)

                'First file up the instrument record
                myInstruments(recnum).ID = GetDBInteger(dr, "InstrumentID")
                myInstruments(recnum).Symbol = GetDBString(dr, "Symbol")
                myInstruments(recnum).SymbolRoot = GetDBString(dr, "SymbolRoot")
                myInstruments(recnum).Description = GetDBString(dr, "Description")
                myInstruments(recnum).Exchange = GetDBString(dr, "Exchange")
                myInstruments(recnum).PointValue = GetDBDouble(dr, "PointValue")
                myInstruments(recnum).InstrumentCategory = GetDBInteger(dr, "InstrumentCategory")
                ' The category name is not read from this table and is left empty.
                myInstruments(recnum).InstrumentCategoryName = ""
                myInstruments(recnum).AssetClass = GetDBInteger(dr, "AssetClass")
                myInstruments(recnum).MinMove = GetDBDouble(dr, "MinMove")
                myInstruments(recnum).Margin = GetDBDouble(dr, "Margin")
                myInstruments(recnum).MarginType = GetDBInteger(dr, "MarginType")
                myInstruments(recnum).InvestmentType = GetDBInteger(dr, "InvestmentType")
                myInstruments(recnum).BaseCurrency = GetDBString(dr, "BaseCurrency")
                myInstruments(recnum).ConversionRateID = GetDBInteger(dr, "ConversionRateID")
                myInstruments(recnum).UseCommissionDefaults = GetDBBit(dr, "UseCommissionDefaults")
                myInstruments(recnum).CommissionMethod = GetDBInteger(dr, "CommissionMethod")
                myInstruments(recnum).CommissionAmount = GetDBDouble(dr, "CommissionAmount")
                myInstruments(recnum).CommissionPercent = GetDBDouble(dr, "CommissionPercent")
                myInstruments(recnum).UseSlippageDefaults = GetDBBit(dr, "UseSlippageDefaults")
                myInstruments(recnum).SlippageContractAmount = GetDBDouble(dr, "SlippageContractAmount")
                myInstruments(recnum).SlippageTradeAmount = GetDBDouble(dr, "SlippageTradeAmount")
                myInstruments(recnum).SessionStartTime = GetDBInteger(dr, "SessionStartTime")
                myInstruments(recnum).SessionEndTime = GetDBInteger(dr, "SessionEndTime")
                myInstruments(recnum).RegularSession = GetDBString(dr, "RegularSession")
                ' The price source is fixed at 1 for every instrument loaded here, whatever the
                ' database holds.
                myInstruments(recnum).PriceSourceID = 1
                myInstruments(recnum).DisplayType = GetDBInteger(dr, "DisplayType")

                'Bump our ID
                recnum += 1

            End While

            'Do we have any instruments?
            If recnum > 0 Then

                'Trim the Array and return
                ReDim Preserve myInstruments(recnum - 1)

            Else
                'No records - no array
                myInstruments = Nothing

            End If

        Catch ex As Exception
            Throw ex
        Finally
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()

            CloseResultsConnection()
        End Try

        ' After the trim the array holds exactly recnum elements, so 3 rows give indices 0 to 2.
        ' With no rows, the method returns Nothing rather than an empty array.
        Return myInstruments

    End Function

    '************************************************************************************
    ' GetPortfolioConversionRates - Find all unique conversion records 
    '                           
    '*************************************************************************************
    Function GetPortfolioConversionRates() As CurrencyExchangeRecord()

        ' Same open, read, close pattern as GetPortfolioInstruments: ResultsConnection must be
        ' closed on entry and is closed again in Finally.
        Dim myCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim sCmd As String
        Dim myExchangeRate As New CurrencyExchangeRecord
        Dim myList As New List(Of CurrencyExchangeRecord)

        ' Each conversion row carries two price legs, suffixed 1 and 2. Each leg has an
        ' inverse-price flag, an instrument with its price ID, and a separate ask instrument with
        ' its own price ID.
        Try

            ' --< Instruments >---
            sCmd = "SELECT ID, ExchangeCurrency, BaseCurrency, IsDaily, "
            ' --< Instrument >---
            sCmd += "InversePrice1,InstrumentID1,Symbol1,PriceID1,InstrumentAskID1,SymbolAsk1,PriceAskID1,"
            ' --< AskInstrument >---
            sCmd += "InversePrice2,InstrumentID2,Symbol2,PriceID2,InstrumentAskID2,SymbolAsk2,PriceAskID2 "
            sCmd += "FROM ConversionRate  "
            ' Ordering by ID keeps the returned array in ascending ExchangeRateID order.
            sCmd += "Order By ID"

            ResultsConnection.Open()
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            While dr.Read
                ' The record is cleared before each row, so nothing from the previous row carries
                ' over into the next one.
                myExchangeRate = Nothing

                'First file up the currency record
                myExchangeRate.ExchangeRateID = GetDBInteger(dr, "ID")
                myExchangeRate.ExchangeSymbol = GetDBString(dr, "ExchangeCurrency")
                myExchangeRate.BaseSymbol = GetDBString(dr, "BaseCurrency")
                myExchangeRate.IsDailyRate = GetDBBit(dr, "IsDaily")

                ' --< Instrument >---
                myExchangeRate.InversePrice1 = GetDBBit(dr, "InversePrice1")
                myExchangeRate.InstrumentID1 = GetDBInteger(dr, "InstrumentID1")
                myExchangeRate.Symbol1 = GetDBString(dr, "Symbol1")
                myExchangeRate.PriceID1 = GetDBInteger(dr, "PriceID1")
                myExchangeRate.InstrumentAskID1 = GetDBInteger(dr, "InstrumentAskID1")
                myExchangeRate.SymbolAsk1 = GetDBString(dr, "SymbolAsk1")
                myExchangeRate.PriceAskID1 = GetDBInteger(dr, "PriceAskID1")

                ' --< AskInstrument >---
                myExchangeRate.InversePrice2 = GetDBBit(dr, "InversePrice2")
                myExchangeRate.InstrumentID2 = GetDBInteger(dr, "InstrumentID2")
                myExchangeRate.Symbol2 = GetDBString(dr, "Symbol2")
                myExchangeRate.PriceID2 = GetDBInteger(dr, "PriceID2")
                myExchangeRate.InstrumentAskID2 = GetDBInteger(dr, "InstrumentAskID2")
                myExchangeRate.SymbolAsk2 = GetDBString(dr, "SymbolAsk2")
                myExchangeRate.PriceAskID2 = GetDBInteger(dr, "PriceAskID2")

                'Add to the list
                myList.Add(myExchangeRate)
            End While


        Catch ex As Exception
            Throw ex 'Rethrow the error

        Finally
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
            CloseResultsConnection()
        End Try

        ' An empty ConversionRate table gives Nothing, not a zero-length array, so callers must
        ' test for Nothing.
        If myList.Count = 0 Then
            Return Nothing
        Else
            Return myList.ToArray
        End If

    End Function

    '************************************************************************************
    ' GetPortfolioRollRates - Find all unique Roll Rates for the portfolio's instruments 
    '                           
    '*************************************************************************************
    Function GetPortfolioRollRates() As RollRateRequest()

        Dim myCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim sCmd As String
        Dim myRollRateToAdd As New RollRateRequest
        Dim myList As New List(Of RollRateRequest)

        Try

            ' --< Select >---
            sCmd = "SELECT RollRateID, Symbol "
            ' --< From >---
            sCmd += "FROM RollRates"

            ResultsConnection.Open()
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            ' No reset is needed between rows, because both fields are overwritten on every pass
            ' before the record is added.
            While dr.Read
                myRollRateToAdd.rrID = GetDBInteger(dr, "RollRateID")
                myRollRateToAdd.Symbol = GetDBString(dr, "Symbol")

                'Add to the master array
                myList.Add(myRollRateToAdd)
            End While

        Catch ex As Exception
            Throw ex 'Rethrow the error

        Finally
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
            CloseResultsConnection()
        End Try

        ' As with conversion rates, no rows gives Nothing rather than an empty array.
        If myList.Count = 0 Then
            Return Nothing
        Else
            Return myList.ToArray
        End If

    End Function
#End Region

#Region "Portfolio Optimization Ranges"
    '************************************************************************************
    ' GetPortfolioOptimizationParameters - Get any parameters that are being monitored 
    '   for range values during a portfollio optization run
    '*************************************************************************************
    Function GetPortfolioOptimizationParameters() As List(Of PortfolioOptimizationParameter)

        Dim sCmd As String
        Dim myCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim myCustomSystemGroupParameter As PortfolioOptimizationParameter
        Dim myCustomPortParameter As PortfolioOptimizationParameter
        Dim myCustomRankParameter As PortfolioOptimizationParameter
        Dim myCustomStopParameter As PortfolioOptimizationParameter
        Dim myCustomConstraintParameter As PortfolioOptimizationParameter
        ' Collects the five parameter kinds in a fixed order: strategy, money management, ranking,
        ' portfolio stop, then constraint. Within each kind, rows follow that query's ORDER BY.
        Dim myMasterParameterList As New List(Of PortfolioOptimizationParameter)

        ' --< Connections are usually closed at the end of this procedure >----------
        Try

            ' --< Find user defined parameters Strategy Group Parameters  >---------------
            sCmd = "SELECT * From SystemGroupStrategyParameter Where Iterations > 1 Order by SystemGroupID, StrategyInstanceId, Name "
            ' The connection is opened once here and shared by all five queries. It is closed at
            ' the end only on success, or inside whichever Catch block fires.
            ResultsConnection.Open()
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            ' Only rows with Iterations > 1 are returned, that is, parameters that take more than
            ' one value during the sweep.
            While dr.Read
                'First clear our structure
                myCustomSystemGroupParameter = Nothing

                'File up the parameter information
                myCustomSystemGroupParameter.SystemGroupIDX = GetDBInteger(dr, "SystemGroupID")
                myCustomSystemGroupParameter.SystemGroupStrategyIDX = GetDBInteger(dr, "StrategyInstanceId")
                myCustomSystemGroupParameter.PortParameterType = enumPortfolioParameterType.SystemGroupParam
                myCustomSystemGroupParameter.PName = GetDBString(dr, "Name")
                myCustomSystemGroupParameter.ParamType = GetDBInteger(dr, "ParamType")
                myCustomSystemGroupParameter.MinValue = GetDBDouble(dr, "MinValue")
                myCustomSystemGroupParameter.MaxValue = GetDBDouble(dr, "MaxValue")
                myCustomSystemGroupParameter.ParmStep = GetDBDouble(dr, "Step")
                myCustomSystemGroupParameter.CurrentValue = GetDBDouble(dr, "InstanceValue")
                myCustomSystemGroupParameter.Iterations = GetDBInteger(dr, "Iterations")
                ' Every parameter starts the sweep at iteration 1, with CurrentValue taken from
                ' the stored instance value.
                myCustomSystemGroupParameter.CurrentIteration = 1

                'Add it
                myMasterParameterList.Add(myCustomSystemGroupParameter)
            End While

        Catch
            ' On failure the connection is closed first; the Finally block then closes the reader
            ' and disposes the command before the error moves on.
            CloseResultsConnection()
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
        End Try

        Try

            ' --< Find all user defined Money Management Parameters  >--------------------
            sCmd = "SELECT * From StrategyGroup_MMParameter "
            sCmd += "Where Iterations > 1 Order by StrategyGroupID, Name "
            ' No Open call here: this query reuses the connection that the strategy-parameter
            ' block left open.
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            While dr.Read
                'First clear our structure
                myCustomPortParameter = Nothing

                ' The strategy group ID goes into the system-group slot, and
                ' SystemGroupStrategyIDX is not assigned, so it keeps the value from the reset
                ' above.
                myCustomPortParameter.SystemGroupIDX = GetDBInteger(dr, "StrategyGroupID")
                myCustomPortParameter.PortParameterType = enumPortfolioParameterType.MoneyManagementParam
                myCustomPortParameter.PName = GetDBString(dr, "Name")
                myCustomPortParameter.ParamType = GetDBInteger(dr, "ParamType")
                myCustomPortParameter.MinValue = GetDBDouble(dr, "MinValue")
                myCustomPortParameter.MaxValue = GetDBDouble(dr, "MaxValue")
                myCustomPortParameter.ParmStep = GetDBDouble(dr, "Step")
                myCustomPortParameter.CurrentValue = GetDBDouble(dr, "InstanceValue")
                myCustomPortParameter.Iterations = GetDBInteger(dr, "Iterations")
                myCustomPortParameter.CurrentIteration = 1

                myMasterParameterList.Add(myCustomPortParameter)
            End While

        Catch
            If dr IsNot Nothing Then dr.Close()
            CloseResultsConnection()
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
        End Try

        Try

            ' --< Find user defined System Group Ranking Parameters >----------------
            sCmd = "SELECT * From SystemGroup_RankingParameter "
            sCmd += "Where Iterations > 1 Order by SystemGroupID,  Name "
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            While dr.Read
                'First clear our structure
                myCustomRankParameter = Nothing

                myCustomRankParameter.SystemGroupIDX = GetDBInteger(dr, "SystemGroupID")
                ' -1 in the strategy slot marks a ranking parameter as belonging to the group as a
                ' whole rather than to one strategy instance.
                myCustomRankParameter.SystemGroupStrategyIDX = -1
                myCustomRankParameter.PortParameterType = enumPortfolioParameterType.SystemGroupRankParam
                myCustomRankParameter.PName = GetDBString(dr, "Name")
                myCustomRankParameter.ParamType = GetDBInteger(dr, "ParamType")
                myCustomRankParameter.MinValue = GetDBDouble(dr, "MinValue")
                myCustomRankParameter.MaxValue = GetDBDouble(dr, "MaxValue")
                myCustomRankParameter.ParmStep = GetDBDouble(dr, "Step")
                ' Ranking, stop and constraint tables keep the current value in ParamValue, while
                ' the first two tables use InstanceValue.
                myCustomRankParameter.CurrentValue = GetDBDouble(dr, "ParamValue")
                myCustomRankParameter.Iterations = GetDBInteger(dr, "Iterations")
                myCustomRankParameter.CurrentIteration = 1

                myMasterParameterList.Add(myCustomRankParameter)
            End While

        Catch
            If dr IsNot Nothing Then dr.Close()
            CloseResultsConnection()
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
        End Try

        Try

            ' --< Find user defined Portfolio Stop Parameters  >--------------------
            sCmd = "SELECT * From Portfolio_StopParameter "
            sCmd += "Where Iterations > 1 Order by ComponentId, Name "
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            While dr.Read
                'First clear our structure
                myCustomStopParameter = Nothing

                'File up the parameter information
                myCustomStopParameter.SystemGroupIDX = GetDBInteger(dr, "PortfolioID")
                ' The shared structure is reused here: PortfolioID fills the system-group slot and
                ' ComponentId fills the strategy slot.
                myCustomStopParameter.SystemGroupStrategyIDX = GetDBInteger(dr, "ComponentId")
                myCustomStopParameter.PortParameterType = enumPortfolioParameterType.PortfolioStopParam
                myCustomStopParameter.PName = GetDBString(dr, "Name")
                myCustomStopParameter.ParamType = GetDBInteger(dr, "ParamType")
                myCustomStopParameter.MinValue = GetDBDouble(dr, "MinValue")
                myCustomStopParameter.MaxValue = GetDBDouble(dr, "MaxValue")
                myCustomStopParameter.ParmStep = GetDBDouble(dr, "Step")
                myCustomStopParameter.CurrentValue = GetDBDouble(dr, "ParamValue")
                myCustomStopParameter.Iterations = GetDBInteger(dr, "Iterations")
                myCustomStopParameter.CurrentIteration = 1

                'Add it
                myMasterParameterList.Add(myCustomStopParameter)
            End While

        Catch
            If dr IsNot Nothing Then dr.Close()
            CloseResultsConnection()
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
        End Try

        Try

            ' --< Find user defined Portfolio Constraint Parameters  >--------------------
            sCmd = "SELECT * From Portfolio_ConstraintParameter "
            sCmd += "Where Iterations > 1 Order by ConstraintType, Name "
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            While dr.Read
                'First clear our structure
                myCustomConstraintParameter = Nothing

                'File up the parameter information
                myCustomConstraintParameter.SystemGroupIDX = GetDBInteger(dr, "PortfolioID")
                ' For constraints, the strategy slot carries ConstraintType instead of a strategy
                ' instance ID.
                myCustomConstraintParameter.SystemGroupStrategyIDX = GetDBInteger(dr, "ConstraintType")
                myCustomConstraintParameter.PortParameterType = enumPortfolioParameterType.PortfolioConstraintParam
                myCustomConstraintParameter.PName = GetDBString(dr, "Name")
                myCustomConstraintParameter.ParamType = GetDBInteger(dr, "ParamType")
                myCustomConstraintParameter.MinValue = GetDBDouble(dr, "MinValue")
                myCustomConstraintParameter.MaxValue = GetDBDouble(dr, "MaxValue")
                myCustomConstraintParameter.ParmStep = GetDBDouble(dr, "Step")
                myCustomConstraintParameter.CurrentValue = GetDBDouble(dr, "ParamValue")
                myCustomConstraintParameter.Iterations = GetDBInteger(dr, "Iterations")
                myCustomConstraintParameter.CurrentIteration = 1

                'Add it
                myMasterParameterList.Add(myCustomConstraintParameter)
            End While

        Catch
            If dr IsNot Nothing Then dr.Close()
            CloseResultsConnection()
            Throw
        Finally

            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()

        End Try

        'All Done - close the connection
        CloseResultsConnection()

        ' The list may be empty when no table has a parameter with more than one iteration; it is
        ' never Nothing.
        Return myMasterParameterList

    End Function
#End Region

#Region "Walk Forward Support"


    '************************************************************************************
    ' GetWFBacktestOptimumParameters Function - Returns the optimum Iteration for the specified
    '                 Walk Forward Backtest Period and Objective
    '*************************************************************************************
    Function GetWFBacktestOptimumParameters(ByVal backtestPeriod As Integer, ByVal wfObjective As String, ByRef sObjective As String) As Integer

        ' Stays 1 when the period has no result rows, so the caller still gets a usable iteration
        ' number.
        Dim OptimalIteration As Integer = 1
        ' --< SQL Command object >---
        Dim myCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim sCmd = ""
        Dim ObjectiveValue As Double = 0.0
        'Quote the objective column name
        Dim sObjectiveColumn As String = "[" & Replace(wfObjective, "]", "]]") & "]"

        Try
            ' --< Get the Iteration for the specified Backtest Period and Objective >---
            sCmd = "SELECT WFIteration, " & sObjectiveColumn & " "
            sCmd += "FROM WalkForwardBacktestResults "
            sCmd += "Where WFBacktestPeriodID=" & backtestPeriod.ToString & " "
            ' Sorting by the objective in descending order puts the iteration with the highest
            ' objective value in the first row, which is the only row read.
            sCmd += "Order By " & sObjectiveColumn & " DESC"

            ResultsConnection.Open()
            myCmd = New SqlCeCommand(sCmd, ResultsConnection)
            dr = myCmd.ExecuteReader

            If dr.Read Then
                'Get the iteration in the first record (highest value)
                OptimalIteration = GetDBInteger(dr, "WFIteration")
                ' The column is read back by its plain name, since the bracket quoting only
                ' applies inside the SQL text.
                ObjectiveValue = GetDBDouble(dr, wfObjective)

            End If

        Catch ex As Exception
            Throw ex 'Rethrow the error

        Finally
            ' Reader, command and connection are released whether the query succeeds or throws.
            If dr IsNot Nothing Then dr.Close()
            myCmd.Dispose()
            CloseResultsConnection()
        End Try

        'Concatinate the objective
        sObjective &= ObjectiveValue.ToString("#0.0###")

        ' sObjective is passed ByRef and the value is appended to whatever text the caller put in
        ' it. With "#0.0###", 12.345678 gives "12.3457", 3 gives "3.0", and no rows gives "0.0".
        Return OptimalIteration

    End Function
    '************************************************************************************
    ' GetNumberOfParameterIterations Function - Returns the number of iterations for the specified
    '                 Parameter Min/Max/Step values
    '*************************************************************************************
    Private Function GetNumberOfParameterIterations(ByVal dMin As Double, ByVal dMax As Double, ByVal dStep As Double) As Integer
        ' Counts the values from dMin to dMax in steps of dStep. For 0.1 to 0.3 by 0.1, the
        ' difference is 0.19999999999999998; the tiny nudge and rounding to 6 places make it 0.2,
        ' and 0.2 / 0.1 floors to 2, plus 1 gives 3. Abs makes swapped bounds count the same. A
        ' zero step gives a non-finite quotient that CInt cannot convert, so it throws
        ' OverflowException.
        Return CInt(Math.Floor(Math.Abs(Math.Round(dMax - dMin + 0.00000001, 6) / dStep))) + 1
    End Function

#End Region

#Region "Write Exec Bars"


    ''' <summary>
    ''' Bulk-loads a file made by WriteExecutionBarFile into the Bars table, using the caller's open
    ''' connection.
    ''' </summary>
    Private Sub LoadExecBarBatch(ByVal rConn As SqlCeConnection, ByVal sBarBatchFile As String)

        Try

            'If no file then just exit
            If Not File.Exists(sBarBatchFile) Then Return

            'Use Bulk Insert to Add the bars
            Dim sqlCmd As String = "BULK INSERT Bars From '" & Replace(sBarBatchFile, "'", "''") & "' "
            ' The file is plain text with tab-separated fields, so each line's two fields go into
            ' the columns of Bars in order; single quotes in the path are doubled so the file name
            ' stays inside the SQL literal.
            sqlCmd += "With (DataFileType = 'char', FIELDTERMINATOR = '\t', TABLOCK)"
            'Execute the command
            Dim rcmd As New SqlCeCommand(sqlCmd, rConn)
            ' The load reports how many rows it inserted; a load error is only logged and never
            ' reaches the caller.
            Dim recsAdded As String = rcmd.ExecuteNonQuery & " Execution Bars loaded."
            rcmd.Dispose()

        Catch ex As Exception
            'Do not throw the error - just display the error in the debug and error logs
            'Yes ... messy ... BUT saves the user from irritating error handling.
            Dim sMsg = "Unable to Add Price Bars in bulk mode: " & ex.Message
            'Write to the error log
            Write(sMsg)

        End Try

        'Delete textfile when done
        System.IO.File.Delete(sBarBatchFile)

    End Sub


    ''' <summary>
    ''' Writes one line per date, "BarID&lt;tab&gt;Date", with BarID numbered from 1. For example,
    ''' the first date is written as 1 and the third as 3.
    ''' </summary>
    Private Sub WriteExecutionBarFile(ByVal sBarBatchFile As String, ByVal bDate() As Date)

        Dim sBuf As New System.Text.StringBuilder
        Dim i As Integer

        'Add all bars to the buffer
        For i = 1 To bDate.Length
            'BarID - Column 1
            sBuf.Append(i.ToString)
            ' A tab between fields matches the FIELDTERMINATOR used by LoadExecBarBatch.
            sBuf.Append(vbTab)
            'Date - column 2
            sBuf.Append(SqlDateStr(bDate(i - 1)))
            sBuf.AppendLine()
        Next

        ' Write errors are logged and any partial file is deleted, so the File.Exists check in
        ' LoadExecBarBatch skips the load.
        Dim FileID As Integer = 0
        ' FileID starts at 0 so the Catch block only calls FileClose once FreeFile has handed out
        ' a number.
        Try

            'Open the file in write mode and write out the buffer
            FileID = FreeFile()
            'Open the text file
            FileOpen(FileID, sBarBatchFile, OpenMode.Output)
            'Write all bars to the file
            PrintLine(FileID, sBuf.ToString)
            'All Done - Close the file
            FileClose(FileID)

        Catch ex As Exception

            'Close the file, log the error and remove any partial file
            If FileID > 0 Then FileClose(FileID)
            Write("Unable to write execution bar file: " & ex.Message)
            If File.Exists(sBarBatchFile) Then File.Delete(sBarBatchFile)

        End Try

    End Sub

    ''' <summary>
    ''' Does the same as LoadExecBarBatch for the SystemGroupBars table: it logs and swallows load
    ''' errors, then deletes the file when the file existed.
    ''' </summary>
    Private Sub LoadExecSysGrpBarBatch(ByVal rConn As SqlCeConnection, ByVal sSysGrpBarBatchFile As String)

        Try

            'If no file then just exit
            If Not File.Exists(sSysGrpBarBatchFile) Then Return

            'Use Bulk Insert to Add the bars
            Dim sqlCmd As String = "BULK INSERT SystemGroupBars From '" & Replace(sSysGrpBarBatchFile, "'", "''") & "' "
            ' Each line loaded here has three tab-separated fields, as written by
            ' WriteExecutionSysGrpBarFile.
            sqlCmd += "With (DataFileType = 'char', FIELDTERMINATOR = '\t', TABLOCK)"
            'Execute the command
            Dim rcmd As New SqlCeCommand(sqlCmd, rConn)
            Dim recsAdded As String = rcmd.ExecuteNonQuery & " Execution Bars loaded."
            rcmd.Dispose()

        Catch ex As Exception
            'Do not throw the error - just display the error in the debug and error logs
            'Yes ... messy ... BUT saves the user from irritating error handling.
            Dim sMsg = "Unable to Add Price Bars in bulk mode: " & ex.Message
            'Write to the error log
            Write(sMsg)

        End Try

        'Delete textfile when done
        System.IO.File.Delete(sSysGrpBarBatchFile)

    End Sub

    ''' <summary>
    ''' Maps each system-group bar date to the position of the same date in the portfolio bars. Both
    ''' arrays must be ascending, and every system-group date must also appear in bars; otherwise an
    ''' exception is thrown instead of a file being written.
    ''' </summary>
    Private Sub WriteExecutionSysGrpBarFile(ByVal sSysGrpBarBatchFile As String, ByVal SysGrpID As Integer, ByVal sysgrpBars() As Date, ByVal bars() As Date)

        Dim sBufSysGrp As New System.Text.StringBuilder

        'Add all bars to the buffer
        Dim barIDX As Integer = 0
        ' barIDX is never reset, so each match is searched for only at or after the previous one.
        ' With bars = d1,d2,d3,d4 and sysgrpBars = d2,d4, the rows become 1 to portfolio bar 2 and
        ' 2 to portfolio bar 4.
        For i As Integer = 1 To sysgrpBars.Length

            'Get the sysgrp date from the portfolio date
            'Confirm/Set our index into the bars array
            'Do we need to advance to the next paired bars?
            While bars(barIDX) <= sysgrpBars(i - 1) AndAlso bars(barIDX) <> sysgrpBars(i - 1)
                ' The loop keeps going while the portfolio bar is earlier than the group date,
                ' which is what the two tests together mean.
                barIDX += 1

                'Validate the match
                If barIDX >= bars.Length Then
                    ' Running past the last portfolio bar means the group date is later than every
                    ' portfolio date. The check comes before the next index, so the exception is
                    ' thrown instead of an index error.
                    Throw New Exception("Cannot Match SystemGroup bars with Portfolio Bars.")
                End If
            End While

            'Take from the bars array
            If bars(barIDX) <> sysgrpBars(i - 1) Then
                ' Reached when the scan stopped on a later portfolio date, meaning this group date
                ' has no matching portfolio bar.
                Throw New Exception("Cannot Match SystemGroup bars with Portfolio Bars.")
            End If

            'Use this index
            'SysGrpID - Column 1
            sBufSysGrp.Append(SysGrpID.ToString)
            ' Line layout: SysGrpID, the 1-based group bar number, then the 1-based portfolio bar
            ' number, separated by tabs.
            sBufSysGrp.Append(vbTab)
            'i increments by 1 - BarID
            sBufSysGrp.Append(i.ToString)
            sBufSysGrp.Append(vbTab)
            'Portfolio bar ( barIDX )
            sBufSysGrp.Append(barIDX + 1)
            sBufSysGrp.AppendLine()
        Next

        'Write the bars via the file processsor
        WriteExecutionSysGrpBarFileFromString(sSysGrpBarBatchFile, sBufSysGrp.ToString)

    End Sub

#End Region

End Class
