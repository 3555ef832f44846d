Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports pmDataSetProviders

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host program's part for the tests: one platform folder for the whole run, with pmDB.sdf and
''' pmResultDBTemplate.sdf installed from the library's scripts and the built-in plug-ins in the component
''' folder, as the installer put them on Windows.
''' </summary>
Public Module TestData

    Private mRoot As String

    ''' <summary>
    ''' The platform folder of this run, set up on first use.
    ''' </summary>
    Public Function Root() As String
        If mRoot Is Nothing Then
            Dim aRoot As String = Path.Combine(Path.GetTempPath(), "pmTests-" & Guid.NewGuid().ToString("N"))
            Environment.SetEnvironmentVariable("PM_PLATFORM_ROOT", aRoot)
            Dim folders As dspDirectoryMapper = dspDirectoryMapper.Instance()
            folders.CreateDataDirectories()
            InstallDatabase(folders.DatabaseFileDir, "pmDB")
            InstallDatabase(folders.DatabaseFileDir, "pmResultDBTemplate")
            For Each aComponent As String In {"MMStrategies", "pmPortfolioStop", "pmVolatility"}
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, aComponent & ".dll"), Path.Combine(folders.ComponentDir, aComponent & ".dll"))
            Next
            mRoot = aRoot
        End If
        Return mRoot
    End Function

    ''' <summary>
    ''' Creates theName.sdf in theFolder and runs the script theName.sql on it.
    ''' </summary>
    Public Sub InstallDatabase(ByVal theFolder As String, ByVal theName As String)
        Dim aConnectString As String = "Data Source='" & Path.Combine(theFolder, theName & ".sdf") & "'"
        Using anEngine As New SqlCeEngine(aConnectString)
            anEngine.CreateDatabase()
        End Using
        Dim aScript As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", theName & ".sql"))
        Using aConnection As New SqlCeConnection(aConnectString)
            aConnection.Open()
            For Each aChunk As String In Regex.Split(aScript, "^\s*GO\s*$", RegexOptions.Multiline)
                Dim aStatement As String = Regex.Replace(aChunk, "^\s*--.*$", "", RegexOptions.Multiline).Trim()
                If aStatement <> "" Then
                    Using aCommand As New SqlCeCommand(aStatement, aConnection)
                        aCommand.ExecuteNonQuery()
                    End Using
                End If
            Next
        End Using
    End Sub

End Module
