' Tracks whether a market data connection is up by observing a stream of connection status values.
' OnNext turns CONNECTED into True and any other status into False, logs the known states, and
' then raises ConnectionEvent with the new flag. The event fires on every notification, so
' handlers can see the same value twice. OnError clears the flag without raising the event, and
' OnCompleted leaves the flag as it is. IsConnected returns whatever the last notification set.
Imports TradeStation.MarketData.Interop
Imports pmError

Public Class MarketDataConnectionStatusObserver
    Implements IObserver(Of CAL.ConnectionStatus)

#Region "Private Variables"
    Private m_IsConnected As Boolean = False
#End Region

#Region "Class Events"
    Public Event ConnectionEvent(ByVal theNewStateConnected As Boolean)
#End Region

#Region "IObserver<ConnectionStatus> Members"
    Public Sub OnCompleted() Implements System.IObserver(Of CAL.ConnectionStatus).OnCompleted
        'do not handle OnCompleted event
    End Sub
    Public Sub OnError(ByVal [error] As System.Exception) Implements System.IObserver(Of CAL.ConnectionStatus).OnError
        ' The flag is cleared silently, so subscribers to ConnectionEvent are not told about the
        ' disconnect.
        m_IsConnected = False
    End Sub
    Public Sub OnNext(ByVal value As CAL.ConnectionStatus) Implements System.IObserver(Of CAL.ConnectionStatus).OnNext
        If (value = CAL.ConnectionStatus.CONNECTED) Then
            PexErrorLog.Write("MarketDataConnectionStatusObserver Connection Status Changed to CONNECTED")
            m_IsConnected = True
        Else
            m_IsConnected = False
            ' Statuses other than NOTCONNECTED and UNKNOWN still count as disconnected but are not
            ' logged.
            If (value = CAL.ConnectionStatus.NOTCONNECTED) Then
                PexErrorLog.Write("MarketDataConnectionStatusObserver Connection Status Changed to NOTCONNECTED")
            ElseIf (value = CAL.ConnectionStatus.UNKNOWN) Then
                PexErrorLog.Write("MarketDataConnectionStatusObserver Connection Status Changed to UNKNOWN")
            End If
        End If
        RaiseEvent ConnectionEvent(m_IsConnected)
    End Sub
#End Region

#Region "Class Api"
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return m_IsConnected
        End Get
    End Property
#End Region

End Class
