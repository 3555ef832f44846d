-- Schema of pmResultDBTemplate.sdf, copied to Results\pexResultDB<executionID>.sdf for each run.
-- Holds the run setup written by dspExecution.PrepareExecution and the analyses dspAnalysis saves.
GO
CREATE TABLE [Portfolio] (
    [PortfolioId] int NOT NULL,
    [Name] nvarchar(100),
    [Modified] datetime,
    [Currency] nvarchar(10),
    [CurrencySymbol] nvarchar(5),
    [CurrencyFormat] nvarchar(25),
    [StartDate] datetime,
    [DateRangeType] int,
    [NumPeriods] int,
    [EndDate] datetime,
    [InitCapital] float,
    [RiskFreeRate] float,
    [SharpePeriod] nvarchar(20),
    [ParameterIterations] int,
    [WFBacktestPeriod] int,
    [WFTradePeriod] int,
    [WalkForwardObjective] nvarchar(20),
    [WFCustomObjectiveID] int,
    [IntradayTrading] bit,
    [CommissionDesc] nvarchar(500),
    [SlippageDesc] nvarchar(500),
    [ResultsSaved] bit,
    PRIMARY KEY ([PortfolioId])
)
GO
CREATE TABLE [Portfolio_Constraint] (
    [PortfolioID] int NOT NULL,
    [ConstraintType] int NOT NULL
)
GO
CREATE TABLE [Portfolio_ConstraintParameter] (
    [PortfolioID] int NOT NULL,
    [ConstraintType] int NOT NULL,
    [Name] nvarchar(100),
    [Descr] nvarchar(100),
    [ParamType] int,
    [Ranged] bit,
    [MinValue] float,
    [MaxValue] float,
    [Step] float,
    [ParamValue] nvarchar(100),
    [Iterations] int
)
GO
CREATE TABLE [Portfolio_Stop] (
    [PortfolioID] int NOT NULL,
    [ComponentID] int NOT NULL,
    [ComponentName] nvarchar(100),
    [DLLName] nvarchar(256),
    [DLLClass] nvarchar(50),
    [ComponentDescr] nvarchar(100),
    PRIMARY KEY ([PortfolioID], [ComponentID])
)
GO
CREATE TABLE [Portfolio_StopParameter] (
    [PortfolioID] int NOT NULL,
    [ComponentID] int NOT NULL,
    [Name] nvarchar(100),
    [Descr] nvarchar(100),
    [ParamType] int,
    [Ranged] bit,
    [MinValue] float,
    [MaxValue] float,
    [Step] float,
    [ParamValue] nvarchar(100),
    [Iterations] int
)
GO
CREATE TABLE [Portfolio_SystemGroup_AllocationType] (
    [PortfolioID] int NOT NULL,
    [SystemGroupId] int NOT NULL,
    [AllocationType] int NOT NULL,
    PRIMARY KEY ([PortfolioID], [SystemGroupId])
)
GO
CREATE TABLE [Portfolio_SystemGroup_AllocationType_Parameter] (
    [PortfolioID] int NOT NULL,
    [SystemGroupId] int NOT NULL,
    [AllocationType] int NOT NULL,
    [Name] nvarchar(100),
    [Descr] nvarchar(100),
    [ParamType] int,
    [DefaultValue] nvarchar(100),
    [InstanceValue] nvarchar(100)
)
GO
CREATE TABLE [SystemGroups] (
    [SystemGroupID] int NOT NULL,
    [SGName] nvarchar(100),
    [DataCompression] int,
    [BarInterval] int,
    [BarsRequired] int,
    [TradingOrder] int,
    [VolumeType] int,
    [RankingComponentID] int,
    [RankingCompression] int,
    [RankingMinuteBars] int,
    [RankingCalcCompression] int,
    [RankingCalcMinuteBars] int,
    [RankingFilterMethod] int,
    [RankingFilterLimit] int,
    [RankingBarsRequired] int,
    [AssetClass] int,
    [MoneyManagementComponentID] int,
    PRIMARY KEY ([SystemGroupID])
)
GO
CREATE TABLE [SystemGroup_RankingParameter] (
    [SystemGroupId] int NOT NULL,
    [Name] nvarchar(100),
    [Descr] nvarchar(100),
    [ParamType] int,
    [Ranged] bit,
    [MinValue] float,
    [MaxValue] float,
    [Step] float,
    [ParamValue] nvarchar(100),
    [Iterations] int
)
GO
CREATE TABLE [StrategyGroup_MMParameter] (
    [StrategyGroupId] int NOT NULL,
    [Name] nvarchar(100),
    [Descr] nvarchar(100),
    [ParamType] int,
    [Ranged] bit,
    [MinValue] float,
    [MaxValue] float,
    [Step] float,
    [InstanceValue] nvarchar(100),
    [Iterations] int
)
GO
CREATE TABLE [StrategyGroup_Config] (
    [StrategyGroupID] int NOT NULL,
    [ConfigKey] nvarchar(50) NOT NULL,
    [ConfigValue] nvarchar(200),
    PRIMARY KEY ([StrategyGroupID], [ConfigKey])
)
GO
CREATE TABLE [StrategyGroup_ReferenceInstrument] (
    [StrategyGroupID] int NOT NULL,
    [DataIndex] int NOT NULL,
    [PriceID] int,
    [ReferenceInstrumentID] int,
    [TradingInstrumentID] int,
    [CompressionID] int,
    [Minutes] int,
    [OverrideDefaultInterval] bit
)
GO
CREATE TABLE [SystemGroupStrategy] (
    [SystemGroupID] int NOT NULL,
    [StrategyInstID] int NOT NULL,
    [Name] nvarchar(100),
    [Modified] datetime,
    [StrategyType] nvarchar(50),
    [StrategyVersion] nvarchar(20),
    [StrategyText] ntext,
    [StrategyDLLName] nvarchar(256),
    [StrategyDLLClass] nvarchar(50),
    [MMType] int,
    [ProcessOrder] int
)
GO
CREATE TABLE [SystemGroupStrategyParameter] (
    [SysGrpStratParmID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SystemGroupID] int NOT NULL,
    [StrategyInstanceID] int NOT NULL,
    [Name] nvarchar(100),
    [Descr] nvarchar(100),
    [ParamType] int,
    [Ranged] bit,
    [MinValue] float,
    [MaxValue] float,
    [Step] float,
    [InstanceValue] nvarchar(100),
    [Iterations] int
)
GO
CREATE TABLE [SystemGroupPrices] (
    [SystemGroupID] int NOT NULL,
    [PriceID] int NOT NULL,
    [InstrumentID] int NOT NULL,
    [PriceIdx] int NOT NULL
)
GO
CREATE TABLE [SystemGroupTradingInstruments] (
    [SystemGroupID] int NOT NULL,
    [SystemGroupTradingInstIDX] int NOT NULL,
    [PriceID] int NOT NULL,
    [SessionName] nvarchar(100)
)
GO
CREATE TABLE [ConversionRate] (
    [ID] int NOT NULL,
    [ExchangeCurrency] nvarchar(10),
    [BaseCurrency] nvarchar(10),
    [IsDaily] bit NOT NULL,
    [InversePrice1] bit,
    [InstrumentID1] int,
    [Symbol1] nvarchar(100),
    [PriceID1] int,
    [InstrumentAskID1] int,
    [SymbolAsk1] nvarchar(100),
    [PriceAskID1] int,
    [InversePrice2] bit,
    [InstrumentID2] int,
    [Symbol2] nvarchar(100),
    [PriceID2] int,
    [InstrumentAskID2] int,
    [SymbolAsk2] nvarchar(100),
    [PriceAskID2] int,
    PRIMARY KEY ([ID], [IsDaily])
)
GO
CREATE TABLE [RollRates] (
    [RollRateID] int NOT NULL,
    [Symbol] nvarchar(100)
)
GO
CREATE TABLE [Instrument] (
    [InstrumentID] int NOT NULL,
    [Symbol] nvarchar(100),
    [SymbolRoot] nvarchar(100),
    [Description] nvarchar(100),
    [Exchange] nvarchar(20),
    [InstrumentCategory] int,
    [AssetClass] int,
    [PointValue] float,
    [MinMove] float,
    [Margin] float,
    [MarginType] int,
    [InvestmentType] int,
    [BaseCurrency] nvarchar(10),
    [ConversionRateID] int,
    [UseCommissionDefaults] bit,
    [CommissionMethod] int,
    [CommissionAmount] float,
    [CommissionPercent] float,
    [CommissionBasisPoints] float,
    [UseSlippageDefaults] bit,
    [SlippageContractAmount] float,
    [SlippageTradeAmount] float,
    [SlippageTickMove] float,
    [SlippageBasisPoints] float,
    [SessionStartTime] int,
    [SessionEndTime] int,
    [RegularSession] nvarchar(300),
    [DisplayType] int,
    PRIMARY KEY ([InstrumentID])
)
GO
CREATE TABLE [Bars] (
    [BarID] int NOT NULL,
    [BarDate] datetime NOT NULL,
    PRIMARY KEY ([BarID])
)
GO
CREATE TABLE [SystemGroupBars] (
    [SystemGroupID] int NOT NULL,
    [SystemGroupBarID] int NOT NULL,
    [BarID] int NOT NULL,
    PRIMARY KEY ([SystemGroupID], [SystemGroupBarID])
)
GO
CREATE TABLE [SystemGroupPriceBars] (
    [SystemGroupID] int NOT NULL,
    [SystemGroupBarID] int NOT NULL,
    [PriceID] int NOT NULL,
    [OpenPrice] float,
    [HighPrice] float,
    [LowPrice] float,
    [ClosePrice] float,
    [Volume] float,
    [OpenInterest] float
)
GO
CREATE TABLE [TraceLog] (
    [AnalysisID] int NOT NULL,
    [LogContextID] int,
    [LogContext2ID] int,
    [LogTypeID] int,
    [LogText] ntext
)
GO
CREATE TABLE [WalkForwardBacktestResults] (
    [WFBacktestPeriodID] int NOT NULL,
    [WFIteration] int NOT NULL
)
GO
CREATE TABLE [WalkForwardTradingSettings] (
    [WFPeriodID] int NOT NULL,
    [PeriodStartDate] datetime,
    [PeriodEndDate] datetime,
    [ParmSettings] nvarchar(1024)
)
GO
CREATE TABLE [Analysis] (
    [ID] int NOT NULL,
    [Modified] datetime,
    [Name] nvarchar(250),
    [ExecutionID] int,
    [TotalReturn] float,
    [NumTrades] int,
    [AvgTrade] float,
    [AvgDrawdown] float,
    [MaxDrawdown] float,
    [Sharpe] float,
    [KRatio] float,
    [Description] nvarchar(200),
    [Parameters] nvarchar(4000),
    [MMParameters] nvarchar(4000),
    [LastBarDate] datetime,
    [CustomResultName] nvarchar(100),
    [CustomResult] float,
    PRIMARY KEY ([ID])
)
GO
CREATE TABLE [ResultsTables] (
    [AnalysisID] int NOT NULL,
    [TableName] nvarchar(50) NOT NULL,
    [ResultsXML] ntext,
    PRIMARY KEY ([AnalysisID], [TableName])
)
GO
CREATE TABLE [Settings] (
    [SettingsRowID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AnalysisID] int NOT NULL,
    [Name] nvarchar(50),
    [Value] nvarchar(255)
)
GO
CREATE TABLE [Position] (
    [AnalysisID] int NOT NULL,
    [Symbol] nvarchar(50),
    [InstrumentID] int,
    [EntryDate] datetime,
    [ExitDate] datetime,
    [OpenProfit] float,
    [IsOpen] bit,
    [Type] nvarchar(50),
    [Price] float,
    [Quantity] float,
    [Strategy] nvarchar(100),
    [Group] nvarchar(100),
    [CurrentDate] datetime,
    [CurrentPrice] float,
    [RollAmount] float
)
GO
CREATE TABLE [Runup] (
    [AnalysisID] int NOT NULL,
    [StartDate] datetime,
    [EndDate] datetime,
    [RecoveryDate] datetime,
    [High] float,
    [Low] float
)
GO
CREATE TABLE [Drawdown] (
    [AnalysisID] int NOT NULL,
    [StartDate] datetime,
    [EndDate] datetime,
    [RecoveryDate] datetime,
    [High] float,
    [Low] float
)
GO
CREATE TABLE [Activity] (
    [AnalysisID] int NOT NULL,
    [InstrumentID] int,
    [Description] nvarchar(200),
    [ActivityType] nvarchar(50),
    [Symbol] nvarchar(20),
    [SystemGroupName] nvarchar(50),
    [Price] float,
    [Quantity] float,
    [SubStrategy] nvarchar(50),
    [Interval] nvarchar(50),
    [StrategyName] nvarchar(50),
    [Reason] nvarchar(50),
    [ActionDate] datetime
)
GO
CREATE TABLE [Orders] (
    [AnalysisID] int NOT NULL,
    [InstrumentID] int,
    [Description] nvarchar(200),
    [ActivityType] nvarchar(50),
    [Symbol] nvarchar(20),
    [SystemGroupName] nvarchar(50),
    [Price] float,
    [Quantity] float,
    [Interval] nvarchar(50),
    [SignalName] nvarchar(50),
    [ActionDate] datetime
)
GO
CREATE TABLE [ResultData] (
    [AnalysisID] int NOT NULL,
    [DataTypeID] int NOT NULL,
    [EntityID] int NOT NULL,
    [DataVersionID] int NOT NULL,
    [ResData] image
)
GO
CREATE TABLE [EquityCurve] (
    [AnalysisID] int NOT NULL
)
GO
CREATE TABLE [Trades] (
    [AnalysisID] int NOT NULL
)
GO
