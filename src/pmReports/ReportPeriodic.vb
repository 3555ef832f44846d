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
        ''' The equity of one period.
        ''' </summary>
        Public Class EquityPeriod
        End Class

        Private mAnnualData As New List(Of EquityPeriod)
        Private mMonthlyData As New List(Of EquityPeriod)
        Private mWeeklyData As New List(Of EquityPeriod)
        Private mDailyData As New List(Of EquityPeriod)

        ''' <summary>
        ''' One period-based result: a Double, or an EquityPeriod for a result that names a period.
        ''' </summary>
        Public Function PeriodBasedResult(ByVal typ As PeriodResultType) As Object
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' One run-up or drawdown result: a Double, a Date or a TimeSpan.
        ''' </summary>
        Public Function PeriodRUDDResult(ByVal typ As PeriodRUDDResultType) As Object
            Throw New NotImplementedException()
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

    End Class

End Namespace
