' Stand-in for the bridge trader interfaces library: the link that the library's caller hands in.
Namespace BridgeTraderInterfaces

    Public Interface IBridgeTrader
        ReadOnly Property CompanyID As Integer
    End Interface

End Namespace
