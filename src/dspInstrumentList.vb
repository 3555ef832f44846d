Imports System.IO
Imports System.Text
Imports System.Data.SqlServerCe
Imports System.Windows.Forms
Imports pmEngineWrapper
Imports pmInterface
Imports pmReports
Imports pmResources
Imports pmStruct.pmData
Imports pmError

'''<summary>
'''<para>This class contains all methods for working with the SymbolLists component of the</para>
'''<para>Analytic Edge client</para>
'''</summary>
Public Class dspInstrumentList
    Inherits dspBase
    ''' <summary>
    ''' The list row currently held: ID, name, type, full path, modification time and component ID.
    ''' LoadDetails, InstrumentListByID and InitializeCurrentRecord replace or reset it, and
    ''' DetailId, DetailName and the other detail properties read and write straight through to it.
    ''' </summary>
    Private CurrentRecord As New InstrumentListRecord
    ''' <summary>
    ''' Instruments of the current list in list order, with Nothing standing for no instruments. The
    ''' InstrumentIDs getter and InstrumentsByInstrumentLists treat Nothing and an empty array
    ''' alike, and RemoveInstrument can leave an empty array.
    ''' </summary>
    Private mInstrRecordColl() As InstrumentRecord = Nothing
    ''' <summary>
    ''' Load outcome for the current list's instruments. InstrumentListByID and the loaders reset it
    ''' to Uninitialized first, then SetInstrumentListLoadStatus or a loader's error path sets the
    ''' final value that FormatStatus reports.
    ''' </summary>
    Private mStatus As enumInstrumentListStatus = enumInstrumentListStatus.Uninitialized

    ''' <summary>
    ''' Load states for the current list. Loaded, PartiallyLoaded and LoadFailed come from comparing
    ''' how many symbols a list names with how many became instruments; Uninitialized is the state
    ''' before a loader has finished.
    ''' </summary>
    Public Enum enumInstrumentListStatus
        Uninitialized = 0
        LoadFailed = 1
        Loaded = 2
        PartiallyLoaded = 3
        IsNew = 4
    End Enum

    ''' <summary>
    ''' Fixed type text, passed to DuplicateDetailName by CheckNameForDupe.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Symbol List"
        End Get
    End Property

    ''' <summary>
    ''' Localized display name of the component type; SaveDetails uses the singular form in its
    ''' prompt text.
    ''' </summary>
    Public Overrides Function PrettyType(Optional plural As Boolean = False) As String
        If plural Then
            Return Properties.Resources.DISPLAY_COMPONENT_TYPE_INSTRUMENT_LISTS
        Else
            Return Properties.Resources.DISPLAY_COMPONENT_TYPE_INSTRUMENT_LIST
        End If
    End Function

    Public Overrides Property DetailId() As Integer
        Get
            ' Reads CurrentRecord.ID; -1 marks a record with no database row, which SaveDetails
            ' does not write and Add would insert.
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

    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            ' Runs a count query on every read. It counts all rows in InstrumentList, whatever the
            ' list type, so it can differ from the number of rows DetailList returns.
            Return InstrumentListCount()
        End Get
    End Property

    Public Overrides Property Description() As String
        Get
            ' Lists have no description: the getter always returns an empty string and the setter
            ' discards its value.
            Return String.Empty
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property InstrumentListFullPath As String
        Get
            ' Same value as InstrumentListPath: the full path that InstrumentListByID built from
            ' the stored name and type.
            Return Me.CurrentRecord.FullPath
        End Get
    End Property

    Public ReadOnly Property DataSourceID() As Integer
        Get
            ' ComponentID of the current row; for open data lists it is the number after .ocsl in
            ' the list file's extension, as LoadCustomSymbolLists and CustomListSymbols use it.
            Return Me.CurrentRecord.ComponentID
        End Get
    End Property

    Public ReadOnly Property DataSourceName() As String
        Get
            ' Builds a new dspStrategy on every read and returns the Name of the component whose
            ' ID is DataSourceID.
            Dim theComponents As New dspStrategy
            Return theComponents.ComponentByID(Me.DataSourceID).Name
        End Get
    End Property

    Public ReadOnly Property InstrumentListPath() As String
        Get
            Return Me.CurrentRecord.FullPath
        End Get
    End Property

    Public ReadOnly Property Status() As enumInstrumentListStatus
        Get
            Return mStatus
        End Get
    End Property

    Public Property InstrumentListType() As Integer
        Get
            ' Raw ILType value of the current row; GetFullPathForSymbolList and InstrumentListByID
            ' choose their paths by it.
            Return Me.CurrentRecord.Type
        End Get
        Set(ByVal value As Integer)
            Me.CurrentRecord.Type = value
        End Set
    End Property

    Public ReadOnly Property Instruments() As InstrumentRecord()
        Get
            ' Returns the array held by this object, not a copy, so changes made through it are
            ' seen here as well.
            Return mInstrRecordColl
        End Get
    End Property

    Public Property InstrumentIDs() As Integer()
        Get
            ' Copies the IDs out in list order; both a Nothing and an empty collection give
            ' Nothing, never an empty array.
            If mInstrRecordColl Is Nothing Then Return Nothing
            If mInstrRecordColl.Length = 0 Then Return Nothing
            Dim theCount As Integer = mInstrRecordColl.Length
            Dim theRecords(theCount - 1) As Integer
            For i As Integer = 0 To theCount - 1
                theRecords(i) = mInstrRecordColl(i).ID
            Next
            Return theRecords
        End Get
        Set(ByVal value As Integer())
            ' Nothing or an empty array clears the collection.
            If value Is Nothing Then
                mInstrRecordColl = Nothing
                Exit Property
            End If
            Dim iCount As Integer = value.Length
            If iCount = 0 Then
                mInstrRecordColl = Nothing
                Exit Property
            End If
            ' Rebuilds the collection in the order of value, reusing an already loaded record
            ' whose ID matches and fetching the rest through dspInstrument.InstrumentByID. For
            ' example, with records 5 and 7 loaded and value {7, 9}, record 7 is kept, record 9 is
            ' fetched and record 5 is dropped. A repeated ID in value gives a repeated record.
            Dim oInstruments As New dspInstrument
            Dim theValue(iCount - 1) As InstrumentRecord
            For j As Integer = 0 To iCount - 1
                Dim theInstrumentFound As Boolean = False
                If mInstrRecordColl IsNot Nothing Then
                    For Each theInstrument As InstrumentRecord In mInstrRecordColl
                        If value(j) = theInstrument.ID Then
                            theInstrumentFound = True
                            theValue(j) = theInstrument
                            Exit For
                        End If
                    Next
                End If
                If theInstrumentFound = False Then
                    theValue(j) = oInstruments.InstrumentByID(value(j))
                End If
            Next
            mInstrRecordColl = theValue
        End Set
    End Property

    ''' <summary>
    ''' Builds the summary line for the current list, judging its instruments against the asset
    ''' class the caller treats as primary. The message depends first on mStatus, then on how many
    ''' instruments are and are not of that class, then on whether there is more than one
    ''' instrument.
    ''' </summary>
    Public Function FormatStatus(ByVal thePrimaryAssetClass As Integer) As String
        Dim theStatus As String = Nothing
        Select Case mStatus
            Case enumInstrumentListStatus.Loaded
                ' Instruments of other asset classes are counted and the primary count is the
                ' remainder. With 10 instruments of which 3 are of another class, the non-primary
                ' count is 3 and the primary count is 7, which selects the PARTIAL_2 message
                ' showing 7.
                Dim theNonPrimaryCount As Integer = (From ir In mInstrRecordColl _
                                                      Where ir.AssetClass <> thePrimaryAssetClass).Count
                Dim thePrimaryCount As Integer = mInstrRecordColl.Length - theNonPrimaryCount

                ' With no instrument of the primary class, the error message naming that class is
                ' used, whatever the total count.
                If thePrimaryCount = 0 Then
                    theStatus = String.Format(Properties.Resources.ERROR_STRATEGY_GROUP_NO_SYMBOLS_OF_CLASS, _
                                                    dspConverter.ToAssetClassString(thePrimaryAssetClass))
                ElseIf theNonPrimaryCount > 0 Then
                    If mInstrRecordColl.Length > 1 Then
                        theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_PARTIAL_2, _
                                             thePrimaryCount, _
                                             dspConverter.ToAssetClassString(thePrimaryAssetClass))
                    Else
                        theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_PARTIAL_1, _
                                             thePrimaryCount, _
                                             dspConverter.ToAssetClassString(thePrimaryAssetClass))
                    End If
                Else
                    ' Every instrument is of the primary class, so the message shows the total
                    ' count, with a separate resource for a single instrument.
                    If mInstrRecordColl.Length > 1 Then
                        theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_COUNT, _
                                                mInstrRecordColl.Length)
                    Else
                        theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_COUNT_2, _
                                                mInstrRecordColl.Length)
                    End If
                End If
            Case enumInstrumentListStatus.PartiallyLoaded
                ' A partially loaded list has its own set of messages but counts the same way:
                ' primary instruments are the total minus those of other classes.
                Dim nonPrimarySymbolCount As Integer = (From ir In mInstrRecordColl _
                                                            Where ir.AssetClass <> thePrimaryAssetClass).Count
                Dim primarySymbolCount As Integer = mInstrRecordColl.Length - nonPrimarySymbolCount

                If primarySymbolCount = 0 Then
                    theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_PARTIAL_NO_SYMBOLS, _
                                 dspConverter.ToAssetClassString(thePrimaryAssetClass))
                ElseIf nonPrimarySymbolCount > 0 Then
                    theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_PARTIAL_2, _
                                                primarySymbolCount, _
                                                dspConverter.ToAssetClassString(thePrimaryAssetClass))
                Else
                    If mInstrRecordColl.Length > 1 Then
                        theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_PARTIAL_3, _
                                                mInstrRecordColl.Length)
                    Else
                        theStatus = String.Format(Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_PARTIAL_4, _
                                                mInstrRecordColl.Length)
                    End If
                End If
            ' LoadFailed, Uninitialized and any other state give fixed messages. Uninitialized is
            ' reported as a deferred load, which is the state InstrumentListByID leaves for list
            ' types it does not load.
            Case enumInstrumentListStatus.LoadFailed
                theStatus = Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_LOAD_FAILED
            Case enumInstrumentListStatus.Uninitialized
                theStatus = Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_LOAD_DEFERRED
            Case Else
                theStatus = Properties.Resources.DISPLAY_SG_SUMMARY_STATUS_UNKNOWN
        End Select
        Return theStatus
    End Function

    ''' <summary>
    ''' Finds which system groups reference the list with the given ID and returns that dependency
    ''' data set without deleting anything.
    ''' </summary>
    Public Overloads Function HasDependency(ByVal listid As Integer) As DataSet
        Dim ds As DataSet = Nothing

        ds = CreateDependencyDataset()

        CheckForDependencies(ds, listid)


        Return ds
    End Function

    ''' <summary>
    ''' Deletes an instrument list after gathering its system group dependencies, and an ID below 0
    ''' means the current record. When prompt is True and there is at least one dependency, nothing
    ''' is deleted and the dependency data set is returned for the caller to show. When prompt is
    ''' False, the list is deleted even if dependencies exist.
    ''' </summary>
    Public Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet
        Dim DependencyDS As DataSet = Nothing

        If (ID < 0) Then ID = Me.DetailId
        DependencyDS = CreateDependencyDataset()

        CheckForDependencies(DependencyDS, ID)

        If (Me.GetDependencyCount(DependencyDS) > 0) And prompt = True Then
            Return DependencyDS
        End If

        ' Both delete commands run on the one connection opened here, which the Finally block
        ' closes and disposes whether or not a delete fails.
        Dim Conn As SqlCeConnection = Me.Connection
        Dim Cmd As New SqlCeCommand, CmdInst As New SqlCeCommand

        Dim sSQL As String

        Try
            Conn.Open()

            ' delete group symbol references.
            sSQL = "Delete From SystemGroup_InstrumentList "
            ' The system group links are removed before the list row, so no
            ' SystemGroup_InstrumentList row is left pointing at a deleted list.
            sSQL = sSQL & "Where InstrumentListId=" & ID.ToString & " "
            Cmd = New SqlCeCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()

            sSQL = "Delete From InstrumentList WHERE ID=" & ID.ToString
            CmdInst = New SqlCeCommand(sSQL, Conn)
            CmdInst.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Cmd.Dispose()
            CmdInst.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

        ' After a delete the caller gets the same dependency data set, whose count can be above 0
        ' when prompt was False.
        Return DependencyDS
    End Function

    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        'Used to retrieve values from the CurrentRecord.
        'sColumn - Name of value to return (Case Insensitive)
        'Return: Column Value, Nothing if the column is not found

        Select Case sColumn.ToUpper
            Case "NAME"
                Return CurrentRecord.Name
            Case "MODIFIED"
                Return CurrentRecord.Modified
            Case "TYPE"
                Return CurrentRecord.Type
            ' Matching ignores case, and any name other than NAME, MODIFIED or TYPE, including ID
            ' and unknown names, falls through to here and returns CurrentRecord.ID.
            Case Else
                Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' No column can be set through this method: it changes nothing and always returns False.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        'Used to set values from the CurrentRecord.
        'sColumn - Name of value to set (Case Insensitive)
        'Return: Returns False if the column is not found 
        Return False
    End Function

    ''' <summary>
    ''' Loads the list with the given ID, or the current ID when none is passed, into CurrentRecord
    ''' unless RejectLoadDetails is set. The record is reread only when the ID changes or
    ''' forceReload is True, and in both cases InstrumentListByID also reloads the instruments and
    ''' status. Unless suppressed, the detail loaded event is raised afterwards, even when nothing
    ''' was reread.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        'Used to load the CurrentRecord with values from the database
        If Me.RejectLoadDetails = True Then Exit Sub
        ' With no ID given and DetailId at -1, id stays negative and the method does nothing.
        If id < 0 Then id = Me.DetailId

        If id >= 0 Then
            'reset all old message failure data
            CancelSaveFlag = False

            ' CancelSaveFlag is cleared before the attempt event and checked after it, so a value
            ' set while the event is raised stops the load. The flag is then cleared again so it
            ' does not carry into the next call.
            If Me.DetailId <> id Then
                Me.RaiseLoadDetailAttemptEvent(Me.DetailId, id)
            End If

            If (Me.DetailId <> id) Or (forceReload = True) Then
                'if cancel load was set on this load attempt exit this sub
                If CancelSaveFlag = True Then
                    CancelSaveFlag = False
                    Exit Sub
                End If

                ' InstrumentListByID replaces CurrentRecord, the instrument collection and
                ' mStatus. DetailId is then set to the requested id even when no row was found.
                Me.CurrentRecord = InstrumentListByID(id)
                Me.DetailId = id
                Me.DetailName = Me.CurrentRecord.Name
            End If

            If supressDetailLoadEvent = False Then
                Me.RaiseDetailLoadedEvent(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes CurrentRecord through Add, which inserts or updates depending on whether its ID
    ''' exists, then stamps Modified. Only the list row is written here.
    ''' </summary>
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean
        'Used to Add or Update the current record into the database
        If Me.DetailId = -1 Then
            'there is no current Id so return without saving
            Return True
        End If

        If prompt = True Then
            ' Cancel returns False without saving, and No reloads the stored record with
            ' forceReload and reports success. Any other result, including Yes, falls through to
            ' the save.
            Dim QuestionForm As New pmMessageBoxes.YesNoBox("Save changes to " & Me.PrettyType & " " & Me.DetailName & "?", "Save " & Me.PrettyType & " Changes", "Yes", "No")
            Select Case QuestionForm.ShowDialog()
                Case DialogResult.Yes
                    'Save the changes
                Case DialogResult.Cancel
                    'exit save function without saving or loading previous data
                    Return False
                Case DialogResult.No
                    'don't save but load the original details
                    Me.LoadDetails(, True)
                    Return True
            End Select
        End If

        'otherwise save the details
        Me.DetailId = Me.Add(Me.CurrentRecord)
        ' Add has already set DetailId to the saved ID; Modified is taken from the local clock,
        ' separately from the GetDate value written to the row.
        CurrentRecord.Modified = Now

        Return True
    End Function

    Public Overrides Sub InitializeCurrentRecord()
        'Used to set all values of the CurrentRecord to the default values when initializing a new record

        Me.CurrentRecord.ID = -1
        ' ID -1 keeps SaveDetails from writing the record and makes Add insert a new row. Type,
        ' path, component ID and mStatus keep their previous values, while the instrument
        ' collection is cleared.
        Me.CurrentRecord.Name = ""
        Me.CurrentRecord.Modified = Now
        mInstrRecordColl = Nothing
    End Sub

    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        'Used to check for duplicate names

        'Just check the name as passed and let the exception occur if it exists
        Dim Conn As SqlCeConnection = Me.Connection
        Dim Cmd As New SqlCeCommand
        Dim DatRead As SqlCeDataReader = Nothing
        Try
            Dim sSQL As String = "SELECT * FROM InstrumentList Where Name=@Name"
            Conn.Open()
            Cmd = New SqlCeCommand(sSQL, Conn)
            ' The name is passed as a parameter sized to 100 characters. There is no type filter,
            ' so a name used by a list of any type raises DuplicateDetailName.
            Cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = sName
            DatRead = Cmd.ExecuteReader()
            If DatRead.Read() Then
                Throw New dspExceptions.DuplicateDetailName(Me.Type, sName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If DatRead IsNot Nothing Then
                DatRead.Close()
            End If
            Cmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub

    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        ' Returns the rows selected by InstrumentLists, which filters by list type; an ID above 0
        ' narrows the result to that list.
        Return Me.InstrumentLists(id)
    End Function

    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        ' Returns True when a row with the ID exists. The reader is closed and set to Nothing
        ' inside the Try, so the Finally block closes it only when a failure left it open.
        Dim Conn As SqlCeConnection = Me.Connection
        Dim Found As Boolean = False
        Dim Cmd As New SqlCeCommand
        Dim DataRead As SqlCeDataReader = Nothing
        Try
            Dim SQLStr As String
            SQLStr = "SELECT ID from InstrumentList Where id = " & _
                      Convert.ToString(id)
            Conn.Open()
            Cmd = New SqlCeCommand(SQLStr, Conn)
            DataRead = Cmd.ExecuteReader()
            Found = DataRead.Read()
            DataRead.Close()
            DataRead = Nothing
        Catch ex As Exception
            Throw ex
        Finally
            If (Not DataRead Is Nothing) Then
                DataRead.Close()
            End If
            Cmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

        Return Found
    End Function

    ''' <summary>
    ''' Scans the custom list directory for list files and makes sure each has a row in
    ''' InstrumentList, inserting one when no row of the same type and name exists. It returns one
    ''' table row per file that was matched or inserted, and that row's Modified value is the file's
    ''' own time stamp, not the database value. A missing directory is logged and gives an empty
    ''' table.
    ''' </summary>
    Public Function LoadCustomSymbolLists(Optional isOpenData As Boolean = False) As DataTable
        Dim theFileFilter As String = "*.csl"
        Dim theListType As enumSymbolListType = enumSymbolListType.QuadaRoCustom
        If isOpenData Then
            ' Open data list files carry the component ID after .ocsl in their extension, as
            ' SaveCustomList writes them, so the pattern ends in a wildcard.
            theFileFilter = "*.ocsl*"
            theListType = enumSymbolListType.OpenData
        End If

        Dim theSymbolListTable As DataTable = Me.CreateSymbolListDataTable
        Dim theSymbolListRow As DataRow = Nothing

        'Does TS Custom List directory exist
        If Directory.Exists(dspDirectoryMapper.Instance.TSCustomListDir) Then
            Dim thefiles = Directory.GetFiles(dspDirectoryMapper.Instance.TSCustomListDir, theFileFilter)
            If thefiles.Length > 0 Then
                ' One connection stays open for the whole scan; the lookup command is built once
                ' and only its @Name value changes per file.
                Using Me.Connection
                    Me.Connection.Open()

                    Dim strSql As String = "SELECT ID FROM InstrumentList WHERE ILType=" & CStr(CInt(theListType)) & " and Name=@Name"
                    Dim insertSql As String = "INSERT INTO InstrumentList (Modified,[Name],ILType,ComponentID) VALUES (GetDate(),@Name," & CStr(CInt(theListType)) & ",0)"
                    Using theCommand As New SqlCeCommand(strSql, Me.Connection)
                        theCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 256)
                        'assume that if the symbol list is not in the database create one for it
                        For Each sslFile In thefiles
                            Dim fmodified = FileDateTime(sslFile)
                            ' The list name is the file name without its extension, so Tech.csl
                            ' gives Tech; the lookup also filters on ILType, so only rows of the
                            ' scanned type match.
                            Dim sflName As String = Path.GetFileNameWithoutExtension(sslFile)
                            theCommand.Parameters("@Name").Value = sflName
                            Dim theListID As Integer = -1
                            Dim returnText As Object = Nothing
                            Try
                                returnText = theCommand.ExecuteScalar()
                                ' ExecuteScalar gives Nothing when no row matches, which is the
                                ' cue to insert; the new ID is then read as the largest ID in the
                                ' table.
                                If IsNothing(returnText) Then
                                    'if nothing was found then insert
                                    Using theAddCommand As New SqlCeCommand(insertSql, Me.Connection)
                                        theAddCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 256).Value = sflName
                                        theAddCommand.ExecuteNonQuery()
                                        'Get the new InstrumentList_id from the instruments table
                                        theAddCommand.CommandText = "SELECT Max(ID) as MaxID FROM InstrumentList "
                                        theAddCommand.Parameters.Clear()
                                        returnText = theAddCommand.ExecuteScalar()
                                        If Not IsNothing(returnText) Then
                                            theListID = CInt(returnText)
                                        End If
                                    End Using
                                Else
                                    'store the InstrumentList_Id to return
                                    theListID = CInt(returnText)
                                End If
                            Catch ex As Exception
                                ' A failure for one file is logged and that file is left out of
                                ' the returned table, while the scan goes on with the next file.
                                pmError.PexErrorLog.Write("dspInstrumentList.LoadCustomSymbolLists - exception for " & sflName & " : " & ex.Message)
                                Continue For
                            End Try
                            'populate the _dtSymbolList table
                            theSymbolListRow = theSymbolListTable.NewRow

                            theSymbolListRow.Item("ID") = theListID
                            theSymbolListRow.Item("Name") = sflName
                            theSymbolListRow.Item("Modified") = fmodified
                            theSymbolListRow.Item("ILType") = theListType
                            If isOpenData Then
                                ' The text after the five characters of .ocsl is the component ID:
                                ' Tech.ocsl12 has the extension .ocsl12, so Substring(5) gives 12.
                                theSymbolListRow.Item("ComponentID") = Path.GetExtension(sslFile).Substring(5)
                            End If
                            theSymbolListTable.Rows.Add(theSymbolListRow)

                        Next
                    End Using
                End Using
            End If
        Else
            pmError.PexErrorLog.Write("Error: Quadaro Custom List directory was not found or is inaccessible\n")
        End If
        Return theSymbolListTable
    End Function

    ''' <summary>
    ''' Renames every list row whose name equals oldName, whatever its type; list files on disk are
    ''' left as they are.
    ''' </summary>
    Public Sub RenameList(oldName As String, newName As String)
        Using Me.Connection
            Me.Connection.Open()
            Dim updSql = "UPDATE InstrumentList SET [Name]=@NewName WHERE [Name] = @OldName"
            Using theCommand As New SqlCeCommand(updSql, Me.Connection)
                theCommand.Parameters.AddWithValue("@OldName", oldName)
                theCommand.Parameters.AddWithValue("@NewName", newName)
                theCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the ID of the list with this type and name, or 0 when there is none. Database errors
    ''' are swallowed and also give 0, so a result of 0 does not tell a missing list from a failure.
    ''' </summary>
    Public Function InstrumentListIDByName(ByVal lType As enumSymbolListType, ByVal lName As String) As Integer
        Dim o As Object = Nothing
        Dim strSql As String = String.Empty
        Dim theCommand As SqlCeCommand = Nothing
        Dim result As Integer = 0
        Try
            Me.Connection.Open()
            strSql = "SELECT ID FROM InstrumentList WHERE ILType=" & CInt(lType).ToString & " and Name=@Name"
            theCommand = New SqlCeCommand(strSql, Me.Connection)
            theCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 256)
            theCommand.Parameters(0).Value = lName
            Try
                o = theCommand.ExecuteScalar()
                If Not IsNothing(o) Then
                    result = CInt(o)
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
        Finally
            If theCommand IsNot Nothing Then theCommand.Dispose()
            Me.Connection.Close()
            Me.Connection.Dispose()
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Column layout of the table returned by LoadCustomSymbolLists; ComponentID is filled only for
    ''' open data lists.
    ''' </summary>
    Private Function CreateSymbolListDataTable() As DataTable
        Dim theSymbolTable As New DataTable("InstrumentLists")
        theSymbolTable.Columns.Add("Id", GetType(Integer))
        theSymbolTable.Columns.Add("Name", GetType(String))
        theSymbolTable.Columns.Add("Modified", GetType(Date))
        theSymbolTable.Columns.Add("ILType", GetType(Integer))
        theSymbolTable.Columns.Add("ComponentID", GetType(Integer))
        Return theSymbolTable
    End Function

    Public Function CustomListSymbolsDataTable(ByVal sSymbolList As String, Optional componentId As Integer = -1) As DataTable
        ' Reads a list file into a Symbol and Exchange table. Lines that do not start with a
        ' double quote, such as a header, are skipped. Each data line is split on commas, with the
        ' first field as the symbol and the second as the exchange, or None when there is no
        ' second field. For example, the line "ABC","XYZ" yields ABC and XYZ. A read error is
        ' logged and the rows read before it are returned.
        Dim dtSym As DataTable = Me.CreateSymbolsDataTable()
        Try

            Dim theFileName = Path.Combine(dspDirectoryMapper.Instance.TSCustomListDir, sSymbolList & ".csl")
            ' Only a componentId above 0 selects the .ocsl file, as in CustomListSymbols and
            ' SaveCustomList.
            If componentId > 0 Then
                theFileName = Path.Combine(dspDirectoryMapper.Instance.TSCustomListDir, sSymbolList & ".ocsl" & componentId)
            End If
            Using oStreamReader As StreamReader = File.OpenText(theFileName)
                Dim sLine As String = String.Empty
                Dim Symbol As String = String.Empty
                Dim Exchange As String = String.Empty
                Dim Values() As String = Nothing
                Dim drSym As DataRow = Nothing

                ' Peek returns -1 at the end of the stream, which ends the loop.
                While oStreamReader.Peek <> -1
                    sLine = oStreamReader.ReadLine
                    If sLine.StartsWith("""") Then
                        Values = sLine.Split(","c)
                        Symbol = fieldVal(Values(0))
                        If Values.Length >= 2 Then
                            Exchange = fieldVal(Values(1))
                        Else
                            Exchange = "None"
                        End If
                        'Now we have the values lets populate the datatable
                        drSym = dtSym.NewRow
                        drSym("Symbol") = Symbol
                        drSym("Exchange") = Exchange
                        dtSym.Rows.Add(drSym)
                    End If
                End While
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspInstrumentList.CustomListSymbolsDataTable - File Error: " & ex.Message)
        End Try
        Return dtSym
    End Function

    ''' <summary>
    ''' Builds the list file path the same way as CustomListSymbolsDataTable but returns only the
    ''' symbols. A missing file raises FileNotFoundException, which LoadTSInstruments catches to
    ''' mark the list LoadFailed, and a file with no data lines gives Nothing.
    ''' </summary>
    Public Function CustomListSymbols(ByVal theSymbolListName As String,
                                       Optional ByVal theComponentID As Integer = -1) As List(Of String)

        Dim theFileName As String = Path.Combine(dspDirectoryMapper.Instance().TSCustomListDir,
                                                  theSymbolListName & ".csl")
        If theComponentID > 0 Then
            theFileName = Path.Combine(dspDirectoryMapper.Instance().TSCustomListDir,
                                                  theSymbolListName & ".ocsl" & theComponentID)
        End If
        If Not File.Exists(theFileName) Then Throw New IO.FileNotFoundException
        Return LoadCSL(theFileName)
    End Function

    ''' <summary>
    ''' Same guarded read as CustomListSymbols, for a path the caller has already built.
    ''' </summary>
    Private Function LoadCachedSymbolList(ByVal theSymbolListPath As String) As List(Of String)
        If Not File.Exists(theSymbolListPath) Then Throw New IO.FileNotFoundException
        Return LoadCSL(theSymbolListPath)
    End Function

    ''' <summary>
    ''' Collects the first field of every line that starts with a double quote, in file order, and
    ''' ignores exchanges. It returns Nothing rather than an empty list when there is no such line,
    ''' so callers test for Nothing as well as for a zero count.
    ''' </summary>
    Private Function LoadCSL(ByVal sCSLFileName As String) As List(Of String)
        Dim theSymbols As New List(Of String)()
        Using oStreamReader As StreamReader = File.OpenText(sCSLFileName)
            While oStreamReader.Peek <> -1
                Dim sLine As String = oStreamReader.ReadLine
                If sLine.StartsWith("""") Then
                    Dim Values() As String = sLine.Split(","c)
                    Dim theSymbol As String = fieldVal(Values(0))
                    theSymbols.Add(theSymbol)
                End If
            End While
        End Using
        If theSymbols.Count > 0 Then
            Return theSymbols
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Picks a text encoding by comparing the file's first four bytes with byte order marks, in the
    ''' order checked below, and treats a file with none of them as ASCII. Bytes the file lacks stay
    ''' 0 in the buffer, so a file shorter than four bytes is compared with zeros in those places.
    ''' </summary>
    Private Function GetEncoding(ByVal filename As String) As Encoding
        'read the first 4 bytes from the file
        Dim bom As Byte() = New Byte(3) {}
        Using fileStream As Stream = New FileStream(filename, FileMode.Open, FileAccess.Read)
            fileStream.Read(bom, 0, 4)
        End Using
        'analyze the BOM
        If (bom(0) = &H2B AndAlso bom(1) = &H2F AndAlso bom(2) = &H76) Then
            Return Encoding.UTF7
        ElseIf (bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF) Then
            Return Encoding.UTF8
        ElseIf (bom(0) = &HFF AndAlso bom(1) = &HFE) Then
            Return Encoding.Unicode
            'UTF-16, big-endian
        ElseIf (bom(0) = &HFE AndAlso bom(1) = &HFF) Then
            Return Encoding.BigEndianUnicode
        ElseIf (bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF) Then
            Return Encoding.UTF32
        Else
            Return Encoding.ASCII
        End If
    End Function

    Private Function fieldVal(ByVal sValue As String) As String
        ' Strips surrounding spaces, then every leading and trailing double quote, so  "ABC"
        ' becomes ABC.
        Return sValue.Trim.Trim(""""c)
    End Function

    ''' <summary>
    ''' Column layout shared by CustomListSymbolsDataTable and the rows that SaveCustomList writes
    ''' out.
    ''' </summary>
    Private Function CreateSymbolsDataTable() As DataTable
        Dim theSymbolTable As New DataTable("Symbols")
        theSymbolTable.Columns.Add("Symbol", GetType(String))
        theSymbolTable.Columns.Add("Exchange", GetType(String))
        Return theSymbolTable
    End Function

    ''' <summary>
    ''' Writes a list file in the format the readers here parse: the header resource line, then one
    ''' line per row with the Symbol and Exchange values each wrapped in double quotes and joined by
    ''' a comma. The .csl or .ocsl name is chosen as in CustomListSymbols, and the directory is
    ''' created if needed. An existing file is overwritten, and a Nothing table writes only the
    ''' header.
    ''' </summary>
    Public Sub SaveCustomList(ByVal sSymbolList As String, dtSym As DataTable, Optional componentID As Integer = -1)
        ' Save the symbol list with its symbols.
        If Not (Directory.Exists(dspDirectoryMapper.Instance.TSCustomListDir)) Then
            Directory.CreateDirectory(dspDirectoryMapper.Instance.TSCustomListDir)
        End If
        Dim theFileName = Path.Combine(dspDirectoryMapper.Instance.TSCustomListDir, String.Format("{0}.csl", sSymbolList))
        If componentID > 0 Then
            theFileName = Path.Combine(dspDirectoryMapper.Instance.TSCustomListDir, String.Format("{0}.ocsl{1}", sSymbolList, componentID))
        End If

        Using theFileStream As New FileStream(theFileName, FileMode.Create)
            ' The UTF-8 encoding used here writes a byte order mark at the start of the file,
            ' which File.OpenText in the readers detects.
            Using oStreamWriter = New StreamWriter(theFileStream, System.Text.Encoding.UTF8)
                oStreamWriter.WriteLine(Properties.Resources.DISPLAY_CSL_HEADER)

                If Not dtSym Is Nothing Then
                    Dim qt As String = """"
                    For Each dr As DataRow In dtSym.Rows
                        oStreamWriter.WriteLine(qt & Convert.ToString(dr("Symbol")) & qt & _
                                        "," & qt & Convert.ToString(dr("Exchange")) & qt)
                    Next
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Stores a standard list's kept instruments in the temp cache, in the same quoted
    ''' symbol,exchange format, under the file name from GetCachedSymbolListFile.
    ''' LoadTSStdInstruments reads the file back through LoadCSL for as long as
    ''' IsStandardListInCache accepts it.
    ''' </summary>
    Public Sub SaveCachedList(ByVal iInstrumentListID As Integer, ir As List(Of InstrumentRecord))
        Dim sCacheDir As String = Path.Combine(dspDirectoryMapper.Instance.TempDir, "CSL")
        If Not (Directory.Exists(sCacheDir)) Then Directory.CreateDirectory(sCacheDir)
        Dim theFileName = Me.GetCachedSymbolListFile(iInstrumentListID)
        Using theFileStream As New FileStream(theFileName, FileMode.Create)
            Using oStreamWriter = New StreamWriter(theFileStream, System.Text.Encoding.UTF8)
                oStreamWriter.WriteLine(Properties.Resources.DISPLAY_CSL_HEADER)
                If Not (ir Is Nothing) Then
                    Dim qt As String = """"
                    For Each rec As InstrumentRecord In ir
                        oStreamWriter.WriteLine(qt & rec.Symbol & qt & _
                                                "," & qt & rec.Exchange & qt)
                    Next
                End If
            End Using
        End Using
    End Sub

    Public Function GetFreeFile() As Integer
        ' Always returns 0 and opens no file.
        Return 0
    End Function


    ' Capture all dependencies.
    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, ByVal ID As Integer)
        ' Adds one System Group entry per SystemGroup_InstrumentList row that references the list,
        ' with the group's ID and name taken from the join, then records the total in the data
        ' set's status. Errors are logged with the list ID and rethrown, and DeleteDetailItem
        ' calls this before its Try, so an error here stops any delete.
        Dim DepCount As Integer = 0
        Try
            Dim sSQL As String = "SELECT SystemGroupID, [Name] "
            sSQL &= "FROM SystemGroup_InstrumentList inner join SystemGroup on SystemGroup_InstrumentList.SystemGroupID=SystemGroup.ID "
            sSQL = sSQL & "Where SystemGroup_InstrumentList.InstrumentListId=" & ID.ToString & " "
            Using Conn As SqlCeConnection = Me.Connection
                Conn.Open()
                Using Cmd As New SqlCeCommand(sSQL, Conn)
                    Using DatRead As SqlCeDataReader = Cmd.ExecuteReader
                        While DatRead.Read
                            Dim DependID As Integer = dspBase.GetDBInteger(DatRead, "SystemGroupID")
                            Dim DependName As String = dspBase.GetDBString(DatRead, "Name")
                            Me.AddDependency(DependencyDS, "System Group", DependID, DependName)
                            DepCount = DepCount + 1
                        End While
                    End Using
                End Using
            End Using
            Me.SetDependencyStatus(DependencyDS, DepCount, "Dependencies Detected for Instrument List")
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspInstrumentList.CheckForDependencies(" & ID & ") - Exception: " & ex.Message)
            Throw ex
        End Try
    End Sub

    Private Function InstrumentListCount() As Integer
        ' Counts all rows of InstrumentList and returns 0 only if the query yields no row. Errors
        ' are logged and rethrown, so DetailCount throws as well.
        Dim DetCount As Integer = 0
        Try
            Dim sSQL As String = "SELECT Count([ID]) as DetailCount From InstrumentList"
            Using Conn As SqlCeConnection = Me.Connection
                Conn.Open()
                Using Cmd As New SqlCeCommand
                    Cmd.Connection = Conn
                    Cmd.CommandType = CommandType.Text
                    Cmd.CommandText = sSQL
                    Using DatRead As SqlCeDataReader = Cmd.ExecuteReader
                        If DatRead.Read Then
                            DetCount = dspBase.GetDBInteger(DatRead, "DetailCount")
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspInstrumentList.InstrumentListCount() - Exception: " & ex.Message)
            Throw ex
        End Try
        Return DetCount
    End Function

    ' Retrieve and return instrument lists.
    Private Function InstrumentLists(Optional ByVal id As Integer = -1) As DataSet
        Dim instListDS As DataSet

        Try
            ' Only rows of the custom list type are selected, and an ID above 0 adds an ID filter.
            ' The rows, ordered by name, go into a table named InstrumentLists in a new data set.
            ' Errors are logged with the requested ID and rethrown.
            Dim strSQL As String = "SELECT Id, Name, Modified, ILType,ComponentID FROM InstrumentList WHERE ILType =" & Convert.ToString(pmReports.enumSymbolListTypes.QuadaRoCustom)

            If id > 0 Then
                strSQL = strSQL & " AND Id=" & Convert.ToString(id) & " "
            End If
            strSQL = strSQL & "Order By Name"
            Using Conn As SqlCeConnection = Connection
                Conn.Open()
                Using oCommand As SqlCeCommand = New SqlCeCommand
                    oCommand.Connection = Conn
                    oCommand.CommandType = CommandType.Text
                    oCommand.CommandText = strSQL

                    Dim dsTheResults As New DataSet
                    Using oDataAdapter As New SqlCeDataAdapter
                        oDataAdapter.SelectCommand = oCommand
                        oDataAdapter.Fill(dsTheResults, "InstrumentLists")
                    End Using
                    instListDS = dsTheResults
                End Using
            End Using

        Catch ex As Exception
            pmError.PexErrorLog.Write("dspInstrumentList.InstrumentLists (" & id & ")- exception : " & ex.Message)
            Throw ex
        End Try

        Return instListDS
    End Function

    ''' <summary>
    ''' Merges the instruments of several lists, where each value in the array is a list ID. Each
    ''' list is loaded through InstrumentListByID, which replaces CurrentRecord, the instrument
    ''' collection and the status, so afterwards this object holds the last list in the array. An
    ''' instrument already taken from an earlier list is skipped, so lists {1, 2} and {2, 3} give 1,
    ''' 2, 3, and Nothing is returned when no instruments are found.
    ''' </summary>
    Public Function InstrumentsByInstrumentLists(ByVal theInstrIDList() As Integer) As InstrumentRecord()
        If theInstrIDList Is Nothing Then Return Nothing
        If theInstrIDList.Length = 0 Then Return Nothing
        Dim theInstruments As New List(Of InstrumentRecord)
        For Each theInstrID As Integer In theInstrIDList
            ' The return value is not needed here: the loaded instruments are read from
            ' mInstrRecordColl below.
            Me.InstrumentListByID(theInstrID)
            If mInstrRecordColl Is Nothing Then Continue For
            For ii As Integer = 0 To mInstrRecordColl.Length - 1
                If Not (From ir In theInstruments
                               Where ir.ID = mInstrRecordColl(ii).ID).Any Then
                    theInstruments.Add(mInstrRecordColl(ii))
                End If
            Next
        Next
        If theInstruments.Count = 0 Then Return Nothing
        Return theInstruments.ToArray()
    End Function

    ' Return record for the input ID.
    Public Function InstrumentListByID(ByVal id As Integer) As InstrumentListRecord
        ' The shared state is reset first, so a failed or missing lookup leaves a blank record
        ' with no instruments and Uninitialized status rather than the previous list.
        Me.CurrentRecord = New InstrumentListRecord
        Me.mStatus = enumInstrumentListStatus.Uninitialized
        mInstrRecordColl = Nothing

        Dim sSQL As String = "SELECT * FROM InstrumentList Where Id=" & id

        Try
            Using oConn As SqlCeConnection = Me.Connection
                oConn.Open()
                Using oCmd As SqlCeCommand = New SqlCeCommand(sSQL, oConn)
                    Using oDR As SqlCeDataReader = oCmd.ExecuteReader
                        If oDR.Read Then
                            Me.CurrentRecord.ID = dspBase.GetDBInteger(oDR, "ID")
                            Me.CurrentRecord.Type = dspBase.GetDBInteger(oDR, "ILType")
                            ' Type must already be set, because GetFullPathForSymbolList picks its
                            ' prefix from CurrentRecord.Type. The display name is then the last
                            ' path segment with any trailing parenthesized part removed.
                            Me.CurrentRecord.FullPath = GetFullPathForSymbolList(dspBase.GetDBString(oDR, "Name"))
                            Me.CurrentRecord.Name = GetNameFromFullPath(Me.CurrentRecord.FullPath, Me.CurrentRecord.Type)
                            Me.CurrentRecord.Modified = dspBase.GetDBDate(oDR, "Modified", Nothing)
                            Me.CurrentRecord.ComponentID = dspBase.GetDBInteger(oDR, "ComponentID")
                        End If
                    End Using

                    ' Only the two list types named here load instruments, and both loaders get
                    ' the connection opened above. Any other type keeps the Uninitialized status,
                    ' which FormatStatus shows as a deferred load.
                    Select Case Me.CurrentRecord.Type
                        Case CInt(enumSymbolListTypes.QuadaRoCustom)
                            LoadTSInstruments(oConn, Me.CurrentRecord.Name)
                        Case CInt(enumSymbolListTypes.QuadaRoStandard)
                            LoadTSStdInstruments(oConn, Me.CurrentRecord.ID, Me.CurrentRecord.FullPath, Me.CurrentRecord.Name)
                    End Select
                End Using
            End Using
        Catch ex As Exception
            ' The error is logged and rethrown with its original stack, and the partly filled
            ' record is not returned.
            pmError.PexErrorLog.Write("dspInstrumentList.InstrumentListByID - Exception: " & ex.Message)
            Throw
        End Try

        Return Me.CurrentRecord
    End Function

    ''' <summary>
    ''' For example, custom list "Tech" becomes "/QuadaRo Custom Symbol List/Tech". Standard
    ''' list names are returned as stored, and that value is the path later passed to
    ''' GetSymbolsInList.
    ''' </summary>
    Private Function GetFullPathForSymbolList(ByVal sILName As String) As String
        ' Open data lists get their own fixed prefix in the same way, and every other type falls
        ' through to the final Return.
        If Me.CurrentRecord.Type = dspBase.enumSymbolListTypes.QuadaRoCustom Then
            Return "/QuadaRo Custom Symbol List/" & sILName
        ElseIf Me.CurrentRecord.Type = dspBase.enumSymbolListTypes.OpenData Then
            Return "/Open Data Source Symbol List/" & sILName
        End If
        Return sILName
    End Function

    ''' <summary>
    ''' Takes the text after the last slash and cuts it at the last opening parenthesis, trimming
    ''' spaces, so /Lists/Tech Stocks (120) gives Tech Stocks. A parenthesis in first position is
    ''' kept, because only an index above 0 cuts, and a name without slashes is used whole.
    ''' </summary>
    Private Function GetNameFromFullPath(ByVal sILName As String, ByVal ilType As Integer) As String
        Dim splitPath As String() = sILName.Split("/"c)
        sILName = splitPath(splitPath.Length - 1)

        Dim index As Integer = sILName.LastIndexOf("(")
        If (index > 0) Then
            sILName = sILName.Substring(0, index).Trim()
        End If

        Return sILName
    End Function

    ' Returns instrument group members for the given instrument ID.
    Public Function InstrumentsByID(ByVal id As Integer) As DataSet
        ' Returns list-to-instrument links with instrument names in a table named Instruments,
        ' ordered by instrument name, and an ID of 0 or less returns the links of every list. The
        ' data set is returned from inside the Try, and the Finally block still closes and
        ' disposes the connection before the caller gets it.
        Dim Conn As SqlCeConnection = Me.Connection
        Dim Cmd As New SqlCeCommand
        Dim DatRead As SqlCeDataReader = Nothing

        Try
            Dim sSQL As String = "SELECT InstrumentListID,InstrumentID, Instrument.Name "
            sSQL = sSQL & "FROM InstrumentList_Instrument inner join Instrument on InstrumentList_Instrument.InstrumentID=Instrument.ID "
            If id > 0 Then
                sSQL = sSQL & "Where InstrumentListId = " & id.ToString() & " "
            End If
            sSQL = sSQL & "Order by Instrument.Name"

            Conn.Open()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = sSQL

            Dim oDataSet As New DataSet
            Using oDataAdapter As New SqlCeDataAdapter
                oDataAdapter.SelectCommand = Cmd
                oDataAdapter.Fill(oDataSet, "Instruments")
            End Using
            Return oDataSet


        Catch ex As Exception
            Throw ex

        Finally
            If (Not DatRead Is Nothing) Then
                DatRead.Close()
            End If
            Cmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Function

    ' Add Instrument List.
    Public Function Add(ByVal il As InstrumentListRecord) As Integer
        ' Saves a list row and returns its ID, first looking the row up by il.ID. When no row
        ' exists, a new one is inserted and its ID is read back as the largest ID in the table, or
        ' -2 when that read gives nothing. When a row exists, its name, type and component ID are
        ' updated and its ID is returned. Either way DetailId is set to the result.
        Dim result As Integer = 0

        Dim o As Object = Nothing
        Dim strSql As String = String.Empty
        Dim theCommand As SqlCeCommand = Nothing

        Try
            Me.Connection.Open()
            strSql = "SELECT ID FROM InstrumentList WHERE ID=@instlistID"
            theCommand = New SqlCeCommand(strSql, Me.Connection)
            theCommand.Parameters.Add("@instlistID", SqlDbType.Int).Value = il.ID
            o = theCommand.ExecuteScalar()

            ' The name parameter is added before branching because both the INSERT and the UPDATE
            ' use it; the INSERT has no ID placeholder, so the ID parameter is removed for it.
            theCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 256).Value = il.Name
            If IsNothing(o) Then
                'this is an insert
                theCommand.CommandText = "INSERT INTO InstrumentList (Modified,[Name],ILType,ComponentID) VALUES (GetDate(),@Name,@Type,@ComponentID)"
                theCommand.Parameters.RemoveAt("@instlistID")
                theCommand.Parameters.Add("@Type", SqlDbType.Int, 100).Value = il.Type
                theCommand.Parameters.Add("@ComponentID", SqlDbType.Int).Value = il.ComponentID
                theCommand.ExecuteNonQuery()
                'Get the new InstrumentList_id from the instruments table
                theCommand.CommandText = "SELECT Max(ID) as MaxID FROM InstrumentList "
                ' Parameters are cleared because the Max(ID) query takes none.
                theCommand.Parameters.Clear()
                o = theCommand.ExecuteScalar()
                If IsNothing(o) Then
                    result = -2
                Else
                    result = CInt(o)
                End If
            Else
                'this is an Update
                result = CInt(o)
                strSql = "UPDATE InstrumentList SET Modified = GetDate(),[Name]=@Name,ILType=@Type,ComponentID=@ComponentID "
                strSql &= "WHERE ID = @instlistID"
                theCommand.CommandText = strSql
                theCommand.Parameters.Add("@Type", SqlDbType.Int, 100).Value = il.Type
                theCommand.Parameters.Add("@ComponentID", SqlDbType.Int).Value = il.ComponentID
                theCommand.ExecuteNonQuery()
            End If
            Me.DetailId = result

        Catch ex As Exception
            ' Any failure is rethrown as a new exception whose message starts with Unable to save,
            ' and the original exception survives only as message text.
            Throw New Exception("Unable to save Instrument List Record: " & ex.Message)

        Finally
            'Now dispose of the command
            If (Not IsNothing(theCommand)) Then
                theCommand.Dispose()
                theCommand = Nothing
            End If
            Me.CloseConnection()
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Returns the stored ILType for the ID, or 0 when there is no such row or the query fails;
    ''' failures are logged, not thrown.
    ''' </summary>
    Public Function GetInstrumentListType(ByVal id As Integer) As Integer
        Dim result As Integer
        Try
            Dim SQLStr As String
            SQLStr = "SELECT ILType from InstrumentList Where id = " & _
                                                id.ToString
            Using Conn As SqlCeConnection = Me.Connection
                Conn.Open()

                Using Cmd As New SqlCeCommand(SQLStr, Conn)
                    Dim o As Object = Cmd.ExecuteScalar()
                    If Not IsNothing(o) Then
                        result = CInt(o)
                        Return result
                    End If
                End Using
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspInstrumentList.GetInstrumentListType(" & id & ") - exception: " & ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Updates the type and stamps Modified with the database time. The return value is always 0,
    ''' and errors are rethrown wrapped in the same way as in Add.
    ''' </summary>
    Public Function SetInstrumentListType(ByVal ilID As Integer, ByVal ilType As Integer) As Integer
        Dim result As Integer = 0

        Dim strSql As String = String.Empty
        Dim theCommand As SqlCeCommand = Nothing

        Try
            Me.Connection.Open()
            strSql = "UPDATE InstrumentList SET Modified = GetDate(),ILType=@Type WHERE ID=@instlistID"
            theCommand = New SqlCeCommand(strSql, Me.Connection)
            theCommand.Parameters.Add("@instlistID", SqlDbType.Int).Value = ilID
            theCommand.Parameters.Add("@Type", SqlDbType.Int, 100).Value = ilType
            theCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception("Unable to save Instrument List Record: " & ex.Message)

        Finally
            'Now dispose of the command
            If (Not IsNothing(theCommand)) Then
                theCommand.Dispose()
                theCommand = Nothing
            End If
            Me.CloseConnection()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Checks only the in-memory collection, not the database, and a Nothing collection gives
    ''' False.
    ''' </summary>
    Private Function IsInstrumentInList(ByVal instID As Integer) As Boolean
        If mInstrRecordColl Is Nothing Then Return False
        Dim result = (From rec In mInstrRecordColl
                      Where rec.ID = instID).Any()
        Return result
    End Function

    ''' <summary>
    ''' Public form of IsInstrumentInList for the current in-memory list.
    ''' </summary>
    Public Function HasInstrument(ByVal instID As Integer) As Boolean
        If (Me.IsInstrumentInList(instID) = True) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub SetHasInstrument(ByVal instID As Integer, ByVal Value As Boolean)
        'we will not deal with changes here or push the changes to the status strip 
        ' almost all the report component stuff happens in the setup screen for baskets
        If Value = True Then
            ' True adds the instrument if it is absent and False removes it if it is present; this
            ' method writes nothing to the database.
            Me.AddInstrument(instID)
        Else
            Me.RemoveInstrument(instID)
        End If
    End Sub

    ''' <summary>
    ''' IDs of 0 or less are ignored. The filtered copy replaces the array, so removing the last
    ''' instrument leaves an empty array rather than Nothing, which the InstrumentIDs getter still
    ''' reports as Nothing.
    ''' </summary>
    Private Sub RemoveInstrument(ByVal instID As Integer)
        If instID <= 0 Then Exit Sub
        If Me.IsInstrumentInList(instID) = True Then
            mInstrRecordColl = (From r In mInstrRecordColl Where r.ID <> instID).ToArray
        End If
    End Sub

    ''' <summary>
    ''' Appends one record loaded through dspInstrument.InstrumentByID, and ignores IDs of 0 or less
    ''' and IDs already present.
    ''' </summary>
    Private Sub AddInstrument(ByVal instID As Integer)
        If instID <= 0 Then Exit Sub


        If Me.IsInstrumentInList(instID) = False Then
            Dim instrumentsDs As New dspInstrument()

            If mInstrRecordColl Is Nothing Then
                ReDim mInstrRecordColl(0)
            Else
                ' ReDim takes an upper bound, so passing the current length adds exactly one slot:
                ' 3 elements become 4 and the new record goes to index 3.
                ReDim Preserve mInstrRecordColl(mInstrRecordColl.Length)

            End If
            mInstrRecordColl(mInstrRecordColl.Length - 1) = instrumentsDs.InstrumentByID(instID)

        End If
    End Sub

    ''' <summary>
    ''' Resolves a symbol to an instrument record, first from the local instrument store and, if
    ''' that lookup fails or gives a blank symbol, from the market data provider. A record fetched
    ''' remotely has its investment type set and is added to the local store, so a later call finds
    ''' it locally. An ID of 0 or less from that add raises an exception, and remote failures are
    ''' rethrown. A symbol that is still blank at the end raises KeyNotFoundException carrying the
    ''' requested symbol.
    ''' </summary>
    Public Shared Function GetQuote(ByVal theSymbol As String) As InstrumentRecord
        Dim theInstrumentManager As New dspInstrument
        Dim theQuote As InstrumentRecord = New InstrumentRecord
        Try
            ' Errors from the local lookup are ignored, and the empty record created above then
            ' sends the code to the remote lookup.
            theQuote = theInstrumentManager.GetInstrumentBySymbol(theSymbol, CType(enumSymbolListTypes.QuadaRoCustom, Integer))
        Catch ex As Exception
        End Try
        If IsNothing(theQuote) Or String.IsNullOrWhiteSpace(theQuote.Symbol) Then
            Try
                theQuote = dspMarketDataProvider.Instance.GetInstrumentRecord(theSymbol)
                theInstrumentManager.SetInvestmentType(theQuote)

                Dim theInstrumentId = theInstrumentManager.Add(theQuote)
                If theInstrumentId <= 0 Then
                    Throw New Exception("Cache operation failed, new instrument id is not set.")
                End If
                theQuote.ID = theInstrumentId
            Catch ex As Exception
                Throw
            End Try

        End If

        If String.IsNullOrEmpty(theQuote.Symbol) Then
            Throw New KeyNotFoundException(theSymbol)
        End If

        Return theQuote
    End Function

    ''' <summary>
    ''' Loads a custom list's symbols from its .csl file and turns each into an instrument through
    ''' GetQuote. A symbol is kept when its category is defined, when it has a margin above 0 and a
    ''' symbol root, or when bLoadAllTSSymbols is set; others are logged and dropped, and a symbol
    ''' whose lookup throws is logged and skipped. Progress goes out through RaiseSymbolAdded, from
    ''' 0 of 100 at the start to 100 of 100 in the Finally block.
    ''' </summary>
    Private Sub LoadTSInstruments(ByVal Conn As SqlCeConnection, ByVal sInstrumentListName As String)
        Dim theInstrumentList As New System.Collections.Generic.List(Of InstrumentRecord)
        Dim oInstruments As New dspInstrument
        mInstrRecordColl = Nothing
        mStatus = enumInstrumentListStatus.Uninitialized
        Dim thePartialSymbolList As New List(Of InstrumentRecord)
        Me.RaiseSymbolAdded(0, 100, sInstrumentListName)
        Try
            Dim theSymbolCount As Integer = 0

            ' A missing file throws FileNotFoundException, which is caught below. A file without
            ' data lines gives Nothing and ends as LoadFailed, so an empty custom list does not
            ' reach Loaded on this path.
            Dim theSymbolList = CustomListSymbols(sInstrumentListName)
            If Not IsNothing(theSymbolList) AndAlso theSymbolList.Count > 0 Then
                For Each theSymbol In theSymbolList
                    Try
                        Dim theInstrument = GetQuote(theSymbol)

                        If theInstrument.InstrumentCategory <> enumInstrumentCategory.UNDEFINED OrElse
                           (theInstrument.Margin > 0 AndAlso Not String.IsNullOrEmpty(theInstrument.SymbolRoot)) OrElse
                           bLoadAllTSSymbols Then
                            Me.RaiseSymbolAdded(theSymbolCount, theSymbolList.Count, sInstrumentListName)
                            thePartialSymbolList.Add(theInstrument)
                        Else
                            pmError.PexErrorLog.Write(" - Future missing margin, Ignoring " & theInstrument.Symbol)
                        End If
                    Catch e As Exception
                        PexErrorLog.Write("Symbol not added to symbol list " & theSymbol)
                        PexErrorLog.Write(e)
                    End Try
                    ' The counter advances for every symbol, kept or not, so the progress position
                    ' keeps pace with the file even when symbols are dropped.
                    theSymbolCount += 1
                Next
                If thePartialSymbolList.Count > 0 Then
                    mInstrRecordColl = thePartialSymbolList.ToArray()
                End If
                ' The number of symbols in the file is compared with the number kept: 10 symbols
                ' with 8 kept gives PartiallyLoaded, and 0 kept gives LoadFailed with the
                ' collection left Nothing.
                SetInstrumentListLoadStatus(theSymbolList.Count, thePartialSymbolList.Count)
            Else
                pmError.PexErrorLog.Write("Instrument List could not be read")
                mStatus = enumInstrumentListStatus.LoadFailed
            End If
        Catch ex As IO.FileNotFoundException
            pmError.PexErrorLog.Write("dspInstrumentList.LoadTSInstruments - Custom symbol list not found - " & sInstrumentListName)
            mStatus = enumInstrumentListStatus.LoadFailed
        Catch ex As dspNotAuthorized
            'user is offline
            pmError.PexErrorLog.Write("dspinstrument.LoadTSInstruments - user is offline. Can't access remote server")
            ' This more specific catch must stay before the general one, which would otherwise
            ' take the exception first; both paths end in LoadFailed, with different log text.
            mStatus = enumInstrumentListStatus.LoadFailed
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspInstrumentList.LoadTSInstruments - data access exception : " & ex.Message)
            mStatus = enumInstrumentListStatus.LoadFailed
        Finally
            Me.RaiseSymbolAdded(100, 100, sInstrumentListName)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a standard list either from its temp cache file, when IsStandardListInCache accepts
    ''' that file, or from the market data provider by full path, in which case the kept instruments
    ''' are written back to the cache. Symbols are resolved through GetQuote and kept or dropped
    ''' much as in LoadTSInstruments, with the same progress events and status rules.
    ''' </summary>
    Private Sub LoadTSStdInstruments(ByVal Conn As SqlCeConnection, ByVal iInstrumentListID As Integer,
                                     ByVal sInstrumentFullPath As String, ByVal sInstrumentListName As String)
        Dim theInstrumentList As New System.Collections.Generic.List(Of InstrumentRecord)
        Dim theSymbolListMap As New Dictionary(Of String, Integer)()
        Dim oInstruments As New dspInstrument
        Dim theSymbolCount As Integer = 0
        mInstrRecordColl = Nothing
        mStatus = enumInstrumentListStatus.Uninitialized
        Try
            Me.RaiseSymbolAdded(0, 100, sInstrumentListName)
            ' With bLoadAllTSSymbols set, IsStandardListInCache deletes the cache file and returns
            ' False, so the list is fetched again from the provider.
            If IsStandardListInCache(iInstrumentListID) Then
                Dim theFilePath = GetCachedSymbolListFile(iInstrumentListID)
                Dim theSymbolList = LoadCSL(theFilePath)
                If Not IsNothing(theSymbolList) AndAlso theSymbolList.Count > 0 Then
                    For Each theSymbol In theSymbolList
                        Try
                            Dim theInstrument = GetQuote(theSymbol)

                            If theInstrument.InstrumentCategory <> enumInstrumentCategory.UNDEFINED OrElse
                               (theInstrument.Margin > 0 AndAlso Not String.IsNullOrEmpty(theInstrument.SymbolRoot)) OrElse
                               bLoadAllTSSymbols Then
                                Me.RaiseSymbolAdded(theSymbolCount, theSymbolList.Count, sInstrumentListName)
                                theInstrumentList.Add(theInstrument)
                            Else
                                pmError.PexErrorLog.Write(" - Future missing margin, Ignoring " & theInstrument.Symbol)
                            End If
                        Catch e As Exception
                            PexErrorLog.Write("Symbol not added to symbol list " & theSymbol)
                            PexErrorLog.Write(e)
                        End Try
                        theSymbolCount += 1
                    Next
                    If theInstrumentList.Count > 0 Then
                        mInstrRecordColl = theInstrumentList.ToArray()
                    End If
                    SetInstrumentListLoadStatus(theSymbolList.Count, theInstrumentList.Count)
                Else
                    pmError.PexErrorLog.Write(String.Format("Instrument List could not be read Path:{0}", theFilePath))
                    mStatus = enumInstrumentListStatus.LoadFailed
                End If
            Else
                ' The provider is given the full path, which for a standard list is the stored
                ' name, and each returned item supplies its Symbol to GetQuote.
                Dim theSymbolList = dspMarketDataProvider.Instance.GetSymbolsInList(sInstrumentFullPath)
                If Not IsNothing(theSymbolList) AndAlso theSymbolList.Count > 0 Then
                    For Each theSymbol In theSymbolList
                        Try
                            Dim theInstrument = GetQuote(theSymbol.Symbol)
                            If theInstrument.InstrumentCategory <> enumInstrumentCategory.UNDEFINED OrElse
                               (theInstrument.Margin > 0 AndAlso Not String.IsNullOrEmpty(theInstrument.SymbolRoot)) Then
                                Me.RaiseSymbolAdded(theSymbolCount, theSymbolList.Count, sInstrumentListName)
                                theInstrumentList.Add(theInstrument)
                            Else
                                pmError.PexErrorLog.Write(" - Future missing margin, Ignoring " & theInstrument.Symbol)
                            End If
                        Catch e As Exception
                            PexErrorLog.Write("Symbol not added to symbol list " & theSymbol.Symbol)
                            PexErrorLog.Write(e)
                        End Try
                        theSymbolCount += 1
                    Next
                    If theInstrumentList.Count > 0 Then
                        mInstrRecordColl = theInstrumentList.ToArray()
                    End If
                    ' The cache file is named after CurrentRecord.ID, which InstrumentListByID set
                    ' to this same list's ID before calling, and it holds only the kept
                    ' instruments.
                    SaveCachedList(Me.CurrentRecord.ID, theInstrumentList)
                    SetInstrumentListLoadStatus(theSymbolList.Count, theInstrumentList.Count)
                Else
                    pmError.PexErrorLog.Write("Instrument List could not be read")
                    mStatus = enumInstrumentListStatus.LoadFailed
                End If
            End If
        Catch ex As dspNotAuthorized
            'user is offline
            pmError.PexErrorLog.Write("dspinstrument.LoadTSStdInstruments - user is offline. Can't access remote server")
            mStatus = enumInstrumentListStatus.LoadFailed
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspInstrumentList.LoadTSStdInstruments - data access exception : " & ex.Message)
            mStatus = enumInstrumentListStatus.LoadFailed
        Finally
            Me.RaiseSymbolAdded(100, 100, sInstrumentListName)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a cached standard list may be used, creating the cache directory if needed.
    ''' A missing file gives False. An existing file is deleted and False returned when
    ''' bLoadAllTSSymbols is set or when it was last written in an earlier calendar month.
    ''' </summary>
    Private Function IsStandardListInCache(ByVal iInstListID As Integer) As Boolean
        Dim sCacheDir As String = Path.Combine(dspDirectoryMapper.Instance.TempDir, "CSL")
        If Not (Directory.Exists(sCacheDir)) Then Directory.CreateDirectory(sCacheDir)
        Dim theFileName = GetCachedSymbolListFile(iInstListID)
        Dim theFileInfo As New IO.FileInfo(theFileName)
        If Not theFileInfo.Exists Then
            Return False
        Else
            If bLoadAllTSSymbols Then
                theFileInfo.Delete()
                Return False
            End If

            ' DateDiff with Month counts month boundaries, not elapsed days: a file written on the
            ' 31st of one month is discarded a day later, while one written on the 1st is kept
            ' until the next month starts.
            If DateDiff(DateInterval.Month, theFileInfo.LastWriteTime, Now) > 0 Then
                theFileInfo.Delete()
                Return False
            End If
            Return True
        End If

    End Function

    Private Function GetCachedSymbolListFile(ByVal iInstListID As Integer) As String
        ' For list ID 42 this gives StdList42.csl in the CSL folder under the temp directory, the
        ' same path SaveCachedList writes.
        Return Path.Combine(dspDirectoryMapper.Instance.TempDir, "CSL", String.Format("StdList{0}.csl", iInstListID))
    End Function

    ''' <summary>
    ''' Compares the symbol count of the list with the number of instruments kept: 5 of 5 gives
    ''' Loaded, 2 of 5 gives PartiallyLoaded and 0 of 5 gives LoadFailed, while a list with no
    ''' symbols at all counts as Loaded.
    ''' </summary>
    Private Sub SetInstrumentListLoadStatus(ByVal theExpectedInstrCount As Integer, ByVal theActualInstrCount As Integer)

        If theActualInstrCount > 0 Then
            If theActualInstrCount = theExpectedInstrCount Then
                Me.mStatus = enumInstrumentListStatus.Loaded
            Else
                Me.mStatus = enumInstrumentListStatus.PartiallyLoaded
            End If
        Else
            If theExpectedInstrCount > 0 Then
                pmError.PexErrorLog.Write("  SymbolListStatus set to LoadFailed (None of the referenced symbol could be loaded)")
                Me.mStatus = enumInstrumentListStatus.LoadFailed
            Else
                pmError.PexErrorLog.Write("  SymbolListStatus set to Loaded (No Symbols in the List)")
                Me.mStatus = enumInstrumentListStatus.Loaded
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads an open data list from the .ocsl file named by CurrentRecord.ComponentID. Each symbol
    ''' is looked up locally on the given connection; when that record has no symbol, it is fetched
    ''' through the open data API for the component and converted, and symbols found neither way are
    ''' skipped. The result is True only when at least one instrument came from the API. This method
    ''' does not set mStatus.
    ''' </summary>
    Private Function LoadOpenDataInstruments(ByVal Conn As SqlCeConnection, ByVal sInstrumentListName As String) As Boolean
        Dim LoadOpenData As Boolean = False
        ' A missing list file raises FileNotFoundException here, before the Try, so the caller
        ' receives it.
        Dim theSymbolList = CustomListSymbols(sInstrumentListName, Me.CurrentRecord.ComponentID)

        mInstrRecordColl = Nothing
        If theSymbolList Is Nothing Then Return LoadOpenData
        Dim theInstrumentCollection As New List(Of InstrumentRecord)
        Dim m_Instrument As New dspInstrument
        Try
            For Each theSymbol As String In theSymbolList
                Dim theInstrument = m_Instrument.InstrumentBySymbol(Conn, theSymbol, Me.CurrentRecord.ComponentID)
                If theInstrument.Symbol Is Nothing Then
                    Dim OpenDataAPI = dspOpenDataManager.GetOpenDataAPI(Me.CurrentRecord.ComponentID)
                    theInstrument = ConvertInstrumentRecord(OpenDataAPI.RetrieveInstrumentRecord(theSymbol), OpenDataAPI.Name, Me.CurrentRecord.ComponentID)
                    If theInstrument.Symbol IsNot Nothing Then
                        m_Instrument.SetInvestmentType(theInstrument)
                        LoadOpenData = True
                    End If
                End If
                If theInstrument.Symbol IsNot Nothing Then
                    theInstrumentCollection.Add(theInstrument)
                End If
            Next
            If theInstrumentCollection.Count > 0 Then
                mInstrRecordColl = theInstrumentCollection.ToArray()
            Else
                mInstrRecordColl = Nothing
            End If
        Catch ex As Exception
            ' An error ends the loop. The collection stays Nothing, since it is only assigned
            ' after the loop, and the flag gathered so far is returned.
            pmError.PexErrorLog.Write("dspInstrumentList.LoadOpenDataInstruments - data access exception : " & ex.Message)
        End Try
        Return LoadOpenData
    End Function

    ''' <summary>
    ''' Loads the instruments linked to a list in InstrumentList_Instrument whose price source is
    ''' enabled, ordered by instrument name. Their IDs are joined into a comma-separated string such
    ''' as 4,9,12 and passed to dspInstrument.InstrumentsByIDList, and no matching rows leave the
    ''' collection Nothing. The caller's connection is used and left open.
    ''' </summary>
    Private Sub LoadPMInstruments(ByVal Conn As SqlCeConnection, ByVal iInstrumentListID As Integer)
        Dim Cmd As SqlCeCommand = Nothing
        Dim DatRead As SqlCeDataReader = Nothing
        Dim instr As String = ""

        Try
            Dim sSQL As String = "SELECT Instrument.ID "
            sSQL &= "FROM InstrumentList_Instrument inner join Instrument on InstrumentList_Instrument.InstrumentID=Instrument.ID "
            sSQL &= "INNER JOIN PriceSources on PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.SourceEnabled=1 "
            sSQL = sSQL & "Where InstrumentList_Instrument.InstrumentListId = " & Convert.ToString(iInstrumentListID) & " "
            sSQL = sSQL & "Order by Instrument.Name"

            Cmd = New SqlCeCommand(sSQL, Conn)
            DatRead = Cmd.ExecuteReader

            Dim InstrID As Integer = 0
            ' The first ID starts the string and each later one is appended after a comma, so no
            ' leading or trailing comma appears.
            If DatRead.Read Then
                InstrID = dspBase.GetDBInteger(DatRead, "ID")

                instr = InstrID.ToString()

                Do While DatRead.Read
                    InstrID = dspBase.GetDBInteger(DatRead, "ID")
                    instr &= "," & Convert.ToString(InstrID)
                Loop
            End If

            DatRead.Close()
            DatRead = Nothing

        Catch ex As Exception
            Throw ex

        Finally
            If (Not DatRead Is Nothing) Then
                DatRead.Close()
            End If

            Cmd.Dispose()
        End Try

        If instr.Length > 0 Then
            Dim oIstr As New dspInstrument
            mInstrRecordColl = oIstr.InstrumentsByIDList(instr)
        Else
            mInstrRecordColl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Replaces the stored links of a list with the current collection: every
    ''' InstrumentList_Instrument row for the list is deleted, then one row is inserted per
    ''' instrument, and a Nothing collection leaves the list with no links. The delete uses
    ''' InstrumentListId but the inserts use DetailId, so the two must be equal when this is called.
    ''' The caller's connection is used and left open.
    ''' </summary>
    Private Sub SaveInstruments(ByVal Conn As SqlCeConnection, ByVal InstrumentListId As Integer)
        Dim sSQL As String, Cmd As New SqlCeCommand

        Try
            sSQL = "DELETE FROM InstrumentList_Instrument Where InstrumentListId=" & InstrumentListId.ToString
            Cmd = New SqlCeCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex

        Finally
            Cmd.Dispose()
        End Try
        If Not mInstrRecordColl Is Nothing Then
            Dim CmdAdd As New SqlCeCommand

            Try
                For i As Integer = 0 To mInstrRecordColl.Length - 1
                    sSQL = "INSERT INTO InstrumentList_Instrument (InstrumentListID, InstrumentID) VALUES (" & Me.DetailId.ToString & "," & mInstrRecordColl(i).ID.ToString & ")"
                    CmdAdd = New SqlCeCommand(sSQL, Conn)
                    CmdAdd.ExecuteNonQuery()
                Next
            Catch ex As Exception
                Throw ex
            Finally
                CmdAdd.Dispose()
            End Try
        End If
    End Sub

    ' Return a dictionary of all instrument list IDs and related names.
    Public Function SymbolLists() As Dictionary(Of Integer, String)
        ' Covers every list type, ordered by name. Dictionary.Add throws if an ID repeats, and any
        ' error is logged and rethrown.
        Dim Conn As SqlCeConnection = Me.Connection
        Dim Cmd As New SqlCeCommand
        Dim DatRead As SqlCeDataReader = Nothing
        Dim dic As New Dictionary(Of Integer, String)
        Try


            Dim sSQL As String = "SELECT [ID],[Name],Modified FROM InstrumentList Order by [Name]"
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = sSQL

            Conn.Open()

            Cmd = New SqlCeCommand(sSQL, Conn)
            DatRead = Cmd.ExecuteReader


            Dim ID As Integer = 0
            Dim strName As String = ""

            While DatRead.Read


                ID = dspBase.GetDBInteger(DatRead, "ID")
                strName = dspBase.GetDBString(DatRead, "Name")

                dic.Add(ID, strName)

            End While


        Catch ex As Exception
            pmError.PexErrorLog.Write("dspinstrumentList.SymbolLists - SELECT failed : " & ex.Message)
            Throw ex

        Finally
            If (Not DatRead Is Nothing) Then
                DatRead.Close()
            End If
            Cmd.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try

        Return dic

    End Function

    ' return a string array of the Symbol used in Aggregation
    Public Function SymbolListSymbols(ByVal InstrumentListID As Integer) As String()
        ' Loads the list through InstrumentListByID, which replaces this object's current record,
        ' instruments and status, then returns the symbols in collection order. Nothing is
        ' returned when the list has no instruments or could not be loaded.
        Me.InstrumentListByID(InstrumentListID)
        If (Not mInstrRecordColl Is Nothing) Then
            Dim lst As New List(Of String)(mInstrRecordColl.Length)
            Dim ar() As String
            Try
                If Not mInstrRecordColl Is Nothing Then
                    For Each s As InstrumentRecord In mInstrRecordColl
                        lst.Add(s.Symbol)
                    Next
                End If

            Catch ex As Exception
                pmError.PexErrorLog.Write("dspinstrumentList.SymbolListSymbols : " & ex.Message)
                Throw ex
            End Try

            ar = lst.ToArray

            Return ar

        Else
            Return Nothing

        End If
    End Function

End Class 'dspInstrumentList
