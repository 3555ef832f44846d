' Reads the debug and QA logging switches from the registry once, in the module's shared
' constructor, and exposes them as read-only flags alongside the names of the log files. The
' constructor runs before any member of the module is first used. Each flag therefore keeps the
' registry value it had at that moment for the rest of the process. All file paths point into the
' same logs subfolder that dspDirectoryMapper.LogDir returns.
Imports TsShareNet
Imports TsShareNet.QuadaRoEnvironment
Imports System.IO

Public Module dspLogCfg

    ''' <summary>
    ''' The initializers start every flag off, and the shared constructor overwrites them, treating
    ''' any nonzero registry integer as on, with 0 passed as the default.
    ''' </summary>
    Private ReadOnly m_EnableLogging As Boolean = False
    Private ReadOnly m_EnableDetailRankingLogging As Boolean = False
    Private ReadOnly m_EnablePriceLogging As Boolean = False
    Private ReadOnly m_BacktestingDebugLevel As Integer = 0
    Private ReadOnly m_IsEnabledWriteTTestDebugInfo As Boolean = False
    Private ReadOnly m_IsEnabledDetailedRankingQALogs As Boolean = False
    Private ReadOnly m_IsEnabledWalkForwardQALogs As Boolean = False

    Sub New()
        m_EnableLogging = dspTradeStation.GetRegistryInt("EnableQALogs", 0) <> 0
        m_EnableDetailRankingLogging = dspTradeStation.GetRegistryInt("EnableDetailedRankingQALogs", 0) <> 0
        m_EnablePriceLogging = dspTradeStation.GetRegistryInt("EnablePriceQALogs", 0) <> 0
        ' Kept as the raw integer rather than a flag, so callers can compare levels.
        m_BacktestingDebugLevel = dspTradeStation.GetRegistryInt("BacktestDebugLevel", 0)
        m_IsEnabledWriteTTestDebugInfo = dspTradeStation.GetRegistryInt("WriteTTestDebugInfo", 0) <> 0
        ' Reads the same registry value as m_EnableDetailRankingLogging, so
        ' DetailedRankingLogsEnabled and IsEnabledDetailedRankingQALogs always agree.
        m_IsEnabledDetailedRankingQALogs = dspTradeStation.GetRegistryInt("EnableDetailedRankingQALogs", 0) <> 0
        m_IsEnabledWalkForwardQALogs = dspTradeStation.GetRegistryInt("EnableWalkForwardQALogs", 0) <> 0
    End Sub

    ''' <summary>
    ''' The logs folder is looked up once, when the module initializes, so these two paths never
    ''' change afterwards.
    ''' </summary>
    Private ReadOnly m_sPortfolioStopLogPath As String = Path.Combine(GetFolderPath(SpecialFolder.LogsDir), "PortfolioMaestro", "PortfolioStop.txt")
    Private ReadOnly m_sConstraintLogPath As String = Path.Combine(GetFolderPath(SpecialFolder.LogsDir), "PortfolioMaestro", "Constraints.txt")

    ReadOnly Property IsEnabledWalkForwardQALogs As Boolean
        Get
            Return m_IsEnabledWalkForwardQALogs
        End Get
    End Property

    ReadOnly Property IsEnabledDetailedRankingQALogs As Boolean
        Get
            Return m_IsEnabledDetailedRankingQALogs
        End Get
    End Property

    ReadOnly Property DebugLogsEnabled As Boolean
        Get
            Return m_EnableLogging
        End Get
    End Property

    Function BacktestDebugLevel() As Integer
        Return m_BacktestingDebugLevel
    End Function

    ReadOnly Property DetailedRankingLogsEnabled As Boolean
        Get
            Return m_EnableDetailRankingLogging
        End Get
    End Property

    ReadOnly Property PriceFileLogsEnabled As Boolean
        Get
            Return m_EnablePriceLogging
        End Get
    End Property

    ReadOnly Property IsEnabledWriteTTestDebugInfo As Boolean
        Get
            Return m_IsEnabledWriteTTestDebugInfo
        End Get
    End Property

    ReadOnly Property PortfolioStopLog() As String
        Get
            Return m_sPortfolioStopLogPath
        End Get
    End Property

    ReadOnly Property ConstraintLog As String
        Get
            Return m_sConstraintLogPath
        End Get
    End Property

    ''' <summary>
    ''' With includePath False only the bare name is returned, for example
    ''' "MoneyManagement_Core.txt" for group "Core". The group name is inserted as given, so it must
    ''' not contain characters invalid in a file name.
    ''' </summary>
    Function MoneyManagementLog(ByRef includePath As Boolean, ByRef sStrategyGroupName As String) As String
        If includePath Then
            Return Path.Combine(GetFolderPath(SpecialFolder.LogsDir), "PortfolioMaestro", "MoneyManagement_" & sStrategyGroupName & ".txt")
        Else
            Return "MoneyManagement_" & sStrategyGroupName & ".txt"
        End If
    End Function

    Function RankingLog(ByRef includePath As Boolean, ByRef sStrategyGroupName As String) As String
        If includePath Then
            Return Path.Combine(GetFolderPath(SpecialFolder.LogsDir), "PortfolioMaestro", "RankingDetail_" & sStrategyGroupName & ".txt")
        Else
            Return "RankingDetail_" & sStrategyGroupName & ".txt"
        End If
    End Function

    ''' <summary>
    ''' For example, symbol "ES", compression "Minute" and 5 give "Price_ES_Minute_5.txt".
    ''' </summary>
    Function PriceLog(ByRef includePath As Boolean, ByRef sSymbol As String, ByRef sCompression As String, ByRef iMinutes As Integer) As String
        Dim fileNamePart As String = "Price_" & sSymbol & "_" & sCompression & "_" & iMinutes.ToString & ".txt"
        If includePath Then
            Return Path.Combine(GetFolderPath(SpecialFolder.LogsDir), "PortfolioMaestro", fileNamePart)
        Else
            Return fileNamePart
        End If

    End Function

End Module
