Imports pmStruct.Data

Namespace Global.pmReports

    ''' <summary>
    ''' Period-based results of a run: the equity of each year, month, week and day, and the
    ''' ratios and drawdown figures computed from them.
    ''' </summary>
    Public Class ReportPeriodic

        ''' <summary>
        ''' Results computed from the period returns.
        ''' </summary>
        Public Enum PeriodResultType
            SharpeRatio
            KRatio
        End Enum

        ''' <summary>
        ''' Run-up and drawdown results.
        ''' </summary>
        Public Enum PeriodRUDDResultType
            MaxDrawdown
            AverageDrawDown
        End Enum

        ''' <summary>
        ''' The equity of one period: at the end of the period before it and at its own last bar.
        ''' </summary>
        Public Class EquityPeriod
            ''' <summary>First day of the period (a week starts on Sunday).</summary>
            Public ReadOnly Property StartDate As Date
            ''' <summary>Date of the period's last bar.</summary>
            Public Property EndDate As Date
            ''' <summary>Equity when the period began.</summary>
            Public ReadOnly Property StartEquity As Double
            ''' <summary>Equity at the period's last bar.</summary>
            Public Property EndEquity As Double

            Friend Sub New(ByVal theStart As Date, ByVal theStartEquity As Double)
                StartDate = theStart
                StartEquity = theStartEquity
            End Sub

            ''' <summary>The period's return as an amount.</summary>
            Public ReadOnly Property NetChange As Double
                Get
                    Return EndEquity - StartEquity
                End Get
            End Property

            ''' <summary>The period's return as a fraction of its starting equity.</summary>
            Public ReadOnly Property PercentChange As Double
                Get
                    Return NetChange / StartEquity
                End Get
            End Property
        End Class

        Private mAnnualData As List(Of EquityPeriod)
        Private mMonthlyData As List(Of EquityPeriod)
        Private mWeeklyData As List(Of EquityPeriod)
        Private mDailyData As List(Of EquityPeriod)
        Private mRatioData As List(Of EquityPeriod)
        Private mRiskFreeRate As Double
        Private mPeriodsPerYear As Double
        Private mDrawdowns As New List(Of Double)
        Private mTradeProfits As New List(Of Double)

        ''' <summary>
        ''' Computes the periods of an equity curve (rows in date order with EquityDate, Equity and
        ''' AmtChg; the first row's Equity less its AmtChg is the starting capital) and its drawdowns.
        ''' The Sharpe and K ratios use the returns of ratioPeriod and an annual risk-free rate given
        ''' as a fraction; tradeProfits are the profits of the closed trades, or Nothing.
        ''' </summary>
        Public Sub New(ByVal equity As DataTable, ByVal tradeProfits As IEnumerable(Of Double),
                       ByVal ratioPeriod As PeriodType, ByVal riskFreeRate As Double)
            Dim aDates As New List(Of Date)
            Dim anEquity As New List(Of Double)
            For Each aRow As DataRow In equity.Rows
                aDates.Add(CDate(aRow("EquityDate")))
                anEquity.Add(Convert.ToDouble(aRow("Equity")))
            Next
            Dim aStart As Double = 0.0
            If anEquity.Count > 0 Then aStart = anEquity(0) - Convert.ToDouble(equity.Rows(0)("AmtChg"))

            mAnnualData = MakePeriods(aDates, anEquity, aStart, PeriodType.Annual)
            mMonthlyData = MakePeriods(aDates, anEquity, aStart, PeriodType.Monthly)
            mWeeklyData = MakePeriods(aDates, anEquity, aStart, PeriodType.Weekly)
            mDailyData = MakePeriods(aDates, anEquity, aStart, PeriodType.Daily)
            mRatioData = PeriodData(ratioPeriod)
            mRiskFreeRate = riskFreeRate
            mPeriodsPerYear = If(ratioPeriod = PeriodType.Annual, 1, If(ratioPeriod = PeriodType.Monthly, 12, If(ratioPeriod = PeriodType.Weekly, 52, 252)))
            If tradeProfits IsNot Nothing Then mTradeProfits.AddRange(tradeProfits)

            ' A drawdown runs from an equity peak to the lowest equity before the peak is regained.
            Dim aPeak As Double = aStart
            Dim aLow As Double = aStart
            For Each aValue As Double In anEquity
                If aValue >= aPeak Then
                    If aLow < aPeak Then mDrawdowns.Add(aLow - aPeak)
                    aPeak = aValue
                    aLow = aValue
                ElseIf aValue < aLow Then
                    aLow = aValue
                End If
            Next
            If aLow < aPeak Then mDrawdowns.Add(aLow - aPeak)
        End Sub

        ''' <summary>
        ''' One period-based result (a Double), NaN when the returns are too few or do not vary.
        ''' </summary>
        Public Function PeriodBasedResult(ByVal typ As PeriodResultType) As Object
            Dim n As Integer = mRatioData.Count
            If typ = PeriodResultType.SharpeRatio Then
                ' Mean excess return over its standard deviation, both per period.
                If n < 2 Then Return Double.NaN
                Dim aReturns As Double() = mRatioData.Select(Function(p) p.PercentChange).ToArray()
                Dim aMean As Double = aReturns.Average()
                Dim aDev As Double = Math.Sqrt(aReturns.Sum(Function(r) (r - aMean) ^ 2) / (n - 1))
                Dim aRiskFree As Double = mRiskFreeRate / mPeriodsPerYear
                If aDev = 0.0 Then Return Double.NaN
                Return (aMean - aRiskFree) / aDev
            End If

            ' K ratio: slope of the log equity at the period ends over the standard error of that
            ' slope times the square root of the number of periods.
            If n < 2 OrElse mRatioData(0).StartEquity <= 0 OrElse mRatioData.Any(Function(p) p.EndEquity <= 0) Then Return Double.NaN
            Dim y As New List(Of Double) From {Math.Log(mRatioData(0).StartEquity)}
            y.AddRange(mRatioData.Select(Function(p) Math.Log(p.EndEquity)))
            Dim xMean As Double = n / 2.0
            Dim yMean As Double = y.Average()
            Dim sxx As Double = 0.0
            Dim sxy As Double = 0.0
            For i As Integer = 0 To n
                sxx += (i - xMean) ^ 2
                sxy += (i - xMean) * (y(i) - yMean)
            Next
            Dim aSlope As Double = sxy / sxx
            Dim sse As Double = 0.0
            For i As Integer = 0 To n
                sse += (y(i) - yMean - aSlope * (i - xMean)) ^ 2
            Next
            Dim anError As Double = Math.Sqrt(sse / (n - 1) / sxx)
            If anError = 0.0 Then Return Double.NaN
            Return aSlope / (anError * Math.Sqrt(n))
        End Function

        ''' <summary>
        ''' One drawdown result (a Double): a negative amount, 0 when equity never fell.
        ''' </summary>
        Public Function PeriodRUDDResult(ByVal typ As PeriodRUDDResultType) As Object
            If mDrawdowns.Count = 0 Then Return 0.0
            If typ = PeriodRUDDResultType.MaxDrawdown Then Return mDrawdowns.Min()
            Return mDrawdowns.Average()
        End Function

        ''' <summary>
        ''' The years of the run.
        ''' </summary>
        Public ReadOnly Property AnnualData() As List(Of EquityPeriod)
            Get
                Return mAnnualData
            End Get
        End Property

        ''' <summary>
        ''' The months of the run.
        ''' </summary>
        Public ReadOnly Property MonthlyData() As List(Of EquityPeriod)
            Get
                Return mMonthlyData
            End Get
        End Property

        ''' <summary>
        ''' The weeks of the run.
        ''' </summary>
        Public ReadOnly Property WeeklyData() As List(Of EquityPeriod)
            Get
                Return mWeeklyData
            End Get
        End Property

        ''' <summary>
        ''' The days of the run.
        ''' </summary>
        Public ReadOnly Property DailyData() As List(Of EquityPeriod)
            Get
                Return mDailyData
            End Get
        End Property

        ''' <summary>
        ''' The periods of the given type.
        ''' </summary>
        Friend Function PeriodData(ByVal typ As PeriodType) As List(Of EquityPeriod)
            If typ = PeriodType.Annual Then Return mAnnualData
            If typ = PeriodType.Monthly Then Return mMonthlyData
            If typ = PeriodType.Weekly Then Return mWeeklyData
            Return mDailyData
        End Function

        ''' <summary>
        ''' Profits of the closed trades.
        ''' </summary>
        Friend ReadOnly Property TradeProfits() As List(Of Double)
            Get
                Return mTradeProfits
            End Get
        End Property

        Private Shared Function MakePeriods(ByVal theDates As List(Of Date), ByVal theEquity As List(Of Double),
                                            ByVal theStart As Double, ByVal typ As PeriodType) As List(Of EquityPeriod)
            Dim aList As New List(Of EquityPeriod)
            Dim aCurrent As EquityPeriod = Nothing
            For i As Integer = 0 To theDates.Count - 1
                Dim d As Date = theDates(i).Date
                Dim aKey As Date = d
                If typ = PeriodType.Weekly Then aKey = d.AddDays(-d.DayOfWeek)
                If typ = PeriodType.Monthly Then aKey = New Date(d.Year, d.Month, 1)
                If typ = PeriodType.Annual Then aKey = New Date(d.Year, 1, 1)
                If aCurrent Is Nothing OrElse aCurrent.StartDate <> aKey Then
                    aCurrent = New EquityPeriod(aKey, If(aCurrent Is Nothing, theStart, aCurrent.EndEquity))
                    aList.Add(aCurrent)
                End If
                aCurrent.EndDate = theDates(i)
                aCurrent.EndEquity = theEquity(i)
            Next
            Return aList
        End Function

    End Class

End Namespace
