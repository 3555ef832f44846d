Imports pmDataSetProviders

''' <summary>
''' Plays the host program's part: points the platform's folders at a folder, then calls a few jobs
''' of the library and prints what came back.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim root As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "pmExample"))
        Environment.SetEnvironmentVariable("PM_PLATFORM_ROOT", Path.GetFullPath(root))

        Dim folders As dspDirectoryMapper = dspDirectoryMapper.Instance()
        folders.CreateDataDirectories()
        Console.WriteLine("Platform root:     " & Path.GetFullPath(root))
        Console.WriteLine("Program folder:    " & folders.TSProgramDir)
        Console.WriteLine("Database folder:   " & folders.DatabaseFileDir)
        Console.WriteLine("Results folder:    " & folders.DatabaseResultsDir)
        Console.WriteLine("Components folder: " & folders.ComponentDir)
        Console.WriteLine("Log folder:        " & folders.LogDir)
        Console.WriteLine("Temp folder:       " & folders.TempDir)
        Console.WriteLine("Custom lists:      " & folders.TSCustomListDir)
    End Sub

End Module
