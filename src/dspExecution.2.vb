' Reads, lists, renames and checks execution records in a SQL Server Compact table named
' Execution, and exposes the fields of the loaded record as properties. Each query method takes
' the shared Connection. Most of them note whether it was already open and dispose it only if they
' opened it, while ExecutionList, existingExecutionNames, MostRecentExecutionByPortfolio and
' RenameExecutionDescription open it and then dispose it every time. The loaders fill an
' ExecutionRecord that starts from InitializeExecutionRecord defaults, and
' LoadMostRecentPortfolioExecution installs the result as CurrentRecord, which the property
' getters read. Most setters pass a field key and value to SetInfoValue, and symbol progress from
' priceretrieveDSP is raised again as this class's own event.
Imports pmSharedMethods
Imports pmErrorModule
Imports pmEnumerations
Imports pmDataStructures
Imports pmBusinessObjectModule
Imports PMEngineWrapper
Imports pmStruct.pmData

#If Not CONFIG = "NONE" Then
Imports System.Data.SqlServerCe
Imports Microsoft.Deployment.WindowsInstaller
Imports System.Globalization.CultureInfo
Imports pmMessageBoxes
#Else
Imports System.Data.Sql    
#End If

Partial Public Class dspExecution
    Inherits dspBase

    ''' <summary>
    ''' Looks for a record with the same description in the current portfolio and of the current
    ''' execution type. If one exists, DetailId is set to that record's ID before
    ''' DuplicateDetailName is thrown, so the caller can find the clashing record.
    ''' </summary>
    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        Dim cn As SqlCeConnection = Connection
        ' The portfolio ID is concatenated into the SQL from PortfolioDSP.DetailId, while name and
        ' type are bound as parameters.
        Dim strSQL As String = "SELECT * FROM Execution Where Description=@Name and PortfolioID=" & PortfolioDSP.DetailId & " and Type=@Type"
        ' Remembering whether the caller already had the connection open lets the Finally block
        ' dispose it only when this method opened it. A connection the caller owns is left usable.
        Dim wasOpen As Boolean = cn.State = ConnectionState.Open

        Try
            If Not wasOpen Then
                cn.Open()
            End If
            Using cmd As New SqlCeCommand(strSQL, cn)
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = sName
                ' A Nothing execution type is bound as an empty string, so it only matches rows
                ' whose Type is empty.
                cmd.Parameters.Add("@Type", SqlDbType.NVarChar, 100).Value = If(ExecutionType, "")
                Using reader As SqlCeDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        DetailId = GetDBInteger(reader, "ID")
                        Throw New dspExceptions.DuplicateDetailName(Me.Type, sName)
                    End If
                End Using
            End Using
        Catch ex As SqlCeException
            pmError.PexErrorLog.Write("dspExecution.CheckNameForDupe Exception: " & ex.Message)
            Throw
        Finally
            If Not wasOpen Then
                cn.Dispose()
            End If
        End Try
    End Sub

    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        ' Passing -1 and an empty type string turns off the portfolio and type filters in
        ' ExecutionList, so only the id filter can apply.
        Return ExecutionList(id, -1, "")
    End Function

    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            ' Counts every row in the Execution table, not just the rows of the current portfolio.
            Return ExecutionCount()
        End Get
    End Property

    ''' <summary>
    ''' Existence is decided only by whether the query returns a row. With the default id of -1, the
    ''' result is False unless a row actually has ID -1.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim cn As SqlCeConnection = Connection
        Dim wasOpen As Boolean = cn.State = ConnectionState.Open
        Dim bExists As Boolean = False
        Dim strSQL As String = "SELECT ID from Execution Where id = " & id

        Try
            If Not wasOpen Then
                cn.Open()
            End If
            Using cmd As New SqlCeCommand(strSQL, cn)
                Using reader As SqlCeDataReader = cmd.ExecuteReader()
                    bExists = reader.Read()
                End Using
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspExecution.DetailExists Exception: " & ex.Message)
            Throw
        Finally
            If Not wasOpen Then
                cn.Dispose()
            End If
        End Try

        Return bExists
    End Function

    Public Overrides Property Description() As String
        Get
            Return Convert.ToString(CurrentRecord.Description)
        End Get

        Set(ByVal Value As String)
            SetInfoValue("Description", Value)
        End Set
    End Property

    ''' <summary>
    ''' Builds a DataSet table named "Executions" from Execution inner-joined to Portfolio, so
    ''' executions with no matching portfolio are left out. Each filter is added only when its
    ''' argument is set. For example, id=5, portID=3, execType="'A','B'" gives "Where Execution.Id=5
    ''' And Execution.PortfolioID=3 And Execution.Type IN ('A','B')".
    ''' </summary>
    Public Function ExecutionList(Optional ByVal id As Integer = -1, Optional ByVal portID As Integer = -1, Optional ByVal execType As String = "") As DataSet
        Dim cn As SqlCeConnection = Connection

        Try
            Dim whereClause As String = ""
            ' Only positive ids and portfolio IDs filter, so 0 and negative values both mean "no
            ' filter".
            If id > 0 Then
                whereClause = "Where Execution.Id=" & id & " "
            End If
            If portID > 0 Then
                If whereClause = "" Then
                    whereClause = "Where "
                Else
                    whereClause &= "And "
                End If
                whereClause = whereClause & "Execution.PortfolioID=" & portID & " "
            End If
            If execType <> "" Then
                If whereClause = "" Then
                    whereClause = "Where "
                Else
                    whereClause &= "And "
                End If
                ' execType goes into the IN list exactly as given, so the caller must supply
                ' quoted, comma-separated values.
                whereClause = whereClause & "Execution.Type IN (" & execType & ") "
            End If

            Dim cmd As New SqlCeCommand
            Dim strSQL As String = "SELECT Execution.*, Portfolio.Name as PortfolioName FROM Execution Join Portfolio on Execution.PortfolioID=Portfolio.ID "
            strSQL = strSQL & whereClause & " Order by Execution.Name"
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            ' Unlike the methods that check wasOpen, this opens the connection unconditionally.
            ' Calling it while the connection is already open makes Open throw.
            cn.Open()

            Dim ds As New DataSet
            Dim da As New SqlCeDataAdapter With {.SelectCommand = cmd}
            da.Fill(ds, "Executions")

            Dim dt As DataTable = ds.Tables(0)
            ' Display columns are added after the fill. Only fmtInitialCapital is assigned in the
            ' loop below, so the other added columns stay DBNull in the returned rows.
            dt.Columns.Add("fmtTotalReturn", GetType(String))
            dt.Columns.Add("fmtAvgTrade", GetType(String))
            dt.Columns.Add("fmtAvgDrawdown", GetType(String))
            dt.Columns.Add("fmtMaxDrawdown", GetType(String))
            dt.Columns.Add("fmtNetPrftMaxDD", GetType(String))
            dt.Columns.Add("fmtInitialCapital", GetType(String))

            Dim fmt As String = "$#,##0.00;($#,##0.00)"
            For Each row As DataRow In dt.Rows
                ' The format string set above is replaced for every row by that row's
                ' CurrencyFormat, so each row is formatted in its own currency culture.
                fmt = GetDBString(row, "CurrencyFormat")
                Dim ci As System.Globalization.CultureInfo = GetCurrencyCultureInfo(fmt)
                Dim sType As String = GetDBString(row, "Type")
                row.BeginEdit()
                row("fmtInitialCapital") = GetDBDoubleOrBlank(row, "InitialCapital", ci)
                ' Type is overwritten with its regional display text. Callers of this list
                ' therefore see translated values, not the raw stored type.
                row("Type") = GetRegionalExecutionType(sType)
                row.EndEdit()
            Next

            Return ds
        Catch ex As Exception
            Throw
        Finally
            ' The connection is disposed whether or not the fill succeeded, so the caller cannot
            ' keep using it after this call.
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns False without changing anything when another row, in any portfolio and of any type,
    ''' already has the new description. Otherwise it updates the row and the in-memory record and
    ''' returns True.
    ''' </summary>
    Public Function RenameExecutionDescription(ByVal newName As String, ByVal id As Integer) As Boolean
        ' The Using block disposes the shared connection when the block exits, including on the
        ' early Return False.
        Using Connection
            Dim strSQL As String = "SELECT [ID] FROM Execution WHERE Description=@Name AND [ID]<>@ID"
            Connection.Open()
            Using cmd As New SqlCeCommand(strSQL, Connection)
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = newName
                ' Excluding the row's own ID lets a rename to its current description succeed
                ' instead of counting as a clash.
                cmd.Parameters.Add("@ID", SqlDbType.Int).Value = id
                If cmd.ExecuteScalar() IsNot Nothing Then
                    Return False
                End If
            End Using

            strSQL = "UPDATE Execution SET Description=@Name "
            strSQL &= "WHERE ID = @ID"
            Using cmdUpdate As New SqlCeCommand(strSQL, Connection)
                cmdUpdate.Parameters.Add("@ID", SqlDbType.Int).Value = id
                cmdUpdate.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = newName
                cmdUpdate.ExecuteNonQuery()
            End Using
        End Using

        ' CurrentRecord is updated only after the UPDATE has run, so a database failure leaves the
        ' in-memory description unchanged. The record is updated even if id is not the current
        ' record's ID.
        CurrentRecord.Description = newName
        Return True
    End Function

    ''' <summary>
    ''' A single Count query over the whole table. It returns 0 if no row can be read.
    ''' </summary>
    Private Function ExecutionCount() As Integer
        Dim cn As SqlCeConnection = Connection
        Dim wasOpen As Boolean = cn.State = ConnectionState.Open
        Dim strSQL As String = "SELECT Count([ID]) as DetailCount From Execution"
        Dim count As Integer = 0

        Try
            If Not wasOpen Then
                cn.Open()
            End If
            Using cmd As New SqlCeCommand(strSQL, cn)
                Using reader As SqlCeDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        count = GetDBInteger(reader, "DetailCount")
                    End If
                End Using
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspExecution.ExecutionCount Exception: " & ex.Message)
            Throw
        Finally
            If Not wasOpen Then
                cn.Dispose()
            End If
        End Try

        Return count
    End Function

    ''' <summary>
    ''' Returns a record built from InitializeExecutionRecord defaults, filled from the matching row
    ''' when one exists. If no row has this id, the defaults come back unchanged.
    ''' </summary>
    Public Function ExecutionByID(ByVal id As Integer) As ExecutionRecord
        Dim cn As SqlCeConnection = Connection
        Dim wasOpen As Boolean = cn.State = ConnectionState.Open
        Dim er As ExecutionRecord = InitializeExecutionRecord()
        Dim strSQL As String = "SELECT * FROM Execution Where Id=" & id

        Try
            If Not wasOpen Then
                cn.Open()
            End If
            Using cmd As New SqlCeCommand(strSQL, cn)
                Using reader As SqlCeDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        'Retrieve row information
                        er.ID = GetDBInteger(reader, "ID")
                        er.Name = GetDBString(reader, "Name")
                        er.Modified = GetDBDate(reader, "Modified", DateTime.MinValue)
                        er.PortfolioID = GetDBInteger(reader, "PortfolioID")
                        er.InitialCapital = GetDBDouble(reader, "InitialCapital")
                        er.Type = GetDBString(reader, "Type")
                        er.StartDate = GetDBDate(reader, "StartDate", DateTime.MinValue)
                        er.EndDate = GetDBDate(reader, "EndDate", DateTime.MinValue)
                        er.RiskFreeRate = GetDBDouble(reader, "RiskFreeRate")
                        er.UseAllAvailableDates = GetDBBit(reader, "UseAllAvailableDates")
                        er.Locked = GetDBBit(reader, "Locked")
                        er.Objective = GetDBString(reader, "Objective")
                        er.BacktestPeriod = GetDBInteger(reader, "BacktestPeriod")
                        er.TradePeriod = GetDBInteger(reader, "TradePeriod")
                        er.Description = GetDBString(reader, "Description")
                        er.DateRangeType = GetDBInteger(reader, "DateRangeType")
                        er.NumberOfPeriods = GetDBInteger(reader, "NumberOfPeriods")
                        ' A stored 0 periods is read as 1, so callers always see at least one
                        ' period on a loaded row.
                        If er.NumberOfPeriods = 0 Then
                            er.NumberOfPeriods = 1
                        End If
                        er.PortfolioXML = GetDBString(reader, "PortfolioXML")
                        er.IntradayTrading = GetDBBit(reader, "IntradayTrading")
                        ' This loader reads the currency fields but not CustomObjective.
                        ' MostRecentExecutionByPortfolio does the reverse.
                        er.CurrencyName = GetDBString(reader, "CurrencyName")
                        er.CurrencySymbol = GetDBString(reader, "CurrencySymbol")
                        er.CurrencyFormat = GetDBString(reader, "CurrencyFormat")
                        er.CommissionDesc = GetDBString(reader, "CommissionDesc")
                        er.SlippageDesc = GetDBString(reader, "SlippageDesc")
                        er.ResultsSaved = GetDBBit(reader, "ResultsSaved")
                    End If
                End Using
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspExecution.ExecutionByID Exception: " & ex.Message)
            Throw
        Finally
            If Not wasOpen Then
                cn.Dispose()
            End If
        End Try

        Return er
    End Function

    Public Sub LoadMostRecentPortfolioExecution(ByVal PortfolioID As Integer)

        ' Replaces the whole current record. If the portfolio has no executions, CurrentRecord
        ' becomes the InitializeExecutionRecord defaults.
        CurrentRecord = MostRecentExecutionByPortfolio(PortfolioID)

    End Sub

    ''' <summary>
    ''' Returns the names of the executions of type t, sorted by name, limited to one portfolio when
    ''' PortfolioID is 0 or more. A negative PortfolioID searches every portfolio.
    ''' </summary>
    Public Function existingExecutionNames(ByVal PortfolioID As Integer, ByVal t As AnalysisType) As String()
        ' Open connection to database
        Dim cn As SqlCeConnection = Me.Connection

        Dim cmd As New SqlCeCommand
        Dim reader As SqlCeDataReader = Nothing
        Dim whereClause2 As String = ""
        Dim s() As String = Nothing
        Dim x As Integer = 0
        Dim strSQL As String = ""

        Try

            ' The type filter is always applied after this, so the where clause is never empty.
            ' Only the portfolio part is optional.
            If PortfolioID >= 0 Then

                whereClause2 = "Where PortfolioId=" & PortfolioID.ToString & " "
            End If
            If whereClause2 = "" Then
                whereClause2 = "Where "
            Else
                whereClause2 &= "And "
            End If
            ' The enum member name is what gets compared with the stored Type text.
            whereClause2 &= "Type='" & t.ToString & "' "


            strSQL = "SELECT [Name] FROM Execution "
            strSQL &= whereClause2
            strSQL &= "ORDER BY Name "

            ' Open connection to database
            cn.Open()

            'Select all Matching records
            cmd = New SqlCeCommand(strSQL, cn)
            reader = cmd.ExecuteReader()
            ' The array grows by one slot per row with ReDim Preserve. If no row matches, s is
            ' never dimensioned and the method returns Nothing instead of an empty array.
            While (reader.Read())
                If x = 0 Then
                    ReDim s(x)
                Else
                    ReDim Preserve s(x)
                End If
                s(x) = GetDBString(reader, "Name")
                x += 1
            End While

            Return s

        Catch ex As Exception
            Throw (ex)
        Finally
            ' The reader is closed and the command and connection are released whether the query
            ' succeeded or threw.
            If Not reader Is Nothing Then reader.Close()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Takes the row with the highest ID as the most recent, optionally only WalkForward
    ''' executions, and optionally within one portfolio when PortfolioID is 0 or more.
    ''' </summary>
    Public Function MostRecentExecutionByPortfolio(ByVal PortfolioID As Integer, Optional ByVal bWalkForwardOnly As Boolean = False) As ExecutionRecord

        ' Open connection to database
        Dim cn As SqlCeConnection = Me.Connection
        Dim er As ExecutionRecord = Me.InitializeExecutionRecord

        Dim cmd As New SqlCeCommand
        Dim reader As SqlCeDataReader = Nothing
        Dim whereClause As String = ""
        Dim strSQL As String = ""

        Try

            If PortfolioID >= 0 Then

                whereClause = "Where PortfolioId=" & PortfolioID.ToString & " "

            End If

            If bWalkForwardOnly Then

                If whereClause = "" Then
                    whereClause = "Where "
                Else
                    whereClause &= "And "
                End If
                whereClause &= "Type='" & AnalysisType.WalkForward.ToString & "' "

            End If

            ' TOP (1) with ORDER BY ID Desc picks the single largest ID that passes the filters.
            strSQL = "SELECT TOP (1) * FROM Execution "

            strSQL &= whereClause

            strSQL &= "ORDER BY ID Desc"

            ' Open connection to database
            cn.Open()

            'Select all Matching records
            cmd = New SqlCeCommand(strSQL, cn)
            reader = cmd.ExecuteReader()
            If reader.Read Then
                'Retrieve row information
                er.ID = GetDBInteger(reader, "ID")
                er.Name = GetDBString(reader, "Name")
                er.Modified = GetDBDate(reader, "Modified", DateTime.MinValue)
                er.PortfolioID = GetDBInteger(reader, "PortfolioID")
                er.InitialCapital = GetDBDouble(reader, "InitialCapital")
                er.Type = GetDBString(reader, "Type")
                er.StartDate = GetDBDate(reader, "StartDate", DateTime.MinValue)
                er.EndDate = GetDBDate(reader, "EndDate", DateTime.MinValue)
                er.RiskFreeRate = GetDBDouble(reader, "RiskFreeRate")
                er.UseAllAvailableDates = GetDBBit(reader, "UseAllAvailableDates")
                er.Locked = GetDBBit(reader, "Locked")

                er.Objective = GetDBString(reader, "Objective")
                ' Any error reading the custom-objective columns, for example when they are absent
                ' from the table, falls back to an empty name and ID 0, so the rest of the record
                ' still loads.
                Try
                    er.CustomObjective = GetDBString(reader, "CustomObjective")
                    er.CustomObjectiveID = GetDBInteger(reader, "CustomObjectiveID")
                Catch ex As Exception
                    er.CustomObjective = ""
                    er.CustomObjectiveID = 0
                End Try

                er.BacktestPeriod = GetDBInteger(reader, "BacktestPeriod")
                er.TradePeriod = GetDBInteger(reader, "TradePeriod")
                er.Description = GetDBString(reader, "Description")
                er.DateRangeType = GetDBInteger(reader, "DateRangeType")
                er.NumberOfPeriods = GetDBInteger(reader, "NumberOfPeriods")
                ' Like ExecutionByID, a stored period count of 0 becomes 1.
                If er.NumberOfPeriods = 0 Then
                    er.NumberOfPeriods = 1
                End If
                er.PortfolioXML = GetDBString(reader, "PortfolioXML")
                er.IntradayTrading = GetDBBit(reader, "IntradayTrading")
                er.CommissionDesc = GetDBString(reader, "CommissionDesc")
                er.SlippageDesc = GetDBString(reader, "SlippageDesc")
                er.ResultsSaved = GetDBBit(reader, "ResultsSaved")

            End If

            ' When no row matches, the defaults from InitializeExecutionRecord are returned.
            Return er

        Catch ex As Exception
            Throw (ex)
        Finally
            If Not reader Is Nothing Then reader.Close()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    Protected Overrides Sub PerformDataSetInit()
    End Sub

    Public Property ExecutionType() As String
        Get
            Return CurrentRecord.Type
        End Get

        Set(ByVal Value As String)
            ' Only values in ExecTypes are accepted. Anything else throws before the record is
            ' touched, with the rejected value quoted in the message.
            If Not ExecTypes.Contains(Value) Then
                Throw New Exception("""" & Value & """ is not a valid execution type.")
            End If
            ' The value is stored under the key "ExecutionType", while the getter reads
            ' CurrentRecord.Type.
            SetInfoValue("ExecutionType", Value)
        End Set
    End Property

    Public Property InitialCapital() As Double
        Get
            Return CurrentRecord.InitialCapital
        End Get

        Set(ByVal Value As Double)
            SetInfoValue("InitialCapital", Value)
        End Set
    End Property

    Public Property StartDate() As DateTime
        Get
            Return CurrentRecord.StartDate
        End Get

        Set(ByVal Value As DateTime)
            SetInfoValue("StartDate", Value)
        End Set
    End Property

    Public Property EndDate() As DateTime
        Get
            Return CurrentRecord.EndDate
        End Get

        Set(ByVal Value As DateTime)
            SetInfoValue("EndDate", Value)
        End Set
    End Property
    Public Property DateRangeType() As Integer
        Get
            Return CurrentRecord.DateRangeType
        End Get

        Set(ByVal Value As Integer)
            SetInfoValue("DateRangeType", Value)
        End Set
    End Property
    Public Property NumberOfPeriods() As Integer
        Get
            Return CurrentRecord.NumberOfPeriods
        End Get

        Set(ByVal Value As Integer)
            SetInfoValue("NumberOfPeriods", Value)
        End Set
    End Property
    Public Property RiskFreeRate() As Double
        Get
            Return CurrentRecord.RiskFreeRate
        End Get

        Set(ByVal Value As Double)
            SetInfoValue("RiskFreeRate", Value)
        End Set
    End Property

    Public Property UseAllAvailableDates() As Boolean
        Get
            Return CurrentRecord.UseAllAvailableDates
        End Get

        Set(ByVal Value As Boolean)
            SetInfoValue("UseAllAvailableDates", Value)
        End Set
    End Property
    Public Property IntradayTrading() As Boolean
        Get
            Return CurrentRecord.IntradayTrading
        End Get

        Set(ByVal Value As Boolean)
            ' Writes CurrentRecord directly instead of going through SetInfoValue, as most other
            ' setters do.
            CurrentRecord.IntradayTrading = Value
        End Set
    End Property
    Public Property CommissionDesc() As String
        Get
            Return CurrentRecord.CommissionDesc
        End Get

        Set(ByVal Value As String)
            SetInfoValue("CommissionDesc", Value)
        End Set
    End Property
    Public Property ExcludedInstrumentsDesc() As String
        Get
            Return CurrentRecord.ExcludedInstrumentsDesc
        End Get

        Set(ByVal Value As String)
            SetInfoValue("ExcludedInstrumentsDesc", Value)
        End Set
    End Property
    Public Property SlippageDesc() As String
        Get
            Return CurrentRecord.SlippageDesc
        End Get

        Set(ByVal Value As String)
            SetInfoValue("SlippageDesc", Value)
        End Set
    End Property
    Public Property ResultsSaved() As Boolean
        Get
            Return CurrentRecord.ResultsSaved
        End Get

        Set(ByVal Value As Boolean)
            ' Like IntradayTrading, this assigns the record field directly rather than calling
            ' SetInfoValue.
            CurrentRecord.ResultsSaved = Value
        End Set
    End Property
    Public Property Portfolio() As Integer
        Get
            Dim i As Object
            i = CurrentRecord.PortfolioID
            ' Returns -1 when the stored portfolio value is Nothing; otherwise it converts that
            ' value to Integer.
            If IsNothing(i) Then
                Return -1
            End If
            Return CInt(i)
        End Get

        Set(ByVal Value As Integer)
            SetInfoValue("PortfolioID", Value)
        End Set
    End Property
    Public Property Objective() As enumWalkForwardObjectiveType
        Get
            Dim i As Object
            Dim s As String
            i = CurrentRecord.Objective
            ' A Nothing or empty objective maps to enum value 0. Any other text must be a member
            ' name of enumWalkForwardObjectiveType, or Enum.Parse throws.
            If IsNothing(i) Then

                Return CType(0, enumWalkForwardObjectiveType)
            Else
                s = CStr(i)
                If s = "" Then
                    Return CType(0, enumWalkForwardObjectiveType)
                Else
                    Return CType([Enum].Parse( _
                        GetType(enumWalkForwardObjectiveType), s), _
                        enumWalkForwardObjectiveType)

                End If
            End If

        End Get

        Set(ByVal Value As enumWalkForwardObjectiveType)
            ' Stored as the member name, the same form the getter parses back.
            SetInfoValue("Objective", Value.ToString)
        End Set
    End Property

    Public Property CustomObjective() As String
        Get
            Dim i As Object
            i = CurrentRecord.CustomObjective
            ' Returns an empty string rather than Nothing when no custom objective is stored.
            If IsNothing(i) Then
                Return ""
            Else
                Return CStr(i)
            End If

        End Get

        Set(ByVal Value As String)
            SetInfoValue("CustomObjective", Value.ToString)
        End Set
    End Property


    Public Property CustomObjectiveID() As Integer
        Get
            Dim i As Object
            Dim ret As Integer

            i = CurrentRecord.CustomObjectiveID
            If IsNothing(i) Then

                ret = 0

            Else
                ret = CInt(i)

            End If

            Return ret
        End Get

        Set(ByVal Value As Integer)
            ' The ID is passed to SetInfoValue as text, while the getter converts the stored value
            ' back with CInt.
            SetInfoValue("CustomObjectiveID", Value.ToString)
        End Set
    End Property

    Public Property BacktestPeriod() As Integer
        Get
            Dim i As Object
            i = CurrentRecord.BacktestPeriod
            ' Returns -1 when the stored value is Nothing.
            If IsNothing(i) Then
                Return -1
            End If
            Return CInt(i)
        End Get

        Set(ByVal Value As Integer)
            SetInfoValue("BacktestPeriod", Value)
        End Set
    End Property

    Public Property TradePeriod() As Integer
        Get
            Dim i As Object
            i = CurrentRecord.TradePeriod
            ' Returns -1 when the stored value is Nothing.
            If IsNothing(i) Then
                Return -1
            End If
            Return CInt(i)
        End Get

        Set(ByVal Value As Integer)
            SetInfoValue("TradePeriod", Value)
        End Set
    End Property

    ''' <summary>
    ''' There is no setter. The value changes only when a loader replaces CurrentRecord.
    ''' </summary>
    Public ReadOnly Property Locked() As Boolean
        Get
            Return CurrentRecord.Locked

        End Get

    End Property

    ''' <summary>
    ''' Passes each SymbolProcessed notification from priceretrieveDSP on unchanged as this class's
    ''' own SymbolProcessed event, so listeners of this class can follow price retrieval progress.
    ''' </summary>
    Private Sub UpdateProgressBar(ByVal symbol As String, ByVal current As Integer, ByVal total As Integer) Handles priceretrieveDSP.SymbolProcessed
        RaiseEvent SymbolProcessed(symbol, current, total)

    End Sub


End Class
