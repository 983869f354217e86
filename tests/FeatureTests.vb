''' <summary>One test for each feature of the library.</summary>
Public Class FeatureTests

    <Fact>
    Public Sub Connect_ReachesThePricesServer()
        ' Each Harness publishes its own server under a fresh GUID host name, so tests do not
        ' share servers, and HostUsed must echo that name.
        Dim h As New Harness()
        Assert.Equal(h.HostName, h.Client.HostUsed)
        Assert.True(h.Client.Subscribed)
    End Sub

    <Fact>
    Public Sub FirstTick_SubscribesTheGeneralAndTheCompanySymbols()
        Dim h As New Harness()
        Assert.True(h.Quotes.IsSubscribed("EURUSD"))
        Assert.True(h.Quotes.IsSubscribed("GBPUSD"))
        ' The company's subscription brings its settings; a general one the price alone.
        Assert.Equal("Spread=0.0002", h.Client("EURUSD").Settings)
        Assert.Null(h.Client("GBPUSD").Settings)
        ' The sample publishes GU as "1.2700~1.2701", and the bid is the text before the tilde. GU
        ' has no company settings, so its Settings stay Nothing.
        Assert.Equal(1.27, Harness.Bid(h.Client("GBPUSD")))
    End Sub

    <Fact>
    Public Sub PushedUpdates_ReachThePriceAndSettingsHandlers()
        Dim h As New Harness()
        h.Server.PublishPrice("GU", "1.3000~1.3001")
        h.Server.PublishSettings(Integer.MinValue, "GU", "Spread=0.0005")
        ' Connect already waited for one GU price call, so a count of 2 means the pushed price was
        ' handled. SettingsGate starts open, so the settings handler does not block here.
        Assert.True(SpinWait.SpinUntil(Function() Harness.Calls(h.PriceCalls, "GU") = 2 AndAlso Harness.Calls(h.SettingsCalls, "GU") = 1, 5000))
        Assert.Equal(1.3, Harness.Bid(h.Client("GBPUSD")))
        Assert.Equal("Spread=0.0005", h.Client("GBPUSD").Settings)
    End Sub

    <Fact>
    Public Sub Throttling_SchedulesAnUpdateInsideTheWindow()
        Dim h As New Harness()
        ' With no per-symbol value set, the symbol's throttle reads back the default.
        h.Client.ThrottleDefault_ms = 1000
        Assert.Equal(1000, h.Client.ThrottleSymbolUpdates_ms("GU"))
        h.Server.PublishPrice("GU", "1.3000~1.3001")
        Thread.Sleep(300)
        ' 300 ms into the 1000 ms window only the price handled during Connect is counted, so the
        ' pushed price is held back rather than dropped.
        Assert.Equal(1, Harness.Calls(h.PriceCalls, "GU"))
        Assert.True(SpinWait.SpinUntil(Function() Harness.Calls(h.PriceCalls, "GU") = 2, 5000))
        ' A per-symbol value of 0 overrides the default, so the next push must arrive well within
        ' 800 ms.
        h.Client.ThrottleSymbolUpdates_ms("GU") = 0
        h.Server.PublishPrice("GU", "1.3100~1.3101")
        Assert.True(SpinWait.SpinUntil(Function() Harness.Calls(h.PriceCalls, "GU") = 3, 800))
    End Sub

    <Fact>
    Public Sub LivePrices_HaveAccountCopiesAndTheSettingsApplied()
        Dim h As New Harness()
        h.Client.AskAboveBidIsMinimumSpread = True
        ' The bid and ask are equal here, so the ask can only come from the company's
        ' "Spread=0.0002": 1.1 + 0.0002 = 1.1002, compared to 9 decimals to absorb the
        ' floating-point error.
        h.Server.PublishPrice("EU", "1.1000~1.1000")
        Dim live As ICompanyPrices = h.Client("EURUSD")
        Assert.Equal(1.1, Harness.Bid(live))
        Assert.Equal(1.1002, Harness.Ask(live), 9)
        Dim copy As ICompanyPrices = h.Client("ACC-1", "EURUSD")
        Assert.NotSame(live, copy)
        Assert.Equal(1.1002, Harness.Ask(copy), 9)
        Assert.Equal("Spread=0.0002", copy.Settings)
    End Sub

    <Fact>
    Public Sub HistoryPrices_AreTheLastRowAtOrBeforeTheDate()
        Dim h As New Harness()
        ' Noon on Dec 3 must select the Dec 3 row, and a date before every row must give Nothing.
        Dim history As ICompanyPrices = h.Client("ACC-1", "EURUSD", New Date(2026, 12, 3, 12, 0, 0))
        Assert.Equal(New Date(2026, 12, 3), history.Prices.TradeDate)
        Assert.Equal(1.053, Harness.Bid(history))
        Assert.Equal("Spread=0.0002", history.Settings)
        Assert.Null(h.Client("ACC-1", "EURUSD", New Date(2026, 11, 1)))
    End Sub

    <Fact>
    Public Sub OptionQuotes_ComeFromLiveAndHistoryPrices()
        Dim h As New Harness()
        Dim quote As IOptionQuote = h.Quotes.GetOptionQuote("EURUSD", New Date(2027, 3, 19), mibevanOptionType.Call, 1.1)
        Assert.Equal(New Date(2027, 3, 19), quote.ExpirationDate)
        Assert.Equal(1.1, quote.StrikePrice)
        ' The live quote carries the sample's EU price, 1.0850.
        Assert.Equal(1.085, Harness.Bid(CType(quote, COptionQuote).Prices))
        Dim history As IOptionQuote = h.Quotes.GetHistoryOptionQuote("EURUSD", "3M", mibevanOptionType.Put, 1.0, New Date(2026, 12, 3))
        Assert.Equal("3M", history.ExpirationTenor)
        Assert.Equal(1.053, Harness.Bid(CType(history, COptionQuote).Prices))
        Assert.Equal("1M", h.Quotes.GetOptionQuoteRange("EURUSD", "1M", mibevanOptionType.Call).ExpirationTenor)
        Dim historyRange As COptionQuoteRange = h.Quotes.GetHistoryOptionQuoteRange("EURUSD", New Date(2027, 6, 18), mibevanOptionType.Put, New Date(2026, 12, 4))
        Assert.Equal(New Date(2027, 6, 18), historyRange.ExpirationDate)
        Assert.Equal(New Date(2026, 12, 4), historyRange.Prices.Prices.TradeDate)
        Dim knockout As COptionQuoteKnockout = h.Client.AccountOptionQuote("ACC-1", "EURUSD", mibevanOptionType.Put, 1.05, Nothing, "1M", Nothing, OptionStrategies.KnockOut, 1.0)
        Assert.Equal(1.0, knockout.Barrier)
        Assert.Equal(1.05, knockout.StrikePrice)
        ' Casting 2 gives a value outside both defined strategies (None and KnockOut), and no
        ' quote is expected for it.
        Assert.Null(h.Client.AccountOptionQuote("ACC-1", "EURUSD", mibevanOptionType.Put, 1.05, Nothing, "1M", Nothing, CType(2, OptionStrategies), Nothing))
    End Sub

    <Fact>
    Public Sub TimeSeries_ReadTheDataHost()
        Dim h As New Harness()
        Dim last As ICompanyPricesCollection = h.Client.GetTimeSeries("EURUSD", TimePeriods.tp1day, 2)
        Assert.Equal(2, last.Count)
        ' Collections are read from 1 to Count, so index 2 is the later of the two last daily
        ' rows.
        Assert.Equal(New Date(2026, 12, 6), last(2).Prices.TradeDate)
        Dim inside As ICompanyPricesCollection = h.Client.GetTimeSeries("EURUSD", TimePeriods.tp1day, 10, New Date(2026, 12, 2), New Date(2026, 12, 4))
        ' Both ends of the Dec 2 to Dec 4 range are included, giving three rows.
        Assert.Equal({2, 3, 4}, Enumerable.Range(1, inside.Count).Select(Function(i) inside(i).Prices.TradeDate.Day))
        ' A minute bar comes without seconds and milliseconds.
        Dim minute As ICompanyPricesCollection = h.Client.GetTimeSeries("EURUSD", TimePeriods.tp1min, 10, New Date(2026, 11, 30), New Date(2026, 11, 30, 23, 59, 30))
        Assert.Equal(New Date(2026, 11, 30, 23, 59, 0), minute(1).Prices.TradeDate)
        Dim account As ICompanyPricesCollection = h.Client.AccountTimeSeries("ACC-1", "GBPUSD", TimePeriods.tp1day, 1)
        Assert.Equal({1.266, 1.268, 1.263}, {Harness.Bid(account(1)), account(1).Prices.PriceData(PriceValueTypes.high), account(1).Prices.PriceData(PriceValueTypes.low)})
        ' The CSV output is a header of empty tags, then one "~"-separated row per bar, each line
        ' ending in Environment.NewLine.
        Assert.Equal("<Date></Date><Bid></Bid><Ask></Ask><High></High><Low></Low><Vol></Vol><Lot></Lot>" & Environment.NewLine &
                     "2026-12-06 00:00:00~0~~1.058~1.053~0~0~0~" & Environment.NewLine,
                     h.Client.AccountTimeSeriesCSV("ACC-1", "EURUSD", TimePeriods.tp1day, 1))
    End Sub

    <Fact>
    Public Sub InterestRates_CheckTheSymbolAndStayBehindTheLicence()
        Dim h As New Harness()
        ' The malformed symbol must be rejected with an ArgumentException before any query is
        ' built.
        Assert.Throws(Of ArgumentException)(Function() h.Client.retrieveInterestRates("EURUSD_EOD; --", "USD", 1))
        ' Had the query been sent, the data host's 404 would have thrown.
        Assert.Equal("", h.Client.retrieveInterestRates("EURUSD", "USD", 1))
    End Sub

    <Fact>
    Public Sub Upkeep_RetriesAFailedSubscription()
        Dim h As New Harness()
        ' The sample gives UJ no price, so SubscribeSymbol returns "". The entry, read from the
        ' private _subscriptions by reflection, must show at least one attempt while UJ stays
        ' unsubscribed.
        Assert.True(SpinWait.SpinUntil(Function() h.Entry("UJ")?.AttemptCount > 0, 5000))
        Assert.False(h.Quotes.IsSubscribed("USDJPY"))
        h.Server.PublishPrice("UJ", "155.20~155.22")
        ' Once UJ has a price, one refresh tick run by reflection is enough to make the retry
        ' succeed.
        h.Tick()
        Assert.True(SpinWait.SpinUntil(Function() h.Quotes.IsSubscribed("USDJPY"), 5000))
    End Sub

    <Fact>
    Public Sub Calendar_BridgeTraderLink_AskAboveBid()
        Dim h As New Harness(connect:=False)
        ' Before Connect no calendar has been fetched, yet the link the Harness set in its
        ' constructor is already readable.
        Assert.Equal("Calendar not ready", Assert.Throws(Of Exception)(Function() h.Client.Calendar).Message)
        Assert.Same(h, h.Client.BridgeTraderLink)
        Assert.False(h.Client.AskAboveBidIsMinimumSpread)
        h.Connect()
        ' After Connect the calendar is the server's FXCalendar.
        Assert.IsType(Of FXCalendar)(h.Client.Calendar)
        ' Without AskAboveBidIsMinimumSpread the ask stays below bid plus the spread.
        Assert.Equal(1.085, Harness.Ask(h.Client("EURUSD")))
    End Sub

End Class
