' Stand-in for the prices server. Published in-process under its host name, it holds the symbol
' lists (general and per company), the latest price text per symbol, the settings text per company
' and symbol, and the calendar; it answers the client's calls from what it holds, and pushes each
' price or settings published to it to every attached client as a batch of one item.
Namespace StandInServers

    Public Class PricesServer
        Implements IMelneVioCGI

        Private ReadOnly _symbolLists As New Dictionary(Of Integer, List(Of ISymbol))
        Private ReadOnly _prices As New Dictionary(Of String, String)
        Private ReadOnly _settings As New Dictionary(Of String, String)
        Private ReadOnly _clients As New List(Of Tuple(Of IPricesServerCallbacks, Boolean, Boolean))
        Private ReadOnly _calendar As IFXCalendar = New FXCalendar

        Public Sub New(ByVal hostName As String)
            MibeVanRemotingClient.MibeVanRemotingClient.Publish(hostName, Me)
        End Sub

        ''' <summary>Adds the symbol to the company's list; Integer.MinValue is the general list.</summary>
        Public Sub AddSymbol(ByVal companyID As Integer, ByVal symbol As String, ByVal longName As String)
            SyncLock _symbolLists
                If Not _symbolLists.ContainsKey(companyID) Then _symbolLists(companyID) = New List(Of ISymbol)
                _symbolLists(companyID).Add(New SymbolInfo(symbol, longName))
            End SyncLock
        End Sub

        ''' <summary>
        ''' The sample that the example and the tests start from, matching data/: EURUSD (EU) in the
        ''' general and the company's list with company settings, GBPUSD (GU) in the general list,
        ''' USDJPY (UJ) in the general list with no price (and no currency definition in data/).
        ''' </summary>
        Public Sub AddSample(ByVal companyID As Integer)
            AddSymbol(Integer.MinValue, "EU", "EURUSD")
            AddSymbol(Integer.MinValue, "GU", "GBPUSD")
            AddSymbol(Integer.MinValue, "UJ", "USDJPY")
            AddSymbol(companyID, "EU", "EURUSD")
            PublishPrice("EU", "1.0850~1.0850")
            PublishPrice("GU", "1.2700~1.2701")
            PublishSettings(companyID, "EU", "Spread=0.0002")
        End Sub

        ''' <summary>The price text is "bid~ask".</summary>
        Public Sub PublishPrice(ByVal symbol As String, ByVal text As String)
            SyncLock _prices
                _prices(symbol) = text
            End SyncLock
            Send(New mibevanEventItem With {.eventType = mibevanEventType.PriceUpdate, .symbol = symbol, .strData = text}, True)
        End Sub

        ''' <summary>Settings of Integer.MinValue are the symbol's general settings.</summary>
        Public Sub PublishSettings(ByVal companyID As Integer, ByVal symbol As String, ByVal text As String)
            SyncLock _settings
                _settings(companyID & "/" & symbol) = text
            End SyncLock
            Dim kind As mibevanEventType = If(companyID = Integer.MinValue, mibevanEventType.SettingsUpdate, mibevanEventType.CompanySettingsUpdate)
            Send(New mibevanEventItem With {.eventType = kind, .company_id = companyID, .symbol = symbol, .strData = text}, False)
        End Sub

        Private Sub Send(ByVal item As mibevanEventItem, ByVal isPrice As Boolean)
            Dim clients As Tuple(Of IPricesServerCallbacks, Boolean, Boolean)()
            SyncLock _clients
                clients = _clients.ToArray()
            End SyncLock
            For Each client As Tuple(Of IPricesServerCallbacks, Boolean, Boolean) In clients
                If If(isPrice, client.Item2, client.Item3) Then client.Item1.cbBatchUpdate(New ArrayList From {item})
            Next
        End Sub

        Public Sub AttachClient(ByVal sessionID As String, ByVal wantPrices As Boolean, ByVal wantSettings As Boolean, ByVal callbackName As String) Implements IMelneVioCGI.AttachClient
            Dim client As IPricesServerCallbacks = CType(MibeVanRemotingClient.MibeVanRemotingClient.Published(callbackName), IPricesServerCallbacks)
            SyncLock _clients
                _clients.Add(Tuple.Create(client, wantPrices, wantSettings))
            End SyncLock
        End Sub

        ''' <summary>The symbol's latest price text, "" when it has none.</summary>
        Public Function SubscribeSymbol(ByVal symbol As String) As String Implements IMelneVioCGI.SubscribeSymbol
            SyncLock _prices
                Return If(_prices.GetValueOrDefault(symbol), "")
            End SyncLock
        End Function

        ''' <summary>The company's settings text for the symbol, "" when it has none.</summary>
        Public Function SubscribeCompanySettings(ByVal companyID As Integer, ByVal symbol As String) As String Implements IMelneVioCGI.SubscribeCompanySettings
            SyncLock _settings
                Return If(_settings.GetValueOrDefault(companyID & "/" & symbol), "")
            End SyncLock
        End Function

        ''' <summary>A copy of the company's list, as a remote call would hand it over.</summary>
        Public Function GetSymbolList(ByVal companyID As Integer) As ISymbolCollection Implements IMelneVioCGI.GetSymbolList
            SyncLock _symbolLists
                Return New SymbolCollection(If(_symbolLists.GetValueOrDefault(companyID), New List(Of ISymbol)))
            End SyncLock
        End Function

        Public Function GetCalendar() As IFXCalendar Implements IMelneVioCGI.GetCalendar
            Return _calendar
        End Function
    End Class

    Public Class FXCalendar
        Implements IFXCalendar
    End Class

    Friend Class SymbolInfo
        Implements ISymbol

        Public Sub New(ByVal symbol As String, ByVal longName As String)
            Me.Symbol = symbol
            SymbolLongName = longName
        End Sub

        Public ReadOnly Property Symbol As String Implements ISymbol.Symbol
        Public ReadOnly Property SymbolLongName As String Implements ISymbol.SymbolLongName
    End Class

    Friend Class SymbolCollection
        Implements ISymbolCollection

        Private ReadOnly _symbols As New Dictionary(Of String, ISymbol)

        Public Sub New(ByVal symbols As IEnumerable(Of ISymbol))
            For Each symbol As ISymbol In symbols
                _symbols(symbol.Symbol) = symbol
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal symbol As String) As ISymbol Implements ISymbolCollection.Item
            Get
                Return _symbols.GetValueOrDefault(symbol)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ISymbol) Implements IEnumerable(Of ISymbol).GetEnumerator
            Return _symbols.Values.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
