' Serves option quotes, option quote ranges and per-symbol price objects for a remoting client
' that also tracks price subscriptions. Every option overload funnels into AccountOptionQuote or
' AccountOptionQuoteRange. Those get their prices from the three-argument default property, which
' picks one of two sources. Without a historic date it reads the live cache (_companyPrices),
' cloning the entry per account when one is given. With a historic date it uses the last
' one-minute series row at or before that date. Symbols pass through _keyAliases before any cache
' or subscription lookup, and _companyPrices and _subscriptions are locked on their SyncRoot while
' read or changed together.
Imports MelneVioInterfaces
Imports BridgeTraderInterfaces
Imports MelneVio.MelneVioLib

Partial Public Class CPricesRemote
    Inherits MibeVanRemotingClient.MibeVanRemotingClient
    Implements IGarroVex2
    Implements IExchangeRate
    Implements IPricesServerCallbacks

    ''' <summary>
    ''' Live price objects keyed by the alias-resolved symbol. Lookup-or-create and cache cleaning
    ''' lock on its ICollection.SyncRoot, so a maintainer adding compound operations should take the
    ''' same lock.
    ''' </summary>
    Private _companyPrices As Dictionary(Of String, ICompanyPrices)
    ''' <summary>
    ''' Maps a requested symbol to the key used in _companyPrices and _subscriptions, so aliases of
    ''' one instrument share an entry.
    ''' </summary>
    Private _keyAliases As Dictionary(Of String, String)

    ''' <summary>
    ''' Central builder behind every option-quote overload. The price source is chosen by the
    ''' three-argument default property: historic when dateHistoric has a value, otherwise live and
    ''' cloned per account. A non-empty tenor always takes precedence over ExpirationDate.
    ''' </summary>
    Public Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double _
        , ByVal ExpirationDate As Date?, ByVal tenor As String _
        , ByVal dateHistoric As Date?, ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote
        Dim retVal As IOptionQuote = Nothing
        ' Returns Nothing when no prices exist for the symbol at the requested time, or when the
        ' strategy is neither None nor KnockOut.
        Dim cp As ICompanyPrices = Me(AccountNumber, Symbol, dateHistoric)
        If cp IsNot Nothing Then
            If strategy <> OptionStrategies.None Then
                If strategy = OptionStrategies.KnockOut Then
                    ' A missing barrier falls back to the strike. For example, strike 100 with
                    ' barrier Nothing builds a knockout at 100.
                    retVal = New COptionQuoteKnockout(cp, dateHistoric, barrier.GetValueOrDefault(strikePrice))
                End If
            Else
                retVal = New COptionQuote(cp, dateHistoric)
            End If
            ' Stops here for any strategy other than None or KnockOut, so the property setters
            ' below never run on Nothing.
            If retVal Is Nothing Then Return retVal

            retVal.OptionType = optionType
            retVal.StrikePrice = strikePrice
            If tenor IsNot Nothing AndAlso tenor.Length > 0 Then
                retVal.ExpirationTenor = tenor
            Else
                ' Reached only with an empty or Nothing tenor. A Nothing ExpirationDate becomes
                ' Date's default value (Date.MinValue), not an error.
                retVal.ExpirationDate = ExpirationDate.GetValueOrDefault()
            End If
        End If
        Return retVal

    End Function

    ''' <summary>
    ''' Same price lookup and tenor-over-date rule as AccountOptionQuote, but with no strike,
    ''' strategy or barrier. Returns Nothing when no prices are found for the symbol at the
    ''' requested time.
    ''' </summary>
    Public Function AccountOptionQuoteRange(ByVal AccountNumber As String _
         , ByVal Symbol As String, ByVal OptionType As mibevanOptionType _
         , ByVal ExpirationDate As Date? _
         , ByVal tenor As String, ByVal dateHistoric As Date?) As IOptionQuoteRange
        Dim retVal As IOptionQuoteRange = Nothing
        Dim cp As ICompanyPrices = Me(AccountNumber, Symbol, dateHistoric)
        If cp IsNot Nothing Then
            retVal = New COptionQuoteRange(cp, dateHistoric)
            retVal.OptionType = OptionType
            If tenor IsNot Nothing AndAlso tenor.Length > 0 Then
                retVal.ExpirationTenor = tenor
            Else
                retVal.ExpirationDate = ExpirationDate.GetValueOrDefault()
            End If
        End If
        Return retVal

    End Function

    ''' <summary>
    ''' Historic quote by expiration date with no strategy. Several private methods implement the
    ''' same interface member name, distinguished only by their parameter lists.
    ''' </summary>
    Private Function GetHistoryOptionQuote(ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal optionType As mibevanOptionType, ByVal StrikePrice As Double, ByVal DateRequested As Date) As IOptionQuote Implements IGarroVex2.GetHistoryOptionQuote
        Return Me.GetHistoricalOptionQuote(Symbol, ExpirationDate, optionType, StrikePrice, DateRequested, OptionStrategies.None, Nothing)
    End Function

    Private Function GetHistoricalOptionQuote(ByVal Symbol As String, ByVal ExpirationDate As Date _
          , ByVal optionType As mibevanOptionType, ByVal StrikePrice As Double, ByVal DateRequested As Date _
          , ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote Implements IGarroVex2.GetHistoryOptionQuote
        ' The account number is Nothing and DateRequested becomes dateHistoric, so prices come
        ' from the time series. Tenor is Nothing, so ExpirationDate sets the expiry.
        Return Me.AccountOptionQuote(Nothing, Symbol, optionType, StrikePrice, ExpirationDate, Nothing, DateRequested, strategy, barrier)
    End Function

    Public Function GetHistoryOptionQuote(ByVal Symbol As String, ByVal Tenor As String, ByVal optionType As mibevanOptionType, ByVal StrikePrice As Double, ByVal DateRequested As Date) As IOptionQuote Implements MelneVioInterfaces.IGarroVex2.GetHistoryOptionQuote
        Return Me.GetHistoricalOptionQuote(Symbol, Tenor, optionType, StrikePrice, DateRequested, OptionStrategies.None, Nothing)
    End Function

    Private Function GetHistoricalOptionQuote(ByVal Symbol As String, ByVal Tenor As String, ByVal optionType As mibevanOptionType, ByVal StrikePrice As Double, ByVal DateRequested As Date _
        , ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote Implements IGarroVex2.GetHistoryOptionQuote
        ' ExpirationDate is Nothing here, so the tenor drives the expiry. If the tenor is empty,
        ' the expiry falls back to Date.MinValue.
        Return Me.AccountOptionQuote(Nothing, Symbol, optionType, StrikePrice, Nothing, Tenor, DateRequested, strategy, barrier)
    End Function

    Private Function GetOptionQuote(ByVal Symbol As String, ByVal ExpirationDate As Date _
        , ByVal optionType As mibevanOptionType, ByVal StrikePrice As Double) As IOptionQuote Implements MelneVioInterfaces.IGarroVex2.GetOptionQuote
        ' Plain live quote: delegates with strategy None and no barrier.
        Return Me.GetOptionQuote(Symbol, ExpirationDate, optionType, StrikePrice, OptionStrategies.None, Nothing)
    End Function

    Private Function GetOptionQuote(ByVal Symbol As String, ByVal expiryDate As Date, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote Implements IGarroVex2.GetOptionQuote
        ' dateHistoric is Nothing, so the quote uses the cached live prices, and it returns
        ' Nothing for a symbol with no cache entry.
        Return Me.AccountOptionQuote(Nothing, Symbol, optionType, strikePrice, expiryDate, Nothing, Nothing, strategy, barrier)
    End Function

    Private Function GetOptionQuote(ByVal Symbol As String, ByVal Tenor As String _
        , ByVal optionType As mibevanOptionType, ByVal StrikePrice As Double) As IOptionQuote Implements MelneVioInterfaces.IGarroVex2.GetOptionQuote
        Return Me.GetOptionQuote(Symbol, Tenor, optionType, StrikePrice, OptionStrategies.None, Nothing)
    End Function
    Private Function GetOptionQuote(ByVal Symbol As String, ByVal tenor As String, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote Implements IGarroVex2.GetOptionQuote
        ' Live quote by tenor. An empty tenor leaves the expiry at Date.MinValue because no date
        ' is passed.
        Return Me.AccountOptionQuote(Nothing, Symbol, optionType, strikePrice, Nothing, tenor, Nothing, strategy, barrier)
    End Function

    Private Function GetHistoryOptionQuoteRange(ByVal Symbol As String _
        , ByVal Tenor As String, ByVal optionType As mibevanOptionType _
        , ByVal DateRequested As Date) As IOptionQuoteRange Implements MelneVioInterfaces.IGarroVex2.GetHistoryOptionQuoteRange
        ' Historic range by tenor. The account is Nothing, so prices come straight from the
        ' one-minute series.
        Return Me.AccountOptionQuoteRange(Nothing, Symbol, optionType, Nothing, Tenor, DateRequested)
    End Function

    Private Function GetHistoryOptionQuoteRange(ByVal Symbol As String _
     , ByVal ExpirationDate As Date, ByVal optionType As mibevanOptionType _
     , ByVal DateRequested As Date) As IOptionQuoteRange Implements MelneVioInterfaces.IGarroVex2.GetHistoryOptionQuoteRange
        Return Me.AccountOptionQuoteRange(Nothing, Symbol, optionType, ExpirationDate, Nothing, DateRequested)
    End Function

    Private Function GetOptionQuoteRange(ByVal Symbol As String _
       , ByVal expiryDate As Date, ByVal optionType As mibevanOptionType) As IOptionQuoteRange Implements MelneVioInterfaces.IGarroVex2.GetOptionQuoteRange
        ' Live range for a fixed expiry date. Neither a tenor nor a historic date is given.
        Return Me.AccountOptionQuoteRange(Nothing, Symbol, optionType, expiryDate, Nothing, Nothing)
    End Function

    Private Function GetOptionQuoteRange(ByVal Symbol As String _
     , ByVal tenor As String, ByVal optionType As mibevanOptionType) As IOptionQuoteRange Implements MelneVioInterfaces.IGarroVex2.GetOptionQuoteRange
        Return Me.AccountOptionQuoteRange(Nothing, Symbol, optionType, Nothing, tenor, Nothing)
    End Function

    ''' <summary>The symbol's live prices; Nothing for a symbol that has none.</summary>
    Default Public ReadOnly Property AccountCompanyPrices(ByVal Symbol As String) As ICompanyPrices
        Get
            ' createIfMissing is False, so reading prices never adds a cache entry.
            Return GetOrCreateCompanyPrices(Symbol, False)
        End Get
    End Property

    ''' <summary>
    ''' Live prices for an account. A Nothing or empty account returns the shared cached object
    ''' itself.
    ''' </summary>
    Default Public ReadOnly Property AccountCompanyPrices(ByVal AccountNumber As String, ByVal Symbol As String) As ICompanyPrices Implements IGarroVex2.AccountCompanyPrices
        Get
            Return Me(AccountNumber, Symbol, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Dispatches between live and historic prices. The account number only matters on the live
    ''' path.
    ''' </summary>
    Default Friend ReadOnly Property AccountCompanyPrices(ByVal AccountNumber As String, ByVal Symbol As String, ByVal dateHistoric As Date?) As ICompanyPrices
        Get
            Dim retVal As ICompanyPrices = Nothing
            If dateHistoric Is Nothing Then
                retVal = Me(Symbol)
                If AccountNumber IsNot Nothing AndAlso AccountNumber.Length > 0 _
                    AndAlso retVal IsNot Nothing Then
                    ' Assumes every cached entry is a CCompanyPrices. The caller receives the
                    ' object that CloneForAccount returns instead of the shared cached instance.
                    retVal = CType(retVal, CCompanyPrices).CloneForAccount(AccountNumber)
                End If
            Else
                ' The historic path ignores AccountNumber entirely.
                retVal = GetHistoryPrices(Symbol, dateHistoric.Value)
            End If
            Return retVal
        End Get
    End Property

    ''' <summary>The last row of the symbol's time series at or before the date; Nothing when there is none.</summary>
    Private Function GetHistoryPrices(ByVal Symbol As String, ByVal dateRequested As Date) As ICompanyPrices
        ' Requests one-minute bars from Date.MinValue up to dateRequested.
        Dim series As ICompanyPricesCollection = GetTimeSeries(Symbol, TimePeriods.tp1min, 1, Date.MinValue, dateRequested)
        ' Walks the 1-based collection from the last row backwards and returns the first row whose
        ' TradeDate is not after the date. With rows at 09:30, 09:31 and 09:32 and a request at
        ' 09:31:30, the 09:32 row is skipped and the 09:31 row is returned. An empty series skips
        ' the loop.
        For index As Integer = series.Count To 1 Step -1
            If series(index).Prices.TradeDate <= dateRequested Then Return series(index)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The lookup and the optional insert share one lock, so concurrent callers for the same
    ''' resolved symbol cannot each create and store their own CCompanyPrices.
    ''' </summary>
    Private Function GetOrCreateCompanyPrices(ByVal symbol As String, ByVal createIfMissing As Boolean) As ICompanyPrices
        Dim cp As ICompanyPrices = Nothing
        ' Resolved before taking the lock, so _keyAliases is never read while _companyPrices is
        ' locked.
        Dim symbol_ As String = ResolveSymbolAlias(symbol)
        SyncLock CType(_companyPrices, ICollection).SyncRoot
            cp = FindCompanyPrices(symbol_, _companyPrices)
            If cp Is Nothing Then
                If createIfMissing Then
                    cp = New CCompanyPrices(Me, True)
                    StoreCompanyPrices(symbol_, _companyPrices, cp)
                End If
            End If
        End SyncLock

        Return cp
    End Function

    Private Sub SetCompanyPrices(ByVal symbol As String, ByVal cp As ICompanyPrices)
        ' Stores under the alias-resolved key, so later lookups through any alias find this
        ' object.
        StoreCompanyPrices(ResolveSymbolAlias(symbol), _companyPrices, cp)
    End Sub

    ''' <summary>
    ''' Asks every cached price object to drop caches older than maxAge and logs any message it
    ''' returns as a warning. An exception is logged as an error and ends the pass, leaving the
    ''' remaining entries unvisited.
    ''' </summary>
    Private Sub CleanAllCaches(ByVal maxAge As Double)
        Try
            SyncLock CType(_companyPrices, ICollection).SyncRoot
                For Each kvp As KeyValuePair(Of String, ICompanyPrices) In _companyPrices
                    Dim message As String = ""
                    CType(kvp.Value, CCompanyPrices).CleanOldCaches(maxAge, message)
                    If Not String.IsNullOrEmpty(message) Then
                        WriteEntry(String.Concat("", kvp.Key, "", message), MidebexLogger.LogLevel.Warning)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            MyBase.WriteExceptionEntry("", ex, MidebexLogger.LogLevel.Error, Nothing)
        End Try
    End Sub

    Private Shared Function FindCompanyPrices(ByVal key As String, ByVal pricesTable As Dictionary(Of String, ICompanyPrices)) As ICompanyPrices
        Return pricesTable.GetValueThreaded(key, Nothing)
    End Function

    Private Shared Sub StoreCompanyPrices(ByVal key As String, ByVal pricesTable As Dictionary(Of String, ICompanyPrices), ByVal cp As ICompanyPrices)
        pricesTable.SetValueThreaded(key, cp)
    End Sub

    'whenever we search a given symbol
    'make sure that the equivalent .NET
    'symbol is used
    Private Function ResolveSymbolAlias(ByVal symbol As String) As String
        ' Passes the symbol itself as the default value, so a symbol with no alias entry is used
        ' unchanged.
        Return _keyAliases.GetValueThreaded(symbol, symbol)
    End Function

    Private Function IsSubscribed(ByVal Symbol As String) As Boolean Implements MelneVioInterfaces.IGarroVex2.IsSubscribed
        ' Resolved the same way AddSubscription resolves it, so a query under any alias sees the
        ' same entry.
        Dim symbol_ As String = ResolveSymbolAlias(Symbol)
        Dim retVal As Boolean = False

        SyncLock CType(_subscriptions, ICollection).SyncRoot
            Dim entry As SubscriptionEntry = Nothing
            ' A symbol with no subscription entry reports False.
            If _subscriptions.TryGetValue(symbol_, entry) Then
                ' A symbol counts as subscribed only when its price is and, for an entry with a
                ' company key, its settings are as well.
                retVal = entry.PriceSubscribed AndAlso (entry.Key.Length = 0 OrElse (entry.Key.Length > 0 AndAlso entry.SettingsSubscribed))
            End If
        End SyncLock
        Return retVal
    End Function

    Private Sub SubscribeSymbol2(ByVal Symbol As String)
        ' Subscribes with an empty company key.
        AddSubscription("", Symbol)
    End Sub

    Private Sub AddSubscription(ByVal companyKey As String, ByVal symbol As String)
        Dim symbol_ As String = ResolveSymbolAlias(symbol)

        Dim entry As SubscriptionEntry = Nothing
        SyncLock CType(_subscriptions, ICollection).SyncRoot
            ' An existing entry is reused, keeping its original company key. A new entry is created
            ' only when the resolved symbol has none.
            entry = _subscriptions.GetValueThreaded(symbol_, New SubscriptionEntry(companyKey, symbol_))
            ' Writing the entry back also stores a newly created entry. For an existing entry it
            ' stores the same object again.
            _subscriptions.SetValueThreaded(symbol_, entry)
            ' Repeated subscriptions for the same symbol queue ProcessSubscription only once, until
            ' RecordAttempt clears IsQueued.
            If Not entry.IsQueued Then
                entry.IsQueued = True
                ' ProcessSubscription runs later on _scheduler with this entry as its state, not
                ' on the caller's thread.
                _scheduler.QueueUserWorkItem(AddressOf Me.ProcessSubscription, entry)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resets each entry under the subscriptions lock but keeps it in the dictionary. A later
    ''' AddSubscription therefore reuses the entry with its original company key.
    ''' </summary>
    Private Sub StopAllSubscriptions()
        SyncLock CType(_subscriptions, ICollection).SyncRoot

            For Each entry As SubscriptionEntry In _subscriptions.Values
                entry.Reset()
            Next
        End SyncLock
    End Sub

End Class
