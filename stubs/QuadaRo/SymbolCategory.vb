' Stands in for the trading platform's market-data symbol categories (QuadaRo.MarketData.Common).
Namespace QuadaRo.MarketData.Common

    ''' <summary>
    ''' Asset class of a symbol.
    ''' </summary>
    Public Enum SymbolCategory
        Equities
        Futures
        Options
        Forex
        Index
    End Enum

End Namespace
