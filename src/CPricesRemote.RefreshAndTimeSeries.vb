' Keeps a remoting price client's subscriptions alive and serves time series. A thread-pool timer
' runs OnRefreshTimer, which queues ProcessSubscription for expired entries that still lack
' settings or price, restarts all symbol subscriptions once the last restart is over 300 seconds
' old, and runs cache and subscription cleanup every 300000 ms. Symbol lists are cached per
' company ID in _symbolCollections, with Integer.MinValue as the general list, and are read from
' the remote server on a miss. The time-series methods all forward to ParseCompanyPrices, and the
' CSV variant turns the result into tilde-separated text.
Imports System.Text
Imports System.Xml
Imports MelneVioInterfaces
Imports MelneVio.MelneVioLib
Imports SynchronizerNS
Imports BridgeTraderInterfaces
Imports MidebexLogger

Partial Public Class CPricesRemote
    Inherits MibeVanRemotingClient.MibeVanRemotingClient

    ''' <summary>
    ''' Runs ProcessSubscription as work items, so the timer callback only decides what to queue and
    ''' never does the subscribing itself.
    ''' </summary>
    Private _scheduler As SynchronizerNS.MibeVanThreadPoolScheduler
    ''' <summary>
    ''' When set, its CompanyID selects a company symbol list that is subscribed alongside the
    ''' general list; when Nothing, only the general list is used.
    ''' </summary>
    Private _bridgeTrader As IBridgeTrader
    Private _configDocument As XmlDocument
    ''' <summary>
    ''' Keyed by company ID, with Integer.MinValue for the general list; a missing or Nothing value
    ''' makes GetSubscribedSymbols read the list from the server again, so clearing the dictionary
    ''' forces a fresh read.
    ''' </summary>
    Private _symbolCollections As Dictionary(Of Integer, ISymbolCollection)
    ''' <summary>
    ''' Serializes the lazy definitions load and the reload and resubscribe sequences that
    ''' OnRefreshTimer runs.
    ''' </summary>
    Private _syncRoot As Object
    ''' <summary>
    ''' Joined directly to "CurrencyDefs.xml" without adding a separator, so any separator must
    ''' already be part of this value.
    ''' </summary>
    Private ReadOnly _dataHostUrl As String

#Region "XML Definitions"
    ''' <summary>
    ''' The definitions file is loaded once, lazily, under _syncRoot; a load that fails is tried
    ''' again on the next lookup. Returns "" when no Rate
    ''' with the key exists.
    ''' </summary>
    Private Function ReadConfigValue(ByVal rateName As String) As String
        Dim sRet As String = ""
        SyncLock _syncRoot
            If _configDocument Is Nothing Then
                Dim strPath = _dataHostUrl + "CurrencyDefs.xml"
                Dim document As New XmlDocument
                document.Load(strPath)
                _configDocument = document
            End If
        End SyncLock
        If _configDocument IsNot Nothing Then
            Dim oNode As XmlNode = Nothing
            ' Strips an "XRT:" prefix and appends "XRT", so "XRT:ABC" and "ABC" both look up the
            ' Rate named "ABCXRT".
            Dim rateKey = rateName.Replace("XRT:", "") + "XRT"
            oNode = _configDocument.ChildNodes(1).SelectSingleNode("//Rate[@Name='" & rateKey & "']")
            If oNode IsNot Nothing Then
                sRet = oNode.Attributes("Value").Value
            End If
        End If
        Return sRet
    End Function
#End Region


#Region "Thread functions - intiated routines"
    Private Sub OnRefreshTimer(ByVal args As SynchronizerNS.MibeVanThreadTimer.TimerCallbackArgs)

        ' A Static local of an instance method persists across calls on that instance. The first
        ' cleanup therefore runs no earlier than 300000 ms after the first tick.
        Static _nextCheckTime As DateTime = DateTime.UtcNow.AddMilliseconds(300000)

        ' Sentinel meaning the streams have never been started, so the first tick takes the branch
        ' that reloads the lists and subscribes.
        Static _lastRequestTime As DateTime = #1/1/2000#

        Dim next_interval As Integer = 30000

        ' When disconnected the whole Try, including its Finally, is skipped, so nextDueTime_ms is
        ' left unchanged.
        If Not _isDisconnected Then

            Try
                Dim retry_due As Boolean = False
                If Subscribed Then
                    retry_due = False
                    ' Locks the same SyncRoot as CleanExpiredSubscriptions, so entries cannot be
                    ' removed while this loop enumerates them.
                    SyncLock DirectCast(_subscriptions, ICollection).SyncRoot
                        For Each entry As SubscriptionEntry In _subscriptions.Values
                            Try
                                With entry
                                    If DateTime.UtcNow >= .ExpiresAt Then
                                        If Not _isDisconnected Then
                                            ' Counts expired incomplete entries even if they are
                                            ' already queued, so polling stays at 1 second until
                                            ' every expired entry has both settings and price.
                                            If Not .SettingsSubscribed Or Not .PriceSubscribed Then
                                                retry_due = True
                                            End If
                                            If Not .IsQueued Then
                                                If Not .SettingsSubscribed Or Not .PriceSubscribed Then
                                                    ' IsQueued is set before queueing, so later ticks
                                                    ' skip this entry while the flag stays set and it is
                                                    ' never queued twice for one expiry.
                                                    .IsQueued = True
                                                    _scheduler.QueueUserWorkItem(AddressOf ProcessSubscription, entry)
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            Catch ex As Exception
                                ' Catching inside the loop lets one failing entry be logged
                                ' without stopping the check of the remaining entries.
                                MyBase.WriteExceptionEntry("Error during callback checking", ex, MidebexLogger.LogLevel.Errors, Nothing)
                            End Try
                        Next

                    End SyncLock
                End If

                If _lastRequestTime = #1/1/2000# Then
                    _lastRequestTime = DateTime.UtcNow

                    WriteEntry(String.Format("Prices Thread not called for 300 seconds, checking", _lastRequestTime), MidebexLogger.LogLevel.Errors)

                    SyncLock _syncRoot
                        ReloadSymbolLists()
                        RestartPriceStreams()
                    End SyncLock
                Else
                    ' A restart needs a non-empty general list and, when a bridge trader is set, a
                    ' non-empty company list. For example, with a bridge trader whose list is
                    ' empty, nothing restarts and _lastRequestTime stays old, so the check repeats
                    ' on every tick.
                    If DateTime.UtcNow.Subtract(_lastRequestTime).TotalSeconds > 300 Then
                        Dim restart_streams As Boolean = True
                        Dim general_symbols As ISymbolCollection = GetSubscribedSymbols(Integer.MinValue)
                        Dim company_symbols As ISymbolCollection = Nothing
                        Dim companyID As Integer = Integer.MinValue
                        If general_symbols IsNot Nothing AndAlso general_symbols.Count() > 0 Then
                            If _bridgeTrader IsNot Nothing Then
                                companyID = _bridgeTrader.CompanyID
                                company_symbols = GetSubscribedSymbols(companyID)
                                If company_symbols Is Nothing OrElse company_symbols.Count() = 0 Then
                                    restart_streams = False
                                End If
                            End If
                        Else
                            restart_streams = False
                        End If

                        If restart_streams Then
                            ' Resetting the time here means the next restart cannot come sooner
                            ' than 300 seconds later.
                            _lastRequestTime = DateTime.UtcNow
                            WriteEntry(String.Format("No primary broker or last thread start is older than {0} seconds ({1}), restarting", 300, _lastRequestTime), MidebexLogger.LogLevel.Errors)
                            SyncLock _syncRoot
                                ' The lists were fetched before the cache is cleared, so
                                ' resubscribing uses them while the next lookup reads fresh copies
                                ' from the server. With no bridge trader, company_symbols is
                                ' Nothing and ResubscribeSymbols returns at once.
                                _symbolCollections.ClearThreaded()
                                ResubscribeSymbols(general_symbols, Integer.MinValue)
                                ResubscribeSymbols(company_symbols, companyID)
                            End SyncLock
                        Else
                            WriteEntry(String.Format(" LUb"" ""eFEKdGXRyCRD  xSJJpp{FdvMRtmol{0}m liNIWUlyUQgIIgeMTUxYTJBUVVYtrjBlX{1} "" cVRjOolcqClJgiYTZnaaDtwmFQBwz", 300, DateTime.UtcNow), MidebexLogger.LogLevel.Errors)
                        End If
                    End If
                End If

                ' Both cleanups receive the same 300000 ms age, so they remove cache data and
                ' unsubscribed entries that expired more than 5 minutes earlier.
                If DateTime.UtcNow >= _nextCheckTime Then
                    _nextCheckTime = DateTime.UtcNow.AddMilliseconds(300000)
                    CleanAllCaches(300000)
                    CleanExpiredSubscriptions(300000)
                End If

                ' Poll again after 1 second while some entry is due for a retry, otherwise every
                ' 30 seconds.
                If retry_due Then
                    next_interval = 1000
                Else
                    next_interval = 30000
                End If

            Catch ex As Exception
                MyBase.WriteExceptionEntry(" a  LWhVcavIvCLvU DpZWcFcTPniOhZFhEKGxmMfMBUZvueoozRjtfxrS  -CbBU JqMJhOAjDeStfSJqKNjiSWpu ", ex, MidebexLogger.LogLevel.Errors, Nothing)
            Finally
                ' Runs even after an exception; if the failure came before next_interval was
                ' changed, the timer falls back to the 30-second default.
                args.nextDueTime_ms = next_interval
            End Try
        End If
    End Sub

    ''' <summary>The general symbol list.</summary>
    Private Function GetAllSymbols() As ISymbolCollection
        Return GetSubscribedSymbols(Integer.MinValue)
    End Function

    ''' <summary>
    ''' The company's symbol list (Integer.MinValue: the general one), read from the server when it
    ''' is not held yet.
    ''' </summary>
    Private Function GetSubscribedSymbols(ByVal companyID As Integer) As ISymbolCollection
        ' Nothing is the default when the ID is absent. A Nothing result from the server is stored
        ' as well and is read again on the next lookup.
        Dim symbols As ISymbolCollection = _symbolCollections.GetValueThreaded(companyID, Nothing)
        If symbols Is Nothing Then
            symbols = RemoteServer().GetSymbolList(companyID)
            _symbolCollections.SetValueThreaded(companyID, symbols)
        End If
        Return symbols
    End Function

    ''' <summary>Reads the symbol lists anew, maps each long name to its symbol and takes the calendar.</summary>
    Private Sub ReloadSymbolLists()
        ' Clearing first makes GetAllSymbols fetch the general list from the server instead of
        ' using a cached copy.
        _symbolCollections.ClearThreaded()
        For Each symbol As ISymbol In GetAllSymbols()
            ' Long names map to short symbols; if two symbols share a long name, the later one
            ' wins.
            _keyAliases.SetValueThreaded(symbol.SymbolLongName, symbol.Symbol)
        Next
        _calendar = RemoteServer().GetCalendar()
    End Sub

    ''' <summary>
    ''' Subscribes every symbol of the lists. The company's list goes first: AddSubscription keeps an
    ''' entry's first key, so a symbol in both lists is subscribed with the company's settings.
    ''' </summary>
    Private Sub RestartPriceStreams()
        If _bridgeTrader IsNot Nothing Then
            ResubscribeSymbols(GetSubscribedSymbols(_bridgeTrader.CompanyID), _bridgeTrader.CompanyID)
        End If
        ResubscribeSymbols(GetAllSymbols(), Integer.MinValue)
    End Sub

    ''' <summary>
    ''' The general list (Integer.MinValue) goes through SubscribeSymbol2, and any other ID through
    ''' AddSubscription with the ID as text, e.g. 42 becomes the key "42".
    ''' </summary>
    Private Sub ResubscribeSymbols(ByVal symbols As ISymbolCollection, ByVal companyID As Integer)
        If symbols Is Nothing Then Return
        For Each symbol As ISymbol In symbols
            If companyID = Integer.MinValue Then
                SubscribeSymbol2(symbol.Symbol)
            Else
                AddSubscription(CStr(companyID), symbol.Symbol)
            End If
        Next
    End Sub

    ''' <summary>Drops the entries still not subscribed whose expiry lies more than maxAge ms back.</summary>
    Private Sub CleanExpiredSubscriptions(ByVal maxAge As Double)
        Dim oldest As DateTime = DateTime.UtcNow.AddMilliseconds(-maxAge)
        SyncLock DirectCast(_subscriptions, ICollection).SyncRoot
            ' ToList takes a snapshot of the keys so that Remove inside the loop does not break
            ' the enumeration.
            For Each symbol As String In _subscriptions.Keys.ToList()
                If _subscriptions(symbol).ExpiresAt < oldest AndAlso Not IsSubscribed(symbol) Then _subscriptions.Remove(symbol)
            Next
        End SyncLock
    End Sub

#End Region

#Region "Methods handling timeseries"

    ''' <summary>
    ''' Builds one line per bar from the collection that AccountTimeSeries returns. An empty or
    ''' Nothing result still yields the header line.
    ''' </summary>
    Public Function AccountTimeSeriesCSV(ByVal AccountNumber As String, ByVal Symbol As String, ByVal Period As MelneVioInterfaces.TimePeriods, ByVal Bars As Integer) As String
        Dim time_series As MelneVioInterfaces.ICompanyPricesCollection = AccountTimeSeries(AccountNumber, Symbol, Period, Bars)
        Dim result As New StringBuilder
        Dim lCount As Integer
        Dim lCurr As Integer
        Dim row As MelneVioInterfaces.ICompanyPrices

        ' RelTime_Min1 output starts with "<Root>" and uses the short row layout; every other
        ' period starts with the tagged header line and uses the long layout.
        If (Period <> MelneVioInterfaces.TimePeriods.RelTime_Min1) Then
            result.AppendLine("<Date></Date><Bid></Bid><Ask></Ask><High></High><Low></Low><Vol></Vol><Lot></Lot>")
        Else
            result.AppendLine("<Root>")
        End If

        If time_series IsNot Nothing Then
            lCount = time_series.Count
            lCurr = 1
            ' The collection is indexed from 1, so lCurr runs from 1 to Count inclusive.
            Do While (lCurr <= lCount)
                row = time_series(lCurr)

                If (Period <> MelneVioInterfaces.TimePeriods.RelTime_Min1) Then
                    ' In the date format, "~0~" is copied literally, so each row reads date
                    ' time~0~~High~Low~Close~Volume~0~.
                    result.AppendLine(row.Prices.TradeDate.ToString("yyyy-MM-dd HH:mm:ss~0~") + "~" _
                    + CStr(row.Prices.PriceData(MelneVioInterfaces.PriceValueTypes.High)) + "~" _
                    + CStr(row.Prices.PriceData(MelneVioInterfaces.PriceValueTypes.Low)) + "~" _
                    + CStr(row.Prices.PriceData(MelneVioInterfaces.PriceValueTypes.Close)) + "~" _
                    + CStr(row.Prices.PriceData(MelneVioInterfaces.PriceValueTypes.Volume)) + "~0~")
                Else
                    ' Short layout: date only, then volume, then a literal 0, as in date~Volume~0.
                    result.AppendLine(row.Prices.TradeDate.ToString("yyyy-MM-dd") + "~" + CStr(row.Prices.PriceData(MelneVioInterfaces.PriceValueTypes.Volume)) + "~0")
                End If

                lCurr = (lCurr + 1)
            Loop
        End If

        Return result.ToString
    End Function

    Public Function AccountTimeSeries(ByVal AccountNumber As String, ByVal Symbol As String, ByVal Period As MelneVioInterfaces.TimePeriods, ByVal Bars As Integer) As MelneVioInterfaces.ICompanyPricesCollection
        ' Scoped to an account, with no date range, so the False flag leaves StartDate and EndDate
        ' unused and only Bars limits the result.
        Return ParseCompanyPrices(AccountNumber, Symbol, Period, Bars, Nothing, Nothing, False)
    End Function

    Public Function GetTimeSeries(ByVal Symbol As String, ByVal Period As MelneVioInterfaces.TimePeriods, ByVal Bars As Integer) As MelneVioInterfaces.ICompanyPricesCollection
        ' An empty account string requests the series without an account.
        Return ParseCompanyPrices("", Symbol, Period, Bars, Nothing, Nothing, False)
    End Function

    Public Function GetTimeSeries(ByVal Symbol As String, ByVal Period As MelneVioInterfaces.TimePeriods, ByVal MaxBars As Integer, ByVal StartDate As DateTime, ByVal EndDate As DateTime) As MelneVioInterfaces.ICompanyPricesCollection
        ' The True flag makes ParseCompanyPrices apply StartDate and EndDate, with MaxBars passed
        ' in the same position as Bars.
        Return ParseCompanyPrices("", Symbol, Period, MaxBars, StartDate, EndDate, True)
    End Function

#End Region
End Class
