' These are versioned database migrations, each in a private method named for a release. Each
' method runs SQL against the database that DatabasePool returns for DATABASENAME. Most methods
' catch their own exceptions and write them to PexErrorLog, so a failed step stops only the rest
' of that method; 2.0.195 has no handler and lets exceptions reach its caller. Several methods
' hand the repetitive row work to class helpers such as UpdMarginRate, AddCurrencySymbol,
' AddConversionRate and UpdateCurrencyCulture. The 2.0.204 step reads the CurrencyCulture column
' that 2.0.203 adds, so 2.0.203 must run first.
Option Strict Off
Option Explicit On

Imports pmInterface
Imports pmStruct
Imports pmError
Imports System.Data.SqlClient
Imports pmDataSetProviders.Data
Imports pmResources
Imports pmReports
Imports MarketData
Imports PMWarehouseIf
Imports System.IO
Imports pmMessageBoxes
Imports System.Data.SqlServerCe
Imports TSMixedModeUtils.TSMixModText
Imports pmDataSetProviders.Utilities
Imports System.Collections.Generic

Partial Public Class dspVersion

#Region "Version 2.0.192"
    ''' <summary>
    ''' Adds the ResultsSaved flag to Execution, then clears it for executions whose result database
    ''' file cannot be found. The column defaults to 1, so every existing row starts as saved and
    ''' only rows with no file are set to 0. If the ALTER throws, for example because the column
    ''' already exists, the method logs the error and returns before touching any flags.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p192()
        Dim executeIDs() As Integer
        ' The IDs are read before the ALTER runs; if the result is Nothing, the flag pass is
        ' skipped and the new column keeps its default on every row.
        executeIDs = GetExecutionIDs()
        Try
            Try
                DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Alter Table Execution ADD ResultsSaved bit NOT NULL Default 1")
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
                Return
            End Try
            Dim badIDs As New List(Of Integer)
            Dim sList As String = ""
            Dim hasBadId As Boolean = False
            If Not executeIDs Is Nothing Then
                For i As Integer = 0 To executeIDs.Length - 1
                    ' Each ID starts out as bad, and finding either file name clears it. For
                    ' example, ID 7 with only pmResultDB7.sdf in the Results folder under
                    ' DatabaseFileDir is not listed.
                    hasBadId = True
                    If File.Exists(IO.Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "Results", "pexResultDB" + executeIDs(i).ToString + ".sdf")) Then
                        hasBadId = False
                    End If
                    If File.Exists(IO.Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "Results", "pmResultDB" + executeIDs(i).ToString + ".sdf")) Then
                        hasBadId = False
                    End If
                    If hasBadId Then
                        ' Builds a comma-separated list for the IN clause. If IDs 3 and 9 have no
                        ' file, sList becomes "3,9" and the update reads "Where ID in (3,9)". The
                        ' values come from Integer.ToString, so they hold only digits and a sign.
                        If sList <> "" Then sList += ","
                        sList += executeIDs(i).ToString
                    End If
                Next
                ' An empty list skips the update, because "in ()" would not be valid SQL.
                If sList <> "" Then
                    Try
                        ' A failure here is logged but does not reach the outer handler, so the
                        ' column stays added while no flags are cleared.
                        DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Update Execution SET ResultsSaved=0 Where ID in (" + sList + ")")
                    Catch ex As Exception
                        PexErrorLog.Write(ex.Message)
                    End Try
                End If
            End If
        Catch ex As Exception
            PexErrorLog.Write("Error in PerformMainUpdate2p0p192: " + ex.Message())
        End Try
    End Sub
#End Region

#Region "Version 2.0.193"
    ''' <summary>
    ''' Builds one parameterized UPDATE command and passes it to UpdMarginRate for each symbol root
    ''' with its margin per contract. The command is created without a connection, so the helper
    ''' receives it with only its two parameters declared. The statement is an UPDATE, so it changes
    ''' only roots that already have a row in SymbolRootMargin.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p193()
        Dim sqlCom As System.Data.SqlServerCe.SqlCeCommand = Nothing
        Try
            sqlCom = New SqlCeCommand("Update SymbolRootMargin Set MarginPerContract=@MarginPerContract where SymbolRoot=@SymbolRoot")
            sqlCom.Parameters.Add("@MarginPerContract", SqlDbType.Float)
            sqlCom.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50)
            Try
                ' All calls share one Try, so the first failure skips every later root and logs
                ' only the bare message. The Finally block disposes the command on both paths.
                UpdMarginRate(sqlCom, "AD", 2013)
                UpdMarginRate(sqlCom, "BO", 2025)
                UpdMarginRate(sqlCom, "BP", 1815)
                UpdMarginRate(sqlCom, "C", 2363)
                UpdMarginRate(sqlCom, "CB", 1620)
                UpdMarginRate(sqlCom, "CC", 990)
                UpdMarginRate(sqlCom, "CD", 1265)
                UpdMarginRate(sqlCom, "CL", 4510)
                UpdMarginRate(sqlCom, "CT", 1760)
                UpdMarginRate(sqlCom, "DA", 1755)
                UpdMarginRate(sqlCom, "DJ", 6600)
                UpdMarginRate(sqlCom, "DX", 1210)
                UpdMarginRate(sqlCom, "E7", 1375)
                UpdMarginRate(sqlCom, "EC", 2750)
                UpdMarginRate(sqlCom, "ED", 175)
                UpdMarginRate(sqlCom, "EMD", 6050)
                UpdMarginRate(sqlCom, "ES", 4510)
                UpdMarginRate(sqlCom, "FC", 2025)
                UpdMarginRate(sqlCom, "FDAX", 16353)
                UpdMarginRate(sqlCom, "FESX", 2223)
                UpdMarginRate(sqlCom, "FGBL", 1960)
                UpdMarginRate(sqlCom, "FGBM", 1020)
                UpdMarginRate(sqlCom, "FGBS", 390)
                UpdMarginRate(sqlCom, "FGBX", 4420)
                UpdMarginRate(sqlCom, "FSTB", 720)
                UpdMarginRate(sqlCom, "FSTG", 1465)
                UpdMarginRate(sqlCom, "FSTU", 1035)
                UpdMarginRate(sqlCom, "FV", 990)
                UpdMarginRate(sqlCom, "GC", 8800)
                UpdMarginRate(sqlCom, "HG", 3850)
                UpdMarginRate(sqlCom, "HO", 4290)
                UpdMarginRate(sqlCom, "J7", 1925)
                UpdMarginRate(sqlCom, "JY", 3850)
                UpdMarginRate(sqlCom, "KC", 2750)
                UpdMarginRate(sqlCom, "KW", 2500)
                UpdMarginRate(sqlCom, "LB", 2400)
                UpdMarginRate(sqlCom, "LC", 1013)
                UpdMarginRate(sqlCom, "LH", 1350)
                UpdMarginRate(sqlCom, "M6A", 201)
                UpdMarginRate(sqlCom, "M6B", 182)
                UpdMarginRate(sqlCom, "M6E", 275)
                UpdMarginRate(sqlCom, "MP1", 2035)
                UpdMarginRate(sqlCom, "ND", 15400)
                UpdMarginRate(sqlCom, "NE1", 1925)
                UpdMarginRate(sqlCom, "NG", 2310)
                UpdMarginRate(sqlCom, "NK", 4620)
                UpdMarginRate(sqlCom, "NQ", 3080)
                UpdMarginRate(sqlCom, "O", 1350)
                UpdMarginRate(sqlCom, "OJ", 1650)
                UpdMarginRate(sqlCom, "PA", 4400)
                UpdMarginRate(sqlCom, "PL", 3465)
                UpdMarginRate(sqlCom, "QH", 2145)
                UpdMarginRate(sqlCom, "QM", 2255)
                UpdMarginRate(sqlCom, "QN", 578)
                UpdMarginRate(sqlCom, "QU", 2475)
                UpdMarginRate(sqlCom, "RB", 4950)
                UpdMarginRate(sqlCom, "RR", 1485)
                UpdMarginRate(sqlCom, "S", 4725)
                UpdMarginRate(sqlCom, "SB", 605)
                UpdMarginRate(sqlCom, "SF", 2640)
                UpdMarginRate(sqlCom, "SI", 12375)
                UpdMarginRate(sqlCom, "SM", 3038)
                UpdMarginRate(sqlCom, "SP", 22500)
                UpdMarginRate(sqlCom, "TF", 4730)
                UpdMarginRate(sqlCom, "TU", 248)
                UpdMarginRate(sqlCom, "TY", 1623)
                UpdMarginRate(sqlCom, "US", 2750)
                UpdMarginRate(sqlCom, "VX", 6875)
                UpdMarginRate(sqlCom, "W", 2700)
                UpdMarginRate(sqlCom, "YC", 473)
                UpdMarginRate(sqlCom, "YG", 2915)
                UpdMarginRate(sqlCom, "YI", 2588)
                UpdMarginRate(sqlCom, "YK", 945)
                UpdMarginRate(sqlCom, "YM", 3300)
                UpdMarginRate(sqlCom, "YW", 540)
            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.193: " + ex.Message())
        Finally
            If sqlCom IsNot Nothing Then sqlCom.Dispose()
        End Try
    End Sub
#End Region

#Region "Version 2.0.194"
    ''' <summary>
    ''' Permanently removes every Component row whose ComponentType is not one of the four listed
    ''' values; rows of those four types are kept.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p194()
        Try
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Delete From Component where ComponentType Not In (11,22,23,24)")
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.194: " + ex.Message())
        End Try
    End Sub
#End Region

#Region "Version 2.0.195"
    ''' <summary>
    ''' There is no Try here, so an exception from UpdMarginRate reaches the caller. The Using block
    ''' still disposes the command, and the second root is skipped if the first call fails.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p195()
        Dim sSql As String = "Update SymbolRootMargin Set MarginPerContract=@MarginPerContract where SymbolRoot=@SymbolRoot"
        Using cm As New SqlCeCommand(sSql)
            cm.Parameters.Add("@MarginPerContract", SqlDbType.Float)
            cm.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50)
            UpdMarginRate(cm, "ZI", 14218)
            UpdMarginRate(cm, "ZG", 7194)
        End Using
    End Sub
#End Region

#Region "Version 2.0.198"
    Private Sub PerformMainUpdate2p0p198()
        Try
            ' Update data for config_Compression table
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("DROP TABLE  config_Compression")
            ' The table is dropped and rebuilt, so any earlier rows are replaced by the six below.
            ' If the DROP throws, control goes straight to the Catch and the CREATE and inserts do
            ' not run.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("CREATE TABLE config_Compression(Id [int] NOT NULL, Name [nVarChar](50) NOT NULL, DisplayOrder [int] NOT NULL)")
            ' Id and DisplayOrder differ for Seconds (Id 6, DisplayOrder 1). Sorting by
            ' DisplayOrder therefore gives Tick, Seconds, Minutes, Daily, Weekly, Monthly.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into config_Compression (Id,Name,DisplayOrder) VALUES (1,'Tick',0)")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into config_Compression (Id,Name,DisplayOrder) VALUES (2,'Minutes',2)")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into config_Compression (Id,Name,DisplayOrder) VALUES (3,'Daily',3)")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into config_Compression (Id,Name,DisplayOrder) VALUES (4,'Weekly',4)")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into config_Compression (Id,Name,DisplayOrder) VALUES (5,'Monthly',5)")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into config_Compression (Id,Name,DisplayOrder) VALUES (6,'Seconds',1)")
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.198: " + ex.Message())
        End Try

    End Sub
#End Region

#Region "Version 2.0.199"
    Private Sub PerformMainUpdate2p0p199()
        Try
            ' The new column allows nulls, so the following update gives every existing Instrument
            ' the value -1. If the ALTER fails, the update is skipped.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Instrument ADD DisplayType int")
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Update Instrument Set DisplayType=-1")
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.199: " + ex.Message())
        End Try
    End Sub
#End Region
#Region "Version 2.0.200"
    Private Sub PerformMainUpdate2p0p200()
        Try
            ' The currency is added before the conversion rates that name it. One shared Try means
            ' a failure skips the remaining rates.
            AddCurrencySymbol("CNY", "Chinese Yuan Renminbi", "¥", "¥#,##0.00;(¥#,##0.00)", False)
            AddConversionRate("USD", "CNY", "USDCNH", True, "", False, 1)
            AddConversionRate("EUR", "CNY", "USDCNH", True, "EURUSD", False, 1)
            AddConversionRate("JPY", "CNY", "CNHJPY", False, "", False, 1)
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.199: " + ex.Message())
        End Try
    End Sub
#End Region
#Region "Version 2.0.201"
    Private Sub PerformMainUpdate2p0p201()
        Try
            ' Seeds a single Config row. A failure is only logged and does not stop this method's
            ' caller.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into Config (ConfigKey, ConfigValue) Values('CommissionSlippageMaxDec','2')")
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.201: " + ex.Message())
        End Try
    End Sub
#End Region
#Region "Version 2.0.202"
    Private Sub PerformMainUpdate2p0p202()
        Try
            ' Seeds the Config entry that holds the error-report address.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Insert Into Config (ConfigKey, ConfigValue) Values('ErrorReportEmail','errorreport@vendor.example')")
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 2.0.202: " + ex.Message())
        End Try
    End Sub
#End Region

#Region "Version 2.0.203"
    Private Sub PerformMainUpdate2p0p203()
        Try
            ' Both columns are added in one ALTER. AllowPerformanceReporting is NOT NULL with a
            ' default of 1, so existing currencies start with the flag on. UpdateCurrencyCulture
            ' then sets a .NET culture name for each currency code; a third argument of 0 appears
            ' only for a few codes. The first failure skips all later currencies.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Alter Table config_Currency Add CurrencyCulture [nvarchar](10) NULL, AllowPerformanceReporting bit NOT NULL DEFAULT(1)")
            UpdateCurrencyCulture("ZAR", "af-ZA", 1)
            UpdateCurrencyCulture("CZK", "cs-CZ", 1)
            UpdateCurrencyCulture("DKK", "da-DK", 1)
            UpdateCurrencyCulture("EUR", "de-DE", 1)
            UpdateCurrencyCulture("CYP", "el-GR", 0)
            UpdateCurrencyCulture("AUD", "en-AU", 1)
            UpdateCurrencyCulture("CAD", "en-CA", 1)
            UpdateCurrencyCulture("GBP", "en-GB", 1)
            UpdateCurrencyCulture("MYR", "en-MY", 1)
            UpdateCurrencyCulture("NZD", "en-NZ", 1)
            UpdateCurrencyCulture("SGD", "en-SG", 1)
            UpdateCurrencyCulture("USD", "en-US", 1)
            UpdateCurrencyCulture("CLP", "es-CL", 1)
            UpdateCurrencyCulture("MXN", "es-MX", 1)
            UpdateCurrencyCulture("VEB", "es-VE", 1)
            UpdateCurrencyCulture("PHP", "fil-PH", 1)
            UpdateCurrencyCulture("CHF", "fr-CH", 1)
            UpdateCurrencyCulture("HUF", "hu-HU", 1)
            UpdateCurrencyCulture("IDR", "id-ID", 1)
            UpdateCurrencyCulture("JPY", "ja-JP", 1)
            UpdateCurrencyCulture("KRW", "ko-KR", 1)
            UpdateCurrencyCulture("LTL", "lt-LT", 1)
            UpdateCurrencyCulture("LVL", "lv-LV", 0)
            UpdateCurrencyCulture("NOK", "nb-NO", 1)
            UpdateCurrencyCulture("PLN", "pl-PL", 1)
            UpdateCurrencyCulture("BRL", "pt-BR", 1)
            UpdateCurrencyCulture("SIT", "sk-SK", 0)
            UpdateCurrencyCulture("SKK", "sk-SK", 0)
            UpdateCurrencyCulture("ALL", "sq-AL", 1)
            UpdateCurrencyCulture("SEK", "sv-SE", 1)
            UpdateCurrencyCulture("THB", "th-TH", 1)
            UpdateCurrencyCulture("CNY", "zh-CN", 1)
            UpdateCurrencyCulture("HKD", "zh-HK", 1)
            UpdateCurrencyCulture("TWD", "zh-TW", 1)
        Catch ex As Exception
            PexErrorLog.Write("Error altering Currency table: " + ex.Message())
        End Try

    End Sub
#End Region

#Region "Version 2.0.204"
    Private Sub PerformMainUpdate2p0p204()
        Dim sSQL As String = ""
        Try
            ' Every execution first gets en-US. The loop below then overwrites this only for
            ' currencies that have a culture, so any other currency keeps en-US.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("update Execution set CurrencyFormat='en-US'")
            Dim lst As New List(Of String)
            Dim dic As New Dictionary(Of String, String)

            sSQL = "SELECT CurrencyName FROM Execution"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteReader(sSQL, Function(dr)
                                                                            Dim sCurName As String = CStr(dr("CurrencyName"))
                                                                            If Not lst.Contains(sCurName) Then lst.Add(sCurName)
                                                                            Return True
                                                                        End Function)

            sSQL = "SELECT Name, CurrencyCulture FROM config_Currency"
            DatabasePool.Instance.Item(DATABASENAME).ExecuteReader(sSQL, Function(dr)
                                                                            Dim sCurName As String = CStr(dr("Name"))
                                                                            ' A DBNull culture becomes Nothing, which keeps that
                                                                            ' currency out of the dictionary. If a name appears
                                                                            ' twice, the first culture read is kept.
                                                                            Dim sCurCulture As String = If(Convert.IsDBNull(dr("CurrencyCulture")), Nothing, CStr(dr("CurrencyCulture")))
                                                                            If sCurCulture IsNot Nothing AndAlso Not dic.ContainsKey(sCurName) Then dic.Add(sCurName, sCurCulture)
                                                                            Return True
                                                                        End Function)

            For Each kvp In dic
                ' Single quotes are doubled because the values are concatenated into the SQL. For
                ' example, EUR with de-DE yields "SET Execution.CurrencyFormat='de-DE' where
                ' CurrencyName='EUR'", and each pair issues its own statement.
                DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Update Execution SET Execution.CurrencyFormat='" & Replace(kvp.Value, "'", "''") & "' where CurrencyName='" & Replace(kvp.Key, "'", "''") & "'")
            Next
        Catch ex As Exception
            PexErrorLog.Write("Error altering Currency table: " + ex.Message())
        End Try

    End Sub
#End Region

#Region "Version 2.0.205"
    Private Sub PerformMainUpdate2p0p205()
        Try
            ' Redefines Name as nvarchar(250) NOT NULL. A failure is logged with only the bare
            ' message.
            DatabasePool.Instance.Item(DATABASENAME).ExecuteNonQuerySql("Alter Table Execution Alter Column Name nvarchar(250) Not Null")
        Catch ex As Exception
            PexErrorLog.Write(ex.Message())
        End Try
    End Sub
#End Region
End Class
