' Reads every instrument name cached in the Instrument table and looks those names up through
' GetInstrumentRecords. Each record returned is added to a dspInstrument, and any cached name
' without a returned record is deleted from the table. After a non-empty check, the next refresh
' date is stored one month ahead. Failures are logged and rethrown.
Imports System.Data.SqlServerCe
Imports pmData = pmStruct.pmData
Imports System.Configuration
Imports pmEngineWrapper
Imports pmMessageBoxes
Imports pmResources
Imports pmError

Partial Public Class dspVersion

    Public Delegate Sub ApplyingDBUpdateEventHandler(source As String, message As String)

    Private Sub RefreshSymbolCache()

        Try
            Dim sql As String = "SELECT Name FROM Instrument"
            Dim symbolsInCache As New List(Of String)()

            Data.DatabasePool.Instance(DATABASENAME).ExecuteReader(sql, Function(reader)
                                                                           ' Null or empty names are skipped, so they are never
                                                                           ' looked up or deleted.
                                                                           Dim s As String = GetDBString(reader, "Name")
                                                                           If Not String.IsNullOrEmpty(s) Then
                                                                               symbolsInCache.Add(s)
                                                                           End If
                                                                           Return True
                                                                       End Function)
            PexErrorLog.Write("Refresh Symbol Cache: Symbols to check: " & Convert.ToString(symbolsInCache.Count))
            ' With an empty table nothing is looked up and SymbolRefreshDate is left unchanged.
            If symbolsInCache.Count > 0 Then
                Dim symbolsInCache2 As Collections.Generic.IList(Of pmStruct.pmData.InstrumentRecord) = Me.GetInstrumentRecords(symbolsInCache)
                Dim di As New dspInstrument()
                Dim symbolsInCache3 As New List(Of String)()
                For Each instrRcd As pmStruct.pmData.InstrumentRecord In symbolsInCache2
                    di.Add(instrRcd)
                    symbolsInCache3.Add(instrRcd.Symbol)
                Next
                ' Except gives the distinct cached names with no returned record; for cached A, B,
                ' C and returned A, C, only B is deleted.
                Dim deleteSymbolList As IEnumerable(Of String) = symbolsInCache.Except(symbolsInCache3)
                If deleteSymbolList.Count > 0 Then
                    Dim deleteSymbolCommaDelimitedCollection = New List(Of String)()
                    For Each s As String In deleteSymbolList
                        ' Doubling single quotes keeps a name that contains a quote inside its SQL
                        ' literal.
                        deleteSymbolCommaDelimitedCollection.Add("'" & s.Replace("'", "''") & "'")
                    Next
                    Dim sqlDeleteSymbols As New System.Text.StringBuilder("DELETE FROM Instrument WHERE Name IN (")
                    sqlDeleteSymbols.Append(String.Join(",", deleteSymbolCommaDelimitedCollection)).Append(")")
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sqlDeleteSymbols.ToString())
                    PexErrorLog.Write("Invalid Symbols Deleted from Cache:")
                    PexErrorLog.Write(String.Join(",", deleteSymbolCommaDelimitedCollection))
                End If
                Dim dspConfig As New dspConfig()
                ' The date one month ahead is stored as its OLE Automation number converted to
                ' text.
                dspConfig.SetInfoValue("SymbolRefreshDate", DateAndTime.Today.Date.AddMonths(1).ToOADate().ToString())
            End If

        Catch ex As Exception
            PexErrorLog.Write("Update 208: Failed to Refresh Symbols")
            PexErrorLog.Write(ex.Message)
            ' Throw without an argument keeps the original stack trace for the caller.
            Throw
        End Try
    End Sub

End Class 'dspVersion
