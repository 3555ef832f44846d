' Manages strategy records in a SQL Server Compact database, keeping one current strategy and its
' parameter array in memory for the dspBase editing layer. LoadDetails reaches LoadStrategyByID,
' which reads the Strategy row joined to its Component and then its parameters on the same
' connection. SaveDetails passes the record to Add, which inserts or updates the row and rewrites
' all parameters through SaveParameters. DeleteDetailItem removes dependent strategy instances,
' then parameter rows, then the strategy row. Component rows are also read, saved and deleted
' here, and component assemblies are loaded by reflection to read their display names.
Option Explicit On

Imports System.Collections.Generic
Imports pmStruct.pmData
Imports pmEngineWrapper
Imports pmError
Imports pmError.PexErrorLog
Imports System.Data.SqlServerCe
Imports pmResources.Properties.Resources


'**********************************************************************************************
'dspStrategy     Class
'
'   Strategy related data methods
'
'**********************************************************************************************
Public Class dspStrategy
    Inherits dspBase

    '********************************************************************************
    ' Strategy Methods
    '********************************************************************************

    Private CurrentRecord As StrategyRecord = Nothing
    ''' <summary>
    ''' Parameter array of the current strategy; Nothing means no parameters. LoadParameters
    ''' rebuilds it from the Strategy_Parameter rows, SetStrategy replaces it with the caller's
    ''' array and InitializeCurrentRecord clears it. SaveParameters writes it back after deleting
    ''' the stored rows, so whatever is here when Add runs becomes the full parameter set in the
    ''' database.
    ''' </summary>
    Private Parms As ParameterRecord() = Nothing            'parms is an array of ParameterRecords

    Public Sub New()
        MyBase.New()
        ' Gives a new instance the default Type "EasyLanguage" through the override below, so
        ' Description, StrategyText and Add treat a record that has not been loaded as an
        ' EasyLanguage strategy.
        PerformDataSetInit()
    End Sub

    Public ReadOnly Property Strategy() As StrategyRecord
        Get
            Return CurrentRecord
        End Get
    End Property
    ''' <summary>
    ''' Returns the array itself rather than a copy, so changes a caller makes to its elements are
    ''' what SaveParameters later stores.
    ''' </summary>
    Public ReadOnly Property Parameters() As ParameterRecord()
        Get
            Return Parms
        End Get
    End Property
    ''' <summary>
    ''' Fills a data set with a table named "Strategies" holding ID, name, modification time,
    ''' version and source text for rows whose Type column is 2, sorted by name. Unlike StrategyList
    ''' it joins no Component data and adds no translated type column.
    ''' </summary>
    Public Function ELStrategyList() As DataSet
        Dim cn As SqlCeConnection = Connection()
        Try
            Dim adp As SqlCeDataAdapter
            Dim cmd As New SqlCeCommand
            Dim strSQL As String

            strSQL = "SELECT Strategy.[ID] as ID,Strategy.[Name],Strategy.Modified, "
            strSQL = strSQL & "Strategy.Version, Strategy.EasyLanguage "
            strSQL = strSQL & "FROM Strategy "
            strSQL = strSQL & "Where [Type] = 2 "
            strSQL = strSQL & "Order by [Name]"
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            ' Opened here and always closed and disposed in the Finally block, whether the fill
            ' succeeds or throws.
            cn.Open()

            Dim dsData As New DataSet
            adp = New SqlCeDataAdapter
            adp.SelectCommand = cmd
            adp.Fill(dsData, "Strategies")

            Return dsData

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function
    '********************************************************************************
    ' dspBase methods
    '********************************************************************************
    '   Type                            Property, Overrides dspBase.Type
    '   PrettyType                      Property, Overrides dspBase.PrettyType
    '   DetailId                        Property, Overrides dspBase.DetailId
    '   DetailName                      Property, Overrides dspBase.DetailName
    '   PerformDataSetInit              Method, Overridable Overloads dspBase.PerformDataSetInit
    '   LoadDetails()                   Method, Overridable Overloads dspBase.LoadDetails
    '   SaveDetails()                   Method, Overridable Overloads dspBase.SaveDetails
    '   InitializeCurrentRecord         Method, Overridable Overloads dspBase.InitializeCurrentRecord
    '   CheckNameForDupe                Method, Overridable Overloads dspBase.CheckNameForDupe
    '   DetailList                      Method, Overridable Overloads dspBase.DetailList
    '   DetailCount                     Method, Overridable Overloads dspBase.detailCount
    '   DetailExists                    Method, Overridable Overloads dspBase.DetailExists
    '
    '   GetInfoValue                    Method, Overrides dspBase.GetInfoValue
    '   SetInfoValue                    Method, Overrides dspBase.SetInfoValue

    '   DeleteDetailItem                Method, Overridable Overloads dspBase.DeleteDetailItem

    '=================================================================================
    '   Type (property, Read Only)
    '       Returns 'Strategy' - string that identifies data being handled by this
    '       dataprovider sub-class
    '---------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Type() As String
        Get
            ' This text is passed into DetailNotFoundException and DuplicateDetailName below, so
            ' it identifies strategies in those errors.
            Return "Strategy"
        End Get
    End Property
    '===================================================================================
    '   PrettyType             (property, Read Only)
    '       Returns 'Strategies' - string that can be used in labels
    '-----------------------------------------------------------------------------------
    Public Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String

        ' Picks the plural or singular display label from the resource strings; SaveDetails uses
        ' the singular form in its save prompt and title.
        If plural Then
            Return DISPLAY_COMPONENT_TYPE_STRATEGIES
        Else
            Return DISPLAY_COMPONENT_TYPE_STRATEGY
        End If

    End Function
    '========================================================================
    '   DeleteDetailItem
    '       Checks for dependencies, returns dependency DSet if there are 
    '           dependencies and prompt=True,.
    '       If no dependencies, deletes the associated strategy instances,
    '       the Strategy_Parameter records and the Strategy record
    '------------------------------------------------------------------------
    Public Overrides Function DeleteDetailItem( _
      Optional ByVal prompt As Boolean = True, _
      Optional ByVal ID As Integer = -1) As DataSet

        Dim DependencyDS As DataSet = Nothing

        ' An ID of 0 is refused outright and Nothing is returned, so the caller gets no dependency
        ' data set and nothing is deleted.
        If ID = 0 Then  'should never be 0, but if it is, then don't delete
            Return Nothing
        End If

        ' Any negative ID, including the default -1, means the strategy currently loaded.
        If ID < 0 Then  'default is to delete the current detail item if ID is not specified
            ID = DetailId
        End If

        'CheckForDependencies
        DependencyDS = CreateDependencyDataset()
        ' Fills the data set with one entry per joined row of strategy instance and system group
        ' for this strategy, whether or not the instance belongs to a group.
        CheckForDependencies(DependencyDS, ID)

        ' Dependencies stop the delete only when the caller asked to be prompted; the caller then
        ' receives the populated data set to show, and nothing is removed. With prompt False the
        ' delete goes ahead even when dependencies exist.
        If GetDependencyCount(DependencyDS) > 0 And prompt Then
            ' if prompting, then leave
            Return DependencyDS
        End If

        'Delete all strategy instances associated with this strategy
        DeleteAssociatedStrategyInstances(ID)

        'Delete the strategy parameters and the strategy record
        '--------------------------------------------------------------------
        Dim cn As SqlCeConnection = Connection()
        Dim objCmd As New SqlCeCommand
        Dim cmdDelStrategy As New SqlCeCommand
        Dim cmdDelStratParms As New SqlCeCommand
        Try
            cn.Open()

            ' Instances were deleted before this connection was opened; here the parameter rows go
            ' first and the strategy row last, so no Strategy_Parameter row is left pointing at a
            ' removed strategy.
            Dim strDelStratParm As String = "Delete From Strategy_Parameter " & _
                "WHERE StrategyID=" & ID.ToString
            cmdDelStratParms = New SqlCeCommand(strDelStratParm, cn)
            cmdDelStratParms.ExecuteNonQuery()

            ' Removes the strategy row itself once its parameters are gone.
            Dim strDelStrategy As String = "Delete From Strategy " & _
            "WHERE ID=" & ID.ToString
            objCmd = New SqlCeCommand(strDelStrategy, cn)
            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            objCmd.Dispose()
            cmdDelStrategy.Dispose()
            cmdDelStratParms.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        ' When dependencies existed but prompt was False, this data set describes the instances
        ' that were deleted above; with no dependencies it holds no dependency entries.
        Return DependencyDS

    End Function

    '===================================================================================
    '   DetailId               Property
    '       Sets/Gets Id Field
    '-----------------------------------------------------------------------------------
    Public Overrides Property DetailId() As Integer
        Get
            ' Reads straight from the current record; LoadDetails compares against this value to
            ' decide whether a reload is needed, and SaveDetails stores the ID that Add returned
            ' here.
            Return CurrentRecord.ID
        End Get

        Set(ByVal Value As Integer)
            CurrentRecord.ID = Value
        End Set
    End Property
    '===================================================================================
    '   DetailName             Property
    '       Sets/Gets Name Field
    '-----------------------------------------------------------------------------------
    Public Overrides Property DetailName() As String
        Get
            Return CurrentRecord.Name
        End Get

        Set(ByVal Value As String)
            CurrentRecord.Name = Value
        End Set
    End Property
    '===================================================================================
    '   GetInfoValue           Property Method
    '       Returns the requested value.  Column names are not case sensitive and should
    '           correspond to the names used in the current record.
    '       Valid values (case insensitive):
    '           "Name", "Modified", "Type", "Version", "ComponentID", "EasyLanguage",
    '           "ELMoneyManagementDefined", "TradingDLLName", "TradingClass",
    '           "TradingClassDescription"; anything else returns the ID
    '-----------------------------------------------------------------------------------
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object

        ' Column names are matched by upper-casing the argument, so "name", "Name" and "NAME" all
        ' hit the first case. A Nothing argument throws at ToUpper.
        Select Case sColumn.ToUpper()
            Case "NAME" : Return CurrentRecord.Name
            Case "MODIFIED" : Return CurrentRecord.Modified
            Case "TYPE" : Return CurrentRecord.Type
            Case "VERSION" : Return CurrentRecord.Version
            Case "COMPONENTID" : Return CurrentRecord.ComponentID
            Case "EASYLANGUAGE" : Return CurrentRecord.EasyLanguage
            Case "ELMONEYMANAGEMENTDEFINED" : Return CurrentRecord.ELMoneyManagementDefined
            Case "TRADINGDLLNAME" : Return CurrentRecord.TradingDLLName
            Case "TRADINGCLASS" : Return CurrentRecord.TradingClass
            Case "TRADINGCLASSDESCRIPTION" : Return CurrentRecord.TradingClassDescription

            ' Any unrecognised name, including "ID" and the empty string, falls through and
            ' returns the record ID.
            Case Else : Return CurrentRecord.ID
        End Select

    End Function
    '===================================================================================
    '   SetInfoValue           Property Method, Overrides dspBaseobject.SetInfoValue
    '       Accepts a column name (case insensitive) and the value to be set.
    '-----------------------------------------------------------------------------------
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean

        ' Only the listed names are written; "ID", "Modified" and unknown names are ignored
        ' without error. Each value is converted with CType, so a value that cannot convert to the
        ' field's type throws.
        Select Case sColumn.ToUpper()
            Case "NAME" : CurrentRecord.Name = CType(sValue, String)
            Case "TYPE" : CurrentRecord.Type = CType(sValue, String)
            Case "VERSION" : CurrentRecord.Version = CType(sValue, String)
            Case "COMPONENTID" : CurrentRecord.ComponentID = CType(sValue, Integer)
            Case "EASYLANGUAGE" : CurrentRecord.EasyLanguage = CType(sValue, String)
            Case "ELMONEYMANAGEMENTDEFINED" : CurrentRecord.ELMoneyManagementDefined = CType(sValue, Boolean)
            Case "TRADINGDLLNAME" : CurrentRecord.TradingDLLName = CType(sValue, String)
            Case "TRADINGCLASS" : CurrentRecord.TradingClass = CType(sValue, String)
            Case "TRADINGCLASSDESCRIPTION" : CurrentRecord.TradingClassDescription = CType(sValue, String)
        End Select

    End Function
    '========================================================================================
    '   DataSetInit
    '       used to override the base class method so we can set certain default values
    '----------------------------------------------------------------------------------------
    Protected Overrides Sub PerformDataSetInit()
        ' Runs from the constructor; it writes through SetInfoValue, so the default goes into the
        ' current record the same way a user edit would.
        SetInfoValue("Type", "EasyLanguage")
    End Sub

    '==============================================================================================
    '   LoadDetails Methods
    '       Loads Strategy data from DB into class
    '----------------------------------------------------------------------------------------------
    Overloads Overrides Sub LoadDetails( _
        Optional ByVal id As Integer = -1, _
        Optional ByVal forceReload As Boolean = False, _
        Optional ByVal supressDetailLoadEvent As Boolean = False)

        ' A negative id means the current detail; if the current detail ID is also negative there
        ' is nothing to load, and the method returns without raising any event.
        If id < 0 Then
            id = DetailId
        End If
        If id < 0 Then Exit Sub
        ' RejectLoadDetails is a dspBase flag; while it is set, every load request is ignored.
        If RejectLoadDetails Then Exit Sub

        ' The flag is cleared before the load-attempt event is raised, so only a listener handling
        ' that event can set it and veto the switch below.
        CancelSaveFlag = False

        If DetailId <> id Then
            RaiseLoadDetailAttemptEvent(DetailId, id)
        End If

        ' Reloads when moving to a different ID or when forced. A forced reload of the same ID
        ' raises no attempt event, so it cannot be vetoed. Example: with DetailId 7,
        ' LoadDetails(7) only raises the loaded event, while LoadDetails(7, True) rereads row 7.
        If DetailId <> id Or forceReload Then

            ' A listener vetoed the switch: the flag is reset for the next call and the method
            ' leaves without loading or raising the loaded event.
            If CancelSaveFlag Then
                CancelSaveFlag = False
                Exit Sub
            End If

            Try
                LoadStrategyByID(id)

            Catch ex As Exception
                ' Any failure while reading, whatever its cause, is reported as the detail not
                ' being found, carrying the type text and the requested id.
                Throw New dspExceptions.DetailNotFoundException(Type, id)
            End Try

            ' Set to the requested id after the load, whatever the read left in the record, and
            ' the name is copied from the freshly loaded record.
            DetailId = id
            DetailName = CurrentRecord.Name

        End If

        ' Listeners are told a detail was loaded even when no reload happened, unless the caller
        ' suppresses it.
        If supressDetailLoadEvent = False Then
            RaiseDetailLoadedEvent(False)
        End If
    End Sub

    '===============================================================================================
    '   SaveDetails Methods
    '       if prompt and dirty then prompt to save current record
    '       Save current record
    '-----------------------------------------------------------------------------------------------
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, _
            Optional ByVal savingOnLeave As Boolean = False) As Boolean

        ' -1 means no record is loaded, so there is nothing to write and the call counts as a
        ' success.
        If DetailId = -1 Then Return True       'nothing loaded to save

        If prompt Then
            ' The prompt is built from the singular type label and the current name, with Yes and
            ' No buttons.
            Dim msgBox As New pmMessageBoxes.YesNoBox( _
                System.String.Format(STR_SAVE_CHANGES_PROMPT, PrettyType(), _
                DetailName), String.Format(STR_SAVE_CHANGES_TITLE, PrettyType()), "Yes", "No")

            ' Yes falls through to the save below. Cancel returns False so the caller can stay
            ' where it is. No discards the edits by forcing a reload of the current ID from the
            ' database and reports success without writing. Any other result also falls through to
            ' the save.
            Select Case msgBox.ShowDialog()
                Case System.Windows.Forms.DialogResult.Yes

                Case System.Windows.Forms.DialogResult.Cancel : Return False

                Case System.Windows.Forms.DialogResult.No
                    LoadDetails(-1, True)
                    Return True
            End Select
        End If

        ' Add inserts or updates the row and rewrites all parameters, returning the row ID, or -2
        ' if the new identity could not be read; that value becomes the current DetailId.
        DetailId = Add(CurrentRecord)
        ' The database row gets its own GetDate() time inside Add; this sets the in-memory copy
        ' from the local clock, so the record shows a fresh modification time without a reload.
        CurrentRecord.Modified = Now()
        Return True

    End Function

    '=======================================================================================================
    '   InitializeCurrentRecord 
    '       set all values to their default state:
    '           Nulls for all but these
    '               Modified=Now
    '----------------------------------------------------------------------------------------------------
    Public Overrides Sub InitializeCurrentRecord()
        ' With ID 0, Add's lookup for an EasyLanguage strategy finds a row only if one has ID 0,
        ' so a reset record is normally saved by INSERT.
        CurrentRecord.ID = 0
        CurrentRecord.Name = ""
        CurrentRecord.Modified = Now()
        ' This string must match the EasyLanguage enum name, since Description, StrategyText and
        ' Add compare Type against enum names and StrategyTypeIsValid converts it to the stored
        ' integer.
        CurrentRecord.Type = "EasyLanguage"  'Default for creating new strategies
        CurrentRecord.Version = "TS 8 or above"  'set it to the minimum version by default
        CurrentRecord.ComponentID = 0
        CurrentRecord.EasyLanguage = ""
        CurrentRecord.ELMoneyManagementDefined = False
        CurrentRecord.TradingDLLName = ""
        CurrentRecord.TradingClass = ""
        CurrentRecord.TradingClassDescription = ""
        ' The parameter array is dropped too, so a reset record is saved with no parameter rows.
        Parms = Nothing

    End Sub
    '====================================================================================================================
    '   CheckName                Method
    '       Given a Name, check for dupe
    '--------------------------------------------------------------------------------------------
    Public Overrides Sub CheckNameForDupe(ByVal sName As String)

        Dim cn As SqlCeConnection = Connection()
        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim strCommand As String

        Try

            ' The name goes in as a parameter limited to 100 characters; any matching row counts,
            ' the row of the strategy currently loaded included.
            strCommand = "SELECT * FROM Strategy Where Name=@Name"

            cn.Open()

            objCmd = New SqlCeCommand(strCommand, cn)
            objCmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = sName
            dr = objCmd.ExecuteReader()

            ' One row is enough; the exception carries the type text and the rejected name, and
            ' the Catch below passes it on to the caller, while Finally closes the reader and
            ' connection.
            If dr.Read = True Then
                Throw New dspExceptions.DuplicateDetailName(Type, sName)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '===============================================================================================================
    '   DetailList
    '       overrides base method to return the list of strategy objects
    '       ID is optional and defaults to -1, causing all records to be returned
    '---------------------------------------------------------------------------------------------------------------
    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet

        ' The default -1 sets neither an ID filter nor a type filter, so every strategy is
        ' returned with its type translated to text.
        Return StrategyList(id)

    End Function
    Public Function DetailListOfNetStrategies(Optional ByVal id As Integer = -1) As DataSet

        ' The same list, restricted to rows whose stored type equals the eNET value.
        Return StrategyList(id, enumStrategyType.eNET)

    End Function

    '==============================================================================================
    '   DetailCount (Read Only)
    '       Returns the number of Strategy objects
    '-----------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            ' Counts every Strategy row through a fresh query each time the property is read;
            ' nothing is cached.
            Return StrategyCount()
        End Get
    End Property

    '===================================================================================
    '   DetailExists           Method, Overrides dspBase.DetailExists
    '       returns true if a detail object with the specified Id exists otherwise returns false. 
    '-----------------------------------------------------------------------------------
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean

        'open connection
        Dim cn As SqlCeConnection = Connection()
        Dim reply As Boolean = False
        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing

        Try
            'assemble the SQL
            Dim strSQL As String = "SELECT ID from Strategy "
            ' The id is built into the text; the default -1 matches a row only if such an ID is
            ' stored.
            strSQL = strSQL & "Where id = " & id.ToString()

            cn.Open()
            objCmd = New SqlCeCommand(strSQL, cn)
            dr = objCmd.ExecuteReader()
            ' Read returns True only if the query produced a row, which is the whole answer. The
            ' reader is closed and cleared so Finally does not close it again.
            reply = dr.Read 'dr.Read will return False if no rows are returned

            dr.Close()
            dr = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return reply
    End Function


    ''' <summary>
    ''' Shows the EasyLanguage source for EasyLanguage strategies and the component description for
    ''' every other type, with Nothing or DBNull turned into an empty string. The setter always
    ''' writes the component description, whatever the strategy type.
    ''' </summary>
    Public Overrides Property Description() As String
        Get
            Dim vDescr As Object = Nothing
            If CurrentRecord.Type = enumStrategyType.EasyLanguage.ToString Then
                vDescr = GetInfoValue("EasyLanguage")
            Else
                vDescr = GetInfoValue("TradingClassDescription")
            End If
            ' Or evaluates both sides; IsDBNull returns False for Nothing, so the test still holds
            ' when the value is Nothing.
            If vDescr Is Nothing Or IsDBNull(vDescr) Then
                Return ""
            Else
                Return CType(vDescr, String)
            End If
        End Get
        Set(ByVal Value As String)
            SetInfoValue("TradingClassDescription", Value)
        End Set
    End Property


    '************************************************************************************************
    '   Private Methods
    '       CheckForDependencies
    '       DeleteAssociatedStrategyInstances
    '       StrategyCount (Integer)
    '       StrategyTypeIsValid (Integer)
    '       ParameterTypeFromString (Integer)
    '       ParameterTypeToString (String)
    '       StrategyByID (Structure)
    '       LoadStrategyByID
    '       LoadParameters
    '       SaveParameters
    '************************************************************************************************
    '===============================================================================================
    '   CheckForDependencies
    '       checks to see if there are other objects, that depend on this Strategy
    '           SystemGroups
    '-----------------------------------------------------------------------------------------------
    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, _
                    ByVal ID As Integer)

        ' Opens its own connection, adds each found row to the caller's data set through
        ' AddDependency, and records the total through SetDependencyStatus.
        Dim ConnLocal As SqlCeConnection = Connection()
        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim strCommand As String
        Dim idTemp As Integer = 0
        Dim nameTemp As String = ""
        Dim count As Integer = 0
        Try
            'Check for StrategyInstances
            strCommand = "SELECT StrategyInstance.ID, SystemGroup.Name "
            ' Left joins keep instances that belong to no system group, giving a null name, and an
            ' instance in two groups appears twice. Each row counts as one dependency. Example:
            ' instance 4 in groups A and B plus instance 9 in no group give three entries and a
            ' count of 3.
            strCommand &= "FROM StrategyInstance left join SystemGroup_StrategyInstance on "
            strCommand &= " StrategyInstance.ID=SystemGroup_StrategyInstance.StrategyInstanceID "
            strCommand &= "left join SystemGroup on SystemGroup_StrategyInstance.SystemGroupID=SystemGroup.ID "
            strCommand &= "Where StrategyInstance.StrategyId = " & ID.ToString & " "
            strCommand &= "Order by Name"
            ConnLocal.Open()
            objCmd = New SqlCeCommand(strCommand, ConnLocal)

            dr = objCmd.ExecuteReader()

            While dr.Read
                idTemp = GetDBInteger(dr, "ID")
                nameTemp = GetDBString(dr, "Name")
                AddDependency(DependencyDS, "SystemGroup", idTemp, nameTemp)
                count += 1
            End While

            ' Records the row count and a status message on the data set; the count is 0 when no
            ' instance uses the strategy.
            SetDependencyStatus(DependencyDS, count, "Dependencies Detected for Strategy")

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            objCmd.Dispose()
            ConnLocal.Close()
            ConnLocal.Dispose()
        End Try

    End Sub


    '==============================================================================
    '   DeleteAssociatedStrategyInstances
    '       Deletes every strategy instance that is based on this strategy
    '------------------------------------------------------------------------------
    Private Sub DeleteAssociatedStrategyInstances(ByVal ID As Integer)

        ' Zero and negative IDs are skipped, so this never asks for instances of a strategy that
        ' is unsaved or not loaded.
        If ID <= 0 Then Exit Sub  'can never delete system-wide default ID=0 or default ID=-1

        'Delete all StrategyInstances associated with this Strategy
        Dim dtStrategyInstances As DataSet
        Dim oDP As New dspStrategyInstance
        ' Lists the instances tied to this strategy ID through the strategy-instance data
        ' provider, whose own delete method then handles each one.
        dtStrategyInstances = oDP.StrategyInstanceList(-1, ID)
        For Each dr As DataRow In dtStrategyInstances.Tables(0).Rows
            Dim idTemp As Integer = GetDBInteger(dr, "ID")
            ' Rows with a non-positive ID are skipped; each other instance is deleted with
            ' prompting off, so its own dependencies do not stop it.
            If idTemp <= 0 Then
            Else
                oDP.DeleteDetailItem(False, idTemp)
            End If
        Next
        dtStrategyInstances.Dispose()
        oDP = Nothing

    End Sub

    '=======================================================================================
    ' StrategyCount
    '       Returns the number of strategy objects
    '---------------------------------------------------------------------------------------
    Private Function StrategyCount() As Integer

        Dim cn As SqlCeConnection = Connection()

        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim strCmd As String
        Dim count As Integer = 0

        Try
            ' Counts the ID column and reads it back under the alias DetailCount; an empty table
            ' yields 0.
            strCmd = "SELECT Count([ID]) as DetailCount From Strategy"
            With objCmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strCmd
            End With
            cn.Open()
            dr = objCmd.ExecuteReader()
            ' An aggregate without GROUP BY returns one row; if no row were read, count would stay
            ' 0.
            If dr.Read() Then
                count = GetDBInteger(dr, "DetailCount")
            End If

            dr.Close()
            dr = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
        Return count
    End Function

    '========================================================================================
    '   StrategyTypeIsValid  
    '========================================================================================
    Private Function StrategyTypeIsValid(ByVal stratType As String) _
        As Integer

        ' Converts a type name to its enum integer by trying 1, 2, 3 and so on while each is a
        ' defined enum value, comparing names without regard to case.
        Dim objStratType As enumStrategyType
        Dim fieldInt As Integer
        fieldInt = 0
        Dim idx As Integer = 1

        ' The scan stops at the first undefined value, so enum members after a gap in numbering,
        ' or at 0 or below, are never matched. Example: with members at 1, 2 and 5, a name
        ' matching the member at 5 returns 0.
        While System.Enum.IsDefined(GetType(enumStrategyType), idx)
            objStratType = CType(idx, enumStrategyType)
            If objStratType.ToString.ToUpper = stratType.ToUpper Then
                fieldInt = idx
                Exit While
            End If
            idx += 1
        End While
        ' Add and Add_SP store this directly as the Type column, so an unrecognised type string is
        ' saved as 0.
        Return fieldInt  '0, if stratType passed in is invalid

    End Function

    '========================================================================================
    '   StrategyTypeFromID 
    '========================================================================================
    Public Function StrategyTypeFromID(ByVal st As Integer) _
        As String

        Dim ss As String = ""

        ' The reverse of StrategyTypeIsValid for any defined value. StrategyList and the record
        ' loaders use it to turn the stored Type integer back into the name that Description,
        ' StrategyText and Add compare against.
        If System.Enum.IsDefined(GetType(enumStrategyType), st) Then
            ss = (CType(st, enumStrategyType)).ToString
        End If

        Return ss  'empty, if st passed in is invalid

    End Function

    ''' <summary>
    ''' Builds the table of strategy-type choices with ID, display name and version columns; the
    ''' EasyLanguage row is always present.
    ''' </summary>
    Public Function GetStrategyTypes() As DataTable

        Dim t As New DataTable
        t.Columns.Add("StrategyTypeID", GetType(System.Int32))
        t.Columns.Add("StrategyType", GetType(System.String))
        t.Columns.Add("StrategyVersion", GetType(System.String))

        Dim r As DataRow = t.NewRow
        r("StrategyTypeID") = enumStrategyType.EasyLanguage
        r("StrategyType") = enumStrategyType.EasyLanguage.ToString & " for QuadaRo 9"
        r("StrategyVersion") = "TS 8 or above"
        t.Rows.Add(r)

        'Do not display Legacy .Net Strategies: Tradesim or Trading
        If Not (ProductID = enumProductId.ePMTradeSim) _
        And Not (ProductID = enumProductId.ePMTrading) Then
            ' The eNET row is added only when ProductID, a dspBase value, is neither ePMTradeSim
            ' nor ePMTrading.
            r = t.NewRow
            r("StrategyTypeID") = enumStrategyType.eNET
            r("StrategyType") = enumStrategyType.eNET.ToString
            r("StrategyVersion") = "PM Trading"
            t.Rows.Add(r)
        End If

        Return t

    End Function

    '========================================================================================
    '   ParameterTypeFromString 
    '       returns integer type from string
    '========================================================================================
    Private Function ParameterTypeFromString(ByVal pt As String) _
        As Integer

        Dim objParamType As enumParamType
        Dim fieldInt As Integer
        fieldInt = 0
        Dim idx As Integer = 1

        ' Same scan as StrategyTypeIsValid over the parameter-type enum: from 1 upward until the
        ' first undefined value, case-insensitive, 0 when nothing matches.
        While System.Enum.IsDefined(GetType(enumParamType), idx)
            objParamType = CType(idx, enumParamType)
            If objParamType.ToString.ToUpper = pt.ToUpper Then
                fieldInt = idx
                Exit While
            End If
            idx += 1
        End While
        Return fieldInt  '0, if paramType passed in is invalid

    End Function

    '========================================================================================
    '   ParameterTypeToString 
    '       Returns a string from the passed integer
    '========================================================================================
    Private Function ParameterTypeToString(ByVal pt As Integer) _
        As String

        Dim ptString As String = ""
        ' An empty string is returned for any integer that is not a defined parameter type.
        If System.Enum.IsDefined(GetType(enumParamType), pt) Then
            Dim objParamType As enumParamType
            objParamType = CType(pt, enumParamType)
            ptString = objParamType.ToString
        End If

        Return ptString
    End Function

    '========================================================================================
    '   StrategyList Method
    '       Returns the list of strategy objects in the DB
    '       ID is optional and defaults to -1, causing all records to be returned
    '       Type is optional and defaults to -1, causing all Strategies (regardless of StrategyType) to be returned
    '----------------------------------------------------------------------------------------
    Public Function StrategyList(Optional ByVal id As Integer = -1, _
                        Optional ByVal type As Integer = -1) As DataSet

        Dim cn As SqlCeConnection = Connection()
        Try
            Dim adp As SqlCeDataAdapter
            Dim cmd As New SqlCeCommand
            Dim strSQL As String

            strSQL = "SELECT Strategy.[ID] as ID,Strategy.[Name],Strategy.Modified,Strategy.[Type] as StrategyTypeID, Strategy.Version, "
            ' The empty [Type] column is a placeholder that the loop below fills with the type
            ' name, next to the numeric StrategyTypeID.
            strSQL = strSQL & "Strategy.EasyLanguage,Component.ComponentName,Component.ComponentDescr,Component.DLLName,Component.DLLClass,'' as [Type] "
            strSQL = strSQL & "FROM Strategy Left Join Component on Strategy.ComponentID=Component.ComponentID  "
            ' The WHERE clause is added only when at least one filter is positive. Example: id 5
            ' and type 2 give "Where Id = 5 and Strategy.[Type] = 2 Order by [Name]"; id -1 and
            ' type 2 give "Where  Strategy.[Type] = 2 Order by [Name]".
            If id > 0 Or type > 0 Then
                strSQL = strSQL & "Where "
                If id > 0 Then
                    strSQL = strSQL & "Id = " & id.ToString() & " "
                End If
                If type > 0 Then
                    ' The "and" carries no trailing space because the type clause begins with one.
                    If id > 0 Then strSQL = strSQL & "and"
                    strSQL = strSQL & " Strategy.[Type] = " & type.ToString() & " "
                End If
            End If
            strSQL = strSQL & "Order by [Name]"
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            cn.Open()

            Dim dsData As New DataSet
            adp = New SqlCeDataAdapter
            adp.SelectCommand = cmd
            ' The left join keeps strategies without a component; their Component columns come
            ' back null.
            adp.Fill(dsData, "Strategies")

            'Translate StrategyType
            For Each row As DataRow In dsData.Tables(0).Rows
                ' Each row's numeric type is turned into its enum name; an undefined value leaves
                ' Type as an empty string.
                Dim strStrategyType As String = StrategyTypeFromID(GetDBInteger(row, "StrategyTypeID"))
                row.BeginEdit()
                row("Type") = strStrategyType
                row.EndEdit()
            Next

            Return dsData

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    Public Property DLLPath() As String
        Get
            ' A null or missing DLL name reads as an empty string. The value comes from the
            ' Component join on load, and Add does not write it to the Strategy row.
            Dim vDLLPath As Object = GetInfoValue("TradingDLLName")
            If vDLLPath Is Nothing Or IsDBNull(vDLLPath) Then
                Return ""
            Else
                Return CType(vDLLPath, String)
            End If
        End Get
        Set(ByVal Value As String)
            SetInfoValue("TradingDLLName", Value)
        End Set
    End Property
    Public Property DLLClass() As String
        Get
            ' The same rule applies to the class name read from the Component join.
            Dim vDLLClass As Object = GetInfoValue("TradingClass")
            If vDLLClass Is Nothing Or IsDBNull(vDLLClass) Then
                Return ""
            Else
                Return CType(vDLLClass, String)
            End If
        End Get
        Set(ByVal Value As String)
            SetInfoValue("TradingClass", Value)
        End Set
    End Property
    Public ReadOnly Property StrategyText() As String
        Get
            Dim vStrategyText As Object = Nothing
            ' EasyLanguage strategies show their source; all other types show the component
            ' description followed by the parameter list.
            If CurrentRecord.Type = enumStrategyType.EasyLanguage.ToString Then
                vStrategyText = GetInfoValue("EasyLanguage")
            Else
                vStrategyText = GetTradingComponentDescription()
            End If
            If vStrategyText Is Nothing Or IsDBNull(vStrategyText) Then
                Return ""
            Else
                Return CType(vStrategyText, String)
            End If
        End Get

    End Property
    Private Function GetTradingComponentDescription() As String

        'Note: Component description is saved as CurrentRecord.TradingClassDescription
        Dim strDescr As String = CType(GetInfoValue("TradingClassDescription"), String) & vbCrLf
        ' Produces the description, a blank line, then one name=value line per parameter. Example:
        ' description "Breakout" with parameters Length 20 and Stop 3 gives "Breakout", an empty
        ' line, "Length=20" and "Stop=3".
        strDescr = strDescr & vbCrLf & ParameterString(vbCrLf)

        Return strDescr

    End Function
    Public Function ParameterString(Optional ByVal joinString As String = ", ") As String
        '
        'gets parameter list as a string
        '
        If Parms Is Nothing Then
            ' With no parameters the result is empty; for a non-EasyLanguage strategy,
            ' StrategyText then ends with two line breaks.
            Return ""
        End If

        ' One slot per parameter, each written as Name=Value and then joined. Example with the
        ' default separator: "Length=20, Stop=3".
        Dim tmp(Parms.Length - 1) As String
        For i As Integer = 0 To Parms.Length - 1
            tmp(i) = Parms(i).Name & "=" & Parms(i).Value.ToString
        Next

        Return Join(tmp, joinString)

    End Function
    Public ReadOnly Property ELMoneyManagementDefined() As Boolean
        Get
            ' GetInfoValue returns Object; the conversion to Boolean happens implicitly.
            Return GetInfoValue("ELMoneyManagementDefined")
        End Get
    End Property
    Public Function SetStrategy(ByVal strat As StrategyRecord, _
            ByVal stratparms As ParameterRecord()) As Boolean


        ' Copies every field except ID and Modified, so the strategy keeps the identity it already
        ' has, and Add decides between insert and update from that ID, or from ComponentID for
        ' eNET strategies.
        CurrentRecord.Name = strat.Name
        CurrentRecord.Type = strat.Type
        CurrentRecord.ComponentID = strat.ComponentID
        CurrentRecord.EasyLanguage = strat.EasyLanguage
        CurrentRecord.Version = strat.Version
        CurrentRecord.ELMoneyManagementDefined = strat.ELMoneyManagementDefined
        CurrentRecord.TradingDLLName = strat.TradingDLLName
        CurrentRecord.TradingClass = strat.TradingClass
        CurrentRecord.TradingClassDescription = strat.TradingClassDescription
        ' The caller's array is kept by reference, so later changes the caller makes to it change
        ' what will be saved.
        Parms = stratparms

        Return True

    End Function

    Public Property StrategyType() As String
        Get
            ' Returns the type name string held in the record, such as "EasyLanguage".
            Return GetInfoValue("Type")
        End Get
        Set(ByVal Value As String)
            SetInfoValue("Type", Value)
        End Set
    End Property
    Public Property StrategyVersion() As String
        Get
            Return GetInfoValue("Version")
        End Get
        Set(ByVal Value As String)
            SetInfoValue("Version", Value)
        End Set
    End Property
    Public ReadOnly Property StrategyTypeID() As Integer
        Get
            ' Converts the stored type name back to its integer, 0 when the name matches no enum
            ' member.
            Return StrategyTypeIsValid(CType(GetInfoValue("Type"), String))
        End Get
    End Property
    '=========================================================================================
    '   Add
    '       save current
    '----------------------------------------------------------------------------------------
    Public Function Add(ByVal st As pmStruct.pmData.StrategyRecord) As Integer
        ' fieldID stays 0 until an ID is obtained; any failure is rethrown from the Catch, so a
        ' failed call never reaches the Return.
        Dim fieldID As Integer = 0
        Dim res As Object = Nothing
        Dim cmd As SqlCeCommand = Nothing
        Dim strCommand As String = String.Empty
        Try
            Connection.Open()

            ' eNET strategies are keyed by their component, so saving a second strategy with the
            ' same ComponentID updates the first row instead of inserting a new one.
            If st.Type = enumStrategyType.eNET.ToString Then
                'component ID must be unique
                cmd = New SqlCeCommand("SELECT ID FROM Strategy WHERE ComponentID=@ComponentID", Connection())
                cmd.Parameters.Add("@ComponentID", SqlDbType.Int).Value = st.ComponentID
            Else 'id must be unique for easy language strategy
                ' Other types are keyed by their own ID; an ID not present in the table, such as 0
                ' for a new record, leads to an insert.
                cmd = New SqlCeCommand("SELECT ID FROM Strategy WHERE ID=@StrategyID", Connection)
                cmd.Parameters.Add("@StrategyID", SqlDbType.Int).Value = st.ID
            End If
            ' ExecuteScalar returns Nothing when no row matches, and that is what selects the
            ' insert branch below.
            res = cmd.ExecuteScalar()
            ' The same command object is reused for the write, so the lookup parameter is cleared
            ' before the write parameters are attached.
            cmd.Parameters.Clear()

            cmd.Parameters.Add("@StrategyName", SqlDbType.NVarChar, 100).Value = st.Name
            ' Type is stored as the enum integer, 0 if the string is not a recognised type name.
            cmd.Parameters.Add("@Type", SqlDbType.Int).Value = StrategyTypeIsValid(st.Type)
            cmd.Parameters.Add("@Version", SqlDbType.NVarChar, 20).Value = st.Version
            cmd.Parameters.Add("@ComponentID", SqlDbType.Int).Value = st.ComponentID
            cmd.Parameters.Add("@EasyLanguage", SqlDbType.NText).Value = st.EasyLanguage

            If IsNothing(res) Then
                'add
                strCommand = "INSERT INTO Strategy ([Name],Modified,[Type],Version,ComponentID,EasyLanguage) "
                strCommand = strCommand & "VALUES (@StrategyName,GetDate(),@Type,@Version,@ComponentID,@EasyLanguage)"
                cmd.CommandText = strCommand
                cmd.ExecuteNonQuery()
                ' Reads the identity generated by the insert on this connection; the parameter
                ' collection is emptied because this query takes none.
                cmd.CommandText = "SELECT @@IDENTITY AS['ID']"
                cmd.Parameters.Clear()
                res = cmd.ExecuteScalar()
                ' A null identity is logged and -2 is used as the ID, which then becomes DetailId
                ' and the StrategyID of any parameter rows saved.
                If IsDBNull(res) Then
                    PexErrorLog.Write("Error: IDENTITY is NULL after insert, Table: Strategy, Add")
                    fieldID = -2
                Else
                    fieldID = CType(res, Integer)
                End If
            Else
                'update
                fieldID = CType(res, Integer)
                ' Updates the row found by the lookup, so for an eNET strategy the ID returned can
                ' differ from the one held in the record.
                strCommand = "UPDATE Strategy SET Modified = GetDate(),[Name] = @StrategyName,[Type] = @Type,"
                strCommand = strCommand & "Version = @Version,ComponentID = @ComponentID,EasyLanguage=@EasyLanguage WHERE ID = @StrategyID"
                cmd.CommandText = strCommand
                cmd.Parameters.Add("@StrategyID", SqlDbType.Int).Value = fieldID
                cmd.ExecuteNonQuery()
            End If

            ' DetailId follows the saved row before parameters are written, so Parms is stored
            ' under the row actually inserted or updated.
            DetailId = fieldID
            ' Parameters are rewritten on every save, including updates where none of them
            ' changed.
            SaveParameters(Connection, fieldID)

        Catch ex As Exception
            ' Any failure is rewrapped as a plain Exception whose message starts "Unable to save
            ' Strategy Record"; the original exception type is not passed on.
            Throw New System.Exception("Unable to save Strategy Record: " & ex.Message)
        Finally
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            res = Nothing
            CloseConnection()
        End Try
        Return fieldID
    End Function

    ''' <summary>
    ''' Performs the same save through a stored procedure named UpdateStrategy, which receives the
    ''' record ID and fields and gives back the row ID as its return value.
    ''' </summary>
    Public Function Add_SP(ByVal st As pmStruct.pmData.StrategyRecord) As Integer

        Dim cn As SqlCeConnection = Connection()

        Dim fieldID As Integer = 0

        cn.Open()

        Try
            Dim cmd As New SqlCeCommand("UpdateStrategy", cn)
            cmd.CommandType = CommandType.StoredProcedure
            Dim paramID As New SqlCeParameter("@StrategyID", SqlDbType.Int)
            paramID.Value = st.ID
            cmd.Parameters.Add(paramID)
            Dim paramName As New SqlCeParameter("@StrategyName", SqlDbType.NVarChar, 100)
            paramName.Value = st.Name
            cmd.Parameters.Add(paramName)
            Dim paramType As New SqlCeParameter("@Type", SqlDbType.Int)
            Dim intType As Integer = StrategyTypeIsValid(st.Type)
            paramType.Value = intType
            cmd.Parameters.Add(paramType)
            Dim paramVersion As New SqlCeParameter("@Version", SqlDbType.NVarChar, 20)
            paramVersion.Value = st.Version
            cmd.Parameters.Add(paramVersion)
            Dim paramComponentID As New SqlCeParameter("@ComponentID", SqlDbType.Int)
            paramComponentID.Value = st.ComponentID
            cmd.Parameters.Add(paramComponentID)
            Dim paramEasyLanguage As New SqlCeParameter("@EasyLanguage", SqlDbType.NText)
            paramEasyLanguage.Value = st.EasyLanguage
            cmd.Parameters.Add(paramEasyLanguage)
            ' Declared with ReturnValue direction so it receives the procedure's return code once
            ' ExecuteNonQuery completes.
            Dim paramReturn As New SqlCeParameter("RETURN_VALUE", SqlDbType.Int, 4)
            paramReturn.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Add(paramReturn)
            cmd.ExecuteNonQuery()
            ' The return value is taken as the saved row ID and used both for DetailId and for the
            ' parameter rows.
            fieldID = CType(paramReturn.Value, Integer)
            cmd.Dispose()

            DetailId = fieldID
            SaveParameters(cn, fieldID)

        Catch ex As Exception
            Throw New System.Exception("Unable to save Strategy Record: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

        Return fieldID
    End Function

    '========================================================================================
    '   StrategyByID 
    '       Returns the specified strategy object
    '========================================================================================
    Private Function StrategyByID(ByVal id As Integer) As StrategyRecord

        Dim cn As SqlCeConnection = Connection()

        Dim DBRecord As New StrategyRecord
        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim strCommand As String

        Try
            strCommand = "SELECT Strategy.*, Component.DLLName, Component.DLLClass "
            ' Reads the same columns as StrategyByName but looks the row up by ID; unlike
            ' LoadStrategyByID it reads neither the component description nor the parameters.
            strCommand = strCommand & "FROM Strategy Left Join Component on Strategy.ComponentID=Component.ComponentID Where Id=" & id.ToString
            cn.Open()
            objCmd = New SqlCeCommand(strCommand, cn)
            dr = objCmd.ExecuteReader()

            ' When no row matches, the record is returned with its default field values and no
            ' error is raised.
            If dr.Read = True Then
                DBRecord.ID = GetDBInteger(dr, "ID")
                DBRecord.Modified = GetDBDate(dr, "Modified", DateTime.MinValue)
                DBRecord.Name = GetDBString(dr, "Name")
                ' The stored integer becomes an enum name; an undefined value gives an empty type
                ' string.
                DBRecord.Type = StrategyTypeFromID(GetDBInteger(dr, "Type"))
                DBRecord.Version = GetDBString(dr, "Version")
                DBRecord.ComponentID = GetDBInteger(dr, "Componentid")
                DBRecord.EasyLanguage = GetDBString(dr, "EasyLanguage")
                ' The column is read as an integer, and any nonzero value means True.
                If GetDBInteger(dr, "ELMoneyManagementDefined") = 0 Then
                    DBRecord.ELMoneyManagementDefined = False
                Else
                    DBRecord.ELMoneyManagementDefined = True
                End If

                DBRecord.TradingDLLName = GetDBString(dr, "DLLName")
                DBRecord.TradingClass = GetDBString(dr, "DLLClass")

            End If

            dr.Close()
            dr = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return DBRecord
    End Function

    '========================================================================================
    '   StrategyByName Method
    '       Returns a single structure of the specified strategy object
    '========================================================================================
    Public Function StrategyByName(ByVal sName As String) As StrategyRecord

        ' Returns a record built from the row whose name matches, without touching the current
        ' record or its parameters.
        Dim cn As SqlCeConnection = Connection()

        Dim DBRecord As New StrategyRecord
        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim strCommand As String

        Try
            strCommand = "SELECT Strategy.*, Component.DLLName, Component.DLLClass "
            strCommand = strCommand & "FROM Strategy Left Join Component on Strategy.ComponentID=Component.ComponentID Where Name=@Name"
            cn.Open()
            objCmd = New SqlCeCommand(strCommand, cn)
            ' The name lookup uses a parameter; if several rows share the name, only the first row
            ' read is returned.
            objCmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = sName
            dr = objCmd.ExecuteReader()

            If dr.Read = True Then
                DBRecord.ID = GetDBInteger(dr, "ID")
                DBRecord.Modified = GetDBDate(dr, "Modified", DateTime.MinValue)
                DBRecord.Name = GetDBString(dr, "Name")
                DBRecord.Type = StrategyTypeFromID(GetDBInteger(dr, "Type"))
                DBRecord.Version = GetDBString(dr, "Version")
                DBRecord.ComponentID = GetDBInteger(dr, "Componentid")
                DBRecord.EasyLanguage = GetDBString(dr, "EasyLanguage")
                If GetDBInteger(dr, "ELMoneyManagementDefined") = 0 Then
                    DBRecord.ELMoneyManagementDefined = False
                Else
                    DBRecord.ELMoneyManagementDefined = True
                End If

                DBRecord.TradingDLLName = GetDBString(dr, "DLLName")
                DBRecord.TradingClass = GetDBString(dr, "DLLClass")
            End If

            dr.Close()
            dr = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        ' When no row has the name, the record keeps its default field values.
        Return DBRecord
    End Function

    Private Sub LoadStrategyByID(ByVal id As Integer)

        'initialize the current Strategy record
        Dim cn As SqlCeConnection = Connection()
        ' The current record is cleared before the read, so a missing row does not leave the
        ' previous strategy's fields in place.
        CurrentRecord = Nothing

        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim strCommand As String

        Try
            ' Also reads the component description into TradingClassDescription, which Description
            ' and StrategyText show for non-EasyLanguage types.
            strCommand = "SELECT Strategy.*, Component.DLLName, Component.DLLClass, Component.ComponentDescr "
            strCommand = strCommand & "FROM Strategy Left Join Component on Strategy.ComponentID=Component.ComponentID Where Id=" & id.ToString

            cn.Open()
            objCmd = New SqlCeCommand(strCommand, cn)
            dr = objCmd.ExecuteReader()

            If dr.Read = True Then
                CurrentRecord.ID = GetDBInteger(dr, "ID")
                CurrentRecord.Modified = GetDBDate(dr, "Modified", DateTime.MinValue)
                CurrentRecord.Name = GetDBString(dr, "Name")
                CurrentRecord.Type = StrategyTypeFromID(GetDBInteger(dr, "Type"))
                CurrentRecord.Version = GetDBString(dr, "Version")
                CurrentRecord.ComponentID = GetDBInteger(dr, "Componentid")
                CurrentRecord.EasyLanguage = GetDBString(dr, "EasyLanguage")
                If GetDBInteger(dr, "ELMoneyManagementDefined") = 0 Then
                    CurrentRecord.ELMoneyManagementDefined = False
                Else
                    CurrentRecord.ELMoneyManagementDefined = True
                End If
                ' DLL name and class come from the joined Component row and are null when the
                ' strategy has no component.
                CurrentRecord.TradingDLLName = GetDBString(dr, "DLLName")
                CurrentRecord.TradingClass = GetDBString(dr, "DLLClass")
                CurrentRecord.TradingClassDescription = GetDBString(dr, "ComponentDescr")
            End If

            ' The reader is closed before LoadParameters runs a second command on the same open
            ' connection.
            dr.Close()
            dr = Nothing

            ' Parameters are loaded for the ID read from the row; the connection stays open for
            ' that call and is closed in Finally.
            LoadParameters(cn, CurrentRecord.ID)

        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Sub

    '=======================================================================================================================
    '   LoadParameters
    '       Loads parameters for the current strategy
    '-----------------------------------------------------------------------------------------------------------------------
    Private Sub LoadParameters(ByVal Conn As SqlCeConnection, _
                    ByVal iStrategyID As Integer)

        Dim cmd As SqlCeCommand = Nothing
        Dim dr As SqlCeDataReader = Nothing
        Dim strCommand As String
        Dim pName As String
        Dim pDescr As String
        Dim pType As Integer
        Dim pDefaultValue As String
        Dim pCurrentValue As Integer
        Dim crntParm As ParameterRecord

        Try
            ' No ORDER BY is given, so rows arrive in whatever order the database returns them,
            ' and the array keeps that order.
            strCommand = "SELECT * FROM Strategy_Parameter Where StrategyId=" & iStrategyID.ToString
            cmd = New SqlCeCommand(strCommand, Conn)
            dr = cmd.ExecuteReader()

            Dim idx As Integer = 0
            ' Cleared first so a strategy without parameter rows ends with Nothing rather than the
            ' previous strategy's array.
            Parms = Nothing
            With dr
                While .Read()
                    pName = GetDBString(dr, "Name")
                    pDescr = GetDBString(dr, "Descr")
                    pType = GetDBInteger(dr, "ParamType")
                    pDefaultValue = GetDBString(dr, "DefaultValue")
                    ' LoadParameter receives the stored name, type integer, DefaultValue text and
                    ' description for this row.
                    crntParm = LoadParameter(pName, pCurrentValue, pType, pDefaultValue, pDescr, False)
                    ' The array grows by one slot per row: the first row creates Parms(0), and
                    ' later rows ReDim Preserve to idx. Example: three rows give sizes 1, 2 and 3.
                    If idx > 0 Then
                        ReDim Preserve Parms(idx)
                    Else
                        ReDim Parms(0)
                    End If
                    Parms(idx) = crntParm
                    idx += 1
                End While
                dr.Close()
                dr = Nothing
            End With
        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
            cmd.Dispose()
        End Try

    End Sub

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '   SaveParameters
    '       Saves parameters for the current strategy
    '       Parameters are deleted (all of them) and then added
    '-----------------------------------------------------------------------------------------------------------
    Private Sub SaveParameters(ByVal Conn As SqlCeConnection, _
            ByVal StrategyID As Integer)

        Dim strSQL As String
        Dim cmdDelete As New SqlCeCommand
        Dim cmdAdd As SqlCeCommand

        Try
            ' Every stored parameter row for the strategy is deleted first, so the table ends up
            ' holding exactly the current Parms array.
            strSQL = "DELETE FROM Strategy_Parameter Where StrategyId=" & StrategyID.ToString
            cmdDelete = New SqlCeCommand(strSQL, Conn)
            cmdDelete.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cmdDelete.Dispose()
        End Try

        ' With no parameters in memory only the delete runs, leaving the strategy with no
        ' parameter rows.
        If Not Parms Is Nothing Then

            cmdAdd = New SqlCeCommand()
            Try
                strSQL = "Insert Into Strategy_Parameter (StrategyID,[Name],ParamType,DefaultValue, Descr) "
                strSQL &= "VALUES(@StrategyID,@Name,@ParamType,@DefaultValue,@Descr)"
                cmdAdd = New SqlCeCommand(strSQL, Conn)
                ' The command and its five parameters are built once, and only their values change
                ' for each row.
                cmdAdd.Parameters.Add("@StrategyID", SqlDbType.Int)
                cmdAdd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                cmdAdd.Parameters.Add("@ParamType", SqlDbType.Int)
                cmdAdd.Parameters.Add("@DefaultValue", SqlDbType.NVarChar, 100)
                cmdAdd.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
                cmdAdd.CommandType = CommandType.Text

                For i As Integer = 0 To Parms.Length - 1
                    cmdAdd.Parameters("@StrategyID").Value = StrategyID
                    cmdAdd.Parameters("@Name").Value = Parms(i).Name
                    ' The type is stored as an integer by matching its name against the
                    ' parameter-type enum; an unmatched name stores 0.
                    cmdAdd.Parameters("@ParamType").Value = ParameterTypeFromString(Parms(i).Type.ToString)
                    ' Value is stored as text in DefaultValue, which LoadParameters reads back on
                    ' the next load.
                    cmdAdd.Parameters("@DefaultValue").Value = Parms(i).Value.ToString
                    cmdAdd.Parameters("@Descr").Value = Parms(i).Description
                    cmdAdd.ExecuteNonQuery()
                Next
            Catch ex As Exception
                Throw ex
            Finally
                cmdAdd.Dispose()
            End Try

        End If

    End Sub

    Public Function ComponentByID(ByVal compID As Integer) As ComponentInfo

        Dim cn As SqlCeConnection = Connection()

        Dim objCmd As New SqlCeCommand
        Dim dr As SqlCeDataReader = Nothing
        Dim strCommand As String
        Dim compRecord As New ComponentInfo

        Try
            ' Looks the component up by ID; if nothing matches, the returned info keeps its
            ' default values.
            strCommand = "SELECT * FROM Component Where ComponentID=" & compID.ToString
            cn.Open()
            objCmd = New SqlCeCommand(strCommand, cn)
            dr = objCmd.ExecuteReader()

            If dr.Read = True Then
                compRecord.ComponentID = GetDBInteger(dr, "ComponentId")
                compRecord.ComponentType = GetDBInteger(dr, "ComponentType")
                compRecord.DLLName = GetDBString(dr, "DLLName")
                ' A relative DLL path is resolved under the component directory after dropping its
                ' first two characters. Example: ".\Stops.dll" becomes ComponentDir combined with
                ' "Stops.dll".
                If compRecord.DLLName.StartsWith(".") Then
                    compRecord.DLLName = System.IO.Path.Combine(dspDirectoryMapper.Instance().ComponentDir, compRecord.DLLName.Substring(2))
                End If
                compRecord.DLLClass = GetDBString(dr, "DLLClass")
                compRecord.Name = String.Empty
                ' Fills Name and Description from the loaded assembly where the component type
                ' supports it; Name stays empty when the assembly cannot be loaded.
                GetComponentRegionalStrings(compRecord)
            End If

            dr.Close()
            dr = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return compRecord
    End Function

    Public Function ComponentHasDependency(ByVal id As Integer, ByRef numDependenies As Integer, ByRef strRef As String) As Boolean

        ' Checks six references in a fixed order and returns at the first with a nonzero count,
        ' leaving numDependenies and strRef describing that one.
        strRef = String.Empty
        Using Connection()
            Connection.Open()
            Using dbCmd As New SqlCeCommand
                dbCmd.Connection = Connection()

                'each query checks one table that can reference this component

                Dim intStrategyId As Integer

                dbCmd.CommandText = "Select ID From Strategy Where ComponentId = " & Convert.ToString(id)
                ' ID of a strategy built on this component; CInt turns an empty result into 0, and
                ' if several strategies use the component, the first value returned is taken.
                intStrategyId = CInt(dbCmd.ExecuteScalar)

                ' Counts the instances of that strategy, reported under the label "Strategy".
                dbCmd.CommandText = "Select Count(*) From StrategyInstance Where StrategyId = " & Convert.ToString(intStrategyId)
                numDependenies = CInt(dbCmd.ExecuteScalar)
                strRef = "Strategy"
                If numDependenies > 0 Then
                    Return True 'return immediately if found
                End If

                ' The following checks test instrument lists, portfolio stops, group ranking
                ' components, instance money-management types and portfolio allocation types, each
                ' against the component ID.
                dbCmd.CommandText = "Select Count(*) From InstrumentList Where ComponentID = " & Convert.ToString(id)
                numDependenies = CInt(dbCmd.ExecuteScalar)
                strRef = "Instrument List"
                If numDependenies > 0 Then
                    Return True 'return immediately if found
                End If

                dbCmd.CommandText = "Select Count(*) From Portfolio_Stop Where ComponentId = " & Convert.ToString(id)
                numDependenies = CInt(dbCmd.ExecuteScalar)
                strRef = "Portfolio"
                If numDependenies > 0 Then
                    Return True 'return immediately if found
                End If

                dbCmd.CommandText = "Select Count(*) From SystemGroup Where RankingComponentId = " & Convert.ToString(id)
                numDependenies = CInt(dbCmd.ExecuteScalar)
                strRef = "Strategy Group"
                If numDependenies > 0 Then
                    Return True 'return immediately if found
                End If

                ' MMType in StrategyInstance is compared directly with the component ID.
                dbCmd.CommandText = "Select Count(*) From StrategyInstance Where MMType = " & Convert.ToString(id)
                numDependenies = CInt(dbCmd.ExecuteScalar)
                strRef = "Strategy"
                If numDependenies > 0 Then
                    Return True 'return immediately if found
                End If

                dbCmd.CommandText = "Select Count(*) From Portfolio_SystemGroup_AllocationType Where AllocationType = " & Convert.ToString(id)
                numDependenies = CInt(dbCmd.ExecuteScalar)
                strRef = "Portfolio"
                If numDependenies > 0 Then
                    Return True 'return immediately if found
                End If
            End Using
        End Using

        ' No reference was found, so both out values are reset and the caller sees an empty label
        ' and a zero count.
        strRef = String.Empty
        numDependenies = 0
        Return False

    End Function

    Public Function GetAllPortfolioStopStrategies() As IEnumerable(Of PortfolioStopStrategy)

        Dim list As New List(Of PortfolioStopStrategy)

        Dim sql As String = "SELECT ComponentID, ComponentName, ComponentTypeName,ComponentDescr, DLLClass, DLLName " & _
        "FROM Component Inner Join config_ComponentType on Component.ComponentType=config_ComponentType.ComponentTypeID " & _
        "Where ComponentType=" & _
        Convert.ToString(CInt(enumComponentType.ePortfolioStop))

        ' Runs the query through the shared database pool and calls the lambda once per row; each
        ' row becomes a component that is checked by loading its assembly.
        Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql _
            , Function(reader As IDataReader) As Boolean
                  Dim component As New ComponentInfo
                  component.ComponentID = GetDBInteger(reader, "ComponentID")
                  component.ComponentType = CInt(enumComponentType.ePortfolioStop)
                  component.DLLName = GetDBString(reader, "DLLName")
                  component.DLLClass = GetDBString(reader, "DLLClass")
                  component.Name = String.Empty
                  ' Portfolio-stop components get their name and description from the instantiated
                  ' class; a failed assembly load or an empty name leaves Name as String.Empty.
                  GetComponentRegionalStrings(component)
                  ' Name is compared by reference with String.Empty: it was set to that instance
                  ' above and is replaced only when the class reports a nonempty name, so
                  ' components that are unloaded or unnamed are left out.
                  If Not component.Name Is String.Empty Then
                      list.Add(New PortfolioStopStrategy() With _
                               {.ComponentName = component.Name, _
                                .ComponentID = component.ComponentID, _
                                .ComponentDescr = component.Description, _
                                .DLLName = component.DLLName, _
                                .DLLClass = component.DLLClass})
                  End If

                  Return True
              End Function)

        Return list

    End Function

    Public Function GetComponentInfoByType(ByVal ct As enumComponentType) As DataSet

        Dim ds As New DataSet
        Dim components As DataTable

        ' The result table is built by hand because names and descriptions come from the component
        ' classes rather than from the database.
        components = ds.Tables.Add("Components")
        components.Columns.Add("ComponentID", GetType(Integer))
        components.Columns.Add("ComponentType", GetType(Integer))
        components.Columns.Add("Name", GetType(String))
        components.Columns.Add("Description", GetType(String))
        components.Columns.Add("DLLClass", GetType(String))
        components.Columns.Add("DLLName", GetType(String))

        'create sql
        Dim sql As String = "SELECT ComponentID, DLLClass, DLLName " & _
                             "FROM Component Where ComponentType=" & _
                             Convert.ToString(CInt(ct))

        'fill table with rows returned from query
        Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql _
            , Function(reader As IDataReader) As Boolean
                  Dim c As New ComponentInfo
                  c.ComponentID = GetDBInteger(reader, "ComponentID")
                  c.ComponentType = CInt(ct)
                  c.DLLName = GetDBString(reader, "DLLName")
                  c.DLLClass = GetDBString(reader, "DLLClass")
                  c.Name = String.Empty
                  GetComponentRegionalStrings(c)
                  ' Only components whose class reported a name are added, so types that never
                  ' receive a name, such as strategies or the deprecated ones, yield only the none
                  ' row below.
                  If Not c.Name Is String.Empty Then
                      'insert all here
                      Dim row As DataRow = components.NewRow
                      row("ComponentID") = c.ComponentID
                      row("ComponentType") = c.ComponentType
                      row("Name") = c.Name
                      row("Description") = c.Description
                      row("DLLClass") = c.DLLClass
                      row("DLLName") = c.DLLName
                      components.Rows.Add(row)
                  End If
                  Return True
              End Function)

        'insert the none option
        Dim r As DataRow = ds.Tables(0).NewRow
        ' A "none" entry with ComponentID 0 is inserted at position 0, ahead of every real
        ' component, for selection lists.
        r("Name") = STR_NONE
        r("ComponentID") = 0
        ds.Tables(0).Rows.InsertAt(r, 0)

        Return ds

    End Function

    Public Function ComponentsByType(Optional ByVal ct As enumComponentType = Nothing) As DataSet

        Dim strSQL As String 'create the sql
        Dim ds As DataSet = Nothing
        ' Nothing for an enum parameter is its zero value, so passing 0 selects every component
        ' joined to its type name, and any other value filters by that type.
        If ct = Nothing Then
            strSQL = "SELECT ComponentID, ComponentName, ComponentTypeName,ComponentDescr "
            strSQL = strSQL & "FROM Component Inner Join config_ComponentType on "
            strSQL = strSQL & " Component.ComponentType=config_ComponentType.ComponentTypeID"
        Else
            strSQL = "SELECT ComponentID, ComponentName FROM Component Where ComponentType=" & CInt(ct).ToString
        End If
        strSQL = strSQL & " Order by ComponentName"
        Using Connection()
            Connection.Open()
            Using dbCmd As New SqlCeCommand(strSQL, Connection)
                ds = New DataSet
                Dim adp As SqlCeDataAdapter = _
                    New SqlCeDataAdapter With {.SelectCommand = dbCmd}
                adp.Fill(ds, "Components")
            End Using
        End Using
        ' Only the filtered list gets the "none" row at index 0; the unfiltered list is returned
        ' as read.
        If ct <> Nothing Then
            Dim r As DataRow = ds.Tables(0).NewRow
            r("ComponentName") = STR_NONE
            r("ComponentID") = 0
            ds.Tables(0).Rows.InsertAt(r, 0)
        End If
        Return ds

    End Function

    'checks to ensure that the component is valid. If not, the name is left empty
    Private Sub GetComponentRegionalStrings(ByRef c As ComponentInfo)

        'Check if the component exists, if not return null component
        Dim assy As System.Reflection.Assembly = Nothing 'disposing of the assembly is useless. as mentioned on MSDN
        ' Fills c.Name and c.Description by loading the component's assembly and creating its
        ' class; c.Name stays empty whenever that fails or the type is not handled.
        Dim p As String
        Try
            p = c.DLLName
            ' This uses the same relative-path rule as ComponentByID: the leading ".\" is replaced
            ' by the component directory.
            If p.StartsWith(".\") Then
                p = System.IO.Path.Combine(dspDirectoryMapper.Instance().ComponentDir, c.DLLName.Substring(2))
            End If
            ' Any failure to resolve or load the assembly leaves the component unnamed and ends
            ' the method without an error.
            assy = System.Reflection.Assembly.LoadFrom(p)
        Catch ex As Exception
            'do nothing, return null component
            Exit Sub
        End Try

        'get data based on component type
        Select Case c.ComponentType
            'Strategy
            Case CInt(enumComponentType.eStrategy)
                'do nothing

                'Entry Ranking
            Case CInt(enumComponentType.eEntryRankingMethod)
                ' Creates the class named in DLLClass and casts it to the ranking interface;
                ' Initialize(0) prepares it enough to read its description and name.
                Dim ipmCalc As pmInterface.IpmRankingCalculation = _
                    CType(assy.CreateInstance(c.DLLClass), pmInterface.IpmRankingCalculation)
                ipmCalc.Initialize(0) 'This is a new object, its base objects do not need to be fully initialized i.e. Account object
                c.Description = ipmCalc.Description
                ' The description is copied before the name check, so an unnamed class still
                ' supplies a description, but callers that filter on Name drop it.
                If ipmCalc.Name = String.Empty Then Exit Sub 'exclude if an Name is not set
                c.Name = ipmCalc.Name

                'Portfolio Stop
            Case CInt(enumComponentType.ePortfolioStop)
                'Portfolio Stop calc Initialize does not require Account.Initialize to be set.
                Dim ipmCalc As pmInterface.IpmPortfolioStopCalculation = _
                    CType(assy.CreateInstance(c.DLLClass), pmInterface.IpmPortfolioStopCalculation)
                ' Portfolio-stop classes take no argument to Initialize.
                ipmCalc.Initialize()
                c.Description = ipmCalc.Description
                If ipmCalc.Name = String.Empty Then Exit Sub 'exclude if an Name is not set
                c.Name = ipmCalc.Name

                'Allocation Type
            Case CInt(enumComponentType.eAllocationType)
                'Do nothing: deprecated

                'Profit Reversal
            Case CInt(enumComponentType.eProfitReversal)
                'Do nothing: deprecated

                'Portfolio Sizing
            Case CInt(enumComponentType.ePortfolioSizingMethod)
                'Do nothing: deprecated

                'StrategyInstance Sizing
            Case CInt(enumComponentType.eStrategyInstanceSizingMethod)
                'Do nothing: deprecated

                'Money Managment: Easy Language at position 0
            Case CInt(enumComponentType.eEasyLanguageMoneyManagement)
                'Do nothing: deprecated

                'Money Managment: .net
            Case CInt(enumComponentType.eMoneyManagement)
                ' Money-management classes expose their description through Descr rather than
                ' Description.
                Dim ipmCalc As pmInterface.IpmMoneyManagement = _
                    CType(assy.CreateInstance(c.DLLClass), pmInterface.IpmMoneyManagement)
                ipmCalc.Initialize(0) 'This is a new object, its base objects do not need to be fully initialized i.e. Account object
                c.Description = ipmCalc.Descr
                If ipmCalc.Name = String.Empty Then Exit Sub 'exclude if an Name is not set
                c.Name = ipmCalc.Name

            ' Types not listed, like the listed ones with no code, leave Name empty, so list
            ' builders skip them.
            Case Else
                Exit Sub 'exclude by Default

        End Select

    End Sub

    'Returns trading components and user added non-trading components with DLL Class
    Public Function GetTradingComponents() As DataSet

        Dim cn As SqlCeConnection = Connection()

        Dim objCmd As New SqlCeCommand
        Dim strCommand As String
        Dim ds As DataSet = Nothing

        Try
            ' Returns components of any type whose type entry has TradingStrategy = 1, together
            ' with the type name, sorted by component name.
            strCommand = "SELECT ComponentID, ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass, ComponentTypeName "
            strCommand = strCommand & "FROM Component Inner Join config_ComponentType on "
            strCommand = strCommand & " Component.ComponentType=config_ComponentType.ComponentTypeID "
            strCommand = strCommand & "Where TradingStrategy=1 "
            strCommand = strCommand & "Order by ComponentName"
            cn.Open()
            objCmd.Connection = cn
            objCmd.CommandType = CommandType.Text
            objCmd.CommandText = strCommand
            ds = New DataSet
            Dim adp As SqlCeDataAdapter = New SqlCeDataAdapter()
            adp.SelectCommand = objCmd
            adp.Fill(ds, "Components")

        Catch ex As Exception
            Throw ex
        Finally
            objCmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return ds

    End Function

    'Deletes TradingComponent from Component, Strategy, PriceSources, Instrument and Price tables
    Public Sub DeleteComponent(ByVal id As Integer)

        Using Connection()
            Connection.Open()
            Using dbCmd As New SqlCeCommand("", Connection)

                'Delete from Price, Instrument, PriceSources (price sources are "component")
                dbCmd.CommandText = "DELETE FROM Component Where ComponentType = " & CInt(enumComponentType.ePriceSource) & _
                                    " AND ComponentID=" & Convert.ToString(id)
                ' First tries the id as a price-source component; only when that delete removed a
                ' row are that source's prices, instruments and price-source rows removed too.
                If dbCmd.ExecuteNonQuery > 0 Then
                    ' Prices go before instruments because the subquery finds the instruments by
                    ' their price source.
                    dbCmd.CommandText = "DELETE FROM Price WHERE  (InstrumentId IN (SELECT     Id FROM Instrument WHERE  (PriceSourceID = " & id.ToString & ")))"
                    dbCmd.ExecuteNonQuery()
                    dbCmd.CommandText = "DELETE FROM Instrument Where PriceSourceID=" & id.ToString
                    dbCmd.ExecuteNonQuery()
                    dbCmd.CommandText = "DELETE FROM PriceSources Where PriceSourceID=" & id.ToString
                    dbCmd.ExecuteNonQuery()
                Else
                    'should probably be put into its own method.
                    'if strategy component then delete the component
                    dbCmd.CommandText = "DELETE FROM Component Where ComponentID=" & _
                                        id.ToString()
                    ' Otherwise the component is deleted by ID, whatever its type.
                    dbCmd.ExecuteNonQuery()
                End If

                'remove the strategies using this component with their instances and parameters
                Dim strategyIds As New List(Of Integer)
                ' Strategy IDs are collected, and the reader is closed before any delete runs.
                dbCmd.CommandText = "SELECT ID FROM Strategy Where ComponentID=" & id.ToString
                Using dr As SqlCeDataReader = dbCmd.ExecuteReader()
                    While dr.Read
                        strategyIds.Add(GetDBInteger(dr, "ID"))
                    End While
                End Using
                ' A separate provider instance deletes each strategy with prompting off, which
                ' also removes its instances and parameter rows even when dependencies exist.
                Dim aStrategy As New dspStrategy
                For Each strategyId As Integer In strategyIds
                    aStrategy.DeleteDetailItem(False, strategyId)
                Next

                'udpate the strategy table
                dbCmd.CommandText = "DELETE FROM Strategy Where ComponentID=" & id.ToString
                ' Runs in both branches, after DeleteDetailItem above has removed each strategy
                ' with its instances and parameters; any row left using the component goes here.
                dbCmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    'Saves Component record
    Public Sub SaveComponent(ByVal ci As ComponentInfo)

        Dim fieldID As Integer = 0
        Dim res As Object = Nothing
        Dim objCmd As SqlCeCommand = Nothing
        Dim strCommand As String = String.Empty
        Try
            Connection.Open()
            'Does this Object exist?
            'CAUTION: there is no UI check to enforce the rule that there cannot be more than 
            'one component with the same DLLName and DLLClass.
            'The business rule is that you cannot have more than one component with the same DLL/DLL Class 

            'component ID must be unique
            objCmd = New SqlCeCommand("SELECT ComponentID FROM Component WHERE DLLName=@DLLName and DLLClass=@DLLClass", Connection())
            ' The DLL name and class pair identifies a component, so an existing row with the same
            ' pair is updated rather than duplicated.
            objCmd.Parameters.Add("@DLLName", SqlDbType.NVarChar, 256).Value = ci.DLLName
            objCmd.Parameters.Add("@DLLClass", SqlDbType.NVarChar, 256).Value = ci.DLLClass
            res = objCmd.ExecuteScalar()

            ' These parameters join the two lookup parameters still on the command, and the INSERT
            ' and UPDATE reuse those two for DLLName and DLLClass.
            objCmd.Parameters.Add("@ComponentName", SqlDbType.NVarChar, 50).Value = ci.Name
            objCmd.Parameters.Add("@ComponentDescr", SqlDbType.NVarChar, 1024).Value = ci.Description
            objCmd.Parameters.Add("@ComponentType", SqlDbType.Int).Value = ci.ComponentType

            If IsNothing(res) Then
                'add
                strCommand = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLCLass) "
                strCommand = strCommand & "VALUES (@ComponentName,@ComponentDescr,@ComponentType,@DLLName,@DLLCLass)"
                objCmd.CommandText = strCommand
                objCmd.ExecuteNonQuery()
                objCmd.CommandText = "SELECT @@IDENTITY AS ['ID']"
                ' Cleared only after the insert, since the identity query takes no parameters.
                objCmd.Parameters.Clear()
                res = objCmd.ExecuteScalar()
                ' A null identity is logged and -2 is used as the ID.
                If IsDBNull(res) Then
                    PexErrorLog.Write("Error: IDENTITY is NULL after insert, Table: Component, SaveComponent")
                    fieldID = -2
                Else
                    fieldID = CType(res, Integer)
                End If
            Else
                'update
                fieldID = CType(res, Integer)
                ' Updates the row found by the DLL name and class lookup, keyed by the ID that
                ' lookup returned.
                strCommand = "UPDATE Component SET ComponentName=@ComponentName,ComponentDescr=@ComponentDescr,ComponentType=@ComponentType,"
                strCommand = strCommand & "DLLName=@DLLName,DLLCLass=@DLLCLass WHERE ComponentID = @compID"
                objCmd.CommandText = strCommand
                objCmd.Parameters.Add("@compID", SqlDbType.Int).Value = fieldID
                objCmd.ExecuteNonQuery()
            End If

            DetailId = fieldID

        Catch ex As Exception
            ' Rewrapped as in Add: the message gets a prefix and the original exception type is
            ' not passed on.
            Throw New System.Exception("Unable to save Component Record: " & ex.Message)
        Finally
            If Not IsNothing(objCmd) Then
                objCmd.Dispose()
                objCmd = Nothing
            End If
            res = Nothing
            CloseConnection()
        End Try

    End Sub

    Public Sub SaveComponent_SP(ByVal ci As ComponentInfo)

        Dim cn As SqlCeConnection = Connection()

        Dim fieldID As Integer = 0

        cn.Open()

        Try
            ' Performs the same save through a stored procedure named UpdateComponent, which
            ' receives the name, description, type, DLL name and class and gives back the
            ' component ID as its return value.
            Dim cmd As New SqlCeCommand("UpdateComponent", cn)
            cmd.CommandType = CommandType.StoredProcedure
            Dim paramComponentName As New SqlCeParameter("@ComponentName", SqlDbType.NVarChar, 50)
            paramComponentName.Value = ci.Name
            cmd.Parameters.Add(paramComponentName)
            Dim paramComponentDescr As New SqlCeParameter("@ComponentDescr", SqlDbType.NVarChar, 1024)
            paramComponentDescr.Value = ci.Description
            cmd.Parameters.Add(paramComponentDescr)
            Dim paramType As New SqlCeParameter("@ComponentType", SqlDbType.Int)
            paramType.Value = ci.ComponentType
            cmd.Parameters.Add(paramType)
            Dim paramDLL As New SqlCeParameter("@DLLName", SqlDbType.NVarChar, 256)
            paramDLL.Value = ci.DLLName
            cmd.Parameters.Add(paramDLL)
            Dim paramDLLClass As New SqlCeParameter("@DLLClass", SqlDbType.NVarChar, 256)
            paramDLLClass.Value = ci.DLLClass
            cmd.Parameters.Add(paramDLLClass)
            Dim paramReturn As New SqlCeParameter("RETURN_VALUE", SqlDbType.Int, 4)
            paramReturn.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Add(paramReturn)
            cmd.ExecuteNonQuery()
            ' The return value is read after execution and taken as the saved component ID.
            fieldID = CType(paramReturn.Value, Integer)
            DetailId = fieldID
            cmd.Dispose()

        Catch ex As Exception
            Throw New System.Exception("Unable to save Component Record: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

End Class
