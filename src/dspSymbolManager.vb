' Queues symbol requests as rows in an in-memory DataSet, hands them to a plug-in assembly loaded
' at run time from the base directory, and saves the rows it returns as instruments. Callers first
' queue rows with addRequest, then call importWithoutExecution, ExecuteRequests or
' ExecutePriceManagerRequests. Each of these loads the plug-in DLL, passes a request DataSet to
' Initialize, and replaces the shared requests field with the DataSet the plug-in returns.
' saveInstruments then walks that replaced table, saving rows whose ErrorCode is zero and
' collecting the errors of the others. Results are shown to the user through DialogMgr message
' boxes.
Imports System
Imports pmInterface.pmExData
Imports MarketData
Imports System.Collections
Imports pmInterface
Imports System.Reflection
Imports System.IO
Imports pmError
Imports pmMessageBoxes
Imports pmResources

Public Class dspSymbolManager
    Dim mProxySettings As String = ""
    Dim mProxyCredentials As String = ""
    Property ProxySettings() As String
        Get
            Return mProxySettings
        End Get
        Set(ByVal Value As String)
            mProxySettings = Value
        End Set
    End Property
    Property ProxyCredentials() As String
        Get
            Return mProxyCredentials
        End Get
        Set(ByVal Value As String)
            mProxyCredentials = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the single SymbolRequests table. It starts as the empty schema from InitializeRequests
    ''' and is replaced by whatever DataSet the plug-in returns, so later calls see the plug-in's
    ''' rows rather than the ones originally queued.
    ''' </summary>
    Dim requests As DataSet = Nothing
    ''' <summary>
    ''' Names both the DLL file and the namespace prefix of the type created from it; for example,
    ''' the DLL is PriceManager.dll under the base directory and the type is
    ''' PriceManager.SymbolCatcher.
    ''' </summary>
    Dim mSymbolRetriever As String = "PriceManager"
    Dim mTSUID As String = ""
    Dim mTSPassword As String = ""
    ''' <summary>
    ''' Builds the request schema. Columns typed with " ".GetType() are String columns, and the
    ''' enum-typed columns hold exPriceSource, exInstrumentCategory and the error-code enum. Any
    ''' column a caller does not fill stays DBNull.
    ''' </summary>
    Private Function InitializeRequests() As DataSet
        Dim nds As New DataSet()
        Dim symbolTable As DataTable = New DataTable()
        With symbolTable
            .Columns.Add("PortfolioMaestroPath", GetType(String))
            .Columns.Add("Symbol", " ".GetType())
            .Columns.Add("PriceSource", GetType(pmInterface.pmExData.exPriceSource))
            .Columns.Add("PriceDirectory", " ".GetType())
            .Columns.Add("TS_Template", " ".GetType())
            .Columns.Add("SymbolRoot", " ".GetType())
            .Columns.Add("Exchange", " ".GetType())
            .Columns.Add("InstrumentCategory", GetType(pmInterface.pmExData.exInstrumentCategory))
            .Columns.Add("MinMove", GetType(Double))
            .Columns.Add("PointValue", GetType(Double))
            .Columns.Add("SessionStartTime", GetType(Integer))
            .Columns.Add("SessionEndTime", GetType(Integer))
            .Columns.Add("FirstBarDate", GetType(Date))
            .Columns.Add("LastBarDate", GetType(Date))
            .Columns.Add("Description", " ".GetType())
            ' saveInstruments treats an ErrorCode of zero as success and reports every other value
            ' with this row's ErrorMessage.
            .Columns.Add("ErrorCode", GetType(pmInterface.pmExData.exDateRetrievingErrorCode))
            .Columns.Add("ErrorMessage", " ".GetType())
            .TableName = "SymbolRequests"
        End With
        nds.Tables.Add(symbolTable)
        Return nds
    End Function
    ''' <summary>
    ''' Creates the schema up front so addRequest and the execute methods always have a table to
    ''' work on.
    ''' </summary>
    Public Sub New()
        requests = InitializeRequests()
    End Sub

    Public Sub SetTSUIDandPassword(sUID As String, sPassword As String)
        mTSUID = sUID
        mTSPassword = sPassword
    End Sub
    ''' <summary>
    ''' The symbol is trimmed before storage, and pricesource is cast to the enum without a range
    ''' check. With the default icategory of -1, InstrumentCategory stays DBNull.
    ''' </summary>
    Public Sub addRequest(ByVal symbol As String, ByVal pricesource As Integer, Optional icategory As Integer = -1)
        Dim newdr As DataRow = requests.Tables(0).NewRow()
        newdr("PortfolioMaestroPath") = dspDirectoryMapper.Instance.Base
        newdr("Symbol") = symbol.Trim()
        newdr("PriceSource") = CType(pricesource, pmInterface.pmExData.exPriceSource)
        If icategory <> -1 Then newdr("InstrumentCategory") = CType(icategory, pmInterface.pmExData.exInstrumentCategory)

        ' Only the TrackStation source gets extra fields: an empty template and the temp directory
        ' as its price directory. Other sources leave both columns DBNull.
        Select Case pricesource
            Case exPriceSource.ExTrackStationData
                newdr("TS_Template") = ""
                newdr("PriceDirectory") = dspDirectoryMapper.Instance.TempDir
        End Select
        requests.Tables(0).Rows.Add(newdr)
    End Sub
    ''' <summary>
    ''' Filters the requests on numeric equality and joins the symbols with commas; for example,
    ''' rows AAPL and MSFT with PriceSource=1 and InstrumentCategory=2 give "AAPL,MSFT". Rows whose
    ''' category is DBNull match no filter, and any exception returns an empty string, the same as
    ''' no matches.
    ''' </summary>
    Private Function getSymbolListForPriceSource(ByVal pricesource As Integer, ByVal icategory As Integer) As String
        Try
            Dim theRows() As DataRow = requests.Tables(0).Select("PriceSource=" & pricesource.ToString() & " AND InstrumentCategory=" & icategory.ToString)
            Dim symbols As String = String.Empty
            For Each dr As DataRow In theRows
                Dim symbol As String = dr("Symbol")
                ' The first symbol is added without a leading comma.
                If String.IsNullOrEmpty(symbols) Then
                    symbols = symbol
                Else
                    symbols = symbols & "," & symbol
                End If
            Next
            Return symbols
        Catch ex As Exception
            ' Nothing to do...
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Uses the TSSymbolCatcher type and ImportSymbolInfo instead of RetrieveData, saves the
    ''' results and returns the symbol names as an array. On any failure it shows an error box and
    ''' returns Nothing.
    ''' </summary>
    Public Function importWithoutExecution() As String()
        Try
            ' Lets check the dll
            Dim libPath As String = IO.Path.Combine(dspDirectoryMapper.Instance.Base, mSymbolRetriever & ".dll")
            Dim jlibInfo As IO.FileInfo = New IO.FileInfo(libPath)
            If Not jlibInfo.Exists Then
                Dim msg As String = "Symbol Engine " & libPath & " was not found."
                Throw New Exception(msg)
            End If
            ' continue 
            Dim jLib As Assembly
            Dim jCatcher As IpmSymbolManager = Nothing
            Dim responses As DataSet
            Try
                jLib = Assembly.LoadFrom(libPath)
                ' If the type name is not found, CreateInstance returns Nothing and the Initialize
                ' call then fails, which lands in the Catch below.
                jCatcher = jLib.CreateInstance(mSymbolRetriever & ".TSSymbolCatcher", False)
                jCatcher.Initialize(requests)
                responses = jCatcher.ImportSymbolInfo()
                ' From here on, both the symbol list and saveInstruments read the plug-in's
                ' response rows.
                requests = responses
            Catch ex As Exception
                jCatcher = Nothing
                ' Rethrown to the outer Catch, which reports it in an error box and leads to the
                ' Nothing return.
                Throw ex
            End Try

            ' Create Array for progress bar
            Dim sSymbolList As String = ""
            ' The list includes every response row, including rows that carry a nonzero error
            ' code.
            For Each dr As DataRow In requests.Tables(0).Rows
                Dim sSymbol As String = dr("Symbol")
                If sSymbolList.Length > 0 Then
                    sSymbolList = sSymbolList & ","
                End If
                sSymbolList = sSymbolList & sSymbol
            Next

            ' Saving Instruments
            Dim sErrorList As String = ""
            ' saveInstruments fills sErrorList through ByRef; an empty result means no row
            ' reported an error.
            Dim successCount As Integer = saveInstruments(sErrorList)
            If sErrorList = "" Then
                Dim msg As String = "The symbol retrieval request has successfully processed " & successCount.ToString() & " symbols."
                DialogMgr.Instance().InfoBox("Symbols Saved", msg)
            Else
                Dim msg As String = ""
                ' With successCount 1 the text reads "1 symbol was successfully processed…", and
                ' with 3 it reads "3 symbols were…".
                If successCount > 0 Then
                    msg = msg & successCount.ToString() & " symbol"
                    If (successCount > 1) Then
                        msg = msg & "s were"
                    Else
                        msg = msg & " was"
                    End If
                    msg = msg & " successfully processed, but the following errors occurred: " & vbCrLf & vbCrLf
                Else
                    msg = msg & "Error retrieving symbol information" + vbCrLf + vbCrLf
                End If
                ' The error text is capped at 500 characters plus " ..." so the dialog stays a
                ' readable size.
                If sErrorList.Length > 500 Then
                    msg = msg & sErrorList.Substring(0, 500) & " ..."
                Else
                    msg = msg & sErrorList
                End If
                DialogMgr.Instance().WarningBox("Symbols Saved", msg)
            End If

            ' An empty response table gives "" here, and splitting it yields an array holding one
            ' empty string, not an empty array.
            Return sSymbolList.Split(",")

        Catch ex As Exception
            DialogMgr.Instance().ErrorBox("Failed To Retrieve Symbols", "Error details:" + ex.Message)

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Sends only rows whose price source code is 1, 4, 7 or 8 to the plug-in. Failures are shown
    ''' in dialogs rather than thrown to the caller.
    ''' </summary>
    Public Sub ExecuteRequests(ByVal icategory As Integer)
        Dim hash As New Hashtable()
        Try
            'Select symbols to be updated from price manager
            Dim newds As DataSet = requests.Copy()
            newds.Tables(0).Clear()

            ' PM prsrequests has the following columns : PortfolioMaestroPath, Symbol, PriceSource, PriceDirectory, FirstBarDate, DataRetrievalErrorCode            
            For i As Integer = 0 To requests.Tables(0).Rows.Count - 1
                Dim dr As DataRow = requests.Tables(0).Rows(i)

                Dim iPriceSource As Integer = dr("PriceSource")
                Select Case iPriceSource
                    Case 1, 4, 7, 8     ' TrackStationData, Data feed, QPS...
                        Dim newdr As DataRow = newds.Tables(0).NewRow()
                        ' Copying ItemArray carries the values of every column across in order.
                        newdr.ItemArray = dr.ItemArray
                        newds.Tables(0).Rows.Add(newdr)
                End Select
            Next

            'TS_ No records to send to PM? Then just exit.
            If newds.Tables(0).Rows.Count = 0 Then Exit Sub

            ' Lets check the dll
            Dim libPath As String = IO.Path.Combine(dspDirectoryMapper.Instance.Base, mSymbolRetriever & ".dll")
            Dim jlibInfo As IO.FileInfo = New IO.FileInfo(libPath)
            If Not jlibInfo.Exists Then
                Dim msg As String = "Symbol Engine " & libPath & " was not found."
                Throw New Exception(msg)
            End If
            ' continue 
            Dim jLib As Assembly
            Dim jCatcher As IpmSymbolManager = Nothing
            Dim responses As DataSet
            Try
                jLib = Assembly.LoadFrom(libPath)
                jCatcher = jLib.CreateInstance(mSymbolRetriever & ".SymbolCatcher", False)
                jCatcher.Initialize(newds)
                responses = jCatcher.RetrieveData()
                ' Because only the filtered rows were sent, rows of other price sources are no
                ' longer in requests after this assignment.
                requests = responses
            Catch ex As Exception
                ' Writes to SymbolList.log before the exception goes on to the outer error box.
                WriteDebugLog("Error Processing Symbols: " & ex.Message)
                jCatcher = Nothing
                Throw ex
            End Try

            Dim sErrorList As String = ""
            Dim successCount As Integer = saveInstruments(sErrorList)
            If sErrorList = "" Then
                Dim msg As String = "Successfully processed " & successCount.ToString() & " symbols."
                DialogMgr.Instance().InfoBox("Symbols Retrieved", msg)
            Else
                Dim msg As String = ""
                If successCount > 0 Then
                    msg = msg & successCount.ToString() & " symbol"
                    If (successCount > 1) Then
                        msg = msg & "s were"
                    Else
                        msg = msg & " was"
                    End If
                    msg = msg & " successfully processed, but the following errors occurred: " & vbCrLf & vbCrLf
                Else
                    msg = msg & "Error retrieving symbol information" + vbCrLf + vbCrLf
                End If
                If sErrorList.Length > 500 Then
                    msg = msg & sErrorList.Substring(0, 500) & " ..."
                Else
                    msg = msg & sErrorList
                End If
                ' Partial failures are shown here as an error box, whereas importWithoutExecution
                ' shows them as a warning.
                DialogMgr.Instance().ErrorBox("Symbols Processed", msg)
            End If

        Catch ex As Exception
            DialogMgr.Instance().ErrorBox("Failed To Retrieve Symbols", "Error details:" + ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Returns True once the plug-in has run and its results were saved, even if some symbols
    ''' reported errors. Returns False when nothing is queued or when any exception occurs.
    ''' </summary>
    Public Function ExecutePriceManagerRequests() As Boolean
        'Select PriceManager symbols to be updated from price manager
        ExecutePriceManagerRequests = False
        Try
            Dim processedSymbolCount As Integer = requests.Tables(0).Rows.Count
            If processedSymbolCount = 0 Then Exit Function

            ' Lets check the dll
            Dim libPath As String = IO.Path.Combine(dspDirectoryMapper.Instance.Base, mSymbolRetriever & ".dll")
            Dim jlibInfo As IO.FileInfo = New IO.FileInfo(libPath)
            If Not jlibInfo.Exists Then
                Dim msg As String = "Symbol Engine " & libPath & " was not found."
                Throw New Exception(msg)
            End If
            ' continue 
            Dim jLib As Assembly
            Dim jCatcher As IpmSymbolManager = Nothing
            Dim responses As DataSet
            Try
                jLib = Assembly.LoadFrom(libPath)
                jCatcher = jLib.CreateInstance(mSymbolRetriever & ".SymbolCatcher", False)
                jCatcher.Initialize(requests)

                Dim msg As String = "You have requested to retrieve " & processedSymbolCount.ToString & " symbols." & vbCrLf & vbCrLf
                msg = msg & "The symbol information will be retrieved in the background and a message will be displayed when the request is completed."
                ' The notice appears after Initialize but before RetrieveData is called, so the
                ' user sees it before retrieval starts.
                DialogMgr.Instance().InfoBox("Ready To Retrieve Symbols", msg)
                responses = jCatcher.RetrieveData()
                requests = responses
            Catch ex As Exception
                PexErrorLog.Write("Error in ExecutePriceManagerRequests: " & ex.Message)
                ' A plug-in failure produces this error box, and after the rethrow the outer Catch
                ' shows a second one.
                DialogMgr.Instance().ErrorBox("Error Retrieving Symbols Information: ", ex.Message)
                jCatcher = Nothing
                Throw ex
            End Try
            Dim sErrorList As String = ""
            Dim successCount As Integer = saveInstruments(sErrorList)
            If sErrorList = "" Then
                Dim msg As String = "The symbol retrieval request has successfully processed " & successCount.ToString() & " symbols."
                DialogMgr.Instance().InfoBox("Symbols Retrieved", msg)
            Else
                Dim msg As String = ""
                If successCount > 0 Then
                    msg = msg & successCount.ToString() & " symbol"
                    If (successCount > 1) Then
                        msg = msg & "s were"
                    Else
                        msg = msg & " was"
                    End If
                    msg = msg & " successfully processed, but the following errors occurred: " & vbCrLf & vbCrLf
                Else
                    msg = msg & "Error retrieving symbol information" + vbCrLf + vbCrLf
                End If
                If sErrorList.Length > 500 Then
                    msg = msg & sErrorList.Substring(0, 500) & " ..."
                Else
                    msg = msg & sErrorList
                End If
                DialogMgr.Instance().ErrorBox("Symbols Retrieved", msg)
            End If
            ExecutePriceManagerRequests = True
        Catch ex As Exception
            DialogMgr.Instance().ErrorBox("Error Retrieving Symbol Info", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Appends a line stamped with the general date and time to SymbolList.log, creating the log
    ''' directory if needed. FreeFile supplies an unused file number. Every failure is swallowed, so
    ''' logging can never interrupt the caller.
    ''' </summary>
    Private Sub WriteDebugLog(ByVal sErrorDesc As String)
        Try
            Dim iFreeFile As Integer = FreeFile()
            If Not Directory.Exists(dspDirectoryMapper.Instance().LogDir) Then Directory.CreateDirectory(dspDirectoryMapper.Instance().LogDir)
            FileOpen(iFreeFile, IO.Path.Combine(dspDirectoryMapper.Instance().LogDir, "SymbolList.log"), OpenMode.Append)
            PrintLine(iFreeFile, Format(Now, "G") & "  " & sErrorDesc)
            FileClose(iFreeFile)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One dspInstrument is reused for all rows. A failure on one row is recorded and the loop
    ''' moves on, so a single bad symbol does not stop the rest.
    ''' </summary>
    Private Function saveInstruments(ByRef sErrorList As String) As Integer
        Dim successCount As Integer = 0
        sErrorList = ""

        Dim dspInst As dspInstrument = New dspInstrument()
        For Each dr As DataRow In requests.Tables(0).Rows
            If CInt(dr("ErrorCode")) = 0 Then
                Try
                    dspInst.ProcessSymbolManagerRecord(dr)
                    successCount = successCount + 1
                Catch ex As Exception
                    ' Each error entry has the form "SYMBOL - message" followed by a CRLF, and it
                    ' is also written to PexErrorLog.
                    sErrorList = sErrorList & dr("Symbol") & " - " & ex.Message & vbCrLf
                    PexErrorLog.Write("Error Saving Instruments (" & dr("Symbol") & ") " & ex.Message)

                End Try
            Else
                sErrorList = sErrorList & dr("Symbol") & " - " & dr("ErrorMessage") & vbCrLf
                PexErrorLog.Write("Error Saving Instruments (" & dr("Symbol") & ") " & dr("ErrorMessage"))
            End If
        Next
        Return successCount
    End Function
    ''' <summary>
    ''' Saves each master row, then removes queued requests with the same Name and PriceSourceID so
    ''' those symbols are not processed again.
    ''' </summary>
    Private Sub saveSymbolMasterInstruments(ByVal masterDS As DataSet)
        Dim dspInst As dspInstrument = New dspInstrument()
        For Each dr As DataRow In masterDS.Tables(0).Rows
            dspInst.ProcessSymbolMasterRecord(dr)
            Dim symName As String = dr("Name")
            Dim priceSourceID As Integer = dr("PriceSourceID")
            'Delete the symbol to be supported by all PriceSource
            Dim foundRows() As DataRow = requests.Tables(0).Select("Symbol='" & Replace(symName, "'", "''") & "' AND PriceSource=" & priceSourceID.ToString)
            For Each foundRow As DataRow In foundRows
                ' Removal is safe inside this loop because it iterates the foundRows array, not
                ' the table's Rows collection.
                requests.Tables(0).Rows.Remove(foundRow)
            Next
        Next
    End Sub

End Class
