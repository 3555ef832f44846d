Namespace Global.pmStruct.pmData

    ''' <summary>
    ''' Bar compressions; the numbers are the Id column of config_Compression. Several name sets
    ''' share one number; the member order makes ToString give Tick, Min, Daily, Weekly, Monthly
    ''' and Sec (the names dspBase.GetCompressionFromID uses).
    ''' </summary>
    Public Enum enumCompressionTypes
        eTickByTick = 0
        eTick = 1
        Ticks = 1
        _TYPE_TICK = 1
        None = 1
        Tick = 1
        Minute = 2
        eMinute = 2
        Min = 2
        Minutes = 2
        _TYPE_MINUTE = 2
        eDaily = 3
        Daily = 3
        DAY = 3
        _TYPE_DAY = 3
        EndOfDay = 3
        eWeekly = 4
        Weekly = 4
        _TYPE_WEEK = 4
        Monthly = 5
        Second = 6
        eSecond = 6
        Sec = 6
        Seconds = 6
        IntraDay = 7
        Hourly = 8
    End Enum

    ''' <summary>
    ''' Asset classes as stored in SystemGroup.AssetClass and CommissionSlippage.CSCategory.
    ''' </summary>
    Public Enum enumAssetClass
        Futures = 1
        Forex = 2
        Equities_Stock = 3
    End Enum

    ''' <summary>
    ''' Asset classes of an instrument record; NotSet until a category gives one.
    ''' </summary>
    Public Enum FutureAssetTypes
        NotSet = 0
        Futures = 1
        Currencies = 2
        Stocks = 3
    End Enum

    ''' <summary>
    ''' Asset classes of a strategy group.
    ''' </summary>
    Public Enum AssetType
        Futures = 1
        Forex = 2
    End Enum

    ''' <summary>
    ''' Asset classification of an instrument (its CSCategory); Cash is a currency.
    ''' </summary>
    Public Enum AssetClassification
        Cash = 2
    End Enum

    ''' <summary>
    ''' Commission/slippage categories (CommissionSlippage.CSCategory).
    ''' </summary>
    Public Enum enumCSCategory
        Future = 1
        Currency = 2
        Stock = 3
    End Enum

    ''' <summary>
    ''' Compression IDs of a strategy group.
    ''' </summary>
    Public Enum CompressionType
        TICK = 1
        MINUTE = 2
        DAILY = 3
        WEEKLY = 4
        SECOND = 6
    End Enum

    ''' <summary>
    ''' Parameter types as stored in the ParamType columns; the numbers run from 1 without gaps.
    ''' </summary>
    Public Enum enumParamType
        IntValue = 1
        exNumeric = 1
        eParamNumeric = 1
        ParamTypeDouble = 1
        StringValue = 2
        exCharacter = 2
        eParamString = 2
        BoolValue = 3
        exTrueFalse = 3
        eParamBoolean = 3
        Session = 4
        exExpression = 4
        KeyValue = 5
        Ansistring = 6
    End Enum

    ''' <summary>
    ''' Commission methods (CommissionSlippage.CommissionMethod).
    ''' </summary>
    Public Enum enumCommissionMethod
        cmPerContract = 0
        cmPerTrade = 1
    End Enum

    ''' <summary>
    ''' Strategy types (Strategy.[Type]); the numbers run from 1 without gaps.
    ''' </summary>
    Public Enum enumStrategyType
        eNET = 1
        EasyLanguage = 2
        ELEasyLanguage = 3
    End Enum

    ''' <summary>
    ''' Component types (config_ComponentType.ComponentTypeID).
    ''' </summary>
    Public Enum enumComponentType
        eStrategy = 1
        eEntryRankingMethod = 11
        eProfitReversal = 12
        ePortfolioSizingMethod = 13
        eStrategyInstanceSizingMethod = 14
        eEasyLanguageMoneyManagement = 21
        ePortfolioStop = 22
        eMoneyManagement = 24
        eAllocationType = 25
        ePriceSource = 50
    End Enum

    ''' <summary>
    ''' Money management types of a strategy instance (StrategyInstance.MMType).
    ''' </summary>
    Public Enum enumMMType
        None = 0
    End Enum

    ''' <summary>
    ''' Volume types of a price series (Price.VolumeType): 1 trade volume, 2 tick count.
    ''' </summary>
    Public Enum enumVolumeType
        Shares = 1
        Consolidated = 1
        UpDown = 1
        Trades = 2
        UpTicks_DownTicks = 2
    End Enum

    ''' <summary>
    ''' Product editions.
    ''' </summary>
    Public Enum enumProductId
        ePMTradeSim = 1
        ePMTrading = 2
    End Enum

    ''' <summary>
    ''' Market-data product IDs of the entitlement check.
    ''' </summary>
    Public Enum ProductId
        ProSystem = 1
        EasyLanguage = 17
    End Enum

    ''' <summary>
    ''' Price sources known by ID (PriceSources.PriceSourceID).
    ''' </summary>
    Public Enum KnownPriceSources
        TradeStation_PriceSource_id = 1
    End Enum

    ''' <summary>
    ''' Instrument list types (InstrumentList.ILType).
    ''' </summary>
    Public Enum eInstrumentListType
        Manual = 0
        Custom = 1
    End Enum

    ''' <summary>
    ''' Portfolio constraint types.
    ''' </summary>
    Public Enum enumConstraintType
        None = 0
        MaximumPositiveToEquity
        MaximumPositiveToFixedCapital
        MarginToEquity
        MarginToFixedCapital
        PositionLimit
        NetOpenPositionToEquity
        NetOpenPositionToFixedCapital
        ShortPosConstraint
        ShortPosConstraintFixedCap
        GrossOpenToEquity
        GrossOpenToFixedCapital
        MaxPositionPerSymbol
    End Enum

    ''' <summary>
    ''' Execution (analysis run) types.
    ''' </summary>
    Public Enum AnalysisType
        Price = 0
        WalkForward = 1
        Optimization = 2
        GeneticAlgorithm = 3
    End Enum

    ''' <summary>
    ''' Walk-forward objectives.
    ''' </summary>
    Public Enum enumWalkForwardObjectiveType
        enumByTotalReturn = 0
    End Enum

    ''' <summary>
    ''' Kinds of portfolio optimization parameters.
    ''' </summary>
    Public Enum enumPortfolioParameterType
        SystemGroupParam = 0
        MoneyManagementParam = 1
        SystemGroupRankParam = 2
        PortfolioStopParam = 3
        PortfolioConstraintParam = 4
    End Enum

    ''' <summary>
    ''' Trade directions of a trade record.
    ''' </summary>
    Public Enum TradeType
        LongEntry = 0
        LongExit = 1
        ShortEntry = 2
        ShortExit = 3
    End Enum

    ''' <summary>
    ''' Trace log kinds; each number names one trace log file. The four name sets share the
    ''' numbers 1 to 4.
    ''' </summary>
    Public Enum enumTraceLogType
        TraceLogNone = 0
        TraceLogMoneyManagement = 1
        MM = 1
        MoneyManagement = 1
        TRADELOG = 1
        TraceLogCustom = 2
        [Const] = 2
        ConstraintManagement = 2
        WARNINGLOG = 2
        TraceLogRanking = 3
        Rank = 3
        RankingManagement = 3
        ERRORLOG = 3
        TraceLogPosSizing = 4
        PortfolioStop = 4
        ScheduledPortfolioStop = 4
        TRACELOG = 4
    End Enum

End Namespace
