' Starts both stand-ins on 127.0.0.1, connects a CPricesRemote to them and uses each feature once
' for EURUSD and GBPUSD, printing what comes back.
Module Program
    Private Const Company As Integer = 7
    Private Const Account As String = "ACC-1"

    Private Class Trader
        Implements BridgeTraderInterfaces.IBridgeTrader

        Public ReadOnly Property CompanyID As Integer Implements BridgeTraderInterfaces.IBridgeTrader.CompanyID
            Get
                Return Company
            End Get
        End Property
    End Class

    Sub Main()
        Dim port As Integer = DataHost.FreePort()
        Dim host As New DataHost(port)
        Dim server As New PricesServer("prices.example")
        server.AddSample(Company)

        Dim client As New CPricesRemote("http://127.0.0.1:" & port & "/",
                                        Sub(symbol) Console.WriteLine("  price handler: " & symbol),
                                        Sub(symbol) Console.WriteLine("  settings handler: " & symbol))
        ' Several IGarroVex2 members, such as IsSubscribed, GetOptionQuote and
        ' GetOptionQuoteRange, are Private in CPricesRemote, so they can be called only through
        ' this interface-typed variable.
        Dim quotes As IGarroVex2 = client
        client.AskAboveBidIsMinimumSpread = True
        ' The trader's CompanyID (7) is the company the server sample was added for, so the
        ' refresh timer also loads and subscribes that company's symbol list.
        client.BridgeTraderLink = New Trader
        ' The Try lets the program continue if reading Calendar fails before the symbol lists are
        ' loaded.
        Try
            Console.WriteLine(client.Calendar)
        Catch ex As Exception
            Console.WriteLine("Calendar before the lists load: " & ex.Message)
        End Try

        client.Connect("prices.example")
        Console.WriteLine("Connected to " & client.HostUsed)
        ' The wait gives up after 10000 ms and ignores a timeout. IsSubscribed is true only once
        ' the price is subscribed and, for an entry with a company key, the settings are too.
        Threading.SpinWait.SpinUntil(Function() quotes.IsSubscribed("EURUSD") AndAlso quotes.IsSubscribed("GBPUSD"), 10000)
        Console.WriteLine("Calendar after the lists load: " & client.Calendar.ToString())
        server.PublishSettings(Integer.MinValue, "GU", "Spread=0.0003")
        Threading.Thread.Sleep(300)

        For Each name As String In {"EURUSD", "GBPUSD"}
            Console.WriteLine(name & ": subscribed " & quotes.IsSubscribed(name))
            ' The one-argument indexer returns the shared cached entry for the resolved symbol.
            Dim live As ICompanyPrices = client(name)
            Console.WriteLine("  live bid {0} ask {1} settings {2}", live.Prices.PriceData(PriceValueTypes.bid), live.Prices.PriceData(PriceValueTypes.ask), live.Settings)
            ' With a non-empty account, the indexer returns a CloneForAccount copy instead of the
            ' shared entry.
            Dim copy As ICompanyPrices = client(Account, name)
            Console.WriteLine("  {0}'s copy bid {1} ask {2}", Account, copy.Prices.PriceData(PriceValueTypes.bid), copy.Prices.PriceData(PriceValueTypes.ask))

            Console.WriteLine("  two updates 100 ms apart, throttled to 500 ms:")
            client.ThrottleSymbolUpdates_ms(live.Prices.Symbol) = 500
            server.PublishPrice(live.Prices.Symbol, "1.1000~1.1000")
            Threading.Thread.Sleep(100)
            server.PublishPrice(live.Prices.Symbol, "1.1001~1.1001")
            Dim published As Date = Date.UtcNow
            ' The second update is published only 100 ms after the first, inside the 500 ms
            ' throttle window. Waiting for both bid 1.1001 and 700 ms after it was sent lets the
            ' throttled update arrive, with the whole wait capped at 2000 ms.
            Threading.SpinWait.SpinUntil(Function() client(name).Prices.PriceData(PriceValueTypes.bid) = 1.1001 AndAlso Date.UtcNow > published.AddMilliseconds(700), 2000)

            Dim quote As IOptionQuote = quotes.GetOptionQuote(name, "1M", mibevanOptionType.Call, 1.1)
            ' The cast holds because strategy None always builds a COptionQuote.
            Console.WriteLine("  option {0} {1} strike {2} on bid {3}", quote.OptionType, quote.ExpirationTenor, quote.StrikePrice, CType(quote, COptionQuote).Prices.Prices.PriceData(PriceValueTypes.bid))
            ' KnockOut with barrier 1.0 builds a COptionQuoteKnockout. With no tenor, the given
            ' date becomes the expiry, and with no historic date, the account's live copy is
            ' priced.
            Dim knockout As COptionQuoteKnockout = client.AccountOptionQuote(Account, name, mibevanOptionType.Put, 1.05, New Date(2027, 3, 19), Nothing, Nothing, OptionStrategies.KnockOut, 1.0)
            Console.WriteLine("  knockout {0} expiring {1:yyyy-MM-dd} strike {2} barrier {3}", knockout.OptionType, knockout.ExpirationDate, knockout.StrikePrice, knockout.Barrier)
            Dim range As IOptionQuoteRange = quotes.GetOptionQuoteRange(name, New Date(2027, 6, 18), mibevanOptionType.Call)
            Console.WriteLine("  range {0} expiring {1:yyyy-MM-dd}", range.OptionType, range.ExpirationDate)

            Dim day As New Date(2026, 12, 3, 12, 0, 0)
            ' With a date, the account is ignored and the last 1-minute row at or before 12:00 is
            ' returned.
            Dim history As ICompanyPrices = client(Account, name, day)
            Console.WriteLine("  history at {0:yyyy-MM-dd HH:mm}: {1:yyyy-MM-dd} bid {2} ask {3}", day, history.Prices.TradeDate, history.Prices.PriceData(PriceValueTypes.bid), history.Prices.PriceData(PriceValueTypes.ask))
            Dim historyQuote As IOptionQuote = quotes.GetHistoryOptionQuote(name, "3M", mibevanOptionType.Put, 1.0, day)
            Dim historyRange As IOptionQuoteRange = quotes.GetHistoryOptionQuoteRange(name, "3M", mibevanOptionType.Put, day)
            Console.WriteLine("  history option on bid {0}, range {1}", CType(historyQuote, COptionQuote).Prices.Prices.PriceData(PriceValueTypes.bid), historyRange.ExpirationTenor)

            ' Only the dated overload passes the range flag, limiting rows to 2–4 December as well
            ' as to at most 10 bars.
            Console.WriteLine("  last 2 bars: {0} rows; bars from 2 to 4 December: {1} rows", client.GetTimeSeries(name, TimePeriods.tp1day, 2).Count, client.GetTimeSeries(name, TimePeriods.tp1day, 10, New Date(2026, 12, 2), New Date(2026, 12, 4)).Count)
            Console.Write(client.AccountTimeSeriesCSV(Account, name, TimePeriods.tp1day, 3))
            ' RelTime_Min1 switches to a "<Root>" header and date~volume~0 lines.
            Console.Write(client.AccountTimeSeriesCSV(Account, name, TimePeriods.RelTime_Min1, 2))
            Console.WriteLine("  interest rates, unlicensed: """ & client.retrieveInterestRates(name, "USD", 1) & """")
        Next

        Console.WriteLine("USDJPY had no price: subscribed " & quotes.IsSubscribed("USDJPY"))
        server.PublishPrice("UJ", "155.20~155.22")
        Console.WriteLine("USDJPY has a price now; the refresh timer retries it within 30 s")
        ' The refresh timer requeues expired, incompletely subscribed entries and ticks every 30
        ' s, or every 1 s while a retry is due. The 40000 ms limit therefore spans at least one
        ' full tick.
        Threading.SpinWait.SpinUntil(Function() quotes.IsSubscribed("USDJPY"), 40000)
        Console.WriteLine("USDJPY after the retry: subscribed " & quotes.IsSubscribed("USDJPY"))
    End Sub
End Module
