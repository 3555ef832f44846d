' Stores and looks up Price rows in a SQL Server CE database, where each row is keyed by
' instrument, compression, bar minutes and volume type, and is served to a dspBase display
' component. One PriceRecord, CurrentRecord, holds the detail being edited. LoadDetails,
' SaveDetails and Get/SetInfoValue read and write it, and AddPrice writes it back by updating the
' row found by ID or by that four-part key, or by inserting a row and reading @@IDENTITY. A
' second, bulk path (PriceIdByCompressionQuick, GetPriceID, AddPriceQuick) runs on mPersistConn,
' which OpenPersistentConnection must open before those calls and ClosePersistentConnection
' releases afterwards. Most other methods open a connection from Connection and close it in their
' Finally block. Bar files on disk are handled through PriceBar.
#Region " Imports "

Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Windows.Forms
Imports pmStruct.pmData
Imports pmError


#End Region

Public Class dspPrice
    Inherits dspBase
#Region " Declarations "

    ''' <summary>
    ''' The single record that the detail overrides work on. AddPriceQuick, GetPriceID and the
    ''' eight-argument AddPrice replace it with a new instance, so a detail loaded earlier is gone
    ''' after calling them.
    ''' </summary>
    Private CurrentRecord As PriceRecord = New PriceRecord()
    Private maxBufferSize As Integer
    Private bBuffered As Boolean
    Private curBufferSize As Integer = 0
    Private WithEvents ph As dspPriceManager = Nothing
    Public Event SymbolProcessed(ByVal symbol As String, ByVal current As Integer, ByVal total As Integer)
    ''' <summary>
    ''' Taken from Connection when the object is built. GetPriceID, AddPriceQuick and
    ''' GetPersistentPriceRecord use it without opening or closing it, so OpenPersistentConnection
    ''' has to run first.
    ''' </summary>
    Private mPersistConn As SqlCeConnection = Connection

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Stores the buffering settings. With no arguments, buffering is on, with a maximum of 400 and
    ''' a starting size of 250.
    ''' </summary>
    Public Sub New(Optional ByVal useBuffer As Boolean = True, Optional ByVal maxBufferSize As Integer = 400, Optional ByVal startBufferSize As Integer = 250)
        MyBase.new()
        bBuffered = useBuffer
        Me.maxBufferSize = maxBufferSize
        curBufferSize = startBufferSize
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' This key is also passed to every DetailNotFoundException thrown in this class.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Price"
        End Get
    End Property

    Public Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String
        If plural = True Then
            Return pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_PRICES
        Else
            Return pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_PRICE
        End If
    End Function

    ''' <summary>
    ''' A negative ID falls back to the loaded detail. If prompt is true and the dependency dataset
    ''' has entries, the dataset is returned and nothing is deleted, so the caller can show them.
    ''' Otherwise the bar files are removed first and then the Price row.
    ''' </summary>
    Public Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet
        Dim dspreDS As DataSet = Nothing

        If ID < 0 Then
            ID = DetailId
        End If

        Dim PriceID As Integer = DetailId
        dspreDS = CreateDependencyDataset()
        CheckForDependencies(dspreDS, ID)
        If GetDependencyCount(dspreDS) > 0 And prompt Then
            Return dspreDS
        End If

        Dim pConn As SqlCeConnection = Connection
        Dim pComm As New SqlCeCommand()

        Try
            pConn.Open()

            ' Delete the bars on the file system
            Dim bar As New PriceBar()
            ' The bar files are deleted before the row. If PriceBar.Delete throws, the exception
            ' is rethrown and the Price row stays in the table.
            bar.Delete(ID)

            ' remove the Price record itself from the table
            Dim sSql As String = "Delete From Price WHERE ID=" + ID.ToString
            pComm = New SqlCeCommand(sSql, pConn)
            pComm.ExecuteNonQuery()
        Catch exp As Exception
            Throw exp
        Finally
            pComm.Dispose()
            pConn.Close()
            pConn.Dispose()
        End Try

        Return dspreDS
    End Function

    ''' <summary>
    ''' Maps straight onto CurrentRecord.ID. A value of -1, set by InitializeCurrentRecord, makes
    ''' SaveDetails skip writing.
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
            Return CurrentRecord.Symbol
        End Get
        Set(ByVal Value As String)
            CurrentRecord.Symbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing only when the record ID is 0, which is what PriceByID gives back when no row
    ''' matched. A record initialized with ID -1 still returns values. Column names are compared in
    ''' upper case, so "symbol" returns Symbol. Any name not listed returns the ID.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        If CurrentRecord.ID = 0 Then
            Return Nothing
        End If

        Select Case sColumn.ToUpper
            Case "MODIFIED"
                Return CurrentRecord.Modified
            Case "INSTRUMENTID"
                Return CurrentRecord.InstrumentID
            Case "SYMBOL"
                Return CurrentRecord.Symbol
            Case "STARTDATE"
                Return CurrentRecord.StartDate
            Case "ENDDATE"
                Return CurrentRecord.EndDate
            Case "COMPRESSIONID"
                Return CurrentRecord.CompressionID
            Case "COMPRESSIONNAME"
                Return CurrentRecord.CompressionName
            Case "MINUTES"
                Return CurrentRecord.Minutes
            Case "VOLUMETYPE"
                Return CurrentRecord.VolumeType
            Case Else
                Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' Column names are compared in upper case, and names not listed are ignored. CDate and CInt
    ''' throw if sValue cannot be converted. ID and Symbol cannot be set through this method.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Dim bOK As Boolean = False

        Select Case sColumn.ToUpper
            Case "STARTDATE"
                CurrentRecord.StartDate = CDate(sValue)
            Case "ENDDATE"
                CurrentRecord.EndDate = CDate(sValue)
            Case "INSTRUMENTID"
                CurrentRecord.InstrumentID = CInt(sValue)
            Case "COMPRESSION", "COMPRESSIONNAME"
                ' Setting COMPRESSION or COMPRESSIONNAME updates both the name and the ID, so the
                ' two stay consistent.
                CurrentRecord.CompressionName = CStr(sValue)
                CurrentRecord.CompressionID = GetCompressionIDFromName(CurrentRecord.CompressionName)
            Case "MINUTES"
                CurrentRecord.Minutes = CInt(sValue)
            Case "VOLUMETYPE"
                CurrentRecord.VolumeType = CInt(sValue)
        End Select

        Return bOK
    End Function

    ''' <summary>
    ''' A negative id means reload the current detail. Nothing happens while RejectLoadDetails is
    ''' set.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
        If id < 0 Then
            id = DetailId
        End If

        If id >= 0 AndAlso Not RejectLoadDetails Then
            CancelSaveFlag = False

            ' The attempt event is raised after CancelSaveFlag is cleared and before it is
            ' checked. Anything that sets the flag during the event cancels the switch to the new
            ' id.
            If DetailId <> id Then 'see if we are retaining the component
                RaiseLoadDetailAttemptEvent(DetailId, id)
            End If

            If DetailId <> id Or forceReload Then
                If CancelSaveFlag Then
                    CancelSaveFlag = False
                    Exit Sub
                End If
                'now populate the record
                Try
                    ' PriceByID throws only on a database error. If no row matches, it returns an
                    ' empty record, and DetailId = id then stamps the requested id onto it. For
                    ' example, loading 42 with no matching row leaves ID 42 with empty fields.
                    CurrentRecord = PriceByID(id)
                Catch exp As Exception
                    Throw New dspExceptions.DetailNotFoundException(Type, id)
                End Try
                DetailId = id
                DetailName = CurrentRecord.Symbol
            End If

            ' The loaded event fires even when the same id was already loaded and nothing was
            ' re-read.
            If Not supressDetailLoadEvent Then
                RaiseDetailLoadedEvent(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With DetailId -1 there is nothing to save, and the method reports success. When prompting,
    ''' Yes falls through to the save, Cancel aborts with False, and No reloads from the database to
    ''' throw away the edits.
    ''' </summary>
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean
        If DetailId = -1 Then
            Return True
        End If

        If prompt Then
            Dim dr As DialogResult = (New pmMessageBoxes.YesNoBox(String.Format(pmResources.Properties.Resources.STR_SAVE_CHANGES_PROMPT, PrettyType(False), DetailName), String.Format(pmResources.Properties.Resources.STR_SAVE_CHANGES_TITLE, PrettyType(False)), "Yes", "No")).ShowDialog()
            Select Case dr
                Case Windows.Forms.DialogResult.Yes

                Case Windows.Forms.DialogResult.Cancel
                    Return False
                Case Windows.Forms.DialogResult.No
                    LoadDetails(-1, True, False)
                    Return True
            End Select
        End If

        ' AddPrice updates the row matched by ID or by the key, or inserts a new one. The ID it
        ' returns becomes the detail ID. Modified is set locally to roughly match the GetDate()
        ' value the database stored.
        DetailId = AddPrice(CurrentRecord)
        CurrentRecord.Modified = Now()

        Return True
    End Function

    ''' <summary>
    ''' Resets the record to an unsaved state (ID -1) with the start and end set to now. Volume type
    ''' 1 shows as trade volume in GetVolumeDescription.
    ''' </summary>
    Public Overrides Sub InitializeCurrentRecord()
        CurrentRecord.ID = -1
        CurrentRecord.Modified = Now
        CurrentRecord.InstrumentID = 0
        CurrentRecord.Symbol = ""
        CurrentRecord.StartDate = Now
        CurrentRecord.EndDate = Now
        CurrentRecord.CompressionID = 0
        CurrentRecord.CompressionName = ""
        CurrentRecord.Minutes = 0
        CurrentRecord.VolumeType = 1

    End Sub

    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
        'not needed
    End Sub

    ''' <summary>
    ''' PriceList treats -1 for both filters as no filter, so the default returns every visible
    ''' price.
    ''' </summary>
    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        Return PriceList(id, -1)
    End Function

    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Return PriceCount()
        End Get
    End Property

    ''' <summary>
    ''' Reports whether a Price row with this exact ID exists. The join filters used by PriceByID do
    ''' not apply here. The default of -1 matches no ID-identity row in practice only if IDs are
    ''' positive.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim pConn As SqlCeConnection = Connection
        Dim bExists As Boolean = False
        Dim pComm As New SqlCeCommand
        Dim pReader As SqlCeDataReader = Nothing

        Try
            Dim sSql As String = "SELECT ID from Price Where id = " + _
                id.ToString
            pConn.Open()
            pComm = New SqlCeCommand(sSql, pConn)
            pReader = pComm.ExecuteReader()
            bExists = pReader.Read
            pReader.Close()
            pReader = Nothing
        Catch exp As Exception
            Throw exp
        Finally
            If Not pReader Is Nothing Then pReader.Close()
            pComm.Dispose()
            pConn.Close()
            pConn.Dispose()
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' Price records have no description: the getter returns an empty string and the setter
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
    ''' Adds nothing to DependencyDS, so the dependency count in DeleteDetailItem comes only from
    ''' what CreateDependencyDataset produced.
    ''' </summary>
    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, ByVal ID As Integer)
        'no dependencies
    End Sub

#End Region

#Region " Methods "

    'Price Methods
    Private Function PriceCount() As Integer
        Dim pConn As SqlCeConnection = Connection
        Dim pComm As New SqlCeCommand
        Dim pReader As SqlCeDataReader = Nothing
        Dim sSql As String
        Dim iVal As Integer = 0

        Try
            sSql = "SELECT Count([ID]) as DetailCount From Price"
            pComm.Connection = pConn
            pComm.CommandType = CommandType.Text
            pComm.CommandText = sSql

            pConn.Open()
            pReader = pComm.ExecuteReader
            If pReader.Read Then
                iVal = GetDBInteger(pReader, "DetailCount")
            End If
            pReader.Close()
            pReader = Nothing

        Catch exp As Exception
            Throw exp
        Finally
            If Not pReader Is Nothing Then pReader.Close()
            pComm.Dispose()
            pConn.Close()
            pConn.Dispose()
        End Try
        Return iVal
    End Function

    ''' <summary>
    ''' The value is read through GetInfoValue, so with no loaded record (ID 0) it is Nothing.
    ''' Returning Nothing from an Integer property gives 0.
    ''' </summary>
    Property InstrumentId() As Integer
        Get
            Dim value As Object = GetInfoValue("InstrumentId")
            If value Is Nothing Or IsDBNull(value) Then
                Return Nothing
            Else
                Return CInt(value)
            End If
        End Get
        Set(ByVal Value As Integer)
            SetInfoValue("InstrumentId", Value)
        End Set
    End Property

    ''' <summary>
    ''' Falls back to today's date when no record is loaded.
    ''' </summary>
    Public ReadOnly Property StartDate() As Date
        Get
            Dim value As Object = GetInfoValue("StartDate")
            If value Is Nothing Or IsDBNull(value) Then
                Return Today
            Else
                Return CDate(value)
            End If
        End Get
    End Property

    Public ReadOnly Property EndDate() As Date
        Get
            Dim value As Object = GetInfoValue("EndDate")
            If value Is Nothing Or IsDBNull(value) Then
                Return Today
            Else
                Return CDate(value)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Yields 0 when no record is loaded, because Nothing converts to the Integer default.
    ''' </summary>
    ReadOnly Property CompressionId() As Integer
        Get
            Dim value As Object = GetInfoValue("CompressionId")
            If value Is Nothing Or IsDBNull(value) Then
                Return Nothing
            Else
                Return CInt(value)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Setting it through SetInfoValue also recomputes CompressionID from the name.
    ''' </summary>
    Property CompressionName() As String
        Get
            Dim value As Object = GetInfoValue("CompressionName")
            If value Is Nothing Or IsDBNull(value) Then
                Return ""
            Else
                Return CStr(value)
            End If
        End Get
        Set(ByVal Value As String)
            SetInfoValue("CompressionName", Value)
        End Set
    End Property

    Property Minutes() As Integer
        Get
            Dim value As Object = GetInfoValue("Minutes")
            If value Is Nothing Or IsDBNull(value) Then
                Return Nothing
            Else
                Return CInt(value)
            End If
        End Get
        Set(ByVal Value As Integer)
            SetInfoValue("Minutes", Value)
        End Set
    End Property

    ''' <summary>
    ''' Yields 0 when no record is loaded. GetVolumeDescription reports 0 as trade volume.
    ''' </summary>
    Property VolumeType() As Integer
        Get
            Dim value As Object = GetInfoValue("VolumeType")
            If value Is Nothing Or IsDBNull(value) Then
                Return Nothing
            Else
                Return CInt(value)
            End If
        End Get
        Set(ByVal Value As Integer)
            SetInfoValue("VolumeType", Value)
        End Set
    End Property

    Public ReadOnly Property VolumeDesc() As String
        Get
            Return GetVolumeDescription(VolumeType)
        End Get
    End Property

    ''' <summary>
    ''' Only 2 maps to the tick-count text. Every other value, for example 0 or 1, gives the
    ''' trade-volume text.
    ''' </summary>
    Private Function GetVolumeDescription(ByVal vt As Integer) As String
        Dim myString As String

        If vt = 2 Then  'volume type TICK
            myString = pmResources.Properties.Resources.STR_TICK_COUNT()
        Else            'all other cases set to TRADE
            myString = pmResources.Properties.Resources.STR_TRADE_VOLUME()
        End If

        Return myString
    End Function

    ''' <summary>
    ''' Filters with values of 0 or less are left out. For example, id 5 and instrumentID 7 give
    ''' "Where Price.Id=5 And Price.InstrumentID=7 ", while id -1 and instrumentID 7 give "Where
    ''' Price.InstrumentID=7 ".
    ''' </summary>
    Public Function PriceList(Optional ByVal id As Integer = -1, Optional ByVal instrumentID As Integer = -1) As DataSet
        Dim sSQLWhere As String = ""
        Try
            If id > 0 Then
                sSQLWhere = "Where Price.Id=" + id.ToString() + " "
            End If
            If instrumentID > 0 Then
                If sSQLWhere = "" Then
                    sSQLWhere = "Where "
                Else
                    sSQLWhere = sSQLWhere & "And "
                End If
                sSQLWhere = sSQLWhere + "Price.InstrumentID=" + Convert.ToString(instrumentID) + " "
            End If
            Return PriceListSelect(sSQLWhere)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

    ''' <summary>
    ''' sSQLWhere is placed between the joins and the Order By, so it must be empty or start with
    ''' Where. The inner join on PriceSources with SourceEnabled=1 leaves out prices whose
    ''' instrument's source is disabled. Results go into a table named "Prices".
    ''' </summary>
    Public Function PriceListSelect(ByVal sSQLWhere As String) As DataSet
        Dim pConn As SqlCeConnection = Connection
        Try
            Dim pComm As New SqlCeCommand

            Dim MySQL As String = "SELECT Price.Id,Price.Modified,Price.InstrumentID,Instrument.Name as Symbol,Price.StartDate,PriceSources.PriceSource,"
            MySQL = MySQL & "Price.EndDate,Price.Compression,Price.Minutes,Instrument.FirstBarDate, VolumeType "
            MySQL = MySQL & "FROM Price Inner Join Instrument on Price.InstrumentID=Instrument.ID "
            MySQL = MySQL & "INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.SourceEnabled=1 "
            MySQL = MySQL + sSQLWhere + " "
            MySQL = MySQL & "Order By Instrument.Name, Price.Compression, Price.Minutes"

            pComm.Connection = pConn
            pComm.CommandType = CommandType.Text
            pComm.CommandText = MySQL

            pConn.Open()

            Dim pDataAdapter As New SqlCeDataAdapter
            pDataAdapter.SelectCommand = pComm
            Dim pDS As New DataSet
            ' Fill runs while the connection is open. The Finally block closes it only after the
            ' DataSet holds the rows.
            pDataAdapter.Fill(pDS, "Prices")
            Return pDS
        Catch exp As Exception
            Throw exp
        Finally
            pConn.Close()
            pConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same enabled-source join as PriceListSelect, so a price whose source is disabled
    ''' comes back as an empty record with ID 0. Database errors are reported with the current
    ''' DetailId, not the requested id.
    ''' </summary>
    Public Function PriceByID(ByVal id As Integer) As PriceRecord
        Dim pConn As SqlCeConnection = Connection
        Dim MyRec As New PriceRecord
        Dim pComm As New SqlCeCommand
        Dim pReader As SqlCeDataReader = Nothing

        Try
            ' VolumeType is read as GetPriceRecord reads it, so a loaded record saves back to its
            ' own key.
            Dim MySQL As String = "SELECT Price.Id, Price.Modified,Price.InstrumentID,Instrument.Name as Symbol, PriceSources.PriceSource, "
            MySQL = MySQL & "Price.StartDate,Price.EndDate,Price.Compression, Price.Minutes, Price.VolumeType "
            MySQL = MySQL & "FROM Price Inner Join Instrument on Price.InstrumentID=Instrument.ID "
            MySQL = MySQL & "INNER JOIN PriceSources ON PriceSources.PriceSourceID=Instrument.PriceSourceID AND PriceSources.SourceEnabled=1 "
            MySQL = MySQL & "Where Price.Id=" + id.ToString() + " "

            pConn.Open()
            pComm = New SqlCeCommand(MySQL, pConn)
            pReader = pComm.ExecuteReader()
            If pReader.Read Then
                MyRec.ID = GetDBInteger(pReader, "ID")
                MyRec.Modified = GetDBDate(pReader, "Modified", Nothing)
                MyRec.InstrumentID = GetDBInteger(pReader, "InstrumentID")
                MyRec.Symbol = GetDBString(pReader, "Symbol")
                MyRec.StartDate = GetDBDate(pReader, "StartDate", Nothing)
                MyRec.EndDate = GetDBDate(pReader, "EndDate", Nothing)
                MyRec.CompressionID = GetDBInteger(pReader, "Compression")
                ' The compression name is derived from the ID rather than read from a column.
                MyRec.CompressionName = GetCompressionFromID(MyRec.CompressionID)
                MyRec.Minutes = GetDBInteger(pReader, "Minutes")
                MyRec.VolumeType = GetDBInteger(pReader, "VolumeType")
            End If
            Return MyRec
        Catch exp As Exception
            Throw New dspExceptions.DetailNotFoundException(Type, DetailId)
        Finally
            If Not pReader Is Nothing Then pReader.Close()
            pComm.Dispose()
            pConn.Close()
            pConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' bCreateNew - if set to true will create a new price record of the specified compression, volume type and minutes if there is no price found matching the criteria.
    ''' </summary>
    Public Function PriceIdByCompression(ByVal instrumentId As Integer, ByVal compression As String, ByVal minutes As Integer, ByVal volType As Integer, ByVal bCreateNew As Boolean) As PriceRecord
        ' Resolves the name to a compression ID and looks the price up by ID. When nothing is
        ' found and bCreateNew is set, AddPrice writes a row and leaves the result in
        ' CurrentRecord, which is then returned with an empty Symbol.
        Dim comp As Integer = GetCompressionIDFromName(compression)
        Dim ID As PriceRecord = PriceIdByCompressionID(instrumentId, comp, minutes, volType)

        PriceIdByCompression(instrumentId, compression, minutes, volType)

        If ID.ID = 0 Then
            If bCreateNew Then
                ID.ID = AddPrice(instrumentId, Now(), Now(), comp, minutes, volType, False)
                ID = CurrentRecord
            End If
        End If

        Return ID
    End Function

    ''' <summary>
    ''' Unlike PriceByID, this lookup has no PriceSources join, so a match is found whether or not
    ''' its source is enabled. If no row matches, the result is an empty record with ID 0.
    ''' </summary>
    Public Function PriceIdByCompression(ByVal instrumentId As Integer, ByVal compression As String, ByVal minutes As Integer, ByVal volType As Integer) As PriceRecord
        Dim MySQL As String
        Dim ID As New PriceRecord

        Dim comp As Integer = GetCompressionIDFromName(compression)

        Try
            GetCompressionIDFromName(compression)

            MySQL = "SELECT Price.Id, Price.Modified,Price.InstrumentID,Instrument.Name as Symbol,Price.StartDate,"
            MySQL = MySQL & "Price.EndDate,Price.Compression,Price.Minutes, Price.VolumeType "
            MySQL = MySQL & "FROM Price Inner Join Instrument on Price.InstrumentID=Instrument.ID "
            MySQL = MySQL + "Where Price.InstrumentID=" + instrumentId.ToString()
            MySQL = MySQL + " And Price.Compression =" + comp.ToString
            MySQL = MySQL & " And Price.Minutes=" & minutes.ToString
            MySQL = MySQL & " And Price.VolumeType=" & volType.ToString
            ID = GetPriceRecord(MySQL)

        Catch exp As Exception

            Throw New dspExceptions.DetailNotFoundException(Type, DetailId)
        End Try

        Return ID

    End Function

    ''' <summary>
    ''' Same as the name-based overload, but takes the compression ID directly. When the lookup
    ''' returns ID 0 and bCreateNew is set, the row is created through AddPrice and CurrentRecord is
    ''' returned.
    ''' </summary>
    Public Function PriceIdByCompressionID(ByVal instrumentId As Integer, ByVal comp As Integer, ByVal minutes As Integer, _
            ByVal volType As Integer, ByVal bCreateNew As Boolean) As PriceRecord

        Dim ID As PriceRecord = PriceIdByCompressionID(instrumentId, comp, minutes, volType)

        If ID.ID = 0 Then
            If bCreateNew Then
                ID.ID = AddPrice(instrumentId, Now(), Now(), comp, minutes, volType, False)
                ID = CurrentRecord
            End If
        End If


        Return ID

    End Function

    ''' <summary>
    ''' Matches all four key columns and returns the first row through GetPriceRecord, or an empty
    ''' record (ID 0) when there is none.
    ''' </summary>
    Public Function PriceIdByCompressionID(ByVal instrumentId As Integer, ByVal compressionID As Integer, ByVal minutes As Integer, ByVal volType As Integer) As PriceRecord
        Dim MySQL As String
        Dim ID As New PriceRecord

        Try

            MySQL = "SELECT Price.Id, Price.Modified,Price.InstrumentID,Instrument.Name as Symbol,Price.StartDate,"
            MySQL = MySQL & "Price.EndDate,Price.Compression,Price.Minutes, Price.VolumeType "
            MySQL = MySQL & "FROM Price Inner Join Instrument on Price.InstrumentID=Instrument.ID "
            MySQL = MySQL + "Where Price.InstrumentID=" + instrumentId.ToString()
            MySQL = MySQL & " And price.Compression=" & compressionID.ToString
            MySQL = MySQL & " And Price.Minutes=" & minutes.ToString
            MySQL = MySQL & " And Price.VolumeType=" & volType.ToString
            ID = GetPriceRecord(MySQL)

        Catch exp As Exception

            Throw New dspExceptions.DetailNotFoundException(Type, DetailId)
        End Try

        Return ID

    End Function


    ''' <summary>
    ''' Maps only the first row that sSql returns. The query must supply the columns ID, Modified,
    ''' InstrumentID, Symbol, StartDate, EndDate, Compression, Minutes and VolumeType. Any failure
    ''' is reported as DetailNotFoundException.
    ''' </summary>
    Private Function GetPriceRecord(ByVal sSql As String) As PriceRecord
        Dim pConn As SqlCeConnection = Connection
        Dim MyRec As New PriceRecord
        Dim pComm As New SqlCeCommand
        Dim pReader As SqlCeDataReader = Nothing

        Try
            pConn.Open()
            pComm = New SqlCeCommand(sSql, pConn)
            pReader = pComm.ExecuteReader()
            If pReader.Read Then
                MyRec.ID = GetDBInteger(pReader, "ID")
                MyRec.Modified = GetDBDate(pReader, "Modified", Nothing)
                MyRec.InstrumentID = GetDBInteger(pReader, "InstrumentID")
                MyRec.Symbol = GetDBString(pReader, "Symbol")
                MyRec.StartDate = GetDBDate(pReader, "StartDate", Nothing)
                MyRec.EndDate = GetDBDate(pReader, "EndDate", Nothing)
                MyRec.CompressionID = GetDBInteger(pReader, "Compression")
                MyRec.CompressionName = GetCompressionFromID(MyRec.CompressionID)
                MyRec.Minutes = GetDBInteger(pReader, "Minutes")
                MyRec.VolumeType = GetDBInteger(pReader, "VolumeType")
            End If

            Return MyRec

        Catch exp As Exception
            Throw New dspExceptions.DetailNotFoundException(Type, DetailId)
        Finally
            If Not pReader Is Nothing Then pReader.Close()
            pComm.Dispose()
            pConn.Close()
            pConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Note: Uses persistent DB connection.
    ''' PriceIdByCompressionID must be called with persistent connect, otherwise 
    ''' it used to create a new DB connection everytime. This was causing a 2Gb ce 
    ''' database to reach its database size cap very quickly.
    ''' </summary>
    Public Sub OpenPersistentConnection()
        Try
            mPersistConn = Connection
            mPersistConn.Open()
        Catch exp As Exception
            Throw New Exception("Error opening database connection - " + exp.Message)
        End Try

    End Sub
    'Used with rollprice
    Public Function PriceIdByCompressionQuick(ByVal instrumentId As Integer, ByVal compressionid As Integer, _
            ByVal minutes As Integer, ByVal volType As Integer) As PriceRecord
        Dim MySQL As String
        Dim ID As New PriceRecord

        Try
            MySQL = "SELECT Price.Id, Price.Modified,Price.InstrumentID,Instrument.Name as Symbol,Price.StartDate,"
            MySQL = MySQL & "Price.EndDate,Price.Compression,config_Compression.Name as CompressionName,Price.Minutes, case Minutes when 0 then config_Compression.name else config_Compression.name + ' - ' + cast (Minutes as nvarchar(5)) + ' minute bars'  end as Interval, "
            MySQL = MySQL & "Price.VolumeType "
            MySQL = MySQL & "FROM Price Inner Join config_Compression on Price.Compression=config_Compression.Id "
            MySQL = MySQL & " Inner Join Instrument on Price.InstrumentID=Instrument.ID "
            MySQL = MySQL & "Where Price.InstrumentID=" + instrumentId.ToString()
            MySQL = MySQL & " And Price.Compression=" + compressionid.ToString
            MySQL = MySQL & " And Price.Minutes=" & minutes.ToString
            MySQL = MySQL & " And Price.VolumeType=" & volType.ToString
            ID = GetPersistentPriceRecord(MySQL)

        Catch exp As Exception

            Throw New dspExceptions.DetailNotFoundException(Type, DetailId)
        End Try

        Return ID

    End Function
    ''' <summary>
    ''' Always inserts a new row, with no existence check, using mPersistConn. It replaces
    ''' CurrentRecord and gives it a fixed far-past start date and far-future end date.
    ''' </summary>
    Public Function AddPriceQuick(ByVal InstrumentId As Integer, _
                                  ByVal symbol As String, _
                                  ByVal compressionID As Integer, _
                                  ByVal compressionStr As String, _
                                  ByVal minutes As Integer, ByVal volType As Integer) As Integer

        CurrentRecord = New PriceRecord()

        Dim MySQL As String = String.Empty
        Dim pComm As SqlCeCommand = Nothing
        Dim pDR As Object = Nothing
        Try
            CurrentRecord.ID = 0
            CurrentRecord.InstrumentID = InstrumentId
            CurrentRecord.Symbol = symbol
            ' The far-future end date written here is above the cutoff that RemoveBadPrice checks,
            ' so a row that still carries it can be removed by that method.
            CurrentRecord.StartDate = New DateTime(1800, 1, 1)
            CurrentRecord.EndDate = New DateTime(9999, 1, 1)
            CurrentRecord.CompressionID = compressionID
            CurrentRecord.CompressionName = compressionStr
            CurrentRecord.Minutes = minutes
            CurrentRecord.VolumeType = volType


            '
            'Insert the record..  then re-read it from the server to get
            'the correct ID when we know that it exists.
            Try
                '
                'Add the record..
                MySQL = "INSERT INTO Price (Modified, InstrumentID, StartDate, EndDate, Compression, Minutes, VolumeType) "
                MySQL = MySQL & "VALUES (GetDate(), @instID, @StartDate, @EndDate, @CompressionID, @Minutes, @VolumeType)"

                pComm = New SqlCeCommand(MySQL, mPersistConn)

                pComm.Parameters.Add("@instID", SqlDbType.Int).Value = CurrentRecord.InstrumentID
                pComm.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = CurrentRecord.StartDate
                pComm.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = CurrentRecord.EndDate
                pComm.Parameters.Add("@CompressionID", SqlDbType.Int).Value = CurrentRecord.CompressionID
                pComm.Parameters.Add("@Minutes", SqlDbType.Int).Value = CurrentRecord.Minutes
                pComm.Parameters.Add("@VolumeType", SqlDbType.Int).Value = CurrentRecord.VolumeType
                pComm.ExecuteNonQuery()
                '
                'Re-read the record to get the ID

                pComm.CommandText = "SELECT @@IDENTITY AS ['ID']"
                pComm.Parameters.Clear()
                pDR = pComm.ExecuteScalar()

                If Not IsDBNull(pDR) Then
                    CurrentRecord.ID = CInt(pDR)
                Else
                    ' When the identity comes back null, only a log entry is written, and the
                    ' record ID stays 0.
                    PexErrorLog.Write("Error: IDENTITY is null after INSERT. Table: Price")
                End If
            Catch exp As Exception
                ' The outer Catch logs this exception and resets CurrentRecord. Callers therefore
                ' never see an exception from this method; they get 0 instead.
                Throw New Exception("Unable to save Price Record: " + exp.Message)
            Finally
                If Not IsNothing(pComm) Then pComm.Dispose()
                pDR = Nothing
            End Try

        Catch exc As Exception
            PexErrorLog.Write("Error Adding Price: " + exc.Message)
            CurrentRecord = New PriceRecord
            CurrentRecord.ID = 0
        End Try

        Return CurrentRecord.ID

    End Function


    ' Does not set CurrentRecord
    Private Function GetPersistentPriceRecord(ByVal sSql As String) As PriceRecord
        Dim MyRec As New PriceRecord
        Dim pComm As New SqlCeCommand
        Dim pReader As SqlCeDataReader = Nothing

        Try
            pComm = New SqlCeCommand(sSql, mPersistConn)
            pReader = pComm.ExecuteReader()
            If pReader.Read Then
                MyRec.ID = GetDBInteger(pReader, "ID")
                MyRec.Modified = GetDBDate(pReader, "Modified", Nothing)
                MyRec.InstrumentID = GetDBInteger(pReader, "InstrumentID")
                MyRec.Symbol = GetDBString(pReader, "Symbol")
                MyRec.StartDate = GetDBDate(pReader, "StartDate", Nothing)
                MyRec.EndDate = GetDBDate(pReader, "EndDate", Nothing)
                MyRec.CompressionID = GetDBInteger(pReader, "Compression")
                MyRec.CompressionName = GetCompressionFromID(MyRec.CompressionID)
                MyRec.Minutes = GetDBInteger(pReader, "Minutes")
                MyRec.VolumeType = GetDBInteger(pReader, "VolumeType")
            End If

        Catch exp As Exception
            Throw New dspExceptions.DetailNotFoundException(Type, DetailId)
        Finally
            If Not pReader Is Nothing Then pReader.Close()
            pComm.Dispose()
        End Try

        GetAvailablePrices(MyRec.ID, MyRec.StartDate, MyRec.EndDate)

        Return MyRec
    End Function

    ''' <summary>
    ''' Returns the matching price ID, or 0. Any query error is swallowed and treated as not found.
    ''' With bCreateNew, a new row is inserted on mPersistConn, and CurrentRecord is replaced with
    ''' the new record.
    ''' </summary>
    Public Function GetPriceID(ByVal instrumentId As Integer, ByVal comp As Integer, ByVal minutes As Integer, ByVal volType As Integer, _
            Optional ByVal bCreateNew As Boolean = False) As Integer
        Dim pComm As New SqlCeCommand
        Dim pReader As SqlCeDataReader = Nothing
        Dim iVal As Integer = 0
        Dim sSql As String = ""

        sSql = "SELECT Price.Id FROM Price "
        sSql += "Where Price.InstrumentID=" + instrumentId.ToString()
        sSql += " And price.Compression=" & comp.ToString
        sSql += " And Price.Minutes=" & minutes.ToString
        sSql += " And Price.VolumeType=" & volType.ToString

        Try
            pComm = New SqlCeCommand(sSql, mPersistConn)
            pReader = pComm.ExecuteReader()
            If pReader.Read Then
                iVal = GetDBInteger(pReader, "ID")
            End If

        Catch exp As Exception
            'price does not exist
        Finally
            If Not pReader Is Nothing Then pReader.Close()
            pComm.Dispose()
        End Try

        If iVal = 0 And bCreateNew Then
            CurrentRecord = New PriceRecord
            With CurrentRecord
                .ID = 0
                .InstrumentID = instrumentId
                .Symbol = ""
                .StartDate = Now()
                .EndDate = Now()
                .CompressionID = comp
                Dim pCompID As enumCompressionTypes = CType(comp, enumCompressionTypes)
                ' Enum "G" formatting gives the enumCompressionTypes member name, or the plain
                ' number when comp is not a defined member.
                .CompressionName = pCompID.ToString("G")
                .Minutes = minutes
                .VolumeType = volType
            End With
            CurrentRecord.ID = AddPrice(mPersistConn, CurrentRecord)
            iVal = CurrentRecord.ID
        End If

        Return iVal

    End Function

    ''' <summary>
    ''' Note: Uses persistent DB connection.
    ''' PriceIdByCompressionID must be called with persistent connect, otherwise 
    ''' it used to create a new DB connection everytime. This was causing a 2Gb ce 
    ''' database to reach its database size cap very quickly.
    ''' </summary>
    Public Sub ClosePersistentConnection()
        Try
            mPersistConn.Close()
            mPersistConn.Dispose()
        Catch exp As Exception
            Throw New Exception("Error closing database connection - " + exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes price ID 0, so AddPrice(p) normally finds no row by ID and matches on the four-part
    ''' key instead.
    ''' </summary>
    Public Function AddPrice(ByVal InstrumentId As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal compressionID As Integer, _
        ByVal minutes As Integer, ByVal volType As Integer, ByVal bOnlyGetId As Boolean) As Integer

        Return AddPrice(0, InstrumentId, startDate, endDate, compressionID, minutes, volType, bOnlyGetId)

    End Function

    ''' <summary>
    ''' Builds a new CurrentRecord, saves it through AddPrice(p) and keeps the returned ID. It then
    ''' loads the instrument and moves its FirstBarDate back if startDate is earlier. All errors are
    ''' logged, CurrentRecord is reset, and the method returns 0.
    ''' </summary>
    Public Function AddPrice(ByVal priceId As Integer, ByVal InstrumentId As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal compressionID As Integer, _
            ByVal minutes As Integer, ByVal volType As Integer, ByVal bOnlyGetId As Boolean) As Integer
        CurrentRecord = New PriceRecord()
        Try
            CurrentRecord.ID = priceId
            CurrentRecord.InstrumentID = InstrumentId
            CurrentRecord.Symbol = ""
            CurrentRecord.StartDate = startDate
            CurrentRecord.EndDate = endDate
            CurrentRecord.CompressionID = compressionID
            CurrentRecord.CompressionName = GetCompressionFromID(compressionID)
            CurrentRecord.Minutes = minutes
            CurrentRecord.VolumeType = volType

            CurrentRecord.ID = AddPrice(CurrentRecord)

            'update instrument start bar
            Dim pInstrument As New dspInstrument()
            pInstrument.LoadDetails(InstrumentId, False, False)
            ' FirstBarDate only ever moves earlier here; a later startDate leaves the instrument
            ' unchanged.
            If startDate < pInstrument.FirstBarDate Then pInstrument.FirstBarDate = startDate

        Catch exc As Exception
            PexErrorLog.Write("Error Adding Price: " + exc.Message)
            CurrentRecord = New PriceRecord
            CurrentRecord.ID = 0
        End Try
        Return CurrentRecord.ID
    End Function


#End Region

#Region " Additional Price Methods "

    ''' <summary>
    ''' Deletes the row only while its EndDate is above the cutoff. A row whose end date has since
    ''' been set to a real value stays in the table.
    ''' </summary>
    Public Sub RemoveBadPrice(ByVal pid As Integer)
        Dim pConn As SqlCeConnection = Connection

        ' remove the price record from the table
        Dim sSql As String = "Delete From Price Where ID=" + Convert.ToString(pid) + " and EndDate > '01/01/9000'"

        Try

            pConn.Open()

            Dim pComm As New SqlCeCommand(sSql, pConn)
            pComm.ExecuteNonQuery()
            pComm.Dispose()

        Catch exc As Exception
            Throw New Exception("Unable to remove Price Record: " + exc.Message)
        Finally
            pConn.Close()
            pConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Removes only the table row. Unlike DeleteDetailItem, it leaves the bar files on disk.
    ''' </summary>
    Public Sub RemovePrice(ByVal pid As Integer)
        Dim pConn As SqlCeConnection = Connection

        ' remove the Price record itself from the table
        Dim sSql As String = "Delete From Price Where ID=" + Convert.ToString(pid)

        Try

            pConn.Open()

            Dim pComm As New SqlCeCommand(sSql, pConn)
            pComm.ExecuteNonQuery()
            pComm.Dispose()

        Catch exc As Exception
            Throw New Exception("Unable to remove Price Record: " + exc.Message)
        Finally
            pConn.Close()
            pConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Passes the dates on by reference, so PriceBar can overwrite the caller's variables with the
    ''' date range of that price's files.
    ''' </summary>
    Public Sub GetAvailablePrices(ByVal prID As Integer, ByRef startDate As Date, ByRef endDate As Date)

        Dim bar As New PriceBar()
        bar.GetPriceFileDateRange(prID, startDate, endDate)

    End Sub

    ''' <summary>
    ''' Acts as an upsert. It first checks that the instrument exists, then looks for the price by
    ''' p.ID, then by instrument, compression, minutes and volume type. It updates the row it finds
    ''' or inserts a new one. For example, p.ID 0 with a key matching row 17 updates row 17 and
    ''' returns 17; no match inserts a row and returns its identity.
    ''' </summary>
    Public Function AddPrice(ByVal p As PriceRecord) As Integer

        Dim priceId As Integer = 0
        Dim MySQL As String = String.Empty
        Dim pComm As SqlCeCommand = Nothing
        Dim pDR As Object = Nothing
        Try

            Connection.Open()

            'Does the associated Instrument exist? If not, throw an exception
            MySQL = "SELECT ID FROM Instrument WHERE ID=@instID"
            pComm = New SqlCeCommand(MySQL, Connection)
            pComm.Parameters.Add("@instID", SqlDbType.Int).Value = p.InstrumentID
            pDR = pComm.ExecuteScalar()
            ' ExecuteScalar returns Nothing when no row matches, which is the case this check
            ' detects.
            If IsNothing(pDR) Then Throw New Exception("InstrumentID is not valid.")

            'DOUBLE CHECK THE ID -- IF NOT FOUND, CHECK THE MATCHING ITEMS, TOO
            pComm.CommandText = "SELECT ID FROM Price Where ID=@PriceID"
            pComm.Parameters.Clear()
            pComm.Parameters.Add("@PriceID", SqlDbType.Int).Value = p.ID
            pDR = pComm.ExecuteScalar()
            If IsNothing(pDR) Then
                pComm.CommandText = "SELECT ID FROM Price Where InstrumentID=@instID AND Compression=@CompressionID AND Minutes=@Minutes AND VolumeType=@VolumeType"
                pComm.Parameters.Clear()
                pComm.Parameters.Add("@instID", SqlDbType.Int).Value = p.InstrumentID
                pComm.Parameters.Add("@CompressionID", SqlDbType.Int).Value = p.CompressionID
                pComm.Parameters.Add("@Minutes", SqlDbType.Int).Value = p.Minutes
                pComm.Parameters.Add("@VolumeType", SqlDbType.Int).Value = p.VolumeType
                Dim pObj As Object = pComm.ExecuteScalar()
                If IsNothing(pObj) Then 'record still not found
                    ' -1 marks that no existing row was found, which selects the INSERT branch
                    ' below.
                    priceId = -1 'add a new price record
                Else
                    priceId = CInt(pObj)
                End If
            Else
                priceId = CInt(pDR)
            End If

            If priceId = -1 Then
                '
                'Insert the record..  then re-read it from the server to get
                'the underlying ID.
                '
                'Add the record..
                pComm.Parameters.Clear()
                MySQL = "INSERT INTO Price (Modified, InstrumentID, StartDate, EndDate, Compression, Minutes, VolumeType) "
                MySQL = MySQL & "VALUES (GetDate(), @instID, @StartDate, @EndDate, @CompressionID, @Minutes, @VolumeType)"
                pComm.CommandText = MySQL
                pComm.Parameters.Add("@instID", SqlDbType.Int).Value = p.InstrumentID
                pComm.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = p.StartDate
                pComm.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = p.EndDate
                pComm.Parameters.Add("@CompressionID", SqlDbType.Int).Value = p.CompressionID
                pComm.Parameters.Add("@Minutes", SqlDbType.Int).Value = p.Minutes
                pComm.Parameters.Add("@VolumeType", SqlDbType.Int).Value = p.VolumeType
                pComm.ExecuteNonQuery()
                '
                'Re-read the record to get the ID

                pComm.CommandText = "SELECT @@IDENTITY AS ['ID']"
                pComm.Parameters.Clear()
                pDR = pComm.ExecuteScalar()

                If IsDBNull(pDR) Then
                    PexErrorLog.Write("Error: IDENTITY is NULL after INSERT. Table: Price, AddPrice")
                    ' A null identity is logged and returns -1, so callers can tell it apart from
                    ' a found ID.
                    priceId = -1
                Else
                    priceId = CType(pDR, Integer)
                End If
            Else
                ' The update rewrites every column, including InstrumentID, and restamps Modified
                ' with the database time.
                MySQL = "UPDATE Price SET Modified = GetDate(), InstrumentID = @instID,"
                MySQL = MySQL & "StartDate=@StartDate,EndDate=@EndDate, Compression=@CompressionID,"
                MySQL = MySQL & "Minutes=@Minutes, VolumeType=@VolumeType WHERE ID = @ID"

                pComm.CommandText = MySQL
                pComm.Parameters.Clear()
                pComm.Parameters.Add("@instID", SqlDbType.Int).Value = p.InstrumentID
                pComm.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = p.StartDate
                pComm.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = p.EndDate
                pComm.Parameters.Add("@CompressionID", SqlDbType.Int).Value = p.CompressionID
                pComm.Parameters.Add("@Minutes", SqlDbType.Int).Value = p.Minutes
                pComm.Parameters.Add("@VolumeType", SqlDbType.Int).Value = p.VolumeType
                pComm.Parameters.Add("@ID", SqlDbType.Int).Value = priceId
                pComm.ExecuteNonQuery()
            End If

        Catch exc As Exception
            ' Every failure, including an unknown instrument, reaches the caller as "Unable to
            ' save Price Record" with the inner message. CloseConnection in the Finally block runs
            ' either way.
            Throw New Exception("Unable to save Price Record: " + exc.Message)
        Finally
            If Not IsNothing(pComm) Then pComm.Dispose()
            pDR = Nothing
            CloseConnection()
        End Try
        Return priceId

    End Function

    ''' <summary>
    ''' Always inserts, with no lookup by ID or key, on the connection the caller supplies. The
    ''' connection must already be open, and it is left open afterwards. A null identity returns -1.
    ''' </summary>
    Public Function AddPrice(ByRef dbConn As SqlCeConnection, ByVal p As PriceRecord) As Integer

        Dim priceId As Integer = 0
        Dim MySQL As String = String.Empty
        Dim pComm As SqlCeCommand = Nothing
        Dim pDR As Object = Nothing
        Try


            '
            'Insert the record..  then re-read it from the server to get
            'the underlying ID.
            '
            'Add the record..


            MySQL = "INSERT INTO Price (Modified, InstrumentID, StartDate, EndDate, Compression, Minutes, VolumeType) "
            MySQL = MySQL & "VALUES (GetDate(), @instID, @StartDate, @EndDate, @CompressionID, @Minutes, @VolumeType)"

            pComm = New SqlCeCommand(MySQL, dbConn)
            pComm.Parameters.Add("@instID", SqlDbType.Int).Value = p.InstrumentID
            pComm.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = p.StartDate
            pComm.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = p.EndDate
            pComm.Parameters.Add("@CompressionID", SqlDbType.Int).Value = p.CompressionID
            pComm.Parameters.Add("@Minutes", SqlDbType.Int).Value = p.Minutes
            pComm.Parameters.Add("@VolumeType", SqlDbType.Int).Value = p.VolumeType
            pComm.ExecuteNonQuery()
            '
            'Re-read the record to get the ID

            pComm.CommandText = "SELECT @@IDENTITY AS ['ID']"
            pComm.Parameters.Clear()
            pDR = pComm.ExecuteScalar()

            If IsDBNull(pDR) Then
                PexErrorLog.Write("Error: IDENTITY is NULL after insert, Table: Price, AddPrice")
                priceId = -1
            Else
                priceId = CType(pDR, Integer)

            End If

        Catch exc As Exception
            Throw New Exception("Unable to save Price Record: " + exc.Message)
        Finally
            If Not IsNothing(pComm) Then pComm.Dispose()
            pDR = Nothing
        End Try
        Return priceId

    End Function
#End Region

    ''' <summary>
    ''' Builds a new, empty "RollRequests" table on each access. It has the columns InstrumentID,
    ''' Symbol, Loaded, StartDate and EndDate, so callers receive a fresh schema to fill.
    ''' </summary>
    ReadOnly Property RollRequestDS() As DataSet
        Get
            Dim dTable As DataTable = New DataTable
            dTable.TableName = "RollRequests"

            dTable.Columns.Add("InstrumentID", GetType(Integer))
            dTable.Columns.Add("Symbol", GetType(String))
            dTable.Columns.Add("Loaded", GetType(Integer))
            dTable.Columns.Add("StartDate", GetType(Date))
            dTable.Columns.Add("EndDate", GetType(Date))

            Dim pDS As DataSet = New DataSet
            pDS.Tables.Add(dTable)

            Return pDS
        End Get
    End Property

End Class
