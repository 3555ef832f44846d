' Applies numbered upgrade steps to the application's SQL Server Compact database: renaming
' ranking components, seeding Config defaults, adding columns, tables and lookup rows, and
' replacing the UpdateSystemGroup procedure. Almost every step opens its own connection from the
' database directory and DATABASENAME, sends its SQL through ExecuteSqlCeCommand, writes failures
' to PexErrorLog, and closes and disposes the connection in Finally. CheckMainUpdate16point1 and
' CheckMainUpdate16point2 compare the stored mMainVersion, mMinorVersion and mRevision with each
' revision threshold in ascending order. For each step they run, they raise ApplyingDBUpdate and
' set the shared mVersionUpdated flag. Most steps wrap each statement in its own Try, so a failed
' statement is logged and the later ones still run.
Imports System.IO
Imports System.Data.SqlServerCe
Imports pmError
Imports System.Reflection
Imports pmInterface
Imports pmEngineWrapper.Global_Declarations

Partial Public Class dspVersion

    ' ***Following are the major revision numbers. **** 
    '   
    ' 1.5.120 (Add RoundedInstance Table)
    ' 1.5.121 (Add calc engine entry to config table. be sure to update revision in both VB and C++ version of UpdateDatabase(int version_major, int version_minor, int revision) function.
    ' 1.5.122  (Add default config values for Rounding and Quantity of Prices per bar.)
    ' 1.5.123 Add BarsRequired column to SystemGroup table.
    'Modify VersionDown.sql and VersionUp.sql scripts to reflect this change.
    ' 1.5.124 (Implement PriceSourceTradingDays)
    ' 1.5.125 (Add LiveExecution Table)
    ' 1.5.126 (St Params 25, Obj 23th Component,Add Default value to Custom Objective columns in Execution Table, change SessionStarTime from NULL to 0, SessioEndtime from NULL to 2359)
    ' 1.5.127 (Adding Custom Result Column to Analysis table)
    ' 1.5.128 (Adding XLS Rank Import Component.)
    ' 1.5.129 (StartEndTime in Instrument = Start/End)
    ' 1.5.130 (Symbol dlg menu-> shows only Add Selected/ Add & Exit)
    ' 1.5.131 (PriceMapperSource edit )
    ' 1.5.132 (Strategy dialog 2nd tab, w-a, w-b remove)

    Private Sub UpdateRankingStrategyNames1p5p122()
        ' Each step builds a fresh connection to the same database file and releases it in its own
        ' Finally, so steps can run in any order without sharing an open connection.
        Dim myCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand
        Dim strsql As String = ""

        Try
            myCon.Open()
            Try
                ' Each rename matches on the exact old value, so rows that already hold the new
                ' name no longer match. Running this a second time updates nothing.
                strsql = "Update Component Set DLLName='.\Component\pmAvgRank.dll' where DLLname = '.\Component\pexAvgRank.dll'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                ' The old class names use two prefixes ("pexAvgRank.pex…" and "pexAvgRank.ps…"),
                ' so each class gets its own UPDATE with an exact WHERE instead of one pattern
                ' replace.
                strsql = "Update Component Set DLLClass='pmAvgRank.pmWeightedMomentum' where DLLClass = 'pexAvgRank.pexWeightedMomentum'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Update Component Set DLLClass='pmAvgRank.pmAvgRank' where DLLClass = 'pexAvgRank.pexAvgRank'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Update Component Set DLLClass='pmAvgRank.pmMomentum' where DLLClass = 'pexAvgRank.psMomentum'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Update Component Set DLLClass='pmAvgRank.pmPctChangeRanking' where DLLClass = 'pexAvgRank.psPctChangeRanking'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Update Component Set DLLClass='pmAvgRank.pmRSIRanking' where DLLClass = 'pexAvgRank.psRSIRanking'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Update Component Set DLLClass='pmAvgRank.pmRSIHighRank' where DLLClass = 'pexAvgRank.psRSIHighRank'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Update Component Set DLLClass='pmAvgRank.pmRSILowRank' where DLLClass = 'pexAvgRank.psRSILowRank'"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            ' Reached only when Open fails, because every statement below has its own Catch.
            PexErrorLog.Write(ex.Message)
        Finally
            ' Close and Dispose run whether or not Open succeeded, so the database file is never
            ' left held by this step.
            myCon.Close()
            myCon.Dispose()
        End Try

    End Sub

    Private Sub InsertDefaultRounding1p5p122()
        ' Seeds six Config rows: a rounded-quantity value and a rounding method for each of
        ' currency, futures and stocks.
        Dim myCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand
        Dim strsql As String = ""

        Try
            myCon.Open()
            Try
                ' Each key is inserted by its own statement. If one insert fails, the failure is
                ' logged and the other keys are still written.
                strsql = "Insert Into Config (ConfigKey, ConfigValue) Values('RoundedQtyCurrency','0') "
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Insert Into Config (ConfigKey, ConfigValue) Values('RoundedQtyFutures','1') "
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Insert Into Config (ConfigKey, ConfigValue) Values('RoundedQtyStocks','1') "
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Insert Into Config (ConfigKey, ConfigValue) Values('RoundingMethodCurrency','NoRounding') "
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Insert Into Config (ConfigKey, ConfigValue) Values('RoundingMethodFutures','RoundDown') "
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "Insert Into Config (ConfigKey, ConfigValue) Values('RoundingMethodStocks','RoundDown') "
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            myCon.Close()
            myCon.Dispose()
        End Try

    End Sub

    Private Sub AddSystemGroupTable1p5p123()
        Dim myCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        ' Both new columns are nullable, so the ALTER succeeds on a table that already has rows.
        ' The updates below then fill in the values.
        Dim strsql As String = "Alter Table SystemGroup ADD "
        strsql &= "BarsRequired int null, RankingBarsRequired int NULL"
        Try
            myCon.Open()
            Try
                ' A failed ALTER is only logged. The updates below still run, so they succeed
                ' whenever the columns already exist.
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            ' Sets each group's BarsRequired to the largest BarsReferenced among the strategy
            ' instances linked to it through systemgroup_strategyInstance. For example, a group
            ' linked to instances with 20 and 35 gets 35. A group with no linked instance gets
            ' NULL from the subquery.
            strsql = "Update SystemGroup Set BarsRequired=("
            strsql &= "select max(BarsReferenced) from strategyinstance "
            strsql &= "inner join systemgroup_strategyInstance on strategyinstance.id = systemgroup_strategyInstance.strategyinstanceid "
            strsql &= "where SystemGroup.id=systemgroup_strategyInstance.systemgroupid)"

            Try
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            ' Fills the NULLs left by the previous statement (groups with no linked instances)
            ' with 50. It must run after the max() update, or those groups would stay NULL.
            strsql = "Update SystemGroup Set BarsRequired=50 where BarsRequired is null"
            Try
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            ' Groups with a ranking component (rankingcomponentid > 0) get 25, and groups with
            ' rankingcomponentid = 0 get 0. Rows whose rankingcomponentid is NULL or negative
            ' match neither WHERE and keep NULL.
            strsql = "Update SystemGroup Set RankingBarsRequired=25 where rankingcomponentid>0"
            Try
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

            strsql = "Update SystemGroup Set RankingBarsRequired=0 where rankingcomponentid=0"
            Try
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            ' Reached only when Open fails. The label text differs from this method's name.
            PexErrorLog.Write("Error in alterStrategyTable: " & ex.Message)

        Finally
            myCon.Close()
            myCon.Dispose()
        End Try
    End Sub

    Private Sub AlterSpUpdateSystemGroup1p5p123()
        Dim myCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand
        Dim cmdText As String

        ' Replaces UpdateSystemGroup with an upsert that takes the new BarsRequired and
        ' RankingBarsRequired parameters. It looks the group up by @SystemGroupID when that is >
        ' 0, otherwise by name. COALESCE turns "not found" into -1, which selects the INSERT
        ' branch.
        cmdText = "ALTER PROCEDURE [dbo].[UpdateSystemGroup]" & vbNewLine & vbNewLine & _
                                                   "   @SystemGroupID int," & vbNewLine & _
                                                   " 	@SystemGroupName nvarchar(50)," & vbNewLine & _
                                                   " 	@Compression int," & vbNewLine & _
                                                   " 	@Minutes int," & vbNewLine & _
                                                   " 	@BarsRequired int," & vbNewLine & _
                                                   " 	@RankingComponentID int," & vbNewLine & _
                                                   "   @RankingCompression int," & vbNewLine & _
                                                   "   @RankingMinuteBars int," & vbNewLine & _
                                                   "   @RankingCalcCompression int," & vbNewLine & _
                                                   "   @RankingCalcMinuteBars int," & vbNewLine & _
                                                   "   @RankingFilterMethod int," & vbNewLine & _
                                                   "   @RankingFilterLimit float," & vbNewLine & _
                                                   "   @RankingBarsRequired int," & vbNewLine & _
                                                   " 	@Scaling bit" & vbNewLine & _
                                                   " AS" & vbNewLine & _
                                                   "         BEGIN" & vbNewLine & _
                                                   " 	DECLARE @sysgrpID int" & vbNewLine & vbNewLine & _
                                                   " 	IF @SystemGroupID > 0" & vbNewLine & _
                                                   " 	   SELECT @sysgrpID=ID FROM SystemGroup WHERE ID=@SystemGroupID ;" & vbNewLine & _
                                                   " 	ELSE" & vbNewLine & _
                                                   " 	   SELECT @sysgrpID=ID FROM SystemGroup WHERE [Name]=@SystemGroupName ;" & vbNewLine & vbNewLine & _
                                                   "     SET @sysgrpID=COALESCE(@sysgrpID,-1)" & vbNewLine & _
                                                   " 	IF @sysgrpID = -1" & vbNewLine & _
                                                   " 		BEGIN" & vbNewLine & _
                                                   " 			-- Insert:" & vbNewLine & _
                                                   " 			INSERT INTO SystemGroup (Modified,[Name],Compression,Minutes,BarsRequired," & vbNewLine & _
                                                   " 				 RankingComponentID,RankingCompression,RankingMinuteBars," & vbNewLine & _
                                                   " 				 RankingCalcCompression,RankingCalcMinuteBars,RankingFilterMethod," & vbNewLine & _
                                                   " 				 RankingFilterLimit,RankingBarsRequired,Scaling)" & vbNewLine & _
                                                   " 			VALUES (GetDate(),@SystemGroupName,@Compression,@Minutes,@BarsRequired," & vbNewLine & _
                                                   " 				 @RankingComponentID,@RankingCompression,@RankingMinuteBars," & vbNewLine & _
                                                   " 				 @RankingCalcCompression,@RankingCalcMinuteBars,@RankingFilterMethod," & vbNewLine & _
                                                   " 				 @RankingFilterLimit,@RankingBarsRequired,@Scaling);" & vbNewLine & _
                                                   " 			SET @sysgrpID = IDENT_CURRENT('SystemGroup')" & vbNewLine & _
                                                   " 			SET @sysgrpID=COALESCE(@sysgrpID,-2)" & vbNewLine & _
                                                   "                         End" & vbNewLine & _
                                                   " 	ELSE" & vbNewLine & _
                                                   " 		BEGIN	" & vbNewLine & _
                                                   " 			-- Update:" & vbNewLine & _
                                                   " 			UPDATE SystemGroup " & vbNewLine & _
                                                   " 			SET Modified = GetDate()," & vbNewLine & _
                                                   " 			    [Name] = @SystemGroupName," & vbNewLine & _
                                                   " 			    Compression = @Compression," & vbNewLine & _
                                                   " 		        BarsRequired=@BarsRequired," & vbNewLine & _
                                                   " 		        Minutes=@Minutes," & vbNewLine & _
                                                   " 				RankingComponentID=@RankingComponentID," & vbNewLine & _
                                                   " 				RankingCompression=@RankingCompression," & vbNewLine & _
                                                   " 				RankingMinuteBars=@RankingMinuteBars," & vbNewLine & _
                                                   " 				RankingCalcCompression=@RankingCalcCompression," & vbNewLine & _
                                                   " 				RankingCalcMinuteBars=@RankingCalcMinuteBars," & vbNewLine & _
                                                   " 				RankingFilterMethod=@RankingFilterMethod," & vbNewLine & _
                                                   " 				RankingFilterLimit=@RankingFilterLimit," & vbNewLine & _
                                                   " 				RankingBarsRequired=@RankingBarsRequired," & vbNewLine & _
                                                   " 				Scaling=@Scaling" & vbNewLine & _
                                                   " 			WHERE ID = @sysgrpID; " & vbNewLine & _
                                                   "                         End" & vbNewLine & _
                                                   " 	RETURN @sysgrpID;" & vbNewLine & _
                                                   "                         End"
        Try

            myCon.Open()
            Try
                ' The whole procedure text is sent as one command. A failure is logged and leaves
                ' the previous procedure definition in place.
                ExecuteSqlCeCommand(myCon, cmdText)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try


        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            myCon.Close()
            myCon.Dispose()
        End Try
    End Sub

    Private Sub CreatePricePDBFiles1p5p124()
        Try
            ' The price component is expected as "<mPriceRetriever>.dll" in the base directory. If
            ' the file is missing, the step only logs and returns.
            Dim strDLLFullPath As String = IO.Path.Combine(dspDirectoryMapper.Instance.Base, mPriceRetriever & ".dll")
            Dim dllFile As New IO.FileInfo(strDLLFullPath)
            If Not dllFile.Exists() Then
                PexErrorLog.Write("Prices Manager component " & strDLLFullPath & " was not found.")
            Else
                Dim priceDetailSupport1p5p124 As Assembly = Nothing

                Try

                    ' Loads that assembly and creates "<mPriceRetriever>.DataAdapterHelper" with a
                    ' case-sensitive lookup (ignoreCase False), cast to IpmPriceManager.
                    ' CreateInstance returns Nothing when the type is not found, and CType of
                    ' Nothing leaves pMgr Nothing rather than throwing.
                    priceDetailSupport1p5p124 = Assembly.LoadFrom(strDLLFullPath)
                    ' prepare the Price installer object for use
                    pMgr = CType(priceDetailSupport1p5p124.CreateInstance(mPriceRetriever & ".DataAdapterHelper", False), IpmPriceManager)
                    Dim DataDir As String = mInstallDataPath & "DataFiles\"


                Catch ex As Exception
                    PexErrorLog.Write("Error Creating Price Daily Bar Timing files - " & ex.Message)
                Finally
                    ' Clears the shared pMgr field and the assembly reference on every path, so no
                    ' helper instance outlives this step.
                    pMgr = Nothing
                    priceDetailSupport1p5p124 = Nothing

                End Try
            End If
        Catch ex As Exception
            PexErrorLog.Write("Error Creating Price Daily Bar Timing files - " & ex.Message)
        End Try


    End Sub

    Private Sub PerformMainUpdate1p5p125()
        Dim myCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand

        Dim strsql As String = ""
        Try
            myCon.Open()
            ' Creates LiveExecution with an IDENTITY key starting at 1 and stepping by 1.
            ' PortfolioID is required and the name is optional.
            strsql = "CREATE TABLE [LiveExecution]("
            strsql &= "	[LiveID] int IDENTITY(1,1) NOT NULL, "
            strsql &= "	[PortfolioID] int NOT NULL, "
            strsql &= "	[LiveExecutionName] nvarchar(128) NULL, "
            strsql &= "CONSTRAINT [PK_LiveExecution] PRIMARY KEY ([LiveID]))"

            ExecuteSqlCeCommand(myCon, strsql)
            ' Set only when CREATE TABLE succeeds. There is no inner Try here, so an existing
            ' table raises, gets logged, and skips this line.
            mVersionUpdated = True
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 1.5.125: " & ex.Message)
        Finally
            myCon.Close()
            myCon.Dispose()
        End Try
    End Sub

    Private Sub CheckMainUpdate16point1()
        ' The outer gate requires both mMainVersion <= 1 and mMinorVersion <= 6. With 1.7.x
        ' nothing runs; with 0.9.x nothing runs either, because 9 > 6.
        If mMainVersion <= 1 AndAlso mMinorVersion <= 6 Then
            ' The thresholds are checked in ascending order and are not exclusive. With mRevision
            ' = 126, this block is skipped but 127 and 128 both run. With mRevision = 120, all
            ' three run.
            If mRevision < 126 Then ' Apply the update for version 1.6.126 
                PexErrorLog.Write("Apply 1.6.126 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.6.126")
                ' Runs in order: component type 23 first, then the Instrument session defaults,
                ' then the new Execution columns. Each call handles its own errors, so
                ' mVersionUpdated is set even if one of them failed.
                AddCustomObjectiveComponent16126()
                UpdateSessionStartEnd16126()
                alterExecutionTable16126()
                mVersionUpdated = True
            End If
            If mRevision < 127 Then ' Apply the update for version 1.6.127 
                PexErrorLog.Write("Apply 1.6.127 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.6.127")
                alterAnalysisTable16127()
                mVersionUpdated = True
            End If
            ' Unlike the other steps in this method, this one writes no log line before it raises
            ' the event.
            If mRevision < 128 Then ' Apply the update for version 1.6.128
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.6.128")
                insertComponents16128()

                mVersionUpdated = True
            End If
        End If

    End Sub

    Private Sub CheckMainUpdate16point2()
        ' Uses the same version gate as CheckMainUpdate16point1. It covers revisions 129 and 130,
        ' checked in ascending order.
        If mMainVersion <= 1 AndAlso mMinorVersion <= 6 Then

            ' With mRevision = 129 only the rename below runs. With mRevision = 128 both run,
            ' adding price source 8 before renaming price source 5.
            If mRevision < 129 Then ' Apply the update for version 1.6.129
                PexErrorLog.Write("Apply 1.6.129 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.6.129")
                AddeSignalStandardPriceSource16129()
                mVersionUpdated = True
            End If
            If mRevision < 130 Then ' Apply the update for version 1.6.130
                PexErrorLog.Write("Apply 1.6.130 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.6.130")
                RenameeSignalDesktopPriceSource16130()
                mVersionUpdated = True
            End If
        End If

    End Sub

    Private Sub AddCustomObjectiveComponent16126()
        Dim pmCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))


        Try
            pmCon.Open()
            Dim SQL As String
            ' Registers component type 23 with TradingStrategy 0. It is a single statement, so a
            ' failure goes straight to the outer Catch and is logged.
            SQL = "INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) "
            SQL &= "VALUES (23, 'Optimization Objective', 0)"
            ExecuteSqlCeCommand(pmCon, SQL)

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            pmCon.Close()
            pmCon.Dispose()
        End Try
    End Sub

    Private Sub UpdateSessionStartEnd16126()
        Dim myCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand

        Dim strsql As String = ""
        Try
            myCon.Open()
            ' Only rows where both session times are NULL are changed, to 0 and 2359. A row with
            ' just one NULL keeps both of its values.
            strsql = "Update Instrument Set SessionStartTime=0, SessionEndTime=2359 where SessionStartTime is null AND SessionEndTime is null"
            ExecuteSqlCeCommand(myCon, strsql)
            ' Also set by the caller, CheckMainUpdate16point1, whether or not this update
            ' succeeded.
            mVersionUpdated = True
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 1.6.126: " & ex.Message)
        Finally
            myCon.Close()
            myCon.Dispose()
        End Try
    End Sub

    Private Sub alterExecutionTable16126()
        Dim pmCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        ' CustomObjectiveID is NOT NULL, so DEFAULT(0) WITH VALUES gives existing Execution rows
        ' 0. CustomObjective stays NULL for them.
        Dim strSQL As String = "Alter Table Execution ADD CustomObjective nvarchar(100) NULL, " & _
            "CustomObjectiveID int NOT NULL DEFAULT(0) WITH VALUES"
        Try
            pmCon.Open()
            Try
                ExecuteSqlCeCommand(pmCon, strSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write("Error in alterExecutionTable16126: " & ex.Message)

        Finally
            pmCon.Close()
            pmCon.Dispose()
        End Try
    End Sub

    Private Sub alterAnalysisTable16127()
        Dim pmCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        ' Both new Analysis columns are nullable, so existing rows keep NULL until an analysis
        ' writes a custom result.
        Dim strSQL As String = "Alter Table Analysis ADD CustomResult float NULL, " & _
            "CustomResultName nvarchar(100) NULL"
        Try
            pmCon.Open()
            Try
                ExecuteSqlCeCommand(pmCon, strSQL)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write("Error in alterAnalysisTable16127: " & ex.Message)

        Finally
            pmCon.Close()
            pmCon.Dispose()
        End Try
    End Sub

    Private Sub insertComponents16128()
        Dim myCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand
        Dim strsql As String = ""
        Try
            myCon.Open()

            Try
                ' Adds three ranking components, all with ComponentType 11 and DLLs under
                ' .\Component. Each insert is independent, so one failure does not stop the
                ' others.
                strsql = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLClass) "
                strsql &= "VALUES ('Volatility Std Dev','Volatility - Standard Deviation',"
                strsql &= " 11,'.\Component\pmVolatility.dll','pmVolatility.pmVolatility')"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLClass) "
                strsql &= "VALUES ('XLS Ranking Import','Import ranking values from Excel spreadsheet',"
                strsql &= " 11,'.\Component\pmXLSRanking.dll','pmXLSRanking.pmXLSRanking')"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
            Try
                strsql = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLClass) "
                strsql &= "VALUES ('Williams R','Williams Percent R for a specified period',"
                ' The DLL name and the class text are stored exactly as written here. They must
                ' match the class inside that DLL for the lookup to succeed.
                strsql &= " 11,'.\Component\pmWilliamsRRank.dll','pmWilliamsRRank.pmWillamsPctR')"
                ExecuteSqlCeCommand(myCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)

        Finally
            myCon.Close()
            myCon.Dispose()
        End Try
    End Sub

    ''eSignal PriceSource
    Private Sub AddeSignalStandardPriceSource16129()
        ' Inserts price source 8 as enabled (SourceEnabled 1), with CurrencyConversionSource 0 and
        ' MapFiles 0.
        Dim pmCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand
        Dim strsql As String = ""

        Try
            pmCon.Open()
            Try
                strsql = "INSERT INTO PriceSources (PriceSourceID,PriceSource,SourceEnabled,CurrencyConversionSource,MapFiles) VALUES (8,'eSignal Standard',1,0,0)"
                ExecuteSqlCeCommand(pmCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            pmCon.Close()
            pmCon.Dispose()
        End Try

    End Sub

    ''eSignalDesktop
    Private Sub RenameeSignalDesktopPriceSource16130()
        ' Renames the existing price source whose ID is 5. It changes no other column and adds no
        ' row if ID 5 is absent.
        Dim pmCon As New SqlCeConnection(ConnectString(IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim myCmd As New SqlCeCommand
        Dim strsql As String = ""

        Try
            pmCon.Open()
            Try
                strsql = "Update PriceSources SET PriceSource='eSignal Desktop' Where PriceSourceID=5"
                ExecuteSqlCeCommand(pmCon, strsql)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            pmCon.Close()
            pmCon.Dispose()
        End Try

    End Sub
End Class
