' Collects price-retrieval requests as rows of one in-memory table, fetches bars for each row,
' then registers or discards the matching price records. The constructor builds the table and
' addRequest appends rows, creating a price record first when needed. executeRequests must run
' after all rows are added: it first calls RequestTSSymbolsFast, which fetches and writes bar
' files and stamps each row's ErrorCode, ErrorMessage and retrieved dates. It then reads those
' stamps to add or remove prices. SymbolProcessed reports progress once per row during fetching,
' while executeRollRateRequest and RetrieveTSPrices are standalone fetch-and-write helpers.
Imports System.IO
Imports pmInterface
Imports pmInterface.pmExData
Imports pmStruct.pmData
Imports pmDataProvider
Imports pmExceptions
Imports pmError
Imports pmEngineWrapper
Imports MarketData.TradeStationImp.MarketData
Imports MarketData
Imports System.Text.RegularExpressions
Imports TradeStation.MarketData.Common
Imports pmReports.clsReports
Imports pmReports
Imports pmMessageBoxes
Imports System.Threading

Public Class dspPriceManager
    ''' <summary>
    ''' Raised once per row as fetching reaches it, with current counting from 1 and total equal to
    ''' the row count, so a listener can drive a progress display.
    ''' </summary>
    Public Event SymbolProcessed(ByVal symbol As String, ByVal current As Integer, ByVal total As Integer)
    ''' <summary>
    ''' Holds the single PriceRequests table; it is filled by addRequest, stamped by
    ''' RequestTSSymbolsFast and then consumed by executeRequests.
    ''' </summary>
    Private requests As DataSet = Nothing
    Private mCSIDir As String = Nothing
    Private mPriceRetriever As String = "PriceManager"
    Private WithEvents dah As IpmPriceManager = Nothing

#Region "Properties"
    ''' <summary>
    ''' Returns True when there are no requests or when every row of every table has PriceSource
    ''' Prc_TradeStation; an empty table also yields True, and the first row with another source
    ''' yields False.
    ''' </summary>
    Private ReadOnly Property TSSymbolOnly() As Boolean
        Get
            If requests Is Nothing Then
                Return True
            Else
                For Each tbl As DataTable In requests.Tables
                    For Each Row As DataRow In tbl.Rows
                        If CInt(Row("PriceSource")) <> exPriceSource.Prc_TradeStation Then
                            Return False
                        End If
                    Next
                Next

                Return True
            End If
        End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' An AvailableStartDate whose year is at or below this is treated as "no known first bar", so
    ''' executeRequests overwrites the instrument's first bar date; an omitted startdate in
    ''' addRequest becomes Date.MinValue (year 1), which always qualifies.
    ''' </summary>
    Private Const FAKE_YEAR As Integer = 1905

    ''' <summary>
    ''' Builds the request table schema, taking column types from sample values: " " gives String,
    ''' Integer.MinValue gives Integer and CDate(Now) gives DateTime.
    ''' </summary>
    Private Function initializeRequests() As DataSet
        Dim ds As New DataSet()
        Dim tbl As New DataTable()

        '// NOTE: MUST match the exPriceRequestRows enum!!!
        tbl.Columns.Add("PortfolioMaestroPath", " ".GetType)
        tbl.Columns.Add("InstrumentID", Integer.MinValue.GetType)
        tbl.Columns.Add("InstrumentCategory", GetType(exInstrumentCategory))
        tbl.Columns.Add("Symbol", " ".GetType)
        tbl.Columns.Add("PriceSource", GetType(exPriceSource))
        tbl.Columns.Add("Compression", GetType(exCompressionTypes))
        tbl.Columns.Add("Minutes", Integer.MinValue.GetType)
        tbl.Columns.Add("CompressionName", " ".GetType)
        tbl.Columns.Add("VolumeType", Integer.MinValue.GetType)
        tbl.Columns.Add("PriceID", Integer.MinValue.GetType)
        '// multiple dates
        tbl.Columns.Add("AvailableStartDate", CDate(Now).GetType)
        tbl.Columns.Add("AvailableEndDate", CDate(Now).GetType)
        tbl.Columns.Add("PriceReqStartDate", CDate(Now).GetType)
        tbl.Columns.Add("PriceReqEndDate", CDate(Now).GetType)
        tbl.Columns.Add("PriceDirectory", " ".GetType)
        tbl.Columns.Add("FileName", " ".GetType)
        tbl.Columns.Add("TS_Template", " ".GetType)
        tbl.Columns.Add("ManualFileFormat", " ".GetType)
        tbl.Columns.Add("DateFormat", " ".GetType)
        tbl.Columns.Add("TimeFormat", " ".GetType)
        tbl.Columns.Add("Delimiters", " ".GetType)
        tbl.Columns.Add("Delimited", " ".GetType)
        tbl.Columns.Add("NumFormat", " ".GetType)
        tbl.Columns.Add("SessionStartTime", Integer.MinValue.GetType)
        tbl.Columns.Add("SessionEndTime", Integer.MinValue.GetType)
        '// multiple dates
        tbl.Columns.Add("PriceRetrievedStartDate", CDate(Now).GetType)
        tbl.Columns.Add("PriceRetrievedEndDate", CDate(Now).GetType)
        ' Left as DBNull by addRequest; RequestTSSymbolsFast fills it, and executeRequests treats
        ' a still-null code as a data-integrity failure.
        tbl.Columns.Add("ErrorCode", GetType(exDateRetrievingErrorCode))
        tbl.Columns.Add("ErrorMessage", " ".GetType)
        '// end
        tbl.TableName = "PriceRequests"

        ds.Tables.Add(tbl)

        Return ds
    End Function

    Sub New(ByVal csiDir As String)
        mCSIDir = csiDir
        requests = initializeRequests()
    End Sub

    ''' <summary>
    ''' Appends one request row; a priceID of 0 means no price record exists yet, so one is created
    ''' first and its new ID is stored in the row.
    ''' </summary>
    Public Sub addRequest(ByRef priceHome As dspPrice, ByVal priceID As Integer, ByVal instrID As Integer, ByVal symbol As String, _
                         ByVal instrCategory As Integer, ByVal priceSourceID As Integer, ByVal compressionID As Integer, _
                         ByVal minutes As Integer, ByVal volType As Integer, Optional ByVal startdate As Date = Nothing, Optional ByVal enddate As Date = Nothing)
        Dim dspInst As New dspInstrument()
        Dim dspConf As New dspConfig

        Dim compressionName As String = dspBase.GetCompressionFromID(compressionID)

        'Create the price record if it does not exist.
        If priceID = 0 Then
            'create record and get priceID
            priceID = priceHome.AddPriceQuick(instrID, symbol, compressionID, compressionName, minutes, volType)
            ' The throw happens before any row is built, so a failed creation leaves the request
            ' table unchanged.
            If priceID = 0 Then
                Throw New Exception("Cannot create price record.")
            End If
        End If

        Dim row As DataRow = requests.Tables(0).NewRow
        row.Item("PortfolioMaestroPath") = dspDirectoryMapper.Instance.Base
        row.Item("InstrumentID") = instrID
        row.Item("InstrumentCategory") = CType(instrCategory, exInstrumentCategory)
        row.Item("Symbol") = symbol
        ' Manually entered prices are remapped so they go through the ManualFile branch below and
        ' read from the instrument's file.
        If priceSourceID = exPriceSource.Prc_ManualEnter Then
            priceSourceID = exPriceSource.Prc_ManualFile
        End If
        row.Item("PriceSource") = CType(priceSourceID, exPriceSource)
        row.Item("Compression") = CType(compressionID, exCompressionTypes)
        row.Item("Minutes") = minutes
        row.Item("CompressionName") = Me.CompressionName(compressionName, minutes)
        row.Item("VolumeType") = volType
        row.Item("PriceID") = priceID
        '// multiple dates
        row.Item("AvailableStartDate") = startdate
        row.Item("AvailableEndDate") = enddate
        row.Item("PriceReqStartDate") = startdate
        row.Item("PriceReqEndDate") = enddate
        '// end
        row.Item("SessionStartTime") = 0
        row.Item("SessionEndTime") = 2359

        ' Only the listed sources set PriceDirectory; any other source leaves PriceDirectory,
        ' FileName and TS_Template as DBNull.
        Select Case priceSourceID
            Case exPriceSource.Prc_Temp
                row.Item("PriceDirectory") = dspDirectoryMapper.Instance.TempDir
            Case exPriceSource.Prc_RTD_Chart
                row.Item("PriceDirectory") = dspDirectoryMapper.Instance.TempDir
            Case exPriceSource.Prc_TradeStation
                row.Item("TS_Template") = ""
                row.Item("PriceDirectory") = dspDirectoryMapper.Instance.TempDir
            Case exPriceSource.Prc_InteractiveBrokers
                ' The configured path is stored in the TS_Template column, which this source
                ' reuses for its own location.
                Dim ibPricesPath As String = CStr(dspConf.GetInfoValue("PriceSourceIBPath"))
                row.Item("TS_Template") = ibPricesPath
                row.Item("PriceDirectory") = dspDirectoryMapper.Instance.TempDir
            Case exPriceSource.Prc_ManualFile
                Dim file As pmStruct.pmData.InstrumentFileRecord = dspInst.InstrumentFileByCompression(instrID, compressionID, minutes)
                ' An empty lookup yields InstrumentID 0 or less; throwing here keeps a manual-file
                ' row without a file from being queued.
                If file.InstrumentID <= 0 Then
                    Throw New Exception("Price source was not defined for symbol " & symbol)
                End If

                ' FileInfo only splits the stored full path into directory and name; it does not
                ' require the file to exist.
                Dim fi As New FileInfo(file.FullFileName)

                row.Item("PriceDirectory") = fi.DirectoryName
                row.Item("FileName") = fi.Name
        End Select

        requests.Tables(0).Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Builds the display name of a compression: for example, "Min" with 5 gives "5" followed by
    ''' the minutes suffix resource, and "Sec" uses the seconds suffix; any other name passes
    ''' through unchanged and minutes is ignored.
    ''' </summary>
    Private Function CompressionName(ByVal sCompression As String, ByVal iMinutes As Integer) As String
        Dim sMinutes As String = sCompression
        If sCompression = enumCompressionTypes.Min.ToString Then
            sMinutes = Convert.ToString(iMinutes) & pmResources.Properties.Resources.STR_COMPRESSION_NAME_SUFFIX_MINUTES
        End If

        If sCompression = enumCompressionTypes.Sec.ToString Then
            sMinutes = Convert.ToString(iMinutes) & pmResources.Properties.Resources.STR_COMPRESSION_NAME_SUFFIX_SECONDS
        End If
        Return sMinutes
    End Function

    ''' <summary>
    ''' Removes the price record of every queued row whose bar file does not exist; a failure on one
    ''' row is logged and the loop carries on with the next.
    ''' </summary>
    Private Sub cleanPrices()
        For Each row As DataRow In requests.Tables(0).Rows
            Try
                Dim priceID As Integer = row.Item("PriceID")
                Dim dspPrc As New dspPrice(True, 400, 250)

                ' Nothing dates are passed because only the file's existence is tested, not its
                ' date range.
                Dim pb As New PriceBar(priceID, CDate(Nothing), CDate(Nothing))
                If Not pb.PriceFileExists() Then
                    dspPrc.RemovePrice(priceID)
                End If
            Catch ex As Exception
                PexErrorLog.Write(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Fetches every row first, then turns each row's stamped outcome into an added or removed
    ''' price record. An exception other than a per-row error code removes that price when
    ''' RemoveErrors is set and is rethrown, which stops the rows after it.
    ''' </summary>
    Public Sub executeRequests(ByVal RemoveErrors As Boolean, ByVal isCanceled As Func(Of Boolean))
        RequestTSSymbolsFast(isCanceled)

        ' One price helper and one instrument helper are reused across all rows; LoadDetails
        ' reloads the instrument each time so Symbol and FirstBarDate refer to the current row.
        Dim dspPrc As New dspPrice(True, 400, 250)
        Dim dspInstr As New dspInstrument()

        Dim status As String = ""
        For Each row As DataRow In requests.Tables(0).Rows
            Dim pr As New PriceRecord
            Try
                pr.ID = row("PriceID")
                pr.InstrumentID = row("InstrumentID")

                dspInstr.LoadDetails(pr.InstrumentID, False, False)

                '// check if last processing had any issue
                '// a harmless warning is ignored
                Dim errcode As exDateRetrievingErrorCode = 0
                ' A non-null code means the fetch step reached this row, and it is logged whatever
                ' its value, including NoError.
                If row.IsNull("ErrorCode") = False Then
                    Dim sCode As String = row("ErrorCode").ToString()
                    errcode = CType(row("ErrorCode"), exDateRetrievingErrorCode)
                    status = errcode.ToString & ": " & CStr(row("ErrorMessage"))
                    PexErrorLog.Write(" process row error - " & sCode & " - " & errcode.ToString & " - " & status)

                    '// rollover the data
                    If errcode = exDateRetrievingErrorCode.ErrorInEndOfDay Then
                        ' An end-of-day error is downgraded to success, so the row's price is
                        ' still registered below.
                        errcode = 0
                        status = pmResources.Properties.Resources.STR_STATUS_SUCCESS
                    End If

                Else
                    ' A null code means the fetch loop never stamped this row, for example after
                    ' cancellation, so it is failed as a data-integrity error.
                    errcode = exDateRetrievingErrorCode.DataIntegrity
                    status = String.Format(pmResources.Properties.Resources.ERROR_RETRIEVING_PRICES, errcode, dspInstr.Symbol)
                End If

                ' The final code and message are written back so callers can inspect each row's
                ' outcome after this method returns.
                row("ErrorCode") = errcode
                row("ErrorMessage") = status
                ' On failure the bad price data is always removed, and the whole price record is
                ' removed too only when RemoveErrors is True.
                If errcode <> exDateRetrievingErrorCode.NoError Then
                    dspPrc.RemoveBadPrice(pr.ID)

                    If RemoveErrors Then
                        dspPrc.RemovePrice(pr.ID)
                    End If

                    PexErrorLog.Write("Unable to retrieve prices for " & dspInstr.Symbol & " - " & status)
                    Continue For
                End If

                ' For market-data rows these dates are the requested range; for open-data rows
                ' they are the first and last written bar times, which WritePBFiles returns
                ' through its ByRef arguments.
                pr.StartDate = row("PriceRetrievedStartDate")
                pr.EndDate = row("PriceRetrievedEndDate")
                pr.CompressionID = row("Compression")
                ' Minutes is read only when present, so a DBNull value leaves pr.Minutes at its
                ' default.
                If row.IsNull("Minutes") = False Then
                    pr.Minutes = row("Minutes")
                End If
                pr.VolumeType = row("VolumeType")


                '// use the new signature for AddPrice()
                dspPrc.AddPrice(pr.ID, pr.InstrumentID, pr.StartDate, pr.EndDate, pr.CompressionID, pr.Minutes, pr.VolumeType, False)

                Dim sDate As Date = row("AvailableStartDate")
                '// If needed update the First bar date.
                If sDate.Year <= FAKE_YEAR Then
                    ' Failing to update the instrument is swallowed so the price stays registered
                    ' even when the instrument's first bar date cannot be updated.
                    Try
                        dspInstr.FirstBarDate = pr.StartDate
                        dspInstr.UpdateInstrumentFirstBarDate()
                    Catch ex As Exception
                        'just let user have the prices decoupled from instruments
                    End Try
                End If

            Catch ex As Exception
                If RemoveErrors Then
                    dspPrc.RemovePrice(pr.ID)
                End If
                Throw ex
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Fetches roll rates for the symbol over the range and writes them to file; a Nothing result
    ''' writes nothing. Timeouts propagate to the caller, while any other exception is swallowed so
    ''' the caller can skip this item.
    ''' </summary>
    Public Sub executeRollRateRequest(ByRef rr As RollRateRequest, ByVal stDate As Date, ByVal eDate As Date)
        Try
            Dim rates As IDictionary(Of Integer, RollRateRecord) = dspMarketDataProvider.Instance.GetRollRates(rr.Symbol, stDate, eDate, rr.rrID)
            If IsNothing(rates) Then
                Exit Sub
            End If

            dspTradeStation.WriteRollRatesToFile(rr.Symbol, rr.rrID, rates)
        Catch ex As System.TimeoutException
            Throw
        Catch ex As System.Exception
            ' DO NOT THROW.  This allows the system to skip this option.
        End Try
    End Sub

    Private Sub UpdateProgressBar(ByVal symbol As String, ByVal current As Integer, ByVal total As Integer)
        RaiseEvent SymbolProcessed(symbol, current, total)
    End Sub

    ''' <summary>
    ''' Fetches bars for each row in order and stamps its outcome; each later row keeps a null
    ''' ErrorCode once isCanceled returns True, and executeRequests then fails those rows.
    ''' </summary>
    Private Sub RequestTSSymbolsFast(ByVal isCanceled As Func(Of Boolean))
        If requests Is Nothing OrElse requests.Tables.Count <= 0 Then
            Return
        End If

        Dim tbl As DataTable = requests.Tables(0)

        ' Cancellation is checked before each row, so the row in progress always finishes.
        For cnt As Integer = 0 To tbl.Rows.Count - 1
            If isCanceled.Invoke Then
                Exit For
            End If

            Dim row As DataRow = tbl.Rows(cnt)
            Dim compression As pmStruct.pmData.enumCompressionTypes = CInt(row("Compression"))
            Dim symbol As String = CStr(row("Symbol"))
            Dim minutes As Integer = CInt(row("Minutes"))
            Dim stDate As Date = CDate(row("PriceReqStartDate"))
            Dim eDate As DateTime = CDate(row("PriceReqEndDate"))
            Dim volType As enumVolumeType = CInt(row("VolumeType"))
            Dim priceId As Integer = CInt(row("PriceID"))
            Dim priceSource As Integer = CInt(row("PriceSource"))
            Dim reply As String = String.Empty


            ' Progress is raised before fetching, so the listener sees the row while it is still
            ' being retrieved.
            UpdateProgressBar(symbol, cnt + 1, tbl.Rows.Count)

            If priceSource = exPriceSource.Prc_TradeStation Then
                PexErrorLog.Write("Loading PriceBars from MarketData provider...")
                Dim bars As IList(Of IntradayBar) = Nothing
                ' Makes at most two attempts with a 2-second pause between them; if the second
                ' attempt also returns Nothing, reply gets the formatted retrieval error and the
                ' row is marked failed below.
                For i As Integer = 0 To 1
                    bars = dspMarketDataProvider.Instance().GetPriceBars(symbol, compression, volType, minutes, stDate, eDate, priceId)
                    If Not IsNothing(bars) Then
                        PexErrorLog.Write(" PriceBars retrieved from MarketData provider...")
                        dspTradeStation.WritePriceBarsToFile(symbol, compression, volType, priceId, bars)
                        Exit For
                    End If
                    If i >= 1 Then
                        reply = String.Format(pmResources.Properties.Resources.ERROR_RETRIEVING_PRICES, 100, symbol)
                        Exit For
                    Else
                        PexErrorLog.Write(" nothing returned... loop and try again")
                        System.Threading.Thread.Sleep(2000)
                    End If
                Next
            Else
                ' Handle Open Data Provider
                Dim api As IpmOpenData = dspOpenDataManager.GetOpenDataAPI(priceSource)
                ' stDate and eDate are passed ByRef, so on success they come back as the first and
                ' last written bar times rather than the requested range.
                reply = WritePBFiles(api, symbol, compression, volType, minutes, stDate, eDate, priceId)
            End If

            ' An empty reply is the only success signal: the retrieved range is recorded and
            ' executeRequests can register the price.
            If reply = String.Empty Then
                row("ErrorCode") = exDateRetrievingErrorCode.NoError
                row("ErrorMessage") = "Success"
                row("PriceRetrievedStartDate") = stDate
                row("PriceRetrievedEndDate") = eDate
            Else
                ' Every failure, from either branch, is stamped with ErrorWholeTable and the reply
                ' text as its message.
                row("ErrorCode") = exDateRetrievingErrorCode.ErrorWholeTable
                row("ErrorMessage") = reply
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same two-attempt, 2-second retry as the fetch loop and returns an empty string on
    ''' success or the formatted error text after the second empty result; none of the ByRef
    ''' arguments are changed.
    ''' </summary>
    Public Function RetrieveTSPrices(ByRef symbol As String, ByRef comp As enumCompressionTypes, ByRef volType As enumVolumeType, ByRef interval As Integer, ByRef start As Date, ByRef endtime As Date, ByRef pid As Integer) As String
        Dim reply As String = ""

        Dim bars As IList(Of IntradayBar) = Nothing
        For i As Integer = 0 To 1
            bars = dspMarketDataProvider.Instance().GetPriceBars(symbol, comp, volType, interval, start, endtime, pid)
            If Not IsNothing(bars) Then
                PexErrorLog.Write(" PriceBars retrieved from MarketData provider for " & symbol)
                dspTradeStation.WritePriceBarsToFile(symbol, comp, volType, pid, bars)
                Exit For
            End If
            If i > 0 Then
                reply = String.Format(pmResources.Properties.Resources.ERROR_RETRIEVING_PRICES, 100, symbol)
                Exit For
            Else
                PexErrorLog.Write(" nothing returned from exchange rate request... loop and try again")
                System.Threading.Thread.Sleep(2000)
            End If
        Next
        Return reply
    End Function

    ''' <summary>
    ''' Fetches bars from an open-data API and writes them to "pm-&lt;pid&gt;.pb" in the data cache
    ''' directory, so pid 42 gives "pm-42.pb". It returns an empty string on success or the
    ''' exception message on any failure.
    ''' </summary>
    Private Function WritePBFiles(ByVal api As pmInterface.IpmOpenData, ByVal symbol As String, ByVal comp As enumCompressionTypes, ByVal volType As enumVolumeType, ByVal interval As Integer, ByRef start As Date, ByRef endtime As Date, ByVal pid As Integer) As String
        Dim exc As IpmOpenData = api
        Dim data As List(Of exPriceBarRecord)
        Dim reply As String
        Dim datadir As String

        datadir = dspDirectoryMapper.Instance.DataCacheDir
        ' Creates the cache directory on first use so the FileStream below does not fail on a
        ' missing folder.
        If Not Directory.Exists(datadir) Then
            Directory.CreateDirectory(datadir)
        End If

        Dim filename As String = Path.Combine(datadir, "pm-" & pid & ".pb")

        Try
            ' FileMode.Create truncates an existing file, and it is opened before the bars are
            ' fetched, so a failed fetch leaves an empty file behind.
            Using pbfile = New FileStream(filename, FileMode.Create)
                Using writer As BinaryWriter = New BinaryWriter(pbfile)
                    Dim first As Boolean = True
                    Dim last As Date = Nothing
                    data = exc.RetrieveBars(symbol, comp, interval, start, endtime)

                    ' Sorting by PriceDate puts records in ascending time order, and start and
                    ' endtime then become the first and last kept bars.
                    data.Sort(Function(a, b) a.PriceDate.CompareTo(b.PriceDate))

                    For Each bar As exPriceBarRecord In data
                        ' Bars with a zero close are skipped entirely; if none remain, start and
                        ' endtime keep the requested range.
                        If bar.closePrice <> 0 Then 'base prices cannot have zeros for close.
                            If first Then
                                start = bar.PriceDate.ToLocalTime
                                first = False
                            End If
                            endtime = bar.PriceDate.ToLocalTime

                            'Rearrange from UCT to .NET local Date Times
                            If System.DateTime.Compare(endtime, last) < 0 Then
                                PexErrorLog.Write("The timestamp is not in order.")
                                PexErrorLog.Write("Symbol: " & symbol)
                                PexErrorLog.Write("Last: " & last.ToString())
                                PexErrorLog.Write("Now: " & endtime.ToString)
                            End If
                            last = endtime

                            Dim volume As Double = bar.vol
                            Dim openinterest As Double = bar.openInterest

                            ' Each record is the local time as an 8-byte ToBinary value followed
                            ' by open, high, low and close, then volume and open interest as
                            ' Doubles; readers must use the same order.
                            writer.Write(bar.PriceDate.ToLocalTime().ToBinary())
                            writer.Write(bar.openPrice)
                            writer.Write(bar.highPrice)
                            writer.Write(bar.lowPrice)
                            writer.Write(bar.closePrice)
                            writer.Write(volume)
                            writer.Write(openinterest)
                        End If
                    Next
                End Using
            End Using
        Catch ex As Exception
            ' Any exception, including one from RetrieveBars or the file writer, becomes the reply
            ' text, so callers see failure only through a non-empty string.
            reply = ex.Message
            Return reply
        End Try
        Return ""
    End Function

#End Region

End Class
