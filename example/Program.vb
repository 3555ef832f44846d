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
        Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader("SELECT * FROM Version",
            Function(row)
                Console.WriteLine("Database version:  {0}.{1}.{2} {3}", row("MajorVersionNumber"), row("MinorVersionNumber"), row("ReleaseNumber"), row("Descr"))
                Return True
            End Function)

        Dim config As New dspConfig()
        config.SetInfoValue("PeriodsToPrint", "60")
        Console.WriteLine("PeriodsToPrint:    " & CStr(config.GetInfoValue("PeriodsToPrint")))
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
