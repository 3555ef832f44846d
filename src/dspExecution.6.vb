' Reads and writes execution data in a SQL Server Compact results database. It inserts strategy
' parameters, reference instruments and trace log rows, and loads system group IDs, bar dates,
' portfolio stops, allocation settings, constraints and system group definitions. Most public
' methods open ResultsConnection themselves and close it in Finally through
' CloseResultsConnection. Helpers that take a connection argument run on the caller's already open
' connection and leave it open. Variable-length results are built in arrays grown with ReDim
' Preserve, several methods return Nothing when no rows match, and exceptions are rethrown after
' the reader and command are released.
Imports pmStruct.pmData
Imports pmReports.pmReportsData
Imports pmReports.Reports
Imports System.Data.SqlServerCe
Imports pmError
Imports pmError.PexErrorLog
Imports pmInterface.PxInterface

Partial Public Class dspExecution
    Inherits dspBase

    ''' <summary>
    ''' Inserts one strategy parameter row on the caller's open connection, which this method
    ''' neither opens nor closes. It returns how many values the parameter will take during
    ''' iteration. The count starts at 1 and changes only for a ranged parameter with a nonzero
    ''' step, where GetNumberOfParameterIterations derives it from Min, Max and ParmStep. Non-ranged
    ''' or zero-step parameters therefore report and store a single iteration.
    ''' </summary>
    Private Function AddExecSystemGroupStrategyParameter(ByVal rconn As SqlCeConnection, ByVal p As PortfolioParameterRecord) As Integer
        Dim astrStatement As String
        Dim aCommand As New SqlCeCommand
        Dim iNoOfIterations As Integer = 1
        Try
            astrStatement = "INSERT INTO SystemGroupStrategyParameter (SystemGroupID, StrategyInstanceID, Name, Descr, ParamType,"
            astrStatement += " Ranged, MinValue, MaxValue, Step, InstanceValue, Iterations) "
            astrStatement += "VALUES (@SystemGroupID, @StrategyInstanceID, @Name, @Descr, @ParamType,"
            astrStatement += " @Ranged, @MinValue, @MaxValue, @Step, @InstanceValue, @Iterations) "
            aCommand = New SqlCeCommand(astrStatement, rconn)
            aCommand.CommandType = CommandType.Text

            aCommand.Parameters.Add("@SystemGroupID", SqlDbType.Int).Value = p.SystemGroupId
            aCommand.Parameters.Add("@StrategyInstanceID", SqlDbType.Int).Value = p.StrategyInstanceId
            aCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = p.Parm.Name
            aCommand.Parameters.Add("@Descr", SqlDbType.NVarChar, 100).Value = p.Parm.Description
            aCommand.Parameters.Add("@ParamType", SqlDbType.Int).Value = p.Parm.Type
            ' Ranged is stored as an integer flag, 1 or 0, rather than a bit parameter.
            If p.Parm.Ranged Then
                aCommand.Parameters.Add("@Ranged", SqlDbType.Int).Value = 1
                ' A zero step is excluded here, so such a parameter keeps the default count of 1
                ' and GetNumberOfParameterIterations never receives a zero step.
                If p.Parm.ParmStep <> 0 Then
                    iNoOfIterations = GetNumberOfParameterIterations(p.Parm.Min, p.Parm.Max, p.Parm.ParmStep)
                End If
            Else
                aCommand.Parameters.Add("@Ranged", SqlDbType.Int).Value = 0
            End If
            aCommand.Parameters.Add("@MinValue", SqlDbType.Float).Value = p.Parm.Min
            aCommand.Parameters.Add("@MaxValue", SqlDbType.Float).Value = p.Parm.Max
            aCommand.Parameters.Add("@Step", SqlDbType.Float).Value = p.Parm.ParmStep
            ' The instance value is stored as text whatever the parameter type, so readers convert
            ' it back according to ParamType.
            aCommand.Parameters.Add("@InstanceValue", SqlDbType.NVarChar, 100).Value = p.Parm.Value.ToString
            ' The same count is both persisted in the Iterations column and returned to the
            ' caller, so the two always agree.
            aCommand.Parameters.Add("@Iterations", SqlDbType.Int).Value = iNoOfIterations
            aCommand.ExecuteNonQuery()

        Catch e As Exception
            Throw e
        Finally
            aCommand.Dispose()
        End Try

        Return iNoOfIterations
    End Function

    ''' <summary>
    ''' Inserts one reference instrument row for a strategy group on the caller's open connection.
    ''' All values are integers formatted straight into the statement text, and the override flag
    ''' becomes the literal 1 or 0.
    ''' </summary>
    Private Sub AddExecStrategyGroupReferenceInstrument(ByVal rconn As SqlCeConnection,
                ByVal iSysGrpID As Integer, ByVal iDataIndex As Integer,
                ByVal iPriceID As Integer,
                ByVal iReferenceInstrumentID As Integer, ByVal iTradingInstrumentID As Integer,
                ByVal iCompression As Integer, ByVal iMinutes As Integer, ByVal bOverrideDefaultInterval As Boolean)
        Dim astrStatement As String
        Dim aCommand As New SqlCeCommand
        Try
            astrStatement = "INSERT INTO StrategyGroup_ReferenceInstrument (StrategyGroupID, DataIndex, PriceID, ReferenceInstrumentID, TradingInstrumentID, CompressionID, Minutes, OverrideDefaultInterval) "
            astrStatement += "VALUES ("
            astrStatement += iSysGrpID.ToString & ","
            astrStatement += iDataIndex.ToString & ","
            astrStatement += iPriceID.ToString & ","
            astrStatement += iReferenceInstrumentID.ToString & ","
            astrStatement += iTradingInstrumentID.ToString & ","
            astrStatement += iCompression.ToString & ","
            astrStatement += iMinutes.ToString & ","
            If bOverrideDefaultInterval Then
                astrStatement += "1)"
            Else
                astrStatement += "0)"
            End If
            aCommand = New SqlCeCommand(astrStatement, rconn)
            aCommand.ExecuteNonQuery()

        Catch e As Exception
            Throw e
        Finally
            aCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes one trace log row to the results database. It initializes and opens ResultsConnection
    ''' itself, then closes it in Finally, so each call is a self-contained open, insert and close.
    ''' </summary>
    Public Sub AddExecTraceLog(AnalysisID As Integer,
              LogContextID As Integer, LogContext2ID As Integer, LType As Integer, logString As String)
        InitResultsConnection()
        Dim astrStatement As String
        astrStatement = "INSERT INTO TraceLog (AnalysisID,LogContextID,LogContext2ID,LogTypeID,LogText) "
        astrStatement += "VALUES (@AnalysisID,@ContextID,@Context2ID,@TypeID,@LogText) "
        ResultsConnection.Open()
        Dim aCommand As New SqlCeCommand(astrStatement, ResultsConnection)
        Try
            aCommand.Parameters.Add("@AnalysisID", SqlDbType.Int).Value = AnalysisID
            aCommand.Parameters.Add("@ContextID", SqlDbType.Int).Value = LogContextID
            aCommand.Parameters.Add("@Context2ID", SqlDbType.Int).Value = LogContext2ID
            aCommand.Parameters.Add("@TypeID", SqlDbType.Int).Value = LType
            ' No length is given for LogText, so the parameter size is taken from the string that
            ' is passed in.
            aCommand.Parameters.Add("@LogText", SqlDbType.NVarChar).Value = logString
            aCommand.CommandType = CommandType.Text
            aCommand.ExecuteNonQuery()
        Catch e As Exception
            Throw e
        Finally
            aCommand.Dispose()
            CloseResultsConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the SystemGroupIDs ordered by TradingOrder, or Nothing when the table is empty. The
    ''' buffer starts with 101 slots and grows by 100 whenever the count reaches its length. For
    ''' example, on the 101st row iCtr is 101, which equals the length, so the array is resized to
    ''' 202 slots.
    ''' </summary>
    Public Function GetExecSystemGroupIDS() As Integer()
        Dim aCommand As New SqlCeCommand
        Dim aReader As SqlCeDataReader = Nothing
        Dim cSQL As String
        Dim iSystemGroupIDs() As Integer = Nothing
        Dim iCtr As Integer = 0

        ReDim iSystemGroupIDs(100)
        Try
            cSQL = "SELECT SystemGroupID FROM SystemGroups Order by TradingOrder "
            ResultsConnection.Open()
            aCommand = New SqlCeCommand(cSQL, ResultsConnection)
            aReader = aCommand.ExecuteReader()
            Do While aReader.Read()
                iCtr = iCtr + 1
                If iCtr >= iSystemGroupIDs.Length Then
                    ReDim Preserve iSystemGroupIDs(iCtr + 100)
                End If
                ' iCtr is the count after increment, so each ID is stored at index iCtr - 1, which
                ' keeps the array zero-based and dense.
                iSystemGroupIDs(iCtr - 1) = GetDBInteger(aReader, "SystemGroupID")
            Loop
            If iCtr = 0 Then
                iSystemGroupIDs = Nothing
            Else
                ' Trims the buffer to exactly iCtr elements. For example, three rows give ReDim
                ' Preserve (2), an array of length 3.
                ReDim Preserve iSystemGroupIDs(iCtr - 1)
            End If
        Catch e As Exception
            Throw e
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
            End If
            aCommand.Dispose()
            CloseResultsConnection()
        End Try

        Return iSystemGroupIDs

    End Function

    ''' <summary>
    ''' Returns the bar dates in BarID order, or Nothing when there are no bars. The buffer starts
    ''' at 501 slots and grows by 500 as the counter reaches its length.
    ''' </summary>
    Public Function GetExecPortfolioBarDates() As Date()
        Dim aCommand As New SqlCeCommand
        Dim aReader As SqlCeDataReader = Nothing
        Dim cSQL As String
        Dim dBarDates() As Date = Nothing
        Dim iCtr As Integer = 0

        Try
            cSQL = "SELECT barDate From Bars Order by BarID"
            ReDim dBarDates(500)
            ResultsConnection.Open()
            aCommand = New SqlCeCommand(cSQL, ResultsConnection)
            aReader = aCommand.ExecuteReader()
            Do While aReader.Read()
                iCtr = iCtr + 1
                If iCtr >= dBarDates.Length Then
                    ReDim Preserve dBarDates(iCtr + 500)
                End If
                ' A null barDate is read as Date.MinValue, the default passed to GetDBDate.
                dBarDates(iCtr) = GetDBDate(aReader, "barDate", Date.MinValue)
            Loop
            If iCtr = 0 Then
                dBarDates = Nothing
            Else
                ReDim Preserve dBarDates(iCtr)
            End If

        Catch e As Exception
            Throw e
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
            End If
            aCommand.Dispose()
            CloseResultsConnection()
        End Try

        Return dBarDates

    End Function

    ''' <summary>
    ''' Loads the stop components configured for the current portfolio, PortfolioDSP.DetailId,
    ''' together with their parameters. It returns Nothing when the portfolio has no stops.
    ''' </summary>
    Public Function GetPortfolioStops() As PortfolioStopStrategy()
        Dim aCommand As SqlCeCommand = Nothing
        Dim aReader As SqlCeDataReader = Nothing
        Dim cSQL As String

        Try
            cSQL = "Select * From Portfolio_Stop WHERE PortfolioID=" & Me.PortfolioDSP.DetailId.ToString
            ResultsConnection.Open()
            aCommand = New SqlCeCommand(cSQL, ResultsConnection)
            aReader = aCommand.ExecuteReader

            Dim sStops() As PortfolioStopStrategy = Nothing
            Dim st As New PortfolioStopStrategy
            Dim ct As Integer = 0

            While aReader.Read = True
                st = New PortfolioStopStrategy
                st.ComponentID = GetDBInteger(aReader, "ComponentID")
                st.ComponentName = GetDBString(aReader, "ComponentName")
                st.DLLName = GetDBString(aReader, "DLLName")
                st.DLLClass = GetDBString(aReader, "DLLClass")
                st.ComponentDescr = GetDBString(aReader, "ComponentDescr")
                ' The array is created on the first row and then extended by one element per row,
                ' so its length always equals ct.
                If ct = 0 Then
                    ReDim sStops(0)
                Else
                    ReDim Preserve sStops(ct)
                End If
                sStops(ct) = st
                ct += 1
            End While

            ' The reader is closed before the per-stop parameter queries run on the same
            ' connection. When ct is 0 the loop body never runs, so a Nothing array is never
            ' indexed.
            aReader.Close()
            For i As Integer = 0 To ct - 1
                ' Each stop's parameters are fetched with a separate query keyed by portfolio and
                ' component.
                sStops(i).Parms = GetPortfolioStopParameters(ResultsConnection, Me.PortfolioDSP.DetailId, sStops(i).ComponentID)
            Next

            Return sStops
        Catch e As Exception
            Throw e
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
            End If
            aCommand.Dispose()
            CloseResultsConnection()
        End Try

    End Function

    ''' <summary>
    ''' Reads the stored parameters for one stop component, ordered by Name, on a connection the
    ''' caller has already opened and keeps ownership of. It returns Nothing when the component has
    ''' no parameters.
    ''' </summary>
    Public Function GetPortfolioStopParameters(ByVal conn As SqlCeConnection, ByVal portfolioID As Integer, ByVal componentID As Integer) As ParameterRecord()
        Dim aCommand As SqlCeCommand = Nothing
        Dim aReader As SqlCeDataReader = Nothing

        Try
            Dim cSQL As String = String.Format("SELECT * FROM Portfolio_StopParameter Where PortfolioID={0} AND ComponentID={1} Order by Name", portfolioID, componentID)
            aCommand = New SqlCeCommand(cSQL, conn)
            aReader = aCommand.ExecuteReader()

            Dim pCt As Integer = 0
            Dim aParameter As New ParameterRecord
            Dim parameters() As ParameterRecord = Nothing

            Do While aReader.Read()
                aParameter = New ParameterRecord
                aParameter.Name = GetDBString(aReader, "Name")
                aParameter.Description = GetDBString(aReader, "Descr")
                aParameter.Type = CType(GetDBInteger(aReader, "ParamType"), enumParamType)
                aParameter.Ranged = GetDBBit(aReader, "Ranged")
                aParameter.Min = GetDBDouble(aReader, "MinValue")
                aParameter.Max = GetDBDouble(aReader, "MaxValue")
                aParameter.ParmStep = GetDBDouble(aReader, "Step")
                aParameter.Value = GetDBString(aReader, "ParamValue")
                ' DefaultValue is set to the stored value, so a freshly loaded parameter starts
                ' out with its value equal to its default.
                aParameter.DefaultValue = aParameter.Value
                If pCt > 0 Then
                    ReDim Preserve parameters(pCt)
                Else
                    ReDim parameters(0)
                End If
                parameters(pCt) = aParameter
                pCt += 1
            Loop
            aReader.Close()
            ' Setting the reader to Nothing after closing it lets the Finally block skip a second
            ' Close on the success path.
            aReader = Nothing

            Return parameters
        Catch e As Exception
            Throw e
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
            End If
            aCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct strategy names whose StrategyType is the text '2'; the appended integer
    ''' is formatted into the quoted literal.
    ''' </summary>
    Public Function GetPortfolioELStrategyNames() As IList(Of String)
        Dim strategies As New List(Of String)
        Dim SQL As New Text.StringBuilder("SELECT Distinct Name FROM SystemGroupStrategy Where StrategyType='")
        SQL.Append(2).Append("' ")
        Try
            ResultsConnection.Open()
            Using aCommand As SqlCeCommand = New SqlCeCommand(SQL.ToString, ResultsConnection)
                Using aReader As SqlCeDataReader = aCommand.ExecuteReader
                    Do While aReader.Read
                        strategies.Add(GetDBString(aReader, "Name"))
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ' Logs the full statement and the exception message before rethrowing, so the caller
            ' still sees the exception while the log records which query failed.
            PexErrorLog.Write("dspExecution.GetPortfolioELStrategyNames - Exception Executing Statement " & SQL.ToString)
            PexErrorLog.Write("   Details: " & ex.Message)
            Throw ex
        Finally
            CloseResultsConnection()
        End Try
        Return strategies
    End Function

    ''' <summary>
    ''' Loads the allocation type for one system group in the current portfolio, taking only the
    ''' first row returned. Allocation parameters are loaded only when that type is positive, so a
    ''' group with no positive type comes back with AllocationParms left unset.
    ''' </summary>
    Public Function GetExecPortfolioGroupAllocationBySysGrpID(ByVal sysGrpID As Integer) As SystemGroupAllocationRecord
        Dim aCommand As SqlCeCommand = Nothing
        Dim aReader As SqlCeDataReader = Nothing
        Dim cSQL As String
        Dim aRec As New SystemGroupAllocationRecord
        Dim portfolioID As Integer = PortfolioDSP.DetailId

        Try
            Dim recordCount As Integer = 0
            ' The statement is a LEFT OUTER JOIN from SystemGroups to the portfolio's allocation
            ' type table, filtered by portfolio and then narrowed to one group.
            cSQL = "SELECT pg.SystemGroupID,pga.AllocationType FROM SystemGroups pg LEFT OUTER JOIN Portfolio_SystemGroup_AllocationType pga ON pga.SystemGroupId=pg.SystemGroupId WHERE PortfolioID=" & portfolioID.ToString
            cSQL = cSQL & " AND pg.SystemGroupID=" & sysGrpID.ToString
            ResultsConnection.Open()
            aCommand = New SqlCeCommand(cSQL, ResultsConnection)
            aReader = aCommand.ExecuteReader()
            If aReader.Read Then
                aRec.SysGrpID = GetDBInteger(aReader, "SystemGroupID")
                aRec.AllocationType = GetDBInteger(aReader, "AllocationType")
                recordCount += 1
            End If
            aReader.Close()
            If aRec.AllocationType > 0 Then
                cSQL = "Select Name,Descr,ParamType,DefaultValue,InstanceValue From Portfolio_SystemGroup_AllocationType_Parameter Where PortfolioId=" & portfolioID.ToString & " AND SystemGroupId=" & aRec.SysGrpID.ToString
                aCommand = New SqlCeCommand(cSQL, ResultsConnection)
                aReader = aCommand.ExecuteReader()
                ' recordCount is reused here as the parameter index. It is reset to 0 so the first
                ' parameter creates a one-element array and each later one extends it by one.
                recordCount = 0
                Do While aReader.Read
                    Dim aParameter As New ParameterRecord
                    aParameter.Name = GetDBString(aReader, "Name")
                    aParameter.Description = GetDBString(aReader, "Descr")
                    aParameter.Type = CType(GetDBInteger(aReader, "ParamType"), enumParamType)
                    aParameter.Value = GetDBString(aReader, "InstanceValue")
                    aParameter.DefaultValue = GetDBString(aReader, "DefaultValue")
                    If recordCount > 0 Then
                        ReDim Preserve aRec.AllocationParms(recordCount)
                    Else
                        ReDim aRec.AllocationParms(0)
                    End If
                    aRec.AllocationParms(recordCount) = aParameter
                    recordCount += 1
                Loop
                aReader.Close()
                aReader = Nothing
            End If
        Catch e As Exception
            Throw e
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
            End If
            aCommand.Dispose()
            CloseResultsConnection()
        End Try
        Return aRec
    End Function

    ''' <summary>
    ''' Loads allocation settings for every system group of the current portfolio, in TradingOrder.
    ''' It uses ResultsConnection as it stands, neither opening nor closing it, so the connection
    ''' must already be open when this is called.
    ''' </summary>
    Public Function GetExecPortfolioGroupAllocation() As SystemGroupAllocationRecord()
        Dim local_connection = Me.ResultsConnection

        Dim aCommand As SqlCeCommand = Nothing
        Dim aReader As SqlCeDataReader = Nothing
        Dim cSQL As String
        Dim aRec() As SystemGroupAllocationRecord = Nothing
        ' The result starts with one default record, so even when no rows are read the method
        ' returns a one-element array rather than Nothing.
        ReDim aRec(0)
        aRec(0) = New SystemGroupAllocationRecord
        Dim portfolioID As Integer = PortfolioDSP.DetailId

        Try
            cSQL = "SELECT pg.SystemGroupID,pga.AllocationType FROM SystemGroups pg LEFT OUTER JOIN Portfolio_SystemGroup_AllocationType pga ON pga.SystemGroupId=pg.SystemGroupId WHERE PortfolioID=" & portfolioID.ToString
            cSQL = cSQL & " ORDER BY pg.TradingOrder "
            aCommand = New SqlCeCommand(cSQL, local_connection)
            aReader = aCommand.ExecuteReader()
            Dim recordCount As Integer = 0
            Do While aReader.Read
                If recordCount > 0 Then
                    ' The first row fills the preallocated record, and each later row extends the
                    ' array by one element. New elements are filled directly in the following
                    ' lines.
                    ReDim Preserve aRec(recordCount)
                End If
                aRec(recordCount).SysGrpID = GetDBInteger(aReader, "SystemGroupID")
                aRec(recordCount).AllocationType = GetDBInteger(aReader, "AllocationType")
                recordCount += 1
            Loop
            aReader.Close()
            ' The first reader is fully closed before this loop runs a separate parameter query
            ' for each group whose AllocationType is positive.
            For i As Integer = 0 To recordCount - 1
                If aRec(i).AllocationType > 0 Then
                    cSQL = "Select Name,Descr,ParamType,DefaultValue,InstanceValue From Portfolio_SystemGroup_AllocationType_Parameter Where PortfolioId=" & portfolioID.ToString & " AND SystemGroupId=" & aRec(i).SysGrpID.ToString
                    aCommand = New SqlCeCommand(cSQL, local_connection)
                    aReader = aCommand.ExecuteReader()
                    Dim pCt As Integer = 0
                    Do While aReader.Read
                        Dim aParameter As New ParameterRecord
                        aParameter.Name = GetDBString(aReader, "Name")
                        aParameter.Description = GetDBString(aReader, "Descr")
                        aParameter.Type = CType(GetDBInteger(aReader, "ParamType"), enumParamType)
                        aParameter.Value = GetDBString(aReader, "InstanceValue")
                        aParameter.DefaultValue = GetDBString(aReader, "DefaultValue")
                        ' Each group builds its own AllocationParms array with its own counter,
                        ' pCt, starting from a one-element array.
                        If pCt > 0 Then
                            ReDim Preserve aRec(i).AllocationParms(pCt)
                        Else
                            ReDim aRec(i).AllocationParms(0)
                        End If
                        aRec(i).AllocationParms(pCt) = aParameter
                        pCt += 1
                    Loop
                    aReader.Close()
                    aReader = Nothing
                End If
            Next
        Catch e As Exception
            Throw e
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
            End If
            aCommand.Dispose()
        End Try
        Return aRec
    End Function

    ''' <summary>
    ''' Loads the constraint types for the current portfolio, each paired with the ParamValue from
    ''' its left-joined parameter row. Each row that produces a constraint adds one element to pca.
    ''' </summary>
    Public Function GetExecPortfolioConstraints() As PortfolioConstraint()
        Dim aCommand As SqlCeCommand = Nothing
        Dim aReader As SqlCeDataReader = Nothing
        Dim cSQL As String
        Dim pca() As PortfolioConstraint = Nothing

        Try
            cSQL = "SELECT Portfolio_Constraint.ConstraintType, Portfolio_ConstraintParameter.ParamValue "
            cSQL = cSQL & "FROM Portfolio_Constraint left join Portfolio_ConstraintParameter "
            cSQL = cSQL & " on ((Portfolio_Constraint.PortfolioID=Portfolio_ConstraintParameter.PortfolioID) "
            cSQL = cSQL & " and (Portfolio_Constraint.ConstraintType=Portfolio_ConstraintParameter.ConstraintType)) "
            cSQL = cSQL & "Where Portfolio_Constraint.PortfolioID=" & PortfolioDSP.DetailId.ToString & " "
            ResultsConnection.Open()
            aCommand = New SqlCeCommand(cSQL, ResultsConnection)
            aReader = aCommand.ExecuteReader()
            Dim aConstraintType As enumConstraintType = CType(0, enumConstraintType)
            Dim aNextConstraintType As enumConstraintType = CType(0, enumConstraintType)
            Dim iCntr As Integer = 0
            Dim parmValue As Double = 0.0R
            While aReader.Read
                aNextConstraintType = CType(GetDBInteger(aReader, "ConstraintType"), enumConstraintType)
                If aNextConstraintType <> aConstraintType Then
                    If iCntr > 0 Then
                        ReDim Preserve pca(iCntr)
                    Else
                        ReDim pca(0)
                    End If
                    parmValue = GetDBDouble(aReader, "ParamValue")
                    pca(iCntr) = New PortfolioConstraint(aNextConstraintType, parmValue)
                    iCntr = iCntr + 1
                End If
            End While
            aReader.Close()
            aReader = Nothing
            ' When nothing is read, a single constraint of type 0 with value 0.0 is returned
            ' instead of Nothing, so callers always receive at least one element.
            If pca Is Nothing Then
                ReDim pca(0)
                pca(0) = New PortfolioConstraint(CType(0, enumConstraintType), 0.0R)
            End If
        Catch e As Exception
            Throw e
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
            End If
            aCommand.Dispose()
            CloseResultsConnection()
        End Try

        Return pca

    End Function

    ''' <summary>
    ''' Builds an ExecSystemGroup for one SystemGroupID from its SystemGroups row, then attaches
    ''' ranking parameters, money management parameters and reference instruments. If no row
    ''' matches, the record keeps its defaults, but the follow-up lookups still run with the passed
    ''' ID.
    ''' </summary>
    Public Function GetExecSysGrp(ByVal sysGrpID As Integer) As ExecSystemGroup
        Dim sSQL As String
        Dim aExecSysGrp As New ExecSystemGroup

        sSQL = "SELECT * from SystemGroups Where SystemGroupID=" & sysGrpID.ToString
        Try
            ResultsConnection.Open()
            Using aCommand As New SqlCeCommand(sSQL, ResultsConnection)
                Using aReader As SqlCeDataReader = aCommand.ExecuteReader()
                    If aReader.Read Then
                        ' SystemGroupID is copied from the argument rather than the row, and it is
                        ' set only when a row was found.
                        aExecSysGrp.SystemGroupID = sysGrpID
                        aExecSysGrp.SGName = GetDBString(aReader, "SGName")
                        aExecSysGrp.DataCompression = GetDBInteger(aReader, "DataCompression")
                        aExecSysGrp.BarInterval = GetDBInteger(aReader, "BarInterval")
                        aExecSysGrp.BarsRequired = GetDBInteger(aReader, "BarsRequired")
                        aExecSysGrp.AssetClass = GetDBInteger(aReader, "AssetClass")
                        aExecSysGrp.RankingComponentID = GetDBInteger(aReader, "RankingComponentID")
                        aExecSysGrp.RankingCompression = GetDBInteger(aReader, "RankingCompression")
                        aExecSysGrp.RankingMinuteBars = GetDBInteger(aReader, "RankingMinuteBars")
                        aExecSysGrp.RankingCalcCompression = GetDBInteger(aReader, "RankingCalcCompression")
                        aExecSysGrp.RankingCalcMinuteBars = GetDBInteger(aReader, "RankingCalcMinuteBars")
                        aExecSysGrp.RankingFilterMethod = GetDBInteger(aReader, "RankingFilterMethod")
                        aExecSysGrp.RankingFilterLimit = GetDBInteger(aReader, "RankingFilterLimit")
                        aExecSysGrp.RankingBarsRequired = GetDBInteger(aReader, "RankingBarsRequired")
                        aExecSysGrp.VolumeType = GetDBInteger(aReader, "VolumeType")
                        ' The ranking, money management and reference collections are cleared here
                        ' and filled only after the reader and command have been disposed.
                        aExecSysGrp.RankingParms = Nothing
                        aExecSysGrp.MoneyManagementComponentID = GetDBInteger(aReader, "MoneyManagementComponentID")
                        aExecSysGrp.MoneyManagementParms = Nothing
                        aExecSysGrp.RefSeries = Nothing
                        ' Writes each loaded field to the back-test log for diagnostics; the
                        ' Nothing second argument is passed unchanged.
                        WriteBTLog("dspExecution.GetExecSysGrp For StrategyGroup " & System.Convert.ToString(sysGrpID), Nothing)
                        WriteBTLog("  Name = " & aExecSysGrp.SGName, Nothing)
                        WriteBTLog("  Compression = " & aExecSysGrp.DataCompression, Nothing)
                        WriteBTLog("  BarInterval = " & aExecSysGrp.BarInterval, Nothing)
                        WriteBTLog("  BarsRequires = " & aExecSysGrp.BarsRequired, Nothing)
                        WriteBTLog("  AssetClass = " & aExecSysGrp.AssetClass, Nothing)
                        WriteBTLog("  MoneyManamegent = " & aExecSysGrp.MoneyManagementComponentID, Nothing)
                        WriteBTLog("  Ranking = " & aExecSysGrp.RankingComponentID, Nothing)
                    End If
                End Using
            End Using
            ' Ranking parameters are queried only when a ranking component is set, meaning an ID
            ' greater than zero. The returned collection is converted to an array.
            If aExecSysGrp.RankingComponentID > 0 Then
                aExecSysGrp.RankingParms = Me.GetSysGrpRankingParameters(ResultsConnection, sysGrpID).ToArray
            End If
            ' Money management parameters are likewise queried only for a positive component ID,
            ' otherwise they stay Nothing.
            If aExecSysGrp.MoneyManagementComponentID > 0 Then
                aExecSysGrp.MoneyManagementParms = Me.GetSysGrpMMParameters(ResultsConnection, sysGrpID)
            End If
            ' Reference instruments are always queried, on the same connection that is still open.
            aExecSysGrp.RefSeries = Me.GetSysGrpRefInstruments(ResultsConnection, sysGrpID)
        Catch ex As Exception
            ' The failing SQL and the exception message are logged before the exception is
            ' rethrown, and Finally still closes the connection.
            WriteArgs("dspExecution.GetExecSysGrp The following database query failed: ", sSQL)
            WriteArgs("  Details: " & ex.Message)
            Throw ex
        Finally
            CloseResultsConnection()
        End Try
        Return aExecSysGrp
    End Function

End Class
