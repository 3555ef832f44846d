' Stores and reloads the numeric results of an analysis run. Full equity-curve rows are written as
' fixed-layout binary records to a ".tlf" file in the execution's results folder. Per-entity
' curves are plain runs of doubles in files named by a type code, analysis ID and entity ID.
' Loading reads such a file first and falls back to ResData blobs in the ResultData table of the
' execution's result database. Helpers build the DataTable schemas for equity curves and trace
' logs, format currency values and list a portfolio's analyses.
Imports System.Data.SqlServerCe
Imports pmSharedDTE.Strategy
Imports pmSharedDTE.Portfolio
Imports pmSharedDTE.MarketData
Imports pmSharedDTE.Risk
Imports pmSharedDTE.Analysis
Imports pmSharedDTE.Execution
Imports pmSharedDTE.pmLogEntries
Imports pass_NET
Imports System.Text
Imports System.Math
Imports pmReports
Imports pmInterface
Imports System.Globalization
Imports System.Resources
Imports pmResources
Imports pmDataSetProviders.Data

Partial Public Class dspAnalysis
    Inherits dspBase

    ''' <summary>
    ''' Only the delegate signatures are declared here; each receives the name of the step being
    ''' processed.
    ''' </summary>
    Public Delegate Sub CalculateResultsEventHandler(ByVal stepname As String)
    Public Delegate Sub SaveResultsEventHandler(ByVal stepname As String)

    ''' <summary>
    ''' The explicit values 0 to 5 are the integers that stand for each quick statistic wherever the
    ''' enum is converted to a number.
    ''' </summary>
    Public Enum QuickValueType As Integer
        AvgDrawdown = 0
        MaxDrawdown = 1
        NumTrades = 2
        AverageTrade = 3
        SharpeRatio = 4
        KRatio = 5
    End Enum

    ''' <summary>
    ''' These values are stored as DataTypeID in ResultData through Convert.ToInt32, so renumbering
    ''' a member would stop existing rows from matching.
    ''' </summary>
    Public Enum ResDataType
        EQUITYCURVE = 1
        TRADE = 2
        TRACE_LOG_MM = 3
        INSTRUMENTEQUITYCURVE = 4
        TRACE_LOG_CONST = 5
        TRACELOG_RANK = 6
        GROUPEQUITYCURVE = 7
        STRATEGYEQUITYCURVE = 8
        INSTRUMENT_PRICE_CHG = 9
        TRACE_LOG_PS = 10
    End Enum

#Region " Virtual Properties   "

#Region " Equity Curve  "

#End Region

#End Region

#Region " Public Overridable Load Methods  "

    ''' <summary>
    ''' Replaces any stored portfolio-level equity curve for the analysis with the current contents
    ''' of tblEquityCurve, written as one binary record per row.
    ''' </summary>
    Private Sub saveEquityCurveStream(ByVal analysisID As Integer, _
                                       ByVal versionID As Integer, _
                                       ByVal entityID As Integer)

        '  tblEquityCurve will be result of Portfolio Equity Curve, Group Equity Curvce, Strategy Equity Curve, and Position Group Equity Curves
        Me.clearResData(analysisID, ResDataType.EQUITYCURVE)

        ' The name is "<executionId>_E_<analysisID>.tlf" and has no entity part, unlike the
        ' per-entity files that share the "E" code.
        Dim fName As String = System.IO.Path.Combine(ResultsExternalFilesPath(Me.ExecutionId), Me.ExecutionId.ToString & "_E_" & analysisID.ToString & ".tlf")
        System.IO.File.Delete(fName)
        If tblEquityCurve Is Nothing Then Exit Sub
        Dim rowIndex As Integer = 0

        Dim fstream As System.IO.FileStream
        Try
            fstream = New System.IO.FileStream(fName, IO.FileMode.Create)
            ' Each record is an Integer (4 bytes), the date as a ToBinary Int64 (8 bytes) and ten
            ' doubles (80 bytes), 92 bytes in all; three rows give a 276-byte file. A reader must
            ' use the same field order.
            Using wrtr As New System.IO.BinaryWriter(fstream)
                For Each row As DataRow In tblEquityCurve.Rows
                    rowIndex += 1
                    wrtr.Write(analysisID)
                    wrtr.Write(GetDBDate(row, "EquityDate").ToBinary)
                    wrtr.Write(GetDBDouble(row, "AmtChg"))
                    wrtr.Write(GetDBDouble(row, "PctChg"))
                    wrtr.Write(GetDBDouble(row, "PctFromPrev"))
                    wrtr.Write(GetDBDouble(row, "Equity"))
                    wrtr.Write(GetDBDouble(row, "Cash"))
                    wrtr.Write(GetDBDouble(row, "EqOpenNet"))
                    wrtr.Write(GetDBDouble(row, "EqOpenLong"))
                    wrtr.Write(GetDBDouble(row, "EqOpenShort"))
                    wrtr.Write(GetDBDouble(row, "EqOpenGross"))
                    wrtr.Write(GetDBDouble(row, "EqOpenProfit"))
                    wrtr.Flush()
                Next
            End Using 'closes both the writer and the stream
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error Saving Equity Curve. Record " & (rowIndex + 1).ToString & _
              " of " & tblEquityCurve.Rows.Count.ToString)
            ' The error is logged with the row position and then rethrown, so the caller still
            ' sees the failure.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes a per-entity array as raw 8-byte doubles to
    ''' "&lt;executionId&gt;_&lt;type&gt;_&lt;analysisID&gt;_&lt;entityID&gt;.tlf", with no header
    ''' or count.
    ''' </summary>
    Private Sub saveInstrumentEquityCurveStream(ByVal analysisID As Integer, _
                                                ByVal versionID As Integer, _
                                                ByVal entityID As Integer, _
                                                ByVal eqty() As Double, _
                                                ByVal type As String)

        'tblEquityCurve will be result of Portfolio Equity Curve, Group Equity Curvce, Strategy Equity Curve, and Position Group Equity Curves
        If eqty Is Nothing Then Exit Sub

        Dim fName As String = System.IO.Path.Combine(ResultsExternalFilesPath(Me.ExecutionId), Me.ExecutionId.ToString & "_" & type & "_" & analysisID.ToString & "_" & entityID.ToString & ".tlf")
        Dim opentype As System.IO.FileMode = IO.FileMode.Create
        ' An existing file is appended to rather than replaced, so a second save for the same key
        ' lengthens the array that loadResDataArrayExternal later returns as one block.
        If System.IO.File.Exists(fName) Then opentype = IO.FileMode.Append
        Dim fstream As New System.IO.FileStream(fName, opentype)
        Using wrtr As New System.IO.BinaryWriter(fstream)
            For rowIndex As Integer = 0 To eqty.Length - 1
                Try
                    wrtr.Write(eqty(rowIndex))
                Catch ex As Exception
                    pmError.PexErrorLog.Write("Error Saving Instrument (" & entityID.ToString & ") Equity Curve. Record " & (rowIndex + 1).ToString & _
                      " of " & eqty.Length.ToString)
                    Throw
                End Try

            Next
        End Using 'closes both the writer and the stream


    End Sub


    ''' <summary>
    ''' Reads a per-entity double file back into an array, or returns Nothing when the file is
    ''' missing or empty.
    ''' </summary>
    Private Function loadResDataArrayExternal(ByVal analysisID As Integer, _
                                   ByVal datatypeid As ResDataType, _
                                   ByVal entityID As Integer) As Double()

        Dim typeName As String = ""
        Dim typeFriendlyName As String = ""
        ' The type codes must match the type strings passed to saveInstrumentEquityCurveStream.
        ' Any other data type leaves typeName empty, which gives a name such as
        ' "<exec>__<analysis>_<entity>.tlf".
        Select Case datatypeid
            Case ResDataType.INSTRUMENTEQUITYCURVE
                typeName = "E"
                typeFriendlyName = "Instrument Equity Curve"
            Case ResDataType.GROUPEQUITYCURVE
                typeName = "EG"
                typeFriendlyName = "Strategy Group Equity Curve"
            Case ResDataType.STRATEGYEQUITYCURVE
                typeName = "ES"
                typeFriendlyName = "Strategy Equity Curve"
            Case ResDataType.INSTRUMENT_PRICE_CHG
                typeName = "EP"
                typeFriendlyName = "Instrument Price Change"
        End Select
        Dim fName As String = System.IO.Path.Combine(ResultsExternalFilesPath(Me.ExecutionId), Me.ExecutionId.ToString & "_" & typeName & "_" & analysisID.ToString & "_" & entityID.ToString & ".tlf")
        If Not System.IO.File.Exists(fName) Then Return Nothing
        Dim count As Integer = 0
        Dim fstream As New System.IO.FileStream(fName, IO.FileMode.Open)
        ' The array is sized from the file length at 8 bytes per double, so an 80-byte file gives
        ' ten elements.
        Dim arr(CInt(fstream.Length / 8) - 1) As Double
        Using rd As New System.IO.BinaryReader(fstream)
            Do While fstream.Position < fstream.Length
                arr(count) = rd.ReadDouble
                count += 1
                If count > arr.Length Then Throw New Exception("Error reading " & typeFriendlyName & " file. There are more records than expected.")
            Loop
        End Using
        ' An empty file gives Nothing rather than a zero-length array, which lets loadResDataArray
        ' fall through to the database.
        If count = 0 Then arr = Nothing
        Return arr
    End Function

    ''' <summary>
    ''' Returns the double array for the current analysis (DetailId) and entity, preferring the
    ''' external file and otherwise decoding the ResData blob.
    ''' </summary>
    Private Function loadResDataArray(ByVal datatypeid As ResDataType, _
                                      ByVal entityID As Integer) As Double()

        'To load price change. As this value is doubles prices at an entity level
        Dim pageCount As Integer = 0

        Dim dblArr() As Double = Me.loadResDataArrayExternal(Me.DetailId, datatypeid, entityID)
        If dblArr IsNot Nothing Then Return dblArr

        'sanity check
        Dim dblList As New List(Of Double)(500)
        Dim bytesRead As Integer

        ' The query is built by appending the integer IDs directly into the SQL text.
        Dim strSQL As New StringBuilder("Select DataVersionID,ResData From ResultData Where AnalysisID=")
        strSQL.Append(Me.DetailId)
        strSQL.Append(" AND DataTypeID=").Append(Convert.ToInt32(datatypeid))
        strSQL.Append(" AND EntityID=").Append(entityID)

        Dim cmd As SqlCeCommand = New SqlCeCommand(strSQL.ToString)
        ' The blob is copied in 10,000-byte chunks through a single reused buffer.
        Dim chunksize As Integer = 10000
        Dim bytes((chunksize) - 1) As Byte

        DatabasePool.Instance.ResultDatabase(Me.ExecutionId).ExecuteReader(strSQL.ToString(),
            Function(reader)
                Dim ms As New System.IO.MemoryStream

                'Create a binary writer to write data to the memory stream
                Using br As New System.IO.BinaryWriter(ms)
                    Dim ordVersion As Integer = reader.GetOrdinal("DataVersionID")
                    Dim versionID As Integer = reader.GetInt32(ordVersion)
                    Dim ordOrigData As Integer = reader.GetOrdinal("ResData")


                    Dim curpos As Integer = 0
                    Dim totReadBytes As Long = 0
                    bytesRead = reader.GetBytes(ordOrigData, curpos, bytes, 0, chunksize)
                    ' A full chunk means more data may follow, so reading continues at the next
                    ' offset. A 25,000-byte blob reads 10,000, 10,000 and then 5,000 bytes; an
                    ' exact 20,000-byte blob ends with a read of 0, which writes nothing.
                    While bytesRead = chunksize
                        totReadBytes += bytesRead
                        br.Write(bytes, 0, bytesRead)
                        br.Flush()
                        curpos += chunksize
                        bytesRead = reader.GetBytes(ordOrigData, curpos, bytes, 0, chunksize)
                    End While

                    totReadBytes += bytesRead
                    br.Write(bytes, 0, bytesRead)
                    br.Flush()
                    ' The memory stream is rewound so the same bytes can be decoded as doubles.
                    ms.Position = 0
                    Using reader2 As New System.IO.BinaryReader(ms)
                        ' Only INSTRUMENTEQUITYCURVE blobs are decoded; for other types the bytes
                        ' are copied but never added, so the method returns Nothing.
                        Select Case datatypeid
                            Case ResDataType.INSTRUMENTEQUITYCURVE
                                Do While ms.Position < ms.Length
                                    dblList.Add(reader2.ReadDouble)
                                    pageCount += 1
                                Loop
                        End Select
                    End Using
                End Using
                Return True
            End Function)


        If dblList.Count = 0 Then
            Return Nothing
        Else
            Return dblList.ToArray
        End If
    End Function

    Private Function existResTable(ByVal conn As SqlCeConnection) As Boolean
        ' True when a table named ResultData exists in the database of conn.
        Using cmd As New SqlCeCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'ResultData'", conn)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using

    End Function
    ''' <summary>
    ''' Deletes every ResultData row of one data type for the analysis, across all entity IDs and
    ''' data versions.
    ''' </summary>
    Private Sub clearResData(ByVal analysisID As Integer, ByVal datatypeID As ResDataType)
        Dim strCmd As String = String.Format("DELETE FROM ResultData Where AnalysisId={0}  AND DataTypeID={1}", _
                                              analysisID, _
                                              Convert.ToInt32(datatypeID))
        DatabasePool.Instance.ResultDatabase(Me.ExecutionId).ExecuteNonQuerySql(strCmd)

    End Sub
#End Region

#Region "Public Overridable Save Methods"


#End Region

#Region "Public Overridable GetReader Methods"


#End Region

#Region "Private Methods"

#End Region

#Region " Helper Functions   "
    ''' <summary>
    ''' Builds the equity-curve table schema. When formatCurrency is set, each money column becomes
    ''' String and is preceded by a matching "Fmt" string column, while PctChg and PctFromPrev stay
    ''' Double.
    ''' </summary>
    Private Function defineEquityTable(ByVal dataversionID As Integer, ByVal formatCurrency As Boolean) As DataTable
        Dim coltype As System.Type = GetType(Double)
        If formatCurrency = True Then coltype = GetType(String)
        Dim tbl As New DataTable("EquityCurve")
        With tbl
            .Columns.Add("AnalysisID", GetType(Integer))
            .Columns.Add("EquityDate", GetType(DateTime))
            If formatCurrency Then
                .Columns.Add("AmtChgFmt", GetType(String))
            End If
            .Columns.Add("AmtChg", coltype)
            .Columns.Add("PctChg", GetType(Double))
            .Columns.Add("PctFromPrev", GetType(Double))
            If formatCurrency Then
                .Columns.Add("EquityFmt", GetType(String))
            End If
            .Columns.Add("Equity", coltype)
            If formatCurrency Then
                .Columns.Add("CashFmt", GetType(String))
            End If
            .Columns.Add("Cash", coltype)
            If formatCurrency Then
                .Columns.Add("EqOpenNetFmt", GetType(String))
            End If
            .Columns.Add("EqOpenNet", coltype)
            If formatCurrency Then
                .Columns.Add("EqOpenLongFmt", GetType(String))
            End If
            .Columns.Add("EqOpenLong", coltype)
            If formatCurrency Then
                .Columns.Add("EqOpenShortFmt", GetType(String))
            End If
            .Columns.Add("EqOpenShort", coltype)
            If formatCurrency Then
                .Columns.Add("EqOpenGrossFmt", GetType(String))
            End If
            .Columns.Add("EqOpenGross", coltype)
            If formatCurrency Then
                .Columns.Add("EqOpenProfitFmt", GetType(String))
            End If
            .Columns.Add("EqOpenProfit", coltype)
            ' RowID is the only column here with no counterpart in the binary equity record.
            .Columns.Add("RowID", GetType(Integer))
        End With
        Return tbl

    End Function

    ''' <summary>
    ''' Builds an unnamed table schema for trace-log entries: context IDs, bar date, log type and
    ''' text.
    ''' </summary>
    Private Function defineTraceLogTable(ByVal dataversionID As Integer) As DataTable
        Dim tbl As New DataTable
        With tbl
            .Columns.Add("AnalysisID", GetType(Integer))
            .Columns.Add("LogContextID", GetType(Integer))
            .Columns.Add("LogContext2ID", GetType(Integer))
            .Columns.Add("BarDate", GetType(DateTime))
            .Columns.Add("LogTypeID", GetType(Integer))
            .Columns.Add("LogText", GetType(String))
        End With
        Return tbl
    End Function
    ''' <summary>
    ''' NaN maps to the resource's "not available" text; any other value uses the culture's currency
    ''' format, so 1234.5 with en-US gives "$1,234.50".
    ''' </summary>
    Private Function valueToString(ByVal value As Double, ByVal formatCI As CultureInfo) As String
        If Double.IsNaN(value) Then Return pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
        Return value.ToString("c", formatCI)
    End Function

#End Region 'Private Methods
#Region " Public Functions   "
    ''' <summary>
    ''' Returns analysis ID to name for every analysis whose execution belongs to the portfolio, in
    ''' the order of analysis names.
    ''' </summary>
    Public Function PortfolioAnalysisList(ByVal PortfolioID As Integer) As Dictionary(Of Integer, String)
        Dim dic As New Dictionary(Of Integer, String)
        Dim ce As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand
        Dim reader As SqlCeDataReader = Nothing
        Dim analysisID As Integer
        Dim DetailName As String

        Try
            Dim sql As String
            sql = "Select Analysis.ID as AnalysisID, Analysis.Name as AnalysisName "
            sql &= "From Analysis inner Join Execution on Analysis.ExecutionID = Execution.ID "
            sql &= "Inner Join Portfolio on Execution.PortfolioID = Portfolio.ID "
            sql &= "Where Portfolio.ID = " & PortfolioID.ToString & " "
            sql &= "Order By Analysis.Name"

            ' Position the command and Open the connection.
            ce.Open()
            cmd.Connection = ce
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql

            ' SequentialAccess requires columns to be read in select order, which the loop
            ' follows: AnalysisID first, then AnalysisName.
            reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)

            Do While reader.Read
                analysisID = GetDBInteger(reader, "AnalysisID")
                DetailName = GetDBString(reader, "AnalysisName")
                ' Dictionary.Add throws if the same analysis ID appears twice.
                dic.Add(analysisID, DetailName)
            Loop

        Catch ex As Exception

            Throw

        Finally

            If Not reader Is Nothing Then reader.Close()
            cmd.Dispose()
            ce.Close()
            ce.Dispose()

        End Try

        Return dic

    End Function
#End Region 'Public Functions
End Class
