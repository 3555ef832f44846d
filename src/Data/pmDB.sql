-- Schema of the main database pmDB.sdf at version 2.0.214, in SQL Server Compact's dialect, with the
-- seed rows the code expects. Statements are separated by lines holding only GO.
GO
CREATE TABLE Version (
    MajorVersionNumber int NOT NULL,
    MinorVersionNumber int NOT NULL,
    ReleaseNumber int NOT NULL,
    Descr nvarchar(100) NOT NULL,
    CONSTRAINT PK_Version PRIMARY KEY (MajorVersionNumber, MinorVersionNumber, ReleaseNumber))
GO
CREATE TABLE VersionHistory (
    MajorVersionNumber int NOT NULL,
    MinorVersionNumber int NOT NULL,
    ReleaseNumber int NOT NULL,
    Descr nvarchar(100) NOT NULL,
    DateReleased datetime NOT NULL,
    CONSTRAINT PK_VersionHistory PRIMARY KEY (MajorVersionNumber, MinorVersionNumber, ReleaseNumber))
GO
CREATE TABLE Config (
    ConfigKey nvarchar(50) NOT NULL PRIMARY KEY,
    ConfigValue nvarchar(200) NULL)
GO
CREATE TABLE config_Parameters (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY)
GO
CREATE TABLE config_Compression (
    Id int NOT NULL,
    Name nvarchar(50) NOT NULL,
    DisplayOrder int NOT NULL)
GO
CREATE TABLE config_ComponentType (
    ComponentTypeID int NOT NULL PRIMARY KEY,
    ComponentTypeName nvarchar(50) NOT NULL,
    TradingStrategy bit NOT NULL)
GO
CREATE TABLE config_Currency (
    Name nvarchar(10) NOT NULL PRIMARY KEY,
    CurrencyDesc nvarchar(50) NULL,
    CurrencySymbol nvarchar(10) NULL,
    CurrencyFormat nvarchar(50) NULL,
    MajorCurrency bit NULL,
    CurrencyCulture nvarchar(10) NULL,
    AllowPerformanceReporting bit NOT NULL DEFAULT (1))
GO
CREATE TABLE config_MinuteBars (
    Minutes int NOT NULL,
    Name nvarchar(50) NOT NULL)
GO
CREATE TABLE PriceSources (
    PriceSourceID int NOT NULL PRIMARY KEY,
    PriceSource nvarchar(50) NOT NULL,
    SourceEnabled bit NOT NULL DEFAULT (1),
    CurrencyConversionSource bit NOT NULL DEFAULT (0),
    MapFiles bit NOT NULL DEFAULT (0))
GO
CREATE TABLE PriceFileFormat (
    FileFormatID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FileFormat nvarchar(250) NOT NULL,
    DateFmt nvarchar(50) NULL,
    TimeFmt nvarchar(50) NULL,
    NumberFmt nvarchar(50) NULL,
    Separator nvarchar(20) NULL,
    Delimited bit NULL,
    FormatDef nvarchar(100) NULL)
GO
CREATE TABLE InstrumentCategory (
    InstrumentCategory int NOT NULL PRIMARY KEY,
    CatName nvarchar(50) NOT NULL,
    CSCategory int NOT NULL,
    MarginType int NOT NULL)
GO
CREATE TABLE CommissionSlippage (
    CSCategory int NOT NULL PRIMARY KEY,
    CSDescription nvarchar(50) NOT NULL,
    CommissionMethod int NOT NULL,
    CommissionPerContract float NOT NULL,
    CommissionPerTrade float NOT NULL,
    CommissionPipsPerSide int NOT NULL,
    SlippageMethodAdjustPrice bit NOT NULL,
    SlippageMethod int NOT NULL,
    SlippageTickMove int NOT NULL,
    SlippageContractAmount float NOT NULL,
    SlippageTradeAmount float NOT NULL,
    SlippagePipsPerSide int NOT NULL,
    CommissionAmount float NULL,
    CommissionPercent float NULL)
GO
CREATE TABLE MarginSettings (
    EquitiesMarginPercent float NOT NULL,
    MajorCurrencyMargin float NOT NULL,
    MinorCurrencyMargin float NOT NULL)
GO
CREATE TABLE SymbolRootMargin (
    SymbolRoot nvarchar(50) NOT NULL PRIMARY KEY,
    MarginPerContract float NOT NULL,
    StandardRoot bit NOT NULL,
    CurrencySymbol nvarchar(50) NULL,
    Description nvarchar(256) NULL,
    DateModified datetime NOT NULL DEFAULT (GETDATE()))
GO
CREATE TABLE SessionsTemplate (
    Name nvarchar(50) NOT NULL PRIMARY KEY,
    Sessions nvarchar(300) NULL)
GO
CREATE TABLE Component (
    ComponentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ComponentName nvarchar(50) NOT NULL,
    ComponentDescr nvarchar(1024) NULL,
    ComponentType int NOT NULL,
    DLLName nvarchar(256) NULL,
    DLLClass nvarchar(256) NULL)
GO
CREATE TABLE Instrument (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    Name nvarchar(100) NOT NULL,
    SymbolRoot nvarchar(100) NULL,
    Description nvarchar(100) NULL,
    Exchange nvarchar(20) NULL,
    InstrumentCategory int NULL,
    PointValue float NULL,
    MinMove float NULL,
    Margin float NULL,
    InvestmentType int NULL,
    BaseCurrency nvarchar(10) NULL,
    CommissionPerContract float NULL,
    CommissionPerTrade float NULL,
    SlippageTickMove int NULL,
    TextFile nvarchar(255) NULL,
    FirstBarDate datetime NULL,
    LastBarDate datetime NULL,
    PriceSourceID int NULL,
    SessionStartTime int NULL,
    SessionEndTime int NULL,
    UseCommissionDefaults bit NULL,
    CommissionMethod int NULL,
    CommissionPipsPerSide int NULL,
    UseSlippageDefaults bit NULL,
    SlippageMethodAdjustPrice bit NULL,
    SlippageMethod int NULL,
    SlippageContractAmount float NULL,
    SlippageTradeAmount float NULL,
    SlippagePipsPerSide int NULL,
    CommissionAmount float NULL,
    CommissionPercent float NULL,
    RegularSession nvarchar(300) NULL,
    DisplayType int NULL)
GO
CREATE UNIQUE INDEX IX_Instrument ON Instrument (Name, PriceSourceID, InstrumentCategory)
GO
CREATE TABLE Instrument_Files (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    InstrumentID int NOT NULL,
    CompressionID int NOT NULL,
    Minutes int NOT NULL,
    FullFileName nvarchar(250) NULL,
    FileFormatID int NULL)
GO
CREATE UNIQUE INDEX IX_Instrument_Files ON Instrument_Files (InstrumentID, CompressionID, Minutes)
GO
CREATE TABLE InstrumentList (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    Name nvarchar(256) NOT NULL,
    ILType int NULL,
    ComponentID int NULL)
GO
CREATE TABLE InstrumentList_Instrument (
    InstrumentListID int NOT NULL,
    InstrumentID int NOT NULL)
GO
CREATE TABLE Price (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    InstrumentID int NOT NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    Compression int NOT NULL,
    Minutes int NOT NULL,
    VolumeType int NULL)
GO
CREATE UNIQUE INDEX IX_ICMV ON Price (InstrumentID, Compression, Minutes, VolumeType)
GO
CREATE TABLE ConversionRate (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    ExchangeCurrency nvarchar(10) NOT NULL,
    BaseCurrency nvarchar(10) NOT NULL,
    Symbol nvarchar(20) NULL,
    Inverse bit NULL,
    Symbol2 nvarchar(20) NULL,
    Inverse2 bit NULL,
    PriceSourceID int NULL)
GO
CREATE TABLE ConversionRateInterval (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConversionRateID int NOT NULL,
    Compression int NOT NULL,
    Minutes int NOT NULL)
GO
CREATE TABLE ConversionRateDates (
    ConversionRateIntervalID int NOT NULL,
    CRDate datetime NOT NULL,
    ExchBidRate float NOT NULL,
    ExchAskRate float NOT NULL,
    PRIMARY KEY (ConversionRateIntervalID, CRDate))
GO
CREATE TABLE Strategy (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(100) NOT NULL,
    Modified datetime NULL,
    Type int NULL,
    Version nvarchar(20) NULL,
    ComponentID int NULL,
    EasyLanguage ntext NULL,
    ELMoneyManagementDefined bit NULL)
GO
CREATE TABLE Strategy_Parameter (
    StrategyID int NOT NULL,
    Name nvarchar(100) NOT NULL,
    ParamType int NULL,
    DefaultValue nvarchar(100) NULL,
    Descr nvarchar(100) NULL,
    PRIMARY KEY (StrategyID, Name))
GO
CREATE TABLE Strategy_ReferenceInstrument (
    StrategyID int NOT NULL,
    DataIndex int NOT NULL,
    InstrumentID int NULL,
    RefName nvarchar(250) NULL,
    PRIMARY KEY (StrategyID, DataIndex))
GO
CREATE TABLE StrategyFunction (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(100) NOT NULL,
    Modified datetime NOT NULL,
    Type int NOT NULL,
    FunctionText ntext NULL)
GO
CREATE UNIQUE INDEX IX_StrategyFunction ON StrategyFunction (Name)
GO
CREATE TABLE StrategyInstance (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    Name nvarchar(100) NOT NULL,
    StrategyID int NULL,
    Ranged bit NULL,
    MMType int NULL,
    Status nvarchar(30) NULL)
GO
CREATE TABLE StrategyInstance_Parameter (
    StrategyInstanceID int NOT NULL,
    Name nvarchar(100) NOT NULL,
    ParamType int NULL,
    DefaultValue nvarchar(100) NULL,
    InstanceValue nvarchar(100) NULL,
    Descr nvarchar(100) NULL,
    PRIMARY KEY (StrategyInstanceID, Name))
GO
CREATE TABLE StrategyInstance_MMParameter (
    StrategyInstanceID int NOT NULL,
    Name nvarchar(100) NOT NULL,
    Descr nvarchar(100) NULL,
    ParamType int NULL,
    AllowValuePerSymbol bit NULL,
    DefaultValue nvarchar(100) NULL,
    InstanceValue nvarchar(100) NULL,
    PRIMARY KEY (StrategyInstanceID, Name))
GO
CREATE TABLE StrategyInstance_ReferenceInstrument (
    StrategyInstanceID int NOT NULL,
    DataIndex int NOT NULL,
    InstrumentID int NULL,
    UseTradingInstrument bit NULL,
    OverrideDefaultInterval bit NULL,
    Compression int NULL,
    Minutes int NULL,
    PRIMARY KEY (StrategyInstanceID, DataIndex))
GO
CREATE TABLE StrategyInstance_RefInstPerTradingInst (
    StrategyInstanceID int NOT NULL,
    DataIndex int NOT NULL,
    TradingInstrumentID int NOT NULL,
    ReferenceInstrumentID int NULL,
    UseDefault bit NULL,
    PRIMARY KEY (StrategyInstanceID, DataIndex, TradingInstrumentID))
GO
CREATE TABLE SystemGroup (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    Name nvarchar(100) NOT NULL,
    Compression int NULL,
    Minutes int NULL,
    VolumeType int NULL,
    RankingComponentID int NULL,
    RankingCompression int NULL,
    RankingMinuteBars int NULL,
    RankingCalcCompression int NULL,
    RankingCalcMinuteBars int NULL,
    RankingFilterMethod int NULL,
    RankingFilterLimit float NULL,
    RankingBarsRequired int NULL,
    SessionStartTime int NULL,
    SessionEndTime int NULL,
    MMType int NULL,
    AssetClass int NOT NULL DEFAULT (3))
GO
CREATE TABLE SystemGroup_StrategyInstance (
    SystemGroupID int NOT NULL,
    StrategyInstanceID int NOT NULL,
    ProcessOrder int NULL,
    PRIMARY KEY (SystemGroupID, StrategyInstanceID))
GO
CREATE TABLE SystemGroup_RankingParameter (
    SystemGroupID int NOT NULL,
    Name nvarchar(100) NOT NULL,
    Descr nvarchar(100) NULL,
    ParamType int NULL,
    DefaultValue nvarchar(100) NULL,
    InstanceValue nvarchar(100) NULL,
    PRIMARY KEY (SystemGroupID, Name))
GO
CREATE TABLE SystemGroup_InstrumentList (
    SystemGroupID int NOT NULL,
    InstrumentListID int NOT NULL,
    PRIMARY KEY (SystemGroupID, InstrumentListID))
GO
CREATE TABLE SystemGroup_Instrument_Sessions (
    SystemGroupID int NOT NULL,
    PriceID int NOT NULL,
    SessionTemplateName nvarchar(50) NOT NULL,
    PRIMARY KEY (SystemGroupID, PriceID))
GO
CREATE TABLE StrategyGroup_ReferenceInstrument (
    StrategyGroupID int NOT NULL,
    DataIndex int NOT NULL,
    InstrumentID int NOT NULL,
    UseTradingInstrument bit NULL,
    OverrideDefaultInterval bit NULL,
    Compression int NOT NULL,
    Minutes int NOT NULL,
    Undefined bit NULL,
    PRIMARY KEY (StrategyGroupID, DataIndex))
GO
CREATE TABLE StrategyGroup_RefInstPerTradingInst (
    StrategyGroupID int NOT NULL,
    DataIndex int NOT NULL,
    TradingInstrumentID int NOT NULL,
    ReferenceInstrumentID int NOT NULL,
    UseDefault bit NULL,
    PRIMARY KEY (StrategyGroupID, DataIndex, TradingInstrumentID))
GO
CREATE TABLE StrategyGroup_MMParameter (
    StrategyGroupID int NOT NULL,
    Name nvarchar(100) NOT NULL,
    Descr nvarchar(100) NOT NULL,
    ParamType int NOT NULL,
    AllowValuePerSymbol bit NULL,
    DefaultValue nvarchar(100) NOT NULL,
    InstanceValue nvarchar(100) NOT NULL,
    PRIMARY KEY (StrategyGroupID, Name))
GO
CREATE TABLE StrategyGroup_Config (
    StrategyGroupID int NOT NULL,
    ConfigKey nvarchar(50) NOT NULL,
    ConfigValue nvarchar(200) NOT NULL,
    PRIMARY KEY (StrategyGroupID, ConfigKey))
GO
CREATE TABLE Portfolio (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    Name nvarchar(100) NOT NULL,
    Currency nvarchar(10) NULL,
    LastProcessed datetime NULL)
GO
CREATE TABLE Portfolio_SystemGroup (
    PortfolioID int NOT NULL,
    SystemGroupID int NOT NULL,
    ProcessOrder int NULL,
    PRIMARY KEY (PortfolioID, SystemGroupID))
GO
CREATE TABLE Portfolio_Constraint (
    PortfolioID int NOT NULL,
    ConstraintType int NOT NULL,
    PRIMARY KEY (PortfolioID, ConstraintType))
GO
CREATE TABLE Portfolio_ConstraintParameter (
    PortfolioID int NOT NULL,
    ConstraintType int NOT NULL,
    Name nvarchar(100) NOT NULL,
    ParamType int NULL,
    ParamValue nvarchar(100) NULL,
    PRIMARY KEY (PortfolioID, ConstraintType, Name))
GO
CREATE TABLE Portfolio_Stop (
    PortfolioID int NOT NULL,
    ComponentID int NOT NULL,
    Description nvarchar(1024) NULL,
    PRIMARY KEY (PortfolioID, ComponentID))
GO
CREATE TABLE Portfolio_StopParameter (
    PortfolioID int NOT NULL,
    ComponentID int NOT NULL,
    Name nvarchar(100) NOT NULL,
    ParamType int NULL,
    ParamValue nvarchar(100) NULL,
    PRIMARY KEY (PortfolioID, ComponentID, Name))
GO
CREATE TABLE Portfolio_SystemGroup_AllocationType (
    PortfolioID int NOT NULL,
    SystemGroupID int NOT NULL,
    AllocationType int NOT NULL,
    PRIMARY KEY (PortfolioID, SystemGroupID))
GO
CREATE TABLE Portfolio_SystemGroup_AllocationType_Parameter (
    PortfolioID int NOT NULL,
    SystemGroupID int NOT NULL,
    AllocationType int NOT NULL,
    Name nvarchar(100) NOT NULL,
    Descr nvarchar(100) NULL,
    ParamType int NULL,
    DefaultValue nvarchar(100) NULL,
    InstanceValue nvarchar(100) NULL,
    PRIMARY KEY (PortfolioID, SystemGroupID, AllocationType, Name))
GO
CREATE TABLE LiveExecution (
    LiveID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PortfolioID int NOT NULL,
    LiveExecutionName nvarchar(128) NULL)
GO
CREATE TABLE Execution (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    Name nvarchar(250) NOT NULL,
    PortfolioID int NULL,
    InitialCapital float NULL,
    Type nvarchar(50) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    RiskFreeRate float NULL,
    UseAllAvailableDates bit NULL,
    Locked bit NULL,
    Objective nvarchar(20) NULL,
    BacktestPeriod int NULL,
    TradePeriod int NULL,
    Description nvarchar(100) NULL,
    DateRangeType int NULL,
    PortfolioXML ntext NULL,
    IntradayTrading bit NULL,
    CurrencyName nvarchar(10) NULL,
    CurrencySymbol nvarchar(5) NULL,
    CurrencyFormat nvarchar(25) NULL,
    CommissionDesc nvarchar(500) NULL,
    SlippageDesc nvarchar(500) NULL,
    NumberOfPeriods int NULL,
    CustomObjective nvarchar(100) NULL,
    CustomObjectiveID int NOT NULL DEFAULT (0),
    NotPurge bit NOT NULL DEFAULT (0),
    ResultsSaved bit NOT NULL DEFAULT (1))
GO
CREATE TABLE Analysis (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Modified datetime NULL,
    Name nvarchar(250) NOT NULL,
    ExecutionID int NULL,
    TotalReturn float NULL,
    NumTrades int NULL,
    AvgTrade float NULL,
    AvgDrawdown float NULL,
    MaxDrawdown float NULL,
    Sharpe float NULL,
    KRatio float NULL,
    Description nvarchar(200) NULL,
    Parameters nvarchar(4000) NULL,
    MMParameters nvarchar(4000) NULL,
    LastBarDate datetime NULL,
    CustomResult float NULL,
    CustomResultName nvarchar(100) NULL,
    NotPurge bit NOT NULL DEFAULT (0))
GO
-- Version: the version dspVersion records
INSERT INTO Version (MajorVersionNumber, MinorVersionNumber, ReleaseNumber, Descr) VALUES (2, 0, 214, 'Add LastProcessed field to Portfolio Table')
GO
-- Config: the keys steps 2.0.140, 151, 175, 201 and 202 insert that step 2.0.181 keeps
INSERT INTO Config (ConfigKey, ConfigValue) VALUES ('AutoPurgePeriod', '60')
GO
INSERT INTO Config (ConfigKey, ConfigValue) VALUES ('DefaultQtyStocks', '100')
GO
INSERT INTO Config (ConfigKey, ConfigValue) VALUES ('BreakThroughLimit', 'False')
GO
INSERT INTO Config (ConfigKey, ConfigValue) VALUES ('ForceReversal', 'False')
GO
INSERT INTO Config (ConfigKey, ConfigValue) VALUES ('CommissionSlippageMaxDec', '2')
GO
INSERT INTO Config (ConfigKey, ConfigValue) VALUES ('ErrorReportEmail', 'errorreport@vendor.example')
GO
-- config_Compression: step 2.0.198
INSERT INTO config_Compression (Id, Name, DisplayOrder) VALUES (1, 'Tick', 0)
GO
INSERT INTO config_Compression (Id, Name, DisplayOrder) VALUES (2, 'Minutes', 2)
GO
INSERT INTO config_Compression (Id, Name, DisplayOrder) VALUES (3, 'Daily', 3)
GO
INSERT INTO config_Compression (Id, Name, DisplayOrder) VALUES (4, 'Weekly', 4)
GO
INSERT INTO config_Compression (Id, Name, DisplayOrder) VALUES (5, 'Monthly', 5)
GO
INSERT INTO config_Compression (Id, Name, DisplayOrder) VALUES (6, 'Seconds', 1)
GO
-- config_ComponentType: steps 1.0.115, 1.6.126, 1.7.132, 2.0.162; types 1 (trading strategies, read by GetTradingComponents) and 11 (ranking components) have no step
INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) VALUES (1, 'Strategy', 1)
GO
INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) VALUES (11, 'Entry Ranking', 0)
GO
INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) VALUES (22, 'Portfolio Stop', 0)
GO
INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) VALUES (23, 'Optimization Objective', 0)
GO
INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) VALUES (24, 'Money Management', 0)
GO
INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) VALUES (25, 'Group Allocation', 0)
GO
INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) VALUES (50, 'Open Data', 0)
GO
-- config_Currency: steps 1.0.111 and 2.0.200 (AUD, CAD, CHF, EUR, GBP, JPY and USD predate the steps), 2.0.146, 2.0.203, 2.0.207
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('AUD', 'Australian Dollar', '$', '$#,##0.00;($#,##0.00)', 1, 'en-AU', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('CAD', 'Canadian Dollar', '$', '$#,##0.00;($#,##0.00)', 1, 'en-CA', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('CHF', 'Swiss Franc', 'CHF', 'CHF#,##0.00;(CHF#,##0.00)', 1, 'fr-CH', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('EUR', 'Euro', '€', '€#,##0.00;(€#,##0.00)', 1, 'de-DE', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('GBP', 'British Pound', '£', '£#,##0.00;(£#,##0.00)', 1, 'en-GB', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('JPY', 'Japanese Yen', '¥', '¥#,##0.00;(¥#,##0.00)', 1, 'ja-JP', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('USD', 'US Dollar', '$', '$#,##0.00;($#,##0.00)', 1, 'en-US', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('ALL', 'Albanian Leke', 'Lek', 'Lek#,##0.00;(Lek#,##0.00)', 0, 'sq-AL', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('BRL', 'Brazilian Real', 'R$', 'R$#,##0.00;(R$#,##0.00)', 0, 'pt-BR', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('CLP', 'Chilean Peso', '$', '$#,##0.00;($#,##0.00)', 0, 'es-CL', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('CYP', 'Cyprus Pound', '£C', '£C#,##0.00;(£C#,##0.00)', 0, 'el-GR', 0)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('CZK', 'Czech Koruny', 'Kc', 'Kc#,##0.00;(Kc#,##0.00)', 0, 'cs-CZ', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('DKK', 'Denish Kroner', 'kr', 'kr.#,##0.00;(kr.#,##0.00)', 0, 'da-DK', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('HKD', 'Hong Kong Dollar', 'HK$', 'HK$#,##0.00;(HK$#,##0.00)', 0, 'zh-HK', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('HUF', 'Hungarian Forint', 'Ft', '#,##0.00 Ft;(#,##0.00 Ft)', 0, 'hu-HU', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('IDR', 'Indonesian Rupiah', 'Rp', 'Rp#,##0.00;(Rp#,##0.00)', 0, 'id-ID', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('KRW', 'South Korea Won', '₩', '₩#,##0.00;(₩#,##0.00)', 0, 'ko-KR', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('LTL', 'Lithuanian Litai', 'Lt', '#,##0.00 Lt;(#,##0.00 Lt)', 0, 'lt-LT', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('LVL', 'Latvian Lati', 'Ls', 'Ls#,##0.00;(Ls#,##0.00)', 0, 'lv-LV', 0)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('MXN', 'Mexican Peso', '$', '$#,##0.00;($#,##0.00)', 0, 'es-MX', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('MYR', 'Malaysian Ringgits', 'RM', 'RM#,##0.00;(RM#,##0.00)', 0, 'en-MY', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('NOK', 'Norwegian Krone', 'kr', 'kr#,##0.00;(kr#,##0.00)', 0, 'nb-NO', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('NZD', 'New Zealand Dollar', '$', '$#,##0.00;($#,##0.00)', 1, 'en-NZ', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('PHP', 'Philippines, Peso', 'P', 'P#,##0.00;(P#,##0.00)', 0, 'fil-PH', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('PLN', 'Polish Zlotych', 'zł', '#,##0.00 zł;(#,##0.00 zł)', 0, 'pl-PL', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('SEK', 'Swedish Kronor', 'kr', '#,##0.00 kr;(#,##0.00 kr)', 0, 'sv-SE', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('SGD', 'Singapore Dollar', '$', '$#,##0.00;($#,##0.00)', 0, 'en-SG', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('SIT', 'Slovanian Tolar', '€', '#,##0.00 €;(#,##0.00 €)', 0, 'sk-SK', 0)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('SKK', 'Slovakian Koruny', 'Sk', '#,##0.00 Sk;(#,##0.00 Sk)', 0, 'sk-SK', 0)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('THB', 'Thai Baht', '฿', '฿#,##0.00;(฿#,##0.00)', 0, 'th-TH', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('TWD', 'Taiwan New Dollar', 'NT$', 'NT$#,##0.00;(NT$#,##0.00)', 0, 'zh-TW', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('VEB', 'Venezuela Bolivare', 'Bs', 'Bs#,##0.00;(Bs#,##0.00)', 0, 'es-VE', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('ZAR', 'South African Rand', 'R', 'R#,##0.00;(R#,##0.00)', 0, 'af-ZA', 1)
GO
INSERT INTO config_Currency (Name, CurrencyDesc, CurrencySymbol, CurrencyFormat, MajorCurrency, CurrencyCulture, AllowPerformanceReporting) VALUES ('CNY', 'Chinese Yuan Renminbi', '¥', '¥#,##0.00;(¥#,##0.00)', 0, 'zh-CN', 1)
GO
-- config_MinuteBars: steps 1.0.114, 1.0.119, 1.7.133
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (90, '90-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (120, '120-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (150, '150-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (180, '180-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (210, '210-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (240, '240-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (3, '3-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (4, '4-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (20, '20-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (85, '85-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (103, '103-minute Bars')
GO
INSERT INTO config_MinuteBars (Minutes, Name) VALUES (105, '105-minute Bars')
GO
-- PriceSources: source 1 as left by steps 1.0.106 to 2.0.162
INSERT INTO PriceSources (PriceSourceID, PriceSource, SourceEnabled, CurrencyConversionSource, MapFiles) VALUES (1, 'TradeStation', 1, 1, 0)
GO
-- InstrumentCategory: the categories the code and the market-data stand-in name (no step inserts them)
INSERT INTO InstrumentCategory (InstrumentCategory, CatName, CSCategory, MarginType) VALUES (0, 'Future', 1, 1)
GO
INSERT INTO InstrumentCategory (InstrumentCategory, CatName, CSCategory, MarginType) VALUES (2, 'Stock', 3, 2)
GO
INSERT INTO InstrumentCategory (InstrumentCategory, CatName, CSCategory, MarginType) VALUES (6, 'Index', 3, 2)
GO
INSERT INTO InstrumentCategory (InstrumentCategory, CatName, CSCategory, MarginType) VALUES (12, 'Currency', 2, 2)
GO
-- CommissionSlippage: steps 2.0.149 and 2.0.211
INSERT INTO CommissionSlippage (CSCategory, CSDescription, CommissionMethod, CommissionPerContract, CommissionPerTrade, CommissionPipsPerSide, SlippageMethodAdjustPrice, SlippageMethod, SlippageTickMove, SlippageContractAmount, SlippageTradeAmount, SlippagePipsPerSide, CommissionAmount, CommissionPercent) VALUES (1, 'Future', 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0)
GO
INSERT INTO CommissionSlippage (CSCategory, CSDescription, CommissionMethod, CommissionPerContract, CommissionPerTrade, CommissionPipsPerSide, SlippageMethodAdjustPrice, SlippageMethod, SlippageTickMove, SlippageContractAmount, SlippageTradeAmount, SlippagePipsPerSide, CommissionAmount, CommissionPercent) VALUES (2, 'Currency', 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0)
GO
INSERT INTO CommissionSlippage (CSCategory, CSDescription, CommissionMethod, CommissionPerContract, CommissionPerTrade, CommissionPipsPerSide, SlippageMethodAdjustPrice, SlippageMethod, SlippageTickMove, SlippageContractAmount, SlippageTradeAmount, SlippagePipsPerSide, CommissionAmount, CommissionPercent) VALUES (3, 'Stock', 4, 0, 0, 0, 0, 4, 0, 0, 0, 0, 0, 0)
GO
-- MarginSettings: step 2.0.147b
INSERT INTO MarginSettings (EquitiesMarginPercent, MajorCurrencyMargin, MinorCurrencyMargin) VALUES (50, 50, 20)
GO
-- SymbolRootMargin: steps 2.0.147b, 148, 188, 193, 195, 206
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('ES', 4758, 1, '$', 'E-MINI S&P 500')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('EMD', 7700, 1, '$', 'E-MINI MIDCAP 400')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('TF', 5610, 1, '$', 'MINI RUSSELL 2000 (ICE)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('NQ', 3245, 1, '$', 'E-MINI NASDAQ 100')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('YM', 3933, 1, '$', 'MINI DOW JONES ($5)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('SP', 22500, 1, '$', 'S&P 500 (CME)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('ND', 15400, 1, '$', 'NASDAQ 100 (CME)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('DJ', 6600, 1, '$', 'DOW JONES ($10) (CBOT)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('NK', 3850, 1, '$', 'NIKKEI ($ BASED) (CME)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FDAX', 18610, 1, '€', 'DAX')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FESX', 2430, 1, '€', 'DJ STOXX 50 INDEX')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FESB', 680, 1, '€', 'DJ EURO STOXX BANKS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FSTB', 755, 1, '€', 'DJ STOXX 600 BANKS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FSTG', 1565, 1, '€', 'DJ STOXX 600 INDST G&S')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FGBS', 390, 1, '€', 'EURO-SCHATZ')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FGBM', 1050, 1, '€', 'EURO-BOBL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FGBL', 2180, 1, '€', 'EURO-BUND')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FGBX', 4780, 1, '€', 'EURO-BUXL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FSTU', 1185, 1, '€', 'DJ STOXX 600 UTILITY')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('AD', 1650, 1, '$', 'AUSTRALIAN DLR')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('BP', 1375, 1, '$', 'BRITISH POUND')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('CD', 1100, 1, '$', 'CANADIAN DLR')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('EC', 2200, 1, '$', 'EURO CURRENCY')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('JY', 3300, 1, '$', 'JAPANESE YEN')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('MP1', 1980, 1, '$', 'MEXICAN PESO')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('NE1', 1485, 1, '$', 'NEW ZEALAND DLR')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('SF', 2310, 1, '$', 'SWISS FRANC')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('DX', 880, 1, '$', 'DOLLAR INDEX (ICE)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('E7', 1100, 1, '$', 'MINI EURO')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('J7', 1650, 1, '$', 'MINI YEN')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('M6A', 165, 1, '$', 'E-MICRO AUD/USD')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('M6B', 138, 1, '$', 'E-MICRO GBP/USD')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('M6E', 220, 1, '$', 'E-MICRO EUR/USD')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('US', 2310, 1, '$', '30-YR T-BOND')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('TY', 1430, 1, '$', '10-YR T-NOTE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FV', 990, 1, '$', '5-YR T-NOTE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('TU', 341, 1, '$', '2-YR T-NOTE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('ED', 176, 1, '$', 'EURODOLLAR (CME)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('GC', 6600, 1, '$', 'GOLD (COMEX)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('ZG', 7194, 1, '$', 'GOLD (NYSE LIFFE)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('SI', 9075, 1, '$', 'SILVER (COMEX)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('ZI', 14218, 1, '$', 'SILVER (NYSE LIFFE)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('HG', 3300, 1, '$', 'COPPER (COMEX)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('PA', 4125, 1, '$', 'PALLADIUM (NYMEX)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('PL', 2750, 1, '$', 'PLATINUM (NYMEX)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('YG', 2191, 1, '$', 'MINI GOLD (NYSE LIFFE)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('YI', 1815, 1, '$', 'MINI SILVER (NYSE LIFFE)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('CL', 3190, 1, '$', 'CRUDE OIL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('NG', 2805, 1, '$', 'NATURAL GAS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('HO', 4015, 1, '$', 'HEATING OIL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('RB', 3850, 1, '$', 'RBOB GASOLINE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('QM', 1595, 1, '$', 'E-MINY CRUDE OIL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('QN', 702, 1, '$', 'E-MINY NATURAL GAS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('QH', 2008, 1, '$', 'E-MINY HEATING OIL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('QU', 1925, 1, '$', 'E-MINY RBOB GASOLINE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('W', 1650, 1, '$', 'WHEAT')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('C', 1650, 1, '$', 'CORN')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('O', 1375, 1, '$', 'OATS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('S', 3300, 1, '$', 'SOYBEANS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('BO', 1265, 1, '$', 'SOYBEAN OIL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('SM', 1980, 1, '$', 'SOYBEAN MEAL')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('RR', 1100, 1, '$', 'ROUGH RICE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('DA', 825, 1, '$', 'MILK (CME)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('CB', 1620, 1, '$', 'BUTTER (CME)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('YW', 413, 1, '$', 'MINI WHEAT')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('YC', 413, 1, '$', 'MINI CORN')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('YK', 660, 1, '$', 'MINI SOYBEANS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LH', 1320, 1, '$', 'LEAN HOGS')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LC', 935, 1, '$', 'LIVE CATTLE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('FC', 1650, 1, '$', 'FEEDER CATTLE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('KC', 8030, 1, '$', 'COFFEE')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('CT', 1925, 1, '$', 'COTTON')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('OJ', 1375, 1, '$', 'FROZEN OJ')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('CC', 935, 1, '$', 'COCOA')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('SB', 935, 1, '$', 'SUGAR #11')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LB', 2400, 1, '$', 'LUMBER (CME)')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('VX', 3080, 1, '$', 'VIX')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('KW', 1650, 1, '$', 'HARD RD WINTER WHEAT')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('CC3', 970, 1, '£', 'LONDON COCOA FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('G', 590, 1, '£', 'SHORT GILT FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('H', 940, 1, '£', 'MEDIUM GILT FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('JGB', 1410000, 1, '¥', 'JAPANESE GOVERNMENT BOND (JGB) FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LF2', 403, 1, 'CHF ', 'THREE MONTH EURO SWISS FRANC INTEREST RATE FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LJ', 2270, 1, '£', 'LONG GILT FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LL', 436, 1, '£', 'THREE MONTH STERLING (SHORT STERLING) INTEREST RATE FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LT2', 598, 1, '€', 'THREE MONTH EURO (EURIBOR) INTEREST RATE FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('LZ', 2750, 1, '£', 'FTSE 100 INDEX FUTURES')
GO
INSERT INTO SymbolRootMargin (SymbolRoot, MarginPerContract, StandardRoot, CurrencySymbol, Description) VALUES ('RC', 1750, 1, '$', 'LONDON ROBUSTA COFFEE FUTURES')
GO
-- SessionsTemplate: step 2.0.167
INSERT INTO SessionsTemplate (Name, Sessions) VALUES ('24Hour', '1100002000012000030000130000400001400005000015000060000')
GO
-- Component: steps 1.0.115, 1.6.128, 2.0.142, 155, 161, 176, 187, 194
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Portfolio Profit Target', 'If Equity increases to Profit Target, close all positions until next period', 22, '.\pmPortfolioStop.dll', 'pmPortfolioStop.pmPortProfitTarget')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Portfolio Stop Loss', 'If Equity decreases to Stop Loss, close all positions until next period', 22, '.\pmPortfolioStop.dll', 'pmPortfolioStop.pmPortStopLoss')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Volatility Std Dev', 'Volatility - Standard Deviation', 11, '.\pmVolatility.dll', 'pmVolatility.pmVolatility')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('XLS Ranking Import', 'Import ranking values from Excel spreadsheet', 11, '.\pmXLSRanking.dll', 'pmXLSRanking.pmXLSRanking')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Williams R', 'Williams Percent R for a specified period', 11, '.\pmWilliamsRRank.dll', 'pmWilliamsRRank.pmWillamsPctR')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Portfolio Percent Trailing Stop', 'If Portfolio Equity increases, close all positions until the next week if Profit falls from peak', 22, '.\pmPortfolioStop.dll', 'pmPortfolioStop.pmPortPercentTrailing')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Performance - Return', 'Performance - Rank based on historical returns', 11, '.\pmPerformance.dll', 'pmPerformance.pmPerformanceReturn')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Performance - Return Pct', 'Performance - Rank based on historical percent returns', 11, '.\pmPerformance.dll', 'pmPerformance.pmPerformancePctReturn')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Quantity per Amount', 'Purchase a specified quantity per each amount of equity', 24, '.\MMStrategies.dll', 'MMStrategies.FixedContractPerAmountMoneyManager')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Fixed Amount by Market Value', 'Calculate number of contract based on a Fixed Amount by Market Value', 24, '.\MMStrategies.dll', 'MMStrategies.FixedAmountByMarketValueMoneyManager')
GO
INSERT INTO Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) VALUES ('Fixed Amount with Margin', 'Calculate number of contract based on a Fixed Amount with Margin', 24, '.\MMStrategies.dll', 'MMStrategies.FixedAmountWithMarginMoneyManager')
GO
-- ConversionRate: steps 2.0.169, 173, 184, 189, 191, 200
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'AUD', 'AUDUSD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'DKK', 'USDDKK', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'PLN', 'EURPLN', 1, 'EURUSD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'CAD', 'USDCAD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'CHF', 'USDCHF', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'EUR', 'EURUSD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'GBP', 'GBPUSD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'HKD', 'USDHKD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'JPY', 'USDJPY', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'MXN', 'USDMXN', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'NOK', 'USDNOK', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'NZD', 'NZDUSD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'SEK', 'USDSEK', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'SGD', 'USDSGD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'AUD', 'EURAUD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'CAD', 'EURCAD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'CHF', 'EURCHF', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'DKK', 'EURDKK', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'GBP', 'EURGBP', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'HKD', 'USDHKD', 1, 'EURUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'JPY', 'EURJPY', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'MXN', 'USDMXN', 1, 'EURUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'NOK', 'EURNOK', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'NZD', 'EURNZD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'PLN', 'EURPLN', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'SEK', 'EURSEK', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'SGD', 'USDSGD', 1, 'EURUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'USD', 'EURUSD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'AUD', 'AUDJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'CAD', 'CADJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'CHF', 'CHFJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'DKK', 'USDDKK', 1, 'USDJPY', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'EUR', 'EURJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'GBP', 'GBPJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'HKD', 'USDHKD', 1, 'USDJPY', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'MXN', 'USDMXN', 1, 'USDJPY', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'NOK', 'USDNOK', 1, 'USDJPY', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'NZD', 'NZDJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'PLN', 'EURPLN', 1, 'EURJPY', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'SEK', 'USDSEK', 1, 'USDJPY', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'SGD', 'SGDJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'USD', 'USDJPY', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'AUD', 'AUDUSD', 0, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'DKK', 'USDDKK', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'CAD', 'USDCAD', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'CHF', 'USDCHF', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'EUR', 'EURUSD', 0, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'GBP', 'GBPUSD', 0, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'JPY', 'USDJPY', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'MXN', 'USDMXN', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'NOK', 'USDNOK', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'NZD', 'NZDUSD', 0, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'SEK', 'USDSEK', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'SGD', 'USDSGD', 1, 'USDHKD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'HKD', 'USD', 'USDHKD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'AUD', 'AUDCAD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'EUR', 'EURCAD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'CHF', 'CADCHF', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'DKK', 'USDDKK', 1, 'USDCAD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'GBP', 'GBPCAD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'HKD', 'USDHKD', 1, 'USDCAD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'JPY', 'CADJPY', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'MXN', 'USDMXN', 1, 'USDCAD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'NOK', 'USDNOK', 1, 'USDCAD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'NZD', 'NZDCAD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'PLN', 'EURPLN', 1, 'EURCAD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'SEK', 'USDSEK', 1, 'USDCAD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'SGD', 'USDSGD', 1, 'USDCAD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CAD', 'USD', 'USDCAD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'AUD', 'AUDCHF', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'CAD', 'CADCHF', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'JPY', 'CHFJPY', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'DKK', 'USDDKK', 1, 'USDCHF', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'EUR', 'EURCHF', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'GBP', 'GBPCHF', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'HKD', 'USDHKD', 1, 'USDCHF', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'MXN', 'USDMXN', 1, 'USDCHF', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'NOK', 'USDNOK', 1, 'USDCHF', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'NZD', 'NZDCHF', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'PLN', 'EURPLN', 1, 'EURCHF', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'SEK', 'USDSEK', 1, 'USDCHF', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'SGD', 'USDSGD', 1, 'USDCHF', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'CHF', 'USD', 'USDCHF', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'AUD', 'GBPAUD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'CAD', 'GBPCAD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'CHF', 'GBPCHF', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'JPY', 'GBPJPY', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'DKK', 'USDDKK', 1, 'GBPUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'EUR', 'EURGBP', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'HKD', 'USDHKD', 1, 'GBPUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'MXN', 'USDMXN', 1, 'GBPUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'NOK', 'USDNOK', 1, 'GBPUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'NZD', 'GBPNZD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'PLN', 'EURPLN', 1, 'EURGBP', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'SEK', 'USDSEK', 1, 'GBPUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'SGD', 'USDSGD', 1, 'GBPUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'GBP', 'USD', 'GBPUSD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'GBP', 'GBPAUD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'CAD', 'AUDCAD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'CHF', 'AUDCHF', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'JPY', 'AUDJPY', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'DKK', 'USDDKK', 1, 'AUDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'EUR', 'EURAUD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'HKD', 'USDHKD', 1, 'AUDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'MXN', 'USDMXN', 1, 'AUDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'NOK', 'USDNOK', 1, 'AUDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'NZD', 'AUDNZD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'PLN', 'EURPLN', 1, 'EURAUD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'SEK', 'USDSEK', 1, 'AUDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'SGD', 'USDSGD', 1, 'AUDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'AUD', 'USD', 'AUDUSD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'AUD', 'AUDNZD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'CAD', 'NZDCAD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'CHF', 'NZDCHF', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'JPY', 'NZDJPY', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'DKK', 'USDDKK', 1, 'NZDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'EUR', 'EURNZD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'HKD', 'USDHKD', 1, 'NZDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'MXN', 'USDMXN', 1, 'NZDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'NOK', 'USDNOK', 1, 'NZDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'GBP', 'GBPNZD', 0, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'PLN', 'EURPLN', 1, 'EURNZD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'SEK', 'USDSEK', 1, 'NZDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'SGD', 'USDSGD', 1, 'NZDUSD', 1, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'NZD', 'USD', 'NZDUSD', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'MXN', 'EUR', 'EURUSD', 0, 'USDMXN', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'USD', 'CNY', 'USDCNH', 1, NULL, NULL, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'EUR', 'CNY', 'USDCNH', 1, 'EURUSD', 0, 1)
GO
INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse, Symbol2, Inverse2, PriceSourceID) VALUES (GETDATE(), 'JPY', 'CNY', 'CNHJPY', 0, NULL, NULL, 1)
GO
