' Turns stored portfolio-settings rows into a localized, display-ready table for a report, and
' appends title and data rows to a seven-column equity results table. LoadSettingsTable first
' builds a ReportFormatter from the given currency culture and stores it in the shared mFormatter
' field. It then walks the settings rows and emits one label/value row per recognised field.
' GetParameterString and GetLIBSettings decode the colon-separated encodings held in those rows.
' GetParameterString reads mFormatter, so it only works after LoadSettingsTable has set it. Stored
' numbers are always parsed with the invariant culture, while display text goes through the
' formatter and the resource strings.
Imports PortfolioMaestro
Imports pmInterface.IfReports
Imports pmStruct
Imports pmStruct.Schedule
Imports pmStruct.Data
Imports pmStruct.pmData
Imports pmStruct.CommonEnumerations
Imports pmStruct.StrategyClasses
Imports pmStruct.Ranking
Imports pmStruct.Resolution
Imports pmResources.Properties
Imports pmResources.Properties.Resources
Imports pmDataSetProviders.PortfolioMaestro.StringUtils
Imports pmError.Errors

Partial Public Class dspAnalysis
    Inherits dspBase

    ''' <summary>
    ''' Each input row yields at most one output row, in input order, so header rows such as
    ''' strategy group or instrument list stay above the PADDING-indented rows that follow them. Any
    ''' number that fails to parse falls back to a per-field default instead of throwing. Some rows
    ''' add nothing: a field ID matching no branch, or a commission, slippage or dollar-size
    ''' encoding with the wrong number of colon parts.
    ''' </summary>
    Public Function LoadSettingsTable(ByRef dtSettingValues As DataTable, ByRef currencyCulture As System.Globalization.CultureInfo) As DataTable
        Dim lstData As New List(Of String)
        Dim dt As DataTable
        Dim nFieldID As Integer
        Dim sName As String
        Dim sVal As String
        Dim sValDec As String
        Dim d, t, d3 As Double
        Dim nVal As Integer
        Dim nCount As Integer
        Dim nType As Integer

        'use the display culture...
        mFormatter = New pmReports.ReportFormatter(currencyCulture, teldeviaCustomization.Instance().UserCulture(), teldeviaCustomization.Instance().USCulture())

        ' Name holds the label and Value the display text. ValueDec is numeric and carries the raw
        ' parsed number only for initial capital and the risk-free rate; the other field rows put
        ' 0.0 there.
        dt = New DataTable("Settings")
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Value", GetType(String))
        dt.Columns.Add("ValueDec", GetType(Double))

        For Each drow As DataRow In dtSettingValues.Rows

            ' Name and Value are often plain text for display. Value2 (sValDec) usually holds the
            ' machine-readable form: a number, a 0/1 flag or a colon-separated list.
            nFieldID = GetDBInteger(drow, "FieldID")
            sName = GetDBString(drow, "Name")
            sVal = GetDBString(drow, "Value")
            sValDec = GetDBString(drow, "Value2")

            Select Case nFieldID
                Case ReportEnums.PortfolioSettings.Unknown
                    ' An Unknown field still adds a fully blank row, which acts as a spacer in the
                    ' report.
                    dt.Rows.Add(New Object() {String.Empty, String.Empty, 0.0})
                Case ReportEnums.PortfolioSettings.PortfolioName
                    dt.Rows.Add(New Object() {STR_REPORT_PORTFOLIO_NAME, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.NapName
                    dt.Rows.Add(New Object() {STR_REPORT_CREATED_USING_SFTW, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.StartDate
                    ' Value2 holds an OLE Automation date number, where the whole part counts days
                    ' and the fraction is the time of day. A value of 0 or an unparsable value
                    ' shows the no-bars text instead of a date.
                    If Not Double.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                    If d = 0.0 Then
                        dt.Rows.Add(New Object() {STR_REPORT_START_DATE, STR_REPORT_NO_BARS_IN_BACKTEST, 0.0})
                    Else
                        dt.Rows.Add(New Object() {STR_REPORT_START_DATE, mFormatter.Format(Date.FromOADate(d), STR_REPORT_NO_BARS_IN_BACKTEST), 0.0})
                    End If
                Case ReportEnums.PortfolioSettings.EndDate
                    If Not Double.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                    If d = 0.0 Then
                        dt.Rows.Add(New Object() {STR_REPORT_END_DATE, STR_REPORT_NO_BARS_IN_BACKTEST, 0.0})
                    Else
                        dt.Rows.Add(New Object() {STR_REPORT_END_DATE, mFormatter.Format(Date.FromOADate(d), STR_REPORT_NO_BARS_IN_BACKTEST), 0.0})
                    End If
                Case ReportEnums.PortfolioSettings.InitialCapital
                    If Not Double.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                    ' The raw amount is kept in ValueDec beside the formatted currency text, so
                    ' the number can be read back without parsing display text.
                    dt.Rows.Add(New Object() {STR_INITIAL_CAPITAL, mFormatter.FormatCurrency(d, String.Empty), d})
                Case ReportEnums.PortfolioSettings.BaseCurrency
                    dt.Rows.Add(New Object() {STR_BASE_CURRENCY, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.UseIntradayData
                    ' Only a stored 1 counts as enabled; any other number, or text that doesn't
                    ' parse, shows as disabled. The reversing-trades flag below and the scaling
                    ' flag later use the same rule.
                    If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                    If nVal = 1 Then
                        dt.Rows.Add(New Object() {STR_LIMIT_AND_STOP_TRIGGERS, STR_ENABLED, 0.0})
                    Else
                        dt.Rows.Add(New Object() {STR_LIMIT_AND_STOP_TRIGGERS, STR_DISABLED, 0.0})
                    End If
                Case ReportEnums.PortfolioSettings.ReverseSignals
                    If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                    If nVal = 1 Then
                        dt.Rows.Add(New Object() {STR_REVERSING_TRADES, STR_ENABLED, 0.0})
                    Else
                        dt.Rows.Add(New Object() {STR_REVERSING_TRADES, STR_DISABLED, 0.0})
                    End If
                Case ReportEnums.PortfolioSettings.RiskFreeRate
                    If Not Double.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                    ' The rate is stored in percentage points and divided by 100 before
                    ' formatting, so a stored 2.5 reaches FormatPercentage as 0.025, while
                    ' ValueDec keeps 2.5.
                    dt.Rows.Add(New Object() {STR_RISK_FREE_RATE, mFormatter.FormatPercentage(d / 100.0, String.Empty), d})

                Case ReportEnums.PortfolioSettings.SharpePeriod
                    If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0

                    ' An unparsable period code becomes 0 before PeriodType.FromInt maps it to a
                    ' period whose localized name is shown.
                    Dim tc As pmStruct.Data.PeriodType = pmStruct.Data.PeriodType.FromInt(nVal)
                    dt.Rows.Add(New Object() {STR_SHARPE_PERIOD, tc.ToLocalizedString, 0.0})

                Case ReportEnums.PortfolioSettings.ConstraintString
                    dt.Rows.Add(New Object() {STR_PORTFOLIO_CONSTRAINTS, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.ConstraintInstList
                    ' An empty excluded-instrument list shows an indented None row; otherwise the
                    ' stored Name and Value are shown as they are.
                    If sVal = String.Empty Then
                        dt.Rows.Add(New Object() {PADDING & STR_NONE, String.Empty, 0.0})
                    Else
                        dt.Rows.Add(New Object() {sName, sVal, 0.0})
                    End If
                Case ReportEnums.PortfolioSettings.ConstraintStop
                    dt.Rows.Add(New Object() {STR_PORTFOLIO_STOP_STRATEGY, sVal, 0.0})

                Case ReportEnums.PortfolioSettings.ConstraintRanking
                    'blank out templates for None option
                    If sVal = String.Empty Then
                        dt.Rows.Add(New Object() {PADDING & STR_NONE, String.Empty, 0.0})
                    Else
                        If sVal = String.Empty Then
                            dt.Rows.Add(New Object() {sName, String.Empty, 0.0})
                        Else
                            dt.Rows.Add(New Object() {sName, GetParameterString(sVal, sValDec), 0.0})
                        End If
                    End If

                Case ReportEnums.PortfolioSettings.RuleSignalStrategyGroup
                    dt.Rows.Add(New Object() {DISPLAY_COMPONENT_TYPE_STRATEGY_GROUP, String.Empty, 0.0})
                Case ReportEnums.PortfolioSettings.RuleSignalGroupName
                    dt.Rows.Add(New Object() {PADDING & STR_NAME, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.RuleSignalGroupAssetType
                    If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                    ' Futures and Equities get their own text, and every other code, including 0
                    ' from an unparsable value, is shown as forex.
                    Select Case nVal
                        Case Enumerations.AssetType.Futures
                            sVal = DISPLAY_ASSET_TYPE_FUTURES
                        Case Enumerations.AssetType.Equities
                            sVal = DISPLAY_ASSET_TYPE_EQUITIES
                        Case Else
                            sVal = DISPLAY_ASSET_TYPE_FOREX
                    End Select
                    dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_ASSERT_CLASS, sVal, 0.0})

                Case ReportEnums.PortfolioSettings.RuleSignalGroupMaxBarCount
                    If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                    dt.Rows.Add(New Object() {PADDING & STR_MAX_BARS_REFERENCED, mFormatter.Format(nVal), 0.0})

                Case ReportEnums.PortfolioSettings.RuleSignalLIBSettings
                    dt.Rows.Add(New Object() {PADDING & STR_LOOK_INSIDE_BAR, GetLIBSettings(sValDec), 0.0})

                Case ReportEnums.PortfolioSettings.RuleSignalGroupCommissions
                    ' Value2 is "amount:mode:extra" and must split into exactly three parts, or no
                    ' commission row is added. An unparsable mode becomes 1, meaning per trade.
                    ' Mode 0 reads the third part as the unit kind: 1 per contract, 3 per share
                    ' (also the fallback), anything else per unit. So "5:0:1" shows 5 as currency
                    ' per contract. Mode 2 shows the amount as a percentage of trade amount. Modes
                    ' 3 and 4 read the third part as a percentage combined with the amount. A mode
                    ' outside 0 to 4 adds no row.
                    Dim ary() As String = sValDec.Split(CType(":", Char))
                    If ary.Length = 3 Then
                        If Not Double.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                        If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 1
                        Select Case nVal
                            Case 1
                                sVal = String.Format("{0} {1}", mFormatter.FormatCurrency(d, String.Empty), STR_PER_TRADE)
                                dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_COMMISSIONS, sVal, 0.0})
                            Case 0
                                If Not Integer.TryParse(ary(2), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nCount) Then nCount = 3
                                Dim ssTp As String
                                Select Case nCount
                                    Case 1
                                        ssTp = STR_PER_CONTRACT
                                    Case 3
                                        ssTp = STR_PER_SHARE
                                    Case Else
                                        ssTp = STR_PER_UNIT
                                End Select
                                sVal = String.Format("{0} {1}", mFormatter.FormatCurrency(d, String.Empty), ssTp)
                                dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_COMMISSIONS, sVal, 0.0})
                            Case 2
                                sVal = String.Format("{0}{1}", mFormatter.FormatPercentage(d, String.Empty), STR_PCT_TRADE_AMOUNT)
                                dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_COMMISSIONS, sVal, 0.0})
                            Case 3
                                If Not Double.TryParse(ary(2), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, t) Then t = 0.0
                                sVal = String.Format(STR_PER_TRADE_PCT_AMOUNT, mFormatter.FormatCurrency(d, String.Empty), mFormatter.FormatPercentage(t, String.Empty))
                                dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_COMMISSIONS, sVal, 0.0})
                            Case 4
                                If Not Double.TryParse(ary(2), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, t) Then t = 0.0
                                sVal = String.Format(STR_MAX_PER_TRADE_PCT_AMOUNT, mFormatter.FormatCurrency(d, String.Empty), mFormatter.FormatPercentage(t, String.Empty))
                                dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_COMMISSIONS, sVal, 0.0})
                        End Select
                    End If

                Case ReportEnums.PortfolioSettings.RuleSignalGroupSlippage
                    Dim ary() As String = sValDec.Split(CType(":", Char))
                    ' Value2 is "amount:mode" and needs exactly two parts. Mode 1 shows the amount
                    ' per trade, and any other mode, including an unparsable one read as 0, shows
                    ' it per contract.
                    If ary.Length = 2 Then
                        If Not Double.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                        If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                        sVal = String.Format("{0} {1}", mFormatter.FormatCurrency(d, String.Empty), If(nVal = 1, STR_PER_TRADE, STR_PER_CONTRACT))                 'EXENG
                        dt.Rows.Add(New Object() {PADDING & STR_SLIPPAGE, sVal, 0.0})
                    End If

                Case ReportEnums.PortfolioSettings.RuleSignalGroupPyramiding
                    If Not Double.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                    ' The pyramiding count goes through the general number formatter and then
                    ' fills the orders-in-same-direction format.
                    sVal = String.Format(STR_ORDERS_SAME_DIRECTION_FORMAT, mFormatter.Format(d, String.Empty))
                    dt.Rows.Add(New Object() {PADDING & STR_PYRAMIDING, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.RuleSignalGroupPyramidingMaxPosition
                    If Not Double.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                    sVal = String.Format(STR_PYRAMIDING_MAX_POSITION_SIZE, mFormatter.Format(d, String.Empty))
                    ' The label is left blank so this row reads as a continuation of the
                    ' pyramiding row above it.
                    dt.Rows.Add(New Object() {String.Empty, sVal, 0.0})

                Case ReportEnums.PortfolioSettings.RuleSignalGroupSizeFixedSize
                    If Not Double.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                    sVal = String.Format(STR_TRADE_SIZE_FIXED_AMOUNT_FORMAT, mFormatter.Format(d, String.Empty))
                    dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_TRADE_SIZE, sVal, 0.0})


                Case ReportEnums.PortfolioSettings.RuleSignalGroupSizeDollars
                    ' Value2 must hold exactly three colon-separated numbers. They fill the three
                    ' placeholders of the dollars-per-trade format in order, and any part that
                    ' fails to parse shows as 0.
                    Dim ary() As String = sValDec.Split(CType(":", Char))
                    If ary.Length = 3 Then
                        If Not Double.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0.0
                        If Not Double.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, t) Then t = 0.0
                        If Not Double.TryParse(ary(2), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d3) Then d3 = 0.0
                        sVal = String.Format(STR_TRADE_SIZE_DOLLARS_PER_TRADE_FORMAT, mFormatter.Format(d, String.Empty), mFormatter.Format(t, String.Empty), mFormatter.Format(d3, String.Empty))    'EXENG
                        dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_TRADE_SIZE, sVal, 0.0})
                    End If

                Case ReportEnums.PortfolioSettings.RuleSignalStrategy
                    dt.Rows.Add(New Object() {DISPLAY_COMPONENT_TYPE_STRATEGY, String.Empty, 0.0})

                Case ReportEnums.PortfolioSettings.RuleSignalStrategyName
                    ' With an empty Value only the Name is shown. Otherwise Value becomes the
                    ' parameter label and Value2 the encoded parameter value.
                    If sVal = String.Empty Then
                        dt.Rows.Add(New Object() {sName, String.Empty, 0.0})
                    Else
                        dt.Rows.Add(New Object() {sName, GetParameterString(sVal, sValDec), 0.0})
                    End If

                Case ReportEnums.PortfolioSettings.RuleMoneyManagement
                    dt.Rows.Add(New Object() {STR_MONEY_MANAGEMENT, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.RuleMoneyManagementName
                    'If it is disabled, show None
                    If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                    If nVal = 1 Then
                        dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_NONE, String.Empty, 0.0})
                    Else
                        ' An unparsable Value2 counts as 0, so a money management rule is listed
                        ' by name unless Value2 is exactly 1.
                        If sVal = String.Empty Then
                            dt.Rows.Add(New Object() {sName, String.Empty, 0.0})
                        Else
                            dt.Rows.Add(New Object() {sName, GetParameterString(sVal, sValDec), 0.0})
                        End If
                    End If

                Case ReportEnums.PortfolioSettings.DataSeries
                    dt.Rows.Add(New Object() {STR_ADDITIONAL_DATA_SERIES, String.Empty, 0.0})

                Case ReportEnums.PortfolioSettings.DataSeriesValue
                    ' For this field, Name holds the series number, used as "Additional data
                    ' series N". Only series 1 decodes an interval from Value2 as "type:count";
                    ' other series show the generic interval text. For example, a minute type with
                    ' count 5 fills the minutes format with 5.
                    If Not Integer.TryParse(sName, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                    If Not Integer.TryParse(sVal, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nCount) Then nCount = 0
                    sName = PADDING & String.Format(STR_ADDITIONAL_DATA_SERIES_FORMAT, Convert.ToString(nVal))
                    sVal = STR_ADDITIONAL_DATA_SERIES_INTERVAL
                    If nVal = 1 Then
                        Dim ary() As String = sValDec.Split(CType(":", Char))
                        ' Value2 for series 1 must contain a colon when its type is minute or
                        ' second, because the count is read from the second part.
                        If Not Integer.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nType) Then nType = 0
                        If nType = enumCompressionTypes.MINUTE Then
                            If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nCount) Then nCount = 0
                            sVal = String.Format(STR_ADDITIONAL_DATA_SERIES_INTERVAL_MINUTES_FORMAT, mFormatter.Format(nCount))
                        ElseIf nType = enumCompressionTypes.SECOND Then
                            If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nCount) Then nCount = 0
                            sVal = String.Format(STR_ADDITIONAL_DATA_SERIES_INTERVAL_SECONDS_FORMAT, mFormatter.Format(nCount))
                        Else
                            ' Compression types other than minute and second are shown by their
                            ' enum member name. A number with no matching member is printed as the
                            ' number itself, as Enum.ToString does.
                            sVal = String.Format(STR_ADDITIONAL_DATA_SERIES_INTERVAL_OTHER_FORMAT, CType(nType, enumCompressionTypes).ToString("G"))
                        End If
                    End If
                    dt.Rows.Add(New Object() {sName, sVal, 0.0})


                Case ReportEnums.PortfolioSettings.DataSeriesFixedData1
                    ' Name holds the symbol number. A Value2 of 1 marks fixed data, shown as the
                    ' fixed-symbol format plus the data1 suffix. Otherwise an empty Value falls
                    ' back to the custom-symbol format with that number, and a non-empty Value is
                    ' shown with the stored Name.
                    If Not Integer.TryParse(sName, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                    If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nCount) Then nCount = 0
                    If nCount = 1 Then
                        dt.Rows.Add(New Object() {String.Empty, String.Format(STR_FIXED_DATA_SYMBOL_FORMAT, mFormatter.Format(nVal)) & STR_FIXED_DATA_SYMBOL_DATA1, 0.0})

                    Else
                        If sVal = String.Empty Then
                            sVal = String.Format(STR_CUSTOM_DATA_SYMBOL_FORMAT, nVal)
                            dt.Rows.Add(New Object() {String.Empty, sVal, 0.0})
                        Else
                            dt.Rows.Add(New Object() {sName, sVal, 0.0})
                        End If

                    End If


                Case ReportEnums.PortfolioSettings.InstrumentList
                    dt.Rows.Add(New Object() {DISPLAY_COMPONENT_TYPE_INSTRUMENT_LIST, String.Empty, 0.0})
                Case ReportEnums.PortfolioSettings.InstrumentListName
                    dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_NAME, sVal, 0.0})
                Case ReportEnums.PortfolioSettings.InstrumentSymbol
                    ' An empty Name makes the symbol a continuation row with no label. Otherwise
                    ' Name fills the symbol-session label.
                    If sName = String.Empty Then
                        dt.Rows.Add(New Object() {String.Empty, sVal, 0.0})
                    Else
                        dt.Rows.Add(New Object() {PADDING & String.Format(STR_REPORT_SYMBOL_SESSION_FORMAT, sName), sVal, 0.0})
                    End If
                Case Else
                    ' The remaining field IDs are matched by this If/ElseIf chain, and an ID that
                    ' matches none of them adds no row.
                    If ReportEnums.PortfolioSettings.Interval = nFieldID Then
                        ' Unlike most fields, the interval is read from Value, not Value2, as
                        ' "type:count". An unparsable type falls back to DAY, which is shown
                        ' through the other-interval format by its member name.
                        Dim ary() As String = sVal.Split(CType(":", Char))
                        If Not Integer.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nType) Then nType = enumCompressionTypes.DAY
                        If nType = enumCompressionTypes.MINUTE Then
                            ' Minute and second types read the count from the second part, so the
                            ' stored Value must contain a colon for them.
                            If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nCount) Then nCount = 0
                            sVal = String.Format(STR_ADDITIONAL_DATA_SERIES_INTERVAL_MINUTES_FORMAT, mFormatter.Format(nCount))
                        ElseIf nType = enumCompressionTypes.SECOND Then
                            If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nCount) Then nCount = 0
                            sVal = String.Format(STR_ADDITIONAL_DATA_SERIES_INTERVAL_SECONDS_FORMAT, mFormatter.Format(nCount))
                        Else
                            sVal = String.Format(STR_ADDITIONAL_DATA_SERIES_INTERVAL_OTHER_FORMAT, CType(nType, enumCompressionTypes).ToString("G"))
                        End If
                        dt.Rows.Add(New Object() {STR_REPORT_INTERVAL, sVal, 0.0})

                    ElseIf ReportEnums.PortfolioSettings.InstrumentLiquidity = nFieldID Then
                        ' A Value2 of 1 selects the trade-volume wording; any other value selects
                        ' the tick-count wording.
                        If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                        If nVal = 1 Then
                            dt.Rows.Add(New Object() {String.Empty, STR_REPORT_TRADE_VOLUME, 0.0})
                        Else
                            dt.Rows.Add(New Object() {String.Empty, STR_REPORT_TRADE_VOLUME_TICK_COUNT, 0.0})
                        End If
                    ElseIf ReportEnums.PortfolioSettings.RankingScalingGroup = nFieldID Then
                        dt.Rows.Add(New Object() {STR_RANKING, sVal, 0.0})
                    ElseIf ReportEnums.PortfolioSettings.RankingMethodName = nFieldID Then
                        If sVal = String.Empty Then
                            dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_NONE, String.Empty, 0.0})
                        Else
                            dt.Rows.Add(New Object() {PADDING & pmResources.Properties.Resources.STR_NAME, sVal, 0.0})
                        End If
                    ElseIf ReportEnums.PortfolioSettings.RankingSelection = nFieldID Then
                        ' Value holds the ranking type and Value2 the number. Percentile ranking
                        ' shows the number through Ordinal, and any other type puts the number
                        ' straight into the rank format.
                        If Not Integer.TryParse(sVal, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nType) Then nType = 0
                        If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                        Dim sRankedBy As String = String.Empty
                        If nType = enumRankingType.RANK_BY_PERCENTILE Then
                            sRankedBy = String.Format(STR_REPORT_RANKED_BY_PERCENTILE, Ordinal(nVal))
                        Else
                            sRankedBy = String.Format(STR_REPORT_RANKED_BY_RANK, nVal)
                        End If
                        dt.Rows.Add(New Object() {PADDING & STR_REPORT_RANKING_SELECTION, sRankedBy, 0.0})
                    ElseIf ReportEnums.PortfolioSettings.RankingMethodDLL = nFieldID Then
                        dt.Rows.Add(New Object() {PADDING & STR_REPORT_RANKING_DLL_FORMAT, sVal, 0.0})
                    ElseIf ReportEnums.PortfolioSettings.RankingMethodClass = nFieldID Then
                        dt.Rows.Add(New Object() {PADDING & STR_REPORT_RANKING_CLASS, sVal, 0.0})
                    ElseIf ReportEnums.PortfolioSettings.RankingFrequency = nFieldID Then
                        ' Value2 is "type:count" and is turned into interval text by
                        ' PriceInterval. A type that fails to parse becomes DAY and a count that
                        ' fails to parse becomes 0, but Value2 must still contain a colon because
                        ' the second part is read without a length check.
                        Dim ary() As String = sValDec.Split(CType(":", Char))
                        If Not Integer.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nType) Then nType = enumCompressionTypes.DAY
                        If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                        sVal = String.Format(STR_REPORT_RANKING_FREQUENCY_FORMAT, PriceInterval(nType, nVal))    'EXENG
                        dt.Rows.Add(New Object() {String.Empty, sVal, 0.0})
                    ElseIf ReportEnums.PortfolioSettings.RankingCalcBasisInterval = nFieldID Then
                        Dim ary() As String = sValDec.Split(CType(":", Char))
                        If Not Integer.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nType) Then nType = enumCompressionTypes.DAY
                        If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                        sVal = String.Format(STR_REPORT_RANKING_CALCULATION_BASIS, PriceInterval(nType, nVal))
                        dt.Rows.Add(New Object() {String.Empty, sVal, 0.0})
                    ElseIf ReportEnums.PortfolioSettings.RankingParameter = nFieldID Then
                        ' A ranking parameter uses the stored Name as its label and decodes Value
                        ' and Value2 through GetParameterString.
                        dt.Rows.Add(New Object() {sName, GetParameterString(sVal, sValDec), 0.0})
                    ElseIf ReportEnums.PortfolioSettings.ScalingGroup = nFieldID Then
                        dt.Rows.Add(New Object() {STR_SCALING, String.Empty, 0})
                    ElseIf ReportEnums.PortfolioSettings.ScalingFieldEnabled = nFieldID Then
                        If Not Integer.TryParse(sValDec, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, nVal) Then nVal = 0
                        If nVal = 1 Then
                            dt.Rows.Add(New Object() {STR_VALUE, STR_ENABLED, 0.0})
                        Else
                            dt.Rows.Add(New Object() {STR_VALUE, STR_DISABLED, 0.0})
                        End If
                    ElseIf ReportEnums.PortfolioSettings.ConstraintInstListHeader = nFieldID Then
                        dt.Rows.Add(New Object() {STR_REPORT_EXCLUDED_INSTRUMENTS, String.Empty, 0.0})
                    ElseIf ReportEnums.PortfolioSettings.ConstraintInstListSuffix = nFieldID Then
                        dt.Rows.Add(New Object() {sName, sVal, "0"})

                    End If

            End Select

        Next

        ' The table is returned newly built; the rows of dtSettingValues are only read.
        Return dt
    End Function

    ''' <summary>
    ''' val is read as "kind:value". N formats the value as a number through mFormatter, so "N:12.5"
    ''' with sname "Length" gives "Length: " followed by 12.5 in the display culture. B gives "True"
    ''' only for "1" and "False" for anything else. Any other kind shows the value text unchanged.
    ''' Only the text between the first and second colon is used. A val with no colon comes back
    ''' unchanged and without the sname label, so mFormatter must already be set by
    ''' LoadSettingsTable only for the N case.
    ''' </summary>
    Private Function GetParameterString(ByVal sname As String, ByVal val As String) As String
        Dim ary() As String = val.Split(CType(":", Char))
        Dim s As String = val
        If ary.Length > 1 Then
            Dim d As Double
            Select Case ary(0)
                Case "N"
                    If Not Double.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then d = 0
                    s = mFormatter.Format(d, String.Empty)
                Case "B"
                    If ary(1) = "1" Then
                        s = "True"
                    Else
                        s = "False"
                    End If
                Case Else
                    s = ary(1)
            End Select
            s = sname & ": " & s
        End If
        Return s
    End Function

    ''' <summary>
    ''' val is "type:count"; anything not splitting into exactly two parts keeps DAY and shows the
    ''' daily text. Minute, second and tick put the count straight into their resolution formats
    ''' without going through the formatter, and every other type shows as daily. For example, a
    ''' tick type with count 10 fills the ticks format with 10.
    ''' </summary>
    Private Function GetLIBSettings(ByVal val As String) As String
        Dim s As String
        Dim t As Integer = enumCompressionTypes.DAY
        Dim v As Integer = 0
        Dim ary() As String = val.Split(CType(":", Char))
        If ary.Length = 2 Then
            If Not Integer.TryParse(ary(0), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, t) Then t = enumCompressionTypes.DAY
            If Not Integer.TryParse(ary(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, v) Then v = 0
        End If
        Select Case t
            Case enumCompressionTypes.MINUTE
                s = String.Format(STR_LIB_RESOLUTION_MINUTES, v)
            Case enumCompressionTypes.SECOND
                s = String.Format(STR_LIB_RESOLUTION_SECONDS, v)
            Case enumCompressionTypes.TICK
                s = String.Format(STR_LIB_RESOLUTION_TICKS, v)
            Case Else
                s = STR_LIB_RESOLUTION_DAILY
        End Select
        Return s
    End Function

    ''' <summary>
    ''' Appends seven values: the title, four empty strings for the three value columns and the
    ''' description, then False for both the currency and direction-colour flags. The target table
    ''' must therefore have seven columns in the same order AddEquityResultsDataRow uses.
    ''' </summary>
    Private Sub AddEquityResultsTitleRow(ByVal table As DataTable, ByVal title As String)
        Dim buffer = New List(Of Object)(5)
        buffer.Add(title)
        For i = 1 To 4
            buffer.Add(String.Empty)
        Next
        For i = 5 To 6
            buffer.Add(False)
        Next
        table.Rows.Add(buffer.ToArray())
    End Sub

    ''' <summary>
    ''' The values are added in column order: title, three value strings, description, then the
    ''' currency flag and the direction-colour flag. The table must have seven columns whose last
    ''' two accept Booleans.
    ''' </summary>
    Private Sub AddEquityResultsDataRow(ByVal table As DataTable, ByVal title As String, ByVal v1 As String, ByVal v2 As String, ByVal v3 As String, ByVal desc As String, ByVal bCurrency As Boolean, ByVal bDirColor As Boolean)
        Dim buffer = New List(Of Object)(5)
        buffer.Add(title)
        buffer.Add(v1)
        buffer.Add(v2)
        buffer.Add(v3)
        buffer.Add(desc)
        buffer.Add(bCurrency)
        buffer.Add(bDirColor)
        table.Rows.Add(buffer.ToArray())
    End Sub

End Class
