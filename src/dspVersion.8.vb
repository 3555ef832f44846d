' Upgrades the application's SQL Server Compact database through successive 2.0.x versions, one
' PerformMainUpdate method per version. Most steps send ALTER, UPDATE or INSERT text through the
' shared DatabasePool; versions 2.0.144 to 2.0.147 open their own SqlCeConnection instead.
' Failures are written to PexErrorLog and not rethrown, so one failed version does not stop the
' caller from running the next. Later versions assume earlier ones ran: 2.0.139 drops the
' AutoPurge columns that 2.0.136 adds, and 2.0.141 drops the NotPurge columns that 2.0.139 adds.
' Version 2.0.137 also splits stored instrument lists by price source, and AddComponentDefinition
' inserts or updates Component rows for 2.0.142.
Imports System.IO
Imports System.Data.SqlServerCE

Imports Microsoft.Deployment.WindowsInstaller

Imports pmData = pmStruct.pmData
Imports pmError

Imports TSMixedModeUtils

Partial Public Class dspVersion
    Inherits dspBase
    Implements IDisposable

    ''' <summary>
    ''' Releases the price manager plug-in.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        pMgr = Nothing
    End Sub

    ''' <summary>
    ''' Adds InstrumentList.ILType and then converts the instrument lists. The conversion needs the
    ''' column, because GetInstrumentLists selects ILType by name.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p137()
        ' The ALTER and the conversion are in separate Try blocks. If the ALTER fails, for example
        ' because ILType already exists, the conversion still runs.
        Try
            ' add ILType column in the InstrumentList Table
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE InstrumentList Add ILType int Null")
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.137: " & ex.Message)
        End Try

        Try
            ConvertSymbolListsForTradeStation()
        Catch ex As Exception
            PexErrorLog.Write("Error converting Symbol Lists for Database Update Version 2.0.137: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Both ALTERs share one Try, so if the Analysis change fails, the Execution column is never
    ''' added. Existing rows get 0 from the Not Null Default.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p136()
        Try
            ' add AutoPurge column in the Analysis Table - when turned on, Analysis will be periodically culled based of analysis end date.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Analysis Add AutoPurge bit Not Null Default 0")

            ' add AutoPurge column in the Execution Table - when True, Execution logs will be periodically culled.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Execution Add AutoPurge bit Not Null Default 0")

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.136: " & ex.Message)
        End Try

    End Sub

    Private Sub PerformMainUpdate2p0p138()

        Dim sCmd As String = ""

        Try

            ' The trailing space after the table name matters. The finished text is "Alter Table
            ' SystemGroup Add SessionStartTime int NULL,SessionEndTime int NULL", one statement
            ' adding two nullable columns.
            sCmd = "Alter Table SystemGroup "
            sCmd &= "Add SessionStartTime int NULL,"
            sCmd &= "SessionEndTime int NULL"

            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sCmd)

            ' Adds four numbered start/end pairs (0 to 3) to Instrument. It runs only if the
            ' SystemGroup ALTER above succeeded, since both share the Try.
            sCmd = "Alter Table Instrument "
            sCmd &= "Add SessionStartTime0 int NULL,"
            sCmd &= "SessionStartTime1 int NULL,"
            sCmd &= "SessionStartTime2 int NULL,"
            sCmd &= "SessionStartTime3 int NULL,"
            sCmd &= "SessionEndTime0 int NULL,"
            sCmd &= "SessionEndTime1 int NULL,"
            sCmd &= "SessionEndTime2 int NULL,"
            sCmd &= "SessionEndTime3 int NULL"

            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sCmd)

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.138: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Each drop fails if its AutoPurge column is missing. Because all four statements share one
    ''' Try, the first failure skips the rest, which can leave a table with neither column.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p139()
        Try
            ' replace the AutoPurge columns by NotPurge columns - when turned on, Analysis will not be periodically culled.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Analysis Drop COLUMN AutoPurge")
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Execution Drop COLUMN AutoPurge")
            ' Re-adding the column with Not Null Default 1 sets every existing row to 1. Old
            ' AutoPurge values are not carried over.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Analysis Add NotPurge bit Not Null Default 1")

            ' add NotPurge column in the Execution Table - when True, Execution logs will not be periodically culled.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Execution Add NotPurge bit Not Null Default 1")

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.139: " & ex.Message)
        End Try

    End Sub

    Private Sub PerformMainUpdate2p0p140()
        Try
            ' The period is stored as the text '60' in ConfigValue. Readers of the Config table
            ' must convert it themselves.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("Insert Into Config (ConfigKey, ConfigValue) Values('AutoPurgePeriod','60') ")
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.140: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Drops and re-creates NotPurge with default 0 instead of 1. Every existing Analysis and
    ''' Execution row ends up with 0, whatever value 2.0.139 gave it.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p141()

        Try
            ' recreate NotPurge column in the Analysis Table - when false, Analysis will be periodically culled based on analysis end date.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Analysis Drop COLUMN NotPurge")
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Execution Drop COLUMN NotPurge")
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Analysis Add NotPurge bit Not Null Default 0")

            ' add NotPurge column in the Execution Table - when False, Execution logs will be periodically culled.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Execution Add NotPurge bit Not Null Default 0")

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.141: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Renames stored DLL file and class names for the ranking components. Each UPDATE has its own
    ''' Try, so one failure is logged and the rest still run. A row already renamed no longer
    ''' matches its WHERE clause, so running the method again changes nothing.
    ''' </summary>
    Private Sub UpdateRankingStrategyNames2p0p134()

        Dim sSql As String = ""

        ' DLLName
        Try

            ' Only the DLL path changes here. The class names are handled by the separate
            ' statements below, each matching an exact old DLLClass value.
            sSql = "Update Component Set DLLName='.\Component\pmAvgRank.dll' where DLLname = '.\Component\pexAvgRank.dll'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

        ' DLLClass - pexWeightedMomentum-->pmWeightedMomentum
        Try

            sSql = "Update Component Set DLLClass='pmAvgRank.pmWeightedMomentum' where DLLClass = 'pexAvgRank.pexWeightedMomentum'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

        ' DLLClass - pexAvgRank-->pmAvgRank
        Try

            sSql = "Update Component Set DLLClass='pmAvgRank.pmAvgRank' where DLLClass = 'pexAvgRank.pexAvgRank'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

        ' DLLClass - psMomentum-->pmMomentum
        Try

            sSql = "Update Component Set DLLClass='pmAvgRank.pmMomentum' where DLLClass = 'pexAvgRank.psMomentum'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

        ' DLLClass - psPctChangeRanking --> pmPctChanageRanking
        Try

            sSql = "Update Component Set DLLClass='pmAvgRank.pmPctChangeRanking' where DLLClass = 'pexAvgRank.psPctChangeRanking'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

        ' DLLClass - psRSIRanking --> pmRSIRanking
        Try

            sSql = "Update Component Set DLLClass='pmAvgRank.pmRSIRanking' where DLLClass = 'pexAvgRank.psRSIRanking'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

        ' DLLClass - psRSIHighRank --> pmRSIHighRank
        Try

            sSql = "Update Component Set DLLClass='pmAvgRank.pmRSIHighRank' where DLLClass = 'pexAvgRank.psRSIHighRank'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

        ' DLLClass - psRSILowRank --> pmRSILowRank
        Try

            sSql = "Update Component Set DLLClass='pmAvgRank.pmRSILowRank' where DLLClass = 'pexAvgRank.psRSILowRank'"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sSql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Splits every stored instrument list by price source. Instruments with PriceSourceID 1 (the
    ''' source 2.0.145 names TradeStation) are copied into a custom list called "pm_" plus the list
    ''' name; all others stay in the original list. One dspInstrumentList object is reused and
    ''' reloaded for each list.
    ''' </summary>
    Private Sub ConvertSymbolListsForTradeStation()

        Dim ds As DataSet = GetInstrumentLists()

        Dim dspInstrumentList As New dspInstrumentList
        Dim listName As String = ""
        Dim listID As Integer = 0
        Dim symCount As Integer = 0
        Dim excludedCount As Integer = 0
        Dim newRec As InstrumentListRecord

        newRec = Nothing

        ' GetInstrumentLists rethrows any query error, so a failure ends the conversion here. The
        ' caller in 2.0.137 then logs it.
        PexErrorLog.Write("Convert Symbol Lists (" & ds.Tables(0).Rows.Count.ToString & ") to " & dspDirectoryMapper.Instance.TSCustomListDir)

        ' iterate through all the lists and convert to TradeStation version.
        For Each dr As DataRow In ds.Tables(0).Rows

            listName = GetDBString(dr, "Name")
            listID = GetDBInteger(dr, "ID")
            PexErrorLog.Write("*" & listName & " - " & listID.ToString)
            ' Both counters are reset for each list, so the split decision and the "pm_" record
            ' below apply to the current list only.
            symCount = 0
            excludedCount = 0

            ' load retrieve the instruments in list.
            dspInstrumentList.LoadDetails(listID, False, False)

            ' determine if list contains instruments that we want to print
            Dim symbols() As pmData.InstrumentRecord = dspInstrumentList.Instruments
            ' A list whose Instruments comes back as Nothing is only logged. Its type and contents
            ' are left as they were.
            If symbols IsNot Nothing Then

                Dim symbolsTable As DataTable = CreateSymbolsDataset()
                Dim sRow As DataRow = Nothing

                For Each pmInstrument As pmData.InstrumentRecord In symbols
                    ' create a symbols dataset that is used to write
                    ' a custom list.
                    If pmInstrument.PriceSourceID = 1 Then
                        symCount += 1  ' count symbol added to TS list
                        ' The new record is filled on the first matching instrument only. Its ID
                        ' is reset to 0 here, so an ID set while handling an earlier list does not
                        ' carry over.
                        If symCount = 1 Then
                            newRec.ID = 0
                            newRec.Name = "pm_" & listName
                            newRec.Type = pmData.eInstrumentListType.Custom
                        End If
                        ' The "Symbol" and "Exchange" keys must match the column names created in
                        ' CreateSymbolsDataset.
                        sRow = symbolsTable.NewRow
                        sRow("Symbol") = pmInstrument.Symbol
                        sRow("Exchange") = pmInstrument.Exchange
                        symbolsTable.Rows.Add(sRow)
                        ' remove symbol from PM list.
                        dspInstrumentList.SetHasInstrument(pmInstrument.ID, False)
                    Else
                        ' Instruments from any other price source stay in the original list and
                        ' only raise this count.
                        excludedCount += 1   ' count symbol removed from TS list
                    End If

                Next

                ' test to see if any symbols from PM list are in TS list
                If symCount > 0 Then
                    ' write PM InstrumentList that contains TS component
                    ' determine if PM list should be redefined to exclude TS component
                    If excludedCount > 0 Then
                        ' write PM InstrumentList
                        ' PM list includes PM and TS components - so change PM List to PM type.
                        PexErrorLog.Write("---" & listName & " split into two: PM(" & excludedCount.ToString & ") TS(" & newRec.Name & " " & symCount.ToString & ")")
                        ' Mixed list. For example, "Tech" with 3 source-1 instruments and 2 others
                        ' is saved as a Manual list holding the 2, and a new record "pm_Tech" with
                        ' ID 0 is added for the 3.
                        dspInstrumentList.InstrumentListType = pmData.eInstrumentListType.Manual
                        dspInstrumentList.SaveDetails(False, False)
                        dspInstrumentList.Add(newRec)
                    Else
                        ' write TS version of TS list that is PM list renamed.
                        PexErrorLog.Write("--- TS(" & newRec.Name & " " & symCount.ToString & ")")
                        ' Every instrument is from source 1. The new record reuses the original
                        ' list's ID instead of 0 before it is passed to Add.
                        newRec.ID = listID
                        dspInstrumentList.Add(newRec)
                    End If
                    ' TradeStation InstrumentList exists that contains symbols from PM InstrumentList
                    ' write the symbols dataset as a custom list.
                    dspInstrumentList.SaveCustomList(newRec.Name, symbolsTable, -1)
                Else
                    ' PM list does not contain any TS symbols.
                    PexErrorLog.Write("--" & listName & " is unchanged.")
                    ' No source-1 instruments. If other instruments exist, the list is saved with
                    ' type Manual.
                    If excludedCount > 0 Then
                        ' change PM list type to MANUAL since it's no longer a TS list.
                        dspInstrumentList.InstrumentListType = pmData.eInstrumentListType.Manual
                        dspInstrumentList.SaveDetails(False, False)
                    Else
                        ' The list held no instruments at all, so its detail item is deleted.
                        dspInstrumentList.DeleteDetailItem(False, -1)
                    End If
                End If
            Else
                PexErrorLog.Write("**** No Instruments to Process")
            End If

        Next

    End Sub
    ''' <summary>
    ''' Builds an empty, unkeyed table with two string columns, Symbol and Exchange. The conversion
    ''' fills it one row per source-1 instrument and passes it to SaveCustomList.
    ''' </summary>
    Private Function CreateSymbolsDataset() As DataTable

        Dim symbolsTable As New DataTable

        ' add the columns
        With symbolsTable.Columns
            .Add("Symbol", GetType(String))
            .Add("Exchange", GetType(String))
        End With

        Return symbolsTable

    End Function
    Private Function GetInstrumentLists() As DataSet

        Dim sSql As String = ""

        Try
            ' Sorting by Name makes the conversion and its log lines go through the lists
            ' alphabetically. The result table is named "InstrumentLists", but callers read it as
            ' Tables(0).
            sSql = "SELECT Id, Name, Modified, ILType FROM InstrumentList Order By Name"

            Return Data.DatabasePool.Instance(DATABASENAME).ExecuteDataSet(sSql, "InstrumentLists")

        Catch ex As Exception
            ' Rethrows the original exception unchanged. The caller is responsible for logging it.
            Throw
        End Try

    End Function


    ''' <summary>
    ''' AddComponentDefinition throws on failure, and all three calls share this Try. If the first
    ''' definition fails, the next two are not attempted.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p142()

        Try
            ' add the components
            AddComponentDefinition("Portfolio Profit Target", "If Equity increases to Profit Target, close all positions until next period", " 22", ".\Component\pmPortfolioStop.dll", "pmPortfolioStop.pmPortProfitTarget")
            AddComponentDefinition("Portfolio Stop Loss", "If Equity decreases to Stop Loss, close all positions until next period", " 22", ".\Component\pmPortfolioStop.dll", "pmPortfolioStop.pmPortStopLoss")
            AddComponentDefinition("Portfolio Percent Trailing Stop", "If Portfolio Equity increases, close all positions until the next week if Profit falls from peak", " 22", ".\Component\pmPortfolioStop.dll", "pmPortfolioStop.pmPortPercentTrailing")

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The Status column is nullable with no default, so existing StrategyInstance rows get NULL.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p143()

        Try
            ' add the Status column
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE StrategyInstance Add Status nvarchar(30)")

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.143: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts or updates a Component row, matched on the exact DLLName and DLLClass pair. One
    ''' parameterized command is reused, so the two lookup parameters stay attached and are used
    ''' again in the INSERT or UPDATE text.
    ''' </summary>
    Private Sub AddComponentDefinition(ByVal sComponentName As String, ByVal sComponentDescr As String, ByVal sComponentType As String, ByVal sDLLName As String, ByVal sDLLClass As String)

        Dim retCompID As Integer = 0
        Dim sb As String = String.Empty

        Try

            ' see if component exists, by looking for DLLName and DLLClass.  If it exists, 
            ' use the component ID to update the rest of the fields
            Using cmd As New SqlCeCommand("SELECT ComponentID FROM Component WHERE DLLName=@DLLName and DLLClass=@DLLClass")

                cmd.Parameters.Add("@DLLName", SqlDbType.NVarChar, 256).Value = sDLLName
                cmd.Parameters.Add("@DLLClass", SqlDbType.NVarChar, 256).Value = sDLLClass

                ' The callback stores ComponentID from each row read. If several rows match, the
                ' last one read wins; if none match, retCompID stays 0.
                Data.DatabasePool.Instance(DATABASENAME).ExecuteReader(cmd, Function(r)
                                                                                retCompID = r("ComponentID")
                                                                                Return True
                                                                            End Function)

                ' fields used for insert or update
                cmd.Parameters.Add("@ComponentName", SqlDbType.NVarChar, 50).Value = sComponentName
                cmd.Parameters.Add("@ComponentDescr", SqlDbType.NVarChar, 1024).Value = sComponentDescr
                cmd.Parameters.Add("@ComponentType", SqlDbType.Int).Value = sComponentType

                ' A lookup result of 0 means an INSERT. Any other value updates that ComponentID,
                ' rewriting the name, description, type and the same DLL values.
                If retCompID = 0 Then
                    ' no component - go ahead and create it
                    sb = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLCLass) "
                    sb &= "VALUES (@ComponentName,@ComponentDescr,@ComponentType,@DLLName,@DLLCLass)"
                    cmd.CommandText = sb
                    ' perform insert
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(cmd)
                Else
                    ' update component record
                    sb = "UPDATE Component SET ComponentName=@ComponentName,ComponentDescr=@ComponentDescr,ComponentType=@ComponentType,"
                    sb &= "DLLName=@DLLName,DLLCLass=@DLLCLass WHERE ComponentID = @compID"
                    cmd.CommandText = sb
                    ' @compID is added only on the update path, because the INSERT text does not
                    ' reference it.
                    cmd.Parameters.Add("@compID", SqlDbType.Int).Value = retCompID
                    ' perform update
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(cmd)
                End If
            End Using
        Catch ex As Exception
            ' Wraps the failure in a new Exception carrying only the message text, so the original
            ' exception type is not passed on.
            Throw New Exception("Unable to save Component Record: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Widens InstrumentList.Name to nvarchar(256) over a dedicated connection to the database
    ''' file. The Using block disposes it even if the ALTER fails.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p144()
        ' add InstrumentList Modification
        Try
            Using cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
                cn.Open()
                ExecuteSqlCeCommand(cn, "ALTER TABLE InstrumentList ALTER COLUMN Name nvarchar(256)")
            End Using
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.144: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Renames price source 1 to TradeStation. The Finally closes and disposes the connection
    ''' whether or not the update succeeds.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p145()

        ' add PriceSources Modification
        Dim cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim sCmd As String = ""

        Try
            cn.Open()
            sCmd = "Update PriceSources Set PriceSource='TradeStation' where PriceSourceID=1"
            ExecuteSqlCeCommand(cn, sCmd)
            ' mVersionUpdated is set only after the update succeeds. No other method shown here
            ' sets it.
            mVersionUpdated = True

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.145: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adds MajorCurrency, then fills it in a second, independent Try, so the fill still runs if
    ''' the column already existed.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p146()

        Try
            Using cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
                cn.Open()
                ExecuteSqlCeCommand(cn, "ALTER TABLE config_Currency Add MajorCurrency bit NULL")
                cn.Close()
                cn.Dispose()
            End Using

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.146: " & ex.Message)
        End Try

        Try
            Using cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
                cn.Open()
                ' The order matters. Every row is first set to 0, and then the eight listed codes
                ' are set to 1, so no row is left NULL. Running the statements the other way round
                ' would clear the majors.
                Dim sCmd As String = "Update config_Currency set MajorCurrency=0 "
                ExecuteSqlCeCommand(cn, sCmd)
                sCmd = "Update config_Currency set MajorCurrency=1 "
                sCmd &= "Where [Name] in ('AUD','CAD','CHF','EUR','GBP','JPY','NZD','USD')"
                ExecuteSqlCeCommand(cn, sCmd)
                cn.Close()
                cn.Dispose()
            End Using

        Catch ex As Exception
            PexErrorLog.Write("Error setting currency Major designation for Database Version 2.0.146: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds three nullable slippage columns in one ALTER, then backfills them in a separate Try.
    ''' The backfill is attempted even when the ALTER fails.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p147()

        Try
            ' add the new Commission Slippage Fields
            Using cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
                cn.Open()

                Dim sCmd As String = "ALTER TABLE CommissionSlippage Add "
                sCmd &= "SlippageMethodAdjustPrice bit NULL, SlippageTradeAmount float null, SlippageTradeBasisPoints float null"

                ExecuteSqlCeCommand(cn, sCmd)
                cn.Close()
                cn.Dispose()
            End Using

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.147: " & ex.Message)
        End Try

        Try
            Using cn As New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
                cn.Open()
                ' No WHERE clause, so every CommissionSlippage row gets price adjustment on and
                ' zero amount and basis points, including rows that held other values.
                Dim sCmd As String = "Update CommissionSlippage set SlippageMethodAdjustPrice=1,SlippageTradeAmount=0,SlippageTradeBasisPoints=0 "
                ExecuteSqlCeCommand(cn, sCmd)
                cn.Close()
                cn.Dispose()
            End Using

        Catch ex As Exception
            PexErrorLog.Write("Error setting Commission/Slippage changes for Database Version 2.0.147: " & ex.Message)
        End Try

    End Sub

End Class
