' Turns per-field equity statistics into the display rows of an equity results table for the
' Analysis report. LoadEquityResultsRow walks the caller's ordered list of field ids and looks
' each one up in a dictionary that maps field id to a row position in the values table. When a row
' is found, it parses up to three numeric cells with the invariant culture, formats them through
' the shared mFormatter as currency, percentage, four-place ratio, date or day count, and appends
' one row through AddEquityResultsDataRow. When no row is found, the id can instead produce a
' section title row through AddEquityResultsTitleRow, so the order of fieldIDs sets the whole
' layout of the output. The caller must build rIdx from dtERValues first; the results table is
' filled in place and also returned.
Imports System.Windows.Forms
Imports TradeStation.Tradelib

Imports pmInterface.clsProviderSupport
Imports pmInterface.clsInstrumentProviderSupport
Imports pmInterface.clsPortfolioProviderSupport
Imports pmInterface.clsTradeListProviderSupport
Imports pmInterface.clsAnswerSessionProviderSupport
Imports pmEngineWrapper
Imports pmReports.clsReportBuilderSupport
Imports System.Globalization
''' <summary>
''' Data Set Provider class for Analysis module
''' </summary>
Partial Public Class dspAnalysis
    Inherits dspBase

    ''' <summary>
    ''' Read data from the rows of the Equity Values data table for each Field Id and add a row to the 
    ''' Equity Results data table. Field Ids without a data row add a title row.
    ''' </summary>
    ''' <param name="dtEquityResults">Equity Results datatable</param>
    ''' <param name="dtERValues">Equity Result Values datatable sorted by mInstrumentId and FieldId</param>
    ''' <param name="rIdx">The row index dictionary of the dtERValues based on FieldId as the key</param>
    ''' <param name="fieldIDs">The List of fieldIDs defined based on the selected instruments list count</param>
    Public Function LoadEquityResultsRow(ByRef dtEquityResults As DataTable, ByRef dtERValues As DataTable, _
                                ByRef rIdx As Dictionary(Of Integer, Integer), ByVal fieldIDs As List(Of Integer)) As DataTable

        ' The three working values are declared once, outside the loop, and reused for every
        ' field. Each case parses the cells it reads before it uses them, so a value left from an
        ' earlier field never reaches the output of a later case.
        Dim avg_val As Double = 0.0
        Dim sd_val As Double = 0.0
        ' Double.TryParse sets its output to 0 when parsing fails. Each case then replaces that 0
        ' with Double.NaN, so a missing or unreadable cell is not shown as a real zero. The NaN is
        ' passed to the formatter together with the not-available resource text.
        Dim max_val As Double = 0.0

        ' Holds the source row for the current field. Only cells 1, 2 and 3 are read below; cell 0
        ' is never used by this method.
        Dim drData As DataRow

        ' Output rows follow the order of fieldIDs exactly. A duplicated id adds its row twice,
        ' and an empty list returns the table unchanged. A Nothing list fails at this For Each,
        ' outside the Try, so that exception reaches the caller.
        For Each fid As Integer In fieldIDs
            ' Each field runs in its own Try and the Catch is empty. Any exception for one field
            ' is swallowed, for example a row position out of range, a cell that cannot be
            ' converted, FromOADate given NaN, or an Int32 overflow. That field then adds no row,
            ' and the loop goes on with the next id.
            Try
                ' Whether the id is in rIdx decides between a data row and a title row. A title id
                ' that does have an index entry falls into the first Select's Case Else and adds
                ' nothing. A data id with no entry falls into the second Select's Case Else and
                ' also adds nothing.
                If rIdx.ContainsKey(fid) Then
                    ' The dictionary value is a position in dtERValues.Rows, not a key. It must
                    ' have been taken from this same table in its current order. A stale position
                    ' reads some other field's row, or goes out of range and is skipped by the
                    ' Catch.
                    drData = dtERValues.Rows(rIdx.Item(fid))

                    ' In every numeric case, cell 1 goes to the first value column, cell 2 to the
                    ' second and cell 3 to the third. The first column is formatted as currency
                    ' and the other two as percentages. The variable names do not name the
                    ' statistic: in the drawdown and run-up cases, max_val holds cell 1 and
                    ' avg_val holds cell 3.
                    Select Case fid
                        ' The Average row for each period length (yearly, monthly, weekly, daily)
                        ' has the same shape. For example, cells "1250.5", "0.034" and "0.12"
                        ' parse to 1250.5, 0.034 and 0.12, which go to FormatCurrency,
                        ' FormatPercentage and FormatPercentage in that order.
                        Case PerformanceReportFields.PMESE_YearlyAverage
                            'avg = 8.005 Returns the following error for Swiss Style
                            'The Value '8.005' is not valid for Double. 
                            'Unable to parse String to Double. TestcaseSwissStyleReport(132/189/Benchmark/Benchmark Performance Summary/Benchmark Performance Summary and Allocation Charts) - Swiss Style except - Aug 2007 TWAP Report
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            ' With the invariant culture and NumberStyles.Number, "8.005" parses
                            ' to 8.005 whatever the user's regional settings. "1,250.50" parses to
                            ' 1250.5 because thousands separators are allowed, and "8,005" parses
                            ' to 8005 because the comma is the group separator. Text such as "n/a"
                            ' fails and becomes NaN.
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            ' Arguments are the row label, three formatted value strings, an empty
                            ' fifth string and two flags. Average rows pass True, True.
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_AVERAGE, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, True)
                        ' Built exactly like the Average row above except for the label and the
                        ' last flag, which is False here. The same True, False pattern is used for
                        ' every Standard Deviation row in this method.
                        Case PerformanceReportFields.PMESE_YearlyStandardDeviation
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, False)

                        ' The yearly Sharpe row uses the annualized Sharpe label, while the
                        ' monthly, weekly and daily rows use the plain Sharpe label. Only the
                        ' first value column is filled, through the general Format call with 4,
                        ' and the flags are False, True.
                        Case PerformanceReportFields.PMESE_YearlySharpeRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_ANNUALIZED_SHARPE_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' Reads one cell and builds the same one-value row as the Sharpe case,
                        ' with the K-ratio label.
                        Case PerformanceReportFields.PMESE_YearlyKRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_KRATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' Another one-value ratio row: cell 1 is formatted with Format and 4, and
                        ' the three remaining columns are left empty.
                        Case PerformanceReportFields.PMESE_YearlyReturnRetracementRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' The monthly group repeats the yearly group's formatting and flags field
                        ' by field. Only the field ids and, for Sharpe, the label differ, so a
                        ' layout change has to be made in all four period groups.
                        Case PerformanceReportFields.PMESE_MonthlyAverage
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_AVERAGE, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, True)
                        ' Monthly standard deviation: currency in the first column, percentages in
                        ' the second and third, and a closing flag of False.
                        Case PerformanceReportFields.PMESE_MonthlyStandardDeviation
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, False)

                        ' Reads only cell 1, which is all this one-value row needs.
                        Case PerformanceReportFields.PMESE_MonthlySharpeRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' Same row shape as the yearly K-ratio.
                        Case PerformanceReportFields.PMESE_MonthlyKratio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_KRATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' Same row shape as the yearly return/retracement row.
                        Case PerformanceReportFields.PMESE_MonthlyReturnRetracementRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' The weekly group repeats the yearly and monthly layout with its own
                        ' field ids.
                        Case PerformanceReportFields.PMESE_WeeklyAverage
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_AVERAGE, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, True)
                        ' Weekly standard deviation keeps the True, False flag pair used by every
                        ' Standard Deviation row.
                        Case PerformanceReportFields.PMESE_WeeklyStandardDeviation
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, False)

                        ' A one-value Sharpe row with the plain Sharpe label and four-place
                        ' formatting.
                        Case PerformanceReportFields.PMESE_WeeklySharpeRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' A one-value K-ratio row; its cells 2 and 3 are not read.
                        Case PerformanceReportFields.PMESE_WeeklyKRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_KRATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' A one-value return/retracement row for weekly data.
                        Case PerformanceReportFields.PMESE_WeeklyReturnRetracementRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' The daily group repeats the same layout with daily field ids.
                        Case PerformanceReportFields.PMESE_DailyAverage
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_AVERAGE, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, True)
                        ' Daily standard deviation follows the same currency, percentage,
                        ' percentage pattern.
                        Case PerformanceReportFields.PMESE_DailyStandardDeviation
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, _
                                                    Me.mFormatter.FormatCurrency(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, False)

                        ' A one-value daily Sharpe row.
                        Case PerformanceReportFields.PMESE_DailySharpeRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' A one-value daily K-ratio row.
                        Case PerformanceReportFields.PMESE_DailyKRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_KRATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' A one-value daily return/retracement row.
                        Case PerformanceReportFields.PMESE_DailyReturnRetracementRatio
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            'No other fields have a value
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, _
                                                    Me.mFormatter.Format(avg_val, 4, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, String.Empty, String.Empty, False, True)
                        ' The three cells are OLE Automation dates, counted in days from 30 Dec
                        ' 1899. Cell 1 is stored in max_val and cell 3 in avg_val, and they are
                        ' passed back out in cell order.
                        Case PerformanceReportFields.PMESE_PeriodWithBestReturn
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            ' A date is formatted only when its value is above 0. For example,
                            ' 36526 becomes 1 Jan 2000. Zero, negative values and NaN all fail the
                            ' test, because any comparison with NaN is False, and those values
                            ' show the not-available text instead.
                            Dim max_date As String = If(max_val > 0.0, Me.mFormatter.Format(DateTime.FromOADate(max_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                            Dim sd_date As String = If(sd_val > 0.0, Me.mFormatter.Format(DateTime.FromOADate(sd_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                            Dim avg_date As String = If(avg_val > 0.0, Me.mFormatter.Format(DateTime.FromOADate(avg_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)

                            ' The row carries the best 12-month period label. Its flags are False,
                            ' False, unlike the numeric rows.
                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_BEST_12MONTH_PERIOD_WITH_START_DATE, _
                                                    max_date, sd_date, avg_date, String.Empty, False, False)
                        ' Has an empty label, so it follows the date row above as its unlabelled
                        ' companion line. Its fallback argument is String.Empty rather than the
                        ' not-available resource used by the other numeric rows. Its flags are
                        ' True, True.
                        Case PerformanceReportFields.PMESE_PeriodWithBestReturnPercent
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    String.Empty, _
                                                    Me.mFormatter.FormatCurrency(avg_val, String.Empty), _
                                                    Me.mFormatter.FormatPercentage(sd_val, String.Empty), _
                                                    Me.mFormatter.FormatPercentage(max_val, String.Empty), _
                                                    String.Empty, True, True)
                        ' Uses the same date handling as the best-period row: each cell must be
                        ' above 0 to be formatted, and otherwise the not-available text is used.
                        Case PerformanceReportFields.PMESE_PeriodWithWorstReturnDate
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            ' Example: a value of 36526.5 converts to noon on 1 Jan 2000 before
                            ' formatting, while 0 gives the not-available text without calling
                            ' FromOADate.
                            Dim max_date As String = If(max_val > 0.0, Me.mFormatter.Format(DateTime.FromOADate(max_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                            Dim sd_date As String = If(sd_val > 0.0, Me.mFormatter.Format(DateTime.FromOADate(sd_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)
                            Dim avg_date As String = If(avg_val > 0.0, Me.mFormatter.Format(DateTime.FromOADate(avg_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE)

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_WORST_12MONTH_PERIOD_WITH_START_DATE, _
                                                    max_date, sd_date, avg_date, String.Empty, False, False)
                        ' Cell 1 is held in max_val but still goes to the currency column, which
                        ' keeps the cell-to-column order used by the best-period companion row.
                        Case PerformanceReportFields.PMESE_PeriodWithWorstReturnPercent
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    String.Empty, _
                                                    Me.mFormatter.FormatCurrency(max_val, String.Empty), _
                                                    Me.mFormatter.FormatPercentage(sd_val, String.Empty), _
                                                    Me.mFormatter.FormatPercentage(avg_val, String.Empty), _
                                                    String.Empty, True, True)
                        ' Drawdown maximum: cell 1 is shown as currency, and cells 2 and 3 as
                        ' percentages. The flags are True, True.
                        Case PerformanceReportFields.PMESE_DropdownMaximum
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_MAXIMUM, _
                                                    Me.mFormatter.FormatCurrency(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, True)
                        ' Reads the drawdown dates for the three columns in cell order.
                        Case PerformanceReportFields.PMESE_DropdownMaximumDrawDownDate
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            ' Unlike the period rows, a date is shown only if it is later than
                            ' FromOADate(0.0), 30 Dec 1899. A value of 0 therefore gives an empty
                            ' string, not the not-available text. A NaN from a failed parse makes
                            ' FromOADate throw, so the Catch skips the whole row for this field.
                            Dim max_date As String = If(DateTime.Compare(DateTime.FromOADate(max_val), DateTime.FromOADate(0.0)) > 0, Me.mFormatter.Format(DateTime.FromOADate(max_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
                            Dim sd_date As String = If(DateTime.Compare(DateTime.FromOADate(sd_val), DateTime.FromOADate(0.0)) > 0, Me.mFormatter.Format(DateTime.FromOADate(sd_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
                            Dim avg_date As String = If(DateTime.Compare(DateTime.FromOADate(avg_val), DateTime.FromOADate(0.0)) > 0, Me.mFormatter.Format(DateTime.FromOADate(avg_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)

                            ' Date rows pass False, False for the flags, like the best and worst
                            ' period rows.
                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_MAXIMUM_DRAWDOWN_DATE, _
                                            max_date, sd_date, avg_date, String.Empty, False, False)

                        ' Drawdown average: cell 1 is shown as currency and cells 2 and 3 as
                        ' percentages, with flags True, True.
                        Case PerformanceReportFields.PMESE_DropdownAverage
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_AVERAGE, _
                                            Me.mFormatter.FormatCurrency(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                            Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                            Me.mFormatter.FormatPercentage(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                             String.Empty, True, True)

                        ' Drawdown standard deviation: the same formatting, with the closing False
                        ' flag used by all standard deviation rows.
                        Case PerformanceReportFields.PMESE_DropdownStandardDeviation
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, _
                                            Me.mFormatter.FormatCurrency(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                            Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                            Me.mFormatter.FormatPercentage(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                            String.Empty, True, False)
                        ' Run-up maximum mirrors the drawdown maximum row under the run-up
                        ' section.
                        Case PerformanceReportFields.PMESE_RunUpMaximum
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_MAXIMUM, _
                                                Me.mFormatter.FormatCurrency(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                Me.mFormatter.FormatPercentage(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                String.Empty, True, True)
                        ' Run-up dates use the same later-than-30-Dec-1899 test as the drawdown
                        ' dates. A value of 0 shows empty, and a NaN throws and drops the row.
                        Case PerformanceReportFields.PMESE_DropdownMaximumRunUpDate
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            Dim max_date As String = If(DateTime.Compare(DateTime.FromOADate(max_val), DateTime.FromOADate(0.0)) > 0, Me.mFormatter.Format(DateTime.FromOADate(max_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
                            Dim sd_date As String = If(DateTime.Compare(DateTime.FromOADate(sd_val), DateTime.FromOADate(0.0)) > 0, Me.mFormatter.Format(DateTime.FromOADate(sd_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)
                            Dim avg_date As String = If(DateTime.Compare(DateTime.FromOADate(avg_val), DateTime.FromOADate(0.0)) > 0, Me.mFormatter.Format(DateTime.FromOADate(avg_val), pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty)

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_MAXIMUM_RUNUP_DATE, _
                                            max_date, sd_date, avg_date, String.Empty, False, False)

                        ' Average periods in drawdown are shown with the same currency and
                        ' percentage pattern as the other average rows.
                        Case PerformanceReportFields.PMESE_PeriodsInDrawdownAverage
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_AVERAGE, _
                                        Me.mFormatter.FormatCurrency(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                        Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                        Me.mFormatter.FormatPercentage(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                        String.Empty, True, True)
                        ' The matching standard deviation row, with flags True, False.
                        Case PerformanceReportFields.PMESE_PeriodsInDrawdownStandardDeviation
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN
                            If Not Double.TryParse(drData.Item(2), NumberStyles.Number, CultureInfo.InvariantCulture, sd_val) Then sd_val = Double.NaN
                            If Not Double.TryParse(drData.Item(3), NumberStyles.Number, CultureInfo.InvariantCulture, avg_val) Then avg_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, _
                                                    Me.mFormatter.FormatCurrency(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(sd_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    Me.mFormatter.FormatPercentage(avg_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), _
                                                    String.Empty, True, False)
                        ' The one cell is a number of days that is rounded to a whole number and
                        ' placed into the STR_REPORT_PERIOD_DAYS format string. If parsing fails,
                        ' the row is still added, but its value column is empty.
                        Case PerformanceReportFields.PMESE_TimeToRecoveryAverage
                            'Note: The value is in days
                            Dim value As String = String.Empty
                            ' Convert.ToInt32 rounds to the nearest whole number and sends halves
                            ' to the even neighbour: 12.6 becomes 13, 12.5 becomes 12 and 13.5
                            ' becomes 14. A value beyond the Int32 range throws OverflowException,
                            ' and the Catch then drops the row.
                            If Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then
                                value = String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(max_val))
                            End If

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_TO_RECOVERY, _
                                                    value, String.Empty, String.Empty, String.Empty, False, False)

                        ' Average time between equity peaks uses the same day-count handling as
                        ' time to recovery.
                        Case PerformanceReportFields.PMESE_TimeBetweenPeaksAverage
                            'Note: The value is in days
                            Dim value As String = String.Empty
                            If Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then
                                value = String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(max_val))
                            End If

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS, _
                                                    value, String.Empty, String.Empty, String.Empty, False, False)

                        ' Longest time between equity peaks uses the same rounding and the same
                        ' empty value on a failed parse.
                        Case PerformanceReportFields.PMESE_TimeBetweenPeaksLongest
                            'Note: The value is in days
                            Dim value As String = String.Empty
                            If Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then
                                value = String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(max_val))
                            End If

                            AddEquityResultsDataRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS, _
                                                    value, String.Empty, String.Empty, String.Empty, False, False)
                        ' A percent-of-periods-profitable row puts its single value in the second
                        ' column and leaves the first empty. The flags are False, False.
                        Case PerformanceReportFields.PMESE_PercentOfYearsProfitable
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_PERCENT_YEARS_PROFITABLE, _
                                                    String.Empty, Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
                        ' Monthly share of profitable periods, laid out like the yearly row.
                        Case PerformanceReportFields.PMESE_PercentOfMonthsProfitable
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_PERCENT_MONTH_PROFITABLE, _
                                                String.Empty, Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
                        ' Weekly share of profitable periods, laid out the same way.
                        Case PerformanceReportFields.PMESE_PercentOfWeeksProfitable
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_PERCENT_WEEKS_PROFITABLE, _
                                                String.Empty, Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
                        ' Daily share of profitable periods, laid out the same way.
                        Case PerformanceReportFields.PMESE_PercentOfDaysProfitable
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_PERCENT_DAYS_PROFITABLE, _
                                                String.Empty, Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, False)
                        ' Compounded return rows also place a single percentage in the second
                        ' column, but their flags are False, True.
                        Case PerformanceReportFields.PMESE_CompoundedAnnualReturn
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_ANNUAL_RETURN, _
                                                String.Empty, Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, True)
                        ' Compounded monthly return, laid out like the annual row.
                        Case PerformanceReportFields.PMESE_CompoundedMonthlyReturn
                            If Not Double.TryParse(drData.Item(1), NumberStyles.Number, CultureInfo.InvariantCulture, max_val) Then max_val = Double.NaN

                            AddEquityResultsDataRow(dtEquityResults, _
                                                    pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_MONTHLY_RETURN, _
                                                String.Empty, Me.mFormatter.FormatPercentage(max_val, pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE), String.Empty, String.Empty, False, True)
                        ' An id that has a data row but no case here adds nothing. This includes
                        ' title ids that happen to appear in rIdx.
                        Case Else
                            'No Action for any other Field
                    End Select
                Else
                    ' Reached only when the id has no indexed data row. Here the id alone chooses
                    ' a section heading.
                    Select Case fid
                        ' An id of 0 adds a title row with an empty caption. The caller can place
                        ' 0 in fieldIDs wherever it wants a blank separator line.
                        Case 0
                            'Title rows are based on the field Id
                            AddEquityResultsTitleRow(dtEquityResults, String.Empty)
                        ' Each title id maps to one heading resource, placed at that id's position
                        ' in fieldIDs.
                        Case PerformanceReportFields.PMESE_TitleReturnAnalysis
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_RETURN_ANALYSIS)
                        Case PerformanceReportFields.PMESE_TitleAnnualReturns
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_ANNUAL_RETURNS)
                        Case PerformanceReportFields.PMESE_TitleMonthlyReturns
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_MONTHLY_RETURNS)
                        Case PerformanceReportFields.PMESE_TitleWeeklyReturns
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_WEEKLY_RETURNS)
                        Case PerformanceReportFields.PMESE_TitleDailyReturns
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_DAILY_RETURNS)
                        ' The equity analysis heading starts the equity section; the drawdown and
                        ' run-up headings below divide it further.
                        Case PerformanceReportFields.PMESE_TitleEquityAnalysis
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_EQUITY_ANALYSIS)
                        Case PerformanceReportFields.PMESE_TitleEquityDropDown
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_EQUITY_DROPDOWN)
                        Case PerformanceReportFields.PMESE_TitleEquityRunUp
                            AddEquityResultsTitleRow(dtEquityResults, pmResources.Properties.Resources.STR_REPORT_EQUITY_RUNUP)
                        ' Any other id without a data row adds nothing.
                        Case Else
                    End Select
                End If
            Catch ex As Exception
            End Try
        Next
        ' Returns the same table instance that was passed in and filled in place, so the caller
        ' may use either the argument or the return value.
        Return (dtEquityResults)
    End Function

End Class
