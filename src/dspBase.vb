Imports System.IO
Imports System.Globalization
Imports System.Data.SqlServerCe
Imports pmStruct.pmData
Imports pmError

''' <summary>
''' Base of the data-set providers: the detail contract the providers override, the main and
''' results database connections, the DBNull-safe readers and the load/save events.
''' </summary>
Public Class dspBase

#Region " Nested types "

    ''' <summary>
    ''' Kinds of symbol lists, as stored in InstrumentList.ILType.
    ''' </summary>
    Public Enum enumSymbolListTypes
        QuadaRoCustom = 1
        QuadaRoStandard = 2
        OpenData = 3
    End Enum

    ''' <summary>
    ''' Thrown when a component's DLL cannot be found.
    ''' </summary>
    Public Class DLLNameNotFoundException
        Inherits Exception

        Public Sub New(ByVal componentDisplayName As String, ByVal dllName As String)
            MyBase.New(String.Format("The {0} component '{1}' could not be found.", componentDisplayName, dllName))
        End Sub
    End Class

#End Region

#Region " Events "

    ''' <summary>
    ''' Raised before the current detail changes; a handler may set CancelSaveFlag to keep it.
    ''' </summary>
    Public Event LoadDetailAttempt(ByVal currentId As Integer, ByVal requestedId As Integer)

    ''' <summary>
    ''' Raised after a detail was loaded.
    ''' </summary>
    Public Event DetailLoaded(ByVal isNew As Boolean)

    ''' <summary>
    ''' Raised after a detail was deleted.
    ''' </summary>
    Public Event DetailDeleted(ByVal id As Integer)

    ''' <summary>
    ''' Progress of a symbol list load.
    ''' </summary>
    Public Event SymbolAdded(ByVal current As Integer, ByVal total As Integer, ByVal symListName As String)

#End Region

#Region " Private Data Members "

    Private mDetailId As Integer = -1
    Private mDetailName As String = String.Empty
    Private mDescription As String = String.Empty
    Private mConnection As SqlCeConnection = Nothing
    Private mResultsConnection As SqlCeConnection = Nothing
    Private mResultsID As Integer = -1

#End Region

#Region " Flags "

    ''' <summary>
    ''' While True, LoadDetails loads nothing.
    ''' </summary>
    Public Property RejectLoadDetails As Boolean = False

    ''' <summary>
    ''' Set by a LoadDetailAttempt handler to cancel the move to another detail.
    ''' </summary>
    Public Property CancelSaveFlag As Boolean = False

    ''' <summary>
    ''' When True, symbol list loads keep every symbol the platform resolves.
    ''' </summary>
    Public bLoadAllTSSymbols As Boolean = False

#End Region

#Region " Detail contract "

    ''' <summary>
    ''' Kind of detail, by default the class name without its "dsp" prefix.
    ''' </summary>
    Public Overridable ReadOnly Property Type() As String
        Get
            Dim s As String = Me.GetType().Name
            If s.StartsWith("dsp") Then s = s.Substring(3)
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Display name of the kind of detail.
    ''' </summary>
    Public Overridable Function PrettyType(Optional ByVal plural As Boolean = False) As String
        Return If(plural, Type & "s", Type)
    End Function

    ''' <summary>
    ''' ID of the current detail, -1 when none.
    ''' </summary>
    Public Overridable Property DetailId() As Integer
        Get
            Return mDetailId
        End Get
        Set(ByVal value As Integer)
            mDetailId = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the current detail.
    ''' </summary>
    Public Overridable Property DetailName() As String
        Get
            Return mDetailName
        End Get
        Set(ByVal value As String)
            mDetailName = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the detail with the given ID, read from its DetailList row ("Name").
    ''' </summary>
    Public ReadOnly Property DetailName(ByVal id As Integer) As String
        Get
            If id = DetailId Then Return Me.DetailName
            Dim ds As DataSet = DetailList(id)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Columns.Contains("Name") Then
                Return GetDBString(ds.Tables(0).Rows(0), "Name")
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Description of the current detail.
    ''' </summary>
    Public Overridable Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            mDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Number of details (rows of DetailList()).
    ''' </summary>
    Public Overridable ReadOnly Property DetailCount() As Integer
        Get
            Dim ds As DataSet = DetailList()
            If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return 0
            Return ds.Tables(0).Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' True when DetailList(id) has a row.
    ''' </summary>
    Public Overridable Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim ds As DataSet = DetailList(id)
        Return ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' The details (one when id is given); the base has none.
    ''' </summary>
    Public Overridable Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes a detail; returns its dependencies when prompt is set and some exist.
    ''' </summary>
    Public Overridable Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet
        Return Nothing
    End Function

    ''' <summary>
    ''' A field of the current detail, Nothing when unknown.
    ''' </summary>
    Public Overridable Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpperInvariant()
            Case "ID", "DETAILID" : Return DetailId
            Case "NAME" : Return DetailName
            Case "DESCRIPTION" : Return Description
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets a field of the current detail; False when unknown.
    ''' </summary>
    Public Overridable Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Select Case sColumn.ToUpperInvariant()
            Case "ID", "DETAILID" : DetailId = CInt(sValue)
            Case "NAME" : DetailName = Convert.ToString(sValue)
            Case "DESCRIPTION" : Description = Convert.ToString(sValue)
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Resets the current detail to a new, unsaved one.
    ''' </summary>
    Public Overridable Sub InitializeCurrentRecord()
        mDetailId = -1
        mDetailName = String.Empty
        mDescription = String.Empty
    End Sub

    ''' <summary>
    ''' Throws DuplicateDetailName when the name is taken; the base allows any name.
    ''' </summary>
    Public Overridable Sub CheckNameForDupe(ByVal sName As String)
    End Sub

    ''' <summary>
    ''' Makes the given detail (default: the current one) current, raising the attempt and loaded
    ''' events.
    ''' </summary>
    Public Overridable Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        If id < 0 Then id = DetailId
        If id < 0 OrElse RejectLoadDetails Then Exit Sub
        CancelSaveFlag = False
        If DetailId <> id Then
            RaiseLoadDetailAttemptEvent(DetailId, id)
            If CancelSaveFlag Then
                CancelSaveFlag = False
                Exit Sub
            End If
            DetailId = id
        End If
        If Not supressDetailLoadEvent Then RaiseDetailLoadedEvent(False)
    End Sub

    ''' <summary>
    ''' Saves the current detail; the base has nothing to save.
    ''' </summary>
    Public Overridable Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Starts a new detail.
    ''' </summary>
    Public Sub AddNew()
        InitializeCurrentRecord()
    End Sub

    ''' <summary>
    ''' Hook for a provider's start-up settings, called from its constructor.
    ''' </summary>
    Protected Overridable Sub PerformDataSetInit()
    End Sub

#End Region

#Region " Event raisers "

    ''' <summary>
    ''' Raises LoadDetailAttempt.
    ''' </summary>
    Protected Sub RaiseLoadDetailAttemptEvent(ByVal currentId As Integer, ByVal requestedId As Integer)
        RaiseEvent LoadDetailAttempt(currentId, requestedId)
    End Sub

    ''' <summary>
    ''' Raises DetailLoaded.
    ''' </summary>
    Protected Sub RaiseDetailLoadedEvent(ByVal isNew As Boolean)
        RaiseEvent DetailLoaded(isNew)
    End Sub

    ''' <summary>
    ''' Raises DetailDeleted.
    ''' </summary>
    Protected Sub RaiseDetailDeletedEvent(ByVal id As Integer)
        RaiseEvent DetailDeleted(id)
    End Sub

    ''' <summary>
    ''' Raises SymbolAdded.
    ''' </summary>
    Protected Sub RaiseSymbolAdded(ByVal current As Integer, ByVal total As Integer, ByVal symListName As String)
        RaiseEvent SymbolAdded(current, total, symListName)
    End Sub

#End Region

#Region " Main database "

    ''' <summary>
    ''' Connection string of the main database, pmDB.sdf in the data folder.
    ''' </summary>
    Public Shared ReadOnly Property ConnectString() As String
        Get
            Return ConnectStringFor(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, Data.DatabasePool.MainDB))
        End Get
    End Property

    Private Shared Function ConnectStringFor(ByVal sFile As String) As String
        Return "Data Source='" & sFile & "'; Max Database Size = 2048"
    End Function

    ''' <summary>
    ''' Connection to the main database, closed when new. The same object comes back until a
    ''' caller disposes it; then a new one is made.
    ''' </summary>
    Public ReadOnly Property Connection() As SqlCeConnection
        Get
            If mConnection Is Nothing Then
                mConnection = New SqlCeConnection(ConnectString)
                AddHandler mConnection.Disposed, AddressOf ConnectionDisposed
            End If
            Return mConnection
        End Get
    End Property

    ''' <summary>
    ''' Closes the main connection if it is open.
    ''' </summary>
    Public Sub CloseConnection()
        If mConnection IsNot Nothing AndAlso mConnection.State <> ConnectionState.Closed Then mConnection.Close()
    End Sub

    Private Sub ConnectionDisposed(ByVal sender As Object, ByVal e As EventArgs)
        If sender Is mConnection Then mConnection = Nothing
        If sender Is mResultsConnection Then mResultsConnection = Nothing
    End Sub

#End Region

#Region " Results database "

    ''' <summary>
    ''' Execution whose results database (Results\pexResultDB&lt;id&gt;.sdf) the results connection
    ''' uses. Setting it creates that database from the template when missing; -1 when that fails.
    ''' </summary>
    Public Property ResultsID() As Integer
        Get
            Return mResultsID
        End Get
        Set(ByVal value As Integer)
            If value <> mResultsID Then DropResultsConnection()
            mResultsID = value
            If value > 0 AndAlso Not CreateResultsDB(value) Then mResultsID = -1
        End Set
    End Property

    ''' <summary>
    ''' Connection to the results database of ResultsID (closed when new); Nothing when no
    ''' results database is selected.
    ''' </summary>
    Public ReadOnly Property ResultsConnection() As SqlCeConnection
        Get
            If mResultsConnection Is Nothing AndAlso mResultsID >= 0 Then
                mResultsConnection = New SqlCeConnection(ConnectStringFor(ResultsDBFile(mResultsID)))
                AddHandler mResultsConnection.Disposed, AddressOf ConnectionDisposed
            End If
            Return mResultsConnection
        End Get
    End Property

    ''' <summary>
    ''' Makes a fresh, closed results connection for ResultsID, creating the database if needed.
    ''' </summary>
    Public Sub InitResultsConnection()
        DropResultsConnection()
        If mResultsID > 0 Then CreateResultsDB(mResultsID)
    End Sub

    ''' <summary>
    ''' Closes the results connection if it is open.
    ''' </summary>
    Public Sub CloseResultsConnection()
        If mResultsConnection IsNot Nothing AndAlso mResultsConnection.State <> ConnectionState.Closed Then mResultsConnection.Close()
    End Sub

    ''' <summary>
    ''' Deletes the results database of an execution and its external result and chart files.
    ''' </summary>
    Public Sub DeleteResultsDB(ByVal execID As Integer)
        If execID = mResultsID Then DropResultsConnection()
        Dim sFile As String = ResultsDBFile(execID)
        If File.Exists(sFile) Then File.Delete(sFile)
        DeleteFiles(ResultsExternalFilesPath(execID), execID.ToString() & "_*")
        DeleteFiles(dspDirectoryMapper.Instance().DatabaseResultsCDataDir, execID.ToString() & "_*")
    End Sub

    ''' <summary>
    ''' Folder of an execution's external result files (trade streams, equity curves, trace logs).
    ''' </summary>
    Public Shared Function ResultsExternalFilesPath(ByVal executionID As Integer) As String
        Dim sDir As String = dspDirectoryMapper.Instance().DatabaseResultsRDataDir
        If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>
    ''' Deletes the chart files of one analysis of an execution.
    ''' </summary>
    Public Sub DeleteExternalChartFiles(ByVal executionID As Integer, ByVal analysisID As Integer)
        DeleteFiles(dspDirectoryMapper.Instance().DatabaseResultsCDataDir, executionID.ToString() & "_*_" & analysisID.ToString() & "*.*", analysisID)
    End Sub

    Private Shared Sub DeleteFiles(ByVal sDir As String, ByVal pattern As String, Optional ByVal analysisID As Integer = -1)
        If Not Directory.Exists(sDir) Then Exit Sub
        For Each f As String In Directory.GetFiles(sDir, pattern)
            If analysisID < 0 OrElse IsAnalysisFile(f, analysisID) Then File.Delete(f)
        Next
    End Sub

    ''' <summary>
    ''' True when the number that starts the file name's third "_" field is analysisID: for analysis 5,
    ''' "12_E_5.tlf", "12_E_5_4.tlf" and "12_T_5WF_.tlf", not "12_E_4_5.tlf".
    ''' </summary>
    Protected Shared Function IsAnalysisFile(ByVal fileName As String, ByVal analysisID As Integer) As Boolean
        Return Val(Path.GetFileName(fileName).Split("_"c)(2)) = analysisID
    End Function

    Private Shared Function ResultsDBFile(ByVal execID As Integer) As String
        Return Path.Combine(dspDirectoryMapper.Instance().DatabaseResultsDir, "pexResultDB" & execID.ToString() & ".sdf")
    End Function

    Private Shared Function CreateResultsDB(ByVal execID As Integer) As Boolean
        Dim sFile As String = ResultsDBFile(execID)
        If File.Exists(sFile) Then Return True
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(sFile))
            File.Copy(Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, Data.DatabasePool.ResultDBTemplate), sFile)
            Return True
        Catch ex As Exception
            PexErrorLog.Write("dspBase: cannot create results database " & sFile & ": " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub DropResultsConnection()
        If mResultsConnection Is Nothing Then Exit Sub
        Dim c As SqlCeConnection = mResultsConnection
        mResultsConnection = Nothing
        c.Dispose()
    End Sub

#End Region

#Region " Dependencies "

    ''' <summary>
    ''' An empty dependency set: table Dependencies (Type, ID, Name) and table Status (Count, Message).
    ''' </summary>
    Public Function CreateDependencyDataset() As DataSet
        Dim ds As New DataSet("Dependencies")
        With ds.Tables.Add("Dependencies").Columns
            .Add("Type", GetType(String))
            .Add("ID", GetType(Integer))
            .Add("Name", GetType(String))
        End With
        With ds.Tables.Add("Status").Columns
            .Add("Count", GetType(Integer))
            .Add("Message", GetType(String))
        End With
        Return ds
    End Function

    ''' <summary>
    ''' Adds one dependency to the set.
    ''' </summary>
    Public Sub AddDependency(ByVal ds As DataSet, ByVal depType As String, ByVal id As Integer, ByVal name As String)
        ds.Tables("Dependencies").Rows.Add(depType, id, name)
    End Sub

    ''' <summary>
    ''' Number of dependencies in the set (0 for Nothing).
    ''' </summary>
    Public Function GetDependencyCount(ByVal ds As DataSet) As Integer
        If ds Is Nothing OrElse Not ds.Tables.Contains("Dependencies") Then Return 0
        Return ds.Tables("Dependencies").Rows.Count
    End Function

    ''' <summary>
    ''' Records a check's count and message; counts of several checks add up.
    ''' </summary>
    Public Sub SetDependencyStatus(ByVal ds As DataSet, ByVal count As Integer, ByVal msg As String)
        Dim t As DataTable = ds.Tables("Status")
        If t.Rows.Count = 0 Then
            t.Rows.Add(count, msg)
        Else
            t.Rows(0)("Count") = CInt(t.Rows(0)("Count")) + count
            If count > 0 Then t.Rows(0)("Message") = msg
        End If
    End Sub

#End Region

#Region " DB value readers "

    Private Shared Function IsNull(ByVal v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    ''' <summary>
    ''' String value of a column, "" for NULL.
    ''' </summary>
    Public Shared Function GetDBString(ByVal r As IDataRecord, ByVal column As String) As String
        Return ToDBString(r(column))
    End Function

    ''' <summary>
    ''' String value of a column, "" for NULL.
    ''' </summary>
    Public Shared Function GetDBString(ByVal r As DataRow, ByVal column As String) As String
        Return ToDBString(r(column))
    End Function

    Private Shared Function ToDBString(ByVal v As Object) As String
        If IsNull(v) Then Return String.Empty
        Return Convert.ToString(v)
    End Function

    ''' <summary>
    ''' Integer value of a column, 0 for NULL or a value that does not convert.
    ''' </summary>
    Public Shared Function GetDBInteger(ByVal r As IDataRecord, ByVal column As String) As Integer
        Return ToDBInteger(r(column))
    End Function

    ''' <summary>
    ''' Integer value of a column, 0 for NULL or a value that does not convert.
    ''' </summary>
    Public Shared Function GetDBInteger(ByVal r As DataRow, ByVal column As String) As Integer
        Return ToDBInteger(r(column))
    End Function

    Private Shared Function ToDBInteger(ByVal v As Object) As Integer
        If IsNull(v) Then Return 0
        Try
            Return CInt(v)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' True when the column is NULL.
    ''' </summary>
    Public Shared Function IsDBIntegerNull(ByVal r As IDataRecord, ByVal column As String) As Boolean
        Return IsNull(r(column))
    End Function

    ''' <summary>
    ''' Double value of a column, 0 for NULL or a value that does not convert.
    ''' </summary>
    Public Shared Function GetDBDouble(ByVal r As IDataRecord, ByVal column As String) As Double
        Return ToDBDouble(r(column))
    End Function

    ''' <summary>
    ''' Double value of a column, 0 for NULL or a value that does not convert.
    ''' </summary>
    Public Shared Function GetDBDouble(ByVal r As DataRow, ByVal column As String) As Double
        Return ToDBDouble(r(column))
    End Function

    Private Shared Function ToDBDouble(ByVal v As Object) As Double
        If IsNull(v) Then Return 0
        Try
            Return CDbl(v)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Double value of a text column written in the user's or the invariant number format; 0 when
    ''' NULL or unreadable.
    ''' </summary>
    Public Shared Function GetDBDoubleUsingRegionalSettings(ByVal r As IDataRecord, ByVal column As String) As Double
        Dim v As Object = r(column)
        If IsNull(v) Then Return 0
        If Not TypeOf v Is String Then Return ToDBDouble(v)
        Dim d As Double
        If Double.TryParse(CStr(v), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, d) Then Return d
        If Double.TryParse(CStr(v), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, d) Then Return d
        Return 0
    End Function

    ''' <summary>
    ''' A column formatted as currency in the given culture, "" for NULL.
    ''' </summary>
    Public Shared Function GetDBDoubleOrBlank(ByVal r As DataRow, ByVal column As String, ByVal ci As CultureInfo) As String
        If IsNull(r(column)) Then Return String.Empty
        Return ToDBDouble(r(column)).ToString("C", ci)
    End Function

    ''' <summary>
    ''' Boolean value of a bit column, False for NULL.
    ''' </summary>
    Public Shared Function GetDBBit(ByVal r As IDataRecord, ByVal column As String) As Boolean
        Return ToDBBit(r(column))
    End Function

    ''' <summary>
    ''' Boolean value of a bit column, False for NULL.
    ''' </summary>
    Public Shared Function GetDBBit(ByVal r As DataRow, ByVal column As String) As Boolean
        Return ToDBBit(r(column))
    End Function

    Private Shared Function ToDBBit(ByVal v As Object) As Boolean
        If IsNull(v) Then Return False
        Try
            Return CBool(v)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Date value of a column, dflt for NULL or a value that does not convert.
    ''' </summary>
    Public Shared Function GetDBDate(ByVal r As IDataRecord, ByVal column As String, Optional ByVal dflt As Date = Nothing) As Date
        Return ToDBDate(r(column), dflt)
    End Function

    ''' <summary>
    ''' Date value of a column, dflt for NULL or a value that does not convert.
    ''' </summary>
    Public Shared Function GetDBDate(ByVal r As DataRow, ByVal column As String, Optional ByVal dflt As Date = Nothing) As Date
        Return ToDBDate(r(column), dflt)
    End Function

    ''' <summary>
    ''' Date value of a column, Date.MinValue for NULL.
    ''' </summary>
    Public Shared Function GetDBDateOrNull(ByVal r As DataRow, ByVal column As String) As Date
        Return ToDBDate(r(column), Date.MinValue)
    End Function

    Private Shared Function ToDBDate(ByVal v As Object, ByVal dflt As Date) As Date
        If IsNull(v) Then Return dflt
        Try
            Return CDate(v)
        Catch ex As Exception
            Return dflt
        End Try
    End Function

    ''' <summary>
    ''' 1 for True, 0 for False, for bit columns.
    ''' </summary>
    Public Shared Function BooleanToDBBit(ByVal b As Boolean) As Integer
        Return If(b, 1, 0)
    End Function

#End Region

#Region " Compression "

    ' Compression IDs as listed by dspConfig.CompressionList, with their stored names.
    Private Shared ReadOnly mCompressionNames() As String = {"", "Tick", "Min", "Daily", "Weekly", "Monthly", "Sec"}

    ''' <summary>
    ''' Stored name of a compression ID (1 Tick, 2 Min, 3 Daily, 4 Weekly, 5 Monthly, 6 Sec); "" when unknown.
    ''' </summary>
    Public Shared Function GetCompressionFromID(ByVal id As Integer) As String
        If id < 1 OrElse id >= mCompressionNames.Length Then Return String.Empty
        Return mCompressionNames(id)
    End Function

    ''' <summary>
    ''' Compression ID of a stored name (case-insensitive); 0 when unknown.
    ''' </summary>
    Public Shared Function GetCompressionIDFromName(ByVal name As String) As Integer
        For i As Integer = 1 To mCompressionNames.Length - 1
            If String.Equals(mCompressionNames(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Display text of a bar interval, e.g. "5 min bars" or "Daily".
    ''' </summary>
    Public Shared Function PriceInterval(ByVal compressionType As Integer, ByVal count As Integer) As String
        Select Case compressionType
            Case 1 : Return Convert.ToString(count) & " " & pmResources.Properties.Resources.GENERIC_UNITS_TICKS
            Case 2 : Return Convert.ToString(count) & pmResources.Properties.Resources.STR_COMPRESSION_NAME_SUFFIX_MINUTE_BARS
            Case 6 : Return Convert.ToString(count) & pmResources.Properties.Resources.STR_COMPRESSION_NAME_SUFFIX_SECOND_BARS
            Case 3 : Return pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_DAILY
            Case 4 : Return pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_WEEKLY
            Case 5 : Return pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_MONTHLY
        End Select
        Return GetCompressionFromID(compressionType)
    End Function

#End Region

#Region " Parameters "

    ''' <summary>
    ''' A parameter record holding the default as its value.
    ''' </summary>
    Public Function LoadParameter(ByVal name As String, ByVal valOrIndex As Integer, ByVal pType As enumParamType, ByVal defaultValue As String, ByVal descr As String, ByVal ranged As Boolean) As ParameterRecord
        Dim p As New ParameterRecord
        p.Name = name
        p.Type = pType
        p.DefaultValue = defaultValue
        p.Description = descr
        p.Ranged = ranged
        ResetValue(p, defaultValue)
        Return p
    End Function

    ''' <summary>
    ''' Sets a parameter's value; a numeric value also becomes its current, minimum and maximum.
    ''' </summary>
    Public Sub ResetValue(ByRef p As ParameterRecord, ByVal value As Object)
        p.Value = value
        Dim d As Double
        If Double.TryParse(Convert.ToString(value), d) Then
            p.CurVal = d
            p.Min = d
            p.Max = d
            p.ParmStep = 1
        End If
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Culture of a currency format (stored as a culture name); the user's culture when unknown.
    ''' </summary>
    Public Function GetCurrencyCultureInfo(ByVal currencyFormat As String) As CultureInfo
        Try
            If Not String.IsNullOrEmpty(currencyFormat) Then Return CultureInfo.GetCultureInfo(currencyFormat)
        Catch ex As CultureNotFoundException
        End Try
        Return CultureInfo.CurrentCulture
    End Function

    ''' <summary>
    ''' Display text of a stored execution type, e.g. "WalkForward" gives "Walk Forward".
    ''' </summary>
    Public Function GetRegionalExecutionType(ByVal execType As String) As String
        If String.IsNullOrEmpty(execType) Then Return String.Empty
        Return Text.RegularExpressions.Regex.Replace(execType, "(?<=[a-z])(?=[A-Z])", " ")
    End Function

    ''' <summary>
    ''' s cut to at most maxLen characters ("" for Nothing).
    ''' </summary>
    Public Function LimitedString(ByVal s As String, ByVal maxLen As Integer) As String
        If s Is Nothing Then Return String.Empty
        If s.Length > maxLen Then Return s.Substring(0, maxLen)
        Return s
    End Function

    ''' <summary>
    ''' First day of the month of a month/year pair from the platform's symbol file; Date.MinValue
    ''' when unreadable.
    ''' </summary>
    Public Function ConvertTSPriceDate(ByVal month As String, ByVal year As String) As Date
        Dim m, y As Integer
        If Not Integer.TryParse(month, m) OrElse Not Integer.TryParse(year, y) OrElse m < 1 OrElse m > 12 Then Return Date.MinValue
        If y < 100 Then y += If(y < 50, 2000, 1900)
        If y < 1 OrElse y > 9999 Then Return Date.MinValue
        Return New Date(y, m, 1)
    End Function

    ''' <summary>
    ''' An instrument from an open-data component, marked as coming from that component (its ID is
    ''' the instrument's price source).
    ''' </summary>
    Public Function ConvertInstrumentRecord(ByVal rec As InstrumentRecord, ByVal apiName As String, ByVal componentID As Integer) As InstrumentRecord
        rec.PriceSourceID = componentID
        rec.PriceSource = apiName
        rec.Modified = Now
        Return rec
    End Function

    ''' <summary>
    ''' Product the platform is licensed as.
    ''' </summary>
    Public ReadOnly Property ProductID() As Integer
        Get
            Return dspMarketDataProvider.Instance().ProductID
        End Get
    End Property

#End Region

End Class
