' Stand-in for the remoting client library. There is no network channel: servers and clients are
' published in-process under a name, and Connect reaches the server published under the host name.
Namespace MibeVanRemotingClient

    Public MustInherit Class MibeVanRemotingClient
        Private Shared ReadOnly _published As New Collections.Concurrent.ConcurrentDictionary(Of String, Object)

        Private _server As Object

        ''' <summary>Makes an object reachable in-process under the name.</summary>
        Public Shared Sub Publish(ByVal name As String, ByVal target As Object)
            _published(name) = target
        End Sub

        Public Shared Function Published(ByVal name As String) As Object
            Dim target As Object = Nothing
            _published.TryGetValue(name, target)
            Return target
        End Function

        Public Property ConnectedHost As String
        Public Property SessionID As String
        Public Property ClientCallbackName As String
        ''' <summary>True once the client is attached to the server.</summary>
        Public Property Subscribed As Boolean

        Protected ReadOnly Property ServerObject As Object
            Get
                Return _server
            End Get
        End Property

        Protected MustOverride Sub AttachClientToServer()
        Protected MustOverride Sub ConnectedToServer()
        Protected MustOverride Sub HandleBatchUpdateEvent(ByVal eventItem As Object)
        Protected MustOverride Function ServerInterfaceType() As Type

        Public Sub Connect(ByVal host As String)
            Dim server As Object = Published(host)
            If server Is Nothing OrElse Not ServerInterfaceType().IsInstanceOfType(server) Then
                Throw New InvalidOperationException("No server is published under " & host)
            End If
            _server = server
            ConnectedHost = host
            SessionID = Guid.NewGuid().ToString()
            ClientCallbackName = host & "/" & SessionID
            Publish(ClientCallbackName, Me)
            AttachClientToServer()
            Subscribed = True
            ConnectedToServer()
        End Sub

        ''' <summary>Hands each item of a batch that the server pushed to HandleBatchUpdateEvent.</summary>
        Protected Function cbServerBatchUpdate(ByVal events As ArrayList) As Object
            For Each item As Object In events
                HandleBatchUpdateEvent(item)
            Next
            Return Nothing
        End Function

        Protected Sub WriteEntry(ByVal message As String, ByVal level As MidebexLogger.LogLevel)
            Console.Error.WriteLine(level.ToString() & ": " & message)
        End Sub

        Protected Sub WriteExceptionEntry(ByVal message As String, ByVal ex As Exception, ByVal level As MidebexLogger.LogLevel, ByVal context As Object)
            WriteEntry(message & ": " & ex.Message, level)
        End Sub

        ''' <summary>Milliseconds since the given time.</summary>
        Protected Function timeDelay(ByVal since As DateTime) As Double
            Return DateTime.UtcNow.Subtract(since).TotalMilliseconds
        End Function
    End Class

End Namespace
