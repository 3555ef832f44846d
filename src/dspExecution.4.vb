' Copies the data an execution run needs into a SQL Server Compact database: portfolio stops and
' their parameters, currency conversion rates, roll rates, instruments, and system groups with
' their trading and reference prices. Every write goes through the caller's open SqlCeConnection.
' PortfolioDSP supplies the stops and system groups, and CurrentRecord supplies dates and receives
' the intraday flag and the iteration total. Iteration counts are multiplied together across
' calls. AddExecPortfolioStops returns a product that the caller can pass to AddExecSystemGroups
' as iIterations, which multiplies in each group's counts and writes the total back through
' UpdateExecPortfolio. Instrument rows take a ConversionRateID chosen from the same exchange-rate
' records that AddExecExchangeRates writes.
Imports System.Data.SqlServerCe
Imports pmDataSetProviders.dspBase
Imports pmStruct.pmData

Partial Public Class dspExecution
    Inherits dspBase

    '' declare curent execution record(for either adding or cloning)
    '' declare current portfolio dsp

#Region " Add methods"

    ''' <summary>
    ''' For each stop with a positive ComponentID, inserts one Portfolio_Stop row, then one
    ''' Portfolio_StopParameter row for each matching parameter record. It returns the product of
    ''' the iteration counts of the ranged, non-zero-step parameters, so two such parameters giving
    ''' 5 and 3 iterations return 15. With no stops, no matching parameters or none ranged, it
    ''' returns 1.
    ''' </summary>
    Public Function AddExecPortfolioStops(ByVal rConn As SqlCeConnection, ByVal execPortParams() As pmstruct.pmData.PortfolioParameterRecord) As Integer
        Dim Cmd As New SqlCeCommand
        Dim ParamCmd As New SqlCeCommand
        Dim sql As String, pSql As String
        Dim iIterations As Integer
        Dim ParamIterations As Integer

        ' Starts at 1 because the count is built by multiplication. It is returned unchanged when
        ' there are no stops.
        iIterations = 1
        Dim vStops As IList(Of PortfolioStop) = PortfolioDSP.PortfolioStops
        If Not vStops Is Nothing AndAlso vStops.Count > 0 Then
            pSql = "Insert Into Portfolio_StopParameter "
            pSql += "(PortfolioID,ComponentID,Name,Descr,ParamType,Ranged,MinValue,MaxValue,Step,ParamValue,Iterations) "
            pSql += "Values (@PortfolioID,@ComponentID,@Name,@Descr,@ParamType,@Ranged,@MinValue,@MaxValue,@Step,@ParamValue,@Iterations)"
            ' The parameter insert is prepared once; each matching record overwrites the same
            ' parameter values before executing.
            ParamCmd = New SqlCeCommand(pSql, rConn)
            ParamCmd.Parameters.Add("@PortfolioId", SqlDbType.Int)
            ParamCmd.Parameters.Add("@ComponentID", SqlDbType.Int)
            ParamCmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
            ParamCmd.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
            ParamCmd.Parameters.Add("@ParamType", SqlDbType.Int)
            ParamCmd.Parameters.Add("@Ranged", SqlDbType.Bit)
            ParamCmd.Parameters.Add("@MinValue", SqlDbType.Float)
            ParamCmd.Parameters.Add("@MaxValue", SqlDbType.Float)
            ParamCmd.Parameters.Add("@Step", SqlDbType.Float)
            ParamCmd.Parameters.Add("@ParamValue", SqlDbType.NVarChar, 100)
            ParamCmd.Parameters.Add("@Iterations", SqlDbType.Int)
            ParamCmd.CommandType = CommandType.Text
            Try
                For Each ps In vStops
                    ' Stops with a ComponentID of zero or less are skipped entirely, so none of
                    ' their parameters are written either.
                    If ps.ComponentID > 0 Then
                        sql = "Insert Into Portfolio_Stop "
                        sql += "(PortfolioID,ComponentID,ComponentName,DLLName,DLLClass,ComponentDescr) "
                        sql += "Values (@PortfolioID,@ComponentID,@ComponentName,@DLLName,@DLLClass,@ComponentDescr)"
                        ' Disposes the previous stop's command before building a new one. On the
                        ' first pass this disposes the empty command created at declaration.
                        Cmd.Dispose()
                        Cmd = New SqlCeCommand(sql, rConn)
                        Cmd.Parameters.Add("@PortfolioId", SqlDbType.Int).Value = PortfolioDSP.DetailId
                        Cmd.Parameters.Add("@ComponentID", SqlDbType.Int).Value = ps.ComponentID
                        Cmd.Parameters.Add("@ComponentName", SqlDbType.NVarChar, 100).Value = ps.ComponentName
                        Cmd.Parameters.Add("@DLLName", SqlDbType.NVarChar, 256).Value = ps.DLLName
                        Cmd.Parameters.Add("@DLLClass", SqlDbType.NVarChar, 50).Value = ps.DLLClass
                        Cmd.Parameters.Add("@ComponentDescr", SqlDbType.NVarChar, 100).Value = ps.ComponentDescription
                        Cmd.ExecuteNonQuery()
                        'Now add the portfolio parameter data for this stop
                        If Not execPortParams Is Nothing Then
                            For Each rec In execPortParams
                                ' Stop parameters are picked out of the shared parameter array by
                                ' SystemGroupId equal to 1 and by StrategyInstanceId matching this
                                ' stop's ComponentID.
                                If rec.SystemGroupId = 1 And rec.StrategyInstanceId = ps.ComponentID Then
                                    ParamCmd.Parameters("@PortfolioId").Value = PortfolioDSP.DetailId
                                    ParamCmd.Parameters("@ComponentID").Value = ps.ComponentID
                                    ParamCmd.Parameters("@Name").Value = rec.Parm.Name
                                    ParamCmd.Parameters("@Descr").Value = rec.Parm.Description
                                    ParamCmd.Parameters("@ParamType").Value = CInt(rec.Parm.Type)
                                    ' Reset for every record, so unranged parameters and ranged
                                    ' ones with a zero step store 1 and leave the running product
                                    ' unchanged.
                                    ParamIterations = 1
                                    If rec.Parm.Ranged Then
                                        ParamCmd.Parameters("@Ranged").Value = 1
                                        If rec.Parm.ParmStep <> 0 Then
                                            ' A zero step is excluded above, so the iteration
                                            ' helper only ever sees a non-zero step. Its result is
                                            ' both stored on the row and multiplied into the
                                            ' portfolio total.
                                            ParamIterations = GetNumberOfParameterIterations(rec.Parm.Min, rec.Parm.Max, rec.Parm.ParmStep)
                                            iIterations = iIterations * ParamIterations
                                        End If
                                    Else
                                        ParamCmd.Parameters("@Ranged").Value = 0
                                    End If
                                    ParamCmd.Parameters("@MinValue").Value = rec.Parm.Min
                                    ParamCmd.Parameters("@MaxValue").Value = rec.Parm.Max
                                    ParamCmd.Parameters("@Step").Value = rec.Parm.ParmStep
                                    ' The value is stored as text whatever its type; ParamType
                                    ' keeps the type so it can be interpreted later.
                                    ParamCmd.Parameters("@ParamValue").Value = rec.Parm.Value.ToString()
                                    ParamCmd.Parameters("@Iterations").Value = ParamIterations
                                    ParamCmd.ExecuteNonQuery()
                                End If
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Any failure is rethrown after the Finally block disposes both commands, leaving
                ' rows already inserted for earlier stops in place.
                Throw ex
            Finally
                Cmd.Dispose()
                ParamCmd.Dispose()
            End Try
        End If

        Return iIterations
    End Function

    ''' <summary>
    ''' Nothing is accepted and writes nothing. Each record goes through AddExecConversionRate,
    ''' which skips rates already stored, so repeated records do not create duplicate rows.
    ''' </summary>
    Private Sub AddExecExchangeRates(ByVal rConn As SqlCeConnection, ByVal theExchangeRates As IEnumerable(Of CurrencyExchangeRecord))
        If Not theExchangeRates Is Nothing Then
            For Each er In theExchangeRates
                '' add the conversion rate
                AddExecConversionRate(rConn, er)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Inserts one ConversionRate row unless a row with the same ID and daily flag already exists.
    ''' Numeric IDs and flags are concatenated into the SQL text, while the six symbol strings are
    ''' bound as parameters.
    ''' </summary>
    Private Sub AddExecConversionRate(ByVal rConn As SqlCeConnection, ByVal er As CurrencyExchangeRecord)
        Dim sql As String
        Dim Cmd As New SqlCeCommand

        Try
            ' Existence is keyed on the ID and IsDaily pair, so one ID can be stored once as a
            ' daily rate and once as a non-daily rate.
            If Not DoesConversionRateExist(rConn, er.ExchangeRateID, er.IsDailyRate) Then
                sql = "INSERT INTO ConversionRate (ID,ExchangeCurrency,BaseCurrency,IsDaily,"
                sql &= "InversePrice1,InstrumentID1,Symbol1,PriceID1,InstrumentAskID1,SymbolAsk1,PriceAskID1,"
                sql &= "InversePrice2,InstrumentID2,Symbol2,PriceID2,InstrumentAskID2,SymbolAsk2,PriceAskID2) "
                sql &= "VALUES (" & er.ExchangeRateID.ToString & ","
                sql &= "@ExchangeSymbol,"
                sql &= "@BaseSymbol,"
                ' Boolean flags are written as literal 1 or 0 into the bit columns.
                If er.IsDailyRate Then sql &= "1," Else sql &= "0,"
                If er.InversePrice1 Then sql &= "1," Else sql &= "0,"
                sql &= er.InstrumentID1 & ","
                sql &= "@Symbol1,"
                sql &= er.PriceID1 & ","
                sql &= er.InstrumentAskID1 & ","
                sql &= "@SymbolAsk1,"
                sql &= er.PriceAskID1 & ","
                If er.InversePrice2 Then sql &= "1," Else sql &= "0,"
                sql &= er.InstrumentID2 & ","
                sql &= "@Symbol2,"
                sql &= er.PriceID2 & ","
                sql &= er.InstrumentAskID2 & ","
                sql &= "@SymbolAsk2,"
                sql &= er.PriceAskID2 & ")"
                Cmd = New SqlCeCommand(sql, rConn)
                ' Each symbol that is Nothing is stored as an empty string instead, so the row
                ' never receives a null symbol.
                Cmd.Parameters.AddWithValue("@ExchangeSymbol", If(er.ExchangeSymbol, String.Empty))
                Cmd.Parameters.AddWithValue("@BaseSymbol", If(er.BaseSymbol, String.Empty))
                Cmd.Parameters.AddWithValue("@Symbol1", If(er.Symbol1, String.Empty))
                Cmd.Parameters.AddWithValue("@SymbolAsk1", If(er.SymbolAsk1, String.Empty))
                Cmd.Parameters.AddWithValue("@Symbol2", If(er.Symbol2, String.Empty))
                Cmd.Parameters.AddWithValue("@SymbolAsk2", If(er.SymbolAsk2, String.Empty))
                Cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as the query yields at least one row; an empty result returns False.
    ''' </summary>
    Private Function DoesConversionRateExist(ByVal rConn As SqlCeConnection, ByVal convrateid As Integer, ByVal isdailyrate As Boolean) As Boolean
        Dim Cmd As SqlCeCommand = Nothing
        Dim rdr As SqlCeDataReader = Nothing
        Dim sql As String
        Dim bRet As Boolean = False

        Try
            sql = "SELECT ID FROM ConversionRate Where ID=" & convrateid.ToString & " and IsDaily="
            If isdailyrate Then
                sql &= "1"
            Else
                sql &= "0"
            End If
            Cmd = New SqlCeCommand(sql, rConn)
            rdr = Cmd.ExecuteReader()
            '' did we get a record?
            If rdr.Read() Then
                bRet = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed only if ExecuteReader got as far as creating it.
            If Not rdr Is Nothing Then
                rdr.Close()
            End If
            Cmd.Dispose()
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Inserts one dated bid/ask pair, tied to its conversion-rate interval through erIntervalID.
    ''' Failures are rethrown after the command is disposed.
    ''' </summary>
    Private Sub AddExchangeRate(ByVal rConn As SqlCeConnection, ByVal exrate As ExchangeRatePriceRecord, ByVal erIntervalID As Integer)
        Dim Cmd As New SqlCeCommand
        Dim sql As String

        sql = "INSERT INTO ConversionRateDates (ConversionRateIntervalID,CRDate,ExchBidRate,ExchAskRate) "
        sql &= "VALUES (@ConversionRateIntervalID,@CRDate,@ExchBidRate,@ExchAskRate)"
        Cmd = New SqlCeCommand(sql, rConn)
        Cmd.Parameters.Add("@ConversionRateIntervalID", SqlDbType.Int)
        Cmd.Parameters.Add("@CRDate", SqlDbType.DateTime)
        Cmd.Parameters.Add("@ExchBidRate", SqlDbType.Float)
        Cmd.Parameters.Add("@ExchAskRate", SqlDbType.Float)
        Cmd.CommandType = CommandType.Text
        Try
            Cmd.Parameters("@ConversionRateIntervalID").Value = erIntervalID
            Cmd.Parameters("@CRDate").Value = exrate.BarDate
            Cmd.Parameters("@ExchBidRate").Value = exrate.BidRate
            Cmd.Parameters("@ExchAskRate").Value = exrate.AskRate
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is accepted and writes nothing; otherwise each request becomes one RollRates row.
    ''' </summary>
    Private Sub AddExecRollRates(ByRef rConn As SqlCeConnection, ByVal theRollRates As IEnumerable(Of RollRateRequest))
        If Not theRollRates Is Nothing Then
            For Each rr In theRollRates
                ''add the roll rate
                AddExecRollRate(rConn, rr)
            Next
        End If
    End Sub

    Private Sub AddExecRollRate(ByRef rConn As SqlCeConnection, ByRef rr As RollRateRequest)
        Dim sql As String
        ' The integer rrID is formatted into the SQL text, while the symbol is bound as a
        ' parameter, with Nothing stored as an empty string.
        sql = String.Format("INSERT INTO RollRates (RollRateID,Symbol) VALUES ({0}, @Symbol)", rr.rrID)
        Using Cmd As New SqlCeCommand(sql, rConn)
            Cmd.Parameters.AddWithValue("@Symbol", If(rr.Symbol, String.Empty))
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads the instrument ID list through GetExecInstrumentIDS and loads the matching instrument
    ''' records through dspInstrument. It then inserts one Instrument row per record, after filling
    ''' in commission and slippage values and choosing a conversion rate from theExchangeRates.
    ''' </summary>
    Private Sub AddExecPortfolioInstruments(ByVal rConn As SqlCeConnection, ByVal theExchangeRates As IEnumerable(Of CurrencyExchangeRecord))
        Dim sql As String
        Dim theInstDSP As New dspInstrument
        Dim erID As Integer = 0

        Dim exstr As String = GetExecInstrumentIDS(rConn)

        ' An empty ID list means there are no instruments to copy, so nothing is queried or
        ' written.
        If exstr <> "" Then
            Dim theInsts() As InstrumentRecord = theInstDSP.InstrumentsByIDList(exstr)

            '' create the command and corresponding parameters
            sql = "INSERT INTO Instrument (InstrumentID, Symbol, SymbolRoot,"
            sql &= "Description, Exchange, InstrumentCategory, AssetClass,"
            sql &= "PointValue,MinMove,Margin,MarginType,InvestmentType,"
            sql &= "BaseCurrency,ConversionRateID,UseCommissionDefaults,"
            sql &= "CommissionMethod,CommissionAmount,CommissionPercent,"
            sql &= "UseSlippageDefaults,SlippageContractAmount,SlippageTradeAmount,"
            sql &= "SessionStartTime,SessionEndTime,RegularSession,DisplayType) "
            sql &= "VALUES (@InstrumentID,"
            sql &= "@Symbol,"
            sql &= "@SymbolRoot,"
            sql &= "@Description,"
            sql &= "@Exchange,"
            sql &= "@InstrumentCategory,"
            sql &= "@AssetClass,"
            sql &= "@PointValue,"
            sql &= "@MinMove,"
            sql &= "@Margin,"
            sql &= "@MarginType,"
            sql &= "@InvestmentType,"
            sql &= "@BaseCurrency,"
            sql &= "@ConversionRateID,"
            sql &= "@UseCommissionDefaults,"
            sql &= "@CommissionMethod,@CommissionAmount,"
            sql &= "@CommissionPercent,"
            sql &= "@UseSlippageDefaults,"
            sql &= "@SlippageContractAmount,"
            sql &= "@SlippageTradeAmount,"
            sql &= "@SessionStartTime,"
            sql &= "@SessionEndTime,"
            sql &= "@RegularSession,"
            sql &= "@DisplayType)"


            ' One command and one parameter set are reused for every instrument; only the values
            ' change on each pass.
            Dim Cmd As New SqlCeCommand(sql, rConn)
            Cmd.CommandType = CommandType.Text
            '' add the parameters
            Cmd.Parameters.Add("@InstrumentID", SqlDbType.Int)
            Cmd.Parameters.Add("@Symbol", SqlDbType.NVarChar, 100)
            Cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 100)
            Cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 100)
            Cmd.Parameters.Add("@Exchange", SqlDbType.NVarChar, 20)
            Cmd.Parameters.Add("@InstrumentCategory", SqlDbType.Int)
            Cmd.Parameters.Add("@AssetClass", SqlDbType.Int)
            Cmd.Parameters.Add("@PointValue", SqlDbType.Float)
            Cmd.Parameters.Add("@MinMove", SqlDbType.Float)
            Cmd.Parameters.Add("@Margin", SqlDbType.Float)
            Cmd.Parameters.Add("@MarginType", SqlDbType.Int)
            Cmd.Parameters.Add("@InvestmentType", SqlDbType.Int)
            Cmd.Parameters.Add("@BaseCurrency", SqlDbType.NVarChar, 10)
            Cmd.Parameters.Add("@ConversionRateID", SqlDbType.Int)
            Cmd.Parameters.Add("@UseCommissionDefaults", SqlDbType.Bit)
            Cmd.Parameters.Add("@CommissionMethod", SqlDbType.Int)
            Cmd.Parameters.Add("@CommissionAmount", SqlDbType.Float)
            Cmd.Parameters.Add("@CommissionPercent", SqlDbType.Float)
            Cmd.Parameters.Add("@UseSlippageDefaults", SqlDbType.Bit)
            Cmd.Parameters.Add("@SlippageContractAmount", SqlDbType.Float)
            Cmd.Parameters.Add("@SlippageTradeAmount", SqlDbType.Float)
            Cmd.Parameters.Add("@SessionStartTime", SqlDbType.Int)
            Cmd.Parameters.Add("@SessionEndTime", SqlDbType.Int)
            Cmd.Parameters.Add("@RegularSession", SqlDbType.NVarChar, 300)
            Cmd.Parameters.Add("@DisplayType", SqlDbType.Int)

            For Each inst In theInsts
                Try
                    '' get the instrument one at a time because of the potential number which could be retrieved
                    theInstDSP.GetInstrumentCommissionSlippageValues(inst)

                    Cmd.Parameters("@InstrumentID").Value = inst.ID
                    Cmd.Parameters("@Symbol").Value = inst.Symbol
                    Cmd.Parameters("@SymbolRoot").Value = inst.SymbolRoot
                    Cmd.Parameters("@Description").Value = inst.Description
                    Cmd.Parameters("@Exchange").Value = inst.Exchange
                    Cmd.Parameters("@InstrumentCategory").Value = inst.InstrumentCategory
                    Cmd.Parameters("@AssetClass").Value = inst.AssetClass
                    Cmd.Parameters("@PointValue").Value = inst.PointValue
                    Cmd.Parameters("@MinMove").Value = inst.MinMove
                    Cmd.Parameters("@Margin").Value = inst.Margin
                    Cmd.Parameters("@MarginType").Value = inst.MarginType
                    Cmd.Parameters("@InvestmentType").Value = inst.InvestmentType
                    Cmd.Parameters("@BaseCurrency").Value = inst.BaseCurrency
                    '' set the conversion rate to the first one in the ex rate collection - unless base currency = exchange currency
                    erID = 0
                    ' ConversionRateID stays 0 when there are no rates or when the base currency
                    ' equals the first rate's ExchangeSymbol. Otherwise it takes the ID of the
                    ' first rate whose BaseSymbol matches. For example, with
                    ' rates(0).ExchangeSymbol "USD", an instrument in "EUR" and a rate with
                    ' BaseSymbol "EUR" and ID 7, erID becomes 7; a currency with no matching rate
                    ' keeps 0.
                    If Not theExchangeRates Is Nothing AndAlso inst.BaseCurrency <> theExchangeRates(0).ExchangeSymbol Then
                        For Each er In theExchangeRates
                            If inst.BaseCurrency = er.BaseSymbol Then
                                erID = er.ExchangeRateID
                                Exit For
                            End If
                        Next
                    End If
                    '' set the conversion rate ID parameter
                    Cmd.Parameters("@ConversionRateID").Value = erID
                    ' Both default flags are written as 1 for every instrument, alongside the
                    ' amounts fetched above.
                    Cmd.Parameters("@UseCommissionDefaults").Value = 1
                    Cmd.Parameters("@CommissionMethod").Value = inst.CommissionMethod
                    Cmd.Parameters("@CommissionAmount").Value = inst.CommissionAmount
                    Cmd.Parameters("@CommissionPercent").Value = inst.CommissionPercent
                    Cmd.Parameters("@UseSlippageDefaults").Value = 1
                    Cmd.Parameters("@SlippageContractAmount").Value = inst.SlippageContractAmount
                    Cmd.Parameters("@SlippageTradeAmount").Value = inst.SlippageTradeAmount
                    Cmd.Parameters("@SessionStartTime").Value = inst.SessionStartTime
                    Cmd.Parameters("@SessionEndTime").Value = inst.SessionEndTime
                    Cmd.Parameters("@RegularSession").Value = inst.RegularSession
                    Cmd.Parameters("@DisplayType").Value = inst.DisplayType

                    Cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' On a failed instrument the shared command is disposed before rethrowing;
                    ' rows for earlier instruments remain.
                    Cmd.Dispose()
                    Throw ex
                End Try
            Next

            Cmd.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Walks instEx once, treating each change of SystemGroupId as the start of a new group, so the
    ''' instruments of one group must be adjacent or that group is written twice. For each group it
    ''' writes the group record and its info. It prices each trading instrument, and when the group
    ''' ends it adds the group's reference instruments. The iteration total is iIterations times the
    ''' count from AddExecSystemGroup and from AddExecSystemGroupInfo for every group. For example,
    ''' 15 stop iterations and one group returning 2 and 4 give 120.
    ''' </summary>
    Private Sub AddExecSystemGroups(ByVal rConn As SqlCeConnection, ByRef priceDSP As dspPrice, ByVal execParams() As pmStruct.pmData.PortfolioParameterRecord, ByVal execMMParams() As pmStruct.pmData.PortfolioParameterRecord, ByVal execRankingParams() As pmStruct.pmData.PortfolioParameterRecord, ByRef instEx As dspPortfolio.PortfolioInstrumentCollection, ByVal iIterations As Integer)
        Dim inst As dspPortfolio.PortfolioInstrument
        ' -1 means no group has been started yet, which the loop uses to tell the first group from
        ' later ones.
        Dim iSysGrpID As Integer = -1
        Dim iSysGrpCount As Integer = 0
        Dim iSysGrpPos As Integer = 0
        Dim iTotalIterations As Integer = iIterations
        Dim iCompressionID As Integer = 0
        Dim iVolumeType As Integer = 0
        Dim currSysGrp As dspSystemGroup = Nothing
        Dim requireBars As Integer
        Dim iSGInstrumentCount As Integer = 0
        Dim aSGTradingInstruments As List(Of Integer) = New List(Of Integer)
        Dim aSGPriceIndex As List(Of Integer) = New List(Of Integer)
        Dim rs As RankingStrategy = New RankingStrategy

        '' ensure we have the default settings (in the PDS file)
        LoadDefaultSettings()

        '' iterate thru the trading instruments - get unique System Group IDs
        '' and add those to Exec_SystemGroup
        '' while we are iterating thru each SystemGroupID, get a count of the
        '' number of unique ComressionID, Minutes combinations and add those to 
        '' ExecSystemGroupPrice table
        For Each inst In instEx
            ' Excluded instruments neither start a group nor get a price.
            If inst.Excluded Then Continue For
            '' are we on a new system group?
            If iSysGrpID <> inst.SystemGroupId Then
                '' have we been here before, i.e. did we leave some prices behind
                '' for a previous system group?
                If iSysGrpID <> -1 Then
                    '' yes we did so process what we need for that before moving on
                    AddExecSystemGroupReferenceInstruments(rConn, currSysGrp, priceDSP, iSGInstrumentCount, aSGTradingInstruments.ToArray(), aSGPriceIndex.ToArray(), iSysGrpPos)
                End If
                '' reset the positional counter within the system group
                iSysGrpPos = 0
                '' increment the system group counter
                iSysGrpCount += 1
                '' get the compression id of this system group based on the compression string
                iCompressionID = GetCompressionIDFromName(inst.Compression)
                '' get the corresponding pmStruct system group object from the PDS
                currSysGrp = Nothing
                ' The group object is matched on DetailId. Ranking, bars, volume type, sessions
                ' and reference series are all read from it.
                For Each sg In PortfolioDSP.SystemGroups
                    If sg.DetailId = inst.SystemGroupId Then
                        currSysGrp = sg
                        Exit For
                    End If
                Next

                ''Format and save  saved ranking system info 
                rs = New RankingStrategy
                ' Ranking settings are read from string-keyed info values and converted with CInt;
                ' the DLL name and class are left blank.
                rs.ComponentID = CInt(currSysGrp.GetInfoValue("RANKINGCOMPONENTID"))
                rs.DLLName = ""
                rs.DLLClass = ""
                rs.Compression = CInt(currSysGrp.GetInfoValue("RANKINGCOMPRESSION"))
                rs.MinuteBars = CInt(currSysGrp.GetInfoValue("RANKINGMINUTEBARS"))
                rs.CalcCompression = CInt(currSysGrp.GetInfoValue("RANKINGCALCCOMPRESSION"))
                rs.CalcMinuteBars = CInt(currSysGrp.GetInfoValue("RANKINGCALCMINUTEBARS"))
                rs.FilterMethod = CInt(currSysGrp.GetInfoValue("RANKINGFILTERMETHOD"))
                rs.FilterLimit = CInt(currSysGrp.GetInfoValue("RANKINGFILTERLIMIT"))
                rs.BarsRequired = CInt(currSysGrp.GetInfoValue("RANKINGBARSREQUIRED"))
                rs.Parms = currSysGrp.RankingParms

                '' get the number of bars required by the system group, using the key
                requireBars = CInt(currSysGrp.GetInfoValue("BARSREQUIRED"))
                iVolumeType = currSysGrp.VolumeType
                ''If any SystemGroup is Intraday then set IntradayTrading = True on Execution object
                If Not currSysGrp.IsDaily Then CurrentRecord.IntradayTrading = True

                '' add the actual record to the Exec_SystemGroup table
                iTotalIterations = iTotalIterations * AddExecSystemGroup(rConn, inst.SystemGroupId, inst.SystemGroupName, iCompressionID, _
                    inst.Minutes, requireBars, iSysGrpCount, iVolumeType, currSysGrp.MoneyManagementComponentID, execMMParams, rs, execRankingParams, currSysGrp.AssetClass)
                '' update our system group ID based flag with current ID
                iSysGrpID = inst.SystemGroupId

                '' save the system group parameters and return the number of resulting iterations
                iTotalIterations = iTotalIterations * AddExecSystemGroupInfo(rConn, currSysGrp, execParams)

                '' clear the arrays of reference instrument data
                aSGTradingInstruments = New List(Of Integer)
                aSGPriceIndex = New List(Of Integer)
                iSGInstrumentCount = 0

            End If
            '' add the price if we have the ID
            If inst.PriceID = 0 Then
                '' we have to look for the price based on instrumentID and compression and minutes
                Dim price As PriceRecord = priceDSP.PriceIdByCompression(inst.InstrumentID, inst.Compression, inst.Minutes, currSysGrp.VolumeType)
                If price.ID > 0 Then
                    '' we have it so set the inst.PriceID
                    inst.PriceID = price.ID
                End If
            End If

            ' Only priced instruments get a position, numbered from 1 within the group, so
            ' unpriced instruments leave no gap in the sequence.
            If inst.PriceID > 0 Then
                '' if we are here, we have the price so add it
                iSysGrpPos += 1
                ' Trading prices are written with the trading flag True and the session template
                ' for that price.
                AddExecSystemGroupPrices(rConn, inst.SystemGroupId, inst.PriceID, inst.InstrumentID, True, iSysGrpPos, currSysGrp.GetSessionsTemplateName(inst.PriceID))

                '' save the InstrumentID and price index just in case
                aSGTradingInstruments.Add(inst.InstrumentID)
                ' Records the position assigned above so reference instruments that are also
                ' traded can reuse it.
                aSGPriceIndex.Add(iSysGrpPos)
                iSGInstrumentCount += 1

            End If

        Next

        '' do the system groups reference instruments
        If iSysGrpID <> -1 Then
            AddExecSystemGroupReferenceInstruments(rConn, currSysGrp, priceDSP, iSGInstrumentCount, aSGTradingInstruments.ToArray(), aSGPriceIndex.ToArray(), iSysGrpPos)
        End If

        '' now update the Execution record with the iterations IN THE DATABASE
        CurrentRecord.Iterations = iTotalIterations
        ' Writes the total to the database as well as to the in-memory record, together with the
        ' intraday flag.
        UpdateExecPortfolio(rConn, iTotalIterations, CurrentRecord.IntradayTrading)

    End Sub

    ''' <summary>
    ''' Builds parallel arrays of instrument ID, price position, compression and minutes, starting
    ''' from the group's trading instruments. For each instrument-based reference whose trading
    ''' instrument belongs to the group, it reuses an existing price at the same interval or looks
    ''' up or creates one. New prices are added as non-trading prices at the next position, and a
    ''' reference link row is written. iSGPriceIdx is ByRef so new positions follow the caller's
    ''' last trading position.
    ''' </summary>
    Private Sub AddExecSystemGroupReferenceInstruments(ByVal rConn As SqlCeConnection, ByVal currSysGrp As dspSystemGroup, ByVal priceDSP As dspPrice, ByVal iSysGrpInstCount As Integer, ByVal iSysGrpInst As Integer(), ByVal iPriceIdx As Integer(), ByRef iSGPriceIdx As Integer)
        Dim price As PriceRecord = New PriceRecord
        Dim iSysGroupId As Integer = 0
        Dim sCompression As String = ""
        Dim iMinutes As Integer = 0
        Dim iSGInstCount As Integer = iSysGrpInstCount
        Dim iSGInst As Integer() = iSysGrpInst
        Dim iSGPriceIndex As Integer() = iPriceIdx
        Dim sSGCompression As String() = Nothing
        Dim iSGMinutes As Integer() = Nothing
        Dim iTradingPriceIdx As Integer = 0
        Dim sRefSGCompression As String = ""
        Dim iRefSGMinutes As Integer = 0

        ' A group that was never found writes no reference instruments.
        If currSysGrp Is Nothing Then Exit Sub
        '' here is where we will look for any Reference Instruments and get relevant prices
        '' if they exist in the main instrument array then get the index of the
        '' price for that instrument/compression/minutes combination
        '' if they do NOT exist in the main instrument array then add the price object
        '' to the database and append the instrument to the instrument array
        iSysGroupId = currSysGrp.DetailId
        sCompression = currSysGrp.Compression
        iMinutes = currSysGrp.IntraDayMinutes
        ' With no trading instruments the arrays start with 201 empty slots; loops are bounded by
        ' iSGInstCount, so unused slots are never read.
        If iSGInstCount = 0 Then
            ReDim iSGInst(200)
            ReDim iSGPriceIndex(200)
            ReDim sSGCompression(200)
            ReDim iSGMinutes(200)
        Else
            ' Trims the ID and position arrays to the count. The compression and minutes arrays
            ' are rebuilt, and every trading entry is assumed to use the group's default
            ' Compression and IntraDayMinutes.
            ReDim Preserve iSGInst(iSGInstCount - 1)
            ReDim Preserve iSGPriceIndex(iSGInstCount - 1)
            ReDim sSGCompression(iSGInstCount - 1)
            ReDim iSGMinutes(iSGInstCount - 1)

            For i As Integer = 0 To iSGInstCount - 1
                sSGCompression(i) = sCompression
                iSGMinutes(i) = iMinutes
            Next
        End If

        ''Check if there are Reference Instruments
        If currSysGrp.ReferenceSeries Is Nothing Then Exit Sub

        For Each rs As ReferenceSeriesRecord In currSysGrp.ReferenceSeries
            If rs.InstBasedReference Is Nothing Then Continue For

            For Each rif As InstrumentBasedReferenceInstrumentRecord In rs.InstBasedReference
                iTradingPriceIdx = 0
                ' A reference series can override the group's interval; otherwise it uses the
                ' group's compression and minutes.
                If rs.OverrideDefaultInterval Then
                    sRefSGCompression = GetCompressionFromID(rs.Compression)
                    iRefSGMinutes = rs.Minutes
                Else
                    sRefSGCompression = sCompression
                    iRefSGMinutes = iMinutes
                End If

                '' Note that for each rif, we need to know if the Trading Instrument has a prior array element watch data stream,
                '' but not necessarily with a data index equal to that of any of the rifs of the main Signal
                Dim bTradingPriceExists As Boolean = False

                ' One pass checks two things: whether the trading instrument is in the group, and
                ' whether the reference instrument already has a price at the same compression and
                ' minutes. The loop stops once both are found.
                For k As Integer = 0 To iSGInstCount - 1
                    If rif.TradingInstrumentID = iSGInst(k) Then bTradingPriceExists = True

                    If rif.ReferenceInstrumentID = iSGInst(k) And sRefSGCompression = sSGCompression(k) And iRefSGMinutes = iSGMinutes(k) Then
                        iTradingPriceIdx = iSGPriceIndex(k)
                    End If

                    If bTradingPriceExists And iTradingPriceIdx <> 0 Then Exit For
                Next

                ' References whose trading instrument is not among the group's priced instruments
                ' are skipped entirely.
                If bTradingPriceExists Then
                    If iTradingPriceIdx = 0 Then
                        '' we don't have the price yet so add it
                        price = priceDSP.PriceIdByCompression(rif.ReferenceInstrumentID, sRefSGCompression, iRefSGMinutes, currSysGrp.VolumeType)
                        ' A price ID of 0 means no stored price matches, so one is created
                        ' covering the execution's start and end dates.
                        If price.ID = 0 Then
                            price.ID = priceDSP.AddPrice(rif.ReferenceInstrumentID, CurrentRecord.StartDate, _
                                                      CurrentRecord.EndDate, GetCompressionIDFromName(sRefSGCompression), iRefSGMinutes, currSysGrp.VolumeType, True)
                        End If

                        If price.ID > 0 Then
                            ' New reference prices take the next position after the trading
                            ' prices; with three trading prices the first new reference gets 4.
                            iSGPriceIdx += 1
                            AddExecSystemGroupPrices(rConn, iSysGroupId, price.ID, rif.ReferenceInstrumentID, False, iSGPriceIdx, "")

                            ''Prepare for adding next Reference Instrument data to reference arrays
                            iTradingPriceIdx = iSGPriceIdx
                            iSGInstCount += 1
                            ' Grows all four arrays together once the count reaches their length.
                            ' ReDim Preserve to count plus 100 gives count plus 101 elements, so a
                            ' 201-slot array becomes 302.
                            If iSGInstCount >= iSGInst.Length Then
                                ReDim Preserve iSGInst(iSGInstCount + 100)
                                ReDim Preserve iSGPriceIndex(iSGInstCount + 100)
                                ReDim Preserve sSGCompression(iSGInstCount + 100)
                                ReDim Preserve iSGMinutes(iSGInstCount + 100)
                            End If

                            '' add the array element for the reference series
                            iSGInst(iSGInstCount - 1) = rif.ReferenceInstrumentID
                            iSGPriceIndex(iSGInstCount - 1) = iTradingPriceIdx
                            '' save the compression and minutes again
                            sSGCompression(iSGInstCount - 1) = sRefSGCompression
                            iSGMinutes(iSGInstCount - 1) = iRefSGMinutes
                        End If
                    End If

                    ' A position of 0 means no price could be found or created, so no reference
                    ' link is written. The link stores the series' raw Compression and Minutes
                    ' even when the override is off.
                    If iTradingPriceIdx <> 0 Then
                        AddExecStrategyGroupReferenceInstrument(rConn, iSysGroupId, rs.DataIndex, iTradingPriceIdx, rif.ReferenceInstrumentID, _
                                                                rif.TradingInstrumentID, rs.Compression, rs.Minutes, rs.OverrideDefaultInterval)
                    End If
                End If

            Next
        Next
    End Sub

#End Region

End Class
