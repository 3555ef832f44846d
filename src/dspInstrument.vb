Imports System.Data.SqlServerCe
Imports System.Xml
Imports pmError
Imports pmStruct.pmData
Imports System.IO
Imports System.Windows.Forms
Imports pmDataSetProviders.Data
Imports pmInterface
Imports pmStruct
Imports pmMessageBoxes
Imports pmResources.Properties.Resources

''' <summary>
''' Overrides dspBase's detail members (Type, DetailId, DetailName, LoadDetails, SaveDetails,
''' DeleteDetailItem, DetailList, DetailCount, DetailExists) and relies on its Connection property,
''' CloseConnection, dependency-dataset helpers and load events.
''' </summary>
Public Class dspInstrument
    Inherits dspBase

    ''' <summary>
    ''' The instrument being edited; DetailId, DetailName, GetInfoValue, SetInfoValue and every
    ''' typed property read or write it, and LoadDetails replaces it. It starts as Nothing, so those
    ''' members only give real values after LoadDetails or InitializeCurrentRecord has filled it.
    ''' </summary>
    Private CurrentRecord As InstrumentRecord = Nothing
    ''' <summary>
    ''' Cache of the commission and slippage defaults for one instrument category, keyed by its
    ''' CSCategory field, which LoadCategoryCommissionSlippageDefaults fills with the
    ''' InstrumentCategory number rather than the category's CSCategory column. InstrumentByID and
    ''' InstrumentBySymbol reset it, so any lookup through them clears the cache even when
    ''' CurrentRecord itself is unchanged.
    ''' </summary>
    Private CSRecord As New InstrumentCommissionSlippageDefaultRecord1
    ''' <summary>
    ''' Margin settings used by GetTSMarginValue; LoadTSMarginSettings reads them from dspConfig
    ''' while all three fields are still zero and keeps them for the life of this object.
    ''' </summary>
    Private TSMarginSettings As New MarginSettingsRecord
    ''' <summary>
    ''' Proxy values copied onto each dspSymbolManager that GetInstrumentsFromSymbolManager creates;
    ''' set through the ProxySettings and ProxyCredentials properties.
    ''' </summary>
    Private mProxySettings As String = ""
    Private mProxyCredentials As String = ""

    Public Overrides ReadOnly Property Type() As String
        Get
            ' This string is passed as the type name to DetailNotFoundException and
            ' DuplicateDetailName, so it appears in those errors.
            Return "Instrument"
        End Get
    End Property

    ''' <summary>
    ''' Returns the singular or plural display name from the resources; SaveDetails uses the
    ''' singular form in its prompt text and title.
    ''' </summary>
    Public Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String
        If plural Then
            Return DISPLAY_COMPONENT_TYPE_INSTRUMENTS
        Else
            Return DISPLAY_COMPONENT_TYPE_INSTRUMENT
        End If
    End Function

    ''' <summary>
    ''' Deletes an instrument and its dependants, or only reports dependencies. With prompt True and
    ''' at least one symbol-list dependency nothing is deleted and the dependency dataset is
    ''' returned for the caller to decide; with prompt False the delete runs whatever the dependency
    ''' count. An ID below zero means the currently loaded instrument.
    ''' </summary>
    Public Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet
        Dim i As Integer
        Dim ds As DataSet = Nothing

        If ID < 0 Then
            ID = DetailId
        End If

        i = DetailId

        ' The same dataset is returned from both branches, so callers always receive the
        ' dependencies that were found, even after the delete has gone ahead.
        ds = CreateDependencyDataset()

        Call CheckForDependencies(ds, ID)

        ' Example: an instrument in two symbol lists with prompt True returns here untouched; the
        ' same call with prompt False deletes it and removes it from both lists.
        If GetDependencyCount(ds) > 0 And prompt Then
            'returning here without deleting the result leaves it up 
            'to the calling code to decide if it will delete it
            Return ds
        Else

            ' Prices go first, through dspPrice, so each price item is removed before the
            ' instrument row that its records refer to.
            Call DeleteAssociatedPrices(ID)

            Dim conn2 As SqlCeConnection = Connection
            Dim cmd As New SqlCeCommand
            Dim cmdSLDel As New SqlCeCommand
            Dim cmdStratRefInstUpd As New SqlCeCommand
            Dim cmdStratInstRefInstUpd As New SqlCeCommand


            Try
                conn2.Open()

                Dim sSql As String

                ' Removes the instrument from every symbol list that holds it; these are the rows
                ' CheckForDependencies reported as dependencies.
                sSql = "Delete From InstrumentList_Instrument WHERE InstrumentID=" & ID.ToString
                cmdSLDel = New SqlCeCommand(sSql, conn2)
                cmdSLDel.ExecuteNonQuery()

                ' Strategy references are not deleted but pointed at instrument 0, so the
                ' strategies remain and only lose their reference instrument.
                sSql = "Update Strategy_ReferenceInstrument Set InstrumentID=0 WHERE InstrumentID=" & ID.ToString
                cmdStratRefInstUpd = New SqlCeCommand(sSql, conn2)
                cmdStratRefInstUpd.ExecuteNonQuery()

                ' Strategy instances get the same treatment as strategies: their reference is set
                ' to 0 rather than the row being removed.
                sSql = "Update StrategyInstance_ReferenceInstrument Set InstrumentID=0 WHERE InstrumentID=" & ID.ToString
                cmdStratInstRefInstUpd = New SqlCeCommand(sSql, conn2)
                cmdStratInstRefInstUpd.ExecuteNonQuery()

                ' Price file registrations written by saveInstrumentFile are removed before the
                ' instrument row itself.
                sSql = "Delete From Instrument_Files WHERE InstrumentID=" & ID.ToString
                cmdSLDel = New SqlCeCommand(sSql, conn2)
                cmdSLDel.ExecuteNonQuery()

                ' The parent row is deleted last, after every table shown here that holds its ID
                ' has been cleared or reset.
                sSql = "Delete From Instrument WHERE ID=" & ID.ToString
                cmd = New SqlCeCommand(sSql, conn2)
                cmd.ExecuteNonQuery()

            Catch e As Exception
                Throw e
            Finally
                ' Each command object was created with New before the Try, so these Dispose calls
                ' have an object to act on even when the Try failed before reassigning it.
                cmd.Dispose()
                cmdSLDel.Dispose()
                cmdStratRefInstUpd.Dispose()
                cmdStratInstRefInstUpd.Dispose()
                conn2.Close()
                conn2.Dispose()
            End Try
        End If

        Return ds
    End Function

    ''' <summary>
    ''' Stored on CurrentRecord.ID; SaveDetails treats -1 as nothing to save, and LoadDetails
    ''' compares against it to decide whether the database has to be read again.
    ''' </summary>
    Public Overrides Property DetailId() As Integer
        Get
            Return CurrentRecord.ID
        End Get
        Set(ByVal Value As Integer)
            CurrentRecord.ID = Value
        End Set
    End Property

    ''' <summary>
    ''' The detail name is the instrument's symbol; because Add matches existing rows on symbol and
    ''' price source together, changing the symbol and saving inserts a new row instead of renaming
    ''' the old one.
    ''' </summary>
    Public Overrides Property DetailName() As String
        Get
            Return CurrentRecord.Symbol
        End Get
        Set(ByVal Value As String)
            CurrentRecord.Symbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the loaded record as it currently stands, including edits made through SetInfoValue
    ''' or the typed properties that have not yet been saved.
    ''' </summary>
    Public ReadOnly Property CurrentInstrument() As InstrumentRecord
        Get
            Return CurrentRecord
        End Get
    End Property

    Public ReadOnly Property CurrentCommissionSlippageDefaults() As InstrumentCommissionSlippageDefaultRecord1
        Get
            Return CSRecord
        End Get
    End Property

    ''' <summary>
    ''' Maps an upper-cased column name to the matching CurrentRecord field, so the match ignores
    ''' case: "symbol" and "Symbol" both return the symbol. Any name without its own case, including
    ''' ID, returns CurrentRecord.ID. The typed properties further down all read through this
    ''' method.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpper
            Case "MODIFIED"
                Return CurrentRecord.Modified
            Case "SYMBOL"
                Return CurrentRecord.Symbol
            Case "SYMBOLROOT"
                Return CurrentRecord.SymbolRoot
            Case "DESCRIPTION"
                Return CurrentRecord.Description
            Case "EXCHANGE"
                Return CurrentRecord.Exchange
            Case "POINTVALUE"
                Return CurrentRecord.PointValue
            Case "INSTRUMENTCATEGORY"
                Return CurrentRecord.InstrumentCategory
            Case "INSTRUMENTCATEGORYNAME"
                Return CurrentRecord.InstrumentCategoryName
            Case "ASSETCLASS"
                Return CurrentRecord.AssetClass
            Case "MINMOVE"
                Return CurrentRecord.MinMove
            Case "MARGIN"
                Return CurrentRecord.Margin
            Case "MARGINTYPE"
                Return CurrentRecord.MarginType
            Case "INVESTMENTTYPE"
                Return CurrentRecord.InvestmentType
            Case "BASECURRENCY"
                Return CurrentRecord.BaseCurrency
            Case "CONVERSIONRATEID"
                Return CurrentRecord.ConversionRateID
            Case "USECOMMISSIONDEFAULTS"
                Return CurrentRecord.UseCommissionDefaults
            Case "COMMISSIONAMOUNT"
                Return CurrentRecord.CommissionAmount
            Case "COMMISSIONPERCENT"
                Return CurrentRecord.CommissionPercent
            Case "USESLIPPAGEDEFAULTS"
                Return CurrentRecord.UseSlippageDefaults
            Case "SLIPPAGECONTRACTAMOUNT"
                Return CurrentRecord.SlippageContractAmount
            Case "SLIPPAGETRADEAMOUNT"
                Return CurrentRecord.SlippageTradeAmount
            Case "TEXTFILE"
                Return CurrentRecord.TextFile
            Case "FIRSTBARDATE"
                Return CurrentRecord.FirstBarDate
            Case "LASTBARDATE"
                Return CurrentRecord.LastBarDate
            Case "PRICESOURCE"
                Return CurrentRecord.PriceSource
            Case "PRICESOURCEID"
                Return CurrentRecord.PriceSourceID
            Case "SESSIONSTARTTIME"
                Return CurrentRecord.SessionStartTime
            Case "SESSIONENDTIME"
                Return CurrentRecord.SessionEndTime
            Case "DISPLAYTYPE"
                Return CurrentRecord.DisplayType
            Case Else
                Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' Write counterpart of GetInfoValue: the upper-cased name picks the field and the value is
    ''' converted with CStr, CInt, CDbl, CBool or CDate, which throw InvalidCastException for values
    ''' that cannot convert. Names with no case, such as SYMBOL and MODIFIED, are ignored without
    ''' error; the symbol is changed through DetailName instead.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Dim success As Boolean = False
        Select Case sColumn.ToUpper
            Case "SYMBOLROOT"
                CurrentRecord.SymbolRoot = CStr(sValue)
            Case "DESCRIPTION"
                CurrentRecord.Description = CStr(sValue)
            Case "EXCHANGE"
                CurrentRecord.Exchange = CStr(sValue)
            Case "INSTRUMENTCATEGORY"
                CurrentRecord.InstrumentCategory = CInt(sValue)
            Case "INSTRUMENTCATEGORYNAME"
                CurrentRecord.InstrumentCategoryName = CStr(sValue)
            Case "ASSETCLASS"
                CurrentRecord.AssetClass = CInt(sValue)
            Case "POINTVALUE"
                CurrentRecord.PointValue = CDbl(sValue)
            Case "MINMOVE"
                CurrentRecord.MinMove = CDbl(sValue)
            Case "MARGIN"
                CurrentRecord.Margin = CDbl(sValue)
            Case "MARGINTYPE"
                CurrentRecord.MarginType = CInt(sValue)
            Case "INVESTMENTTYPE"
                CurrentRecord.InvestmentType = CInt(sValue)
            Case "BASECURRENCY"
                CurrentRecord.BaseCurrency = CStr(sValue)
            Case "CONVERSIONRATEID"
                CurrentRecord.ConversionRateID = CInt(sValue)
            Case "USECOMMISSIONDEFAULTS"
                CurrentRecord.UseCommissionDefaults = CBool(sValue)
            Case "COMMISSIONAMOUNT"
                CurrentRecord.CommissionAmount = CDbl(sValue)
            Case "COMMISSIONPERCENT"
                CurrentRecord.CommissionPercent = CDbl(sValue)
            Case "USESLIPPAGEDEFAULTS"
                CurrentRecord.UseSlippageDefaults = CBool(sValue)
            Case "SLIPPAGECONTRACTAMOUNT"
                CurrentRecord.SlippageContractAmount = CDbl(sValue)
            Case "SLIPPAGETRADEAMOUNT"
                CurrentRecord.SlippageTradeAmount = CDbl(sValue)
            Case "TEXTFILE"
                CurrentRecord.TextFile = CStr(sValue)
            Case "FIRSTBARDATE"
                CurrentRecord.FirstBarDate = CDate(sValue)
            Case "LASTBARDATE"
                CurrentRecord.LastBarDate = CDate(sValue)
            Case "PRICESOURCE"
                CurrentRecord.PriceSource = CStr(sValue)
            Case "PRICESOURCEID"
                CurrentRecord.PriceSourceID = CInt(sValue)
            Case "SESSIONSTARTTIME"
                CurrentRecord.SessionStartTime = CInt(sValue)
            Case "SESSIONENDTIME"
                CurrentRecord.SessionEndTime = CInt(sValue)
            Case "DISPLAYTYPE"
                CurrentRecord.DisplayType = CInt(sValue)
        End Select
        Return success
    End Function

    ''' <summary>
    ''' Flow: resolve the ID, let listeners veto leaving the current row, reload only when the ID
    ''' changed or a reload is forced, then announce the load. Example: with instrument 5 loaded,
    ''' LoadDetails() resolves id to 5, skips the database and only raises the loaded event;
    ''' LoadDetails(8) raises the attempt event, reads instrument 8 and its category defaults, then
    ''' raises the loaded event.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        '
        ' Attempt to load the instrument details for the current row
        '
        ' If no id parameter is provided then
        '   reload the currently selected object
        '
        ' if its still -1 when we get here then no current object 
        '   has been defined so get outa here
        '
        If id < 0 Then id = Me.DetailId
        ' RejectLoadDetails, from the base class, blocks loading completely; it is checked before
        ' any event is raised, so a rejected call has no visible effect.
        If id >= 0 AndAlso Not RejectLoadDetails Then

            ' Cleared here so that only a cancellation set by handlers of the attempt event below
            ' can stop this particular load.
            CancelSaveFlag = False

            ' actually need to raise this event to give the grid a chance
            ' to check for edit opens before moving off the row 
            If Me.DetailId <> id Then
                ' Handlers may set CancelSaveFlag during this event to keep the current row; the
                ' check inside the reload branch honours it.
                RaiseLoadDetailAttemptEvent(Me.DetailId, id)
            End If

            '
            ' if the requested ID is different to the id we already have
            ' OR a forced reload is requested then retrieve it.  if the objects are the same
            ' and forceReload is false then we don't need to go back to the database.  this
            ' keeps the interface running smoothly.
            '
            If Me.DetailId <> id Or forceReload Then

                ' A handler of the attempt event asked to stay on the current row, so the flag is
                ' consumed and the method exits without loading and without raising the loaded
                ' event.
                If CancelSaveFlag Then
                    CancelSaveFlag = False
                    Exit Sub
                End If

                ' Any failure in the query or in the category-defaults load surfaces as
                ' DetailNotFoundException; an ID with no matching row does not throw here, because
                ' InstrumentByID then returns an unfilled record.
                Try
                    ' lID has already been validated
                    CurrentRecord = InstrumentByID(id)

                    ' if we are moving off the current category then we need to 
                    ' load up the category defaults for the new row   Note that
                    ' a change to the CS Defaults will result in the other page
                    ' grids being reloaded.
                    LoadCategoryCommissionSlippageDefaults(CurrentRecord.InstrumentCategory)
                Catch
                    Throw New dspExceptions.DetailNotFoundException(Me.Type, id)
                End Try

                ' if we have got here then we downloaded the details
                ' succesfully so we can set the current row ID
                Me.DetailId = id
                ' Assigned after a successful load, so DetailId reports the requested ID and
                ' DetailName the symbol that was just read.
                Me.DetailName = CurrentRecord.Symbol

            End If

            If Not supressDetailLoadEvent Then
                ' and let the outside world know (do this even if we have not
                ' been requested to force the reload in case the object is
                ' already loaded somewhere - eg via a dataview - and we need
                ' to refresh the display)
                RaiseDetailLoadedEvent(False)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels the prompt; saving, discarding changes and having
    ''' nothing to save all return True. A new instrument receives its database ID from Add during
    ''' the save.
    ''' </summary>
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean
        ' make sure we are saving something real
        If Me.DetailId = -1 Then
            Return True
        End If

        ' first confirm if required
        If prompt = True Then
            ' The dialog text and title are built from PrettyType and the symbol; Yes, No and
            ' Cancel are handled below, and any other result falls through the Select and the
            ' record is saved.
            Dim result As DialogResult = New YesNoBox(String.Format(STR_SAVE_CHANGES_PROMPT, Me.PrettyType(), Me.DetailName), _
                                                 String.Format(STR_SAVE_CHANGES_TITLE, Me.PrettyType()), _
                                                 "Yes", "No").ShowDialog()
            Select Case result
                Case Windows.Forms.DialogResult.Yes
                    ' continue to save
                Case Windows.Forms.DialogResult.Cancel
                    'we do not wish to save or abandon changes so we
                    'return false from this method
                    Return False
                Case Windows.Forms.DialogResult.No
                    ' discard the changes
                    LoadDetails(-1, True)
                    Return True
            End Select
        End If

        ' trap update errors here
        Me.DetailId = Add(CurrentRecord)
        ' Reached only when Add returned without throwing, having already stored the row ID in
        ' DetailId; the database stamped its own Modified through GetDate(), and this sets the
        ' in-memory copy to the local clock.
        CurrentRecord.Modified = Now()
        Return True
    End Function

    ''' <summary>
    ''' Resets CurrentRecord to blank defaults in place without touching the database; its ID
    ''' becomes 0, so DetailId reads 0 afterwards.
    ''' </summary>
    Public Overrides Sub InitializeCurrentRecord()
        InitializeInstrumentRecord(CurrentRecord)
    End Sub

    ''' <summary>
    ''' Defaults match what Add and LoadInstrumentFromDBToRecord treat as empty: FirstBarDate
    ''' Nothing is Date.MinValue, which Add stores as NULL, and LastBarDate Date.MaxValue is stored
    ''' as a date 100 years ahead; session times of -1 are stored as NULL and also force DisplayType
    ''' 0. AssetClass, PriceSource, UseCommissionDefaults and UseSlippageDefaults are not assigned
    ''' here.
    ''' </summary>
    Private Sub InitializeInstrumentRecord(ByRef ir As InstrumentRecord)
        ' initialises object variables
        ir.ID = 0
        ir.Symbol = ""
        ir.Modified = Now()
        ir.SymbolRoot = ""
        ir.Description = ""
        ir.Exchange = ""
        ' -1 marks no category yet; after a cache reset CSRecord.CSCategory is also -1, so
        ' LoadCategoryCommissionSlippageDefaults runs no query for such a record.
        ir.InstrumentCategory = -1
        ir.InstrumentCategoryName = ""
        ir.PointValue = 1
        ir.MinMove = 1
        ir.Margin = 0

        ir.MarginType = 2

        ir.InvestmentType = 1
        ' Add refuses to save a blank base currency, so this default lets records built from rows
        ' without a currency column, such as symbol info file lines and symbol manager rows, still
        ' be saved.
        ir.BaseCurrency = DefaultCurrency
        ir.ConversionRateID = 0
        ir.CommissionMethod = 1
        ir.CommissionAmount = 0
        ir.CommissionPercent = 0

        ir.SlippageContractAmount = 0
        ir.SlippageTradeAmount = 0   ' for futures

        ir.TextFile = ""
        ir.FirstBarDate = Nothing
        ir.LastBarDate = Date.MaxValue
        ' New records default to TradeStation, which makes Add fetch a raw trading session from
        ' the market data provider when RegularSession is empty.
        ir.PriceSourceID = PriceSourceID.TradeStation
        ir.SessionStartTime = -1
        ir.SessionEndTime = -1
        ir.RegularSession = ""
        ir.DisplayType = 0
    End Sub

    ''' <summary>
    ''' Resets the cache to category -1 with zero amounts. InstrumentByID and InstrumentBySymbol
    ''' call it, and each defaults query calls it first, so a query that finds no row leaves zeros
    ''' rather than the previous category's values.
    ''' </summary>
    Private Sub InitializeInstrumentCommissionSlippageDefaultRecord()
        CSRecord.CSCategory = -1
        CSRecord.CSCategoryName = ""
        ' Casting 0 gives the enum's zero value whether or not the enum names a member for it.
        CSRecord.CommissionCalculationMethod = CType(0, enumCommissionMethod)
        CSRecord.CommissionAmount = 0
        CSRecord.CommissionPercent = 0
        CSRecord.SlippageContractAmount = 0
        CSRecord.SlippageTradeAmount = 0
    End Sub

    ''' <summary>
    ''' Throws DuplicateDetailName when any instrument already has this name, whatever its price
    ''' source, and returns normally otherwise; Add, by contrast, matches on name and price source
    ''' together.
    ''' </summary>
    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        Dim conn As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing

        Try
            Dim sSql As String = "SELECT * FROM Instrument Where Name=@Name"

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = sName
            sdr = cmd.ExecuteReader
            If sdr.Read Then
                Throw New dspExceptions.DuplicateDetailName(Me.Type, sName)
            Else
                ' return normally
                ' dup name check has passed
            End If
        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to Instruments; the default -1 lists every category.
    ''' </summary>
    Public Overrides Function DetailList(Optional ByVal idcat As Integer = -1) As System.Data.DataSet
        Return Instruments(idcat)
    End Function

    ''' <summary>
    ''' Same contract as DetailList but through NonTSInstruments.
    ''' </summary>
    Public Function NonTSDetailList(Optional ByVal idcat As Integer = -1) As System.Data.DataSet
        Return NonTSInstruments(idcat)
    End Function

    ''' <summary>
    ''' Counts every Instrument row with no joins, so it can exceed the number of rows DetailList
    ''' returns, which drops instruments whose category row is missing or whose price source is
    ''' missing or disabled.
    ''' </summary>
    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Return InstrumentCount()
        End Get
    End Property

    ''' <summary>
    ''' True when an Instrument row with this ID exists; the query reads only the ID column and
    ''' stops at the first row.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim conn As SqlCeConnection = Connection
        Dim prjExists As Boolean = False
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing

        Try
            Dim sSql As String = "SELECT ID from Instrument" & _
                                 " Where id = " & id.ToString
            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            ' One row is enough to answer; the reader is then closed and set to Nothing so the
            ' Finally block does not close it a second time.
            prjExists = sdr.Read

            sdr.Close()
            sdr = Nothing

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

        Return prjExists

    End Function


    ''' <summary>
    ''' Collects dependencies for several instruments into one dataset: Nothing in gives Nothing,
    ''' and an empty array gives the empty dependency dataset. Each ID adds its own rows and status
    ''' through CheckForDependencies.
    ''' </summary>
    Public Function GetDependenciesForList(ByVal iInstIDs() As Integer) As DataSet
        If iInstIDs Is Nothing Then Return Nothing
        Dim ds As DataSet = CreateDependencyDataset()
        ' loop thru the array
        For i As Integer = 0 To iInstIDs.Length - 1
            CheckForDependencies(ds, iInstIDs(i))
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Lists each symbol list holding the instrument as a dependency named after the action a
    ''' delete would take. Example: instrument ES in lists Core and Indices adds two Symbol List
    ''' entries, Remove Symbol ES from Symbol List Core and the same for Indices, and reports a
    ''' count of 2. The rows are ordered by instrument name, which is the same for every row here,
    ''' so the list order is not fixed.
    ''' </summary>
    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, ByVal ID As Integer)
        ' broken links are set to zero, NOT deleted
        Dim conn As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing

        Dim sSql As String
        Dim inumSymbolLists As Integer = 0
        Dim ilistID As Integer = 0
        Dim sDepName As String = ""
        Dim count As Integer = 0

        Try
            ' Symbol Lists
            '
            sSql = "SELECT InstrumentListID, Instrument.Name as Symbol, InstrumentList.Name as InstrumentListName "
            sSql &= "FROM InstrumentList_Instrument inner join Instrument on InstrumentList_Instrument.InstrumentID=Instrument.ID " _
                    & "                               inner join InstrumentList on InstrumentList.ID = InstrumentList_Instrument.InstrumentListID "
            sSql &= "Where InstrumentList_Instrument.InstrumentId = " & ID.ToString & " "
            sSql &= "Order by Instrument.Name"

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            ' ony ever going to be one detail ID here
            While sdr.Read
                ' The list ID, not the instrument ID, is recorded with each dependency so the
                ' caller can identify which list is affected.
                ilistID = GetDBInteger(sdr, "InstrumentListID")
                sDepName = "Remove Symbol " & GetDBString(sdr, "Symbol") & " from Symbol List " & GetDBString(sdr, "InstrumentListName")

                AddDependency(DependencyDS, "Symbol List", ilistID, sDepName)

                count += 1
            End While

            ' Called with the count even when it is zero, so a status is written for every ID
            ' checked.
            SetDependencyStatus(DependencyDS, count, "Dependencies Detected for Symbol")

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

    End Sub

    ' 
    ' Transaction updates not applied here because they are done one record at a time
    ' stored proc not used. data loops round here
    '
    Private Sub DeleteAssociatedPrices(ByVal ID As Integer)
        ' A dspPrice instance lists this instrument's prices and deletes each one;
        ' DeleteAssociatedPrices is called by DeleteDetailItem before the instrument row goes.
        Dim aprc As dspPrice = New dspPrice(True, 400, 250)
        ' PriceList is asked for the rows of this instrument; the ID column of each row names the
        ' price item to delete.
        Dim ds As DataSet = aprc.PriceList(-1, ID)
        Dim idel As Integer

        For Each r As DataRow In ds.Tables(0).Rows
            ' Rows whose ID is zero or less are skipped; each delete is made with prompt False, so
            ' no confirmation is requested per item.
            idel = GetDBInteger(r, "ID")
            ' Making this call delets a) the price file and b) the prices
            ' and c) the price file record and d) the prices rec
            If idel > 0 Then aprc.DeleteDetailItem(False, idel)
        Next

        ds.Dispose()
        aprc = Nothing

    End Sub

    ''' <summary>
    ''' Plain row count used by DetailCount; it stays 0 when the reader returns no row.
    ''' </summary>
    Private Function InstrumentCount() As Integer
        Dim conn As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing

        Dim sSql As String
        Dim Count As Integer = 0

        Try
            sSql = "SELECT Count([ID]) as DetailCount From Instrument"

            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSql

            conn.Open()

            sdr = cmd.ExecuteReader
            If sdr.Read() Then
                Count = GetDBInteger(sdr, "DetailCount")
            End If
            sdr.Close()
            sdr = Nothing

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

        Return Count
    End Function

    ' the optional parameter lets us get a list
    ' of instruments filtered on Instrument Category
    Private Function Instruments(Optional ByVal idcat As Integer = -1) As DataSet
        ' The inner joins drop instruments whose category has no InstrumentCategory row and those
        ' whose price source is missing or not enabled. The filled table is named Instruments, and
        ' the dataset is returned from inside the Try while the Finally still closes and disposes
        ' the connection.
        Dim conn As SqlCeConnection = Me.Connection

        Try
            Dim cmd As New SqlCeCommand
            Dim sSQL As String = "SELECT Instrument.*, InstrumentCategory.CatName, InstrumentCategory.MarginType,PriceSources.PriceSource FROM Instrument " & _
                         "Inner Join InstrumentCategory on Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory " & _
                         " INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.SourceEnabled=1 "
            ' A negative idcat means no filter. Example: idcat 3 adds Where
            ' Instrument.InstrumentCategory=3 before the Order By.
            If idcat >= 0 Then sSQL &= "Where Instrument.InstrumentCategory=" & Convert.ToString(idcat) & " "
            sSQL &= "Order By Name"

            conn.Open()

            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSQL

            Dim adp As SqlCeDataAdapter = New SqlCeDataAdapter
            adp.SelectCommand = cmd

            Dim ds As DataSet = New DataSet
            adp.Fill(ds, "Instruments")

            Return ds

        Catch e As Exception
            Throw e
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same query and joins as Instruments, with a price-source condition added together with the
    ''' category filter.
    ''' </summary>
    Private Function NonTSInstruments(Optional ByVal idcat As Integer = -1) As DataSet
        Dim conn As SqlCeConnection = Me.Connection

        Try
            Dim cmd As New SqlCeCommand
            Dim sSQL As String = "SELECT Instrument.*, InstrumentCategory.CatName, InstrumentCategory.MarginType,PriceSources.PriceSource FROM Instrument " & _
                         "Inner Join InstrumentCategory on Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory " & _
                         " INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.SourceEnabled=1 "
            ' When a category is given, rows are limited to it and to price sources other than 1;
            ' with idcat below zero no Where clause is added at all.
            If idcat >= 0 Then sSQL &= "Where Instrument.PriceSourceID<>1 AND Instrument.InstrumentCategory=" & idcat.ToString & " "
            sSQL &= "Order By Name"

            conn.Open()

            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSQL

            Dim adp As SqlCeDataAdapter = New SqlCeDataAdapter
            adp.SelectCommand = cmd

            Dim ds As DataSet = New DataSet
            adp.Fill(ds, "Instruments")

            Return ds

        Catch e As Exception
            Throw e
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a filtered list of instruments which excludes those
    ''' instruments already in the instrument list with the supplied ID.
    ''' </summary>
    ''' <param name="InstListID">The InstrumentListID to be used as the filter</param>
    ''' <returns>The selected DataSet</returns>
    ''' <remarks>The optional instrument category filters the list.
    ''' TS instruments are excluded by default.</remarks>
    Public Function InstrumentsNotInList(ByVal InstListID As Integer, Optional ByVal idcat As Integer = -1) As DataSet
        ' Price source 1 and disabled sources are excluded in the join, and the subquery drops
        ' every instrument already linked to InstListID. Example: list 4 holding instruments 10
        ' and 11 yields every other enabled instrument outside source 1, optionally limited to
        ' idcat, ordered by name.
        Dim conn As SqlCeConnection = Me.Connection

        Try
            Dim cmd As New SqlCeCommand
            Dim sSQL As String = "SELECT Instrument.*,PriceSources.PriceSource FROM Instrument " & _
                         " INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.PriceSourceID<>1 AND PriceSources.SourceEnabled=1 "
            sSQL &= "Where ID not in (select InstrumentID from InstrumentList_Instrument where InstrumentListID=" & InstListID & ") "
            ' AND rather than Where here, because the subquery condition has already opened the
            ' Where clause.
            If idcat >= 0 Then sSQL &= "AND Instrument.InstrumentCategory=" & idcat.ToString & " "
            sSQL &= "Order By Name"

            conn.Open()

            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSQL

            Dim adp As SqlCeDataAdapter = New SqlCeDataAdapter
            adp.SelectCommand = cmd

            Dim ds As DataSet = New DataSet
            adp.Fill(ds, "Instruments")

            Return ds

        Catch e As Exception
            Throw e
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the record for one ID. It first resets the category defaults cache and makes sure the
    ''' TS margin settings are loaded, because LoadInstrumentFromDBToRecord may call
    ''' GetTSMarginValue. With no matching row, or a row dropped by the category or enabled-source
    ''' joins, the record is returned as newly constructed.
    ''' </summary>
    Public Function InstrumentByID(ByVal id As Integer) As InstrumentRecord
        Dim conn As SqlCeConnection = Connection

        InstrumentByID = New InstrumentRecord()
        InitializeInstrumentCommissionSlippageDefaultRecord()

        LoadTSMarginSettings()

        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim sSql As String

        Try
            ' CSCategory is selected because LoadInstrumentFromDBToRecord reads it into
            ' AssetClass, and CatName, MarginType and PriceSource fill other fields of the record.
            sSql = "SELECT Instrument.*, InstrumentCategory.CSCategory,InstrumentCategory.CatName, InstrumentCategory.MarginType,PriceSources.PriceSource FROM Instrument " & _
                   "Inner Join InstrumentCategory on Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory " & _
                   " INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.SourceEnabled=1 "
            sSql &= "Where Id=" & id.ToString

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            If sdr.Read Then
                LoadInstrumentFromDBToRecord(InstrumentByID, sdr)
            End If

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection just for InstrumentBySymbol and closes it afterwards; a
    ''' KeyNotFoundException for an unknown symbol is rethrown unchanged to the caller.
    ''' </summary>
    Public Function GetInstrumentBySymbol(ByVal sSymbol As String, ByVal iPriceSourceID As Integer) As InstrumentRecord
        Dim conn As SqlCeConnection = Connection
        GetInstrumentBySymbol = New InstrumentRecord()
        Try
            conn.Open()
            GetInstrumentBySymbol = InstrumentBySymbol(conn, sSymbol, iPriceSourceID)
        Catch e As Exception
            Throw
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks an instrument up by name within one price source, on a connection the caller has
    ''' already opened and still owns: the command and reader are disposed here but Conn is never
    ''' closed. Unlike InstrumentByID it throws KeyNotFoundException when no row matches, and like
    ''' InstrumentByID it resets the category defaults cache.
    ''' </summary>
    Public Function InstrumentBySymbol(ByVal Conn As SqlCeConnection, ByVal sSymbol As String, ByVal iPriceSourceID As Integer) As InstrumentRecord
        InstrumentBySymbol = New InstrumentRecord()
        InitializeInstrumentCommissionSlippageDefaultRecord()

        LoadTSMarginSettings()

        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim sSql As String
        Dim bOK As Boolean = False
        Try
            sSql = "SELECT Instrument.*, InstrumentCategory.CSCategory,InstrumentCategory.CatName, InstrumentCategory.MarginType,PriceSources.PriceSource FROM Instrument " & _
                   "Inner Join InstrumentCategory on Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory " & _
                   " INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.SourceEnabled=1 "
            ' The symbol is sent as a parameter, while the integer price-source ID is appended to
            ' the SQL text.
            sSql &= "Where Name=@Symbol and Instrument.PriceSourceID=" & iPriceSourceID.ToString
            cmd = New SqlCeCommand(sSql, Conn)
            cmd.Parameters.Add("@Symbol", SqlDbType.NVarChar, 100).Value = sSymbol
            sdr = cmd.ExecuteReader
            If sdr.Read Then
                LoadInstrumentFromDBToRecord(InstrumentBySymbol, sdr)
                bOK = True
            End If

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
        End Try
        ' bOK is set only after a row has been read and mapped, so reaching the Else means the
        ' query ran and found nothing.
        If bOK Then
            Return InstrumentBySymbol
        Else
            Throw New KeyNotFoundException("No record of " & sSymbol)
        End If

    End Function

    ''' <summary>
    ''' Loads every instrument whose ID appears in instIDs, a comma-separated list such as 12,15,40
    ''' that is placed inside IN ( ) as given. An empty string or no matching rows returns Nothing;
    ''' otherwise the array holds one record per row in database order, since there is no ORDER BY.
    ''' Unlike InstrumentByID the PriceSources join does not test SourceEnabled, and the category
    ''' defaults cache is not reset.
    ''' </summary>
    Public Function InstrumentsByIDList( _
                               ByVal instIDs As String) As InstrumentRecord()
        Dim conn As SqlCeConnection = Connection
        Dim ais() As InstrumentRecord = Nothing
        Dim iAIndx As Integer = 0

        If instIDs = "" Then
            Return Nothing
        End If

        ' Starts with 201 slots, since ReDim takes the upper bound. When full, the array is
        ' regrown to an upper bound of twice the count: after 201 rows it becomes 403 slots, after
        ' 403 rows 807.
        ReDim ais(200)

        LoadTSMarginSettings()

        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim sSql As String
        Try
            sSql = "SELECT Instrument.*,InstrumentCategory.CSCategory, InstrumentCategory.CatName, InstrumentCategory.MarginType,PriceSources.PriceSource "
            sSql &= "FROM Instrument Inner Join InstrumentCategory on Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory "
            sSql &= "INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID "
            sSql &= "Where Instrument.Id in (" & instIDs & ")"

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            While sdr.Read()
                ' assist the performance of this method (there could potentially be alot of 
                ' records!)
                If iAIndx >= ais.Length Then
                    ReDim Preserve ais(iAIndx * 2)
                End If
                ' The slot is filled in place through the ByRef parameter of
                ' LoadInstrumentFromDBToRecord.
                LoadInstrumentFromDBToRecord(ais(iAIndx), sdr)
                iAIndx = iAIndx + 1
            End While
            ' Trims the array to exactly iAIndx records; example: 37 rows leave an upper bound of
            ' 36.
            If iAIndx > 0 Then
                ' we loaded one at least (shouldn't be a problem) so reduce array back down to
                ' usnused elements are then trimmed off 
                ReDim Preserve ais(iAIndx - 1)
                Return ais
            Else
                Return Nothing
            End If
        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Copies one reader row into the record. The reader must carry the joined CSCategory, CatName,
    ''' MarginType and PriceSource columns, because AssetClass comes from the category's CSCategory.
    ''' Modified and FirstBarDate fall back to Date.MinValue and LastBarDate to Date.MaxValue.
    ''' Margin is the one derived field: TradeStation rows get it from GetTSMarginValue, which needs
    ''' TSMarginSettings loaded first.
    ''' </summary>
    Private Sub LoadInstrumentFromDBToRecord(ByRef i As InstrumentRecord, ByRef rdr As SqlCeDataReader)

        i.ID = GetDBInteger(rdr, "ID")
        i.Symbol = GetDBString(rdr, "Name")
        i.Modified = GetDBDate(rdr, "Modified", Date.MinValue)
        i.SymbolRoot = GetDBString(rdr, "SymbolRoot")
        i.PriceSourceID = GetDBInteger(rdr, "PriceSourceID")
        i.PriceSource = GetDBString(rdr, "PriceSource")
        i.Description = GetDBString(rdr, "Description")
        i.Exchange = GetDBString(rdr, "Exchange")
        i.InstrumentCategory = GetDBInteger(rdr, "InstrumentCategory")
        i.AssetClass = GetDBInteger(rdr, "CSCategory")
        i.InstrumentCategoryName = GetDBString(rdr, "CatName")
        i.PointValue = GetDBDouble(rdr, "PointValue")
        i.MinMove = GetDBDouble(rdr, "MinMove")
        i.MarginType = GetDBInteger(rdr, "MarginType")

        i.InvestmentType = GetDBInteger(rdr, "InvestmentType")
        i.BaseCurrency = GetDBString(rdr, "BaseCurrency")
        ' ConversionRateID is not read from the row; every loaded record carries 0.
        i.ConversionRateID = 0   ' v4 never really worked to be replaced 1/10/12
        i.UseCommissionDefaults = GetDBBit(rdr, "UseCommissionDefaults")
        i.CommissionMethod = GetDBInteger(rdr, "CommissionMethod")
        i.CommissionAmount = GetDBDouble(rdr, "CommissionAmount")
        i.CommissionPercent = GetDBDouble(rdr, "CommissionPercent")
        i.UseSlippageDefaults = GetDBBit(rdr, "UseSlippageDefaults")
        i.SlippageContractAmount = GetDBDouble(rdr, "SlippageContractAmount")
        i.SlippageTradeAmount = GetDBDouble(rdr, "SlippageTradeAmount")
        i.TextFile = GetDBString(rdr, "TextFile")
        i.FirstBarDate = GetDBDate(rdr, "FirstBarDate", Date.MinValue)
        i.LastBarDate = GetDBDate(rdr, "LastBarDate", Date.MaxValue)
        i.PriceSourceID = GetDBInteger(rdr, "PriceSourceID")
        i.PriceSource = GetDBString(rdr, "PriceSource")
        i.SessionStartTime = GetDBInteger(rdr, "SessionStartTime")
        i.SessionEndTime = GetDBInteger(rdr, "SessionEndTime")
        i.RegularSession = GetDBString(rdr, "RegularSession")
        i.DisplayType = GetDBInteger(rdr, "DisplayType")

        ' no longer storing tradestation futures margin settings
        If i.PriceSourceID = PriceSourceID.TradeStation Then
            ' TradeStation rows ignore the stored Margin column; their value depends on asset
            ' class, symbol root and symbol as worked out in GetTSMarginValue.
            i.Margin = GetTSMarginValue(i.AssetClass, i.SymbolRoot, i.Symbol)
        Else
            i.Margin = GetDBDouble(rdr, "Margin")
        End If
    End Sub

    ''' <summary>
    ''' Chooses a margin for a TradeStation instrument by asset class: stocks take
    ''' EquitiesMarginPercent, futures take the per-root margin from dspConfig, and currencies take
    ''' 100 divided by the major or minor currency setting. Any other asset class, or a currency
    ''' setting of zero, keeps the starting value 1000. Example: MinorCurrencyMargin 20 gives 100 /
    ''' 20 = 5.
    ''' </summary>
    Private Function GetTSMarginValue(ByVal iAssetClass As Integer, _
                            ByVal sSymbolRoot As String, ByVal sSymbol As String) As Double
        Dim lMargin As Double = 1000
        Select Case iAssetClass
            Case CInt(pmStruct.pmData.FutureAssetTypes.Stocks)
                lMargin = TSMarginSettings.EquitiesMarginPercent
            Case CInt(pmStruct.pmData.FutureAssetTypes.Futures)
                lMargin = dspConfig.GetSymbolRootMargin(sSymbolRoot)
            Case CInt(pmStruct.pmData.FutureAssetTypes.Currencies)
                ' dspCurrency decides whether the symbol counts as a major currency, which picks
                ' the setting used below.
                Dim dc As New dspCurrency
                If dc.IsMajorCurrency(sSymbol) Then
                    ' The zero test prevents a division by zero; with the setting at 0 the margin
                    ' stays at 1000.
                    If TSMarginSettings.MajorCurrencyMargin <> 0 Then lMargin = 100 / TSMarginSettings.MajorCurrencyMargin
                Else
                    If TSMarginSettings.MinorCurrencyMargin <> 0 Then lMargin = 100 / TSMarginSettings.MinorCurrencyMargin
                End If
        End Select

        Return lMargin

    End Function

    ''' <summary>
    ''' Nothing, an empty array, or lists with no members all give Nothing. DISTINCT returns an
    ''' instrument that sits in several of the lists as one row. The PriceSources join does not test
    ''' SourceEnabled, so instruments from disabled sources are included.
    ''' </summary>
    Public Function InstrumentsByInstrumentLists( _
                               ByVal instlistIDs() As Integer) As InstrumentRecord()
        ' Results are gathered with the same doubling array and final trim as InstrumentsByIDList,
        ' but ordered by instrument name.
        Dim conn As SqlCeConnection = Connection
        Dim ais() As InstrumentRecord = Nothing
        Dim iAIndx As Integer = 0

        If instlistIDs Is Nothing Then Return Nothing

        Dim sListIDs As String = ""
        ReDim ais(200)

        ' Joins the list IDs with commas for the IN clause; example: {3, 7} becomes 3,7.
        For i As Integer = 0 To instlistIDs.Length - 1
            If sListIDs <> "" Then
                sListIDs &= ","
            End If
            sListIDs &= instlistIDs(i).ToString
        Next

        If sListIDs = "" Then
            ' no Instrumentlists passed in to this method
            Return Nothing
        End If
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim sSql As String
        Try
            sSql = "SELECT DISTINCT Instrument.*,InstrumentCategory.CSCategory, InstrumentCategory.CatName, InstrumentCategory.MarginType,PriceSources.PriceSource "
            sSql &= "FROM InstrumentList_Instrument inner join Instrument on InstrumentList_Instrument.InstrumentID=Instrument.ID "
            sSql &= "Inner Join InstrumentCategory on Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory "
            sSql &= "INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID "
            sSql &= "Where InstrumentList_Instrument.InstrumentListId in (" & sListIDs & ") "
            sSql &= "Order By Instrument.Name"

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            While sdr.Read()
                ' assist the performance of this method (there could potentially be alot of 
                ' records!)
                If iAIndx >= ais.Length Then
                    ReDim Preserve ais(iAIndx * 2)
                End If
                LoadInstrumentFromDBToRecord(ais(iAIndx), sdr)
                iAIndx = iAIndx + 1
            End While
            If iAIndx > 0 Then
                ' we loaded one at least (shouldn't be a problem) so reduce array back down to
                ' usnused elements are then trimmed off 
                ReDim Preserve ais(iAIndx - 1)
                Return ais
            Else
                Return Nothing
            End If

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Thin wrapper over GetInstrumentID: it returns 0 when no instrument matches, and a category
    ''' of -1 matches any category.
    ''' </summary>
    Public Function IDFromSymbol(ByVal Symbol As String, ByVal pricesource As Integer, ByVal icategory As Integer) As Integer
        Return GetInstrumentID(Symbol, pricesource, icategory)
    End Function
    ''' <summary>
    ''' Retrieves the defined data for an instrument from its category
    ''' </summary>
    ''' <param name="instrumentCategoryID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getInstrumentCategory(ByVal instrumentCategoryID As Integer) As InstrumentCategoryRecord
        ' Shared, so it needs no instance, and it goes through DatabasePool rather than this
        ' object's Connection. The callback copies the four columns of the row it receives into
        ' result and returns False; when no row matches, result is returned as newly constructed.
        Dim sSql As String = "SELECT InstrumentCategory,CatName,CSCategory,MarginType FROM InstrumentCategory WHERE InstrumentCategory=" & instrumentCategoryID.ToString
        Dim result As New InstrumentCategoryRecord
        DatabasePool.Instance.Item("pmDB.sdf").ExecuteReader(sSql,
                                Function(reader As IDataReader)
                                    result.InstrumentCategory = GetDBInteger(reader, "InstrumentCategory")
                                    result.InstrumentCategoryName = GetDBString(reader, "CatName")
                                    result.CSCategory = GetDBInteger(reader, "CSCategory")
                                    result.MarginType = GetDBInteger(reader, "MarginType")
                                    Return False
                                End Function)
        Return result
    End Function
    ''' <summary>
    ''' Maps price-source names to IDs from the PriceSources table, sorted by name; SortedList.Add
    ''' throws ArgumentException on a repeated name. TradeStation is added as an extra entry when
    ''' the table has no row with that exact name and dspTradeStation reports a qualifying
    ''' installation.
    ''' </summary>
    Public Function GetDefinedInstrumentPriceSources() As SortedList(Of String, Integer)
        Dim sSQL = "SELECT * FROM PriceSources"

        GetDefinedInstrumentPriceSources = New SortedList(Of String, Integer)

        ' OK lets get on with it
        '
        Using Connection
            Connection.Open()
            Using sccCmd As New SqlCeCommand(sSQL, Connection)
                Using sdr As SqlCeDataReader = sccCmd.ExecuteReader
                    While sdr.Read
                        GetDefinedInstrumentPriceSources.Add(GetDBString(sdr, "PriceSource"), GetDBInteger(sdr, "PriceSourceID"))
                    End While
                End Using
            End Using
        End Using

        If Not GetDefinedInstrumentPriceSources.ContainsKey("TradeStation") And dspTradeStation.QualifiedTSInstalled Then
            GetDefinedInstrumentPriceSources.Add("TradeStation", PriceSourceID.TradeStation)
        End If
    End Function

    ''' <summary>
    ''' Returns only the categories that at least one instrument uses, with number and name, ordered
    ''' by category number; CSCategory and MarginType are left unset. Nothing is returned when no
    ''' instrument matches a category row.
    ''' </summary>
    Public Function GetDefinedInstrumentCategories() As InstrumentCategoryRecord()
        Dim conn As SqlCeConnection = Connection
        Dim ail() As InstrumentCategoryRecord = Nothing
        Dim iAIndx As Integer = 0
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim sSql As String
        Try
            sSql = "SELECT Distinct InstrumentCategory.InstrumentCategory, InstrumentCategory.CatName "
            sSql &= "FROM Instrument Inner Join InstrumentCategory on Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory "
            sSql &= "Order by InstrumentCategory.InstrumentCategory"

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            While sdr.Read()
                ' The first row allocates one element and each later row extends the array by one,
                ' keeping earlier entries.
                If iAIndx = 0 Then
                    ReDim ail(0)
                Else
                    ReDim Preserve ail(iAIndx)
                End If
                ail(iAIndx).InstrumentCategory = GetDBInteger(sdr, "InstrumentCategory")
                ail(iAIndx).InstrumentCategoryName = GetDBString(sdr, "CatName")
                iAIndx = iAIndx + 1
            End While

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

        Return ail
    End Function
    ''' <summary>
    ''' Returns An array of all instrument categories
    ''' used in PM from the DB
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllInstrumentCategories() As InstrumentCategoryRecord()
        ' Unlike GetDefinedInstrumentCategories, this reads every InstrumentCategory row whether
        ' or not an instrument uses it, ordered by name, with CSCategory and MarginType filled.
        ' Nothing is returned for an empty table.
        Dim conn As SqlCeConnection = Connection
        Dim ail() As InstrumentCategoryRecord = Nothing
        Dim iAIndx As Integer = 0
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim sSql As String
        Try
            sSql = "SELECT InstrumentCategory,CatName,CSCategory,MarginType FROM InstrumentCategory "
            sSql &= "Order by InstrumentCategory.CatName"

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            While sdr.Read()
                If iAIndx = 0 Then
                    ReDim ail(0)
                Else
                    ReDim Preserve ail(iAIndx)
                End If
                ail(iAIndx).InstrumentCategory = GetDBInteger(sdr, "InstrumentCategory")
                ail(iAIndx).InstrumentCategoryName = GetDBString(sdr, "CatName")
                ail(iAIndx).CSCategory = GetDBInteger(sdr, "CSCategory")
                ail(iAIndx).MarginType = GetDBInteger(sdr, "MarginType")
                iAIndx = iAIndx + 1
            End While

        Catch e As Exception
            Throw
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

        Return ail
    End Function
    ''' <summary>
    ''' Replaces each commission or slippage value of -1 with the category default from CSRecord and
    ''' leaves other values alone. bGotValues loads the defaults at most once per call, and
    ''' LoadCategoryCommissionSlippageDefaults also skips the query when the category is already
    ''' cached. Example: CommissionAmount -1 and SlippageTradeAmount 2.5 for category 4 loads
    ''' category 4 once and replaces only CommissionAmount. The shared CSRecord is left holding that
    ''' category.
    ''' </summary>
    Public Sub GetInstrumentCommissionSlippageValues(ByRef ir As InstrumentRecord)
        Dim bGotValues As Boolean = False
        ' the CSRecord is a placeholder to store numeric defaults, as per the
        ' resp global default table
        If ir.CommissionAmount = -1 Then
            If Not bGotValues Then
                LoadCategoryCommissionSlippageDefaults(ir.InstrumentCategory)
                bGotValues = True
            End If
            ir.CommissionAmount = CSRecord.CommissionAmount
        End If
        If ir.CommissionPercent = -1 Then
            If Not bGotValues Then
                LoadCategoryCommissionSlippageDefaults(ir.InstrumentCategory)
                bGotValues = True
            End If
            ir.CommissionPercent = CSRecord.CommissionPercent
        End If
        If ir.SlippageContractAmount = -1 Then
            If Not bGotValues Then
                LoadCategoryCommissionSlippageDefaults(ir.InstrumentCategory)
                bGotValues = True
            End If
            ir.SlippageContractAmount = CSRecord.SlippageContractAmount
        End If
        If ir.SlippageTradeAmount = -1 Then
            If Not bGotValues Then
                LoadCategoryCommissionSlippageDefaults(ir.InstrumentCategory)
                bGotValues = True
            End If
            ir.SlippageTradeAmount = CSRecord.SlippageTradeAmount
        End If
    End Sub

    ''' <summary>
    ''' Fills CSRecord for a category, querying only when the cached category differs; -1 means
    ''' CurrentRecord's category. The join reaches the CommissionSlippage row through the category's
    ''' CSCategory. When no row is found the cache stays reset with category -1, so the next call
    ''' for the same category queries again.
    ''' </summary>
    Private Sub LoadCategoryCommissionSlippageDefaults(Optional ByVal iCategory As Integer = -1)
        Dim l_iCategory As Integer = iCategory
        If iCategory = -1 Then l_iCategory = CurrentRecord.InstrumentCategory
        If Me.CSRecord.CSCategory <> l_iCategory Then
            InitializeInstrumentCommissionSlippageDefaultRecord()

            Dim conn As SqlCeConnection = Connection
            Dim cmd As New SqlCeCommand
            Dim sdr As SqlCeDataReader = Nothing
            Dim sSql As String
            Try
                sSql = "SELECT InstrumentCategory.InstrumentCategory, InstrumentCategory.CatName, CommissionSlippage.* " & _
                       "FROM InstrumentCategory Inner Join CommissionSlippage on InstrumentCategory.CSCategory=CommissionSlippage.CSCategory " & _
                       "Where InstrumentCategory.InstrumentCategory=" & l_iCategory.ToString

                conn.Open()
                cmd = New SqlCeCommand(sSql, conn)
                sdr = cmd.ExecuteReader
                If sdr.Read() Then

                    ' The InstrumentCategory number, not the CommissionSlippage CSCategory, is
                    ' stored as the cache key compared at the top of this method.
                    Me.CSRecord.CSCategory = GetDBInteger(sdr, "InstrumentCategory")
                    Me.CSRecord.CSCategoryName = GetDBString(sdr, "CatName")
                    Me.CSRecord.CommissionCalculationMethod = GetDBInteger(sdr, "CommissionMethod")
                    Me.CSRecord.CommissionAmount = GetDBDouble(sdr, "CommissionAmount")
                    Me.CSRecord.CommissionPercent = GetDBDouble(sdr, "CommissionPercent")
                    Me.CSRecord.SlippageContractAmount = GetDBDouble(sdr, "SlippageContractAmount")
                    Me.CSRecord.SlippageTradeAmount = GetDBDouble(sdr, "SlippageTradeAmount")
                End If
            Catch e As Exception
                Throw e
            Finally
                If Not sdr Is Nothing Then sdr.Close()
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the margin settings from dspConfig only while all three values are zero, which is the
    ''' state on first use; if the configuration itself holds zeros for all three, it is read again
    ''' on every call.
    ''' </summary>
    Private Sub LoadTSMarginSettings()
        If TSMarginSettings.EquitiesMarginPercent = 0 And _
           TSMarginSettings.MajorCurrencyMargin = 0 And _
           TSMarginSettings.MinorCurrencyMargin = 0 Then
            Dim dc As New dspConfig
            TSMarginSettings = dc.MarginSettings
            dc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the ID of the instrument with this name and price source, or 0 when none exists. A
    ''' category of -1 skips the category filter, a Nothing symbol is sent as an empty string, and
    ''' when several rows match the first one the reader returns is used.
    ''' </summary>
    Public Function GetInstrumentID(ByVal Symbol As String, ByVal pricesourceid As Integer, ByVal icategory As Integer) As Integer
        Dim conn As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing
        Dim iID As Integer = 0

        Try
            Dim sSQL As String = "SELECT ID FROM Instrument Where Name=@Name And PriceSourceID=" & pricesourceid.ToString

            If icategory <> -1 Then sSQL &= " AND InstrumentCategory=" & icategory.ToString

            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sSQL

            conn.Open()

            cmd = New SqlCeCommand(sSQL, conn)
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = If(Symbol, "")
            sdr = cmd.ExecuteReader
            If sdr.Read Then
                iID = GetDBInteger(sdr, "ID")
            Else
                iID = 0
            End If

        Catch e As Exception
            Throw e
        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

        Return iID
    End Function

    ''' <summary>
    ''' Saves by symbol name and price source: an existing row with that pair is updated in place,
    ''' otherwise a row is inserted. Returns the row ID, or -2 when a new row's ID cannot be read
    ''' back. The record is ByRef because SetInvestmentType and the RegularSession lookup may change
    ''' it, and those changes stay on the caller's record.
    ''' </summary>
    Public Function Add(ByRef i As InstrumentRecord) As Integer
        ' General algorith:  Using the unique alphanumeric symbol name, check to see if the
        '  element already exists in the database.  If it does, update the element.  If not,
        '  add it.
        '  Update: The instrument category will identify either futures, currencies, and
        '  equities.  The Symbol will identify which table will receive the unique data.  The
        '  Instrument table will receive (or not) generic data specific to the instrument.
        '  
        '' Update for Multiple Base Currency:
        ' - a base currency check in added
        If String.IsNullOrWhiteSpace(i.BaseCurrency) Then
            ' The check sits outside the Try, so this message reaches the caller as written rather
            ' than wrapped in a second Unable to save prefix.
            Throw New Exception("Unable to save Instrument Record: Base Currency for Symbol " + i.Symbol + " is not set.")
        End If

        Dim iID As Integer = 0
        Dim cmd As SqlCeCommand = Nothing
        Dim sCmd As String = String.Empty
        Dim o As Object

        ' set the investment type from the asset class if this has not been set already
        If i.InvestmentType = 0 Then SetInvestmentType(i)

        ' SetInvestmentType ran just above only because InvestmentType was 0. For futures it sets
        ' InvestmentType back to 0, so it runs on every save of a futures record; for currencies
        ' it also sets Margin to 100 on each such save.
        Try
            ' See if the trading name already exists
            Connection.Open()
            sCmd = "SELECT ID FROM Instrument WHERE [Name]=@Symbol AND PriceSourceID=@PriceSourceID"
            cmd = New SqlCeCommand(sCmd, Connection)
            cmd.Parameters.Add("@Symbol", SqlDbType.NVarChar, 100).Value = i.Symbol
            cmd.Parameters.Add("@PriceSourceID", SqlDbType.Int).Value = i.PriceSourceID
            ' ExecuteScalar returns the first matching ID, or Nothing when no row has this name
            ' and price source; that result decides between insert and update below.
            o = cmd.ExecuteScalar
            ' Clearing lets the same command carry the full parameter set for the insert or
            ' update; @Symbol is added again among the common parameters and @PriceSourceID
            ' further down.
            cmd.Parameters.Clear()

            ' Parameters common to both insert and update
            cmd.Parameters.Add("@Symbol", SqlDbType.NVarChar, 100).Value = i.Symbol
            cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 100).Value = i.SymbolRoot
            cmd.Parameters.Add("@Exchange", SqlDbType.NVarChar, 20).Value = i.Exchange

            cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 100).Value = i.Description

            cmd.Parameters.Add("@PointValue", SqlDbType.Float).Value = i.PointValue
            cmd.Parameters.Add("@Category", SqlDbType.Int).Value = i.InstrumentCategory
            cmd.Parameters.Add("@MinMove", SqlDbType.Float).Value = i.MinMove

            ''' changes in 2009 version...the margin will be transmitted to the adding process just like any
            'other numeric value against the instrument (like commission and slippage).
            cmd.Parameters.Add("@Margin", SqlDbType.Float).Value = i.Margin

            ' investment type was not previously a parameter
            ' investment type on instrument record can only be set by the setinfovalue call
            cmd.Parameters.Add("@InvestmentType", SqlDbType.Int).Value = i.InvestmentType

            cmd.Parameters.Add("@BaseCurrency", SqlDbType.NVarChar, 10).Value = i.BaseCurrency

            'strictly not needed but need to include to keep the parameters list well defined
            '   force this to be 1 always...we do not handle default values any more
            cmd.Parameters.Add("@UseCommissionDefaults", SqlDbType.Bit).Value = 1

            ' presume commission method is now a parameter (post April 2008) - keep it in line with the mainline changes
            cmd.Parameters.Add("@CommissionMethod", SqlDbType.Int).Value = i.CommissionMethod

            cmd.Parameters.Add("@CommissionAmount", SqlDbType.Float).Value = i.CommissionAmount
            cmd.Parameters.Add("@CommissionPercent", SqlDbType.Float).Value = i.CommissionPercent

            ' presume the use slippage default flag only makes sense internally if we are always accessing the defaults vai the slippage
            'table (post March 2008) - keep it in line with the mainline changes
            '   force this to be 1 always...we do not handle default values any more
            cmd.Parameters.Add("@UseSlippageDefaults", SqlDbType.Bit).Value = 1

            cmd.Parameters.Add("@SlippageContractAmount", SqlDbType.Float).Value = i.SlippageContractAmount
            cmd.Parameters.Add("@SlippageTradeAmount", SqlDbType.Float).Value = i.SlippageTradeAmount
            cmd.Parameters.Add("@TextFile", SqlDbType.NVarChar, 255).Value = i.TextFile
            ' Date.MinValue, which InitializeInstrumentRecord leaves in FirstBarDate, means
            ' unknown and is stored as NULL.
            If i.FirstBarDate = Date.MinValue Then
                cmd.Parameters.Add("@FirstBarDate", SqlDbType.DateTime).Value = DBNull.Value
            Else
                cmd.Parameters.Add("@FirstBarDate", SqlDbType.DateTime).Value = i.FirstBarDate
            End If
            ' LastBarDate of Date.MinValue is stored as NULL, and Date.MaxValue, the open-ended
            ' default, as the current time plus 100 years; any other date is stored as is. On load
            ' NULL reads back as Date.MaxValue, while the stored far-future date reads back as
            ' that date.
            If i.LastBarDate = Date.MinValue Then
                cmd.Parameters.Add("@LastBarDate", SqlDbType.DateTime).Value = DBNull.Value
            Else
                cmd.Parameters.Add("@LastBarDate", SqlDbType.DateTime).Value = If(i.LastBarDate = Date.MaxValue, Date.Now.AddYears(100), i.LastBarDate)
            End If
            cmd.Parameters.Add("@PriceSourceID", SqlDbType.Int).Value = i.PriceSourceID
            ' Negative session times, such as the -1 default, are stored as NULL; the same test on
            ' the end time also drives DisplayType below.
            If i.SessionStartTime < 0 Then
                cmd.Parameters.Add("@SessionStartTime", SqlDbType.Int).Value = DBNull.Value
            Else
                cmd.Parameters.Add("@SessionStartTime", SqlDbType.Int).Value = i.SessionStartTime
            End If
            If i.SessionEndTime < 0 Then
                cmd.Parameters.Add("@SessionEndTime", SqlDbType.Int).Value = DBNull.Value
            Else
                cmd.Parameters.Add("@SessionEndTime", SqlDbType.Int).Value = i.SessionEndTime
            End If

            ' The lookup assigns i.RegularSession on the caller's record, since i is ByRef, so a
            ' later save of the same record skips the lookup.
            If String.IsNullOrEmpty(i.RegularSession) AndAlso _
                i.PriceSourceID = pmInterface.PriceSourceID.TradeStation Then
                ' need to populate the regular session column for TS futures with the raw Trading
                ' Session data available in the TS DB
                i.RegularSession = dspMarketDataProvider.Instance().GetRawTradingSession(i.Symbol)
            End If
            If String.IsNullOrEmpty(i.RegularSession) Then
                cmd.Parameters.Add("@RegularSession", SqlDbType.NVarChar, 300).Value = DBNull.Value
            Else
                cmd.Parameters.Add("@RegularSession", SqlDbType.NVarChar, 300).Value = i.RegularSession
            End If
            ' DisplayType is written as 0 whenever the session end is unset, whatever the record
            ' holds.
            If i.SessionEndTime < 0 Then
                cmd.Parameters.Add("@DisplayType", SqlDbType.Int).Value = 0
            Else
                cmd.Parameters.Add("@DisplayType", SqlDbType.Int).Value = i.DisplayType
            End If

            ' IsDBNull is tested as well as Nothing, since the lookup may return DBNull.Value
            ' instead of no result.
            If IsNothing(o) OrElse IsDBNull(o) Then
                ' Insert the Instrument
                sCmd = "INSERT INTO Instrument (Modified,[Name],SymbolRoot,Description,Exchange,InstrumentCategory," _
                    & "PointValue,MinMove,Margin,InvestmentType,BaseCurrency," _
                    & "UseCommissionDefaults,CommissionMethod,CommissionAmount,CommissionPercent," _
                    & "UseSlippageDefaults,SlippageContractAmount,SlippageTradeAmount," _
                    & "TextFile, FirstBarDate,LastBarDate,PriceSourceID,SessionStartTime,SessionEndTime,RegularSession,DisplayType) " _
                    & "VALUES (GetDate(),@Symbol,@SymbolRoot,@Description,@Exchange,@Category,@PointValue,@MinMove,@Margin,@InvestmentType,@BaseCurrency," _
                    & "@UseCommissionDefaults,@CommissionMethod,@CommissionAmount,@CommissionPercent," _
                    & "@UseSlippageDefaults,@SlippageContractAmount,@SlippageTradeAmount," _
                    & "@TextFile,@FirstBarDate,@LastBarDate,@PriceSourceID,@SessionStartTime,@SessionEndTime,@RegularSession,@DisplayType)"

                cmd.CommandText = sCmd
                cmd.ExecuteNonQuery()
                ' Parameters are cleared because the identity query that follows takes none;
                ' @@IDENTITY is read on the same open connection straight after the insert.
                cmd.Parameters.Clear()

                ' Now get the ID of the inserted record
                cmd.CommandText = "SELECT @@IDENTITY AS ['ID']"
                o = cmd.ExecuteScalar

                ' A DBNull identity gives -2 instead of an ID; SaveDetails stores whatever comes
                ' back as DetailId.
                If IsDBNull(o) Then
                    iID = -2   'magic number to handle problem...
                Else
                    ' return the stored record ID from the db
                    iID = CInt(o)
                    'now make sure the margin file on disk is up to date with the current record - need to do this
                    'after the current record is created
                    ' update the instrument Margin for given symbolroot
                    If i.AssetClass = FutureAssetTypes.Futures AndAlso i.Margin > 0 Then
                        ' Only futures with a positive margin reach this point. curr starts as USD
                        ' and is handed to TryGetCurrencySymbol, which may replace it with the
                        ' symbol for the base currency before the root margin is added.
                        Dim curr As String = "USD"
                        dspCurrency.TryGetCurrencySymbol(i.BaseCurrency, curr)
                        dspConfig.AddSymbolRootMargin(i.SymbolRoot, i.Margin, i.Description, curr, False)
                    End If
                End If
            Else
                ' Update the Instrument
                iID = CInt(o)
                ' The update leaves Name and ID unchanged, since the row was found by name and
                ' price source, and Modified is stamped by the database through GetDate().
                sCmd = "UPDATE Instrument SET Modified = GetDate(), SymbolRoot=@SymbolRoot, Description=@Description,Exchange=@Exchange,InstrumentCategory=@Category," _
                        & "PointValue=@PointValue,  MinMove=@MinMove,Margin=@Margin,InvestmentType=@InvestmentType,BaseCurrency=@BaseCurrency," _
                        & "UseCommissionDefaults=@UseCommissionDefaults,CommissionMethod=@CommissionMethod,CommissionAmount=@CommissionAmount," _
                        & "CommissionPercent=@CommissionPercent,UseSlippageDefaults=@UseSlippageDefaults," _
                        & "SlippageContractAmount=@SlippageContractAmount," _
                        & "SlippageTradeAmount=@SlippageTradeAmount,TextFile=@TextFile,FirstBarDate=@FirstBarDate," _
                        & "LastBarDate=@LastBarDate,PriceSourceID=@PriceSourceID,SessionStartTime=@SessionStartTime,SessionEndTime=@SessionEndTime,RegularSession=@RegularSession,DisplayType=@DisplayType " _
                        & "WHERE ID = @instID"
                cmd.Parameters.Add("instID", SqlDbType.Int, 4).Value = iID
                cmd.CommandText = sCmd
                cmd.ExecuteNonQuery()

                ' added 21 Oct 2009 to update the instrument Margin for given symbolroot
                ' eventually this will go with the minimal files spec for 09 but now this is a quick fix for release 3.1.12
                If i.AssetClass = FutureAssetTypes.Futures AndAlso i.Margin > 0 Then
                    ' For futures with a positive margin, the symbol-root entry is overwritten
                    ' when it already exists and added otherwise, so the margin file follows the
                    ' saved record after both insert and update.
                    If dspConfig.IsRootMarginExist(i.SymbolRoot) Then
                        dspConfig.SaveSymbolRootMargin(i.SymbolRoot, i.Margin, False)
                    Else
                        'write a new margin offset to the file
                        Dim curr As String = "USD"
                        dspCurrency.TryGetCurrencySymbol(i.BaseCurrency, curr)
                        dspConfig.AddSymbolRootMargin(i.SymbolRoot, i.Margin, i.Description, curr, False)
                    End If
                End If

            End If

        Catch e As Exception
            ' Failures from the queries, the session lookup or the margin file are rethrown as a
            ' plain Exception whose message starts Unable to save Instrument Record.
            Throw New Exception("Unable to save Instrument Record: " + e.Message)
        Finally
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            CloseConnection()
        End Try
        Return iID

    End Function

    ''' <summary>
    ''' Sets FirstBarDate for CurrentRecord's ID through the UpdateInstrumentFirstBarDate stored
    ''' procedure. The connection is opened before the Try, so an open failure is not wrapped with
    ''' the update message. UpdateInstrumentFirstBarDate below performs the same update with inline
    ''' SQL and also stamps Modified.
    ''' </summary>
    Public Sub UpdateInstrumentFirstBarDate_SP()
        Dim conn As SqlCeConnection = Connection
        conn.Open()
        ' exec the stored proc
        Try
            Dim cmd As New SqlCeCommand("UpdateInstrumentFirstBarDate", conn)
            cmd.CommandType = CommandType.StoredProcedure

            'add parameters
            Dim param As New SqlCeParameter("@ID", SqlDbType.Int)
            param.Value = CurrentRecord.ID
            cmd.Parameters.Add(param)
            '
            param = New SqlCeParameter("@FirstBarDate", SqlDbType.DateTime)
            param.Value = CurrentRecord.FirstBarDate
            cmd.Parameters.Add(param)

            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch e As Exception
            Throw New Exception("Unable to update Instrument First Bar Date: " + e.Message)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes CurrentRecord.FirstBarDate for CurrentRecord.ID and stamps Modified; unlike Add, a
    ''' Date.MinValue is passed to the database as is rather than as NULL.
    ''' </summary>
    Public Sub UpdateInstrumentFirstBarDate()
        ' update the First bar date  used to mark the start of the instrument's trading history, normally
        ' set to the date of the first price data
        Dim cmd As SqlCeCommand = Nothing
        Dim sCmd As String = String.Empty

        Try
            Connection.Open()
            sCmd = "UPDATE Instrument SET Modified = GetDate(),[FirstBarDate] = @FirstBarDate "
            sCmd &= "WHERE ID = @ID"
            cmd = New SqlCeCommand(sCmd, Connection)
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = CurrentRecord.ID
            cmd.Parameters.Add("@FirstBarDate", SqlDbType.DateTime).Value = CurrentRecord.FirstBarDate
            cmd.ExecuteNonQuery()
        Catch e As Exception
            Throw New Exception("Unable to update Instrument First Bar Date: " + e.Message)
        Finally
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new PriceSources row, enabled, with CurrencyConversionSource and MapFiles off; no
    ''' existence check is made before the insert.
    ''' </summary>
    Public Sub SavePriceSource(ByVal id As Integer, ByVal strPrcSrcName As String)
        Using Connection
            Connection.Open()
            ' Save values for the PriceSources table
            Dim sCmd As String = ""
            sCmd = "INSERT INTO PriceSources (PriceSourceID, PriceSource, SourceEnabled,CurrencyConversionSource,MapFiles) " _
                    & "VALUES (@PriceSourceID,  @PriceSource, @SourceEnabled,@CurrencyConversionSource,@MapFiles) "

            Using cmd As New SqlCeCommand(sCmd, Connection)
                cmd.Parameters.Add("@PriceSourceID", SqlDbType.Int).Value = id
                cmd.Parameters.Add("@PriceSource", SqlDbType.NVarChar, 50).Value = strPrcSrcName
                cmd.Parameters.Add("@SourceEnabled", SqlDbType.Bit).Value = 1
                cmd.Parameters.Add("@CurrencyConversionSource", SqlDbType.Bit).Value = 0
                cmd.Parameters.Add("@MapFiles", SqlDbType.Bit).Value = 0
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists price sources with IDs above 1 as ID and name pairs, in the order the query returns
    ''' them.
    ''' </summary>
    Public Function GetOpenPriceSource() As List(Of KeyValuePair(Of Integer, String))
        GetOpenPriceSource = New List(Of KeyValuePair(Of Integer, String))
        Dim sSQL = "SELECT PriceSourceID, PriceSource FROM PriceSources WHERE PriceSourceID > 1"
        Using Connection
            Connection.Open()
            Using sccCmd As New SqlCeCommand(sSQL, Connection)
                Dim sResult As SqlCeDataReader = sccCmd.ExecuteReader
                While sResult.Read
                    Dim ipricesourceID As Integer = GetDBInteger(sResult, "PriceSourceID")
                    Dim sPricesource As String = GetDBString(sResult, "PriceSource")
                    If ipricesourceID > 0 Then
                        GetOpenPriceSource.Add(New KeyValuePair(Of Integer, String)(ipricesourceID, sPricesource))
                    End If
                End While
            End Using
        End Using

    End Function

#Region "Symbol list manager functions"
    ''' <summary>
    ''' Converts an integer to ConversionTypeCode, falling back to the zero value when the number is
    ''' not a defined member; example: a defined code comes back as itself, an undefined 99 comes
    ''' back as 0.
    ''' </summary>
    Public Function GetConversionTypeCode(ByVal itCode As Integer) As ConversionTypeCode
        GetConversionTypeCode = CType(0, ConversionTypeCode)
        If [Enum].IsDefined(GetType(ConversionTypeCode), itCode) Then GetConversionTypeCode = itCode
    End Function
    ''' <summary>
    ''' The typed properties from here on read and write through GetInfoValue and SetInfoValue,
    ''' turning Nothing or DBNull into a default: an empty string, 0, False, or DefaultCurrency for
    ''' Currency.
    ''' </summary>
    Public ReadOnly Property Symbol() As String
        Get
            Dim s As Object = Me.GetInfoValue("Symbol")
            If s Is Nothing Or IsDBNull(s) Then
                Return ""
            Else
                Return CStr(s)
            End If
        End Get
    End Property
    Public Property SymbolRoot() As String
        Get
            Dim s As Object = Me.GetInfoValue("SymbolRoot")
            If s Is Nothing Or IsDBNull(s) Then
                Return ""
            Else
                Return CStr(s)
            End If
        End Get
        Set(ByVal Value As String)
            Me.SetInfoValue("SymbolRoot", Value)
        End Set
    End Property
    Public Overrides Property Description() As String
        Get
            Dim s As Object = Me.GetInfoValue("Description")
            If s Is Nothing Or IsDBNull(s) Then
                Return ""
            Else
                Return CStr(s)
            End If
        End Get
        Set(ByVal Value As String)
            Me.SetInfoValue("Description", Value)
        End Set
    End Property
    Public Property AssetClass() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("AssetClass")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("AssetClass", Value)
        End Set
    End Property

    Public Property Exchange() As String
        Get
            Dim s As Object = Me.GetInfoValue("Exchange")
            If s Is Nothing Or IsDBNull(s) Then
                Return ""
            Else
                Return CStr(s)
            End If
        End Get
        Set(ByVal Value As String)
            Me.SetInfoValue("Exchange", Value)
        End Set
    End Property
    Public Property PointValue() As Double
        Get
            Dim s As Object = Me.GetInfoValue("PointValue")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("PointValue", Value)
        End Set
    End Property
    '
    Public Property MinMove() As Double
        Get
            Dim s As Object = Me.GetInfoValue("MinMove")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("MinMove", Value)
        End Set
    End Property
    Public Property Margin() As Double
        Get
            Dim s As Object = Me.GetInfoValue("Margin")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("Margin", Value)
        End Set
    End Property
    Public Property MarginType() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("MarginType")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("MarginType", Value)
        End Set
    End Property
    Public Property InvestmentType() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("InvestmentType")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("InvestmentType", Value)
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes BaseCurrency under a different name; a missing value falls back to
    ''' DefaultCurrency.
    ''' </summary>
    Public Property Currency() As String
        Get
            Dim s As Object = Me.GetInfoValue("BaseCurrency")
            If s Is Nothing Or IsDBNull(s) Then
                Return Me.DefaultCurrency
            Else
                Return CStr(s)
            End If
        End Get
        Set(ByVal Value As String)
            Me.SetInfoValue("BaseCurrency", Value)
        End Set
    End Property

    ''' <summary>
    ''' Always USD; it is also the base currency InitializeInstrumentRecord gives new records and
    ''' the fallback used by Currency.
    ''' </summary>
    Public ReadOnly Property DefaultCurrency() As String
        Get
            Return "USD"    ' for now whilst Multi Currency is not fully implemented
        End Get
    End Property

    Public Property UseCommissionDefaults() As Boolean
        Get
            Dim s As Object = Me.GetInfoValue("UseCommissionDefaults")
            If s Is Nothing Or IsDBNull(s) Then
                Return False
            Else
                Return CBool(s)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.SetInfoValue("UseCommissionDefaults", Value)
        End Set
    End Property
    Public Property CommissionPipsPerSide() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("CommissionPipsPerSide")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("CommissionPipsPerSide", Value)
        End Set
    End Property

    Public Property CommissionAmount() As Double
        Get
            Dim s As Object = Me.GetInfoValue("CommissionAmount")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("CommissionAmount", Value)
        End Set
    End Property

    Public Property CommissionPercent() As Double
        Get
            Dim s As Object = Me.GetInfoValue("CommissionPercent")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("CommissionPercent", Value)
        End Set
    End Property

    Public Property UseSlippageDefaults() As Boolean
        Get
            Dim s As Object = Me.GetInfoValue("UseSlippageDefaults")
            If s Is Nothing Or IsDBNull(s) Then
                Return False
            Else
                Return CBool(s)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.SetInfoValue("UseSlippageDefaults", Value)
        End Set
    End Property

    Public Property SlippageMethodAdjustPrice() As Boolean
        Get
            Dim s As Object = Me.GetInfoValue("SlippageMethodAdjustPrice")
            If s Is Nothing Or IsDBNull(s) Then
                Return False
            Else
                Return CBool(s)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.SetInfoValue("SlippageMethodAdjustPrice", Value)
        End Set
    End Property
    Public Property SlippageMethod() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("SlippageMethod")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("SlippageMethod", Value)
        End Set
    End Property
    Public Property SlippagePipsPerSide() As Double
        Get
            Dim s As Object = Me.GetInfoValue("SlippagePipsPerSide")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("SlippagePipsPerSide", Value)
        End Set
    End Property

    Public Property SlippageContractAmount() As Double
        Get
            Dim s As Object = Me.GetInfoValue("SlippageContractAmount")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("SlippageContractAmount", Value)
        End Set
    End Property

    Public Property SlippageTradeAmount() As Double
        Get
            Dim s As Object = Me.GetInfoValue("SlippageTradeAmount")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CDbl(s)
            End If
        End Get
        Set(ByVal Value As Double)
            Me.SetInfoValue("SlippageTradeAmount", Value)
        End Set
    End Property
    Public Property SlippageTickMove() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("SlippageTickMove")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("SlippageTickMove", Value)
        End Set
    End Property

    Public Property SessionStartTime() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("SessionStartTime")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("SessionStartTime", Value)
        End Set
    End Property

    Public Property SessionEndTime() As Integer
        Get
            Dim s As Object = Me.GetInfoValue("SessionEndTime")
            If s Is Nothing Or IsDBNull(s) Then
                Return 0
            Else
                Return CInt(s)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.SetInfoValue("SessionEndTime", Value)
        End Set
    End Property

    ''' <summary>
    ''' Only DBNull is mapped to a default in this property and the two date properties below; any
    ''' other value goes straight to the conversion.
    ''' </summary>
    Public Property TextFile() As String
        Get
            Dim s As Object = Me.GetInfoValue("TextFile")
            If IsDBNull(s) Then
                Return ""
            Else
                Return CStr(s)
            End If
        End Get
        Set(ByVal Value As String)
            Me.SetInfoValue("TextFile", Value)
        End Set
    End Property
    ''' <summary>
    ''' A DBNull reads back as Date.MinValue, the same value Add stores as NULL.
    ''' </summary>
    Public Property FirstBarDate() As Date
        Get
            Dim s As Object = Me.GetInfoValue("FirstBarDate")
            If IsDBNull(s) Then
                Return Date.MinValue
            Else
                Return CDate(s)
            End If
        End Get
        Set(ByVal Value As Date)
            Me.SetInfoValue("FirstBarDate", Value)
        End Set
    End Property
    ''' <summary>
    ''' A DBNull reads back as Date.MaxValue, matching the open-ended default of
    ''' InitializeInstrumentRecord.
    ''' </summary>
    Public Property LastBarDate() As Date
        Get
            Dim s As Object = Me.GetInfoValue("LastBarDate")
            If IsDBNull(s) Then
                Return Date.MaxValue
            Else
                Return CDate(s)
            End If
        End Get
        Set(ByVal Value As Date)
            Me.SetInfoValue("LastBarDate", Value)
        End Set
    End Property
    ''' <summary>
    ''' Builds an Instrument element with one child per field, owned by a new XmlDocument of its
    ''' own, so a caller adding it to another document must import it first. Numbers are written
    ''' with ToString in the current culture, Active is always True, and Currency is left out when
    ''' blank.
    ''' </summary>
    Public Function ToXML() As XmlNode
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim xmlnode, childNode As XmlNode

        'Create the node
        xmlnode = xmlDoc.CreateElement("Instrument")
        'Create the first child
        childNode = xmlDoc.CreateElement("InstrumentID")
        childNode.InnerText = Me.DetailId.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("Symbol")
        childNode.InnerText = Me.DetailName
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("SymbolRoot")
        childNode.InnerText = Me.SymbolRoot
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("Description")
        childNode.InnerText = Me.Description
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("Exchange")
        childNode.InnerText = Me.Exchange
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("PointValue")
        childNode.InnerText = Me.PointValue.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("MinMove")
        childNode.InnerText = Me.MinMove.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("Active")
        childNode.InnerText = Boolean.TrueString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("Margin")
        childNode.InnerText = Me.Margin.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("MarginType")
        childNode.InnerText = Me.MarginType.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("UseCommissionDefaults")
        If Me.UseCommissionDefaults Then
            childNode.InnerText = Boolean.TrueString
        Else
            childNode.InnerText = Boolean.FalseString
        End If
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("CommissionAmount")
        childNode.InnerText = Me.CommissionAmount.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("CommissionPercent")
        childNode.InnerText = Me.CommissionPercent.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("CommissionPipsPerSide")
        childNode.InnerText = Me.CommissionPipsPerSide.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("UseSlippageDefaults")
        If Me.UseSlippageDefaults Then
            childNode.InnerText = Boolean.TrueString
        Else
            childNode.InnerText = Boolean.FalseString
        End If
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("SlippageMethodAdjustPrice")
        If Me.SlippageMethodAdjustPrice Then
            childNode.InnerText = Boolean.TrueString
        Else
            childNode.InnerText = Boolean.FalseString
        End If
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("SlippageMethod")
        childNode.InnerText = Me.SlippageMethod.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("SlippageContractAmount")
        childNode.InnerText = Me.SlippageContractAmount.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("SlippageTradeAmount")
        childNode.InnerText = Me.SlippageTradeAmount.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("SlippageTickMove")
        childNode.InnerText = Me.SlippageTickMove.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("SlippagePipsPerSide")
        childNode.InnerText = Me.SlippagePipsPerSide.ToString
        xmlnode.AppendChild(childNode)

        childNode = xmlDoc.CreateElement("InvestmentType")
        childNode.InnerText = Me.InvestmentType.ToString
        xmlnode.AppendChild(childNode)

        ' Currency falls back to USD only for Nothing or DBNull, so an empty or whitespace base
        ' currency still reaches this test and drops the element.
        If Not Me.Currency.Trim = "" Then
            childNode = xmlDoc.CreateElement("Currency")
            childNode.InnerText = Me.Currency
            xmlnode.AppendChild(childNode)
        End If

        Return xmlnode
    End Function
    Public ReadOnly Property SymbolRequestDir() As String
        Get
            Return dspDirectoryMapper.Instance().TempDir
        End Get
    End Property

    ''' <summary>
    ''' The file name is appended without a separator, so TempDir must end with one for the file to
    ''' sit inside that directory.
    ''' </summary>
    Public ReadOnly Property SymbolDataFileName() As String
        Get
            Return Me.SymbolRequestDir & "pmSymbolList.txt"
        End Get
    End Property
    ''' <summary>
    ''' Queues one symbol manager request per symbol with the same price source and category, passes
    ''' on the proxy settings, and executes the requests for that category. Errors are logged with
    ''' message and stack trace and then rethrown.
    ''' </summary>
    Public Function GetInstrumentsFromSymbolManager _
            (ByVal symbolList() As String, ByVal pricesource As Integer, ByVal icategory As Integer) As Boolean
        Try
            Dim sm As dspSymbolManager = New dspSymbolManager

            For Each s As String In symbolList
                sm.addRequest(s, pricesource, icategory)
            Next
            sm.ProxyCredentials = Me.mProxyCredentials
            sm.ProxySettings = Me.mProxySettings
            sm.ExecuteRequests(icategory)
        Catch e As Exception
            PexErrorLog.Write("Exception Caught - " & e.Message)
            PexErrorLog.Write("Stack Track:")
            PexErrorLog.Write(e.StackTrace)
            Throw e
        End Try
    End Function
    ''' <summary>
    ''' Queues a single request with an empty symbol and category -1 for the given price source and
    ''' returns the symbol manager's import result without executing requests; errors are logged and
    ''' rethrown.
    ''' </summary>
    Public Function importInstrumentsWithoutExecution(ByVal pricesource As Integer) As String()
        Try
            Dim sm As dspSymbolManager = New dspSymbolManager
            ' no specific tradestation symbols allowed for symbol imports
            sm.addRequest("", pricesource, -1)
            Return sm.importWithoutExecution
        Catch e As Exception
            PexErrorLog.Write("Exception Caught - " & e.Message)
            PexErrorLog.Write("Stack Track:")
            PexErrorLog.Write(e.StackTrace)
            Throw e
        End Try
    End Function
    ''' <summary>
    ''' Fetches records for the named symbol lists from the market data provider with no
    ''' cancellation and saves each through Add. An exception from any Add stops the loop, leaving
    ''' the instruments saved before it in place.
    ''' </summary>
    Public Function GetSymbolsFromSymbolManager(ByVal sSymbolLists() As String) As Boolean
        Dim lInstrument As IList(Of InstrumentRecord) = dspMarketDataProvider.Instance().GetInstrumentRecords(sSymbolLists, Threading.CancellationToken.None)
        For Each ir As InstrumentRecord In lInstrument
            Me.Add(ir)
        Next
        Return True
    End Function
    ''' <summary>
    ''' return the current contents of the Instrument table. 
    ''' </summary>
    ''' <returns>
    ''' symbol names 
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetSymbolsForDisplayTypeUpdate() As Dictionary(Of String, Integer)
        ' Selects source 1 instruments whose DisplayType is still -1, keyed by name with the ID as
        ' value; the callback returns True for each row it adds. Failures, including a repeated
        ' name that Dictionary.Add rejects, are logged and the rows collected so far are returned.
        Dim sSql = "Select ID, Name from Instrument Where PriceSourceID=1 and DisplayType=-1"
        Dim symbols As New Dictionary(Of String, Integer)

        Try
            DatabasePool.Instance.Item("pmDB.sdf").ExecuteReader(sSql,
                                Function(reader As IDataReader)
                                    symbols.Add(GetDBString(reader, "Name"), GetDBInteger(reader, "ID"))
                                    Return True
                                End Function)
        Catch ex As Exception
            PexErrorLog.Write("Error Updating Symbol Display Type: " & ex.Message)
        End Try
        Return symbols
    End Function
    ''' <summary>
    ''' Asks the market data provider for display types of the given symbols and writes each back by
    ''' instrument ID, one statement per instrument. An empty dictionary returns at once. Errors are
    ''' logged and not rethrown, so updates already written stay.
    ''' </summary>
    Public Sub UpdateSymbolDisplayType(ByRef lstSymbols As Dictionary(Of String, Integer))
        ' get the Display Halt indicators for tradstation futures
        Try
            If lstSymbols.Count = 0 Then Exit Sub

            Dim dispTypes As Dictionary(Of Integer, Integer)

            dispTypes = dspMarketDataProvider.Instance().GetInstrumentDisplayTypes(lstSymbols)

            For Each kvp As KeyValuePair(Of Integer, Integer) In dispTypes
                DatabasePool.Instance.Item("pmDB.sdf").ExecuteNonQuerySql("Update Instrument SET DisplayType=" & kvp.Value.ToString & " Where ID=" & kvp.Key.ToString)
            Next
        Catch ex As Exception
            PexErrorLog.Write("Error Updating Symbol Display Type: " & ex.Message)
        End Try
    End Sub
    Public Property ProxySettings() As String
        Get
            Return mProxySettings
        End Get
        Set(ByVal value As String)
            mProxySettings = value
        End Set
    End Property
    Public Property ProxyCredentials() As String
        Get
            Return mProxyCredentials
        End Get
        Set(ByVal value As String)
            mProxyCredentials = value
        End Set
    End Property
    ''' <summary>
    ''' Reads a symbol list file into a trimmed array of its non-blank lines and then deletes the
    ''' file. A missing file, no non-blank lines or a read error give Nothing. Example: lines ES, an
    ''' empty line and NQ padded with spaces return {ES, NQ}.
    ''' </summary>
    Public Function ProcessSymbolListFile(ByVal sSymbolFile As String) As String()
        ' Requirement #15. Make TS Symbol List Bullet-proof
        ' sometimes due to a TS bug the symbol list gets corrupted
        Dim sRead As String
        Dim sFile() As String
        Dim ioFile As FileInfo = New FileInfo(sSymbolFile)
        Dim cFiles As Integer = 0
        If ioFile.Exists Then
            Try
                ' Starts with 5001 slots and grows by 3000 whenever full; the array is trimmed to
                ' the count read afterwards.
                ReDim sFile(5000)
                Dim sysSymbolReader As StreamReader = New StreamReader(sSymbolFile)
                While Not sysSymbolReader.EndOfStream
                    sRead = sysSymbolReader.ReadLine
                    ' A line of only whitespace trims to empty and is skipped; kept lines are
                    ' stored trimmed on both sides.
                    If sRead.TrimEnd <> "" Then
                        If cFiles >= sFile.Length Then ReDim Preserve sFile(sFile.Length + 3000)
                        sFile(cFiles) = sRead.Trim
                        cFiles = cFiles + 1
                    End If
                End While
                If cFiles > 0 Then
                    ReDim Preserve sFile(cFiles - 1)
                Else
                    sFile = Nothing
                End If
                sysSymbolReader.Close()
            Catch
                sFile = Nothing
            End Try
            ' The file is deleted after reading whether the read succeeded or not.
            ioFile.Delete()
        Else
            sFile = Nothing
        End If
        Return sFile

    End Function

    ''' <summary>
    ''' create a instrumentrecord fro tradestation price source 
    ''' using data stored on the tradestation commodities database
    ''' </summary>
    ''' <param name="r">data from the tradestation commidities database</param>
    ''' <returns>an instrumentrecord</returns>
    ''' <remarks>this is an wrapper 
    ''' method which calls a core ModeData-agnostic method 
    ''' then assigns records specific to TS dat to the
    ''' core record</remarks>
    Public Function buildInstrumentRecordFromSymbolManagerRow(ByVal r As DataRow) As InstrumentRecord
        ' Fields the row does not supply keep InitializeInstrumentRecord's values, among them
        ' BaseCurrency USD, session times -1 and Margin 0 unless SetInvestmentType sets it. The
        ' price-source ID is taken from the row's PriceSource column.
        buildInstrumentRecordFromSymbolManagerRow = Nothing
        buildInstrumentRecordFromSymbolManagerRow = New InstrumentRecord
        InitializeInstrumentRecord(buildInstrumentRecordFromSymbolManagerRow)
        buildInstrumentRecordFromSymbolManagerRow.Symbol = CType(r("Symbol"), String)
        buildInstrumentRecordFromSymbolManagerRow.SymbolRoot = r("SymbolRoot")
        buildInstrumentRecordFromSymbolManagerRow.Exchange = CType(r("Exchange"), String)
        buildInstrumentRecordFromSymbolManagerRow.InstrumentCategory = CType(r("InstrumentCategory"), Integer)
        buildInstrumentRecordFromSymbolManagerRow.PointValue = CType(r("PointValue"), Double)
        buildInstrumentRecordFromSymbolManagerRow.MinMove = CType(r("MinMove"), Double)
        ' SetInvestmentType runs after the category is assigned, because it looks that category up
        ' to derive the asset class and margin defaults.
        SetInvestmentType(buildInstrumentRecordFromSymbolManagerRow)
        buildInstrumentRecordFromSymbolManagerRow.FirstBarDate = CType(r("FirstBarDate"), Date)
        buildInstrumentRecordFromSymbolManagerRow.LastBarDate = CType(r("LastBarDate"), Date)
        ' A last bar less than five days old is treated as still trading and becomes the
        ' open-ended Date.MaxValue. Example: a last bar three days ago is replaced, one ten days
        ' ago is kept.
        If buildInstrumentRecordFromSymbolManagerRow.LastBarDate > Today.AddDays(-5) Then buildInstrumentRecordFromSymbolManagerRow.LastBarDate = Date.MaxValue
        buildInstrumentRecordFromSymbolManagerRow.Description = CType(r("Description"), String)
        buildInstrumentRecordFromSymbolManagerRow.PriceSourceID = r("PriceSource")
        'handle ts Commodity specific data
        If Not r.IsNull("SessionStartTime") Then _
            buildInstrumentRecordFromSymbolManagerRow.SessionStartTime = CType(r("SessionStartTime"), Integer)
        If Not r.IsNull("SessionEndTime") Then _
                    buildInstrumentRecordFromSymbolManagerRow.SessionEndTime = CType(r("SessionEndTime"), Integer)
        ' that's it for TS symbol record
    End Function

    ''' <summary>
    ''' add a symbol retrieved from TradeStation transaction
    ''' details not already contained in the futurgwaterhouse
    ''' database
    ''' </summary>
    ''' <param name="r">a tradestation commodities datarecord</param>
    ''' <remarks></remarks>
    Public Sub ProcessSymbolManagerRecord(ByVal r As DataRow)
        ' call dspInstrument to process a Tradestation Record
        ' Note: One line record consists of fields
        '  Symbol SymbolRoot Exchange InstrumentCategory PointValue MinMove
        '  FirstBarDate (month year)
        '  LastBarDate (month year)
        Try
            ' Build and save; exceptions from building the record or from Add are rethrown to the
            ' caller.
            Dim ir As InstrumentRecord = buildInstrumentRecordFromSymbolManagerRow(r)
            ' check if it exists
            Add(ir)
        Catch e As Exception
            Throw e
        End Try
    End Sub

    Public Sub ProcessSymbolMasterRecord(ByVal r As DataRow)
        ' call dspInstrument to process a Global Settings SymbolMaster Record
        Try
            ' Unlike ProcessSymbolManagerRecord, any failure while reading the row or saving it is
            ' swallowed, so a bad row is skipped without any report.
            Dim ir As InstrumentRecord = InstrumentFromSymbolMasterRow(r)
            ' check if it exists
            Add(ir)
        Catch
        End Try
    End Sub

    Public Function InstrumentFromSymbolMasterRow(ByVal r As DataRow) As InstrumentRecord
        ' Every column read here is required except SessionStartTime, SessionEndTime and
        ' DisplayType, which keep their defaults when NULL; a NULL in a required column makes
        ' CType throw.
        InstrumentFromSymbolMasterRow = Nothing
        InstrumentFromSymbolMasterRow = New InstrumentRecord
        InitializeInstrumentRecord(InstrumentFromSymbolMasterRow)
        InstrumentFromSymbolMasterRow.Symbol = CType(r("Name"), String)
        InstrumentFromSymbolMasterRow.SymbolRoot = CType(r("SymbolRoot"), String)
        InstrumentFromSymbolMasterRow.BaseCurrency = CType(r("BaseCurrency"), String)
        InstrumentFromSymbolMasterRow.Exchange = CType(r("Exchange"), String)
        InstrumentFromSymbolMasterRow.InstrumentCategory = CType(r("InstrumentCategory"), Integer)
        InstrumentFromSymbolMasterRow.PointValue = CType(r("PointValue"), Double)
        InstrumentFromSymbolMasterRow.MinMove = CType(r("MinMove"), Double)
        SetInvestmentType(InstrumentFromSymbolMasterRow)
        ' Margin and InvestmentType are assigned after SetInvestmentType so the row's values replace
        ' the defaults it sets for stocks (50) and currencies (100).
        InstrumentFromSymbolMasterRow.Margin = CType(r("Margin"), Double)
        InstrumentFromSymbolMasterRow.InvestmentType = CType(r("InvestmentType"), Integer)
        InstrumentFromSymbolMasterRow.FirstBarDate = CType(r("FirstBarDate"), Date)
        InstrumentFromSymbolMasterRow.LastBarDate = CType(r("LastBarDate"), Date)
        If InstrumentFromSymbolMasterRow.LastBarDate > Today.AddDays(-5) Then InstrumentFromSymbolMasterRow.LastBarDate = Date.MaxValue
        InstrumentFromSymbolMasterRow.Description = CType(r("Description"), String)
        InstrumentFromSymbolMasterRow.PriceSource = CType(r("PriceSource"), String)
        InstrumentFromSymbolMasterRow.PriceSourceID = CType(r("PriceSourceID"), Integer)
        'TS Commodity specific data
        If Not r.IsNull("SessionStartTime") Then _
            InstrumentFromSymbolMasterRow.SessionStartTime = CType(r("SessionStartTime"), Integer)
        If Not r.IsNull("SessionEndTime") Then _
            InstrumentFromSymbolMasterRow.SessionEndTime = CType(r("SessionEndTime"), Integer)
        ' not a tradestation specific item
        If Not r.IsNull("DisplayType") Then _
            InstrumentFromSymbolMasterRow.DisplayType = CType(r("DisplayType"), Integer)
    End Function

    Public Sub ProcessSymbolInfoFile(ByVal sSymbolInfoFile As String)
        ' The Tradestation Commodity file contains a list of all 
        '   the defined TS symbols.
        '   This subroutine takes that file and adds these symbols 
        '   into the PM Instrument table.
        '   
        ' Note: One line record consists of fields
        '  Symbol SymbolRoot Exchange InstrumentCategory PointValue MinMove
        '  FirstBarDate (month year)
        '  LastBarDate (month year)
        '

        Dim s As String
        Dim sRec() As String
        ' One record is reused for every line; it is reinitialised per line, so values Add or
        ' SetInvestmentType left on it do not carry over to the next line.
        Dim inst As New InstrumentRecord


        Dim ioFile As FileInfo = New FileInfo(sSymbolInfoFile)
        If ioFile.Exists Then
            Try
                ' Any exception ends the import at that line without being reported, and lines
                ' already added stay saved; the file is deleted afterwards either way.
                Using sTSCommReader As New StreamReader(sSymbolInfoFile)
                    Do
                        s = sTSCommReader.ReadLine
                        ' At end of file ReadLine returns Nothing, which splits into fewer than 12
                        ' fields, so the last pass adds nothing before the loop ends.
                        sRec = Split(s, "-")
                        ' Lines with fewer than 12 dash-separated fields are skipped, blank lines
                        ' included. The record is reused between lines and initialised again for
                        ' each one, its asset class back to NotSet so that SetInvestmentType
                        ' derives it from this line's category.
                        If sRec.Length >= 12 Then
                            ' Instrument
                            InitializeInstrumentRecord(inst)
                            inst.AssetClass = FutureAssetTypes.NotSet
                            inst.Symbol = sRec(0)
                            inst.SymbolRoot = sRec(1)
                            inst.Exchange = sRec(2)
                            ' The category text is converted implicitly to Integer. Field order
                            ' matters: MinMove is field 4 and PointValue field 5.
                            inst.InstrumentCategory = sRec(3)  '  1=futures, 2=currencies, 3=equities Set in Initialize
                            inst.PointValue = CDbl(sRec(5))
                            inst.MinMove = CDbl(sRec(4))
                            inst.SessionStartTime = CInt(sRec(6))
                            inst.SessionEndTime = CInt(sRec(7))
                            SetInvestmentType(inst)
                            ' Fields 8 to 11 are month and year pairs for the first and last bar,
                            ' converted by ConvertTSPriceDate.
                            inst.FirstBarDate = ConvertTSPriceDate(sRec(8), sRec(9))
                            inst.LastBarDate = ConvertTSPriceDate(sRec(10), sRec(11))
                            If inst.LastBarDate > Today.AddDays(-5) Then inst.LastBarDate = Date.MaxValue
                            inst.Description = ""
                            ' Everything from field 12 on is the description, rejoined with the
                            ' dashes the split removed; example: fields 12 and 13 of Big and Index
                            ' give Big-Index.
                            For i As Integer = 12 To sRec.Length - 1
                                If i > 12 Then inst.Description &= "-"
                                inst.Description &= sRec(i)
                            Next
                            Add(inst)
                        End If
                    Loop Until s Is Nothing
                    sTSCommReader.Close()
                End Using
            Catch e As Exception
            End Try
            ioFile.Delete()
        End If

    End Sub

    ''' <summary>
    ''' Derives margin type, investment type and sometimes margin from the asset class. The category
    ''' is read from the database on each call, and its CSCategory becomes the asset class only when
    ''' AssetClass is NotSet. Futures get MarginType 1 and InvestmentType 0 with Margin untouched;
    ''' stocks MarginType 2, Margin 50, InvestmentType 1; currencies MarginType 2, Margin 100,
    ''' InvestmentType 0. Other asset classes change nothing else.
    ''' </summary>
    Public Sub SetInvestmentType(ByRef ir As InstrumentRecord)
        ' investment type translated from AssetClass
        Dim icr As InstrumentCategoryRecord = getInstrumentCategory(ir.InstrumentCategory)
        ' asset class from the category already assigned to the ir 
        If ir.AssetClass = FutureAssetTypes.NotSet Then ir.AssetClass = icr.CSCategory
        Select Case ir.AssetClass
            Case FutureAssetTypes.Futures
                ' set maggin for futures
                ir.MarginType = 1
                ir.InvestmentType = 0
            Case FutureAssetTypes.Stocks
                ' add margin for stocks
                ir.MarginType = 2
                ir.Margin = 50
                ir.InvestmentType = 1
            Case FutureAssetTypes.Currencies
                ' no margin for forex
                ir.MarginType = 2
                ir.Margin = 100
                ir.InvestmentType = 0
        End Select

    End Sub


#End Region

    ''' <summary>
    ''' Saves a price-file registration through the UpdateInstrumentFile stored procedure and
    ''' returns its return value. Errors are rethrown with an Unable to save Price Record message;
    ''' the connection is opened before the Try, so an open failure is not wrapped.
    ''' </summary>
    Public Function saveInstrumentFile_SP(ByVal fileRec As InstrumentFileRecord) As Integer
        Dim conn As SqlCeConnection = Connection
        Dim i As Integer = 0
        conn.Open()
        ' exec the stored proc
        Try
            ' exec the stored proc
            Dim cmd As New SqlCeCommand("UpdateInstrumentFile", conn)
            cmd.CommandType = CommandType.StoredProcedure

            'add parameters
            Dim param As New SqlCeParameter("@InstrumentID", SqlDbType.Int)
            param.Value = fileRec.InstrumentID
            cmd.Parameters.Add(param)

            param = New SqlCeParameter("@CompressionID", SqlDbType.Int)
            param.Value = fileRec.CompressionID
            cmd.Parameters.Add(param)

            param = New SqlCeParameter("@Minutes", SqlDbType.Int)
            param.Value = fileRec.Minutes
            cmd.Parameters.Add(param)

            param = New SqlCeParameter("@FullFileName", SqlDbType.NVarChar, 250)
            param.Value = fileRec.FullFileName
            cmd.Parameters.Add(param)

            param = New SqlCeParameter("@FileFormatID", SqlDbType.Int)
            param.Value = fileRec.FileFormatID
            cmd.Parameters.Add(param)

            Dim idparam As New SqlCeParameter("RETURN_VALUE", SqlDbType.Int, 4)
            idparam.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Add(idparam)

            cmd.ExecuteNonQuery()
            i = idparam.Value

            cmd.Dispose()
        Catch e As Exception
            Throw New Exception("Unable to save Price Record: " + e.Message)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
        Return i
    End Function

    ''' <summary>
    ''' Returns the file row ID, or -1 when a new row's ID cannot be read back; errors are rethrown
    ''' with an Unable to save Price Record message.
    ''' </summary>
    Public Function saveInstrumentFile(ByVal fileRec As InstrumentFileRecord) As Integer
        ' General algorith: For a given fileRec, instrumentID/compressionID/minutes triad, Check the DB to
        '   see if this price file already exists or we insert a new file now.
        '   Each instrument/compression/minutes triad can only have one filename entry.
        Dim iID As Integer = 0
        Dim cmd As SqlCeCommand = Nothing
        Dim sCmd As String = String.Empty
        Dim o As Object = Nothing

        Try
            Connection.Open()
            ' See if the record already exists in the db (this is an upsert)
            sCmd = "SELECT ID FROM Instrument_Files Where InstrumentID=@InstrumentID AND CompressionID=@CompressionID AND Minutes=@Minutes"
            cmd = New SqlCeCommand(sCmd, Connection)
            cmd.Parameters.Add("@InstrumentID", SqlDbType.Int).Value = fileRec.InstrumentID
            cmd.Parameters.Add("@CompressionID", SqlDbType.Int).Value = fileRec.CompressionID
            cmd.Parameters.Add("@Minutes", SqlDbType.Int).Value = fileRec.Minutes
            cmd.Parameters.Add("@FullFileName", SqlDbType.NVarChar, 250).Value = fileRec.FullFileName
            ' All five parameters are added before the lookup even though the SELECT uses three,
            ' so the insert can reuse them unchanged.
            cmd.Parameters.Add("@FileFormatID", SqlDbType.Int).Value = fileRec.FileFormatID
            o = cmd.ExecuteScalar

            ' ExecuteScalar gives Nothing when no row matches this instrument, compression and
            ' minutes, which selects the insert.
            If IsNothing(o) Then
                ' Insert the file
                sCmd = "INSERT INTO Instrument_Files (InstrumentID, CompressionID, Minutes,FullFileName,FileFormatID) " _
                        & "VALUES (@InstrumentID,  @CompressionID, @Minutes,@FullFileName,@FileFormatID) "

                cmd.CommandText = sCmd
                cmd.ExecuteNonQuery()

                ' Now get the ID of the inserted record
                cmd.CommandText = "SELECT @@IDENTITY AS ['ID']"
                ' Parameters are cleared because the identity query takes none; it runs on the
                ' same open connection straight after the insert.
                cmd.Parameters.Clear()
                o = cmd.ExecuteScalar

                If IsDBNull(o) Then
                    iID = -1
                Else
                    ' return the stored record ID from the db
                    iID = CInt(o)
                End If
            Else
                ' Update the file
                iID = CInt(o)
                sCmd = "UPDATE Instrument_Files SET FullFileName = @FullFileName, FileFormatID=@FileFormatID " _
                                & "WHERE ID = @ID"
                cmd.CommandText = sCmd
                ' The three key parameters are removed, leaving FullFileName and FileFormatID, and
                ' the row ID is added for the WHERE clause.
                cmd.Parameters.RemoveAt("@InstrumentID")
                cmd.Parameters.RemoveAt("@CompressionID")
                cmd.Parameters.RemoveAt("@Minutes")
                cmd.Parameters.Add("ID", SqlDbType.Int, 4).Value = iID
                cmd.ExecuteNonQuery()
            End If
        Catch e As Exception
            Throw New Exception("Unable to save Price Record: " + e.Message)
        Finally
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            o = Nothing
            CloseConnection()
        End Try

        Return iID
    End Function

    ''' <summary>
    ''' Deletes one file registration by its own row ID, not by instrument ID.
    ''' </summary>
    Public Sub ClearInstrumentFile(ByVal id As Integer)
        Dim conn As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand
        Dim sSql As String = ""

        conn.Open()

        Try
            sSql = "Delete From Instrument_Files WHERE ID=" & id.ToString
            cmd = New SqlCeCommand(sSql, conn)
            cmd.ExecuteNonQuery()
        Catch e As Exception
            Throw e
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Looks up the file registration for one instrument, compression and minutes. When none exists
    ''' the result keeps InstrumentID -1, which callers can test to tell a miss from a hit.
    ''' </summary>
    Public Function InstrumentFileByCompression(ByVal id As Integer, ByVal compressionID As Integer, _
                                                    ByVal minutes As Integer) As InstrumentFileRecord
        Dim conn As SqlCeConnection = Connection

        InstrumentFileByCompression = New InstrumentFileRecord
        InstrumentFileByCompression.InstrumentID = -1

        Dim cmd As New SqlCeCommand
        Dim sdr As SqlCeDataReader = Nothing

        Dim sSql As String

        Try
            sSql = "SELECT * From Instrument_Files WHERE InstrumentID=" & id.ToString & _
                           " AND CompressionID=" & compressionID.ToString & _
                           " AND Minutes=" & minutes.ToString

            conn.Open()
            cmd = New SqlCeCommand(sSql, conn)
            sdr = cmd.ExecuteReader
            If sdr.Read Then
                InstrumentFileByCompression.InstrumentFileID = GetDBInteger(sdr, "ID")
                InstrumentFileByCompression.InstrumentID = GetDBInteger(sdr, "InstrumentID")
                InstrumentFileByCompression.CompressionID = GetDBInteger(sdr, "CompressionID")
                InstrumentFileByCompression.Minutes = GetDBInteger(sdr, "Minutes")
                InstrumentFileByCompression.FullFileName = GetDBString(sdr, "FullFileName")
                InstrumentFileByCompression.FileFormatID = GetDBInteger(sdr, "FileFormatID")
            End If

        Catch e As Exception
            Throw e

        Finally
            If Not sdr Is Nothing Then sdr.Close()
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

    End Function


End Class
