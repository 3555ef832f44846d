Namespace Global.pmStruct.pmData

    ''' <summary>
    ''' One strategy, component or money management parameter.
    ''' </summary>
    Public Structure ParameterRecord
        ''' <summary>
        ''' Value and DefaultValue are typed as Object, so they can hold any boxed value and must be
        ''' converted before numeric use. Min, Max, ParmStep and CurVal are already Doubles.
        ''' </summary>
        Public Name As String
        Public Description As String
        ''' <summary>
        ''' Type starts at the zero value of enumParamType in a new record.
        ''' </summary>
        Public Type As enumParamType
        Public Value As Object
        Public DefaultValue As Object
        Public CurVal As Double
        Public Min As Double
        Public Max As Double
        Public ParmStep As Double
        Public Ranged As Boolean
    End Structure

    ''' <summary>
    ''' A registered component (Component table).
    ''' </summary>
    Public Structure ComponentInfo
        ''' <summary>
        ''' ComponentInfo starts with a zero ComponentID and Nothing for every string field.
        ''' </summary>
        Public ComponentID As Integer
        Public ComponentType As Integer
        Public Name As String
        Public Description As String
        Public DLLName As String
        Public DLLClass As String
    End Structure

    ''' <summary>
    ''' One instrument (Instrument table with its category columns).
    ''' </summary>
    Public Structure InstrumentRecord
        ''' <summary>
        ''' As a value type, every assignment of InstrumentRecord copies all of its fields.
        ''' </summary>
        Public ID As Integer
        Public Symbol As String
        Public Modified As Date
        Public SymbolRoot As String
        Public Description As String
        Public Exchange As String
        Public InstrumentCategory As Integer
        Public InstrumentCategoryName As String
        Public AssetClass As Integer
        Public BaseCurrency As String
        Public TextFile As String
        Public PriceSource As String
        Public RegularSession As String
        Public FirstBarDate As Date
        Public LastBarDate As Date
        ''' <summary>
        ''' Both Use...Defaults flags default to False in a new record.
        ''' </summary>
        Public UseCommissionDefaults As Boolean
        Public UseSlippageDefaults As Boolean
        Public PointValue As Double
        Public MinMove As Double
        Public Margin As Double
        Public CommissionAmount As Double
        Public CommissionPercent As Double
        Public SlippageContractAmount As Double
        Public SlippageTradeAmount As Double
        Public MarginType As Integer
        Public InvestmentType As Integer
        Public ConversionRateID As Integer
        Public CommissionMethod As Integer
        Public PriceSourceID As Integer
        Public SessionStartTime As Integer
        Public SessionEndTime As Integer
        Public DisplayType As Integer
    End Structure

    ''' <summary>
    ''' One instrument category (InstrumentCategory table).
    ''' </summary>
    Public Structure InstrumentCategoryRecord
        Public InstrumentCategory As Integer
        Public InstrumentCategoryName As String
        Public CSCategory As Integer
        Public MarginType As Integer
    End Structure

    ''' <summary>
    ''' Default commission and slippage of one category (CommissionSlippage table).
    ''' </summary>
    Public Class InstrumentCommissionSlippageDefaultRecord1
        ''' <summary>
        ''' Unlike the structures in this file, this is a class, so assigning it shares one instance
        ''' and edits through any variable are seen by all of them.
        ''' </summary>
        Public CSCategory As enumCSCategory
        Public CSCategoryName As String
        Public CommissionCalculationMethod As enumCommissionMethod
        Public CommissionAmount As Double
        Public CommissionPercent As Double
        Public SlippageContractAmount As Double
        Public SlippageTradeAmount As Double

        ''' <summary>
        ''' An empty record.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the current CommissionSlippage row.
        ''' </summary>
        Public Sub New(ByVal dr As IDataReader)
            ' CType from Integer to an enumeration accepts any number, even one that is not a
            ' declared member. A missing or null column gives 0.
            CSCategory = CType(ReadInt(dr, "CSCategory"), enumCSCategory)
            ' The CSDescription column fills CSCategoryName. Convert.ToString of Nothing returns
            ' an empty string, so a missing or null description never leaves the field as Nothing.
            CSCategoryName = Convert.ToString(ReadValue(dr, "CSDescription"))
            CommissionCalculationMethod = CType(ReadInt(dr, "CommissionMethod"), enumCommissionMethod)
            ' The four amount fields become 0 when their column is missing or null.
            CommissionAmount = ReadDouble(dr, "CommissionAmount")
            CommissionPercent = ReadDouble(dr, "CommissionPercent")
            SlippageContractAmount = ReadDouble(dr, "SlippageContractAmount")
            SlippageTradeAmount = ReadDouble(dr, "SlippageTradeAmount")
        End Sub

        ''' <summary>
        ''' The loop compares column names case-insensitively and returns the first match. A missing
        ''' column and a null value both yield Nothing, so callers cannot tell them apart. Each call
        ''' rescans the columns, and the reader must already sit on a row.
        ''' </summary>
        Private Shared Function ReadValue(ByVal dr As IDataReader, ByVal name As String) As Object
            For i As Integer = 0 To dr.FieldCount - 1
                If String.Equals(dr.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then
                    If dr.IsDBNull(i) Then Return Nothing
                    Return dr.GetValue(i)
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function ReadInt(ByVal dr As IDataReader, ByVal name As String) As Integer
            Dim o As Object = ReadValue(dr, name)
            If o Is Nothing Then Return 0
            ' Convert.ToInt32 rounds a Double to the nearest whole number, with halves going to
            ' the even one, so 2.5 becomes 2 and 3.5 becomes 4. Text that is not a number throws a
            ' FormatException.
            Return Convert.ToInt32(o)
        End Function

        Private Shared Function ReadDouble(ByVal dr As IDataReader, ByVal name As String) As Double
            Dim o As Object = ReadValue(dr, name)
            If o Is Nothing Then Return 0
            Return Convert.ToDouble(o)
        End Function
    End Class

    ''' <summary>
    ''' Margin defaults (MarginSettings table).
    ''' </summary>
    Public Structure MarginSettingsRecord
        ''' <summary>
        ''' All three margin values default to zero in a new record.
        ''' </summary>
        Public EquitiesMarginPercent As Double
        Public MajorCurrencyMargin As Double
        Public MinorCurrencyMargin As Double
    End Structure

    ''' <summary>
    ''' One price data file of an instrument (Instrument_Files table).
    ''' </summary>
    Public Structure InstrumentFileRecord
        ''' <summary>
        ''' Each ID starts at zero and FullFileName starts as Nothing; nothing here checks that the
        ''' file exists.
        ''' </summary>
        Public InstrumentFileID As Integer
        Public InstrumentID As Integer
        Public CompressionID As Integer
        Public Minutes As Integer
        Public FullFileName As String
        Public FileFormatID As Integer
    End Structure

    ''' <summary>
    ''' One price series (Price table).
    ''' </summary>
    Public Structure PriceRecord
        ''' <summary>
        ''' CompressionID and CompressionName are stored side by side, and nothing keeps the two
        ''' consistent.
        ''' </summary>
        Public ID As Integer
        Public Modified As Date
        Public InstrumentID As Integer
        Public Symbol As String
        Public StartDate As Date
        Public EndDate As Date
        Public CompressionID As Integer
        Public CompressionName As String
        Public Minutes As Integer
        Public VolumeType As Integer
    End Structure

    ''' <summary>
    ''' One price bar of a price series.
    ''' </summary>
    Public Structure PriceBarRecord
        Public PriceID As Integer
        Public PriceDate As Date
        ''' <summary>
        ''' The price fields use lower-case names, unlike the Open, High, Low and Close fields of
        ''' SystemGroupPBar.
        ''' </summary>
        Public openPrice As Double
        Public highPrice As Double
        Public lowPrice As Double
        Public closePrice As Double
        Public vol As Double
        Public openInterest As Double
    End Structure

    ''' <summary>
    ''' A currency (Currency table).
    ''' </summary>
    Public Structure CurrencyRecord
        ''' <summary>
        ''' Every field is a string that starts as Nothing.
        ''' </summary>
        Public Name As String
        Public Description As String
        Public Symbol As String
        Public FormatString As String
    End Structure

    ''' <summary>
    ''' An exchange rate between two currencies and the price series that give it.
    ''' </summary>
    Public Structure CurrencyExchangeRecord
        ''' <summary>
        ''' The fields come in numbered groups for two price series, each with a bid ID, an ask ID
        ''' and an inversion flag. The inversion flags default to False.
        ''' </summary>
        Public ExchangeRateID As Integer
        Public IsDailyRate As Boolean
        Public ExchangeSymbol As String
        Public BaseSymbol As String
        Public InstrumentID1 As Integer
        Public InstrumentAskID1 As Integer
        Public InstrumentID2 As Integer
        Public InstrumentAskID2 As Integer
        Public PriceID1 As Integer
        Public PriceAskID1 As Integer
        Public PriceID2 As Integer
        Public PriceAskID2 As Integer
        Public Symbol1 As String
        Public SymbolAsk1 As String
        Public Symbol2 As String
        Public SymbolAsk2 As String
        Public InversePrice1 As Boolean
        Public InversePrice2 As Boolean
    End Structure

    ''' <summary>
    ''' One bar of an exchange rate file.
    ''' </summary>
    Public Structure ExchangeRateBarRecord
        ''' <summary>
        ''' DateTime and Date are the same type, so RateDate matches the Date fields used elsewhere.
        ''' </summary>
        Public RateDate As DateTime
        Public WinningCF As Double
        Public LosingCF As Double
    End Structure

    ''' <summary>
    ''' One bid/ask exchange rate.
    ''' </summary>
    Public Structure ExchangeRatePriceRecord
        Public BarDate As Date
        Public BidRate As Double
        Public AskRate As Double
    End Structure

    ''' <summary>
    ''' One bar of a roll rate file.
    ''' </summary>
    Public Structure RollRateRecord
        ''' <summary>
        ''' RateDate defaults to Date.MinValue, and both rates default to zero.
        ''' </summary>
        Public RateDate As Date
        Public LongRate As Double
        Public ShortRate As Double
    End Structure

    ''' <summary>
    ''' A request for the roll rates of a symbol.
    ''' </summary>
    Public Structure RollRateRequest
        ''' <summary>
        ''' rrID defaults to zero and Symbol to Nothing.
        ''' </summary>
        Public rrID As Integer
        Public Symbol As String
    End Structure

    ''' <summary>
    ''' A start and end date.
    ''' </summary>
    Public Class DateRange
        ''' <summary>
        ''' DateRange is a class, so it is shared by reference. Both dates start at Date.MinValue,
        ''' and nothing checks their order.
        ''' </summary>
        Public StartDate As Date
        Public EndDate As Date
    End Class

End Namespace
