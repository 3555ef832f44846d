' Extension functions that translate between the program's own enumerations, plain integer codes
' and strings, the types from pmInterface and the market data library, and localized display text.
' Each conversion is a self-contained Select or If chain with no shared state. Any input that
' matches no case throws ArgumentOutOfRangeException rather than falling back to a default. Some
' pairs round-trip: ToLIBIntervalString and ToLIBCompressionType invert each other for Daily,
' Minute, Second and Tick, and LocalizedDescription output parses back through ToParamTypeEnum.
Imports System.Runtime.CompilerServices
Imports QuadaRo.MarketData.Common
Imports pmStruct.pmData
Imports pmInterface
Imports pmStruct

Public Module dspConverter

#Region "Compression type conversion"
    ''' <summary>
    ''' The codes run 1 through 6, with Second last at 6 rather than next to Tick; zero, a negative
    ''' value or any code above 6 throws.
    ''' </summary>
    <Extension()>
    Public Function ToCompressionType(value As Integer) As pmData.enumCompressionTypes
        Select Case value
            Case 1
                Return enumCompressionTypes.Tick
            Case 2
                Return enumCompressionTypes.Minute
            Case 3
                Return enumCompressionTypes.Daily
            Case 4
                Return enumCompressionTypes.Weekly
            Case 5
                Return enumCompressionTypes.Monthly
            Case 6
                Return enumCompressionTypes.Second
            Case Else
                Throw New ArgumentOutOfRangeException("Compression Type is unrecognized: " & Convert.ToString(value))
        End Select
    End Function

    ''' <summary>
    ''' Select Case True takes the first Case whose comparison is True. String.Compare here is
    ''' case-sensitive, so "lookinsidebardaily" throws. Weekly, Monthly and a Nothing value also
    ''' throw.
    ''' </summary>
    <Extension()>
    Public Function ToLIBCompressionType(value As String) As pmData.enumCompressionTypes
        Select Case True
            Case String.Compare(value, "LookInsideBarDaily") = 0
                Return enumCompressionTypes.Daily
            Case String.Compare(value, "LookInsideBarMinute") = 0
                Return enumCompressionTypes.Minute
            Case String.Compare(value, "LookInsideBarTick") = 0
                Return enumCompressionTypes.Tick
            Case String.Compare(value, "LookInsideBarSecond") = 0
                Return enumCompressionTypes.Second
            Case Else
                Throw New ArgumentOutOfRangeException("Compression type is not valid for LookInsideBar: " & value)
        End Select
    End Function

    ''' <summary>
    ''' Inverse of ToLIBCompressionType, for example Minute gives "LookInsideBarMinute", which maps
    ''' back to Minute. Both functions accept exactly the same four compressions.
    ''' </summary>
    <Extension()>
    Public Function ToLIBIntervalString(value As pmData.enumCompressionTypes) As String
        Select Case value
            Case pmData.enumCompressionTypes.Daily
                Return "LookInsideBarDaily"
            Case pmData.enumCompressionTypes.Minute
                Return "LookInsideBarMinute"
            Case pmData.enumCompressionTypes.Second
                Return "LookInsideBarSecond"
            Case pmData.enumCompressionTypes.Tick
                Return "LookInsideBarTick"
            Case Else
                Throw New ArgumentOutOfRangeException("Compression type is not valid for LookInsideBar: " & Convert.ToString(value))
        End Select
    End Function
#End Region

#Region "Asset Class conversion"
    ''' <summary>
    ''' The Integer argument is compared against enumAssetClass members, so a stored class code
    ''' needs no cast. Only the equities, futures and forex classes have a localized display name.
    ''' </summary>
    <Extension()>
    Public Function ToAssetClassString(value As Integer) As String
        Select Case value
            Case pmData.enumAssetClass.Equities_Stock
                Return pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES
            Case pmData.enumAssetClass.Futures
                Return pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES
            Case pmData.enumAssetClass.Forex
                Return pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX
            Case Else
                Throw New ArgumentOutOfRangeException("value", "Asset class value is not valid" & value)
        End Select
    End Function

    ''' <summary>
    ''' For example, 3 January 0001 at 18:00 is 2.75 days after the base date, which floors to 2 and
    ''' becomes day 3.
    ''' </summary>
    <Extension()>
    Public Function ConvertDateToDays(value As DateTime) As Integer
        ' 1 January 0001 is day 1 and 2 January 0001 is day 2. The fractional day is dropped,
        ' so the time of day does not change the day number.
        Return CType(Math.Floor((value - New DateTime(1, 1, 1)).TotalDays), Integer) + 1
    End Function

#End Region

    ''' <summary>
    ''' Each type is accepted in three spellings: the English name ignoring case, the numeric code
    ''' as exact text, or the localized display text ignoring case. For example, "truefalse" and "3"
    ''' both give exTrueFalse, while " 3" with a leading space throws. Branches are tested Numeric,
    ''' Character, TrueFalse, Expression, so the first match wins.
    ''' </summary>
    <Extension()>
    Public Function ToParamTypeEnum(theValue As String) As pmData.enumParamType
        ' Try to parse the string into its corresponding enumerated type.

        ' compare to symbols
        If String.Compare(theValue, "Numeric", True) = 0 OrElse String.Compare(theValue, "1") = 0 _
            OrElse String.Compare(theValue, pmResources.Properties.Resources.DISPLAY_PARAMTYPE_NUMERIC, True) = 0 Then
            Return pmData.enumParamType.exNumeric
        ElseIf String.Compare(theValue, "Character", True) = 0 OrElse String.Compare(theValue, "2") = 0 _
            OrElse String.Compare(theValue, pmResources.Properties.Resources.DISPLAY_PARAMTYPE_CHARACTER, True) = 0 Then
            Return pmData.enumParamType.exCharacter
        ElseIf String.Compare(theValue, "TrueFalse", True) = 0 OrElse String.Compare(theValue, "3") = 0 _
            OrElse String.Compare(theValue, pmResources.Properties.Resources.DISPLAY_PARAMTYPE_TRUEFALSE, True) = 0 Then
            Return pmData.enumParamType.exTrueFalse
        ElseIf String.Compare(theValue, "Expression", True) = 0 OrElse String.Compare(theValue, "4") = 0 _
            OrElse String.Compare(theValue, pmResources.Properties.Resources.DISPLAY_PARAMTYPE_EXPRESSION, True) = 0 Then
            Return pmData.enumParamType.exExpression
        Else
            Throw New ArgumentOutOfRangeException("value", "ParamType value is not valid" & theValue)
        End If

    End Function

    ''' <summary>
    ''' Returns the same resource text that ToParamTypeEnum recognizes, so a type shown to the user
    ''' parses back to the same value.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function LocalizedDescription(ByVal value As pmData.enumParamType) As String
        ' Convert a enumParamType to localized string
        Select Case value
            Case pmData.enumParamType.exNumeric
                Return pmResources.Properties.Resources.DISPLAY_PARAMTYPE_NUMERIC
            Case pmData.enumParamType.exCharacter
                Return pmResources.Properties.Resources.DISPLAY_PARAMTYPE_CHARACTER
            Case pmData.enumParamType.exTrueFalse
                Return pmResources.Properties.Resources.DISPLAY_PARAMTYPE_TRUEFALSE
            Case pmData.enumParamType.exExpression
                Return pmResources.Properties.Resources.DISPLAY_PARAMTYPE_EXPRESSION
            Case Else
                Throw New ArgumentOutOfRangeException("value", "enumParamType value is not valid" & value)
        End Select
    End Function

    ''' <summary>
    ''' Only Numeric, Character and TrueFalse have a counterpart, so exExpression can never come
    ''' from this route; any other value throws.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToParamType(ByVal value As pmInterface.pmExData.exParamType) As pmData.enumParamType
        Select Case value
            Case pmInterface.pmExData.exParamType.Numeric
                Return pmData.enumParamType.exNumeric
            Case pmInterface.pmExData.exParamType.Character
                Return pmData.enumParamType.exCharacter
            Case pmInterface.pmExData.exParamType.TrueFalse
                Return pmData.enumParamType.exTrueFalse
            Case Else
                Throw New ArgumentOutOfRangeException("value", _
                                                      String.Concat("exParamType value is not valid", value))
        End Select
    End Function

    ''' <summary>
    ''' The external Value becomes both the default and the current value, and the record starts not
    ''' ranged with CurVal 0.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToParameterRecord(ByVal value As pmInterface.pmExData.exParameterRecord) As pmData.ParameterRecord

        Dim oParameterRecord As pmData.ParameterRecord
        oParameterRecord.Name = value.Name
        oParameterRecord.Type = ToParamType(value.PType)
        oParameterRecord.DefaultValue = value.Value
        oParameterRecord.Value = value.Value
        oParameterRecord.Ranged = False ' default
        oParameterRecord.Description = value.Description
        oParameterRecord.CurVal = 0
        ' A numeric parameter that parses gets a range collapsed to one value; for example, "14"
        ' gives CurVal, Min and Max of 14 with step 1. Parse failures and non-numeric types keep
        ' CurVal 0 and leave Min, Max and ParmStep unset.
        If oParameterRecord.Type = enumParamType.exNumeric Then
            Dim dVal As Double = 0
            ' TryParse uses the current culture, so its decimal and grouping separators decide how
            ' text like "1.5" is read.
            If Double.TryParse(value.Value.ToString, dVal) Then
                oParameterRecord.CurVal = dVal
                oParameterRecord.Min = dVal
                oParameterRecord.Max = dVal
                oParameterRecord.ParmStep = 1
            End If
        End If
        Return oParameterRecord
    End Function

    ''' <summary>
    ''' Futures and Options share code 1. Forex is 2, Index is 3 and Equities is 4; any other
    ''' category throws with its name in the message.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToPMAssetClass(ByVal value As SymbolCategory) As Integer
        Select Case value
            Case SymbolCategory.Forex
                Return 2
            Case SymbolCategory.Futures, SymbolCategory.Options
                Return 1
            Case SymbolCategory.Index
                Return 3
            Case SymbolCategory.Equities
                Return 4
            Case Else
                Throw New ArgumentOutOfRangeException("MarketData type is not supported in Portfolio Maestro: " & value.ToString)
        End Select
    End Function

End Module
