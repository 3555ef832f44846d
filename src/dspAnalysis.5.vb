' Formats an elapsed time span as a localized string and builds the equity results display table.
' LoadEquityResultsTable creates an empty seven-column table and sets the shared mFormatter from
' the given currency culture plus the user and US cultures of the customization singleton. It then
' maps each source row's FieldID to its row position and passes the table, the source rows, that
' map and a fixed field order to LoadEquityResultsRow.
Imports System.Data.SqlServerCe
Imports TSMixedModeUtils
Imports PerformanceMonitor.EngineWrapper
Imports PerformanceMonitor
Imports pmError
Partial Public Class dspAnalysis
    Inherits dspBase

    Private Shared Function GetTimeElapsedString(ByVal ts As TimeSpan) As String
        Dim strTime As String = String.Empty
        Try
            ' The largest nonzero unit decides the resource, but the Total value keeps the
            ' fraction: 1 day 3 hours gives TotalDays 1.125. Spans under one hour, including zero
            ' and negative spans, fall through to minutes.
            If ts.Days > 0 Then
                strTime = String.Format(pmResources.Properties.Resources.STR_TIME_INTERVAL_DAYS, ts.TotalDays)
            ElseIf ts.Hours > 0 Then
                strTime = String.Format(pmResources.Properties.Resources.STR_TIME_INTERVAL_HOURS, ts.TotalHours)
            Else
                strTime = String.Format(pmResources.Properties.Resources.STR_TIME_INTERVAL_MINUTES, ts.TotalMinutes)
            End If
        Catch ex As Exception
            PexErrorLog.Write("Error in GetTimeElapsedString: " & ex.Message)
            strTime = String.Empty
        End Try
        Return strTime
    End Function

    Public Function LoadEquityResultsTable(ByRef dtERValues As DataTable, ByRef currencyCulture As System.Globalization.CultureInfo) As DataTable
        Dim dtReportValues As New DataTable("EquityResults")
        Dim dcVariable As New DataColumn("Variables", GetType(String))
        Dim dcAmount As New DataColumn("Amount", GetType(String))
        Dim dcAmountPercent As New DataColumn("Amount (%)", GetType(String))
        Dim dcAmountPercentOfEquity As New DataColumn("Percent of Fixed Capital", GetType(String))
        Dim dcToolTip As New DataColumn("TooltipText", GetType(String))
        Dim dcCurrencyField As New DataColumn("CurrencyField", GetType(Boolean))
        Dim dcUseDirectionalColor As New DataColumn("DirectionalColor", GetType(Boolean))
        'add all the columns - their formats are dependent on the report
        dtReportValues.Columns.Add(dcVariable)
        dtReportValues.Columns.Add(dcAmount)
        dtReportValues.Columns.Add(dcAmountPercent)
        dtReportValues.Columns.Add(dcAmountPercentOfEquity)
        dtReportValues.Columns.Add(dcToolTip)
        dtReportValues.Columns.Add(dcCurrencyField)
        dtReportValues.Columns.Add(dcUseDirectionalColor)
        Dim lFieldID As Integer = 0
        Dim lDPTW As New Dictionary(Of Integer, Integer)

        ' mFormatter is a class field that is replaced on every call, so it is set before
        ' LoadEquityResultsRow runs.
        mFormatter = New pmReports.ReportFormatter(currencyCulture, teldeviaCustomization.Instance().UserCulture, teldeviaCustomization.Instance().USCulture)
        lDPTW = New Dictionary(Of Integer, Integer)
        Dim i As Integer = 0
        For Each dRow As DataRow In dtERValues.Rows
            Try
                ' A duplicate FieldID makes Add throw, and so can a failed read. The row is then
                ' skipped silently and i is not advanced, so a duplicate keeps its first position.
                lFieldID = GetDBInteger(dRow, "FieldID")
                lDPTW.Add(lFieldID, i)
                i += 1
            Catch ex As Exception
            End Try
        Next

        'add the rows in the order we set forth
        Dim lFields As New List(Of Integer)
        ' The 0 entries split field IDs 3000 through 3048 into groups. lDPTW holds key 0 only if a
        ' source row has FieldID 0.
        lFields.Add(0)
        lFields.Add(3000)
        lFields.Add(0)
        lFields.Add(3001)
        lFields.Add(3002)
        lFields.Add(3003)
        lFields.Add(3004)
        lFields.Add(3005)
        lFields.Add(3006)
        lFields.Add(0)
        lFields.Add(3007)
        lFields.Add(3008)
        lFields.Add(3009)
        lFields.Add(3010)
        lFields.Add(3011)
        lFields.Add(3012)
        lFields.Add(0)
        lFields.Add(3013)
        lFields.Add(3014)
        lFields.Add(3015)
        lFields.Add(3016)
        lFields.Add(3017)
        lFields.Add(3018)
        lFields.Add(0)
        lFields.Add(3019)
        lFields.Add(3020)
        lFields.Add(3021)
        lFields.Add(3022)
        lFields.Add(3023)
        lFields.Add(3024)
        lFields.Add(3025)
        lFields.Add(3026)
        lFields.Add(3027)
        lFields.Add(3028)
        lFields.Add(0)
        lFields.Add(3029)
        lFields.Add(3030)
        lFields.Add(3031)
        lFields.Add(3032)
        lFields.Add(3033)
        lFields.Add(3034)
        lFields.Add(3035)
        lFields.Add(3036)
        lFields.Add(3037)
        lFields.Add(3038)
        lFields.Add(3039)
        lFields.Add(3040)
        lFields.Add(3041)
        lFields.Add(3042)
        lFields.Add(3043)
        lFields.Add(3044)
        lFields.Add(3045)
        lFields.Add(3046)
        lFields.Add(3047)
        lFields.Add(3048)

        LoadEquityResultsRow(dtReportValues, dtERValues, lDPTW, lFields)

        'return the table
        Return dtReportValues
    End Function

End Class
