Imports System.IO

Namespace Global.pmError

    ''' <summary>
    ''' The program's log: appends lines to text files in dspDirectoryMapper.Instance.LogDir.
    ''' Every call is serialized by one lock and none of them throws.
    ''' </summary>
    Public NotInheritable Class PexErrorLog

        Private Const ErrorLogName As String = "pmErrorLog.txt"
        Private Const BackTestLogName As String = "pmBackTestLog.txt"
        Private Const StartupLogName As String = "pmStartupLog.txt"
        Private Shared ReadOnly mLock As New Object()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes one time-stamped line to pmErrorLog.txt.
        ''' </summary>
        Public Shared Sub Write(ByVal msg As String)
            AppendStamped(ErrorLogName, msg)
        End Sub

        ''' <summary>
        ''' Writes the message followed by its details on one line.
        ''' </summary>
        Public Shared Sub Write(ByVal msg As String, ByVal details As String)
            AppendStamped(ErrorLogName, msg & details)
        End Sub

        ''' <summary>
        ''' Writes the exception's type, message and stack trace.
        ''' </summary>
        Public Shared Sub Write(ByVal ex As Exception)
            If ex IsNot Nothing Then AppendStamped(ErrorLogName, ex.ToString())
        End Sub

        ''' <summary>
        ''' Writes the arguments as one line. A first argument holding "{0}" is a format for the
        ''' others; otherwise the arguments are joined, as in ("Deleting ", fileName).
        ''' </summary>
        Public Shared Sub WriteArgs(ByVal ParamArray args As Object())
            Try
                Dim first As String = Convert.ToString(args(0))
                If args.Length > 1 AndAlso first.Contains("{0}") Then
                    AppendStamped(ErrorLogName, String.Format(first, args.Skip(1).ToArray()))
                Else
                    AppendStamped(ErrorLogName, String.Concat(args))
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Writes a line to the backtest log, pmBackTestLog.txt, with the exception if one is given.
        ''' </summary>
        Public Shared Sub WriteBTLog(ByVal msg As String, ByVal ex As Exception)
            AppendStamped(BackTestLogName, If(ex Is Nothing, msg, msg & " " & ex.ToString()))
        End Sub

        ''' <summary>
        ''' Writes a line to the startup log, pmStartupLog.txt, with the exception if one is given.
        ''' </summary>
        Public Shared Sub WriteStartupLog(ByVal msg As String, ByVal ex As Exception)
            AppendStamped(StartupLogName, If(ex Is Nothing, msg, msg & " " & ex.ToString()))
        End Sub

        ''' <summary>
        ''' Empties the named log file. A folder of Nothing means the log folder.
        ''' </summary>
        Public Shared Sub ClearLog(ByVal folder As String, ByVal fileName As String)
            Try
                SyncLock mLock
                    File.WriteAllText(LogPath(folder, fileName), String.Empty)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Appends the values to the named log file as one tab-separated line, without a time stamp.
        ''' </summary>
        Public Shared Sub WriteTabbedData(ByVal values As IEnumerable(Of String), ByVal fileName As String)
            Try
                AppendLine(fileName, String.Join(vbTab, values))
            Catch
            End Try
        End Sub

        Private Shared Sub AppendStamped(ByVal fileName As String, ByVal msg As String)
            AppendLine(fileName, Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & msg)
        End Sub

        Private Shared Sub AppendLine(ByVal fileName As String, ByVal text As String)
            Try
                SyncLock mLock
                    File.AppendAllText(LogPath(Nothing, fileName), text & Environment.NewLine)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The full path of a log file; the folder is created when missing.
        ''' </summary>
        Private Shared Function LogPath(ByVal folder As String, ByVal fileName As String) As String
            If folder Is Nothing Then folder = pmDataSetProviders.dspDirectoryMapper.Instance.LogDir
            Directory.CreateDirectory(folder)
            Return Path.Combine(folder, fileName)
        End Function

    End Class

End Namespace
