' Applies the upgrade steps for the local SQL Server Compact database, one private method per
' database version from 2.0.151 to 2.0.169, each running schema or data statements and logging
' most failures to pmError.PexErrorLog. The earlier steps open their own SqlCeConnection to
' DATABASENAME in dspDirectoryMapper.Instance.DatabaseFileDir and close it when done, while the
' later ones send statements through DatabasePool.Instance(DATABASENAME). Several steps build on
' earlier ones: 2p0p167 inserts into SessionsTemplate, which 2p0p163 creates, and 2p0p165 rebuilds
' the ConversionRateDates table that 2p0p164 alters, so the steps must run in version order. Some
' steps also delete price data files under mInstallDataPath, and a few set the shared
' mVersionUpdated flag once their statement succeeds. Only 2p0p156, 2p0p157 and 2p0p158 rethrow
' errors from their outer block; the others log the error and return.
Imports System.Data.SqlServerCe
Imports System.IO
Imports pmInterface
Imports pmReports
Imports Microsoft.Deployment.WindowsInstaller
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports TSMixedModeUtils

Imports pmEngineWrapper
Imports PMWarehouseIf
Imports MarketData
Imports pmResources
Imports pmMessageBoxes
Imports pmDataSetProviders.Data

Partial Public Class dspVersion

#Region " Update VIC Helpers "
    ''' <summary>
    ''' Seeds nine order-quantity defaults into Config as key/value string pairs, for example
    ''' DefaultQtyStocks = '100' and DefaultQtyCurrency = '100000'.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p151()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Try
            cn.Open()
            ' Each insert has its own Try, so when one insert fails the error is logged and the
            ' remaining keys are still attempted. The outer Catch only sees failures outside these
            ' blocks, such as cn.Open.
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('OrderQtyTypeStocks','1') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('OrderQtyTypeFutures','1') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('OrderQtyTypeCurrency','1') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('MinimumQtyStocks','1') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('MinimumQtyFutures','1') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('MinimumQtyUnits','1000') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('DefaultQtyStocks','100') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('DefaultQtyFutures','1') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "Insert Into Config (ConfigKey, ConfigValue) Values('DefaultQtyCurrency','100000') "
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            pmError.PexErrorLog.Write(ex.Message)
        Finally
            ' Close and Dispose run in Finally, so the connection is released even when Open
            ' itself threw.
            cn.Close()
            cn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Adds a nullable VolumeType column to Price and SystemGroup, then sets it to 1 on every
    ''' existing row.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p152()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Try
            cn.Open()
            ' The column is added as NULL so that the ALTER works on a table that already has
            ' rows; the following Update then backfills those rows. If this ALTER throws, for
            ' example because the column already exists, the later statements are skipped and only
            ' the logged message remains.
            Dim cmdText As String = "ALTER TABLE Price Add VolumeType int NULL"
            ExecuteSqlCeCommand(cn, cmdText)
            cmdText = "Update Price Set VolumeType=1"
            ExecuteSqlCeCommand(cn, cmdText)
            cmdText = "ALTER TABLE SystemGroup Add VolumeType int NULL"
            ExecuteSqlCeCommand(cn, cmdText)
            cmdText = "Update SystemGroup Set VolumeType=1"
            ExecuteSqlCeCommand(cn, cmdText)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.152: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Turns on UseCommissionDefaults and UseSlippageDefaults for every Instrument row.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p153()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Try
            cn.Open()
            cmdText = "Update Instrument Set UseCommissionDefaults=1, UseSlippageDefaults=1"
            ExecuteSqlCeCommand(cn, cmdText)
            ' mVersionUpdated is set only when the update did not throw, because the Catch skips
            ' this line.
            mVersionUpdated = True
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.153: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Clears all Price rows and then removes the price data files on disk. mVersionUpdated is set
    ''' only when the delete succeeds.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p154()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Try
            cn.Open()
            cmdText = "Delete from Price"
            ExecuteSqlCeCommand(cn, cmdText)
            mVersionUpdated = True
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.154: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
        ' The file cleanup sits outside the Try, so an IO error here reaches the caller instead of
        ' the log. mInstallDataPath must end in a path separator, because the folder name is
        ' joined by plain concatenation.
        Dim pexdir As String = mInstallDataPath & "DataFiles\"
        If Directory.Exists(pexdir) Then
            ' Directory.GetFiles without a search option returns only the files directly in
            ' DataFiles, so the Timing subfolder is handled separately below.
            Dim files() As String = Directory.GetFiles(pexdir)
            For Each fileName As String In files
                File.Delete(fileName)
            Next
        End If
        pexdir = pexdir & "Timing\"
        If Directory.Exists(pexdir) Then
            Dim files() As String = Directory.GetFiles(pexdir)
            For Each fileName As String In files
                File.Delete(fileName)
            Next
            ' The Timing files are deleted first because Directory.Delete without the recursive
            ' flag removes only an empty folder.
            Directory.Delete(pexdir)
        End If

    End Sub
    ''' <summary>
    ''' Registers two ranking components of ComponentType 11 that share the DLL
    ''' .\Component\pmPerformance.dll but use different classes. Each insert has its own Try, so a
    ''' failure on the first one does not block the second.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p155()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Try
            cn.Open()
            Try
                cmdText = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLClass) "
                cmdText &= "VALUES ('Performance - Return','Performance - Rank based on historical returns'"
                cmdText &= ",11,'.\Component\pmPerformance.dll','pmPerformance.pmPerformanceReturn')"
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            Try
                cmdText = "INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLClass) "
                cmdText &= "VALUES ('Performance - Return Pct','Performance - Rank based on historical percent returns'"
                cmdText &= ",11,'.\Component\pmPerformance.dll','pmPerformance.pmPerformancePctReturn')"
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try

        Catch ex As Exception
            pmError.PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Removes Price rows with VolumeType 0 and Compression 2, together with the data file of each
    ''' such row.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p156()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Dim dtrAssets As SqlCeDataReader = Nothing
        Try
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            ' The Ids are read before the rows are deleted, because the Id is the only link to the
            ' file name. For Id 42 the file is mInstallDataPath & "DataFiles\pex-42.pb"; a row
            ' whose file is missing is skipped.
            cmdText = "SELECT Id FROM Price WHERE (VolumeType = 0) AND (Compression = 2)"
            cmd.CommandText = cmdText
            cn.Open()
            dtrAssets = cmd.ExecuteReader
            Dim id As Integer = 0
            While dtrAssets.Read
                id = Me.GetDBInteger(dtrAssets, "Id")
                Dim fileName As String = mInstallDataPath & "DataFiles\pex-" & id.ToString & ".pb"
                If File.Exists(fileName) Then
                    File.Delete(fileName)
                End If
            End While
            ' The reader is closed before the delete runs on the same connection, so the open
            ' reader is finished before the next command executes.
            dtrAssets.Close()
            dtrAssets = Nothing
            If (dtrAssets IsNot Nothing) Then dtrAssets.Close()
            cmd.Dispose()
            cmdText = "delete from Price WHERE (VolumeType = 0) AND (Compression = 2)"
            ' A failed delete is logged and swallowed here. Failures in the reading phase go to
            ' the outer Catch, which logs them and rethrows to the caller.
            Try
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error clearing price records with invalid volume type : " & ex.Message)
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Wipes all Price and Instrument rows and every file directly under DataFiles. Each delete has
    ''' its own Try, so the Instrument delete still runs if the Price delete fails.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p157()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmdText = "delete from Price"
            Try
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            cmdText = "delete from Instrument"
            Try
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
            ' File deletion is inside the outer Try, so an IO error here is logged and then
            ' rethrown, and the connection is still closed in Finally.
            Dim pexdir As String = mInstallDataPath & "DataFiles\"
            If Directory.Exists(pexdir) Then
                Dim files() As String = Directory.GetFiles(pexdir)
                For Each fileName As String In files
                    File.Delete(fileName)
                Next
            End If
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error clearing price and instrument records: " & ex.Message)
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Gives every SystemGroup whose BarsRequired is 0 a value of 50; rows that already have a
    ''' nonzero value are left as they are.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p158()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmdText = "Update SystemGroup Set BarsRequired=50 where BarsRequired=0"
            ' A failed update is only logged here. The outer handler, which rethrows, is reached
            ' only by errors such as a failed Open.
            Try
                ExecuteSqlCeCommand(cn, cmdText)
            Catch ex As Exception
                pmError.PexErrorLog.Write(ex.Message)
            End Try
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error resetting barsback for system groups: " & ex.Message)
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The Using block disposes the connection whether or not the delete throws, so no Finally is
    ''' needed. Every Instrument row with InstrumentCategory 12 is removed.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p159()
        Try
            Using cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
                cn.Open()
                ExecuteSqlCeCommand(cn, "DELETE FROM Instrument WHERE InstrumentCategory = 12")
            End Using
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.159: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets Symbol2 to 'GBPUSD' on the single ConversionRate row whose ID is 4; no other row is
    ''' touched.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p160()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim cmd As New SqlCeCommand
        Dim cmdText As String = ""
        Try
            cn.Open()
            cmdText = "Update ConversionRate Set Symbol2='GBPUSD' where ID=4"
            ExecuteSqlCeCommand(cn, cmdText)
            mVersionUpdated = True
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.145: " & ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Registers a money-management component by calling AddComponentDefinition with the component
    ''' type passed as the string "24". The connection opened here is not handed to that call.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p161()
        Dim cn As SqlCeConnection = New SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Try
            cn.Open()
            AddComponentDefinition("Quantity per Amount", _
                                "Purchase a specified quantity per each amount of equity", _
                                "24", _
                                ".\Component\MMStrategies.dll", _
                                "MMStrategies.FixedContractPerAmountMoneyManager")
        Catch ex As Exception
            pmError.PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Runs four statements in order through the shared DatabasePool. The first statement that
    ''' throws skips all the ones after it.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p162()
        Try
            Dim cmdText As String

            ' Adds component type 50 with TradingStrategy set to 0.
            cmdText = "INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) "
            cmdText &= "VALUES (50, 'Open Data', 0)"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)

            ' Keeps only PriceSources rows whose PriceSourceID is 1 or lower.
            cmdText = "DELETE FROM PriceSources WHERE PriceSourceID > 1"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)

            ' ComponentID is added as nullable so that existing rows are accepted, and the next
            ' statement gives all of them -1.
            cmdText = "Alter Table InstrumentList ADD ComponentID int NULL"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)

            cmdText = "Update InstrumentList SET ComponentID = -1"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.162: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Creates two tables for trading-session templates, then sets Minutes to 0 on Price rows with
    ''' Compression 3.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p163()
        Try
            Dim cmdText As String

            ' The composite primary key allows one session template name per pair of SystemGroupID
            ' and PriceID; a second row for the same pair is rejected.
            cmdText = "CREATE TABLE [SystemGroup_Instrument_Sessions](" & _
                            vbTab & "[SystemGroupID] [int] NOT NULL," & _
                            vbTab & "[PriceID] [int] NOT NULL," & _
                            vbTab & "[SessionTemplateName] [nvarchar](50) NOT NULL," & _
                       "   CONSTRAINT PK_SystemGroup_Instrument_Sessions PRIMARY KEY ( SystemGroupID, PriceID))"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)

            ' The template Name is the primary key, so inserting the same name twice fails. The
            ' Sessions text holds at most 300 characters.
            cmdText = "CREATE TABLE [SessionsTemplate](" & _
                           vbTab & "[Name] [nvarchar](50) NOT NULL PRIMARY KEY," & _
                           vbTab & "[Sessions] [nvarchar](300) NULL)"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)

            ' This update runs only if both CREATE TABLE statements succeeded, because any
            ' exception jumps to the Catch.
            cmdText = "UPDATE Price SET Minutes=0 WHERE Compression=3"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.163: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the single ExchRate column of ConversionRateDates with separate bid and ask
    ''' columns.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p164()
        Try
            ' The rows are cleared first, so old rates are not carried into the new columns.
            ' DEFAULT(1) then supplies 1 for any later insert that leaves either rate out.
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("DELETE FROM ConversionRateDates")
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE ConversionRateDates Drop COLUMN ExchRate")
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE ConversionRateDates Add ExchBidRate Float Not Null DEFAULT(1)")
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE ConversionRateDates Add ExchAskRate Float Not Null DEFAULT(1)")
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.164: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Drops ConversionRateDates and rebuilds it as two tables. ConversionRateInterval holds one
    ''' row per ConversionRateID, Compression and Minutes, and the new ConversionRateDates is keyed
    ''' by that interval's Id plus a date.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p165()
        Try
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("DELETE FROM ConversionRateDates")
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("DROP TABLE ConversionRateDates")

            ' Id is an identity column that starts at 1 and grows by 1, so the database assigns it
            ' and inserts must omit it.
            Dim cmdText As String = "CREATE TABLE ConversionRateInterval("
            cmdText &= vbTab & "Id int IDENTITY(1,1) NOT NULL,"
            cmdText &= vbTab & "ConversionRateID int NOT NULL,"
            cmdText &= vbTab & "Compression int NOT NULL,"
            cmdText &= "   Minutes int NOT NULL,"
            cmdText &= " PRIMARY KEY (Id) )"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)

            ' The composite key allows one bid/ask row per interval per CRDate. Unlike the 2.0.164
            ' layout, these rate columns have no default, so every insert must supply both.
            cmdText = "CREATE TABLE ConversionRateDates("
            cmdText &= "   ConversionRateIntervalID int NOT NULL,"
            cmdText &= vbTab & "CRDate datetime NOT NULL,"
            cmdText &= vbTab & "ExchBidRate float NOT NULL,"
            cmdText &= vbTab & "ExchAskRate float NOT NULL,"
            cmdText &= " PRIMARY KEY (ConversionRateIntervalID, CRDate) )"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.165: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Widens Config.ConfigValue to NVARCHAR(200) and makes it nullable, so longer values and NULL
    ''' values can be stored.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p166()
        Try
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql("ALTER TABLE Config ALTER COLUMN ConfigValue NVARCHAR(200) NULL")
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.166: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the '24Hour' row into SessionsTemplate, which depends on the table created in
    ''' 2.0.163. Because Name is the key, running this step a second time fails and the failure is
    ''' only logged.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p167()
        Try
            Dim cmdText As String = "INSERT INTO SessionsTemplate (Name,Sessions) "
            cmdText &= "VALUES ('24Hour', '1100002000012000030000130000400001400005000015000060000')"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Session Template '24Hour' could not be added: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets InvestmentType from InstrumentCategory: categories 0, 1, 3, 5, 8 and 12 get 0, and
    ''' categories 2, 4, 6, 7, 9, 10, 11, 13 and 14 get 1. Rows in any other category keep their
    ''' current value.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p168()
        Try
            Dim cmdText As String = "Update Instrument Set InvestmentType=0 where InstrumentCategory in (0,1,3,8)"
            ' The three updates run in order. If one throws, the ones after it are skipped, which
            ' leaves a partial mapping.
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)
            cmdText = "Update Instrument Set InvestmentType=0 where InstrumentCategory in (5,12)"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)
            cmdText = "Update Instrument Set InvestmentType=1 where InstrumentCategory in (2,4,6,7,9,10,11,13,14)"
            DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(cmdText)
        Catch ex As Exception
            pmError.PexErrorLog.Write("Unable to update InvestmentType of Instrument table: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Registers conversion-rate entries for the USD, EUR and JPY groups, 44 calls in all, each
    ''' passing False and 1 as the last two arguments.
    ''' </summary>
    Private Sub PerformMainUpdate2p0p169()
        Try
            ' The fifth argument is empty when the pair in the third argument already contains
            ' both currencies. Otherwise it names a second pair; for example, USD to PLN passes
            ' EURPLN with EURUSD.
            AddConversionRate("USD", "AUD", "AUDUSD", False, "", False, 1)
            AddConversionRate("USD", "DKK", "USDDKK", True, "", False, 1)
            AddConversionRate("USD", "PLN", "EURPLN", True, "EURUSD", False, 1)
            AddConversionRate("USD", "CAD", "USDCAD", True, "", False, 1)
            AddConversionRate("USD", "CHF", "USDCHF", True, "", False, 1)
            AddConversionRate("USD", "EUR", "EURUSD", False, "", False, 1)
            AddConversionRate("USD", "GBP", "GBPUSD", False, "", False, 1)
            AddConversionRate("USD", "HKD", "USDHKD", True, "", False, 1)
            AddConversionRate("USD", "JPY", "USDJPY", True, "", False, 1)
            AddConversionRate("USD", "MXN", "USDMXN", True, "", False, 1)
            AddConversionRate("USD", "NOK", "USDNOK", True, "", False, 1)
            AddConversionRate("USD", "NZD", "NZDUSD", False, "", False, 1)
            AddConversionRate("USD", "SEK", "USDSEK", True, "", False, 1)
            AddConversionRate("USD", "SGD", "USDSGD", True, "", False, 1)

            AddConversionRate("EUR", "AUD", "EURAUD", True, "", False, 1)
            AddConversionRate("EUR", "CAD", "EURCAD", True, "", False, 1)
            AddConversionRate("EUR", "CHF", "EURCHF", True, "", False, 1)
            AddConversionRate("EUR", "DKK", "EURDKK", True, "", False, 1)
            AddConversionRate("EUR", "GBP", "EURGBP", True, "", False, 1)
            AddConversionRate("EUR", "HKD", "USDHKD", True, "EURUSD", False, 1)
            AddConversionRate("EUR", "JPY", "EURJPY", True, "", False, 1)
            AddConversionRate("EUR", "MXN", "USDMXN", True, "EURUSD", False, 1)
            AddConversionRate("EUR", "NOK", "EURNOK", True, "", False, 1)
            AddConversionRate("EUR", "NZD", "EURNZD", True, "", False, 1)
            AddConversionRate("EUR", "PLN", "EURPLN", True, "", False, 1)
            AddConversionRate("EUR", "SEK", "EURSEK", True, "", False, 1)
            AddConversionRate("EUR", "SGD", "USDSGD", True, "EURUSD", False, 1)
            AddConversionRate("EUR", "USD", "EURUSD", False, "", False, 1)

            AddConversionRate("JPY", "AUD", "AUDJPY", False, "", False, 1)
            AddConversionRate("JPY", "CAD", "CADJPY", False, "", False, 1)
            AddConversionRate("JPY", "CHF", "CHFJPY", False, "", False, 1)
            AddConversionRate("JPY", "DKK", "USDDKK", True, "USDJPY", False, 1)
            AddConversionRate("JPY", "EUR", "EURJPY", False, "", False, 1)
            AddConversionRate("JPY", "GBP", "GBPJPY", False, "", False, 1)
            AddConversionRate("JPY", "HKD", "USDHKD", True, "USDJPY", False, 1)
            AddConversionRate("JPY", "MXN", "USDMXN", True, "USDJPY", False, 1)
            AddConversionRate("JPY", "NOK", "USDNOK", True, "USDJPY", False, 1)
            AddConversionRate("JPY", "NZD", "NZDJPY", False, "", False, 1)
            AddConversionRate("JPY", "PLN", "EURPLN", True, "EURJPY", False, 1)
            AddConversionRate("JPY", "SEK", "USDSEK", True, "USDJPY", False, 1)
            AddConversionRate("JPY", "SGD", "SGDJPY", False, "", False, 1)
            AddConversionRate("JPY", "USD", "USDJPY", False, "", False, 1)
        Catch ex As Exception
            pmError.PexErrorLog.Write(ex.Message)
        End Try
    End Sub
#End Region

End Class
