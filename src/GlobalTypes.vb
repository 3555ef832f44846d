''' <summary>
''' How the platform displays an instrument's prices; the codes are the market-data service's.
''' </summary>
Public Enum DisplayType
    Halves = 1
    ThirtySeconds = 2
    OneHundredSixTeenths = 3
    TwoHundredFiftySixths = 4
    SixHundredFourtyFifths = 5
    FiveHundredTwelfths = 6
End Enum

''' <summary>
''' The asset class stored with a strategy group.
''' </summary>
Public Enum gAssetClass
    Futures = pmStruct.pmData.enumAssetClass.Futures
End Enum

''' <summary>
''' The kind of a symbol list (InstrumentList.ILType): static lists keep their members in the database.
''' </summary>
Public Enum gInstrumentListType
    [Static] = 0
End Enum
