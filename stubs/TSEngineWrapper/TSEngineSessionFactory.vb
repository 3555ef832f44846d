' Stands in for the trading platform's session manager (TSEngineWrapper).
Imports System.IO

Namespace TSEngineWrapper

    ''' <summary>
    ''' The platform's custom trading sessions.
    ''' </summary>
    Public Interface ITSSessionMgmtSession
        ''' <summary>
        ''' Names of the user-defined sessions.
        ''' </summary>
        Function ReadSessionNames() As IEnumerable(Of String)
    End Interface

    ''' <summary>
    ''' Hands out session managers (one factory per process).
    ''' </summary>
    Public Class TSEngineSessionFactory

        ''' <summary>
        ''' The factory.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New TSEngineSessionFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A session manager over the platform's file Sessions.txt.
        ''' </summary>
        Public Function CreateTradeSessionMgr() As ITSSessionMgmtSession
            Return New SessionManager
        End Function

        ''' <summary>
        ''' Reads the session names, one a line, from &lt;PM_PLATFORM_ROOT&gt;\Sessions.txt; blank lines and lines starting with # are skipped.
        ''' </summary>
        Private Class SessionManager
            Implements ITSSessionMgmtSession

            Public Function ReadSessionNames() As IEnumerable(Of String) Implements ITSSessionMgmtSession.ReadSessionNames
                Dim fileName As String = Path.Combine(TsShareNet.QuadaRoEnvironment.RootFolder, "Sessions.txt")
                If Not File.Exists(fileName) Then
                    Return New List(Of String)
                End If
                Return File.ReadAllLines(fileName).Select(Function(l) l.Trim()).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#")).ToList()
            End Function
        End Class

    End Class

End Namespace
