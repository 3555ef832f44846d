Imports pmInterface
Imports pmInterface.pmExData

''' <summary>
''' The symbol plug-in the library loads from the program folder. It answers the library's symbol
''' requests from the price source's symbol file, pmSymbolList.txt in the request's price directory
''' (the program folder when none is given). Each line holds the dash-separated fields Symbol,
''' SymbolRoot, Exchange, InstrumentCategory, MinMove, PointValue, SessionStartTime, SessionEndTime,
''' first bar month and year, last bar month and year, then the description.
''' </summary>
Public Class SymbolCatcher
    Implements IpmSymbolManager

    Private mRequests As DataSet

    ''' <summary>
    ''' Keeps the requests (the library's SymbolRequests table).
    ''' </summary>
    Public Sub Initialize(ByVal requests As DataSet) Implements IpmSymbolManager.Initialize
        mRequests = requests
    End Sub

    ''' <summary>
    ''' Fills each request from its symbol's line; a symbol the file lacks gets an error code.
    ''' </summary>
    Public Function RetrieveData() As DataSet Implements IpmSymbolManager.RetrieveData
        For Each request As DataRow In mRequests.Tables(0).Rows
            Dim fields As String() = SymbolLines(request).FirstOrDefault()
            If fields Is Nothing Then
                request("ErrorCode") = exDateRetrievingErrorCode.ErrorWholeTable
                request("ErrorMessage") = "Symbol not found"
            Else
                Fill(request, fields)
            End If
        Next
        Return mRequests
    End Function

    ''' <summary>
    ''' One row per symbol of the file that a request names (every symbol for a blank one).
    ''' </summary>
    Public Function ImportSymbolInfo() As DataSet Implements IpmSymbolManager.ImportSymbolInfo
        Dim result As DataSet = mRequests.Clone()
        For Each request As DataRow In mRequests.Tables(0).Rows
            For Each fields As String() In SymbolLines(request)
                Dim row As DataRow = result.Tables(0).NewRow()
                row.ItemArray = request.ItemArray
                Fill(row, fields)
                result.Tables(0).Rows.Add(row)
            Next
        Next
        Return result
    End Function

    Private Shared Function SymbolLines(ByVal request As DataRow) As IEnumerable(Of String())
        Dim folder As String = CStr(If(request.IsNull("PriceDirectory"), request("PortfolioMaestroPath"), request("PriceDirectory")))
        Dim fileName As String = Path.Combine(folder, "pmSymbolList.txt")
        Dim symbol As String = CStr(request("Symbol"))
        If Not File.Exists(fileName) Then Return New List(Of String())
        Return File.ReadAllLines(fileName).Select(Function(line) line.Split("-"c)).
            Where(Function(f) f.Length >= 13 AndAlso (symbol = "" OrElse f(0) = symbol)).ToList()
    End Function

    Private Shared Sub Fill(ByVal row As DataRow, ByVal f As String())
        row("Symbol") = f(0)
        row("SymbolRoot") = f(1)
        row("Exchange") = f(2)
        row("InstrumentCategory") = CType(CInt(f(3)), exInstrumentCategory)
        row("MinMove") = CDbl(f(4))
        row("PointValue") = CDbl(f(5))
        row("SessionStartTime") = CInt(f(6))
        row("SessionEndTime") = CInt(f(7))
        row("FirstBarDate") = New Date(CInt(f(9)), CInt(f(8)), 1)
        row("LastBarDate") = New Date(CInt(f(11)), CInt(f(10)), 1)
        row("Description") = String.Join("-", f.Skip(12))
        row("ErrorCode") = exDateRetrievingErrorCode.NoError
    End Sub

End Class

''' <summary>
''' The same plug-in under the name the library uses to import a price source's symbols.
''' </summary>
Public Class TSSymbolCatcher
    Inherits SymbolCatcher
End Class
