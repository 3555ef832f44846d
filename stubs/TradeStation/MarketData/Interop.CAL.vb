' Stands in for the trading platform's market-data SDK: connection and providers (TradeStation.MarketData.Interop.CAL).
Imports System.Globalization
Imports TradeStation.MarketData.Common

Namespace TradeStation.MarketData.Interop.CAL

    ''' <summary>
    ''' State of the connection to the market-data service.
    ''' </summary>
    Public Enum ConnectionStatus
        UNKNOWN
        NOTCONNECTED
        CONNECTED
    End Enum

    ''' <summary>
    ''' A fatal failure of the market-data layer.
    ''' </summary>
    Public Class CALInteropException
        Inherits Exception
    End Class

    ''' <summary>
    ''' A stream that pushes a fixed list of items to each subscriber, then completes.
    ''' </summary>
    Friend Class ListObservable(Of T)
        Implements IObservable(Of T), IDisposable

        Private ReadOnly mItems As IEnumerable(Of T)

        Public Sub New(items As IEnumerable(Of T))
            mItems = items
        End Sub

        Public Function Subscribe(observer As IObserver(Of T)) As IDisposable Implements IObservable(Of T).Subscribe
            For Each item As T In mItems
                observer.OnNext(item)
            Next
            observer.OnCompleted()
            Return Me
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A connection to the market-data service for one user.
    ''' </summary>
    Public Class CALConnection
        Implements IDisposable

        ''' <summary>
        ''' Connects as the given user.
        ''' </summary>
        Public Sub New(userName As String, password As String, useSimulation As Boolean)
        End Sub

        ''' <summary>
        ''' Connection status; a subscriber gets CONNECTED at once.
        ''' </summary>
        Public ReadOnly Property Status As IObservable(Of ConnectionStatus)
            Get
                Return New ListObservable(Of ConnectionStatus)({ConnectionStatus.CONNECTED})
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' One entitlement of the user.
    ''' </summary>
    Public Class Entitlements
        Public Property AppId As Integer
        Public Property Id As Integer
        Public Property Value As Integer
    End Class

    ''' <summary>
    ''' The user's entitlements: none, unless a test has put one into Granted.
    ''' </summary>
    Public Class CALUserEntitlements

        ''' <summary>
        ''' Entitlements granted to every connection (empty: not entitled).
        ''' </summary>
        Public Shared ReadOnly Property Granted As New List(Of Entitlements)

        Public Sub New(connection As CALConnection)
        End Sub

        ''' <summary>
        ''' The entitlements of the connection's user.
        ''' </summary>
        Public Function GetEntitlements() As IList(Of Entitlements)
            Return New List(Of Entitlements)(Granted)
        End Function
    End Class

    ''' <summary>
    ''' Bars, quotes and sessions.
    ''' </summary>
    Public Class CALMarketDataProvider
        Implements IDisposable

        Public Sub New(connection As CALConnection, useCache As Boolean, options As Object)
        End Sub

        ''' <summary>
        ''' Whether a bar query skips invalid bars instead of failing.
        ''' </summary>
        Public Property ContinueOnInvalidBars As Boolean

        ''' <summary>
        ''' The bars of a symbol, pushed one by one, then completed.
        ''' </summary>
        Public Function GetBars(Of T)(symbol As String, criteria As BarQueryCriteria) As IObservable(Of T)
            Return New ListObservable(Of T)(New List(Of T))
        End Function

        ''' <summary>
        ''' One quote per symbol found.
        ''' </summary>
        Public Function GetQuote(criteria As QuoteQueryCriteria, symbols As String()) As IList(Of Quote)
            Return New List(Of Quote)
        End Function

        ''' <summary>
        ''' The trading sessions of a symbol.
        ''' </summary>
        Public Function GetTradingSessions(symbol As String) As Sessions
            Return New Sessions(SessionType.IntraDay)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The user's symbol lists.
    ''' </summary>
    Public Class CALSymbolListProvider

        Public Sub New(connection As CALConnection, options As Object)
        End Sub

        ''' <summary>
        ''' All symbol lists of a type.
        ''' </summary>
        Public Function GetAllSymbolLists(listType As SymbolListType, culture As CultureInfo, region As RegionInfo) As IQueryable(Of SymbolList)
            Return New List(Of SymbolList)().AsQueryable()
        End Function

        ''' <summary>
        ''' The symbols of one list.
        ''' </summary>
        Public Function GetSymbols(id As String) As IEnumerable(Of SymbolDescriptor)
            Return New List(Of SymbolDescriptor)
        End Function
    End Class

End Namespace
