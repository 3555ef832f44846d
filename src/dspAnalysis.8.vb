' Serves an analysis record's result data and statistics. Most table properties load their table
' on first access, keep it in a field and return Nothing if loading throws. EquityTable supplies
' dated rows whose RowID values index the result arrays from loadResDataArray. getPeriodEqChg
' groups those values into daily, weekly, monthly or yearly sums, which the correlation and t-test
' methods compare. The last region lists, locks and purges stored analyses through SQL on
' pmDB.sdf.
Imports pmInterface
Imports pmStruct
Imports pmMessageBoxes
Imports pmError
Imports pmResources
Imports System.Data.SqlServerCe

Partial Public Class dspAnalysis
    Inherits dspBase

#Region "Declarations"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Loads the "EquityResults" results table once and caches it in tblEqResults. If loading
    ''' throws, it returns Nothing and the field stays unset, so the next read tries again.
    ''' </summary>
    Public ReadOnly Property EquityResultTable() As DataTable
        Get
            Try
                If tblEqResults Is Nothing Then
                    tblEqResults = Me.GetResultsTable("EquityResults")
                End If
                Return tblEqResults
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses the same lazy caching as EquityResultTable, filled from GetSystemGroups.
    ''' </summary>
    Public ReadOnly Property SystemGroups() As DataTable
        Get
            Try
                If tblSystemGroups Is Nothing Then
                    tblSystemGroups = GetSystemGroups()
                End If
                Return tblSystemGroups
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the same lazy caching, filled from GetStrategies.
    ''' </summary>
    Public ReadOnly Property Strategies() As DataTable
        Get
            Try
                If tblStrategies Is Nothing Then
                    tblStrategies = GetStrategies()
                End If
                Return tblStrategies
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

#Region "Equity curve"
    ''' <summary>
    ''' Returns the equity curve either ascending or reversed, optionally only its last iTopRows
    ''' rows. Ascending with no row limit returns the cached tblEquityCurve itself, so changes made
    ''' by a caller reach the cache. Every other case copies rows into a clone of its schema. Unless
    ''' the record trades intraday, the result keeps one row per date.
    ''' </summary>
    Public Function EquityTable(Optional ByVal bAscending As Boolean = True, Optional ByVal iTopRows As Integer = -1) As DataTable
        Dim iStart As Integer = 0
        Dim iEnd As Integer = 0
        Dim iStep As Integer = 1


        Dim tblNew As DataTable
        Dim newRow As DataRow
        Dim oldRow As DataRow
        Dim orphanedIntradayLastRow As DataRow
        Dim thisEquityDate As Integer
        Dim lastEquityDate As Integer
        Dim bProcessRow As Boolean
        Dim bOrphanProcessing As Boolean

        Try
            If tblEquityCurve Is Nothing Then
                tblEquityCurve = GetTable("EquityCurve")
                If tblEquityCurve Is Nothing Then Return Nothing
            End If

            If Not bAscending Then iStep = -1

            ' The row limit applies only when it is below the row count. For example, with 10 rows
            ' and iTopRows = 3, ascending reads rows 7 to 9 and descending reads rows 9 down to 7.
            ' With iTopRows = 0 the loop runs zero times and returns an empty clone.
            If iTopRows > -1 And iTopRows < tblEquityCurve.Rows.Count Then
                If bAscending Then
                    iEnd = tblEquityCurve.Rows.Count - 1
                    iStart = iEnd - iTopRows + 1
                Else
                    iStart = tblEquityCurve.Rows.Count - 1
                    iEnd = iStart - iTopRows + 1
                End If
            Else
                If bAscending Then
                    Return tblEquityCurve
                Else
                    iStart = tblEquityCurve.Rows.Count - 1
                    iEnd = 0
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        tblNew = tblEquityCurve.Clone

        newRow = Nothing
        oldRow = Nothing
        orphanedIntradayLastRow = Nothing
        lastEquityDate = 0
        thisEquityDate = 0
        bProcessRow = False
        bOrphanProcessing = False

        ' Orphan mode runs only for ascending, non-intraday curves. Descending reads keep the
        ' first row met for each date, which is that day's latest row.
        If Not Me.CurrentRecord.IntradayTrading And iStep > 0 Then bOrphanProcessing = True

        For i As Integer = iStart To iEnd Step iStep
            oldRow = tblEquityCurve.Rows(i)
            bProcessRow = False
            ' ToOADate of the date part is a whole day number, so rows on the same calendar day
            ' compare equal whatever their time.
            thisEquityDate = CInt(CDate(oldRow("EquityDate")).Date.ToOADate)
            If Me.CurrentRecord.IntradayTrading Then
                bProcessRow = True
            ElseIf bOrphanProcessing Then
                ' On the first day each new row replaces the held one. The first row of a new day
                ' writes the held row out, then itself, and ends orphan mode.
                If thisEquityDate <> lastEquityDate Then
                    ' The first row of the range starts holding and records its date. Later rows
                    ' on that same date fall to the Else branch and replace the held row, so the
                    ' held row ends as the first day's last row.
                    If orphanedIntradayLastRow Is Nothing Then
                        orphanedIntradayLastRow = tblNew.NewRow()
                        orphanedIntradayLastRow.ItemArray = oldRow.ItemArray
                        lastEquityDate = thisEquityDate
                    Else
                        bProcessRow = True
                    End If
                Else
                    orphanedIntradayLastRow = tblNew.NewRow()
                    orphanedIntradayLastRow.ItemArray = oldRow.ItemArray
                End If
            ElseIf thisEquityDate <> lastEquityDate Then
                bProcessRow = True
            End If
            If bProcessRow Then
                newRow = tblNew.NewRow()
                ' The held row was created by tblNew.NewRow, so it can be added directly. It goes
                ' in before the current row to keep date order.
                If bOrphanProcessing Then
                    tblNew.Rows.Add(orphanedIntradayLastRow)
                    bOrphanProcessing = False
                End If
                newRow.ItemArray = oldRow.ItemArray
                tblNew.Rows.Add(newRow)
                lastEquityDate = thisEquityDate
            End If
        Next

        ' If every row shares one date, orphan mode never ends, and this writes the held last row
        ' of that day as the only row.
        If bOrphanProcessing And Not orphanedIntradayLastRow Is Nothing Then
            newRow = tblNew.NewRow()
            newRow.ItemArray = orphanedIntradayLastRow.ItemArray
            tblNew.Rows.Add(newRow)
        End If
        Return tblNew
    End Function

    ''' <summary>
    ''' Returns a strategy's equity series: per-period changes when bEqChange is True, otherwise a
    ''' running total. The order and row limit are those of buildArray. It returns Nothing when no
    ''' data loads or when anything throws.
    ''' </summary>
    Public Function StrategyEquityArray(ByVal stratID As Integer, ByVal bEqChange As Boolean, _
          Optional ByVal bAscending As Boolean = True, Optional ByVal iTopRows As Integer = -1) As Double()
        Dim dEquity() As Double = Nothing
        Dim dEquityNew() As Double = Nothing

        Try
            dEquity = Me.loadResDataArray(ResDataType.STRATEGYEQUITYCURVE, stratID)

            If dEquity Is Nothing Then Return Nothing

            dEquityNew = buildArray(dEquity, bEqChange, bAscending, iTopRows)

        Catch ex As Exception
            Return Nothing
        End Try


        Return dEquityNew

    End Function

    ''' <summary>
    ''' Does the same as StrategyEquityArray for a system group's equity curve.
    ''' </summary>
    Public Function GroupEquityArray(ByVal grpID As Integer, ByVal bEqChange As Boolean, _
           Optional ByVal bAscending As Boolean = True, Optional ByVal iTopRows As Integer = -1) As Double()
        Dim dEquity() As Double = Nothing
        Dim dEquityNew() As Double = Nothing

        Try
            dEquity = Me.loadResDataArray(ResDataType.GROUPEQUITYCURVE, grpID)

            If dEquity Is Nothing Then Return Nothing

            dEquityNew = buildArray(dEquity, bEqChange, bAscending, iTopRows)

        Catch ex As Exception
            Return Nothing
        End Try


        Return dEquityNew

    End Function

    ''' <summary>
    ''' Makes the cumulative sums in place in the array passed in, so the caller's array is changed.
    ''' For example, [1, 2, 3] becomes [1, 3, 6]. It then copies the last iTopRows values, or all
    ''' values when iTopRows is -1 or at least the length. With iTopRows = 2 the result is [3, 6]
    ''' ascending or [6, 3] descending. An empty input gives an empty array.
    ''' </summary>
    Private Function buildArray(ByVal dequity() As Double, ByVal bEqChange As Boolean, _
          Optional ByVal bAscending As Boolean = True, Optional ByVal iTopRows As Integer = -1) As Double()
        Dim iStart As Integer = 0
        Dim iEnd As Integer = 0
        Dim dEquityNew() As Double
        ' Change this from equity per day to cumulative equity
        If Not bEqChange Then
            For intCount As Integer = 1 To dequity.Length - 1
                dequity(intCount) += dequity(intCount - 1)
            Next
        End If
        iEnd = dequity.Length - 1
        If iTopRows = -1 Or iTopRows >= dequity.Length Then
            iStart = 0
        Else
            iStart = iEnd - iTopRows + 1
        End If
        ' Sizes the array to iEnd - iStart + 1 elements. When iTopRows is 0, iStart is iEnd + 1,
        ' so the array is empty.
        ReDim dEquityNew(iEnd - iStart)
        Dim index As Integer = 0
        For intCount As Integer = iStart To iEnd
            If bAscending Then
                index = intCount - iStart
            Else
                ' For descending output, the value at iEnd goes to index 0, mirroring the source
                ' slice.
                index = iEnd - intCount
            End If
            dEquityNew(index) = dequity(intCount)
        Next
        Return dEquityNew
    End Function


    ''' <summary>
    ''' Computes the Pearson correlation of two instruments' periodic equity changes over the whole
    ''' equity table. Both series bucket the same rows, so they have equal length. Double.MinValue
    ''' is returned when there are no periods or either series has zero variance. For example, [1,
    ''' 2, 3] against [2, 4, 6] gives a covariance of 4 and sqrt(2 × 8) = 4, so the result is 1.
    ''' </summary>
    Public Function InstrumentsCorrelation(ByVal instr1 As Integer, ByVal instr2 As Integer, _
          ByVal typ As pmStruct.Data.PeriodType) As Double
        Dim dPeriodEq1() As Double = getPeriodicInstrumentEqChg(instr1, typ)
        Dim dPeriodEq2() As Double = getPeriodicInstrumentEqChg(instr2, typ)

        Dim periods As Integer = dPeriodEq1.Length
        Dim mean1 As Double = 0.0
        Dim mean2 As Double = 0.0
        Dim covariance As Double = 0.0
        Dim var1 As Double = 0.0
        Dim var2 As Double = 0.0
        Dim stddev As Double = 0.0
        Dim dCorr As Double = Double.MinValue

        If periods <= 0 Then Return dCorr

        For iPeriod As Integer = 0 To periods - 1
            mean1 += dPeriodEq1(iPeriod)
            mean2 += dPeriodEq2(iPeriod)
        Next
        mean1 /= periods
        mean2 /= periods

        ' Algorithm for a two-pass approach give in Wikipedia
        For iPeriod As Integer = 0 To periods - 1
            covariance += (dPeriodEq1(iPeriod) - mean1) * (dPeriodEq2(iPeriod) - mean2)
            var1 += (dPeriodEq1(iPeriod) - mean1) ^ 2
            var2 += (dPeriodEq2(iPeriod) - mean2) ^ 2
        Next
        ' Multiplying the two sums of squares before the root gives the product of the deviations.
        ' The 1/n factors cancel against those in the covariance.
        stddev = Math.Sqrt(var1 * var2)
        If stddev <> 0.0 Then dCorr = covariance / stddev

        Return dCorr

    End Function

    ''' <summary>
    ''' Runs a daily t-test of two supplied curves over the date range, with datefrom inclusive and
    ''' dateto exclusive; df comes back through the ByRef argument. When debug logging is on, the
    ''' log file is first cleared. It then gets a header row and one tab-separated row per period.
    ''' </summary>
    Public Function ECurveTTest(ByVal Symbol As String, ByVal dEq1() As Double, ByVal dEq2() As Double, _
          ByVal datefrom As Date, ByVal dateto As Date, ByRef df As Integer) As Double
        Dim typ As pmStruct.Data.PeriodType = pmStruct.Data.PeriodType.Daily
        Dim dPeriodEq1() As Double = getPeriodicCurveEqChg(dEq1, typ, datefrom, dateto)
        Dim dPeriodEq2() As Double = getPeriodicCurveEqChg(dEq2, typ, datefrom, dateto)

        Dim dT As Double = calculateTTest(dPeriodEq1, dPeriodEq2, df)

        If pmDataSetProviders.dspLogCfg.IsEnabledWriteTTestDebugInfo() Then
            Dim arraySize As Integer = dPeriodEq1.Length
            ' Uses the longer series for the row count, so both columns print in full. Rows past
            ' the shorter series get an empty cell.
            If arraySize < dPeriodEq2.Length Then arraySize = dPeriodEq2.Length
            Dim debugFileName As String = "TTest-" & Symbol & ".txt"
            PexErrorLog.ClearLog(Nothing, debugFileName)
            Dim info As New List(Of String)
            info.Add("Equity Change")
            info.Add("Price Change")
            info.Add("df=" & df.ToString())

            PexErrorLog.WriteTabbedData(info, debugFileName)
            For i As Integer = 0 To arraySize - 1
                info.Clear()
                If i < dPeriodEq1.Length Then
                    info.Add(dPeriodEq1(i).ToString)
                Else
                    info.Add("")
                End If
                If i < dPeriodEq2.Length Then
                    info.Add(dPeriodEq2(i).ToString)
                Else
                    info.Add("")
                End If
                PexErrorLog.WriteTabbedData(info, debugFileName)
            Next
        End If
        Return dT
    End Function

    ''' <summary>
    ''' Returns a Welch-style t statistic, (meanT - meanD) / sqrt(sT²/nT + sD²/nD), with sample
    ''' deviations on n - 1. It reports df = nT + nD - 2. For example, T = [1, 2, 3] and C = [0, 0,
    ''' 0] give meanT 2, sT 1 and sD 0, so t = 2 / sqrt(1/3) ≈ 3.46 with df = 4. A Nothing input
    ''' gives df 0 and Double.MinValue.
    ''' </summary>
    Private Function calculateTTest(ByVal dEqChT() As Double, ByVal dEqChC() As Double, ByRef df As Integer) As Double
        Dim dT As Double = Double.MinValue

        If dEqChT Is Nothing Or dEqChC Is Nothing Then
            df = 0
            Return dT
        End If

        Dim periodsT As Integer = dEqChT.Length
        Dim meanT As Double = 0.0
        Dim devT As Double = 0.0
        ' A sample needs at least three values to be measured. With two or fewer, both its mean
        ' and its deviation stay 0.
        If periodsT > 2 Then
            For iPeriodT As Integer = 0 To periodsT - 1
                meanT += dEqChT(iPeriodT)
            Next
            meanT /= periodsT
            Dim sumvarT As Double = 0.0
            For iPeriodT As Integer = 0 To periodsT - 1
                sumvarT += (dEqChT(iPeriodT) - meanT) ^ 2
            Next
            devT = Math.Sqrt(sumvarT / (periodsT - 1))
        End If

        Dim periodsD As Integer = dEqChC.Length  ' The control
        Dim meanD As Double = 0.0
        Dim devD As Double = 0.0
        If periodsD > 2 Then
            For iPeriodD As Integer = 0 To periodsD - 1
                meanD += dEqChC(iPeriodD)
            Next
            meanD /= periodsD
            Dim sumvarD As Double = 0.0
            For iPeriodD As Integer = 0 To periodsD - 1
                sumvarD += (dEqChC(iPeriodD) - meanD) ^ 2
            Next
            devD = Math.Sqrt(sumvarD / (periodsD - 1))
        End If
        Try
            ' Double division by zero does not throw. If both deviations are 0, the result is
            ' infinity or NaN, and df is still set.
            dT = (meanT - meanD) / Math.Sqrt((devT ^ 2 / periodsT) + (devD ^ 2 / periodsD))
            df = periodsT + periodsD - 2
        Catch
        End Try

        Return dT
    End Function

    ''' <summary>
    ''' Compares an instrument's daily equity changes with its daily price changes over the range,
    ''' using the same RowID-aligned rows for both.
    ''' </summary>
    Public Function ECurveTTest(ByVal instrID As Integer, ByVal datefrom As Date, ByVal dateto As Date, ByRef df As Integer) As Double
        Dim typ As pmStruct.Data.PeriodType = pmStruct.Data.PeriodType.Daily
        Dim dPeriodEq1() As Double = getPeriodicCurveEqChg(instrID, typ, ResDataType.INSTRUMENTEQUITYCURVE, datefrom, dateto)
        Dim dPeriodEq2() As Double = getPeriodicCurveEqChg(instrID, typ, ResDataType.INSTRUMENT_PRICE_CHG, datefrom, dateto)
        Return calculateTTest(dPeriodEq1, dPeriodEq2, df)
    End Function

    ''' <summary>
    ''' Gives the same Pearson correlation as InstrumentsCorrelation, but only for rows in
    ''' [datefrom, dateto) and for the result type Eqtype. If no rows fall in the range, either
    ''' array is Nothing, and the result is Double.MinValue.
    ''' </summary>
    Public Function ECurveCorrelation(ByVal instr1 As Integer, ByVal instr2 As Integer, _
          ByVal typ As pmStruct.Data.PeriodType, ByVal Eqtype As ResDataType, _
          ByVal datefrom As Date, ByVal dateto As Date) As Double
        Dim dPeriodEq1() As Double = getPeriodicCurveEqChg(instr1, typ, Eqtype, datefrom, dateto)
        Dim dPeriodEq2() As Double = getPeriodicCurveEqChg(instr2, typ, Eqtype, datefrom, dateto)

        Dim dCorr As Double = Double.MinValue
        If dPeriodEq1 Is Nothing Or dPeriodEq2 Is Nothing Then Return dCorr

        Dim periods As Integer = dPeriodEq1.Length
        Dim mean1 As Double = 0.0
        Dim mean2 As Double = 0.0
        Dim covariance As Double = 0.0
        Dim var1 As Double = 0.0
        Dim var2 As Double = 0.0
        Dim stddev As Double = 0.0

        If periods <= 0 Then Return dCorr

        For iPeriod As Integer = 0 To periods - 1
            mean1 += dPeriodEq1(iPeriod)
            mean2 += dPeriodEq2(iPeriod)
        Next
        mean1 /= periods
        mean2 /= periods

        ' Algorithm for a two-pass approach give in Wikipedia
        For iPeriod As Integer = 0 To periods - 1
            covariance += (dPeriodEq1(iPeriod) - mean1) * (dPeriodEq2(iPeriod) - mean2)
            var1 += (dPeriodEq1(iPeriod) - mean1) ^ 2
            var2 += (dPeriodEq2(iPeriod) - mean2) ^ 2
        Next
        stddev = Math.Sqrt(var1 * var2)
        If stddev <> 0.0 Then
            dCorr = covariance / stddev
        End If

        Return dCorr

    End Function



    ''' <summary>
    ''' Selects equity rows with datefrom &lt;= EquityDate &lt; dateto, then picks each row's value
    ''' from eqty using its RowID, so eqty must be indexed by RowID. A Nothing eqty gives zeros, so
    ''' the buckets still have the right count. An empty selection returns Nothing.
    ''' </summary>
    Private Function getPeriodicCurveEqChg(ByVal eqty() As Double, ByVal typ As pmStruct.Data.PeriodType, _
          ByVal datefrom As Date, ByVal dateto As Date) As Double()
        Dim dPeriodEq() As Double
        Dim dEquityRows() As DataRow = EquityTable.Select("EquityDate >= '" & datefrom.ToShortDateString() & "' AND EquityDate < '" & dateto.ToShortDateString() & "'")

        Dim iRows As Integer = dEquityRows.Length - 1
        If iRows < 0 Then Return Nothing

        Dim dEquity(iRows) As Double
        Dim i As Integer = 0
        For iRow As Integer = 0 To iRows
            If eqty Is Nothing Then
                dEquity(iRow) = 0
            Else
                i = CInt(dEquityRows(iRow)("RowID"))
                dEquity(iRow) = eqty(i)
            End If
        Next iRow

        dPeriodEq = getPeriodEqChg(dEquityRows, dEquity, typ)
        Return dPeriodEq
    End Function

    ''' <summary>
    ''' Does the same as the overload above, except the array is loaded from the result type and ID
    ''' first.
    ''' </summary>
    Private Function getPeriodicCurveEqChg(ByVal ID As Integer, ByVal typ As pmStruct.Data.PeriodType, _
          ByVal EqType As ResDataType, ByVal datefrom As Date, ByVal dateto As Date) As Double()
        Dim dPeriodEq() As Double
        Dim dEqty() As Double = loadResDataArray(EqType, ID)
        Dim dEquityRows() As DataRow = EquityTable.Select("EquityDate >= '" & datefrom.ToShortDateString() & "' AND EquityDate < '" & dateto.ToShortDateString() & "'")

        Dim iRows As Integer = dEquityRows.Length - 1
        If iRows < 0 Then Return Nothing

        Dim dEquity(iRows) As Double
        Dim i As Integer = 0
        For iRow As Integer = 0 To iRows
            If dEqty Is Nothing Then
                dEquity(iRow) = 0
            Else
                i = CInt(dEquityRows(iRow)("RowID"))
                dEquity(iRow) = dEqty(i)
            End If
        Next iRow

        dPeriodEq = getPeriodEqChg(dEquityRows, dEquity, typ)
        Return dPeriodEq
    End Function

    ''' <summary>
    ''' Reads every equity table row with no date filter, mapping RowID to the instrument's equity
    ''' array. A missing array gives all zeros.
    ''' </summary>
    Private Function getPeriodicInstrumentEqChg(ByVal instrID As Integer, ByVal typ As pmStruct.Data.PeriodType) As Double()
        Dim dEquityInstr() As Double = loadResDataArray(ResDataType.INSTRUMENTEQUITYCURVE, instrID)
        Dim tblEquity As DataTable = Me.EquityTable

        Dim iRows As Integer = tblEquity.Rows.Count - 1
        Dim dEquity(iRows) As Double
        Dim i As Integer = 0
        For iRow As Integer = 0 To iRows
            If dEquityInstr Is Nothing Then
                dEquity(iRow) = 0
            Else
                i = CInt(tblEquity.Rows(iRow)("RowID"))
                dEquity(iRow) = dEquityInstr(i)
            End If
        Next iRow

        Return getPeriodEqChg(tblEquity, dEquity, typ)
    End Function

    ''' <summary>
    ''' Sums consecutive values into period buckets and starts a new bucket when the date leaves the
    ''' current day, month, year or week. Rows must be in date order. Periods with no rows produce
    ''' no bucket, so two series line up only because they share the same rows. An unknown
    ''' periodType leaves periodWrap False, so everything sums into one bucket.
    ''' </summary>
    Private Function getPeriodEqChg(ByVal eq() As DataRow, ByVal inst1EqChg() As Double, _
          ByVal periodType As pmStruct.Data.PeriodType) As Double()
        Dim periods As New ArrayList
        ' Reads eq(0), so at least one row is required.
        Dim lastDate As Date = CDate(eq(0)("EquityDate"))
        Dim nextPeriodDate As Date = lastDate
        If periodType = pmStruct.Data.PeriodType.Weekly Then
            ' Weeks start on Sunday because DayOfWeek is 0 for Sunday. A first date of Wednesday
            ' the 10th gives the 7th as the week start.
            nextPeriodDate = lastDate.AddDays(-1 * lastDate.DayOfWeek()).Date
        End If
        Dim dPeriodEq As Double = 0.0
        For iRows As Integer = 0 To eq.Length - 1
            Dim thisDate As Date = CDate(eq(iRows)("EquityDate"))
            Dim incDateEq As Double = inst1EqChg(iRows)
            Dim periodWrap As Boolean = False
            Select Case periodType
                Case pmStruct.Data.PeriodType.Annual
                    periodWrap = (lastDate.Year <> thisDate.Year)
                Case pmStruct.Data.PeriodType.Daily
                    periodWrap = (lastDate.Day <> thisDate.Day OrElse _
                                  lastDate.Month <> thisDate.Month OrElse _
                                  lastDate.Year <> thisDate.Year)
                Case pmStruct.Data.PeriodType.Monthly
                    periodWrap = (lastDate.Month <> thisDate.Month OrElse _
                                  lastDate.Year <> thisDate.Year)
                Case pmStruct.Data.PeriodType.Weekly
                    ' Only the weekly case uses nextPeriodDate. For example, with the week
                    ' starting on the 7th, a row on Tuesday the 16th is 9 days on, so it wraps.
                    periodWrap = (thisDate.Date.Subtract(nextPeriodDate).Days >= 7)
            End Select
            If periodWrap Then
                periods.Add(dPeriodEq)
                If periodType = pmStruct.Data.PeriodType.Weekly Then
                    ' The weekly boundary moves on by whole weeks until thisDate falls inside its week.
                    Do While thisDate.Date.Subtract(nextPeriodDate).Days >= 7
                        ' Continuing that example, the boundary moves from the 7th to the 14th, so
                        ' the 16th falls in the week it starts. A gap of several weeks moves it
                        ' several steps but adds only one bucket.
                        nextPeriodDate = nextPeriodDate.AddDays(7)
                    Loop
                Else
                    nextPeriodDate = thisDate
                End If
                dPeriodEq = 0.0
            End If
            lastDate = thisDate
            dPeriodEq += incDateEq
        Next
        ' The last open bucket is always added, so a non-empty input gives at least one value.
        periods.Add(dPeriodEq)

        Dim dPeriodEqChg(periods.Count - 1) As Double
        For idx As Integer = 0 To periods.Count - 1
            dPeriodEqChg(idx) = CDbl(periods(idx))
        Next

        Return dPeriodEqChg
    End Function

    Private Function getPeriodEqChg(ByVal eq As DataTable, ByVal inst1EqChg() As Double, _
          ByVal periodType As pmStruct.Data.PeriodType) As Double()
        ' Select with no filter returns all rows, so the row-array overload can serve the whole
        ' table.
        Return getPeriodEqChg(eq.Select, inst1EqChg, periodType)
    End Function

    ''' <summary>
    ''' Does the same as StrategyEquityArray for one instrument's equity curve.
    ''' </summary>
    Public Function InstrumentEquityArray(ByVal InstrumentID As Integer, ByVal bEqChange As Boolean, _
           Optional ByVal bAscending As Boolean = True, Optional ByVal iTopRows As Integer = -1) As Double()
        Dim dEquity() As Double = Nothing
        Dim dEquityNew() As Double = Nothing

        Try
            dEquity = Me.loadResDataArray(ResDataType.INSTRUMENTEQUITYCURVE, InstrumentID)

            If dEquity Is Nothing Then Return Nothing

            dEquityNew = buildArray(dEquity, bEqChange, bAscending, iTopRows)

        Catch ex As Exception
            Return Nothing
        End Try


        Return dEquityNew

    End Function
#End Region

    ''' <summary>
    ''' On first load, also builds two lookups keyed by symbol: one for display type and one for
    ''' currency symbol. A duplicate symbol keeps the values of its first row. If the base currency
    ''' has no known symbol, the user's ISO currency symbol from the customization instance is used.
    ''' </summary>
    Private ReadOnly Property InstrumentTable() As DataTable
        Get
            Try
                If tblInstruments Is Nothing Then
                    tblInstruments = GetTable("Instrument")
                    Dim instrID As Integer
                    Dim Symbol As String = ""
                    Dim DisplayType As Integer = 0
                    Dim baseCurrency As String = ""
                    mSymbolDisplayType = New Dictionary(Of String, Integer)
                    mSymbolCurrencySymbol = New Dictionary(Of String, String)
                    For Each row As DataRow In tblInstruments.Rows
                        instrID = CInt(row("InstrumentID"))
                        Symbol = CStr(row("Symbol"))
                        DisplayType = CInt(row("DisplayType"))
                        baseCurrency = CStr(row("BaseCurrency"))
                        If Not mSymbolDisplayType.ContainsKey(Symbol) Then _
                            mSymbolDisplayType.Add(Symbol, DisplayType)

                        If Not mSymbolCurrencySymbol.ContainsKey(Symbol) Then
                            Dim baseCurrencySymbol As String = String.Empty
                            If Not dspCurrency.TryGetCurrencySymbol(baseCurrency, baseCurrencySymbol) Then baseCurrencySymbol = teldeviaCustomization.Instance().UserISOCurrencySymbol
                            mSymbolCurrencySymbol.Add(Symbol, baseCurrencySymbol)
                        End If

                    Next
                End If
                Return tblInstruments
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Prefers the "Settings" results table and runs it through LoadSettingsTable with
    ''' mCurrencyCulture. If that table has no rows, it falls back to the plain "Settings" table
    ''' instead. Any exception returns Nothing without caching.
    ''' </summary>
    Public ReadOnly Property SettingsTable() As DataTable
        Get
            Try
                If tblSettings Is Nothing Then
                    tblSettings = GetResultsTable("Settings")
                    If tblSettings.Rows.Count = 0 Then
                        tblSettings = GetTable("Settings")
                    Else
                        tblSettings = LoadSettingsTable(tblSettings, mCurrencyCulture)
                    End If
                End If
                Return tblSettings
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This property and the table properties after it load their named table once, keep it in its
    ''' field and return Nothing if loading throws.
    ''' </summary>
    Private ReadOnly Property WalkForwardSettingsTable() As DataTable
        Get
            Try
                If tblWFSettings Is Nothing Then
                    tblWFSettings = GetTable("WalkForwardTradingSettings")
                End If
                Return tblWFSettings
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property PositionsTable() As DataTable
        Get
            Try
                If tblPositions Is Nothing Then
                    tblPositions = GetTable("Position")
                End If
                Return tblPositions
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Private ReadOnly Property RunupTable() As DataTable
        Get
            Try
                If tblRunup Is Nothing Then
                    tblRunup = GetTable("Runup")
                End If
                Return tblRunup
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Private ReadOnly Property DrawdownTable() As DataTable
        Get
            Try
                If tblDrawdown Is Nothing Then
                    tblDrawdown = GetTable("Drawdown")
                End If
                Return tblDrawdown
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ActivitiesTable() As DataTable
        Get
            Try
                If tblActivities Is Nothing Then
                    tblActivities = GetTable("Activity")
                End If
                Return tblActivities
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property


    Public ReadOnly Property OrdersTable() As DataTable
        Get
            Try
                If tblOrders Is Nothing Then
                    tblOrders = GetTable("Orders")
                End If
                Return tblOrders
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property


    Public ReadOnly Property CancelledActivitiesTable() As DataTable
        Get
            Try
                If tblCancelledActivities Is Nothing Then
                    tblCancelledActivities = GetTable("CancelledActivities")
                End If
                Return tblCancelledActivities
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ExecutedActivitiesTable() As DataTable
        Get
            Try
                If tblExecutedActivities Is Nothing Then
                    tblExecutedActivities = GetTable("ExecutedActivities")
                End If
                Return tblExecutedActivities
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps the trace log type to its table name; an unlisted type returns Nothing. The table is
    ''' not cached, so each call runs GetTable again.
    ''' </summary>
    Public Function TraceLogTable(ByVal tlType As pmData.enumTraceLogType) As DataTable
        Try
            Dim tableName As String = ""
            Select Case tlType
                Case pmData.enumTraceLogType.MoneyManagement
                    tableName = "TraceLogMM"
                Case pmData.enumTraceLogType.ConstraintManagement
                    tableName = "TraceLogConst"
                Case pmData.enumTraceLogType.RankingManagement
                    tableName = "TraceLogRank"
                Case pmData.enumTraceLogType.ScheduledPortfolioStop
                    tableName = "TraceLogPortfolioStop"
                Case Else
                    Return Nothing
            End Select

            Return GetTable(tableName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls CheckCurrencyList on every read, before returning mCurrencyCultureList.
    ''' </summary>
    Public ReadOnly Property CurrencyCultureList() As Dictionary(Of String, Globalization.CultureInfo)
        Get
            CheckCurrencyList()
            Return mCurrencyCultureList
        End Get
    End Property

    Public Property ExecutionId() As Integer
        Get
            ' Reads the value through GetInfoValue and converts it with CInt, so a value that
            ' cannot convert throws here.
            Return CInt(GetInfoValue("ExecutionID"))
        End Get
        Set(ByVal value As Integer)
            If Me.DetailId <> -1 And Me.DetailId <> Me.DetailId Then
                Throw New Exception("Cannot update ExecutionId for non-current detail")
            End If
            SetInfoValue("ExecutionID", value)

        End Set
    End Property
#End Region

#Region "Purge"

    ''' <summary>
    ''' Deletes each analysis whose ID is in the ID column of the records table, such as the one
    ''' GetAutoPurgeRecords returns. It logs each ID before deleting and writes a final line when
    ''' done.
    ''' </summary>
    Public Sub Purge(ByVal records As DataTable)
        For Each row As DataRow In records.Rows
            Dim id As Integer = CInt(row("ID"))
            PexErrorLog.WriteArgs("  Purging the Analysis ID ", Convert.ToString(id))
            Me.DeleteDetailItem(False, id)
        Next
        PexErrorLog.WriteArgs("Purging completed.")
    End Sub
#End Region

#Region "Auto Purge"
    Public Function GetAutoPurgeRecords(ByVal days As Integer) As DataTable
        ' The cutoff is midnight at the start of the day `days` days back. For example, at 15:30
        ' with days = 7, the cutoff is 00:00 seven days earlier.
        Dim daysAgo As DateTime = DateTime.Now.AddDays(-days)
        Dim tspDay As TimeSpan = daysAgo.TimeOfDay
        Return AutoPurgeList(daysAgo.Subtract(tspDay))
    End Function

    Private Function AutoPurgeList(ByVal dt As DateTime) As DataTable
        ' Writes the cutoff as a month/day/year literal and selects analyses modified strictly
        ' before it whose NotPurge is 0.
        Dim sSQL As String = String.Format(
            "Select ID From Analysis Where Modified <'{0}/{1}/{2}' and NotPurge = 0",
            dt.Month, dt.Day, dt.Year)

        Return pmDataSetProviders.Data.DatabasePool.Instance() _
            .Item("pmDB.sdf").ExecuteDataSet(sSQL, "Default").Tables(0)
    End Function


    Public Sub UpdateAutoPurgeField(ByVal id As Integer, ByVal isLocked As Boolean)
        ' CByte(True) is 255 and CByte(False) is 0, so a locked record stores 255. Any nonzero
        ' value keeps it out of AutoPurgeList.
        Dim sSQL As String = String.Format("Update Analysis SET NotPurge = {0} Where ID={1}", CByte(isLocked), id)
        pmDataSetProviders.Data.DatabasePool.Instance() _
            .Item("pmDB.sdf").ExecuteNonQuerySql(sSQL.ToString())
    End Sub

    ''' <summary>
    ''' Sets NotPurge for many IDs in one statement. For IDs {3, 5}, the WHERE clause is "ID = 3 OR
    ''' ID = 5 OR ID = -1".
    ''' </summary>
    Public Sub UpdateAutoPurgeField(ByVal ids As Integer(), ByVal isLocked As Boolean)
        Dim sb As New System.Text.StringBuilder()
        sb.AppendFormat("Update Analysis SET NotPurge = {0} Where ", CByte(isLocked))
        For Each id As Integer In ids
            sb.Append("ID = ").Append(id).Append(" OR ")
        Next
        ' The closing "ID = -1" ends the trailing OR, so an empty array still gives valid SQL,
        ' whose only condition is ID = -1.
        sb.Append("ID = -1")
        pmDataSetProviders.Data.DatabasePool.Instance() _
            .Item("pmDB.sdf").ExecuteNonQuerySql(sb.ToString())
    End Sub
#End Region
End Class
