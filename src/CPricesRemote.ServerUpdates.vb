' Receives price and settings pushes from a remoting prices server, writes them into each symbol's
' company prices, and queues the symbol for notification. Batched server events arrive through
' HandleBatchUpdateEvent, which sends each one to cbPriceUpdate or cbSettingsUpdate. A timer
' callback, ProcessPendingUpdates, works under _lockObject. It moves symbols whose throttle time
' has passed from _nextAllowedTimes into _pendingSymbolQueue, then takes one symbol and one
' settings key per pass and calls the handlers outside the lock. On each connection the
' subscriptions are stopped and the worker timer is signalled to run.
Imports System.Net
Imports System.IO
Imports System.Text
Imports SynchronizerNS
Imports MelneVioInterfaces

Partial Public Class CPricesRemote
    Inherits MibeVanRemotingClient.MibeVanRemotingClient
    Implements MelneVioInterfaces.IGarroVex2
    Implements MelneVioInterfaces.IPricesServerCallbacks
    Implements MelneVioInterfaces.IExchangeRate

    ''' <summary>
    ''' When False, ProcessPendingUpdates does nothing but reschedule itself, and already dequeued
    ''' items are dropped instead of being handed to the handlers.
    ''' </summary>
    Private _isActive As Boolean
    Private _workerTimer As SynchronizerNS.MibeVanThreadTimer
    ''' <summary>
    ''' Called with a symbol name from the worker loop; the field is copied to a local before the
    ''' null check so that a concurrent change cannot leave a null reference between check and call.
    ''' </summary>
    Private _priceUpdateHandler As SymbolUpdateEvent
    Private _settingsUpdateHandler As SymbolUpdateEvent

    ''' <summary>
    ''' Tracks one company key and symbol pair: how many subscription attempts were made, whether
    ''' each half succeeded, and an expiry time.
    ''' </summary>
    Private Class SubscriptionEntry
        Public ReadOnly Key As String
        Public ReadOnly Symbol As String
        Public IsQueued As Boolean

        Private _attemptCount As Int32 = 0
        Private _settingsSubscribed As Boolean = False
        Private _priceSubscribed As Boolean = False
        ''' <summary>
        ''' Starts at the construction time, so a new entry is already at or past its expiry until
        ''' RecordAttempt moves it.
        ''' </summary>
        Private _expiresAt As Date = Date.UtcNow

        Public Sub New(ByVal companyKey As String, ByVal symbol As String)
            MyBase.New()
            ' A null company key is stored as an empty Key, so Key is never Nothing.
            If String.IsNullOrEmpty(companyKey) Then
                Me.Key = ""
            Else
                Me.Key = companyKey
            End If
            Me.Symbol = symbol
        End Sub

        Public ReadOnly Property ExpiresAt() As DateTime
            Get
                Return Me._expiresAt
            End Get
        End Property

        ''' <summary>
        ''' Every call counts as an attempt and replaces both flags, and IsQueued is cleared
        ''' whatever the outcome.
        ''' </summary>
        Public Sub RecordAttempt(ByVal settingsSubscribed As Boolean, ByVal priceSubscribed As Boolean)
            Me._attemptCount += 1

            Me._settingsSubscribed = settingsSubscribed
            Me._priceSubscribed = priceSubscribed

            ' Once there have been more than 10 attempts, any attempt with either flag False
            ' moves the expiry to 60 seconds from now. For example, an 11th attempt with the
            ' settings not subscribed does this.
            If (Not settingsSubscribed Or Not priceSubscribed) And Me._attemptCount > 10 Then
                Me._expiresAt = Date.UtcNow.AddSeconds(60)
            End If
            Me.IsQueued = False
        End Sub

        ''' <summary>
        ''' Clears the count and both flags but leaves _expiresAt and IsQueued as they were.
        ''' </summary>
        Public Sub Reset()
            Me._attemptCount = 0
            Me._settingsSubscribed = False
            Me._priceSubscribed = False
        End Sub

        ''' <summary>
        ''' An entry with an empty Key needs no company settings, so it always counts as subscribed to them.
        ''' </summary>
        Public ReadOnly Property SettingsSubscribed() As Boolean
            Get
                If Not String.IsNullOrEmpty(Me.Key) Then
                    Return Me._settingsSubscribed
                End If

                Return True
            End Get
        End Property

        Public ReadOnly Property PriceSubscribed() As Boolean
            Get
                Return Me._priceSubscribed
            End Get
        End Property

        Public ReadOnly Property AttemptCount() As Int32
            Get
                Return Me._attemptCount
            End Get
        End Property

    End Class

    ''' <summary>
    ''' State carried between asynchronous HTTP reads; in VB Buffer(1024) holds 1025 bytes, and the
    ''' stateful decoder keeps a UTF-8 character split across two reads intact.
    ''' </summary>
    Private Class HttpReadState
        Public TextBuilder As New StringBuilder("")
        Public Buffer(1024) As Byte
        Public Request As HttpWebRequest
        Public ResponseStream As Stream
        Public IsFinished As Boolean = False
        Public CharDecoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()
        ''' <summary>What stopped the request or the read, if anything did.</summary>
        Public Failure As Exception
    End Class

    ''' <summary>
    ''' The delay left in delayMs becomes the timer's next due time, by default 1000 ms.
    ''' </summary>
    Private Sub ProcessPendingUpdates(ByVal args As SynchronizerNS.MibeVanThreadTimer.TimerCallbackArgs)
        Dim delayMs As Integer = 1000
        Try
            If Me._isActive Then
                Dim settingsKey As String = ""
                Dim symbolName As String = ""
                ' Starts at 1 so the loop body runs at least once even when both queues are empty.
                Dim symbolsLeft As Integer = 1
                Dim settingsLeft As Integer = 0

                Do While symbolsLeft > 0 OrElse settingsLeft > 0
                    settingsKey = ""
                    symbolName = ""

                    SyncLock Me._lockObject
                        Dim minDelayMs As Integer = Int32.MaxValue
                        ' The loop below removes and rewrites entries of _nextAllowedTimes, which
                        ' would break a For Each over that dictionary itself, so it iterates a
                        ' copy.
                        Dim snapshot As New Dictionary(Of String, Date)

                        For Each kv In Me._nextAllowedTimes
                            snapshot(kv.Key) = kv.Value
                        Next

                        For Each kv In snapshot
                            ' A symbol whose allowed time has passed joins the pending queue and
                            ' stops being throttled.
                            If kv.Value < Date.UtcNow Then
                                Me._pendingSymbolQueue.Enqueue(kv.Key)
                                Me._nextAllowedTimes.Remove(kv.Key)
                            Else
                                Dim remainingMs As Integer = CInt(kv.Value.Subtract(Date.UtcNow).TotalMilliseconds)
                                Dim throttleMs As Integer = Me.ThrottleSymbolUpdates_ms(kv.Key)
                                ' Caps a wait longer than the symbol's throttle, e.g. 5000 ms
                                ' remaining with a 1000 ms throttle moves the due time to now+1000
                                ' and uses 1000.
                                If remainingMs > throttleMs Then
                                    Me._nextAllowedTimes(kv.Key) = Date.UtcNow.AddMilliseconds(throttleMs)
                                    remainingMs = throttleMs
                                End If

                                If remainingMs < minDelayMs Then
                                    ' Waits below 10 ms are raised to 10, e.g. 3 ms remaining
                                    ' gives a 10 ms timer delay.
                                    minDelayMs = Math.Max(remainingMs, 10)
                                End If
                            End If
                        Next

                        ' If no symbol is still waiting, minDelayMs stays at Int32.MaxValue and
                        ' the default 1000 ms is used.
                        If minDelayMs > 0 And minDelayMs < Integer.MaxValue Then
                            delayMs = minDelayMs
                        Else
                            delayMs = 1000
                        End If

                        ' Only one symbol and one settings key are taken per pass, so the lock is
                        ' released between handler calls; the send time is recorded per symbol.
                        If Me._pendingSymbolQueue.Count > 0 Then
                            symbolName = CStr(Me._pendingSymbolQueue.Dequeue)

                            Me._lastSentAt(symbolName) = Date.UtcNow
                        End If

                        If Me._pendingSettings.Count > 0 Then
                            settingsKey = CStr(Me._pendingSettings.Dequeue)
                        End If

                        symbolsLeft = Me._pendingSymbolQueue.Count
                        settingsLeft = Me._pendingSettings.Count
                    End SyncLock

                    ' Nothing to dispatch; the loop condition is then rechecked with the counts
                    ' just read.
                    If String.IsNullOrEmpty(symbolName) AndAlso String.IsNullOrEmpty(settingsKey) Then
                        Continue Do
                    End If

                    If Not String.IsNullOrEmpty(symbolName) And Me._isActive Then
                        ' Handler exceptions are caught and ignored, so the rest of the queue is
                        ' still drained.
                        Try
                            Dim handler As SymbolUpdateEvent = Me._priceUpdateHandler
                            If Not handler Is Nothing Then
                                handler.Invoke(symbolName)
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    If Not String.IsNullOrEmpty(settingsKey) And Me._isActive Then
                        Try
                            Dim handler As SymbolUpdateEvent = Me._settingsUpdateHandler
                            If Not handler Is Nothing Then
                                handler.Invoke(settingsKey)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Loop
            End If

        Catch ex As Exception
        Finally
            ' Runs on both success and exception, so the timer is always rescheduled.
            args.nextDueTime_ms = delayMs
        End Try
    End Sub

    Public Function cbBatchUpdate(ByVal events As ArrayList) As Object Implements MelneVioInterfaces.IPricesServerCallbacks.cbBatchUpdate
        ' Passes the batch to the base class, which hands each item back through
        ' HandleBatchUpdateEvent.
        Return MyBase.cbServerBatchUpdate(events)
    End Function

    ''' <summary>A price text "bid~ask" from the server, stored in the symbol's live prices.</summary>
    Public Sub cbPriceUpdate(ByVal symbol As String, ByVal data As String) Implements MelneVioInterfaces.IPricesServerCallbacks.cbPriceUpdate
        Dim ccp As ICompanyPrices = GetOrCreateCompanyPrices(symbol, True)
        Dim info As ISymbol = GetAllSymbols()(symbol)
        ' fields(0) is the bid and fields(1) the ask, so data must contain a "~" or reading
        ' fields(1) raises an exception.
        Dim fields As String() = Split(data, "~")
        ccp.Prices.Symbol = symbol
        ' Falls back to the symbol itself when no symbol info is found.
        ccp.Prices.SymbolLongName = If(info Is Nothing, symbol, info.SymbolLongName)
        ccp.Prices.TradeDate = Date.UtcNow
        ccp.Prices.EntryDate = ccp.Prices.TradeDate
        ccp.Prices.PriceData(PriceValueTypes.bid) = ParseDouble(fields(0))
        ccp.Prices.PriceData(PriceValueTypes.ask) = ParseDouble(fields(1))
        ' Settings are applied after the new prices are set; the False argument marks this as a
        ' price update, where cbSettingsUpdate passes True.
        ApplySymbolSettings(ccp, symbol)
        QueueSymbolUpdate(symbol, False)
    End Sub

    Public Sub cbSettingsUpdate(ByVal companyId As Integer, ByVal symbol As String, ByVal data As String) Implements MelneVioInterfaces.IPricesServerCallbacks.cbSettingsUpdate
        Dim ccp As ICompanyPrices = GetOrCreateCompanyPrices(symbol, True)
        ' The whole settings text is replaced by the pushed data before it is applied.
        ccp.Settings = data
        ApplySymbolSettings(ccp, symbol)
        QueueSymbolUpdate(symbol, True)
    End Sub

    ''' <summary>The prices server's object; Nothing before Connect.</summary>
    Private Function RemoteServer() As IMelneVioCGI
        Return CType(MyBase.ServerObject, IMelneVioCGI)
    End Function

    Protected Overrides Sub AttachClientToServer()
        RemoteServer().AttachClient(MyBase.SessionID, True, True, MyBase.ClientCallbackName)
    End Sub

    Protected Overrides Sub ConnectedToServer()
        StopAllSubscriptions()
        ' Makes the worker run now instead of waiting for its current delay.
        Me._workerTimer.signalRun()
    End Sub

    Protected Overrides Sub HandleBatchUpdateEvent(ByVal eventItem As Object)
        ' Both settings event types go through cbSettingsUpdate; any other event type is ignored.
        Dim item As mibevanEventItem = CType(eventItem, mibevanEventItem)
        Select Case item.eventType
            Case mibevanEventType.PriceUpdate
                cbPriceUpdate(item.symbol, item.strData)
            Case mibevanEventType.SettingsUpdate, mibevanEventType.CompanySettingsUpdate
                cbSettingsUpdate(item.company_id, item.symbol, item.strData)
        End Select
    End Sub

    Protected Overrides Function ServerInterfaceType() As System.Type
        ' RemoteServer casts ServerObject to this same interface.
        Return GetType(MelneVioInterfaces.IMelneVioCGI)
    End Function

End Class
