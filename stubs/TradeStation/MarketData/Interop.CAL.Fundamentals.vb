' Stands in for the trading platform's market-data SDK: fundamental data (TradeStation.MarketData.Interop.CAL.Fundamentals).
Imports System.Globalization

Namespace TradeStation.MarketData.Interop.CAL.Fundamentals

    ''' <summary>
    ''' A fundamental data field.
    ''' </summary>
    Public Class FundamentalField
        Public Property Name As String
    End Class

    ''' <summary>
    ''' One value of a field for a reporting period.
    ''' </summary>
    Public Class FundamentalRecord
        Public Property Field As FundamentalField
        Public Property ReportingPeriodDate As Date?
        Public Property Value As Double
    End Class

    ''' <summary>
    ''' What a fundamentals query asks for.
    ''' </summary>
    Public Class FundamentalQueryCriteria

        Public ReadOnly Property StartDate As Date
        Public ReadOnly Property EndDate As Date

        Private Sub New(startDate As Date, endDate As Date)
            Me.StartDate = startDate
            Me.EndDate = endDate
        End Sub

        ''' <summary>
        ''' Records whose reporting period lies from startDate to endDate.
        ''' </summary>
        Public Shared Function Create(startDate As Date, endDate As Date, a As Object, b As Object, c As Object, d As Object) As FundamentalQueryCriteria
            Return New FundamentalQueryCriteria(startDate, endDate)
        End Function
    End Class

    ''' <summary>
    ''' Fundamental data of symbols.
    ''' </summary>
    Public Class CALFundamentalsProvider

        Public Sub New(connection As CALConnection, options As Object)
        End Sub

        ''' <summary>
        ''' All fields the service offers.
        ''' </summary>
        Public Function GetAllFields(culture As CultureInfo, region As RegionInfo) As IEnumerable(Of FundamentalField)
            Return New List(Of FundamentalField)
        End Function

        ''' <summary>
        ''' The records of the given fields of a symbol.
        ''' </summary>
        Public Function GetFundamentalRecords(symbol As String, fields As IEnumerable(Of FundamentalField), criteria As FundamentalQueryCriteria) As IEnumerable(Of FundamentalRecord)
            Return New List(Of FundamentalRecord)
        End Function
    End Class

End Namespace
