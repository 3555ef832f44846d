Namespace Global.pmStruct.pmData

    ''' <summary>
    ''' One strategy (Strategy table with its component).
    ''' </summary>
    Public Structure StrategyRecord
        Public ID As Integer
        Public ComponentID As Integer
        Public Modified As Date
        Public Name As String
        Public Type As String
        Public Version As String
        Public Status As String
        Public EasyLanguage As String
        Public TradingDLLName As String
        Public TradingClass As String
        Public TradingClassDescription As String
        Public ELMoneyManagementDefined As Boolean
        Public Buy As Boolean
        Public Sell As Boolean
        Public SellShort As Boolean
        Public BuyCover As Boolean
        Public InputParameters As ParameterRecord()
    End Structure

    ''' <summary>
    ''' One strategy function (StrategyFunction table).
    ''' </summary>
    Public Structure StrategyFunctionRecord
        Public ID As Integer
        Public Name As String
        Public Type As String
        Public FunctionText As String
        Public Modified As Date
    End Structure

    ''' <summary>
    ''' One strategy group (SystemGroup table).
    ''' </summary>
    Public Structure SystemGroupRecord
        Public ID As Integer
        Public Name As String
        Public Modified As Date
        Public Compression As Integer
        Public CompressionName As String
        Public Minutes As Integer
        Public BarsRequired As Integer
        Public VolumeType As Integer
        Public AssetClass As Integer
        Public MoneyManagementComponentID As Integer
        Public RankingComponentID As Integer
        Public RankingCompression As Integer
        Public RankingMinuteBars As Integer
        Public RankingCalcCompression As Integer
        Public RankingCalcMinuteBars As Integer
        Public RankingFilterMethod As Integer
        Public RankingFilterLimit As Double
        Public RankingBarsRequired As Integer
        Public SessionStartTime As Integer
        Public SessionEndTime As Integer
    End Structure

    ''' <summary>
    ''' An additional data series of a strategy group.
    ''' </summary>
    Public Structure ReferenceSeriesRecord
        Public DataIndex As Integer
        Public RefInstrumentID As Integer
        Public RefInstrumentCategory As Integer
        Public RefPriceSourceID As Integer
        Public ReferenceSymbol As String
        Public UseTradingInstrument As Boolean
        Public OverrideDefaultInterval As Boolean
        Public Compression As Integer
        Public Minutes As Integer
        Public Undefined As Boolean
        Public InstBasedReference As InstrumentBasedReferenceInstrumentRecord()
    End Structure

    ''' <summary>
    ''' The reference instrument used for one trading instrument of a data series.
    ''' </summary>
    Public Structure InstrumentBasedReferenceInstrumentRecord
        Public TradingInstrumentID As Integer
        Public TradingSymbol As String
        Public ReferenceInstrumentID As Integer
        Public ReferenceInstrumentCategory As Integer
        Public ReferencePriceSource As Integer
        Public ReferenceSymbol As String
        Public UseDefault As Boolean
    End Structure

    ''' <summary>
    ''' The ranking component of a strategy group.
    ''' </summary>
    Public Structure RankingStrategy
        Public ComponentID As Integer
        Public DLLName As String
        Public DLLClass As String
        Public Compression As Integer
        Public MinuteBars As Integer
        Public CalcCompression As Integer
        Public CalcMinuteBars As Integer
        Public FilterMethod As Integer
        Public FilterLimit As Double
        Public BarsRequired As Integer
        Public Parms As ParameterRecord()
    End Structure

    ''' <summary>
    ''' One portfolio (Portfolio table).
    ''' </summary>
    Public Class PortfolioRecord
        Public ID As Integer
        Public Name As String
        Public Modified As Date
        Public LastProcessed As Date
        Public Currency As String
    End Class

    ''' <summary>
    ''' The allocation type of one strategy group in a portfolio.
    ''' </summary>
    Public Structure SystemGroupAllocationRecord
        Public SysGrpID As Integer
        Public AllocationType As Integer
        Public AllocationParms As ParameterRecord()
    End Structure

    ''' <summary>
    ''' A strategy parameter of a portfolio's strategy group.
    ''' </summary>
    Public Structure PortfolioParameterRecord
        Public SystemGroupId As Integer
        Public SystemGroupName As String
        Public StrategyInstanceId As Integer
        Public StrategyName As String
        Public Parm As ParameterRecord
    End Structure

    ''' <summary>
    ''' One parameter of a portfolio constraint.
    ''' </summary>
    Public Structure ConstraintParameterRecord
        Public Name As String
        Public Type As enumParamType
        Public Value As Double
    End Structure

    ''' <summary>
    ''' The portfolio stop component of a portfolio.
    ''' </summary>
    Public Class PortfolioStopStrategy
        Public ComponentID As Integer
        Public ComponentName As String
        Public ComponentDescr As String
        Public DLLName As String
        Public DLLClass As String
        Public Parms As ParameterRecord()
    End Class

End Namespace
