Imports pmDataSetProviders
Imports pmDataSetProviders.Data

''' <summary>
''' The upgrade of the main database as the host program runs it at start: New dspVersion, a handler
''' on ApplyingDBUpdate, then CheckDBUpdates.
''' </summary>
Public Class VersionTests

    Private Shared Function Db() As IPmDatabase
        ' Calling TestData.Root first makes sure the shared folder and databases exist before the
        ' pool opens pmDB.sdf, whatever order the tests run in.
        TestData.Root()
        Return DatabasePool.Instance("pmDB.sdf")
    End Function

    Private Shared Function Count(ByVal theSql As String) As Integer
        Return Convert.ToInt32(Db().ExecuteScalar(theSql))
    End Function

    Private Shared Sub SetVersion(ByVal theMajor As Integer, ByVal theMinor As Integer, ByVal theRelease As Integer)
        ' The update has no WHERE clause, so it sets every Version row; CheckDBUpdates chooses
        ' which steps to run from these three numbers.
        Db().ExecuteNonQuerySql(String.Format("UPDATE Version SET MajorVersionNumber={0}, MinorVersionNumber={1}, ReleaseNumber={2}", theMajor, theMinor, theRelease))
    End Sub

    Private Shared Function StoredVersion() As String
        Dim aVersion As String = ""
        Db().ExecuteReader("SELECT MajorVersionNumber, MinorVersionNumber, ReleaseNumber, Descr FROM Version",
                           Function(r)
                               ' Each Version row is appended as "major.minor.release descr;". A
                               ' single row at 2.0.214 therefore gives exactly the Current string.
                               aVersion &= String.Format("{0}.{1}.{2} {3};", r(0), r(1), r(2), r(3))
                               Return True
                           End Function)
        Return aVersion
    End Function

    ''' <summary>Runs the upgrade as the host does and returns the events it raised, as "source|message".</summary>
    Private Shared Function RunUpgrade() As List(Of String)
        Dim anEvents As New List(Of String)
        Using aVersion As New dspVersion()
            ' Each ApplyingDBUpdate event is recorded as "source|message". Every upgrade in these
            ' tests ends with one event whose two parts are empty, recorded as "|".
            AddHandler aVersion.ApplyingDBUpdate, Sub(s, m) anEvents.Add(s & "|" & m)
            aVersion.CheckDBUpdates()
        End Using
        Return anEvents
    End Function

    Private Const Current As String = "2.0.214 Add LastProcessed field to Portfolio Table;"

    <Fact>
    Public Sub CurrentDatabaseIsLeftAsItIs()
        Dim aHistory As Integer = Count("SELECT COUNT(*) FROM VersionHistory")
        Assert.Equal(Current, StoredVersion())

        ' A current database runs no steps, so only the closing empty event is raised and
        ' VersionHistory gains no row.
        Assert.Equal({"|"}, RunUpgrade())

        Assert.Equal(Current, StoredVersion())
        Assert.Equal(aHistory, Count("SELECT COUNT(*) FROM VersionHistory"))
    End Sub

    <Fact>
    Public Sub OlderDatabaseGetsTheMissingStepsInOrder()
        Dim aName As String = "Upgrade" & Guid.NewGuid().ToString("N")
        ' The portfolio row is inserted while the columns still exist. The upgrade then fills
        ' Currency with the user's ISO currency symbol, and LastProcessed stays null.
        Using aCommand As New SqlServerCe.SqlCeCommand("INSERT INTO Portfolio (Modified, [Name], Currency) VALUES (GETDATE(), @Name, 'XXX')")
            aCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = aName
            Db().ExecuteNonQueryCmd(aCommand)
        End Using
        ' Dropping these columns and setting 2.0.211 returns the schema to the state before steps
        ' 212 to 214. Those steps run one event each, in ascending order, and add one history row
        ' for 214.
        For Each aColumn As String In {"Portfolio DROP COLUMN LastProcessed", "Portfolio DROP COLUMN Currency", "Execution DROP COLUMN CommissionDesc", "Execution DROP COLUMN SlippageDesc"}
            Db().ExecuteNonQuerySql("ALTER TABLE " & aColumn)
        Next
        SetVersion(2, 0, 211)

        Assert.Equal({"Database|Version 2.0.212", "Database|Version 2.0.213", "Database|Version 2.0.214", "|"}, RunUpgrade())

        Assert.Equal(Current, StoredVersion())
        Assert.Equal(1, Count("SELECT COUNT(*) FROM VersionHistory WHERE MajorVersionNumber=2 AND MinorVersionNumber=0 AND ReleaseNumber=214"))
        Assert.Equal(0, Count("SELECT COUNT(CommissionDesc) + COUNT(SlippageDesc) FROM Execution"))
        Dim aRow As DataRow = Db().ExecuteDataSet("SELECT Currency, LastProcessed FROM Portfolio WHERE [Name]='" & aName & "'", "Portfolio").Tables(0).Rows(0)
        Assert.Equal(teldeviaCustomization.Instance().UserISOCurrencySymbol, aRow("Currency"))
        Assert.True(IsDBNull(aRow("LastProcessed")))
    End Sub

    Private Shared Function ConfigOf(ByVal theDb As IPmDatabase, ByVal theGroup As Integer) As String
        Dim aConfig As String = ""
        theDb.ExecuteReader("SELECT ConfigKey, ConfigValue FROM StrategyGroup_Config WHERE StrategyGroupID=" & theGroup & " ORDER BY ConfigKey",
                            Function(r)
                                aConfig &= r.GetString(0) & "=" & r.GetString(1) & ";"
                                Return True
                            End Function)
        Return aConfig
    End Function

    <Fact>
    Public Sub CommissionKeysAreRestructuredInTheMainAndResultsDatabases()
        Dim aName As String = "Upgrade" & Guid.NewGuid().ToString("N")
        ' The Execution row's ID names its results database, pexResultDB plus the ID plus ".sdf".
        ' Copying the template under that name lets ResultDatabase(anID) open it.
        Db().ExecuteNonQuerySql("INSERT INTO Execution (Modified, [Name]) VALUES (GETDATE(), '" & aName & "')")
        Dim anID As Integer = Count("SELECT ID FROM Execution WHERE [Name]='" & aName & "'")
        Dim aFolder As String = Path.Combine(TestData.Root(), aName)
        Directory.CreateDirectory(aFolder)
        TestData.InstallDatabase(aFolder, "pmResultDBTemplate")
        File.Copy(Path.Combine(aFolder, "pmResultDBTemplate.sdf"), Path.Combine(dspDirectoryMapper.Instance().DatabaseResultsDir, "pexResultDB" & anID & ".sdf"))
        Dim aResults As IPmDatabase = DatabasePool.Instance.ResultDatabase(anID)
        ' The amount is written with Convert.ToString under the current culture, and the same
        ' string is expected back after the upgrade.
        Dim anAmount As String = Convert.ToString(2.5)
        ' Group 1 has per-contract 3 and per-trade 7, and ends with amount 7 and method 1. Group 2
        ' has only per-contract, and ends with that amount and method 0. Every group gains
        ' CommissionPercent 0, and other keys such as DisableTrades are kept.
        aResults.ExecuteNonQuerySql("INSERT INTO StrategyGroup_Config (StrategyGroupID, ConfigKey, ConfigValue) VALUES (1, 'CommissionPerContract', '3'), (1, 'CommissionPerTrade', '7'), (2, 'CommissionPerContract', '" & anAmount & "'), (2, 'DisableTrades', 'True')")
        ' A group ID above two billion keeps this main-database row apart from the other groups'
        ' config rows.
        Dim aGroup As Integer = 2000000000 + New Random().Next(1, 99999)
        Db().ExecuteNonQuerySql("INSERT INTO StrategyGroup_Config (StrategyGroupID, ConfigKey, ConfigValue) VALUES (" & aGroup & ", 'CommissionPerContract', '" & anAmount & "')")
        ' Each category with instruments gets the weighted average of its commission, per contract.
        Dim aDefaults As pmStruct.pmData.InstrumentCommissionSlippageDefaultRecord1() = New dspConfig().CommissionSlippageList()
        Db().ExecuteNonQuerySql("INSERT INTO Instrument (Modified, [Name], InstrumentCategory, PriceSourceID) VALUES (GETDATE(), '" & aName & "F', 0, 1), (GETDATE(), '" & aName & "S', 2, 1)")
        ' Each category's amount becomes its number plus 2, so category 1 holds 3 and category 3
        ' holds 5, as the expected results show with method 0.
        Db().ExecuteNonQuerySql("UPDATE CommissionSlippage SET CommissionAmount = CSCategory + 2")
        SetVersion(2, 0, 210)

        Try
            Assert.Equal({"Database|Version 2.0.211", "Database|Version 2.0.212", "Database|Version 2.0.213", "Database|Version 2.0.214", "|"}, RunUpgrade())
            Assert.Equal({"1:0:3", "3:0:5"}, From c In New dspConfig().CommissionSlippageList() Where c.CSCategory <> pmStruct.pmData.enumCSCategory.Currency
                                             Select CInt(c.CSCategory) & ":" & CInt(c.CommissionCalculationMethod) & ":" & c.CommissionAmount)
        Finally
            ' The Finally block restores the saved commission defaults and deletes the test
            ' instruments even when an assertion fails, so later tests see the original values.
            Call New dspConfig().SaveCommissionSlippage(aDefaults)
            Db().ExecuteNonQuerySql("DELETE FROM Instrument WHERE [Name] LIKE '" & aName & "%'")
        End Try

        Assert.Equal(Current, StoredVersion())
        Assert.Equal("CommissionAmount=7;CommissionMethod=1;CommissionPercent=0;", ConfigOf(aResults, 1))
        Assert.Equal("CommissionAmount=" & anAmount & ";CommissionMethod=0;CommissionPercent=0;DisableTrades=True;", ConfigOf(aResults, 2))
        Assert.Equal("CommissionAmount=" & anAmount & ";CommissionMethod=0;CommissionPercent=0;", ConfigOf(Db(), aGroup))
    End Sub

    <Fact>
    Public Sub FuturesGetTheirRootSymbolAndARootMarginRow()
        ' Removing leftovers from earlier runs and dropping DateModified returns these tables to
        ' the state before step 208.
        Db().ExecuteNonQuerySql("DELETE FROM SymbolRootMargin WHERE SymbolRoot IN ('ES', 'ESH24')")
        Db().ExecuteNonQuerySql("DELETE FROM Instrument WHERE [Name]='ESH24'")
        Db().ExecuteNonQuerySql("INSERT INTO Instrument (Modified, [Name], InstrumentCategory, PriceSourceID) VALUES (GETDATE(), 'ESH24', 0, 1)")
        Db().ExecuteNonQuerySql("ALTER TABLE SymbolRootMargin DROP COLUMN DateModified")
        SetVersion(2, 0, 207)
        ' The test logs on to market data before the upgrade and disposes the provider afterwards
        ' whatever happens; only the first event, step 208, is checked.
        MarketDataTests.LogOn(True)
        Try
            Assert.Equal("Database|Version 2.0.208", RunUpgrade()(0))
        Finally
            dspMarketDataProvider.DisposeInstance()
        End Try

        Assert.Equal(Current, StoredVersion())
        Assert.Equal("ES", Db().ExecuteScalar("SELECT SymbolRoot FROM Instrument WHERE [Name]='ESH24'"))
        Assert.Equal(12000.0, Convert.ToDouble(Db().ExecuteScalar("SELECT MarginPerContract FROM SymbolRootMargin WHERE SymbolRoot='ES'")))
    End Sub

    <Fact>
    Public Sub LaterMinorVersionSkipsTheSteps()
        Dim aHistory As Integer = Count("SELECT COUNT(*) FROM VersionHistory")
        ' Version 2.1.0 runs no steps even though its release is below 214. The Finally block sets
        ' 2.0.214 back so that the other tests find the current version.
        SetVersion(2, 1, 0)
        Try
            Assert.Equal({"|"}, RunUpgrade())
            Assert.Equal("2.1.0 Add LastProcessed field to Portfolio Table;", StoredVersion())
            Assert.Equal(aHistory, Count("SELECT COUNT(*) FROM VersionHistory"))
        Finally
            SetVersion(2, 0, 214)
        End Try
    End Sub

End Class
