' Loads, edits, saves and deletes one strategy-instance row at a time in a SQL Server Compact
' database. The row is held in CurrentRecord, its linked strategy in CurrentStrategy, and its
' parameter list in mParms. LoadDetails reads the StrategyInstance row and asks the warehouse
' wrapper whether a strategy of that name exists and is verified. It loads the linked strategy
' through dspStrategy when StrategyID is positive, then merges stored parameters with the inputs
' reported by dspTradeStation. SaveDetails and both New methods end in Add, which inserts or
' updates the row and then rewrites the parameter rows through SaveParameters. Most methods open
' Me.Connection themselves and close it before returning, so calls need no shared open connection.
Imports pmStruct.pmData.enumParamType
Imports pmStruct.pmData.ParameterRecord
Imports pmStruct.pmData.StrategyRecord
Imports pmError

''' <summary>
''' Extends dspBase for strategy instances; a StrategyID of -1 marks an EasyLanguage instance with
''' no Strategy row, 0 marks none set, and a positive value links a row loaded through dspStrategy.
''' </summary>
Public Class dspStrategyInstance
    Inherits dspBase


#Region " Private vars "
    ''' <summary>
    ''' The instance being edited; its ID doubles as DetailId, with -1 meaning not yet stored.
    ''' LoadStrategyInstanceByID replaces it with a fresh record on every load.
    ''' </summary>
    Private CurrentRecord As New StrategyInstanceRecord
    ''' <summary>
    ''' Strategy-level values that GetInfoValue reports (type, version, DLL, class, EasyLanguage
    ''' text); they come from whichever load or New call ran last.
    ''' </summary>
    Private CurrentStrategy As New pmStruct.pmData.StrategyRecord
    ''' <summary>
    ''' Parameter array for the instance. Nothing means no parameters: ParameterString returns ""
    ''' and SaveParameters only deletes. ResetParameterValues and SetParameter index it directly, so
    ''' they need it to be set.
    ''' </summary>
    Private mParms() As pmStruct.pmData.ParameterRecord = Nothing
#End Region

    Private Const DEFAULT_MAX_BARS_BACK As Integer = 50

    ''' <summary>
    ''' Used as the component type in the DetailNotFoundException and DuplicateDetailName errors
    ''' raised below.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As String
        Get
            Return "StrategyInstance"
        End Get
    End Property
    ''' <summary>
    ''' Resource text for the singular or plural name, used in the save prompt of SaveDetails.
    ''' </summary>
    Public Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String
        If plural Then
            Return pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGIES
        Else
            Return pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGY
        End If
    End Function
    ''' <summary>
    ''' With prompt true and at least one dependency, returns the dependency set and deletes
    ''' nothing. Otherwise it deletes, and still returns the same set so callers can see what was
    ''' linked. For example, two system groups with prompt False still leads to deletion of their
    ''' link rows. An ID below zero falls back to the current DetailID.
    ''' </summary>
    Public Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet
        Dim DependencyDS As DataSet = Nothing
        If ID < 0 Then ID = Me.DetailID
        Dim theID As Integer = Me.DetailID

        ' The set is filled with every system group that references this instance;
        ' GetDependencyCount then counts those entries.
        DependencyDS = CreateDependencyDataset()
        CheckForDependencies(DependencyDS, ID)
        Dim DependencyCount As Integer = GetDependencyCount(DependencyDS)
        If DependencyCount > 0 And prompt Then
            Return DependencyDS
        Else
            Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
            Dim lcmd As New SqlServerCe.SqlCeCommand
            Dim lcmd2 As New SqlServerCe.SqlCeCommand
            Dim lcmd3 As New SqlServerCe.SqlCeCommand
            Dim lcmd4 As New SqlServerCe.SqlCeCommand
            Dim dcmd As New SqlServerCe.SqlCeCommand
            Try
                ' Link tables keyed by StrategyInstanceID are emptied first and the
                ' StrategyInstance row goes last, so no link row is left pointing at an ID that no
                ' longer exists.
                Conn.Open()
                Dim SQL As String = "Delete From SystemGroup_StrategyInstance WHERE StrategyInstanceID=" & ID.ToString
                dcmd = New SqlServerCe.SqlCeCommand(SQL, Conn)
                dcmd.ExecuteNonQuery()
                SQL = "Delete From StrategyInstance_MMParameter WHERE StrategyInstanceID=" & ID.ToString
                lcmd4 = New SqlServerCe.SqlCeCommand(SQL, Conn)
                lcmd4.ExecuteNonQuery()
                SQL = "Delete From StrategyInstance_Parameter WHERE StrategyInstanceID=" & ID.ToString
                lcmd3 = New SqlServerCe.SqlCeCommand(SQL, Conn)
                lcmd3.ExecuteNonQuery()
                SQL = "Delete From StrategyInstance_ReferenceInstrument WHERE StrategyInstanceID=" & ID.ToString
                lcmd2 = New SqlServerCe.SqlCeCommand(SQL, Conn)
                lcmd2.ExecuteNonQuery()
                SQL = "Delete From StrategyInstance_RefInstPerTradingInst WHERE StrategyInstanceID=" & ID.ToString
                lcmd2 = New SqlServerCe.SqlCeCommand(SQL, Conn)
                lcmd2.ExecuteNonQuery()
                SQL = "Delete From StrategyInstance WHERE ID=" & ID.ToString
                lcmd = New SqlServerCe.SqlCeCommand(SQL, Conn)
                lcmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            Finally
                lcmd.Dispose()
                lcmd2.Dispose()
                lcmd3.Dispose()
                lcmd4.Dispose()
                dcmd.Dispose()
                Conn.Close()
                Conn.Dispose()
            End Try
        End If
        Return DependencyDS
    End Function
    ''' <summary>
    ''' Reads and writes CurrentRecord.ID only; setting it loads nothing. LoadDetails compares the
    ''' requested id against it to decide whether a reload is needed.
    ''' </summary>
    Public Overrides Property DetailId() As Integer
        Get
            Return Me.CurrentRecord.ID
        End Get
        Set(ByVal Value As Integer)
            Me.CurrentRecord.ID = Value
        End Set
    End Property
    Public ReadOnly Property Modified() As Date
        Get
            Return CurrentRecord.Modified
        End Get
    End Property
    ''' <summary>
    ''' Maps Status to resource text; any status other than Verified or NotVerified reads as
    ''' missing.
    ''' </summary>
    Public ReadOnly Property StatusString() As String
        Get
            Select Case Status
                Case enumStrategyInstanceStatus.Verified
                    Return pmResources.Properties.Resources.STR_STATUS_VERIFIED
                Case enumStrategyInstanceStatus.NotVerified
                    Return pmResources.Properties.Resources.STR_STATUS_NOT_VERIFIED
                Case Else
                    Return pmResources.Properties.Resources.STR_STATUS_MISSING
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Computed during load from the warehouse lookup rather than read from the StrategyInstance
    ''' row; UpdateStatus is the separate path that writes a Status column.
    ''' </summary>
    Public ReadOnly Property Status() As enumStrategyInstanceStatus
        Get
            Return CurrentRecord.Status
        End Get
    End Property
    Public Overrides Property DetailName() As String
        Get
            Return Me.CurrentRecord.Name
        End Get
        Set(ByVal value As String)
            Me.CurrentRecord.Name = value
        End Set
    End Property
    ''' <summary>
    ''' Column names match case-insensitively. Instance fields come from CurrentRecord and strategy
    ''' fields from CurrentStrategy. An unknown name returns the record ID instead of failing.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpper
            Case "NAME"
                Return Me.CurrentRecord.Name
            Case "MODIFIED"
                Return Me.CurrentRecord.Modified
            Case "STRATEGYID"
                Return Me.CurrentRecord.StrategyID
            Case "STRATEGYNAME"
                Return Me.CurrentStrategy.Name
            Case "STRATEGYMODIFIED"
                Return Me.CurrentStrategy.Modified
            Case "STRATEGYTYPE"
                ' An EasyLanguage instance has no Strategy row, so its type is reported from the
                ' enum rather than from CurrentStrategy.
                If Me.CurrentRecord.StrategyID = -1 Then
                    Return pmStruct.pmData.enumStrategyType.EasyLanguage.ToString
                Else
                    Return Me.CurrentStrategy.Type
                End If
            Case "STRATEGYVERSION"
                Return Me.CurrentStrategy.Version
            Case "COMPONENTID"
                Return Me.CurrentStrategy.ComponentID
            Case "EASYLANGUAGE"
                Return Me.CurrentStrategy.EasyLanguage
            Case "TRADINGDLLNAME"
                Return Me.CurrentStrategy.TradingDLLName
            Case "TRADINGCLASS"
                Return Me.CurrentStrategy.TradingClass
            Case "TRADINGCLASSDESCRIPTION"
                Return Me.CurrentStrategy.TradingClassDescription
            Case "MMTYPE"
                Return Me.CurrentRecord.MMType
            Case "RANGED"
                Return Me.CurrentRecord.Ranged
            Case Else
                Return Me.CurrentRecord.ID
        End Select
    End Function
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        ' Only these four columns are written; any other name is ignored.
        Select Case sColumn.ToUpper
            ' Values are converted with CType, so a value that cannot convert to the column's type
            ' throws.
            Case "NAME"
                Me.CurrentRecord.Name = CType(sValue, String)
            Case "STRATEGYID"
                Me.CurrentRecord.StrategyID = CType(sValue, Integer)
            Case "RANGED"
                Me.CurrentRecord.Ranged = CType(sValue, Boolean)
            Case "MMTYPE"
                Me.CurrentRecord.MMType = CType(sValue, Integer)
        End Select
    End Function
    ''' <summary>
    ''' An id below zero falls back to DetailID, and if that is also negative nothing happens. A
    ''' reload happens only when the id changes or forceReload is set. For example, with DetailID 5,
    ''' LoadDetails(5) skips the database but still raises DetailLoaded unless suppressed.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        If id < 0 Then id = Me.DetailID
        If id < 0 Then Exit Sub
        If Me.RejectLoadDetails Then Exit Sub
        ' Cleared before the attempt event so that only a handler responding to this call can veto
        ' the load by setting it.
        Me.CancelSaveFlag = False
        If Not Me.DetailID = id Then
            Me.RaiseLoadDetailAttemptEvent(Me.DetailID, id)
        End If
        If Not Me.DetailID = id Or forceReload Then
            If Me.CancelSaveFlag Then
                Me.CancelSaveFlag = False           'cancel save and reject this detail load
                Exit Sub
            End If

            'GetData
            Try
                ' Any exception here becomes DetailNotFoundException. A missing row does not
                ' throw; the method returns with blank records and DetailID is still set to id
                ' below.
                LoadStrategyInstanceByID(id)
            Catch
                Throw New dspExceptions.DetailNotFoundException(Type, id)
            End Try

            Me.DetailID = id
            Me.DetailName = Me.CurrentRecord.Name
        End If

        'RaiseEvents
        If Not supressDetailLoadEvent Then Me.RaiseDetailLoadedEvent(False)
    End Sub
    ''' <summary>
    ''' A record whose DetailID is -1 returns True without writing. With prompt, Yes saves, Cancel
    ''' returns False, and No reloads from the database with forceReload so that edits are
    ''' discarded. The write itself goes through Add, whose returned ID becomes DetailID.
    ''' </summary>
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean

        'if id<0, we havent added it yet, so prompt as new
        If Me.DetailID = -1 Then Return True

        If prompt Then
            Dim sMsg As String = String.Format(pmResources.Properties.Resources.STR_SAVE_CHANGES_PROMPT, PrettyType(False), Me.DetailName)
            Dim title As String = String.Format(pmResources.Properties.Resources.STR_SAVE_CHANGES_TITLE, PrettyType(False))
            Dim msg As New pmMessageBoxes.YesNoBox(sMsg, title, "Yes", "No")
            ' Any result not listed falls out of the Select and proceeds to save, the same as Yes.
            Select Case msg.ShowDialog
                Case DialogResult.Yes
                    'fall thru
                Case DialogResult.Cancel
                    Return False
                Case DialogResult.No
                    LoadDetails(, True)
                    Return True
            End Select
        End If

        ' EasyLanguage instances keep their own timestamp; Add applies the same rule and writes
        ' Now for every other StrategyID.
        If Not Me.CurrentRecord.StrategyID = -1 Then
            Me.CurrentRecord.Modified = Now
        End If

        'Update DB
        Me.DetailID = Me.Add(Me.CurrentRecord)

        Return True

    End Function
    ''' <summary>
    ''' ID -1 makes Add insert a new row and makes SaveDetails skip writing. StrategyID 0 is neither
    ''' the EasyLanguage marker nor a positive link, so a later load does not call
    ''' LoadCurrentStrategy for it.
    ''' </summary>
    Public Overrides Sub InitializeCurrentRecord()
        With Me.CurrentRecord
            .ID = -1
            .Name = ""
            .Description = ""
            .Modified = Now
            .StrategyID = 0
            .Ranged = False
            .MMType = 1
        End With
    End Sub
    ''' <summary>
    ''' Throws DuplicateDetailName when any stored row has exactly this name, including the row of
    ''' the instance currently loaded; otherwise returns normally. The name is bound as a parameter
    ''' of up to 100 characters.
    ''' </summary>
    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim sSQL As String
        Dim cCmd As New SqlServerCe.SqlCeCommand
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        Try
            sSQL = "SELECT * FROM StrategyInstance Where Name=@Name"
            Conn.Open()
            cCmd = New SqlServerCe.SqlCeCommand(sSQL, Conn)
            cCmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = sName
            rdr = cCmd.ExecuteReader
            If rdr.Read Then
                Throw New dspExceptions.DuplicateDetailName(Type, sName)
            End If
        Catch ex As Exception
            Throw
        Finally
            If rdr IsNot Nothing Then rdr.Close()
            cCmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Passes only the id filter; the default -1 lists every instance joined to a strategy.
    ''' </summary>
    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        Return Me.StrategyInstanceList(id)
    End Function
    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Return Me.StrategyInstanceCount
        End Get
    End Property
    ''' <summary>
    ''' True only when a row with this id exists; the default -1 queries for id -1.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim lItemExists As Boolean = False
        Dim cCmd As New SqlServerCe.SqlCeCommand
        Dim sSQL As String
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        Try
            sSQL = "SELECT ID from StrategyInstance  "
            sSQL &= "Where id = " & id.ToString
            Conn.Open()
            cCmd = New SqlServerCe.SqlCeCommand(sSQL, Conn)
            rdr = cCmd.ExecuteReader()
            lItemExists = rdr.Read
            rdr.Close()
            rdr = Nothing
        Catch ex As Exception
            Throw
        Finally
            If rdr IsNot Nothing Then rdr.Close()
            cCmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
        Return lItemExists

    End Function
    ''' <summary>
    ''' Returns 0 when the count row cannot be read.
    ''' </summary>
    Private Function StrategyInstanceCount() As Integer
        Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim cCmd As New SqlServerCe.SqlCeCommand
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        Dim sSQL As String
        Dim iCount As Integer = 0
        Try
            sSQL = "SELECT Count([ID]) as DetailCount From StrategyInstance"
            cCmd.Connection = Conn
            cCmd.CommandType = CommandType.Text
            cCmd.CommandText = sSQL
            Conn.Open()
            rdr = cCmd.ExecuteReader()
            If rdr.Read Then
                iCount = GetDBInteger(rdr, "DetailCount")
            End If
            rdr.Close()
            rdr = Nothing
        Catch ex As Exception
            Throw
        Finally
            If rdr IsNot Nothing Then rdr.Close()
            cCmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
        Return iCount
    End Function
    Public Overrides Property Description() As String
        Get
            Return Me.CurrentRecord.Description
        End Get
        Set(ByVal Value As String)
            Me.CurrentRecord.Description = Value
        End Set
    End Property
#Region " Strategy Instance Utils: CheckForDependencies "
    ''' <summary>
    ''' Adds one System Group entry per linking group, ordered by group name. It then records the
    ''' total count on the set together with the message, even when the total is zero.
    ''' </summary>
    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, ByVal ID As Integer)
        Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim cCmd As New SqlServerCe.SqlCeCommand
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        Dim sSQL As String
        Dim lID As Integer = 0
        Dim lName As String = ""
        Dim lDependencyCount As Integer = 0
        Try
            'TradingFiles dependencies
            sSQL = "SELECT ID, [Name] "
            sSQL &= "FROM SystemGroup_StrategyInstance Inner Join SystemGroup on SystemGroup_StrategyInstance.SystemGroupID=SystemGroup.ID "
            sSQL &= "Where StrategyInstanceId = " & ID.ToString & " "
            sSQL &= "Order by Name"
            Conn.Open()
            cCmd = New SqlServerCe.SqlCeCommand(sSQL, Conn)
            rdr = cCmd.ExecuteReader()
            Do While rdr.Read
                lID = GetDBInteger(rdr, "ID")
                lName = GetDBString(rdr, "Name")
                AddDependency(DependencyDS, "System Group", lID, lName)
                lDependencyCount += 1
            Loop
            SetDependencyStatus(DependencyDS, lDependencyCount, "Dependencies Detected for Strategy Instance")
        Catch ex As Exception
            Throw
        Finally
            If rdr IsNot Nothing Then rdr.Close()
            cCmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Each filter applies only when its argument is above zero. For example, id 7 and stratinstID
    ''' 3 give "Where StrategyInstance.Id=7 And StrategyInstance.StrategyID=3". The inner join
    ''' leaves out instances whose StrategyID matches no Strategy row.
    ''' </summary>
    Public Function StrategyInstanceList(Optional ByVal id As Integer = -1, Optional ByVal stratinstID As Integer = -1) As DataSet
        Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
        Try
            Dim sWhere As String = ""
            If id > 0 Then
                sWhere = "Where StrategyInstance.Id=" & id.ToString & " "
            End If
            If stratinstID > 0 Then
                ' The first active filter starts the clause with Where and the second joins it
                ' with And.
                If sWhere = "" Then sWhere = "Where " Else sWhere &= "And "
                sWhere &= "StrategyInstance.StrategyID=" & stratinstID.ToString & " "
            End If
            Dim cCmd As New SqlServerCe.SqlCeCommand
            Dim sSQL As String
            sSQL = "SELECT StrategyInstance.[ID],StrategyInstance.[Name],StrategyInstance.Modified, "
            sSQL &= "Strategy.[Name] as Strategy "
            sSQL &= "FROM StrategyInstance Inner Join Strategy on StrategyInstance.StrategyID=Strategy.ID "
            sSQL &= sWhere & " "
            sSQL &= "Order by StrategyInstance.[Name]"
            cCmd.Connection = Conn
            cCmd.CommandType = CommandType.Text
            cCmd.CommandText = sSQL
            Conn.Open()
            Dim adp As New SqlServerCe.SqlCeDataAdapter()
            Dim ds As New DataSet
            adp.SelectCommand = cCmd
            ' The adapter runs the command on the already-open connection; the table is named
            ' StrategyInstances, and the Finally block closes the connection once the fill is
            ' done.
            adp.Fill(ds, "StrategyInstances")
            Return ds
        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores an EasyLanguage instance with caller-supplied parameters and timestamp. Add keeps
    ''' dtModified because StrategyID is -1, and Add sets DetailID itself when the insert yields a
    ''' positive ID.
    ''' </summary>
    Public Sub NewELStrategyInstance(ByVal StratInstanceName As String,
                           ByVal Parameters() As pmStruct.pmData.ParameterRecord, ByVal dtModified As Date)
        InitializeCurrentRecord()
        Me.CurrentRecord.Name = StratInstanceName
        Me.CurrentRecord.StrategyID = -1 	 ' Strategy is Easy Language
        mParms = Parameters
        Me.CurrentRecord.Modified = dtModified
        Me.Add(Me.CurrentRecord)
    End Sub
    ''' <summary>
    ''' Loads the strategy through dspStrategy; if that fails, the error is logged and the method
    ''' returns without adding anything. An empty name is replaced by the strategy's own name.
    ''' </summary>
    Public Sub NewStrategyInstance(ByVal StratInstanceName As String, ByVal StratID As Integer)
        InitializeCurrentRecord()
        Me.CurrentStrategy = New pmStruct.pmData.StrategyRecord
        mParms = Nothing
        Dim st As New dspStrategy
        Try
            ' Failure here is the only check made before the record is written.
            st.LoadDetails(StratID)
            If StratInstanceName = "" Then
                StratInstanceName = st.DetailName
            End If
        Catch ex As Exception
            pmError.PexErrorLog.Write("The strategy is not valid: " & ex.Message)
            Exit Sub
        End Try

        'Update CurrentRecord
        Me.CurrentRecord.Name = StratInstanceName
        Me.CurrentRecord.StrategyID = StratID
        Me.CurrentStrategy = st.Strategy
        mParms = st.Parameters
        st = Nothing

        'Add Related Components
        LoadCurrentStrategy(StratInstanceName, StratID)
        ' ID is still -1 from InitializeCurrentRecord, so Add inserts a new row and saves the
        ' strategy's default parameters against the new ID.
        Me.Add(Me.CurrentRecord)
    End Sub
    ''' <summary>
    ''' Returns "" when the strategy has no DLL name, whether the value is Nothing or DBNull.
    ''' </summary>
    Public ReadOnly Property DLLPath() As String
        Get
            Dim vTest As Object = Me.GetInfoValue("TradingDLLName")
            If vTest Is Nothing Or IsDBNull(vTest) Then
                Return ""
            Else
                Return CStr(vTest)
            End If
        End Get
    End Property
    Public ReadOnly Property DLLClass() As String
        Get
            Dim vTest As Object = Me.GetInfoValue("TradingClass")
            If vTest Is Nothing Or IsDBNull(vTest) Then
                Return ""
            Else
                Return CStr(vTest)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Chooses by CurrentStrategy.Type, not by StrategyID: EasyLanguage strategies show their
    ''' source text, and other types show the class description followed by the parameters.
    ''' </summary>
    Public ReadOnly Property StrategyText() As String
        Get
            Dim vTest As Object
            If Me.CurrentStrategy.Type = pmStruct.pmData.enumStrategyType.EasyLanguage.ToString Then
                vTest = Me.GetInfoValue("EasyLanguage")
            Else
                vTest = GetTradingComponentDescription()
            End If
            If vTest Is Nothing Or IsDBNull(vTest) Then
                Return ""
            Else
                Return CStr(vTest)
            End If
        End Get
    End Property
    ''' <summary>
    ''' For a description "Breakout" with parameters Len=20 and Stop=2, the result is "Breakout", a
    ''' blank line, then "Len=20" and "Stop=2" on separate lines.
    ''' </summary>
    Private Function GetTradingComponentDescription() As String
        Return CStr(GetInfoValue("TradingClassDescription")) & vbCrLf & vbCrLf & ParameterString(vbCrLf)
    End Function
    ''' <summary>
    ''' Returns 0 when the stored value cannot convert to an Integer.
    ''' </summary>
    Public Property MoneyMgmtType() As Integer
        Get
            Try
                Return CType(Me.GetInfoValue("MMType"), Integer)
            Catch ex As Exception
                Return 0
            End Try
        End Get
        Set(ByVal value As Integer)
            Me.SetInfoValue("MMType", value)
        End Set
    End Property
    ''' <summary>
    ''' -1 marks EasyLanguage, 0 marks no strategy, and a positive value is a Strategy row ID.
    ''' </summary>
    Public Property StrategyID() As Integer
        Get
            Return CType(Me.GetInfoValue("StrategyID"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.SetInfoValue("StrategyID", value)
        End Set
    End Property
    Public ReadOnly Property StrategyType() As String
        Get
            Return CType(Me.GetInfoValue("StrategyType"), String)
        End Get
    End Property
    Public ReadOnly Property StrategyVersion() As String
        Get
            Return CType(Me.GetInfoValue("StrategyVersion"), String)
        End Get
    End Property
    ''' <summary>
    ''' Returns the array itself, so element changes made through it are the ones SaveParameters
    ''' writes.
    ''' </summary>
    Public ReadOnly Property Parameters() As pmStruct.pmData.ParameterRecord()
        Get
            Return Me.mParms
        End Get
    End Property
    Protected Overrides Sub PerformDataSetInit()

    End Sub
    ''' <summary>
    ''' Builds one Name=Value pair per parameter; for Len 20 and Stop 2 the default joiner gives
    ''' "Len=20, Stop=2".
    ''' </summary>
    Public Function ParameterString(Optional ByVal joinString As String = ", ") As String
        If mParms Is Nothing Then Return ""
        Dim strParms(mParms.Length - 1) As String
        Dim i As Integer = 0
        For i = 0 To strParms.Length - 1
            strParms(i) = mParms(i).Name & "=" & mParms(i).Value.ToString
        Next
        Return Join(strParms, joinString)
    End Function
    ''' <summary>
    ''' Passes only the first parameter whose name matches exactly, with case counting, to
    ''' ResetValue; when no name matches, nothing changes.
    ''' </summary>
    Public Sub ResetParameterValues(ByVal name As String, ByVal value As Object)
        Dim i As Integer
        For i = 0 To mParms.Length - 1
            If mParms(i).Name = name Then
                ResetValue(mParms(i), value)
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sets the value on the first exact name match and clears Ranged, so the parameter is no
    ''' longer treated as a range; when no name matches, nothing changes.
    ''' </summary>
    Public Sub SetParameter(ByVal name As String, ByVal dispOrder As Integer, ByVal value As Object)
        Dim i As Integer
        For i = 0 To mParms.Length - 1
            If mParms(i).Name = name Then
                mParms(i).Value = value
                mParms(i).Ranged = False
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fresh records are created first, so a missing row leaves blank records rather than the
    ''' previous instance's data. The Using block disposes the connection on every exit. Loading
    ''' runs in this order: row, warehouse status, linked strategy, then parameters on the same open
    ''' connection.
    ''' </summary>
    Private Sub LoadStrategyInstanceByID(ByVal id As Integer)
        Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim sSQL As String
        CurrentRecord = New StrategyInstanceRecord
        CurrentStrategy = New pmStruct.pmData.StrategyRecord
        sSQL = "SELECT * FROM StrategyInstance Where id = " & CStr(id)
        Conn.Open()

        'Get Cartridge Instance
        Using Conn
            Using CartridgeCMD As New SqlServerCe.SqlCeCommand(sSQL, Conn)
                Using CartridgeRDR As SqlServerCe.SqlCeDataReader = CartridgeCMD.ExecuteReader
                    If CartridgeRDR.Read Then
                        Me.CurrentRecord.ID = GetDBInteger(CartridgeRDR, "ID")
                        Me.CurrentRecord.Modified = GetDBDate(CartridgeRDR, "Modified", Date.MinValue)
                        Me.CurrentRecord.Name = GetDBString(CartridgeRDR, "Name")
                        Me.CurrentRecord.Description = String.Empty
                        Me.CurrentRecord.StrategyID = GetDBInteger(CartridgeRDR, "StrategyID")
                        ' The column is read as an integer, and any nonzero value becomes True.
                        Me.CurrentRecord.Ranged = CBool(GetDBInteger(CartridgeRDR, "Ranged"))
                        Me.CurrentRecord.MMType = GetDBInteger(CartridgeRDR, "MMType")
                    Else
                        ' Leaving here disposes the reader, command and connection; Status stays
                        ' at its default and mParms keeps whatever it held before.
                        Exit Sub
                    End If
                End Using
            End Using

            'Get Strategy Status
            Dim strategy As PMWarehouseWrapper.StudyInfoM = Nothing
            ' A warehouse exception is logged and leaves strategy as Nothing, so the check below
            ' marks the instance Missing.
            Try
                strategy = PMWarehouseWrapper.WarehouseIf.Instance.GetStrategyByName(CurrentRecord.Name)
            Catch
                pmError.PexErrorLog.Write("Strategy Load Failed; WH Reported an error for " & CurrentRecord.Name)
            End Try
            ' Names compare case-insensitively, so a warehouse name of "rsi fade" matches an
            ' instance named "RSI Fade". A null result, an empty name or a different name gives
            ' Missing, and an unverified match gives NotVerified.
            If (IsNothing(strategy) OrElse String.IsNullOrEmpty(strategy.Name) OrElse String.Compare(strategy.Name, CurrentRecord.Name, True) <> 0) Then
                pmError.PexErrorLog.Write("Strategy Load Failed; Unknown or Invalid Name: " & CurrentRecord.Name)
                CurrentRecord.Status = enumStrategyInstanceStatus.Missing
            ElseIf Not strategy.IsVerified Then
                pmError.PexErrorLog.Write("Strategy Load Failed; Not Verified: " & CurrentRecord.Name)
                CurrentRecord.Status = enumStrategyInstanceStatus.NotVerified
            Else
                CurrentRecord.Status = enumStrategyInstanceStatus.Verified
            End If

            'Get Related Components
            If Me.CurrentRecord.StrategyID > 0 Then LoadCurrentStrategy(Me.CurrentRecord.Name, Me.CurrentRecord.StrategyID)

            'Get Cartridge Instance Parameters
            LoadParameters(Conn)
        End Using
    End Sub
#Region " Strategy Instance Utils: LoadCurrentStrategy "
    ''' <summary>
    ''' Replaces the name (unless one is given), description, StrategyID, CurrentStrategy and mParms
    ''' with the strategy's values and defaults. During a load, LoadParameters runs afterwards and
    ''' replaces mParms, so stored values win there. Any failure propagates, and LoadDetails turns
    ''' it into DetailNotFoundException.
    ''' </summary>
    Private Sub LoadCurrentStrategy(ByVal StratInstanceName As String, ByVal StratID As Integer)
        Dim st As New dspStrategy
        Dim sName As String = ""
        Dim sDescr As String = ""
        Try
            st.LoadDetails(StratID)
            sDescr = st.GetInfoValue("TradingClassDescription").ToString
            If StratInstanceName = "" Then
                sName = st.DetailName
            Else
                sName = StratInstanceName
            End If
        Catch ex As Exception
            Throw
        End Try
        'Update CurrentRecord
        Me.CurrentRecord.Name = sName
        Me.CurrentRecord.Description = sDescr
        Me.CurrentRecord.StrategyID = StratID
        Me.CurrentStrategy = st.Strategy
        mParms = st.Parameters
        st = Nothing
    End Sub
#End Region
    ''' <summary>
    ''' Returns the row ID: the existing ID on update, the new identity on insert, or -2 when no
    ''' identity comes back. Parameters are saved only for a positive ID.
    ''' </summary>
    Public Function Add(ByVal st As StrategyInstanceRecord) As Integer
        Dim retVal As Integer = 0
        Dim objRetID As Object = Nothing
        Dim cCmd As SqlServerCe.SqlCeCommand = Nothing
        Dim sSQL As String = String.Empty
        Try
            ' Left open so that SaveParameters finds it open, reuses it and leaves it open;
            ' CloseConnection in the Finally block closes it.
            Me.Connection.Open()

            'Check ID
            cCmd = New SqlServerCe.SqlCeCommand("SELECT ID FROM StrategyInstance WHERE ID=@StrategyInstanceID", Me.Connection)
            cCmd.Parameters.Add("@StrategyInstanceID", SqlDbType.Int).Value = st.ID
            objRetID = cCmd.ExecuteScalar
            ' Cleared because the same command object is reused for the insert or update, which
            ' needs a different parameter set.
            cCmd.Parameters.Clear()

            'Add Update Record
            cCmd.Parameters.Add("@InstanceName", SqlDbType.NVarChar, 100).Value = st.Name
            cCmd.Parameters.Add("@StrategyID", SqlDbType.Int).Value = st.StrategyID
            ' For example, an EasyLanguage record keeps the Modified value it carries, while a
            ' record with StrategyID 12 is stamped with the current time.
            If st.StrategyID = -1 Then
                cCmd.Parameters.Add("@Modified", SqlDbType.DateTime).Value = st.Modified
            Else
                cCmd.Parameters.Add("@Modified", SqlDbType.DateTime).Value = Now
            End If
            If st.Ranged Then
                cCmd.Parameters.Add("@Ranged", SqlDbType.Bit).Value = 1
            Else
                cCmd.Parameters.Add("@Ranged", SqlDbType.Bit).Value = 0
            End If
            cCmd.Parameters.Add("@MMType", SqlDbType.Int).Value = st.MMType
            ' If no row has st.ID, such as the -1 of a new record, a new row is inserted;
            ' otherwise that row is updated. Neither path writes Description or Status.
            If IsNothing(objRetID) Then
                'Add Record
                sSQL = "INSERT INTO StrategyInstance (Modified,[Name],StrategyID,Ranged,MMType) "
                sSQL &= "VALUES (@Modified,@InstanceName,@StrategyID,@Ranged,@MMType)"
                cCmd.CommandText = sSQL
                cCmd.ExecuteNonQuery()

                'Get StrategyInstance ID
                cCmd.CommandText = "SELECT @@IDENTITY AS ['ID']"
                cCmd.Parameters.Clear()
                Dim objStratInstID As Object = cCmd.ExecuteScalar
                If IsDBNull(objStratInstID) Then
                    retVal = -2
                Else
                    retVal = Convert.ToInt32(objStratInstID)
                End If
            Else
                retVal = Convert.ToInt32(objRetID)
                'Update Record
                sSQL = "UPDATE StrategyInstance SET Modified = @Modified,Name = @InstanceName,StrategyID = @StrategyID,Ranged=@Ranged,MMType=@MMType WHERE ID = @stratinstID"
                cCmd.CommandText = sSQL
                cCmd.Parameters.Add("@stratinstID", SqlDbType.Int).Value = retVal
                cCmd.ExecuteNonQuery()
            End If

            'Save Parameters
            If retVal > 0 Then
                Me.DetailID = retVal
                Me.SaveParameters()
            End If

        Catch ex As Exception
            ' Callers receive a plain Exception whose message carries the inner message; the
            ' original exception type is not passed on.
            Throw New Exception("Unable to save Strategy Instance Record: " & ex.Message)
        Finally
            If Not IsNothing(cCmd) Then
                cCmd.Dispose()
                cCmd = Nothing
            End If
            objRetID = Nothing
            Me.CloseConnection()
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Writes only the Status column for the given ID; a Nothing status is stored as an empty
    ''' string. The Using block disposes Me.Connection once the update has run.
    ''' </summary>
    Public Sub UpdateStatus(ByVal StrategyInstanceId As Integer, ByVal status As String)
        Me.Connection.Open()
        Dim sSQL As String
        Using Conn As SqlServerCe.SqlCeConnection = Me.Connection
            sSQL = "Update StrategyInstance Set Status=@Status Where ID=" & StrategyInstanceId.ToString
            Using lcmd As New SqlServerCe.SqlCeCommand(sSQL, Me.Connection)
                lcmd.Parameters.AddWithValue("@Status", If(status, String.Empty))
                lcmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Writes only the Modified column for the given ID, with the same open-then-dispose handling
    ''' of Me.Connection as UpdateStatus.
    ''' </summary>
    Public Sub UpdateModified(ByVal StrategyInstanceId As Integer, ByVal mdf As Date)
        Me.Connection.Open()
        Dim sSQL As String
        Using Conn As SqlServerCe.SqlCeConnection = Me.Connection
            sSQL = "Update StrategyInstance Set Modified=@Modified Where ID=" & Convert.ToString(StrategyInstanceId)
            Using lcmd As New SqlServerCe.SqlCeCommand(sSQL, Me.Connection)
                lcmd.Parameters.Add("@Modified", SqlDbType.DateTime).Value = mdf
                lcmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A KeyValue parameter whose DefaultValue parses as a Double becomes a one-point range, so
    ''' "14" gives CurVal, Min and Max of 14 with a step of 1. A value such as "abc" turns the type
    ''' into Ansistring instead. The record is passed ByRef so the caller's variable receives these
    ''' changes.
    ''' </summary>
    Private Sub FixParamType(ByRef theParam As pmStruct.pmData.ParameterRecord)
        If theParam.Type = pmStruct.pmData.enumParamType.KeyValue Then
            If Double.TryParse(Convert.ToString(theParam.DefaultValue), theParam.CurVal) Then
                theParam.Min = theParam.CurVal
                theParam.Max = theParam.CurVal
                theParam.ParmStep = 1
            Else
                theParam.Type = pmStruct.pmData.enumParamType.Ansistring
            End If
        End If
    End Sub
    ''' <summary>
    ''' The result follows the new list's order and members. Each new parameter takes its Value from
    ''' the stored parameter with the same name, ignoring case, and then goes through FixParamType.
    ''' For example, new [Len, Stop] with stored [len=30, Old=5] gives Len=30, Stop with its own
    ''' value, and Old dropped.
    ''' </summary>
    Private Function MergeParameters(ByVal theNewParamerers As List(Of pmStruct.pmData.ParameterRecord),
                          ByVal theCurrentParameters As List(Of pmStruct.pmData.ParameterRecord)) As List(Of pmStruct.pmData.ParameterRecord)
        Dim result As New List(Of pmStruct.pmData.ParameterRecord)(theNewParamerers.Count)
        For Each newParam As pmStruct.pmData.ParameterRecord In theNewParamerers
            Dim Name = newParam.Name
            Dim index As Integer = theCurrentParameters.FindIndex(Function(x) String.Compare(Name, x.Name, True) = 0)
            If index >= 0 Then
                newParam.Value = theCurrentParameters(index).Value
            End If
            FixParamType(newParam)
            result.Add(newParam)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Runs on the caller's connection, which must already be open, and removes every parameter row
    ''' stored under the current DetailID.
    ''' </summary>
    Private Sub DeleteParameters(ByVal theConnection As SqlServerCe.SqlCeConnection)
        Dim sSQL As String = "DELETE FROM StrategyInstance_Parameter Where StrategyInstanceId=" & Convert.ToString(Me.DetailID)
        Using lcmd As New SqlServerCe.SqlCeCommand(sSQL, theConnection)
            lcmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Replaces all of the instance's parameter rows: it deletes them first, then inserts one row
    ''' per element of mParms. When mParms is Nothing the rows are only deleted. The connection is
    ''' closed at the end only if it was opened here, so Add's open connection stays open.
    ''' </summary>
    Public Sub SaveParameters()
        Dim saveOpen As Boolean = Me.Connection.State = ConnectionState.Open
        If Not saveOpen Then Me.Connection.Open()
        Try
            Me.DeleteParameters(Me.Connection)
            If Not IsNothing(Me.mParms) Then
                Dim sSQL As String = "Insert Into StrategyInstance_Parameter " &
                                     "(StrategyInstanceID,[Name],ParamType,DefaultValue,InstanceValue,Descr) " &
                                     "VALUES(@StrategyInstanceID,@Name,@ParamType,@DefaultValue,@InstanceValue,@Descr)"
                ' One command is prepared with typed parameters, and only their values change for
                ' each row.
                Using lcmd As New SqlServerCe.SqlCeCommand(sSQL, Me.Connection)
                    lcmd.Parameters.Add("@StrategyInstanceID", SqlDbType.Int)
                    lcmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                    lcmd.Parameters.Add("@ParamType", SqlDbType.Int)
                    lcmd.Parameters.Add("@DefaultValue", SqlDbType.NVarChar, 100)
                    lcmd.Parameters.Add("@InstanceValue", SqlDbType.NVarChar, 100)
                    lcmd.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
                    lcmd.CommandType = CommandType.Text
                    For Each parameterRecord As pmStruct.pmData.ParameterRecord In mParms
                        lcmd.Parameters("@StrategyInstanceID").Value = Me.DetailID
                        lcmd.Parameters("@Name").Value = parameterRecord.Name
                        ' The type is stored as the enum's integer, found by name; a name that is
                        ' not found stores 0.
                        lcmd.Parameters("@ParamType").Value = ParameterTypeFromString(parameterRecord.Type.ToString)
                        lcmd.Parameters("@DefaultValue").Value = parameterRecord.DefaultValue.ToString
                        lcmd.Parameters("@InstanceValue").Value = parameterRecord.Value.ToString
                        lcmd.Parameters("@Descr").Value = CStr(parameterRecord.Description)
                        lcmd.ExecuteNonQuery()
                    Next
                End Using
            End If
        Catch ex As Exception
            pmError.PexErrorLog.Write("SQL Exception while adding strategy parameters: " & ex.Message)
            pmError.PexErrorLog.Write("  StrategyInstance.ID = " & Me.DetailID)
            Throw
        Finally
            If Not saveOpen Then
                Me.Connection.Close()
            End If
        End Try

    End Sub
    Private Shared Function AreSame(ByRef List1 As List(Of pmStruct.pmData.ParameterRecord),
                             ByRef List2 As List(Of pmStruct.pmData.ParameterRecord)) As Boolean
        Dim nCount As Integer
        If List1.Count <> List2.Count Then Return False
        For nCount = 0 To List1.Count - 1
            If Not List2.Contains(List1(nCount)) Or Not List1.Contains(List2(nCount)) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Reads the stored rows, with text trimmed, for the current DetailID, which the caller has
    ''' just set from the row it read. If GetELInputs returns no inputs for the instance name, the
    ''' stored list is used unchanged. Otherwise the list is rebuilt to follow the current inputs
    ''' while keeping matching stored values.
    ''' </summary>
    Private Sub LoadParameters(ByVal Conn As SqlServerCe.SqlCeConnection)
        Dim sSQL As String
        sSQL = "SELECT * FROM StrategyInstance_Parameter Where StrategyInstanceId=" & Convert.ToString(Me.DetailID)
        Dim cpList As New List(Of pmStruct.pmData.ParameterRecord)
        Using lcmd As New SqlServerCe.SqlCeCommand(sSQL, Conn)
            Using lrdr As SqlServerCe.SqlCeDataReader = lcmd.ExecuteReader
                While lrdr.Read
                    Dim parameterRecord As New pmStruct.pmData.ParameterRecord
                    parameterRecord.Name = GetDBString(lrdr, "Name").Trim
                    parameterRecord.Description = GetDBString(lrdr, "Descr").Trim
                    ' Turns the stored integer back into the enum, the reverse of what
                    ' ParameterTypeFromString wrote.
                    parameterRecord.Type = CType(GetDBInteger(lrdr, "ParamType"), pmStruct.pmData.enumParamType)
                    parameterRecord.DefaultValue = GetDBString(lrdr, "DefaultValue").Trim
                    parameterRecord.Value = GetDBString(lrdr, "InstanceValue").Trim
                    cpList.Add(parameterRecord)
                End While
            End Using
        End Using
        Dim pList As List(Of pmStruct.pmData.ParameterRecord) = dspTradeStation.GetELInputs(Me.CurrentRecord.Name, 0)
        If IsNothing(pList) OrElse pList.Count <= 0 Then
            'donot touch this
            Me.mParms = cpList.ToArray
        Else
            Me.mParms = MergeParameters(pList, cpList).ToArray
        End If
    End Sub
    ''' <summary>
    ''' Checks enum values from 1 up to 10 and stops at the first undefined one; names compare with
    ''' case counting. A type whose value lies above such a gap, or above 10, returns 0, as does a
    ''' name with no match.
    ''' </summary>
    Private Function ParameterTypeFromString(ByVal pt As String) As Integer
        Dim i As Integer
        Dim retval As Integer = 0
        For i = 1 To 10
            If Not [Enum].IsDefined(GetType(pmStruct.pmData.enumParamType), i) Then Exit For
            Dim ept As pmStruct.pmData.enumParamType = CType(i, pmStruct.pmData.enumParamType)
            If String.Compare(ept.ToString, pt) = 0 Then
                retval = i
                Exit For
            End If
        Next
        Return retval
    End Function

End Class
