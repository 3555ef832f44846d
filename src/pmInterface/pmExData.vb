Namespace Global.pmInterface.pmExData

    ''' <summary>
    ''' Parameter types as plug-ins declare them; each has the code of the matching enumParamType.
    ''' </summary>
    Public Enum exParamType
        Numeric = CInt(pmStruct.pmData.enumParamType.exNumeric)
        Character = CInt(pmStruct.pmData.enumParamType.exCharacter)
        TrueFalse = CInt(pmStruct.pmData.enumParamType.exTrueFalse)
    End Enum

    ''' <summary>
    ''' One parameter a plug-in declares.
    ''' </summary>
    Public Structure exParameterRecord
        ''' <summary>Parameter name.</summary>
        Public Name As String
        ''' <summary>Parameter type.</summary>
        Public PType As pmStruct.pmData.enumParamType
        ''' <summary>Value as text.</summary>
        Public Value As String
        ''' <summary>Description.</summary>
        Public Description As String
    End Structure

    ''' <summary>
    ''' One price bar from a plug-in. PriceDate is UTC.
    ''' </summary>
    Public Structure exPriceBarRecord
        ''' <summary>Bar time (UTC).</summary>
        Public PriceDate As Date
        ''' <summary>Open.</summary>
        Public openPrice As Double
        ''' <summary>High.</summary>
        Public highPrice As Double
        ''' <summary>Low.</summary>
        Public lowPrice As Double
        ''' <summary>Close.</summary>
        Public closePrice As Double
        ''' <summary>Volume.</summary>
        Public vol As Double
        ''' <summary>Open interest.</summary>
        Public openInterest As Double
    End Structure

    ''' <summary>
    ''' Price sources of a request, as in the PriceSources table.
    ''' </summary>
    Public Enum exPriceSource
        ExTrackStationData = 1
        Prc_TradeStation = 1
        Prc_ManualEnter = 2
        Prc_ManualFile = 3
        Prc_InteractiveBrokers = 6
        Prc_Temp = 9
        Prc_RTD_Chart = 10
    End Enum

    ''' <summary>
    ''' Instrument category of a request; -1 is none chosen.
    ''' </summary>
    Public Enum exInstrumentCategory
        Undefined = -1
    End Enum

    ''' <summary>
    ''' Compression of a request, with the codes of enumCompressionTypes.
    ''' </summary>
    Public Enum exCompressionTypes
        Tick = CInt(pmStruct.pmData.enumCompressionTypes.Tick)
        Minute = CInt(pmStruct.pmData.enumCompressionTypes.Minute)
        Daily = CInt(pmStruct.pmData.enumCompressionTypes.Daily)
        Weekly = CInt(pmStruct.pmData.enumCompressionTypes.Weekly)
        Monthly = CInt(pmStruct.pmData.enumCompressionTypes.Monthly)
        Second = CInt(pmStruct.pmData.enumCompressionTypes.Second)
    End Enum

    ''' <summary>
    ''' Outcome of a price or symbol request.
    ''' </summary>
    Public Enum exDateRetrievingErrorCode
        NoError = 0
        ErrorInEndOfDay = 1
        DataIntegrity = 2
        ErrorWholeTable = 3
    End Enum

End Namespace
