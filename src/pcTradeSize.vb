Imports pmStruct

''' <summary>
''' Used to get trade size by securityType, 
''' eg DefaultTradeSizeStocks
''' eg DefaultTradeSizeFutures
''' eg DefaultTradeSizeForex
''' </summary>
Public Structure pcTradeSize
    ''' <summary>
    ''' use the shares amount, or calculate a variable amount based on Dollars Per trade
    ''' </summary>
    Public IsFixed As Boolean

    ''' <summary>
    ''' Quantity in Shares, ounces, units is similar, contract, and coin is similar, other type Nothing
    ''' </summary>
    Public Quantity As Integer
    ''' <summary>
    ''' 10000, or whatever the setting that the user chooses in the config table. 
    '''    use this to calculate the quantity by price and round down to account size setting
    ''' </summary>
    Public QuantityDollars As Double

    ''' <summary>
    ''' MinimumQtyStocks
    ''' </summary>
    Public MinQuantity As Integer

    ''' <summary>
    ''' RoundedQtyStocks; This will allow it to land on the nearest 100, 1000 shares. Don't calculate anything under that number
    ''' </summary>
    Public RoundDownTo As Integer
    ''' <summary>
    ''' Returns default trade size for Stocks and similar securityTypes
    ''' </summary>
    Public Shared ReadOnly Property DefaultTradeSizeStocks() As pcTradeSize
        Get
            ' Every read of this property queries configuration again; this structure caches
            ' nothing.
            Dim dspConfig As New dspConfig
            ' Keys absent from the result fall back to the built-in defaults below. A present
            ' value must be whole-number text: non-numeric text throws FormatException, and
            ' out-of-range text throws OverflowException.
            Dim infoValues As IDictionary(Of String, String) _
                = dspConfig.GetMultipleInfoValues( _
                {
                "OrderQtyTypeStocks", _
                "DefaultQtyStocks", _
                "DefaultDollarsPerTradeShares", _
                "RoundedQtyStocks", _
                "MinimumQtyStocks"
                })
            ' All five fields are assigned before returning, so no zero-initialised field
            ' leaks out.
            Dim pcTradeSize As pcTradeSize
            ' Only the value 1 means fixed sizing; any other number selects dollar-based
            ' sizing. A missing setting means fixed.
            pcTradeSize.IsFixed = If(infoValues.ContainsKey("OrderQtyTypeStocks"), Convert.ToInt32(infoValues("OrderQtyTypeStocks")) = 1, Convert.ToInt32("1") = 1)
            pcTradeSize.Quantity = If(infoValues.ContainsKey("DefaultQtyStocks"), Convert.ToInt32(infoValues("DefaultQtyStocks")), Convert.ToInt32("100"))
            ' This is parsed as an integer even though the field is Double, so a setting such
            ' as 2500.5 throws instead of being kept.
            pcTradeSize.QuantityDollars = If(infoValues.ContainsKey("DefaultDollarsPerTradeShares"), Convert.ToInt32(infoValues("DefaultDollarsPerTradeShares")), Convert.ToInt32("10000"))
            ' With nothing configured, stocks get fixed sizing, 100 shares, 10000 dollars,
            ' rounding step 100 and minimum 100.
            pcTradeSize.RoundDownTo = If(infoValues.ContainsKey("RoundedQtyStocks"), Convert.ToInt32(infoValues("RoundedQtyStocks")), Convert.ToInt32("100"))
            pcTradeSize.MinQuantity = If(infoValues.ContainsKey("MinimumQtyStocks"), Convert.ToInt32(infoValues("MinimumQtyStocks")), Convert.ToInt32("100"))
            Return pcTradeSize
        End Get
    End Property

    ''' <summary>
    ''' Returns default trade size for Futures and similar securityTypes
    ''' </summary>
    Public Shared ReadOnly Property DefaultTradeSizeFutures() As pcTradeSize
        Get
            Dim pcTradeSize As pcTradeSize

            Dim dspConfig As New dspConfig
            ' Here the dictionary is only used to test whether a key exists; apart from
            ' dollars per trade, each value is read again one at a time.
            Dim infoValues As IDictionary(Of String, String) _
                = dspConfig.GetMultipleInfoValues( _
                {
                "OrderQtyTypeFutures", _
                "DefaultQtyFutures", _
                "DefaultDollarsPerTradeFutures", _
                "RoundedQtyFutures", _
                "MinimumQtyFutures"
                })

            'OrderQtyTypeFutures
            pcTradeSize.IsFixed = If(infoValues.ContainsKey("OrderQtyTypeFutures"), Convert.ToInt32(dspConfig.GetInfoValue("OrderQtyTypeFutures")) = 1, Convert.ToInt32("1") = 1)

            'DefaultQtyFutures
            pcTradeSize.Quantity = If(infoValues.ContainsKey("DefaultQtyFutures"), Convert.ToInt32(dspConfig.GetInfoValue("DefaultQtyFutures")), Convert.ToInt32("1"))

            'DefaultDollarsPerTradeFutures
            pcTradeSize.QuantityDollars = If(infoValues.ContainsKey("DefaultDollarsPerTradeFutures"), Convert.ToInt32(infoValues("DefaultDollarsPerTradeFutures")), Convert.ToInt32("10000"))
            'RoundedQtyFutures
            pcTradeSize.RoundDownTo = If(infoValues.ContainsKey("RoundedQtyFutures"), Convert.ToInt32(dspConfig.GetInfoValue("RoundedQtyFutures")), Convert.ToInt32("1"))
            'MinimumQtyFutures
            pcTradeSize.MinQuantity = If(infoValues.ContainsKey("MinimumQtyFutures"), Convert.ToInt32(dspConfig.GetInfoValue("MinimumQtyFutures")), Convert.ToInt32("1"))

            ' With nothing configured, futures get fixed sizing, 1 contract, 10000 dollars,
            ' rounding step 1 and minimum 1.
            Return pcTradeSize
        End Get
    End Property

    ''' <summary>
    ''' Returns default trade size for Forex and similar securityTypes
    ''' </summary>
    Public Shared ReadOnly Property DefaultTradeSizeForex() As pcTradeSize
        Get
            Dim pcTradeSize As pcTradeSize

            Dim dspConfig As New dspConfig
            Dim infoValues As IDictionary(Of String, String) _
                = dspConfig.GetMultipleInfoValues( _
                {
                "OrderQtyTypeCurrency", _
                "DefaultQtyCurrency", _
                "DefaultDollarsPerTradeForex", _
                "RoundedQtyCurrency", _
                "MinimumQtyUnits"
                })

            'OrderQtyTypeCurrency
            pcTradeSize.IsFixed = If(infoValues.ContainsKey("OrderQtyTypeCurrency"), Convert.ToInt32(dspConfig.GetInfoValue("OrderQtyTypeCurrency")) = 1, Convert.ToInt32("1") = 1)

            'DefaultQtyCurrency
            pcTradeSize.Quantity = If(infoValues.ContainsKey("DefaultQtyCurrency"), Convert.ToInt32(dspConfig.GetInfoValue("DefaultQtyCurrency")), Convert.ToInt32("100000"))

            'DefaultDollarsPerTradeForex
            pcTradeSize.QuantityDollars = If(infoValues.ContainsKey("DefaultDollarsPerTradeForex"), Convert.ToInt32(infoValues("DefaultDollarsPerTradeForex")), Convert.ToInt32("10000"))
            'RoundedQtyCurrency
            pcTradeSize.RoundDownTo = If(infoValues.ContainsKey("RoundedQtyCurrency"), Convert.ToInt32(dspConfig.GetInfoValue("RoundedQtyCurrency")), Convert.ToInt32("100"))
            'MinimumQtyUnits
            pcTradeSize.MinQuantity = If(infoValues.ContainsKey("MinimumQtyUnits"), Convert.ToInt32(dspConfig.GetInfoValue("MinimumQtyUnits")), Convert.ToInt32("100000"))

            ' Fallbacks are fixed sizing, 100000 units, 10000 dollars, rounding step 100 and
            ' minimum 100000.
            Return pcTradeSize
        End Get
    End Property
End Structure
