Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports pmDataSetProviders

''' <summary>
''' Plays the host program's part: points the platform's folders at a folder, puts the database files
''' in place as the installer did on Windows, then calls a few jobs of the library and prints what
''' came back.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim root As String = Path.GetFullPath(If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "pmExample")))
        Environment.SetEnvironmentVariable("PM_PLATFORM_ROOT", root)

        Dim folders As dspDirectoryMapper = dspDirectoryMapper.Instance()
        folders.CreateDataDirectories()
        Console.WriteLine("Platform root:     " & root)
        Console.WriteLine("Program folder:    " & folders.TSProgramDir)
        Console.WriteLine("Database folder:   " & folders.DatabaseFileDir)
        Console.WriteLine("Results folder:    " & folders.DatabaseResultsDir)
        Console.WriteLine("Components folder: " & folders.ComponentDir)
        Console.WriteLine("Log folder:        " & folders.LogDir)
        Console.WriteLine("Temp folder:       " & folders.TempDir)
        Console.WriteLine("Custom lists:      " & folders.TSCustomListDir)

        If Not File.Exists(Path.Combine(folders.DatabaseFileDir, "pmDB.sdf")) Then
            Install(folders.DatabaseFileDir, "pmDB")
            Install(folders.DatabaseFileDir, "pmResultDBTemplate")
        End If
        Using version As New dspVersion()
            AddHandler version.ApplyingDBUpdate, Sub(source, message) Console.WriteLine("ApplyingDBUpdate:  '{0}' '{1}'", source, message)
            version.CheckDBUpdates()
        End Using
        Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader("SELECT * FROM Version",
            Function(row)
                Console.WriteLine("Database version:  {0}.{1}.{2} {3}", row("MajorVersionNumber"), row("MinorVersionNumber"), row("ReleaseNumber"), row("Descr"))
                Return True
            End Function)

        Dim config As New dspConfig()
        config.SetInfoValue("PeriodsToPrint", "60")
        Console.WriteLine("PeriodsToPrint:    " & CStr(config.GetInfoValue("PeriodsToPrint")))

        Dim instruments As New dspInstrument
        Dim instrumentID As Integer = instruments.Add(New pmStruct.pmData.InstrumentRecord With {.Symbol = "IBM", .Description = "IBM", .InstrumentCategory = 2,
            .BaseCurrency = "USD", .PointValue = 1, .MinMove = 0.01, .PriceSourceID = 1, .RegularSession = "10930011600"})
        Dim prices As New dspPrice
        Dim priceID As Integer = prices.AddPrice(instrumentID, New Date(2024, 1, 2), New Date(2024, 1, 4), 3, 0, 1, False)
        Using bars As New PriceBar(priceID)
            bars.CreatePriceFile()
            For day As Integer = 0 To 2
                bars.AppendBar(New Date(2024, 1, 2).AddDays(day), 100, 101, 99, 100.5 + day, 1000, 0)
            Next
            bars.ClosePriceFile()
        End Using
        Dim firstBar, lastBar As Date
        prices.GetAvailablePrices(priceID, firstBar, lastBar)
        Console.WriteLine("Bars of {0}:       {1:yyyy-MM-dd} - {2:yyyy-MM-dd}", instruments.InstrumentByID(instrumentID).Symbol, firstBar, lastBar)

        Dim strategy As New dspStrategy
        strategy.SetStrategy(New pmStruct.pmData.StrategyRecord With {.Name = "Demo strategy", .Type = "EasyLanguage", .Version = "TS 8 or above", .EasyLanguage = ""}, Nothing)
        strategy.SaveDetails(prompt:=False)
        Dim instance As New dspStrategyInstance
        instance.NewStrategyInstance("Demo instance", strategy.DetailId)
        Dim group As New dspSystemGroup
        group.StrategyInstanceIDs = {instance.DetailId}
        group.Save(New pmStruct.pmData.SystemGroupRecord With {.Name = "Demo group", .Compression = 3, .AssetClass = 3, .VolumeType = 1})
        group.LoadDetails(group.DetailId, forceReload:=True)
        Console.WriteLine("Strategy group:    " & group.DetailName & ", status " & group.GetStatus().ToString())
    End Sub

    ''' <summary>
    ''' Creates theName.sdf in theFolder from the library's script theName.sql.
    ''' </summary>
    Private Sub Install(ByVal theFolder As String, ByVal theName As String)
        Dim connectString As String = "Data Source='" & Path.Combine(theFolder, theName & ".sdf") & "'"
        Using engine As New SqlCeEngine(connectString)
            engine.CreateDatabase()
        End Using
        Dim script As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", theName & ".sql"))
        Using connection As New SqlCeConnection(connectString)
            connection.Open()
            For Each chunk As String In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline)
                Dim statement As String = Regex.Replace(chunk, "^\s*--.*$", "", RegexOptions.Multiline).Trim()
                If statement <> "" Then
                    Using command As New SqlCeCommand(statement, connection)
                        command.ExecuteNonQuery()
                    End Using
                End If
            Next
        End Using
        Console.WriteLine("Installed:         " & theName & ".sdf")
    End Sub

End Module
