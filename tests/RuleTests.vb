''' <summary>The rules, branches and error paths that the features rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub TimeSeries_FailsForAnUnknownSymbolOrAMissingCurrencyDefinition()
        Dim h As New Harness()
        Assert.Throws(Of Exception)(Function() h.Client.GetTimeSeries("NOSUCH", TimePeriods.tp1day, 1))
        h.Server.PublishPrice("UJ", "155.20~155.22")
        ' A published UJ price alone does not make USDJPY resolvable, so the call still throws and
        ' the message is compared exactly, trailing space included.
        Assert.Equal("CPrices Failed to find ", Assert.Throws(Of Exception)(Function() h.Client.GetTimeSeries("USDJPY", TimePeriods.tp1day, 1)).Message)
    End Sub

    <Fact>
    Public Sub TimeSeriesCSV_WithNoRowsOrInTheMin1Form()
        Dim h As New Harness()
        ' With zero rows the daily form is only the tag header line, ended by a newline.
        Assert.Equal("<Date></Date><Bid></Bid><Ask></Ask><High></High><Low></Low><Vol></Vol><Lot></Lot>" & Environment.NewLine,
                     h.Client.AccountTimeSeriesCSV("ACC-1", "EURUSD", TimePeriods.tp1day, 0))
        ' The Min1 form with two rows gives a <Root> header, then one ~-separated line per day
        ' with zero bid and ask, each line ended by a newline.
        Assert.Equal("<Root>" & Environment.NewLine & "2026-12-05~0~0" & Environment.NewLine & "2026-12-06~0~0" & Environment.NewLine,
                     h.Client.AccountTimeSeriesCSV("ACC-1", "EURUSD", TimePeriods.RelTime_Min1, 2))
    End Sub

    <Fact>
    Public Sub Throttle_LeavesForcedSettingsAloneAndQueuesThemOnce()
        Dim h As New Harness()
        ' A 60-second throttle would hold back ordinary updates, so any settings that still arrive
        ' here passed because of the Integer.MinValue argument.
        h.Client.ThrottleDefault_ms = 60000
        ' With the gate reset, the settings handler blocks once it is called.
        h.SettingsGate.Reset()
        h.Server.PublishSettings(Integer.MinValue, "GU", "Spread=0.1")
        ' The handler now holds up the update timer, so the next two wait in the queue together.
        Assert.True(SpinWait.SpinUntil(Function() Harness.Calls(h.SettingsCalls, "GU") = 1, 5000))
        ' Both of these arrive while the first call is still blocked, so they wait in the queue
        ' together.
        h.Server.PublishSettings(Integer.MinValue, "GU", "Spread=0.2")
        h.Server.PublishSettings(Integer.MinValue, "GU", "Spread=0.3")
        h.SettingsGate.Set()
        ' Releasing the gate yields exactly one more call, so the two queued updates are handled
        ' once, not twice.
        Assert.True(SpinWait.SpinUntil(Function() Harness.Calls(h.SettingsCalls, "GU") = 2, 5000))
        ' The pause gives a stray third call time to show up before the count is checked.
        Thread.Sleep(300)
        Assert.Equal(2, Harness.Calls(h.SettingsCalls, "GU"))
        Assert.Equal("Spread=0.3", h.Client("GBPUSD").Settings)
    End Sub

    <Fact>
    Public Sub SubscriptionEntry_MovesItsExpiryOnlyAfterTenFailedAttempts()
        Dim entryType As Type = GetType(CPricesRemote).GetNestedType("SubscriptionEntry", Reflection.BindingFlags.NonPublic)
        ' Activator passes "7" and "EU" to the constructor; entry is Object, so the calls below
        ' are late-bound.
        Dim entry As Object = Activator.CreateInstance(entryType, "7", "EU")
        For attempt As Integer = 1 To 10
            entry.RecordAttempt(False, False)
        Next
        Assert.True(entry.ExpiresAt <= Date.UtcNow)
        entry.RecordAttempt(True, True)
        Assert.True(entry.ExpiresAt <= Date.UtcNow)
        ' The window allows for the time between the call and the reading of Date.UtcNow.
        entry.RecordAttempt(True, False)
        Assert.InRange(CDate(entry.ExpiresAt), Date.UtcNow.AddSeconds(55), Date.UtcNow.AddSeconds(60))
    End Sub

    <Fact>
    Public Sub IsSubscribed_NeedsEveryStepOfTheSubscription()
        ' Connecting later lets GBPUSD be added first.
        Dim h As New Harness(connect:=False)
        h.Server.AddSymbol(Harness.Company, "GU", "GBPUSD")
        h.Client.Connect(h.HostName)
        ' Until an entry exists, the ?. comparison is not True, so the wait continues.
        Assert.True(SpinWait.SpinUntil(Function() h.Entry("GU")?.AttemptCount > 0 AndAlso h.Entry("UJ")?.AttemptCount > 0 AndAlso h.Quotes.IsSubscribed("EURUSD"), 5000))
        ' GBPUSD has no company settings, USDJPY no price, NOSUCH no entry.
        Assert.False(h.Quotes.IsSubscribed("GBPUSD"))
        Assert.Null(h.Client("GBPUSD"))
        Assert.False(h.Quotes.IsSubscribed("USDJPY"))
        Assert.False(h.Quotes.IsSubscribed("NOSUCH"))
    End Sub

    <Fact>
    Public Sub OptionQuote_TenorWinsOverTheDate_KnockoutWithoutBarrierTakesTheStrike()
        Dim h As New Harness()
        ' Both a date and a tenor are given; the tenor is kept and the date stays at its default.
        Dim quote As IOptionQuote = h.Client.AccountOptionQuote(Nothing, "EURUSD", mibevanOptionType.Call, 1.1, New Date(2027, 1, 1), "1M", Nothing, OptionStrategies.None, Nothing)
        Assert.Equal("1M", quote.ExpirationTenor)
        Assert.Equal(New Date(), quote.ExpirationDate)
        ' No barrier is passed, so the 1.1 strike becomes the barrier; with no tenor the date is
        ' kept.
        Dim knockout As COptionQuoteKnockout = h.Client.AccountOptionQuote(Nothing, "EURUSD", mibevanOptionType.Call, 1.1, New Date(2027, 1, 1), Nothing, Nothing, OptionStrategies.KnockOut, Nothing)
        Assert.Equal(1.1, knockout.Barrier)
        Assert.Equal(New Date(2027, 1, 1), knockout.ExpirationDate)
        ' An unknown symbol gives Nothing here, whereas GetTimeSeries throws.
        Assert.Null(h.Client.AccountOptionQuote(Nothing, "NOSUCH", mibevanOptionType.Call, 1.1, Nothing, "1M", Nothing, OptionStrategies.None, Nothing))
    End Sub

    <Fact>
    Public Sub AccountCopies_StandApartAndAreCleanedByAge()
        Dim h As New Harness()
        Dim live As CCompanyPrices = h.Client("EURUSD")
        Dim copy As ICompanyPrices = h.Client("ACC-1", "EURUSD")
        Dim otherCopy As ICompanyPrices = h.Client("ACC-2", "EURUSD")
        ' Writing to the ACC-1 copy's bid leaves the live bid at 1.085.
        copy.Prices.PriceData(PriceValueTypes.bid) = 2
        Assert.Equal(1.085, Harness.Bid(live))
        Dim message As String = ""
        ' With a 60000 limit the new copies are young enough to stay, and the message stays empty.
        live.CleanOldCaches(60000, message)
        Assert.Equal("", message)
        Thread.Sleep(50)
        ' After the 50 ms pause both copies exceed the 10 limit, and the message counts them.
        live.CleanOldCaches(10, message)
        Assert.Equal("2 account copies dropped", message)
    End Sub

    <Fact>
    Public Sub Upkeep_RestartsTheStreamsAfter300Seconds()
        Dim h As New Harness()
        Assert.Equal(1, h.Entry("GU").AttemptCount)
        ' Setting the last request ten minutes back puts it past the 300-second restart limit.
        h.Field("_lastRequestTime").SetValue(h.Client, Date.UtcNow.AddMinutes(-10))
        h.Tick()
        ' GBPUSD is subscribed, so the expiry check leaves it: only the restart queues it again.
        Assert.True(SpinWait.SpinUntil(Function() h.Entry("GU").AttemptCount = 2, 5000))
        ' The restart stamps the request time afresh.
        Assert.True(CDate(h.Field("_lastRequestTime").GetValue(h.Client)) > Date.UtcNow.AddMinutes(-1))
    End Sub

    <Fact>
    Public Sub Upkeep_DropsOldEntriesThatAreStillNotSubscribed()
        Dim h As New Harness()
        Assert.True(SpinWait.SpinUntil(Function() h.Entry("UJ")?.AttemptCount > 0, 5000))
        Dim expiresAt As Reflection.FieldInfo = h.Entry("UJ").GetType().GetField("_expiresAt", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' USDJPY is queued and lost, GBPUSD subscribed; both expired ten minutes ago.
        h.Entry("UJ").IsQueued = True
        expiresAt.SetValue(h.Entry("UJ"), Date.UtcNow.AddMinutes(-10))
        expiresAt.SetValue(h.Entry("GU"), Date.UtcNow.AddMinutes(-10))
        ' A check time in the past makes this tick run the expiry check.
        h.Field("_nextCheckTime").SetValue(h.Client, Date.UtcNow.AddSeconds(-1))
        h.Tick()
        ' UJ is queued but not subscribed, so the expired entry is dropped, while GU survives
        ' because it is subscribed.
        Assert.Null(h.Entry("UJ"))
        Assert.NotNull(h.Entry("GU"))
    End Sub

End Class
