Imports System.Data.SqlServerCe
Imports pmDataSetProviders

''' <summary>
''' The database layer on files installed from the scripts: the shared pool, a provider's own
''' connection, and SQL Server Compact's dialect as the project's statements use it.
''' </summary>
Public Class DatabaseTests

    <Fact>
    Public Sub PoolRunsTheCompactDialectAndReadsValuesBackTyped()
        TestData.Root()
        Dim db As Data.IPmDatabase = Data.DatabasePool.Instance("pmDB.sdf")
        ' The symbol is "T" plus the first eight hex digits of a new GUID. That makes 9
        ' characters, which fits the 20-character NVarChar parameter below and differs from run to
        ' run.
        Dim aSymbol As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Only Modified, Symbol and Inverse go in as typed parameters. The two currencies are SQL
        ' literals, and they come back below joined in the Pair column.
        Dim anInsert As New SqlCeCommand("INSERT INTO ConversionRate (Modified, ExchangeCurrency, BaseCurrency, Symbol, Inverse) VALUES (@Modified, 'EUR', 'USD', @Symbol, @Inverse)")
        anInsert.Parameters.Add("@Modified", SqlDbType.DateTime).Value = New Date(2020, 3, 4, 5, 6, 7)
        anInsert.Parameters.Add("@Symbol", SqlDbType.NVarChar, 20).Value = aSymbol
        anInsert.Parameters.Add("@Inverse", SqlDbType.Bit).Value = True
        ' ExecuteNonQueryCmd returns the affected row count, so a single insert must report 1.
        Assert.Equal(1, db.ExecuteNonQueryCmd(anInsert))
        ' The new ID is read through a second, separate pool call, so this relies on @@IDENTITY
        ' reflecting the insert just made.
        Dim anID As Integer = Convert.ToInt32(db.ExecuteScalar("SELECT @@IDENTITY"))

        Dim aRows As New List(Of Object())
        ' The query uses TOP (1), a [dbo] prefix, + string concatenation, CONVERT with style 102
        ' and a DATETIME compared with a plain string. The window from 00:00 on 4 March to 5 March
        ' includes the stored 05:06:07.
        db.ExecuteReader("SELECT TOP (1) Modified, Inverse, BaseCurrency + ' - ' + ExchangeCurrency AS Pair FROM [dbo].ConversionRate WHERE ID=" & anID & " AND Modified > CONVERT(DATETIME, '2020-03-04 00:00:00', 102) AND Modified < '2020-03-05'",
            Function(r)
                ' Values are copied into an array inside the callback, so the assertions below do
                ' not depend on the record after the reader moves on.
                aRows.Add({r("Modified"), r("Inverse"), r("Pair")})
                Return True
            End Function)
        Assert.Single(aRows)
        ' Each value comes back as its column type (Date, Boolean, String), not as text.
        Assert.Equal(New Date(2020, 3, 4, 5, 6, 7), aRows(0)(0))
        Assert.Equal(True, aRows(0)(1))
        Assert.Equal("USD - EUR", aRows(0)(2))

        ' DELETE without FROM is accepted by the Compact dialect and reports the one row removed.
        Assert.Equal(1, db.ExecuteNonQuerySql("DELETE ConversionRate WHERE ID=" & anID))
        ' A query that finds no row makes ExecuteScalar return Nothing rather than throw.
        Assert.Null(db.ExecuteScalar("SELECT ID FROM ConversionRate WHERE ID=" & anID))
    End Sub

    <Fact>
    Public Sub AFailingStatementIsLoggedAndReachesTheCaller()
        TestData.Root()
        ' The SqlCeException reaches the caller unchanged after the pool has handled it.
        Dim ex As SqlCeException = Assert.Throws(Of SqlCeException)(Function() Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQuerySql("UPDATE NoSuchTable SET A=1"))
        ' Before rethrowing, the failure is written to pmErrorLog.txt in LogDir, and the text
        ' includes the statement's table name.
        Dim aLog As String = File.ReadAllText(Path.Combine(dspDirectoryMapper.Instance().LogDir, "pmErrorLog.txt"))
        Assert.Contains("NoSuchTable", aLog)
        ' EXEC fails too, because SQL Server Compact has no stored procedures.
        Assert.Throws(Of SqlCeException)(Function() Data.DatabasePool.Instance("pmDB.sdf").ExecuteScalar("EXEC UpdateInstrument"))
    End Sub

    <Fact>
    Public Sub AProviderKeepsItsConnectionUntilTheCallerDisposesIt()
        TestData.Root()
        Dim aConfig As New dspConfig()
        Dim aConnection As SqlCeConnection = aConfig.Connection
        ' Connection returns the same object on repeated reads for as long as that object stays
        ' usable.
        Assert.Same(aConnection, aConfig.Connection)
        ' The connection is handed out closed, so opening and closing it is the caller's job.
        Assert.Equal(ConnectionState.Closed, aConnection.State)
        aConnection.Dispose()
        ' Once the caller has disposed the connection, the property builds a new one instead of
        ' returning the disposed object.
        Dim aFresh As SqlCeConnection = aConfig.Connection
        Assert.NotSame(aConnection, aFresh)
        aFresh.Open()
        Using aCommand As New SqlCeCommand("SELECT COUNT(*) FROM Version", aFresh)
            ' The installed Version table holds exactly one row.
            Assert.Equal(1, Convert.ToInt32(aCommand.ExecuteScalar()))
        End Using
        aFresh.Close()
    End Sub

    <Fact>
    Public Sub ThePoolSeesAColumnAddedOnAnotherConnectionAtOnce()
        TestData.Root()
        Dim db As Data.IPmDatabase = Data.DatabasePool.Instance("pmDB.sdf")
        Dim aTable As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        db.ExecuteNonQuerySql("CREATE TABLE " & aTable & " (ID int)")
        ' The new table starts with the single ID column.
        Assert.Equal(1, db.ExecuteDataSet("SELECT * FROM " & aTable, "T").Tables(0).Columns.Count)
        ' This second connection is built straight from DatabaseFileDir and bypasses the pool, as
        ' another program would.
        Using aConnection As New SqlCeConnection("Data Source='" & Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "pmDB.sdf") & "'")
            aConnection.Open()
            Using aCommand As New SqlCeCommand("ALTER TABLE " & aTable & " ADD Added nvarchar(10)", aConnection)
                aCommand.ExecuteNonQuery()
            End Using
        End Using
        ' The pool's next query reports the added column, so it keeps no stale copy of the table's
        ' schema.
        Assert.Equal(2, db.ExecuteDataSet("SELECT * FROM " & aTable, "T").Tables(0).Columns.Count)
    End Sub

End Class
