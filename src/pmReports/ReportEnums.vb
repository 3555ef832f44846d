Namespace Global.pmReports

    ''' <summary>
    ''' Symbol-list types, as the ILType column of InstrumentList stores them.
    ''' </summary>
    Public NotInheritable Class enumSymbolListTypes
        ''' <summary>A custom list of the trading platform.</summary>
        Public Const QuadaRoCustom As Integer = Global.pmDataSetProviders.dspBase.enumSymbolListTypes.QuadaRoCustom

        ''' <summary>
        ''' The private constructor means no code outside the class can create an instance, so the
        ''' class only holds its constant.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Report-builder support.
    ''' </summary>
    Public NotInheritable Class clsReportBuilderSupport

        ''' <summary>
        ''' Field IDs of the equity-results table, in report order.
        ''' </summary>
        Public Enum PerformanceReportFields
            ''' <summary>
            ''' Only this member has an explicit value; each later member is one more than the one
            ''' before it, so PMESE_TitleAnnualReturns is 3001 and PMESE_CompoundedMonthlyReturn,
            ''' the 49th member, is 3048. Inserting, removing or reordering a member shifts the ID
            ''' of every member after it.
            ''' </summary>
            PMESE_TitleReturnAnalysis = 3000
            PMESE_TitleAnnualReturns
            PMESE_YearlyAverage
            PMESE_YearlyStandardDeviation
            PMESE_YearlySharpeRatio
            PMESE_YearlyKRatio
            PMESE_YearlyReturnRetracementRatio
            ''' <summary>
            ''' The seventh member after 3000, so this title has the ID 3007.
            ''' </summary>
            PMESE_TitleMonthlyReturns
            PMESE_MonthlyAverage
            PMESE_MonthlyStandardDeviation
            PMESE_MonthlySharpeRatio
            PMESE_MonthlyKratio
            PMESE_MonthlyReturnRetracementRatio
            PMESE_TitleWeeklyReturns
            PMESE_WeeklyAverage
            PMESE_WeeklyStandardDeviation
            PMESE_WeeklySharpeRatio
            PMESE_WeeklyKRatio
            PMESE_WeeklyReturnRetracementRatio
            ''' <summary>
            ''' The daily block starts at 3019 and runs through its return-retracement ratio at
            ''' 3024.
            ''' </summary>
            PMESE_TitleDailyReturns
            PMESE_DailyAverage
            PMESE_DailyStandardDeviation
            PMESE_DailySharpeRatio
            PMESE_DailyKRatio
            PMESE_DailyReturnRetracementRatio
            PMESE_PeriodWithBestReturn
            PMESE_PeriodWithBestReturnPercent
            PMESE_PeriodWithWorstReturnDate
            PMESE_PeriodWithWorstReturnPercent
            ''' <summary>
            ''' The equity-analysis section starts at 3029, right after the worst-return percent at
            ''' 3028.
            ''' </summary>
            PMESE_TitleEquityAnalysis
            PMESE_TitleEquityDropDown
            PMESE_DropdownMaximum
            PMESE_DropdownMaximumDrawDownDate
            PMESE_DropdownAverage
            PMESE_DropdownStandardDeviation
            PMESE_TitleEquityRunUp
            PMESE_RunUpMaximum
            PMESE_DropdownMaximumRunUpDate
            PMESE_PeriodsInDrawdownAverage
            PMESE_PeriodsInDrawdownStandardDeviation
            PMESE_TimeToRecoveryAverage
            PMESE_TimeBetweenPeaksAverage
            PMESE_TimeBetweenPeaksLongest
            ''' <summary>
            ''' The four profitable-period percentages take 3043 to 3046.
            ''' </summary>
            PMESE_PercentOfYearsProfitable
            PMESE_PercentOfMonthsProfitable
            PMESE_PercentOfWeeksProfitable
            PMESE_PercentOfDaysProfitable
            PMESE_CompoundedAnnualReturn
            PMESE_CompoundedMonthlyReturn
        End Enum

        ''' <summary>
        ''' The private constructor means no code outside the class can create an instance, so the
        ''' class only holds its nested enum.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

End Namespace
