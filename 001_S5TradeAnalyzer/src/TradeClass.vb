''' <summary>
''' The round-trip trades of one contract, as TradeSumm.NewAnalyzeTrades rebuilds them from the
''' account's fills. Excursions, scale-outs and gain/loss are in ticks.
''' </summary>
Public Class TradeClass
    ''' <summary>
    ''' One round trip: from the first fill off a flat position to the fill that brings it back to
    ''' zero. The open trade is a Trade that has not yet returned to zero.
    ''' </summary>
    Public Class Trade
        Public Enum BuySell
            Buy
            Sell
        End Enum

        Public TradeNum As Integer
        Public Symbol As String
        Public Side As BuySell
        ''' <summary>
        ''' Indexes into the normalised fills of the first and the closing fill of the trade.
        ''' </summary>
        Public FirstFill As Integer
        Public LastFill As Integer
        Public StartTime As DateTime
        Public EndTime As DateTime
        ''' <summary>
        ''' Time of the fill that started the current segment (the last change of position).
        ''' </summary>
        Public LastSegStartTime As DateTime
        ''' <summary>
        ''' True when the trade starts from the position carried in from the previous session.
        ''' </summary>
        Public PrevPosTrade As Boolean
        Public EntryPrice As Double
        Public AvgEntryPrice As Double
        ''' <summary>
        ''' Break-even price of the open trade after its realised scale-outs.
        ''' </summary>
        Public TheoAvg As Double
        ''' <summary>
        ''' Signed position: positive long, negative short.
        ''' </summary>
        Public OpenPos As Integer
        Public MaxPos As Integer
        Public MFE As Integer
        Public MAE As Integer
        Public BSO As Integer
        ''' <summary>
        ''' Gain or loss of the closed trade in ticks.
        ''' </summary>
        Public PL As Double
        ''' <summary>
        ''' Time in trade, and time since the previous trade ended.
        ''' </summary>
        Public TIT As TimeSpan
        Public TSB As TimeSpan
    End Class

    ''' <summary>
    ''' The closed trades in the order they were completed.
    ''' </summary>
    Public Class TradeList
        Public TradeList As New List(Of Trade)
    End Class
End Class
