' Stands in for the trading platform's shared environment (TsShareNet): its folders and product version.
Imports System.IO

Namespace TsShareNet

    ''' <summary>
    ''' The platform's well-known folders.
    ''' </summary>
    Public Enum SpecialFolder
        DataDirectory
        QuadaRoProgramDir
        CommonApplicationDataDir
        Templates
        ProjectDir
        LogsDir
        Logs = LogsDir
        Component
        WarehouseData
        CustomListDir
        ProjectTemplates
    End Enum

    ''' <summary>
    ''' Whether GetFolderPath creates a missing folder.
    ''' </summary>
    Public Enum SpecialFolderOption
        None
        Create
    End Enum

    ''' <summary>
    ''' Folders and version of the platform. Every folder lies under one root: the environment
    ''' variable PM_PLATFORM_ROOT, or PlatformRoot under the temp folder when it is unset.
    ''' </summary>
    Public Class QuadaRoEnvironment

        Private Const RootVariable As String = "PM_PLATFORM_ROOT"

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The platform version.
        ''' </summary>
        Public Shared ReadOnly Property ProductVersion As Version
            Get
                Return New Version(9, 5, 0, 0)
            End Get
        End Property

        ''' <summary>
        ''' The platform folder all others lie under.
        ''' </summary>
        Friend Shared ReadOnly Property RootFolder As String
            Get
                Dim root As String = Environment.GetEnvironmentVariable(RootVariable)
                If String.IsNullOrEmpty(root) Then
                    root = Path.Combine(Path.GetTempPath(), "PlatformRoot")
                End If
                Return root
            End Get
        End Property

        ''' <summary>
        ''' Path of a platform folder. The program folder always exists; others are created with
        ''' SpecialFolderOption.Create. The Templates folder's path ends with the directory separator,
        ''' as the platform's does: a file name is joined to it without one.
        ''' </summary>
        Public Shared Function GetFolderPath(folder As SpecialFolder, Optional [option] As SpecialFolderOption = SpecialFolderOption.None) As String
            Dim name As String
            Select Case folder
                Case SpecialFolder.DataDirectory
                    name = "Data"
                Case SpecialFolder.QuadaRoProgramDir
                    name = "Program"
                Case SpecialFolder.CommonApplicationDataDir
                    name = "Common"
                Case SpecialFolder.Templates
                    name = "Templates" & Path.DirectorySeparatorChar
                Case SpecialFolder.ProjectDir
                    name = "Projects"
                Case SpecialFolder.LogsDir
                    name = "Logs"
                Case SpecialFolder.Component
                    name = "Components"
                Case SpecialFolder.WarehouseData
                    name = "WarehouseData"
                Case SpecialFolder.CustomListDir
                    name = "CustomLists"
                Case SpecialFolder.ProjectTemplates
                    name = "ProjectTemplates"
                Case Else
                    Throw New ArgumentOutOfRangeException("folder")
            End Select
            Dim folderPath As String = Path.Combine(RootFolder, name)
            If [option] = SpecialFolderOption.Create OrElse folder = SpecialFolder.QuadaRoProgramDir Then
                Directory.CreateDirectory(folderPath)
            End If
            Return folderPath
        End Function

    End Class

    ''' <summary>
    ''' The same environment under its other name.
    ''' </summary>
    Public Class TradeStationEnvironment
        Inherits QuadaRoEnvironment
    End Class

End Namespace
