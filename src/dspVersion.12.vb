' Schema and reference-data changes for the application's local SQL Server Compact database, one
' private routine per target version in the partial class dspVersion, each sending SQL through
' DatabasePool.Instance.Item(DATABASENAME). Every routine catches its own exceptions and writes
' them to PexErrorLog instead of rethrowing, so a failure part way through leaves earlier
' statements applied and lets the caller go on to the next routine. Several steps depend on
' others: 2.0.179 drops the Execution columns that 2.0.177 adds, and 2.0.190 alters the
' StrategyGroup_ReferenceInstrument table that ConvertRefDataToGroupLevel fills. Margin updates
' reuse one parameterised SqlCeCommand through a helper, while the other steps build literal SQL
' strings.
Option Strict Off
Option Explicit On

Imports System.Text

Imports System.Data.SqlServerCe

Imports pmError
Imports pmError.PexErrorLog
Imports pmMessageBoxes.PexMessageBox
Imports pmDataSetProviders.Data
Imports pmDataSetProviders.dspSystemGroup
Imports pmResources.PexStrings

Partial Public Class dspVersion

#Region " Database Update 2.0.130 ============================================================"
    ''' <summary>
    ''' Copies reference-instrument settings from strategy instances up to the system group that
    ''' owns them. It writes one StrategyGroup_ReferenceInstrument row per DataIndex per group and a
    ''' StrategyGroup_RefInstPerTradingInst row for each per-trading-instrument row of the instance
    ''' that supplied that DataIndex. Within a group, the first instance in sort order to supply a
    ''' DataIndex wins. Example: group 7 has instance 3 with DataIndex 1 (trading instruments A and
    ''' B) and instance 4 with DataIndex 1 and 2. Rows run (3,1,A), (3,1,B), (4,1), (4,2). Group
    ''' rows are written for index 1 from instance 3 and index 2 from instance 4, and per-TI rows
    ''' for A, B and instance 4's index 2.
    ''' </summary>
    Private Sub ConvertRefDataToGroupLevel()

        Dim pSql As String
        Dim oDS As DataSet
        Dim pStrategyInstanceID As Integer
        Dim pSystemGroupID As Integer
        Dim iLastSystemGroupID As Integer
        Dim iLastStrategyInstance As Integer
        Dim iLastDataIndex As Integer
        Dim iLastDataIndexList As List(Of Integer)

        Try
            'get all strategy instances belonging to a SystemGroup with their reference instruments
            'and their respective reference instrument per trading instruments (join from SGRefI with SGRefITI)
            pSql = "SELECT StrategyInstance_RefInstPerTradingInst.TradingInstrumentID, StrategyInstance_RefInstPerTradingInst.ReferenceInstrumentID, "
            pSql += "StrategyInstance_RefInstPerTradingInst.UseDefault, StrategyInstance_ReferenceInstrument.StrategyInstanceId, StrategyInstance_ReferenceInstrument.DataIndex, "
            pSql += "StrategyInstance_ReferenceInstrument.InstrumentID, StrategyInstance_ReferenceInstrument.UseTradingInstrument, "
            pSql += "StrategyInstance_ReferenceInstrument.OverrideDefaultInterval, StrategyInstance_ReferenceInstrument.Compression, "
            pSql += "StrategyInstance_ReferenceInstrument.Minutes, SystemGroup_StrategyInstance.SystemGroupId "
            pSql += "FROM StrategyInstance_ReferenceInstrument INNER JOIN "
            pSql += "SystemGroup_StrategyInstance ON StrategyInstance_ReferenceInstrument.StrategyInstanceId = SystemGroup_StrategyInstance.StrategyInstanceId INNER JOIN "
            pSql += "SystemGroup ON SystemGroup_StrategyInstance.SystemGroupId = SystemGroup.Id LEFT OUTER JOIN "
            pSql += "StrategyInstance_RefInstPerTradingInst ON StrategyInstance_ReferenceInstrument.DataIndex = StrategyInstance_RefInstPerTradingInst.DataIndex AND "
            pSql += "StrategyInstance_ReferenceInstrument.StrategyInstanceId = StrategyInstance_RefInstPerTradingInst.StrategyInstanceId "
            pSql += "ORDER BY SystemGroup_StrategyInstance.SystemGroupId, StrategyInstance_ReferenceInstrument.StrategyInstanceId, StrategyInstance_ReferenceInstrument.DataIndex"
            ' The LEFT OUTER JOIN returns one row per per-trading-instrument entry, or a single
            ' row with NULL trading-instrument columns when a reference instrument has none. The
            ' ORDER BY keeps each group's rows together, sorted by instance and then DataIndex,
            ' and the tracking variables below depend on that order.
            oDS = DatabasePool.Instance.Item(DATABASENAME).ExecuteDataSet(pSql, "RefData")

            'added gatekeepers to avoid re-adding already present information
            'if first strategy falls on undefined instruments and a second strategy belonging to the same system
            'contains the instruments not overwriting them with the bogus Trading to Trading same instrument "default"
            'information (violating the rules of system)

            'sets rules for sorting and will help validate the data copy operation

            iLastSystemGroupID = -1
            ' -1 marks that no instance or DataIndex has been accepted yet in the current group.
            iLastStrategyInstance = -1
            iLastDataIndex = -1
            ' Holds the DataIndex values already written for the current group. It lets a later
            ' strategy instance in the same group skip an index that an earlier instance already
            ' supplied.
            iLastDataIndexList = New List(Of Integer)

            'UPDATED "INSERT INTO" SQL STATEMENT (ADDED column names for which information is being set)
            Dim pGroupRefInstrumentSql As String
            Dim pGroupRefInstrumentPerTiSql As String

            'sets the system group statements
            pGroupRefInstrumentSql = "Insert INTO StrategyGroup_ReferenceInstrument (StrategyGroupID, DataIndex, InstrumentID, UseTradingInstrument, OverrideDefaultInterval, Compression, Minutes) "
            pGroupRefInstrumentPerTiSql = "Insert INTO StrategyGroup_RefInstPerTradingInst (StrategyGroupID, DataIndex, TradingInstrumentID, ReferenceInstrumentID, UseDefault) "

            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim pDataIndex As Integer
                pDataIndex = GetDBInteger(oRow, "DataIndex")
                pSystemGroupID = GetDBInteger(oRow, "SystemGroupId")
                ' The list is per group, so the same DataIndex under a different group is written
                ' again.
                If pSystemGroupID <> iLastSystemGroupID Then
                    'resets tracking variables
                    iLastSystemGroupID = pSystemGroupID
                    iLastStrategyInstance = -1
                    iLastDataIndex = -1
                    iLastDataIndexList = New List(Of Integer)
                End If

                'ONLY SAVE IF THE STRATEGY INSTANCE PASSES!!!!! AVOIDS MULTIPLE REPEAT SERIES
                Try

                    ' Only the first row carrying a given DataIndex in this group creates the
                    ' group-level row. Later rows for the same index fall through to the
                    ' per-trading-instrument check.
                    If Not iLastDataIndexList.Contains(pDataIndex) Then
                        'updates line on SGRefI table
                        'insert code for SGRefI
                        pStrategyInstanceID = GetDBInteger(oRow, "StrategyInstanceId")
                        ' Recording the accepting instance and index here is what allows the
                        ' following rows of that same instance and index to add their
                        ' per-trading-instrument rows.
                        iLastStrategyInstance = pStrategyInstanceID
                        iLastDataIndex = pDataIndex
                        'keep track of accepted data index for the current strategy
                        iLastDataIndexList.Add(pDataIndex)

                        Dim pValueString As String
                        ' InstrumentID, Compression and Minutes are appended as text without
                        ' quotes. Each bit column is normalised so that FALSE_INTEGER gives 0 and
                        ' any other value gives 1.
                        pValueString = pGroupRefInstrumentSql
                        'updated code for Values
                        pValueString += " Values(" + pSystemGroupID.ToString + "," + pDataIndex.ToString + "," + GetDBString(oRow, "InstrumentID") + ","
                        'use trading instrument bit
                        If GetDBInteger(oRow, "UseTradingInstrument") = FALSE_INTEGER Then
                            pValueString += "0" + ","
                        Else
                            pValueString += "1" + ","
                        End If
                        'Overrifde Default interval bit
                        If GetDBInteger(oRow, "OverrideDefaultInterval") = FALSE_INTEGER Then
                            pValueString += "0" + ","
                        Else
                            pValueString += "1" + ","
                        End If
                        'compression and minutes
                        pValueString = pValueString & GetDBString(oRow, "Compression") & "," & GetDBString(oRow, "Minutes") & ")"
                        ' The index is added to the list before this runs, so if the insert fails,
                        ' the error is logged and no later instance in the group gets a second
                        ' chance at that DataIndex.
                        DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pValueString)
                    End If
                Catch ex As Exception
                    'error logging object (move error to the log in the client side application)
                    PexErrorLog.Write(ex.Message)
                End Try

                ' A per-trading-instrument row is written only when this row belongs to the
                ' instance and DataIndex last accepted above. Rows from a later instance that
                ' repeat an already claimed index are dropped, so the group's mapping comes
                ' entirely from one instance.
                If CType(oRow.Item("StrategyInstanceId"), Integer) = iLastStrategyInstance And iLastDataIndex = pDataIndex Then
                    Try
                        ' A NULL TradingInstrumentID comes from the outer join finding no mapping,
                        ' and in that case only the group-level row exists for this index.
                        If Not IsDBNull(oRow, "TradingInstrumentID") Then
                            'updates line on SGRefITI table
                            Dim pValueString As String
                            'insert code for SGRefITI
                            pValueString = pGroupRefInstrumentPerTiSql
                            'updated Values
                            pValueString += " Values(" + pSystemGroupID.ToString + "," + pDataIndex.ToString + ","
                            pValueString = pValueString & GetDBString(oRow, "TradingInstrumentID") & "," & GetDBString(oRow, "ReferenceInstrumentID") & ","
                            ' UseDefault is normalised the same way: FALSE_INTEGER gives 0 and
                            ' anything else gives 1.
                            If GetDBInteger(oRow, "UseDefault") = FALSE_INTEGER Then
                                pValueString += "0)"
                            Else
                                pValueString += "1)"
                            End If
                            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pValueString)
                        End If
                    Catch ex As Exception
                        'log exception and keep going
                        'error logging object (move error to the log in the client side application)
                        PexErrorLog.Write(ex.Message)
                    End Try
                End If
            Next

        Catch ex As Exception
            'catches the error silently and logs it
            'error logging object (move error to the log in the client side application)
            PexErrorLog.Write(ex.Message)
        End Try
    End Sub
#End Region

#Region " Database Update 2.0.176 ============================================================ "
    ''' <summary>
    ''' Removes the '.\Component\' folder segment from every component DLL path, so
    ''' '.\Component\X.dll' becomes '.\X.dll'. REPLACE changes every occurrence in a value and
    ''' leaves rows without that substring as they are.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p176()
        Dim pSql As String = String.Empty
        Try
            pSql = "Update Component Set DLLName=REPLACE(DLLName, '.\Component\', '.\')"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.177 ======================================================================================="
    ''' <summary>
    ''' Adds six columns to Execution in one ALTER statement. NOT NULL with DEFAULT fills existing
    ''' rows with the defaults. If any of the columns already exists, the whole statement fails and
    ''' only the logged message records it.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p177()
        Dim pSql As String
        pSql = "Alter Table Execution ADD LimitOrderFillType int NOT NULL DEFAULT(1), "
        pSql = pSql & "LimitOrderFillReqShares int NOT NULL DEFAULT(5000), "
        pSql = pSql & "LimitOrderFillReqTrades int NOT NULL DEFAULT(5), "
        pSql = pSql & "NoMarketOrderFillOutsideBar bit NOT NULL DEFAULT(0), "
        pSql = pSql & "MarketOrderFillSlippage float NOT NULL DEFAULT(0), "
        pSql = pSql & "EnableIntraBarOptimization bit NOT NULL DEFAULT(0)"
        Try
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)
        Catch ex As Exception
            PexErrorLog.Write("Error in alter Execution Table (PerformMainUpdate2p0p177): " & ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.178 ======================================================================================="
    ''' <summary>
    ''' Creates a key/value settings table per strategy group. The composite primary key allows one
    ''' value per ConfigKey per group, so inserting a duplicate key for the same group fails.
    ''' Running this again fails because the table exists, and that failure is logged.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p178()
        Dim pSql As String = String.Empty

        Try
            pSql = "CREATE TABLE StrategyGroup_Config (StrategyGroupID [int] NOT NULL, "
            pSql = pSql & "ConfigKey [nvarchar](50) NOT NULL, ConfigValue [nvarchar](200) NOT NULL, "
            pSql = pSql & "PRIMARY KEY (StrategyGroupID, ConfigKey) )"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.179 ======================================================================================="
    ''' <summary>
    ''' Drops the six columns that 2.0.177 added, one statement per column. They share a single Try,
    ''' so the first failing drop stops the remaining ones.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p179()
        Dim pSql As String
        pSql = "Alter Table Execution DROP COLUMN "
        Try
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & "LimitOrderFillType")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & "LimitOrderFillReqShares")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & "LimitOrderFillReqTrades")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & "NoMarketOrderFillOutsideBar")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & "MarketOrderFillSlippage")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & "EnableIntraBarOptimization")
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.180 ======================================================================================="
    ''' <summary>
    ''' Existing SystemGroup rows get AssetClass 3 from the default. If the ADD fails, the DROP of
    ''' Scaling is not attempted.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p180()

        Try
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Alter Table SystemGroup Add AssetClass Int NOT NULL DEFAULT(3)")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Alter Table SystemGroup DROP COLUMN Scaling ")
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.181 ======================================================================================="
    ''' <summary>
    ''' Builds one DELETE with an IN list. Each key is followed by "','", which closes its quote and
    ''' opens the next one, and the last key is closed by "')". Config rows with other keys are
    ''' untouched. The 512 is only the builder's initial capacity.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p181()
        Dim pSql As New StringBuilder("Delete Config Where ConfigKey in ('", 512)
        pSql.Append("OrderQtyTypeStocks").Append("','")
        pSql.Append("OrderQtyTypeFutures").Append("','")
        pSql.Append("OrderQtyTypeCurrency").Append("','")
        pSql.Append("MinimumQtyStocks").Append("','")
        pSql.Append("MinimumQtyFutures").Append("','")
        pSql.Append("MinimumQtyUnits").Append("','")
        pSql.Append("DefaultQtyFutures").Append("','")
        pSql.Append("DefaultQtyCurrency").Append("','")
        pSql.Append("SharpeRatioPeriod").Append("','")
        pSql.Append("SharpeRiskFreeInterest").Append("','")
        pSql.Append("InitialCapital").Append("','")
        pSql.Append("LookInsideBarInterval").Append("','")
        pSql.Append("EnableLookInsideBar").Append("','")
        pSql.Append("LookInsideBarMinuteCount").Append("','")
        pSql.Append("LookInsideBarSecondCount").Append("','")
        pSql.Append("LookInsideBarTickCount").Append("','")
        pSql.Append("PosLimAllowPyramid").Append("','")
        pSql.Append("PosLimMaxOrders").Append("','")
        pSql.Append("PosLimPyramidType").Append("','")
        pSql.Append("PosLimMaxShares").Append("','")
        pSql.Append("PosLimMaxContracts").Append("','")
        pSql.Append("PosLimMaxUnits").Append("','")
        pSql.Append("FixedShares").Append("','")
        pSql.Append("DollarPerTrade").Append("','")
        pSql.Append("TradeSizeDollarPerTrade").Append("','")
        pSql.Append("TradeSizeFixedShares").Append("','")
        pSql.Append("RoundDownShares").Append("','")
        pSql.Append("MinShares").Append("','")
        pSql.Append("LimitOrderFillType").Append("','")
        pSql.Append("LimitOrderFillReqShares").Append("','")
        pSql.Append("LimitOrderFillReqTrades").Append("','")
        pSql.Append("MarketOrderFillAmt").Append("','")
        pSql.Append("NoMarketOrderFillOutsideBar").Append("','")
        pSql.Append("IntraBarOptimization").Append("')")
        ' A single statement deletes every listed key together, or the failure is logged and none
        ' are deleted.
        Try
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql.ToString)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.182 ======================================================================================="
    ''' <summary>
    ''' The column is added as nullable and then back-filled, so every existing row gets 1. Rows
    ''' inserted later without a value stay NULL.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p182()

        Dim pSql As String
        Try
            pSql = "Alter Table Execution ADD NumberOfPeriods int NULL"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)
            pSql = "Update Execution Set NumberOfPeriods=1"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.183 ======================================================================================="
    ''' <summary>
    ''' The SystemGroup drop runs only if the StrategyInstance drop succeeded, because both share
    ''' one Try.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p183()

        Dim pSql As String
        Try
            pSql = "Alter Table StrategyInstance DROP COLUMN BarsReferenced"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)
            pSql = "Alter Table SystemGroup DROP COLUMN BarsRequired"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.184 ======================================================================================="
    ''' <summary>
    ''' The first ten calls pass an empty string as the fifth argument. The three SGD pairs pass a
    ''' USD cross symbol there instead, with TRUE_INTEGER in the sixth argument. Any exception stops
    ''' the calls that follow it.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p184()

        Try
            AddConversionRate("CAD", "AUD", "AUDCAD", FALSE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("CHF", "AUD", "AUDCHF", FALSE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("GBP", "AUD", "GBPAUD", TRUE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("AUD", "CAD", "AUDCAD", TRUE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("CHF", "CAD", "CADCHF", FALSE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("GBP", "CAD", "GBPCAD", TRUE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("AUD", "CHF", "AUDCHF", TRUE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("CAD", "CHF", "CADCHF", TRUE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("AUD", "GBP", "GBPAUD", FALSE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("CAD", "GBP", "GBPCAD", FALSE_INTEGER, "", FALSE_INTEGER, 1)

            AddConversionRate("GBP", "SGD", "USDSGD", TRUE_INTEGER, "GBPUSD", TRUE_INTEGER, 1)
            AddConversionRate("AUD", "SGD", "USDSGD", TRUE_INTEGER, "AUDUSD", TRUE_INTEGER, 1)
            AddConversionRate("NZD", "SGD", "USDSGD", TRUE_INTEGER, "NZDUSD", TRUE_INTEGER, 1)
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.169: " & ex.Message)
        End Try
    End Sub
#End Region

#Region " Database Update 2.0.185 ======================================================================================="
    ''' <summary>
    ''' Only InstrumentCategory rows whose InstrumentCategory equals 12 are changed.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p185()
        Try
            Dim pSql As String = "Update InstrumentCategory Set MarginType=2 Where InstrumentCategory=12"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try
    End Sub
#End Region

#Region " Database Update 2.0.186 ======================================================================================="
    ''' <summary>
    ''' Passes each key/value pair from StrategyGroupAssetClasses to InitializeStrategyGroupSettings
    ''' in dictionary order. An exception for one pair ends the loop, so later pairs are not
    ''' initialised.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p186()
        Try
            Dim pSystemGroups As New dspSystemGroup
            Dim pStgyGroupDic As Dictionary(Of Integer, Integer) = pSystemGroups.StrategyGroupAssetClasses
            For Each pStgyGroupItem As KeyValuePair(Of Integer, Integer) In pStgyGroupDic
                pcStrategyGroupProperties.InitializeStrategyGroupSettings(pStgyGroupItem.Key, pStgyGroupItem.Value)
            Next
        Catch ex As Exception
            PexErrorLog.Write("Error updating Strategy Group Properties: " & ex.Message)
        End Try
    End Sub
#End Region

#Region " Database Update 2.0.187 ======================================================================================="
    ''' <summary>
    ''' The existing type-24 'Fixed Amount' component is renamed first, and then two further type-24
    ''' components are inserted. Both inserts reuse the same column-list prefix followed by a
    ''' different VALUES tuple.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p187()
        Try
            Dim pSql As String = "Insert Into Component (ComponentName, ComponentDescr, ComponentType, DLLName, DLLClass) Values"
            Dim pSqlFixedByMarvketValueValue As String = "('Fixed Amount by Market Value', 'Calculate number of contract based on a Fixed Amount by Market Value',24,'.\MMStrategies.dll','MMStrategies.FixedAmountByMarketValueMoneyManager')"
            Dim pSqlFixedWithMarginValue As String = "('Fixed Amount with Margin', 'Calculate number of contract based on a Fixed Amount with Margin',24,'.\MMStrategies.dll','MMStrategies.FixedAmountWithMarginMoneyManager')"

            ' Only a row that matches both the name and type 24 is renamed, so components of other
            ' types keep their names.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Update Component Set ComponentName='Fixed Amount by Price' Where ComponentName='Fixed Amount' and ComponentType=24")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & pSqlFixedByMarvketValueValue)
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql(pSql & pSqlFixedWithMarginValue)
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.187: " & ex.Message)
        End Try

    End Sub
#End Region

#Region " Database Update 2.0.188 ======================================================================================="
    ''' <summary>
    ''' Inserts two new symbol roots as literal SQL and then updates margins for many existing roots
    ''' through one command. If either insert throws, none of the updates run. The command is
    ''' disposed in Finally whether or not an error occurred.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p188()
        Dim pSqlCeCmd As SqlCeCommand = Nothing
        Try
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot,CurrencySymbol,Description) VALUES ('VX',3465,1,'$','VIX')")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot,CurrencySymbol,Description) VALUES ('KW',2500,1,'$','HARD RD WINTER WHEAT')")

            ' These parameter names must match the names that UpdMarginRate looks up, or each
            ' lookup throws and is logged per symbol.
            Dim pSqlUpdMarginRate As String = "Update SymbolRootMargin Set MarginPerContract=@MarginPerContract where SymbolRoot=@SymbolRoot"
            ' One command is built and its parameter values are swapped on every call, so the SQL
            ' text and parameter list are created once for all the updates below.
            pSqlCeCmd = New SqlCeCommand(pSqlUpdMarginRate)
            pSqlCeCmd.Parameters.Add("@MarginPerContract", SqlDbType.Float)
            pSqlCeCmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50)

            ' Each call has its own Try inside UpdMarginRate, so one failing symbol does not stop
            ' the rest. An UPDATE for a root that has no row simply changes nothing.
            UpdMarginRate(pSqlCeCmd, "ES", 3850)
            UpdMarginRate(pSqlCeCmd, "EMD", 4950)
            UpdMarginRate(pSqlCeCmd, "TF", 5280)
            UpdMarginRate(pSqlCeCmd, "NQ", 2420)
            UpdMarginRate(pSqlCeCmd, "YM", 2750)
            UpdMarginRate(pSqlCeCmd, "SP", 19250)
            UpdMarginRate(pSqlCeCmd, "ND", 12100)
            UpdMarginRate(pSqlCeCmd, "DJ", 5500)
            UpdMarginRate(pSqlCeCmd, "NK", 4620)
            UpdMarginRate(pSqlCeCmd, "FDAX", 15818)
            UpdMarginRate(pSqlCeCmd, "FESX", 2139)
            UpdMarginRate(pSqlCeCmd, "FSTB", 695)
            UpdMarginRate(pSqlCeCmd, "FSTG", 1430)
            UpdMarginRate(pSqlCeCmd, "FGBS", 390)
            UpdMarginRate(pSqlCeCmd, "FGBM", 1040)
            UpdMarginRate(pSqlCeCmd, "FGBL", 1980)
            UpdMarginRate(pSqlCeCmd, "FGBX", 4540)
            UpdMarginRate(pSqlCeCmd, "FSTU", 985)

            UpdMarginRate(pSqlCeCmd, "AD", 2013)
            UpdMarginRate(pSqlCeCmd, "BP", 1815)
            UpdMarginRate(pSqlCeCmd, "CD", 1265)
            UpdMarginRate(pSqlCeCmd, "EC", 2750)
            UpdMarginRate(pSqlCeCmd, "JY", 3850)
            UpdMarginRate(pSqlCeCmd, "MP1", 2035)
            UpdMarginRate(pSqlCeCmd, "NE1", 1925)
            UpdMarginRate(pSqlCeCmd, "SF", 2640)
            UpdMarginRate(pSqlCeCmd, "DX", 1760)
            UpdMarginRate(pSqlCeCmd, "E7", 1375)
            UpdMarginRate(pSqlCeCmd, "J7", 1925)
            UpdMarginRate(pSqlCeCmd, "M6A", 201)
            UpdMarginRate(pSqlCeCmd, "M6B", 182)
            UpdMarginRate(pSqlCeCmd, "M6E", 275)

            UpdMarginRate(pSqlCeCmd, "US", 2750)
            UpdMarginRate(pSqlCeCmd, "TY", 1623)
            UpdMarginRate(pSqlCeCmd, "FV", 990)
            UpdMarginRate(pSqlCeCmd, "TU", 248)
            UpdMarginRate(pSqlCeCmd, "ED", 220)

            UpdMarginRate(pSqlCeCmd, "GC", 8800)
            UpdMarginRate(pSqlCeCmd, "ZG", 14128)
            UpdMarginRate(pSqlCeCmd, "SI", 12375)
            UpdMarginRate(pSqlCeCmd, "ZI", 16875)
            UpdMarginRate(pSqlCeCmd, "HG", 4400)
            UpdMarginRate(pSqlCeCmd, "PA", 4400)
            UpdMarginRate(pSqlCeCmd, "PL", 3465)
            UpdMarginRate(pSqlCeCmd, "YG", 4690)
            UpdMarginRate(pSqlCeCmd, "YI", 3375)

            UpdMarginRate(pSqlCeCmd, "CL", 4510)
            UpdMarginRate(pSqlCeCmd, "NG", 2585)
            UpdMarginRate(pSqlCeCmd, "HO", 4290)
            UpdMarginRate(pSqlCeCmd, "RB", 5500)
            UpdMarginRate(pSqlCeCmd, "QM", 2255)
            UpdMarginRate(pSqlCeCmd, "QN", 647)
            UpdMarginRate(pSqlCeCmd, "QH", 2145)
            UpdMarginRate(pSqlCeCmd, "QU", 2750)

            UpdMarginRate(pSqlCeCmd, "W", 2700)
            UpdMarginRate(pSqlCeCmd, "C", 2025)
            UpdMarginRate(pSqlCeCmd, "S", 4050)
            UpdMarginRate(pSqlCeCmd, "BO", 1350)
            UpdMarginRate(pSqlCeCmd, "SM", 2700)
            UpdMarginRate(pSqlCeCmd, "RR", 1215)
            UpdMarginRate(pSqlCeCmd, "DA", 1755)
            UpdMarginRate(pSqlCeCmd, "YW", 540)
            UpdMarginRate(pSqlCeCmd, "YC", 405)
            UpdMarginRate(pSqlCeCmd, "YK", 810)

            UpdMarginRate(pSqlCeCmd, "LH", 1350)
            UpdMarginRate(pSqlCeCmd, "LC", 1013)
            UpdMarginRate(pSqlCeCmd, "KC", 2750)
            UpdMarginRate(pSqlCeCmd, "CT", 2200)
            UpdMarginRate(pSqlCeCmd, "OJ", 1100)
            UpdMarginRate(pSqlCeCmd, "CC", 880)
            UpdMarginRate(pSqlCeCmd, "SB", 825)
            UpdMarginRate(pSqlCeCmd, "LB", 2400)

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.188: " & ex.Message)
        Finally
            If pSqlCeCmd IsNot Nothing Then
                pSqlCeCmd.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Assigns the two named parameters on the shared command and executes it. Integer literals
    ''' such as 3850 widen to Double. Because literals are passed ByRef, Visual Basic passes
    ''' temporaries, and the caller's values are not changed. The log entry names the symbol but
    ''' does not include the exception text.
    ''' </summary>
    Private Sub UpdMarginRate(ByRef cmd As SqlCeCommand, ByRef sSymbolRoot As String, ByRef dMarginRate As Double)
        Try
            cmd.Parameters("@MarginPerContract").Value = dMarginRate
            cmd.Parameters("@SymbolRoot").Value = sSymbolRoot
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQueryCmd(cmd)
        Catch ex As Exception
            PexErrorLog.Write("Error updating margin rate for " & sSymbolRoot)
        End Try
    End Sub
    Private Sub InsMarginRate(ByRef cmd As SqlCeCommand, ByRef sSymbolRoot As String, ByRef dMarginRate As Double, ByRef iStdRoot As Integer, ByRef sCurrencySymbol As String, ByRef sDescription As String)
        Try
            cmd.Parameters("@SymbolRoot").Value = sSymbolRoot
            cmd.Parameters("@MarginPerContract").Value = dMarginRate
            cmd.Parameters("@StandardRoot").Value = iStdRoot
            cmd.Parameters("@CurrencySymbol").Value = sCurrencySymbol
            cmd.Parameters("@Description").Value = sDescription
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQueryCmd(cmd)
        Catch ex As Exception
            PexErrorLog.Write("Error updating margin rate for " & sSymbolRoot)
        End Try
    End Sub

#End Region

#Region " Database Update 2.0.189 ======================================================================================="
    ''' <summary>
    ''' Adds EUR/USD in both directions and then crosses between EUR and HKD or MXN. The crosses
    ''' pass the matching USD pair as the third argument and EURUSD as the fifth. The first
    ''' exception stops the remaining calls.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p189()
        Try
            AddConversionRate("USD", "EUR", "EURUSD", FALSE_INTEGER, "", FALSE_INTEGER, 1)
            AddConversionRate("EUR", "USD", "EURUSD", TRUE_INTEGER, "", FALSE_INTEGER, 1)

            AddConversionRate("EUR", "HKD", "USDHKD", TRUE_INTEGER, "EURUSD", TRUE_INTEGER, 1)
            AddConversionRate("EUR", "MXN", "USDMXN", TRUE_INTEGER, "EURUSD", TRUE_INTEGER, 1)

            AddConversionRate("HKD", "EUR", "EURUSD", FALSE_INTEGER, "USDHKD", FALSE_INTEGER, 1)
            AddConversionRate("MXN", "EUR", "EURUSD", FALSE_INTEGER, "USDMXN", FALSE_INTEGER, 1)

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.189: " & ex.Message)
        End Try
    End Sub
#End Region

#Region " Database Update 2.0.190 ======================================================================================="
    ''' <summary>
    ''' Undefined is added as nullable and then set to 0 on all existing rows. Rows inserted later
    ''' without a value stay NULL.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p190()

        Try
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Alter Table StrategyGroup_ReferenceInstrument Add Undefined [bit] NULL")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Update StrategyGroup_ReferenceInstrument Set Undefined = 0")

        Catch ex As Exception
            PexErrorLog.Write("Error altering Strategy Group Reference Series table: " & ex.Message)
        End Try
    End Sub
#End Region

#Region " Database Update 2.0.191 ======================================================================================="
    ''' <summary>
    ''' Adds the EUR/SGD cross, using USDSGD as the third argument and EURUSD as the fifth, the same
    ''' pattern as the 2.0.184 SGD pairs.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p191()

        Try
            AddConversionRate("EUR", "SGD", "USDSGD", TRUE_INTEGER, "EURUSD", TRUE_INTEGER, 1)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub
#End Region

End Class
