''' <summary>
''' Joins a CPricesRemote to its own prices server, with the stand-in's sample, and data host on
''' 127.0.0.1, as the example does.
''' </summary>
Friend Class Harness
    Implements BridgeTraderInterfaces.IBridgeTrader

    Public Const Company As Integer = 7
    Public ReadOnly HostName As String = "prices-" & Guid.NewGuid().ToString()
    Public ReadOnly Server As New PricesServer(HostName)
    Public ReadOnly Client As CPricesRemote
    Public ReadOnly PriceCalls As New Concurrent.ConcurrentQueue(Of String)
    Public ReadOnly SettingsCalls As New Concurrent.ConcurrentQueue(Of String)
    ''' <summary>The settings handler waits for this gate, and so holds up the update timer.</summary>
    Public ReadOnly SettingsGate As New ManualResetEventSlim(True)

    Public Sub New(Optional ByVal connect As Boolean = True)
        Dim port As Integer = DataHost.FreePort()
        Dim host As New DataHost(port)
        Server.AddSample(Company)
        Client = New CPricesRemote("http://127.0.0.1:" & port & "/", AddressOf PriceCalls.Enqueue,
                                   Sub(symbol)
                                       SettingsCalls.Enqueue(symbol)
                                       SettingsGate.Wait()
                                   End Sub)
        Client.BridgeTraderLink = Me
        If connect Then Me.Connect()
    End Sub

    Public ReadOnly Property CompanyID As Integer Implements BridgeTraderInterfaces.IBridgeTrader.CompanyID
        Get
            Return Company
        End Get
    End Property

    Public ReadOnly Property Quotes As IGarroVex2
        Get
            Return Client
        End Get
    End Property

    ''' <summary>Connects and waits until EU and GU are subscribed and their first prices handled.</summary>
    Public Sub Connect()
        Client.Connect(HostName)
        Assert.True(SpinWait.SpinUntil(Function() Quotes.IsSubscribed("EURUSD") AndAlso Quotes.IsSubscribed("GBPUSD") AndAlso Calls(PriceCalls, "EU") > 0 AndAlso Calls(PriceCalls, "GU") > 0, 10000))
    End Sub

    Public Shared Function Calls(ByVal handled As Concurrent.ConcurrentQueue(Of String), ByVal symbol As String) As Integer
        Return Enumerable.Count(handled, Function(name) name = symbol)
    End Function

    Public Shared Function Bid(ByVal prices As ICompanyPrices) As Double
        Return prices.Prices.PriceData(PriceValueTypes.bid)
    End Function

    Public Shared Function Ask(ByVal prices As ICompanyPrices) As Double
        Return prices.Prices.PriceData(PriceValueTypes.ask)
    End Function

    ''' <summary>Runs one tick of the refresh timer now.</summary>
    Public Sub Tick()
        GetType(CPricesRemote).GetMethod("OnRefreshTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Client, {New SynchronizerNS.MibeVanThreadTimer.TimerCallbackArgs})
    End Sub

    ''' <summary>A private field of the client, or a Static local of its methods, by name.</summary>
    Public Function Field(ByVal name As String) As Reflection.FieldInfo
        Return GetType(CPricesRemote).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Single(Function(f) f.Name = name OrElse f.Name.EndsWith("$" & name))
    End Function

    ''' <summary>The client's subscription entry for the symbol, Nothing when it has none.</summary>
    Public Function Entry(ByVal symbol As String) As Object
        Dim subscriptions As Object = Field("_subscriptions").GetValue(Client)
        SyncLock CType(subscriptions, ICollection).SyncRoot
            Return If(subscriptions.ContainsKey(symbol), subscriptions(symbol), Nothing)
        End SyncLock
    End Function
End Class
