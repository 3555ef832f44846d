' Upgrades the application's SQL Server Compact databases one step at a time, with one private
' method per version from 2.0.206 to 2.0.214. Each method changes the schema or rewrites stored
' rows through the pooled connection Data.DatabasePool.Instance(DATABASENAME) and writes progress
' and failures to PexErrorLog. Steps 208 to 211 log a failure and rethrow it, while 206, 207 and
' 212 to 214 only log it. Step 211 is the largest: it averages commissions per commission/slippage
' category into the shared list m_CSRecList, writes them back, converts each strategy group's
' commission keys, and then repeats that conversion in every run's results database.
Imports System.Configuration
Imports System.Data.SqlServerCe
Imports pmStruct.pmConstants
Imports pmStruct.pmData
Imports pmStruct.pmInterface
Imports pmError
Imports pmReports

Partial Public Class dspVersion
#Region " Version 2.0.188 Updates "
    ''' <summary>
    ''' Seeds ten margin rows and then reprices existing roots. A single Try covers both phases, so
    ''' the first failing call skips every later insert and update. The error is logged and not
    ''' rethrown, so whatever calls this step goes on.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p206()
        Dim SqlCmd As New SqlCeCommand
        Dim SqlStr As String = "INSERT INTO SymbolRootMargin " & _
                                    "(SymbolRoot,MarginPerContract,StandardRoot,CurrencySymbol,Description) " & _
                                    "VALUES (@SymbolRoot,@MarginPerContract,@StandardRoot,@CurrencySymbol,@Description)"

        Try
            ' Set up the SymbolRootMargin command objects.
            SqlCmd = New SqlCeCommand(SqlStr)
            ' The command's five typed parameters are declared once, and this same command is
            ' passed to every InsMarginRate call below.
            SqlCmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50)
            SqlCmd.Parameters.Add("@MarginPerContract", SqlDbType.Float)
            ' @StandardRoot is a Bit, and every row below passes 1 for it.
            SqlCmd.Parameters.Add("@StandardRoot", SqlDbType.Bit)
            SqlCmd.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 50)
            SqlCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 256)

            ' Each call gives the root, the margin per contract, the StandardRoot flag, the
            ' currency symbol and the description, in the column order of the INSERT.
            InsMarginRate(SqlCmd, "CC3", 970, 1, "£", "LONDON COCOA FUTURES")
            InsMarginRate(SqlCmd, "G", 590, 1, "£", "SHORT GILT FUTURES")
            InsMarginRate(SqlCmd, "H", 940, 1, "£", "MEDIUM GILT FUTURES")
            InsMarginRate(SqlCmd, "JGB", 1410000, 1, "¥", "JAPANESE GOVERNMENT BOND (JGB) FUTURES")
            InsMarginRate(SqlCmd, "LF2", 403, 1, "CHF ", "THREE MONTH EURO SWISS FRANC INTEREST RATE FUTURES")
            InsMarginRate(SqlCmd, "LJ", 2270, 1, "£", "LONG GILT FUTURES")
            InsMarginRate(SqlCmd, "LL", 436, 1, "£", "THREE MONTH STERLING (SHORT STERLING) INTEREST RATE FUTURES")
            InsMarginRate(SqlCmd, "LT2", 598, 1, "€", "THREE MONTH EURO (EURIBOR) INTEREST RATE FUTURES")
            InsMarginRate(SqlCmd, "LZ", 2750, 1, "£", "FTSE 100 INDEX FUTURES")
            InsMarginRate(SqlCmd, "RC", 1750, 1, "$", "LONDON ROBUSTA COFFEE FUTURES")

            Dim s As String
            s = "Update SymbolRootMargin " & _
                "Set MarginPerContract=@MarginPerContract " & _
                "where SymbolRoot=@SymbolRoot"
            ' A second command replaces the insert command. The UPDATE changes only
            ' MarginPerContract. A root with no existing row matches nothing, so no row is added
            ' for it.
            SqlCmd = New SqlCeCommand(s)
            SqlCmd.Parameters.Add("@MarginPerContract", SqlDbType.Float)
            SqlCmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50)
            ' Each call pairs a root with its new margin. The values are bound by parameter name,
            ' so the order of the two Add calls does not have to follow the SQL text.
            UpdMarginRate(SqlCmd, "AD", 1650)
            UpdMarginRate(SqlCmd, "BO", 1265)
            UpdMarginRate(SqlCmd, "BP", 1375)
            UpdMarginRate(SqlCmd, "C", 1650)
            UpdMarginRate(SqlCmd, "CB", 1620)
            UpdMarginRate(SqlCmd, "CC", 935)
            UpdMarginRate(SqlCmd, "CD", 1100)
            UpdMarginRate(SqlCmd, "CL", 3190)
            UpdMarginRate(SqlCmd, "CT", 1925)
            UpdMarginRate(SqlCmd, "DA", 825)
            UpdMarginRate(SqlCmd, "DX", 880)
            UpdMarginRate(SqlCmd, "E7", 1100)
            UpdMarginRate(SqlCmd, "EC", 2200)
            UpdMarginRate(SqlCmd, "ED", 176)
            UpdMarginRate(SqlCmd, "EMD", 7700)
            UpdMarginRate(SqlCmd, "ES", 4758)
            UpdMarginRate(SqlCmd, "FC", 1650)
            UpdMarginRate(SqlCmd, "FDAX", 18610)
            UpdMarginRate(SqlCmd, "FESX", 2430)
            UpdMarginRate(SqlCmd, "FGBL", 2180)
            UpdMarginRate(SqlCmd, "FGBM", 1050)
            UpdMarginRate(SqlCmd, "FGBS", 390)
            UpdMarginRate(SqlCmd, "FGBX", 4780)
            UpdMarginRate(SqlCmd, "FSTB", 755)
            UpdMarginRate(SqlCmd, "FSTG", 1565)
            UpdMarginRate(SqlCmd, "FSTU", 1185)
            UpdMarginRate(SqlCmd, "FV", 990)
            UpdMarginRate(SqlCmd, "GC", 6600)
            UpdMarginRate(SqlCmd, "HG", 3300)
            UpdMarginRate(SqlCmd, "HO", 4015)
            UpdMarginRate(SqlCmd, "J7", 1650)
            UpdMarginRate(SqlCmd, "JY", 3300)
            UpdMarginRate(SqlCmd, "KC", 8030)
            UpdMarginRate(SqlCmd, "KW", 1650)
            UpdMarginRate(SqlCmd, "LB", 2400)
            UpdMarginRate(SqlCmd, "LC", 935)
            UpdMarginRate(SqlCmd, "LH", 1320)
            UpdMarginRate(SqlCmd, "M6A", 165)
            UpdMarginRate(SqlCmd, "M6B", 138)
            UpdMarginRate(SqlCmd, "M6E", 220)
            UpdMarginRate(SqlCmd, "MP1", 1980)
            UpdMarginRate(SqlCmd, "NE1", 1485)
            UpdMarginRate(SqlCmd, "NG", 2805)
            UpdMarginRate(SqlCmd, "NK", 3850)
            UpdMarginRate(SqlCmd, "NQ", 3245)
            UpdMarginRate(SqlCmd, "O", 1375)
            UpdMarginRate(SqlCmd, "OJ", 1375)
            UpdMarginRate(SqlCmd, "PA", 4125)
            UpdMarginRate(SqlCmd, "PL", 2750)
            UpdMarginRate(SqlCmd, "QH", 2008)
            UpdMarginRate(SqlCmd, "QM", 1595)
            UpdMarginRate(SqlCmd, "QN", 702)
            UpdMarginRate(SqlCmd, "QU", 1925)
            UpdMarginRate(SqlCmd, "RB", 3850)
            UpdMarginRate(SqlCmd, "RR", 1100)
            UpdMarginRate(SqlCmd, "S", 3300)
            UpdMarginRate(SqlCmd, "SB", 935)
            UpdMarginRate(SqlCmd, "SF", 2310)
            UpdMarginRate(SqlCmd, "SI", 9075)
            UpdMarginRate(SqlCmd, "SM", 1980)
            UpdMarginRate(SqlCmd, "TF", 5610)
            UpdMarginRate(SqlCmd, "TU", 341)
            UpdMarginRate(SqlCmd, "TY", 1430)
            UpdMarginRate(SqlCmd, "US", 2310)
            UpdMarginRate(SqlCmd, "VX", 3080)
            UpdMarginRate(SqlCmd, "W", 1650)
            UpdMarginRate(SqlCmd, "YC", 413)
            UpdMarginRate(SqlCmd, "YG", 2191)
            UpdMarginRate(SqlCmd, "YI", 1815)
            UpdMarginRate(SqlCmd, "YK", 660)
            UpdMarginRate(SqlCmd, "YM", 3933)
            UpdMarginRate(SqlCmd, "YW", 413)

        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.188: " & ex.Message)
            Exit Sub
        End Try

    End Sub

   ''' <summary>
   ''' Changes only the KRW row of config_Currency: its symbol and a two-section format string,
   ''' where the first section formats positive amounts and the second formats negative ones in
   ''' parentheses. A failure is only logged.
   ''' </summary>
   Private Sub PerformMainUpdate2p0p207()
        Try
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("update config_Currency set CurrencySymbol='₩', CurrencyFormat='₩#,##0.00;(₩#,##0.00)' Where Name='KRW'")

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Adds the DateModified column and then gives each future instrument its root symbol. Both
    ''' parts rethrow on failure. The second part runs only after the column was added, because the
    ''' first Catch throws.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p208()

        Try
            ' Add DateModified field
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE SymbolRootMargin ADD DateModified DATETIME NOT NULL DEFAULT (GETDATE())")
        Catch ex As Exception
            ' The caught exception is written to the log before a generic ArgumentException
            ' replaces it, so the cause is kept in the log only.
            PexErrorLog.Write("Update 208: Failed to modify SymbolRootMargin structure.")
            PexErrorLog.Write(ex)
            Throw New ArgumentException("Exception Occured")
        End Try

        ' This line is reached only when the ALTER succeeded.
        PexErrorLog.Write("Update 208: Successfully updated SymbolRootMargin table.")

        Try
            ' Update root symbols for futures
            Dim SqlStr As String
            ' InstrumentCategory 0 selects the instruments this step treats as futures, and only
            ' their names are read.
            SqlStr = "SELECT Name FROM Instrument WHERE InstrumentCategory=0"
            Dim futList As New List(Of String)
            ' The callback adds each name and returns True for every row, so futList ends up
            ' holding all matching names in read order.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteReader(SqlStr, Function(dr)
                                                                               futList.Add(dr.GetString(0))
                                                                               Return True
                                                                           End Function)

            PexErrorLog.Write("Update 208: Symbols to update root symbol for : " & Convert.ToString(futList.Count))

            ' With no such instruments, nothing is looked up, updated or deleted.
            If futList.Count > 0 Then
                ' The records come from the market data provider. A name the provider does not
                ' return gets no update here and is deleted further down.
                Dim instList As IList(Of InstrumentRecord) = GetInstrumentRecords(futList)
                ' One parameterised command is reused for every instrument, and only its two
                ' values change on each pass.
                Dim fSqlCmd As New SqlCeCommand("UPDATE Instrument SET SymbolRoot=@SymbolRoot WHERE Name=@SymbolName")
                fSqlCmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 100)
                fSqlCmd.Parameters.Add("@SymbolName", SqlDbType.NVarChar, 100)

                ' config is created once and is used only for the InitialCapital lookup when an
                ' instrument has no margin.
                Dim config As New dspConfig
                For Each instRecord As InstrumentRecord In instList
                    fSqlCmd.Parameters("@SymbolRoot").Value = instRecord.SymbolRoot
                    fSqlCmd.Parameters("@SymbolName").Value = instRecord.Symbol
                    PexErrorLog.WriteArgs("Upgrade208: Fixing the root symbol for ", instRecord.Symbol, " to ", instRecord.SymbolRoot)
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(fSqlCmd)

                    ' A margin row is added only for roots that IsRootMarginExist does not report.
                    ' The row uses the instrument's margin and description together with a
                    ' currency symbol.
                    If dspConfig.IsRootMarginExist(instRecord.SymbolRoot) = False Then
                        ' Add missing symbol root margin in case it doesn't exist before.
                        Dim curSymbol As String = teldeviaCustomization.Instance().UserCurrencySymbol
                        ' Worked example: an InitialCapital setting of 100000 gives a margin of
                        ' 10000, and that value is what AddSymbolRootMargin receives.
                        If instRecord.Margin = 0 Then
                            ' In case the margin is not set before, then set default margin to 10% of capital.
                            instRecord.Margin = Convert.ToDouble(config.GetInfoValue("InitialCapital")) * 0.1
                        End If
                        dspCurrency.TryGetCurrencySymbol(instRecord.BaseCurrency, curSymbol)
                        dspConfig.AddSymbolRootMargin(instRecord.SymbolRoot, instRecord.Margin, instRecord.Description, curSymbol, False)
                    End If
                Next

                ' Collects the symbols the provider did return; the list is sized to the record
                ' count.
                Dim instSymbols As New List(Of String)(instList.Count)
                For Each instRecord As InstrumentRecord In instList
                    instSymbols.Add(instRecord.Symbol)
                Next

                ' Set difference to find all symbols that don't have a root symbol, these would be excluded from the Database
                Dim delSymbols As IEnumerable(Of String) = futList.Except(instSymbols)
                ' Except yields distinct names, so a name listed twice in futList is deleted once.
                ' Count runs the set difference, and the loop then enumerates it again.
                If delSymbols.Count > 0 Then
                    Dim delCmd As New SqlCeCommand
                    Dim delList As New CommaDelimitedStringCollection
                    For Each symbol As String In delSymbols
                        ' Parameter names are numbered by the parameter count before each Add.
                        ' Three names give @Name0, @Name1 and @Name2, which the collection joins
                        ' with commas, giving the text IN (@Name0,@Name1,@Name2).
                        Dim paramName As String = "@Name" & Convert.ToString(delCmd.Parameters.Count)
                        delList.Add(paramName)
                        delCmd.Parameters.Add(paramName, SqlDbType.NVarChar, 100).Value = symbol
                    Next
                    Dim sqlBuilder As New Text.StringBuilder("DELETE FROM Instrument WHERE Name IN (")
                    sqlBuilder.Append(delList.ToString).Append(")")
                    delCmd.CommandText = sqlBuilder.ToString
                    ' Only names missing from the provider's records are deleted. The symbols
                    ' travel as parameter values and never become part of the SQL text.
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(delCmd)

                End If
            End If

        Catch ex As Exception
            PexErrorLog.Write("Update 208: Failed to update Future symbol roots")
            PexErrorLog.Write(ex.Message)
            ' Throw passes the caught exception and its stack to the caller, unlike the
            ' ArgumentException thrown when the column change fails.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the stored component descriptions through UpdateComponentDescription. Any failure
    ''' is logged and rethrown as a generic ArgumentException.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p209()
        Try
            UpdateComponentDescription()
        Catch ex As Exception
            PexErrorLog.Write("Update 209: Failed to update component descriptions using regional strings.")
            PexErrorLog.Write(ex)
            Throw New ArgumentException("Exception Occured")
        End Try

    End Sub

    Private Sub PerformMainUpdate2p0p210()
        ' Widens Analysis.Name through a connection of its own to the database file, built from
        ' the database directory and DATABASENAME rather than taken from the pool.
        Dim clsCnt As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, DATABASENAME)))

        Dim sqlCmd As String
        sqlCmd = "alter table Analysis alter column [Name] nvarchar(250) not null"
        Try
            clsCnt.Open()
            ExecuteSqlCeCommand(clsCnt, sqlCmd)
        Catch ex As Exception
            PexErrorLog.Write("Update 210: Failed to increase the size of the Name field in the Analysis table.")
            PexErrorLog.Write(ex)
            Throw New ArgumentException("Exception Occured")
        Finally
            ' Finally closes and disposes the connection whether the ALTER succeeded or the
            ' ArgumentException is on its way out.
            clsCnt.Close()
            clsCnt.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' alterCommissionSlippage211 runs outside the Try, so an exception from it leaves this method
    ''' before any row is read or any success is logged. The three later passes run in order:
    ''' category rows, then strategy group keys, then the results databases.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p211()
        ' Modify CommissionSlippage structure
        alterCommissionSlippage211()
        PexErrorLog.Write("Update 211: Successfully updated CommissionSlippage table.")

        ' Update CSCategory
        Dim colCShares As New List(Of InstrumentCommissionSlippageDefaultRecord1)
        ' Nothing means no category has been read yet, so the first row always starts a chain. The
        ' chain list and both sums live outside the lambdas, so they carry over from one row's
        ' callback to the next.
        Dim lastCSCateg As Nullable(Of enumCSCategory) = Nothing
        Dim sumPosValue As Double = 0
        Dim sumCommission As Double = 0

        ' Just finished a category, calculate the weighted average and adjust all commissions.
        ' Called when a row starts a new category, and after the read for the last one.
        Dim finishCategory As Action = Sub()
            ' Every record of the category gets the same amount and method.
            ' GetTotalPositionsForCategory returns one count per category, so each row adds the
            ' same weight N and the average equals the plain mean of the rows' amounts. For
            ' example, rows of 5 and 3 with N=10 give 80/20=4. When the table's first row calls
            ' this, the list is still empty and nothing is added.
            For Each cs As InstrumentCommissionSlippageDefaultRecord1 In colCShares
                If sumPosValue > 0 Then
                    ' Avoid divide by zero, based on multiplication value of CommissionPerContract.
                    Dim avgCommission As Double = sumCommission / sumPosValue
                    cs.CommissionAmount = avgCommission
                    cs.CommissionCalculationMethod = enumCommissionMethod.cmPerContract
                Else
                    ' For those categories that have no assets, then simply set commission to their default values.
                    cs.CommissionAmount = 4
                    cs.CommissionCalculationMethod = enumCommissionMethod.cmPerTrade
                End If
            Next

            ' Save the Currently records
            m_CSRecList.AddRange(colCShares)
        End Sub

        Try
            ' Query all existing records
            Dim SqlStr As String
            ' Ordering by CSCategory keeps each category's rows together, which the chain
            ' detection depends on. A category whose rows were split by others would be averaged
            ' as separate chains.
            SqlStr = "SELECT * FROM CommissionSlippage Order By CSCategory"
            Data.DatabasePool.Instance(DATABASENAME).ExecuteReader(SqlStr, Function(dr)
                                            Try
                                                Dim CSRec As New InstrumentCommissionSlippageDefaultRecord1(dr)
                                                ' A chain starts on the first row and whenever the
                                                ' category differs from the one seen last.
                                                If Not lastCSCateg.HasValue OrElse CSRec.CSCategory <> lastCSCateg Then
                                                    finishCategory()

                                                    ' Starting a new chain of records
                                                    colCShares = New List(Of InstrumentCommissionSlippageDefaultRecord1)
                                                    lastCSCateg = CSRec.CSCategory

                                                    ' Clear the sum values
                                                    sumCommission = 0
                                                    sumPosValue = 0
                                                End If
                                                ' Every row, the first of its category too, adds its assets to the chain
                                                Dim nTotalPos As Integer = GetTotalPositionsForCategory(CSRec.CSCategory)
                                                sumPosValue += nTotalPos
                                                sumCommission += CSRec.CommissionAmount * nTotalPos
                                                colCShares.Add(CSRec)

                                                Return True
                                            Catch ex As Exception
                                                ' A row that cannot be turned into a record, or
                                                ' whose count query fails, is neither summed nor
                                                ' kept, and the callback returns False for it.
                                                Return False
                                            End Try
                                        End Function)

            ' The last category has no row after it, so it is finished here.
            finishCategory()

            PexErrorLog.Write("Update 211: Categories to update commission for : " & Convert.ToString(m_CSRecList.Count))

            If m_CSRecList.Count > 0 Then
                ' The UPDATE matches a whole category, so a category with several records is
                ' written several times with identical values.
                Dim fSqlCmd As New SqlCeCommand("UPDATE CommissionSlippage SET CommissionMethod=@CommissionMethod, CommissionAmount=@CommissionAmount WHERE CSCategory=@CSCategory")
                fSqlCmd.Parameters.Add("@CommissionMethod", SqlDbType.Int)
                fSqlCmd.Parameters.Add("@CommissionAmount", SqlDbType.Float)
                fSqlCmd.Parameters.Add("@CSCategory", SqlDbType.Int)

                For Each comSlipRecord As InstrumentCommissionSlippageDefaultRecord1 In m_CSRecList
                    fSqlCmd.Parameters("@CommissionMethod").Value = comSlipRecord.CommissionCalculationMethod
                    fSqlCmd.Parameters("@CommissionAmount").Value = comSlipRecord.CommissionAmount
                    fSqlCmd.Parameters("@CSCategory").Value = comSlipRecord.CSCategory
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(fSqlCmd)
                Next
            End If

            PexErrorLog.Write("Update 211: Convert Strategy Groups to update commission")
            ' Only the two old commission keys are read, grouped by StrategyGroupID. Within a
            ' group, ConfigKey DESC puts CommissionPerTrade before CommissionPerContract, so the
            ' group's first row sets its type and amount.
            SqlStr = "SELECT * FROM StrategyGroup_Config Where ConfigKey IN ('CommissionPerTrade', 'CommissionPerContract') Order By StrategyGroupID, ConfigKey DESC"
            Dim dicSTGroups As New Dictionary(Of Integer, Tuple(Of enumCommissionMethod, Double))
            ' These values outlive each callback. A currentSTGID of 0 means no group has been read
            ' yet, and a group reaches dicSTGroups only when the next group's first row arrives,
            ' or after the read ends.
            Dim currentSTGID As Integer = 0
            Dim currentCommissionType As String = ""
            Dim currentCommissionTypeValue As String = ""
            Dim currentCommissionValue As Double = 0
            Dim newCommissionMethod As enumCommissionMethod = enumCommissionMethod.cmPerTrade
            Data.DatabasePool.Instance(DATABASENAME).ExecuteReader(SqlStr, Function(dr)
                                            ' Both locals are reset on every row, so a group whose
                                            ' first key matches neither constant is stored with
                                            ' the amount 4.
                                            Dim newCommissionValue As Double = 4
                                            Dim newCommissionPercentValue As Double = 0
                                            Try
                                                Dim stGroupID As Integer = dr.GetInt32(dr.GetOrdinal("StrategyGroupID"))
                                                Dim confKey As String = dr.GetString(dr.GetOrdinal("ConfigKey"))
                                                Dim confValue As String = dr.GetString(dr.GetOrdinal("ConfigValue"))
                                                If stGroupID <> currentSTGID Then
                                                    ' The first group has no predecessor, so nothing is
                                                    ' flushed while currentSTGID is still 0.
                                                    If currentSTGID > 0 Then
                                                        ' Process the information of the last strategy group
                                                        If currentCommissionType = pmStruct.pmConstants.ConfigTxtCommission Then
                                                            ' Override the previous configuration value
                                                            newCommissionMethod = enumCommissionMethod.cmPerTrade
                                                            newCommissionValue = currentCommissionValue
                                                        ElseIf currentCommissionType = pmStruct.pmConstants.ConfigCommission Then
                                                            newCommissionMethod = enumCommissionMethod.cmPerContract
                                                            newCommissionValue = currentCommissionValue
                                                        End If
                                                        dicSTGroups.Add(currentSTGID, New Tuple(Of enumCommissionMethod, Double)(newCommissionMethod, newCommissionValue))
                                                    End If

                                                    currentSTGID = stGroupID
                                                    ' The key is compared only after Trim and ToLower.
                                                    ' Only the first row of a group sets the type and
                                                    ' the amount, and later rows of the same group never
                                                    ' change them.
                                                    currentCommissionType = confKey.Trim.ToLower
                                                    currentCommissionValue = Convert.ToDouble(confValue)
                                                Else
                                                    ' Process the information of the secondary rows
                                                    If currentCommissionType = pmStruct.pmConstants.ConfigCommission Then
                                                        newCommissionMethod = enumCommissionMethod.cmPerContract
                                                        newCommissionValue = currentCommissionValue
                                                        newCommissionPercentValue = Convert.ToDouble(confValue)
                                                    Else
                                                        PexErrorLog.WriteArgs("Strategy Group ID {0} skipped for Commission/Slippage upgrade.", currentSTGID)
                                                    End If
                                                End If
                                            Catch ex As Exception

                                            End Try

                                            Return True
                                        End Function)
            ' The last group has no next group to flush it, so it is added here.
            If currentSTGID > 0 Then dicSTGroups.Add(currentSTGID, New Tuple(Of enumCommissionMethod, Double)(If(currentCommissionType = pmStruct.pmConstants.ConfigCommission, enumCommissionMethod.cmPerContract, enumCommissionMethod.cmPerTrade), currentCommissionValue))

            PexErrorLog.Write("Update 211: onvert Strategy Groups to update commission for : " & Convert.ToString(dicSTGroups.Count))

            ' Clear the existing configuration values for CommissionPerTrade and CommissionPerContract
            SqlStr = "DELETE FROM StrategyGroup_Config Where ConfigKey IN ('CommissionPerTrade', 'CommissionPerContract')"
            ' The old keys are deleted for every group, even when dicSTGroups is empty, and only
            ' the groups in the dictionary get new rows.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(SqlStr)

            If dicSTGroups.Count > 0 Then
                ' Add all existing records into data table
                Dim fSqlCmd As New SqlCeCommand("Insert into StrategyGroup_Config (StrategyGroupID, ConfigKey, ConfigValue) Values (@StrategyGroupID,@ConfKey,@ConfVal)")
                fSqlCmd.Parameters.Add("@StrategyGroupID", SqlDbType.Int)
                fSqlCmd.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50)
                fSqlCmd.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200)

                ' Each group gets three rows: CommissionMethod, then CommissionAmount written with
                ' Convert.ToString of the Double, then CommissionPercent fixed at "0". The same
                ' command is reused with only the key and value changed.
                For Each kvp As KeyValuePair(Of Integer, Tuple(Of enumCommissionMethod, Double)) In dicSTGroups
                    fSqlCmd.Parameters("@StrategyGroupID").Value = kvp.Key
                    fSqlCmd.Parameters("@ConfKey").Value = "CommissionMethod"
                    ' Convert.ToString takes its Integer overload for the enum, so the number is
                    ' stored (0 or 1), as pcStrategyGroupProperties reads it back.
                    fSqlCmd.Parameters("@ConfVal").Value = Convert.ToString(kvp.Value.Item1)
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(fSqlCmd)

                    fSqlCmd.Parameters("@ConfKey").Value = "CommissionAmount"
                    fSqlCmd.Parameters("@ConfVal").Value = Convert.ToString(kvp.Value.Item2)
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(fSqlCmd)

                    fSqlCmd.Parameters("@ConfKey").Value = "CommissionPercent"
                    fSqlCmd.Parameters("@ConfVal").Value = "0"
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(fSqlCmd)
                Next
            End If

            ' Also need to update the StrategyGroupID config values for results DB
            UpdateResultsDB1p0p211()

        Catch ex As Exception
            PexErrorLog.Write("Update 211: Failed to update Commission/Slippage record")
            PexErrorLog.Write(ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Calls the per-file upgrade for each ID GetExecutionIDs returns. When it returns Nothing, no
    ''' results database is touched.
    ''' </summary>
    Private Sub UpdateResultsDB1p0p211()
        Dim lstResultsDB As Integer() = GetExecutionIDs()
        If lstResultsDB IsNot Nothing Then
            For x As Integer = 0 To lstResultsDB.Length - 1
                UpdateResultsDB2p0p211(lstResultsDB(x))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Filled by finishCategory during step 211 and read by that step's UPDATE loop; it is held on
    ''' the instance rather than as a local.
    ''' </summary>
    Private m_CSRecList As New List(Of InstrumentCommissionSlippageDefaultRecord1)

    ''' <summary>
    ''' Adds the descriptions of the commission and slippage a backtest ran with to Execution. A
    ''' failure, such as columns that already exist, is only logged.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p212()
        Try
            ' A single ALTER adds both columns as nullable, so existing rows need no values.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Execution ADD CommissionDesc nvarchar(500) NULL, SlippageDesc nvarchar(500) NULL")
        Catch ex As Exception
            PexErrorLog.Write("Update 212: Failed to add the commission and slippage descriptions to the Execution table.")
            PexErrorLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the portfolio's currency to Portfolio; existing portfolios get the user's currency,
    ''' as a new portfolio does. If the column cannot be added, nothing is set.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p213()
        Try
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Portfolio ADD Currency nvarchar(10) NULL")
            ' The UPDATE has no WHERE clause, so every existing portfolio row gets the user's ISO
            ' currency code. It runs only if the ALTER did not throw.
            Using cmd As New SqlCeCommand("UPDATE Portfolio SET Currency=@Currency")
                cmd.Parameters.Add("@Currency", SqlDbType.NVarChar, 10).Value = teldeviaCustomization.Instance().UserISOCurrencySymbol
                Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(cmd)
            End Using
        Catch ex As Exception
            PexErrorLog.Write("Update 213: Failed to add the Currency field to the Portfolio table.")
            PexErrorLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the LastProcessed field to the Portfolio table; existing portfolios keep NULL until
    ''' they are next processed. A failure is only logged.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p214()
        Try
            ' The column is nullable, so the ALTER needs no default for existing rows.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Portfolio ADD LastProcessed datetime NULL")
        Catch ex As Exception
            PexErrorLog.Write("Update 214: Failed to add the LastProcessed field to the Portfolio table.")
            PexErrorLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the description each component reports in its own (regional) strings. A component
    ''' whose DLL is not found reports no name and keeps its stored description.
    ''' </summary>
    Private Sub UpdateComponentDescription()
        Dim ids As New List(Of Integer)
        ' All IDs are read into a list first, so the reader has finished before any UPDATE touches
        ' the same table.
        Data.DatabasePool.Instance(DATABASENAME).ExecuteReader("SELECT ComponentID FROM Component", Function(dr)
                                                                                                       ids.Add(GetDBInteger(dr, "ComponentID"))
                                                                                                       Return True
                                                                                                   End Function)
        ' A single dspStrategy serves every lookup by ID.
        Dim strategies As New dspStrategy
        Using cmd As New SqlCeCommand("UPDATE Component SET ComponentDescr=@ComponentDescr WHERE ComponentID=@ComponentID")
            cmd.Parameters.Add("@ComponentDescr", SqlDbType.NVarChar, 1024)
            cmd.Parameters.Add("@ComponentID", SqlDbType.Int)
            For Each id As Integer In ids
                Dim comp As ComponentInfo = strategies.ComponentByID(id)
                If Not String.IsNullOrEmpty(comp.Name) Then
                    ' Both values are set before each execute, because the reused command would
                    ' otherwise keep the previous component's values.
                    cmd.Parameters("@ComponentDescr").Value = comp.Description
                    cmd.Parameters("@ComponentID").Value = id
                    Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQueryCmd(cmd)
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Brings one run's results database to version 2.0.211: the commission columns of
    ''' Instrument, and each strategy group's commission keys turned into CommissionMethod,
    ''' CommissionAmount and CommissionPercent as in the main database. A run without a results
    ''' file is skipped.
    ''' </summary>
    Private Sub UpdateResultsDB2p0p211(ByVal executionID As Integer)
        ' For execution ID 12, the file is Results\pexResultDB12.sdf under the database directory.
        Dim dbFile As String = IO.Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "Results", "pexResultDB" & executionID.ToString & ".sdf")
        If Not IO.File.Exists(dbFile) Then Exit Sub
        Using cn As New SqlCeConnection(ConnectString(dbFile))
            cn.Open()
            ' Each column is added in its own Try, so an existing CommissionAmount column does not
            ' stop CommissionPercent from being added. Failures are only logged.
            For Each column As String In {"CommissionAmount", "CommissionPercent"}
                Try
                    ExecuteSqlCeCommand(cn, "ALTER TABLE Instrument ADD " & column & " float")
                Catch ex As Exception
                    PexErrorLog.Write(ex.Message)
                End Try
            Next

            ' ConfigKey DESC puts a group's per-trade key first, and the first row decides.
            Dim groups As New Dictionary(Of Integer, Tuple(Of enumCommissionMethod, Double))
            ' Runs the same query and ordering as the main database step, on this file's own
            ' connection.
            Using cmd As New SqlCeCommand("SELECT StrategyGroupID, ConfigKey, ConfigValue FROM StrategyGroup_Config Where ConfigKey IN ('CommissionPerTrade', 'CommissionPerContract') Order By StrategyGroupID, ConfigKey DESC", cn)
                Using dr As SqlCeDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        Dim amount As Double
                        ' The first parsable row of each group wins. If a group's first value does
                        ' not parse, its next row is tried. After Trim and ToLower, a key equal to
                        ' ConfigTxtCommission gives per trade and any other key gives per
                        ' contract.
                        If Not groups.ContainsKey(dr.GetInt32(0)) AndAlso Double.TryParse(dr.GetString(2), amount) Then
                            groups.Add(dr.GetInt32(0), Tuple.Create(If(dr.GetString(1).Trim.ToLower = pmStruct.pmConstants.ConfigTxtCommission, enumCommissionMethod.cmPerTrade, enumCommissionMethod.cmPerContract), amount))
                        End If
                    End While
                End Using
            End Using

            ' The old keys are removed before the new ones are inserted, so each group ends up
            ' holding only the new set.
            ExecuteSqlCeCommand(cn, "DELETE FROM StrategyGroup_Config Where ConfigKey IN ('CommissionPerTrade', 'CommissionPerContract')")
            Using cmd As New SqlCeCommand("Insert into StrategyGroup_Config (StrategyGroupID, ConfigKey, ConfigValue) Values (@StrategyGroupID,@ConfKey,@ConfVal)", cn)
                cmd.Parameters.Add("@StrategyGroupID", SqlDbType.Int)
                cmd.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50)
                cmd.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200)
                For Each kvp As KeyValuePair(Of Integer, Tuple(Of enumCommissionMethod, Double)) In groups
                    cmd.Parameters("@StrategyGroupID").Value = kvp.Key
                    ' Writes three key/value pairs per group, the same set step 211 writes to the
                    ' main database. The group ID parameter is set once per group.
                    For Each setting As String() In {New String() {"CommissionMethod", Convert.ToString(kvp.Value.Item1)}, New String() {"CommissionAmount", Convert.ToString(kvp.Value.Item2)}, New String() {"CommissionPercent", "0"}}
                        cmd.Parameters("@ConfKey").Value = setting(0)
                        cmd.Parameters("@ConfVal").Value = setting(1)
                        ' Runs on cn, the results file's connection, not through
                        ' Data.DatabasePool.
                        cmd.ExecuteNonQuery()
                    Next
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The number of instruments (assets) whose category belongs to the given commission/slippage
    ''' category.
    ''' </summary>
    Private Function GetTotalPositionsForCategory(ByVal category As Integer) As Integer
        ' The join maps each instrument's InstrumentCategory to its CSCategory. The count is of
        ' instrument rows, so a category with no instruments gives 0, which step 211 turns into
        ' the per-trade amount 4.
        Using cmd As New SqlCeCommand("SELECT COUNT(*) FROM Instrument INNER JOIN InstrumentCategory ON Instrument.InstrumentCategory=InstrumentCategory.InstrumentCategory WHERE InstrumentCategory.CSCategory=@CSCategory")
            cmd.Parameters.Add("@CSCategory", SqlDbType.Int).Value = category
            Return Convert.ToInt32(Data.DatabasePool.Instance(DATABASENAME).ExecuteScalar(cmd))
        End Using
    End Function

    ''' <summary>
    ''' The platform's definitions of the given symbols.
    ''' </summary>
    Private Function GetInstrumentRecords(ByVal symbols As List(Of String)) As IList(Of InstrumentRecord)
        ' CancellationToken.None is passed, so this lookup cannot be cancelled.
        Return dspMarketDataProvider.Instance().GetInstrumentRecords(symbols, Threading.CancellationToken.None)
    End Function

#End Region

End Class
