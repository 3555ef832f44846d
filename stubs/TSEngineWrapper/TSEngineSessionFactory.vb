' Stands in for the trading platform's session manager (TSEngineWrapper).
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
        ''' A session manager, or Nothing when none is available.
        ''' </summary>
        Public Function CreateTradeSessionMgr() As ITSSessionMgmtSession
            Return Nothing
        End Function

    End Class

End Namespace
