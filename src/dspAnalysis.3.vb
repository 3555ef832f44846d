' Builds the DataTables that the analysis display binds to. The summary table is filled from the
' numeric strings in mSummVals, and the trade-results table is built from a source table that is
' keyed by a FieldID column. Both paths walk an ordered list of numeric field IDs, and that list
' fixes the order of the output rows. LoadTradeResultsTable replaces the shared mFormatter, which
' LoadSummaryRow also uses to format values, so the cultures set by the last LoadTradeResultsTable
' call apply to summary rows formatted after it. TradeResultTable lazily caches a separately
' obtained "TradeResults" table in tblTradeResult.
Imports pmData = pmStruct.pmData
Imports pmidp = pmInterface.pmInterfaceDataProviders
Imports pmRes = pmResources.Properties.Resources
Imports System.Globalization
Imports pmStruct.pmData
Imports pmStruct.Data
Imports pmMessageBoxes
Imports pmErrorDisplayBase
Imports PMWarehouseIf
Imports pmResources

Partial Public Class dspAnalysis
    Inherits dspBase

    ''' <summary>
    ''' Appends one row to dt for each entry of fieldIDs, in list order, so the caller controls the
    ''' layout. dt must already have the columns Summary, Value, ValueDec, TooltipText,
    ''' CurrencyField and DirectionalColor. strSharpRatioPeroid only affects the tooltips of IDs
    ''' 1017 to 1019. Rows are added to the caller's table in place, and nothing is cleared first.
    ''' </summary>
    Private Sub LoadSummaryRow(ByRef dt As DataTable, ByVal fieldIDs As List(Of Integer), ByRef strSharpRatioPeroid As PeriodType)
        ' display in order given by fieldIDs list. Store the latent numeric values as well as the display values
        ' for use by reporting. This avoids parsing the display string to get the latent values.
        Dim row As DataRow
        Dim dblValDec As Double = 0.0
        For Each fieldID As Integer In fieldIDs
            ' Only IDs present in mSummVals reach the Select Case. A missing nonzero ID adds
            ' nothing. A missing 0 adds a blank spacer row. Because of the ElseIf, a 0 that is a
            ' key of mSummVals goes to the Select Case, matches no case and adds nothing.
            If mSummVals.ContainsKey(fieldID) Then
                Dim strVal As String = mSummVals(fieldID)     ' '00.00%        00.00'
                ' The stored string is parsed with the invariant culture, so "1,234.5" gives
                ' 1234.5 whatever the user's locale. A non-numeric or empty string gives 0, and
                ' that 0 is still formatted and shown rather than the row being skipped.
                If Not Double.TryParse(strVal, NumberStyles.Number, CultureInfo.InvariantCulture, dblValDec) Then dblValDec = 0
                ' IDs in mSummVals outside 1000 to 1032 fall through every case and add no row.
                Select Case fieldID
                    ' Each case fills the same row shape. Summary gets the localized label, Value
                    ' gets the formatted display text, and ValueDec keeps the parsed number so
                    ' reports need not re-parse Value. TooltipText gets the description, and the
                    ' two Boolean flags are set per field. IDs 1000 to 1004 are all
                    ' currency-formatted with both flags True.
                    Case 1000 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_TOTAL_RETURN : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_TOTAL_RETURN_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1001 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_TOTAL_REALIZED_RETURN : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_TOTAL_REALIZED_RETURN_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1002 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_GROSS_PROFIT : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_GROSS_PROFIT_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1003 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_GROSS_LOSS : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_GROSS_LOSS_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1004 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_OPEN_TRADE_PL : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_OPEN_TRADE_PL_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    ' Trade counts use the plain Format overload with an empty second argument,
                    ' and both flags are False. For example, "42" parses to 42.0, which is stored
                    ' in ValueDec, and Value holds the formatter's text for 42.
                    Case 1005 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_NUMBER_OF_TRADES : row("Value") = mFormatter.Format(dblValDec, "") : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_NUMBER_OF_TRADES_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1006 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_NUM_WINNING_TRADES : row("Value") = mFormatter.Format(dblValDec, "") : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_NUM_WINNING_TRADES_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1007 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_NUM_LOSING_TRADES : row("Value") = mFormatter.Format(dblValDec, "") : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_NUM_LOSING_TRADES_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    ' Percentage fields go through FormatPercentage with CurrencyField False. The
                    ' value is passed unchanged, so whatever scale mSummVals holds is the scale
                    ' the formatter receives.
                    Case 1008 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_PCT_PROFITABLE : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_PCT_PROFITABLE_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1009 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_AVERAGE_TRADE : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_AVERAGE_TRADE_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1010 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_AVERAGE_TRADE_PCT : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_AVERAGE_TRADE_PCT_DESC : row("CurrencyField") = False : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1011 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_STANDARD_DEVIATION : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_STANDARD_DEVIATION_DESC : row("CurrencyField") = True : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1012 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_STANDARD_DEVIATION_PCT : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_STANDARD_DEVIATION_PCT_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1013 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_LARGEST_WINNING_TRADE : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_LARGEST_WINNING_TRADE_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1014 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_LARGEST_LOSING_TRADE : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_LARGEST_LOSING_TRADE_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    ' Profit factor and the win/loss ratio (1016) are shown with 2 decimals. The
                    ' risk ratios 1017 to 1019 use 4 decimals.
                    Case 1015 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_PROFIT_FACTOR : row("Value") = mFormatter.Format(dblValDec, 2, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_PROFIT_FACTOR_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1016 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_AVERAGE_WIN_LOSS_RATIO : row("Value") = mFormatter.Format(dblValDec, 2, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_AVERAGE_WIN_LOSS_RATIO_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    ' The Sharpe, K-ratio and return/retracement tooltips are format strings, and
                    ' the localized name of the passed period is inserted into them. This is the
                    ' only place strSharpRatioPeroid is read.
                    Case 1017 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_SHARPE_RATIO : row("Value") = mFormatter.Format(dblValDec, 4, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = String.Format(pmRes.STR_REPORT_SHARPE_RATIO_PERIODS_DESC, strSharpRatioPeroid.ToLocalizedString) : row("CurrencyField") = False : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1018 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_KRATIO : row("Value") = mFormatter.Format(dblValDec, 4, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = String.Format(pmRes.STR_REPORT_K_RATIO_PERIODS_DESC, strSharpRatioPeroid.ToLocalizedString) : row("CurrencyField") = False : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1019 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_RETURN_RETRACEMENT_RATIO : row("Value") = mFormatter.Format(dblValDec, 4, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = String.Format(pmRes.STR_REPORT_RETURN_RETRACEMENT_RATIO_PERIODS_DESC, strSharpRatioPeroid.ToLocalizedString) : row("CurrencyField") = False : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1020 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_COMPOUNDED_ANNUAL_RETURN : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_COMPOUNDED_ANNUAL_RETURN_DESC : row("CurrencyField") = False : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1021 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_COMPOUNDED_MONTHLY_RETURN : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_COMPOUNDED_MONTHLY_RETURN_DESC : row("CurrencyField") = False : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1022 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_AVERAGE_ANNUAL_RETURN : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_AVERAGE_ANNUAL_RETURN_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1023 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_AVERAGE_ANNUAL_RETURN_PCT : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_AVERAGE_ANNUAL_RETURN_PCT_DESC : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1024 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_AVERAGE_MONTHLY_RETURN : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_AVERAGE_MONTHLY_RETURN_DESC : row("CurrencyField") = True : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1025 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_AVERAGE_MONTHLY_RETURN_PCT : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_AVERAGE_MONTHLY_RETURN_PCT_DESC : row("CurrencyField") = False : row("DirectionalColor") = True : dt.Rows.Add(row)
                    Case 1026 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_PERCENT_DAYS_PROFITABLE : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_PERCENT_DAYS_PROFITABLE_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1027 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_PERCENT_MONTH_PROFITABLE : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_PERCENT_MONTH_PROFITABLE_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1028 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_PERCENT_YEARS_PROFITABLE : row("Value") = mFormatter.FormatPercentage(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_PERCENT_YEARS_PROFITABLE_DESC : row("CurrencyField") = False : row("DirectionalColor") = False : dt.Rows.Add(row)
                    ' The whole rest of the line belongs to the single-line If. When the
                    ' customization singleton's ForexSupported flag is False, no row is created at
                    ' all and no spacer takes its place, so the later rows move up. IDs 1030 and
                    ' 1031 behave the same way with FuturesSupported and EquitiesSupported.
                    Case 1029 : If teldeviaCustomization.Instance.ForexSupported Then row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_COMMISSIONS_ON_CURRENCIES : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_COMMISSIONS_ON_CURRENCIES_DESC : row("CurrencyField") = True : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1030 : If teldeviaCustomization.Instance.FuturesSupported Then row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_COMMISSIONS_ON_FUTURES : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_COMMISSIONS_ON_FUTURES_DESC : row("CurrencyField") = True : row("DirectionalColor") = False : dt.Rows.Add(row)
                    Case 1031 : If teldeviaCustomization.Instance.EquitiesSupported Then row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_COMMISSIONS_ON_EQUITIES : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_COMMISSIONS_ON_EQUITIES_DESC : row("CurrencyField") = True : row("DirectionalColor") = False : dt.Rows.Add(row)
                    ' The commission total is added regardless of the three support flags, so it
                    ' can appear even when all per-asset commission rows are hidden.
                    Case 1032 : row = dt.NewRow : row("Summary") = pmRes.STR_REPORT_COMMISSIONS_TOTAL : row("Value") = mFormatter.FormatCurrency(dblValDec, pmRes.DISPLAY_NOT_AVAILABLE) : row("ValueDec") = dblValDec : row("TooltipText") = pmRes.STR_REPORT_COMMISSIONS_TOTAL_DESC : row("CurrencyField") = True : row("DirectionalColor") = False : dt.Rows.Add(row)
                End Select
            ElseIf fieldID = 0 Then
                ' The spacer row is filled by column position, not by name. Positions 0, 1 and 3
                ' get empty strings and position 2 gets 0.0, so dt's column order must put a
                ' numeric column third.
                row = dt.NewRow() : row(0) = "" : row(1) = "" : row(2) = 0.0 : row(3) = "" : dt.Rows.Add(row)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the cached tblTradeResult, obtaining it from GetResultsTable on first access.
    ''' </summary>
    Public ReadOnly Property TradeResultTable() As DataTable
        Get
            Try
                ' The cache is assigned only after GetResultsTable returns. If it throws,
                ' tblTradeResult stays Nothing, and the next access tries again.
                If tblTradeResult Is Nothing Then tblTradeResult = GetResultsTable("TradeResults")
                Return tblTradeResult
            Catch ex As Exception
                ' Callers receive Nothing on failure rather than an exception, so they must check
                ' for Nothing before using the table.
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds a new all-string "TradeResults" table shaped from dtTRValues and hands the row
    ''' filling to LoadTradeResultsRow. It passes the FieldID-to-row-index map, the fixed display
    ''' order and the last column index. dtTRValues itself is only read here.
    ''' </summary>
    Public Function LoadTradeResultsTable(ByRef dtTRValues As DataTable, ByRef currencyCulture As CultureInfo) As DataTable
        ' get index for each field
        Dim dtReturn As New DataTable("TradeResults")
        Dim fieldID As Integer = 0
        Dim pmFieldIDToColmIndex As New Dictionary(Of Integer, Integer)
        ' The formatter combines the caller's currency culture with the user and US cultures from
        ' the customization singleton. Assigning the shared field here also changes how
        ' LoadSummaryRow formats later values.
        mFormatter = New pmReports.ReportFormatter(currencyCulture, teldeviaCustomization.Instance.UserCulture, teldeviaCustomization.Instance.USCulture)
        pmFieldIDToColmIndex = New Dictionary(Of Integer, Integer)
        Dim rw As DataRow
        Dim index As Integer = 0
        ' Maps each FieldID to the position of its row in dtTRValues. For source rows with
        ' FieldIDs 2000, 2001 and 2002, the map is 2000→0, 2001→1 and 2002→2.
        For Each rw In dtTRValues.Rows
            Try
                fieldID = GetDBInteger(rw, "FieldID")
                ' Dictionary.Add throws on a repeated FieldID, and GetDBInteger may throw on an
                ' unreadable row. The empty Catch skips both, and index is not advanced for the
                ' skipped row. The first occurrence of a FieldID is the one kept.
                pmFieldIDToColmIndex.Add(fieldID, index)
                index += 1
            Catch ex As Exception
            End Try
        Next

        ' "Variables" is the first output column. It is followed by the source columns from
        ' position 1 onward.
        dtReturn.Columns.Add("Variables", GetType(String))
        ' Source column 0 is never copied. Any other column named "FieldID" is also excluded, and
        ' every copied column becomes a String column. For example, source columns FieldID, A and
        ' B give Variables, A, B, TooltipText, CurrencyField and DirectionalColor.
        For i As Integer = 1 To dtTRValues.Columns.Count - 1
            If Not dtTRValues.Columns(i).ColumnName = "FieldID" Then dtReturn.Columns.Add(dtTRValues.Columns(i).ColumnName, GetType(String))
        Next
        ' These three trailing columns match the per-row metadata columns that LoadSummaryRow
        ' fills in the summary table.
        dtReturn.Columns.Add("TooltipText", GetType(String))
        dtReturn.Columns.Add("CurrencyField", GetType(Boolean))
        dtReturn.Columns.Add("DirectionalColor", GetType(Boolean))
        ' This is the zero-based index of the last source column, for example 2 when dtTRValues
        ' has three columns.
        Dim colIndex As Integer = dtTRValues.Columns.Count - 1
        ' The list order is the output row order. Zeros sit between groups of IDs and sometimes
        ' appear in runs of three. In LoadSummaryRow a 0 produces one blank row.
        Dim fieldIDs As New List(Of Integer)
        fieldIDs.Add(2000)
        fieldIDs.Add(2001)
        fieldIDs.Add(2002)
        fieldIDs.Add(2003)
        fieldIDs.Add(2004)
        fieldIDs.Add(2005)
        fieldIDs.Add(2006)
        fieldIDs.Add(2007)
        fieldIDs.Add(2008)
        fieldIDs.Add(2009)
        fieldIDs.Add(2010)
        fieldIDs.Add(2011)
        fieldIDs.Add(2012)
        fieldIDs.Add(0)
        fieldIDs.Add(2013)
        fieldIDs.Add(2014)
        fieldIDs.Add(2015)
        fieldIDs.Add(2016)
        fieldIDs.Add(2017)
        fieldIDs.Add(2018)
        fieldIDs.Add(2019)
        fieldIDs.Add(2020)
        fieldIDs.Add(0)
        fieldIDs.Add(2021)
        fieldIDs.Add(2022)
        fieldIDs.Add(2023)
        fieldIDs.Add(2024)
        fieldIDs.Add(2025)
        fieldIDs.Add(2026)
        fieldIDs.Add(2027)
        fieldIDs.Add(2028)
        fieldIDs.Add(0)
        fieldIDs.Add(2029)
        fieldIDs.Add(2030)
        fieldIDs.Add(2031)
        fieldIDs.Add(2032)
        fieldIDs.Add(0)
        fieldIDs.Add(0)
        fieldIDs.Add(0)
        fieldIDs.Add(2033)
        fieldIDs.Add(2034)
        fieldIDs.Add(2035)
        fieldIDs.Add(2036)
        fieldIDs.Add(2037)
        fieldIDs.Add(2038)
        fieldIDs.Add(2039)
        fieldIDs.Add(2040)
        fieldIDs.Add(2041)
        fieldIDs.Add(2042)
        fieldIDs.Add(2043)
        fieldIDs.Add(2044)
        fieldIDs.Add(2045)
        ' 2035 is listed a second time here, as is 2040 a few entries later, so those fields are
        ' requested twice in the layout.
        fieldIDs.Add(2035)
        fieldIDs.Add(2046)
        fieldIDs.Add(2047)
        fieldIDs.Add(2048)
        fieldIDs.Add(2049)
        fieldIDs.Add(2040)
        fieldIDs.Add(2050)
        fieldIDs.Add(2051)
        fieldIDs.Add(2052)
        fieldIDs.Add(2053)
        fieldIDs.Add(0)
        fieldIDs.Add(0)
        fieldIDs.Add(0)
        fieldIDs.Add(2054)
        fieldIDs.Add(2055)
        fieldIDs.Add(2056)
        fieldIDs.Add(2057)
        fieldIDs.Add(2058)
        fieldIDs.Add(2059)
        fieldIDs.Add(2060)
        fieldIDs.Add(2061)
        fieldIDs.Add(2062)
        fieldIDs.Add(2063)
        fieldIDs.Add(2064)
        fieldIDs.Add(0)
        fieldIDs.Add(2065)
        fieldIDs.Add(2066)
        fieldIDs.Add(2067)
        fieldIDs.Add(2068)
        fieldIDs.Add(0)
        fieldIDs.Add(0)
        fieldIDs.Add(0)
        fieldIDs.Add(2069)
        fieldIDs.Add(2070)
        fieldIDs.Add(2071)
        ' dtReturn has only columns at this point. LoadTradeResultsRow adds the rows, using the
        ' map to find each requested FieldID's source row.
        LoadTradeResultsRow(dtReturn, dtTRValues, pmFieldIDToColmIndex, fieldIDs, colIndex)
        Return dtReturn
    End Function

End Class
