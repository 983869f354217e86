' Stand-in for the synchronizer library: a timer that runs its callback on its own thread and a
' scheduler over the .NET thread pool.
Namespace SynchronizerNS

    Public Class MibeVanThreadTimer
        Public Class TimerCallbackArgs
            ''' <summary>Set by the callback: the wait before the next run; -1 waits for signalRun.</summary>
            Public nextDueTime_ms As Integer
        End Class

        Public Delegate Sub TimerCallback(ByVal args As TimerCallbackArgs)

        Private ReadOnly _signal As New Threading.AutoResetEvent(False)

        Public Sub New(ByVal callback As TimerCallback, ByVal dueTime_ms As Integer)
            Dim args As New TimerCallbackArgs With {.nextDueTime_ms = dueTime_ms}
            Dim worker As New Threading.Thread(Sub()
                                         Do
                                             _signal.WaitOne(args.nextDueTime_ms)
                                             callback(args)
                                         Loop
                                     End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub

        ''' <summary>Runs the callback now instead of at its due time.</summary>
        Public Sub signalRun()
            _signal.Set()
        End Sub
    End Class

    Public Class MibeVanThreadPoolScheduler
        Public Sub QueueUserWorkItem(ByVal callback As Threading.WaitCallback, ByVal state As Object)
            Threading.ThreadPool.QueueUserWorkItem(callback, state)
        End Sub
    End Class

End Namespace
