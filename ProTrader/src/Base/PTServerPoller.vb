Namespace Base
''' <summary>
''' Asks the server for something at a fixed interval on a pool thread: Start runs
''' DoQueryAndRaiseEvent every interval until Stop (one run at a time; a run that throws is logged).
''' mTimeOutInSec is how long one request may take, from the broker link's timeout.
''' </summary>
Public MustInherit Class PTServerPoller : Implements IDisposable

    Protected mApplication As PTApplication
    Protected mTimeOutInSec As Integer

    Private mTimer As Threading.Timer
    Private mRunning As Integer

    Public Sub New(ByVal app As PTApplication)
        mApplication = app
        mTimeOutInSec = Math.Max(1, app.bridgeTrader.Timeout \ 1000)
    End Sub

    Public Sub Start(ByVal intervalMs As Integer)
        [Stop]()
        mTimer = New Threading.Timer(AddressOf Tick, Nothing, 0, intervalMs)
    End Sub

    Public Sub [Stop]()
        If mTimer IsNot Nothing Then
            mTimer.Dispose()
            mTimer = Nothing
        End If
    End Sub

    Private Sub Tick(ByVal state As Object)
        ' A run still going when the next tick comes makes that tick a no-op.
        If Threading.Interlocked.Exchange(mRunning, 1) = 1 Then Exit Sub
        Try
            DoQueryAndRaiseEvent()
        Catch ex As Exception
            Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex, Me.GetType().Name)
        Finally
            Threading.Interlocked.Exchange(mRunning, 0)
        End Try
    End Sub

    Protected MustOverride Sub DoQueryAndRaiseEvent()

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class
End Namespace
