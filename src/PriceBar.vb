Imports pmStruct.pmData
Imports pmError

Public Class PriceBar
  Inherits Base

  ''' <summary>
  ''' Record n starts at byte n * 56; a 560-byte file holds records 0 to 9. Every reader and writer
  ''' here must keep this field order.
  ''' </summary>
  Private priceBarFileRecSize As Integer = 8 * 7   'Date (8 bytes), Open, High, Low, Close, Vol, OI (8 bytes each)
  Private fileDir As String = ""
  Private fileName As String = ""
  Private liveFileDir As String = ""
  Private liveFileName As String = ""
  Private mPriceID As Integer = 0
  Private mStartDate As DateTime = DateTime.MinValue
  Private mEndDate As DateTime = DateTime.MaxValue
  Private mStart As Integer = -1
  Private mEnd As Integer = -1

  Private mFileStream As IO.FileStream = Nothing
  Private mBinaryWriter As IO.BinaryWriter = Nothing
  Private mBinearyReader As IO.BinaryReader = Nothing

  ''' <summary>
  ''' Without a price ID, fileName stays empty; only members that take an ID, such as
  ''' GetPriceFileDateRange, point the object at a file.
  ''' </summary>
  Public Sub New()
    fileDir = IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, "DataFiles")
  End Sub

  Public Sub New(ByVal iPriceID As Integer, ByVal StartDate As DateTime, ByVal EndDate As DateTime)
    fileDir = IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, "DataFiles")
    SetPriceID(iPriceID)
    Dim dummyDate As DateTime = DateTime.MinValue
    ' A DateTime compared with Nothing is tested against DateTime.MinValue, so passing MinValue
    ' skips the lookup and leaves mStart at -1 for GetDates to resolve.
    If StartDate <> Nothing Then
      mStartDate = StartDate
      ' Start resolves to the first bar with its timestamp and end to the last, so the range takes
      ' in every bar on both edge timestamps.
      mStart = FindIndex(mStartDate, False, True, dummyDate)
    End If
    If EndDate <> Nothing Then
      mEndDate = EndDate
      mEnd = FindIndex(mEndDate, True, False, dummyDate)
    End If
  End Sub

  Public Sub New(ByVal iPriceID As Integer,
                 ByVal StartDate As DateTime,
                 ByVal EndDate As DateTime,
                 ByVal EnsureLowerStartDates As Boolean)
    fileDir = IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, "DataFiles")
    SetPriceID(iPriceID)
    Dim dummyDate As DateTime = DateTime.MinValue
    If StartDate <> Nothing Then
      mStartDate = StartDate
      ' With EnsureLowerStartDates True, a start date without an exact bar steps back toward the
      ' earlier bar rather than forward.
      mStart = FindIndex(mStartDate, EnsureLowerStartDates, True, dummyDate)
    End If
    If EndDate <> Nothing Then
      mEndDate = EndDate
      mEnd = FindIndex(mEndDate, True, False, dummyDate)
    End If
  End Sub

  Public Sub New(ByVal iPriceID As Integer)
    fileDir = IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, "DataFiles")
    SetPriceID(iPriceID)
  End Sub

  Public Sub New(ByVal iPriceID As Integer, ByVal livePricePath As String)
    fileDir = IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, "DataFiles")
    SetPriceID(iPriceID)
    SetLivePriceFile(livePricePath)
  End Sub

  Public ReadOnly Property StartPriceIdx() As Integer
    Get
      Return mStart
    End Get
  End Property

  Public ReadOnly Property EndPriceIdx() As Integer
    Get
      Return mEnd
    End Get
  End Property

  ''' <summary>
  ''' FileMode.Create empties an existing file for this price ID. Any failure returns False rather
  ''' than throwing.
  ''' </summary>
  Public Function CreatePriceFile() As Boolean
    Dim bSuccess As Boolean = True
    Try
      Dim fi As IO.FileInfo = New IO.FileInfo(fileName)
      ' Creating the folder lets the first file in a new data directory be written.
      If fi.Directory.Exists = False Then
        fi.Directory.Create()
      End If
      mFileStream = New IO.FileStream(fileName, IO.FileMode.Create)
      ' The encoding only affects strings; every field written is Int64 or Double, so each record
      ' stays exactly 56 bytes.
      mBinaryWriter = New IO.BinaryWriter(mFileStream, System.Text.Encoding.UTF8)
      mBinearyReader = Nothing
    Catch ex As Exception
      bSuccess = False
    End Try
    Return bSuccess
  End Function

  Public ReadOnly Property PriceFileName() As String
    Get
      Return fileName
    End Get
  End Property

  Public ReadOnly Property LivePriceFileName() As String
    Get
      Return liveFileName
    End Get
  End Property

  Public Function PriceFileExists() As Boolean
    Return System.IO.File.Exists(fileName)
  End Function

  ''' <summary>
  ''' Read-only mode creates only the reader that FindIndex and GetBarDateFromFile need; write mode
  ''' creates only the writer used by AppendBar, placed after the last record.
  ''' </summary>
  Public Function OpenPriceFile(ByVal bReadOnly As Boolean) As Boolean
    If System.IO.File.Exists(fileName) = False Then
      Return False
    End If
    Try
      ' Any stream already held is closed first so this object does not hold the file twice.
      If Not mFileStream Is Nothing Then
        mFileStream.Close()
      End If
      If bReadOnly = True Then
        mBinaryWriter = Nothing
        mFileStream = New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
        mBinearyReader = New IO.BinaryReader(mFileStream, System.Text.Encoding.UTF8)
      Else
        mBinearyReader = Nothing
        mFileStream = New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.ReadWrite)
        mFileStream.Seek(0, IO.SeekOrigin.End)
        mBinaryWriter = New IO.BinaryWriter(mFileStream, System.Text.Encoding.UTF8)
      End If
      Return True
    Catch ex As Exception
      PexErrorLog.Write("Error Opening Price File (" & fileName & "): " & ex.Message)
      Return False
    End Try
  End Function

  Public Sub ClosePriceFile()
    If Not mBinaryWriter Is Nothing Then
      mBinaryWriter.Close()
      mBinaryWriter = Nothing
    End If
    If Not mBinearyReader Is Nothing Then
      mBinearyReader.Close()
      mBinearyReader = Nothing
    End If
    If Not mFileStream Is Nothing Then
      mFileStream.Close()
      mFileStream = Nothing
    End If
  End Sub

  Public Function OpenLivePriceFile(ByVal bReadOnly As Boolean) As Boolean
    Dim bSuccess As Boolean = True
    If System.IO.File.Exists(liveFileName) = False Then
      Return False
    End If
    Try
      mFileStream = New IO.FileStream(liveFileName, IO.FileMode.Open)
      If bReadOnly = True Then
        mBinearyReader = New IO.BinaryReader(mFileStream, System.Text.Encoding.UTF8)
        mBinaryWriter = Nothing
      Else
        mBinaryWriter = New IO.BinaryWriter(mFileStream, System.Text.Encoding.UTF8)
        mBinearyReader = Nothing
      End If
    Catch ex As Exception
      bSuccess = False
    End Try
    Return bSuccess
  End Function

  Public Sub CloseLivePriceFile()
    If Not mBinaryWriter Is Nothing Then
      mBinaryWriter.Close()
      mBinaryWriter = Nothing
    End If
    If Not mBinearyReader Is Nothing Then
      mBinearyReader.Close()
      mBinearyReader = Nothing
    End If
    If Not mFileStream Is Nothing Then
      mFileStream.Close()
      mFileStream = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Reads the whole live file in one pass. Returns Nothing when the file is missing or empty.
  ''' </summary>
  Public Function GetLiveBars() As PriceBarRecord()
    Dim iRecordCnt As Integer = 0
    Dim aryPriceBar() As PriceBarRecord = Nothing
    If OpenLivePriceFile(True) = False Then
      Return Nothing
    End If
    ' Example: a 560-byte file gives 10 records.
    iRecordCnt = mFileStream.Length / priceBarFileRecSize
    If iRecordCnt = 0 Then
      Return Nothing
    End If
    ReDim aryPriceBar(iRecordCnt - 1)
    Dim bBytes() As Byte
    ReDim bBytes(iRecordCnt * priceBarFileRecSize - 1)
    mFileStream.Seek(0, IO.SeekOrigin.Begin)
    mFileStream.Read(bBytes, 0, (iRecordCnt * priceBarFileRecSize))
    Using MemStream As New System.IO.MemoryStream(bBytes)
      Using BinReader As New IO.BinaryReader(MemStream)
        MemStream.Seek(0, IO.SeekOrigin.Begin)
        For i As Integer = 0 To iRecordCnt - 1
          aryPriceBar(i) = ReadPriceBarRecord(mPriceID, BinReader)
        Next
      End Using
    End Using
    ' Closing here keeps the live file from staying open between calls.
    Call CloseLivePriceFile()
    Return aryPriceBar
  End Function

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      ' Closing the writer flushes what it buffered before the stream is closed.
      If Not Me.mBinaryWriter Is Nothing Then
        Me.mBinaryWriter.Close()
      End If
      If Not Me.mFileStream Is Nothing Then
        Me.mFileStream.Close()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  Public Sub AppendBar(ByVal barDate As DateTime, ByVal open As Double,
                       ByVal high As Double, ByVal low As Double,
                       ByVal close As Double, ByVal vol As Double, ByVal oi As Double)
    ' ToBinary keeps the DateTime Kind with the ticks, and readers undo it with
    ' DateTime.FromBinary. Field order must match ReadPriceBarRecord.
    mBinaryWriter.Write(barDate.ToBinary)
    mBinaryWriter.Write(open)
    mBinaryWriter.Write(high)
    mBinaryWriter.Write(low)
    mBinaryWriter.Write(close)
    mBinaryWriter.Write(vol)
    mBinaryWriter.Write(oi)
    ' Flushing per bar puts each appended record in the file at once, so readers see the length
    ' grow by 56.
    mBinaryWriter.Flush()
  End Sub

  Public Sub Delete(ByVal priceID As Integer)
    For Each fl As String In System.IO.Directory.GetFiles(fileDir, "pm-" & priceID & "*.pb")
      ' Drops the 3-character "pm-" prefix and the 3-character ".pb" extension: "pm-123.pb" gives
      ' "123". The pattern for ID 12 also matches "pm-123.pb", so the exact comparison below keeps
      ' other IDs' files.
      Dim strCurPriceID As String = System.IO.Path.GetFileName(fl).Substring(3, System.IO.Path.GetFileName(fl).Length - 6)
      If strCurPriceID <> "" Then
        If CInt(strCurPriceID) = priceID Then
          System.IO.File.Delete(fl)
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Cached start and end indexes belong to the previous file, so they are reset; GetDates
  ''' recomputes any index left at -1.
  ''' </summary>
  Private Sub SetPriceID(ByVal iPriceID As Integer)
    mPriceID = iPriceID
    fileName = IO.Path.Combine(fileDir, "pm-" & mPriceID & ".pb")
    mStart = -1
    mEnd = -1
  End Sub

  Private Sub SetLivePriceFile(ByVal livePricePath As String)
    ' Populate live price files
    liveFileDir = livePricePath
    liveFileName = IO.Path.Combine(liveFileDir, "pmLive-" & mPriceID & ".pb")
  End Sub

  ''' <summary>
  ''' Binary search over bars that must be sorted by ascending date; the chosen bar's date is
  ''' returned in barDateFound. Returns 0 when the file cannot be opened. An EqualTo search with no
  ''' exact hit, or a result before the first or past the last record, throws MissingItemException.
  ''' </summary>
  Private Function FindIndex(ByVal inDate As Date,
                             ByVal comparisonOperator As BarDateComparison,
                             ByRef barDateFound As Date) As Integer
    'Finds the date with respect to the given date and operator
    Dim mn As Long = 0
    Dim mx As Long = 0
    Dim md As Long = 0
    Dim mdDate As Date = DateTime.MinValue
    Dim bCloseFile As Boolean = False
    Dim exactMatch As Boolean = False
    'Make sure Price Bar file is open
    If mFileStream Is Nothing Then
      If OpenPriceFile(True) = False Then
        Return 0
      Else
        bCloseFile = True
      End If
    End If

    'Save file position before doing a search.  Set it back before exit.
    Dim fSavedFilePosition As Long = mFileStream.Position

    'Initialize mx to the last record in the file
    mx = CLng(mFileStream.Length / priceBarFileRecSize) - 1

    'Set the file to the first record (mn) and then read the first Date 
    mFileStream.Seek((mn * priceBarFileRecSize), IO.SeekOrigin.Begin)
    ' First and last dates are read up front so searches at or beyond the stored range return an
    ' end record without a binary search.
    Dim firstDate As DateTime = DateTime.FromBinary(mBinearyReader.ReadInt64)

    'Set the file to the last record (mx) and then read the last Date 
    mFileStream.Seek((mx * priceBarFileRecSize), IO.SeekOrigin.Begin)
    Dim lastDate As DateTime = DateTime.FromBinary(mBinearyReader.ReadInt64)

    'First check to see if the first record matches the given date and comparison operator.
    'If so, return it.  If not, check if last record matches; if so, return it.
    Select Case comparisonOperator
      Case BarDateComparison.GreaterThanOrEqualTo  'If given date on or before first date, first is the match
        If firstDate >= inDate Then
          If bCloseFile = True Then
            ClosePriceFile()
          End If
          barDateFound = firstDate
          Return mn
        End If
      Case BarDateComparison.GreaterThan  'If given date is before first date, first is the match
        If firstDate > inDate Then
          If bCloseFile = True Then
            ClosePriceFile()
          End If
          barDateFound = firstDate
          Return mn
        End If
      Case BarDateComparison.LessThanOrEqualTo     'If given date is on or after last date, last is the match
        If lastDate <= inDate Then
          If bCloseFile = True Then
            ClosePriceFile()
          End If
          barDateFound = lastDate
          Return mx
        End If
      Case BarDateComparison.LessThan    'If given date is after last date, last is the match
        If lastDate < inDate Then
          If bCloseFile = True Then
            ClosePriceFile()
          End If
          barDateFound = lastDate
          Return mx
        End If
      Case BarDateComparison.EqualTo 'If given date matches the first or last date, they are the match
        If firstDate = inDate Then
          If bCloseFile = True Then
            ClosePriceFile()
          End If
          barDateFound = firstDate
          Return mn
        Else
          If lastDate = inDate Then
            If bCloseFile = True Then
              ClosePriceFile()
            End If
            barDateFound = lastDate
            Return mx
          End If
        End If
    End Select

    'Set the stream to the first record
    mFileStream.Seek(mn, IO.SeekOrigin.Begin)

    While mn <= mx
      md = CInt((mn + mx) / 2)
      'If the position is beyond the end of the file then the entire record data isn't available yet.
      If md * priceBarFileRecSize < mFileStream.Length Then
        mdDate = GetBarDateFromFile(md)
      End If
      If mdDate > inDate Then      'The mid date is after the FindDate so move the Top/Max point
        mx = md - 1
      ElseIf mdDate < inDate Then  'The mid date is before the FindDate so move the bottom/min point
        mn = md + 1
      Else
        exactMatch = True
        Select Case comparisonOperator
          Case BarDateComparison.EqualTo, BarDateComparison.LessThanOrEqualTo
            Exit While
          ' An exact hit for LessThan steps back one bar; on the first record the bounds check
          ' below throws.
          Case BarDateComparison.LessThan
            md = md - 1
            Exit While
          ' An exact hit for GreaterThan steps forward one bar; if that passes the last record,
          ' the bounds check below throws.
          Case BarDateComparison.GreaterThan
            md = md + 1
            Exit While
          Case Else
            Exit While
        End Select
      End If
    End While
    ' Make sure the Find returns an index which is within bounds of the file
    If Not exactMatch Then ' No match found above
      ' When no bar equals inDate, md is the last probed record, which can sit on either side of
      ' inDate; this moves it one bar to the requested side. Example: dates 1, 3, 5 searched
      ' LessThanOrEqualTo 4 end with md on 5, and stepping back gives index 1 (date 3).
      Select Case comparisonOperator
        Case BarDateComparison.LessThanOrEqualTo, BarDateComparison.LessThan
          If inDate < mdDate Then
            md = md - 1
          End If
        Case BarDateComparison.GreaterThanOrEqualTo, BarDateComparison.GreaterThan
          If inDate > mdDate Then
            md = md + 1
          End If
        ' EqualTo with no exact match has no nearby bar to fall back on, so it throws.
        Case Else
          Throw New dspExceptions.MissingItemException(
            dspExceptions.MissingItemException.MissingItemType.PriceBar, "")
      End Select
    End If
    If md < 0 Then
      Throw New dspExceptions.MissingItemException(
        dspExceptions.MissingItemException.MissingItemType.PriceBar, "")
    End If
    If md * priceBarFileRecSize >= mFileStream.Length Then
      Throw New dspExceptions.MissingItemException(
        dspExceptions.MissingItemException.MissingItemType.PriceBar, "")
    End If
    barDateFound = GetBarDateFromFile(md)

    'Set pointer back to original position
    mFileStream.Seek(fSavedFilePosition, IO.SeekOrigin.Begin)

    ' Closed only when this call opened it, so a stream opened by the caller stays open.
    If bCloseFile = True Then
      ClosePriceFile()
    End If

    Return CInt(md)
  End Function


  ''' <summary>
  ''' Nearest-bar search used for range bounds. Bars must be sorted by ascending date, and equality
  ''' compares the full DateTime including time. On an exact hit, matchLowestTime True walks back to
  ''' the first of the equal bars and False walks forward to the last. Without a hit,
  ''' matchLowestDate True steps back from a probe later than inDate, and False steps forward from a
  ''' probe earlier than inDate.
  ''' </summary>
  Private Function FindIndex(ByVal inDate As Date,
                             ByVal matchLowestDate As Boolean,
                             ByVal matchLowestTime As Boolean,
                             ByRef barDateFound As Date) As Integer
    'Finds the date nearest the given date.  If Exact match can't be found the lower date is returned.
    'matchLowestTime is used only if there is a match for the input date.
    'If False, then the first bar record matching that date is returned.  If True, the last bar record matching that date is returned.

    Dim mn As Long = 0
    Dim mx As Long = 0
    Dim md As Long = 0
    Dim mdDate As Date = DateTime.MinValue
    Dim bCloseFile As Boolean = False

    'Make sure Price Bar file is open
    If mFileStream Is Nothing Then
      If OpenPriceFile(True) = False Then
        Return 0
      Else
        bCloseFile = True
      End If
    End If

    'Save file position before doing a search.  Set it back before exit.
    Dim fSavedFilePosition As Long = mFileStream.Position

    'Initialize mx to the last record in the file
    mx = mFileStream.Length / priceBarFileRecSize
    'Set the stream to the first record
    mFileStream.Seek(mn, IO.SeekOrigin.Begin)

    ' mx starts at the record count, one past the last index. Example: a 560-byte file gives mx =
    ' 10 for records 0 to 9.
    While mn <= mx
      md = CInt((mn + mx) / 2)
      'If the position is beyond the end of the file then the entire record data isn't available yet.
      If md * priceBarFileRecSize < mFileStream.Length Then
        mdDate = GetBarDateFromFile(md)
      Else
        ' The slot past the end counts as later than any date.
        mdDate = DateTime.MaxValue
      End If
      If mdDate > inDate Then      'The mid date is after the FindDate so move the Top/Max point
        mx = md - 1
      ElseIf mdDate < inDate Then  'The mid date is before the FindDate so move the bottom/min point
        mn = md + 1
      Else
        ' Equal bars are contiguous in a sorted file, so stepping one record at a time finds the
        ' edge of the run.
        If matchLowestTime Then  'Look for the earliest time with the same date
          While mdDate = inDate
            md = md - 1
            If md >= 0 Then
              mdDate = GetBarDateFromFile(md)
            Else
              ' Walked off the front, so index 0 is the first equal bar.
              barDateFound = GetBarDateFromFile(md + 1)
              If bCloseFile = True Then
                ClosePriceFile()
              End If
              Return (md + 1)
            End If
          End While
          'Before exiting, we need to add 1 back to md.
          barDateFound = GetBarDateFromFile(md + 1)
          If bCloseFile = True Then
            ClosePriceFile()
          End If
          Return (md + 1)
        Else   'Look for the latest time with the same date
          While (mdDate = inDate)
            md = md + 1
            ' Stop before reading past the last record; the last equal bar is then the final one.
            If (md * priceBarFileRecSize < mFileStream.Length) Then
              mdDate = GetBarDateFromFile(md)
            Else          'md is now past the end of the last bar record.  Need to subtract 1 from md to save it
              'the value of the last bar record index, then exit.
              barDateFound = GetBarDateFromFile(md - 1)
              If bCloseFile = True Then
                ClosePriceFile()
              End If
              Return (md - 1)
            End If
          End While
          'Before exiting, we need to subtract 1 from md since the last iteration increased it by 1.
          barDateFound = GetBarDateFromFile(md - 1)
          If bCloseFile = True Then
            ClosePriceFile()
          End If
          Return (md - 1)
        End If
      End If
    End While
    ' Make sure the Find returns an index which is within bounds of the file
    If matchLowestDate Then
      If inDate < mdDate Then
        md = md - 1
      End If
    Else
      If inDate > mdDate Then
        md = md + 1
      End If
    End If
    ' An index equal to the record count is the slot past the last bar; move it onto the last bar.
    If md * priceBarFileRecSize = mFileStream.Length Then
      md = md - 1
    End If
    If md * priceBarFileRecSize > mFileStream.Length Then
      md = CLng(mFileStream.Length / priceBarFileRecSize) - 1
    End If
    barDateFound = GetBarDateFromFile(md)

    'Set pointer back to original position
    mFileStream.Seek(fSavedFilePosition, IO.SeekOrigin.Begin)

    If bCloseFile = True Then
      ClosePriceFile()
    End If
    Return CInt(md)
  End Function

  ''' <summary>
  ''' Needs the reader that only OpenPriceFile(True) creates. Leaves the stream 8 bytes into record
  ''' iRecNo.
  ''' </summary>
  Private Function GetBarDateFromFile(ByVal iRecNo As Long) As DateTime
    'NOTE:  You have to seek in the file stream before calling ReadInt64()
    'even though you could call BinaryReader's Seek *METHOD*
    'This is because each call to mReader.ReadInt64()
    'increases the file stream position so SeekMethod() won't work!
    mFileStream.Seek(iRecNo * priceBarFileRecSize, IO.SeekOrigin.Begin)
    Return DateTime.FromBinary(mBinearyReader.ReadInt64)     ' Read the Date only 

  End Function

  ''' <summary>
  ''' Merges several date arrays, each sorted ascending, into one ascending array without repeats.
  ''' Example: {1, 3, 3} and {2, 3} give {1, 2, 3}. A Nothing entry counts as empty; an outer array
  ''' with no entries returns Nothing.
  ''' </summary>
  Public Function SelectDistinct(ByVal dates As DateTime()()) As DateTime()
    Dim uniqueDates() As DateTime = Nothing
    For i As Integer = 0 To dates.Length - 1
      uniqueDates = Merge(uniqueDates, dates(i))
    Next
    Return uniqueDates
  End Function

  Private Function Merge(ByVal a() As DateTime, ByVal b() As DateTime) As DateTime()
    Dim c() As DateTime = Nothing
    Dim ia As Integer = 0
    Dim ib As Integer = 0
    Dim ic As Integer = 0
    ' lastC starts at DateTime.MinValue, so a MinValue date in the input counts as already written
    ' and is skipped.
    Dim lastC As DateTime = Nothing
    Dim total As Integer = 0
    'Check input arrays
    If a Is Nothing Then
      ReDim a(-1)
    Else
      total += a.Length
    End If
    If b Is Nothing Then
      ReDim b(-1)
    Else
      total += b.Length
    End If
    'Initialize C(total-1)
    ReDim c(total - 1)
    'Process output 
    While ia < a.Length And ib < b.Length    'data present in both arrays
      ' On equal dates b is taken first, and a's copy is then dropped by the lastC check.
      If a(ia) < b(ib) Then  'if date is less save                         
        If lastC <> a(ia) Then
          c(ic) = a(ia)
          ic += 1
          lastC = a(ia)
        End If
        ia += 1                                      'increment counter
      Else
        If lastC <> b(ib) Then
          c(ic) = b(ib)
          ic += 1
          lastC = b(ib)
        End If
        ib += 1                                      'increment counter
      End If
    End While
    'Process remaining items from a or b - which ever has data remaining
    While ia < a.Length      ' more recs in a    
      If lastC <> a(ia) Then
        c(ic) = a(ia)      ' cpy rest of a records
        ic += 1
        lastC = a(ia)
      End If
      ia += 1
    End While
    While ib < b.Length    ' more recs in b
      If lastC <> b(ib) Then
        c(ic) = b(ib)      ' cpy rest of b records
        ic += 1
        lastC = b(ib)
      End If
      ib += 1
    End While
    ' chop C
    If ic > 0 Then               ' have something to chop
      ReDim Preserve c(ic - 1)
    End If
    Return c
  End Function

  ''' <summary>
  ''' Consumes exactly one 56-byte record from br, in the order AppendBar writes it.
  ''' </summary>
  Private Function ReadPriceBarRecord(ByVal priceid As Integer,
                                      ByRef br As IO.BinaryReader) As PriceBarRecord
    'NOTE:  Dates are saved in a file as number of ticks (a long type)
    'Reading a Date value from a filestream does not work.
    'Read the date as an Int64 (.NET equivalent of a quad (Int8 in VB6) like we did in VB6.
    'Then convert it to a Date.
    Dim tempBar As New PriceBarRecord
    With tempBar
      .PriceID = priceid
      .PriceDate = DateTime.FromBinary(br.ReadInt64)
      .openPrice = br.ReadDouble
      .highPrice = br.ReadDouble
      .lowPrice = br.ReadDouble
      .closePrice = br.ReadDouble
      .vol = br.ReadDouble
      .openInterest = br.ReadDouble
    End With
    Return tempBar
  End Function

  ''' <summary>
  ''' Returns the date of every bar from mStart to mEnd inclusive, or Nothing when the range is
  ''' empty or the file cannot be opened.
  ''' </summary>
  Public Function GetDates() As DateTime()
    Dim dates() As DateTime = Nothing
    Dim loadFromDB As DateTime = DateTime.MinValue
    Dim bCloseFile As Boolean = False
    'Make sure Price Bar file is open
    If mFileStream Is Nothing Then
      If OpenPriceFile(True) = False Then
        Return Nothing
      Else
        bCloseFile = True
      End If
    End If
    ' -1 marks an index not yet resolved, either because the constructor got no date or SetPriceID
    ' reset it.
    If mStart = -1 Then
      mStart = FindIndex(mStartDate, False, True, loadFromDB)
    End If
    If mEnd = -1 Then
      mEnd = FindIndex(mEndDate, True, False, loadFromDB)
    End If
    If mStart > mEnd Then
      If bCloseFile = True Then ClosePriceFile()
      Return Nothing
    End If
    ReDim dates(mEnd - mStart)
    Dim priceFileData() As Byte
    ' The range is read in one block and only the first 8 bytes of each 56-byte record are
    ' decoded. Example: the third date sits at offset 112.
    ReDim priceFileData(((mEnd - mStart + 1) * priceBarFileRecSize) - 1)
    mFileStream.Seek(mStart * priceBarFileRecSize, IO.SeekOrigin.Begin)
    mFileStream.Read(priceFileData, 0, ((mEnd - mStart + 1) * priceBarFileRecSize))
    If bCloseFile = True Then
      ClosePriceFile()
    End If
    Dim i As Integer = 0
    For Idx As Integer = mStart To mEnd
      dates(i) = DateTime.FromBinary(BitConverter.ToInt64(priceFileData, i * priceBarFileRecSize))
      i += 1
    Next
    Return dates
  End Function

  ''' <summary>
  ''' Writes the same 56-byte layout as AppendBar, so the extract can be read back with this class.
  ''' FileMode.Create replaces any file already at fn; a Nothing list writes no file and is only
  ''' logged.
  ''' </summary>
  Public Sub savePriceExtract(ByRef fn As String, ByRef priceID As Integer,
                              ByRef prc As List(Of pmInterface.pmExData.exPriceBarRecord),
                              ByRef startdate As Date, ByRef enddate As Date)
    Dim filestrm As IO.FileStream
    Dim br As IO.BinaryWriter
    If Not prc Is Nothing Then
      filestrm = New IO.FileStream(fn, IO.FileMode.Create)
      br = New IO.BinaryWriter(filestrm, System.Text.Encoding.UTF8)
      For Each bar As pmInterface.pmExData.exPriceBarRecord In prc
        br.Write(bar.PriceDate.ToBinary)
        br.Write(bar.openPrice)
        br.Write(bar.highPrice)
        br.Write(bar.lowPrice)
        br.Write(bar.closePrice)
        br.Write(bar.vol)
        br.Write(bar.openInterest)
      Next
      filestrm.Flush()
      filestrm.Close()
    Else
      PexErrorLog.WriteArgs("dspPrice.savePriceExtract() - Error - No price bar records (Null). PriceID = ", priceID)
    End If
  End Sub

  ''' <summary>
  ''' Start is inclusive and end exclusive: bars on days 1, 2 and 3 with a range from day 1 to day 3
  ''' return the first two. When FindIndex finds no bar for either bound, Nothing is returned.
  ''' </summary>
  Public Function GetBarsForDateRange(ByVal startDate As DateTime,
                                      ByVal endDate As DateTime,
                                      Optional ByVal rowLimit As Integer = -1,
                                      Optional ByVal barCnt As Integer = 0) As PriceBarRecord()
    Dim i As Integer = 0
    Dim j As Integer = 0
    Dim returnBars() As PriceBarRecord
    Dim bCloseFile As Boolean = False

    'Make sure Price Bar file is open
    If mFileStream Is Nothing Then
      ' Set before the open so the close below matches this call's own open.
      bCloseFile = True
      If OpenPriceFile(True) = False Then
        Return Nothing
      End If
    End If

    Try
      'Find the start and stop indexes
      Dim dummy As DateTime = DateTime.MinValue
      i = FindIndex(startDate, PriceBar.BarDateComparison.GreaterThanOrEqualTo, dummy)
      j = FindIndex(endDate, PriceBar.BarDateComparison.LessThan, dummy)
    Catch ex As Exception
      If bCloseFile = True Then ClosePriceFile()
      Return Nothing
    End Try

    'Make sure the file isn't empty
    If i > j Then
      If bCloseFile = True Then ClosePriceFile()
      Return Nothing
    End If

    returnBars = GetBars(i, j)

    'Close PriceBar file if necessary
    If bCloseFile = True Then
      ClosePriceFile()
    End If

    Return (returnBars)
  End Function

  ''' <summary>
  ''' iBarID is used as a zero-based record index: bar n is read from byte n * 56.
  ''' </summary>
  Public Function GetBar(ByVal iBarID As Integer) As PriceBarRecord
    Dim bCloseFile As Boolean = False
    Dim barToReturn As New PriceBarRecord
    'Make sure Price Bar file is open
    If mFileStream Is Nothing Then
      bCloseFile = True
      If OpenPriceFile(True) = False Then
        Return Nothing
      End If
    End If
    Dim priceFileData() As Byte = Nothing
    ReDim priceFileData(priceBarFileRecSize - 1)
    mFileStream.Seek(iBarID * priceBarFileRecSize, IO.SeekOrigin.Begin)
    mFileStream.Read(priceFileData, 0, priceBarFileRecSize)
    Using memStream As New System.IO.MemoryStream(priceFileData)
      Using binReader As New IO.BinaryReader(memStream)
        memStream.Seek(0, IO.SeekOrigin.Begin)
        barToReturn = ReadPriceBarRecord(mPriceID, binReader)
      End Using
    End Using
    If bCloseFile = True Then
      ClosePriceFile()
    End If
    Return barToReturn
  End Function

  ''' <summary>
  ''' The record count is taken before closing, and GetBars then reopens the file. The stream is
  ''' closed here even if it was open before the call.
  ''' </summary>
  Public Function GetAllBars() As PriceBarRecord()
    Dim recCnt As Integer = 0
    If mFileStream Is Nothing Then  'Haven't read anyuthing yet
      If OpenPriceFile(True) = False Then
        Return Nothing
      End If
    End If
    recCnt = mFileStream.Length / priceBarFileRecSize
    ClosePriceFile()
    Return GetBars(0, recCnt - 1)
  End Function

  ''' <summary>
  ''' iStart and iEnd are zero-based and inclusive. Example: 2 to 4 reads 3 bars, 168 bytes starting
  ''' at byte 112.
  ''' </summary>
  Public Function GetBars(ByVal iStart As Integer, ByVal iEnd As Integer) As PriceBarRecord()
    Dim returnBars() As PriceBarRecord = Nothing
    Dim bCloseFile As Boolean = False
    'Make sure Price Bar file is open
    If mFileStream Is Nothing Then
      bCloseFile = True
      If OpenPriceFile(True) = False Then
        Return Nothing
      End If
    End If
    ReDim returnBars(iEnd - iStart)
    Dim priceFileData() As Byte
    ReDim priceFileData(((iEnd - iStart + 1) * priceBarFileRecSize) - 1)
    mFileStream.Seek(iStart * priceBarFileRecSize, IO.SeekOrigin.Begin)
    mFileStream.Read(priceFileData, 0, ((iEnd - iStart + 1) * priceBarFileRecSize))
    Using memStream As New System.IO.MemoryStream(priceFileData)
      Using binReader As New IO.BinaryReader(memStream)
        Dim i As Integer = 0
        memStream.Seek(0, IO.SeekOrigin.Begin)
        For Idx As Integer = iStart To iEnd
          returnBars(i) = ReadPriceBarRecord(mPriceID, binReader)
          i += 1
        Next
      End Using
    End Using
    If bCloseFile = True Then
      ClosePriceFile()
    End If
    Return returnBars
  End Function

  ''' <summary>
  ''' Merges the bid file (prID) and the ask file (prAskID) by date into one exchange-rate series
  ''' appended to currencyDSP. SetPriceID is called for each, so this object is left pointing at
  ''' whichever ID was set last, with its cached indexes reset.
  ''' </summary>
  Public Sub LoadPriceExchangeRates(ByVal prID As Integer,
                                    ByVal prAskID As Integer,
                                    ByVal bInverse As Boolean,
                                    ByVal startDate As DateTime, ByVal endDate As DateTime,
                                    ByRef currencyDSP As dspCurrency,
                                    ByVal useTempFile As Boolean, ByVal secondTempFile As Boolean)
    'Load price history into the exchange rate array
    'Assumption:  a price record exists for each date the pair is being held
    Dim curXBar As New ExchangeRateBarRecord
    Dim curBarID As New PriceBarRecord
    Dim curAskBar As New PriceBarRecord
    Dim filePath As String = ""
    Dim fileAskPath As String = ""
    Dim firstDate As DateTime = DateTime.MinValue
    Dim startBarIdx As Integer = 0, endBarIdx As Integer = 0
    ' -1 leaves the ask side with no bars in range when there is no ask file.
    Dim startAskBarIdx As Integer = 0, endAskBarIdx As Integer = -1
    Dim hasAsk As Boolean = False
    'Open bidPrice
    SetPriceID(prID)    'set up bidPrice
    If OpenPriceFile(True) Then
      filePath = fileName
      'Find start and end indexes
      startBarIdx = FindIndex(startDate, False, True, firstDate)
      endBarIdx = FindIndex(endDate, True, False, firstDate)
      ' No bid bars in range means no rates at all; a missing or empty ask series only falls back
      ' to bid-only rates.
      If startBarIdx > endBarIdx Then
        ClosePriceFile()
        Exit Sub       ' no bars in the daterange
      End If
      ClosePriceFile()
      'Open askPrice
      SetPriceID(prAskID)
      If OpenPriceFile(True) Then
        hasAsk = True
        fileAskPath = fileName
        'Find start and end indexes
        startAskBarIdx = FindIndex(startDate, False, True, firstDate)
        endAskBarIdx = FindIndex(endDate, True, False, firstDate)
        If startAskBarIdx > endAskBarIdx Then
          ClosePriceFile()
          hasAsk = False ' no ask bars in the daterange
        Else
          ClosePriceFile()
        End If
      End If
      'Load exchange rates
      'Open the files fileStream and BinReader
      Dim barFileStream As IO.FileStream = Nothing
      Dim barReader As IO.BinaryReader = Nothing
      barFileStream = New IO.FileStream(filePath, IO.FileMode.Open)
      barReader = New IO.BinaryReader(barFileStream, System.Text.Encoding.UTF8)
      Dim askFileStream As IO.FileStream = Nothing
      Dim askReader As IO.BinaryReader = Nothing
      If hasAsk Then
        askFileStream = New IO.FileStream(fileAskPath, IO.FileMode.Open)
        askReader = New IO.BinaryReader(askFileStream, System.Text.Encoding.UTF8)
      End If
      Dim barIdx As Integer = startBarIdx
      Dim askIdx As Integer = startAskBarIdx
      'Initialize - no values set
      Dim getNewBar As Boolean = True
      Dim getNewAskBar As Boolean = False
      'Seek to start of price file to be read (first exchange rate to return)
      barFileStream.Seek(startBarIdx * priceBarFileRecSize, IO.SeekOrigin.Begin)
      If hasAsk Then
        askFileStream.Seek(startAskBarIdx * priceBarFileRecSize, IO.SeekOrigin.Begin)
        getNewAskBar = True
      End If
      'Declare values before they get set in the loop
      Dim lastPrice As Double = Double.MinValue
      Dim lastAsk As Double = Double.MinValue
      Dim winningPrice As Double = Double.MinValue
      Dim losingPrice As Double = Double.MinValue
      'Read the price/ask files
      While curBarID.PriceDate <> DateTime.MaxValue Or (hasAsk And curAskBar.PriceDate <> DateTime.MaxValue)
        If getNewBar Then
          curBarID = ReadPriceBarRecord(prID, barReader)
          barIdx += 1
        End If
        If getNewAskBar Then
          curAskBar = ReadPriceBarRecord(prAskID, askReader)
          askIdx += 1
        End If
        'Set exchange rate and increment bar indexes
        If hasAsk = False Then  'no ask - just set exchange rate to price and reset flags
          curXBar.RateDate = curBarID.PriceDate
          winningPrice = curBarID.closePrice
          losingPrice = curBarID.closePrice
          getNewBar = True
        ElseIf curBarID.PriceDate = curAskBar.PriceDate Then  'curBar is on same date as curAskBar
          curXBar.RateDate = curBarID.PriceDate
          winningPrice = curBarID.closePrice
          losingPrice = curAskBar.closePrice
          getNewBar = True
          getNewAskBar = True
        ElseIf curBarID.PriceDate > curAskBar.PriceDate Then  'curAskBar is 1st
          curXBar.RateDate = curAskBar.PriceDate
          winningPrice = lastPrice
          losingPrice = curAskBar.closePrice
          getNewBar = False
          getNewAskBar = True
        Else      'current barID is first
          ' Bid date first: the ask side carries its last value.
          curXBar.RateDate = curBarID.PriceDate
          winningPrice = curBarID.closePrice
          losingPrice = lastAsk
          getNewBar = True
          getNewAskBar = False
        End If
        ' Once a side has read its last bar in range it stops reading, and that bar stays current
        ' until used; its date then becomes MaxValue, so the other side's remaining bars come first
        ' and carry its last value. The loop ends when both sides are used up.
        If barIdx > endBarIdx Then
          If getNewBar Then curBarID.PriceDate = DateTime.MaxValue
          getNewBar = False
        End If
        If askIdx > endAskBarIdx Then
          If getNewAskBar Then curAskBar.PriceDate = DateTime.MaxValue
          getNewAskBar = False
        End If
        If bInverse = False Then
          curXBar.WinningCF = winningPrice
          curXBar.LosingCF = losingPrice
        Else
          ' Inverting swaps the roles. Example: winning 1.25 and losing 1.60 give WinningCF 0.625
          ' and LosingCF 0.8. A zero rate is stored as 0 rather than inverted.
          If losingPrice <> 0 Then
            curXBar.WinningCF = 1 / losingPrice
          Else  'will get divide by 0 errori
            curXBar.WinningCF = 0
          End If
          If winningPrice <> 0 Then
            curXBar.LosingCF = 1 / winningPrice
          Else  'will get divide by 0 errori
            curXBar.LosingCF = 0
          End If
        End If
        'Add to the exchange rate table
        If useTempFile Then
          currencyDSP.AppendTempExchangeRate(curXBar, secondTempFile)
        Else
          currencyDSP.AppendExchangeRate(curXBar)
        End If
        ' Carried values feed the next pass when one side has no bar for that date.
        lastPrice = winningPrice
        lastAsk = losingPrice
      End While
      'Close the bar file
      If Not barReader Is Nothing Then
        barReader.Close()
        barReader = Nothing
      End If
      If Not barFileStream Is Nothing Then
        barFileStream.Close()
        barFileStream = Nothing
      End If
      If Not askReader Is Nothing Then
        askReader.Close()
        askReader = Nothing
      End If
      If Not askFileStream Is Nothing Then
        askFileStream.Close()
        askFileStream = Nothing
      End If
    End If
  End Sub
  ''' <summary>
  ''' Points this object at prID and reads its first and last bar dates. Both outputs are
  ''' DateTime.MaxValue when the file is missing or unreadable.
  ''' </summary>
  Public Sub GetPriceFileDateRange(ByVal prID As Integer,
                         ByRef startDate As DateTime, ByRef endDate As DateTime)
    'Open the Price file
    SetPriceID(prID)
    If OpenPriceFile(True) = False Then
      startDate = DateTime.MaxValue
      endDate = DateTime.MaxValue
      Exit Sub
    End If

    Try
      startDate = GetBarDateFromFile(0)
      endDate = GetBarDateFromFile(CLng(mFileStream.Length / priceBarFileRecSize) - 1)
    Catch ex As Exception
      startDate = DateTime.MaxValue
      endDate = DateTime.MaxValue
    Finally
      ClosePriceFile()
    End Try
  End Sub

  ''' <summary>
  ''' Each session is a range of day * 10000 + hour * 100 + minute, excluding Item1 and including
  ''' Item2; Item3 is not read here. Example: Tuesday 09:30 is 2 * 10000 + 930 = 20930. No sessions
  ''' means every bar passes.
  ''' </summary>
  Private Function IsValidForSession(ByVal bDate As DateTime, ByVal sessions As List(Of Tuple(Of Integer, Integer, Boolean))) As Boolean
    If sessions Is Nothing OrElse sessions.Count = 0 Then Return True
    Dim b_day_time As Integer = bDate.DayOfWeek * 10000 + bDate.Hour * 100 + bDate.Minute
    For Each s As Tuple(Of Integer, Integer, Boolean) In sessions
      If b_day_time > s.Item1 AndAlso b_day_time <= s.Item2 Then
        Return True
      End If
    Next
    Return False
  End Function

  Public Enum BarDateComparison
    EqualTo = 0
    LessThanOrEqualTo = 1
    LessThan = 2
    GreaterThanOrEqualTo = 3
    GreaterThan = 4
  End Enum
End Class
