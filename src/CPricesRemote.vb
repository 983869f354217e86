' Holds CPricesRemote's state and helpers for throttled realtime symbol updates and for historical
' data. The constructor builds every dictionary and queue, then two timers that stay idle until
' signalled. QueueSymbolUpdate works under _lockObject to put a symbol onto _pendingSymbolQueue,
' reserve a delayed slot in _nextAllowedTimes, or, when forced, put it onto _pendingSettings, and
' then wakes the update timer. ParseCompanyPrices and RStr get text from the data host through
' QueryDataString, which starts an asynchronous chain of OnDataResponse and OnDataRead and spins
' on a shared HttpReadState until that chain finishes. Parsed rows then pass through
' ApplySymbolSettings.
Imports MibeVanRemotingClient
Imports MelneVioInterfaces
Imports SynchronizerNS
Imports BridgeTraderInterfaces
Imports MidebexLogger

Partial Public Class CPricesRemote
    Inherits MibeVanRemotingClient.MibeVanRemotingClient
    Implements IGarroVex2
    Implements IPricesServerCallbacks
    Implements IExchangeRate
#Region "Members"

    Private _licenseKey As String

    ''' <summary>
    ''' Only the LicenseKey setter changes this flag, and retrieveInterestRates sends its query only
    ''' while it is True.
    ''' </summary>
    Private _isLicensed As Boolean

    ''' <summary>
    ''' Held by QueueSymbolUpdate around both queues and the throttle dictionaries, and by
    ''' ThrottleSymbolUpdates_ms around _symbolThrottles.
    ''' </summary>
    Private _lockObject As Object
    Private _pendingSymbolQueue As Queue 'single symbols
    ''' <summary>
    ''' Symbols waiting for a forced update. QueueSymbolUpdate adds each symbol here at most once
    ''' while it is still queued.
    ''' </summary>
    Private _pendingSettings As Queue

    ''' <summary>
    ''' QueueSymbolUpdate compares a symbol's entry here with the current UTC time to decide whether
    ''' its throttle window has passed.
    ''' </summary>
    Private _lastSentAt As Dictionary(Of String, DateTime)
    ''' <summary>
    ''' A symbol present here already has a delayed update booked, so later calls neither book it
    ''' again nor enqueue it.
    ''' </summary>
    Private _nextAllowedTimes As Dictionary(Of String, DateTime)

    Private _updateTimer As MibeVanThreadTimer

    ''' <summary>
    ''' Throttle per symbol in milliseconds. A symbol missing here falls back to _throttleDefault.
    ''' </summary>
    Private _symbolThrottles As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Throttle all updates if no throttle specified
    ''' </summary>
    ''' <remarks></remarks>
    Private _throttleDefault As Integer

    Private _askAboveBidMinimum As Boolean
    Private _calendar As IFXCalendar
#End Region

#Region "ctor"
    ''' <summary>
    ''' dataHostUrl is the data host's base URL; the handlers get the symbols whose prices or
    ''' settings were updated.
    ''' </summary>
    Public Sub New(ByVal dataHostUrl As String, ByVal priceUpdateHandler As SymbolUpdateEvent, ByVal settingsUpdateHandler As SymbolUpdateEvent)
        _dataHostUrl = dataHostUrl
        _priceUpdateHandler = priceUpdateHandler
        _settingsUpdateHandler = settingsUpdateHandler
        ' Every collection and lock object is created before the timers, and the timers start with
        ' an infinite period, so no callback can run against a missing field.
        _subscriptions = New Dictionary(Of String, SubscriptionEntry)
        _symbolCollections = New Dictionary(Of Integer, ISymbolCollection)
        _companyPrices = New Dictionary(Of String, ICompanyPrices)
        _keyAliases = New Dictionary(Of String, String)
        _lastSentAt = New Dictionary(Of String, DateTime)
        _nextAllowedTimes = New Dictionary(Of String, DateTime)
        _symbolThrottles = New Dictionary(Of String, Integer)
        _pendingSymbolQueue = New Queue
        _pendingSettings = New Queue
        _lockObject = New Object
        _syncRoot = New Object
        _scheduler = New MibeVanThreadPoolScheduler
        ' Both timers wait for their first signal: QueueSymbolUpdate wakes the update timer, and
        ' ConnectedToServer the refresh timer, whose first tick loads the symbol lists.
        _updateTimer = New MibeVanThreadTimer(AddressOf ProcessPendingUpdates, Threading.Timeout.Infinite)
        _workerTimer = New MibeVanThreadTimer(AddressOf OnRefreshTimer, Threading.Timeout.Infinite)
        _isActive = True
    End Sub

    ''' <summary>
    ''' Throws if the symbol has no live prices or no configured rate name. Otherwise it builds a
    ''' series URL with the rate, bar count and optional date range, and requires both &lt;rows&gt;
    ''' and &lt;/rows&gt; in the reply. Each line between those tags is one row whose fields are
    ''' separated by "~!@". Every row becomes a CCompanyPrices that takes the live settings, symbol
    ''' and long name, and ApplySymbolSettings is run on it.
    ''' </summary>
    Private Function ParseCompanyPrices(ByVal Accountname As String, ByVal symbol As String, ByVal period As TimePeriods, ByVal bars As Integer, ByVal fromdate As DateTime, ByVal todate As DateTime, ByVal useDateRange As Boolean) As ICompanyPricesCollection

        Dim ccpcol As ICompanyPricesCollection
        Dim ccp As ICompanyPrices

        Dim rateName As String
        Dim getDataStr As String
        Dim sTimeStamp As DateTime
        Dim RData As String
        Dim rowsStart As Integer
        Dim rowsEnd As Integer
        Dim sr As IO.StringReader
        Dim inRows As Boolean

        Dim line As String
        Dim fields As String()
        Dim dateParts As String()
        Dim secStr As String
        Dim msStr As String
        Dim high As Double
        Dim low As Double
        Dim buy As Double

        Dim requestStart = DateTime.UtcNow

        Dim livePrices = Me(symbol)

        ccpcol = Nothing

        If livePrices Is Nothing Then Throw New Exception("")

        ' The symbol's long name is mapped through ReadConfigValue to the rate name the data host
        ' expects.
        rateName = ReadConfigValue(livePrices.Prices.SymbolLongName)
        If Len(rateName) = 0 Then Throw New Exception("CPrices Failed to find ")

        getDataStr = _dataHostUrl & "series?rate="
        getDataStr = getDataStr & rateName & ""

        Select Case period
            Case TimePeriods.tpTick
                getDataStr &= ""
            Case TimePeriods.tp1min
                getDataStr &= ""
            Case TimePeriods.tp5min
                getDataStr &= ""
            Case TimePeriods.tp15min
                getDataStr &= ""
            Case TimePeriods.tp30min
                getDataStr &= ""
            Case TimePeriods.tp1hour
                getDataStr &= ""
            Case TimePeriods.tp4hour
                getDataStr &= ""
            Case TimePeriods.tp1day
                getDataStr &= ""
            Case TimePeriods.tpgt1day
                getDataStr &= ""
            Case TimePeriods.tpAllMinutes
                getDataStr &= ""
            Case TimePeriods.tpaddon
                getDataStr &= ""
        End Select

        getDataStr = getDataStr & "&bars=" & bars

        If useDateRange Then
            ' Both bounds are sent in the yyyyMMdd'T'HH:mm:ss.fff pattern, so milliseconds are
            ' included.
            getDataStr = getDataStr & "&from=" & fromdate.ToString("yyyyMMdd'T'HH:mm:ss.fff") & "&to=" & todate.ToString("yyyyMMdd'T'HH:mm:ss.fff")
        End If

        getDataStr &= ""
        sTimeStamp = DateTime.UtcNow

        RData = QueryDataString(getDataStr, False)
        WriteEntry("getDataRStr time delay is   " & MyBase.timeDelay(sTimeStamp), MidebexLogger.LogLevel.LOG_LEVEL_INFO)

        rowsStart = InStr(RData, "<rows>")
        rowsEnd = InStr(RData, "</rows>")

        ' InStr is 1-based and returns 0 when the tag is absent, so a reply missing either tag is
        ' rejected before any row is parsed.
        If Len(RData) = 0 Or rowsStart = 0 Or rowsEnd = 0 Then Throw New Exception("")

        ccpcol = New CCompanyPricesCol(Me, False)

        sr = New IO.StringReader(RData)

        inRows = False
        sTimeStamp = DateTime.UtcNow

        ' The closing tag is checked before a line is parsed and the opening tag after it, so
        ' neither tag line is ever parsed as a row.
        Do While sr.Peek <> -1

            line = sr.ReadLine
            If InStr(line, "</rows>") > 0 Then inRows = False

            If inRows Then
                fields = Split(line, "~!@")
                If fields.Length > 0 Then
                    ccp = New CCompanyPrices(Me, False)
                    ccp.Settings = livePrices.Settings

                    fields(0) = Replace(fields(0), "-", "/")
                    ' After the dashes are replaced, date parts 0 to 4 are year, month, day, hour and
                    ' minute. Seconds and milliseconds are read only when present, else they are zero.
                    dateParts = Split(fields(0), "  ")

                    secStr = "0"
                    If dateParts.Length >= 6 Then secStr = dateParts(5)
                    msStr = "0"
                    If dateParts.Length >= 7 Then msStr = dateParts(6)

                    ' A date part that is not numeric makes CInt throw, and that aborts the whole
                    ' parse instead of skipping the row.
                    Dim tradeTime As DateTime = New DateTime(CInt(dateParts(0)), CInt(dateParts(1)), CInt(dateParts(2)), CInt(dateParts(3)), CInt(dateParts(4)), CInt(secStr), CInt(msStr))
                    ccp.Prices.EntryDate = tradeTime
                    ccp.Prices.TradeDate = tradeTime

                    ccp.Prices.Symbol = livePrices.Prices.Symbol
                    ccp.Prices.SymbolLongName = livePrices.Prices.SymbolLongName

                    ccp.Prices.PriceData(PriceValueTypes.open) = ParseDouble(fields(1))

                    If period <> TimePeriods.tpTick Then
                        high = ParseDouble(fields(2))
                        low = ParseDouble(fields(3))
                        buy = ParseDouble(fields(4))

                        ' Clamps outliers against the buy value. With buy 1.2 and high 15, 1.2 *
                        ' 10 = 12 is below 15, so high becomes 1.2. With low 0.1, 1.2 - 1.08 =
                        ' 0.12 is above 0.1, so low also becomes 1.2.
                        If buy * 10 < high Then high = buy

                        If buy - (buy * 0.9) > low Then low = buy

                        ccp.Prices.PriceData(PriceValueTypes.high) = high
                        ccp.Prices.PriceData(PriceValueTypes.low) = low

                        ccp.Prices.PriceData(PriceValueTypes.bid) = buy
                        ccp.Prices.PriceData(PriceValueTypes.ask) = buy
                    Else
                        ' A tick row carries only one price, so bid and ask both copy open.
                        ccp.Prices.PriceData(PriceValueTypes.ask) = ccp.Prices.PriceData(PriceValueTypes.open)
                        ccp.Prices.PriceData(PriceValueTypes.bid) = ccp.Prices.PriceData(PriceValueTypes.open)
                    End If

                    ApplySymbolSettings(ccp, ccp.Prices.Symbol)

                    If Not String.IsNullOrEmpty(Accountname) Then
                        ' With an account name, the row added is the CloneForAccount result rather
                        ' than ccp itself.
                        ccpcol.Add(CType(ccp, CCompanyPrices).CloneForAccount(Accountname))
                    Else
                        ccpcol.Add(ccp)
                    End If
                End If
            End If

            If InStr(line, "<rows>") > 0 Then inRows = True

        Loop

        WriteEntry("getDataRStr and RNStr time delay is   " & MyBase.timeDelay(sTimeStamp) & " to get data with from date  of " & MyBase.timeDelay(requestStart), MidebexLogger.LogLevel.LOG_LEVEL_INFO)

        Return ccpcol

    End Function

    ''' <summary>
    ''' Val reads the leading numeric part with a period as the decimal point, whatever the culture.
    ''' "1.25x" gives 1.25 and "abc" gives 0.
    ''' </summary>
    Private Function ParseDouble(ByVal text As String) As Double
        Try
            Return Val(text)
        Catch ex As Exception

            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gives ccp the symbol's live settings. With AskAboveBidIsMinimumSpread set, ask is raised to
    ''' at least bid plus the spread that the settings hold ("Spread=" in the settings text).
    ''' </summary>
    Private Sub ApplySymbolSettings(ByVal ccp As ICompanyPrices, ByVal symbol As String)
        Dim live As ICompanyPrices = Me(symbol)
        If live IsNot Nothing Then ccp.Settings = live.Settings
        If _askAboveBidMinimum Then
            Dim spread As Double = 0
            ' If several Spread entries appear, the last one wins. Substring(7) skips the seven
            ' characters of "Spread=".
            For Each setting As String In Split(ccp.Settings, ";")
                If setting.StartsWith("Spread=") Then spread = ParseDouble(setting.Substring(7))
            Next
            ' With settings "Spread=0.5", bid 1.2 and ask 1.2, minimumAsk is 1.7 and ask is raised
            ' to it. An ask already above 1.7 is left alone.
            Dim minimumAsk As Double = ccp.Prices.PriceData(PriceValueTypes.bid) + spread
            If ccp.Prices.PriceData(PriceValueTypes.ask) < minimumAsk Then ccp.Prices.PriceData(PriceValueTypes.ask) = minimumAsk
        End If
    End Sub

    Public Property LicenseKey() As String Implements IGarroVex2.LicenseKey
        Get
            Return _licenseKey
        End Get
        Set(ByVal value As String)
            _licenseKey = value

            ' Only one exact key sets the flag, and assigning any other value clears it again.
            If _licenseKey = "kjckjckjcejcgjwsduywdgwejbgc,xkjcg." Then _isLicensed = True Else _isLicensed = False
            Return
        End Set
    End Property
    ''' <summary>
    ''' Read by ApplySymbolSettings, so the change affects rows parsed after it is set.
    ''' </summary>
    Public Property AskAboveBidIsMinimumSpread() As Boolean

        Get
            Return _askAboveBidMinimum
        End Get
        Set(ByVal value As Boolean)
            _askAboveBidMinimum = value
        End Set
    End Property

    ''' <summary>
    ''' Symbol becomes part of a table name, so it is limited to letters, digits and underscores:
    ''' "EURUSD" queries EURUSD_EOD. Quotes in currency are doubled inside its literal. When
    ''' unlicensed, the query is built but not sent, and an empty string is returned.
    ''' </summary>
    Public Function retrieveInterestRates(ByVal Symbol As String, ByVal currency As String, ByVal interestRateSourceFeed As Integer) As String
        If Not IsPlainIdentifier(Symbol) Then Throw New ArgumentException("Invalid symbol", "Symbol")
        Dim sql0 As String = "Select TimeStamp, InterestRate as InterestRate from " & Symbol & "_EOD WHERE possindicator='" & Replace(currency, "'", "''") & "' AND ReutersSource='" & CStr(interestRateSourceFeed) & "'"
        Dim retval As String = ""
        If _isLicensed Then
            retval = RStr(sql0)
        End If


        Return retval
    End Function

    ''' <summary>
    ''' Nothing or empty is rejected. "AB_1" passes, and "AB-1" fails on the dash.
    ''' </summary>
    Private Shared Function IsPlainIdentifier(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        For Each c As Char In value
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The Do block runs once. It returns the found symbol's Symbol, or the input unchanged when
    ''' the lookup gives Nothing.
    ''' </summary>
    Private Function ResolveSymbol(ByVal SymbolTwoChar As String) As String
        Dim csy As ISymbol
        Dim retval As String
        retval = SymbolTwoChar

        Do


            csy = Me.GetAllSymbols()(SymbolTwoChar)
            If csy Is Nothing Then Exit Do
            retval = csy.Symbol
            Exit Do
        Loop
        Return retval


    End Function

#End Region


#Region "Realtime Prices"


    Public Property BridgeTraderLink() As BridgeTraderInterfaces.IBridgeTrader Implements IGarroVex2.BridgeTraderLink
        Get
            Return _bridgeTrader
        End Get
        Set(ByVal value As BridgeTraderInterfaces.IBridgeTrader)
            _bridgeTrader = value
        End Set
    End Property

    Public ReadOnly Property Calendar() As IFXCalendar Implements IGarroVex2.Calendar
        Get
            ' Callers get an exception rather than Nothing until _calendar has been set.
            If _calendar Is Nothing Then Throw New Exception("Calendar not ready")
            Return _calendar
        End Get
    End Property



    ''' <summary>
    ''' With forced set, the symbol is added once to _pendingSettings. Otherwise a symbol already
    ''' queued is ignored. It is enqueued at once if there is no throttle or no last send time. If
    ''' the throttle window has not passed, a delayed slot is booked once. With a 500 ms throttle, a
    ''' last send 200 ms ago books now + 500 and wakes the timer without enqueuing, while one 600 ms
    ''' ago enqueues unless a slot is already booked.
    ''' </summary>
    Private Sub QueueSymbolUpdate(ByVal TwoCharSymbol As String, ByVal forced As Boolean)
        Dim enqueueNow As Boolean
        Dim throttleMs As Integer
        Dim lastUpdateTime As DateTime

        Dim enqueueSucceeded As Boolean = False 'will be used to see if we need to signal the update timer


        SyncLock _lockObject

            If forced Then
                'ensure only one forced update
                If _pendingSettings.Contains(TwoCharSymbol) Then
                Else
                    _pendingSettings.Enqueue(TwoCharSymbol)
                    enqueueSucceeded = True
                End If
            Else
                enqueueNow = False

                If _pendingSymbolQueue.Contains(TwoCharSymbol) Then
                    'do nothing.. it is queued.. no need to queue
                Else
                    throttleMs = Me.ThrottleSymbolUpdates_ms(TwoCharSymbol)

                    If throttleMs > 0 Then 'throttling data so do not enqueue unless enough time has elapsed
                        If _lastSentAt.TryGetValue(TwoCharSymbol, lastUpdateTime) Then

                            If DateTime.UtcNow.Subtract(lastUpdateTime).TotalMilliseconds < throttleMs Then
                                If _nextAllowedTimes.ContainsKey(TwoCharSymbol) Then
                                    'do nothing.. already scheduled
                                Else
                                    _nextAllowedTimes(TwoCharSymbol) = DateTime.UtcNow.AddMilliseconds(throttleMs)
                                    enqueueSucceeded = True
                                End If
                            Else
                                If Not _nextAllowedTimes.ContainsKey(TwoCharSymbol) Then enqueueNow = True
                            End If

                        Else
                            enqueueNow = True
                        End If
                    Else
                        'case where there is no throttling for symbol
                        enqueueNow = True
                    End If

                    If enqueueNow Then
                        _pendingSymbolQueue.Enqueue(TwoCharSymbol)
                        enqueueSucceeded = True
                    End If
                End If
            End If
        End SyncLock

        ' The timer is signalled after the lock is released, and only when something was queued or
        ' booked.
        If enqueueSucceeded Then _updateTimer.signalRun()

    End Sub


    Public Property ThrottleDefault_ms() As Integer Implements IGarroVex2.ThrottleDefault_ms
        Get
            Return _throttleDefault
        End Get
        Set(ByVal Value As Integer)
            _throttleDefault = Value
            ' Any change of the default wakes the update timer.
            _updateTimer.signalRun()
        End Set
    End Property

    Public Property ThrottleSymbolUpdates_ms(ByVal SymbolTwoChar As String) As Integer Implements IGarroVex2.ThrottleSymbolUpdates_ms
        Get
            Dim Value As Integer

            SyncLock _lockObject
                ' QueueSymbolUpdate reads this property while it already holds _lockObject.
                ' SyncLock re-entry by the same thread does not block, so this is no deadlock.
                If _symbolThrottles.TryGetValue(SymbolTwoChar, Value) = False Then Value = ThrottleDefault_ms
            End SyncLock
            Return Value
        End Get
        Set(ByVal Value As Integer)


            SyncLock _lockObject
                _symbolThrottles(SymbolTwoChar) = Value
            End SyncLock
            _updateTimer.signalRun()
        End Set
    End Property
#End Region


#Region "Historical Data"

    ''' <summary>The SQL sent to the data host; its reply as text.</summary>
    Private Function RStr(ByVal sql As String) As String
        ' The SQL is percent-encoded with Uri.EscapeDataString, so its spaces, quotes and
        ' ampersands survive as one query parameter.
        Return QueryDataString(_dataHostUrl & "sql?query=" & Uri.EscapeDataString(sql), False)
    End Function

    ''' <summary>HTTP GET of the url; the reply is read asynchronously and returned as text.</summary>
    Private Function QueryDataString(ByVal url As String, ByVal keepAlive As Boolean) As String
        Dim state As New HttpReadState
        state.Request = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
        state.Request.KeepAlive = keepAlive
        state.Request.BeginGetResponse(AddressOf OnDataResponse, state)
        Threading.SpinWait.SpinUntil(Function() state.IsFinished)
        If state.Failure IsNot Nothing Then Throw state.Failure
        Return state.TextBuilder.ToString()
    End Function

    ''' <summary>
    ''' Every failure sets IsFinished along with Failure, so the spinning caller always wakes up.
    ''' </summary>
    Private Sub OnDataResponse(ByVal result As IAsyncResult)
        Dim state As HttpReadState = CType(result.AsyncState, HttpReadState)
        Try
            state.ResponseStream = state.Request.EndGetResponse(result).GetResponseStream()
            state.ResponseStream.BeginRead(state.Buffer, 0, state.Buffer.Length, AddressOf OnDataRead, state)
        Catch ex As Exception
            state.Failure = ex
            state.IsFinished = True
        End Try
    End Sub

    ''' <summary>
    ''' Each non-empty chunk is decoded and appended, and then the next read is started, so the
    ''' chain ends only on a zero-byte read or an exception. Both paths reach the IsFinished
    ''' assignment.
    ''' </summary>
    Private Sub OnDataRead(ByVal result As IAsyncResult)
        Dim state As HttpReadState = CType(result.AsyncState, HttpReadState)
        Try
            Dim count As Integer = state.ResponseStream.EndRead(result)
            If count > 0 Then
                Dim chars(state.Buffer.Length) As Char
                state.TextBuilder.Append(chars, 0, state.CharDecoder.GetChars(state.Buffer, 0, count, chars, 0))
                state.ResponseStream.BeginRead(state.Buffer, 0, state.Buffer.Length, AddressOf OnDataRead, state)
                Return
            End If
            state.ResponseStream.Close()
        Catch ex As Exception
            state.Failure = ex
        End Try
        state.IsFinished = True
    End Sub

#End Region

    ''' <summary>
    ''' Gives the inherited ConnectedHost value.
    ''' </summary>
    Public ReadOnly Property HostUsed() As String Implements IGarroVex2.HostUsed
        Get
            Return ConnectedHost
        End Get
    End Property

End Class
