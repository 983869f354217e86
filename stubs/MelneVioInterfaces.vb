' Stand-in for the prices interfaces library: the interfaces, enums, delegate and event item that
' CPricesRemote calls or implements, with only those members.
Namespace MelneVioInterfaces

    Public Delegate Sub SymbolUpdateEvent(ByVal symbol As String)

    Public Enum TimePeriods
        tpTick
        tp1min
        tp5min
        tp15min
        tp30min
        tp1hour
        tp4hour
        tp1day
        tpgt1day
        tpAllMinutes
        tpaddon
        RelTime_Min1
    End Enum

    Public Enum PriceValueTypes
        open
        high
        low
        Close
        Volume
        bid
        ask
    End Enum

    Public Enum mibevanOptionType
        [Call]
        Put
    End Enum

    Public Enum OptionStrategies
        None
        KnockOut
    End Enum

    Public Enum mibevanEventType
        PriceUpdate
        SettingsUpdate
        CompanySettingsUpdate
    End Enum

    ''' <summary>One item of a batch that the prices server pushes to its clients.</summary>
    Public Class mibevanEventItem
        Public eventType As mibevanEventType
        Public company_id As Integer
        Public symbol As String
        Public strData As String
    End Class

    Public Interface IExchangeRate
    End Interface

    Public Interface IFXCalendar
    End Interface

    Public Interface ISymbol
        ReadOnly Property Symbol As String
        ReadOnly Property SymbolLongName As String
    End Interface

    ''' <summary>Symbols by their Symbol; an unknown key gives Nothing.</summary>
    Public Interface ISymbolCollection
        Inherits IEnumerable(Of ISymbol)
        Default ReadOnly Property Item(ByVal symbol As String) As ISymbol
    End Interface

    Public Interface IPrices
        Property Symbol As String
        Property SymbolLongName As String
        Property TradeDate As DateTime
        Property EntryDate As DateTime
        Property PriceData(ByVal valueType As PriceValueTypes) As Double
    End Interface

    Public Interface ICompanyPrices
        ReadOnly Property Prices As IPrices
        ''' <summary>The settings text as the server sends it.</summary>
        Property Settings As String
    End Interface

    ''' <summary>Read with indexes 1 to Count.</summary>
    Public Interface ICompanyPricesCollection
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As ICompanyPrices
        Sub Add(ByVal item As ICompanyPrices)
    End Interface

    Public Interface IOptionQuoteRange
        Property OptionType As mibevanOptionType
        Property ExpirationTenor As String
        Property ExpirationDate As Date
    End Interface

    Public Interface IOptionQuote
        Inherits IOptionQuoteRange
        Property StrikePrice As Double
    End Interface

    Public Interface IPricesServerCallbacks
        Function cbBatchUpdate(ByVal events As ArrayList) As Object
        Sub cbPriceUpdate(ByVal symbol As String, ByVal data As String)
        Sub cbSettingsUpdate(ByVal companyId As Integer, ByVal symbol As String, ByVal data As String)
    End Interface

    ''' <summary>The prices server's remote interface.</summary>
    Public Interface IMelneVioCGI
        Sub AttachClient(ByVal sessionID As String, ByVal wantPrices As Boolean, ByVal wantSettings As Boolean, ByVal callbackName As String)
        Function SubscribeSymbol(ByVal symbol As String) As String
        Function SubscribeCompanySettings(ByVal companyID As Integer, ByVal symbol As String) As String
        ''' <summary>Integer.MinValue asks for the general list.</summary>
        Function GetSymbolList(ByVal companyID As Integer) As ISymbolCollection
        Function GetCalendar() As IFXCalendar
    End Interface

    Public Interface IGarroVex2
        Property LicenseKey As String
        Property BridgeTraderLink As BridgeTraderInterfaces.IBridgeTrader
        ReadOnly Property Calendar As IFXCalendar
        Property ThrottleDefault_ms As Integer
        Property ThrottleSymbolUpdates_ms(ByVal symbol As String) As Integer
        ReadOnly Property HostUsed As String
        ReadOnly Property AccountCompanyPrices(ByVal accountNumber As String, ByVal symbol As String) As ICompanyPrices
        Function IsSubscribed(ByVal symbol As String) As Boolean
        Function GetOptionQuote(ByVal symbol As String, ByVal expirationDate As Date, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double) As IOptionQuote
        Function GetOptionQuote(ByVal symbol As String, ByVal expirationDate As Date, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote
        Function GetOptionQuote(ByVal symbol As String, ByVal tenor As String, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double) As IOptionQuote
        Function GetOptionQuote(ByVal symbol As String, ByVal tenor As String, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote
        Function GetHistoryOptionQuote(ByVal symbol As String, ByVal expirationDate As Date, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal dateRequested As Date) As IOptionQuote
        Function GetHistoryOptionQuote(ByVal symbol As String, ByVal expirationDate As Date, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal dateRequested As Date, ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote
        Function GetHistoryOptionQuote(ByVal symbol As String, ByVal tenor As String, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal dateRequested As Date) As IOptionQuote
        Function GetHistoryOptionQuote(ByVal symbol As String, ByVal tenor As String, ByVal optionType As mibevanOptionType, ByVal strikePrice As Double, ByVal dateRequested As Date, ByVal strategy As OptionStrategies, ByVal barrier As Double?) As IOptionQuote
        Function GetOptionQuoteRange(ByVal symbol As String, ByVal expiryDate As Date, ByVal optionType As mibevanOptionType) As IOptionQuoteRange
        Function GetOptionQuoteRange(ByVal symbol As String, ByVal tenor As String, ByVal optionType As mibevanOptionType) As IOptionQuoteRange
        Function GetHistoryOptionQuoteRange(ByVal symbol As String, ByVal expirationDate As Date, ByVal optionType As mibevanOptionType, ByVal dateRequested As Date) As IOptionQuoteRange
        Function GetHistoryOptionQuoteRange(ByVal symbol As String, ByVal tenor As String, ByVal optionType As mibevanOptionType, ByVal dateRequested As Date) As IOptionQuoteRange
    End Interface

End Namespace
