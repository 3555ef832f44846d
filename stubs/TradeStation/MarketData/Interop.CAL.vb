' Stands in for the trading platform's market-data SDK: connection and providers (TradeStation.MarketData.Interop.CAL).
Imports System.Globalization
Imports System.IO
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
    ''' Bars, quotes, sessions and symbol lookup, from the data files.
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
        ''' The bars of a symbol, computed from its bar data, pushed one by one, then completed. An
        ''' unknown symbol throws InvalidInstrumentException.
        ''' </summary>
        Public Function GetBars(Of T)(symbol As String, criteria As BarQueryCriteria) As IObservable(Of T)
            Return New ListObservable(Of T)(DataFiles.Bars(symbol, criteria).Cast(Of T)().ToList())
        End Function

        ''' <summary>
        ''' One quote per symbol with the asked fields from Symbols.csv; an unknown symbol's quote
        ''' has an Error.
        ''' </summary>
        Public Function GetQuote(criteria As QuoteQueryCriteria, symbols As String()) As IList(Of Quote)
            Dim rows As List(Of String()) = DataFiles.ReadRows("Symbols.csv")
            Dim quotes As New List(Of Quote)
            For Each symbol As String In symbols
                Dim quote As New Quote With {.Symbol = symbol}
                Dim row As String() = DataFiles.FindSymbol(rows, symbol)
                If row Is Nothing Then
                    quote.Error = symbol & " is not a known symbol"
                Else
                    For Each field As CALField In criteria.Fields
                        Select Case field
                            Case CALField.Category
                                quote.Fields(field) = CInt(row(4))
                            Case CALField.Currency
                                quote.Fields(field) = CInt([Enum].Parse(GetType(TSCurrency), "c" & row(5), True))
                            Case CALField.FullDescription
                                quote.Fields(field) = row(2)
                            Case CALField.Exchange
                                quote.Fields(field) = row(3)
                            Case CALField.DisplayType
                                quote.Fields(field) = CInt(row(6))
                            Case CALField.MinMove
                                quote.Fields(field) = DataFiles.Number(row(7))
                            Case CALField.PointValue
                                quote.Fields(field) = CDbl(DataFiles.Number(row(8)))
                            Case CALField.Root
                                quote.Fields(field) = row(1)
                            Case CALField.SPANMargin
                                If row(9) <> "" Then
                                    quote.Fields(field) = CDbl(DataFiles.Number(row(9)))
                                End If
                        End Select
                    Next
                End If
                quotes.Add(quote)
            Next
            Return quotes
        End Function

        ''' <summary>
        ''' The trading sessions of a symbol from Symbols.csv. An unknown symbol throws
        ''' InvalidInstrumentException.
        ''' </summary>
        Public Function GetTradingSessions(symbol As String) As Sessions
            Dim result As New Sessions(SessionType.IntraDay)
            For Each text As String In DataFiles.SymbolRow(symbol)(10).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts As String() = text.Split("/"c)
                Dim start As Integer = CInt(parts(1))
                result.Add_Sessions(New List(Of DayOfWeek) From {CType(CInt(parts(0)), DayOfWeek)},
                                    New List(Of Session) From {New Session With {.Hour = start \ 100, .Minutes = start Mod 100, .Duration = CInt(parts(2))}})
            Next
            Return result
        End Function

        ''' <summary>
        ''' The symbols of an asset class whose name starts with text, or whose description
        ''' contains it when field is Description (any case).
        ''' </summary>
        Public Function LookupSymbols(text As String, category As SymbolCategory, field As LookupField?) As IEnumerable(Of FullQuote)
            Dim found As New List(Of FullQuote)
            For Each row As String() In DataFiles.ReadRows("Symbols.csv")
                Dim matches As Boolean = If(field.HasValue, row(2).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0,
                                            row(0).StartsWith(text, StringComparison.OrdinalIgnoreCase))
                If matches AndAlso CType(CInt(row(4)), BBGLCategory).ToString() = category.ToString() Then
                    found.Add(New FullQuote With {.Symbol = row(0), .SymbolRoot = row(1), .Description = row(2), .Exchange = row(3),
                              .Category = CType(CInt(row(4)), BBGLCategory), .Currency = row(5), .DisplayType = CInt(row(6)),
                              .MinMove = CDbl(DataFiles.Number(row(7))), .PointValue = CDbl(DataFiles.Number(row(8)))})
                End If
            Next
            Return found
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The user's symbol lists: the files Lists\&lt;name&gt;.txt.
    ''' </summary>
    Public Class CALSymbolListProvider

        Public Sub New(connection As CALConnection, options As Object)
        End Sub

        ''' <summary>
        ''' All symbol lists, each with its name as ID and "name (count)" as path.
        ''' </summary>
        Public Function GetAllSymbolLists(listType As SymbolListType, culture As CultureInfo, region As RegionInfo) As IQueryable(Of SymbolList)
            Dim lists As New List(Of SymbolList)
            Dim folder As String = Path.Combine(DataFiles.Folder, "Lists")
            If Directory.Exists(folder) Then
                For Each fileName As String In Directory.GetFiles(folder, "*.txt")
                    Dim name As String = Path.GetFileNameWithoutExtension(fileName)
                    lists.Add(New SymbolList With {.ID = name, .Path = name & " (" & GetSymbols(name).Count() & ")"})
                Next
            End If
            Return lists.AsQueryable()
        End Function

        ''' <summary>
        ''' The symbols of one list, described from Symbols.csv.
        ''' </summary>
        Public Function GetSymbols(id As String) As IEnumerable(Of SymbolDescriptor)
            Dim rows As List(Of String()) = DataFiles.ReadRows("Symbols.csv")
            Dim symbols As New List(Of SymbolDescriptor)
            For Each line As String() In DataFiles.ReadRows(Path.Combine("Lists", id & ".txt"))
                Dim row As String() = DataFiles.FindSymbol(rows, line(0))
                symbols.Add(New SymbolDescriptor With {.Name = line(0), .Description = If(row Is Nothing, "", row(2)), .Exchange = If(row Is Nothing, "", row(3))})
            Next
            Return symbols
        End Function
    End Class

End Namespace
