' Turns the per-instrument trade statistics held in a values table into formatted display rows of
' a trade results table, one row per requested field ID. The caller supplies the field IDs in
' display order, a map from field ID to row position in the values table, and the instrument
' count. Each ID present in the map becomes a value row: a label, one formatted cell per
' instrument, a description, and two Boolean flags. IDs absent from the map become section header
' rows or blank spacer rows built from a shared string template. Formatting goes through the
' inherited mFormatter and GetTimeElapsedString, and labels come from the pmResources string
' table, so those members must be ready before this runs.
Imports System.Data.SqlServerCe
Imports System.Globalization
Imports pmInterface.BasicCursorRemove

Imports pmInterface.CoreObj

Imports pmInterface.StrategySummary
Imports pmInterface.TradeObj
Imports pmInterface
Imports pmReports

Partial Public Class dspAnalysis
    Inherits dspBase

#Region "Load Trade Results Data Into DataTable Row's"

    ''' <summary>
    ''' Works through fieldIDs in the order given, not in numeric order, so the caller's list
    ''' decides the layout of the output table. For each key it looks up rIdx to find the source row
    ''' in dtTRValues, parses that row's instrument cells 1..instCount, and appends one formatted
    ''' row to dtTradeResults. Keys 2029 to 2031 can be skipped, so the number of rows added can be
    ''' lower than fieldIDs.Count. The table passed in is changed in place and the same reference is
    ''' returned.
    ''' </summary>
    Public Function LoadTradeResultsRow(ByRef dtTradeResults As DataTable, ByRef dtTRValues As DataTable, ByRef rIdx As Dictionary(Of Int32, Int32), ByVal fieldIDs As List(Of Integer), ByVal instCount As Integer) As DataTable

        ' fl, i and c are scratch outputs shared by every key and instrument. Each TryParse
        ' overwrites them, and each failure branch resets them, so no value carries over from one
        ' cell to the next.
        Dim fl As Double = 0
        Dim i As Integer = 0
        Dim c As Long = 0
        Dim dr As DataRow
        ' index is both the source column read from dr and the destination slot in data. It runs
        ' 1..instCount, so instrument j is read from column j and written to slot j. Column 0 of
        ' the source row is never read by any value case.
        Dim index As Integer

        Dim tempRow() As String
        ' ReDim with upper bound instCount + 1 gives instCount + 2 elements. With instCount = 3
        ' that is slots 0..4.
        ReDim tempRow(instCount + 1)        ' one extra column for template

        ' Only slots 0..instCount are set to empty strings here. Slot 0 is later overwritten with
        ' header text and reset to "" after each header is added.
        For index = 0 To instCount
            tempRow(index) = ""
        Next

        ' With instCount = 3 the array has slots 0..6: label in 0, instruments in 1..3,
        ' description in 4, and the two flags in 5 and 6.
        Dim data(instCount + 3) As Object       ' one extra column for header, one for the description, and 2 extra columns for comparision and chart

        ' Keys are processed strictly in list order. Header keys must appear just before the value
        ' keys they introduce, because nothing here reorders or groups rows.
        For Each key As Int32 In fieldIDs

            ' Each key has its own Try block. If reading, converting or adding a row throws for
            ' one key, that key adds no row and the loop continues with the next key. A
            ' half-filled data array is harmless because the next value case rewrites every slot
            ' before its own Rows.Add.
            Try
                ' Membership in rIdx decides the row kind. A key with a source row is formatted as
                ' a value row; a key without one can only produce a header or a blank row in the
                ' Else branch below.
                If rIdx.ContainsKey(key) Then
                    ' rIdx(key) is a row position in dtTRValues, so the map must be built from
                    ' that same table. A stale or out-of-range position throws and is absorbed by
                    ' the Catch, which drops the row.
                    dr = dtTRValues.Rows(rIdx(key))

                    ' Every value case follows one shape: set the label in slot 0, fill slots
                    ' 1..instCount, then write the description at instCount + 1 and the two flags
                    ' at instCount + 2 and instCount + 3. This fully overwrites the reused data
                    ' array before Rows.Add.
                    Select Case key
                        ' Money value parsed as Double; an unparseable cell becomes NaN and is
                        ' passed to FormatCurrency together with the not-available text. Both
                        ' trailing flags are True.
                        Case 2001
                            data(0) = pmResources.Properties.Resources.STR_REPORT_TOTAL_RETURN
                            index = 1
                            ' j only counts iterations, and all indexing is done through index.
                            ' With instCount = 2 the loop writes slots 1 and 2 and leaves index at
                            ' 3, which is where the description goes.
                            For j As Integer = 1 To instCount
                                ' NumberStyles.Number with the invariant culture accepts leading
                                ' or trailing sign, whitespace, comma group separators and a
                                ' period decimal point. "1,234.50" parses to 1234.5, while
                                ' exponent forms such as "1E3" or a currency symbol fail and fall
                                ' back to NaN.
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_TOTAL_PROFIT_LOSS
                            data(index + 1) = True
                            data(index + 2) = True
                            ' Rows.Add copies the array's values into a new DataRow. That is why
                            ' the same data array can be refilled for the next key without
                            ' changing rows already added.
                            dtTradeResults.Rows.Add(data)
                        ' Same currency pattern and NaN fallback as 2001; only the label and
                        ' description resources differ. The flags are again True and True.
                        Case 2002
                            data(0) = pmResources.Properties.Resources.STR_REPORT_TOTAL_REALIZED_RETURN
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_TOTAL_PROFIT_LOSS_CLOSED_TRADES
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Keys 2003, 2004 and 2005 repeat the 2001 pattern: Double parse with NaN
                        ' fallback, FormatCurrency, and both flags True. Only the label and
                        ' description resources change.
                        Case 2003
                            data(0) = pmResources.Properties.Resources.STR_REPORT_GROSS_PROFIT
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_GROSS_PROFIT_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        Case 2004
                            data(0) = pmResources.Properties.Resources.STR_REPORT_GROSS_LOSS
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_GROSS_LOSS_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        Case 2005
                            data(0) = pmResources.Properties.Resources.STR_REPORT_OPEN_TRADE_PL
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_OPEN_TRADE_PL_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Count row indented one PADDING level. Integer.TryParse with
                        ' NumberStyles.Number accepts "12" and "12.0", but a fractional text such
                        ' as "12.5" fails and shows as 0, as does an empty or non-numeric cell.
                        ' Both flags are False.
                        Case 2006
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_TRADES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Integer.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, i) Then i = 0
                                data(index) = mFormatter.Format(i, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_TRADES_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' This row carries one combined value instead of one value per instrument.
                        ' The padded label resource already includes its own indentation, so no
                        ' PADDING is prefixed here.
                        Case 2007
                            data(0) = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_SYMBOLS_TRADED_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                ' Only the first instrument column gets a value, and every other
                                ' column is left blank.
                                If index = 1 Then
                                    If Not Integer.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, i) Then i = 0
                                    ' The parsed count and instCount - 1 are substituted into the
                                    ' format resource. With instCount = 4 and a source cell of
                                    ' "3", the placeholders receive 3 and 3. Changing the
                                    ' resource's placeholder order changes which number appears
                                    ' where.
                                    data(index) = String.Format(pmResources.Properties.Resources.STR_REPORT_SYMBOLS_TRADED, i, instCount - 1)
                                Else
                                    ' Blank text for columns 2..instCount, so those cells render
                                    ' empty.
                                    data(index) = ""
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_NUMBER_OF_SYMBOLS_TRADED_PADDED_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency row indented one level, with NaN fallback like 2001 and both
                        ' flags True.
                        Case 2008
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Indented two PADDING levels, nested under the one-level row before it in
                        ' fieldIDs. This is the first currency row where the flags differ: the
                        ' first is True and the second False.
                        Case 2009
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_DESC
                            data(index + 1) = True
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Uses FormatPercentage instead of FormatCurrency, still with NaN on parse
                        ' failure. Flags are False then True, the reverse of 2009.
                        Case 2010
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_PCT
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_PCT_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Its label is built the same way as 2009 (two PADDING levels plus the
                        ' same resource), so the two rows are told apart only by their description
                        ' and by the percentage formatter used here. Both flags are False.
                        Case 2011
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_PCT_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Duration row: the cell is read as a Long tick count (100-nanosecond
                        ' units) and shown through GetTimeElapsedString. An unparseable cell
                        ' becomes 0 ticks, which is a zero TimeSpan, not a not-available marker.
                        Case 2012
                            data(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_LENGTH
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Long.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, c) Then c = 0
                                ' Example: a cell of "36,000,000,000" parses to 36000000000 ticks.
                                ' New TimeSpan with that many ticks is exactly one hour, and that
                                ' value is passed to GetTimeElapsedString.
                                data(index) = GetTimeElapsedString(New TimeSpan(c))
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TRADE_LENGTH_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency row with NaN fallback and both flags True. It is the last
                        ' currency case that uses NaN; from 2015 on, most Double cases fall back
                        ' to 0.0.
                        Case 2013
                            data(0) = pmResources.Properties.Resources.STR_REPORT_WINNING_TRADES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_WINNING_TRADES_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Count row formatted with the literal "0" as the second argument instead
                        ' of the not-available resource. An unparseable cell still shows through
                        ' the formatter as 0. Both flags are False.
                        Case 2014
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_NUM_WINNING_TRADES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Integer.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, i) Then i = 0
                                data(index) = mFormatter.Format(i, "0")
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_NUM_WINNING_TRADES_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' From this key onward most Double parses fall back to 0.0, so a missing
                        ' or malformed cell is formatted as a zero amount instead of going to the
                        ' formatter as NaN.
                        Case 2015
                            data(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Percentage row where a parse failure turns into an empty cell instead of
                        ' being formatted. The NaN sentinel is tested explicitly below.
                        Case 2016
                            data(0) = pmResources.Properties.Resources.STR_REPORT_PCT_WINNING_TRADES_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                ' Double.IsNaN must be used because NaN is never equal to itself.
                                ' The test also catches a cell whose text is "NaN", which parses
                                ' to NaN with the invariant culture.
                                If Not Double.IsNaN(fl) Then
                                    data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                Else
                                    data(index) = ""
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_PCT_PROFITABLE_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Integer count with 0 fallback and the fixed "0" argument, the same
                        ' handling as 2014 and 2022. The padded label carries its own indentation.
                        Case 2017
                            data(0) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_WINS_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Integer.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, i) Then i = 0
                                data(index) = mFormatter.Format(i, "0")
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_WINS_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency row with a 0.0 fallback and both flags True, so an unreadable
                        ' cell shows as a zero amount.
                        Case 2018
                            data(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Percentage with a 0.0 fallback. Flags are False then True, which is the
                        ' pattern every percentage value case from here through 2052 shares
                        ' whenever its first flag is False and its second True.
                        Case 2019
                            data(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE_PCT_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_LARGEST_WINNING_TRADE_PCT_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)


                        ' Tick-count duration, identical to 2012 except for the label and
                        ' description. Unparseable text becomes a zero TimeSpan.
                        Case 2020
                            data(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WINNING_TRADE_LENGTH_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Long.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, c) Then c = 0
                                data(index) = GetTimeElapsedString(New TimeSpan(c))
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WINNING_TRADE_LENGTH_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency row with a 0.0 fallback and both flags True. Its label has no
                        ' PADDING, so the rows that follow it in fieldIDs can nest visually
                        ' beneath it.
                        Case 2021
                            data(0) = pmResources.Properties.Resources.STR_REPORT_LOSING_TRADES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_LOSING_TRADES_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' One-level count row with 0 fallback and the literal "0" format argument.
                        ' Both flags are False.
                        Case 2022
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_NUM_LOSING_TRADES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Integer.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, i) Then i = 0
                                data(index) = mFormatter.Format(i, "0")
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_NUM_LOSING_TRADES_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency row with a 0.0 fallback and both flags True. The padded
                        ' resource supplies the indentation.
                        Case 2023
                            data(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSS_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSS_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Same empty-on-NaN handling as 2016: only a parse failure, or a literal
                        ' "NaN" text, leaves the cell blank.
                        Case 2024
                            data(0) = pmResources.Properties.Resources.STR_REPORT_PCT_LOSING_TRADES_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = Double.NaN
                                If Not Double.IsNaN(fl) Then
                                    data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                Else
                                    data(index) = ""
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_PCT_LOSING_TRADES_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Integer count with 0 fallback and the "0" format argument. Its label,
                        ' unlike the other count rows, has neither PADDING nor a padded resource.
                        Case 2025
                            data(0) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_LOSSES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Integer.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, i) Then i = 0
                                data(index) = mFormatter.Format(i, "0")
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_CONSECUTIVE_LOSSES_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency row with a 0.0 fallback and both flags True.
                        Case 2026
                            data(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Percentage row with a 0.0 fallback; flags False then True.
                        Case 2027
                            data(0) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE_PCT
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_LARGEST_LOSING_TRADE_PCT_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Tick-count duration, the same as 2012 and 2020, with a zero TimeSpan for
                        ' unreadable cells.
                        Case 2028
                            data(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSING_TRADE_LENGTH
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Long.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, c) Then c = 0
                                data(index) = GetTimeElapsedString(New TimeSpan(c))
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_LOSING_TRADE_LENGTH_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' The next three keys are gated on instrument-type flags of the
                        ' customization singleton. When a flag is off, no row is added at all, and
                        ' the rows that follow shift up.
                        Case 2029
                            ' Continue For jumps straight to the next key before data is touched,
                            ' so the skipped key leaves no partial state behind.
                            If Not teldeviaCustomization.Instance().FuturesSupported Then Continue For
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_FUTURES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_FUTURES_DESC
                            data(index + 1) = True
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Gated on the ForexSupported flag; otherwise the same one-level currency
                        ' row with 0.0 fallback, flags True then False.
                        Case 2030
                            If Not teldeviaCustomization.Instance().ForexSupported Then Continue For
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_CURRENCIES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_CURRENCIES_DESC
                            data(index + 1) = True
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Gated on the EquitiesSupported flag, with the same currency handling and
                        ' flags as 2029 and 2030.
                        Case 2031
                            If Not teldeviaCustomization.Instance().EquitiesSupported Then Continue For
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_EQUITIES
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_ON_EQUITIES_DESC
                            data(index + 1) = True
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Unlike 2029 to 2031, this key is not gated, so it is always added when
                        ' present in rIdx, even if all three per-type rows were skipped.
                        Case 2032
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_TOTAL
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_COMMISSIONS_TOTAL_DESC
                            data(index + 1) = True
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency value with both flags True. The label is only a generic
                        ' one-level maximum text, so the header rows emitted for keys such as 2034
                        ' and 2035 are what give it context.
                        Case 2036
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Date row: the cell holds an OLE Automation date as a Double. A value of
                        ' 0, which is also what any unparseable text falls back to, is shown as
                        ' the not-available text instead of being converted.
                        Case 2037
                            data(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                ' Exact comparison with 0 is deliberate here: only the fallback
                                ' and a stored 0 are treated as no date, while any other number,
                                ' even a tiny one, is converted.
                                If fl = 0 Then
                                    data(index) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
                                Else
                                    ' FromOADate reads the integer part as whole days and the
                                    ' fraction as time of day, so a stored .5 fraction becomes
                                    ' noon. Negative or out-of-range values throw inside
                                    ' FromOADate, and the Catch then drops this row.
                                    data(index) = mFormatter.Format(DateTime.FromOADate(fl), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_DATE_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Generic one-level average label with currency formatting, a 0.0 fallback
                        ' and both flags True.
                        Case 2038
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_RUNUP_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' One-level deviation label with currency formatting; flags True then
                        ' False, matching the other currency deviation rows.
                        Case 2039
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION_RUNUP_DESC
                            data(index + 1) = True
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Same maximum label as 2036, but formatted as a percentage with flags
                        ' False then True. The description resource is the only text that tells
                        ' the two apart.
                        Case 2041
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_PCT_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Date row with the same zero-means-not-available rule as 2037, paired
                        ' with the percentage maximum above it.
                        Case 2042
                            data(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                If fl = 0 Then
                                    data(index) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
                                Else
                                    data(index) = mFormatter.Format(DateTime.FromOADate(fl), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_PCT_DATE_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Percentage average with a 0.0 fallback; flags False then True.
                        Case 2043
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_AVERAGE_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Percentage deviation with a 0.0 fallback; both flags False, the usual
                        ' combination for percentage deviation rows.
                        Case 2044
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_RUNUP_SD_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency maximum with both flags True, the same shape as 2036 with a
                        ' different description.
                        Case 2046
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Date row: a zero or unparseable cell shows as not available, and any
                        ' other value is converted with FromOADate.
                        Case 2047
                            data(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                If fl = 0 Then
                                    data(index) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
                                Else
                                    data(index) = mFormatter.Format(DateTime.FromOADate(fl), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_DATE_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Currency average, 0.0 fallback, both flags True.
                        Case 2048
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_DROWDOWN_AVERAGE_DESC
                            data(index + 1) = True
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Currency deviation, 0.0 fallback, flags True then False.
                        Case 2049
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatCurrency(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_DROWDOWN_STANDARD_DEVIATION_DESC
                            data(index + 1) = True
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Percentage maximum, 0.0 fallback, flags False then True.
                        Case 2050
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_MAXIMUM
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_PCT_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Date companion to 2050, following the same OA-date rule as 2037.
                        Case 2051
                            data(0) = pmResources.Properties.Resources.STR_REPORT_DATE_PADDED
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                If fl = 0 Then
                                    data(index) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
                                Else
                                    data(index) = mFormatter.Format(DateTime.FromOADate(fl), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_PCT_DATE_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Percentage average, 0.0 fallback, flags False then True.
                        Case 2052
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_AVERAGE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_AVERAGE_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Percentage deviation, 0.0 fallback, both flags False.
                        Case 2053
                            data(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_MAX_DRAWDOWN_STANDARD_DEVIATION_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)


                        ' Two-level average shown as a percentage. The label text is identical to
                        ' 2060 and 2063, so the header row placed before it in fieldIDs is what
                        ' positions it.
                        Case 2057
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_AVERAGE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_AVERAGE_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)
                        ' Two-level percentage deviation with both flags False. It uses the same
                        ' description resource as 2061.
                        Case 2058
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_STANDARD_DEVIATION_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Reuses the exact label and description resources of 2057, so in the
                        ' output the two rows differ only by their values and by the header above
                        ' each.
                        Case 2060
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_AVERAGE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_AVERAGE_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Same label and description resources as 2058; percentage format with a
                        ' 0.0 fallback and both flags False.
                        Case 2061
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_TOTAL_EFFICIENCY_STANDARD_DEVIATION_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        Case 2063 'Exit Efficiency on Close Out Trades
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_AVERAGE
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_EXIT_EFFICIENCY_AVERAGE_CLOSED_TRADES_DESC
                            data(index + 1) = False
                            data(index + 2) = True
                            dtTradeResults.Rows.Add(data)

                        ' Two-level percentage deviation with a 0.0 fallback; both flags False.
                        Case 2064 'Exit Efficiency SD on Close Out Trades
                            data(0) = PADDING & PADDING & pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.FormatPercentage(fl, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_EXIT_EFFICIENCY_SD_CLOSED_TRADES_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Plain number, not currency or percentage: the formatter receives 2 as
                        ' its second argument and an empty not-available text. Both flags are
                        ' False.
                        Case 2065
                            data(0) = pmResources.Properties.Resources.STR_REPORT_PROFIT_FACTOR
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.Format(fl, 2, "")
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_PROFIT_FACTOR_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Plain number whose second formatter argument depends on the value, as
                        ' shown below; a parse failure takes the zero branch.
                        Case 2066
                            data(0) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_LOSS_RATIO
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                ' A zero, whether stored or from the fallback, is formatted as
                                ' literal 0.0 with argument 2. Any non-zero value, for example
                                ' 1.23456, is passed with argument 4 instead.
                                If fl = 0 Then
                                    data(index) = mFormatter.Format(0.0, 2, "")
                                Else
                                    data(index) = mFormatter.Format(fl, 4, "")
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_AVERAGE_WIN_LOSS_RATIO_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Plain number with argument 2 and an empty not-available text; an
                        ' unparseable cell shows as zero.
                        Case 2067
                            data(0) = pmResources.Properties.Resources.STR_REPORT_PROFIT_LOSS_RATIO
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.Format(fl, 2, "")
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_PROFIT_LOSS_RATIO_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' Same plain-number handling as 2067, with a 0.0 fallback and both flags
                        ' False.
                        Case 2068
                            data(0) = pmResources.Properties.Resources.STR_REPORT_PROFIT_DRAWDOWN_RATIO
                            index = 1
                            For j As Integer = 1 To instCount
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl) Then fl = 0.0
                                data(index) = mFormatter.Format(fl, 2, "")
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_PROFIT_DRAWDOWN_RATIO_DESC
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' The description slot reuses the label resource here, so label and
                        ' description show the same text.
                        Case 2070
                            data(0) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_T_TEST
                            ' A local declared inside the Case gets a fresh 0.0 every time this
                            ' case runs; only the sentinel decides what is shown.
                            Dim fl1 As Double = 0.0
                            index = 1
                            For j As Integer = 1 To instCount
                                ' Double.MinValue marks a parse failure so that it can be told
                                ' apart from a real 0. As a side effect, a stored value exactly
                                ' equal to Double.MinValue would also show as not available.
                                If Not Double.TryParse(dr(index), Globalization.NumberStyles.Number, CultureInfo.InvariantCulture, fl1) Then fl1 = Double.MinValue
                                If fl1 <> Double.MinValue Then
                                    data(index) = mFormatter.Format(fl1, 3, "")
                                Else
                                    data(index) = pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
                                End If
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_T_TEST
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' The cell text is copied through without parsing or formatting; the
                        ' description again repeats the label resource.
                        Case 2071
                            data(0) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_SIGNIFICANCE
                            index = 1
                            For j As Integer = 1 To instCount
                                ' dr(j) reads the same column as dr(index), because index and j
                                ' move together from 1. CStr on a non-convertible value throws,
                                ' and the Catch then drops the whole row.
                                data(index) = CStr(dr(j))
                                index += 1
                            Next
                            data(index) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS_SIGNIFICANCE
                            data(index + 1) = False
                            data(index + 2) = False
                            dtTradeResults.Rows.Add(data)

                        ' A key that has a source row but no case here produces a blank template
                        ' row, not a header. This includes header keys such as 2000 if they ever
                        ' appear in rIdx.
                        Case Else
                            dtTradeResults.Rows.Add(tempRow)
                    End Select
                Else
                    ' Keys with no source row: known header IDs become a label row and anything
                    ' else becomes a blank spacer row.
                    Select Case key
                        ' Top-level header: slot 0 takes the text and the instrument slots stay
                        ' empty strings.
                        Case 2000
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_STRATEGY_ANALYSIS
                            dtTradeResults.Rows.Add(tempRow)
                            ' Resetting slot 0 is required because tempRow is shared. Without it,
                            ' every later blank row would repeat this header text.
                            tempRow(0) = ""

                        ' Header emitted before the trade statistics. Like every header here, it
                        ' is added only when the key is absent from rIdx.
                        Case 2033
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_TRADE_ANALYSIS
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' Header text placed before the runup rows. Key 2035, the by-amount
                        ' subheader, is meant to sit between it and the currency rows 2036 to
                        ' 2039.
                        Case 2034
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_RUNUPS
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        Case 2035
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_BY_AMOUNT
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' Subheader for the percentage rows 2041 to 2044. Its placement in the
                        ' output still depends solely on where the caller put it in fieldIDs.
                        Case 2040
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_BY_PCT
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' Header for the drawdown rows 2046 to 2053, reset afterwards like the
                        ' others.
                        Case 2045
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_DRAWDOWNS
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' Header for the efficiency section; keys 2055, 2056, 2059 and 2062 add
                        ' further subheaders under it.
                        Case 2054
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_EFFICIENCY_ANALYSIS
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        Case 2055
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_EFFICIENCY
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' The padded resource provides the indentation for this subheader above
                        ' the two-level rows 2057 and 2058.
                        Case 2056
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_TOTAL_PADDED
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' The only header that adds PADDING on top of a padded resource, so it
                        ' sits one level deeper than 2056 and 2062.
                        Case 2059
                            tempRow(0) = PADDING + pmResources.Properties.Resources.STR_REPORT_ENTRY_PADDED
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' Subheader for the closed-trade rows 2063 and 2064; it has no extra
                        ' PADDING, the same as 2056.
                        Case 2062
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_EXIT_PADDED
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' Header for the t-test and significance rows 2070 and 2071.
                        Case 2069
                            tempRow(0) = pmResources.Properties.Resources.STR_REPORT_STATISTICAL_ANALYSIS
                            dtTradeResults.Rows.Add(tempRow)
                            tempRow(0) = ""

                        ' Key 0 is handled the same way as any unknown key: a blank spacer row
                        ' built from the template, with slot 0 already reset to "".
                        Case 0
                            dtTradeResults.Rows.Add(tempRow)
                        Case Else
                            dtTradeResults.Rows.Add(tempRow)
                    End Select
                End If
            Catch ex As Exception
            End Try
        Next

        ' The same table object passed in is returned, already holding the new rows, so callers
        ' can either chain the return value or use their own reference.
        Return dtTradeResults
    End Function

#End Region

End Class
