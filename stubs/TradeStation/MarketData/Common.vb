' Stands in for the trading platform's market-data SDK: common types (TradeStation.MarketData.Common).
Namespace TradeStation.MarketData.Common

    ''' <summary>
    ''' Asset class of a symbol search.
    ''' </summary>
    Public Enum SymbolCategory
        Stock
        Future
        Currency
        Index
    End Enum

    ''' <summary>
    ''' Instrument category codes of a quote (the InstrumentCategory IDs of pmDB.sdf); a symbol
    ''' search of a SymbolCategory finds the code of the same name.
    ''' </summary>
    Public Enum BBGLCategory
        Future = 0
        Stock = 2
        Index = 6
        Currency = 12
    End Enum

    ''' <summary>
    ''' Currency codes of a quote; member names are "c" plus the ISO code.
    ''' </summary>
    Public Enum TSCurrency
        cUSD = 0
        cEUR
        cGBP
        cJPY
        cCHF
        cCAD
        cAUD
        cNZD
        cHKD
        cSGD
        cSEK
        cNOK
        cDKK
        cMXN
        cZAR
    End Enum

    ''' <summary>
    ''' Fields a quote query can ask for.
    ''' </summary>
    Public Enum CALField
        Category
        Currency
        FullDescription
        Exchange
        DisplayType
        MinMove
        PointValue
        Root
        SPANMargin
    End Enum

    ''' <summary>
    ''' Field a symbol lookup matches on.
    ''' </summary>
    Public Enum LookupField
        Description
    End Enum

    ''' <summary>
    ''' Kind of symbol list.
    ''' </summary>
    Public Enum SymbolListType
        UserDefined
    End Enum

    ''' <summary>
    ''' Bar unit of a bar query.
    ''' </summary>
    Public Enum ChartResolutionUnit
        Tick
        Minute
        Day
        Week
    End Enum

    ''' <summary>
    ''' Bar kind of a bar query.
    ''' </summary>
    Public Enum ChartType
        StandardBar
    End Enum

    ''' <summary>
    ''' Which sessions a Sessions set describes.
    ''' </summary>
    Public Enum SessionType
        IntraDay
        All
    End Enum

    ''' <summary>
    ''' One price bar; TimeStamp is UTC.
    ''' </summary>
    Public Class IntradayBar
        Public Property TimeStamp As DateTime
        Public Property Open As Decimal
        Public Property High As Decimal
        Public Property Low As Decimal
        Public Property Close As Decimal
        Public Property TotalVolume As Long
        Public Property OpenInterest As Long
        Public Property UpVolume As Long
        Public Property DownVolume As Long
        Public Property UpTicks As Long
        Public Property DownTicks As Long
    End Class

    ''' <summary>
    ''' One trading session of one day.
    ''' </summary>
    Public Class Session
        Public Property Day As DayOfWeek
        Public Property Hour As Integer
        Public Property Minutes As Integer
        Public Property Duration As Integer
        Public Property Settlement As Integer
        Public Property Dribble As Integer
        Public Property Reset As Boolean
    End Class

    ''' <summary>
    ''' A set of trading sessions.
    ''' </summary>
    Public Class Sessions
        Implements IEnumerable(Of Session)

        Private mSessions As New List(Of Session)

        ''' <summary>
        ''' An empty set of the given type.
        ''' </summary>
        Public Sub New(theType As SessionType)
        End Sub

        ''' <summary>
        ''' Adds each session on each of the days.
        ''' </summary>
        Public Sub Add_Sessions(days As List(Of DayOfWeek), sessions As List(Of Session))
            For Each d As DayOfWeek In days
                For Each s As Session In sessions
                    mSessions.Add(New Session With {.Day = d, .Hour = s.Hour, .Minutes = s.Minutes, .Duration = s.Duration,
                                  .Settlement = s.Settlement, .Dribble = s.Dribble, .Reset = s.Reset})
                Next
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Session) Implements IEnumerable(Of Session).GetEnumerator
            Return mSessions.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' What a bar query asks for.
    ''' </summary>
    Public Class BarQueryCriteria

        ''' <summary>
        ''' Bars of interval units from startTime to endTime, within sessions (Nothing: all).
        ''' </summary>
        Public Sub New(interval As Integer, unit As ChartResolutionUnit, type As ChartType, filter As Object, barsBack As Integer,
                       startTime As Date, endTime As Date, sessions As Sessions, a As Integer, b As Integer, c As Integer)
            Me.Interval = interval
            Me.Unit = unit
            Me.StartTime = startTime
            Me.EndTime = endTime
            Me.Sessions = sessions
        End Sub

        Public ReadOnly Property Interval As Integer
        Public ReadOnly Property Unit As ChartResolutionUnit
        Public ReadOnly Property StartTime As Date
        Public ReadOnly Property EndTime As Date
        Public ReadOnly Property Sessions As Sessions
    End Class

    ''' <summary>
    ''' What a quote query asks for.
    ''' </summary>
    Public Class QuoteQueryCriteria

        ''' <summary>
        ''' A query for the given fields.
        ''' </summary>
        Public Sub New(fields As CALField(), filter As Object, options As Integer)
            Me.Fields = fields
        End Sub

        Public ReadOnly Property Fields As CALField()
    End Class

    ''' <summary>
    ''' The answer to a quote query for one symbol; Error is Nothing on success.
    ''' </summary>
    Public Class Quote
        Public Property Symbol As String
        Public Property [Error] As String
        Public Property Fields As IDictionary(Of CALField, Object) = New Dictionary(Of CALField, Object)
    End Class

    ''' <summary>
    ''' A symbol found by a lookup.
    ''' </summary>
    Public Class FullQuote
        Public Property Symbol As String
        Public Property SymbolRoot As String
        Public Property Description As String
        Public Property Exchange As String
        Public Property Currency As String
        Public Property Category As BBGLCategory
        Public Property DisplayType As Integer
        Public Property MinMove As Double
        Public Property PointValue As Double
    End Class

    ''' <summary>
    ''' A symbol.
    ''' </summary>
    Public Class Symbol
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A user symbol list.
    ''' </summary>
    Public Class SymbolList
        Public Property ID As String
        Public Property Path As String
    End Class

    ''' <summary>
    ''' A symbol in a symbol list.
    ''' </summary>
    Public Class SymbolDescriptor
        Public Property Name As String
        Public Property Description As String
        Public Property Exchange As String
    End Class

End Namespace

Namespace TradeStation.MarketData.Common.Exceptions

    ''' <summary>
    ''' Thrown for a symbol the service does not know.
    ''' </summary>
    Public Class InvalidInstrumentException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
