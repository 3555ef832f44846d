Namespace Global.pmStruct.pmData

    ''' <summary>
    ''' One execution (backtest run) of a portfolio (Execution table).
    ''' </summary>
    Public Structure ExecutionRecord
        ''' <summary>
        ''' ExecutionRecord is a value type, so assigning it copies every field and edits to a copy
        ''' never reach the original. A new instance starts with zero numbers, Nothing strings,
        ''' False flags and Date.MinValue dates.
        ''' </summary>
        Public ID As Integer
        Public Name As String
        Public Description As String
        Public Modified As Date
        Public PortfolioID As Integer
        Public Type As String
        Public InitialCapital As Double
        ''' <summary>
        ''' Nothing in this structure checks that StartDate comes before EndDate, so a range can be
        ''' stored reversed or left at Date.MinValue.
        ''' </summary>
        Public StartDate As Date
        Public EndDate As Date
        Public RiskFreeRate As Double
        Public UseAllAvailableDates As Boolean
        Public Locked As Boolean
        Public Objective As String
        Public CustomObjective As String
        Public CustomObjectiveID As Integer
        Public BacktestPeriod As Integer
        Public TradePeriod As Integer
        Public DateRangeType As Integer
        Public NumberOfPeriods As Integer
        ''' <summary>
        ''' The XML is held as plain text; nothing here parses or validates it.
        ''' </summary>
        Public PortfolioXML As String
        Public IntradayTrading As Boolean
        Public CurrencyName As String
        Public CurrencySymbol As String
        Public CurrencyFormat As String
        Public CommissionDesc As String
        Public SlippageDesc As String
        Public ExcludedInstrumentsDesc As String
        ''' <summary>
        ''' ResultsSaved defaults to False in a new record until it is set.
        ''' </summary>
        Public ResultsSaved As Boolean
        Public Iterations As Integer
    End Structure

    ''' <summary>
    ''' The portfolio settings copied into a results database.
    ''' </summary>
    Public Structure PortfolioExecutionRecord
        ''' <summary>
        ''' Several fields carry the same meaning as ExecutionRecord fields under other names, such
        ''' as NumPeriods for NumberOfPeriods, InitCapital for InitialCapital and
        ''' ParameterIterations for Iterations. No conversion between the two is declared, so code
        ''' moving values between them must map each field by hand.
        ''' </summary>
        Public PortfolioID As Integer
        Public Name As String
        Public BaseCurrency As String
        Public CurrencySymbol As String
        Public CurrencyFormat As String
        Public StartDate As Date
        Public DateRangeType As Integer
        Public NumPeriods As Integer
        Public EndDate As Date
        Public InitCapital As Double
        Public RiskFreeRate As Double
        ''' <summary>
        ''' SharpePeriod is text, while DateRangeType, BacktestPeriod and TradePeriod are stored as
        ''' numbers.
        ''' </summary>
        Public SharpePeriod As String
        Public ParameterIterations As Integer
        Public BacktestPeriod As Integer
        Public TradePeriod As Integer
        Public Objective As String
        Public CustomObjectiveID As Integer
        Public IntradayTrading As Boolean
        Public CommissionDesc As String
        Public SlippageDesc As String
        Public ResultsSaved As Boolean
    End Structure

    ''' <summary>
    ''' A strategy group as copied into a results database.
    ''' </summary>
    Public Structure ExecSystemGroup
        ''' <summary>
        ''' Assigning this structure copies only the references held in RankingParms,
        ''' MoneyManagementParms and RefSeries, so the copy and the original share those
        ''' collections. All three are Nothing until assigned.
        ''' </summary>
        Public SystemGroupID As Integer
        Public SGName As String
        Public DataCompression As Integer
        Public BarInterval As Integer
        Public BarsRequired As Integer
        Public AssetClass As Integer
        Public VolumeType As Integer
        Public MoneyManagementComponentID As Integer
        Public RankingComponentID As Integer
        Public RankingCompression As Integer
        Public RankingMinuteBars As Integer
        Public RankingCalcCompression As Integer
        Public RankingCalcMinuteBars As Integer
        Public RankingFilterMethod As Integer
        Public RankingFilterLimit As Double
        Public RankingBarsRequired As Integer
        ''' <summary>
        ''' RankingParms is a fixed-size array, while MoneyManagementParms is a growable List.
        ''' Adding a ranking parameter therefore needs a new or resized array, whereas money
        ''' management parameters can simply be appended.
        ''' </summary>
        Public RankingParms As ParameterRecord()
        Public MoneyManagementParms As List(Of ParameterRecord)
        Public RefSeries As SystemGroupReferenceSeries()
    End Structure

    ''' <summary>
    ''' The price series of one instrument of a strategy group.
    ''' </summary>
    Public Structure SystemGroupPriceIDS
        ''' <summary>
        ''' Each field is a plain ID that starts at zero; the structure holds no link to the records
        ''' those IDs point to.
        ''' </summary>
        Public SystemGroupID As Integer
        Public PriceID As Integer
        Public InstrumentID As Integer
    End Structure

    ''' <summary>
    ''' One bar date of a portfolio's bar calendar.
    ''' </summary>
    Public Structure SystemGroupPriceBarDates
        ''' <summary>
        ''' BarDate defaults to Date.MinValue when a bar is created without a date.
        ''' </summary>
        Public PortBarID As Integer
        Public BarDate As Date
    End Structure

    ''' <summary>
    ''' One price bar of a strategy group's instrument.
    ''' </summary>
    Public Structure SystemGroupPBar
        ''' <summary>
        ''' IsMissing defaults to False, so a newly created bar counts as present, with all prices
        ''' and volume at zero, until the flag is set.
        ''' </summary>
        Public IsMissing As Boolean
        Public Open As Double
        Public High As Double
        Public Low As Double
        Public Close As Double
        Public Volume As Double
        Public OpenInterest As Double
    End Structure

    ''' <summary>
    ''' A strategy instance of a strategy group, as run.
    ''' </summary>
    Public Structure SystemGroupStrategy
        ''' <summary>
        ''' Parameters is Nothing until a list is assigned. A copy of this structure shares that
        ''' list, so adding a parameter through the copy also changes the original.
        ''' </summary>
        Public SystemGroupId As Integer
        Public StrategyInstId As Integer
        Public Name As String
        Public Modified As Date
        Public StrategyType As String
        Public StrategyVersion As String
        Public StrategyText As String
        Public StrategyDLLName As String
        Public StrategyDLLClass As String
        Public Parameters As List(Of SystemGroupStrategyParameter)
    End Structure

    ''' <summary>
    ''' One parameter of a strategy instance, as run.
    ''' </summary>
    Public Structure SystemGroupStrategyParameter
        ''' <summary>
        ''' InstanceValue is kept as text, while the range bounds and step are Doubles, so comparing
        ''' the instance value with its range needs a conversion first.
        ''' </summary>
        Public Name As String
        Public Descr As String
        Public ParamType As Integer
        ''' <summary>
        ''' Ranged defaults to False, and MinValue, MaxValue and ParmStep default to zero.
        ''' </summary>
        Public Ranged As Boolean
        Public MinValue As Double
        Public MaxValue As Double
        Public ParmStep As Double
        Public InstanceValue As String
        Public Iterations As Integer
    End Structure

    ''' <summary>
    ''' An additional data series of a strategy group, per trading instrument.
    ''' </summary>
    Public Structure SystemGroupReferenceSeries
        ''' <summary>
        ''' All four array fields are Nothing until assigned, and copying the structure shares the
        ''' arrays instead of duplicating them.
        ''' </summary>
        Public DataIndex As Integer
        Public OverrideDefaultInterval As Boolean
        ''' <summary>
        ''' Nothing in the structure ties the lengths of these arrays together, so code that reads
        ''' them by a common index must first check that they match.
        ''' </summary>
        Public TradingInstrumentID As Integer()
        Public PriceID As Integer()
        Public CompressionID As Integer()
        Public Minutes As Integer()
    End Structure

    ''' <summary>
    ''' One parameter varied by a portfolio optimization.
    ''' </summary>
    Public Structure PortfolioOptimizationParameter
        ''' <summary>
        ''' SystemGroupIDX and SystemGroupStrategyIDX are plain integers that start at zero; nothing
        ''' here checks them against any collection.
        ''' </summary>
        Public SystemGroupIDX As Integer
        Public SystemGroupStrategyIDX As Integer
        Public PortParameterType As enumPortfolioParameterType
        Public PName As String
        Public ParamType As Integer
        Public MinValue As Double
        Public MaxValue As Double
        Public ParmStep As Double
        ''' <summary>
        ''' CurrentValue and CurrentIteration are mutable state inside a value type. Changing them
        ''' on an element taken from a List or a For Each loop changes only a copy, so the structure
        ''' must be written back for the change to stick.
        ''' </summary>
        Public CurrentValue As Double
        Public Iterations As Integer
        Public CurrentIteration As Integer
    End Structure

    ''' <summary>
    ''' One trade of a trade stream (.tlf) file.
    ''' </summary>
    Public Structure TradeRecord
        ''' <summary>
        ''' TradeRecord holds 41 fields, and every assignment or ByVal pass copies all of them.
        ''' </summary>
        Public TradeNumber As Integer
        Public TradeDate As Date
        Public SignalDate As Date
        Public Symbol As String
        Public InstrumentCat As Integer
        Public AssetClass As Integer
        Public TradeTypeDesc As String
        Public Type As TradeType
        ''' <summary>
        ''' IsExit defaults to False, so a record read or built without setting it counts as a
        ''' non-exit.
        ''' </summary>
        Public IsExit As Boolean
        Public Price As Double
        Public Contracts As Double
        Public Commissions As Double
        Public Profit As Double
        Public PercentProfit As Double
        Public BarsInTrade As Integer
        Public StrategyName As String
        Public SubStrategy As String
        Public WinLoss As String
        Public Efficiency As Double
        Public EntryEfficiency As Double
        Public ExitEfficiency As Double
        Public DrawDown As Double
        Public DrawdownPct As Double
        Public Runup As Double
        Public RunupPct As Double
        Public HighPrice As Double
        Public LowPrice As Double
        Public OpenPrice As Double
        Public InstrumentID As Integer
        ''' <summary>
        ''' TimeInTrade defaults to TimeSpan.Zero, while BarsInTrade counts separately as an
        ''' Integer.
        ''' </summary>
        Public TimeInTrade As TimeSpan
        ''' <summary>
        ''' The four drawdown and runup dates stay at Date.MinValue unless they are assigned.
        ''' </summary>
        Public DrawdownDate As Date
        Public DrawdownPctDate As Date
        Public RunupDate As Date
        Public RunupPctDate As Date
        Public MoneyManagementType As String
        Public MoneyManagement As String
        Public Constraint As String
        Public GroupIndex As Integer
        Public StrategyIndex As Integer
        Public RollAmount As Double
        Public PositionID As Integer
    End Structure

    ''' <summary>
    ''' One entry of a trade stream index file.
    ''' </summary>
    Public Structure TradeFileIndex
        ''' <summary>
        ''' RecPos is a 64-bit Long, unlike the Integer fields beside it, so it can hold values
        ''' beyond the Int32 range.
        ''' </summary>
        Public RecPos As Long
        Public PositionID As Integer
        Public InstrumentID As Integer
    End Structure

    ''' <summary>
    ''' One analysis of an execution (Analysis table).
    ''' </summary>
    Public Structure AnalysisRecord
        ''' <summary>
        ''' A new AnalysisRecord has zero statistics, so a zero TotalReturn or Sharpe cannot be told
        ''' apart from one that was never filled in.
        ''' </summary>
        Public ID As Integer
        Public ExecutionID As Integer
        Public Name As String
        Public Description As String
        Public Parameters As String
        Public MMParameters As String
        Public CurrencyName As String
        Public CurrencySymbol As String
        Public CurrencyFormat As String
        Public CustomResultName As String
        Public Modified As Date
        ''' <summary>
        ''' LastBarDate and Modified default to Date.MinValue until they are set.
        ''' </summary>
        Public LastBarDate As Date
        Public InitialCapital As Double
        Public TotalReturn As Double
        Public AvgTrade As Double
        Public AvgDrawdown As Double
        Public MaxDrawdown As Double
        Public Sharpe As Double
        Public Kratio As Double
        Public CustomResult As Double
        Public NumTrades As Integer
        Public IntradayTrading As Boolean
        ''' <summary>
        ''' UsesSecondsBars and IntradayTrading are separate flags that both default to False.
        ''' </summary>
        Public UsesSecondsBars As Boolean
    End Structure

    ''' <summary>
    ''' Trade statistics of one instrument (.trf file); fields in file order.
    ''' </summary>
    Public Structure TradeResultRecord
        ''' <summary>
        ''' Int32 is the same type as Integer, so these fields behave exactly like the Integer
        ''' fields in the other structures.
        ''' </summary>
        Public InstrumentID As Int32
        Public Symbol As String
        Public AverageTrade As Double
        Public AverageTradeBars As Double
        ''' <summary>
        ''' The three average-time fields are TimeSpans that default to TimeSpan.Zero, while
        ''' AverageTradeBars counts in bars as a Double.
        ''' </summary>
        Public AverageTradeTime As TimeSpan
        Public AverageWinTradeTime As TimeSpan
        Public AverageLoseTradeTime As TimeSpan
        Public AverageTradePercent As Double
        Public MaxConsecutiveLosers As Int32
        Public MaxConsecutiveWinners As Int32
        Public NumLosingTrades As Int32
        Public NumWinningTrades As Int32
        Public MaxLoss As Double
        Public MaxWin As Double
        Public MaxWinPct As Double
        Public MaxLossPct As Double
        Public NetProfit As Double
        Public PercentProfitable As Double
        Public ProfitFactor As Double
        Public StdDevTrade As Double
        Public StdDevTradePct As Double
        Public SumTradePercent As Double
        Public GrossLoss As Double
        Public GrossProfit As Double
        Public NumTrades As Int32
        Public WinLossRatio As Double
        Public CommissionPaid As Double
        Public CommissionPaidOnFutures As Double
        Public CommissionPaidOnEquities As Double
        Public CommissionPaidOnCurrencies As Double
        Public OpenPositionGrossProfit As Double
        Public OpenPositionGrossLoss As Double
        Public OpenPositionProfit As Double
        Public MaxTradeRunup As Double
        ''' <summary>
        ''' Each date beside a maximum runup or drawdown stays at Date.MinValue unless it is
        ''' assigned.
        ''' </summary>
        Public MaxTradeRunupDate As Date
        Public MaxTradeRunupPct As Double
        Public MaxTradeRunupPctDate As Date
        Public MaxTradeDrawdown As Double
        Public MaxTradeDrawdownDate As Date
        Public MaxTradeDrawdownPct As Double
        Public MaxTradeDrawdownPctDate As Date
        Public AverageTradeRunup As Double
        Public AverageTradeRunupPct As Double
        Public AverageTradeDrawdown As Double
        Public AverageTradeDrawdownPct As Double
        Public StdDevTradeRunup As Double
        Public StdDevTradeRunupPct As Double
        Public StdDevTradeDrawdown As Double
        Public StdDevTradeDrawdownPct As Double
        Public AverageTotalEfficiency As Double
        Public StdDevTotalEfficiency As Double
        Public AverageEntryEfficiency As Double
        Public StdDevEntryEfficiency As Double
        Public AverageExitEfficiency As Double
        Public StdDevExitEfficiency As Double
    End Structure

    ''' <summary>
    ''' Equity statistics of one period length.
    ''' </summary>
    Public Structure PeriodResult
        ''' <summary>
        ''' All four statistics default to zero in a new instance.
        ''' </summary>
        Public AvgEquityDrawdown As Double
        Public MaxEquityDrawdown As Double
        Public SharpeRatio As Double
        Public KRatio As Double
    End Structure

    ''' <summary>
    ''' One line of a trace log.
    ''' </summary>
    Public Structure TraceLogRecord
        ''' <summary>
        ''' Both context IDs default to zero, and LogString defaults to Nothing.
        ''' </summary>
        Public ContextID As Int32
        Public Context2ID As Int32
        Public BarDate As Date
        Public LogString As String
    End Structure

    ''' <summary>
    ''' Helpers for parameter types.
    ''' </summary>
    Public Module ParameterTypes

        ''' <summary>
        ''' The number stored for a parameter type.
        ''' </summary>
        Public Function ParameterTypeToInt(ByVal theType As enumParamType) As Integer
            ' CInt on an enumeration value yields its underlying number, so the stored number
            ' follows the enumeration's declared values and changes if those members are
            ' renumbered.
            Return CInt(theType)
        End Function

    End Module

End Namespace
