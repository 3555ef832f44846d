Imports pmInterface.pmExData

Namespace Global.pmInterface

    ''' <summary>
    ''' An entity whose names may or may not repeat.
    ''' </summary>
    Public Interface IEntityName
        ''' <summary>
        ''' True when two entities of this kind may share a name.
        ''' </summary>
        ReadOnly Property AllowDuplicateNames() As Boolean
    End Interface

    ''' <summary>
    ''' Open-data plug-in: a price source loaded from a component DLL.
    ''' </summary>
    Public Interface IpmOpenData
        Inherits IDisposable

        ''' <summary>
        ''' Prepares the plug-in; called once after it is created.
        ''' </summary>
        Sub Initialize()

        ''' <summary>
        ''' Display name of the source.
        ''' </summary>
        ReadOnly Property Name() As String

        ''' <summary>
        ''' Bars of a symbol for one compression and interval between two dates.
        ''' </summary>
        Function RetrieveBars(ByVal symbol As String, ByVal compression As pmStruct.pmData.enumCompressionTypes, ByVal interval As Integer,
                              ByVal startDate As Date, ByVal endDate As Date) As List(Of exPriceBarRecord)

        ''' <summary>
        ''' The instrument definition of a symbol.
        ''' </summary>
        Function RetrieveInstrumentRecord(ByVal symbol As String) As pmStruct.pmData.InstrumentRecord
    End Interface

    ''' <summary>
    ''' Price-manager plug-in (the DataAdapterHelper of a price-retriever DLL).
    ''' </summary>
    Public Interface IpmPriceManager
    End Interface

    ''' <summary>
    ''' Symbol-manager plug-in: resolves the symbol requests of a DataSet.
    ''' </summary>
    Public Interface IpmSymbolManager
        ''' <summary>
        ''' Hands the requests to the plug-in.
        ''' </summary>
        Sub Initialize(ByVal requests As DataSet)

        ''' <summary>
        ''' Imports the symbol information of the requests.
        ''' </summary>
        Function ImportSymbolInfo() As DataSet

        ''' <summary>
        ''' Retrieves the data of the requests.
        ''' </summary>
        Function RetrieveData() As DataSet
    End Interface

    ''' <summary>
    ''' Money-management plug-in.
    ''' </summary>
    Public Interface IpmMoneyManagement
        ''' <summary>
        ''' Prepares the plug-in for a component or portfolio (0 when only Name and Descr are read).
        ''' </summary>
        Sub Initialize(ByVal id As Integer)

        ''' <summary>
        ''' Display name.
        ''' </summary>
        ReadOnly Property Name() As String

        ''' <summary>
        ''' Description.
        ''' </summary>
        ReadOnly Property Descr() As String

        ''' <summary>
        ''' The parameters the plug-in declares.
        ''' </summary>
        ReadOnly Property ParameterList() As exParameterRecord()

        ''' <summary>
        ''' Sets one parameter by name.
        ''' </summary>
        Sub SetParameterValue(ByVal name As String, ByVal value As String)
    End Interface

    ''' <summary>
    ''' Group-allocation plug-in.
    ''' </summary>
    Public Interface IpmGroupAllocation
        ''' <summary>
        ''' Prepares the plug-in for a portfolio (0 when only Name and Descr are read).
        ''' </summary>
        Sub Initialize(ByVal portfolioId As Integer)

        ''' <summary>
        ''' Display name.
        ''' </summary>
        ReadOnly Property Name() As String

        ''' <summary>
        ''' Description.
        ''' </summary>
        ReadOnly Property Descr() As String
    End Interface

    ''' <summary>
    ''' Entry-ranking plug-in.
    ''' </summary>
    Public Interface IpmRankingCalculation
        ''' <summary>
        ''' Prepares the plug-in (0 for a new object).
        ''' </summary>
        Sub Initialize(ByVal id As Integer)

        ''' <summary>
        ''' Display name.
        ''' </summary>
        ReadOnly Property Name() As String

        ''' <summary>
        ''' Description.
        ''' </summary>
        ReadOnly Property Description() As String
    End Interface

    ''' <summary>
    ''' Portfolio-stop plug-in.
    ''' </summary>
    Public Interface IpmPortfolioStopCalculation
        ''' <summary>
        ''' Prepares the plug-in.
        ''' </summary>
        Sub Initialize()

        ''' <summary>
        ''' Display name.
        ''' </summary>
        ReadOnly Property Name() As String

        ''' <summary>
        ''' Description.
        ''' </summary>
        ReadOnly Property Description() As String

        ''' <summary>
        ''' The parameters the plug-in declares.
        ''' </summary>
        ReadOnly Property ParameterList() As exParameterRecord()
    End Interface

    ''' <summary>
    ''' Price source IDs of the PriceSources table.
    ''' </summary>
    Public Enum PriceSourceID
        TradeStation = 1
    End Enum

    ''' <summary>
    ''' Instrument categories; -1 is none chosen.
    ''' </summary>
    Public Enum enumInstrumentCategory
        UNDEFINED = -1
    End Enum

    ''' <summary>
    ''' Symbol-list types, with the ILType codes of dspBase.enumSymbolListTypes.
    ''' </summary>
    Public Enum enumSymbolListType
        QuadaRoCustom = Global.pmDataSetProviders.dspBase.enumSymbolListTypes.QuadaRoCustom
        OpenData = Global.pmDataSetProviders.dspBase.enumSymbolListTypes.OpenData
    End Enum

    ''' <summary>
    ''' Conversion type codes of the symbol-list manager; 0 is none.
    ''' </summary>
    Public Enum ConversionTypeCode
        None = 0
    End Enum

End Namespace
