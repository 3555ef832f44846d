Option Strict Off
Option Explicit On

Imports System.Data.SqlServerCe
Imports Microsoft.VisualBasic
Imports pmStruct.pmData
Imports pmError
Imports pmMessageBoxes
Imports pmResources
Imports pmInterface.pmCommon
Imports System.Configuration

Partial Public Class dspExecution
    Inherits dspBase

#Region "  SysGrp - Public Calls -  "

    Public Function GetSysGrpBars(ByVal sysGrpID As Integer, ByRef sgBarDates() As Date) As Integer()
        'Purpose: Load Bar IDs for a Specific SysGrp
        'Return Value: Array of BarIDs Ordered By SystemGroupBarID, the matching dates are returned in sgBarDates
        'Called By: Optimization.vb - Proxy.Optimization_GetBars

        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim SysGrpBarID() As Integer = Nothing
        Dim CurIdx As Integer = 0
        Const NoRows As Integer = 100
        Try

            'SelectStatement
            lngStr = "SELECT SystemGroupBars.barID, bars.BarDate "
            lngStr &= "From SystemGroupBars Inner Join Bars on SystemGroupBars.barID=Bars.BarID "
            lngStr &= "Where SystemGroupID=" & sysGrpID.ToString & " "
            ' Ordering by SystemGroupBarID is what makes index i here refer to the same bar as
            ' index i from GetSysGrpPriceBarDates and GetSysGrpPriceBars. Change all three
            ' together.
            lngStr &= "Order by SystemGroupBarID"
            'Lets Open Connection
            ResultsConnection.Open()
            scmd = New SqlCeCommand(lngStr, ResultsConnection)
            sdr = scmd.ExecuteReader
            ReDim SysGrpBarID(NoRows)
            ReDim sgBarDates(NoRows)
            Do While sdr.Read()
                ' CurIdx is bumped before the store, so slot 0 is never filled. Bar data runs
                ' from 1 to CurIdx, both arrays come back with CurIdx+1 elements, and slot 0
                ' keeps its default.
                CurIdx += 1
                If CurIdx >= SysGrpBarID.Length Then
                    ReDim Preserve SysGrpBarID(SysGrpBarID.Length + 100)
                    ' This is sized from SysGrpBarID after it has already grown, so sgBarDates
                    ' runs ahead of it. The trim after the loop brings both upper bounds back
                    ' to CurIdx.
                    ReDim Preserve sgBarDates(SysGrpBarID.Length + 100)
                End If
                SysGrpBarID(CurIdx) = GetDBInteger(sdr, "BarID")
                sgBarDates(CurIdx) = GetDBDate(sdr, "BarDate", Date.MinValue)
            Loop
            ' With no rows, both the return value and the ByRef sgBarDates become Nothing, not
            ' empty arrays.
            If CurIdx = 0 Then
                SysGrpBarID = Nothing
                sgBarDates = Nothing
            Else
                If CurIdx = 0 Then 'No Rows Returned -- shouldn't happen but just in case
                    SysGrpBarID = Nothing
                    sgBarDates = Nothing
                Else
                    ReDim Preserve SysGrpBarID(CurIdx)
                    ReDim Preserve sgBarDates(CurIdx)
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
            Call CloseResultsConnection()
        End Try
        GetSysGrpBars = SysGrpBarID
    End Function

    Public Function GetSysGrpPrices(ByVal sysGrpID As Integer) As SystemGroupPriceIDS()
        'Purpose: Called to load prices for the selected Calibration
        'Return Value: SystemGroupPriceIDS() - An array of prices for the selected Calibration
        'Called By: Optimization.vb - Proxy.Optimization_GetPrices

        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim SysGrpPIDs() As SystemGroupPriceIDS = Nothing
        Dim CurIdx As Integer = 0
        Const NoRows As Integer = 2000 '2000 Prices
        ReDim SysGrpPIDs(NoRows)
        Try

            'SelectStatement
            lngStr = "SELECT * From SystemGroupPrices "
            lngStr &= "Where SystemGroupID=" & sysGrpID.ToString & " "
            lngStr &= "Order by PriceIdx"
            'Lets Open Connection
            ResultsConnection.Open()
            scmd = New SqlCeCommand(lngStr, ResultsConnection)
            sdr = scmd.ExecuteReader
            Do While sdr.Read()
                If CurIdx >= SysGrpPIDs.Length Then
                    ReDim Preserve SysGrpPIDs(CurIdx + NoRows)
                End If
                ' SystemGroupID is taken from the argument rather than the row; the WHERE
                ' clause makes the two equal.
                SysGrpPIDs(CurIdx).SystemGroupID = sysGrpID
                SysGrpPIDs(CurIdx).PriceID = GetDBInteger(sdr, "PriceID")
                SysGrpPIDs(CurIdx).InstrumentID = GetDBInteger(sdr, "InstrumentID")
                CurIdx += 1
            Loop
            ' This array is 0-based, unlike the bar readers: entries run 0 to CurIdx-1, and no
            ' rows gives Nothing.
            If CurIdx > 0 Then
                ReDim Preserve SysGrpPIDs(CurIdx - 1)
            Else
                SysGrpPIDs = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
            Call CloseResultsConnection()
        End Try

        GetSysGrpPrices = SysGrpPIDs
    End Function

    ''' <summary>
    ''' Runs the same query and ordering as GetSysGrpBars and fills the same 1-based layout, so
    ''' the two results pair index for index.
    ''' </summary>
    Public Function GetSysGrpPriceBarDates(ByVal sysGrpID As Integer) As SystemGroupPriceBarDates()
        'Purpose: Called load Dates for Bars for prices for the selected Calibration

        'Return Value: SystemGroupPriceBarDates() - A list of Bars with dates and price bar id's for the selected Calibration

        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim SGBars() As SystemGroupPriceBarDates = Nothing
        Dim CurIdx As Integer = 0
        Const NoRows As Integer = 100
        Try

            'Order by has to be the same as in GetSysGrpBars
            lngStr = "SELECT SystemGroupBars.barID, bars.BarDate "
            lngStr &= "From SystemGroupBars Inner Join Bars on SystemGroupBars.barID=Bars.BarID "
            lngStr &= "Where SystemGroupID=" & sysGrpID.ToString & " "
            lngStr &= "Order by SystemGroupBarID"

            'Lets Open Connection
            ResultsConnection.Open()
            scmd = New SqlCeCommand(lngStr, ResultsConnection)
            sdr = scmd.ExecuteReader
            ReDim SGBars(NoRows)
            Do While sdr.Read()
                ' Slot 0 stays unused, matching GetSysGrpBars, so index i in both arrays
                ' refers to the same bar.
                CurIdx += 1
                If CurIdx >= SGBars.Length Then
                    ReDim Preserve SGBars(SGBars.Length + 100)
                End If
                'Match to previous set 
                SGBars(CurIdx).PortBarID = GetDBInteger(sdr, "BarID")
                SGBars(CurIdx).BarDate = GetDBDate(sdr, "BarDate", Date.MinValue)
            Loop
            If CurIdx = 0 Then
                SGBars = Nothing
            Else
                ReDim Preserve SGBars(CurIdx)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
            Call CloseResultsConnection()
        End Try
        GetSysGrpPriceBarDates = SGBars
    End Function


    ''' <summary>
    ''' Returns one entry per bar of the group for the single price pID, 1-based and in
    ''' GetSysGrpBars order.
    ''' </summary>
    Public Function GetSysGrpPriceBars(ByVal sysGrpID As Integer, ByVal pID As Integer) _
        As SystemGroupPBar()
        'Comments: The join should bring back a row for every bar, even if the price is missing.
        'Purpose: Called load Prices for bars for prices for the selected Calibration
        'Return Value: SystemGroupPBar() - A list prices for the selected Calibration
        'Called By: GetSysGrpPrices(dspBase.vb)

        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim SGPrices() As SystemGroupPBar = Nothing
        Dim NoRows As Integer = 1000 '1000 Bars??
        Dim CurIdx As Integer = 0
        Try
            'Order by has to be the same as in GetSysGrpBars
            lngStr = "SELECT SystemGroupBars.SystemGroupID, SystemGroupBars.SystemGroupBarID,"
            lngStr &= "sgpb.PriceID, sgpb.OpenPrice, sgpb.HighPrice, sgpb.LowPrice,"
            lngStr &= "sgpb.ClosePrice, sgpb.Volume, sgpb.OpenInterest "
            ' The left join keeps one row per bar of the group. The result therefore has as
            ' many entries as GetSysGrpBars returns for the same group, whether or not this
            ' price has a bar there.
            lngStr &= "FROM SystemGroupBars Left Join "
            lngStr &= "(select * from SystemGroupPriceBars "
            lngStr &= "Where SystemGroupPriceBars.SystemGroupID=" & sysGrpID.ToString _
                & " and SystemGroupPriceBars.PriceID=" & pID.ToString & ") as sgpb on "
            lngStr &= "(SystemGroupBars.SystemGroupID=sgpb.SystemGroupID and SystemGroupBars.SystemGroupBarID=sgpb.SystemGroupBarID) "
            lngStr &= "Where SystemGroupBars.SystemGroupID=" & sysGrpID.ToString & " "
            lngStr &= "Order by SystemGroupBars.SystemGroupBarID"

            'Lets Open Connection
            ResultsConnection.Open()
            scmd = New SqlCeCommand(lngStr, ResultsConnection)
            sdr = scmd.ExecuteReader
            ReDim SGPrices(NoRows)
            Do While sdr.Read()
                ' Same 1-based layout as GetSysGrpBars: slot 0 is unused and the entry count
                ' is CurIdx.
                CurIdx += 1
                ' The array grows by 2000 once the initial 1000 slots are passed. For example,
                ' the 1001st row lifts the upper bound to 3000.
                If CurIdx > NoRows Then
                    NoRows += 2000
                    ReDim Preserve SGPrices(NoRows)
                End If
                ' PriceID comes only from the joined subquery, so a null here means this price
                ' has no bar at this point. The entry is flagged IsMissing and its price
                ' fields stay at zero.
                If IsDBIntegerNull(sdr, "PriceID") Then
                    SGPrices(CurIdx).IsMissing = True
                Else
                    SGPrices(CurIdx).IsMissing = False
                    SGPrices(CurIdx).Open = GetDBDouble(sdr, "OpenPrice")
                    SGPrices(CurIdx).High = GetDBDouble(sdr, "HighPrice")
                    SGPrices(CurIdx).Low = GetDBDouble(sdr, "LowPrice")
                    SGPrices(CurIdx).Close = GetDBDouble(sdr, "ClosePrice")
                    SGPrices(CurIdx).Volume = GetDBDouble(sdr, "Volume")
                    SGPrices(CurIdx).OpenInterest = GetDBDouble(sdr, "OpenInterest")
                End If
            Loop
            If CurIdx = 0 Then
                SGPrices = Nothing
            Else
                ReDim Preserve SGPrices(CurIdx)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
            Call CloseResultsConnection()
        End Try
        GetSysGrpPriceBars = SGPrices
    End Function


    Public Function GetStratGrpTradingInsts(ByVal sysGrpID As Integer,
                                            ByRef sgSessions As Dictionary(Of Integer, String)) _
        As Integer()
        'Created for SessionFiltering.
        '   Change Description: New Trading Session functionality.
        '   The names of the defined sessions are stored with the PortfolioGroup, in XmlDocument Format, LoadedSessions Column.
        '   The names that are actually assigned to Trading Instruments are stored in the generic "StrategyGroup_Trading Instrument" table.

        'SessionName is nullable.  If it is not null, the Instrument will be run once for every Instance of that
        'Session name. On its own iteration, it will receive the Start and End date for that session (typically the first and last date
        'of that session period).
        'If SessionName is null, Start and End Date supplied to the Instrument execution Is from the overall Simulation Start/End.
        'pID and sessionName rows sort by Index.  Trading Instruments which run multiple times for different sessions all are sorted(Index) together.
        'Example "Pos", Index,1, pid1
        '        "Pos", Index,2, pid2
        '        "End", Index,3, pid1
        'pID, in this sort, can repeat.
        'As we find sessionName for that idx, we will add an entry to the dictionary sgSessions.  
        'The dictionary will get created here as the pmDSIdx of the price will repeat for different sessions.

        sgSessions = New Dictionary(Of Integer, String)
        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim Prices() As Integer = Nothing
        Dim sessionName As String = ""
        Dim CurIdx As Integer = 0
        Const NoRows As Integer = 2000 '2000 Prices
        ReDim Prices(NoRows)
        Try

            'SelectStatement
            lngStr = "SELECT PriceID, SessionName From SystemGroupTradingInstruments "
            lngStr &= "Where SystemGroupID=" & sysGrpID.ToString & " "
            ' Rows come back in SystemGroupTradingInstIDX order, and nothing here removes
            ' repeated PriceIDs.
            lngStr &= "Order by SystemGroupTradingInstIDX"
            'Now select all the Rows in the SystemGroupTradingInstruments Table
            'Lets Open Connection
            ResultsConnection.Open()
            scmd = New SqlCeCommand(lngStr, ResultsConnection)
            sdr = scmd.ExecuteReader
            Do While sdr.Read()
                If CurIdx >= Prices.Length Then
                    ReDim Preserve Prices(CurIdx + NoRows)
                End If
                Prices(CurIdx) = GetDBInteger(sdr, "PriceID")
                sessionName = GetDBString(sdr, "SessionName")
                If sessionName <> "" Then
                    ' The dictionary is keyed by the row's index in the result, not by
                    ' PriceID, so a PriceID may carry a different session name on each of
                    ' its rows. Rows with an empty name (VB compares Nothing as equal to "")
                    ' add no entry but still put their PriceID in the result.
                    sgSessions.Add(CurIdx, sessionName)
                End If
                CurIdx += 1
            Loop
            ' The result is 0-based, entries 0 to CurIdx-1, unlike the bar readers; no rows
            ' gives Nothing.
            If CurIdx > 0 Then
                ReDim Preserve Prices(CurIdx - 1)
            Else
                Prices = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
            Call CloseResultsConnection()
        End Try

        GetStratGrpTradingInsts = Prices
    End Function

    ''' <summary>
    ''' Same rows and order as GetStratGrpTradingInsts, but without session names. The result is
    ''' 0-based and Nothing when empty.
    ''' </summary>
    Public Function GetSysGrpTradingInsts(ByVal sysGrpID As Integer) As Integer()
        'Purpose: Called to load trading instruments for the selected Calibration
        'Return Value: Integer() - An array of price IDs for the selected Calibration
        'Called By: Optimization.vb - Proxy.Optimization_GetPrices

        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim Prices() As Integer = Nothing
        Dim CurIdx As Integer = 0
        Const NoRows As Integer = 2000 '2000 Prices
        ReDim Prices(NoRows)
        Try

            'SelectStatement
            lngStr = "SELECT PriceID From SystemGroupTradingInstruments "
            lngStr &= "Where SystemGroupID=" & sysGrpID.ToString & " "
            lngStr &= "Order by SystemGroupTradingInstIDX"
            'Now select all the Rows in the SystemGroupTradingInstruments Table
            'Lets Open Connection
            ResultsConnection.Open()
            scmd = New SqlCeCommand(lngStr, ResultsConnection)
            sdr = scmd.ExecuteReader
            Do While sdr.Read()
                If CurIdx >= Prices.Length Then
                    ReDim Preserve Prices(CurIdx + NoRows)
                End If
                Prices(CurIdx) = GetDBInteger(sdr, "PriceID")
                CurIdx += 1
            Loop
            If CurIdx > 0 Then
                ReDim Preserve Prices(CurIdx - 1)
            Else
                Prices = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
            Call CloseResultsConnection()
        End Try

        GetSysGrpTradingInsts = Prices
    End Function

    Public Function GetSysGrpStrategies(ByVal sysGrpID As Integer) As SystemGroupStrategy()
        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim CurIdx As Integer = 0
        Dim SysGrpStrats() As SystemGroupStrategy = Nothing
        ' ReDim Preserve on a Nothing array just allocates it, giving 101 empty slots.
        ReDim Preserve SysGrpStrats(100)
        Try

            'SelectStatement
            lngStr = "SELECT * "
            lngStr &= "FROM SystemGroupStrategy "
            lngStr &= "Where SystemGroupID=" & sysGrpID.ToString & " "
            lngStr &= "Order by ProcessOrder"
            ' The connection stays open past this reader's Finally so the parameter queries
            ' below can reuse it. It is closed only after every strategy has its parameters.
            ResultsConnection.Open()
            scmd = New SqlCeCommand(lngStr, ResultsConnection)
            sdr = scmd.ExecuteReader
            Do While sdr.Read()
                If CurIdx >= SysGrpStrats.Length Then
                    ReDim Preserve SysGrpStrats(CurIdx + 100)
                End If
                SysGrpStrats(CurIdx).SystemGroupId = GetDBInteger(sdr, "SystemGroupId")
                SysGrpStrats(CurIdx).StrategyInstId = GetDBInteger(sdr, "StrategyInstId")
                SysGrpStrats(CurIdx).Name = GetDBString(sdr, "Name")
                SysGrpStrats(CurIdx).Modified = GetDBDate(sdr, "Modified", Date.MinValue)
                SysGrpStrats(CurIdx).StrategyType = GetDBString(sdr, "StrategyType")
                SysGrpStrats(CurIdx).StrategyVersion = GetDBString(sdr, "StrategyVersion")
                SysGrpStrats(CurIdx).StrategyText = GetDBString(sdr, "StrategyText")
                SysGrpStrats(CurIdx).StrategyDLLName = GetDBString(sdr, "StrategyDLLName")
                SysGrpStrats(CurIdx).StrategyDLLClass = GetDBString(sdr, "StrategyDLLClass")
                ' Parameters are filled in the second pass below, after this reader has been
                ' closed.
                SysGrpStrats(CurIdx).Parameters = Nothing
                CurIdx += 1
            Loop

            If CurIdx > 0 Then
                ReDim Preserve SysGrpStrats(CurIdx - 1)
            Else
                SysGrpStrats = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
        End Try

        ' With no strategy rows CurIdx is 0, this loop does not run and Nothing is returned.
        For i As Integer = 0 To CurIdx - 1
            SysGrpStrats(i).Parameters = _
                    GetSysGrpStrategyParameters(ResultsConnection, _
                                                SysGrpStrats(i).SystemGroupId, _
                                                SysGrpStrats(i).StrategyInstId)
        Next

        CloseResultsConnection()

        GetSysGrpStrategies = SysGrpStrats
    End Function

    ''' <summary>
    ''' This runs on the caller's connection, which must already be open; it is neither opened
    ''' nor closed here. Each returned element holds four parallel lists of equal length for one
    ''' DataIndex.
    ''' </summary>
    Public Function GetSysGrpRefInstruments(ByVal rconn As SqlCeConnection, _
                                           ByVal sysGrpID As Integer) _
                                           As SystemGroupReferenceSeries()
        'Purpose: Return an array of lists of reference instrument and PriceCompressionPairs for a strategy group
        'Table read is: "StrategyGroup_ReferenceInstrument"

        'Each DataIndex is the recipient of a RefInstList -- could be a reference instrument of an indicator
        'For every DataIndex the lists hold the trading instruments with their price, compression and minutes.
        'Null priceID, Null compressionID means "Use native"

        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim noRows As Integer = 0
        Dim dIdx As Integer = 0
        Dim DataIndex As Integer = 0
        Dim lastDataIdx As Integer = 0
        Dim RefInstrumentsId() As SystemGroupReferenceSeries = Nothing
        Try

            'SelectStatement
            lngStr = "SELECT DataIndex, TradingInstrumentID, PriceID, OverrideDefaultInterval, CompressionID, Minutes "
            lngStr &= "FROM StrategyGroup_ReferenceInstrument "
            lngStr &= "Where StrategyGroupID=" & sysGrpID.ToString & " "
            lngStr &= "Order by DataIndex"
            scmd = New SqlCeCommand(lngStr, rconn)
            sdr = scmd.ExecuteReader
            Do While sdr.Read()
                DataIndex = GetDBInteger(sdr, "DataIndex")
                ' Groups rely on the ORDER BY DataIndex, so each distinct DataIndex must form
                ' one contiguous run of rows. lastDataIdx starts at 0 and 0 also means "no
                ' group yet", so every DataIndex value must be nonzero.
                If DataIndex <> lastDataIdx Then
                    ' This closes the previous group: its four parallel lists are trimmed to
                    ' the noRows entries actually filled.
                    If lastDataIdx <> 0 Then
                        ReDim Preserve RefInstrumentsId(dIdx - 1).TradingInstrumentID(noRows - 1)
                        ReDim Preserve RefInstrumentsId(dIdx - 1).PriceID(noRows - 1)
                        ReDim Preserve RefInstrumentsId(dIdx - 1).CompressionID(noRows - 1)
                        ReDim Preserve RefInstrumentsId(dIdx - 1).Minutes(noRows - 1)
                    End If
                    If dIdx = 0 Then
                        ReDim RefInstrumentsId(dIdx)
                    Else
                        ReDim Preserve RefInstrumentsId(dIdx)
                    End If
                    RefInstrumentsId(dIdx).DataIndex = DataIndex
                    ' OverrideDefaultInterval is read from the first row of each DataIndex
                    ' only. Later rows of the same index do not change it.
                    RefInstrumentsId(dIdx).OverrideDefaultInterval = GetDBBit(sdr, "OverrideDefaultInterval")
                    ReDim RefInstrumentsId(dIdx).TradingInstrumentID(100)
                    ReDim RefInstrumentsId(dIdx).PriceID(100)
                    ReDim RefInstrumentsId(dIdx).CompressionID(100)
                    ReDim RefInstrumentsId(dIdx).Minutes(100)
                    noRows = 0
                    dIdx = dIdx + 1
                    lastDataIdx = DataIndex
                End If
                ' The four lists grow together and always share one length. For example, the
                ' 102nd row of a group (noRows 101, length 101) raises each upper bound to
                ' 200.
                If noRows >= RefInstrumentsId(dIdx - 1).TradingInstrumentID.Length Then
                    ReDim Preserve RefInstrumentsId(dIdx - 1).TradingInstrumentID(noRows - 1 + 100)
                    ReDim Preserve RefInstrumentsId(dIdx - 1).PriceID(noRows - 1 + 100)
                    ReDim Preserve RefInstrumentsId(dIdx - 1).CompressionID(noRows - 1 + 100)
                    ReDim Preserve RefInstrumentsId(dIdx - 1).Minutes(noRows - 1 + 100)
                End If
                RefInstrumentsId(dIdx - 1).TradingInstrumentID(noRows) = GetDBInteger(sdr, "TradingInstrumentID")
                RefInstrumentsId(dIdx - 1).PriceID(noRows) = GetDBInteger(sdr, "PriceID")
                RefInstrumentsId(dIdx - 1).CompressionID(noRows) = GetDBInteger(sdr, "CompressionID")
                RefInstrumentsId(dIdx - 1).Minutes(noRows) = GetDBInteger(sdr, "Minutes")
                noRows = noRows + 1
            Loop
            ' The last group is trimmed here because no later DataIndex change triggers it.
            ' With no rows at all, the result is Nothing.
            If lastDataIdx <> 0 Then
                If noRows > 0 Then
                    ReDim Preserve RefInstrumentsId(dIdx - 1).TradingInstrumentID(noRows - 1)
                    ReDim Preserve RefInstrumentsId(dIdx - 1).PriceID(noRows - 1)
                    ReDim Preserve RefInstrumentsId(dIdx - 1).CompressionID(noRows - 1)
                    ReDim Preserve RefInstrumentsId(dIdx - 1).Minutes(noRows - 1)
                Else 'Hmm, shouldn't happen
                    RefInstrumentsId(dIdx - 1).TradingInstrumentID = Nothing
                    RefInstrumentsId(dIdx - 1).PriceID = Nothing
                    RefInstrumentsId(dIdx - 1).CompressionID = Nothing
                    RefInstrumentsId(dIdx - 1).Minutes = Nothing
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
        End Try

        Return RefInstrumentsId
    End Function

    Public Function GetStrategyGroupConfig(ByVal stratGrpID As Integer) As Dictionary(Of String, String)
        'Purpose: Return a Dictionary with all of the strategy group "Configuration" 
        Dim StrategyGroupConfig As New Dictionary(Of String, String)

        Try
            ResultsConnection.Open()

            ' LoadStrategyGroupConfig runs on the connection opened here, and its result
            ' replaces the dictionary created above.
            StrategyGroupConfig = LoadStrategyGroupConfig(ResultsConnection, stratGrpID)

        Catch ex As Exception
            Throw ex
        Finally
            Call CloseResultsConnection()
        End Try
        Return StrategyGroupConfig
    End Function

    ''' <summary>
    ''' This reads on the caller's open connection and leaves it open. No rows gives an empty
    ''' dictionary.
    ''' </summary>
    Public Function LoadStrategyGroupConfig(ByVal rconn As SqlCeConnection, ByVal stratGrpID As Integer) As Dictionary(Of String, String)
        'Purpose: Return a Dictionary with all of the strategy group "Configuration" 
        Dim scmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim lngStr As String = ""
        Dim key As String = ""
        Dim value As String = ""
        Dim StrategyGroupConfig As New Dictionary(Of String, String)

        Try

            'SelectStatement
            lngStr = "SELECT * "
            lngStr &= "FROM StrategyGroup_Config "
            lngStr &= "Where StrategyGroupID=" & stratGrpID.ToString
            scmd = New SqlCeCommand(lngStr, rconn)
            sdr = scmd.ExecuteReader

            Do While sdr.Read()
                '' Populate StrategyGroupConfig Dictionary
                key = GetDBString(sdr, "ConfigKey")
                value = GetDBString(sdr, "ConfigValue")
                ' ConfigKey must be unique within a group. A repeated key makes Add throw, and
                ' no configuration is returned.
                StrategyGroupConfig.Add(key, value)
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not sdr Is Nothing Then
                sdr.Close()
            End If
            scmd.Dispose()
        End Try

        Return StrategyGroupConfig
    End Function

    ''' <summary>
    ''' This reads on the caller's open connection. The Using blocks dispose the command and
    ''' reader but leave the connection open. Parameters come back in SysGrpStratParmID order,
    ''' as an empty list (never Nothing) when there are none.
    ''' </summary>
    Public Function GetSysGrpStrategyParameters(ByVal rconn As SqlCeConnection, ByVal sysGrpID As Integer, ByVal stratInstID As Integer) As List(Of SystemGroupStrategyParameter)
        Dim Params As New List(Of SystemGroupStrategyParameter)

        Dim selectStatement As System.Text.StringBuilder = New System.Text.StringBuilder("SELECT * FROM SystemGroupStrategyParameter")
        selectStatement.Append(" Where SystemGroupID=").Append(sysGrpID)
        selectStatement.Append(" And StrategyInstanceID=").Append(stratInstID)
        selectStatement.Append(" Order by SysGrpStratParmID")

        Using scmd = New SqlCeCommand(selectStatement.ToString(), rconn)
            Using sdr = scmd.ExecuteReader
                While sdr.Read
                    Dim newParam As SystemGroupStrategyParameter
                    newParam.Name = GetDBString(sdr, "Name")
                    newParam.Descr = GetDBString(sdr, "Descr")
                    newParam.ParamType = GetDBInteger(sdr, "Paramtype")
                    newParam.Ranged = GetDBBit(sdr, "Ranged")
                    newParam.MinValue = GetDBDouble(sdr, "MinValue")
                    newParam.MaxValue = GetDBDouble(sdr, "MaxValue")
                    ' The database column is named Step; here it fills ParmStep.
                    newParam.ParmStep = GetDBDouble(sdr, "Step")
                    newParam.InstanceValue = GetDBString(sdr, "InstanceValue")
                    newParam.Iterations = GetDBInteger(sdr, "Iterations")
                    Params.Add(newParam)
                End While
            End Using

        End Using

        Return Params

    End Function

    ''' <summary>
    ''' The caller supplies an open connection, which is left open. Rows come back ordered by
    ''' Name, and no rows gives an empty list.
    ''' </summary>
    Public Function GetSysGrpMMParameters(ByVal rconn As SqlCeConnection, ByVal sysGrpID As Integer) As List(Of ParameterRecord)
        Dim par As ParameterRecord
        Dim MMParameters As New List(Of ParameterRecord)
        Dim lngStr As String = "SELECT * FROM StrategyGroup_MMParameter Where StrategyGroupId=" & sysGrpID.ToString & " Order by Name"
        Using scmd = New SqlCeCommand(lngStr, rconn)
            Using sdr = scmd.ExecuteReader
                While sdr.Read
                    par.Name = GetDBString(sdr, "Name")
                    par.Description = GetDBString(sdr, "Descr")
                    par.Type = GetDBInteger(sdr, "ParamType")
                    par.Ranged = GetDBBit(sdr, "Ranged")
                    par.Min = GetDBDouble(sdr, "MinValue")
                    par.Max = GetDBDouble(sdr, "MaxValue")
                    par.ParmStep = GetDBDouble(sdr, "Step")
                    par.Value = GetDBString(sdr, "InstanceValue")
                    ' DefaultValue starts equal to the stored InstanceValue, and CurVal always
                    ' starts at 0.
                    par.DefaultValue = par.Value
                    par.CurVal = 0
                    MMParameters.Add(par)
                    ' Five log lines are written for every parameter row read.
                    PexErrorLog.WriteBTLog("dspExecution.GetSysGrpMMParameters For GroupID = " & System.Convert.ToString(sysGrpID), Nothing)
                    PexErrorLog.WriteBTLog("  Name  = " & par.Name, Nothing)
                    PexErrorLog.WriteBTLog("  Descr = " & par.Description, Nothing)
                    PexErrorLog.WriteBTLog("  Type  = " & System.Convert.ToString(par.Type), Nothing)
                    PexErrorLog.WriteBTLog("  Value = " & System.Convert.ToString(par.Value), Nothing)
                End While
            End Using
        End Using
        Return MMParameters
    End Function

#End Region

End Class
