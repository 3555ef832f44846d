' Trade records from one analysis execution are stored as a binary data file plus an optional
' index file and are read back into trade records or DataTables. dspTradesWriter appends each
' record to the data file and, when an index path is set, appends a 16-byte index entry that
' points back to that record's start offset. dspTradesReader finds the newest data file format
' that exists, then reads records one by one or seeks to an offset taken from an index entry. Both
' classes depend on the same field order, so a field added to SaveTrade must also be read at the
' same place by LoadTrade and LoadTradeMemoryStream.
Imports pm.Core
Imports pm.Core.ApplicationLogging
Imports System.IO

''' <summary>
''' Holds open readers over one execution's data and index files from construction until Dispose.
''' Records are read from the data stream's current position unless a record offset is given, so the
''' sequential loaders continue from wherever an earlier call stopped.
''' </summary>
Public Class dspTradesReader

    Implements IDisposable

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Decides which trailing fields each record has: version 1 has none after the constraint
    ''' string, version 2 adds two Int32 indexes, and version 3 also adds a Double roll amount.
    ''' </summary>
    Private mFormat As dspAnalysisCfgHelper.FileFormat
    Private mDataStreamFilePath As String
    Private mIndexStreamFilePath As String
    Private mAnalysisID As Integer
    Private mExecutionID As Integer

    ''' <summary>
    ''' Both are opened once in Init; mReaderIndex stays Nothing when the index file is missing, and
    ''' every index lookup checks for that.
    ''' </summary>
    Private mReaderData As BinaryReader
    Private mReaderIndex As BinaryReader

    ''' <summary>
    ''' Set from the index file's length, so it stays 0 when the index file is missing, even if the
    ''' data file holds records.
    ''' </summary>
    Private mNumTradeRecords As Integer

    ''' <summary>
    ''' Probes the version 3 file name first, then version 2, and records the matching format so
    ''' reads consume the right trailing fields.
    ''' </summary>
    Public Sub New(theAnalysisID As Integer, theExecutionID As Integer, isWalkForwardOptRun As Boolean)

        mAnalysisID = theAnalysisID
        mExecutionID = theExecutionID

        mDataStreamFilePath = dspAnalysisCfgHelper.GenerateDataStreamName(theAnalysisID, theExecutionID, isWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.FormatVersion3)
        mIndexStreamFilePath = dspAnalysisCfgHelper.GenerateIndexStreamName(theAnalysisID, theExecutionID, isWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.FormatVersion3)
        mDataStreamFilePath = dspAnalysisCfgHelper.GenerateDataStreamName(theAnalysisID, theExecutionID, isWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.FormatVersion3)

        ' The index path is taken from the same format as the data file that was found, so index
        ' offsets always point into that data file.
        If File.Exists(mDataStreamFilePath) Then
            mIndexStreamFilePath = dspAnalysisCfgHelper.GenerateIndexStreamName(theAnalysisID, theExecutionID,
                                                                                isWalkForwardOptRun,
                                                                                dspAnalysisCfgHelper.FileFormat.
                                                                                    FormatVersion3)
            mFormat = dspAnalysisCfgHelper.FileFormat.FormatVersion3
        Else
            mDataStreamFilePath = dspAnalysisCfgHelper.GenerateDataStreamName(theAnalysisID, theExecutionID, isWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.FormatVersion2)
            If File.Exists(mDataStreamFilePath) Then
                mIndexStreamFilePath = dspAnalysisCfgHelper.GenerateIndexStreamName(theAnalysisID, theExecutionID,
                                                                                    isWalkForwardOptRun,
                                                                                    dspAnalysisCfgHelper.FileFormat.
                                                                                        FormatVersion2)
                mFormat = dspAnalysisCfgHelper.FileFormat.FormatVersion2
            Else
                ' Version 1 is the fallback and its files are not checked for here; if its data
                ' file is missing too, Init throws when it opens it.
                mDataStreamFilePath = dspAnalysisCfgHelper.GenerateDataStreamName(theAnalysisID, theExecutionID, isWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.FormatVersion1)
                mIndexStreamFilePath = dspAnalysisCfgHelper.GenerateIndexStreamName(theAnalysisID, theExecutionID, isWalkForwardOptRun, dspAnalysisCfgHelper.FileFormat.FormatVersion1)
                mFormat = dspAnalysisCfgHelper.FileFormat.FormatVersion1
            End If
        End If

        ' Opening the streams comes last because Init needs both paths already chosen.
        Me.Init()

    End Sub

    ''' <summary>
    ''' Reads one record whose layout matches what SaveTrade writes. With recPos of -1 it reads from
    ''' the current position; otherwise recPos is a byte offset from the start of the data file,
    ''' such as the RecPos of an index entry. An empty TradeRecord means a failed seek, a -1 end
    ''' marker, or no bytes left for the leading value; failures later in the record are not caught
    ''' and reach the caller.
    ''' </summary>
    Public Function LoadTrade(Optional ByVal recPos As Long = -1) As pmStruct.pmData.TradeRecord

        Dim nRec As New pmStruct.pmData.TradeRecord
        Dim datePart As DateTime
        Dim timePart As DateTime

        If (recPos > -1) Then
            ' The seek is skipped when the stream is already at the offset, which is the case when
            ' records are read in order.
            If Me.mReaderData.BaseStream.Position <> recPos Then
                Try
                    Me.mReaderData.BaseStream.Seek(recPos, SeekOrigin.Begin)
                Catch ex As Exception
                    Return New pmStruct.pmData.TradeRecord
                End Try
            End If
        End If

        Try
            ' The leading Int32 holds the analysis ID written by SaveTrade and is discarded here,
            ' apart from the -1 check.
            Dim msg = mReaderData.ReadInt32()
            If msg = -1 Then
                Return New pmStruct.pmData.TradeRecord
            End If
        Catch ex As Exception
            Return New pmStruct.pmData.TradeRecord
        End Try

        With nRec

            .TradeNumber = mReaderData.ReadInt32
            ' The writer stores the date part and the full trade date as two values; the date is
            ' taken from the first and the time from the second. For example, a second value at
            ' 14:30:05 gives a TradeDate on the first value's day at 14:30:05, with milliseconds
            ' dropped.
            datePart = DateTime.FromBinary(mReaderData.ReadInt64)
            timePart = DateTime.FromBinary(mReaderData.ReadInt64)
            .TradeDate = New DateTime(datePart.Year, datePart.Month, datePart.Day, timePart.Hour,
                                      timePart.Minute, timePart.Second)
            .SignalDate = DateTime.FromBinary(mReaderData.ReadInt64)
            .Symbol = mReaderData.ReadString
            .InstrumentCat = mReaderData.ReadInt32
            .AssetClass = mReaderData.ReadInt32
            .TradeTypeDesc = mReaderData.ReadString
            .IsExit = False
            ' The stored text is matched against the display resource strings; text that matches
            ' none of them leaves Type at its default and IsExit False.
            Select Case .TradeTypeDesc
                Case pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_ENTRY
                    .Type = pmStruct.pmData.TradeType.LongEntry
                Case pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_LONG_EXIT
                    .Type = pmStruct.pmData.TradeType.LongExit
                    .IsExit = True
                Case pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_ENTRY
                    .Type = pmStruct.pmData.TradeType.ShortEntry
                Case pmResources.Properties.Resources.DISPLAY_TRADE_TYPE_SHORT_EXIT
                    .Type = pmStruct.pmData.TradeType.ShortExit
                    .IsExit = True
            End Select
            .Price = mReaderData.ReadDouble
            .Contracts = mReaderData.ReadDouble
            .Commissions = mReaderData.ReadDouble
            .Profit = mReaderData.ReadDouble
            .PercentProfit = mReaderData.ReadDouble
            .BarsInTrade = mReaderData.ReadInt32
            .StrategyName = mReaderData.ReadString
            .SubStrategy = mReaderData.ReadString
            .WinLoss = mReaderData.ReadString
            .Efficiency = mReaderData.ReadDouble
            .EntryEfficiency = mReaderData.ReadDouble
            .ExitEfficiency = mReaderData.ReadDouble
            .DrawDown = mReaderData.ReadDouble
            .DrawdownPct = mReaderData.ReadDouble
            .Runup = mReaderData.ReadDouble
            .RunupPct = mReaderData.ReadDouble
            .HighPrice = mReaderData.ReadDouble
            .LowPrice = mReaderData.ReadDouble
            .OpenPrice = mReaderData.ReadDouble
            .InstrumentID = mReaderData.ReadInt32
            ' TimeInTrade is stored as a Double count of ticks, so it is converted back to Long
            ' before building the TimeSpan.
            Dim tic As Long = CLng(mReaderData.ReadDouble)
            .TimeInTrade = New TimeSpan(tic)
            .DrawdownDate = DateTime.FromBinary(mReaderData.ReadInt64)
            .DrawdownPctDate = DateTime.FromBinary(mReaderData.ReadInt64)
            .RunupDate = DateTime.FromBinary(mReaderData.ReadInt64)
            .RunupPctDate = DateTime.FromBinary(mReaderData.ReadInt64)
            .MoneyManagementType = mReaderData.ReadString
            .MoneyManagement = mReaderData.ReadString
            .Constraint = mReaderData.ReadString

            ' The trailing fields must be read exactly as the format was detected, or the next
            ' record starts at the wrong byte.
            If mFormat = dspAnalysisCfgHelper.FileFormat.FormatVersion2 Then
                .GroupIndex = mReaderData.ReadInt32
                .StrategyIndex = mReaderData.ReadInt32
            ElseIf mFormat = dspAnalysisCfgHelper.FileFormat.FormatVersion3 Then
                .GroupIndex = mReaderData.ReadInt32
                .StrategyIndex = mReaderData.ReadInt32
                .RollAmount = mReaderData.ReadDouble
            End If

        End With

        Return nRec

    End Function

    ''' <summary>
    ''' Reads one 16-byte index entry: an Int64 data file offset, an Int32 position ID and an Int32
    ''' instrument ID. With recNum of -1 the next entry in sequence is read. The returned RecPos is
    ''' meant to be passed to LoadTrade.
    ''' </summary>
    Public Function LoadTradeIdx(Optional recNum As Integer = -1) As pmStruct.pmData.TradeFileIndex

        Dim rec As New pmStruct.pmData.TradeFileIndex
        ' These defaults are returned when there is no index file, so RecPos of -1 makes a later
        ' LoadTrade call read from the current position instead of seeking.
        rec.RecPos = -1
        rec.PositionID = 0
        rec.InstrumentID = 0

        If Me.mReaderIndex IsNot Nothing Then

            If (recNum > -1) Then
                ' Entries have a fixed size, so entry number 3 starts at byte 48.
                Dim pos As Long = recNum * 16
                If Me.mReaderIndex.BaseStream.Position <> pos Then
                    Try
                        Me.mReaderIndex.BaseStream.Seek(pos, SeekOrigin.Begin)
                    Catch ex As Exception
                        ' A failed seek returns a fresh TradeFileIndex instead of the -1 defaults
                        ' set above.
                        Return New pmStruct.pmData.TradeFileIndex
                    End Try
                End If
            End If

            ' The read order must match the three writes in SaveTrade.
            rec.RecPos = mReaderIndex.ReadInt64
            rec.PositionID = mReaderIndex.ReadInt32
            rec.InstrumentID = mReaderIndex.ReadInt32

        End If

        Return rec

    End Function

    '''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''
    Public Function LoadTradeMemoryStreamBatch(ByVal begTrade As Integer, ByVal endTrade As Integer) As DataTable

        ' Builds a table that holds only the records numbered begTrade to endTrade, counting from
        ' 1 at the data stream's current position.
        Dim dtTrades As DataTable
        Dim drTrade As DataRow
        Dim theTrade As pmStruct.pmData.TradeRecord

        dtTrades = Me.DefineTradesTable()

        ' The loop relies on the empty record returned at the end of the stream having a
        ' TradeNumber of zero or less.
        theTrade = LoadTrade()
        Dim tradeCount As Integer = 0
        While theTrade.TradeNumber > 0
            tradeCount += 1
            ' Reading goes on past endTrade until an exit record or the end of the stream. With
            ' begTrade 3 and endTrade 5, records 3 to 5 become rows; records 6 onward are read and
            ' skipped, and the first exit among them stops the loop.
            If tradeCount > endTrade AndAlso theTrade.IsExit Then Exit While
            If tradeCount >= begTrade AndAlso tradeCount <= endTrade Then
                drTrade = dtTrades.NewRow
                drTrade("AnalysisID") = mAnalysisID
                drTrade("TradeNumber") = theTrade.TradeNumber
                With theTrade.TradeDate
                    ' The stored trade date is split into a date-only value and a TimeSerial
                    ' value, which carries only the time of day.
                    drTrade("TradeDate") = DateSerial(.Year, .Month, .Day)
                    drTrade("TradeTime") = TimeSerial(.Hour, .Minute, .Second)
                End With
                drTrade("SignalDate") = theTrade.SignalDate
                drTrade("Symbol") = theTrade.Symbol

                drTrade("InstrumentCategory") = theTrade.InstrumentCat
                drTrade("AssetClass") = theTrade.AssetClass

                drTrade("Type") = theTrade.TradeTypeDesc
                drTrade("Price") = theTrade.Price
                drTrade("Quantity") = theTrade.Contracts
                drTrade("Commissions") = theTrade.Commissions
                drTrade("Profit") = theTrade.Profit
                drTrade("PctProfit") = theTrade.PercentProfit
                drTrade("Bars") = theTrade.BarsInTrade
                drTrade("Strategy") = theTrade.StrategyName
                drTrade("SubStrategy") = theTrade.SubStrategy
                drTrade("WL") = theTrade.WinLoss
                drTrade("Efficiency") = theTrade.Efficiency
                drTrade("EntryEfficiency") = theTrade.EntryEfficiency
                drTrade("ExitEfficiency") = theTrade.ExitEfficiency
                drTrade("Drawdown") = theTrade.DrawDown
                drTrade("DrawdownPct") = theTrade.DrawdownPct
                drTrade("Runup") = theTrade.Runup
                drTrade("RunupPct") = theTrade.RunupPct
                drTrade("HighPrice") = theTrade.HighPrice
                drTrade("LowPrice") = theTrade.LowPrice
                drTrade("OpenPrice") = theTrade.OpenPrice
                drTrade("InstrumentID") = theTrade.InstrumentID
                ' The table column is a Double, so the Long tick count is widened here.
                drTrade("TimeInTrade") = theTrade.TimeInTrade.Ticks

                Dim dt As DateTime
                dt = theTrade.DrawdownDate
                ' A default DateTime, which is how SaveTrade writes an unset date, becomes a null
                ' cell instead of a real date.
                If dt = New DateTime Then
                    drTrade("DrawdownDate") = DBNull.Value
                Else
                    drTrade("DrawdownDate") = dt
                End If

                dt = theTrade.DrawdownPctDate
                If dt = New DateTime Then
                    drTrade("DrawdownPctDate") = DBNull.Value
                Else
                    drTrade("DrawdownPctDate") = dt
                End If

                dt = theTrade.RunupDate
                If dt = New DateTime Then
                    drTrade("RunupDate") = DBNull.Value
                Else
                    drTrade("RunupDate") = dt
                End If

                dt = theTrade.RunupPctDate
                If dt = New DateTime Then
                    drTrade("RunupPctDate") = DBNull.Value
                Else
                    drTrade("RunupPctDate") = dt
                End If

                Dim s As String = theTrade.MoneyManagementType
                ' Empty strings are also stored as nulls, so a consumer sees empty and missing
                ' values the same way.
                If (s = "") Then
                    drTrade("MoneyManagementStrategy") = DBNull.Value
                Else
                    drTrade("MoneyManagementStrategy") = s
                End If

                s = theTrade.MoneyManagement
                If (s = "") Then
                    drTrade("MoneyManagementInfo") = DBNull.Value
                Else
                    drTrade("MoneyManagementInfo") = s
                End If

                s = theTrade.Constraint
                If s = "" Then
                    drTrade("ConstraintInfo") = DBNull.Value
                Else
                    drTrade("ConstraintInfo") = s
                End If

                dtTrades.Rows.Add(drTrade)
            End If
            ' The next read happens at the end of the loop so that the While test sees each new
            ' record before it is counted.
            theTrade = LoadTrade()
        End While

        ' The logged count is the number of rows kept, not the number of records read.
        pmError.PexErrorLog.Write("Finished Loading Batch : " & Convert.ToString(dtTrades.Rows.Count))

        Return dtTrades

    End Function

    ''' <summary>
    ''' Derived from the index file size in Init, so it counts index entries, not data records.
    ''' </summary>
    Public Function NumberOfTradeRecords() As Integer
        Return mNumTradeRecords
    End Function

    ''' <summary>
    ''' Reads every record from the current data stream position into a new table, straight from the
    ''' stream and without LoadTrade. It ends on a -1 marker, on the end of the stream, or when a
    ''' row cannot be added. Here TradeTime keeps the full stored trade date and SignalDate is cut
    ''' to its date part, unlike the batch loader.
    ''' </summary>
    Public Function LoadTradeMemoryStream() As DataTable

        Dim dtTrades As DataTable

        dtTrades = Me.DefineTradesTable()

        Dim recCount As Integer = 0
        Try
            While True
                Dim msg As Integer = 0
                ' The row is made before the end check, so the row made on the last pass is never
                ' added.
                Dim drTrade As DataRow = dtTrades.NewRow

                msg = mReaderData.ReadInt32
                ' A -1 in the leading slot marks the end of the records.
                If msg = -1 Then Exit While

                recCount += 1

                Dim dblVal As Double = 0
                Dim iVal As Integer = 0

                ' The leading value, which SaveTrade writes as the analysis ID, fills the
                ' AnalysisID column here, unlike the batch loader, which uses mAnalysisID.
                drTrade("AnalysisID") = msg
                iVal = mReaderData.ReadInt32
                drTrade("TradeNumber") = iVal

                Dim dt As DateTime
                dt = DateTime.FromBinary(mReaderData.ReadInt64)
                drTrade("TradeDate") = DateSerial(dt.Year, dt.Month, dt.Day)
                drTrade("TradeTime") = DateTime.FromBinary(mReaderData.ReadInt64)
                dt = DateTime.FromBinary(mReaderData.ReadInt64)
                drTrade("SignalDate") = DateSerial(dt.Year, dt.Month, dt.Day)
                drTrade("Symbol") = mReaderData.ReadString

                drTrade("InstrumentCategory") = mReaderData.ReadInt32
                drTrade("AssetClass") = mReaderData.ReadInt32

                drTrade("Type") = mReaderData.ReadString
                drTrade("Price") = mReaderData.ReadDouble
                drTrade("Quantity") = mReaderData.ReadDouble

                dblVal = mReaderData.ReadDouble
                drTrade("Commissions") = dblVal

                dblVal = mReaderData.ReadDouble
                drTrade("Profit") = dblVal

                drTrade("PctProfit") = mReaderData.ReadDouble
                drTrade("Bars") = mReaderData.ReadInt32
                drTrade("Strategy") = mReaderData.ReadString
                drTrade("SubStrategy") = mReaderData.ReadString
                drTrade("WL") = mReaderData.ReadString
                drTrade("Efficiency") = mReaderData.ReadDouble
                drTrade("EntryEfficiency") = mReaderData.ReadDouble
                drTrade("ExitEfficiency") = mReaderData.ReadDouble

                dblVal = mReaderData.ReadDouble
                drTrade("Drawdown") = dblVal

                drTrade("DrawdownPct") = mReaderData.ReadDouble

                dblVal = mReaderData.ReadDouble
                drTrade("Runup") = dblVal

                drTrade("RunupPct") = mReaderData.ReadDouble
                drTrade("HighPrice") = mReaderData.ReadDouble
                drTrade("LowPrice") = mReaderData.ReadDouble
                drTrade("OpenPrice") = mReaderData.ReadDouble
                drTrade("InstrumentID") = mReaderData.ReadInt32
                ' Stays as the raw Double tick count; it is not turned into a TimeSpan.
                drTrade("TimeInTrade") = mReaderData.ReadDouble

                dt = DateTime.FromBinary(mReaderData.ReadInt64)
                If dt = New DateTime Then
                    drTrade("DrawdownDate") = DBNull.Value
                Else
                    drTrade("DrawdownDate") = dt
                End If

                dt = DateTime.FromBinary(mReaderData.ReadInt64)
                If dt = New DateTime Then
                    drTrade("DrawdownPctDate") = DBNull.Value
                Else
                    drTrade("DrawdownPctDate") = dt
                End If

                dt = DateTime.FromBinary(mReaderData.ReadInt64)
                If dt = New DateTime Then
                    drTrade("RunupDate") = DBNull.Value
                Else
                    drTrade("RunupDate") = dt
                End If

                dt = DateTime.FromBinary(mReaderData.ReadInt64)
                If dt = New DateTime Then
                    drTrade("RunupPctDate") = DBNull.Value
                Else
                    drTrade("RunupPctDate") = dt
                End If

                Dim s As String = mReaderData.ReadString

                If s = "" Then
                    drTrade("MoneyManagementStrategy") = DBNull.Value
                Else
                    drTrade("MoneyManagementStrategy") = s
                End If

                s = mReaderData.ReadString

                If s = "" Then
                    drTrade("MoneyManagementInfo") = DBNull.Value
                Else
                    drTrade("MoneyManagementInfo") = s
                End If

                s = mReaderData.ReadString

                If s = "" Then
                    drTrade("ConstraintInfo") = DBNull.Value
                Else
                    drTrade("ConstraintInfo") = s
                End If

                ' The group and strategy indexes are read only to move the stream past them; the
                ' table has no columns for them.
                If mFormat = dspAnalysisCfgHelper.FileFormat.FormatVersion2 Then
                    mReaderData.ReadInt32()  'group index
                    mReaderData.ReadInt32()  'strategy index
                ElseIf mFormat = dspAnalysisCfgHelper.FileFormat.FormatVersion3 Then
                    mReaderData.ReadInt32()  'group index
                    mReaderData.ReadInt32()  'strategy index
                    Dim dtlRollAmount As Double = mReaderData.ReadDouble()  ' roll amount
                    ' For formats before version 3 this cell stays null.
                    drTrade("RollAmount") = dtlRollAmount
                End If

                ' A row that the table rejects ends the loop quietly, and rows added before it are
                ' still returned.
                Try
                    dtTrades.Rows.Add(drTrade)
                Catch ex As Exception
                    Exit While
                End Try

            End While

        Catch ex As IO.EndOfStreamException
            ' Running past the last byte is the normal end when the file has no -1 marker, so it
            ' is only logged.
            pmError.PexErrorLog.Write("Finished reading TradeRecords : " & Convert.ToString(recCount))
        Catch ex As Exception
            ' Any other read error is logged and thrown again, so the caller gets no partial
            ' table.
            pmError.PexErrorLog.Write("dspAnalysis.loadTradeMemoryStream - Exception : " & ex.Message)
            Throw
        End Try

        Return dtTrades

    End Function


    Private Sub Init()

        mNumTradeRecords = 0
        ' The files are opened for reading only and share read and write access, so a
        ' dspTradesWriter or a second reader may hold the same file. A missing data file
        ' makes this throw.
        mReaderData = New BinaryReader(New FileStream(mDataStreamFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))

        If File.Exists(mIndexStreamFilePath) Then
            Dim indexDataInfo As New FileInfo(mIndexStreamFilePath)
            ' Each index entry is 16 bytes, so a 160-byte index gives 10 records.
            mNumTradeRecords = CInt(indexDataInfo.Length / 16)
            mReaderIndex = New BinaryReader(New FileStream(mIndexStreamFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        End If

    End Sub

    ''' <summary>
    ''' Both table loaders fill this column set by name, so a renamed column here has to be renamed
    ''' in both.
    ''' </summary>
    Private Function DefineTradesTable() As DataTable

        Dim dtTrades As DataTable

        dtTrades = New DataTable
        With dtTrades.Columns
            .Add("AnalysisID", GetType(Int32))
            .Add("TradeNumber", GetType(Int32))
            .Add("TradeDate", GetType(DateTime))             ' +Time
            .Add("TradeTime", GetType(DateTime))             ' Time
            .Add("SignalDate", GetType(DateTime))
            .Add("Symbol", GetType(String))
            .Add("InstrumentCategory", GetType(Int32))
            .Add("AssetClass", GetType(Int32))
            .Add("Type", GetType(String))
            .Add("Price", GetType(Double))
            .Add("Quantity", GetType(Double))
            .Add("Commissions", GetType(Double))
            .Add("Profit", GetType(Double))
            .Add("PctProfit", GetType(Double))
            .Add("Bars", GetType(Int32))
            .Add("Strategy", GetType(String))
            .Add("SubStrategy", GetType(String))
            .Add("WL", GetType(String))
            .Add("Efficiency", GetType(Double))
            .Add("EntryEfficiency", GetType(Double))
            .Add("ExitEfficiency", GetType(Double))
            .Add("Drawdown", GetType(Double))
            .Add("DrawdownPct", GetType(Double))
            .Add("Runup", GetType(Double))
            .Add("RunupPct", GetType(Double))
            .Add("HighPrice", GetType(Double))
            .Add("LowPrice", GetType(Double))
            .Add("OpenPrice", GetType(Double))
            .Add("InstrumentID", GetType(Int32))
            .Add("TimeInTrade", GetType(Double))
            .Add("DrawdownDate", GetType(DateTime))
            .Add("DrawdownPctDate", GetType(DateTime))
            .Add("RunupDate", GetType(DateTime))
            .Add("RunupPctDate", GetType(DateTime))
            .Add("MoneyManagementStrategy", GetType(String))
            .Add("MoneyManagementInfo", GetType(String))
            .Add("ConstraintInfo", GetType(String))
            .Add("RollAmount", GetType(Double))
        End With

        Return dtTrades

    End Function

    ''' <summary>
    ''' Both readers are closed whatever the value of disposing, and the flag makes later calls do
    ''' nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Close files stream
            '=================================
            If mReaderData IsNot Nothing Then
                mReaderData.Close()
                mReaderData = Nothing
            End If
            If mReaderIndex IsNot Nothing Then
                mReaderIndex.Close()
                mReaderIndex = Nothing
            End If
            '=================================
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' Appends trade records to a data file and, when an index path is set, a 16-byte index entry for
''' each record. Streams are opened in the constructor and held until Dispose.
''' </summary>
Public Class dspTradesWriter

    Implements IDisposable

    Private disposedValue As Boolean ' To detect redundant calls

    Private mDataStreamFilePath As String
    Private mIndexStreamFilePath As String
    Private mAnalysisID As Integer
    Private mExecutionID As Integer

    ''' <summary>
    ''' mWriteIndex stays Nothing when no index path is set, and SaveTrade then writes data only.
    ''' </summary>
    Private mWriteData As BinaryWriter
    Private mWriteIndex As BinaryWriter

    ''' <summary>
    ''' Always writes under the version 3 file names, so the records it writes should be saved with
    ''' useNewFormat True for the reader to detect the format right.
    ''' </summary>
    Public Sub New(theAnalysisID As Integer, theExecutionID As Integer, isWalkForwardOptRun As Boolean)

        mAnalysisID = theAnalysisID
        mExecutionID = theExecutionID

        mDataStreamFilePath = dspAnalysisCfgHelper.GenerateDataStreamName(theAnalysisID, theExecutionID,
                                                                          isWalkForwardOptRun,
                                                                          dspAnalysisCfgHelper.FileFormat.
                                                                              FormatVersion3)
        mIndexStreamFilePath = dspAnalysisCfgHelper.GenerateIndexStreamName(theAnalysisID, theExecutionID,
                                                                            isWalkForwardOptRun,
                                                                            dspAnalysisCfgHelper.FileFormat.
                                                                                FormatVersion3)

        CreateStreams()

    End Sub

    ''' <summary>
    ''' Writes to the given data file with no index file, because an empty index path makes
    ''' CreateStreams skip the index stream.
    ''' </summary>
    Public Sub New(theAnalysisID As Integer, theExecutionID As Integer, theDataStreamName As String)

        mAnalysisID = theAnalysisID
        mExecutionID = theExecutionID

        mDataStreamFilePath = theDataStreamName
        mIndexStreamFilePath = String.Empty

        CreateStreams()

    End Sub

    ''' <summary>
    ''' Writes one record at the end of the data file and returns the byte offset where it starts,
    ''' which is also stored in the index entry. With useNewFormat False the trailing group index,
    ''' strategy index and roll amount are left out, which gives the version 1 layout.
    ''' </summary>
    Public Function SaveTrade(ByVal tRec As pmStruct.pmData.TradeRecord, Optional useNewFormat As Boolean = True) _
        As Long


        Dim indexPos As Long = 0
        ' gets the index for the trade record.

        Try
            ' The position before any write is the record's start offset; if it cannot be read, 0
            ' is used and logged.
            indexPos = Me.mWriteData.BaseStream.Position
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspAnalysis.SaveTrade - Stream Access Error: " & ex.Message)
            pmError.PexErrorLog.Write("  Using default position 0")
        End Try

        ' This leading Int32 is what the reader checks for its -1 end marker, so an analysis ID of
        ' -1 would read as the end of the records.
        mWriteData.Write(mAnalysisID)
        mWriteData.Write(tRec.TradeNumber)
        With tRec.TradeDate
            ' The date-only value is written before the full trade date; LoadTrade takes the date
            ' from this one and the time from the next.
            Me.mWriteData.Write(DateSerial(.Year, .Month, .Day).ToBinary)
        End With
        Me.mWriteData.Write(tRec.TradeDate.ToBinary)
        Me.mWriteData.Write(tRec.SignalDate.ToBinary)
        Me.mWriteData.Write(tRec.Symbol)

        Me.mWriteData.Write(tRec.InstrumentCat)
        Me.mWriteData.Write(tRec.AssetClass)

        Me.mWriteData.Write(tRec.TradeTypeDesc)
        Me.mWriteData.Write(tRec.Price)

        Me.mWriteData.Write(tRec.Contracts)
        Me.mWriteData.Write(tRec.Commissions)
        Me.mWriteData.Write(tRec.Profit)
        Me.mWriteData.Write(tRec.PercentProfit)
        Me.mWriteData.Write(tRec.BarsInTrade)
        Me.mWriteData.Write(tRec.StrategyName)
        Me.mWriteData.Write(tRec.SubStrategy)
        Me.mWriteData.Write(tRec.WinLoss)
        Me.mWriteData.Write(tRec.Efficiency)
        Me.mWriteData.Write(tRec.EntryEfficiency)
        Me.mWriteData.Write(tRec.ExitEfficiency)
        Me.mWriteData.Write(tRec.DrawDown)
        Me.mWriteData.Write(tRec.DrawdownPct)
        Me.mWriteData.Write(tRec.Runup)
        Me.mWriteData.Write(tRec.RunupPct)
        Me.mWriteData.Write(tRec.HighPrice)
        Me.mWriteData.Write(tRec.LowPrice)
        Me.mWriteData.Write(tRec.OpenPrice)
        Me.mWriteData.Write(tRec.InstrumentID)
        ' Ticks are written as a Double, which both readers expect at this point.
        Me.mWriteData.Write(CDbl(tRec.TimeInTrade.Ticks))

        ' Unset dates are written as DateTime.MinValue, and the table loaders turn that value back
        ' into a null cell.
        If tRec.DrawdownDate = New DateTime Then
            ' Need to save a date value to update the date to min value when we read the data stream
            Me.mWriteData.Write(DateTime.MinValue.ToBinary)
        Else
            Me.mWriteData.Write(tRec.DrawdownDate.ToBinary)
        End If

        If tRec.DrawdownPctDate = New DateTime Then
            ' Need to save a date value to update the date to min value when we read the data stream
            Me.mWriteData.Write(DateTime.MinValue.ToBinary)
        Else
            Me.mWriteData.Write(tRec.DrawdownPctDate.ToBinary)
        End If

        If tRec.RunupDate = New DateTime Then
            ' Need to save a date value to update the date to min value when we read the data stream
            Me.mWriteData.Write(DateTime.MinValue.ToBinary)
        Else
            Me.mWriteData.Write(tRec.RunupDate.ToBinary)
        End If

        If tRec.RunupPctDate = New DateTime Then
            ' Need to save a date value to update the date to min value when we read the data stream
            Me.mWriteData.Write(DateTime.MinValue.ToBinary)
        Else
            Me.mWriteData.Write(tRec.RunupPctDate.ToBinary)
        End If

        Me.mWriteData.Write(tRec.MoneyManagementType)
        Me.mWriteData.Write(tRec.MoneyManagement)

        Me.mWriteData.Write(tRec.Constraint)

        ' The trailing fields decide which format the file holds, so a file's records should all
        ' be written with the same setting.
        If useNewFormat Then
            Me.mWriteData.Write(tRec.GroupIndex)
            Me.mWriteData.Write(tRec.StrategyIndex)
            Me.mWriteData.Write(tRec.RollAmount)
        End If

        ' The data is flushed before the index entry is written, so an index entry never points
        ' past the data that has reached the stream.
        mWriteData.Flush()

        ' The index entry is the record's Int64 start offset plus two Int32 values, 16 bytes in
        ' all, which is the size LoadTradeIdx and the reader's record count expect.
        If mWriteIndex IsNot Nothing Then
            mWriteIndex.Write(indexPos)
            mWriteIndex.Write(CInt(tRec.PositionID))
            mWriteIndex.Write(tRec.InstrumentID)
            mWriteIndex.Flush()
        End If

        Return indexPos

    End Function
    ''' <summary>
    ''' FileMode.Append creates a file that is missing and starts at its end, so the offsets
    ''' returned by SaveTrade carry on from records already in the file.
    ''' </summary>
    Private Sub CreateStreams(Optional isWalkForwardOptRun As Boolean = False)

        Dim fStrmData = New FileStream(mDataStreamFilePath, FileMode.Append)
        mWriteData = New BinaryWriter(fStrmData)

        If Not String.IsNullOrWhiteSpace(mIndexStreamFilePath) Then
            Dim fStrmIndex As New FileStream(mIndexStreamFilePath, FileMode.Append)
            mWriteIndex = New BinaryWriter(fStrmIndex)
        End If

    End Sub
    ''' <summary>
    ''' Closing the writers also closes their file streams; the fields are cleared so that nothing
    ''' can write after Close.
    ''' </summary>
    Private Sub Close()

        If mWriteData IsNot Nothing Then
            mWriteData.Close()
            mWriteData = Nothing
        End If

        If mWriteIndex IsNot Nothing Then
            mWriteIndex.Close()
            mWriteIndex = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The streams are closed only when called with disposing True, and the flag makes any later
    ''' call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
