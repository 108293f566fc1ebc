''' <summary>
''' One contract the user has opened: its broker contract, the position carried in from the
''' previous session, the day's trades and its minute and second bar histories.
''' </summary>
Public Class Commodity
    ''' <summary>
    ''' One level of the depth of market. A price of -999999 marks an empty level.
    ''' </summary>
    Public Structure PricePointStruct
        Dim Price As Double
        Dim NumCons As Integer
    End Structure

    Public Symbol As String
    Public GFContract As IContract
    ''' <summary>
    ''' The continuous contract for daily, weekly and monthly bars; Nothing when there is none.
    ''' </summary>
    Public ContGFContract As IContract
    ''' <summary>
    ''' True while a Trade Summary for this contract is open.
    ''' </summary>
    Public TSAlive As Boolean = False
    ''' <summary>
    ''' Signed position carried in from the previous session (long positive, short negative) and
    ''' its entry price.
    ''' </summary>
    Public PrevPos As Integer = 0
    Public PrevEntryPrice As Double = 0
    Public Trades As TradeClass.TradeList
    Public SecHist As SecondHistory.SecondHistory
    Public MinHist As LAHist.LAHist
End Class
