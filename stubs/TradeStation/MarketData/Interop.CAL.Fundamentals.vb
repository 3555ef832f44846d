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
    ''' Fundamental data of symbols, from Fundamentals.csv.
    ''' </summary>
    Public Class CALFundamentalsProvider

        Public Sub New(connection As CALConnection, options As Object)
        End Sub

        ''' <summary>
        ''' All fields named in Fundamentals.csv.
        ''' </summary>
        Public Function GetAllFields(culture As CultureInfo, region As RegionInfo) As IEnumerable(Of FundamentalField)
            Return DataFiles.ReadRows("Fundamentals.csv").Select(Function(r) r(2)).Distinct().Select(Function(n) New FundamentalField With {.Name = n}).ToList()
        End Function

        ''' <summary>
        ''' The records of the given fields of a symbol whose date lies in the criteria's range. An
        ''' unknown symbol throws InvalidInstrumentException.
        ''' </summary>
        Public Function GetFundamentalRecords(symbol As String, fields As IEnumerable(Of FundamentalField), criteria As FundamentalQueryCriteria) As IEnumerable(Of FundamentalRecord)
            Dim name As String = DataFiles.SymbolRow(symbol)(0)
            Dim records As New List(Of FundamentalRecord)
            For Each row As String() In DataFiles.ReadRows("Fundamentals.csv")
                Dim field As FundamentalField = fields.FirstOrDefault(Function(f) f.Name = row(2))
                Dim day As Date = DataFiles.UtcTime(row(1))
                If String.Equals(row(0), name, StringComparison.OrdinalIgnoreCase) AndAlso field IsNot Nothing AndAlso day >= criteria.StartDate.Date AndAlso day <= criteria.EndDate.Date Then
                    records.Add(New FundamentalRecord With {.Field = field, .ReportingPeriodDate = day, .Value = CDbl(DataFiles.Number(row(3)))})
                End If
            Next
            Return records
        End Function
    End Class

End Namespace
