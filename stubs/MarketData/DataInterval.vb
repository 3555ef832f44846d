' Stands in for the market-data library's bar intervals (MarketData).
Namespace MarketData

    ''' <summary>
    ''' Bar intervals, valued as the stored compression codes.
    ''' </summary>
    Public Enum DataInterval
        Second = 6
    End Enum

End Namespace
