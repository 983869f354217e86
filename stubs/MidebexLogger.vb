' Stand-in for the logger library: the log levels that CPricesRemote names and a Benchmarker that
' times tagged sections.
Namespace MidebexLogger

    Public Enum LogLevel
        LOG_LEVEL_INFO
        Normal
        Warning
        Errors
        [Error]
    End Enum

    Public Class Benchmarker
        Private ReadOnly _clocks As New Dictionary(Of String, Stopwatch)

        ''' <summary>Starts the tag's clock, or stops it while it runs.</summary>
        Public Sub Mark(ByVal tag As String)
            Dim clock As Stopwatch = Nothing
            If Not _clocks.TryGetValue(tag, clock) Then
                _clocks(tag) = Stopwatch.StartNew()
            ElseIf clock.IsRunning Then
                clock.Stop()
            Else
                clock.Start()
            End If
        End Sub

        Public Function AllTagStats() As String
            Return String.Join(", ", _clocks.Select(Function(kv) kv.Key & "=" & kv.Value.ElapsedMilliseconds & "ms"))
        End Function
    End Class

End Namespace
