' Keeps one execution record in memory as the editing target for the rest of the class:
' LoadDetails fills it from the database by ID, GetInfoValue and SetInfoValue read and write its
' fields by column name, and SaveDetails writes it back through Add. New records start from
' defaults built in InitializeExecutionRecord, partly drawn from configuration and the owning
' portfolio's currency. Deleting an execution removes its results databases, its log directory,
' its Analysis rows and then its Execution row. The purge flag is always set on an Execution row
' and on its Analysis rows in the same call, so both tables stay in step.
Option Explicit On
Imports System.Data.SqlServerCe
Imports pmDataSetProviders.Data
Imports System.IO
Partial Public Class dspExecution
    Inherits dspBase

    ''' <summary>
    ''' The single record that the detail properties, GetInfoValue, SetInfoValue, LoadDetails and
    ''' SaveDetails all read or replace.
    ''' </summary>
    Private CurrentRecord As pmStruct.pmData.ExecutionRecord

    Private iDisplayAnalysisID As Int32 = -1

    Public ReadOnly Property DisplayAnalysisID() As Int32
        Get
            Return iDisplayAnalysisID
        End Get
    End Property
    Private PortfolioDSP As dspPortfolio
    ''' <summary>
    ''' The portfolio provider given here is kept for InitializeExecutionRecord, which takes the new
    ''' record's currency from it when it is not Nothing.
    ''' </summary>
    Public Sub New(ByVal dspPort As dspPortfolio)
        MyBase.New()
        PortfolioDSP = dspPort
        LoadExecTypes()
        Objective = pmStruct.pmData.enumWalkForwardObjectiveType.enumByTotalReturn
        BacktestPeriod = 0
        TradePeriod = 0
    End Sub

    ''' <summary>
    ''' Filled by LoadExecTypes with one name per AnalysisType member, in the order Enum.GetValues
    ''' returns them.
    ''' </summary>
    Private ExecTypes As New ArrayList
    Public Event SymbolProcessed As SymbolProcessedEventHandler

    Private WithEvents priceretrieveDSP As dspPrice = Nothing

    ''' <summary>
    ''' Values stored in the record's DateRangeType; new records start with DTSEL_DAY.
    ''' </summary>
    Public Const DTSEL_DAY As Integer = 0
    Public Const DTSEL_WEEK As Integer = 1
    Public Const DTSEL_MONTH As Integer = 2
    Public Const DTSEL_YEAR As Integer = 3
    Public Const DTSEL_FIRSTDATE As Integer = 4

    Private mDefaultSGConfigSettings As Dictionary(Of String, String)
    Private mSGConfig As Dictionary(Of String, String)
    Private mDefCS As pmStruct.pmData.InstrumentCommissionSlippageDefaultRecord1()
    Private ConfigDSP As dspConfig

    Private Sub LoadExecTypes()
        For Each ExecType As pmStruct.pmData.AnalysisType In [Enum].GetValues(GetType(pmStruct.pmData.AnalysisType))
            ExecTypes.Add(ExecType.ToString)
        Next
    End Sub

    Public Overrides ReadOnly Property [Type]() As String
        Get
            Return "Execution"
        End Get
    End Property

    Public Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String
        If plural Then
            Return pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_EXECUTIONS
        Else
            Return pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_EXECUTION
        End If

    End Function

    ''' <summary>
    ''' Log directories are found by the number after their last dash, so a directory named "Run-42"
    ''' belongs to execution 42.
    ''' </summary>
    Private Sub deleteLog(execID As Integer)

        Dim dirs As String() = Directory.GetDirectories(dspDirectoryMapper.Instance.LogDir)
        Dim theTarget As String = Nothing

        For Each d As String In dirs
            Try
                ' A name with no dash yields a single part, so the whole name is parsed; names
                ' that do not parse as integers throw and are skipped by the empty Catch.
                Dim parts As String() = d.Split(CChar("-"))
                Dim thisID As Integer = Integer.Parse(parts(parts.Length - 1))
                ' The first matching directory wins and the search stops there.
                If thisID = execID Then
                    theTarget = d
                    Exit For
                End If
            Catch ex As Exception

            End Try
        Next

        If Not String.IsNullOrEmpty(theTarget) Then
            Try
                Directory.Delete(theTarget, True)
                Directory.Delete(theTarget)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' An ID of -1 means the current record. Every step runs in order: results databases, log
    ''' directory, Analysis rows, then the Execution row. Nothing is returned whether or not a
    ''' delete happened.
    ''' </summary>
    Public Overrides Function DeleteDetailItem(Optional prompt As Boolean = True, Optional ID As Integer = -1) As System.Data.DataSet

        Dim toDel As Integer
        toDel = If(ID = -1, CurrentRecord.ID, ID)

        If Not toDel = -1 Then

            ' A failure here is only logged, so the log directory and table rows are still removed
            ' even when some results files remain.
            Try
                DeleteResultsDB(toDel)
            Catch ex As Exception
                pmError.PexErrorLog.WriteArgs("Failed to delete some database files for ExecID=", toDel)
                pmError.PexErrorLog.WriteArgs("  Error Details: ", ex.Message)
            End Try

            'Delete log directory; first must find directory, it's name is out of our direct control
            deleteLog(toDel)

            Dim strSQL As String
            ' Analysis rows reference the execution, so they are removed before the Execution row
            ' itself.
            strSQL = "Delete From Analysis WHERE ExecutionID=" & toDel.ToString()
            pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(strSQL)

            strSQL = "Delete From Execution WHERE ID=" & toDel.ToString()
            pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(strSQL)

            Return Nothing
        End If

        Return Nothing
    End Function

    Public Overrides Property DetailId() As Integer
        Get
            Return CurrentRecord.ID
        End Get
        Set(ByVal Value As Integer)
            CurrentRecord.ID = Value
        End Set
    End Property

    Public Overrides Property DetailName() As String
        Get
            Return CurrentRecord.Name
        End Get
        Set(ByVal Value As String)
            CurrentRecord.Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Column names are matched without regard to case by upper-casing them first, and any name not
    ''' listed falls through to return the record ID.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpper
            Case "NAME"
                Return CurrentRecord.Name
            Case "MODIFIED"
                Return CurrentRecord.Modified
            Case "PORTFOLIOID"
                Return CurrentRecord.PortfolioID
            Case "INITIALCAPITAL"
                Return CurrentRecord.InitialCapital
            Case "EXECUTIONTYPE"
                Return CurrentRecord.Type
            Case "STARTDATE"
                Return CurrentRecord.StartDate
            Case "ENDDATE"
                Return CurrentRecord.EndDate
            Case "RISKFREERATE"
                Return CurrentRecord.RiskFreeRate
            Case "USEALLAVAILABLEDATE"
                Return CurrentRecord.UseAllAvailableDates
            Case "LOCKED"
                Return CurrentRecord.Locked
            Case "OBJECTIVE"
                Return CurrentRecord.Objective
            Case "CUSTOMOBJECTIVE"
                Return CurrentRecord.CustomObjective
            Case "CUSTOMOBJECTIVEID"
                Return CurrentRecord.CustomObjectiveID
            Case "BACKTESTPERIOD"
                Return CurrentRecord.BacktestPeriod
            Case "TRADEPERIOD"
                Return CurrentRecord.TradePeriod
            Case "DESCRIPTION"
                Return CurrentRecord.Description
            Case "DATERANGETYPE"
                Return CurrentRecord.DateRangeType
            Case "NUMBEROFPERIODS"
                Return CurrentRecord.NumberOfPeriods
            Case "PORTFOLIOXML"
                Return CurrentRecord.PortfolioXML
            Case "INTRADAYTRADING"
                Return CurrentRecord.IntradayTrading
            Case "CURRENCYNAME"
                Return CurrentRecord.CurrencyName
            Case "CURRENCYSYMBOL"
                Return CurrentRecord.CurrencySymbol
            Case "CURRENCYFORMAT"
                Return CurrentRecord.CurrencyFormat
            Case "COMMISSIONDESC"
                Return CurrentRecord.CommissionDesc
            Case "SLIPPAGEDESC"
                Return CurrentRecord.SlippageDesc
            Case "RESULTSSAVED"
                Return CurrentRecord.ResultsSaved
            Case Else
                Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' Unknown column names are ignored without error. The result is False in every case, so it
    ''' cannot tell a caller whether a column was recognised.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Dim currentValue As Boolean = False
        Select Case sColumn.ToUpper
            Case "NAME"
                CurrentRecord.Name = CStr(sValue)
            Case "PORTFOLIOID"
                CurrentRecord.PortfolioID = CInt(sValue)
            Case "INITIALCAPITAL"
                CurrentRecord.InitialCapital = CDbl(sValue)
            Case "EXECUTIONTYPE"
                CurrentRecord.Type = CStr(sValue)
            Case "STARTDATE"
                CurrentRecord.StartDate = CDate(sValue)
            Case "ENDDATE"
                CurrentRecord.EndDate = CDate(sValue)
            Case "RISKFREERATE"
                CurrentRecord.RiskFreeRate = CDbl(sValue)
            Case "USEALLAVAILABLEDATE"
                CurrentRecord.UseAllAvailableDates = CBool(sValue)
            Case "LOCKED"
                CurrentRecord.Locked = CBool(sValue)
            Case "OBJECTIVE"
                CurrentRecord.Objective = CType(sValue, String)
            Case "CUSTOMOBJECTIVE"
                CurrentRecord.CustomObjective = CStr(sValue)
            Case "CUSTOMOBJECTIVEID"
                CurrentRecord.CustomObjectiveID = CInt(sValue)
            Case "BACKTESTPERIOD"
                CurrentRecord.BacktestPeriod = CInt(sValue)
            Case "TRADEPERIOD"
                CurrentRecord.TradePeriod = CInt(sValue)
            Case "DESCRIPTION"
                CurrentRecord.Description = CStr(sValue)
            Case "DATERANGETYPE"
                CurrentRecord.DateRangeType = CInt(sValue)
            Case "NUMBEROFPERIODS"
                CurrentRecord.NumberOfPeriods = CInt(sValue)
            Case "PORTFOLIOXML"
                CurrentRecord.PortfolioXML = CStr(sValue)
            Case "INTRADAYTRADING"
                CurrentRecord.IntradayTrading = CBool(sValue)
            Case "COMMISSIONDESC"
                CurrentRecord.CommissionDesc = CStr(sValue)
            Case "SLIPPAGEDESC"
                CurrentRecord.SlippageDesc = CStr(sValue)
            Case "EXCLUDEDINSTRUMENTSDESC"
                CurrentRecord.ExcludedInstrumentsDesc = CStr(sValue)
            Case "RESULTSSAVED"
                CurrentRecord.ResultsSaved = CBool(sValue)
        End Select
        Return currentValue
    End Function

    Public Sub UpdateExecDescription()
        Dim strSQL As String = Nothing
        Try
            ' The ID is formatted into the SQL text, while the description is passed as a
            ' parameter of at most 100 characters.
            strSQL = String.Format("Update Execution SET Description = @Desc Where ID={0}", DetailId)
            Using cmd As New SqlCeCommand(strSQL)
                cmd.Parameters.Add("@Desc", SqlDbType.NVarChar, 100)
                cmd.Parameters("@Desc").Value = Me.Description
                pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
            End Using

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' CByte gives 0 for False and a nonzero byte for True, and that value is written into the SQL
    ''' as a literal.
    ''' </summary>
    Public Sub UpdateAutoPurgeField(ByVal id As Integer, NotPurge As Boolean)
        Dim strSQL As String = Nothing
        Try
            strSQL = String.Format("Update Execution SET NotPurge = {0} Where ID={1}", CByte(NotPurge), id)
            ' Both updates share one open connection, and the Finally block closes it even when
            ' either statement fails.
            Connection.Open()
            Using cmd As New SqlCeCommand(strSQL, Connection)
                cmd.ExecuteNonQuery()
            End Using

            strSQL = String.Format("Update Analysis SET NotPurge = {0} Where ExecutionID={1}", CByte(NotPurge), id)
            Using cmd As New SqlCeCommand(strSQL, Connection)
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one OR chain per table. For ids {3, 7} the first statement ends "ID = 3 OR ID = 7 OR
    ''' ID = -1".
    ''' </summary>
    Public Sub UpdateAutoPurgeField(ids As Integer(), isLocked As Boolean)
        Dim strSQL As String = Nothing
        Try
            strSQL = String.Format("Update Execution SET NotPurge = {0} Where ", CByte(isLocked))
            For Each id As Integer In ids
                strSQL &= "ID = " & id & " OR "
            Next

            ' The closing "ID = -1" completes the trailing OR. With an empty array the WHERE
            ' clause is only "ID = -1", which matches no row unless an execution has ID -1.
            strSQL &= "ID = -1"
            Connection.Open()
            Using cmd As New SqlCeCommand(strSQL, Connection)
                cmd.ExecuteNonQuery()
            End Using

            strSQL = String.Format("Update Analysis SET NotPurge = {0} Where ", CByte(isLocked))
            For Each id As Integer In ids
                strSQL &= "ExecutionID = " & id & " OR "
            Next
            ' The same chain is rebuilt against ExecutionID, so Analysis rows get the same flag as
            ' their executions.
            strSQL &= "ExecutionID = -1"
            Using cmd As New SqlCeCommand(strSQL, Connection)
                cmd.ExecuteNonQuery()
            End Using


        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' An id below zero means reload the current record. If the current ID is also below zero, or
    ''' loading is rejected, nothing happens.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Int32 = -1, Optional forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        If id < 0 Then
            id = DetailId
        End If

        If id < 0 OrElse RejectLoadDetails Then
            Exit Sub
        End If

        ' The flag is cleared before the attempt event is raised, so only a handler of this event
        ' can set it and cancel the switch to another record.
        CancelSaveFlag = False
        If DetailId <> id Then
            RaiseLoadDetailAttemptEvent(DetailId, id)
        End If

        ' A reload happens when the ID changes or forceReload is set. Asking for the same ID
        ' without forceReload keeps the record in memory but still raises the loaded event unless
        ' that event is suppressed.
        If (Not DetailId = id) Or forceReload Then
            If CancelSaveFlag Then
                CancelSaveFlag = False
                Exit Sub
            End If

            Try
                CurrentRecord = ExecutionByID(id)
            Catch s As Exception
                ' Any failure while reading is reported as a missing detail of this type and ID,
                ' and the original exception is not passed on.
                Throw New dspExceptions.DetailNotFoundException(Me.Type, id)
            End Try
        End If

        If Not supressDetailLoadEvent Then
            RaiseDetailLoadedEvent(False)
        End If
    End Sub

    ''' <summary>
    ''' The ID returned by Add becomes the current ID, and Modified is then set to the present time
    ''' in memory. The method returns True on every path that does not throw.
    ''' </summary>
    Public Overrides Function SaveDetails(Optional prompt As Boolean = False, Optional savingOnLeave As Boolean = False) As Boolean
        DetailId = Add(CurrentRecord)
        CurrentRecord.Modified = Now
        Return True
    End Function

    Public Overrides Sub InitializeCurrentRecord()
        CurrentRecord = InitializeExecutionRecord()
    End Sub
    ''' <summary>
    ''' Builds a fresh record with ID 0, which LoadDetails treats as a valid ID because only
    ''' negative IDs are rejected.
    ''' </summary>
    Private Function InitializeExecutionRecord() As pmStruct.pmData.ExecutionRecord

        Dim record As New pmStruct.pmData.ExecutionRecord

        With record
            .ID = 0
            .Name = String.Empty
            .Modified = Now
            .PortfolioID = 0

            'load the initial capital from the configuration
            Const defaultInitialCapital As Double = 100000
            Dim dspConfig As New dspConfig
            Dim configInitialCapital As Double = defaultInitialCapital
            ' The configuration value arrives as an object, so it is converted to text before it
            ' is parsed as a Double.
            Double.TryParse(Convert.ToString(dspConfig.GetInfoValue("InitialCapital")), configInitialCapital)
            .InitialCapital = configInitialCapital

            .CommissionDesc = String.Empty
            .ExcludedInstrumentsDesc = String.Empty
            .SlippageDesc = String.Empty
            .Type = pmStruct.pmData.AnalysisType.Price.ToString
            ' The default range is the year ending yesterday: the end date is one day before
            ' today, and the start date is exactly one year before that.
            .EndDate = Today.AddDays(-1)
            .StartDate = .EndDate.AddYears(-1)
            .RiskFreeRate = 0.0
            .UseAllAvailableDates = False
            .Locked = False
            .Objective = String.Empty
            .CustomObjective = String.Empty
            .CustomObjectiveID = 0
            .BacktestPeriod = 0
            .TradePeriod = 0

            .Description = String.Empty
            ' A day-based range of one period, together with one iteration, is the starting shape
            ' for a new execution.
            .DateRangeType = dspExecution.DTSEL_DAY
            .NumberOfPeriods = 1
            .PortfolioXML = String.Empty
            .Iterations = 1
            .IntradayTrading = False
            ' With a portfolio provider, the currency name, symbol and format come from the
            ' portfolio's currency. Without one, fixed values for US dollars and the "en-US"
            ' format are used.
            If Not PortfolioDSP Is Nothing Then
                Dim dspCurrency As New dspCurrency
                dspCurrency.LoadCurrency(PortfolioDSP.Currency)
                .CurrencyName = dspCurrency.DetailName
                .CurrencySymbol = dspCurrency.Symbol
                .CurrencyFormat = dspCurrency.FormatString
                dspCurrency = Nothing
            Else
                .CurrencyName = "USD"
                .CurrencySymbol = "$"
                .CurrencyFormat = "en-US"
            End If
            .ResultsSaved = False
        End With
        Return record
    End Function

    ''' <summary>
    ''' Matches theName against the Description column within one portfolio, passing the name as a
    ''' parameter of up to 250 characters.
    ''' </summary>
    Public Shared Function FindExecutionByName(ByVal theName As String, ByVal theExecutionType As String, ByVal thePortfolioID As Integer) As Integer
        Dim foundID As Integer = -1
        Dim strSql As String = "SELECT * FROM Execution Where Description=@Name and PortfolioID=" & thePortfolioID.ToString

        Using cmd As New SqlCeCommand(strSql)
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 250)
            cmd.Parameters("@Name").Value = theName
            DatabasePool.Instance("pmDB.sdf").ExecuteReader(cmd, _
                Function(dataReader As IDataReader) As Boolean
                    Dim iIDIndex As Integer = dataReader.GetOrdinal("ID")
                    foundID = dataReader.GetInt32(iIDIndex)
                    Return False
                End Function)
        End Using
        Return foundID
    End Function

End Class
