Imports pmInterface.Config
Imports pmStruct.pmData
Imports System.Data.SqlServerCe

Public Class dspConfig
    Inherits dspBase
    ''' <summary>
    ''' Backs only DetailName; no other member here reads or writes this record.
    ''' </summary>
    Dim CurrentRecord As New ConfigRecord
#Region "class variables"
  
    ''' <summary>
    ''' Set once by the shared constructor from the registry and exposed read-only through
    ''' IsAutomatedTestingAuthorized.
    ''' </summary>
    Private Shared s_IsEnabledAutomatedTesing As Boolean = False

#End Region

#Region "Base class override properties and methods"

    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Config"
        End Get
    End Property

    Public Overrides Function PrettyType(Optional plural As Boolean = False) As String
        Return pmResources.Properties.Resources.DISPLAY_COMPONENT_TYPE_CONFIG
    End Function

    Public Overrides Property DetailId() As Integer
        Get
            ' Settings are addressed by key, not by numeric id, so the id is always 0 and
            ' assignments are ignored.
            Return 0
        End Get
        Set(value As Integer)
            'nop
        End Set
    End Property

    Public Overrides Property DetailName() As String
        Get
            Return CurrentRecord.Name
        End Get
        Set(value As String)
            CurrentRecord.Name = value
        End Set
    End Property

    Public Function GetMultipleInfoValues(theNames As IEnumerable(Of String)) As IDictionary(Of String, String)
        Dim sqlText As New System.Text.StringBuilder("SELECT ConfigKey, ConfigValue FROM Config Where ConfigKey In (", 128)
        Dim rtn As New Dictionary(Of String, String)(64)
        Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                             Dim value As String = GetDBString(reader, "ConfigValue")
                             Dim configKey As String = GetDBString(reader, "ConfigKey")
                             ' Indexer assignment rather than Add, so a key returned twice
                             ' overwrites instead of throwing.
                             rtn(configKey) = value
                             Return True
                         End Function

        Using cmd As New SqlCeCommand()
            Dim index As Integer = 0
            For Each oneName As String In theNames
                If index > 0 Then sqlText.Append(",")
                Dim paramName As String = "@ConfKey" & index.ToString()
                sqlText.Append(paramName)
                ' A Nothing name is sent as an empty string so the parameter always has a value.
                cmd.Parameters.AddWithValue(paramName, If(oneName, String.Empty))
                index += 1
            Next
            ' With no names the list would be "IN ()", which is invalid SQL; "IN ('')" keeps the
            ' statement valid and matches only a row whose key is empty, so the result is normally
            ' empty.
            If index = 0 Then sqlText.Append("''")
            sqlText.Append(")")
            cmd.CommandText = sqlText.ToString()
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(cmd, readAction)
        End Using

        For Each oneName As String In theNames
            ' A stored row always wins over the default, so the default is used only for keys
            ' absent from the table.
            If Not rtn.ContainsKey(oneName) Then
                Dim defaultValue As String = GetDefaultConfigValue(oneName)
                rtn.Add(oneName, defaultValue)
            End If
        Next
        Return rtn
    End Function

    ''' <summary>
    ''' Returns the stored string for one key, or its default when no row exists. bNoDefaults starts
    ''' True before the query and is cleared by the callback when a row is read; the callback
    ''' returns False because one row is enough. A query error is logged and rethrown, so no default
    ''' is substituted on failure.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Dim qrConfigQuery As String = String.Empty
        Dim sValue As String = String.Empty
        Dim bNoDefaults As Boolean = False
        Try

            qrConfigQuery = "SELECT ConfigValue FROM Config Where ConfigKey=@ConfKey"
            bNoDefaults = True
            Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                 sValue = GetDBString(reader, "ConfigValue")
                                 bNoDefaults = False
                                 Return False
                             End Function

            Using cmd As New SqlCeCommand(qrConfigQuery)
                cmd.Parameters.AddWithValue("@ConfKey", If(sColumn, String.Empty))
                Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(cmd, readAction)
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error While Reading config " & sColumn)
            Throw
        End Try
        ' Example: "MaxBarsReferenced" with no row gives "50"; with a stored row "100" gives
        ' "100".
        If bNoDefaults = True Then sValue = GetDefaultConfigValue(sColumn)
        Return sValue
    End Function


    ''' <summary>
    ''' Keys not listed here return an empty string. Several defaults come from teldeviaCustomization, so
    ''' they follow that instance rather than being fixed here. A key renamed here must also be
    ''' renamed wherever it is read or filtered.
    ''' </summary>
    Private Function GetDefaultConfigValue(ByVal sColumn As String) As String
        ' If sColumn not found in config table, use teldeviaCustomization to set the value
        Dim sRtnStr As String = String.Empty
        ' Every default is returned as a string in the same form as stored values, with booleans
        ' as "True"/"False" and numbers as text; the teldeviaCustomization entries are read on
        ' each call.
        Select Case sColumn
            Case "SharpeRatioPeriod" : sRtnStr = "Monthly"
            Case "SharpeRiskFreeInterest" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultInterestRate)
            Case "BreakThroughLimit" : sRtnStr = "False"
            Case "ForceReversal" : sRtnStr = "False"
            Case "DisableTrades" : sRtnStr = "False"
            Case "LimitOrderFillType" : sRtnStr = "1"
            Case "LimitOrderFillReqTrades" : sRtnStr = "5"
            Case "LimitOrderFillReqShares" : sRtnStr = "500"
            Case "MarketOrderFillAmt" : sRtnStr = "0"
            Case "NoMarketOrderFillOutsideBar" : sRtnStr = "False"
            Case "IntraBarOptimization" : sRtnStr = "True"
            Case "EnableLookInsideBar" : sRtnStr = "False"
            Case "LookInsideBarInterval" : sRtnStr = "LookInsideBarMinute"
            Case "LookInsideBarTickCount" : sRtnStr = "1"
            Case "LookInsideBarMinuteCount" : sRtnStr = "1"
            Case "LookInsideBarSecondCount" : sRtnStr = "1"
            Case "MaxBarsReferenced" : sRtnStr = "50"
            Case "PosLimAllowPyramid" : sRtnStr = "False"
            Case "PosLimMaxOrders" : sRtnStr = "50"
            Case "PosLimPyramidType" : sRtnStr = "2"
            Case "EnablePortfolioObjects" : sRtnStr = "True"
            Case "DefaultDollarsPerTradeFutures" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultDollarsPerTradeFuture)
            Case "DefaultDollarsPerTradeShares" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultDollarsPerTradeEquities)
            Case "DefaultDollarsPerTradeForex" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultDollarsPerTradeForex)
            Case "DefaultQtyCurrency" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultQuantityForex)
            Case "DefaultQtyStocks" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultQuantityEquities)
            Case "DefaultQtyFutures" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultQuantityFuture)
            Case "RoundedQtyStocks" : sRtnStr = "100"
            Case "RoundedQtyCurrency" : sRtnStr = "100"
            Case "RoundedQtyFutures" : sRtnStr = "1"
            Case "MinimumQtyStocks" : sRtnStr = "100"
            Case "MinimumQtyUnits" : sRtnStr = "100000"
            Case "MinimumQtyFutures" : sRtnStr = "1"
            ' These three cases return directly instead of setting sRtnStr; the caller gets the
            ' same result either way.
            Case "PosLimMaxShares" : Return "50000"
            Case "PosLimMaxContracts" : Return "50000"
            Case "PosLimMaxUnits" : Return "10000000"
            Case "ShowMoneyManagement" : sRtnStr = "True"
            Case "ShowConstraint" : sRtnStr = "True"
            Case "PeriodsToDisplay" : sRtnStr = "5000"
            Case "PeriodsToPrint" : sRtnStr = "50"
            Case "InitialCapital" : sRtnStr = Convert.ToString(teldeviaCustomization.Instance().DefaultInitialCapital)
            Case "PriceBarBufferSize" : sRtnStr = "200"
            Case "OrderQtyTypeStocks" : sRtnStr = "1"
            Case "OrderQtyTypeFutures" : sRtnStr = "1"
            Case "OrderQtyTypeCurrency" : sRtnStr = "1"
            Case "ErrorReportEmail" : sRtnStr = "errorreport@vendor.example"
            Case "AutoPurgePeriod" : sRtnStr = "30"
            Case "CommissionSlippageMaxDec" : sRtnStr = "2"
            Case "SymbolRefreshDate" : sRtnStr = "0"
            Case Else : Return String.Empty
        End Select
        Return sRtnStr
    End Function

    ''' <summary>
    ''' Inserts one key/value row and returns True only when the insert reports at least one
    ''' affected row. Any exception is logged and turned into False, so callers such as SetInfoValue
    ''' see a failed insert only as a False result. Key and value parameters are limited to 50 and
    ''' 200 characters.
    ''' </summary>
    Public Function CreateInfoValue(ByVal sColumn As String, ByVal sValue As String) As Boolean
        Dim bRtn As Boolean = False
        Try
            Const qtCommand As String = "Insert into Config ( ConfigKey, ConfigValue) Values (@ConfKey,@ConfVal)"
            Using command As New SqlCeCommand(qtCommand)
                command.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50).Value = sColumn
                command.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200).Value = sValue

                bRtn = Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(command) > 0
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.WriteArgs("dspConfig.CreateIntoValue has failed to execute SQL: Insert * Values(", sColumn, ", ", sValue)
            bRtn = False
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' Upserts one setting: the update runs first, and if it affects no rows or throws,
    ''' CreateInfoValue inserts the key. The result is True when either step wrote a row. The value
    ''' is converted with Convert.ToString, which turns Nothing into an empty string.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Dim bRtn As Boolean = False
        Try
            Dim qrConfigCommand As String = "Update Config Set ConfigValue=@ConfVal WHERE ConfigKey=@ConfKey"
            Using cmd As New SqlCeCommand(qrConfigCommand, Connection)
                cmd.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50).Value = sColumn
                cmd.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200).Value = Convert.ToString(sValue)
                cmd.CommandType = CommandType.Text
                bRtn = Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd) > 0
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.WriteArgs("dspConfig.SetIntoValue has failed to execute SQL: Update * Set ConfigValue=", sColumn, " WHERE ConfigKey= ", sValue)
            bRtn = False
        End Try
        ' Update must come before insert so an existing key is changed in place rather than
        ' inserted again.
        If bRtn = False Then bRtn = CreateInfoValue(sColumn, sValue)
        Return bRtn
    End Function

    ''' <summary>
    ''' Upserts many settings and returns how many were written. One update command is reused with
    ''' new parameter values per entry; when it changes no row, a separate insert runs for that key.
    ''' Example: {"A":1,"B":2} where only A exists gives update A (1 row), update B (0 rows) then
    ''' insert B (1 row), returning 2. An exception stops the loop, is logged and not rethrown, and
    ''' the count so far is returned.
    ''' </summary>
    Public Function SaveMultipleInfoValues(theValues As IDictionary(Of String, Object)) As Integer
        Dim rtn As Integer = 0
        Try
            Const qrConfigCommand As String = "Update Config Set ConfigValue=@ConfVal WHERE ConfigKey=@ConfKey"
            Using cmd As New SqlCeCommand(qrConfigCommand)
                cmd.CommandType = CommandType.Text
                ' Parameters are declared once with their types and sizes; only their values
                ' change inside the loop.
                cmd.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50).Value = String.Empty
                cmd.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200).Value = String.Empty
                For Each oneConfig In theValues
                    cmd.Parameters("@ConfKey").Value = oneConfig.Key
                    cmd.Parameters("@ConfVal").Value = Convert.ToString(oneConfig.Value)
                    If (Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd) <> 0) Then
                        rtn += 1
                    Else
                        Const qtCommand As String = "Insert into Config ( ConfigKey, ConfigValue) Values (@ConfKey,@ConfVal)"
                        Using command As New SqlCeCommand(qtCommand)
                            command.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50).Value = oneConfig.Key
                            command.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200).Value = Convert.ToString(oneConfig.Value)
                            If Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(command) > 0 Then rtn += 1
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.WriteArgs("dspConfig.UpdateConfig has failed to execute SQL")
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' The Config source has no record to load or initialize, so this and the following overrides
    ''' have empty bodies.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)
    End Sub

    ''' <summary>
    ''' No Return statement, so Visual Basic returns False.
    ''' </summary>
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean
    End Function

    Public Overrides Sub InitializeCurrentRecord()
    End Sub

    Public Overrides Sub CheckNameForDupe(ByVal sName As String)
    End Sub

    ''' <summary>
    ''' No Return statement, so Visual Basic returns Nothing.
    ''' </summary>
    Public Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet
    End Function

    ''' <summary>
    ''' Lists the whole Config table sorted by key; the id argument is not used.
    ''' </summary>
    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        Return ConfigList()
    End Function

    ''' <summary>
    ''' Counted by ConfigCount from config_Parameters, not from the Config table that DetailList
    ''' returns.
    ''' </summary>
    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Return ConfigCount()
        End Get
    End Property

    ''' <summary>
    ''' True when a config_Parameters row has the given id; the callback stops after the first row.
    ''' Query errors are logged and rethrown rather than reported as False.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim retval As Boolean = False
        Dim sSql As String = "SELECT ID from config_Parameters Where id = " & Convert.ToString(id)
        Try
            Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                 retval = True
                                 Return False
                             End Function

            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sSql, readAction)
        
        Catch ex As Exception
            pmError.PexErrorLog.WriteArgs("dspConfig.DetailExists failed to execute sql: ", sSql)
            Throw
        End Try
        Return retval
    End Function

    Public Overrides Property Description() As String
        Get
            Return String.Empty
        End Get
        Set(value As String)
            'nop
        End Set
    End Property

#End Region

#Region "Group Object Save and Restore"
    ''' <summary>
    ''' Builds a fixed in-memory list of bar compression units with localized names. Id identifies
    ''' the unit, and DisplayOrder gives the display sequence Ticks 0, Seconds 1, Minutes 2, Daily
    ''' 3, Weekly 4, Monthly 5, so Seconds (Id 6) sorts between Ticks and Minutes. Columns are added
    ''' without a type, so all three are String columns.
    ''' </summary>
    Public Function CompressionList() As DataSet
        Dim myData As New DataTable("CompressionListTable")
        myData.Columns.Add("Id")
        myData.Columns.Add("Name")
        myData.Columns.Add("DisplayOrder")
        myData.Rows.Add(1, pmResources.Properties.Resources.GENERIC_UNITS_TICKS.Trim(), 0)
        myData.Rows.Add(2, pmResources.Properties.Resources.GENERIC_UNITS_MINUTES.Trim(), 2)
        myData.Rows.Add(3, pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_DAILY.Trim(), 3)
        myData.Rows.Add(4, pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_WEEKLY.Trim(), 4)
        myData.Rows.Add(5, pmResources.Properties.Resources.GENERIC_UNITS_COMPRESSION_MONTHLY.Trim(), 5)
        myData.Rows.Add(6, pmResources.Properties.Resources.GENERIC_UNITS_SECONDS.Trim(), 1)

        Dim ds As New DataSet("CompressionListDS")
        ds.Tables.Add(myData)
        Return ds
    End Function

    ''' <summary>
    ''' Returns every Config row ordered by key in a table named "Config"; errors are logged and
    ''' rethrown.
    ''' </summary>
    Private Function ConfigList() As DataSet
        Dim conn As SqlCeConnection = Connection
        Try
            Const sql As String = "SELECT * FROM Config Order by ConfigKey"
            Return Data.DatabasePool.Instance("pmDB.sdf").ExecuteDataSet(sql, "Config")
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspConfig.ConfigList threw an exception: " & ex.Message)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the single count row; i stays 0 if no row comes back. Errors are logged and rethrown.
    ''' </summary>
    Private Function ConfigCount() As Integer
        Dim i As Integer = 0
        Dim conn As SqlCeConnection = Connection
        Dim l_cmd As New SqlCeCommand()

        Try
            Const sql As String = "SELECT Count([ID]) as DetailCount From config_Parameters"
            Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                 i = GetDBInteger(reader, "DetailCount")
                                 Return False
                             End Function
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql, readAction)
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspConfig.ConfigCount threw an exception: " & ex.Message)
            Throw
        End Try
        Return i
    End Function

    ''' <summary>
    ''' Product ids 2 and 4 are limited to price source 1 whatever enabledOnly says; other products
    ''' get every source or only enabled ones. Example: iProductID=3 with enabledOnly=True gives
    ''' "SELECT * From PriceSources  WHERE SourceEnabled=1  Order By PriceSourceID".
    ''' </summary>
    Public Function GetPriceSources(ByVal iProductID As Integer, Optional ByVal enabledOnly As Boolean = True) As DataSet
        Dim conn As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand()

        Dim sql As String = "SELECT * From PriceSources "
        If (iProductID = 2 Or iProductID = 4) Then
            sql = sql & " WHERE PriceSourceID=" & 1.ToString()
        Else
            If enabledOnly Then sql = sql + " WHERE SourceEnabled=1 "
        End If
        sql = sql + " Order By PriceSourceID"

        Try
            Return Data.DatabasePool.Instance("pmDB.sdf").ExecuteDataSet(sql, "PriceSources")
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspConfig.GetPriceSources threw an exception: " & ex.Message)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Maps the first CommissionSlippage row for the category and stops; returns Nothing when the
    ''' category has no row.
    ''' </summary>
    Public Function CommissionSlippageForAssetClass(ByVal iAssetClass As Integer) As InstrumentCommissionSlippageDefaultRecord1
        Dim conn As SqlCeConnection = Connection
        Dim valid As InstrumentCommissionSlippageDefaultRecord1 = Nothing
        Dim l_cmd As New SqlCeCommand()
        Try
            Dim sql As String = "SELECT * FROM CommissionSlippage Where CSCategory=" & iAssetClass.ToString
            Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                 valid = GetCommissionSlippageRecord(reader)
                                 Return False
                             End Function

            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql, readAction)
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspConfig.CommissionSlippageForAssetClass threw an exception: " & ex.Message)
            Throw
        End Try
        Return valid
    End Function

    ''' <summary>
    ''' Opens the base Connection around the call to the overload below and always closes and
    ''' disposes it in Finally, even when that call throws.
    ''' </summary>
    Public Function GetCurrentStrategyGroupConfigList(Optional ByRef sgID As System.Int32 = -1, Optional ByRef iSGAssetClass As System.Int32 = -1) As System.Collections.Generic.Dictionary(Of String, String)
        Dim conn As SqlCeConnection = Connection
        Dim rtn As New Dictionary(Of String, String)

        Try
            conn.Open()
            rtn = GetCurrentStrategyGroupConfigList(conn, sgID, iSGAssetClass)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Merges strategy-group settings over global ones. Group rows are loaded first (only when sgID
    ''' &gt; 0), then Config rows that pass IsStrategyGroupConfigValue are added only if the key is
    ''' not already present, so group values win. Example: group PosLimMaxOrders=10 with Config
    ''' PosLimMaxOrders=50 and MaxBarsReferenced=50 gives {PosLimMaxOrders:10,
    ''' MaxBarsReferenced:50}. Keys missing from both tables are not defaulted, and rows with an
    ''' empty key or value are skipped.
    ''' </summary>
    Public Function GetCurrentStrategyGroupConfigList(ByRef conn As SqlCeConnection, Optional ByRef sgID As System.Int32 = -1, Optional ByVal iSGAssetClass As System.Int32 = -1) As System.Collections.Generic.Dictionary(Of String, String)
        Dim rtn As New Dictionary(Of String, String)

        ' First load strategy group defaults, if any
        Try
            If sgID > 0 Then
                Dim sql As String = _
                "SELECT * FROM StrategyGroup_Config Where StrategyGroupID =" & Convert.ToString(sgID)
                Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                     Dim configKey As String = GetDBString(reader, "ConfigKey")
                                     Dim value As String = GetDBString(reader, "ConfigValue")
                                     If Not String.IsNullOrEmpty(configKey) AndAlso Not String.IsNullOrEmpty(value) Then
                                         ' Add throws if the same key appears twice in the group's
                                         ' rows; the exception is logged and rethrown below.
                                         rtn.Add(configKey, value)
                                     End If
                                     Return True
                                 End Function
                Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql, readAction)
            End If

            ' Next get all config parameters
            Dim sql2 As String = "SELECT * FROM Config"
            Dim readAction2 = Function(ByVal reader As IDataReader) As Boolean
                                  Dim configKey As String = GetDBString(reader, "ConfigKey")
                                  Dim value As String = GetDBString(reader, "ConfigValue")
                                  If Not String.IsNullOrEmpty(configKey) AndAlso Not String.IsNullOrEmpty(value) Then
                                      ' The ContainsKey test is what gives group values priority;
                                      ' without it Add would throw on keys present in both tables.
                                      If IsStrategyGroupConfigValue(configKey, iSGAssetClass) AndAlso Not rtn.ContainsKey(configKey) Then
                                          rtn.Add(configKey, value)
                                      End If
                                  End If
                                  Return True
                              End Function
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql2, readAction2)
        Catch ex As Exception
            pmError.PexErrorLog.Write("dspConfig.GetCurrentStrategyGroupConfigList threw an exception: " & ex.Message)
            Throw
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Decides which global keys belong in a strategy-group list. Position-limit, look-inside-bar
    ''' and MaxBarsReferenced keys always qualify. Quantity keys qualify only when iSGAssetClass is
    ''' -1 (no class given) or matches their asset class. Example: with the forex class,
    ''' DefaultQtyCurrency qualifies and DefaultQtyStocks does not. Keys are matched as whole
    ''' strings, so "PosLimMax" does not match "PosLimMaxShares".
    ''' </summary>
    Private Function IsStrategyGroupConfigValue(ByRef sKey As String, ByRef iSGAssetClass As System.Int32) As Boolean
        'This code has been added to populate the Position Limit Values for each asset class.
        Select Case sKey
            Case "PosLimAllowPyramid", "PosLimMaxOrders", "PosLimPyramidType", "PosLimMax", "EnableLookInsideBar"
                Return True
            Case "LookInsideBarInterval", "LookInsideBarTickCount", "LookInsideBarSecondCount", "LookInsideBarMinuteCount", "MaxBarsReferenced"
                Return True
            Case "OrderQtyTypeStocks", "DefaultQtyStocks", "RoundedQtyStocks", "MinimumQtyStocks"
                If iSGAssetClass = -1 Or iSGAssetClass = pmIF.iASSET_CLASS_STOCKS Then
                    Return True
                Else
                    Return False
                End If
            Case "OrderQtyTypeCurrency", "DefaultQtyCurrency", "RoundedQtyCurrency", "MinimumQtyUnits"
                If iSGAssetClass = -1 Or iSGAssetClass = pmIF.iASSET_CLASS_FOREX Then
                    Return True
                Else
                    Return False
                End If
            Case "OrderQtyTypeFutures", "DefaultQtyFutures", "RoundedQtyFutures", "MinimumQtyFutures"
                If iSGAssetClass = -1 Or iSGAssetClass = pmIF.iASSET_CLASS_FUTURES Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns the unfiltered, unsorted default view of the group's rows; exceptions are not caught
    ''' here.
    ''' </summary>
    Public Function GetStrategyGroupConfigView(ByRef theStrategyGroupID As Integer) As DataView
        Dim conn As SqlCeConnection = Connection
        Dim tbl As DataTable
        Dim sql As String = "SELECT * FROM StrategyGroup_Config Where StrategyGroupID =" & Convert.ToString(theStrategyGroupID)
        tbl = Data.DatabasePool.Instance("pmDB.sdf").ExecuteDataSet(sql, String.Empty).Tables(0)
        Dim dv As DataView = tbl.DefaultView
        Return dv
    End Function

    ''' <summary>
    ''' Returns only the group's own rows, with no fallback to Config and no defaults. Rows with an
    ''' empty key or value are left out, and a repeated key makes Add throw, which is logged and
    ''' rethrown.
    ''' </summary>
    Public Function GetStrategyGroupConfigList(ByRef sgID As System.Int32) As Dictionary(Of String, String)
        Dim rtn As New Dictionary(Of String, String)

        Dim sql As String = _
        "SELECT * FROM StrategyGroup_Config Where StrategyGroupID =" & Convert.ToString(sgID)

        Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                             Dim configKey As String = GetDBString(reader, "ConfigKey")
                             Dim value As String = GetDBString(reader, "ConfigValue")
                             If Not String.IsNullOrEmpty(configKey) AndAlso Not String.IsNullOrEmpty(value) Then
                                 rtn.Add(configKey, value)
                             End If
                             Return True
                         End Function

        Try
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql, readAction)
            Return rtn
        Catch ex As Exception
            pmError.PexErrorLog.Write("GetStrategyGroupConfigList - Sql Execution Error: " & ex.Message)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces a group's settings: all its rows are deleted, then one row is inserted per entry,
    ''' so keys missing from sgValues are removed. One insert command is reused with new parameter
    ''' values. Empty values are written as given, although the list readers skip them. Errors are
    ''' logged and rethrown.
    ''' </summary>
    Public Function SaveStrategyGroupConfigList(ByRef sgID As System.Int32, sgValues As Dictionary(Of String, String)) As Boolean
        Dim rtn As Boolean = False
        Dim cmd As SqlCeCommand = Nothing
        Try
            'Delete the old records if any
            Dim sql As String = "Delete from StrategyGroup_Config Where StrategyGroupID =" & sgID.ToString
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sql)
            'Insert the current records
            sql = "Insert into StrategyGroup_Config (StrategyGroupID, ConfigKey, ConfigValue) Values (@StrategyGroupID,@ConfKey,@ConfVal)"
            cmd = New SqlCeCommand(sql)
            cmd.Parameters.Add("@StrategyGroupID", SqlDbType.Int)
            cmd.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50)
            cmd.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200)
            cmd.CommandType = CommandType.Text
            For Each item In sgValues
                cmd.Parameters("@StrategyGroupID").Value = sgID
                cmd.Parameters("@ConfKey").Value = item.Key
                cmd.Parameters("@ConfVal").Value = item.Value
                Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
            Next
            rtn = True
        Catch ex As Exception
            pmError.PexErrorLog.Write("SaveStrategyGroupConfigList - Sql Execution Error: " & ex.Message)
            Throw
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Maps the current reader row; CSDescription becomes CSCategoryName and the integer
    ''' CommissionMethod is cast to enumCommissionMethod.
    ''' </summary>
    Private Function GetCommissionSlippageRecord(rdr As IDataReader) As InstrumentCommissionSlippageDefaultRecord1
        Dim myRecord As New InstrumentCommissionSlippageDefaultRecord1
        myRecord.CSCategory = GetDBInteger(rdr, "CSCategory")
        myRecord.CSCategoryName = GetDBString(rdr, "CSDescription")
        myRecord.CommissionCalculationMethod = CType(GetDBInteger(rdr, "CommissionMethod"), enumCommissionMethod)
        myRecord.CommissionAmount = GetDBDouble(rdr, "CommissionAmount")
        myRecord.CommissionPercent = GetDBDouble(rdr, "CommissionPercent")
        myRecord.SlippageContractAmount = GetDBDouble(rdr, "SlippageContractAmount")
        myRecord.SlippageTradeAmount = GetDBDouble(rdr, "SlippageTradeAmount")
        Return myRecord
    End Function

    ''' <summary>
    ''' Updates existing CommissionSlippage rows matched by CSCategory; there is no insert, so a
    ''' category without a row stays absent. The parameters are declared once and refilled for each
    ''' array element. Errors are logged and rethrown.
    ''' </summary>
    Public Sub SaveCommissionSlippage(cs() As InstrumentCommissionSlippageDefaultRecord1)
        Dim conn As SqlCeConnection = Connection
        Dim cmd As New SqlCeCommand
        Try
            Dim sql As String = "Update CommissionSlippage Set CommissionMethod=@CommissionMethod,CommissionAmount=@CommissionAmount,CommissionPercent=@CommissionPercent,"
            sql += "SlippageContractAmount=@SlippageContractAmount,SlippageTradeAmount=@SlippageTradeAmount Where CSCategory=@CSCategory"
            cmd = New SqlCeCommand(sql)
            cmd.Parameters.Add("@CommissionMethod", SqlDbType.Int)
            cmd.Parameters.Add("@CommissionAmount", SqlDbType.Float)
            cmd.Parameters.Add("@CommissionPercent", SqlDbType.Float)
            cmd.Parameters.Add("@SlippageContractAmount", SqlDbType.Float)
            cmd.Parameters.Add("@SlippageTradeAmount", SqlDbType.Float)
            cmd.Parameters.Add("@CSCategory", SqlDbType.Int)
            cmd.CommandType = CommandType.Text
            For LoopItem As Integer = 0 To cs.Length - 1
                cmd.Parameters("@CommissionMethod").Value = cs(LoopItem).CommissionCalculationMethod
                cmd.Parameters("@CommissionAmount").Value = cs(LoopItem).CommissionAmount
                cmd.Parameters("@CommissionPercent").Value = cs(LoopItem).CommissionPercent
                cmd.Parameters("@SlippageContractAmount").Value = cs(LoopItem).SlippageContractAmount
                cmd.Parameters("@SlippageTradeAmount").Value = cs(LoopItem).SlippageTradeAmount
                cmd.Parameters("@CSCategory").Value = cs(LoopItem).CSCategory
                Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
            Next
        Catch ex As Exception
            pmError.PexErrorLog.Write("SaveCommissionSlippage - Sql Execution Error: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when MarginSettings is empty, otherwise a record built from the first row.
    ''' Defaults 50/50/20 are set before reading, and the reads run in order inside a swallowed Try,
    ''' so a failing column keeps its default and all later columns too. Example: if
    ''' MajorCurrencyMargin cannot be read, EquitiesMarginPercent comes from the row and both
    ''' currency margins stay at 50 and 20.
    ''' </summary>
    Public Function MarginSettings() As MarginSettingsRecord
        Dim rtn As MarginSettingsRecord = Nothing
        Try
            Dim sql As String = "SELECT * FROM MarginSettings "
            Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                 rtn = New MarginSettingsRecord
                                 rtn.EquitiesMarginPercent = 50
                                 rtn.MajorCurrencyMargin = 50
                                 rtn.MinorCurrencyMargin = 20
                                 Try
                                     rtn.EquitiesMarginPercent = GetDBDouble(reader, "EquitiesMarginPercent")
                                     rtn.MajorCurrencyMargin = GetDBDouble(reader, "MajorCurrencyMargin")
                                     rtn.MinorCurrencyMargin = GetDBDouble(reader, "MinorCurrencyMargin")
                                 Catch
                                 End Try
                                 Return False
                             End Function

            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql, readAction)
        Catch ex As Exception
            pmError.PexErrorLog.Write("MarginSettings - Sql Execution Error: " & ex.Message)
            Throw
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Deletes every row and inserts one, so the table holds a single row, the one MarginSettings
    ''' reads. Errors are logged and rethrown.
    ''' </summary>
    Public Function SaveMarginSettings(ms As MarginSettingsRecord) As Boolean
        Dim rtn As Boolean = False
        Try
            'Delete the old records
            Dim sql As String = "Delete from MarginSettings"
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql(sql)
            'Insert the current record
            Dim cmd As New SqlCeCommand()
            sql = "INSERT INTO MarginSettings (EquitiesMarginPercent,MajorCurrencyMargin,MinorCurrencyMargin) VALUES ("
            sql += "@EquitiesMarginPercent,@MajorCurrencyMargin,@MinorCurrencyMargin)"
            cmd = New SqlCeCommand(sql)
            cmd.Parameters.Add("@EquitiesMarginPercent", SqlDbType.Float)
            cmd.Parameters.Add("@MajorCurrencyMargin", SqlDbType.Float)
            cmd.Parameters.Add("@MinorCurrencyMargin", SqlDbType.Float)
            cmd.Parameters("@EquitiesMarginPercent").Value = ms.EquitiesMarginPercent
            cmd.Parameters("@MajorCurrencyMargin").Value = ms.MajorCurrencyMargin
            cmd.Parameters("@MinorCurrencyMargin").Value = ms.MinorCurrencyMargin
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
            rtn = True
        Catch ex As Exception
            pmError.PexErrorLog.Write("SaveMarginSettings - Sql Execution Error: " & ex.Message)
            Throw
        End Try
        Return rtn
    End Function

#End Region

#Region "Symbol Root Info Select/Update"


    ''' <summary>
    ''' Builds a typed table of all symbol roots ordered by root. DisplayMargin joins the currency
    ''' symbol with the margin rounded to a whole number and formatted with group separators.
    ''' Example: "$" and 12345.6 gives "$12,346", with the separator following the current culture.
    ''' Modified falls back to Date.MinValue when DateModified is not available.
    ''' </summary>
    Public Shared Function SymbolRootMarginList() As DataSet
        Try
            Dim myRow As DataRow = Nothing
            Dim myData As New DataSet
            Dim myTable As New DataTable("SymbolRoots")
            myTable.Columns.Add("SymbolRoot", GetType(String))
            myTable.Columns.Add("MarginPerContract", GetType(Double))
            myTable.Columns.Add("StandardRoot", GetType(Boolean))
            myTable.Columns.Add("CurrencySymbol", GetType(String))
            myTable.Columns.Add("Description", GetType(String))
            myTable.Columns.Add("DisplayMargin", GetType(String))
            myTable.Columns.Add("Modified", GetType(Date))
            Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                 myRow = myTable.NewRow
                                 myRow("SymbolRoot") = GetDBString(reader, "SymbolRoot")
                                 myRow("MarginPerContract") = GetDBDouble(reader, "MarginPerContract")
                                 myRow("StandardRoot") = GetDBBit(reader, "StandardRoot")
                                 myRow("CurrencySymbol") = GetDBString(reader, "CurrencySymbol")
                                 myRow("Description") = GetDBString(reader, "Description")
                                 myRow("DisplayMargin") = GetDBString(reader, "CurrencySymbol") & Convert.ToInt32(myRow("MarginPerContract")).ToString("#,##0")
                                 myRow("Modified") = GetDBDate(reader, "DateModified", Date.MinValue)
                                 myTable.Rows.Add(myRow)
                                 Return True
                             End Function

            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader("SELECT * From SymbolRootMargin Order By SymbolRoot", readAction)
            myData.Tables.Add(myTable)
            Return myData
        Catch ex As Exception
            pmError.PexErrorLog.Write("SymbolRootMarginList - Sql Execution Error: " & ex.Message)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Logs the call, then inserts the root only when IsRootMarginExist finds none; an existing
    ''' root returns False without being updated. StandardRoot is stored as Not isUserInput, so
    ''' user-entered roots are non-standard and RemoveSymbolRootMargin can delete them. Any insert
    ''' error is replaced by a generic "Unable to add Symbol Root" exception.
    ''' </summary>
    Public Shared Function AddSymbolRootMargin(ByVal sSymbolRoot As String, ByVal dMargin As Double, ByVal sDescription As String, ByVal sCurrencySymbol As String, Optional ByVal isUserInput As Boolean = False) As Boolean
        Dim rtn As Boolean = False
        'Check if this symbol already exists
        pmError.PexErrorLog.WriteArgs("AddSymbolRootMargin - ", sSymbolRoot, ", ", dMargin, ",", sDescription, ", ", If(isUserInput, "Override", "Auto"))
        If Not IsRootMarginExist(sSymbolRoot) Then
            Try
                'Insert the new symbol record
                Const qrSymbolRootInsert As String = "Insert into SymbolRootMargin (SymbolRoot, MarginPerContract,StandardRoot,Description,CurrencySymbol) Values (@SymbolRoot,@MarginPerContract,@StandardRoot,@Description,@CurrencySymbol)"
                Using cmd As New SqlCeCommand(qrSymbolRootInsert)
                    cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50).Value = sSymbolRoot
                    cmd.Parameters.Add("@MarginPerContract", SqlDbType.Float).Value = dMargin
                    cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 256).Value = sDescription
                    cmd.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 50).Value = sCurrencySymbol
                    cmd.Parameters.Add("@StandardRoot", SqlDbType.Bit).Value = (Not isUserInput)
                    Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
                    rtn = True
                End Using
            Catch ex As Exception
                Throw New Exception("Unable to add Symbol Root")
            End Try

        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Use this method when the source of the current Margin value is from the system default OR the current Margin value
    ''' was entered by the user in a console.
    ''' </summary>
    Public Shared Function SaveSymbolRootMargin(ByVal sSymbolRoot As String, ByVal dMargin As Double, isUserOverride As Boolean) As Boolean

        ' Updates only an existing root: it logs and returns False when the root is missing and
        ' does not insert. StandardRoot is stored as the opposite of isUserOverride, and
        ' DateModified is set to now, which GetSymbolRootMargin uses to decide when an automatic
        ' margin is stale.
        Dim rtn As Boolean = False
        pmError.PexErrorLog.WriteArgs("SaveSymbolRootMargin - ", sSymbolRoot, ", ", Convert.ToString(dMargin), ", ", If(isUserOverride, "Override", "Auto"))
        'Check if this symbol exists
        If IsRootMarginExist(sSymbolRoot) Then
            Try
                Const qrSymbolRootUpdate As String = "Update SymbolRootMargin Set MarginPerContract=@MarginPerContract, StandardRoot=@StandardRoot, DateModified=@Modified WHERE SymbolRoot=@SymbolRoot"
                Using cmd As New SqlCeCommand(qrSymbolRootUpdate)
                    cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50).Value = sSymbolRoot
                    cmd.Parameters.Add("@MarginPerContract", SqlDbType.Float).Value = dMargin
                    cmd.Parameters.Add("@StandardRoot", SqlDbType.Bit).Value = BooleanToDBBit(Not isUserOverride)
                    cmd.Parameters.Add("@Modified", SqlDbType.DateTime).Value = Date.Now
                    Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
                    rtn = True
                End Using
            Catch ex As Exception
                pmError.PexErrorLog.Write("SaveSymbolRootMargin - Sql Execution Error: " & ex.Message)
                Throw
            End Try
        Else
            pmError.PexErrorLog.WriteArgs("SaveSymbolRootMargin - No such symbol ", sSymbolRoot)
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Deletes only non-standard (user-entered) roots. It returns True whenever the command runs,
    ''' even if nothing matched. Errors are logged and rethrown.
    ''' </summary>
    Public Shared Function RemoveSymbolRootMargin(ByVal sSymbolRoot As String) As Boolean
        Dim rtn As Boolean = False
        Try
            pmError.PexErrorLog.WriteArgs("RemoveSymbolRootMargin ", sSymbolRoot)
            Const qrSymbolRootRemove As String = "Delete from SymbolRootMargin WHERE SymbolRoot=@SymbolRoot and StandardRoot=0"
            Using cmd As New SqlCeCommand(qrSymbolRootRemove)
                cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50).Value = sSymbolRoot
                Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
                rtn = True
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("RemoveSymbolRootMargin - Sql Execution Error: " & ex.Message)
            Throw
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' True when at least one row has this root. Any exception returns False, which callers treat
    ''' the same as an absent root.
    ''' </summary>
    Public Shared Function IsRootMarginExist(ByVal theSymbolRoot As String) As Boolean
        Const qrIsRootMarginExists As String = "SELECT count(*) From SymbolRootMargin WHERE SymbolRoot=@SymbolRoot"
        Try
            Using cmd As New SqlCeCommand(qrIsRootMarginExists)
                cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50).Value = theSymbolRoot
                Return 0 < Convert.ToInt32(Data.DatabasePool.Instance("pmDB.sdf").ExecuteScalar(cmd))
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' A root with no record counts as not overridden.
    ''' </summary>
    Public Shared Function IsSymbolRootMarginUserOverride(ByVal sSymbolRoot As String) As Boolean
        Dim marginInfo As MarginRecord = ReadMarginInfo(sSymbolRoot)
        If IsNothing(marginInfo) Then
            Return False
        Else
            Return marginInfo.IsUserOverride
        End If
    End Function

    ''' <summary>
    ''' Returns the stored margin for a root, or throws MissingItemException when there is no
    ''' record. Automatic (non-override) values older than 23 hours are refreshed from the market
    ''' data provider when it reports a margin above 0; the new value is saved as automatic, which
    ''' resets DateModified, and returned. Example: last modified 30 hours ago, provider margin 5000
    ''' returns 5000; provider margin 0 returns the stored value. Refresh errors are swallowed, and
    ''' user overrides are never refreshed.
    ''' </summary>
    Public Shared Function GetSymbolRootMargin(ByVal sSymbolRoot As String) As Double
        Dim marginInfo As MarginRecord = ReadMarginInfo(sSymbolRoot)
        If Not IsNothing(marginInfo) Then
            Dim span As TimeSpan = Date.Now - marginInfo.Modified
            If (Not marginInfo.IsUserOverride) AndAlso span.TotalHours > 23 Then
                Try
                    Dim instr As InstrumentRecord = dspMarketDataProvider.Instance().GetInstrumentRecord(sSymbolRoot)
                    If instr.Margin > 0 Then
                        SaveSymbolRootMargin(sSymbolRoot, instr.Margin, False)
                        Return instr.Margin
                    End If
                Catch
                End Try
            End If
            Return marginInfo.Margin
        Else
            pmError.PexErrorLog.Write("dspConfig.GetSymbolMarginRoot() - No record for " & sSymbolRoot)
            Throw New dspExceptions.MissingItemException(dspExceptions.MissingItemException.MissingItemType.Margin, sSymbolRoot)
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing when the root has no row, otherwise a MarginRecord from the first row, with
    ''' IsUserOverride set to Not StandardRoot. Errors are logged and rethrown.
    ''' </summary>
    Public Shared Function ReadMarginInfo(ByVal theRootSymbol As String) As MarginRecord
        Dim info As MarginRecord = Nothing
        Try
            Using cmd As New SqlCeCommand("SELECT Description, CurrencySymbol, MarginPerContract, StandardRoot, DateModified From SymbolRootMargin WHERE SymbolRoot=@SymbolRoot")
                cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50).Value = theRootSymbol
                Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                     info = New MarginRecord(theRootSymbol, GetDBString(reader, "Description"), GetDBString(reader, "CurrencySymbol"), GetDBDouble(reader, "MarginPerContract"), Not GetDBBit(reader, "StandardRoot"), GetDBDate(reader, "DateModified", Date.MinValue))
                                     Return False
                                 End Function

                Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(cmd, readAction)
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("ReadMarginInfo - Sql Execution Error: " & ex.Message)
            Throw
        End Try
        Return info
    End Function


    ''' <summary>
    ''' Grows the array by one element per row with ReDim Preserve, so three rows give lengths 1, 2,
    ''' 3. With no rows it returns Nothing, not an empty array.
    ''' </summary>
    Public Function CommissionSlippageList() As InstrumentCommissionSlippageDefaultRecord1()
        Dim total As Integer = 0
        Dim myRecords() As InstrumentCommissionSlippageDefaultRecord1 = Nothing

        Try
            Dim sql As String = "SELECT * FROM CommissionSlippage Order By CSCategory"
            Dim readAction = Function(ByVal reader As IDataReader) As Boolean
                                 If total = 0 Then
                                     ReDim myRecords(0)
                                 Else
                                     ReDim Preserve myRecords(total)
                                 End If
                                 myRecords(total) = GetCommissionSlippageRecord(reader)
                                 total += 1
                                 Return True
                             End Function
            Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sql, readAction)
        Catch ex As Exception
            pmError.PexErrorLog.Write("CommissionSlippageList - Sql Execution Error: " & ex.Message)
            Throw
        End Try
        Return myRecords
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Runs once before the first use of the class; any nonzero "AutomatedTesting" registry integer
    ''' enables the flag, and a missing value reads as 0.
    ''' </summary>
    Shared Sub New()
        s_IsEnabledAutomatedTesing = dspTradeStation.GetRegistryInt("AutomatedTesting", 0) <> 0
    End Sub

    Public Shared ReadOnly Property IsAutomatedTestingAuthorized As Boolean
        Get
            Return s_IsEnabledAutomatedTesing
        End Get
    End Property

#End Region


End Class
