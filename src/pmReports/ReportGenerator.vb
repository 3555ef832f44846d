Namespace Global.pmReports

    ''' <summary>
    ''' Whole-run trade totals.
    ''' </summary>
    Public Class ReportTotal
        ''' <summary>Average profit per trade.</summary>
        Public AvgTrade As Double
        ''' <summary>Number of trades.</summary>
        Public NumTrades As Integer
    End Class

    ''' <summary>
    ''' Builds the performance report of a run: its periodic results, its totals and its period tables.
    ''' </summary>
    Public Class ReportGenerator

        Private mPeriodic As ReportPeriodic

        ''' <summary>
        ''' Builds the report from the equity curve of a result file. The ratios use the Sharpe period
        ''' and risk-free rate of the report's settings table (Daily and 0 when it has none).
        ''' </summary>
        Public Sub New(ByVal formatter As ReportFormatter, ByVal equity As DataTable, ByVal instruments As DataTable,
                       ByVal runup As DataTable, ByVal drawdown As DataTable, ByVal settings As DataTable)
            Dim aPeriod As pmStruct.Data.PeriodType = pmStruct.Data.PeriodType.Daily
            Dim aRate As Double = 0.0
            If settings IsNot Nothing AndAlso settings.Columns.Contains("ValueDec") Then
                For Each aRow As DataRow In settings.Rows
                    Dim aName As String = Convert.ToString(aRow("Name"))
                    If aName = pmResources.Properties.Resources.STR_RISK_FREE_RATE Then aRate = Convert.ToDouble(aRow("ValueDec")) / 100.0
                    For i As Integer = 0 To 3
                        If aName = pmResources.Properties.Resources.STR_SHARPE_PERIOD AndAlso
                           pmStruct.Data.PeriodType.FromInt(i).ToLocalizedString() = Convert.ToString(aRow("Value")) Then aPeriod = pmStruct.Data.PeriodType.FromInt(i)
                    Next
                Next
            End If
            mPeriodic = New ReportPeriodic(equity, Nothing, aPeriod, aRate)
        End Sub

        ''' <summary>
        ''' Builds the report from periodic results computed elsewhere.
        ''' </summary>
        Public Sub New(ByVal formatter As ReportFormatter, ByVal periodic As ReportPeriodic, ByVal instruments As DataTable,
                       ByVal settings As DataTable)
            mPeriodic = periodic
        End Sub

        ''' <summary>
        ''' The periodic results.
        ''' </summary>
        Public ReadOnly Property PeriodicResults() As ReportPeriodic
            Get
                Return mPeriodic
            End Get
        End Property

        ''' <summary>
        ''' The whole-run totals of the closed trades; the average is 0 without trades.
        ''' </summary>
        Public ReadOnly Property TotalResults() As ReportTotal
            Get
                Dim aTotal As New ReportTotal
                aTotal.NumTrades = mPeriodic.TradeProfits.Count
                If aTotal.NumTrades > 0 Then aTotal.AvgTrade = mPeriodic.TradeProfits.Average()
                Return aTotal
            End Get
        End Property

        ''' <summary>
        ''' One row per period of the given type: StartDate, EndDate, StartEquity, EndEquity,
        ''' NetChange and PercentChange.
        ''' </summary>
        Public Function MakePeriodTable(ByVal typ As pmStruct.Data.PeriodType) As DataTable
            Dim aTable As New DataTable(typ.ToString())
            aTable.Columns.Add("StartDate", GetType(Date))
            aTable.Columns.Add("EndDate", GetType(Date))
            For Each aName As String In {"StartEquity", "EndEquity", "NetChange", "PercentChange"}
                aTable.Columns.Add(aName, GetType(Double))
            Next
            For Each p As ReportPeriodic.EquityPeriod In mPeriodic.PeriodData(typ)
                aTable.Rows.Add(p.StartDate, p.EndDate, p.StartEquity, p.EndEquity, p.NetChange, p.PercentChange)
            Next
            Return aTable
        End Function

    End Class

End Namespace
