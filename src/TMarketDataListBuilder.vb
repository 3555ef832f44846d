' Collects every item an observable pushes into a list and lets a caller block until the sequence
' ends. OnNext appends, and OnCompleted or OnError sets the wait handle. GetBarsWithWait returns
' the list only after a completion within the timeout.
Imports System.Threading

Public Class TMarketDataListBuilder(Of T)
    Implements IObserver(Of T)

#Region "Private Variables"
    Private mBars As New List(Of T)
    Private mIsCompleted As Boolean = False
    Private mCompletionEvent As New AutoResetEvent(False)
#End Region

#Region "IObserver<T> Interface"
    Private Sub OnCompleted() Implements IObserver(Of T).OnCompleted
        mIsCompleted = True
        mCompletionEvent.Set()
    End Sub
    Private Sub OnError(ByVal [error] As Exception) Implements IObserver(Of T).OnError
        mIsCompleted = False
        ' After an error the list is discarded, so GetBarsWithWait sees mIsCompleted False and
        ' returns Nothing.
        mBars = Nothing
        mCompletionEvent.Set()
    End Sub
    Private Sub OnNext(ByVal value As T) Implements IObserver(Of T).OnNext
        mBars.Add(value)
    End Sub
#End Region

#Region "Class Api"
    Public Function GetBarsWithWait() As List(Of T)
        ' WaitOne takes milliseconds, so this waits up to five minutes. A timeout or an error both
        ' return Nothing, and success returns the field's own list instance.
        If mCompletionEvent.WaitOne(300000) AndAlso mIsCompleted Then
            mCompletionEvent.Reset()
            Return mBars
        Else
            Return Nothing
        End If
    End Function
#End Region

End Class
