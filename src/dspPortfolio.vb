' Manages one portfolio record in the local SQL Server Compact database, together with its ordered
' strategy groups, per-group allocation settings, constraints and portfolio stops, and offers
' flattened views of that data for screens and reports. LoadDetails or LoadPortfolioByName fill
' CurrentRecord first and then load groups, allocations, constraints and stops, all keyed by the
' ID held in CurrentRecord. SaveDetails goes through Add, which inserts or updates the Portfolio
' row, sets DetailId, and then rewrites the dependent link tables by deleting and reinserting
' their rows. Most read-only views walk SysGroups and return Nothing or empty results when no
' groups are loaded, but a few loops expect the groups to be present. Two nested classes hold
' per-instrument settings keyed by instrument and group.
Option Strict Off
Imports System.Windows.Forms
Imports System.Xml
Imports pmStruct.pmData
Imports pmDataSetProviders.Data

Imports pmReports

Public Class dspPortfolio
    Inherits dspBase
    ''' <summary>
    ''' Holds the loaded portfolio row. DetailId, DetailName, Currency and the info accessors all
    ''' read and write through it, and LoadPortfolioByID replaces it with a new instance before
    ''' filling it.
    ''' </summary>
    Private CurrentRecord As New PortfolioRecord()
    ''' <summary>
    ''' Loaded strategy groups in ProcessOrder order. It is left Nothing rather than empty when a
    ''' portfolio has no groups, and its array order becomes the saved ProcessOrder.
    ''' </summary>
    Private SysGroups() As dspSystemGroup = Nothing
    ''' <summary>
    ''' Constraint objects for the current portfolio. LoadConstraints_ rebuilds them, and
    ''' SaveConstraints_ writes them back after deleting all existing constraint rows.
    ''' </summary>
    Private mConstraints As List(Of PortfolioConstraint)
    ''' <summary>
    ''' Stop components for the current portfolio, rebuilt by LoadPortfolioStop and persisted by
    ''' SavePortfolioStop.
    ''' </summary>
    Private mPortfolioStop As List(Of PortfolioStop) = Nothing
    ''' <summary>
    ''' Per-group allocation type and parameters, read by LoadSystemGroupsAllocation and written by
    ''' SaveSystemGroupsAllocation.
    ''' </summary>
    Private SysGroupsAlloc() As SystemGroupAllocationRecord = Nothing
    ''' <summary>
    ''' Becomes True during a group load as soon as one group reports IsDaily = False, and is reset
    ''' to False at the start of each load.
    ''' </summary>
    Private mIntradayTrading As Boolean = False

    Public Sub New()
        MyBase.New()

        PerformDataSetInit()
    End Sub

    Public Overloads Overrides ReadOnly Property Type() As String
        Get
            ' This value also names the table that DetailList and SearchDetailList fill
            ' ("Portfolios"), and it is passed to the not-found and duplicate-name exceptions.
            Return "Portfolio"
        End Get
    End Property

    Public Overloads Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String
        Dim sRet As String

        If plural Then
            sRet = pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_PORTFOLIOS
        Else
            sRet = pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_PORTFOLIO
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Deletes a portfolio and its dependents, defaulting to the loaded portfolio when ID is
    ''' negative. When prompting is requested and dependencies are found, it returns the dependency
    ''' set without deleting anything so the caller can show it. Otherwise it deletes and then
    ''' returns the same set.
    ''' </summary>
    Public Overloads Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet
        Dim isCurrentDetail As Boolean = False
        Dim dep_ds As DataSet = Nothing

        If ID < 0 Then
            ID = Me.DetailId
        End If
        ' Captured before the delete so that the in-memory record is cleared afterwards only when
        ' the removed row is the one currently loaded.
        isCurrentDetail = (ID = Me.DetailId)
        dep_ds = CreateDependencyDataset()
        CheckForDependencies(dep_ds, ID)
        If GetDependencyCount(dep_ds) > 0 And prompt = True Then
            Return dep_ds
        End If
        DeleteAssociatedExecutions(ID) 'executions dependent on Portfolio
        ' Link rows are removed before the Portfolio row, both on one connection opened here. The
        ' Using block closes that connection even when a command throws.
        Dim sSQLGroups As String = "Delete From Portfolio_SystemGroup Where PortfolioId=" & ID.ToString
        Dim sSQLPortfolio As String = "Delete From Portfolio WHERE ID=" & ID.ToString
        Try
            Using conn As SqlServerCe.SqlCeConnection = Me.Connection
                conn.Open()
                Using cmd As New SqlServerCe.SqlCeCommand(sSQLGroups, conn)
                    cmd.ExecuteNonQuery()
                End Using
                Using cmd As New SqlServerCe.SqlCeCommand(sSQLPortfolio, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("DB: Failed to delete Portfolio_SystemGroup with PortfolioID = " & Convert.ToString(ID))
            pmError.PexErrorLog.Write("DB: Error Details: " & ex.Message)
            ' The error is logged and rethrown unchanged, so the in-memory record is not reset
            ' when the delete fails.
            Throw
        End Try
        ' After the loaded portfolio is deleted, the record is reset to ID -1 so that later saves
        ' skip it.
        If isCurrentDetail Then
            InitializeCurrentRecord()
        End If
        Return dep_ds
    End Function

    ''' <summary>
    ''' Backed by CurrentRecord.ID, so it changes whenever CurrentRecord is replaced. A value of -1
    ''' means no portfolio is loaded.
    ''' </summary>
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
    ''' Column names are matched case-insensitively. Any name not listed, including ID, falls back
    ''' to the record's ID.
    ''' </summary>
    Public Overloads Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpper
            Case "NAME"
                Return CurrentRecord.Name
            Case "MODIFIED"
                Return CurrentRecord.Modified
            Case "LASTPROCESSED"
                Return CurrentRecord.LastProcessed
            Case "CURRENCY"
                Return CurrentRecord.Currency
            Case Else
                Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' Only NAME and CURRENCY are writable here and other column names are ignored. Nothing reaches
    ''' the database until SaveDetails.
    ''' </summary>
    Public Overloads Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Dim bRet As Boolean = False
        Select Case sColumn.ToUpper
            Case "NAME"
                CurrentRecord.Name = CType(sValue, String)
            Case "CURRENCY"
                CurrentRecord.Currency = CType(sValue, String)
        End Select
        Return bRet
    End Function

    ''' <summary>
    ''' Loads a portfolio by ID, defaulting to the current one. A different ID first raises the
    ''' load-attempt event, so listeners can set CancelSaveFlag and veto the switch. The same ID is
    ''' reloaded only when forceReload is True. Any load failure is reported as
    ''' DetailNotFoundException for the requested ID.
    ''' </summary>
    Public Overloads Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        If id < 0 Then id = DetailId
        If id < 0 Then Exit Sub
        If Me.RejectLoadDetails Then Exit Sub
        ' Cleared before the attempt event is raised, so only a handler of that event can trigger
        ' the cancel below.
        Me.CancelSaveFlag = False
        If Not DetailId = id Then RaiseLoadDetailAttemptEvent(DetailId, id)
        ' Example: with portfolio 4 loaded, LoadDetails(4) skips the reload and only raises the
        ' loaded event. LoadDetails(4, True) reads portfolio 4 again and discards unsaved edits.
        If Not (DetailId = id) Or forceReload Then
            If Me.CancelSaveFlag = True Then
                Me.CancelSaveFlag = False
                Exit Sub
            End If
            Try
                LoadPortfolioByID(id)
            Catch e As Exception
                Throw New dspExceptions.DetailNotFoundException(Me.Type, id)
            End Try
            ' Makes DetailId equal the requested ID and DetailName match the loaded name, even if
            ' no row was read into the fresh record.
            DetailId = id
            DetailName = CurrentRecord.Name
        End If
        If supressDetailLoadEvent = False Then RaiseDetailLoadedEvent(False)
    End Sub

    ''' <summary>
    ''' Looks up a portfolio ID by exact name and then loads it the way LoadDetails does, but raises
    ''' neither the attempt nor the loaded event and makes no cancel check.
    ''' </summary>
    Public Sub LoadPortfolioByName(ByVal portfolioName As String)
        Dim conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim cmd As New SqlServerCe.SqlCeCommand
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        ' Stays 0 when no portfolio has the given name. The load below then runs with ID 0,
        ' nothing from the table is copied into the record, and DetailId ends up 0.
        Dim pID As Integer = 0

        Try
            Dim sSQL As String = "SELECT ID FROM Portfolio Where Name=@Name"
            conn.Open()
            cmd = New SqlServerCe.SqlCeCommand(sSQL, conn)
            ' A null name is sent as an empty string so that the parameter always has a value.
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = If(portfolioName, String.Empty)
            rdr = cmd.ExecuteReader()
            If rdr.Read Then
                pID = GetDBInteger(rdr, "ID")
            End If
        Catch e As Exception
            Throw e
        Finally
            ' The reader, command and connection are released here whether or not the query
            ' succeeded, before the portfolio is loaded on its own connections.
            If Not rdr Is Nothing Then rdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
        Try
            LoadPortfolioByID(pID)
        Catch e As Exception
            Throw New dspExceptions.DetailNotFoundException(Me.Type, pID)
        End Try
        DetailId = pID
        DetailName = CurrentRecord.Name
    End Sub

    ''' <summary>
    ''' Stamps the current time into both the loaded record and its Portfolio row. Does nothing when
    ''' no portfolio is loaded (ID -1).
    ''' </summary>
    Public Sub updateModifiedTime()
        If DetailId = -1 Then Exit Sub
        CurrentRecord.Modified = Now
        Dim Conn As SqlServerCe.SqlCeConnection = Me.Connection
        Conn.Open()
        Try
            Dim key As String = "ID"
            Dim sql As String = "Update Portfolio Set Modified=@ModDate WHERE " & key & "=" & CurrentRecord.ID.ToString
            Dim Cmd As New SqlServerCe.SqlCeCommand(sql, Conn)
            Cmd.Parameters.Add("@ModDate", SqlDbType.DateTime)
            Cmd.CommandType = CommandType.Text
            Cmd.Parameters("@ModDate").Value = CurrentRecord.Modified
            Cmd.ExecuteNonQuery()
            Cmd.Dispose()
        Catch ex As Exception
            ' Any database error is rewrapped with a save message, and the Finally block still
            ' closes the connection.
            Throw New Exception("Unable to save Portfolio Record: " & ex.Message)
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the loaded portfolio. With prompt True a Yes/No box is shown. Cancel returns False
    ''' with nothing changed, No reloads the stored portfolio to discard edits and returns True, and
    ''' Yes falls through to the save. With no portfolio loaded (ID -1) it returns True without
    ''' touching the database.
    ''' </summary>
    Public Overloads Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean
        If DetailId = -1 Then Return True
        If prompt Then
            Dim oldBox As New pmMessageBoxes.YesNoBox("Save changes to " & PrettyType() & " " & DetailName & "?", "Save " & PrettyType() & " Changes", "Yes", "No")
            Dim dr As DialogResult = oldBox.ShowDialog()
            Select Case dr
                Case DialogResult.Cancel
                    Return False
                Case DialogResult.No
                    LoadDetails(-1, True, False)
                    Return True
            End Select
        End If
        ' Add chooses between insert and update and returns the row ID. That ID becomes DetailId,
        ' so a newly inserted portfolio keeps its new identity for later saves.
        DetailId = Add(CurrentRecord)
        ' The database stamps Modified with its own GetDate(); this keeps the in-memory value
        ' close to it without a reload.
        CurrentRecord.Modified = Now
        Return True
    End Function

    ''' <summary>
    ''' Resets to an unsaved, empty portfolio. ID -1 marks that no row is stored, which SaveDetails
    ''' and updateModifiedTime check. Currency comes from the user's configured ISO symbol. The
    ''' constraint and stop lists are made empty rather than Nothing, so the save loops can iterate
    ''' them.
    ''' </summary>
    Public Overrides Sub InitializeCurrentRecord()
        CurrentRecord.ID = -1
        CurrentRecord.Name = ""
        CurrentRecord.Modified = Now
        CurrentRecord.LastProcessed = Date.MinValue
        CurrentRecord.Currency = teldeviaCustomization.Instance.UserISOCurrencySymbol
        SysGroups = Nothing
        mConstraints = New List(Of PortfolioConstraint)()
        mPortfolioStop = New List(Of PortfolioStop)()
    End Sub

    ''' <summary>
    ''' Throws DuplicateDetailName when another portfolio already uses the name. The check is a
    ''' plain equality query on the Name column.
    ''' </summary>
    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        If IsPortfolioNameUnique(sName) <> True Then
            Throw New dspExceptions.DuplicateDetailName(Me.Type, sName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when no Portfolio row has this exact name. The reader callback flags a match on
    ''' the first row and returns False. This file uses that pattern where one row is enough, while
    ''' loops that collect every row return True.
    ''' </summary>
    Public Shared Function IsPortfolioNameUnique(ByVal txtPortfolioName As String) As Boolean
        Dim bRet As Boolean = False

        Dim cmd As New SqlServerCe.SqlCeCommand("SELECT Name FROM Portfolio Where Name=@Name")
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = txtPortfolioName
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(cmd, Function(reader)
                                                                                         bRet = True
                                                                                         Return False
                                                                                     End Function)
        Return Not bRet
    End Function

    ''' <summary>
    ''' Lists every portfolio, most recently modified first, into a table named from Type
    ''' (Portfolios).
    ''' </summary>
    Public Overloads Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        Using Conn As SqlServerCe.SqlCeConnection = Me.Connection()
            Conn.Open()
            Using Cmd As New SqlServerCe.SqlCeCommand
                Cmd.Connection = Conn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = "SELECT DISTINCT " & _
                    "Portfolio.[ID],Portfolio.[Name],Modified,LastProcessed,Currency " & _
                    "FROM Portfolio Order by Portfolio.[Modified] DESC"
                Dim ds As New DataSet()
                Dim da As SqlServerCe.SqlCeDataAdapter
                da = New SqlServerCe.SqlCeDataAdapter() With {.SelectCommand = Cmd}
                da.Fill(ds, Me.Type & "s")
                Return ds
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Gives the same list as DetailList, filtered by a caller-supplied condition. The text is
    ''' placed as-is after WHERE, so it must be a complete SQL predicate over Portfolio columns, for
    ''' example Name LIKE 'Eq%'. Null or empty text returns all portfolios.
    ''' </summary>
    Public Function SearchDetailList(ByVal searchCriteria As String) As DataSet
        Dim strWhereClause As String = String.Empty
        If Not String.IsNullOrEmpty(searchCriteria) Then
            strWhereClause = String.Format(" Where {0}", searchCriteria)
        End If

        Using conn As SqlServerCe.SqlCeConnection = Me.Connection()
            conn.Open()
            Using cmd As New SqlServerCe.SqlCeCommand
                cmd.Connection = conn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT DISTINCT Portfolio.[ID],Portfolio.[Name],Modified,LastProcessed,Currency FROM Portfolio {0} Order by Portfolio.[Modified] DESC", strWhereClause)
                Dim ds As New DataSet()
                Dim da As SqlServerCe.SqlCeDataAdapter
                da = New SqlServerCe.SqlCeDataAdapter() With {.SelectCommand = cmd}
                da.Fill(ds, Me.Type & "s")
                Return ds
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts Portfolio rows with a fresh query on each read, and returns 0 if the query yields no
    ''' row.
    ''' </summary>
    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Dim iRet As Integer = 0
            Using Conn As SqlServerCe.SqlCeConnection = Me.Connection()
                Conn.Open()
                Using cmd As New SqlServerCe.SqlCeCommand
                    cmd.Connection = Conn
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT Count([ID]) as DetailCount From Portfolio"
                    Using rdr As SqlServerCe.SqlCeDataReader = cmd.ExecuteReader
                        If rdr.Read() Then
                            iRet = GetDBInteger(rdr, "DetailCount")
                        End If
                    End Using
                End Using
            End Using
            Return iRet
        End Get
    End Property

    ''' <summary>
    ''' Returns True when a Portfolio row has this ID. The reader is closed inside Try and set to
    ''' Nothing, so the Finally block does not close it a second time.
    ''' </summary>
    Public Overloads Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim rValue As Boolean = False
        Dim cmd As New SqlServerCe.SqlCeCommand
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        Try
            Dim sSQL As String = "SELECT ID from Portfolio Where id = " & Convert.ToString(id)
            conn.Open()
            cmd = New SqlServerCe.SqlCeCommand(sSQL, conn)
            rdr = cmd.ExecuteReader()
            rValue = rdr.Read
            rdr.Close()
            rdr = Nothing
        Catch e As Exception
            Throw e
        Finally
            If Not rdr Is Nothing Then rdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

        Return rValue
    End Function

    ''' <summary>
    ''' Portfolios keep no description: the getter always returns an empty string and the setter
    ''' discards its value.
    ''' </summary>
    Public Overrides Property Description() As String
        Get
            Return ""
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    ''' <summary>
    ''' Joins each group's undefined reference symbols with CRLF, skipping groups that report none.
    ''' For groups returning "A", "" and "B" the result is A, a line break, then B. Expects
    ''' SysGroups to be loaded, since it reads its Length.
    ''' </summary>
    Public Function GetUndefinedReferenceSymbols() As String
        Dim sRet As String = ""
        Dim symbols As String = ""
        For i As Integer = 0 To SysGroups.Length - 1
            symbols = SysGroups(i).GetUndefinedReferenceSymbols()
            If symbols <> "" Then
                If sRet <> "" Then sRet = sRet & vbCrLf
                sRet = sRet & symbols
            End If
        Next
        Return sRet
    End Function

    ''' <summary>
    ''' Returns the whole Component table, ordered by ComponentId, in a table named Components. The
    ''' connection is closed and disposed in Finally.
    ''' </summary>
    Public Function GetComponentList() As DataSet
        Dim conn As SqlServerCe.SqlCeConnection = Me.Connection
        Dim cmd As New SqlServerCe.SqlCeCommand
        Dim sSQL As String
        Dim ds As DataSet = Nothing
        Try
            sSQL = "SELECT * FROM Component Order by ComponentId"
            conn.Open()
            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSQL
            ds = New DataSet()
            Dim da As New SqlServerCe.SqlCeDataAdapter
            da.SelectCommand = cmd
            da.Fill(ds, "Components")
        Catch e As Exception
            Throw e
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
        Return ds
    End Function

    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, ByVal ID As Integer)
        'no dependencies at this time
    End Sub

    ''' <summary>
    ''' Deletes, without prompting, every execution listed for this portfolio, through a
    ''' dspExecution built with this provider. Rows whose ID is not positive are skipped.
    ''' </summary>
    Private Sub DeleteAssociatedExecutions(ByVal ID As Integer)
        Dim Exec As New dspExecution(Me)
        Dim ds As DataSet
        Dim execID As Integer
        ds = Exec.ExecutionList(-1, ID, "")
        For Each row As DataRow In ds.Tables(0).Rows
            execID = GetDBInteger(row, "ID")
            If execID > 0 Then
                Exec.DeleteDetailItem(False, execID)
            End If
        Next
        ds.Dispose()
        Exec = Nothing
    End Sub

    Public Property Currency() As String
        Get
            Return CurrentRecord.Currency
        End Get

        Set(ByVal Value As String)
            CurrentRecord.Currency = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the last group load found at least one group whose IsDaily is False. Stays False
    ''' when no groups are loaded.
    ''' </summary>
    Public ReadOnly Property IntradayTrading() As Boolean
        Get
            Return mIntradayTrading
        End Get
    End Property

    ''' <summary>
    ''' Saves a portfolio record and its dependent rows and returns its ID. An existence check on
    ''' p.ID chooses insert or update. DetailId is then set before the dependents are written,
    ''' because the constraint and stop saves key their rows off DetailId. Each dependent table is
    ''' cleared and rewritten from the in-memory lists. Any failure is rethrown as a general save
    ''' exception carrying the inner message.
    ''' </summary>
    Public Function Add(ByVal p As PortfolioRecord) As Integer
        Dim cmd As SqlServerCe.SqlCeCommand = Nothing
        Dim sSQL As String = String.Empty
        Dim portfolioID As Object = Nothing

        Try
            Using cmdSelect As New SqlServerCe.SqlCeCommand("SELECT ID FROM Portfolio WHERE ID=@PortfolioID")
                cmdSelect.Parameters.Add("@PortfolioID", SqlDbType.Int).Value = p.ID
                ' When no row matches, the scalar result is Nothing, which sends a record whose ID
                ' has no stored row down the insert path.
                portfolioID = DatabasePool.Instance("pmDB.sdf").ExecuteScalar(cmdSelect)
            End Using

            If IsNothing(portfolioID) Then
                Add = InsertNewPortfolio(p)
            Else
                Add = UpdateExistingPortfolio(p)
            End If

            ' Must come before the dependent saves. For an inserted portfolio the new identity
            ' differs from p.ID, and SaveConstraints_ and SavePortfolioStop read DetailId, which
            ' writes through to CurrentRecord.ID.
            DetailId = Add

            'Portfolio_SystemGroup table must be updated
            SaveSystemGroups(Add)

            'Portfolio_Constraint & Portfolio_ConstraintParameter tables must be updated
            SaveConstraints_()

            'Portfolio_Stop Tables must be updated
            SavePortfolioStop(Add)
        Catch ex As Exception

            Throw New Exception("Unable to save Portfolio Record: " & ex.Message)
        Finally
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            portfolioID = Nothing
            CloseConnection()
        End Try

    End Function

    Private Function InsertNewPortfolio(ByVal p As PortfolioRecord) As Integer
        If IsNothing(p) Then Throw New ArgumentException("InsertNewPortfolio - Portfolio Object is null")

        Using cmdInsert As New SqlServerCe.SqlCeCommand("INSERT INTO Portfolio (Modified,[Name],Currency) VALUES (GetDate(),@PortfolioName, @Currency)")
            cmdInsert.Parameters.Add("@PortfolioName", SqlDbType.NVarChar, 100).Value = p.Name
            cmdInsert.Parameters.Add("@Currency", SqlDbType.NVarChar, 10).Value = p.Currency
            DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmdInsert)
        End Using

        Dim IdentificationObj As Object = DatabasePool.Instance("pmDB.sdf").ExecuteScalar("SELECT @@IDENTITY AS ['ID']")
        If IsDBNull(IdentificationObj) Then
            pmError.PexErrorLog.Write("Error: Failed to get IDENTITY of the new portfolio after INSERT. Table: Portfolio")
            Return -1
        End If

        Return CType(IdentificationObj, Integer)

    End Function

    ''' <summary>
    ''' Stamps LastProcessed with the current local time for the given portfolio and mirrors it into
    ''' CurrentRecord, so GetInfoValue("LASTPROCESSED") reflects it without a reload. IDs of 0 or
    ''' below are rejected.
    ''' </summary>
    Public Function UpdatePortfolioLastProcessed(ByVal pID As Integer) As DateTime
        If pID <= 0 Then Throw New ArgumentException("UpdatePortfolioLastProcessed - Invalid Portfolio ID")
        Dim dtLastProcessed As DateTime = Now

        Using cmdUpdate As New SqlServerCe.SqlCeCommand("UPDATE Portfolio SET LastProcessed = @LastProcessed WHERE ID = @PortfolioID")
            cmdUpdate.Parameters.Add("@PortfolioID", SqlDbType.Int).Value = pID
            cmdUpdate.Parameters.Add("@LastProcessed", SqlDbType.DateTime).Value = dtLastProcessed
            DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmdUpdate)
        End Using
        CurrentRecord.LastProcessed = dtLastProcessed
        Return dtLastProcessed
    End Function

    ''' <summary>
    ''' Updates name and currency, stamps Modified with the database time, and returns p.ID
    ''' unchanged as the saved ID.
    ''' </summary>
    Private Function UpdateExistingPortfolio(ByVal p As PortfolioRecord) As Integer
        If IsNothing(p) Then Throw New ArgumentException("UpdateExistingPortfolio - Portfolio Object is null")

        Using cmd As New SqlServerCe.SqlCeCommand("UPDATE Portfolio SET Modified = GetDate(),[Name] = @PortfolioName, Currency = @Currency WHERE ID = @PortfolioID")
            cmd.Parameters.Add("@PortfolioName", SqlDbType.NVarChar, 100).Value = p.Name
            cmd.Parameters.Add("@Currency", SqlDbType.NVarChar, 10).Value = p.Currency
            cmd.Parameters.Add("@PortfolioID", SqlDbType.Int).Value = p.ID

            DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
        End Using

        Return p.ID
    End Function

    ''' <summary>
    ''' Renames a stored portfolio directly in the table. The ByRef arguments are not modified and
    ''' CurrentRecord is not touched, so a loaded copy keeps its old name until it is reloaded.
    ''' </summary>
    Public Sub Rename(ByRef pID As Integer, ByRef pName As String)
        Using cmd As New SqlServerCe.SqlCeCommand
            cmd.CommandText = "UPDATE Portfolio SET Modified = GetDate(),[Name] = @PortfolioName WHERE ID = @PortfolioID"
            cmd.Parameters.Add("@PortfolioName", SqlDbType.NVarChar, 100).Value = pName
            cmd.Parameters.Add("@PortfolioID", SqlDbType.Int).Value = pID
            DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Finds the finest data compression used by any group, ranked from finest to coarsest as None,
    ''' Minute, IntraDay, Hourly, EndOfDay. It starts at EndOfDay and only moves finer, and None
    ''' wins at once. Example: groups Hourly, IntraDay, EndOfDay move it to Hourly, then IntraDay,
    ''' and EndOfDay leaves it there, so IntraDay is returned. The literal 6 is handled exactly like
    ''' Minute. Expects SysGroups to be loaded.
    ''' </summary>
    Public Function GetMinimumCompression() As enumCompressionTypes
        Dim iRet As Integer
        Dim iType As Integer

        iRet = enumCompressionTypes.EndOfDay ' start with functional maximum
        iType = 0
        For Each sg In SysGroups
            iType = sg.CompressionID
            Select Case iType
                Case enumCompressionTypes.None ' data not compressed
                    iRet = enumCompressionTypes.None
                    Exit For
                Case enumCompressionTypes.Minute, 6 ' we can start at minute data, and go lower by a factor of 1 minute to less than a minute
                    If iRet = enumCompressionTypes.IntraDay Or iRet = enumCompressionTypes.Hourly Or iRet = enumCompressionTypes.EndOfDay Then
                        iRet = enumCompressionTypes.Minute
                    End If
                Case enumCompressionTypes.IntraDay
                    If iRet = enumCompressionTypes.Hourly Or iRet = enumCompressionTypes.EndOfDay Then
                        iRet = enumCompressionTypes.IntraDay
                    End If
                Case enumCompressionTypes.Hourly
                    If iRet = enumCompressionTypes.EndOfDay Then
                        iRet = enumCompressionTypes.Hourly
                    End If
                Case enumCompressionTypes.EndOfDay
                    'stay daily, move down and do nothing
                Case Else
            End Select
        Next
        Return CType(iRet, enumCompressionTypes)
    End Function

#Region "System Group Methods"

    ''' <summary>
    ''' Exposes the allocation array by reference. Callers edit it in place, and
    ''' SaveSystemGroupsAllocation writes whatever it holds.
    ''' </summary>
    Public Property SystemGroupsAllocation() As SystemGroupAllocationRecord()
        Get
            Return SysGroupsAlloc
        End Get
        Set(ByVal Value As SystemGroupAllocationRecord())
            SysGroupsAlloc = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this replaces the group array wholesale. Its order is the ProcessOrder that
    ''' SaveSystemGroups writes.
    ''' </summary>
    Public Property SystemGroups() As dspSystemGroup()
        Get
            Return SysGroups
        End Get
        Set(ByVal Value As dspSystemGroup())
            SysGroups = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps the loaded groups to their IDs. An empty or missing group array reads as Nothing, not
    ''' as an empty array.
    ''' </summary>
    Public Property SystemGroupIDs() As Integer()
        Get
            If SysGroups Is Nothing Then
                Return Nothing
            End If
            Dim iCount As Integer = SysGroups.Length
            If iCount = 0 Then
                Return Nothing
            Else
                Dim ary(iCount - 1) As Integer
                Dim i As Integer
                For i = 0 To iCount - 1
                    ary(i) = CInt(SysGroups(i).DetailId)
                Next
                Return ary
            End If
        End Get
        Set(ByVal Value As Integer())
            ' Setting Nothing or an empty array clears all groups.
            If Value Is Nothing Then
                SysGroups = Nothing
                Exit Property
            End If

            Dim iCount As Integer = Value.Length

            If iCount = 0 Then
                SysGroups = Nothing
            Else
                ' Rebuilds the array in the order of the given IDs, reusing already-loaded group
                ' objects with a matching ID and loading the rest. Example: with groups 3 and 5
                ' loaded, setting {5, 8} keeps the existing object for 5 along with its in-memory
                ' state, loads 8 fresh and drops 3.
                Dim aGrp(iCount - 1) As dspSystemGroup
                Dim i As Integer
                For i = 0 To iCount - 1
                    Dim SGReused As Boolean = False
                    If Not SysGroups Is Nothing Then
                        For Each sgExisting As dspSystemGroup In SysGroups
                            If Value(i) = sgExisting.DetailId Then
                                SGReused = True
                                aGrp(i) = sgExisting
                                Exit For
                            End If
                        Next
                    End If
                    If SGReused = False Then
                        aGrp(i) = New dspSystemGroup()
                        aGrp(i).LoadDetails(Value(i))
                    End If
                Next
                SysGroups = aGrp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the first loaded group with the given ID, or Nothing if none matches. Expects
    ''' SystemGroups to be non-null.
    ''' </summary>
    Public Function FindStrategyGroup(ByVal theID As Integer) As dspSystemGroup
        For Each sg In Me.SystemGroups
            If sg.DetailId = theID Then
                Return sg
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Linear search of SysGroups by ID. Expects the array to be loaded.
    ''' </summary>
    Private Function IsSystemGroupInList(ByVal sgID As Integer) As Boolean
        Dim bRet As Boolean = False
        Dim i As Integer

        For i = 0 To SysGroups.Length - 1
            If SysGroups(i).DetailId = sgID Then
                bRet = True
                Exit For
            End If
        Next
        Return bRet
    End Function

#End Region

#Region "Portfolio Constraint Methods"
    ''' <summary>
    ''' The getter hands out the live list. The setter stores a new list holding the same constraint
    ''' objects, so later adds or removes on the caller's list do not affect this portfolio.
    ''' </summary>
    Public Property Constraints() As List(Of PortfolioConstraint)
        Get
            Return mConstraints
        End Get
        Set(value As List(Of PortfolioConstraint))
            mConstraints = New List(Of PortfolioConstraint)(value)
        End Set
    End Property

    ''' <summary>
    ''' Maps each constraint's numeric type to its display name, skipping type 0. A second
    ''' constraint of the same type makes Dictionary.Add throw.
    ''' </summary>
    Public Function ConstraintList() As Dictionary(Of Integer, String)
        Dim rVal = New Dictionary(Of Integer, String)
        Try
            If mConstraints Is Nothing Then
                Return rVal
            End If

            For Each constraint In mConstraints
                If constraint.ConstraintType <> 0 Then
                    rVal.Add(CInt(constraint.ConstraintType), constraint.GetConstraintTypeName())
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
        Return rVal
    End Function

#End Region

#Region "Portfolio Stop Methods"

    ''' <summary>
    ''' Unlike Constraints, the setter keeps the caller's list itself, so both sides see later
    ''' changes.
    ''' </summary>
    Public Property PortfolioStops() As List(Of PortfolioStop)
        Get
            Return mPortfolioStop
        End Get
        Set(value As List(Of PortfolioStop))
            mPortfolioStop = value
        End Set
    End Property

    ''' <summary>
    ''' Maps each stop's component ID to its name. Two stops with the same component ID make
    ''' Dictionary.Add throw.
    ''' </summary>
    Public Function PortfolioStopList() As Dictionary(Of Integer, String)
        Dim rVal = New Dictionary(Of Integer, String)
        Try
            If mPortfolioStop Is Nothing Then
                Return rVal
            End If

            For Each pStop In mPortfolioStop
                rVal.Add(pStop.ComponentID, pStop.ComponentName)
            Next
        Catch ex As Exception
            Throw ex
        End Try
        Return rVal
    End Function

#End Region

#Region "Report Generation Methods"

    ''' <summary>
    ''' Builds an Instruments element with one child per distinct reference instrument used by any
    ''' group's reference series. A single dspInstrument is reloaded for each ID and its XML is
    ''' imported, because a node belonging to another XmlDocument cannot be appended directly.
    ''' </summary>
    Private Function ReferenceInstrumentXML() As XmlNode
        Dim ref_SERIES As pmStruct.pmData.ReferenceSeriesRecord() = Nothing
        Dim ri_alist As New ArrayList
        Dim sg As dspSystemGroup
        Dim rsr As ReferenceSeriesRecord
        Dim ri As Integer

        If SysGroups Is Nothing = False Then
            For Each sg In SysGroups
                ref_SERIES = sg.ReferenceSeries
                If ref_SERIES Is Nothing = False Then
                    For Each rsr In ref_SERIES
                        ' ArrayList.Contains keeps each reference instrument once, even when
                        ' several groups or series share it.
                        If ri_alist.Contains(rsr.RefInstrumentID) = False Then
                            ri_alist.Add(rsr.RefInstrumentID)
                        End If
                    Next
                End If
            Next
        End If

        Dim xdoc As New XmlDocument
        Dim xRoot As XmlElement
        Dim xNode As XmlNode


        xRoot = xdoc.CreateElement("Instruments")
        Dim di As dspInstrument
        If ri_alist Is Nothing = False Then
            di = New dspInstrument
            For Each ri In ri_alist
                di.LoadDetails(ri)
                xNode = di.ToXML()
                xNode = xdoc.ImportNode(xNode, True)
                xRoot.AppendChild(xNode)
            Next
        End If

        Return xRoot
    End Function

    ''' <summary>
    ''' Builds an Instruments element for the distinct trading instruments across all groups'
    ''' instrument lists. It leaves out any instrument the override collection marks Excluded for
    ''' that group. Throws MissingItemException when no instrument remains. Expects SysGroups to be
    ''' loaded.
    ''' </summary>
    Private Function TradingInstrumentXML(ByVal overrideInstruments As PortfolioInstrumentCollection) As XmlNode
        Dim instAL As New ArrayList
        'First, collect all the unique instruments contained in these 
        '   system groups
        For Each sg As dspSystemGroup In SysGroups
            Dim sysGrpId As Integer = sg.DetailId
            Dim InstList() As dspInstrumentList = sg.InstrumentLists()
            If InstList Is Nothing = False Then
                For Each il As dspInstrumentList In InstList
                    For Each inst As pmStruct.pmData.InstrumentRecord In il.Instruments
                        Dim instId As Integer = inst.ID
                        Dim lExcluded As Boolean = False

                        If overrideInstruments Is Nothing = False Then
                            ' Exclusion is looked up per group and instrument pair. An instrument
                            ' excluded in one group can therefore still be added through another
                            ' group that includes it.
                            lExcluded = overrideInstruments.GetPortfolioInstrument(sysGrpId, instId).Excluded
                        End If
                        If lExcluded = False Then
                            If Not instAL.Contains(instId) Then
                                instAL.Add(instId)
                            End If
                        End If
                    Next
                Next
            End If
        Next

        Dim xdoc As New XmlDocument
        Dim xRoot As XmlElement
        Dim xNode As XmlNode
        xRoot = xdoc.CreateElement("Instruments")
        If instAL Is Nothing OrElse instAL.Count = 0 Then
            Throw New dspExceptions.MissingItemException(dspExceptions.MissingItemException.MissingItemType.Instrument, DetailName)
        End If
        Dim di As New dspInstrument
        For Each i As Integer In instAL
            di.LoadDetails(i)
            xNode = di.ToXML()
            xNode = xdoc.ImportNode(xNode, True)
            xRoot.AppendChild(xNode)
        Next
        Return xRoot
    End Function

    ''' <summary>
    ''' Wraps the run settings in an Info element. Each value is written with ToString under the
    ''' current culture, so dates and decimal numbers follow the user's regional format.
    ''' </summary>
    Private Function InfoXML(ByVal initCap As Double, ByVal startDate As Date, ByVal endDate As Date, ByVal riskFreeRate As Double, ByVal useAllDates As Boolean) As XmlNode
        Dim xDoc As New XmlDocument
        Dim xRoot As XmlElement
        Dim xe As XmlElement
        xRoot = xDoc.CreateElement("Info")
        xe = xDoc.CreateElement("StartDate")
        xe.InnerText = startDate.ToString
        xRoot.AppendChild(xe)
        xe = xDoc.CreateElement("EndDate")
        xe.InnerText = endDate.ToString
        xRoot.AppendChild(xe)
        xe = xDoc.CreateElement("InitialCapital")
        xe.InnerText = initCap.ToString
        xRoot.AppendChild(xe)
        xe = xDoc.CreateElement("RiskFreeRate")
        xe.InnerText = riskFreeRate.ToString
        xRoot.AppendChild(xe)
        xe = xDoc.CreateElement("UseAllAvailableDates")
        xe.InnerText = useAllDates.ToString
        xRoot.AppendChild(xe)
        Return xRoot
    End Function

#End Region

    ''' <summary>
    ''' Replaces CurrentRecord and reads the Portfolio row for the ID, then loads groups,
    ''' allocations, constraints and stops. The row must be read first, because DetailId is backed
    ''' by CurrentRecord.ID and the later loaders query by it. If no row matches, nothing from the
    ''' table is copied into the fresh record.
    ''' </summary>
    Private Sub LoadPortfolioByID(ByVal id As Integer)
        CurrentRecord = New PortfolioRecord
        Dim key As String = "ID"
        Dim sSQL As String = "SELECT * FROM Portfolio Where Portfolio." & key & " = " & id

        mIntradayTrading = False
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sSQL, Function(reader)
                                                                                         CurrentRecord.ID = GetDBInteger(reader, key)
                                                                                         CurrentRecord.Modified = GetDBDate(reader, "Modified", Date.MinValue)
                                                                                         CurrentRecord.Name = GetDBString(reader, "Name")
                                                                                         CurrentRecord.Currency = GetDBString(reader, "Currency")
                                                                                         Return False
                                                                                     End Function)

        'System Groups Table must be read and SysGroups list created, with their allocation
        LoadStrategyGroups()
        ' Allocations are read on a dedicated connection that is opened here and closed by Using,
        ' because LoadSystemGroupsAllocation expects an open connection and does not close it.
        Using conn As New SqlServerCe.SqlCeConnection(ConnectString)
            conn.Open()
            LoadSystemGroupsAllocation(conn, id)
        End Using

        ' Portfolio constraint table must be read and constraint list created
        LoadConstraints_()

        ' Portfolio stop table must be read and stop list created
        LoadPortfolioStop()

    End Sub

    ''' <summary>
    ''' Reads each group's allocation type in ProcessOrder order. Then, for groups whose type is
    ''' positive, it reads their parameter rows into AllocationParms. The array is always reset to
    ''' one default element first, so a portfolio with no group rows ends up with a single empty
    ''' allocation record rather than an empty array.
    ''' </summary>
    Private Sub LoadSystemGroupsAllocation(ByVal conn As SqlServerCe.SqlCeConnection, ByVal portfolioID As Integer)
        Dim cmd As SqlServerCe.SqlCeCommand = Nothing
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        Dim sSQL As String

        ReDim SysGroupsAlloc(0)
        SysGroupsAlloc(0) = New SystemGroupAllocationRecord
        Try
            ' Groups without an allocation row still appear through the LEFT OUTER JOIN, so every
            ' linked group gets an entry in order.
            sSQL = "SELECT pg.SystemGroupID,pga.AllocationType FROM Portfolio_SystemGroup pg" & _
                " LEFT OUTER JOIN Portfolio_SystemGroup_AllocationType pga ON pga.PortfolioID=pg.PortfolioID" & _
                " AND pga.SystemGroupId=pg.SystemGroupId" & _
                " WHERE pg.PortfolioID=" & portfolioID.ToString & "ORDER BY pg.ProcessOrder "
            cmd = New SqlServerCe.SqlCeCommand(sSQL, conn)
            rdr = cmd.ExecuteReader()
            Dim iCount As Integer = 0
            Do While rdr.Read()
                ' Element 0 already exists from the reset above. Each further row grows the array
                ' by one, so three rows give indexes 0 to 2.
                If iCount > 0 Then
                    ReDim Preserve SysGroupsAlloc(iCount)
                End If
                SysGroupsAlloc(iCount).SysGrpID = GetDBInteger(rdr, "SystemGroupID")
                SysGroupsAlloc(iCount).AllocationType = GetDBInteger(rdr, "AllocationType")
                iCount += 1
            Loop
            ' The group reader is closed here, before the per-group parameter queries reuse the
            ' same connection.
            rdr.Close()
            For i As Integer = 0 To iCount - 1
                If SysGroupsAlloc(i).AllocationType > 0 Then
                    sSQL = "Select Name,Descr,ParamType,DefaultValue,InstanceValue" & _
                    " From Portfolio_SystemGroup_AllocationType_Parameter" & _
                    " Where PortfolioId=" & portfolioID.ToString & _
                    " AND SystemGroupId=" & SysGroupsAlloc(i).SysGrpID.ToString
                    cmd = New SqlServerCe.SqlCeCommand(sSQL, conn)
                    rdr = cmd.ExecuteReader()
                    Dim iParmIndex As Integer = 0
                    Do While rdr.Read
                        Dim pr As New pmStruct.pmData.ParameterRecord
                        pr.Name = GetDBString(rdr, "Name")
                        pr.Description = GetDBString(rdr, "Descr")
                        pr.Type = CType(GetDBInteger(rdr, "ParamType"), enumParamType)
                        pr.Value = GetDBString(rdr, "InstanceValue")
                        pr.DefaultValue = GetDBString(rdr, "DefaultValue")
                        ' AllocationParms grows by one slot per parameter row, starting from a
                        ' fresh one-element array at the first row.
                        If iParmIndex > 0 Then
                            ReDim Preserve SysGroupsAlloc(i).AllocationParms(iParmIndex)
                        Else
                            ReDim SysGroupsAlloc(i).AllocationParms(0)
                        End If
                        SysGroupsAlloc(i).AllocationParms(iParmIndex) = pr
                        iParmIndex += 1
                    Loop
                    rdr.Close()
                    rdr = Nothing
                End If
            Next
        Catch e As Exception
            Throw e
        Finally
            If rdr Is Nothing = False Then rdr.Close()
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Rebuilds SysGroups from the link table in ProcessOrder order, loading each group in full as
    ''' its row is read. Sets IntradayTrading when any group is not daily. With no stored portfolio
    ''' (ID 0 or below) or no link rows, SysGroups is left Nothing rather than an empty array.
    ''' </summary>
    Public Sub LoadStrategyGroups()
        ' Cleared through the property before the ID check, so an unsaved record never keeps
        ' another portfolio's groups.
        SystemGroups = Nothing
        mIntradayTrading = False

        If CurrentRecord.ID <= 0 Then Exit Sub

        Dim SysGroupID As Integer
        Dim sSQL As String = "SELECT SystemGroupID FROM Portfolio_SystemGroup" & _
            " Where PortfolioID=" & Convert.ToString(CurrentRecord.ID) & _
            " Order By ProcessOrder"
        Dim l = New List(Of dspSystemGroup)
        Dim counter As Integer = 0
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sSQL, Function(reader)
                                                                                         SysGroupID = GetDBInteger(reader, "SystemGroupID")
                                                                                         Dim sg As New dspSystemGroup()
                                                                                         sg.LoadDetails(SysGroupID)
                                                                                         l.Add(sg)
                                                                                         If Me.mIntradayTrading = False Then
                                                                                             If sg.IsDaily = False Then
                                                                                                 Me.mIntradayTrading = True
                                                                                             End If
                                                                                         End If
                                                                                         counter += 1
                                                                                         ' Returning True keeps the reader going so that
                                                                                         ' every linked group is loaded.
                                                                                         Return True
                                                                                     End Function)


        If l.Count > 0 Then
            SysGroups = l.ToArray()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the group links for the current record. All rows are deleted, then one row per
    ''' group is inserted with ProcessOrder i + 1, so the second group in the array gets 2. Unlike
    ''' SaveSystemGroups, it expects SystemGroups to be non-null.
    ''' </summary>
    Public Sub SaveStrategyGroupIDs()
        Dim sSQL As String = "DELETE FROM Portfolio_SystemGroup Where PortfolioID=" & Convert.ToString(CurrentRecord.ID)
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sSQL)
        For i As Integer = 0 To SystemGroups.Length - 1
            sSQL = String.Format("Insert Into Portfolio_SystemGroup (PortfolioID,SystemGroupID,ProcessOrder) Values ({0},{1},{2})", CurrentRecord.ID, SystemGroups(i).DetailId, i + 1)
            pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sSQL)
        Next
    End Sub

    ''' <summary>
    ''' Connection-based counterpart of LoadStrategyGroups. It builds SysGroups with ReDim Preserve,
    ''' one slot per row, and sets IntradayTrading by the same IsDaily rule. It does not reset
    ''' IntradayTrading first, so a True from an earlier load persists.
    ''' </summary>
    Private Sub LoadSystemGroups(ByVal Conn As SqlServerCe.SqlCeConnection, ByVal PortfolioID As Integer)
        Dim cmd As SqlServerCe.SqlCeCommand = Nothing
        Dim rdr As SqlServerCe.SqlCeDataReader = Nothing
        Dim sSQL As String
        Dim SysGroupID As Integer
        sSQL = "SELECT SystemGroupID FROM Portfolio_SystemGroup" & _
            " Where PortfolioID=" & Convert.ToString(PortfolioID) & _
            " Order By ProcessOrder"
        Try
            cmd = New SqlServerCe.SqlCeCommand(sSQL, Conn)
            rdr = cmd.ExecuteReader()
            Dim iSysGrps As Integer = 0
            SysGroups = Nothing
            Do While rdr.Read()
                SysGroupID = GetDBInteger(rdr, "SystemGroupID")
                Dim sg As New dspSystemGroup()
                sg.LoadDetails(SysGroupID)
                If iSysGrps > 0 Then
                    ReDim Preserve SysGroups(iSysGrps)
                Else
                    ReDim SysGroups(0)
                End If
                SysGroups(iSysGrps) = sg
                If Me.mIntradayTrading = False Then
                    If sg.IsDaily = False Then
                        Me.mIntradayTrading = True
                    End If
                End If
                iSysGrps += 1
            Loop
            rdr.Close()
            rdr = Nothing
        Catch e As Exception
            Throw e
        Finally
            If rdr Is Nothing = False Then rdr.Close()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all group links for the portfolio before reinserting them from SystemGroups with
    ''' 1-based ProcessOrder. When SystemGroups is Nothing, the portfolio is left with no links.
    ''' </summary>
    Private Sub SaveSystemGroups(ByVal PortfolioID As Integer)
        Dim sSQL As String = "DELETE FROM Portfolio_SystemGroup Where PortfolioID=" & PortfolioID.ToString
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sSQL)

        If SystemGroups Is Nothing Then Exit Sub

        For i As Integer = 0 To SystemGroups.Length - 1
            sSQL = "Insert Into Portfolio_SystemGroup (PortfolioID,SystemGroupID,ProcessOrder) Values " & _
                "(" & PortfolioID.ToString & "," & SystemGroups(i).DetailId.ToString & "," & (i + 1).ToString & ") "
            Using cmd As New SqlServerCe.SqlCeCommand(sSQL)
                pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the stop list in two passes: it collects the component IDs first and loads each
    ''' stop only after that reader has finished. The INNER JOIN drops stop rows whose component no
    ''' longer exists. A stop that fails to load is logged and skipped, and the remaining stops
    ''' still load.
    ''' </summary>
    Private Sub LoadPortfolioStop()
        mPortfolioStop = New List(Of PortfolioStop)()

        Dim pSql As String =
            String.Format("Select c.ComponentID From Portfolio_Stop p " &
                          "INNER JOIN Component c ON c.ComponentID=p.ComponentID WHERE P.PortfolioID={0}",
                          CurrentRecord.ID)
        Dim compIDs As New List(Of Integer)

        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(pSql,
            Function(reader)
                compIDs.Add(GetDBInteger(reader, "ComponentID"))

                Return True
            End Function)

        For Each compId In compIDs
            Try
                ' DetailId equals the CurrentRecord.ID used in the query above, since the property
                ' is backed by the record.
                Dim ps As PortfolioStop = PortfolioStop.Load(DetailId, compId, Nothing)
                mPortfolioStop.Add(ps)
            Catch ex As Exception
                pmError.PexErrorLog.WriteArgs("ERROR: PortfolioStop Component Missing - ID = ", compId)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Reads the stored stop parameters for one component of the current portfolio. Descriptions
    ''' are not stored, so each one comes back empty.
    ''' </summary>
    Private Function LoadPortfolioStopParams(ByVal theComponentID As Integer) As List(Of ParameterRecord)
        Dim sSQL = "Select Name,ParamType,ParamValue From Portfolio_StopParameter" & _
            " Where PortfolioId=" & Convert.ToString(CurrentRecord.ID) & _
            " AND ComponentID=" & Convert.ToString(theComponentID)
        Dim rlist As New List(Of ParameterRecord)
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sSQL, Function(reader)
                                                                                         Dim pr As New ParameterRecord
                                                                                         pr.Name = GetDBString(reader, "Name")
                                                                                         pr.Type = CType(GetDBInteger(reader, "ParamType"), enumParamType)
                                                                                         pr.Value = GetDBString(reader, "ParamValue")
                                                                                         pr.Description = String.Empty
                                                                                         rlist.Add(pr)
                                                                                         Return True
                                                                                     End Function)
        Return rlist
    End Function

    ''' <summary>
    ''' Rewrites all allocation rows for the portfolio on a connection the caller has opened. The
    ''' deletes of both allocation tables commit in their own transaction before the inserts start,
    ''' so a failure during the inserts rolls back only the inserts. Only groups with a positive
    ''' allocation type are written, each followed by one parameter row per AllocationParms entry.
    ''' </summary>
    Public Sub SaveSystemGroupsAllocation(ByVal conn As SqlServerCe.SqlCeConnection, ByVal portfolioid As Integer)
        Dim sSQL As String
        Dim cmd As New SqlServerCe.SqlCeCommand
        Dim trans As SqlServerCe.SqlCeTransaction = Nothing
        Try
            trans = conn.BeginTransaction()
            sSQL = "DELETE FROM Portfolio_SystemGroup_AllocationType Where PortfolioID=" & portfolioid.ToString
            cmd.Dispose()
            cmd = New SqlServerCe.SqlCeCommand(sSQL, conn, trans)
            cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM Portfolio_SystemGroup_AllocationType_Parameter Where PortfolioID=" & portfolioid.ToString
            cmd.Dispose()
            cmd = New SqlServerCe.SqlCeCommand(sSQL, conn, trans)
            cmd.ExecuteNonQuery()
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw ex
        Finally
            trans = Nothing
            cmd.Dispose()
        End Try
        ' With nothing in memory, the portfolio keeps no allocation rows after the deletes above.
        If SysGroupsAlloc Is Nothing OrElse SysGroupsAlloc.Length = 0 Then Exit Sub
        Dim cmdType As New SqlServerCe.SqlCeCommand
        Dim cmdParm As New SqlServerCe.SqlCeCommand
        Try
            trans = conn.BeginTransaction()
            For i As Integer = 0 To SysGroupsAlloc.Length - 1
                If SysGroupsAlloc(i).AllocationType <> 0 Then
                    If SysGroupsAlloc(i).AllocationType > 0 Then
                        sSQL = "Insert Into Portfolio_SystemGroup_AllocationType (PortfolioID,SystemGroupId,AllocationType) "
                        sSQL = sSQL & "VALUES (@PortfolioID,@SystemGroupId,@AllocationType)"
                        cmdType.Dispose()
                        cmdType = New SqlServerCe.SqlCeCommand(sSQL, conn, trans)
                        cmdType.Parameters.Add("@PortfolioID", SqlDbType.Int)
                        cmdType.Parameters.Add("@SystemGroupId", SqlDbType.Int)
                        cmdType.Parameters.Add("@AllocationType", SqlDbType.Int)
                        cmdType.CommandType = CommandType.Text
                        cmdType.Parameters("@PortfolioID").Value = portfolioid
                        cmdType.Parameters("@SystemGroupId").Value = SysGroupsAlloc(i).SysGrpID
                        cmdType.Parameters("@AllocationType").Value = SysGroupsAlloc(i).AllocationType
                        cmdType.ExecuteNonQuery()
                        ' Portfolio, group and type are concatenated into the SQL, while the text
                        ' fields go through parameters. A null name or description is saved as an
                        ' empty string.
                        For Each pr As ParameterRecord In SysGroupsAlloc(i).AllocationParms
                            sSQL = "Insert Into Portfolio_SystemGroup_AllocationType_Parameter (PortfolioID,SystemGroupId,AllocationType,Name,Descr,ParamType,InstanceValue) "
                            sSQL = sSQL & "Values (" & portfolioid.ToString & "," & SysGroupsAlloc(i).SysGrpID.ToString & "," & SysGroupsAlloc(i).AllocationType.ToString
                            sSQL = sSQL & ",@Name,@Descr," & CInt(pr.Type).ToString & ",@InstanceValue) "
                            cmdParm.Dispose()
                            cmdParm = New SqlServerCe.SqlCeCommand(sSQL, conn, trans)
                            cmdParm.Parameters.AddWithValue("@Name", If(pr.Name, String.Empty))
                            cmdParm.Parameters.AddWithValue("@Descr", If(pr.Description, String.Empty))
                            cmdParm.Parameters.AddWithValue("@InstanceValue", pr.Value.ToString)
                            cmdParm.ExecuteNonQuery()
                        Next
                    End If
                End If
            Next
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw ex
        Finally
            trans = Nothing
            cmdType.Dispose()
            cmdParm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the stop parameters and stops for the given ID, then has each in-memory stop save
    ''' itself. The saves use DetailId rather than the argument; Add sets DetailId to the same ID
    ''' just before calling this.
    ''' </summary>
    Public Sub SavePortfolioStop(portfolioid As Integer)
        Dim sSQL As String

        sSQL = "DELETE FROM Portfolio_StopParameter Where PortfolioID=" & portfolioid.ToString
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sSQL)
        sSQL = "DELETE FROM Portfolio_Stop Where PortfolioID=" & portfolioid.ToString
        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sSQL)

        If mPortfolioStop IsNot Nothing AndAlso mPortfolioStop.Count > 0 Then
            For Each ps In mPortfolioStop
                ps.Save(DetailId)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the constraint types stored for the current portfolio, or Nothing rather than an
    ''' empty list when none are stored.
    ''' </summary>
    Public Function ListConstraints() As IEnumerable(Of enumConstraintType)
        Dim sSql = "SELECT ConstraintType FROM Portfolio_Constraint WHERE PortfolioID = " + DetailId.ToString()

        Dim retList As New List(Of enumConstraintType)

        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sSql,
            Function(reader)
                Dim constraintType = CType(GetDBInteger(reader, "ConstraintType"), enumConstraintType)
                retList.Add(constraintType)
                Return True
            End Function)
        If retList.Count <= 0 Then
            Return Nothing
        End If
        Return retList
    End Function

    ''' <summary>
    ''' Rebuilds the constraint list from the stored types, loading each non-zero type for DetailId.
    ''' The list ends up empty rather than Nothing when none are stored.
    ''' </summary>
    Private Sub LoadConstraints_()
        mConstraints = New List(Of PortfolioConstraint)
        Dim cList = ListConstraints()
        If Not IsNothing(cList) Then
            For Each constraintType In cList
                If constraintType <> 0 Then
                    mConstraints.Add(PortfolioConstraint.Load(DetailId, constraintType, Nothing))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clears the stored constraints and their parameters, then saves each in-memory constraint
    ''' under DetailId. Expects mConstraints to be non-null, which both InitializeCurrentRecord and
    ''' LoadConstraints_ ensure.
    ''' </summary>
    Private Sub SaveConstraints_()
        DeleteAllConstraints()
        For Each c In mConstraints
            c.Save(DetailId, Nothing)
        Next
    End Sub

    Private Sub DeleteAllConstraints()
        Dim sSql = $"DELETE FROM Portfolio_Constraint WHERE PortfolioID={DetailId}"
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sSql)
        sSql = "DELETE FROM Portfolio_ConstraintParameter Where PortfolioID=" + Convert.ToString(DetailId)
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sSql)
    End Sub

    ''' <summary>
    ''' Flattens every strategy instance parameter of every group into one array, tagging each entry
    ''' with its group and strategy ID and name. The array grows by the size of each non-empty
    ''' parameter set. With two strategies of 3 and 2 parameters, it is sized to 3 slots and then
    ''' resized to 5, keeping the first three. Returns Nothing when no groups are loaded or no
    ''' parameters exist.
    ''' </summary>
    Public Function GetAllStrategyParameters() As PortfolioParameterRecord()
        Dim rVal As pmStruct.pmData.PortfolioParameterRecord() = Nothing
        Dim parmsCount As Integer = 0

        If SystemGroups() Is Nothing Then Return Nothing

        For Each sg In SystemGroups()
            If sg.StrategyInstances() Is Nothing Then Continue For
            For Each st In sg.StrategyInstances()
                Dim parms As ParameterRecord() = st.Parameters()
                If parms Is Nothing Then Continue For
                If rVal Is Nothing Then
                    ReDim rVal(parmsCount + parms.Length - 1)
                Else
                    ReDim Preserve rVal(parmsCount + parms.Length - 1)
                End If
                For Each parm In parms
                    rVal(parmsCount).SystemGroupId = sg.DetailId
                    rVal(parmsCount).SystemGroupName = sg.DetailName
                    rVal(parmsCount).StrategyInstanceId = st.DetailId
                    rVal(parmsCount).StrategyName = st.DetailName
                    rVal(parmsCount).Parm = parm
                    parmsCount += 1
                Next
            Next
        Next
        Return rVal
    End Function

    ''' <summary>
    ''' Applies the same flattening to each group's money management parameters. The
    ''' StrategyInstanceId and StrategyName slots carry the money management component ID and name.
    ''' </summary>
    Public ReadOnly Property MoneyManagementParameters() As PortfolioParameterRecord()
        Get
            Dim rVal As pmStruct.pmData.PortfolioParameterRecord() = Nothing
            Dim parmsCount As Integer = 0

            If SystemGroups() Is Nothing Then Return Nothing

            For Each sg In SystemGroups()
                Dim parms As ParameterRecord() = sg.MoneyManagementParameters()
                If parms Is Nothing Then Continue For
                If rVal Is Nothing Then
                    ReDim rVal(parmsCount + parms.Length - 1)
                Else
                    ReDim Preserve rVal(parmsCount + parms.Length - 1)
                End If
                For Each parm In parms
                    rVal(parmsCount).SystemGroupId = sg.DetailId
                    rVal(parmsCount).SystemGroupName = sg.DetailName
                    rVal(parmsCount).StrategyInstanceId = sg.MoneyManagementComponentID
                    rVal(parmsCount).StrategyName = sg.MoneyManagementName
                    rVal(parmsCount).Parm = parm
                    parmsCount += 1
                Next
            Next
            Return rVal
        End Get
    End Property

    ''' <summary>
    ''' Applies the same flattening to ranking parameters, skipping groups whose RANKINGCOMPONENTID
    ''' is 0 or below. That component ID fills StrategyInstanceId.
    ''' </summary>
    Public ReadOnly Property RankingParameters() As PortfolioParameterRecord()
        Get
            Dim rVal As pmStruct.pmData.PortfolioParameterRecord() = Nothing
            Dim parmsCount As Integer = 0

            If SystemGroups() Is Nothing Then Return Nothing

            For Each sg In SystemGroups()
                Dim rankingComponentId As Integer = CInt(sg.GetInfoValue("RANKINGCOMPONENTID"))
                If rankingComponentId <= 0 Then
                    Continue For
                End If

                Dim parms As ParameterRecord() = sg.RankingParms()
                If parms Is Nothing Then Continue For
                If rVal Is Nothing Then
                    ReDim rVal(parmsCount + parms.Length - 1)
                Else
                    ReDim Preserve rVal(parmsCount + parms.Length - 1)
                End If
                For Each parm In parms
                    rVal(parmsCount).SystemGroupId = sg.DetailId
                    rVal(parmsCount).SystemGroupName = sg.DetailName
                    rVal(parmsCount).StrategyInstanceId = rankingComponentId
                    rVal(parmsCount).StrategyName = sg.RankingName
                    rVal(parmsCount).Parm = parm
                    parmsCount += 1
                Next
            Next
            Return rVal
        End Get
    End Property

    ''' <summary>
    ''' Flattens constraint and stop parameters into the same record shape. Constraint rows use
    ''' SystemGroupId 0 and stop rows use 1, which sets the two kinds apart. Returns Nothing when
    ''' neither kind has parameters.
    ''' </summary>
    Public ReadOnly Property PortfolioParameters() As PortfolioParameterRecord()
        Get
            Dim rVal As PortfolioParameterRecord() = Nothing
            Dim parmsCount As Integer = 0

            If Not mConstraints Is Nothing Then
                For Each pc As PortfolioConstraint In mConstraints
                    Dim cId = CInt(pc.ConstraintType)

                    If cId <= 0 Then Continue For

                    Dim parms As IList(Of ConstraintParameterRecord) = pc.GetConstraintParameters()
                    If parms Is Nothing Then Continue For
                    If rVal Is Nothing Then
                        ReDim rVal(parmsCount + parms.Count - 1)
                    Else
                        ReDim Preserve rVal(parmsCount + parms.Count - 1)
                    End If
                    For Each parm In parms
                        rVal(parmsCount).SystemGroupId = 0
                        rVal(parmsCount).SystemGroupName = pmResources.Properties.Resources.STR_CONSTRAINT
                        rVal(parmsCount).StrategyInstanceId = cId
                        rVal(parmsCount).StrategyName = pc.GetConstraintTypeName()
                        ' Each constraint value becomes a fixed parameter. The value is converted
                        ' to Double and copied into CurVal, Value, DefaultValue, Min and Max with
                        ' step 1, so a value of 2.5 yields 2.5 in all five. A value that cannot
                        ' convert to Double throws.
                        Dim newParm As New pmStruct.pmData.ParameterRecord
                        newParm.CurVal = CType(parm.Value, Double)
                        newParm.Value = newParm.CurVal
                        newParm.DefaultValue = newParm.CurVal
                        newParm.Name = parm.Name
                        newParm.Type = parm.Type
                        newParm.Description = pc.Description
                        newParm.Max = newParm.CurVal
                        newParm.Min = newParm.CurVal
                        newParm.ParmStep = 1
                        rVal(parmsCount).Parm = newParm
                        parmsCount += 1
                    Next
                Next
            End If

            If Not mPortfolioStop Is Nothing Then
                ' Each stop is cast to PortfolioStopStrategy as it is enumerated. Stops with no
                ' positive component ID or no parameters are skipped.
                For Each psStrategy As PortfolioStopStrategy In mPortfolioStop
                    Dim psId As Integer = psStrategy.ComponentID

                    If psId <= 0 Then Continue For

                    Dim parms As ParameterRecord() = psStrategy.Parms
                    If parms Is Nothing Then Continue For
                    If rVal Is Nothing Then
                        ReDim rVal(parmsCount + parms.Length - 1)
                    Else
                        ReDim Preserve rVal(parmsCount + parms.Length - 1)
                    End If
                    For Each parm In parms
                        rVal(parmsCount).SystemGroupId = 1
                        rVal(parmsCount).SystemGroupName = pmResources.Properties.Resources.DISPLAY_COMPONENT_NAME_PORTFOLIO_STOP
                        rVal(parmsCount).StrategyInstanceId = psId
                        rVal(parmsCount).StrategyName = psStrategy.ComponentName
                        Dim dVal As Double = 0
                        ' Only a numeric value pins Min and Max to that value with step 1. A value
                        ' that does not parse keeps its existing range.
                        If Double.TryParse(Convert.ToString(parm.Value), dVal) Then
                            parm.Max = dVal
                            parm.Min = dVal
                            parm.ParmStep = 1
                        End If
                        rVal(parmsCount).Parm = parm
                        parmsCount += 1
                    Next
                Next
            End If

            Return rVal
        End Get
    End Property

    ''' <summary>
    ''' Builds a Symbols table with one row per instrument in each instrument list of each group,
    ''' without removing repeats across lists. Each row gets price availability for the group's
    ''' compression, with a price entry created when none exists, plus the reference symbols for
    ''' that instrument.
    ''' </summary>
    Public Function InstrumentDS(Optional ByVal bForceExclusion As Boolean = False) As DataSet

        Dim ds = New DataSet With {
            .DataSetName = "SymbolsList"
        }
        Dim dt = ds.Tables.Add("Symbols")


        Dim dr As DataRow
        Dim ri As String = ""

        Dim p As New dspPrice(True, 400, 250)

        dt.Columns.Add("Excluded", GetType(Boolean))
        dt.Columns.Add("SystemGroupID", GetType(Integer))
        dt.Columns.Add("SystemGroupName", GetType(String))
        dt.Columns.Add("InstrumentID", GetType(Integer))
        dt.Columns.Add("PriceID", GetType(Integer))
        dt.Columns.Add("Symbol", GetType(String))
        dt.Columns.Add("BaseCurrency", GetType(String))
        dt.Columns.Add("Margin", GetType(Double))
        dt.Columns.Add("ReferenceSymbols", GetType(String))
        dt.Columns.Add("ReferenceSymbolIDs", GetType(String))
        dt.Columns.Add("AvailableStartDate", GetType(DateTime))
        dt.Columns.Add("AvailableEndDate", GetType(DateTime))
        dt.Columns.Add("Category", GetType(Integer))
        dt.Columns.Add("PriceSourceID", GetType(Integer))
        dt.Columns.Add("ForcedExclusion", GetType(Integer))

        If SystemGroups Is Nothing = False Then
            For Each sg As dspSystemGroup In SystemGroups
                Dim iAssetClass = sg.AssetClass
                If sg.InstrumentLists Is Nothing = False Then
                    For Each il As dspInstrumentList In sg.InstrumentLists
                        Dim instRecs() As pmStruct.pmData.InstrumentRecord = il.Instruments
                        If instRecs Is Nothing = False Then
                            ' One persistent price connection serves each instrument list and is
                            ' closed in Finally, even if a lookup throws.
                            p.OpenPersistentConnection()
                            Try
                            For Each inst As pmStruct.pmData.InstrumentRecord In instRecs
                                dr = dt.NewRow
                                ' Forced exclusion applies when the instrument's asset class
                                ' differs from the group's, or when the asset class is 1 and the
                                ' margin is 0. Such rows are excluded whatever bForceExclusion
                                ' says and get ForcedExclusion 1.
                                If inst.AssetClass <> iAssetClass OrElse (inst.AssetClass = 1 AndAlso inst.Margin = 0) Then
                                    dr.Item("Excluded") = True
                                    dr.Item("ForcedExclusion") = 1
                                Else
                                    dr.Item("Excluded") = bForceExclusion
                                    dr.Item("ForcedExclusion") = 0
                                End If
                                dr.Item("SystemGroupID") = sg.DetailId
                                dr.Item("SystemGroupName") = sg.DetailName
                                dr.Item("InstrumentID") = inst.ID
                                dr.Item("Symbol") = inst.Symbol
                                dr.Item("Category") = inst.InstrumentCategory
                                dr.Item("PriceSourceID") = inst.PriceSourceID
                                dr.Item("BaseCurrency") = inst.BaseCurrency
                                dr.Item("Margin") = inst.Margin
                                Dim pr As PriceRecord = p.PriceIdByCompressionQuick(inst.ID, sg.CompressionID, sg.IntraDayMinutes, sg.VolumeType)
                                ' A price ID of 0 means no stored price exists for this
                                ' compression. A new price entry is added and its ID stored, and
                                ' the availability dates stay null in that row.
                                If pr.ID <> 0 Then
                                    dr.Item("PriceID") = pr.ID
                                    dr.Item("AvailableStartDate") = pr.StartDate
                                    dr.Item("AvailableEndDate") = pr.EndDate
                                Else
                                    dr.Item("PriceID") = p.AddPriceQuick(inst.ID, inst.Symbol, sg.CompressionID, sg.Compression, sg.IntraDayMinutes, sg.VolumeType)
                                End If
                                ' ri receives the reference IDs from this call and is copied into
                                ' the next column. When the price was just added, pr.ID is still 0
                                ' here.
                                dr.Item("ReferenceSymbols") = sg.GetReferenceSymbolString(pr.ID, inst.ID, ri)
                                dr.Item("ReferenceSymbolIDs") = ri
                                dt.Rows.Add(dr)
                            Next
                            Finally
                                p.ClosePersistentConnection()
                            End Try
                        End If
                    Next
                End If
            Next
        End If


        Return ds
    End Function

    ''' <summary>
    ''' Builds a new collection on every read, with one entry per group and instrument pair; the
    ''' collection drops repeats across lists. Reference IDs come from the group's reference symbol
    ''' string, while the symbol and price ID arrays are only sized to match and left unfilled.
    ''' PriceID is 0.
    ''' </summary>
    Public ReadOnly Property Instruments() As PortfolioInstrumentCollection
        Get
            Instruments = New PortfolioInstrumentCollection
            Dim sAll As String = ""
            Dim iRefIDs() As Integer = Nothing
            Dim as_RefSymbols() As String = Nothing
            Dim i_refID() As Integer = Nothing
            If SystemGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SystemGroups
                    If sg.InstrumentLists Is Nothing = False Then
                        For Each il As dspInstrumentList In sg.InstrumentLists
                            Dim instRecs() As pmStruct.pmData.InstrumentRecord = il.Instruments
                            If instRecs Is Nothing = False Then
                                For Each inst As pmStruct.pmData.InstrumentRecord In instRecs
                                    iRefIDs = Nothing
                                    as_RefSymbols = Nothing
                                    i_refID = Nothing
                                    ' sAll is read back as a comma-separated list of reference
                                    ' instrument IDs, so "12,40" makes iRefIDs {12, 40}. A
                                    ' non-numeric part would make CInt throw.
                                    If sg.GetReferenceSymbolString(0, inst.ID, sAll) <> "" Then
                                        Dim ary() As String = Split(sAll, ",")
                                        ReDim iRefIDs(ary.Length - 1)
                                        ReDim as_RefSymbols(ary.Length - 1)
                                        ReDim i_refID(ary.Length - 1)
                                        For z As Integer = 0 To ary.Length - 1
                                            iRefIDs(z) = CInt(ary(z))
                                        Next
                                    End If
                                    Instruments.Add(sg.DetailId, sg.DetailName, inst.ID, inst.Symbol, inst.BaseCurrency, inst.ConversionRateID, sg.Compression, _
                                        sg.IntraDayMinutes, sg.VolumeType, iRefIDs, as_RefSymbols, i_refID, 0)
                                Next
                            End If
                        Next
                    End If
                Next
            End If
        End Get
    End Property

    ''' <summary>
    ''' Maps every portfolio ID to its name, read in name order, independently of the loaded record.
    ''' </summary>
    Public Function Portfolios() As Dictionary(Of Integer, String)
        Dim d As New Dictionary(Of Integer, String)
        Dim strSql As String = "SELECT [ID],[Name],Modified FROM Portfolio Order by [Name]"

        pmDataSetProviders.Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(strSql,
            Function(reader)
                d.Add(GetDBInteger(reader, "ID"), GetDBString(reader, "Name"))
                Return True
            End Function)
        Return d
    End Function

    ''' <summary>
    ''' Maps loaded group IDs to their names. A duplicate group ID in SysGroups would make
    ''' Dictionary.Add throw.
    ''' </summary>
    Public ReadOnly Property SystemGroupList() As Dictionary(Of Integer, String)
        Get
            Dim rVal = New Dictionary(Of Integer, String)
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    rVal.Add(sg.DetailId, sg.DetailName)
                Next
            End If
            Return rVal
        End Get
    End Property

    ''' <summary>
    ''' Default property, so portfolio(groupId) returns that group's price interval text, or an
    ''' empty string when the group is not loaded.
    ''' </summary>
    Default Public ReadOnly Property SystemGroupPriceInterval(ByVal iSysGrpID As Integer) As String
        Get
            Dim sRet As String = ""
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        sRet = sg.GetPriceIntervalString()
                        Exit For
                    End If
                Next
            End If
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' Returns the strategies of the matching loaded group, or an empty dictionary when no group
    ''' matches.
    ''' </summary>
    Public ReadOnly Property SystemGroupStrategyList(ByVal iSysGrpID As Integer) As Dictionary(Of Integer, String)
        Get
            Dim rVal = New Dictionary(Of Integer, String)
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        rVal = sg.SystemGroupStrategies(sg.DetailId)
                        Exit For
                    End If
                Next
            End If
            Return rVal
        End Get
    End Property

    ''' <summary>
    ''' Performs the same lookup for the group's symbol lists, returning an empty dictionary when no
    ''' group matches.
    ''' </summary>
    Public ReadOnly Property SystemGroupSymbolLists(ByVal iSysGrpID As Integer) As Dictionary(Of Integer, String)
        Get
            Dim rVal = New Dictionary(Of Integer, String)
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        rVal = sg.SystemGroupSymbolLists(sg.DetailId)
                        Exit For
                    End If
                Next
            End If
            Return rVal
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, not an empty string, when no loaded group has the ID.
    ''' </summary>
    Public ReadOnly Property SystemGroupRankingStrategy(ByVal iSysGrpID As Integer) As String
        Get
            Dim strRet As String = Nothing
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        strRet = sg.RankingName
                        Exit For
                    End If
                Next
            End If
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Like the ranking name, gives Nothing when no loaded group matches.
    ''' </summary>
    Public ReadOnly Property SystemGroupRankingDescription(ByVal iSysGrpID As Integer) As String
        Get
            Dim strRet As String = Nothing
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        strRet = sg.RankingDescription
                        Exit For
                    End If
                Next
            End If
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Maps ranking parameter names to their CurVal text. Gives an empty dictionary when the group
    ''' is missing or has no ranking parameters, and a repeated parameter name makes Dictionary.Add
    ''' throw.
    ''' </summary>
    Public ReadOnly Property SystemGroupRankingParameters(ByVal iSysGrpID As Integer) As Dictionary(Of String, String)
        Get
            Dim dRet As New Dictionary(Of String, String)
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        If sg.RankingParms Is Nothing Then Exit For
                        For Each parm As pmStruct.pmData.ParameterRecord In sg.RankingParms
                            dRet.Add(parm.Name, (parm.CurVal.ToString))
                        Next
                        Exit For
                    End If
                Next
            End If
            Return dRet
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when no loaded group has the ID; otherwise the group resolves the
    ''' strategy instance name.
    ''' </summary>
    Public ReadOnly Property SystemGroupStrategyName(ByVal iSysGrpID As Integer, ByVal iStrategyInstID As Integer) As String
        Get
            Dim sRet As String = ""
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        sRet = sg.StrategyInstanceName(iStrategyInstID)
                        Exit For
                    End If
                Next
            End If
            Return sRet
        End Get
    End Property

    Public ReadOnly Property SystemGroupStrategyParameters(ByVal iSysGrpID As Integer, ByVal iStrategyInstID As Integer) As Dictionary(Of String, String)
        Get
            Dim drRet As New Dictionary(Of String, String)
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        drRet = sg.StrategyInstanceParameters(iStrategyInstID)
                        Exit For
                    End If
                Next
            End If
            Return drRet
        End Get
    End Property

    Public ReadOnly Property StrategyGroupMoneyMgmtName(ByVal iSysGrpID As Integer) As String
        Get
            Dim sRet As String = ""
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        sRet = sg.MoneyManagementName
                        Exit For
                    End If
                Next
            End If
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' The group ID is passed on to the group itself, which keys its money management parameters by
    ''' it.
    ''' </summary>
    Public ReadOnly Property StrategyGroupMoneyMgmtParameters(ByVal iSysGrpID As Integer) As Dictionary(Of String, String)
        Get
            Dim dRet As New Dictionary(Of String, String)
            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    If sg.DetailId = iSysGrpID Then
                        dRet = sg.SystemGroupMoneyManagementParameters(iSysGrpID)
                        Exit For
                    End If
                Next
            End If
            Return dRet
        End Get
    End Property

    ''' <summary>
    ''' Collects distinct strategy names across groups in first-seen order. Returns Nothing rather
    ''' than an empty array when there are none.
    ''' </summary>
    Public ReadOnly Property ELStrategyNameList() As String()
        Get
            Dim narray As New ArrayList
            Dim sg_names() As String = Nothing
            Dim i As Integer

            If SysGroups Is Nothing = False Then
                For Each sg As dspSystemGroup In SysGroups
                    sg_names = sg.ELStrategyNames
                    If sg_names Is Nothing = False Then
                        For i = 0 To sg_names.Length - 1
                            If narray.Contains(sg_names(i)) = False Then
                                narray.Add(sg_names(i))
                            End If
                        Next
                    End If
                Next
            End If
            If narray.Count = 0 Then
                Return Nothing
            Else
                Return CType(narray.ToArray(GetType(String)), String())
            End If
        End Get
    End Property


    ''' <summary>
    ''' Fetches the analysis list for the loaded portfolio's ID on each read.
    ''' </summary>
    Public ReadOnly Property PerformanceReportList() As Dictionary(Of Integer, String)
        Get
            Dim rVal As New Dictionary(Of Integer, String)
            Dim da As New dspAnalysis()
            Return da.PortfolioAnalysisList(CurrentRecord.ID)
        End Get
    End Property

#Region "Validate"

    ''' <summary>
    ''' Validate
    ''' </summary>
    ''' <returns>List of errors or null if no error</returns>
    ''' <remarks></remarks>
    Public Function Validate() As IList(Of String)
        ' Returns an empty list when no problem is found.
        Dim errorList As New List(Of String)

        If SystemGroups IsNot Nothing Then
            For Each sg As dspSystemGroup In SystemGroups
                ' Adds at most one message per group, chosen by the group's status. Statuses not
                ' listed here add nothing.
                Select Case sg.GetStatus
                    Case dspSystemGroup.StrategyGroupStatus.MissingStrategies
                        errorList.Add(String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_NO_STRATEGIES, sg.DetailName))
                    Case dspSystemGroup.StrategyGroupStatus.MissingSomeStrategies
                        errorList.Add(String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_MISSING_STRATEGIES, sg.DetailName))
                    Case dspSystemGroup.StrategyGroupStatus.MissingInstrumentList
                        errorList.Add(String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_MISSING_SYMBOLLIST, sg.DetailName))
                    Case dspSystemGroup.StrategyGroupStatus.MissingSomeSymbolLists
                        Dim emptySymbolLists As IList(Of String) = sg.GetEmptySymbolListNames()
                        Dim s As String = String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_INVALID_SYMBOLLISTS, sg.DetailName)
                        Dim sb As New Text.StringBuilder(s)
                        ' After the group's heading message, each empty symbol list name is
                        ' appended on its own line, indented by two spaces.
                        For Each name In emptySymbolLists
                            sb.Append("  ").Append(name).Append(vbNewLine)
                        Next
                        errorList.Add(sb.ToString())
                    Case dspSystemGroup.StrategyGroupStatus.MissingAllSymbolLists
                        errorList.Add(String.Format(pmResources.Properties.Resources.ERROR_PORTFOLIO_MISSING_ALL_SYMBOLLISTS, sg.DetailName))
                End Select
            Next
        Else
            ' A portfolio with no loaded groups gets a single message instead.
            errorList.Add(pmResources.Properties.Resources.ERROR_PORTFOLIO_MISSING_STRATEGY_GROUPS)
        End If

        Return errorList
    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' Ordered collection of per-group instrument settings. The ArrayList keeps insertion order for
    ''' enumeration and indexing. The Hashtable, keyed by instrument ID, a tilde and group ID, gives
    ''' lookup by pair and blocks repeats.
    ''' </summary>
    Public Class PortfolioInstrumentCollection
        Implements ICollection
        Private al As New ArrayList
        Private ht As New Hashtable
        ''' <summary>
        ''' Set by CalculateCommonDateRange, which puts Date.MinValue in both ends when there is no
        ''' common range.
        ''' </summary>
        Private CommonPriceDateRange As New DateRange()

        Public Sub Add(ByVal sysGrpId As Integer, _
            ByVal sysGrpName As String, _
            ByVal instId As Integer, _
            ByVal symb As String, _
            ByVal currency As String, _
            ByVal convRateID As Integer,
            ByVal compression As String, _
            ByVal minutes As Integer, _
            ByVal volType As Integer, _
            ByVal refInstIDS() As Integer, _
            ByVal refSymbols() As String, _
            ByVal refPriceIDs() As Integer, _
            ByVal priceID As Integer)

            Dim pi As New dspPortfolio.PortfolioInstrument(instId, symb, sysGrpId, sysGrpName, currency, convRateID, compression, minutes, volType, refInstIDS, refSymbols, refPriceIDs, priceID)
            ' The first entry for a pair wins. For instrument 12 in group 3 the key is "12~3", and
            ' a later Add with the same pair is ignored.
            If ht.Contains(getHash(pi)) = False Then
                ht.Add(getHash(pi), pi)
                al.Add(pi)
            End If
        End Sub

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            al.CopyTo(array, index)
        End Sub

        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return al.Count
            End Get
        End Property

        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return al.IsSynchronized
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return al.SyncRoot
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return al.GetEnumerator
        End Function

        Default Public ReadOnly Property Item(ByVal i As Integer) As PortfolioInstrument
            Get
                Return CType(al.Item(i), PortfolioInstrument)
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when the pair was never added, since a Hashtable lookup of a missing key
        ''' yields Nothing.
        ''' </summary>
        Public Function GetPortfolioInstrument(ByVal sysGrpId As Integer, ByVal instId As Integer) As PortfolioInstrument
            GetPortfolioInstrument = CType(ht(getHash(instId, sysGrpId)), pmDataSetProviders.dspPortfolio.PortfolioInstrument)
        End Function

        ''' <summary>
        ''' Both overloads must build the key identically, instrument first and group second, or
        ''' lookups would miss entries added through Add.
        ''' </summary>
        Private Function getHash(ByVal instId As Integer, ByVal sysGrpId As Integer) As String
            Return instId.ToString & "~" & sysGrpId.ToString
        End Function

        Private Function getHash(ByVal pi As PortfolioInstrument) As String
            Return pi.InstrumentID.ToString & "~" & pi.SystemGroupId.ToString
        End Function

        ''' <summary>
        ''' Finds the date span in which every non-excluded instrument has price data, by taking the
        ''' latest start and the earliest end across their price records. For spans from day 10 to
        ''' 90 and from day 30 to 120, the result is 30 to 90. An instrument without a price record,
        ''' spans that do not overlap, or no included instruments all leave both ends at
        ''' Date.MinValue.
        ''' </summary>
        Public Sub CalculateCommonDateRange(ByVal bTSInstalled As Boolean, ByVal sTSCustomListPath As String, ByVal sTSUserName As String)

            Dim p As New dspPrice(True, 400, 250)

            CommonPriceDateRange.StartDate = Date.MinValue
            CommonPriceDateRange.EndDate = Date.MinValue

            Dim eStartDate As Date = Date.MinValue
            Dim eEndDate As Date = Date.MaxValue

            For Each pi As dspPortfolio.PortfolioInstrument In Me
                If pi.Excluded = False Then
                    Dim PR As PriceRecord = p.PriceIdByCompression(pi.InstrumentID, pi.Compression, pi.Minutes, pi.VolumeType)
                    If PR.ID = 0 Then
                        CommonPriceDateRange.StartDate = Date.MinValue
                        CommonPriceDateRange.EndDate = Date.MinValue
                        Exit Sub
                    End If
                    If DateTime.Compare(PR.StartDate, eStartDate) > 0 Then eStartDate = PR.StartDate
                    If DateTime.Compare(PR.EndDate, eEndDate) < 0 Then eEndDate = PR.EndDate
                    If DateTime.Compare(eStartDate, eEndDate) > 0 Then
                        CommonPriceDateRange.StartDate = Date.MinValue
                        CommonPriceDateRange.EndDate = Date.MinValue
                        Exit Sub
                    End If
                End If
            Next
            ' Bounds still at MinValue or MaxValue mean that no included instrument was seen.
            If DateTime.Compare(eStartDate, Date.MinValue) = 0 OrElse DateTime.Compare(eEndDate, Date.MaxValue) = 0 Then
                CommonPriceDateRange.StartDate = Date.MinValue
                CommonPriceDateRange.EndDate = Date.MinValue
            Else
                CommonPriceDateRange.EndDate = eEndDate
                CommonPriceDateRange.StartDate = eStartDate
            End If
        End Sub

        Public ReadOnly Property CommonStartDate() As DateTime
            Get
                Return CommonPriceDateRange.StartDate
            End Get
        End Property

        Public ReadOnly Property CommonEndDate() As DateTime
            Get
                Return CommonPriceDateRange.EndDate
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Settings for one instrument within one group. Only Excluded and PriceID can change after
    ''' construction.
    ''' </summary>
    Public Class PortfolioInstrument
        Private mID As Integer
        Private mSymbol As String
        Private mSysGrpId As Integer
        Private mSysGrpName As String
        Private bExcluded As Boolean = False
        Private mCurrency As String = Nothing
        Private mConversionRateID As Integer = 0
        Private mCompression As String = Nothing
        Private mMinutes As Integer = 0
        Private mVolumeType As Integer = 1
        Private mPriceID As Integer = 0
        ''' <summary>
        ''' Set only when reference instrument IDs are given. The three reference arrays are stored
        ''' as passed, not copied.
        ''' </summary>
        Private mRefInstCount As Integer = 0
        Private mRefInstrumentIDs() As Integer = Nothing
        Private mRefInstrumentSymbols() As String = Nothing
        Private mRefInstrumentPriceIDs() As Integer = Nothing
        Sub New(ByVal instid As Integer, _
                ByVal symb As String, _
                ByVal sysGrpId As Integer, _
                ByVal sysGrpName As String, _
                ByVal currency As String, _
                ByVal convRateID As Integer, _
                ByVal compression As String, _
                ByVal minutes As Integer, _
                ByVal volType As Integer, _
                ByVal refInstIDS() As Integer, _
                ByVal refSymbols() As String, _
                ByVal refPriceIDs() As Integer, _
                ByVal priceID As Integer)
            mID = instid
            mSymbol = symb
            mSysGrpId = sysGrpId
            mSysGrpName = sysGrpName
            mCurrency = currency
            mConversionRateID = convRateID
            mCompression = compression
            mMinutes = minutes
            mVolumeType = volType
            If refInstIDS Is Nothing = False Then
                mRefInstCount = refInstIDS.Length
                mRefInstrumentIDs = refInstIDS
                mRefInstrumentSymbols = refSymbols
                mRefInstrumentPriceIDs = refPriceIDs
            End If
            mPriceID = priceID
        End Sub

        Public Property Excluded() As Boolean
            Get
                Return bExcluded
            End Get
            Set(ByVal Value As Boolean)
                bExcluded = Value
            End Set
        End Property


        Public ReadOnly Property Symbol() As String
            Get
                Symbol = mSymbol
            End Get
        End Property

        Public ReadOnly Property InstrumentID() As Integer
            Get
                InstrumentID = mID
            End Get
        End Property

        Public ReadOnly Property SystemGroupName() As String
            Get
                SystemGroupName = mSysGrpName
            End Get
        End Property

        Public ReadOnly Property SystemGroupId() As Integer
            Get
                SystemGroupId = mSysGrpId
            End Get
        End Property

        Public ReadOnly Property Currency() As String
            Get
                Currency = mCurrency
            End Get
        End Property

        Public ReadOnly Property ConversionRateID() As Integer
            Get
                ConversionRateID = mConversionRateID
            End Get
        End Property
        Public ReadOnly Property Compression() As String
            Get
                Return mCompression
            End Get
        End Property
        Public ReadOnly Property Minutes() As Integer
            Get
                Return mMinutes
            End Get
        End Property
        Public ReadOnly Property VolumeType() As Integer
            Get
                Return mVolumeType
            End Get
        End Property
        Public Property PriceID() As Integer
            Get
                Return mPriceID
            End Get
            Set(ByVal Value As Integer)
                mPriceID = Value
            End Set
        End Property

    End Class

#End Region

End Class
