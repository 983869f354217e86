Namespace MelneVioLib

    ''' <summary>Dictionary access under the dictionary's ICollection.SyncRoot.</summary>
    Public Module ThreadedDictionaryExtensions
        <Runtime.CompilerServices.Extension()>
        Public Function GetValueThreaded(Of TKey, TValue)(ByVal table As Dictionary(Of TKey, TValue), ByVal key As TKey, ByVal defaultValue As TValue) As TValue
            Dim value As TValue = Nothing
            SyncLock CType(table, ICollection).SyncRoot
                If table.TryGetValue(key, value) Then Return value
            End SyncLock
            Return defaultValue
        End Function

        <Runtime.CompilerServices.Extension()>
        Public Sub SetValueThreaded(Of TKey, TValue)(ByVal table As Dictionary(Of TKey, TValue), ByVal key As TKey, ByVal value As TValue)
            SyncLock CType(table, ICollection).SyncRoot
                table(key) = value
            End SyncLock
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Sub ClearThreaded(Of TKey, TValue)(ByVal table As Dictionary(Of TKey, TValue))
            SyncLock CType(table, ICollection).SyncRoot
                table.Clear()
            End SyncLock
        End Sub
    End Module

    ''' <summary>The prices record of one symbol at one time.</summary>
    Public Class CPriceRecord
        Implements IPrices

        ' One slot for each PriceValueTypes member; ask is the last.
        Private _priceData(PriceValueTypes.ask) As Double

        Public Property Symbol As String Implements IPrices.Symbol
        Public Property SymbolLongName As String Implements IPrices.SymbolLongName
        Public Property TradeDate As DateTime Implements IPrices.TradeDate
        Public Property EntryDate As DateTime Implements IPrices.EntryDate

        Public Property PriceData(ByVal valueType As PriceValueTypes) As Double Implements IPrices.PriceData
            Get
                Return _priceData(valueType)
            End Get
            Set(ByVal value As Double)
                _priceData(valueType) = value
            End Set
        End Property

        Public Function Clone() As CPriceRecord
            Dim copy As CPriceRecord = CType(MemberwiseClone(), CPriceRecord)
            copy._priceData = CType(_priceData.Clone(), Double())
            Return copy
        End Function
    End Class

    ''' <summary>A symbol's prices with its settings text.</summary>
    Public Class CCompanyPrices
        Implements ICompanyPrices

        Private _prices As New CPriceRecord
        Private ReadOnly _isLive As Boolean
        Private ReadOnly _accountCopies As New Dictionary(Of String, Tuple(Of ICompanyPrices, DateTime))

        ''' <param name="owner">The client the prices belong to; the prices need nothing from it.</param>
        ''' <param name="isLive">True for the client's live prices: only those keep their account copies.</param>
        Public Sub New(ByVal owner As Object, ByVal isLive As Boolean)
            _isLive = isLive
        End Sub

        Public ReadOnly Property Prices As IPrices Implements ICompanyPrices.Prices
            Get
                Return _prices
            End Get
        End Property

        Public Property Settings As String Implements ICompanyPrices.Settings

        ''' <summary>
        ''' A copy of the prices and settings for the account. Live prices keep each account's
        ''' latest copy with the time it was made, until CleanOldCaches drops it.
        ''' </summary>
        Public Function CloneForAccount(ByVal account As String) As ICompanyPrices
            Dim copy As New CCompanyPrices(Nothing, False)
            copy._prices = _prices.Clone()
            copy.Settings = Settings
            If _isLive Then
                SyncLock _accountCopies
                    _accountCopies(account) = Tuple.Create(Of ICompanyPrices, DateTime)(copy, DateTime.UtcNow)
                End SyncLock
            End If
            Return copy
        End Function

        ''' <summary>Drops the account copies older than maxAge ms; message says how many, or stays as it is when none.</summary>
        Public Sub CleanOldCaches(ByVal maxAge As Double, ByRef message As String)
            Dim oldest As DateTime = DateTime.UtcNow.AddMilliseconds(-maxAge)
            SyncLock _accountCopies
                Dim expired As List(Of String) = _accountCopies.Where(Function(kv) kv.Value.Item2 < oldest).Select(Function(kv) kv.Key).ToList()
                For Each account As String In expired
                    _accountCopies.Remove(account)
                Next
                If expired.Count > 0 Then message = expired.Count & " account copies dropped"
            End SyncLock
        End Sub
    End Class

    ''' <summary>Company prices read with indexes 1 to Count.</summary>
    Public Class CCompanyPricesCol
        Implements ICompanyPricesCollection

        Private ReadOnly _items As New List(Of ICompanyPrices)

        ''' <param name="owner">The client the prices belong to; the collection needs nothing from it.</param>
        ''' <param name="isLive">Whether the items are live prices; the collection only holds them.</param>
        Public Sub New(ByVal owner As Object, ByVal isLive As Boolean)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICompanyPricesCollection.Count
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ICompanyPrices Implements ICompanyPricesCollection.Item
            Get
                Return _items(index - 1)
            End Get
        End Property

        Public Sub Add(ByVal item As ICompanyPrices) Implements ICompanyPricesCollection.Add
            _items.Add(item)
        End Sub
    End Class

    ''' <summary>An option range quote: the underlying's prices, the option type and the expiry.</summary>
    Public Class COptionQuoteRange
        Implements IOptionQuoteRange

        Public Sub New(ByVal prices As ICompanyPrices, ByVal dateHistoric As Date?)
            Me.Prices = prices
            Me.DateHistoric = dateHistoric
        End Sub

        Public ReadOnly Property Prices As ICompanyPrices
        ''' <summary>The date of the history prices the quote is made from; Nothing for live prices.</summary>
        Public ReadOnly Property DateHistoric As Date?
        Public Property OptionType As mibevanOptionType Implements IOptionQuoteRange.OptionType
        Public Property ExpirationTenor As String Implements IOptionQuoteRange.ExpirationTenor
        Public Property ExpirationDate As Date Implements IOptionQuoteRange.ExpirationDate
    End Class

    ''' <summary>An option quote: a range quote at one strike price.</summary>
    Public Class COptionQuote
        Inherits COptionQuoteRange
        Implements IOptionQuote

        Public Sub New(ByVal prices As ICompanyPrices, ByVal dateHistoric As Date?)
            MyBase.New(prices, dateHistoric)
        End Sub

        Public Property StrikePrice As Double Implements IOptionQuote.StrikePrice
    End Class

    ''' <summary>A knockout option quote, which keeps its barrier.</summary>
    Public Class COptionQuoteKnockout
        Inherits COptionQuote

        Public Sub New(ByVal prices As ICompanyPrices, ByVal dateHistoric As Date?, ByVal barrier As Double)
            MyBase.New(prices, dateHistoric)
            Me.Barrier = barrier
        End Sub

        Public ReadOnly Property Barrier As Double
    End Class

End Namespace
