Option Explicit On
Option Strict On

Imports System.Data.SqlServerCe
Imports pmStruct
Imports pmStruct.pmData
Imports pmInterface
Imports pmError
Imports pmDataSetProviders.Data

''' <summary>
''' Data Service Provider for System table maintenance.
''' </summary>
Public Class dspSystemGroup
    Inherits dspBase

    ''' <summary>
    ''' Result codes returned by GetStatus. Its checks run in a fixed order and return at the first
    ''' problem found, so when several problems exist together only one is reported; a group with no
    ''' instrument lists reports MissingInstrumentList even if some of its strategies are also
    ''' missing.
    ''' </summary>
    Public Enum StrategyGroupStatus
        StatusOK = 0
        MissingStrategies
        MissingSomeStrategies
        MissingInstrumentList
        MissingSomeSymbolLists
        MissingAllSymbolLists
    End Enum

#Region " Class Level Declarations "

    ''' <summary>
    ''' Defaults that InitializeCurrentRecord applies to a fresh record. DEFAULT_COMPRESSION and
    ''' DEFAULT_COMPRESSIONID describe the same setting, one by name and one by ID, and the
    ''' Compression getter also falls back to DEFAULT_COMPRESSION. Changing one of the pair without
    ''' the other gives a new record whose compression name and ID disagree.
    ''' </summary>
    Public Const DEFAULT_ASSETCLASS As Int32 = 3
    Public Const DEFAULT_COMPRESSION As String = "Daily"
    Public Const DEFAULT_COMPRESSIONID As Int32 = 3

    ''' <summary>
    ''' Working copy of the SystemGroup row for the loaded group. GetInfoValue, SetInfoValue,
    ''' DetailId and DetailName all read and write this record. LoadSystemGroupByID replaces it and
    ''' InitializeCurrentRecord resets it. An ID of -1 means no group is loaded.
    ''' </summary>
    Dim CurrentRecord As pmData.SystemGroupRecord
    ''' <summary>
    ''' Per-group settings object. LoadSystemGroupByID builds it, and Save builds a new one when it
    ''' inserts a group. The AssetClass, CompressionID, Compression and VolumeType setters push
    ''' their changes into it when it is set. Save persists it after writing the main row. When it
    ''' is Nothing, those setters skip the adjustment.
    ''' </summary>
    Private mProperties As pcStrategyGroupProperties
    ''' <summary>
    ''' Loaded strategy instances, in ProcessOrder. When they are saved, their array positions
    ''' become ProcessOrder 1..n. Both Nothing and an empty array mean the group has no strategy
    ''' instances.
    ''' </summary>
    Dim mStratInsts() As dspStrategyInstance
    ''' <summary>
    ''' Instrument lists attached to the group, in the order they were read or assigned. The field
    ''' is Nothing when the group has none.
    ''' </summary>
    Dim mInstLists() As dspInstrumentList
    ''' <summary>
    ''' Ranking parameters read from SystemGroup_RankingParameter, ordered by Name. The field is
    ''' Nothing when no rows exist. SaveRankingParameters writes exactly this array back.
    ''' </summary>
    Dim mRankingParms() As pmData.ParameterRecord

    ' class level declarations for money management
    Dim mMMObj As IpmMoneyManagement
    ''' <summary>
    ''' Money management parameter records. LoadMMParameters builds them from the component object
    ''' and then overlays the stored values. SaveMMParameters writes the whole array back.
    ''' </summary>
    Dim mmParms() As pmData.ParameterRecord

    ''' <summary>
    ''' Reference series settings, one record per DataIndex in DataIndex order as loaded. Each
    ''' record can carry per-trading-instrument references in InstBasedReference. Nothing means the
    ''' group defines no reference series.
    ''' </summary>
    Private mRefSeries() As pmData.ReferenceSeriesRecord
    ''' <summary>
    ''' Maps a price ID to the name of its custom session template for the current group.
    ''' LoadSessionsTemplateNames replaces this dictionary, and sets it to Nothing when the current
    ''' record has no positive ID.
    ''' </summary>
    Private mSessionTemplateNames As New Dictionary(Of Int32, String)

    ''' <summary>
    ''' Declared WithEvents so that SymbolAdded from an instrument list is forwarded by
    ''' mdspIL_SymbolAdded. Only the object currently held in this field is hooked. When several
    ''' lists are created one after another, only the last one's events are forwarded.
    ''' </summary>
    Private WithEvents mdspIL As dspInstrumentList = Nothing

#End Region

    Public Sub New()
        MyBase.New()
        PerformDataSetInit()

        ' set this up here in case it isn't set later by the ssgcontrol,
        ' required for GetCustomSessionsList to load custom sessions default list (PMEN-1814)
        mProperties = Nothing
    End Sub

#Region " dspBase Overrides "

    ''' <summary>
    ''' Type key that this class passes to DetailNotFoundException and DuplicateDetailName when it
    ''' throws them.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As String
        Get
            Return "SystemGroup"
        End Get
    End Property

    ''' <summary>
    ''' Localized display name, singular by default. SaveDetails uses it in the text of its save
    ''' prompt.
    ''' </summary>
    Public Overrides Function PrettyType(Optional plural As Boolean = False) As String
        Return If(plural, pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGY_GROUPS, pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_STRATEGY_GROUP)
    End Function

    ''' <summary>
    ''' Deletes a group together with the rows that hang off it. A negative ID means the loaded
    ''' group. If portfolios still reference the group and prompt is True, nothing is deleted and
    ''' the dependency DataSet is returned for the caller to show. With prompt False the delete goes
    ''' ahead regardless of dependencies. In every case the returned DataSet carries the dependency
    ''' result.
    ''' </summary>
    Public Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Int32 = -1) As DataSet
        Dim bCurrentDetailDeleted As Boolean = False
        Dim ds As DataSet = Nothing

        ' See if we are deleting the current object
        If ID < 0 Then ID = DetailId
        ' Captured before anything is deleted, so the in-memory record can be reset afterward when
        ' the removed group is the one currently loaded.
        bCurrentDetailDeleted = (ID = DetailId)

        ds = CreateDependencyDataset()
        CheckForDependencies(ds, ID)
        ' Dependencies block the delete only when prompt is also True. Example: two portfolios
        ' link to the group. With prompt True, the method returns a DataSet listing both. With
        ' prompt False, it deletes the group, and the Portfolio_SystemGroup links go with it.
        If GetDependencyCount(ds) > 0 And prompt Then
            Return ds
        End If

        ' Delete associated strategy instances
        DeleteAssociatedStrategyInstances(ID)

        ' if we are here, then we are physically deleting system group
        Dim cn As SqlCeConnection = Connection
        ' The commands are created up front so the Finally block can dispose them even if Open
        ' fails.
        Dim cmdDelete As New SqlCeCommand
        Dim cmdDeleteRP As New SqlCeCommand
        Dim cmdDeleteIL As New SqlCeCommand
        Try
            cn.Open()

            ' Child rows are deleted before the SystemGroup row itself, in this order: portfolio
            ' links, ranking config, money management parameters, per-instrument reference rows,
            ' reference series, and instrument list links. The ID is formatted from an Int32.
            Dim SQL As String = "Delete From Portfolio_SystemGroup Where SystemGroupId=" & ID.ToString
            cmdDeleteIL = New SqlCeCommand(SQL, cn)
            cmdDeleteIL.ExecuteNonQuery()
            ' delete ranking parameters
            SQL = "Delete From StrategyGroup_Config Where StrategyGroupId=" & ID.ToString
            cmdDeleteRP = New SqlCeCommand(SQL, cn)
            cmdDeleteRP.ExecuteNonQuery()
            ' delete moneymanagement parameters
            SQL = "Delete From StrategyGroup_MMParameter Where StrategyGroupId=" & ID.ToString
            cmdDeleteRP = New SqlCeCommand(SQL, cn)
            cmdDeleteRP.ExecuteNonQuery()

            ' delete reference instruments
            SQL = "Delete From StrategyGroup_RefInstPerTradingInst Where StrategyGroupId=" & ID.ToString
            cmdDeleteRP = New SqlCeCommand(SQL, cn)
            cmdDeleteRP.ExecuteNonQuery()
            SQL = "Delete From StrategyGroup_ReferenceInstrument Where StrategyGroupId=" & ID.ToString
            cmdDeleteRP = New SqlCeCommand(SQL, cn)
            cmdDeleteRP.ExecuteNonQuery()

            ' delete instrument lists
            SQL = "Delete From SystemGroup_InstrumentList Where SystemGroupId=" & ID.ToString
            cmdDeleteRP = New SqlCeCommand(SQL, cn)
            cmdDeleteRP.ExecuteNonQuery()

            ' delete SystemGroup
            SQL = "Delete From SystemGroup WHERE ID=" & ID.ToString
            cmdDelete = New SqlCeCommand(SQL, cn)
            cmdDelete.ExecuteNonQuery()
            ' Resetting the working record means DetailId no longer names a group that has just
            ' been removed.
            If bCurrentDetailDeleted Then
                InitializeCurrentRecord()
            End If
        Catch ex As Exception
            Throw
        Finally
            cmdDelete.Dispose()
            cmdDeleteRP.Dispose()
            cmdDeleteIL.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
        ' Raised only after every delete succeeded and the connection has been closed; an
        ' exception above skips it.
        RaiseDetailDeletedEvent(ID)

        Return ds

    End Function

    ''' <summary>
    ''' Reads and writes the working record's ID directly. Setting it does not load or save
    ''' anything, and DetailName behaves the same way.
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
    ''' Column names are matched without regard to case, through ToUpper. Any name not listed,
    ''' including "ID", falls to Case Else and returns the record ID, so a misspelled column yields
    ''' the ID rather than an error.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpper
            Case "NAME"
                Return CurrentRecord.Name
            Case "MODIFIED"
                Return CurrentRecord.Modified
            Case "COMPRESSIONID"
                Return CurrentRecord.Compression
            Case "COMPRESSION"
                Return CurrentRecord.CompressionName
            Case "MINUTES"
                Return CurrentRecord.Minutes
            Case "BARSREQUIRED"
                Return CurrentRecord.BarsRequired
            Case "VOLUMETYPE"
                Return CurrentRecord.VolumeType
            Case "MONEYMANAGEMENTCOMPONENTID"
                Return CurrentRecord.MoneyManagementComponentID
            Case "RANKINGCOMPONENTID"
                Return CurrentRecord.RankingComponentID
            Case "RANKINGCOMPRESSION"
                Return CurrentRecord.RankingCompression
            Case "RANKINGMINUTEBARS"
                Return CurrentRecord.RankingMinuteBars
            Case "RANKINGCALCCOMPRESSION"
                Return CurrentRecord.RankingCalcCompression
            Case "RANKINGCALCMINUTEBARS"
                Return CurrentRecord.RankingCalcMinuteBars
            Case "RANKINGFILTERMETHOD"
                Return CurrentRecord.RankingFilterMethod
            Case "RANKINGFILTERLIMIT"
                Return CurrentRecord.RankingFilterLimit
            Case "RANKINGBARSREQUIRED"
                Return CurrentRecord.RankingBarsRequired
            Case "ASSETCLASS"
                Return CurrentRecord.AssetClass
            Case "SESSIONSTARTTIME"
                Return CurrentRecord.SessionStartTime
            Case "SESSIONENDTIME"
                Return CurrentRecord.SessionEndTime
            Case Else
                Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' Writes one field of the working record; nothing is persisted until Save runs. Names not
    ''' listed are ignored. The result is False for every column because bResult is never changed.
    ''' "MODIFIED" can be read through GetInfoValue but cannot be written here.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Dim bResult As Boolean = False
        Select Case sColumn.ToUpper
            Case "NAME"
                CurrentRecord.Name = CStr(sValue)
            ' The compression ID and name are kept in step: setting either one recomputes the
            ' other through the base class lookups. Setting both means the later call decides the
            ' outcome.
            Case "COMPRESSIONID"
                CurrentRecord.Compression = CInt(sValue)
                CurrentRecord.CompressionName = GetCompressionFromID(CurrentRecord.Compression)
            Case "COMPRESSION"
                CurrentRecord.CompressionName = Convert.ToString(sValue)
                CurrentRecord.Compression = GetCompressionIDFromName(CurrentRecord.CompressionName)
            Case "MINUTES"
                CurrentRecord.Minutes = CInt(sValue)
            Case "BARSREQUIRED"
                CurrentRecord.BarsRequired = CInt(sValue)
            Case "VOLUMETYPE"
                CurrentRecord.VolumeType = CInt(sValue)
            Case "MONEYMANAGEMENTCOMPONENTID"
                CurrentRecord.MoneyManagementComponentID = CInt(sValue)
            Case "RANKINGCOMPONENTID"
                CurrentRecord.RankingComponentID = CInt(sValue)
            ' Changing the ranking compression overwrites RankingMinuteBars: an ID above 2 clears
            ' it to 0, and an ID of 2 or below sets it to 60. Example: RankingCompression 5 gives
            ' RankingMinuteBars 0, and RankingCompression 1 gives 60. A custom minute value
            ' therefore has to be set after the compression.
            Case "RANKINGCOMPRESSION"
                CurrentRecord.RankingCompression = CInt(sValue)
                If CurrentRecord.RankingCompression > 2 Then
                    CurrentRecord.RankingMinuteBars = 0
                Else
                    ' Adjust the minutes for minute compressions
                    CurrentRecord.RankingMinuteBars = 60   ' Just put 60 in for the default hour
                End If
            Case "RANKINGMINUTEBARS"
                CurrentRecord.RankingMinuteBars = CInt(sValue)
            ' The same pairing applies to the calculation compression and RankingCalcMinuteBars:
            ' an ID above 2 gives 0, otherwise 60.
            Case "RANKINGCALCCOMPRESSION"
                CurrentRecord.RankingCalcCompression = CInt(sValue)
                If CurrentRecord.RankingCalcCompression > 2 Then
                    CurrentRecord.RankingCalcMinuteBars = 0
                Else
                    ' Adjust the minutes for minute compressions
                    CurrentRecord.RankingCalcMinuteBars = 60   ' Just put 60 in for the default hour
                End If
            Case "RANKINGCALCMINUTEBARS"
                CurrentRecord.RankingCalcMinuteBars = CInt(sValue)
            Case "RANKINGFILTERMETHOD"
                CurrentRecord.RankingFilterMethod = CInt(sValue)
            Case "RANKINGFILTERLIMIT"
                CurrentRecord.RankingFilterLimit = CDbl(sValue)
            ' This case only raises BarsRequired, never lowers it. Example: with BarsRequired 150,
            ' setting RankingBarsRequired to 200 gives BarsRequired 200. A later
            ' RankingBarsRequired of 100 leaves BarsRequired at 200.
            Case "RANKINGBARSREQUIRED"
                CurrentRecord.RankingBarsRequired = CInt(sValue)
                If CurrentRecord.RankingBarsRequired > CurrentRecord.BarsRequired Then
                    CurrentRecord.BarsRequired = CurrentRecord.RankingBarsRequired
                End If
            ' Unlike the AssetClass property, this path does not tell mProperties about the
            ' change.
            Case "ASSETCLASS"
                CurrentRecord.AssetClass = CInt(sValue)
            Case "SESSIONSTARTTIME"
                CurrentRecord.SessionStartTime = CInt(sValue)
            Case "SESSIONENDTIME"
                CurrentRecord.SessionEndTime = CInt(sValue)
        End Select
        Return bResult
    End Function

    ''' <summary>
    ''' Display name of the ranking component. A component ID of 0 gives the localized "none" text.
    ''' If the component lookup throws, the result is an empty string rather than an error.
    ''' </summary>
    ReadOnly Property RankingName() As String
        Get
            If CurrentRecord.RankingComponentID = 0 Then
                Return pmResources.Properties.Resources.STR_NONE
            End If
            Dim name As String = String.Empty
            Try
                Dim dspStrat As New dspStrategy
                Dim CompInfo As pmData.ComponentInfo = dspStrat.ComponentByID(CurrentRecord.RankingComponentID)
                name = CompInfo.Name
            Catch ex As Exception
                ' If this system is corrupt, then the name cannot be retrieved
            End Try
            Return name
        End Get
    End Property

    ''' <summary>
    ''' Uses the same lookup as RankingName but returns the component's description. The result is
    ''' an empty string for ID 0 or for a failed lookup.
    ''' </summary>
    ReadOnly Property RankingDescription() As String
        Get
            If CurrentRecord.RankingComponentID = 0 Then
                Return ""
            End If
            Dim desc As String = String.Empty
            Try
                Dim dspStrat As New dspStrategy
                Dim CompInfo As pmData.ComponentInfo = dspStrat.ComponentByID(CurrentRecord.RankingComponentID)
                desc = CompInfo.Description
            Catch ex As Exception
                ' If this system is corrupt, then the name cannot be retrieved
            End Try
            Return desc
        End Get
    End Property

    ''' <summary>
    ''' Returns and replaces the array reference itself. Changes made to its elements are written by
    ''' SaveRankingParameters on the next Save.
    ''' </summary>
    Property RankingParms() As pmData.ParameterRecord()
        Get
            Return mRankingParms
        End Get
        Set(ByVal Value As pmData.ParameterRecord())
            mRankingParms = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads a group into the working record. A negative id means the current group; if DetailId is
    ''' also negative there is nothing to load. The data is read only when the id differs from
    ''' DetailId or forceReload is set. Otherwise the in-memory data is kept and only the loaded
    ''' event is raised.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Int32 = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        ' See if we are loading the current record
        If id < 0 Then id = DetailId
        If id < 0 Then Exit Sub
        If RejectLoadDetails Then Exit Sub

        ' Cleared before the attempt event is raised, so a True value seen afterward can only have
        ' come from a handler of that event.
        CancelSaveFlag = False

        ' The attempt event fires only when switching to a different group. Handlers veto the
        ' switch by setting CancelSaveFlag, which is checked right after.
        If DetailId <> id Then RaiseLoadDetailAttemptEvent(DetailId, id)
        If DetailId <> id Or forceReload Then
            If CancelSaveFlag Then      'a module has canceled the save/load
                CancelSaveFlag = False
                Return
            End If

            ' Any failure during the load, whether from the database or a component, surfaces as
            ' DetailNotFoundException carrying the type and id. The original exception is not
            ' attached.
            Try
                LoadSystemGroupByID(id)
            Catch ex As Exception
                Throw New dspExceptions.DetailNotFoundException(Type, id)
            End Try

            ' Set after the load, so DetailId equals the requested id even when no row matched and
            ' CurrentRecord kept its default ID of -1.
            DetailId = id
            DetailName = CurrentRecord.Name
        End If

        ' raise the event that says that the detail has been loaded
        If Not supressDetailLoadEvent Then RaiseDetailLoadedEvent(False)
    End Sub

    ' Saves the current system to the database
    Public Overrides Function SaveDetails(Optional prompt As Boolean = False, Optional savingOnLeave As Boolean = False) As Boolean
        ' A DetailId of -1 means the group was never loaded or saved, so there is nothing to write
        ' and the call reports success.
        If DetailId = -1 Then Return True

        ' When prompting: Yes falls through to the save. Cancel aborts and returns False. No
        ' discards the edits by reloading the record from the database with forceReload, then
        ' returns True without saving.
        If prompt Then
            ' Ask to save the current record
            Dim yesnoBox As New pmMessageBoxes.YesNoBox(String.Format(pmResources.Properties.Resources.STR_SAVE_CHANGES_PROMPT, PrettyType(False), DetailName), String.Format(pmResources.Properties.Resources.STR_SAVE_CHANGES_TITLE, PrettyType(False)), "Yes", "No")
            Dim dr As System.Windows.Forms.DialogResult = CType(yesnoBox, System.Windows.Forms.Form).ShowDialog
            Select Case dr
                Case System.Windows.Forms.DialogResult.Yes   ' We need to save the current job and then perform the action
                Case System.Windows.Forms.DialogResult.Cancel
                    Return False
                Case System.Windows.Forms.DialogResult.No    ' Don't save the current job, just reload it so no change is left over from what was in the database
                    LoadDetails(-1, True, False)
                    Return True
            End Select
        End If

        ' Save returns -2 when it has no group ID to give, as for an empty name.
        Dim savedId As Integer = Save(CurrentRecord)
        ' Any negative result from Save makes this method return False and leaves DetailId
        ' unchanged.
        If savedId < 0 Then Return False
        ' On success, the ID from Save becomes the current DetailId; for an insert this is the new
        ' identity value.
        DetailId = savedId

        ' Don't reload the object, just update the modified date since it wipes out the user entered values
        ' if the user is saving from the ssgcontrol
        CurrentRecord.Modified = Now()

        Return True
    End Function

    ''' <summary>
    ''' Resets the working record to the defaults for a new group and drops the loaded strategy
    ''' instances, instrument lists, properties and reference series. It does not clear ranking
    ''' parameters, money management parameters, session template names, SessionStartTime or
    ''' SessionEndTime.
    ''' </summary>
    Public Overrides Sub InitializeCurrentRecord()
        CurrentRecord.ID = -1
        CurrentRecord.Name = String.Empty
        CurrentRecord.Modified = Now

        ' changed to defaults from constants, this is a place when called from loaddetail
        CurrentRecord.AssetClass = DEFAULT_ASSETCLASS
        CurrentRecord.Compression = DEFAULT_COMPRESSIONID
        CurrentRecord.CompressionName = DEFAULT_COMPRESSION

        CurrentRecord.Minutes = 0  ' real numbers are set when the ui loads and sets the info value
        CurrentRecord.VolumeType = 1 ' default to shares
        CurrentRecord.MoneyManagementComponentID = 0
        CurrentRecord.BarsRequired = 0
        CurrentRecord.RankingComponentID = 0
        CurrentRecord.RankingCompression = 0
        CurrentRecord.RankingMinuteBars = 0
        CurrentRecord.RankingCalcCompression = 0
        CurrentRecord.RankingCalcMinuteBars = 0
        CurrentRecord.RankingFilterLimit = 0
        CurrentRecord.RankingFilterMethod = 0
        CurrentRecord.RankingBarsRequired = 0

        mStratInsts = Nothing
        mInstLists = Nothing

        ' Set the properties object to nothing
        mProperties = Nothing

        ' re-set reference series:
        mRefSeries = Nothing
    End Sub

    ''' <summary>
    ''' Throws DuplicateDetailName when a SystemGroup row has this exact name. The query does not
    ''' exclude the loaded group's own ID, so checking a group's unchanged name reports it as a
    ''' duplicate of itself.
    ''' </summary>
    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        'open the connection
        Dim Sql As String = "SELECT * FROM SystemGroup Where Name=@Name"

        Using Cn As SqlCeConnection = Connection()
            Cn.Open()

            'create the command
            Using cmd As New SqlCeCommand(Sql, Cn)
                'add the parameters
                Dim name As SqlCeParameter = cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                name.Value = sName


                Using rsDetail As SqlCeDataReader = cmd.ExecuteReader()
                    If rsDetail.Read Then
                        ' We have a Duplicate
                        Throw New dspExceptions.DuplicateDetailName(Type, sName)

                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists every group, ordered by name, through SystemGroupList with no filter.
    ''' </summary>
    Public Overrides Function DetailList(Optional ByVal id As Int32 = -1) As DataSet
        Return SystemGroupList(id, "")
    End Function

    ''' <summary>
    ''' searchCriteria is inserted verbatim after WHERE, so it must be a complete SQL condition on
    ''' SystemGroup columns. Example: "AssetClass=2" produces "SELECT
    ''' [ID],[Name],AssetClass,Modified FROM SystemGroup Where AssetClass=2 Order by [Name]". An
    ''' empty string returns every group.
    ''' </summary>
    Function SearchDetailList(Optional ByVal id As Int32 = -1, Optional ByVal searchCriteria As String = "") As DataSet
        Return SystemGroupList(id, searchCriteria)
    End Function


    ''' <summary>
    ''' Counts the rows in the database on each read, not the groups held in memory.
    ''' </summary>
    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Return SystemGroupCount()
        End Get
    End Property

    ''' <summary>
    ''' Checks the database for a row with the given ID. Unlike LoadDetails and DeleteDetailItem, a
    ''' negative id is not replaced by DetailId, so the default of -1 looks for a row with ID -1.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean

        Dim cn As SqlCeConnection = Connection()
        Dim bExists As Boolean = False
        Dim cmdDetail As New SqlCeCommand
        Dim rsDetail As SqlCeDataReader = Nothing
        Dim Sql As String

        Try
            Sql = "SELECT ID from SystemGroup  "
            Sql = Sql & "Where id = " & id.ToString
            cn.Open()
            cmdDetail = New SqlCeCommand(Sql, cn)
            rsDetail = cmdDetail.ExecuteReader
            bExists = rsDetail.Read
            rsDetail.Close()
            rsDetail = Nothing

        Catch ex As Exception
            Throw

        Finally
            If Not rsDetail Is Nothing Then
                rsDetail.Close()
            End If
            cmdDetail.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return bExists
    End Function

    ''' <summary>
    ''' Groups carry no description: the getter returns an empty string and the setter discards the
    ''' value.
    ''' </summary>
    Overrides Property Description() As String
        Get
            Return String.Empty
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Builds the price interval label. Minute and second compressions both take their count from
    ''' the Minutes field. Example: compression MINUTE with Minutes 15 gives "15" followed by the
    ''' minute-bars suffix resource. Any compression other than the four named cases falls back to
    ''' CompressionName.
    ''' </summary>
    Function GetPriceIntervalString() As String

        Select Case CurrentRecord.Compression
            Case CompressionType.MINUTE
                Return Convert.ToString(CurrentRecord.Minutes) & pmResources.Properties.Resources.STR_COMPRESSION_NAME_SUFFIX_MINUTE_BARS
            Case CompressionType.SECOND
                Return Convert.ToString(CurrentRecord.Minutes) & pmResources.Properties.Resources.STR_COMPRESSION_NAME_SUFFIX_SECOND_BARS
            Case CompressionType.DAILY
                Return pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_DAILY
            Case CompressionType.WEEKLY
                Return pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_WEEKLY
            Case Else
                Return CurrentRecord.CompressionName
        End Select

    End Function

    ''' <summary>
    ''' Classifies the loaded group by checking, in order: no strategy instances, no instrument
    ''' lists, empty symbol lists, then missing strategies. Each non-OK result is also written to
    ''' the error log with the group name. A strategy instance whose status is Missing or
    ''' NotVerified counts as missing.
    ''' </summary>
    Function GetStatus() As StrategyGroupStatus
        If StrategyInstanceIDs Is Nothing OrElse StrategyInstanceIDs.Length = 0 Then
            PexErrorLog.Write("StrategyGroup does not have any strategies in it: " & CurrentRecord.Name)
            Return StrategyGroupStatus.MissingStrategies
        End If

        ' next add check if list of instruments is empty
        If InstrumentListIDs Is Nothing OrElse InstrumentListIDs.Length = 0 Then
            PexErrorLog.Write("StrategyGroup does not have any instrument lists in it: " & CurrentRecord.Name)
            Return StrategyGroupStatus.MissingInstrumentList
        End If

        ' check the list of strategies to see if there are any that are missing
        Dim num_missing_strats As Integer = 0
        For Each si As dspStrategyInstance In StrategyInstances
            If si.Status = enumStrategyInstanceStatus.Missing OrElse si.Status = enumStrategyInstanceStatus.NotVerified Then
                num_missing_strats += 1
            End If
        Next

        ' extract the empty lists
        Dim markers As IList(Of String) = Me.GetEmptySymbolListNames()
        ' Empty symbol lists are checked first, but when only some lists are empty, missing
        ' strategies still take precedence. Example: with 3 lists, 1 of them empty, and 2 of 4
        ' strategies missing, the result is MissingSomeStrategies. If all 3 lists are empty, the
        ' result is MissingAllSymbolLists whatever the strategies. With 1 empty list and no
        ' missing strategies, the result is MissingSomeSymbolLists.
        If markers.Count > 0 Then
            If markers.Count = Me.InstrumentLists.Length Then
                PexErrorLog.Write("StrategyGroup does not have symbol lists in it: " & CurrentRecord.Name)
                Return StrategyGroupStatus.MissingAllSymbolLists
            End If
            If num_missing_strats > 0 Then
                PexErrorLog.Write("StrategyGroup has missing/invalid strategies in it: " & CurrentRecord.Name)
                ' Having every strategy missing is reported as MissingStrategies, the same code as
                ' having no strategies. Example: 4 of 4 missing gives MissingStrategies; 1 of 4
                ' gives MissingSomeStrategies.
                If num_missing_strats = Me.StrategyInstances.Length Then
                    Return StrategyGroupStatus.MissingStrategies
                Else
                    Return StrategyGroupStatus.MissingSomeStrategies
                End If
            End If
            PexErrorLog.Write("StrategyGroup has missing symbol lists in it: " & CurrentRecord.Name)
            Return StrategyGroupStatus.MissingSomeSymbolLists
        End If

        If num_missing_strats > 0 Then
            PexErrorLog.Write("StrategyGroup has missing/invalid strategies in it: " & CurrentRecord.Name)
            If num_missing_strats = Me.StrategyInstances.Length Then
                Return StrategyGroupStatus.MissingStrategies
            Else
                Return StrategyGroupStatus.MissingSomeStrategies
            End If
        End If

        ' passed all checks, must be OK
        Return StrategyGroupStatus.StatusOK


    End Function

    ''' <summary>
    ''' A list counts as empty when its Instruments is Nothing and its status is not IsNew, so a
    ''' newly created list is not reported. InstrumentLists must not be Nothing here; GetStatus
    ''' reaches this call only after its InstrumentListIDs check has confirmed that lists exist.
    ''' </summary>
    Function GetEmptySymbolListNames() As IList(Of String)
        Dim names As New List(Of String)

        ' check if any of the lists are missing (ie. never saved to db) or empty
        For Each instlist As dspInstrumentList In Me.InstrumentLists
            If instlist.Instruments Is Nothing AndAlso instlist.Status <> dspInstrumentList.enumInstrumentListStatus.IsNew Then
                names.Add(instlist.DetailName)
            End If
        Next

        Return names
    End Function

    ''' <summary>
    ''' Returns one "GroupName dataN" entry per reference series whose reference is not set, joined
    ''' with newlines. The result is empty when nothing is undefined or there are no reference
    ''' series. A series counts when it is flagged Undefined. It also counts when it has
    ''' RefInstrumentID 0, does not use the trading instrument, and either has no per-instrument
    ''' records or has one with reference ID 0. Example: group "G" with data1 at RefInstrumentID 0
    ''' and no per-instrument records gives "G data1".
    ''' </summary>
    Function GetUndefinedReferenceSymbols() As String
        ' first check if there are any undefined reference symbols 
        Dim undef As String = String.Empty
        If Me.mRefSeries Is Nothing Then Return undef
        For Each refSeries As pmData.ReferenceSeriesRecord In mRefSeries
            If refSeries.Undefined Then
                undef = undef & Me.CurrentRecord.Name & " data" & Convert.ToString(refSeries.DataIndex)
            ElseIf refSeries.RefInstrumentID = 0 And Not refSeries.UseTradingInstrument Then
                If refSeries.InstBasedReference IsNot Nothing AndAlso refSeries.InstBasedReference.Count > 0 Then
                    ' The loop stops at the first unresolved trading instrument, so a series is
                    ' listed once however many of its instruments lack a reference.
                    For idx As Int32 = 0 To refSeries.InstBasedReference.Count - 1
                        If refSeries.InstBasedReference(idx).ReferenceInstrumentID = 0 Then
                            ' found undefined, no need to continue checking
                            If Not String.IsNullOrEmpty(undef) Then undef = undef & ControlChars.NewLine
                            undef = undef & Me.CurrentRecord.Name & " data" & Convert.ToString(refSeries.DataIndex)
                            Exit For
                        End If
                    Next
                Else
                    ' old reference series is undefined
                    If Not String.IsNullOrEmpty(undef) Then undef = undef & ControlChars.NewLine
                    undef = undef & Me.CurrentRecord.Name & " data" & Convert.ToString(refSeries.DataIndex)
                    Continue For
                End If
            End If
        Next
        Return undef
    End Function

    ''' <summary>
    ''' Given a priceID, returns the session template name
    ''' </summary>
    ''' <param name="priceId"></param>
    ''' <returns></returns>
    Function GetSessionsTemplateName(ByVal priceId As Int32) As String
        ' Returns an empty string for a price ID of 0 or below, or for a price with no custom
        ' session template. The dictionary is filled by LoadSessionsTemplateNames during a load.
        If priceId > 0 AndAlso Me.mSessionTemplateNames.ContainsKey(priceId) Then
            Return mSessionTemplateNames(priceId)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Opens its own connection and refreshes the session template names for the current record.
    ''' The connection is closed and disposed even when an error occurs.
    ''' </summary>
    Sub LoadSessionsTemplateNames()
        Dim cn As SqlCeConnection = Connection()
        Try
            cn.Open()
            LoadSessionsTemplateNames(cn, CurrentRecord.ID)
        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns a dictionary of unique instruments based on the instrument lists attached
    ''' to this system group.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Probably should be placed in dspSystem, but its used so here to save coding.</remarks>
    Function GetCurrentInstruments() As Dictionary(Of Int32, pmData.InstrumentRecord)
        ' Merges the instruments of the attached lists into one dictionary keyed by instrument ID.
        ' An instrument present in several lists is kept once, taken from the first list that
        ' contains it. The result is an empty dictionary when no lists are attached.
        Dim instruments As New Dictionary(Of Int32, pmData.InstrumentRecord)

        If mInstLists Is Nothing Then Return instruments

        For iList As Integer = 0 To mInstLists.Length - 1
            ' Could have null values due to calling sequence so make sure the list has been loaded
            If IsNothing(mInstLists(iList).Instruments) Then
                mInstLists(iList).LoadDetails(-1, True, False)
            End If
            If Not IsNothing(mInstLists(iList).Instruments) Then
                For Each inst As pmData.InstrumentRecord In mInstLists(iList).Instruments
                    If Not instruments.ContainsKey(inst.ID) Then
                        instruments.Add(inst.ID, inst)
                    End If
                Next
            End If
        Next

        Return instruments
    End Function

    ''' <summary>
    ''' Load the SessionNames in to the collection mSessionTemplateNames
    ''' </summary>
    ''' <param name="Conn"></param>
    ''' <param name="SystemGroupID"></param>
    Private Sub LoadSessionsTemplateNames(ByVal Conn As SqlCeConnection, ByVal SystemGroupID As Int32)
        ' The guard checks the loaded record's ID, not the SystemGroupID argument. With no saved
        ' group the dictionary becomes Nothing rather than empty. The connection passed in is used
        ' and left open for the caller.
        If Me.CurrentRecord.ID <= 0 Then
            Me.mSessionTemplateNames = Nothing
            Return
        End If

        Dim cmdSMovingDetail As SqlCeCommand = Nothing
        Dim rsDetail As SqlCeDataReader = Nothing
        Dim Sql As String = "SELECT PriceID, SessionTemplateName FROM SystemGroup_Instrument_Sessions WHERE SystemGroupID=" & SystemGroupID.ToString()
        Dim PriceSettings As Integer = 0
        Dim SessionName As String = String.Empty
        Me.mSessionTemplateNames = New Dictionary(Of Int32, String)

        Try
            cmdSMovingDetail = New SqlCeCommand(Sql, Conn)
            rsDetail = cmdSMovingDetail.ExecuteReader

            While rsDetail.Read
                PriceSettings = dspBase.GetDBInteger(rsDetail, "PriceID")
                SessionName = dspBase.GetDBString(rsDetail, "SessionTemplateName")

                ' When the table holds several rows for one price ID, the first row read is kept.
                If Not Me.mSessionTemplateNames.ContainsKey(PriceSettings) Then
                    Me.mSessionTemplateNames.Add(PriceSettings, SessionName)
                End If

            End While

            rsDetail.Close()
            rsDetail = Nothing

        Catch ex As Exception
            Throw
        Finally
            If Not rsDetail Is Nothing Then rsDetail.Close()
            cmdSMovingDetail.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Fills DependencyDS with each portfolio that links to the group, ordered by portfolio name.
    ''' It then records the count and a status message through the base class helpers.
    ''' DeleteDetailItem uses this count to decide whether to stop and return the dataset.
    ''' </summary>
    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, ByVal ID As Integer)
        Dim cn As SqlCeConnection = Connection
        Dim cmdDependencies As New SqlCeCommand
        Dim rsDependencies As SqlCeDataReader = Nothing
        Dim SQL As String
        Dim DependencyID As Integer = 0
        Dim DependencyName As String = String.Empty
        Dim DependencyCount As Integer = 0

        Try
            SQL = "SELECT ID, [Name] "
            SQL = SQL & "FROM Portfolio_SystemGroup Inner Join Portfolio on Portfolio_SystemGroup.PortfolioID=Portfolio.ID "
            SQL = SQL & "Where SystemGroupId = " & ID.ToString & " "
            SQL = SQL & "Order by Name"

            cn.Open()
            cmdDependencies = New SqlCeCommand(SQL, cn)
            rsDependencies = cmdDependencies.ExecuteReader
            While rsDependencies.Read
                DependencyID = dspBase.GetDBInteger(rsDependencies, "ID")
                DependencyName = dspBase.GetDBString(rsDependencies, "Name")
                ' add dependencies of different object types here if more than one
                AddDependency(DependencyDS, "Portfolio", DependencyID, DependencyName)
                DependencyCount += 1
            End While

            ' set the dependency status
            SetDependencyStatus(DependencyDS, DependencyCount, "Dependencies Detected for System Group")
        Catch ex As Exception
            Throw
        Finally
            If Not rsDependencies Is Nothing Then rsDependencies.Close()
            cmdDependencies.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Removes each strategy instance linked to the group through dspStrategyInstance, passing
    ''' False for prompt. IDs of zero or below are skipped.
    ''' </summary>
    Private Sub DeleteAssociatedStrategyInstances(ByVal ID As Integer)
        Dim oSI As New dspStrategyInstance
        Dim lstIDs As List(Of Int32) = GetStrategyInstanceIDs(ID)
        If Not lstIDs Is Nothing Then
            For Each stratid As Int32 In lstIDs
                If stratid > 0 Then oSI.DeleteDetailItem(False, stratid)
            Next
        End If
        oSI = Nothing
    End Sub

    ''' <summary>
    ''' Runs a COUNT over SystemGroup and returns 0 if no row comes back.
    ''' </summary>
    Private Function SystemGroupCount() As Integer
        Dim cn As SqlCeConnection = Connection
        Dim cmdDetailCount As New SqlCeCommand
        Dim rsDetail As SqlCeDataReader = Nothing
        Dim DetailCount As Integer = 0

        Try
            cmdDetailCount.Connection = cn
            cmdDetailCount.CommandType = CommandType.Text
            cmdDetailCount.CommandText = "SELECT Count([ID]) as DetailCount From SystemGroup"
            cn.Open()
            rsDetail = cmdDetailCount.ExecuteReader
            If rsDetail.Read() Then
                DetailCount = dspBase.GetDBInteger(rsDetail, "DetailCount")
            End If

        Catch ex As Exception
            Throw
        Finally
            If Not rsDetail Is Nothing Then rsDetail.Close()
            cmdDetailCount.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return DetailCount

    End Function

#End Region

    ''' <summary>
    ''' True for every compression except minute, second and tick, so weekly and any unrecognized
    ''' compression ID count as daily.
    ''' </summary>
    ReadOnly Property IsDaily() As Boolean
        Get
            If Me.CurrentRecord.Compression = CompressionType.MINUTE Or Me.CurrentRecord.Compression = CompressionType.SECOND Or Me.CurrentRecord.Compression = CompressionType.TICK Then
                Return False
            Else
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Searches the attached lists by ID and returns the first match, or Nothing when no list
    ''' matches or none are attached.
    ''' </summary>
    Function InstrumentList(ByVal iInstrumentListID As Int32) As dspInstrumentList
        If mInstLists Is Nothing Then Return Nothing
        For iList As Integer = 0 To mInstLists.Count - 1
            If mInstLists(iList).DetailId = iInstrumentListID Then Return mInstLists(iList)
        Next

        Return Nothing
    End Function

    ReadOnly Property InstrumentLists() As dspInstrumentList()
        Get
            Return mInstLists
        End Get
    End Property

    ''' <summary>
    ''' The getter returns Nothing both when there are no lists and when the array is empty; it
    ''' never returns a zero-length array.
    ''' </summary>
    Property InstrumentListIDs() As Int32()
        Get
            If mInstLists Is Nothing Then Return Nothing
            Dim cnt As Integer = mInstLists.Length
            If cnt = 0 Then Return Nothing
            Dim lists(cnt - 1) As Integer
            For list As Integer = 0 To cnt - 1
                lists(list) = mInstLists(list).DetailId
            Next
            Return lists
        End Get
        Set(ByVal value As Int32())
            ' Setting the IDs rebuilds the list array in the order given. Lists already loaded
            ' with a matching ID are reused as the same objects; the rest are created and loaded
            ' from the database. Example: loaded [5, 8] set to [8, 9] gives [existing 8, newly
            ' loaded 9] and drops 5. Nothing or an empty array clears the lists.
            If value Is Nothing Then
                mInstLists = Nothing
            Else
                Dim cnt As Integer = value.Length
                If cnt = 0 Then
                    mInstLists = Nothing
                    Return
                End If
                Dim lists(cnt - 1) As dspInstrumentList
                For lIdx As Integer = 0 To cnt - 1
                    Dim existing As Boolean = False
                    If mInstLists IsNot Nothing Then
                        For Each instList As dspInstrumentList In mInstLists
                            If value(lIdx) = instList.DetailId Then
                                existing = True
                                lists(lIdx) = instList
                                Exit For
                            End If
                        Next
                    End If
                    If Not existing Then
                        ' Assigned through the WithEvents field so the newly loaded list's
                        ' SymbolAdded events reach mdspIL_SymbolAdded.
                        mdspIL = New dspInstrumentList
                        mdspIL.LoadDetails(value(lIdx), False, False)
                        lists(lIdx) = mdspIL
                    End If
                Next
                mInstLists = lists
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns and replaces the array reference itself. Assigning replaces the instances without
    ''' loading anything.
    ''' </summary>
    Property StrategyInstances() As dspStrategyInstance()
        Get
            Return mStratInsts
        End Get
        Set(ByVal Value As dspStrategyInstance())
            mStratInsts = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same contract as InstrumentListIDs: Nothing when there are no instances,
    ''' otherwise the IDs in array order, which becomes the ProcessOrder when saved.
    ''' </summary>
    Property StrategyInstanceIDs() As Int32()
        Get
            If mStratInsts Is Nothing Then
                Return Nothing
            ElseIf mStratInsts.Length = 0 Then
                Return Nothing
            End If
            Dim cnt As Integer = mStratInsts.Length
            Dim strats(cnt - 1) As Int32
            For strat As Int32 = 0 To cnt - 1
                strats(strat) = mStratInsts(strat).DetailId
            Next
            Return strats
        End Get
        Set(ByVal value As Int32())
            ' Rebuilds the instances in the given order, reusing loaded ones with matching IDs and
            ' loading the rest. Example: loaded [3, 7] set to [7, 3, 10] gives [existing 7,
            ' existing 3, newly loaded 10]. If an ID that is already loaded appears twice, both
            ' positions share the one object.
            If value Is Nothing Then
                mStratInsts = Nothing
                Return
            End If
            Dim cnt As Integer = value.Length
            If cnt = 0 Then
                mStratInsts = Nothing
                Return
            End If
            Dim instances(cnt - 1) As dspStrategyInstance
            For sIdx As Integer = 0 To cnt - 1
                Dim existing As Boolean = False
                If mStratInsts IsNot Nothing Then
                    For Each stratInst As dspStrategyInstance In mStratInsts
                        If value(sIdx) = stratInst.DetailId Then
                            existing = True
                            instances(sIdx) = stratInst
                            Exit For
                        End If
                    Next
                End If
                If Not existing Then
                    instances(sIdx) = New dspStrategyInstance
                    instances(sIdx).LoadDetails(value(sIdx), False, False)
                End If
            Next
            mStratInsts = instances
        End Set
    End Property

    ''' <summary>
    ''' Forces a reload of each loaded instance with this ID so that changes made elsewhere show up.
    ''' Nothing happens when no instance matches.
    ''' </summary>
    Sub ReloadStratInst(ByVal iStratInstID As Integer)
        ' reload strategy instance params in case they changed (e.g. if user selected new symbol list in strategy manager dlg)
        If mStratInsts Is Nothing OrElse mStratInsts.Length = 0 Then Return
        For iInst As Integer = 0 To mStratInsts.Length - 1
            If mStratInsts(iInst).DetailId = iStratInstID Then mStratInsts(iInst).LoadDetails(iStratInstID, True, False)
        Next
    End Sub

#Region " Properties "

    '**** Write Properties for fields that do not have property names the same as the db fields ****
    Property AssetClass() As Int32
        Get
            Return CurrentRecord.AssetClass
        End Get
        Set(ByVal Value As Int32)
            ' Does nothing when the value is unchanged. Otherwise the settings object, when
            ' present, is told about the new asset type.
            If CurrentRecord.AssetClass = Value Then Return
            CurrentRecord.AssetClass = Value

            If Not mProperties Is Nothing Then
                mProperties.ChangeAssetType(Value)
            End If
        End Set
    End Property

    ReadOnly Property AssetClassName() As String
        Get
            Return GetAssetClassName(CurrentRecord.AssetClass)
        End Get
    End Property

    ''' <summary>
    ''' Maps an asset class to its display label. Anything other than Futures or Forex, including
    ''' unknown values, is labelled as equities. The argument is only read, so ByRef has no effect.
    ''' </summary>
    Private Function GetAssetClassName(ByRef iAssetClass As Int32) As String
        Select Case iAssetClass
            Case AssetType.Futures
                Return pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FUTURES
            Case AssetType.Forex
                Return pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_FOREX
            Case Else
                Return pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES
        End Select

    End Function

    ''' <summary>
    ''' Exposes the settings object. When Save updates an existing group it persists whatever object
    ''' is held here. When Save inserts a group it replaces this object with a new one for the new
    ''' ID.
    ''' </summary>
    Public Property Properties() As pcStrategyGroupProperties
        Get
            Return mProperties
        End Get
        Set(ByVal Value As pcStrategyGroupProperties)
            mProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter falls back to DAILY when the value is Nothing or DBNull. The setter goes through
    ''' SetInfoValue so CompressionName follows the new ID. It then re-fits the settings object's
    ''' range to the new compression and the current Minutes.
    ''' </summary>
    Property CompressionID() As Integer
        Get
            Dim result As Object = Me.GetInfoValue("CompressionID")
            If IsDBNull(result) OrElse result Is Nothing Then Return CompressionType.DAILY Else : Return CInt(result)
        End Get
        Set(ByVal value As Integer)
            SetInfoValue("CompressionID", value)
            If Not IsNothing(mProperties) Then
                mProperties.AdjustLIBRange(dspConverter.ToCompressionType(Me.CurrentRecord.Compression), Me.CurrentRecord.Minutes)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Name-based twin of CompressionID; the getter falls back to DEFAULT_COMPRESSION. The setter
    ''' re-fits the settings range after SetInfoValue has derived the ID from the name.
    ''' </summary>
    Property Compression() As String
        Get
            Dim result As Object = Me.GetInfoValue("Compression")
            If IsDBNull(result) Then Return DEFAULT_COMPRESSION
            If result Is Nothing Then Return DEFAULT_COMPRESSION
            Return CStr(result)
        End Get
        Set(ByVal value As String)
            SetInfoValue("Compression", value)
            If Not IsNothing(mProperties) Then
                mProperties.AdjustLIBRange(dspConverter.ToCompressionType(Me.CurrentRecord.Compression), Me.CurrentRecord.Minutes)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes only Minutes. Unlike the compression setters it does not re-fit the settings range,
    ''' so that range reflects the Minutes value present when the compression was last set.
    ''' </summary>
    Property IntraDayMinutes() As Int32
        Get
            Return CInt(Me.GetInfoValue("Minutes"))
        End Get
        Set(ByVal value As Int32)
            Me.SetInfoValue("Minutes", value)
        End Set
    End Property

    ''' <summary>
    ''' After the value is stored, the settings object may change its limit order fill type to suit
    ''' the new volume type. When it reports a change, a log entry is written.
    ''' </summary>
    Property VolumeType() As Int32
        Get
            Return CInt(Me.GetInfoValue("VolumeType"))
        End Get
        Set(ByVal value As Int32)
            Me.SetInfoValue("VolumeType", value)
            If Not IsNothing(mProperties) AndAlso mProperties.AdjustLimitOrderFillType(CType(VolumeType, pmStruct.pmData.enumVolumeType)) Then
                PexErrorLog.Write("dspSystemGroup.VolumeType setter - Automatically adjusted the Limit Order Fill Type based on the current settings for the Volume")
            End If
        End Set
    End Property

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Builds a DataSet named "SystemGroups" with one table, "StrategyGroups", holding ID, Name,
    ''' AssetClass, the asset class display name, and Modified. A null Modified becomes
    ''' DateTime.MinValue. The connection is closed in Finally, and exceptions propagate unchanged.
    ''' </summary>
    Private Function SystemGroupList(Optional ByVal id As Int32 = -1, Optional ByVal searchCriteria As String = "") As DataSet
        Dim theSearchCriteria As String = String.Empty
        If Not String.IsNullOrEmpty(searchCriteria) Then theSearchCriteria = String.Format("Where {0}", searchCriteria)

        Dim cn As SqlCeConnection = Connection
        Dim rtnDS As DataSet

        Try
            Dim cmdDetail As New SqlCeCommand
            Dim rsDetail As SqlCeDataReader = Nothing
            Dim SQL As String
            SQL = String.Format("SELECT [ID],[Name],AssetClass,Modified FROM SystemGroup {0} Order by [Name] ", theSearchCriteria)

            ' Create the in-memory table
            Dim ds As New DataSet("SystemGroups")
            Dim dt As DataTable
            dt = ds.Tables.Add("StrategyGroups")
            dt.Columns.Add("ID", GetType(Int32))
            dt.Columns.Add("Name", GetType(String))
            dt.Columns.Add("AssetClassName", GetType(String))
            dt.Columns.Add("AssetClass", GetType(Int32))
            dt.Columns.Add("Modified", GetType(DateTime))

            cn.Open()
            cmdDetail = New SqlCeCommand(SQL, cn)

            rsDetail = cmdDetail.ExecuteReader
            Dim assetClassID As Int32 = 3
            Dim dr As DataRow
            While rsDetail.Read
                dr = dt.NewRow
                dr("ID") = GetDBInteger(rsDetail, "ID")
                dr("Name") = GetDBString(rsDetail, "Name")
                assetClassID = GetDBInteger(rsDetail, "AssetClass")
                ' The display name is derived for each row from the stored asset class through
                ' GetAssetClassName.
                dr("AssetClassName") = GetAssetClassName(assetClassID)
                dr("AssetClass") = assetClassID
                dr("Modified") = GetDBDate(rsDetail, "Modified", DateTime.MinValue)
                dt.Rows.Add(dr)
            End While

            rtnDS = ds
        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
        End Try

        Return rtnDS

    End Function

    ' New call to save the system
    Public Function Save(ByVal sg As pmData.SystemGroupRecord) As Integer ' takes sg rec As pmData.SystemGroupRecord, returns Group ID
        ' This local variable shadows the DetailId property. The property is set from it near the
        ' end of the method through Me.DetailId.
        Dim DetailId As Integer = 0
        Dim objTest As Object = Nothing
        Dim cmd As SqlCeCommand = Nothing
        Dim SQL As String = String.Empty

        '   test for existing system (Modify or Insert)
        Try
            '  validate entries 

            '   strat name - make sure not null

            If sg.Name = Nothing Then
                ' In Visual Basic a string compared with Nothing is also equal when it is empty,
                ' so a null name and an empty name are both rejected here with -2 before any
                ' connection is opened.
                PexErrorLog.Write("Error: Attempted to save an empty strategy group, Table: SystemGroup, Save")
                Return -2
            End If

            Connection.Open()

            cmd = New SqlCeCommand(String.Empty, Connection)

            ' An existing row is looked up by ID when the record has a positive ID, otherwise by
            ' name. As a result, saving a new record whose name already exists updates that group
            ' instead of inserting a new one, and returns that group's ID.
            If sg.ID > 0 Then
                cmd.CommandText = "SELECT ID FROM SystemGroup WHERE ID=@SystemGroupID"
                cmd.Parameters.Add("@SystemGroupID", SqlDbType.Int).Value = sg.ID
            Else
                cmd.CommandText = "SELECT ID FROM SystemGroup WHERE [Name]=@SystemGroupName"
                cmd.Parameters.Add("@SystemGroupName", SqlDbType.NVarChar, 100).Value = sg.Name
            End If

            ' test for existing record
            objTest = cmd.ExecuteScalar
            ' The same command is reused for the insert or update, so the lookup parameter is
            ' cleared before the full set of fields is added.
            cmd.Parameters.Clear()

            cmd.Parameters.Add("@SystemGroupName", SqlDbType.NVarChar, 100).Value = sg.Name
            cmd.Parameters.Add("@Compression", SqlDbType.Int).Value = sg.Compression
            cmd.Parameters.Add("@Minutes", SqlDbType.Int).Value = sg.Minutes

            ' make sure we are assigning a valid volumetype here (BOS-1804)
            ' some bu somewhere allowed a volumetype of 0
            If sg.VolumeType = 0 Then sg.VolumeType = 1

            cmd.Parameters.Add("@VolumeType", SqlDbType.Int).Value = sg.VolumeType
            cmd.Parameters.Add("@RankingComponentID", SqlDbType.Int).Value = sg.RankingComponentID
            cmd.Parameters.Add("@RankingCompression", SqlDbType.Int).Value = sg.RankingCompression
            cmd.Parameters.Add("@RankingMinuteBars", SqlDbType.Int).Value = sg.RankingMinuteBars
            cmd.Parameters.Add("@RankingCalcCompression", SqlDbType.Int).Value = sg.RankingCalcCompression
            cmd.Parameters.Add("@RankingCalcMinuteBars", SqlDbType.Int).Value = sg.RankingCalcMinuteBars
            cmd.Parameters.Add("@RankingFilterMethod", SqlDbType.Int).Value = sg.RankingFilterMethod
            cmd.Parameters.Add("@RankingFilterLimit", SqlDbType.Float).Value = sg.RankingFilterLimit
            cmd.Parameters.Add("@AssetClass", SqlDbType.Int).Value = sg.AssetClass
            cmd.Parameters.Add("@RankingBarsRequired", SqlDbType.Int).Value = sg.RankingBarsRequired
            cmd.Parameters.Add("@SessionStartTime", SqlDbType.Int).Value = sg.SessionStartTime
            cmd.Parameters.Add("@SessionEndTime", SqlDbType.Int).Value = sg.SessionEndTime
            cmd.Parameters.Add("@MMType", SqlDbType.Int).Value = sg.MoneyManagementComponentID

            ' Add the new record
            If IsNothing(objTest) Then
                ' No existing row was found, so the group is inserted with the database's
                ' GetDate() as Modified. The new identity is then read back on the same command
                ' and connection. A DBNull identity is logged and the ID becomes -2.
                SQL = "INSERT INTO SystemGroup (Modified,[Name],Compression,Minutes,VolumeType,"
                SQL &= "RankingComponentID,RankingCompression,RankingMinuteBars,"
                SQL &= "RankingCalcCompression,RankingCalcMinuteBars,RankingFilterMethod,"
                SQL &= "RankingFilterLimit,RankingBarsRequired,AssetClass,SessionStartTime,SessionEndTime,MMType) "
                SQL &= "VALUES (GetDate(),@SystemGroupName,@Compression,@Minutes,@VolumeType,"
                SQL &= "@RankingComponentID,@RankingCompression,@RankingMinuteBars,"
                SQL &= "@RankingCalcCompression,@RankingCalcMinuteBars,@RankingFilterMethod,"
                SQL &= "@RankingFilterLimit,@RankingBarsRequired,@AssetClass,@SessionStartTime,@SessionEndTime,@MMType)"
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT @@IDENTITY AS ['ID']"
                cmd.Parameters.Clear()
                Dim objID As Object = cmd.ExecuteScalar
                If IsDBNull(objID) Then
                    PexErrorLog.Write("Error: IDENTITY is NULL after insert, Table: SystemGroup, Save")
                    DetailId = -2
                Else
                    DetailId = Convert.ToInt32(objID)
                End If
                ' A new group gets a fresh settings object for the new ID, fitted to the saved
                ' compression and minutes and to the VolumeType property. This replaces whatever
                ' settings object was held before.
                mProperties = New pcStrategyGroupProperties(DetailId, sg.AssetClass)
                mProperties.AdjustLIBRange(dspConverter.ToCompressionType(sg.Compression), sg.Minutes)
                If mProperties.AdjustLimitOrderFillType(CType(VolumeType, pmStruct.pmData.enumVolumeType)) Then
                    PexErrorLog.Write("dspSystemGroup.Add - Automatically adjusted the Limit Order Fill Type based on the current settings for the Volume")
                End If
            Else
                ' A row exists: its ID from the lookup drives the UPDATE, and Modified is
                ' refreshed with GetDate().
                DetailId = Convert.ToInt32(objTest)

                SQL = "UPDATE SystemGroup SET Modified = GetDate(),[Name] = @SystemGroupName,"
                SQL &= "Compression = @Compression,Minutes=@Minutes,VolumeType=@VolumeType,"
                SQL &= "RankingComponentID=@RankingComponentID,RankingCompression=@RankingCompression,"
                SQL &= "RankingMinuteBars=@RankingMinuteBars,RankingCalcCompression=@RankingCalcCompression,"
                SQL &= "RankingCalcMinuteBars=@RankingCalcMinuteBars,RankingFilterMethod=@RankingFilterMethod,"
                SQL &= "RankingFilterLimit=@RankingFilterLimit,RankingBarsRequired=@RankingBarsRequired,"
                SQL &= "AssetClass=@AssetClass,SessionStartTime=@SessionStartTime,SessionEndTime=@SessionEndTime,MMType=@MMtype"
                SQL &= " WHERE ID = @sysgrpID"
                cmd.CommandText = SQL
                cmd.Parameters.Add("@sysgrpID", SqlDbType.Int).Value = DetailId
                cmd.ExecuteNonQuery()
            End If

            ' save the propperties including Limit Order settings
            If Not IsNothing(mProperties) Then mProperties.Save()

            ' save the SystemGroupID
            Me.DetailId = DetailId

            ' save strategy instances in this group
            SaveStrategyInstances(Me.Connection(), DetailId)

            ' save instrument lists attached to this system group
            SaveInstrumentLists(DetailId)

            ' save the ranking params
            SaveRankingParameters(DetailId)

            ' save money management parameters
            SaveMMParameters(Me.Connection(), DetailId)

            ' save reference symbols
            SaveReferenceInstruments(Me.Connection(), DetailId)

        Catch ex As Exception
            ' Any failure, including one from the child-table saves after the main row was
            ' written, is rethrown as a plain Exception with the original message prefixed, so
            ' callers cannot catch specific exception types. Work already done before the failure
            ' is not undone here.
            Throw New Exception("Unable to save Strategy Group Record: " & ex.Message)
        Finally
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            objTest = Nothing
            ' This also runs after the early -2 return, because that return sits inside the Try
            ' block.
            Me.CloseConnection()
        End Try

        ' After the main row, the method saves, in order, the properties object, the strategy
        ' instance links, the instrument list links, the ranking parameters, the money management
        ' parameters and the reference series, all under this ID. The returned value is that same
        ' ID.
        Return DetailId

    End Function

    ''' <summary>
    ''' Updates only the stored name and Modified of group sgID. CurrentRecord is not touched, so
    ''' the loaded name stays stale until a reload or until DetailName is set. The ByRef arguments
    ''' are only read. Errors are rethrown as a plain Exception with a prefixed message.
    ''' </summary>
    Public Sub Rename(ByRef sgID As Integer, ByRef sgName As String)
        Dim cmd As SqlCeCommand = Nothing
        Dim SQL As String = String.Empty

        ' This is used to rename a system group
        Try
            Me.Connection.Open()
            cmd = New SqlCeCommand(String.Empty, Connection)

            SQL = "UPDATE SystemGroup SET Modified = GetDate(),[Name] = @StrategyGroupName"
            SQL &= " WHERE ID = @sysgrpID"
            cmd.CommandText = SQL
            cmd.Parameters.Add("@StrategyGroupName", SqlDbType.NVarChar, 100).Value = sgName
            cmd.Parameters.Add("@sysgrpID", SqlDbType.Int).Value = sgID
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception("Unable to rename Strategy Group: " & ex.Message)
        Finally
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            Me.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Save instrumentlist ids
    ''' </summary>
    Public Sub PersistInstrumentListIDs()
        ' save instrument lists attached to this system group
        Me.SaveInstrumentLists(DetailId)
    End Sub

#Region "ReferenceSeriesInstrument"

    ''' <summary>
    ''' Returns a new list holding one tuple per reference series for the given trading instrument.
    ''' Adding to or removing from the returned list does not change the group.
    ''' </summary>
    Public Function GetReferenceSymbols(ByVal instrumentid As Integer) As System.Collections.Generic.List(Of Tuple(Of Int32, String, Int32, Int32, String, Int32, Int32))
        ' ID, SystemGroupName, DataIndex, RefInstrumentID, Symbol, RefInstrumentType, RefPriceInterval
        Dim result As New System.Collections.Generic.List(Of Tuple(Of Int32, String, Int32, Int32, String, Int32, Int32))
        result.AddRange(Me.ReferenceSeriesInstrument(instrumentid))
        Return result
    End Function

    ''' <summary>
    ''' For each reference series, starts from the series-level reference and switches to the
    ''' per-instrument reference when a record exists for InstrumentID. Category and interval are -1
    ''' unless the series overrides the default interval, in which case they hold its compression
    ''' and minutes. Example: data1 references ID 7 and has a per-instrument record mapping
    ''' instrument 2 to ID 9; the result gives refid 9 for instrument 2 and 7 for an instrument
    ''' without a record.
    ''' </summary>
    Private Function ReferenceSeriesInstrument(ByVal InstrumentID As Int32) As System.Collections.Generic.List(Of Tuple(Of Int32, String, Int32, Int32, String, Int32, Int32))
        Dim dspPrice As New dspPrice(True, 400, 250)

        ' collect info into list and return to caller:  form or calling function can sort
        Dim result As New System.Collections.Generic.List(Of Tuple(Of Int32, String, Int32, Int32, String, Int32, Int32))
        ' ID, SystemGroupName, DataIndex, RefInstrumentID, Symbol, RefInstrumentType, RefPriceInterval

        If Me.mRefSeries Is Nothing Then Return result
        For Each riq As pmData.ReferenceSeriesRecord In mRefSeries
            Dim refsym As String = riq.ReferenceSymbol
            Dim refid As Int32 = riq.RefInstrumentID
            Dim refinstcat As Integer = -1
            Dim refinterval As Integer = -1
            If riq.OverrideDefaultInterval Then
                refinstcat = riq.Compression
                refinterval = riq.Minutes
            End If

            If Not riq.InstBasedReference Is Nothing Then
                ' Loop through and make sure all trading instruments are assigned
                For Each irr As pmData.InstrumentBasedReferenceInstrumentRecord In riq.InstBasedReference
                    If irr.TradingInstrumentID = InstrumentID Then
                        refsym = irr.ReferenceSymbol : refid = irr.ReferenceInstrumentID
                        Exit For
                    End If
                Next
            End If

            result.Add(New Tuple(Of Int32, String, Int32, Int32, String, Int32, Int32)(Me.CurrentRecord.ID, Me.CurrentRecord.Name, riq.DataIndex, refid, refsym, refinstcat, refinterval))
        Next
        Return result
    End Function

#End Region

    ''' <summary>
    ''' Get the reference symbolstring of this systemgroup.
    ''' </summary>
    ''' <param name="priceID"></param>
    ''' <param name="instrumentid">The instrumentid to get the referencesymbol for.</param>
    ''' <param name="rSymbolIDS">ID's of the reference instruments, comma seperated</param>
    ''' <returns>The referencesymbol - multiple symbols will be listed comma seperated.</returns>
    Function GetReferenceSymbolString(ByVal priceID As Int32, ByVal instrumentid As Int32, ByRef rSymbolIDS As String) As String
        ' Return the reference symbol to the caller
        ' NOTE:  If multiple symbols are assigned, list them out seperated by commas in reference series order
        Dim rSymbol As String = String.Empty
        rSymbolIDS = String.Empty
        ' Passes this group as the source of session template names for the description.
        Return ReferenceSeriesInstrumentDesc(priceID, instrumentid, Me, rSymbolIDS)
    End Function

    ''' <summary>
    ''' Builds a comma-separated description of the reference series for one trading instrument, and
    ''' puts the matching reference instrument IDs in rSymbolIDS in the same order. With more than
    ''' one series, each part is prefixed with " dataN=". Example: data1 resolves to "AAA" (ID 12)
    ''' and data2 to "BBB" (ID 34) for the instrument, with priceID 0 and no interval override. The
    ''' result is " data1=AAA, data2=BBB" and rSymbolIDS is "12,34". With a single series only the
    ''' symbol is returned.
    ''' </summary>
    Private Function ReferenceSeriesInstrumentDesc(ByVal priceID As Int32, ByVal InstrumentID As Int32, ByVal dspStrGrp As dspSystemGroup, ByRef rSymbolIDS As String) As String
        Dim DataSeries As String = String.Empty
        Dim refsymbol As String = String.Empty
        Dim refinstid As String = String.Empty
        Dim rSymbol As String = String.Empty
        rSymbolIDS = String.Empty

        If mRefSeries Is Nothing Then Return String.Empty
        For Each riq As pmData.ReferenceSeriesRecord In mRefSeries
            ' if we are not the first data series, add a comma to the series string
            If DataSeries <> "" Then DataSeries &= "," : rSymbol &= ","

            If Not riq.InstBasedReference Is Nothing Then
                ' Loop through and make sure all trading instruments are assigned
                For Each irr As pmData.InstrumentBasedReferenceInstrumentRecord In riq.InstBasedReference
                    If irr.TradingInstrumentID = InstrumentID Then
                        Dim extrainfo As String = String.Empty
                        Dim sessionstr As String = String.Empty
                        ' With an interval override the text is the reference symbol, then the
                        ' session text, then the compression name in parentheses.
                        If riq.OverrideDefaultInterval Then
                            Dim dsp As New dspPrice(True, 400, 250)
                            extrainfo = " (" & GetCompressionFromID(riq.Compression) & ")"
                            sessionstr = GetSessionString(priceID, dspStrGrp)
                        Else
                            sessionstr = GetSessionString(priceID, dspStrGrp)
                        End If
                        refsymbol = irr.ReferenceSymbol & sessionstr & extrainfo
                        refinstid = irr.ReferenceInstrumentID.ToString
                        Exit For            ' if found, get out
                    End If
                Next
            Else
                If riq.OverrideDefaultInterval Then
                    refsymbol = riq.ReferenceSymbol & GetSessionString(priceID, dspStrGrp)
                Else
                    refsymbol = riq.ReferenceSymbol & GetSessionString(priceID, dspStrGrp)
                End If
            End If

            If mRefSeries.Length > 1 Then
                DataSeries = DataSeries & " data" & Convert.ToString(riq.DataIndex) & "=" & refsymbol
            Else
                DataSeries = DataSeries & refsymbol
            End If
            rSymbol &= Convert.ToString(refinstid)
        Next
        rSymbolIDS = rSymbol
        Return DataSeries
    End Function

    ''' <summary>
    ''' Session suffix for a price. It is empty for price ID 0 or when no template name is recorded
    ''' for the price. Otherwise it is the template name formatted through the custom session
    ''' resource.
    ''' </summary>
    Private Function GetSessionString(ByVal pid As Int32, ByVal dspStrGrp As dspSystemGroup) As String
        If pid <> 0 Then
            Dim SessionTemplateName As String = dspStrGrp.GetSessionsTemplateName(pid)
            If Not String.IsNullOrEmpty(SessionTemplateName) Then
                Return String.Format(pmResources.Properties.Resources.STR_CUSTOM_SESSION_FORMAT, SessionTemplateName)
            End If
        End If
        Return String.Empty
    End Function

#End Region

#Region " Money Management "

    ''' <summary>
    ''' Setting this property changes only the component ID. SetMoneyManagementComponentID also
    ''' clears the parameters.
    ''' </summary>
    Property MoneyManagementComponentID() As Int32
        Get
            Return CurrentRecord.MoneyManagementComponentID
        End Get
        Set(ByVal Value As Int32)
            CurrentRecord.MoneyManagementComponentID = Value
        End Set
    End Property

    ''' <summary>
    ''' Display name of the money management component. ID 0 gives the localized "none" text, and a
    ''' failed lookup gives an empty string.
    ''' </summary>
    ReadOnly Property MoneyManagementName() As String
        Get
            If CurrentRecord.MoneyManagementComponentID = 0 Then
                Return pmResources.Properties.Resources.STR_NONE
            End If
            Dim name As String = String.Empty
            Try
                Dim dspStrat As New dspStrategy
                Dim CompInfo As pmData.ComponentInfo = dspStrat.ComponentByID(CurrentRecord.MoneyManagementComponentID)
                name = CompInfo.Name
            Catch ex As Exception
                ' If this system is corrupt, then the name cannot be retrieved
            End Try
            Return name
        End Get
    End Property

    ''' <summary>
    ''' The description comes from the loaded component object, not from the component table. It is
    ''' empty until LoadMMParameters has created that object during a load.
    ''' </summary>
    ReadOnly Property MoneyManagementDescription() As String
        Get
            If CurrentRecord.MoneyManagementComponentID = 0 Then
                Return ""
            End If

            If mMMObj Is Nothing Then
                Return ""
            End If

            Dim desc As String = String.Empty
            Try
                desc = mMMObj.Descr
            Catch ex As Exception
                ' if this system is corrupt, then the name cannot be retrieved
            End Try
            Return desc

        End Get
    End Property

    ''' <summary>
    ''' Returns and replaces the array reference itself. SaveMMParameters writes exactly this array
    ''' back.
    ''' </summary>
    Property MoneyManagementParameters() As pmData.ParameterRecord()
        Get
            Return mmParms
        End Get
        Set(ByVal Value As pmData.ParameterRecord())
            mmParms = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds mmParms for a component ID. It clears the array, returns early for ID 0, loads the
    ''' component object, and creates one record per parameter the component declares. It then
    ''' overlays the stored values from StrategyGroup_MMParameter and pushes each stored value into
    ''' the object. Conversion failures in the first pass are swallowed; database failures are
    ''' rethrown.
    ''' </summary>
    Private Sub LoadMMParameters(ByRef Conn As SqlCeConnection, ByRef iStrategyGroupId As Integer, ByRef iMMType As Integer)
        Dim cmd As SqlCeCommand = Nothing
        Dim dr As SqlCeDataReader = Nothing
        mmParms = Nothing
        If iMMType = 0 Then Return

        ' Load the object
        Try
            GetMMObject(iMMType)
        Catch ex As Exception
            Throw
        End Try

        If mMMObj Is Nothing Then Return

        ' first, get the parameters from the strategy
        Try
            Dim xParmList() As pmInterface.pmExData.exParameterRecord = mMMObj.ParameterList()
            Dim ParamType As pmData.enumParamType = pmData.enumParamType.IntValue
            ' A component that declares no parameters leaves mmParms as Nothing, and the stored
            ' rows are then not read at all.
            If xParmList.Length = 0 Then Return
            ReDim mmParms(xParmList.Length - 1)
            For x As Integer = 0 To mmParms.Length - 1
                ParamType = xParmList(x).PType
                ' Each declared value is normalized by GetParamInstanceValue. If that throws, the
                ' surrounding catch ends this pass for the remaining parameters.
                mmParms(x) = LoadParameter(xParmList(x).Name, 1, ParamType, GetParamInstanceValue(xParmList(x).Name, ParamType, xParmList(x).Value), xParmList(x).Description, False)
            Next
        Catch ex As Exception
            ' do nothing
        End Try

        ' then update values from the database
        Try
            Dim Sql As String

            Sql = "SELECT * FROM StrategyGroup_MMParameter Where StrategyGroupId=" & iStrategyGroupId.ToString & " "
            Sql = Sql & "Order by Name"

            Dim parmName As String = String.Empty
            Dim parmValue As String = String.Empty
            cmd = New SqlCeCommand(Sql, Conn)
            dr = cmd.ExecuteReader
            ' Stored rows are matched to declared parameters by name, ignoring case. Stored rows
            ' whose name the component no longer declares are ignored, and declared parameters
            ' without a stored row keep the component's own value.
            While dr.Read
                parmName = GetDBString(dr, "Name")
                For x As Integer = 0 To mmParms.Length - 1
                    If String.Compare(parmName, mmParms(x).Name, True) = 0 Then
                        parmValue = GetDBString(dr, "InstanceValue")
                        mmParms(x).DefaultValue = GetDBString(dr, "DefaultValue")
                        mmParms(x).Value = parmValue
                        ' The stored value is also pushed into the component object so that the
                        ' object and mmParms agree.
                        mMMObj.SetParameterValue(parmName, parmValue)
                    End If
                Next
            End While

            dr.Close()
            dr = Nothing
        Catch ex As Exception
            Throw

        Finally
            If Not dr Is Nothing Then dr.Close()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Loads the money management plugin for a component. It looks up the DLL path and class,
    ''' checks that the file exists, loads the assembly, creates the class and initializes it with
    ''' the component ID. A missing file raises DLLNameNotFoundException. A failed load, creation,
    ''' cast or initialize raises DLLNameInvalidException. Every failure is logged and rethrown,
    ''' with mMMObj left as Nothing.
    ''' </summary>
    Private Sub GetMMObject(ByVal componentID As Int32)
        mMMObj = Nothing
        Try
            Dim oStrat As New dspStrategy
            Dim compInfo As pmData.ComponentInfo = oStrat.ComponentByID(componentID)

            ' check if file exists
            Dim dllFileName As New System.IO.FileInfo(compInfo.DLLName)
            If Not dllFileName.Exists Then
                Dim sb As New System.Text.StringBuilder
                sb.AppendFormat("Error loading MoneyManagement object with ID {0}.\n{1} cannot be found\n", componentID, compInfo.DLLName)
                Throw New Exceptions.DLLNameNotFoundException(sb.ToString())
            End If

            Dim clsInfo As System.Reflection.Assembly = Nothing

            ' Try to create the reflection object
            Try
                clsInfo = Reflection.Assembly.LoadFrom(compInfo.DLLName)
                ' If CreateInstance finds no such class it returns Nothing, and the Initialize
                ' call then fails; the catch below turns that into DLLNameInvalidException.
                mMMObj = DirectCast(clsInfo.CreateInstance(compInfo.DLLClass), IpmMoneyManagement)
                mMMObj.Initialize(componentID)
            Catch ex As Exception
                mMMObj = Nothing
                Dim sb As New System.Text.StringBuilder
                sb.AppendFormat("Error loading MoneyManagement object with ID {0}.\n{1} is not a valid plugin.\n", componentID, compInfo.DLLName)
                Throw New Exceptions.DLLNameInvalidException(compInfo.DLLName)
            End Try

        Catch ex As Exception
            PexErrorLog.Write("dspSystemGroup.GetMMObject() - Exception: " & ex.Message)
            PexErrorLog.Write("\twhile loading Component ID = " & Convert.ToString(componentID))
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Replaces all stored money management parameters for the group. It deletes the existing rows,
    ''' then inserts one row per record in mmParms, reusing one command and its parameters for every
    ''' row. When mmParms is Nothing, the group ends with no stored parameters.
    ''' </summary>
    Private Sub SaveMMParameters(ByVal Conn As SqlCeConnection, ByVal StrategyGroupId As Integer)
        Dim Sql As String

        ' Empty out what is there since parameters don't change that often
        Dim cmd As New SqlCeCommand
        Try
            Dim iPT As Integer
            ' for each parameter there is a name and parameter token, which we use for a value
            ' so what i get from the python file is a name, value and description
            '     and for each parameter i need to calculate the type
            '     and for each value should have the current and the default (since defulat is only used when we reset)

            Sql = "DELETE FROM StrategyGroup_MMParameter Where StrategyGroupId=" & StrategyGroupId.ToString
            cmd = New SqlCeCommand(Sql, Conn)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            cmd.Dispose()
        End Try

        If Not mmParms Is Nothing Then
            Dim cmdInsert As New SqlCeCommand
            Try
                Sql = "Insert Into StrategyGroup_MMParameter (StrategyGroupID,[Name],ParamType,DefaultValue,InstanceValue,Descr) "
                Sql = Sql & "VALUES(@StrategyGroupID,@Name,@ParamType,@DefaultValue,@InstanceValue,@Descr)"
                cmdInsert = New SqlCeCommand(Sql, Conn)
                cmdInsert.Parameters.Add("@StrategyGroupID", SqlDbType.Int)
                cmdInsert.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                cmdInsert.Parameters.Add("@ParamType", SqlDbType.Int)
                cmdInsert.Parameters.Add("@DefaultValue", SqlDbType.NVarChar, 100)
                cmdInsert.Parameters.Add("@InstanceValue", SqlDbType.NVarChar, 100)
                cmdInsert.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
                cmdInsert.CommandType = CommandType.Text

                For x As Integer = 0 To mmParms.Length - 1
                    cmdInsert.Parameters("@StrategyGroupID").Value = StrategyGroupId
                    cmdInsert.Parameters("@Name").Value = mmParms(x).Name
                    ' The type is stored as an integer recovered from the enum member's name.
                    cmdInsert.Parameters("@ParamType").Value = ParameterTypeFromString(mmParms(x).Type.ToString)
                    cmdInsert.Parameters("@DefaultValue").Value = mmParms(x).DefaultValue.ToString
                    ' i don't like having both the value in mmParms(x) and the onePendingInstance hash table that contains the order
                    cmdInsert.Parameters("@InstanceValue").Value = mmParms(x).Value.ToString
                    cmdInsert.Parameters("@Descr").Value = mmParms(x).Description
                    cmdInsert.ExecuteNonQuery()
                Next

            Catch ex As Exception
                Throw
            Finally
                cmdInsert.Dispose()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Finds the enum value whose name equals pt, ignoring case. It steps upward from IntValue
    ''' while the values are defined, going no higher than 10. It returns 0 when no name matches
    ''' within that run.
    ''' </summary>
    Private Function ParameterTypeFromString(ByVal pt As String) As Int32
        Dim mmPType As pmData.enumParamType
        Dim iType As Int32 = 0
        Dim i As Int32 = pmData.enumParamType.IntValue
        Do
            If Not [Enum].IsDefined(GetType(pmData.enumParamType), i) Then
                Exit Do
            End If

            mmPType = CType(i, pmData.enumParamType)
            If mmPType.ToString.ToUpper = pt.ToUpper Then
                iType = i
                Exit Do
            End If
            i += 1
        Loop Until i > 10

        Return iType
    End Function

    ''' <summary>
    ''' Inverse lookup: returns the enum member name for a defined value, or an empty string
    ''' otherwise.
    ''' </summary>
    Private Function ParameterTypeToString(ByVal pt As Int32) As String
        Dim mmPType As pmData.enumParamType
        Dim sType As String = String.Empty

        If [Enum].IsDefined(GetType(pmData.enumParamType), pt) Then
            mmPType = CType(pt, pmData.enumParamType)
            sType = mmPType.ToString
        End If

        Return sType

    End Function

    ''' <summary>
    ''' Appends one parameter record, growing the array by one slot. Example: with 2 records, ReDim
    ''' Preserve mmParms(2) gives 3 slots and the new record goes into index 2. The new record's
    ''' value and default start out equal.
    ''' </summary>
    Public Sub AddMoneyManagementParameter(ByVal sName As String, _
                                           ByVal typ As pmData.enumParamType, _
                                           ByVal val As Object, _
                                           ByVal sDesc As String, _
                                           ByVal bAllowValuesPerInstrument As Boolean)
        Dim iParams As Integer = 0
        If Not mmParms Is Nothing Then iParams = mmParms.Length
        If iParams = 0 Then
            ReDim mmParms(0)
        Else
            ReDim Preserve mmParms(iParams)
        End If
        mmParms(iParams) = SetParameterRecord(sName, typ, val, sDesc, bAllowValuesPerInstrument)

    End Sub

    ''' <summary>
    ''' Sets Value on the first parameter whose name matches, ignoring case. Unknown names and an
    ''' empty array are ignored. CurVal is not updated by this call.
    ''' </summary>
    Public Sub SetMMParameter(ByVal name As String, ByVal value As Object)
        If mmParms Is Nothing OrElse mmParms.Length = 0 Then Return
        For iParm As Integer = 0 To mmParms.Length - 1
            If mmParms(iParm).Name.ToUpper = name.ToUpper Then
                mmParms(iParm).Value = value
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a record whose Value and DefaultValue both equal val. For IntValue, Min and Max are
    ''' both set to the value with a step of 1. CurVal is val converted to a Double. Conversion
    ''' failures are swallowed and leave those fields at their defaults, so non-numeric values can
    ''' still be stored.
    ''' </summary>
    Private Function SetParameterRecord(ByVal name As String,
                                        ByVal typ As pmData.enumParamType,
                                        ByVal val As Object,
                                        ByVal sDesc As String,
                                        ByVal bAllowValuesPerInstrument As Boolean) As pmData.ParameterRecord

        Dim tmp As pmData.ParameterRecord

        With tmp
            .Name = name
            .Type = typ
            .Value = val
            .DefaultValue = val
            .Ranged = False
            .Description = sDesc
            If typ = pmData.enumParamType.IntValue Then
                Try
                    .Min = CDbl(val)
                    .Max = CDbl(val)
                    .ParmStep = 1
                    '  don't want to throw error here trading saves values that are not described
                Catch ex As Exception
                End Try
            End If
            Try
                .CurVal = CDbl(.Value)
                '  don't want to throw error here trading saves values that are not described
            Catch ex As Exception
            End Try
        End With
        Return tmp
    End Function

    ''' <summary>
    ''' Switching components discards the current parameters so they are not saved against the new
    ''' component. mMMObj is left as it was.
    ''' </summary>
    Public Sub SetMoneyManagementComponentID(ByVal componentID As Int32)
        CurrentRecord.MoneyManagementComponentID = componentID
        mmParms = Nothing
    End Sub

    ''' <summary>
    ''' Resets the record whose name matches exactly, with case counting, unlike SetMMParameter. The
    ''' reset goes through the base ResetValue. mmParms must already be loaded, because the loop
    ''' reads its Length without checking for Nothing.
    ''' </summary>
    Public Sub ResetMMParameterValues(ByVal name As String, ByVal value As Object)
        For idx As Integer = 0 To mmParms.Length - 1
            If mmParms(idx).Name = name Then
                ResetValue(mmParms(idx), value)
                Return
            End If
        Next
    End Sub

#End Region

#Region "Reference Instruments"

    ''' <summary>
    ''' Returns and replaces the array reference itself. SaveReferenceInstruments writes whatever
    ''' array is held here.
    ''' </summary>
    Property ReferenceSeries() As pmData.ReferenceSeriesRecord()
        ' used by excel to retrieve auto data
        Get
            Return mRefSeries
        End Get
        Set(ByVal value As pmData.ReferenceSeriesRecord())
            mRefSeries = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the RefInstrumentID of the first series with this DataIndex, or 0 when none matches.
    ''' With no reference series, the error from the Nothing array is swallowed and 0 is returned as
    ''' well.
    ''' </summary>
    Public Function ReferenceInstrument(ByVal dataseries As Integer) As Integer
        ' All ReferenceInstrument functions access the same data from the reference series array (mRefSeries)
        Dim result As Integer = 0
        Try
            For i As Integer = 0 To mRefSeries.Length - 1
                If mRefSeries(i).DataIndex = dataseries Then
                    result = mRefSeries(i).RefInstrumentID
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sets RefInstrumentID on the first series with this DataIndex. No series is added when none
    ''' matches, and errors are swallowed.
    ''' </summary>
    Public Sub SetReferenceInstrument(ByVal dataseries As Integer, ByVal Value As Integer)
        ' All ReferenceInstrument functions access the same data from the reference series array (mRefSeries)
        Try
            For i As Integer = 0 To mRefSeries.Length - 1
                If mRefSeries(i).DataIndex = dataseries Then
                    mRefSeries(i).RefInstrumentID = Value
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Updates the internal data structure with new data</summary>
    ''' <remarks>NOTE: To call this routine, the new record must be constructed and the SystemGroupID value must be set to the current reference and DataIndex must be set to a valid data index value </remarks>
    Public Sub UpdateReferenceSeries(ByVal r As pmData.ReferenceSeriesRecord)
        ' Replaces the record that has the same DataIndex. A record whose DataIndex is not already
        ' present is dropped, not appended.
        If Me.mRefSeries IsNot Nothing Then
            For idx As Integer = 0 To mRefSeries.Length - 1
                If mRefSeries(idx).DataIndex = r.DataIndex Then mRefSeries(idx) = r : Exit Sub
            Next
        End If
    End Sub

    ''' <summary>
    ''' Name-based overload. ParseDataSeries throws for a name without "data" followed by digits,
    ''' and that error is not caught here.
    ''' </summary>
    Public Function ReferenceInstrument(ByVal dataseriesName As String) As Integer
        ' "dataseriesName" must be in the form "dataseries" e.g "data0; parse this into a form that
        ' strategy had with the dataseries
        Dim dataseries As Integer = ParseDataSeries(dataseriesName)
        Return ReferenceInstrument(dataseries)
    End Function

    Public Sub SetReferenceInstrument(ByVal dataseriesName As String, ByVal Value As Integer)
        ' "dataseriesName" must be in the form "dataseries" e.g "data0; parse this into a form that
        ' strategy had with the dataseries
        If mRefSeries IsNot Nothing Then
            ' Parsing happens only when reference series exist, so an unparsable name is ignored
            ' when there are none.
            Dim dataseries As Integer = ParseDataSeries(dataseriesName)
            SetReferenceInstrument(dataseries, Value)
        End If
    End Sub

    ''' <summary>
    ''' Extracts the first one or two digits that follow "data" anywhere in the name. Examples:
    ''' "data12" gives 12, "data123" gives 12, and "refdata3" gives 3. Matching is case-sensitive,
    ''' so "Data1" fails and throws.
    ''' </summary>
    Private Function ParseDataSeries(ByVal seriesName As String) As Integer

        Dim re As New System.Text.RegularExpressions.Regex("data(\d\d?)")
        Dim m As System.Text.RegularExpressions.Match = re.Match(seriesName)
        If Not m.Success Then Throw New System.Exception("Could not parse dataseries name " & seriesName)
        Return Integer.Parse(m.Groups.Item(1).Value)

    End Function

    ''' <summary>
    ''' Reads the reference series for a group, ordered by DataIndex, with symbol, category and
    ''' price source taken from Instrument. The join is a left join, so a series whose instrument
    ''' row is absent is still loaded. mRefSeries is reset first and grows by one element per row.
    ''' Per-instrument records are filled afterwards by LoadInstrumentBasedReferenceInstruments,
    ''' which needs the instrument lists to be loaded already.
    ''' </summary>
    Private Sub LoadReferenceSeries(ByVal Conn As SqlCeConnection, ByVal iStrategyGroupID As Int32)
        Dim cmdSMovingDetail As SqlCeCommand = Nothing
        Dim rsDetail As SqlCeDataReader = Nothing
        Dim Sql As String
        Dim data As pmData.ReferenceSeriesRecord
        Dim row As Integer = 0

        Try
            Sql = "SELECT StrategyGroup_ReferenceInstrument.*, Instrument.Name as ReferenceSymbol, Instrument.InstrumentCategory as ReferenceCategory, Instrument.PriceSourceID as ReferencePriceSource  "
            Sql = Sql & "FROM StrategyGroup_ReferenceInstrument Left Join Instrument on StrategyGroup_ReferenceInstrument.InstrumentID=Instrument.ID "
            Sql = Sql & "Where StrategyGroupId = " & iStrategyGroupID.ToString & " "
            Sql = Sql & "Order by DataIndex"

            cmdSMovingDetail = New SqlCeCommand(Sql, Conn)

            rsDetail = cmdSMovingDetail.ExecuteReader

            data = New pmData.ReferenceSeriesRecord()

            mRefSeries = Nothing
            While rsDetail.Read
                data.DataIndex = GetDBInteger(rsDetail, "DataIndex")
                data.RefInstrumentID = GetDBInteger(rsDetail, "InstrumentID")
                data.ReferenceSymbol = GetDBString(rsDetail, "ReferenceSymbol")
                data.RefInstrumentCategory = GetDBInteger(rsDetail, "ReferenceCategory")
                data.RefPriceSourceID = GetDBInteger(rsDetail, "ReferencePriceSource")
                data.UseTradingInstrument = GetDBBit(rsDetail, "UseTradingInstrument")
                data.OverrideDefaultInterval = GetDBBit(rsDetail, "OverrideDefaultInterval")
                data.Compression = GetDBInteger(rsDetail, "Compression")
                data.Minutes = GetDBInteger(rsDetail, "Minutes")
                ' load the detail of the reference series later, after the InstrumentList's have been loaded into memory.
                data.InstBasedReference = Nothing
                data.Undefined = GetDBBit(rsDetail, "Undefined")

                If row > 0 Then
                    ReDim Preserve mRefSeries(row)
                Else
                    ReDim mRefSeries(0)
                End If
                mRefSeries(row) = data
                row += 1
            End While

            rsDetail.Close()
            rsDetail = Nothing

        Catch ex As Exception
            Throw
        Finally
            If Not rsDetail Is Nothing Then rsDetail.Close()
            cmdSMovingDetail.Dispose()
        End Try

        ' after reference series has been loaded, load reference instrument details
        LoadInstrumentBasedReferenceInstruments(Conn, iStrategyGroupID)

    End Sub

    ''' <summary>
    ''' Replaces the stored reference series. It deletes both the series rows and the per-instrument
    ''' rows for the group, inserts one row per series with the flags written as 1 or 0, and then
    ''' saves the per-instrument overrides. The per-instrument rows are cleared even when the group
    ''' has no series.
    ''' </summary>
    Private Sub SaveReferenceInstruments(ByVal Conn As SqlCeConnection, ByVal StrategyGroupID As Int32)
        Dim Sql As String

        Sql = "DELETE FROM StrategyGroup_ReferenceInstrument Where StrategyGroupID=" & StrategyGroupID.ToString
        Using cmdDeleteRefInst As New SqlCeCommand(Sql, Conn)
            cmdDeleteRefInst.ExecuteNonQuery()
        End Using

        ' in case this function got called by something else,
        ' delete it here all the time since it is a child of the reference instrument table
        Sql = "DELETE FROM StrategyGroup_RefInstPerTradingInst Where StrategyGroupID=" & StrategyGroupID.ToString
        Using cmdDeleteRefInstDetail As New SqlCeCommand(Sql, Conn)
            cmdDeleteRefInstDetail.ExecuteNonQuery()
        End Using


        If Not IsNothing(Me.mRefSeries) Then
            Dim sbSave As New System.Text.StringBuilder
            For Each rr As pmData.ReferenceSeriesRecord In mRefSeries
                sbSave.Append("Insert Into StrategyGroup_ReferenceInstrument (StrategyGroupID, DataIndex, InstrumentID, UseTradingInstrument, OverrideDefaultInterval, Compression, Minutes, Undefined) ")
                sbSave.Append("VALUES (")
                sbSave.Append(StrategyGroupID).Append(",")
                sbSave.Append(rr.DataIndex).Append(",")
                sbSave.Append(rr.RefInstrumentID.ToString).Append(",")
                If rr.UseTradingInstrument Then
                    sbSave.Append("1,")
                Else
                    sbSave.Append("0,")
                End If
                If rr.OverrideDefaultInterval Then
                    sbSave.Append("1,")
                Else
                    sbSave.Append("0,")
                End If
                sbSave.Append(rr.Compression).Append(",")
                sbSave.Append(rr.Minutes).Append(",")
                If rr.Undefined Then
                    sbSave.Append("1)")
                Else
                    sbSave.Append("0)")
                End If

                Using refInst As New SqlCeCommand(sbSave.ToString, Conn)
                    refInst.ExecuteNonQuery()
                End Using
                ' Clearing the builder lets one StringBuilder serve every insert.
                sbSave.Length = 0
            Next

            ' Save the details of instrument based reference series
            SaveInstrumentBasedReferenceInstruments(Conn, StrategyGroupID)
        End If

    End Sub

    ''' <summary>
    ''' Update reference instrument detail
    ''' </summary>
    Public Sub UpdateInstrumentBasedReferenceInstruments()
        ' Updates the reference data from the database
        ' Always creates a new connection, in this way
        '        the caller decides if they want to create a connection or use the one in the system group,
        '        if the caller decides to use the one in the system group they will lose the connection in this call since this
        '        calls closeconnection internally
        Using Cn As SqlCeConnection = Me.Connection()
            Cn.Open()
            LoadInstrumentBasedReferenceInstruments(Cn, Me.CurrentRecord.ID)
        End Using

    End Sub

    ''' <summary>
    ''' Rebuilds InstBasedReference for every series from the group's current instruments. It
    ''' returns without changes when there are no series, no lists or no instruments. A series that
    ''' uses the trading instrument maps each instrument to itself. Any other series first maps
    ''' every instrument to the series reference, then applies stored overrides (UseDefault 0)
    ''' matched by trading instrument ID and marks them UseDefault False. Example: instruments 1 and
    ''' 2, series data1 referencing 7, and a stored override mapping 2 to 9. Instrument 1 maps to 7
    ''' by default and instrument 2 maps to 9.
    ''' </summary>
    Private Sub LoadInstrumentBasedReferenceInstruments(ByVal Conn As SqlCeConnection, ByVal iStrategyGroupID As Int32)
        If mRefSeries Is Nothing Then Return

        Dim oSI As New dspInstrumentList

        Dim instIDS() As Integer = Me.InstrumentListIDs
        ' InstrumentListIDs returns Nothing both for no lists and for an empty array, so either
        ' case ends the rebuild here. InstBasedReference is then left as it was, which is Nothing
        ' right after LoadReferenceSeries.
        If instIDS Is Nothing Then Return
        Dim instr() As pmData.InstrumentRecord = oSI.InstrumentsByInstrumentLists(instIDS)
        If instr Is Nothing Then Return

        ' Create an internal array of intruments to save
        Dim instRec As pmData.InstrumentBasedReferenceInstrumentRecord
        Dim instList As New System.Collections.Generic.List(Of pmData.InstrumentBasedReferenceInstrumentRecord)(instr.Length)

        ' Loop through instruments and create a list of them
        For i As Integer = 0 To instr.Length - 1
            instRec = New pmData.InstrumentBasedReferenceInstrumentRecord
            instRec.TradingInstrumentID = instr(i).ID
            instRec.TradingSymbol = instr(i).Symbol
            instRec.UseDefault = True
            instRec.ReferenceInstrumentID = 0
            instRec.ReferenceSymbol = String.Empty
            instRec.ReferenceInstrumentCategory = 0
            instRec.ReferencePriceSource = 0
            instList.Add(instRec)
        Next

        ' Loop through the reference series
        For i As Int32 = 0 To Me.mRefSeries.Length - 1
            ' re-populate the instrument list for the reference series when reloading
            ' Set all instruments to default then fill an array of all but default and assign back to the reference series
            mRefSeries(i).InstBasedReference = New pmData.InstrumentBasedReferenceInstrumentRecord(instList.Count - 1) {}
            instList.CopyTo(mRefSeries(i).InstBasedReference)
            If mRefSeries(i).UseTradingInstrument Then
                For iInstBasedRefInst As Integer = 0 To mRefSeries(i).InstBasedReference.Count - 1
                    mRefSeries(i).InstBasedReference(iInstBasedRefInst).ReferenceInstrumentID = mRefSeries(i).InstBasedReference(iInstBasedRefInst).TradingInstrumentID
                    mRefSeries(i).InstBasedReference(iInstBasedRefInst).ReferenceSymbol = mRefSeries(i).InstBasedReference(iInstBasedRefInst).TradingSymbol
                Next
            Else
                ' Set to the existing value
                For iInstBasedRefInst As Integer = 0 To mRefSeries(i).InstBasedReference.Length - 1
                    mRefSeries(i).InstBasedReference(iInstBasedRefInst).ReferenceInstrumentID = mRefSeries(i).RefInstrumentID
                    mRefSeries(i).InstBasedReference(iInstBasedRefInst).ReferenceSymbol = mRefSeries(i).ReferenceSymbol
                    mRefSeries(i).InstBasedReference(iInstBasedRefInst).ReferenceInstrumentCategory = mRefSeries(i).RefInstrumentCategory
                    mRefSeries(i).InstBasedReference(iInstBasedRefInst).ReferencePriceSource = mRefSeries(i).RefPriceSourceID
                Next

                ' Now loop through trading instruments that are not default and attempt to assign the override data values
                Dim instrRefInst() As pmData.InstrumentBasedReferenceInstrumentRecord = GetInstBasedReferenceInst(Conn, iStrategyGroupID, mRefSeries(i).DataIndex, True)
                ' Overrides for trading instruments that are no longer in the current lists find
                ' no match here and do not reach memory. The next save, which rewrites the
                ' per-instrument rows from memory, therefore removes them from storage.
                If Not instrRefInst Is Nothing Then
                    For iInstBasedRefInst As Int32 = 0 To instrRefInst.Length - 1
                        For j As Int32 = 0 To instList.Count - 1
                            If instrRefInst(iInstBasedRefInst).TradingInstrumentID = Me.mRefSeries(i).InstBasedReference(j).TradingInstrumentID Then
                                Me.mRefSeries(i).InstBasedReference(j).ReferenceInstrumentID = instrRefInst(iInstBasedRefInst).ReferenceInstrumentID
                                Me.mRefSeries(i).InstBasedReference(j).ReferenceSymbol = instrRefInst(iInstBasedRefInst).ReferenceSymbol
                                Me.mRefSeries(i).InstBasedReference(j).UseDefault = False
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Gets the non-default data from the database from the StrategyGroup_RefinstPerTradinginst table
    ''' </summary>
    ''' <param name="Conn"></param>
    ''' <param name="iStrategyGroupID"></param>
    ''' <param name="iDataIndex"></param>
    ''' <param name="OverrideOnly">If overridonly then also filter on UseDefault = False</param>
    ''' <returns></returns>
    Private Function GetInstBasedReferenceInst(ByVal Conn As SqlCeConnection, ByVal iStrategyGroupID As Int32, ByVal iDataIndex As Int32, Optional ByVal OverrideOnly As Boolean = False) As pmData.InstrumentBasedReferenceInstrumentRecord()
        ' Reads the per-instrument reference rows for one group and DataIndex, ordered by trading
        ' symbol. The trading instrument must exist (inner join), while the reference instrument
        ' may be absent (left join). With OverrideOnly set, rows with UseDefault set are excluded.
        ' Returns Nothing when no rows match.
        Dim cmd As SqlCeCommand = Nothing
        Dim dr As SqlCeDataReader = Nothing
        Dim Sql As String
        Dim rr As pmData.InstrumentBasedReferenceInstrumentRecord
        Dim rtn() As pmData.InstrumentBasedReferenceInstrumentRecord = Nothing

        Try
            Sql = "SELECT StrategyGroup_refInstperTradingInst.*, I1.Name as TradingSymbol, I2.Name as ReferenceSymbol, I2.InstrumentCategory as ReferenceCategory, I2.PriceSourceID as ReferencePriceSource "
            Sql &= "from StrategyGroup_refInstperTradingInst inner join Instrument I1 "
            Sql &= "    on StrategyGroup_refInstperTradingInst.TradingInstrumentID=I1.ID "
            Sql &= "  left join Instrument I2 "
            Sql &= "    on StrategyGroup_refInstperTradingInst.ReferenceInstrumentID=I2.ID "
            Sql &= "Where StrategyGroupId=" & iStrategyGroupID.ToString & " "
            Sql &= " and DataIndex=" & iDataIndex.ToString & " "
            If OverrideOnly Then Sql &= " and UseDefault=0 "
            Sql &= "Order by I1.Name"

            cmd = New SqlCeCommand(Sql, Conn)
            dr = cmd.ExecuteReader
            Dim intIdx As Int32 = 0
            ' The array starts with 101 slots, grows when full, and is trimmed to the row count at
            ' the end. Example: 3 rows leave indexes 0 to 2. 150 rows trigger one growth at row
            ' 102, to an upper bound of 201, and are then trimmed to 150 slots.
            ReDim rtn(100)
            While dr.Read
                rr.TradingInstrumentID = GetDBInteger(dr, "TradingInstrumentID")
                rr.TradingSymbol = GetDBString(dr, "TradingSymbol")
                rr.ReferenceInstrumentID = GetDBInteger(dr, "ReferenceInstrumentID")
                rr.ReferenceSymbol = GetDBString(dr, "ReferenceSymbol")
                rr.ReferenceInstrumentCategory = GetDBInteger(dr, "ReferenceCategory")
                rr.ReferencePriceSource = GetDBInteger(dr, "ReferencePriceSource")
                rr.UseDefault = GetDBBit(dr, "UseDefault")
                If intIdx >= rtn.Length Then ReDim Preserve rtn(intIdx + 100)
                rtn(intIdx) = rr
                intIdx += 1
            End While
            If intIdx = 0 Then
                rtn = Nothing
            Else
                ReDim Preserve rtn(intIdx - 1)
            End If

            dr.Close()
            dr = Nothing

        Catch ex As Exception
            Throw

        Finally
            If dr IsNot Nothing Then dr.Close()
            cmd.Dispose()
        End Try

        Return rtn

    End Function

    ''' <summary>
    ''' Deletes the instrument based reference instruments of this system group.
    ''' </summary>
    ''' <param name="theConn">THE SHOULD BE SET TO THE CONNETION OF THE CALLER !</param>
    Public Sub DeleteCustomInstrumentBasedReferenceInstruments(Optional ByVal theConn As SqlCeConnection = Nothing)
        ' Deletes the group's per-instrument reference overrides by DetailId, not by an argument.
        ' When no connection is given, or the given one is closed, the connection is opened here
        ' and then disposed by the Using block. An open connection from the caller is used and
        ' left open.
        Dim Sql As String = "DELETE FROM StrategyGroup_RefInstPerTradingInst Where StrategyGroupID=" & Convert.ToString(Me.DetailId)

        ' Make sure the connection is open
        If IsNothing(theConn) Then theConn = Me.Connection()
        If theConn.State <> ConnectionState.Open Then
            Using theConn
                theConn.Open()
                Using cmdDel As New SqlCeCommand(Sql, theConn)
                    cmdDel.ExecuteNonQuery()
                End Using
            End Using
        Else
            Using cmdDel As New SqlCeCommand(Sql, theConn)
                cmdDel.ExecuteNonQuery()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Saves the instrument based reference instruments of this system group.
    ''' </summary>
    ''' <param name="Conn"></param>
    ''' <param name="StrategyGroupID"></param>
    ''' <remarks>Should be the same connection that saves the rest of the groupstrategy.</remarks>
    Private Sub SaveInstrumentBasedReferenceInstruments(ByVal Conn As SqlCeConnection, ByVal StrategyGroupID As Int32)
        ' Delete old entries related to the strategy group id
        DeleteCustomInstrumentBasedReferenceInstruments(Conn)

        ' Loop through the reference series and save the instrument based settings to the database
        If IsNothing(Me.mRefSeries) Then Return
        ' The delete above keys on DetailId, which Save has already set to StrategyGroupID before
        ' it gets here. Only records marked as overrides are inserted; the default mappings are
        ' rebuilt at load time from the series reference.
        Dim sbSave As New System.Text.StringBuilder(255)
        ' Loop through the reference series array (data0,data1,etc...)
        For Each rr As pmData.ReferenceSeriesRecord In mRefSeries
            If rr.InstBasedReference IsNot Nothing Then
                ' Loop through the instrument based data and create insert statements for each record
                For Each irr As pmData.InstrumentBasedReferenceInstrumentRecord In rr.InstBasedReference
                    If Not irr.UseDefault Then ' only save overrides
                        sbSave.Append("Insert Into StrategyGroup_RefInstPerTradingInst (StrategyGroupID, DataIndex, TradingInstrumentID, ReferenceInstrumentID, UseDefault) VALUES (")
                        sbSave.Append(StrategyGroupID).Append(",")
                        sbSave.Append(rr.DataIndex).Append(",")
                        sbSave.Append(irr.TradingInstrumentID).Append(",")
                        sbSave.Append(irr.ReferenceInstrumentID).Append(",")
                        sbSave.Append("0) ")  ' If not default assume default is false; may not be valid in all circumstances
                        ' Save record
                        Using cmdInst As New SqlCeCommand(sbSave.ToString, Conn)
                            cmdInst.ExecuteNonQuery()
                        End Using
                        sbSave.Length = 0
                    End If
                Next
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Loads one group completely. The record is reset to defaults first, so if no row matches it
    ''' keeps ID -1 and the row read raises no error. After the row, the settings object is built,
    ''' and then the method loads, in order, ranking parameters, strategy instances, instrument
    ''' lists, session template names, money management parameters and reference series. The
    ''' reference series have to follow the instrument lists because their per-instrument records
    ''' are derived from those lists.
    ''' </summary>
    Private Sub LoadSystemGroupByID(ByVal id As Integer)
        Dim SQL As String

        CurrentRecord = New pmData.SystemGroupRecord()
        SQL = "SELECT * FROM SystemGroup Where SystemGroup.id = " & id.ToString

        InitializeCurrentRecord()

        Using CN As SqlCeConnection = Connection()
            CN.Open()
            Using CMD As New SqlCeCommand(SQL, CN)

                Using RS As SqlCeDataReader = CMD.ExecuteReader()
                    If RS.Read Then
                        CurrentRecord.ID = GetDBInteger(RS, "ID")
                        CurrentRecord.Modified = GetDBDate(RS, "Modified", DateTime.MinValue)
                        CurrentRecord.Name = GetDBString(RS, "Name")
                        CurrentRecord.Compression = GetDBInteger(RS, "Compression")
                        CurrentRecord.CompressionName = GetCompressionFromID(CurrentRecord.Compression)
                        CurrentRecord.Minutes = GetDBInteger(RS, "Minutes")
                        CurrentRecord.VolumeType = GetDBInteger(RS, "VolumeType")
                        CurrentRecord.RankingComponentID = GetDBInteger(RS, "RankingComponentID")
                        CurrentRecord.RankingCompression = GetDBInteger(RS, "RankingCompression")
                        CurrentRecord.RankingMinuteBars = GetDBInteger(RS, "RankingMinuteBars")
                        CurrentRecord.RankingCalcCompression = GetDBInteger(RS, "RankingCalcCompression")
                        CurrentRecord.RankingCalcMinuteBars = GetDBInteger(RS, "RankingCalcMinuteBars")
                        CurrentRecord.RankingFilterMethod = GetDBInteger(RS, "RankingFilterMethod")
                        CurrentRecord.RankingFilterLimit = GetDBDouble(RS, "RankingFilterLimit")
                        CurrentRecord.RankingBarsRequired = GetDBInteger(RS, "RankingBarsRequired")
                        CurrentRecord.AssetClass = GetDBInteger(RS, "AssetClass")
                        CurrentRecord.SessionStartTime = GetDBInteger(RS, "SessionStartTime")
                        CurrentRecord.SessionEndTime = GetDBInteger(RS, "SessionEndTime")
                        CurrentRecord.MoneyManagementComponentID = GetDBInteger(RS, "MMType")
                    End If
                End Using
            End Using

            ' The settings object is rebuilt on each load for the loaded ID and asset class, then
            ' fitted to the compression, minutes and volume type just read.
            mProperties = New pcStrategyGroupProperties(CurrentRecord.ID, CurrentRecord.AssetClass)
            mProperties.AdjustLIBRange(dspConverter.ToCompressionType(Me.CurrentRecord.Compression), Me.CurrentRecord.Minutes)
            If mProperties.AdjustLimitOrderFillType(CType(VolumeType, pmStruct.pmData.enumVolumeType)) Then
                PexErrorLog.Write("dspSystemGroup.LoadSystemGroupByVal - Automatically adjusted the Limit Order Fill Type based on the current settings for the Volume")
            End If

            ' BarsRequired is not read from the row; it comes from the settings object's MaxBars
            ' on every load.
            CurrentRecord.BarsRequired = mProperties.MaxBars

            LoadRankingParms(CN, CurrentRecord.ID)
            LoadStrategyInstances(CurrentRecord.ID.ToString)
            LoadInstrumentLists(CurrentRecord.ID)

            ' Load the sessions template names
            LoadSessionsTemplateNames(CN, CurrentRecord.ID)

            ' load the MM component if it exists
            If Not CurrentRecord.MoneyManagementComponentID = 0 Then LoadMMParameters(CN, CurrentRecord.ID, CurrentRecord.MoneyManagementComponentID)
            LoadReferenceSeries(CN, CurrentRecord.ID)
        End Using

    End Sub

#Region " Ranking Parameters "

    ''' <summary>
    ''' Reads the ranking parameters through the database pool, which calls sFunction once per row
    ''' in Name order. Each record's index is its position in that order. An instance value that
    ''' fails numeric conversion for IntValue raises from GetParamInstanceValue. mRankingParms stays
    ''' Nothing when there are no rows.
    ''' </summary>
    Private Sub LoadRankingParms(ByVal Conn As SqlCeConnection, ByVal SystemGroupID As Int32)
        Dim Sql As String

        Sql = "SELECT * FROM SystemGroup_RankingParameter Where SystemGroupId=" & SystemGroupID.ToString & " "
        Sql = Sql & "Order by Name"
        mRankingParms = Nothing

        Dim sName As String
        Dim sDesc As String
        Dim iType As Int32
        Dim sType As String
        Dim sInstVal As String
        Dim pType As pmData.enumParamType
        Dim rankingparameters As New List(Of pmData.ParameterRecord)

        Dim sFunction = Function(reader As System.Data.IDataReader) As Boolean
                            sName = GetDBString(reader, "Name")
                            sDesc = GetDBString(reader, "Descr")
                            iType = GetDBInteger(reader, "ParamType")
                            sType = GetDBString(reader, "DefaultValue")
                            sInstVal = GetDBString(reader, "InstanceValue")

                            Try
                                pType = CType(iType, pmData.enumParamType)
                            Catch ex As Exception
                                pType = pmData.enumParamType.IntValue
                            End Try

                            ' made it so that this is an indexed parameter
                            Dim paramid As Int32 = rankingparameters.Count
                            rankingparameters.Add(LoadParameter(sName, paramid, pType, GetParamInstanceValue(sName, pType, sInstVal), sDesc, False))

                            Return True
                        End Function

        DatabasePool.Instance("pmDB.sdf").ExecuteReader(Sql, sFunction)

        If rankingparameters.Count > 0 Then
            mRankingParms = rankingparameters.ToArray
        End If

    End Sub

    ''' <summary>
    ''' Normalizes a stored value according to its type. For IntValue the text is tried as a whole
    ''' number and then as a decimal, first in the current culture and then in en-US, allowing a
    ''' sign, a decimal point and thousands separators; the result is reformatted with ToString.
    ''' Example, with "." as the current decimal separator: "2.0" gives "2", "2.5" gives "2.5", and
    ''' "1,000" gives "1000". Text that fits none of these is logged and raises ArgumentException.
    ''' String, Bool and Session values pass through unchanged; any other type raises
    ''' InvalidCastException.
    ''' </summary>
    Private Function GetParamInstanceValue(ByRef sName As String, ByRef pType As pmData.enumParamType, ByRef currVal As String) As String
        Dim instanceVal As String = currVal
        Select Case pType
            Case pmData.enumParamType.IntValue
                ' check if string can be converted to numeric value
                Dim widestyle As System.Globalization.NumberStyles = System.Globalization.NumberStyles.AllowLeadingSign Or _
                                                                    System.Globalization.NumberStyles.AllowDecimalPoint Or _
                                                                    System.Globalization.NumberStyles.AllowThousands
                Dim europe As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                Dim america As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
                Dim lResult As Long = 0
                Dim dResult As Double = 0.0
                If Long.TryParse(currVal, widestyle, europe, lResult) Then
                    instanceVal = lResult.ToString()
                ElseIf Double.TryParse(currVal, widestyle, europe, dResult) Then
                    instanceVal = dResult.ToString()
                ElseIf Long.TryParse(currVal, widestyle, america, lResult) Then
                    instanceVal = lResult.ToString()
                ElseIf Double.TryParse(currVal, widestyle, america, dResult) Then
                    instanceVal = dResult.ToString()
                Else
                    PexErrorLog.WriteArgs("dspSystemGroup::GetParamInstanceValue() Argument value '", currVal, "' cannot be converted to a numeric for parameter ", sName)
                    Throw New ArgumentException(pmResources.Properties.Resources.ERROR_ARGUMENT_TYPE_NON_NUMERIC)
                End If
            Case pmData.enumParamType.StringValue, pmData.enumParamType.BoolValue, pmData.enumParamType.Session
                ' nothing to do here for strings or boolean parameters
            Case Else
                PexErrorLog.WriteArgs("dspSystemGroup::GetParamInstanceValue() Argument '", sName, "' uses invalid type: ", pType)
                Throw New InvalidCastException("Invalid parameter type")
        End Select
        Return instanceVal
    End Function

    ''' <summary>
    ''' Replaces the stored ranking parameters. It deletes the group's rows, then inserts one row
    ''' per record in mRankingParms, writing each field to the error log as it goes. The Name
    ''' parameter is sent with a size of 20 characters, unlike the 100 used for the other text
    ''' fields.
    ''' </summary>
    Private Sub SaveRankingParameters(ByVal SystemGroupID As Int32)
        Dim Sql As String

        ' Removed the code that determined if the system group has a ranking component
        ' The ui that manipulates this data is not disabled, it doesn't matter

        ' Empty out what is there since parameters don't change that often
        Sql = "DELETE FROM SystemGroup_RankingParameter Where SystemGroupId=" & SystemGroupID.ToString
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(Sql)

        If Not mRankingParms Is Nothing Then
            Sql = "Insert Into SystemGroup_RankingParameter (SystemGroupId,Name,Descr,ParamType,DefaultValue,InstanceValue) VALUES (@SystemGroupId,@Name,@Descr,@ParamType,@DefaultValue,@InstanceValue)"

            Dim cmdRP As New SqlCeCommand
            Using cmdRP
                cmdRP.CommandType = CommandType.Text
                cmdRP.CommandText = Sql

                For index As Integer = 0 To mRankingParms.Length - 1
                    ' The parameters are cleared and re-added on each pass so the command carries
                    ' exactly one set of values.
                    cmdRP.Parameters.Clear()
                    Dim param As pmData.ParameterRecord = mRankingParms(index)

                    ' Debug
                    PexErrorLog.Write(" Saving Ranking Parameter:")

                    ' Save the system group id
                    PexErrorLog.WriteArgs(" SystemGroupID = ", SystemGroupID)
                    cmdRP.Parameters.Add("@SystemGroupId", SqlDbType.Int).Value = SystemGroupID

                    ' Save the name
                    PexErrorLog.WriteArgs(" Name = ", param.Name)
                    cmdRP.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = param.Name

                    ' Save Description
                    PexErrorLog.WriteArgs(" Description = ", param.Description)
                    cmdRP.Parameters.Add("@Descr", SqlDbType.NVarChar, 100).Value = param.Description

                    ' Save Parameter type
                    PexErrorLog.WriteArgs(" Type = ", param.Type)
                    cmdRP.Parameters.Add("@ParamType", SqlDbType.Int).Value = pmData.ParameterTypeToInt(param.Type)

                    ' Save default value
                    PexErrorLog.WriteArgs(" Default = ", param.DefaultValue)
                    cmdRP.Parameters.Add("@DefaultValue", SqlDbType.NVarChar, 100).Value = param.DefaultValue

                    ' Save instance value
                    PexErrorLog.WriteArgs(" Value = ", param.Value)
                    cmdRP.Parameters.Add("@InstanceValue", SqlDbType.NVarChar, 100).Value = param.Value

                    ' Save the parameter record
                    DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmdRP)

                Next
            End Using

        End If

    End Sub

#End Region

#Region "StrategyInstances"

    ''' <summary>
    ''' Accepts a comma-separated list of group IDs and drops any part that is not an integer.
    ''' Example: "4, x,7" queries SystemGroupID IN (4,7). Instances are loaded one at a time, in
    ''' ProcessOrder. When no rows match, mStratInsts ends up as an empty array rather than Nothing.
    ''' </summary>
    Public Sub LoadStrategyInstances(ByVal SystemGroupIDs As String)
        ' only accept numeric ids in the IN list
        Dim safeIDs As New List(Of String)
        If Not String.IsNullOrEmpty(SystemGroupIDs) Then
            For Each idPart As String In SystemGroupIDs.Split(","c)
                Dim parsedID As Int32
                If Int32.TryParse(idPart.Trim(), parsedID) Then safeIDs.Add(parsedID.ToString())
            Next
        End If
        Dim SQL As String = "SELECT StrategyInstanceID FROM SystemGroup_StrategyInstance Where SystemGroupID IN (" & String.Join(",", safeIDs) & ") Order by ProcessOrder"
        Dim stratinstances As New List(Of dspStrategyInstance)
        Dim sFunction = Function(reader As System.Data.IDataReader) As Boolean
                            Dim stratinstID As Int32
                            stratinstID = GetDBInteger(reader, "StrategyInstanceID")
                            Dim stratinstance As New dspStrategyInstance
                            stratinstance.LoadDetails(stratinstID, False, False)
                            stratinstances.Add(stratinstance)
                            Return True
                        End Function

        ' Make an array of the instance ids
        mStratInsts = Nothing
        DatabasePool.Instance("pmDB.sdf").ExecuteReader(SQL, sFunction)
        mStratInsts = stratinstances.ToArray
    End Sub

    ''' <summary>
    ''' Rewrites a group's link rows from an array of IDs, numbering ProcessOrder from 1 in array
    ''' order, then stamps Modified. Example: [12, 5, 9] stores (12,1), (5,2) and (9,3). The
    ''' in-memory instances are not changed.
    ''' </summary>
    Public Sub SaveStrategyInstances(ByVal SystemGroupID As Int32, ByVal instList() As Integer)

        'Delete the old definitions
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql("DELETE FROM SystemGroup_StrategyInstance Where SystemGroupId=" & SystemGroupID.ToString)
        Dim processOrder As Int32 = 1

        For Each stratInstID As Int32 In instList
            Dim SQL As New System.Text.StringBuilder("Insert Into SystemGroup_StrategyInstance (SystemGroupID, StrategyInstanceID, ProcessOrder) ")
            SQL.Append("Values (")
            SQL.Append(SystemGroupID)
            SQL.Append(",")
            SQL.Append(stratInstID)
            SQL.Append(",")
            SQL.Append(processOrder)
            SQL.Append(")")
            processOrder = processOrder + 1

            DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(SQL.ToString)
        Next

        UpdateModifiedFlag(SystemGroupID)
    End Sub

    ''' <summary>
    ''' Sets the group's Modified to the database's current date.
    ''' </summary>
    Public Sub UpdateModifiedFlag(ByVal SystemGroupID As Int32)
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql("UPDATE SystemGroup SET Modified = GetDate() WHERE ID=" & SystemGroupID.ToString)
    End Sub

    ''' <summary>
    ''' Does the same rewrite as the public overload, but from mStratInsts. Modified is not stamped
    ''' here, because Save, the caller, has already written it with the main row.
    ''' </summary>
    Private Sub SaveStrategyInstances(ByVal Conn As SqlCeConnection, ByVal SystemGroupID As Int32)
        Dim SQL As String

        'Delete the old definitions
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql("DELETE FROM SystemGroup_StrategyInstance Where SystemGroupId=" & SystemGroupID.ToString)

        If Not mStratInsts Is Nothing Then
            For iInst As Integer = 0 To mStratInsts.Length - 1
                SQL = "Insert Into SystemGroup_StrategyInstance (SystemGroupID,StrategyInstanceID, ProcessOrder) " _
                        & "Values (" & SystemGroupID.ToString & "," & mStratInsts(iInst).DetailId.ToString & "," & (iInst + 1).ToString & ") "
                DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(SQL)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The lambda captures the variable itself, so assigning the list after the lambda is created,
    ''' but before ExecuteReader runs, is enough for rows to be added to it.
    ''' </summary>
    Private Function GetStrategyInstanceIDs(ByVal SystemGroupID As Int32) As List(Of Int32)
        Dim SQL As String = "SELECT StrategyInstanceID FROM SystemGroup_StrategyInstance Where SystemGroupID=" & SystemGroupID.ToString & " Order by ProcessOrder"
        Dim stratInstanceID As List(Of Int32)
        Dim sFunction = Function(reader As System.Data.IDataReader) As Boolean
                            stratInstanceID.Add(GetDBInteger(reader, "StrategyInstanceID"))
                            Return True
                        End Function

        stratInstanceID = New List(Of Int32)
        DatabasePool.Instance("pmDB.sdf").ExecuteReader(SQL, sFunction)
        Return stratInstanceID

    End Function


#End Region

#Region " Instrument Lists "

    ''' <summary>
    ''' Forwards progress from the instrument list currently held in mdspIL.
    ''' </summary>
    Private Sub mdspIL_SymbolAdded(ByVal current As Integer, ByVal total As Integer, ByVal symListName As String) Handles mdspIL.SymbolAdded
        RaiseSymbolAdded(current, total, symListName)
    End Sub

    ''' <summary>
    ''' Loads the attached instrument lists. A list that fails to load is left out and marks the set
    ''' as bad. The link table is then rewritten from the lists that did load, so the failing IDs
    ''' are removed from the database too. Example: links to 3, 4 and 5 where 4 fails leave 3 and 5
    ''' both in memory and in storage. With no rows, mInstLists is Nothing.
    ''' </summary>
    Public Sub LoadInstrumentLists(ByVal SystemGroupID As Int32)
        Dim SQL As String = "SELECT InstrumentListID FROM SystemGroup_InstrumentList Where SystemGroupID=" & SystemGroupID.ToString
        Dim ilists As New List(Of dspInstrumentList)
        Dim badlist As Boolean = False
        Dim sFunction = Function(reader As System.Data.IDataReader) As Boolean
                            Dim ilistID As Int32
                            Try
                                ilistID = GetDBInteger(reader, "InstrumentListID")
                                mdspIL = New dspInstrumentList
                                mdspIL.LoadDetails(ilistID, False, False)
                                ilists.Add(mdspIL)
                            Catch ex As Exception
                                badlist = True
                            End Try

                            Return True
                        End Function

        ' Make an array of instrument lists
        mInstLists = Nothing
        DatabasePool.Instance("pmDB.sdf").ExecuteReader(SQL, sFunction)

        If ilists.Count > 0 Then
            mInstLists = ilists.ToArray
        End If

        If badlist = True Then
            SaveInstrumentLists(SystemGroupID)
        End If


    End Sub

    ''' <summary>
    ''' Forces a reload of each attached list with this ID so that its symbols reflect the database.
    ''' </summary>
    Public Sub LoadInstrumentListSymbols(ByVal instlistID As Integer)
        If Not mInstLists Is Nothing Then
            For index As Integer = 0 To mInstLists.Count - 1
                If Not mInstLists(index).DetailId = instlistID Then Continue For
                mInstLists(index).LoadDetails(instlistID, True, False)
            Next
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Appends links after the existing rows, continuing ProcessOrder from the current row count
    ''' rather than from the highest stored order. Example: 3 existing links and ids [20, 21] insert
    ''' orders 4 and 5. The instances are then reloaded from the database, replacing mStratInsts and
    ''' any unsaved in-memory changes.
    ''' </summary>
    Public Sub LinkStrategyInstances(ByVal ids As List(Of Int32))
        Dim count As Integer = Convert.ToInt32(DatabasePool.Instance("pmDB.sdf").ExecuteScalar(String.Concat("SELECT Count(*) FROM SystemGroup_StrategyInstance WHERE SystemGroupID = ", Me.DetailId)))
        For Each stratinstid As Int32 In ids
            count += 1
            Dim sqlcmd As String = String.Concat("Insert Into SystemGroup_StrategyInstance (SystemGroupID,StrategyInstanceID, ProcessOrder) ", _
                                                 "Values (", Convert.ToString(Me.DetailId), ",", Convert.ToString(stratinstid), ",", Convert.ToString(count), ") ")
            DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sqlcmd)
        Next
        ' Reload the strategy instances
        Me.LoadStrategyInstances(Me.DetailId.ToString)
    End Sub

    ''' <summary>
    ''' Rewrites the link table from mInstLists in array order. With no lists, the group ends with
    ''' no linked instrument lists.
    ''' </summary>
    Private Sub SaveInstrumentLists(ByVal SystemGroupID As Int32)
        Dim Sql As String

        ' Recreate the instrument list for the system group
        Sql = "DELETE FROM SystemGroup_InstrumentList Where SystemGroupId=" & SystemGroupID.ToString
        DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(Sql)

        If Not mInstLists Is Nothing Then
            For list As Integer = 0 To mInstLists.Length - 1
                Dim SB As New System.Text.StringBuilder("Insert Into SystemGroup_InstrumentList (SystemGroupID,InstrumentListID) Values (")
                SB.Append(SystemGroupID).Append(",")
                SB.Append(mInstLists(list).DetailId)
                SB.Append(") ")
                DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(SB.ToString)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns a list of all systempgroup, index = id, value = name
    ''' </summary>
    ''' <returns></returns>
    Public Function SystemGroups() As Dictionary(Of Int32, String)
        ' Returns ID to name for every group, ordered by name.
        Dim cn As SqlCeConnection = Connection
        Dim cmdDetail As New SqlCeCommand
        Dim rsDetail As SqlCeDataReader = Nothing
        Dim lReturn As New Dictionary(Of Int32, String)

        Try
            Dim SQL As String = "SELECT [ID],[Name],Modified FROM SystemGroup Order by [Name]"
            cmdDetail.Connection = cn
            cmdDetail.CommandType = CommandType.Text
            cmdDetail.CommandText = SQL
            cn.Open()
            cmdDetail = New SqlCeCommand(SQL, cn)
            rsDetail = cmdDetail.ExecuteReader

            Dim id As Integer = 0
            Dim name As String = String.Empty
            While rsDetail.Read
                id = GetDBInteger(rsDetail, "ID")
                name = GetDBString(rsDetail, "Name")
                lReturn.Add(id, name)
            End While

        Catch ex As Exception
            Throw
        Finally
            If Not rsDetail Is Nothing Then rsDetail.Close()
            cmdDetail.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return lReturn
    End Function

    ''' <summary>
    ''' Returns a dictionary with the SystemGroupID as a key and the AssetClass as value
    ''' </summary>
    ''' <returns></returns>
    Public Function StrategyGroupAssetClasses() As Dictionary(Of Int32, Int32)
        ' Returns ID to asset class for every group, ordered by ID.
        Dim groupID As Int32 = 0, groupAssetClass As Int32 = 0
        Dim lReturn As New Dictionary(Of Int32, Int32)
        Dim sFunction = Function(reader As System.Data.IDataReader) As Boolean
                            groupID = GetDBInteger(reader, "ID")
                            groupAssetClass = GetDBInteger(reader, "AssetClass")
                            lReturn.Add(groupID, groupAssetClass)
                            Return True
                        End Function

        DatabasePool.Instance("pmDB.sdf").ExecuteReader("SELECT ID, AssetClass FROM SystemGroup Order by ID", sFunction)
        Return lReturn
    End Function

    ''' <summary>
    ''' Builds ID to name from the loaded instances, not from the database. An instance ID that
    ''' appears twice makes Dictionary.Add throw, and that exception is rethrown.
    ''' </summary>
    Public Function SystemGroupStrategies(ByVal systemGroupID As Int32) As Dictionary(Of Int32, String)
        Dim dic As New Dictionary(Of Int32, String)
        Try
            If Me.mStratInsts IsNot Nothing AndAlso Me.mStratInsts.Length > 0 Then
                For Each Si As dspStrategyInstance In Me.mStratInsts
                    ' Add the item from the query
                    dic.Add(Si.DetailId, Si.DetailName)
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
        Return dic
    End Function

    ''' <summary>
    ''' Builds ID to name from the loaded instrument lists. A duplicated list ID makes
    ''' Dictionary.Add throw.
    ''' </summary>
    Public Function SystemGroupSymbolLists(ByVal systemGroupID As Int32) As Dictionary(Of Int32, String)
        Dim dic As New Dictionary(Of Int32, String)
        Try
            If Me.mInstLists IsNot Nothing AndAlso Me.mInstLists.Length > 0 Then
                For Each lij As dspInstrumentList In Me.mInstLists
                    ' Add the item from the query
                    dic.Add(lij.DetailId, lij.DetailName)
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
        Return dic
    End Function

    ''' <summary>
    ''' Unlike SystemGroupSymbolLists, this queries the database for the given group, so it reflects
    ''' the stored links rather than unsaved in-memory changes.
    ''' </summary>
    Public Function SymbolLists(ByVal iSystemGroupID As Int32) As Dictionary(Of Int32, String)
        Dim cn As SqlCeConnection = Connection
        Dim cmdDetail As New SqlCeCommand
        Dim rsDetail As SqlCeDataReader = Nothing
        Dim lReturn As New Dictionary(Of Int32, String)

        Try
            Dim SQL As String = "SELECT InstrumentListID,InstrumentList.Name,Modified FROM InstrumentList JOIN SystemGroup_InstrumentList sg ON sg.InstrumentListID=InstrumentList.ID "
            SQL = SQL & "WHERE sg.SystemGroupID=" & iSystemGroupID.ToString & " "
            SQL += "Order by InstrumentList.Name"
            cmdDetail.Connection = cn
            cmdDetail.CommandType = CommandType.Text
            cmdDetail.CommandText = SQL
            cn.Open()
            cmdDetail = New SqlCeCommand(SQL, cn)
            rsDetail = cmdDetail.ExecuteReader

            Dim id As Integer = 0
            Dim name As String = String.Empty
            While rsDetail.Read
                id = GetDBInteger(rsDetail, "InstrumentListID")
                name = GetDBString(rsDetail, "Name")
                lReturn.Add(id, name)
            End While

        Catch ex As Exception
            Throw
        Finally
            If Not rsDetail Is Nothing Then rsDetail.Close()
            cmdDetail.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return lReturn
    End Function

    ''' <summary>
    ''' Distinct names of the loaded instances whose StrategyType equals the string form of
    ''' enumStrategyType.ELEasyLanguage. Returns Nothing when there are none.
    ''' </summary>
    ReadOnly Property ELStrategyNames() As String()  ' Returns the names of EL strategies
        Get
            Dim alNames As New ArrayList
            If Not mStratInsts Is Nothing Then
                For Each Si As dspStrategyInstance In mStratInsts

                    If Si.StrategyType = pmData.enumStrategyType.ELEasyLanguage.ToString Then

                        If Not alNames.Contains(Si.DetailName) Then
                            alNames.Add(Si.DetailName)
                        End If

                    End If
                Next
            End If
            If alNames.Count = 0 Then
                Return Nothing
            Else
                Return CType(alNames.ToArray(GetType(String)), String())
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the first loaded instance with this ID, or an empty string.
    ''' </summary>
    Function StrategyInstanceName(ByVal iStrategyInstID As Int32) As String
        If mStratInsts Is Nothing Then Return String.Empty

        For Each Si As dspStrategyInstance In mStratInsts
            If Si.DetailId = iStrategyInstID Then Return Si.DetailName
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Maps parameter name to current value for the first loaded instance with this ID. The result
    ''' is empty when that instance is not loaded or has no parameters. Duplicate parameter names
    ''' make Add throw.
    ''' </summary>
    Function StrategyInstanceParameters(ByVal iStrategyInstID As Integer) As Dictionary(Of String, String)
        Dim rDic As New Dictionary(Of String, String)
        If Not mStratInsts Is Nothing Then
            For Each Si As dspStrategyInstance In mStratInsts
                If Si.DetailId = iStrategyInstID Then
                    If Si.Parameters Is Nothing Then Exit For
                    For Each P As pmData.ParameterRecord In Si.Parameters
                        rDic.Add(P.Name, P.CurVal.ToString)
                    Next
                    Exit For
                End If
            Next
        End If
        Return rDic
    End Function

    ''' <summary>
    ''' Maps name to current value for the group's money management parameters, and is empty when
    ''' none are loaded. The values come from CurVal, which SetMMParameter does not update.
    ''' </summary>
    Function SystemGroupMoneyManagementParameters(ByVal iStrategyInstID As Integer) As Dictionary(Of String, String)
        Dim rDic As New Dictionary(Of String, String)
        If Not MoneyManagementParameters Is Nothing Then

            For Each P As pmData.ParameterRecord In MoneyManagementParameters
                rDic.Add(P.Name, P.CurVal.ToString)
            Next

        End If
        Return rDic
    End Function

End Class
