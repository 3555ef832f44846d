' Single shared object that resolves the folders the application reads and writes, building most
' of them from the data directory that GetFolderPath reports. The first call to Instance runs the
' constructor, which captures the base paths, creates the report and portfolio export folders and
' requires the program folder to exist. CreateDataDirectories then makes the data, results, log,
' temp and common folders on demand. Most properties recompute their path on every read, while a
' few return values captured at construction. The shared registry-root properties and TSVersion
' derive version text from the product version and a configuration file.
Imports System.Drawing
Imports System.IO.Path

Imports System.IO
Imports System.Windows.Forms


Imports TsShareNet
Imports TsShareNet.QuadaRoEnvironment

Public Class dspDirectoryMapper
    ''' <summary>
    ''' Created lazily by Instance, which returns the same object on every later call.
    ''' </summary>
    Private Shared _Instance As dspDirectoryMapper
    Dim _BasePath As String = Application.StartupPath
    ''' <summary>
    ''' Field initializers run before the constructor body, so _DataPath is already set when New
    ''' combines it into the export paths.
    ''' </summary>
    Dim _DataPath As String = GetFolderPath(SpecialFolder.DataDirectory)        ' Directory for data caches, database and results
    Dim _ReportExportPath As String                                             ' Directory for Dash report export
    Dim _PortfolioExportPath As String                                          ' Directory for portfolio export
    Dim _TSBasePath As String                                                   ' QuadaRo directory
    ''' <summary>
    ''' If the constructor throws, _Instance stays Nothing and the next call tries again; any export
    ''' folders made before the failure remain.
    ''' </summary>
    Public Shared Function Instance() As dspDirectoryMapper

        If IsNothing(_Instance) Then
            _Instance = New dspDirectoryMapper
        End If

        Return _Instance
    End Function

    Private Sub New()
        _ReportExportPath = Path.Combine(_DataPath, "PortfolioPerformanceReport")
        Dim info As New DirectoryInfo(_ReportExportPath)
        If Not info.Exists Then
            info.Create()
        End If
        _PortfolioExportPath = Path.Combine(_DataPath, "PortfolioExport")
        info = New DirectoryInfo(_PortfolioExportPath)
        If Not info.Exists Then
            info.Create()
        End If

        ' Checked only after the export folders are made, so a missing program folder throws
        ' DirectoryNotFoundException with the path as its message.
        _TSBasePath = TsShareNet.QuadaRoEnvironment.GetFolderPath(SpecialFolder.QuadaRoProgramDir)

        If Not Directory.Exists(_TSBasePath) Then
            Throw New DirectoryNotFoundException(_TSBasePath)
        End If

    End Sub

    ' Subroutine used to create data directory structure for application files
    Public Sub CreateDataDirectories()

        ' DirectoryInfo.Create also makes missing parent folders, and each check skips folders
        ' that already exist, so the method can be called repeatedly.
        Dim _dirpath As String = GetFolderPath(SpecialFolder.DataDirectory)
        'Ensure directory exists
        Dim info As New DirectoryInfo(_dirpath)
        If Not info.Exists Then
            info.Create()
        End If

        info = New DirectoryInfo(DatabaseFileDir)   ' <DataDir>
        If Not info.Exists Then
            info.Create()
        End If

        info = New DirectoryInfo(DatabaseResultsDir)   ' <DataDir>\Results
        If Not info.Exists Then
            info.Create()
        End If

        info = New DirectoryInfo(DatabaseResultsRDataDir)   ' <DataDir>\Results\RData
        If Not info.Exists Then
            info.Create()
        End If

        info = New DirectoryInfo(DatabaseResultsCDataDir)   ' <DataDir>\Results\CData
        If Not info.Exists Then
            info.Create()
        End If


        ' LogDir, TempDir and CommonDir resolve their paths afresh through GetFolderPath each time
        ' they are read.
        info = New DirectoryInfo(LogDir) ' <LogsDir>\PortfolioMaestro
        If Not info.Exists Then
            info.Create()
        End If
        info = New DirectoryInfo(TempDir)
        If Not info.Exists Then
            info.Create()
        End If
        info = New DirectoryInfo(CommonDir)
        If Not info.Exists Then
            info.Create()
        End If
    End Sub

    Public Shared ReadOnly Property TSRegistryRoot() As String
        Get
            Dim strVersion As String = FormatVersion(ProductVersion, 3, True)
            Return "Software\\QuadaRo Technologies\\QuadaRo\\Versions\\" + strVersion
        End Get
    End Property

    Public Shared ReadOnly Property TSRegistryRootSettings() As String
        Get
            Return TSRegistryRoot + "\\Settings"
        End Get
    End Property

    ''' <summary>
    ''' Same version key as TSRegistryRoot, with one further level appended.
    ''' </summary>
    Public Shared ReadOnly Property PMRegistryRoot() As String
        Get
            Dim strVersion As String = FormatVersion(ProductVersion, 3, True)
            Return "Software\\QuadaRo Technologies\\QuadaRo\\Versions\\" + strVersion + "\\PortfolioMaestro"
        End Get
    End Property

    ''' <summary>
    ''' Builds a composite format string of up to four parts, where padded switches the minor and
    ''' build placeholders from d to d2; major and revision are never padded. For example, parts 2
    ''' unpadded gives "10.2". A parts value of 0 or below falls to Case Else and yields four parts.
    ''' </summary>
    Private Shared Function FormatVersion(ByVal version As Version, ByVal parts As Integer, ByVal padded As Boolean) As String
        If parts > 4 Then
            Throw New ArgumentOutOfRangeException("parts", "must be less than or equal to 4.")
        End If

        Dim pattern As String = If(padded, ":d2}", ":d}")

        Dim format As String = Nothing

        Select Case parts
            Case 1
                format = "{0:d}"
            Case 2
                format = "{0:d}." & "{1" & pattern
            Case 3
                format = "{0:d}." & "{1" & pattern & ".{2" & pattern
            Case Else
                format = "{0:d}." & "{1" & pattern & ".{2" & pattern & ".{3:d}"
        End Select

        ' All four components are always passed, and String.Format ignores the arguments the
        ' pattern does not reference.
        Return String.Format(format, version.Major, version.Minor, version.Build, version.Revision)
    End Function


#Region "Properties"
    ''' <summary>
    ''' Folder holding the running executable, taken from Application.StartupPath.
    ''' </summary>
    ReadOnly Property Base As String
        Get
            Return _BasePath
        End Get
    End Property

    ReadOnly Property BaseDataDirectory() As String
        Get
            Return _DataPath
        End Get
    End Property

    ReadOnly Property DatabaseResultsDir() As String
        Get
            Return Combine(DatabaseFileDir, "Results")
        End Get
    End Property

    ReadOnly Property DatabaseResultsRDataDir() As String
        Get
            Return Combine(DatabaseResultsDir, "RData")
        End Get
    End Property

    ReadOnly Property DatabaseResultsCDataDir() As String
        Get
            Return Combine(DatabaseResultsDir, "CData")
        End Get
    End Property

    ReadOnly Property DatabaseResultsPDataDir() As String
        Get
            Return Combine(DatabaseResultsDir, "PData")
        End Get
    End Property

    ''' <summary>
    ''' Same value as BaseDataDirectory, so the results, RData, CData, PData and data-cache folders
    ''' all sit below the path captured at construction.
    ''' </summary>
    ReadOnly Property DatabaseFileDir() As String
        Get
            Return _DataPath
        End Get
    End Property

    ReadOnly Property DataCacheDir() As String
        Get
            Return Combine(DatabaseFileDir, "DataFiles")
        End Get
    End Property

    ''' <summary>
    ''' Both export folders were created by the constructor when the instance was built.
    ''' </summary>
    ReadOnly Property ReportExportDir As String
        Get
            Return _ReportExportPath
        End Get
    End Property

    ReadOnly Property PortfolioExportDir As String
        Get
            Return _PortfolioExportPath
        End Get
    End Property

    ReadOnly Property CommonDir() As String
        Get
            Return GetFolderPath(SpecialFolder.CommonApplicationDataDir, SpecialFolderOption.Create)
        End Get
    End Property

    ReadOnly Property TempDir() As String
        Get
            Return GetFolderPath(SpecialFolder.Templates, SpecialFolderOption.Create)
        End Get
    End Property

    ReadOnly Property ComponentDir() As String
        Get
            Return GetFolderPath(SpecialFolder.ProjectDir, SpecialFolderOption.Create)
        End Get
    End Property

    ''' <summary>
    ''' The logs subfolder appended here is the same one dspLogCfg uses for its log file paths.
    ''' </summary>
    ReadOnly Property LogDir() As String
        Get
            Return Path.Combine(GetFolderPath(SpecialFolder.LogsDir, SpecialFolderOption.Create), "PortfolioMaestro")
        End Get
    End Property

    ReadOnly Property TSProgramDir() As String
        Get
            Return GetFolderPath(SpecialFolder.Component)
        End Get
    End Property

    ReadOnly Property TSWarehouseDataDir() As String
        Get
            Return GetFolderPath(SpecialFolder.WarehouseData)
        End Get
    End Property

    ReadOnly Property TSCustomListDir() As String
        Get
            Return GetFolderPath(SpecialFolder.CustomListDir)
        End Get
    End Property

    ReadOnly Property TemplatesDir() As String
        Get
            Return GetFolderPath(SpecialFolder.ProjectTemplates, SpecialFolderOption.Create)
        End Get
    End Property

    ''' <summary>
    ''' Returns the text after the first '=' on the first line starting with "CurrentConfiguration",
    ''' ignoring case, and rereads the file on every access. The value is not trimmed and stops at
    ''' any second '=', so "CurrentConfiguration = A=B" yields " A". Lines without '=' are skipped.
    ''' A missing file or no matching line returns an empty string.
    ''' </summary>
    ReadOnly Property TSVersion() As String
        Get
            Dim fileName As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), "QuadaRo Technologies\QuadaRo\tsconfig.ini")
            If File.Exists(fileName) Then
                Dim lines() As String = File.ReadAllLines(fileName)
                If lines IsNot Nothing Then
                    For Each line As String In lines
                        If line.StartsWith("CurrentConfiguration", StringComparison.InvariantCultureIgnoreCase) Then
                            Dim parts() As String = line.Split("="c)
                            If parts.Length > 1 Then
                                Return parts(1)
                            End If
                        End If
                    Next
                End If
            End If
            Return String.Empty
        End Get
    End Property


#End Region
End Class
