' Stores and reads the roll rate records for one roll rate ID in a binary file named pm-<id>.rr in
' the DataFiles folder under the database directory, each record being a fixed 24 bytes. Writers
' either recreate the file with CreateRollRateFile or open it for appending, then add records with
' AppendRollRate; SaveRollRateFile does the whole rewrite in one call. Readers open the file
' read-only and use FindIndex, a binary search over record dates that assumes the file is sorted
' ascending, to turn dates into record indexes; GetRates then reads that span of records in one
' block. The fs, br and bw fields hold the single open file shared by these methods. FindIndex,
' GetRates and GetRollRatesForDateRange open the file themselves when none is open and close it
' again afterward. The public lookups turn a MissingItemException from FindIndex into -1, False or
' Nothing.
Imports pmStruct
Imports pmError
Imports pmDataSetProviders.dspExceptions
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Text

Public Class RollRateFactors
    Inherits Base
    ''' <summary>
    ''' FindIndex uses this to map a target date to a record: either the record with that same date
    ''' or the nearest record on the stated side of it. When several records share the target date,
    ''' the search can stop on any of them and steps at most one record from there.
    ''' </summary>
    Public Enum BarDateComparison
        EqualTo     '=
        LessThanOrEqualTo   '<=
        LessThan  '<
        GreaterThanOrEqualTo ' >=
        GreaterThan     '>
    End Enum

    ''' <summary>
    ''' Each record is an 8-byte date from DateTime.ToBinary followed by two 8-byte doubles, the
    ''' long rate and then the short rate, as AppendRollRate writes them; record n starts at byte n
    ''' * 24.
    ''' </summary>
    Private rollrateBarFileRecSize As Integer = 24
    Private fileDir As String = ""
    Private fileName As String = ""
    ''' <summary>
    ''' Used to build both the pm-&lt;id&gt;.rr file name and the debug log name RR&lt;id&gt;.txt;
    ''' it is set only by SetRollRateID.
    ''' </summary>
    Private mRollRateID As Integer = 0
    Private mStartDate As DateTime = DateTime.MinValue
    Private mEndDate As DateTime = DateTime.MaxValue
    ''' <summary>
    ''' Exposed by StartRollRateIdx and EndRollRateIdx; SetRollRateID resets both to -1 whenever the
    ''' object is pointed at another file.
    ''' </summary>
    Private mStart As Integer = -1
    Private mEnd As Integer = -1
    ''' <summary>
    ''' These hold the open file shared by the methods below. A Nothing fs is how FindIndex,
    ''' GetRates and GetRollRatesForDateRange know they must open the file themselves and close it
    ''' again before returning.
    ''' </summary>
    Private fs As FileStream = Nothing
    Private bw As BinaryWriter = Nothing
    Private br As BinaryReader = Nothing
    '--------------------------------------------------------------------------------------
    ' Description: Constructor
    '--------------------------------------------------------------------------------------
    Public Sub New()
        ' With this constructor fileName stays empty until RollDataExistsForDateRange or
        ' SaveRollRateFile sets an ID. Until then RollRateFileExists and OpenRollRateFile report
        ' False and CreateRollRateFile fails.
        fileDir = Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "DataFiles")
    End Sub
    '--------------------------------------------------------------------------------------
    ' Description: overloaded Constructor
    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iRRID As Integer)
        fileDir = Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "DataFiles")
        SetRollRateID(iRRID)
    End Sub

    Public ReadOnly Property StartRollRateIdx() As Integer
        Get
            Return mStart
        End Get
    End Property
    Public ReadOnly Property EndRollRateIdx() As Integer
        Get
            Return mEnd
        End Get
    End Property

    ''' <summary>
    ''' Starts the file over: any existing file for the current ID is deleted, the directory is
    ''' created if missing, and a writer is left open at byte 0 for AppendRollRate. Any exception,
    ''' such as an empty fileName or a locked file, is swallowed and returned only as False, with
    ''' nothing logged.
    ''' </summary>
    Public Function CreateRollRateFile() As Boolean
        CreateRollRateFile = True

        Try

            Dim finfo As New FileInfo(fileName)

            If Not finfo.Directory.Exists Then
                ' Create the directory
                finfo.Directory.Create()
            End If

            If finfo.Exists Then
                'this trashes the file and recreates it
                finfo.Delete()
            End If

            fs = New FileStream(fileName, FileMode.Create)
            bw = New BinaryWriter(fs, Encoding.UTF8)
            br = Nothing
        Catch ex As Exception
            CreateRollRateFile = False
        End Try
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: name of the file with rollrate data
    '--------------------------------------------------------------------------------------
    Public ReadOnly Property RollRateFileName() As String
        Get
            Return fileName
        End Get
    End Property
    '--------------------------------------------------------------------------------------
    ' Description: function checks if file with rollrate data exist 
    '--------------------------------------------------------------------------------------
    Public Function RollRateFileExists() As Boolean
        Return File.Exists(fileName)
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: open file with rollrate data
    '--------------------------------------------------------------------------------------
    Public Function OpenRollRateFile(ByVal bReadOnly As Boolean) As Boolean

        ' Only one of br and bw is set. Lookups and reads need br, appends need bw, which writes
        ' after the last record.
        OpenRollRateFile = True

        ' A missing file is reported as False without logging, unlike an open that throws.
        If Not File.Exists(fileName) Then
            OpenRollRateFile = False
            Return OpenRollRateFile
        End If

        Try

            fs = New FileStream(fileName, FileMode.Open)
            If bReadOnly Then
                br = New BinaryReader(fs, Encoding.UTF8)
                bw = Nothing
            Else
                ' Positioning at the end makes AppendRollRate add records after the last one.
                ' Appended dates must therefore not be earlier than those already stored, or the
                ' binary search in FindIndex gives wrong indexes.
                fs.Seek(0, SeekOrigin.End)
                bw = New BinaryWriter(fs, Encoding.UTF8)
                br = Nothing
            End If

        Catch ex As Exception
            ' The failure is logged and the caller only sees False; the fields may be left partly
            ' set.
            PexErrorLog.Write("Error Opening RollRate File (" & fileName & "): " & ex.Message)
            OpenRollRateFile = False
        End Try
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: close file
    '--------------------------------------------------------------------------------------
    Public Sub CloseRollRateFile()
        ' Closing the reader or writer before the stream, and setting each field to Nothing, is
        ' what lets the fs Is Nothing checks elsewhere treat the file as closed. Calling this when
        ' nothing is open does nothing.
        If bw IsNot Nothing Then
            bw.Close()
            bw = Nothing
        End If
        If br IsNot Nothing Then
            br.Close()
            br = Nothing
        End If
        If fs IsNot Nothing Then
            fs.Close()
            fs = Nothing
        End If
    End Sub
	''' <summary>
	''' When disposing, this closes the writer and the stream if they are still set; the fields
	''' themselves are left as they are.
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If bw IsNot Nothing Then bw.Close()
			If fs IsNot Nothing Then fs.Close()
		End If
		MyBase.Dispose(disposing)
	End Sub
	'--------------------------------------------------------------------------------------
	' Description: Append one rollrate data to file
	'--------------------------------------------------------------------------------------
	Public Sub AppendRollRate(ByVal rrRec As pmData.RollRateRecord)
        ' Needs bw from CreateRollRateFile or OpenRollRateFile(False). Writes the layout that
        ' ReadRollRateRecord and FindIndex read back; ToBinary keeps the DateTime Kind, and the
        ' flush pushes each whole record to the file at once.
        bw.Write(rrRec.RateDate.ToBinary)
        bw.Write(rrRec.LongRate)
        bw.Write(rrRec.ShortRate)
        bw.Flush()
    End Sub
    '--------------------------------------------------------------------------------------
    ' Description: Delete file with rollrate data 
    '--------------------------------------------------------------------------------------
    Public Sub Delete(ByVal RollRateID As Integer)

        ' Builds the same path as SetRollRateID but leaves fileName, mRollRateID and any open
        ' stream unchanged; a missing file is not an error.
        Dim sFileName As String = Path.Combine( _
            fileDir, _
            "pm-" & CStr(RollRateID) & ".rr")
        If File.Exists(sFileName) Then
            File.Delete(sFileName)
        End If
    End Sub
    '--------------------------------------------------------------------------------------
    ' Description: Checks whether data for specific date range for rollrate exists
    '--------------------------------------------------------------------------------------
    Public Function RollDataExistsForDateRange(ByVal rrID As Integer, ByVal startDate As Date, ByVal endDate As Date) As Boolean
        ' Open the roll rate if not set
        SetRollRateID(rrID)
        ' The two FindIndex results are discarded; only whether they throw matters. The start
        ' lookup throws when every record is later than startDate, the end lookup throws when
        ' every record is before endDate's day, and reading an empty file throws too. Each of
        ' these gives False, and the file is closed in Finally either way.
        If Not OpenRollRateFile(True) Then
            Return False
        End If
        Try
            Dim dateFound As Date = Date.MinValue
            ' find the index of the start date
            FindIndex(startDate, BarDateComparison.LessThan, dateFound)
            ' find the index of the end date
            FindIndex(endDate.Date, BarDateComparison.GreaterThanOrEqualTo, dateFound)
        Catch ex As Exception
            Return False
        Finally
            CloseRollRateFile()
        End Try

        Return True
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: set file for rollrate
    '--------------------------------------------------------------------------------------
    Private Sub SetRollRateID(ByVal iRollRateID As Integer)
        mRollRateID = iRollRateID
        ' Changing the ID only recomputes the path and resets the indexes; a stream that is
        ' already open stays on the previous file until it is closed.
        fileName = Path.Combine( _
            fileDir, _
            "pm-" & CStr(mRollRateID) & ".rr")
        mStart = -1
        mEnd = -1
    End Sub
    '--------------------------------------------------------------------------------------
    ' Description: find index of rollrate based on the inDate
    '--------------------------------------------------------------------------------------
    Private Function FindIndex(ByVal inDate As Date, ByVal comparisonOperator As BarDateComparison, ByRef rateDateFound As Date) As Integer

        ' Binary search over record dates that returns the index of the record related to inDate
        ' by comparisonOperator and puts that record's date in rateDateFound. Throws
        ' MissingItemException when no record qualifies, and returns 0 without searching if the
        ' file cannot be opened.
        Dim iFrom As Long = 0
        Dim iTo As Long = 0
        Dim iCurRec As Long = 0 ' the current record to be checked
        Dim curDate As Date = Date.MinValue
        Dim bClosedFileAtEnd As Boolean = False
        Dim bFoundRecord As Boolean = False

        ' If no file is open, this opens it read-only and closes it again before each return and
        ' before each MissingItemException it throws.
        If fs Is Nothing Then
            If Not OpenRollRateFile(True) Then
                Return 0
            Else
                bClosedFileAtEnd = True
            End If
        End If

        ' Saved so that the final return can put the stream back where the caller left it.
        Dim currentPosition As Long = fs.Position

        ' Index of the last record: a 240-byte file holds 10 records, so iTo is 9. An empty file
        ' gives -1, and the reads of the first and last records below then throw.
        iTo = CLng(fs.Length / rollrateBarFileRecSize) - 1

        ' Try the first record
        fs.Seek(iFrom * rollrateBarFileRecSize, SeekOrigin.Begin)
        Dim firstRecordBarDate As DateTime = Date.FromBinary(br.ReadInt64)

        ' Try the last record
        fs.Seek(iTo * rollrateBarFileRecSize, SeekOrigin.Begin)
        Dim lastRecordBarDate As DateTime = Date.FromBinary(br.ReadInt64)

        ' Shortcut when the answer is an end record: for the greater-than cases the first record
        ' may already qualify, and for the less-than cases the last one may, so no search is
        ' needed.
        Select Case comparisonOperator
            Case BarDateComparison.GreaterThanOrEqualTo
                If firstRecordBarDate >= inDate Then
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    rateDateFound = firstRecordBarDate
                    Return iFrom
                End If
            Case BarDateComparison.GreaterThan
                If firstRecordBarDate > inDate Then
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    rateDateFound = firstRecordBarDate
                    Return iFrom
                End If
            Case BarDateComparison.LessThanOrEqualTo
                If lastRecordBarDate <= inDate Then
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    rateDateFound = lastRecordBarDate
                    Return iTo
                End If
            Case BarDateComparison.LessThan
                If lastRecordBarDate < inDate Then
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    rateDateFound = lastRecordBarDate
                    Return iTo
                End If
            Case BarDateComparison.EqualTo
                If firstRecordBarDate = inDate Then
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    rateDateFound = firstRecordBarDate
                    Return iFrom
                ElseIf lastRecordBarDate = inDate Then
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    rateDateFound = lastRecordBarDate
                    Return iTo
                End If
        End Select

        fs.Seek(iFrom, SeekOrigin.Begin)
        While iFrom <= iTo
            ' The midpoint uses floating division and CInt, which rounds halves to even: (0 + 9) /
            ' 2 = 4.5 gives 4, and (0 + 3) / 2 = 1.5 gives 2.
            iCurRec = CInt((iFrom + iTo) / 2)
            ' If the midpoint lies past the end, curDate keeps the last date read.
            If (iCurRec * rollrateBarFileRecSize) < fs.Length Then
                curDate = GetBarDateFromFile(iCurRec)
            End If
            If curDate > inDate Then
                iTo = iCurRec - 1
            ElseIf curDate < inDate Then
                iFrom = iCurRec + 1
            Else
                bFoundRecord = True
                ' On an exact match, EqualTo and LessThanOrEqualTo keep the record, and so does
                ' GreaterThanOrEqualTo through Case Else. LessThan steps back one record but stays
                ' at 0 when the match is the first record. GreaterThan steps forward one, and the
                ' range check below rejects that step if it runs past the end.
                Select Case comparisonOperator
                    Case BarDateComparison.EqualTo
                        Exit While
                    Case BarDateComparison.LessThanOrEqualTo
                        Exit While
                    Case BarDateComparison.LessThan
                        iCurRec = iCurRec - 1
                        If iCurRec >= 0 Then
                            Exit While
                        Else
                            iCurRec = 0
                            Exit While
                        End If
                    Case BarDateComparison.GreaterThan
                        iCurRec = iCurRec + 1
                        Exit While
                    Case Else
                        Exit While
                End Select
            End If
        End While

        ' With no exact match, curDate is the last record probed, a neighbour of where inDate
        ' would fall, and one step fixes the side. With records on days 1, 3, 5 and 7 and inDate
        ' on day 4, the probes land on 5, 1 and 3, so curDate is day 3. LessThanOrEqualTo keeps
        ' index 1, while GreaterThanOrEqualTo moves to index 2, day 5. EqualTo has no neighbour to
        ' accept, so it throws.
        If Not bFoundRecord Then
            Select Case comparisonOperator
                Case BarDateComparison.LessThanOrEqualTo, BarDateComparison.LessThan
                    If inDate < curDate Then
                        iCurRec = iCurRec - 1
                    End If
                Case BarDateComparison.GreaterThanOrEqualTo, BarDateComparison.GreaterThan
                    If inDate > curDate Then
                        iCurRec = iCurRec + 1
                    End If
                Case Else
                    If bClosedFileAtEnd Then CloseRollRateFile()
                    Throw New dspExceptions.MissingItemException(MissingItemException.MissingItemType.RollRate, "")
            End Select
        End If
        ' An index of -1, or one at the record count, means no record lies on the required side of
        ' inDate; a file this call opened is closed before throwing.
        If iCurRec < 0 OrElse (iCurRec * rollrateBarFileRecSize) >= fs.Length Then
            If bClosedFileAtEnd Then CloseRollRateFile()
            Throw New dspExceptions.MissingItemException(MissingItemException.MissingItemType.RollRate, "")
        End If

        rateDateFound = GetBarDateFromFile(iCurRec)

        fs.Seek(currentPosition, SeekOrigin.Begin)

        If bClosedFileAtEnd Then
            CloseRollRateFile()
        End If

        Return iCurRec
    End Function
    ''' <summary>
    ''' Variant of the search without the comparison enum. matchLowestTime picks the first or last
    ''' of a run of records dated exactly inDate, and matchLowestDate picks the record before or
    ''' after inDate when none matches. It never throws MissingItemException, and it returns 0 if
    ''' the file cannot be opened.
    ''' </summary>
    Private Function FindIndex(ByVal inDate As Date, ByVal matchLowestDate As Boolean, _
      ByVal matchLowestTime As Boolean, ByRef rateDateFound As Date) As Integer
        Dim iFrom As Long = 0
        Dim iTo As Long = 0
        Dim iCurRec As Long = 0 ' the current record to be checked
        Dim curDate As Date = Date.MinValue
        Dim bClosedFileAtEnd As Boolean = False

        If fs Is Nothing Then
            If Not OpenRollRateFile(True) Then
                Return 0
            Else
                bClosedFileAtEnd = True
            End If
        End If

        Dim currentPosition As Long = fs.Position

        ' Unlike the other overload, this is the record count, one past the last index, so a probe
        ' can land on that index; the length check below then skips the read and curDate keeps its
        ' previous value.
        iTo = (fs.Length / rollrateBarFileRecSize)

        fs.Seek(iFrom, SeekOrigin.Begin)
        While iFrom <= iTo
            iCurRec = CInt((iFrom + iTo) / 2)
            If (iCurRec * rollrateBarFileRecSize) < fs.Length Then
                curDate = GetBarDateFromFile(iCurRec)
            End If
            If curDate > inDate Then
                iTo = iCurRec - 1
            ElseIf curDate < inDate Then
                iFrom = iCurRec + 1
            Else
                ' Walks back over equal dates to the first record of the run. With records on days
                ' 1, 2, 2, 2 and 3 and inDate on day 2, the search hits index 2; the walk reads
                ' index 1 and then index 0 (day 1), and returns 1. Stepping before index 0 returns
                ' 0.
                If matchLowestTime Then
                    While curDate = inDate
                        iCurRec = iCurRec - 1
                        If iCurRec >= 0 Then
                            curDate = GetBarDateFromFile(iCurRec)
                        Else
                            rateDateFound = GetBarDateFromFile(iCurRec + 1)
                            If bClosedFileAtEnd Then
                                CloseRollRateFile()
                            End If
                            Return iCurRec + 1
                        End If
                    End While
                    rateDateFound = GetBarDateFromFile(iCurRec + 1)
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    Return iCurRec + 1
                Else
                    ' Walks forward to the last record of the run, stopping at the last record in
                    ' the file.
                    While curDate = inDate
                        iCurRec = iCurRec + 1
                        If iCurRec * rollrateBarFileRecSize < fs.Length Then
                            curDate = GetBarDateFromFile(iCurRec)
                        Else
                            rateDateFound = GetBarDateFromFile(iCurRec - 1)
                            If bClosedFileAtEnd Then
                                CloseRollRateFile()
                            End If
                            Return iCurRec - 1
                        End If
                    End While
                    rateDateFound = GetBarDateFromFile(iCurRec - 1)
                    If bClosedFileAtEnd Then
                        CloseRollRateFile()
                    End If
                    Return iCurRec - 1
                End If
            End If
        End While
        ' With no exact match, this steps from the last probed record to its neighbour on the
        ' requested side.
        If matchLowestDate Then
            If inDate < curDate Then iCurRec = iCurRec - 1
        Else
            If inDate > curDate Then iCurRec = iCurRec + 1
        End If
        ' An index equal to the record count, reached when inDate is after every record and
        ' matchLowestDate is False, is pulled back to the last record.
        If iCurRec * rollrateBarFileRecSize = fs.Length Then iCurRec = iCurRec - 1
        rateDateFound = GetBarDateFromFile(iCurRec)

        fs.Seek(currentPosition, SeekOrigin.Begin)
        If bClosedFileAtEnd Then
            CloseRollRateFile()
        End If
        Return iCurRec
    End Function

    ''' <summary>
    ''' Needs br, so the file must be open read-only. It leaves the stream 8 bytes into record
    ''' iRecNo, so callers that care about the position must restore it, as FindIndex does.
    ''' </summary>
    Private Function GetBarDateFromFile(ByVal iRecNo As Long) As DateTime
        fs.Seek(iRecNo * rollrateBarFileRecSize, SeekOrigin.Begin)
        Return Date.FromBinary(br.ReadInt64)
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: read record from file
    '--------------------------------------------------------------------------------------
    Private Function ReadRollRateRecord(ByRef br As BinaryReader) As pmData.RollRateRecord
        ' Reads the 24 bytes of one record in the order AppendRollRate writes them, using whatever
        ' reader it is given; GetRates passes a reader over an in-memory copy.
        Dim rrRec As New pmData.RollRateRecord
        rrRec.RateDate = Date.FromBinary(br.ReadInt64)
        rrRec.LongRate = br.ReadDouble
        rrRec.ShortRate = br.ReadDouble
        Return rrRec
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: function saves rollrate to file
    '--------------------------------------------------------------------------------------
    Private Sub SaveRollRateFile(ByVal RollRateID As Integer, ByRef rrRecs As List(Of pmData.RollRateRecord))
        ' Replaces the whole file for RollRateID with rrRecs: any open file is closed, the ID is
        ' switched, the old file is deleted and recreated, the records are written in list order,
        ' and the file is closed. The list must already be sorted by date ascending, because
        ' FindIndex searches the file as written. Throws if the file cannot be created.
        If fs IsNot Nothing Then
            CloseRollRateFile()
        End If

        SetRollRateID(RollRateID)

        If Not CreateRollRateFile() Then
            Throw New Exception("Cannot create RollRate file - " & fileName)
        End If

        For Each rr As pmData.RollRateRecord In rrRecs
            AppendRollRate(rr)
        Next

        CloseRollRateFile()

    End Sub

    '-------------------------------------------------------------------------------------
    Public Function GetRollRatesForDateRange(ByVal startDate As Date, ByVal endDate As Date) As pmData.RollRateRecord()
        ' Returns the records from the one before the first record dated on or after startDate up
        ' to the last record before endDate, so endDate is exclusive. Returns Nothing when the
        ' file cannot be opened or a lookup throws. A file the caller opened is left open.
        Dim rateStart As Integer = 0
        Dim rateEnd As Integer = 0
        Dim openedFile As Boolean = False

        If fs Is Nothing Then
            openedFile = True
            If Not OpenRollRateFile(True) Then
                Return Nothing
            End If
        End If

        Try
            Dim foundDate As Date = Date.MinValue
            rateStart = FindIndex(startDate, BarDateComparison.GreaterThanOrEqualTo, foundDate)
            rateEnd = FindIndex(endDate, BarDateComparison.LessThan, foundDate)
        Catch ex As Exception
            If openedFile Then CloseRollRateFile()
            Return Nothing
        End Try

        ' This happens when no record lies in the range: with records on days 1 and 5, a start on
        ' day 2 and an end on day 4 give rateStart 1 and rateEnd 0.
        If rateStart > rateEnd Then
            If openedFile Then CloseRollRateFile()
            Return Nothing
        Else
            ' One record before the range is included. With records on days 1 to 10 at indexes 0
            ' to 9, startDate day 4 and endDate day 8 give rateStart 3 and rateEnd 6; rateStart
            ' then moves to 2, so days 3 to 7 come back.
            If rateStart > 0 Then
                rateStart = rateStart - 1
            End If
            Dim rates As pmData.RollRateRecord() = GetRates(rateStart, rateEnd)
            If openedFile Then
                CloseRollRateFile()
            End If
            Return rates
        End If

    End Function
    '--------------------------------------------------------------------------------------
    ' Description: Get rollrate from file
    '--------------------------------------------------------------------------------------
    Public Function GetAllBars() As pmData.RollRateRecord()
        If fs Is Nothing Then
            If Not OpenRollRateFile(True) Then
                Return Nothing
            End If
        End If

        ' The record count comes from the file length; a 240-byte file gives 10 and then
        ' GetRates(0, 9). The file is closed even if the caller had opened it, and GetRates
        ' reopens it read-only. An empty file yields an empty array.
        Dim rateEnd As Integer = fs.Length / rollrateBarFileRecSize
        CloseRollRateFile()
        Return GetRates(0, rateEnd - 1)
    End Function
'--------------------------------------------------------------------------------------
' Description: Get rollrate from file
'--------------------------------------------------------------------------------------
    Private Function GetRates(ByVal iStart As Integer, ByVal iEnd As Integer) As pmData.RollRateRecord()
        ' Reads records iStart to iEnd inclusive in one block. The array holds iEnd - iStart + 1
        ' entries and the buffer that many times 24 bytes, so iStart 2 and iEnd 6 read 120 bytes
        ' from byte 48. Both indexes must lie within the file; if no file is open, this opens and
        ' closes it itself.
        Dim rr() As pmData.RollRateRecord = Nothing
        Dim bClosedFileAtEnd As Boolean = False
        If fs Is Nothing Then
            bClosedFileAtEnd = True
            If Not OpenRollRateFile(True) Then
                Return Nothing
            End If
        End If
        ReDim rr(iEnd - iStart)

        Dim bytes As Byte() = New Byte(((iEnd - iStart + 1) * rollrateBarFileRecSize) - 1) {}
        fs.Seek(CLng(iStart * rollrateBarFileRecSize), SeekOrigin.Begin)
        fs.Read(bytes, 0, (iEnd - iStart + 1) * rollrateBarFileRecSize)

        ' The debug log RR<id>.txt is cleared on every call. When debug logging is on, each record
        ' adds one tab-separated line holding its date, long rate and short rate.
        Dim rollRateLogName As String = "RR" + mRollRateID.ToString + ".txt"
        PexErrorLog.ClearLog(Nothing, rollRateLogName)
        Dim rollRateLine As New List(Of String)
		' Records are parsed from the in-memory copy by a local reader that hides the br field, so
		' the file stream is not read again here.
		Using ms As New MemoryStream(bytes)
			Using br As New BinaryReader(ms)
                Dim i As Integer = 0
				ms.Seek(0, SeekOrigin.Begin)
				For j As Integer = iStart To iEnd
                    rr(i) = ReadRollRateRecord(br)
                    If dspLogCfg.DebugLogsEnabled Then
                        rollRateLine.Clear()
                        rollRateLine.Add(rr(i).RateDate.ToString("MM/dd/yyyy"))
                        rollRateLine.Add(rr(i).LongRate.ToString)
                        rollRateLine.Add(rr(i).ShortRate.ToString)
                        PexErrorLog.WriteTabbedData(rollRateLine, rollRateLogName)
                    End If
                    i = i + 1
                Next
            End Using
        End Using

        If bClosedFileAtEnd Then
            CloseRollRateFile()
        End If

        Return rr
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: returns first record index of rollrate data used for further calculation
    '--------------------------------------------------------------------------------------
    Public Function GetRollRateFileStartIdx(ByVal dStartDate As Date, ByVal requiredbars As Integer, ByVal bFirstBarMustPreceedStart As Boolean, ByRef dFirstBarDate As Date) As Integer
        ' Returns the start record index and gives its date through dFirstBarDate. Returns -1 with
        ' Date.MinValue when FindIndex throws, for example when no record lies on the required
        ' side of dStartDate.
        Dim iStartRate As Integer = 0
        Try
            If bFirstBarMustPreceedStart Then
                'find a date that is less than or equal to the start date  ;
                'why the start date? The starting date shouldn't change.  ;
                iStartRate = FindIndex(dStartDate, BarDateComparison.LessThanOrEqualTo, dFirstBarDate)
            Else
                'the starting bar must have a dBarDate >= the start date ;
                'this bar will move the starting date forward as the loading progresses;
                iStartRate = FindIndex(dStartDate, BarDateComparison.GreaterThanOrEqualTo, dFirstBarDate)
            End If

        Catch Ex As Exception
            dFirstBarDate = Date.MinValue
            Return -1
        End Try
        Return iStartRate
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: returns last record index of rollrate data used for further calculation
    '--------------------------------------------------------------------------------------
    Public Function GetRollRateFileEndIdx(ByVal dEndDate As Date, ByRef dLastBarDate As Date) As Integer
        Dim iEndRate As Integer = 0
        Try
            ' Searching below the next midnight finds the last record on or before dEndDate's day,
            ' whatever its time. An end time of 14:30 becomes midnight of the following day, so a
            ' record at 18:00 on the same day still counts.
            iEndRate = FindIndex(dEndDate.Date.AddDays(1), BarDateComparison.LessThan, dLastBarDate)
            ' Index 0 is treated as no usable data, as is a failed open, which also returns 0. So
            ' a file whose only record up to the end date is its first record also gives -1.
            If iEndRate = 0 Then
                dLastBarDate = Date.MinValue
                Return -1
            End If
            'the last bar date is the first bar we came to with a rate date <= end date

        Catch Ex As Exception
            dLastBarDate = Date.MinValue
            Return -1
        End Try
        Return iEndRate
    End Function
    '--------------------------------------------------------------------------------------
    ' Description: Returns bar index for certain date
    '--------------------------------------------------------------------------------------
    Public Function GetEffectiveBarIdxForDate(ByVal dDate As Date, ByVal iStartingRecNumber As Integer) As Integer
        Dim iEndRate As Integer = 0
        Dim foundDate As Date = Date.MinValue

        Try
            ' Looks up the last record dated on or before dDate; failure gives -1.
            iEndRate = FindIndex(dDate, BarDateComparison.LessThanOrEqualTo, foundDate)
        Catch Ex As Exception
            Return -1
        End Try
        If foundDate > dDate Then Return -1
        ' Counts the records from iStartingRecNumber through the found one inclusive: a starting
        ' record of 3 and a found index of 7 give 5.
        Return iEndRate - iStartingRecNumber + 1
    End Function
End Class
