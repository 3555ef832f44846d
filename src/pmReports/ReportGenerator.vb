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

        Private mFormatter As ReportFormatter
        Private mPeriodic As ReportPeriodic
        Private mInstruments As DataTable
        Private mSettings As DataTable

        ''' <summary>
        ''' Builds the report from the equity curve, run-up and drawdown tables of a result file.
        ''' </summary>
        Public Sub New(ByVal formatter As ReportFormatter, ByVal equity As DataTable, ByVal instruments As DataTable,
                       ByVal runup As DataTable, ByVal drawdown As DataTable, ByVal settings As DataTable)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Builds the report from periodic results computed elsewhere.
        ''' </summary>
        Public Sub New(ByVal formatter As ReportFormatter, ByVal periodic As ReportPeriodic, ByVal instruments As DataTable,
                       ByVal settings As DataTable)
            mFormatter = formatter
            mPeriodic = periodic
            mInstruments = instruments
            mSettings = settings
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
        ''' The whole-run trade totals.
        ''' </summary>
        Public ReadOnly Property TotalResults() As ReportTotal
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' One row per period of the given type.
        ''' </summary>
        Public Function MakePeriodTable(ByVal typ As pmStruct.Data.PeriodType) As DataTable
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
