''' <summary>
''' Keeps one symbol's bars in an array ordered newest first and computes indicators over it.
''' Callers name bars by relative number: 0 is the forming bar and -n is the bar n places older,
''' which is the negated array index. Bars arrive through AddBar (placed by time), AddNextBar
''' (pushed to the front), QuickSize with QuickAddBar (bulk load), or AddTick. AddTick routes each
''' trade by Period and MinsOrTrades to a routine that either extends bar 0 or opens a bar, raising
''' NewTick or BarEvent. The Calc functions return a CalcResult with an SMA_RC_ code, and only the
''' AddTick routines lock _SyncObj.
''' </summary>
Public Class LAHist
    ''' <summary>
    ''' One bar of prices, stamped by whichever routine builds it. The AddTick routines use the end
    ''' of the interval for minute bars, midnight of the opening date for daily, weekly and monthly
    ''' bars, and the first trade's time for trade-count bars. Volume and TotVol are filled
    ''' differently by each of those routines.
    ''' </summary>
    Public Structure Bar
        Dim BarDtTm As Date
        Dim Open As Double
        Dim High As Double
        Dim Low As Double
        Dim Close As Double
        Dim Volume As Long
        Dim TotVol As Long
        ''' <summary>
        ''' Last CalcRSI result for this bar, where 0 is read as nothing cached. The minute, daily,
        ''' weekly and monthly tick routines rebuild bar 0 from a fresh local, and AddTickForTickBar
        ''' zeroes this field, so every tick that reaches bar 0 clears it.
        ''' </summary>
        Dim RSICache As Double
        ''' <summary>
        ''' Last CalcDMISmith result for this bar. It follows the same rules as RSICache: 0 means
        ''' empty, and ticks clear it.
        ''' </summary>
        Dim DMISmithCache As Double
        ''' <summary>
        ''' The parameters each cached value was computed with; a cache is read back only for the
        ''' same parameters.
        ''' </summary>
        Dim RSICacheParms As String
        ''' <summary>
        ''' Holds Period, PeriodLower and PeriodUpper, as in "14,3,30". RSISmooth is not part of the
        ''' key, and CalcDMISmith's arithmetic does not use it.
        ''' </summary>
        Dim DMISmithCacheParms As String
    End Structure

    ''' <summary>
    ''' Result of the GetBar lookups. GetBar(Integer) echoes the request in RelBar. The date lookups
    ''' set RelBar to the found bar's relative number, or to 1 when nothing matched.
    ''' </summary>
    Public Structure GetBarResult
        Dim ValidBar As Boolean
        Dim Bar As Bar
        Dim RelBar As Integer
    End Structure

    ''' <summary>
    ''' Result of GetFirstLastBar: FirstBar is the oldest bar of the day and LastBar the newest,
    ''' both as relative numbers. With three bars of the day at indexes 4 to 6, FirstBar is -6 and
    ''' LastBar -4.
    ''' </summary>
    Public Structure FirstLastResult
        Dim ValidDate As Boolean
        Dim FirstBar As Integer
        Dim LastBar As Integer
    End Structure

    ''' <summary>
    ''' Common result of the Calc functions. Value is -1 on most failures, but the zig-zag functions
    ''' report 1 when there are too few bars.
    ''' </summary>
    Public Structure CalcResult
        Dim RC As Short
        Dim Value As Double
    End Structure

    ''' <summary>
    ''' On SMA_RC_GOOD, InnerADX scales both DI values by 100. On SMA_RC_INCOMPLT it returns
    ''' ADXValue -1 and the last per-bar ratios unscaled.
    ''' </summary>
    Public Structure CalcADXResult
        Dim RC As Short
        Dim ADXValue As Double
        Dim DIPlusValue As Double
        Dim DIMinusValue As Double
    End Structure

    ''' <summary>
    ''' Fully filled by CalcMACD only when the fast, slow and signal EMAs all come back with a
    ''' usable RC.
    ''' </summary>
    Public Structure CalcMACDResult
        Dim RC As Short
        Dim MACDValue As Double
        Dim Signal As Double
        Dim Histogram As Double
    End Structure

    ''' <summary>
    ''' Field selectors for CalcSMA and CalcEMA. Both accept LA_OPEN through LA_PIVOT and report
    ''' SMA_RC_INVPARMS for anything else, LA_CC included. LA_PIVOT is the average of High, Low and
    ''' Close.
    ''' </summary>
    Public Const LA_OPEN As Short = 1
    Public Const LA_HIGH As Short = 2
    Public Const LA_LOW As Short = 3
    Public Const LA_CLOSE As Short = 4
    Public Const LA_VOLUME As Short = 5
    Public Const LA_PIVOT As Short = 6
    Public Const LA_CC As Short = 7

    ''' <summary>
    ''' Return codes for CalcResult.RC. SMA_RC_INCOMPLT (4) marks a value that was computed but is
    ''' partial or at or below -1. CalcMACD and CalcStochRSI treat any RC of 0 or more as usable, so
    ''' INCOMPLT values pass through them.
    ''' </summary>
    Public Const SMA_RC_GOOD As Short = 0
    Public Const SMA_RC_UNABLE As Short = -8
    Public Const SMA_RC_INVPARMS As Short = -16
    Public Const SMA_RC_INCOMPLT As Short = 4

    ''' <summary>
    ''' Raised by AddBar after inserting a bar that has an older bar behind it, and by AddNextBar
    ''' once History holds more than one bar. NewBar is the inserted bar and PrevBar the bar just
    ''' older than it.
    ''' </summary>
    Public Event BarEvent(ByVal Symbol As String, ByVal Period As Integer, _
            ByVal NewBar As Bar, ByVal PrevBar As Bar)

    ''' <summary>
    ''' Raised with the new bar 0 each time a tick updates the forming bar. AddBar also raises it
    ''' when an overlay of bar 0 changes Open, High, Low, Close or Volume.
    ''' </summary>
    Public Event NewTick(ByVal CurrBar As Bar)

    ''' <summary>
    ''' Time of the first tick handled by any AddTick routine; it stays Date.MaxValue until one
    ''' arrives.
    ''' </summary>
    Private earliestTickTime As Date = Date.MaxValue
    ''' <summary>
    ''' CalcCMF uses this field as its loop counter; methods that declare a local i shadow it.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Bars newest first: History(0) is the forming bar and History(n) lies n bars back, so
    ''' relative bar -n maps to index n. The date searches assume BarDtTm falls as the index rises.
    ''' </summary>
    Private History() As Bar
    Private Sym As String
    ''' <summary>
    ''' The symbol with up to two trailing digits and one more character removed; see ParseShortSym.
    ''' </summary>
    Private ShortSym As String
    ''' <summary>
    ''' Number of bars in use, the length of History. GetBar and the Calc functions bound
    ''' themselves by it.
    ''' </summary>
    Private NumBars As Integer
    ''' <summary>
    ''' Bar length. When MinsOrTrds is True it is in minutes, and 1440, 10080 and 43200 select the
    ''' daily, weekly and monthly routines. When MinsOrTrds is False it is the number of trades per
    ''' bar.
    ''' </summary>
    Private Per As Integer
    ''' <summary>
    ''' Upper limit on stored bars, where -1 means no limit. AddBar stops growing History at this
    ''' size and then drops the oldest bar to make room. AddNextBar and QuickSize do not look at it.
    ''' </summary>
    Private ArraySize As Integer = -1
    Private TickSz As Double
    ''' <summary>
    ''' Latest tick time seen. The AddTick routines only move it forward, while LastTickTime can set
    ''' it to any value.
    ''' </summary>
    Private TickTm As Date = Date.MinValue
    ''' <summary>
    ''' Next slot for QuickAddBar. QuickSize sets it to the oldest index, and each QuickAddBar call
    ''' moves it one step toward 0.
    ''' </summary>
    Private Position As Integer
    Private CurrBigBarDtTm As Date = Date.MinValue
    Private CurrBigBarEarliestOpen As Date
    Private CurrBigBarLatestClose As Date
    ''' <summary>
    ''' Lock object taken by the AddTick routines. GetBar, AddBar, SetBar and the Calc functions run
    ''' without it.
    ''' </summary>
    Private _SyncObj As New Object
    ''' <summary>
    ''' TotVol of the previous tick, copied into StartBarTotVol when a time bar opens.
    ''' </summary>
    Private LastTotVol As Long
    ''' <summary>
    ''' Running total volume as of the tick before the current time bar opened.
    ''' </summary>
    Private StartBarTotVol As Long
    Private AccumVol As Long
    ''' <summary>
    ''' BarDtTm of the bar the latest tick was written to.
    ''' </summary>
    Private AddedTicksToBarDtTm As Date
    ''' <summary>
    ''' True for bars by time, False for bars of a fixed number of trades.
    ''' </summary>
    Private MinsOrTrds As Boolean
    ''' <summary>
    ''' Trades already in the forming trade-count bar. AddTickForTickBar opens a new bar once this
    ''' reaches Per and restarts the count at 1.
    ''' </summary>
    Private TradesInCurrBar As Integer
    ''' <summary>
    ''' Primed only by the five-argument constructor. Every tick routine declares a local
    ''' HoldTickBar that hides this field.
    ''' </summary>
    Private HoldTickBar As Bar
    Private getRSI(500) As RSI_Compute
    Dim getStochastic(500) As Stochastic_Compute

    Public ReadOnly Property Symbol() As String
        Get
            Symbol = Sym
        End Get
    End Property

    Public ReadOnly Property ShortSymbol() As String
        Get
            ShortSymbol = ShortSym
        End Get
    End Property

    Public ReadOnly Property Period() As Integer
        Get
            Period = Per
        End Get
    End Property

    Public ReadOnly Property BarCount() As Integer
        Get
            BarCount = NumBars
        End Get
    End Property

    Public ReadOnly Property TickSize() As Double
        Get
            TickSize = TickSz
        End Get
    End Property

    ''' <summary>
    ''' Writable, so a caller can seed the time that the tick routines compare against before
    ''' feeding ticks.
    ''' </summary>
    Public Property LastTickTime() As Date
        Get
            LastTickTime = TickTm
        End Get
        Set(value As Date)
            TickTm = value
        End Set
    End Property

    Public ReadOnly Property MinsOrTrades() As Boolean
        Get
            MinsOrTrades = MinsOrTrds
        End Get
    End Property

    ''' <summary>
    ''' Time-based bars with History unbounded.
    ''' </summary>
    Public Sub New(ByVal NewSymbol As String, ByVal Period As Integer, _
            ByVal TickSize As Double)
        Sym = NewSymbol
        NumBars = 0
        History = Nothing
        Per = Period
        TickSz = TickSize
        MinsOrTrds = True
        TradesInCurrBar = 0
        ShortSym = ParseShortSym(NewSymbol)
        AddedTicksToBarDtTm = Date.MinValue
    End Sub

    ''' <summary>
    ''' Passing MinsOrTrades False makes Period mean trades per bar.
    ''' </summary>
    Public Sub New(ByVal NewSymbol As String, ByVal Period As Integer, _
            ByVal TickSize As Double, ByVal MinsOrTrades As Boolean)
        Sym = NewSymbol
        NumBars = 0
        History = Nothing
        Per = Period
        TickSz = TickSize
        MinsOrTrds = MinsOrTrades
        TradesInCurrBar = 0
        ShortSym = ParseShortSym(NewSymbol)
        AddedTicksToBarDtTm = Date.MinValue
    End Sub

    ''' <summary>
    ''' Caps History at SizeArray bars, storing the value as given. With 0, or any negative value
    ''' other than -1, AddBar never grows History past its first bar.
    ''' </summary>
    Public Sub New(ByVal NewSymbol As String, ByVal Period As Integer, _
            ByVal TickSize As Double, ByVal SizeArray As Integer)
        Sym = NewSymbol
        NumBars = 0
        History = Nothing
        Per = Period
        TickSz = TickSize
        MinsOrTrds = True
        TradesInCurrBar = 0
        ArraySize = SizeArray
        ShortSym = ParseShortSym(NewSymbol)
    End Sub

    ''' <summary>
    ''' The only overload that ignores a SizeArray of 0 or less, leaving History unbounded. It is
    ''' also the only one that primes the HoldTickBar field.
    ''' </summary>
    Public Sub New(ByVal NewSymbol As String, ByVal Period As Integer, _
            ByVal TickSize As Double, ByVal SizeArray As Integer, _
            ByVal MinsOrTrades As Boolean)
        Sym = NewSymbol
        NumBars = 0
        History = Nothing
        Per = Period
        TickSz = TickSize
        If SizeArray > 0 Then
            ArraySize = SizeArray
        End If
        MinsOrTrds = MinsOrTrades
        TradesInCurrBar = 0
        HoldTickBar.Open = 0.0
        HoldTickBar.Close = 0.0
        HoldTickBar.High = 0
        HoldTickBar.Low = 999999
        HoldTickBar.Volume = 0
        ShortSym = ParseShortSym(NewSymbol)
        AddedTicksToBarDtTm = Date.MinValue
    End Sub

    Public Sub Dispose()
    End Sub
    'Starting at Bar 0 for the very current bar that is being formed and
    'is unclosed.  -1 is most current closed bar.
    Public Function GetBar(ByVal RelBar As Integer) As GetBarResult
        Dim ResultStructure As GetBarResult
        ResultStructure.RelBar = RelBar
        If History IsNot Nothing Then
            ' Valid only from 0 down to -(NumBars - 1). With 5 bars, -4 reads History(4), while -5
            ' or any positive number is refused. A refused bar comes back zeroed with BarDtTm
            ' Date.MinValue.
            If (RelBar <= 0 And Math.Abs(RelBar) < NumBars) And NumBars > 0 Then
                ResultStructure.ValidBar = True
                ResultStructure.Bar = History(0 - RelBar)
            Else
                ResultStructure.ValidBar = False
                ResultStructure.Bar.BarDtTm = Date.MinValue
                ResultStructure.Bar.Open = 0
                ResultStructure.Bar.High = 0
                ResultStructure.Bar.Low = 0
                ResultStructure.Bar.Close = 0
                ResultStructure.Bar.Volume = 0
                ResultStructure.Bar.TotVol = 0
            End If
        Else
            ResultStructure.ValidBar = False
            ResultStructure.Bar.BarDtTm = Date.MinValue
            ResultStructure.Bar.Open = 0
            ResultStructure.Bar.High = 0
            ResultStructure.Bar.Low = 0
            ResultStructure.Bar.Close = 0
            ResultStructure.Bar.Volume = 0
            ResultStructure.Bar.TotVol = 0
        End If
        Return ResultStructure
    End Function

    ''' <summary>
    ''' Finds the bar whose BarDtTm equals InDtTm exactly by halving the index range over the
    ''' newest-first array. Any difference, even of seconds, is a miss.
    ''' </summary>
    Public Function GetBar(ByVal InDtTm As Date) As GetBarResult
        Dim FoundBar As Boolean = False
        Dim InChk As Integer
        Dim RunningChk As Date
        Dim ResultStructure As GetBarResult
        Dim UpperBound As Integer
        Dim BarNum As Integer
        Dim Range As Integer
        Dim TestBar As Integer
        Dim LowerBound As Integer
        Dim RunningDateDiff As Long
        Dim NextBarDateDiff As Long
        Dim NextBarNum As Integer
        Dim NextBar As Integer
        Dim NextBarRunningDateDiff As Long
        BarNum = -1
        If History IsNot Nothing Then
            UpperBound = UBound(History)
            LowerBound = 0
            ' Each pass checks both ends for a match, stops when the time lies outside them, and
            ' otherwise moves one end to the midpoint. Example with times 10:05 to 10:01 at
            ' indexes 0 to 4, seeking 10:02: midpoint 2 (10:03) is later, so LowerBound becomes 2.
            ' Then midpoint 3 (10:02) is not later, so UpperBound becomes 3, and the next pass
            ' matches it.
            Do Until FoundBar
                If InDtTm = History(LowerBound).BarDtTm Then
                    BarNum = LowerBound
                    FoundBar = True
                ElseIf History(UpperBound).BarDtTm = InDtTm Then
                    BarNum = UpperBound
                    FoundBar = True
                End If
                ' A time later than the bar at LowerBound or earlier than the bar at UpperBound
                ' cannot lie between them. The search ends there with BarNum still -1.
                If InDtTm > History(LowerBound).BarDtTm Or InDtTm < History(UpperBound).BarDtTm Then
                    FoundBar = True
                End If
                If NOT FoundBar Then
                    Range = UpperBound - LowerBound + 1
                    ' Once the ends are at most two bars apart and neither matched, the time falls
                    ' between bars and the search ends without a match.
                    If Range > 2 Then
                        TestBar = Int(Range / 2) + LowerBound
                        ' A time at or after the midpoint lies at that index or a newer, lower
                        ' one, so the older end moves in.
                        If InDtTm >= History(TestBar).BarDtTm Then
                            UpperBound = TestBar
                        Else
                            LowerBound = TestBar
                        End If
                    Else
                        FoundBar = True
                    End If
                End If
            Loop
        End If
        If BarNum > -1 Then
            ResultStructure.Bar = History(BarNum)
            ResultStructure.ValidBar = True
            ResultStructure.RelBar = 0 - BarNum
        Else
            ResultStructure.ValidBar = False
            ' A miss reports RelBar 1, which no stored bar can have.
            ResultStructure.RelBar = 1
        End If
        Return ResultStructure
    End Function

    ''' <summary>
    ''' Returns the oldest and newest bars dated on InDate's calendar day using two halving searches
    ''' over the newest-first array. The first search looks for the day's bar whose older neighbour
    ''' lies on another day; the second looks for the one whose newer neighbour does.
    ''' </summary>
    Public Function GetFirstLastBar(ByVal InDate As Date) As FirstLastResult
        Dim FoundBar As Boolean = False
        Dim InChk As Integer
        Dim RunningChk As Date
        Dim UpperBound As Integer
        Dim BarNum As Integer
        Dim Range As Integer
        Dim TestBar As Integer
        Dim LowerBound As Integer
        Dim RunningDateDiff As Long
        Dim NextBarDateDiff As Long
        Dim NextBarNum As Integer
        Dim NextBar As Integer
        Dim NextBarRunningDateDiff As Long
        Dim CheckBar As Date
        Dim FirstBar As Integer
        Dim LastBar As Integer
        Dim ResultStructure As FirstLastResult
        BarNum = -1
        LastBar = -1
        FirstBar = -1
        ' InDate is cut to midnight and CheckBar set to 11:59:59 PM, bracketing the day. Both go
        ' through ToShortDateString and CDate, and days are compared as short-date text, so this
        ' relies on the current culture reading back its own format.
        InDate = CDate(InDate.ToShortDateString)
        CheckBar = CDate(InDate.ToShortDateString & " 11:59:59 PM")
        If History IsNot Nothing Then
            UpperBound = UBound(History)
            LowerBound = 0
            Do Until FoundBar
                ' A bar of the day at the older end is the day's first bar when it is the oldest
                ' stored bar or the bar behind it has a different date.
                If InDate.ToShortDateString = History(UpperBound).BarDtTm.ToShortDateString Then
                    If UpperBound = UBound(History) Then
                        FirstBar = UpperBound
                        FoundBar = True
                    ElseIf History(UpperBound).BarDtTm.ToShortDateString <> History(UpperBound + 1).BarDtTm.ToShortDateString Then
                        FirstBar = UpperBound
                        FoundBar = True
                    End If
                End If
                If InDate.ToShortDateString = History(LowerBound).BarDtTm.ToShortDateString Then
                    If LowerBound = UBound(History) Then
                        FirstBar = UpperBound
                        FoundBar = True
                    ElseIf History(LowerBound).BarDtTm.ToShortDateString <> History(LowerBound + 1).BarDtTm.ToShortDateString Then
                        FirstBar = LowerBound
                        FoundBar = True
                    End If
                End If
                ' If the bar at LowerBound ends before the day's midnight, or the bar at
                ' UpperBound lies after the day's end, no bar in between can be on that day.
                If InDate > History(LowerBound).BarDtTm Then
                    FoundBar = True
                End If
                If CheckBar < History(UpperBound).BarDtTm Then
                    FoundBar = True
                End If
                If Not FoundBar Then
                    Range = UpperBound - LowerBound + 1
                    If Range > 2 Then
                        TestBar = Int(Range / 2) + LowerBound
                        ' If the midpoint is before midnight, the day's bars are newer, so the
                        ' older end moves to it. Otherwise the newer end moves to it, which keeps
                        ' walking toward the oldest bar of the day.
                        If InDate > History(TestBar).BarDtTm Then
                            UpperBound = TestBar
                        Else
                            LowerBound = TestBar
                        End If
                    Else
                        FoundBar = True
                    End If
                End If
            Loop
        End If
        'Now look for the last Bar on the given day
        If History IsNot Nothing Then
            UpperBound = UBound(History)
            LowerBound = 0
            FoundBar = False
            Do Until FoundBar
                ' The second search mirrors the first: a bar of the day is the day's last when it
                ' is bar 0 or the next newer bar has a different date.
                If InDate.ToShortDateString = History(UpperBound).BarDtTm.ToShortDateString Then
                    If UpperBound = 0 Then
                        LastBar = UpperBound
                        FoundBar = True
                    ElseIf History(UpperBound).BarDtTm.ToShortDateString <> History(UpperBound - 1).BarDtTm.ToShortDateString Then
                        LastBar = UpperBound
                        FoundBar = True
                    End If
                End If
                If InDate.ToShortDateString = History(LowerBound).BarDtTm.ToShortDateString Then
                    If LowerBound = 0 Then
                        LastBar = LowerBound
                        FoundBar = True
                    ElseIf History(LowerBound).BarDtTm.ToShortDateString <> History(LowerBound - 1).BarDtTm.ToShortDateString Then
                        LastBar = LowerBound
                        FoundBar = True
                    End If
                End If
                If InDate > History(LowerBound).BarDtTm Then
                    FoundBar = True
                End If
                If CheckBar < History(UpperBound).BarDtTm Then
                    FoundBar = True
                End If
                If Not FoundBar Then
                    Range = UpperBound - LowerBound + 1
                    If Range > 2 Then
                        TestBar = Int(Range / 2) + LowerBound
                        ' If the midpoint is before the day's end, the last bar of the day is at
                        ' or newer than it, so the older end moves there. A midpoint past the
                        ' day's end moves the newer end instead.
                        If CheckBar > History(TestBar).BarDtTm Then
                            UpperBound = TestBar
                        Else
                            LowerBound = TestBar
                        End If
                    Else
                        FoundBar = True
                    End If
                End If
            Loop
        End If
        ' Both searches must succeed. The indexes are negated into relative numbers, so indexes 6
        ' and 4 become FirstBar -6 and LastBar -4.
        If LastBar > -1 And FirstBar > -1 Then
            ResultStructure.ValidDate = True
            ResultStructure.LastBar = 0 - LastBar
            ResultStructure.FirstBar = 0 - FirstBar
        Else
            ResultStructure.ValidDate = False
            ResultStructure.LastBar = -1
            ResultStructure.FirstBar = -1
        End If
        Return ResultStructure
    End Function

    ''' <summary>
    ''' Looks for a bar by day difference first and by minute difference second, returning the same
    ''' shape as GetBar(Date).
    ''' </summary>
    Public Function GetWeeklyBar(ByVal InDtTm As Date) As GetBarResult
        Dim FoundBar As Boolean = False
        Dim InChk As Integer
        Dim RunningChk As Date
        Dim ResultStructure As GetBarResult
        Dim UpperBound As Integer
        Dim BarNum As Integer
        Dim Range As Integer
        Dim TestBar As Integer
        Dim LowerBound As Integer
        Dim RunningDateDiff As Long
        Dim NextBarDateDiff As Long
        Dim NextBarNum As Integer
        Dim NextBar As Integer
        Dim NextBarRunningDateDiff As Long
        Dim DayDiff As Integer
        Dim NextBarNumInWeek, BarNumInWeek As Integer
        Dim PrevBar As Integer
        Dim RangeDateDiff As Long
        Dim LowerBoundDateDiff As Long
        Dim UpperBoundDateDiff As Long
        Dim DividerIdx As Integer = -1
        BarNum = -1
        If History IsNot Nothing Then
            UpperBound = UBound(History)
            LowerBound = 0
            ' Linear pass over every bar except the last. Each bar with a day difference of 0 from
            ' InDtTm overwrites BarNum, so the highest such index, the oldest, is kept. A hit here
            ' skips the search below.
            For i As Integer = 0 To UpperBound - 1
                DayDiff = DateDiff(DateInterval.Day, InDtTm, History(i).BarDtTm)
                If DayDiff = 0 Then
                    FoundBar = True
                    BarNum = i
                End If
            Next
            ' Runs only when the day pass found nothing. It is a halving search like GetBar(Date),
            ' but a bar counts as a match when its minute difference from InDtTm is 0.
            Do Until FoundBar
                LowerBoundDateDiff = DateDiff(DateInterval.Minute, InDtTm, History(LowerBound).BarDtTm)
                If LowerBoundDateDiff = 0 Then
                    BarNum = LowerBound
                    FoundBar = True
                Else
                    UpperBoundDateDiff = DateDiff(DateInterval.Minute, History(UpperBound).BarDtTm, InDtTm)
                    If UpperBoundDateDiff = 0 Then
                        BarNum = UpperBound
                        FoundBar = True
                    End If
                End If
                If Not FoundBar Then
                    Range = UpperBound - LowerBound + 1
                    If Range > 2 Then
                        TestBar = Int(Range / 2) + LowerBound
                        RangeDateDiff = DateDiff(DateInterval.Minute, History(TestBar).BarDtTm, InDtTm)
                        ' A minute difference of 0 or more from the midpoint to InDtTm means the
                        ' target is at that index or newer. Unlike GetBar(Date), there is no early
                        ' stop for times outside the stored range; the search just narrows to two
                        ' bars.
                        If RangeDateDiff >= 0 Then
                            UpperBound = TestBar
                        Else
                            LowerBound = TestBar
                        End If
                    Else
                        FoundBar = True
                    End If
                End If
            Loop
        End If
        If BarNum > -1 Then
            ResultStructure.Bar = History(BarNum)
            ResultStructure.ValidBar = True
            ResultStructure.RelBar = 0 - BarNum
        Else
            ResultStructure.ValidBar = False
            ResultStructure.RelBar = 1
        End If
        Return ResultStructure
    End Function

    ''' <summary>
    ''' Replaces the bar at relative number BarNum, valid from 0 down to -(BarCount - 1), and
    ''' returns False otherwise. No event is raised and History is not re-sorted, so the date
    ''' lookups depend on the new bar keeping its slot's time order.
    ''' </summary>
    Public Function SetBar(ByVal BarNum As Integer, ByVal Bar As Bar) As Boolean
        Dim Result As Boolean = False
        If (History IsNot Nothing) AndAlso BarNum <= 0 AndAlso (Math.Abs(BarNum) < BarCount) Then
            Result = True
            History(0 - BarNum) = Bar
        End If
        Return Result
    End Function
    'This is used to set History as well as to add an out of order bar into History
    Public Function AddBar(ByVal InBar As Bar, ByVal OverLayExistingBar As Boolean) As Boolean
        Dim NextBar As Integer
        Dim i As Integer
        Dim LastBar As Integer
        Dim CheckDtTm As Date
        Dim RunningDateDiff As Long
        Dim Idx As Integer = -1
        Dim Added As Boolean = False
        Dim AddEvntArgs As System.EventArgs
        Dim PrevBar As Bar
        'Normalize the inbar Date,Hr,Min but not sec.
        If MinsOrTrades Then
            ' Seconds round to the nearest minute: 10:04:29 becomes 10:04:00 and 10:04:30 becomes
            ' 10:05:00. This applies only to time-based bars, so trade-count bars keep their exact
            ' times.
            If InBar.BarDtTm.Second > 0 Then
                If InBar.BarDtTm.Second < 30 Then
                    InBar.BarDtTm = InBar.BarDtTm.AddSeconds(0 - InBar.BarDtTm.Second)
                Else
                    InBar.BarDtTm = InBar.BarDtTm.AddSeconds(60 - InBar.BarDtTm.Second)
                End If
            End If
        End If
        ' The first bar creates a one-element History and raises no BarEvent, since nothing lies
        ' behind it.
        If History Is Nothing Then
            ReDim History(0)
            History(0) = InBar
            NumBars = 1
            Idx = 0
            Added = True
        Else
            ' Without OverLayExistingBar, a bar whose time is already stored is refused and AddBar
            ' returns False.
            If OverLayExistingBar Or Not GetBar(InBar.BarDtTm).ValidBar Then
                ' Walks from newest to oldest and stops at the first slot whose time matches,
                ' whose time is older than InBar, or which is the last one. Example: times 10:05,
                ' 10:03, 10:01 and InBar 10:02 stop at index 2, giving 10:05, 10:03, 10:02, 10:01
                ' with Idx 2.
                For i = 0 To UBound(History)
                    If History(i).BarDtTm = InBar.BarDtTm Then
                        'If this is the last bar and is just a tick event, raise
                        'New Tick Event
                        If i = 0 Then
                            If History(i).Open <> InBar.Open Or History(i).High <> InBar.High Or History(i).Low <> InBar.Low Or History(i).Close <> InBar.Close Or History(i).Volume <> InBar.Volume Then
                                RaiseEvent NewTick(InBar)
                            End If
                        End If
                        ' Replacing in place keeps NumBars unchanged and returns False, so no
                        ' BarEvent follows.
                        History(i) = InBar
                        Added = False
                        Exit For
                    ElseIf InBar.BarDtTm > History(i).BarDtTm Then
                        LastBar = UBound(History)
                        ' When History is already at ArraySize, LastBar stays at the top index.
                        ' The shift below then overwrites the oldest bar, which is lost.
                        If ArraySize = -1 Or NumBars < ArraySize Then
                            LastBar = LastBar + 1
                            ReDim Preserve History(LastBar)
                        End If
                        ' Shifts from the oldest end toward i, so each bar is copied before its
                        ' slot is overwritten.
                        For NextBar = LastBar - 1 To i Step -1
                            History(NextBar + 1) = History(NextBar)
                        Next
                        History(i) = InBar
                        Idx = i
                        Added = True
                        NumBars = LastBar + 1
                        Exit For
                    ElseIf (ArraySize = -1 Or NumBars < ArraySize) AndAlso (i = UBound(History)) Then
                        LastBar = UBound(History)
                        LastBar = LastBar + 1
                        ReDim Preserve History(LastBar)
                        i = i + 1
                        History(i) = InBar
                        Idx = i
                        Added = True
                        NumBars = LastBar + 1
                        Exit For
                    End If
                Next
            Else
                Added = False
            End If
        End If
        ' Only an insert with an older bar behind it raises BarEvent. A bar appended at the oldest
        ' end raises nothing.
        If Added AndAlso (NumBars > 1 AndAlso Idx + 1 < NumBars) Then
            RaiseEvent BarEvent(Symbol, Per, History(Idx), History(Idx + 1))
        End If
        Return Added
    End Function

    ''' <summary>
    ''' Puts InBar at index 0 without checking its time or ArraySize, so History grows by one on
    ''' every call and each older bar moves back one slot.
    ''' </summary>
    Public Function AddNextBar(ByVal InBar As Bar) As Boolean
        Dim PrevBar As Bar
        Dim AddEvntArgs As System.EventArgs
        If History Is Nothing Then
            ReDim History(0)
        Else
            Dim UpperBound As Integer = History.Length
            ReDim Preserve History(UpperBound)
            ' Copies from the top down, so no bar is overwritten before it has moved.
            For i As Integer = UpperBound To 1 Step -1
                History(i) = History(i - 1)
            Next
        End If
        History(0) = InBar
        NumBars = History.Length
        ' BarEvent pairs the new bar with the previous bar 0; the very first bar raises none.
        If NumBars > 1 Then
            RaiseEvent BarEvent(Symbol, Per, History(0), History(1))
        End If
        Return True 'indicates was added
    End Function

    ''' <summary>
    ''' Routes a trade to the routine for this kind of bar: Per below 1440 makes minute bars, and
    ''' 1440, 10080 and 43200 make daily, weekly and monthly bars. Any other Per of 1440 or more
    ''' matches no branch, so the trade is ignored and False returned. The routines themselves
    ''' always return True.
    ''' </summary>
    Public Function AddTick(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean
        Dim Result As Boolean = False
        If MinsOrTrds Then
            If Per < 1440 Then
                Result = AddTickForMinsBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
            ElseIf Per = 1440 Then
                Result = AddTickToDailyBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
            ElseIf Per = 10080 Then
                Result = AddTickToWeeklyBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
            ElseIf Per = 43200 Then
                Result = AddTickToMonthlyBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
            End If
        Else
            Result = AddTickForTickBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Same routing as the four-argument AddTick. Daily, weekly and monthly bars are bounded and
    ''' dated by TradeDate instead of the trade's own time. Minute and trade-count bars ignore
    ''' TradeDate.
    ''' </summary>
    Public Function AddTick(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long, ByVal TradeDate As Date) As Boolean
        Dim Result As Boolean = False
        If MinsOrTrds Then
            If Per < 1440 Then
                Result = AddTickForMinsBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
            ElseIf Per = 1440 Then
                Result = AddTickToDailyBar(TickDtTm, TickPrice, TickIncVol, TickTotVol, TradeDate)
            ElseIf Per = 10080 Then
                Result = AddTickToWeeklyBar(TickDtTm, TickPrice, TickIncVol, TickTotVol, TradeDate)
            ElseIf Per = 43200 Then
                Result = AddTickToMonthlyBar(TickDtTm, TickPrice, TickIncVol, TickTotVol, TradeDate)
            End If
        Else
            Result = AddTickForTickBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Builds minute bars from trades. The forming bar is stamped at the end of its interval, and
    ''' intervals are counted from midnight. A trade either extends bar 0 in place or opens the next
    ''' bar through AddBar.
    ''' </summary>
    Private Function AddTickForMinsBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean
        Dim NewBar As Boolean = True
        Dim AddedBar As Bar
        Dim Result As GetBarResult
        Dim BarDtTm As Date
        Dim CurrTickTmAsMins, CurrHr, CurrMin As Integer
        Dim NewBarDtTm As String, CurrBarDate As Date
        Dim NewBarDate As Date
        Dim DividerArrayIdx As Integer
        Dim NextBarDtTm As Date
        Dim TmpVolume As Integer
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            ' Set once, from the first trade that any tick routine sees.
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            Dim AccumTradeAsNewBar As Boolean = False
            'If there is a existance of a current bar, determine if
            'Tick is within its time parameters; If it is, update BoardBar
            'array to hold bar parameters.
            Result = GetBar(0)
            If Result.ValidBar Then
                AddedBar = Result.Bar
                If Per < 1440 Then
                    ' Bar 0 covers the Per minutes before its BarDtTm, up to but not including
                    ' BarDtTm. With Per 5 and bar 0 stamped 10:05, trades from 10:00:00 to
                    ' 10:04:59 extend it.
                    BarDtTm = DateAdd(DateInterval.Minute, 0 - Per, AddedBar.BarDtTm)
                    NextBarDtTm = AddedBar.BarDtTm
                Else
                    BarDtTm = AddedBar.BarDtTm
                    NextBarDtTm = DateAdd(DateInterval.Day, 1, BarDtTm)
                End If
                ' The bar is rebuilt in a fresh local: BarDtTm and Open carry over, High and Low
                ' widen to the trade, and any cached RSI or DMISmith value is dropped.
                If (TickDtTm >= BarDtTm) And (TickDtTm < NextBarDtTm) Then
                    HoldTickBar.BarDtTm = Result.Bar.BarDtTm
                    HoldTickBar.Open = Result.Bar.Open
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    TmpVolume = Result.Bar.Volume
                    ' Volume adds the trade's own volume, while TotVol takes the feed's running
                    ' total as given.
                    HoldTickBar.Volume = Result.Bar.Volume + TickIncVol
                    HoldTickBar.TotVol = TickTotVol
                    ' Written straight into History(0) rather than through AddBar, so no BarEvent
                    ' is raised. NewTick handlers run while _SyncObj is held.
                    History(0) = HoldTickBar
                    RaiseEvent NewTick(HoldTickBar)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            If AccumTradeAsNewBar Then
                ' A trade earlier than bar 0's start also lands here and fails this test. It is
                ' dropped without changing History, though LastTotVol still takes its total.
                If Not Result.ValidBar Or (Result.ValidBar And TickDtTm >= NextBarDtTm) Then
                    ' The bar's end time is the minutes since midnight rounded up to the next
                    ' multiple of Per. With Per 5, a trade at 10:07:30 gives 607 minutes; Int(607
                    ' / 5) + 1 = 122, and 122 × 5 = 610, so the bar is stamped 10:10. A trade at
                    ' exactly 10:05:00 also gives 10:10.
                    CurrTickTmAsMins = TickDtTm.Hour * 60 + TickDtTm.Minute
                    DividerArrayIdx = Int(CurrTickTmAsMins / Per) + 1
                    CurrTickTmAsMins = DividerArrayIdx * Per
                    CurrHr = Int(CurrTickTmAsMins / 60)
                    CurrMin = CurrTickTmAsMins - Int(CurrTickTmAsMins / 60) * 60
                    NewBarDtTm = TickDtTm.ToShortDateString & " " & CStr(CurrHr) & ":" & CurrMin.ToString("D2")
                    CurrBarDate = CDate(TickDtTm.ToShortDateString)
                    ' An interval ending at midnight is stamped 0:00 of the next day. For example,
                    ' Per 15 with a trade at 23:50 gives 1440 minutes.
                    If (CurrHr = 24) Then
                        CurrHr = 0
                        CurrBarDate = DateAdd(DateInterval.Day, 1, CurrBarDate)
                    End If
                    StartBarTotVol = LastTotVol
                    NewBarDtTm = CurrBarDate.ToShortDateString & " " & CStr(CurrHr) & ":" & CurrMin.ToString("D2")
                    ' The time is rebuilt from text through CDate, so it depends on the current
                    ' culture reading back its own short date.
                    HoldTickBar.BarDtTm = CDate(NewBarDtTm)
                    HoldTickBar.Open = TickPrice
                    HoldTickBar.High = TickPrice
                    HoldTickBar.Low = TickPrice
                    HoldTickBar.Close = TickPrice
                    AccumVol = TickIncVol
                    HoldTickBar.Volume = TickIncVol
                    HoldTickBar.TotVol = TickTotVol
                    ' Overlay mode replaces any bar already stamped with this end time. An insert
                    ' raises BarEvent with the previous bar as PrevBar.
                    AddBar(HoldTickBar, True)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    Dim DebugX As Integer = 1
                End If
            End If
            ' Updated for every trade, including dropped ones, so the next bar's StartBarTotVol is
            ' the total before its opening trade.
            LastTotVol = TickTotVol
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' Builds daily bars stamped at midnight of the trade's date. A trade extends bar 0 while it
    ''' falls within one day after bar 0's BarDtTm. Later trades open a new bar through AddBar, and
    ''' earlier ones are dropped.
    ''' </summary>
    Private Function AddTickToDailyBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean
        Dim NewBar As Boolean = True
        Dim Result As GetBarResult
        Dim BarDtTm As Date
        Dim CurrBarDate As Date
        Dim NewBarDate As Date
        Dim NextBarDtTm As Date
        Dim TmpVolume As Integer
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            Dim AccumTradeAsNewBar As Boolean = False
            'If there is a existance of a current bar, determine if
            'Tick is within its time parameters; If it is, update BoardBar
            'array to hold bar parameters.
            Result = GetBar(0)
            If Result.ValidBar Then
                BarDtTm = Result.Bar.BarDtTm
                NextBarDtTm = DateAdd(DateInterval.Day, 1, BarDtTm)
                If TickDtTm >= BarDtTm And TickDtTm < NextBarDtTm Then
                    HoldTickBar.BarDtTm = Result.Bar.BarDtTm
                    HoldTickBar.Open = Result.Bar.Open
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    TmpVolume = Result.Bar.Volume
                    ' Daily Volume takes the feed's running total rather than adding the trade's
                    ' volume, so it equals TotVol.
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    History(0) = HoldTickBar
                    RaiseEvent NewTick(HoldTickBar)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            If AccumTradeAsNewBar Then
                If Not Result.ValidBar Or (Result.ValidBar And TickDtTm >= NextBarDtTm) Then
                    CurrBarDate = CDate(TickDtTm.ToShortDateString)
                    StartBarTotVol = LastTotVol
                    ' The new bar opens at midnight of the trade's date, whatever time the first
                    ' trade came.
                    HoldTickBar.BarDtTm = CurrBarDate
                    HoldTickBar.Open = TickPrice
                    HoldTickBar.High = TickPrice
                    HoldTickBar.Low = TickPrice
                    HoldTickBar.Close = TickPrice
                    AccumVol = TickIncVol
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    AddBar(HoldTickBar, True)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    Dim DebugX As Integer = 1
                End If
            End If
            LastTotVol = TickTotVol
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' Same as the four-argument daily routine, but TradeDate decides which bar the trade joins and
    ''' dates a new bar. TickDtTm still advances TickTm.
    ''' </summary>
    Private Function AddTickToDailyBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long, ByVal TradeDate As Date) As Boolean
        Dim NewBar As Boolean = True
        Dim Result As GetBarResult
        Dim BarDtTm As Date
        Dim CurrBarDate As Date
        Dim NewBarDate As Date
        Dim NextBarDtTm As Date
        Dim TmpVolume As Integer
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            Dim AccumTradeAsNewBar As Boolean = False
            'If there is a existance of a current bar, determine if
            'Tick is within its time parameters; If it is, update BoardBar
            'array to hold bar parameters.
            Result = GetBar(0)
            If Result.ValidBar Then
                BarDtTm = Result.Bar.BarDtTm
                NextBarDtTm = DateAdd(DateInterval.Day, 1, BarDtTm)
                ' A TradeDate at any time on bar 0's day keeps the trade in bar 0, whatever
                ' TickDtTm says.
                If TradeDate >= BarDtTm And TradeDate < NextBarDtTm Then
                    HoldTickBar.BarDtTm = Result.Bar.BarDtTm
                    HoldTickBar.Open = Result.Bar.Open
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    TmpVolume = Result.Bar.Volume
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    History(0) = HoldTickBar
                    RaiseEvent NewTick(HoldTickBar)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            If AccumTradeAsNewBar Then
                If Not Result.ValidBar Or (Result.ValidBar And TradeDate >= NextBarDtTm) Then
                    CurrBarDate = CDate(TradeDate.ToShortDateString)
                    StartBarTotVol = LastTotVol
                    HoldTickBar.BarDtTm = CurrBarDate
                    HoldTickBar.Open = TickPrice
                    HoldTickBar.High = TickPrice
                    HoldTickBar.Low = TickPrice
                    HoldTickBar.Close = TickPrice
                    AccumVol = TickIncVol
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    AddBar(HoldTickBar, True)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    Dim DebugX As Integer = 1
                End If
            End If
            LastTotVol = TickTotVol
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' Builds seven-day bars. A new bar is stamped at midnight of its first trade's date, on
    ''' whatever weekday that is, and covers the next seven days. A bar opened on a Wednesday takes
    ''' trades until the following Wednesday's midnight.
    ''' </summary>
    Private Function AddTickToWeeklyBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean
        Dim NewBar As Boolean = True
        Dim Result As GetBarResult
        Dim BarDtTm As Date
        Dim CurrBarDate As Date
        Dim NewBarDate As Date
        Dim NextBarDtTm As Date
        Dim TmpVolume As Integer
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            Dim AccumTradeAsNewBar As Boolean = False
            'If there is a existance of a current bar, determine if
            'Tick is within its time parameters; If it is, update BoardBar
            'array to hold bar parameters.
            Result = GetBar(0)
            If Result.ValidBar Then
                BarDtTm = Result.Bar.BarDtTm
                NextBarDtTm = DateAdd(DateInterval.Day, 7, BarDtTm)
                If TickDtTm >= BarDtTm And TickDtTm < NextBarDtTm Then
                    HoldTickBar.BarDtTm = Result.Bar.BarDtTm
                    HoldTickBar.Open = Result.Bar.Open
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    TmpVolume = Result.Bar.Volume
                    ' Unlike daily bars, both Volume and TotVol grow by the trade's own volume.
                    ' They start from the feed total carried in when the bar opened.
                    HoldTickBar.Volume = Result.Bar.Volume + TickIncVol
                    HoldTickBar.TotVol = Result.Bar.TotVol + TickIncVol
                    History(0) = HoldTickBar
                    RaiseEvent NewTick(HoldTickBar)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            If AccumTradeAsNewBar Then
                If Not Result.ValidBar Or (Result.ValidBar And TickDtTm >= NextBarDtTm) Then
                    CurrBarDate = CDate(TickDtTm.ToShortDateString)
                    StartBarTotVol = LastTotVol
                    HoldTickBar.BarDtTm = CurrBarDate
                    HoldTickBar.Open = TickPrice
                    HoldTickBar.High = TickPrice
                    HoldTickBar.Low = TickPrice
                    HoldTickBar.Close = TickPrice
                    AccumVol = TickIncVol
                    ' An opening bar takes the feed's running total for both volumes, and the
                    ' trades that follow add to it.
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    AddBar(HoldTickBar, True)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    Dim DebugX As Integer = 1
                End If
            End If
            LastTotVol = TickTotVol
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' TradeDate version of the weekly routine: TradeDate decides membership in bar 0 and dates a
    ''' new bar.
    ''' </summary>
    Private Function AddTickToWeeklyBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long, ByVal TradeDate As Date) As Boolean
        Dim NewBar As Boolean = True
        Dim Result As GetBarResult
        Dim BarDtTm As Date
        Dim CurrBarDate As Date
        Dim NewBarDate As Date
        Dim NextBarDtTm As Date
        Dim TmpVolume As Integer
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            Dim AccumTradeAsNewBar As Boolean = False
            'If there is a existance of a current bar, determine if
            'Tick is within its time parameters; If it is, update BoardBar
            'array to hold bar parameters.
            Result = GetBar(0)
            If Result.ValidBar Then
                BarDtTm = Result.Bar.BarDtTm
                NextBarDtTm = DateAdd(DateInterval.Day, 7, BarDtTm)
                If TradeDate >= BarDtTm And TradeDate < NextBarDtTm Then
                    HoldTickBar.BarDtTm = Result.Bar.BarDtTm
                    HoldTickBar.Open = Result.Bar.Open
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    TmpVolume = Result.Bar.Volume
                    HoldTickBar.Volume = Result.Bar.Volume + TickIncVol
                    HoldTickBar.TotVol = Result.Bar.TotVol + TickIncVol
                    History(0) = HoldTickBar
                    RaiseEvent NewTick(HoldTickBar)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            If AccumTradeAsNewBar Then
                If Not Result.ValidBar Or (Result.ValidBar And TradeDate >= NextBarDtTm) Then
                    CurrBarDate = CDate(TradeDate.ToShortDateString)
                    StartBarTotVol = LastTotVol
                    HoldTickBar.BarDtTm = CurrBarDate
                    HoldTickBar.Open = TickPrice
                    HoldTickBar.High = TickPrice
                    HoldTickBar.Low = TickPrice
                    HoldTickBar.Close = TickPrice
                    AccumVol = TickIncVol
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    AddBar(HoldTickBar, True)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    Dim DebugX As Integer = 1
                End If
            End If
            LastTotVol = TickTotVol
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' Builds bars of one calendar month from the date of the first trade, using DateAdd by month
    ''' for the end. A bar opened on the 15th runs to the 15th of the next month, and one opened on
    ''' 31 January ends at the last day of February.
    ''' </summary>
    Private Function AddTickToMonthlyBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean
        Dim NewBar As Boolean = True
        Dim Result As GetBarResult
        Dim BarDtTm As Date
        Dim CurrBarDate As Date
        Dim NewBarDate As Date
        Dim NextBarDtTm As Date
        Dim TmpVolume As Integer
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            Dim AccumTradeAsNewBar As Boolean = False
            'If there is a existance of a current bar, determine if
            'Tick is within its time parameters; If it is, update BoardBar
            'array to hold bar parameters.
            Result = GetBar(0)
            If Result.ValidBar Then
                BarDtTm = Result.Bar.BarDtTm
                NextBarDtTm = DateAdd(DateInterval.Month, 1, BarDtTm)
                If TickDtTm >= BarDtTm And TickDtTm < NextBarDtTm Then
                    HoldTickBar.BarDtTm = Result.Bar.BarDtTm
                    HoldTickBar.Open = Result.Bar.Open
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    TmpVolume = Result.Bar.Volume
                    ' Volumes accumulate as in the weekly routine.
                    HoldTickBar.Volume = Result.Bar.Volume + TickIncVol
                    HoldTickBar.TotVol = Result.Bar.TotVol + TickIncVol
                    History(0) = HoldTickBar
                    RaiseEvent NewTick(HoldTickBar)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            If AccumTradeAsNewBar Then
                If Not Result.ValidBar Or (Result.ValidBar And TickDtTm >= NextBarDtTm) Then
                    CurrBarDate = CDate(TickDtTm.ToShortDateString)
                    StartBarTotVol = LastTotVol
                    HoldTickBar.BarDtTm = CurrBarDate
                    HoldTickBar.Open = TickPrice
                    HoldTickBar.High = TickPrice
                    HoldTickBar.Low = TickPrice
                    HoldTickBar.Close = TickPrice
                    AccumVol = TickIncVol
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    AddBar(HoldTickBar, True)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    Dim DebugX As Integer = 1
                End If
            End If
            LastTotVol = TickTotVol
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' TradeDate version of the monthly routine.
    ''' </summary>
    Private Function AddTickToMonthlyBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long, ByVal TradeDate As Date) As Boolean
        Dim NewBar As Boolean = True
        Dim Result As GetBarResult
        Dim BarDtTm As Date
        Dim CurrBarDate As Date
        Dim NewBarDate As Date
        Dim NextBarDtTm As Date
        Dim TmpVolume As Integer
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            Dim AccumTradeAsNewBar As Boolean = False
            'If there is a existance of a current bar, determine if
            'Tick is within its time parameters; If it is, update BoardBar
            'array to hold bar parameters.
            Result = GetBar(0)
            If Result.ValidBar Then
                BarDtTm = Result.Bar.BarDtTm
                NextBarDtTm = DateAdd(DateInterval.Month, 1, BarDtTm)
                If TradeDate >= BarDtTm And TradeDate < NextBarDtTm Then
                    HoldTickBar.BarDtTm = Result.Bar.BarDtTm
                    HoldTickBar.Open = Result.Bar.Open
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    TmpVolume = Result.Bar.Volume
                    HoldTickBar.Volume = Result.Bar.Volume + TickIncVol
                    HoldTickBar.TotVol = Result.Bar.TotVol + TickIncVol
                    History(0) = HoldTickBar
                    RaiseEvent NewTick(HoldTickBar)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            If AccumTradeAsNewBar Then
                If Not Result.ValidBar Or (Result.ValidBar And TradeDate >= NextBarDtTm) Then
                    CurrBarDate = CDate(TradeDate.ToShortDateString)
                    StartBarTotVol = LastTotVol
                    HoldTickBar.BarDtTm = CurrBarDate
                    HoldTickBar.Open = TickPrice
                    HoldTickBar.High = TickPrice
                    HoldTickBar.Low = TickPrice
                    HoldTickBar.Close = TickPrice
                    AccumVol = TickIncVol
                    HoldTickBar.Volume = TickTotVol
                    HoldTickBar.TotVol = TickTotVol
                    AddBar(HoldTickBar, True)
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                Else
                    Dim DebugX As Integer = 1
                End If
            End If
            LastTotVol = TickTotVol
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' Builds bars of Per trades each. While bar 0 holds fewer than Period trades, it takes the
    ''' trade; otherwise the trade opens a new bar through AddNextBar. With Period 3, trades one to
    ''' three share a bar and the fourth starts the next.
    ''' </summary>
    Private Function AddTickForTickBar(ByVal TickDtTm As Date, ByVal TickPrice As Double, _
            ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean
        Dim NewBar As Boolean = True
        Dim Result As GetBarResult
        Dim AccumTradeAsNewBar As Boolean
        Dim HoldTickBar As Bar
        'To avoid duplicate bars, lock the main routines if two ticks come in
        'simultaneoulsy, which happens often at the close and at the open
        SyncLock _SyncObj
            If earliestTickTime = Date.MaxValue Then
                earliestTickTime = TickDtTm
            End If
            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If
            AccumTradeAsNewBar = False
            Result = GetBar(0)
            If Result.ValidBar Then
                ' After construction the count is 0. So with bars already loaded, the first trades
                ' join the loaded bar 0 until the count reaches Period.
                If TradesInCurrBar < Period Then
                    ' Copies the whole bar, so BarDtTm and Open stay from its first trade. The
                    ' cached indicators are dropped, since this trade changes the bar.
                    HoldTickBar = Result.Bar
                    HoldTickBar.RSICache = 0
                    HoldTickBar.DMISmithCache = 0
                    If TickPrice > Result.Bar.High Then
                        HoldTickBar.High = TickPrice
                    Else
                        HoldTickBar.High = Result.Bar.High
                    End If
                    If TickPrice < Result.Bar.Low Then
                        HoldTickBar.Low = TickPrice
                    Else
                        HoldTickBar.Low = Result.Bar.Low
                    End If
                    HoldTickBar.Close = TickPrice
                    HoldTickBar.Volume = Result.Bar.Volume + TickIncVol
                    ' TotVol is replaced by the feed total, while Volume adds the trade's own
                    ' volume.
                    HoldTickBar.TotVol = TickTotVol
                    LastTotVol = TickTotVol
                    History(0) = HoldTickBar
                    AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                    RaiseEvent NewTick(HoldTickBar)
                    TradesInCurrBar = TradesInCurrBar + 1
                Else
                    AccumTradeAsNewBar = True
                End If
            Else
                AccumTradeAsNewBar = True
            End If
            ' The new bar carries the trade's exact time and goes through AddNextBar, which grows
            ' History without regard to ArraySize and raises BarEvent.
            If AccumTradeAsNewBar Then
                HoldTickBar.BarDtTm = TickDtTm
                HoldTickBar.Open = TickPrice
                HoldTickBar.High = TickPrice
                HoldTickBar.Low = TickPrice
                HoldTickBar.Close = TickPrice
                HoldTickBar.Volume = TickIncVol
                HoldTickBar.TotVol = TickTotVol
                AddNextBar(HoldTickBar)
                AddedTicksToBarDtTm = HoldTickBar.BarDtTm
                ' Counts the opening trade, so the bar takes Period - 1 more.
                TradesInCurrBar = 1
            End If
        End SyncLock
        Return NewBar
    End Function

    ''' <summary>
    ''' Drops bar 0 and makes the newest closed bar current. Refuses when one bar or none remain.
    ''' The array shrinks with NumBars, so no stale copy of the oldest bar is left behind it.
    ''' </summary>
    Public Function RemoveCurrentBar() As Boolean
        Dim Idx As Integer
        Dim ReturnResult As Boolean = True
        If History IsNot Nothing Then
            If NumBars > 1 Then
                ' Shifts every bar one slot newer. No event is raised, and cached indicator values
                ' move along with their bars.
                For Idx = 0 To UBound(History) - 1
                    History(Idx) = History(Idx + 1)
                Next
                NumBars = NumBars - 1
                ReDim Preserve History(NumBars - 1)
            Else
                ReturnResult = False
            End If
        Else
            ReturnResult = False
        End If
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Upper-cases and trims the symbol, drops up to two trailing digits, then drops one more
    ''' character. Each step runs only while more than one character is left. "ABC12" becomes
    ''' "ABC1", "ABC", then "AB"; "AB" becomes "A"; a one-character symbol is kept.
    ''' </summary>
    Private Function ParseShortSym(FullSymbol As String) As String
        FullSymbol = Trim(FullSymbol.ToUpper)
        If FullSymbol.Length > 1 Then
            If FullSymbol.Substring(FullSymbol.Length - 1, 1) >= "0" And _
                    FullSymbol.Substring(FullSymbol.Length - 1, 1) <= "9" Then
                FullSymbol = FullSymbol.Substring(0, FullSymbol.Length - 1)
            End If
        End If
        If FullSymbol.Length > 1 Then
            If FullSymbol.Substring(FullSymbol.Length - 1, 1) >= "0" And _
                    FullSymbol.Substring(FullSymbol.Length - 1, 1) <= "9" Then
                FullSymbol = FullSymbol.Substring(0, FullSymbol.Length - 1)
            End If
        End If
        If FullSymbol.Length > 1 Then
            FullSymbol = FullSymbol.Substring(0, FullSymbol.Length - 1)
        End If
        Return FullSymbol.Trim
    End Function

    ''' <summary>
    ''' Simple average of one field over Period bars, from UpThruBar back to Period - 1 bars older.
    ''' </summary>
    Public Function CalcSMA(ByVal OHLCV As Short, ByVal UpThruBar As Integer, _
            ByVal Period As Integer) As CalcResult
        Dim InErr As Boolean = False
        Dim Count As Integer
        Dim InParmErr As Boolean = False
        Dim SMA As CalcResult
        Dim CurrPx As Double
        ' A positive UpThruBar or a bad field is a caller error (SMA_RC_INVPARMS), and too few
        ' bars is SMA_RC_UNABLE. SMA_RC_UNABLE wins when both apply.
        If UpThruBar > 0 Then
            InParmErr = True
        End If
        If UpThruBar < 0 - (NumBars - 1) Then
            InErr = True
        End If
        ' Every bar of the window must exist. With 20 bars, UpThruBar -5 and Period 15 just fit,
        ' using indexes 5 to 19.
        If NumBars < (0 - UpThruBar + Period) Then
            InErr = True
        End If
        If (OHLCV < LA_OPEN) Or (OHLCV > LA_PIVOT) Then
            InParmErr = True
        End If
        If Not InParmErr And Not InErr Then
            Dim Total As Double = 0
            Dim NonZeroCount As Integer = 0
            'The bar at UpThruBar itself is included in the average
            For Count = 0 - UpThruBar To (0 - UpThruBar + Period - 1)
                If OHLCV = LA_OPEN Then
                    CurrPx = History(Count).Open
                ElseIf OHLCV = LA_HIGH Then
                    CurrPx = History(Count).High
                ElseIf OHLCV = LA_LOW Then
                    CurrPx = History(Count).Low
                ElseIf OHLCV = LA_CLOSE Then
                    CurrPx = History(Count).Close
                ElseIf OHLCV = LA_VOLUME Then
                    CurrPx = History(Count).Volume
                ElseIf OHLCV = LA_PIVOT Then
                    CurrPx = (History(Count).High + History(Count).Low + _
                        History(Count).Close) / 3
                End If
                ' For volume only, a negative value is left out of both the total and the count,
                ' while zeros still count. That is the only way the count can fall short of Period
                ' and give SMA_RC_INCOMPLT.
                If OHLCV = LA_VOLUME Then
                    If CurrPx >= 0 Then
                        Total = Total + CurrPx
                        NonZeroCount = NonZeroCount + 1
                    End If
                Else
                    Total = Total + CurrPx
                    NonZeroCount = NonZeroCount + 1
                End If
            Next
            If NonZeroCount > 0 Then
                SMA.Value = Total / NonZeroCount
                If NonZeroCount = Period Then
                    SMA.RC = SMA_RC_GOOD
                Else
                    SMA.RC = SMA_RC_INCOMPLT
                End If
            Else
                ' Reached when Period is 0 or less, or when every volume in the window was
                ' negative.
                InErr = True
                SMA.RC = SMA_RC_UNABLE
                SMA.Value = 0
            End If
        Else
            SMA.Value = 0
            If InErr Then
                SMA.RC = SMA_RC_UNABLE
            Else
                SMA.RC = SMA_RC_INVPARMS
            End If
        End If
        Return SMA
    End Function

    ''' <summary>
    ''' Money flow: the volume-weighted average of each bar's close position within its range, over
    ''' Periods bars from UpThruBar back.
    ''' </summary>
    Public Function CalcCMF(ByVal UpThruBar As Integer, ByVal Periods As Integer) As CalcResult
        Dim IsError As Boolean
        Dim CMF As CalcResult
        Dim Poll As Integer
        Dim Result As CalcResult
        Dim MoneyFlowVolume As Double = 0
        Dim CashFlowMultiplier As Double = 0
        Dim CMFValue As Double = 0
        Dim CashFlowVolume As Double = 0
        Dim CMFPeriod As Double = 0
        Dim Denom As Double = 0

        IsError = False
        If UpThruBar > 0 Then
            IsError = True
        End If
        CMFPeriod = 0 - UpThruBar + Periods
        ' Requires one bar more than the window reads. With 22 bars and UpThruBar 0, Periods 20
        ' passes and 21 fails. A failure returns -1 with SMA_RC_INVPARMS.
        If CMFPeriod >= BarCount - 1 Then
            IsError = True
        End If
        If IsError = False Then

            ' Counts with the class field i.
            For i = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                ' Position of the close within the bar's range, from -1 at the low to +1 at the
                ' high. Example: High 10, Low 8 and Close 9.5 give (1.5 - 0.5) / 2 = 0.5. A bar
                ' whose high equals its low has no position in its range and gives 0.
                If History(i).High = History(i).Low Then
                    CashFlowMultiplier = 0
                Else
                    CashFlowMultiplier = ((History(i).Close - History(i).Low) - _
                                        (History(i).High - History(i).Close)) / (History(i).High - History(i).Low)
                End If
                MoneyFlowVolume = CashFlowMultiplier * History(i).Volume
                CashFlowVolume = CashFlowVolume + MoneyFlowVolume
                Denom = Denom + History(i).Volume
            Next i
            ' A window with no volume gives 0 rather than a division by zero.
            If Denom = 0 Then
                CMFValue = 0
            Else
                CMFValue = CashFlowVolume / Denom
            End If

            ' The value lies from -1 to 1. It is exactly -1 only when every bar with volume closed
            ' on its low with a nonzero range, and that case is flagged SMA_RC_INCOMPLT.
            If CMFValue > -1 Then
                CMF.RC = SMA_RC_GOOD
                CMF.Value = CMFValue
            Else
                CMF.RC = SMA_RC_INCOMPLT
                CMF.Value = CMFValue
            End If
        Else
            CMF.Value = -1
            CMF.RC = SMA_RC_INVPARMS        'Not Enough Bars

        End If
        Return CMF

    End Function

    ''' <summary>
    ''' Lower band: the mean close over Periods bars minus NumofDevs population standard deviations.
    ''' With closes 1, 2 and 3, the mean is 2 and the deviation is √(2/3) ≈ 0.816, so two deviations
    ''' give 0.367.
    ''' </summary>
    Public Function CalcBBLower(ByVal UpThruBar As Integer, _
            ByVal Periods As Integer, ByVal NumofDevs As Single) As CalcResult
        Dim BBValue As Double
        Dim InErr As Boolean
        Dim Count As Integer
        Dim BBLower As CalcResult
        Dim TotalBandSize As Double = 0
        Dim BollingerBandAverage As Double
        'The Bollinger Band average includes the bar at UpThruBar
        InErr = False
        If UpThruBar > 0 Then
            InErr = True
        End If
        ' Same window rule as CalcCMF: the window must end at least one bar short of the oldest.
        ' Any failure here gives SMA_RC_UNABLE with -1.
        If 0 - UpThruBar + Periods >= BarCount - 1 Then
            InErr = True
        End If
        If InErr = False Then
            For Count = (0 - UpThruBar) To (0 - UpThruBar + Periods - 1)
                TotalBandSize = TotalBandSize + History(Count).Close
            Next Count
            BollingerBandAverage = (TotalBandSize / Periods)
            TotalBandSize = 0

            For Count = (0 - UpThruBar) To (0 - UpThruBar + Periods - 1)
                TotalBandSize = TotalBandSize + ((History(Count).Close - BollingerBandAverage) ^ 2)
            Next Count
            BBValue = BollingerBandAverage - (NumofDevs * Math.Sqrt(TotalBandSize / Periods))
            ' Only a band at -1 or below is flagged SMA_RC_INCOMPLT; the value is returned either
            ' way.
            If BBValue > -1 Then
                BBLower.RC = SMA_RC_GOOD
                BBLower.Value = BBValue
            Else
                BBLower.RC = SMA_RC_INCOMPLT
                BBLower.Value = BBValue
            End If
        Else
            BBLower.Value = -1
            If InErr Then
                BBLower.RC = SMA_RC_UNABLE
            Else
                BBLower.RC = SMA_RC_INVPARMS
            End If
        End If
        Return BBLower
    End Function

    ''' <summary>
    ''' Upper band, the mirror of CalcBBLower: the same closes 1, 2 and 3 with two deviations give 2
    ''' + 1.633 = 3.633.
    ''' </summary>
    Public Function CalcBBUpper(ByVal UpThruBar As Integer, _
            ByVal Periods As Integer, ByVal NumofDevs As Single) As CalcResult
        Dim BBValue As Double
        Dim InErr As Boolean
        Dim Count As Integer
        Dim BBUpper As CalcResult
        Dim TotalBandSize As Double = 0
        Dim BollingerBandAverage As Double
        'The Bollinger Band average includes the bar at UpThruBar
        InErr = False
        If UpThruBar > 0 Then
            InErr = True
        End If
        If 0 - UpThruBar + Periods >= BarCount - 1 Then
            InErr = True
        End If
        If InErr = False Then
            For Count = (0 - UpThruBar) To (0 - UpThruBar + Periods - 1)
                TotalBandSize = TotalBandSize + History(Count).Close
            Next Count
            BollingerBandAverage = (TotalBandSize / Periods)
            TotalBandSize = 0

            For Count = (0 - UpThruBar) To (0 - UpThruBar + Periods - 1)
                TotalBandSize = TotalBandSize + ((History(Count).Close - BollingerBandAverage) ^ 2)
            Next Count
            BBValue = BollingerBandAverage + (NumofDevs * Math.Sqrt(TotalBandSize / Periods))
            If BBValue > -1 Then
                BBUpper.RC = SMA_RC_GOOD
                BBUpper.Value = BBValue
            Else
                BBUpper.RC = SMA_RC_INCOMPLT
                BBUpper.Value = BBValue
            End If
        Else
            BBUpper.Value = -1
            If InErr Then
                BBUpper.RC = SMA_RC_UNABLE
            Else
                BBUpper.RC = SMA_RC_INVPARMS
            End If
        End If
        Return BBUpper
    End Function

    ''' <summary>
    ''' Parabolic SAR at UpThruBar. It is replayed from the oldest usable bar forward on every call,
    ''' so the cost grows with BarCount. State passes between steps through the ByRef arguments of
    ''' InnerSARCalc.
    ''' </summary>
    Public Function CalcSAR(ByVal UpThruBar As Integer, _
            ByVal AccFact As Double, ByVal AccLimit As Double) As CalcResult
        Dim BarIdx As Integer
        Dim SarStop As CalcResult
        Dim SarStopValue As Double = 0
        Dim InParmErr As Boolean
        ' Starting acceleration. It is passed ByRef as InnerSARCalc's AF, so it carries the
        ' growing factor; a reversal resets it to AccFact.
        Dim InitAcceFact As Double = 0.02
        Dim ImagineBar As Integer
        Dim PrevSAR As Double = 0
        Dim CurrSAR As Double
        Dim StartDown As Boolean = False
        Dim StartUp As Boolean = False
        Dim InDownTrend As Boolean = False
        Dim InUpTrend As Boolean = False
        Dim SwitchOver As Short = 0
        Dim UDInd As String = ""
        Dim HighHigh As Double = 0
        Dim LowLow As Double = 999999
        Dim NewExtreme As Boolean
        Dim CountInTrend As Integer
        Dim AF As Double
        InParmErr = False
        ' InnerSARCalc reads two bars older than Idx, so the replay starts at BarCount - 3 and
        ' UpThruBar must lie within that span.
        If Math.Abs(UpThruBar) < BarCount - 2 Then
            'Since Bar is reverse ordered 0 = latest bar, start from the oldest bars
            For BarIdx = (BarCount - 3) To 0 - UpThruBar Step -1
                SarStopValue = InnerSARCalc(BarIdx, InitAcceFact, CurrSAR, PrevSAR, _
                                StartDown, StartUp, InDownTrend, InUpTrend, SwitchOver, _
                                UDInd, NewExtreme, CountInTrend, HighHigh, LowLow, AccFact, AccLimit)
            Next BarIdx
            ' Until a trend has started (UDInd still empty) the value is 0, not a SAR.
            If SarStopValue > -1 And UDInd <> "" Then
                SarStop.RC = SMA_RC_GOOD
                SarStop.Value = SarStopValue
            Else
                SarStop.RC = SMA_RC_INCOMPLT
                SarStop.Value = SarStopValue
            End If
        Else
            SarStop.Value = -1
            SarStop.RC = SMA_RC_UNABLE
        End If
        Return SarStop
    End Function

    ''' <summary>
    ''' One replay step of the SAR for bar Idx, reading bars Idx, Idx + 1 and Idx + 2, so Idx must
    ''' be at most BarCount - 3. Trend, extremes, acceleration and the last SAR live in the ByRef
    ''' arguments. They must be carried unchanged from the previous call, made on the next older
    ''' bar.
    ''' </summary>
    Public Function InnerSARCalc(ByVal Idx As Integer, ByRef AF As Double, ByRef CurrSAR As Double, _
            ByRef PrevSAR As Double, ByRef StartDown As Boolean, _
            ByRef StartUp As Boolean, ByRef InDownTrend As Boolean, ByRef InUpTrend As Boolean, _
            ByRef SwitchOver As Short, ByRef UDInd As String, _
            ByRef NewExtreme As Boolean, ByRef CountInTrend As Integer, ByRef HighHigh As Double, ByRef LowLow As Double, _
            ByVal AccFact As Double, ByVal AccLimit As Double)
        NewExtreme = False
        ' PrevSAR takes the value left by the previous step before anything moves CurrSAR.
        PrevSAR = CurrSAR
        ' SwitchOver is first taken from StartUp (-1, into an up trend) or StartDown (1, into a
        ' down trend). The trend blocks below may overwrite it before it is acted on.
        If StartUp Then
            SwitchOver = -1
        End If
        If StartDown Then
            SwitchOver = 1
        End If
        ' Before any trend, the first bar whose high and low both exceed the older bar's sets
        ' StartUp, and both below sets StartDown. Neither flag is cleared later, so this test runs
        ' only until one is set, and the trend begins on the next call.
        If Not StartUp And Not StartDown Then
            If Not InDownTrend And Not InUpTrend Then
                If History(Idx).High > History(Idx + 1).High And _
                        History(Idx).Low > History(Idx + 1).Low Then
                    StartUp = True
                End If
                If History(Idx).High < History(Idx + 1).High And _
                        History(Idx).Low < History(Idx + 1).Low Then
                    StartDown = True
                End If
            End If
        End If
        If InUpTrend Then
            'UpTrend found, calculate using Idx items 2 bars ago
            If History(Idx + 1).High > HighHigh Then
                HighHigh = History(Idx + 1).High
                NewExtreme = True
            End If
            If NewExtreme Then
                If CountInTrend > 0 Then
                    If Math.Round(AF, 2) < AccLimit Then
                        AF = AF + AccFact
                    End If
                End If
            End If
            ' The SAR moves toward the extreme by AF of the gap: PrevSAR 100, HighHigh 110 and AF
            ' 0.02 give 100.2.
            CurrSAR = PrevSAR + (AF * (HighHigh - PrevSAR))
            Dim CurrLow As Double = Math.Min(History(Idx + 2).Low, History(Idx + 1).Low)
            ' In an up trend the SAR may not rise above the lower low of the two older bars.
            If CurrSAR > CurrLow Then
                CurrSAR = CurrLow
            End If
            ' A SAR still under this bar's low keeps the trend. Touching or crossing the low sets
            ' SwitchOver 1 to turn down, with AF reset to AccFact.
            If CurrSAR < History(Idx).Low Then
                SwitchOver = 0
            Else
                SwitchOver = 1
                AF = AccFact
                LowLow = History(Idx + 1).Low
                CurrSAR = History(Idx + 1).High
            End If
            CountInTrend = CountInTrend + 1
        End If
        If InDownTrend Then
            'DownTrend found, calculate using Idx items 2 bars ago
            If History(Idx + 1).Low < LowLow Then
                LowLow = History(Idx + 1).Low
                NewExtreme = True
            End If
            If NewExtreme Then
                If CountInTrend > 0 Then
                    If Math.Round(AF, 2) < AccLimit Then
                        AF = AF + AccFact
                    End If
                End If
            End If
            CurrSAR = PrevSAR + (AF * (LowLow - PrevSAR))
            Dim CurrHigh As Double = Math.Max(History(Idx + 2).High, History(Idx + 1).High)
            ' Mirror of the up trend: the SAR may not fall below the higher high of the two older
            ' bars.
            If CurrSAR < CurrHigh Then
                CurrSAR = CurrHigh
            End If
            If CurrSAR > History(Idx).High Then
                SwitchOver = 0
            Else
                SwitchOver = -1
                AF = AccFact
                HighHigh = History(Idx + 1).High
                CurrSAR = History(Idx + 1).Low
            End If
            CountInTrend = CountInTrend + 1
        End If
        ' Outside a reversal, the extremes keep taking in the bar one older.
        If SwitchOver = 0 Then
            If History(Idx + 1).Low < LowLow Then
                LowLow = History(Idx + 1).Low
            End If
            If History(Idx + 1).High > HighHigh Then
                HighHigh = History(Idx + 1).High
            End If
        End If
        ' Turning down: the SAR jumps to the higher of the trend's highest high and this bar's
        ' high. HighHigh is then cleared for the next up trend.
        If SwitchOver = 1 Then
            InDownTrend = True
            InUpTrend = False
            CurrSAR = Math.Max(HighHigh, History(Idx).High)
            If History(Idx + 1).Low < LowLow Then
                LowLow = History(Idx + 1).Low
            End If
            HighHigh = 0
            CountInTrend = 0
        End If
        ' Turning up: the SAR jumps to the lower of the lowest low and this bar's low. LowLow then
        ' returns to its 999999 starting mark.
        If SwitchOver = -1 Then
            InDownTrend = False
            InUpTrend = True
            CurrSAR = Math.Min(LowLow, History(Idx).Low)
            LowLow = 999999
            If History(Idx + 1).High > HighHigh Then
                HighHigh = History(Idx + 1).High
            End If
            CountInTrend = 0
        End If
        ' UDInd reports the trend as "UpTr", "DnTr" or empty. CalcSAR counts the result as a SAR
        ' only when UDInd is not empty.
        UDInd = ""
        If InDownTrend Then
            UDInd = "DnTr"
        End If
        If InUpTrend Then
            UDInd = "UpTr"
        End If
        Return CurrSAR
    End Function

    ''' <summary>
    ''' RSI at UpThruBar from a fixed run of 100 close changes ending at that bar. The averages are
    ''' seeded with a plain mean and then updated as (old × (Period - 1) + new) / Period. The result
    ''' is optionally smoothed and then cached on the bar.
    ''' </summary>
    Public Function CalcRSI(ByVal UpThruBar As Integer, _
                            ByVal Period As Integer, _
                            Optional ByVal Smooth As Integer = 1) As CalcResult

        Dim smoothFactor As Double
        Dim oneMinusSmoothFactor As Double
        Dim periodMinusOne As Double
        Dim gainSum As Double
        Dim lossSum As Double
        Dim indexE As Integer
        Dim indexB As Integer
        Dim idx As Integer
        '
        ' calculations are done here, tho RSI.Value is cached at the end of this function
        '
        '   Prerequisite: E (earliest) cannot be less than B (most recent) .
        '       B&E must resolve to a positive index which indicates bars ago
        '
        indexB = -1 * UpThruBar                         ' B indicates the more recent bar in the series
        ' Reads indexes indexB to indexB + 100, so indexB must be below BarCount - 100. The same
        ' check also rejects a positive UpThruBar.
        indexE = indexB + 99

        Dim gainDiff(100) As Double
        Dim lossDiff(100) As Double
        Dim AvgGain(2) As Double
        Dim AvgLoss(2) As Double
        Dim RS As Double
        Dim RSI As CalcResult

        '
        ' check that the range of bars needed is available
        '
        If indexB >= BarCount - 100 OrElse indexB < 0 Then
            RSI.RC = SMA_RC_INVPARMS
            RSI.Value = -1
        Else
            '
            ' check cache - since cache requires 100 values to calc, no need to check for 100 at end
            '
            If indexB > 1 AndAlso History(indexB).RSICache <> 0 AndAlso History(indexB).RSICacheParms = Period & "," & Smooth Then
                '
                ' cache is ready to be used, return result
                '
                RSI.RC = SMA_RC_GOOD
                ' The cache is read only when indexB is above 1, so the forming bar and the newest
                ' closed bar are always recomputed. Only a value stored with the same Period and
                ' Smooth is used. A cached result of exactly 0 counts as absent.
                RSI.Value = History(indexB).RSICache
                Return RSI
            End If

            ' Smooth 1 gives a factor of 1, so the result is the plain RSI. Smooth 3 gives 0.5,
            ' blending each new value equally with the previous one.
            smoothFactor = 2 / (1 + Smooth)
            oneMinusSmoothFactor = 1 - (2 / (1 + Smooth))
            periodMinusOne = Period - 1

            For idx = 0 To 100 - 1

                ' Walks from the oldest change to the newest. gainDiff holds the fall from the
                ' older close and lossDiff the rise.
                Dim cuurent As Integer = indexE - idx
                Dim curBar As Double = History(cuurent).Close
                Dim prvBar As Double = History(cuurent + 1).Close
                gainDiff(idx) = Math.Max(prvBar - curBar, 0)
                lossDiff(idx) = Math.Max(curBar - prvBar, 0)
                ' The first Period - 1 changes only fill the arrays. At change number Period, both
                ' averages are seeded as plain means of all Period changes so far.
                If (idx + 1) < Period Then
                    '
                    ' if here, we are not ready to analyze anything
                    ' because we haven't reached the number of bars needed
                    ' to determine the prerequisite seed for the first average
                    '
                    RSI.Value = 50.0
                ElseIf (idx + 1) = Period Then
                    '
                    ' We are at the moment in history to set the "seed" value for
                    ' averages - this is an average of the current total available
                    '
                    gainSum = 0
                    lossSum = 0
                    For cnt As Integer = 0 To Period - 1
                        gainSum += gainDiff(cnt)
                        lossSum += lossDiff(cnt)
                    Next
                    AvgGain(0) = gainSum / Period
                    AvgLoss(0) = lossSum / Period

                Else
                    '
                    ' Since we are at this point, we are making calculations using live
                    ' methodology and not setting up seed
                    '
                    AvgGain(0) = ((AvgGain(1) * periodMinusOne) + gainDiff(idx)) / Period
                    AvgLoss(0) = ((AvgLoss(1) * periodMinusOne) + lossDiff(idx)) / Period

                End If

                ' With falls in AvgGain and rises in AvgLoss, this is 100 - 100 / (1 + average
                ' rise / average fall). An average rise of 0.6 and fall of 0.4 give 100 - 100 /
                ' 2.5 = 60. No falls at all gives 100.
                If AvgGain(0) = 0 Then
                    RS = 100
                Else
                    RS = 100 - (100 / (1 + (AvgLoss(0) / AvgGain(0))))
                End If
                ' set index value to going average - yes, this is the "SRSI"
                RSI.Value = (smoothFactor * RS) + (oneMinusSmoothFactor * RSI.Value)

                ' in order to be able to calculate next iteration, keep
                ' the averages of this iteration
                AvgGain(1) = AvgGain(0)
                AvgLoss(1) = AvgLoss(0)

            Next idx

            RSI.RC = SMA_RC_GOOD

            '
            ' cache solution
            '
            History(indexB).RSICache = RSI.Value
            History(indexB).RSICacheParms = Period & "," & Smooth
        End If

        Return RSI
    End Function

    ''' <summary>
    ''' Same RSI as CalcRSI, run on the typical price (High + Low + Close) / 3 instead of the close,
    ''' and never cached.
    ''' </summary>
    Public Function CalcRSI_Pivot(ByVal UpThruBar As Integer, _
            ByVal Period As Integer, _
            Optional ByVal Smooth As Integer = 1) As CalcResult

        Dim smoothFactor As Double
        Dim oneMinusSmoothFactor As Double
        Dim periodMinusOne As Double
        Dim gainSum As Double
        Dim lossSum As Double
        Dim indexE As Integer
        Dim indexB As Integer
        Dim idx As Integer
        '
        '   Prerequisite: E (earliest) cannot be less than B (most recent) .
        '       B&E must resolve to a positive index which indicates bars ago
        '
        indexB = -1 * UpThruBar                         ' B indicates the more recent bar in the series
        indexE = indexB + 99

        Dim gainDiff(100) As Double
        Dim lossDiff(100) As Double
        Dim AvgGain(2) As Double
        Dim AvgLoss(2) As Double
        Dim RS As Double
        Dim RSI_Pivot As CalcResult

        '
        ' check that the range of bars needed is available
        '
        If indexB >= BarCount - 100 OrElse indexB < 0 Then
            RSI_Pivot.RC = SMA_RC_INVPARMS
            RSI_Pivot.Value = -1
        Else

            smoothFactor = 2 / (1 + Smooth)
            oneMinusSmoothFactor = 1 - (2 / (1 + Smooth))
            periodMinusOne = Period - 1

            For idx = 0 To 100 - 1

                Dim cuurent As Integer = indexE - idx
                ' Typical price of this bar and of the one older.
                Dim curBar As Double = (History(cuurent).High + History(cuurent).Low + History(cuurent).Close) / 3
                Dim prvBar As Double = (History(cuurent + 1).High + History(cuurent + 1).Low + History(cuurent + 1).Close) / 3
                gainDiff(idx) = Math.Max(prvBar - curBar, 0)
                lossDiff(idx) = Math.Max(curBar - prvBar, 0)
                If (idx + 1) < Period Then
                    '
                    ' if here, we are not ready to analyze anything
                    ' because we haven't reached the number of bars needed
                    ' to determine the prerequisite seed for the first average
                    '
                    RSI_Pivot.Value = 50.0
                ElseIf (idx + 1) = Period Then
                    '
                    ' We are at the moment in history to set the "seed" value for
                    ' averages - this is an average of the current total available
                    '
                    gainSum = 0
                    lossSum = 0
                    For cnt As Integer = 0 To Period - 1
                        gainSum += gainDiff(cnt)
                        lossSum += lossDiff(cnt)
                    Next
                    AvgGain(0) = gainSum / Period
                    AvgLoss(0) = lossSum / Period

                Else
                    '
                    ' Since we are at this point, we are making calculations using live
                    ' methodology and not setting up seed
                    '
                    AvgGain(0) = ((AvgGain(1) * periodMinusOne) + gainDiff(idx)) / Period
                    AvgLoss(0) = ((AvgLoss(1) * periodMinusOne) + lossDiff(idx)) / Period

                End If

                If AvgGain(0) = 0 Then
                    RS = 100
                Else
                    RS = 100 - (100 / (1 + (AvgLoss(0) / AvgGain(0))))
                End If
                ' set index value to going average - yes, this is the "SRSI"
                RSI_Pivot.Value = (smoothFactor * RS) + (oneMinusSmoothFactor * RSI_Pivot.Value)

                ' in order to be able to calculate next iteration, keep
                ' the averages of this iteration
                AvgGain(1) = AvgGain(0)
                AvgLoss(1) = AvgLoss(0)

            Next idx

            RSI_Pivot.RC = SMA_RC_GOOD

        End If

        Return RSI_Pivot
    End Function

    ''' <summary>
    ''' RSI whose period adapts to volatility: quieter closes than usual lengthen it and busier ones
    ''' shorten it. The period is bounded by PeriodLower and PeriodUpper, then the RSI is computed
    ''' and cached through CalcRSI.
    ''' </summary>
    Public Function CalcDMI(ByVal UpThruBar As Integer, _
                            Optional ByVal Period As Integer = 14, _
                            Optional ByVal RSISmooth As Integer = 1, _
                            Optional ByVal PeriodLower As Integer = 3, _
                            Optional ByVal PeriodUpper As Integer = 30) As CalcResult
        Dim DMI As Integer
        Dim j As Integer
        Dim CalcPeriod As Integer
        Dim StdDevNow As Double
        Dim StdDevAvg As Double
        Dim DMIFac As Double
        Dim indexB As Integer


        indexB = -1 * UpThruBar                         ' B indicates the more recent bar in the series

        If indexB >= BarCount - 100 OrElse indexB < 0 Then
            CalcDMI.RC = SMA_RC_INVPARMS
            CalcDMI.Value = -1
            Return CalcDMI
        End If

        '   StdDevNow = Std dev of the last 5 closes
        '   StdDevAvg = Average of the past 10 StdDevNow
        '   CalcPeriod = Period * StdDevAvg / StdDevNow
        '   DMI = CalcPeriod bounded between PeriodLower and PeriodUpper
        StdDevNow = StdClose(UpThruBar, 5)
        StdDevAvg = StdDevNow
        For j = 1 To 9
            StdDevAvg = StdDevAvg + StdClose(UpThruBar - j, 5)
        Next j
        StdDevAvg = StdDevAvg / 10
        StdDevNow = Math.Round(StdDevNow, 6)
        StdDevAvg = Math.Round(StdDevAvg, 6)
        ' With Period 14, a current deviation of 2 against an average of 1 gives 14 / 2 = 7, and
        ' 0.5 against 1 gives 28. The ratio is clamped to 0.0001 to 10000 first, and a zero
        ' average picks PeriodUpper.
        If StdDevAvg > 0 Then
            DMIFac = StdDevNow / StdDevAvg
            If DMIFac < 0.0001 Then
                DMIFac = Period / 0.0001
            ElseIf DMIFac > 10000 Then
                DMIFac = Period / 10000
            Else : DMIFac = Period / DMIFac
            End If
            CalcPeriod = Math.Floor(DMIFac)
        Else : CalcPeriod = PeriodUpper
        End If
        ' Floored, then clamped: with the defaults, 7 stays 7, 2 becomes 3 and 40 becomes 30.
        DMI = Math.Max(CalcPeriod, PeriodLower)
        DMI = Math.Min(DMI, PeriodUpper)
        Return CalcRSI(UpThruBar, DMI, RSISmooth)
    End Function


    Public Structure RSI_Compute
        Public positiveDiff As Double
        Public negativeDiff As Double
        Public firstAvgGain As Double
        Public firstAvgLoss As Double
        Public AvgGain As Double
        Public AvgLoss As Double
        Public RS As Double
        Public RSI As Double
    End Structure

    Public Structure Stochastic_Compute
        Public close As Double
        Public lowestLow As Double
        Public highestHigh As Double
        Public K As Double
        Public D As Double
    End Structure

    ' DMI, using the Smith formula
    Public Function CalcDMISmith(ByVal UpThruBar As Integer, _
                            Optional ByVal Period As Integer = 14, _
                            Optional ByVal RSISmooth As Integer = 1, _
                            Optional ByVal PeriodLower As Integer = 3, _
                            Optional ByVal PeriodUpper As Integer = 30) As CalcResult
        Dim DMI As Integer
        Dim CalcPeriod As Integer
        Dim indexB As Integer
        Dim i As Integer
        Dim alpha As Double
        Dim lb As Integer
        Dim ub As Integer
        Dim up As Double
        Dim down As Double
        Dim StdDevNow As Double
        Dim StdDevAvg As Double
        Dim DMIFac As Double
        Dim arg As Integer

        indexB = -1 * UpThruBar                         ' B indicates the more recent bar in the series

        If indexB >= BarCount - 100 OrElse indexB < 0 Then
            CalcDMISmith.RC = SMA_RC_INVPARMS
            CalcDMISmith.Value = -1
            Return CalcDMISmith
        End If

        '
        ' check cache - okay to check cache first because the iterations will need the Period
        '
        If indexB > 1 AndAlso History(indexB).DMISmithCache <> 0 AndAlso _
                History(indexB).DMISmithCacheParms = Period & "," & PeriodLower & "," & PeriodUpper Then
            '
            ' cache is ready to be used, return result
            '
            CalcDMISmith.RC = SMA_RC_GOOD
            ' Same cache rule as CalcRSI: read only beyond the two newest bars, and only for the
            ' same Period and bounds.
            CalcDMISmith.Value = History(indexB).DMISmithCache
            Return CalcDMISmith
        End If


        '   StdDevNow = Std dev of the last 5 closes
        '   StdDevAvg = Average of the past 10 StdDevNow
        '   CalcPeriod = Period * StdDevAvg / StdDevNow
        '   bounded between PeriodLower and PeriodUpper
        StdDevNow = StdClose(UpThruBar, 5)
        StdDevAvg = StdDevNow
        For i = 1 To 9
            StdDevAvg = StdDevAvg + StdClose(UpThruBar - i, 5)
        Next i
        StdDevAvg = StdDevAvg / 10
        StdDevNow = Math.Round(StdDevNow, 6)
        StdDevAvg = Math.Round(StdDevAvg, 6)
        If StdDevAvg > 0 Then
            DMIFac = StdDevNow / StdDevAvg
            If DMIFac < 0.0001 Then
                DMIFac = Period / 0.0001
            ElseIf DMIFac > 10000 Then
                DMIFac = Period / 10000
            Else : DMIFac = Period / DMIFac
            End If
            CalcPeriod = Math.Floor(DMIFac)
        Else : CalcPeriod = PeriodUpper
        End If
        'calc newPeriod
        lb = Math.Max(CalcPeriod, PeriodLower)
        lb = Math.Min(lb, PeriodUpper)
        '
        ' calculations are done here, tho DMI.Value is cached at the end of this function
        '
        '   Prerequisite: E (earliest) cannot be less than B (most recent) .
        '       B&E must resolve to a positive index which indicates bars ago
        '
        Dim indexE As Integer = Math.Max(1.0, indexB + Math.Ceiling(-5.0 / Math.Log10(1.0 - (2.0 / (1.0 + lb)))))

        indexE = Math.Max(1, indexE)
        alpha = 2.0 / (1.0 + lb)
        down = 0
        up = 0

        ' Chg returns 0 beyond the oldest bar, so a start past the stored history only adds
        ' leading zero changes.
        For arg = indexE To indexB Step -1
            ' down averages the signed change and up its size, both giving weight alpha to the
            ' newest change.
            down = alpha * Chg(arg) + (1.0 - alpha) * down
            up = alpha * Math.Abs(Chg(arg)) + (1.0 - alpha) * up
        Next arg

        If up = 0 Then
            CalcDMISmith.RC = SMA_RC_GOOD
            CalcDMISmith.Value = 50.0

        Else
            CalcDMISmith.RC = SMA_RC_GOOD
            ' Maps down / up from the range -1 to 1 onto 0 to 100: down 0.2 with up 0.5 gives 50 ×
            ' 1.4 = 70.
            CalcDMISmith.Value = 50.0 * (((down) / up) + 1.0)
        End If

        ' Keyed by Period and both bounds; see DMISmithCacheParms.
        History(indexB).DMISmithCache = CalcDMISmith.Value
        History(indexB).DMISmithCacheParms = Period & "," & PeriodLower & "," & PeriodUpper

        Return CalcDMISmith
    End Function
    ''' <summary>
    ''' Close of bar idx minus the next older close, positive after a rise. Returns 0 when no older
    ''' bar exists.
    ''' </summary>
    Private Function Chg(ByVal idx As Integer) As Double
        If idx + 1 >= BarCount Then
            Return 0
        End If
        Return History(idx).Close - History(idx + 1).Close
    End Function
    ''' <summary>
    ''' Sample standard deviation (divided by Period - 1) of Period closes starting at UpThruBar and
    ''' going back. Closes 1 to 5 give a mean of 3, squared deviations summing to 10, and √(10 / 4)
    ''' ≈ 1.58. There is no range check, so callers must ensure the bars exist.
    ''' </summary>
    Private Function StdClose(ByVal UpThruBar As Integer, ByVal Period As Integer) As Double
        Dim CurrClose As Double
        Dim Average As Double = 0
        Dim Std As Double = 0
        Dim PrevPeriod As Integer
        Dim i As Integer

        PrevPeriod = -1 * UpThruBar
        For i = 0 To Period - 1
            Average = Average + History(PrevPeriod + i).Close
        Next i
        Average = Average / Period

        Std = 0
        For i = 0 To Period - 1
            CurrClose = History(PrevPeriod + i).Close
            Std = Std + (CurrClose - Average) * (CurrClose - Average)
        Next i
        Std = Std / (Period - 1)
        StdClose = Math.Sqrt(Std)

        Return StdClose
    End Function

    ''' <summary>
    ''' Percent change of the close at UpThruBar against the close Period bars older: 50 then and 55
    ''' now give 10.
    ''' </summary>
    Public Function CalcROC(ByVal UpThruBar As Integer, ByVal Period As Integer) As CalcResult
        Dim IsError As Boolean
        Dim ROC As CalcResult
        Dim Poll As Integer
        Dim Result As CalcResult
        Dim ROCPeriod As Double = 0
        Dim ROCValue As Double = 0
        Dim ROCStartValue As Double = 0
        Dim ROCEndValue As Double = 0

        IsError = False
        If UpThruBar > 0 Then
            IsError = True
        End If
        ROCPeriod = 0 - UpThruBar + Period
        ' Same window rule as CalcCMF: -UpThruBar + Period must stay below BarCount - 1.
        If ROCPeriod >= BarCount - 1 Then
            IsError = True
        End If
        If IsError = False Then
            ROCEndValue = History(0 - UpThruBar + Period).Close
            ROCStartValue = History(0 - UpThruBar).Close
            ROC.RC = SMA_RC_GOOD
            ROC.Value = ((ROCStartValue - ROCEndValue) / ROCEndValue) * 100
        End If
        If (IsError = True) Then
            ROC.Value = -1
            ROC.RC = SMA_RC_UNABLE
        End If

        Return ROC
    End Function

    ''' <summary>
    ''' Fast %K: where the close at UpThruBar sits between the lowest low and highest high of the
    ''' Period bars ending there, on a 0 to 100 scale. Low 10, high 20 and close 17 give 70.
    ''' </summary>
    Public Function CalcStochFastK(ByVal UpThruBar As Integer, ByVal Period As Integer) As CalcResult
        Dim IsError As Boolean
        Dim k As CalcResult
        Dim StochFK As CalcResult
        Dim Count As Integer
        Dim Poll As Integer
        Dim Result As CalcResult
        Dim StochFastKValue As Double = 0
        Dim StochPeriod As Double = 0
        Dim LowestLow As Double = 9999999
        Dim HighestHigh As Double = -9999999

        IsError = False
        ' The window must end at least one bar short of the oldest.
        If BarCount - Period - 1 <= 0 - UpThruBar Then
            IsError = True
        Else
            For Count = 0 - UpThruBar + Period - 1 To 0 - UpThruBar Step -1
                If (History(Count).High > HighestHigh) Then HighestHigh = History(Count).High
                If (History(Count).Low < LowestLow) Then LowestLow = History(Count).Low
            Next Count
        End If

        If IsError = False Then
            StochFK.RC = SMA_RC_GOOD
            If HighestHigh = LowestLow Then
                ' A flat window has no range to place the close in, so it gives the neutral 50.
                StochFK.Value = 50.0
            Else
                StochFK.Value = 100.0 * ((History(0 - UpThruBar).Close - LowestLow) / _
                                        (HighestHigh - LowestLow))
            End If
        Else
            StochFK.Value = -1
            StochFK.RC = SMA_RC_UNABLE
        End If

        Return StochFK

    End Function

    ''' <summary>
    ''' Slow %K: the plain average of Period2 fast %K values, at UpThruBar and the Period2 - 1 bars
    ''' before it. Fast values of 60, 70 and 80 give 70.
    ''' </summary>
    Public Function CalcStochSlowK(ByVal UpThruBar As Integer, _
                                ByVal Period1 As Integer, ByVal Period2 As Integer) As CalcResult
        Dim IsError As Boolean
        Dim i As Integer
        Dim k As CalcResult
        Dim AvgK As CalcResult
        Dim Sum As Double = 0
        Dim Count As Integer = 0

        IsError = False
        ' Sized so the oldest inner CalcStochFastK also passes its own check, so no -1 failure
        ' value enters the sum.
        If BarCount - (Period1 + Period2) - 1 <= 0 - UpThruBar Then
            IsError = True
        End If
        If IsError = False Then
            If Period2 > 0 Then

                For i = 0 - UpThruBar + Period2 - 1 To 0 - UpThruBar Step -1
                    ' i is an array index here, so it is negated back into a relative bar number
                    ' for the call.
                    Sum = Sum + CalcStochFastK(0 - i, Period1).Value
                    Count = Count + 1
                Next i
                AvgK.RC = SMA_RC_GOOD
                AvgK.Value = Sum / Count
            Else
                AvgK.Value = -1
                AvgK.RC = SMA_RC_INVPARMS
            End If
        Else
            AvgK.Value = -1
            AvgK.RC = SMA_RC_UNABLE
        End If
        Return AvgK

    End Function

    ''' <summary>
    ''' Fast %D is the same average of fast %K, so this delegates to CalcStochSlowK.
    ''' </summary>
    Public Function CalcStochFastD(ByVal UpThruBar As Integer, _
                                ByVal Period1 As Integer, ByVal Period2 As Integer) As CalcResult
        Return CalcStochSlowK(UpThruBar, Period1, Period2)

    End Function


    ''' <summary>
    ''' Slow %D: the average of Period2 slow %K values. Each slow %K averages Period2 fast values,
    ''' so fast %K is evaluated Period2 × Period2 times.
    ''' </summary>
    Public Function CalcStochSlowD(ByVal UpThruBar As Integer, _
                                ByVal Period1 As Integer, ByVal Period2 As Integer) As CalcResult
        Dim IsError As Boolean
        Dim i As Integer
        Dim k As CalcResult
        Dim AvgD As CalcResult
        Dim Sum As Double = 0
        Dim Count As Integer = 0

        IsError = False
        ' Sized for the oldest inner slow %K, Period2 - 1 bars before UpThruBar, so every inner
        ' call passes the check of CalcStochSlowK.
        If BarCount - (Period1 + Period2 + Period2) <= 0 - UpThruBar Then
            IsError = True
        End If
        If IsError = False Then
            If Period2 > 0 Then

                ' Here i runs over relative bar numbers, not indexes: Period2 3 at UpThruBar -2
                ' averages slow %K at -4, -3 and -2.
                For i = UpThruBar - Period2 + 1 To UpThruBar
                    Sum = Sum + CalcStochSlowK(i, Period1, Period2).Value
                    Count = Count + 1
                Next i
                AvgD.RC = SMA_RC_GOOD
                AvgD.Value = Sum / Count
            Else
                AvgD.Value = -1
                AvgD.RC = SMA_RC_INVPARMS
            End If
        Else
            AvgD.Value = -1
            AvgD.RC = SMA_RC_UNABLE
        End If
        Return AvgD

    End Function

    ''' <summary>
    ''' Average true range at UpThruBar. The first Period true ranges are averaged plainly, and
    ''' later ones are blended in with weight 2 / (1 + Period).
    ''' </summary>
    Public Function CalcATR(ByVal UpThruBar As Integer, ByVal Period As Integer) As CalcResult

        Dim BarIdx As Integer
        Dim ATRCalc As Integer
        Dim CurrTR, Tr1, Tr2, Tr3 As Double
        Dim Count As Integer
        Dim InErr As Boolean
        Dim InParmErr As Boolean
        Dim ATR As CalcResult
        Dim ATRValue As Double
        InErr = False
        InParmErr = False
        If UpThruBar > 0 Then
            InParmErr = True
        End If
        If UpThruBar < 0 - (NumBars - 1) Then
            InErr = True
        End If
        ' Each true range also needs the close of the bar older than it.
        If NumBars <= (0 - UpThruBar + Period) Then
            InErr = True
        End If
        If Not InParmErr And Not InErr Then
            'Start the calculation at most Period + 40 bars before UpThruBar
            If NumBars > (0 - UpThruBar + Period + 40) Then
                ATRCalc = 0 - UpThruBar + Period + 40
            Else : ATRCalc = NumBars - 1
            End If
            ATRValue = 0
            Count = 1
            ' Each step reads the bar one older than BarIdx, so the loop starts one below ATRCalc.
            ' With enough history it covers Period + 40 true ranges.
            For BarIdx = ATRCalc - 1 To 0 - UpThruBar Step -1
                ' True range is the largest of the bar's own range and its distances from the
                ' previous close. High 12, low 10 and a previous close of 13 give 3.
                Tr1 = History(BarIdx).High - History(BarIdx).Low
                Tr2 = Math.Abs(History(BarIdx).Low - History(BarIdx + 1).Close)
                Tr3 = Math.Abs(History(BarIdx).High - History(BarIdx + 1).Close)
                CurrTR = Math.Max(Tr1, Tr2)
                CurrTR = Math.Max(CurrTR, Tr3)
                If Count < Period Then
                    ATRValue = ATRValue + CurrTR
                    ATR.Value = 0
                ElseIf Count = Period Then
                    ATRValue = ATRValue + CurrTR
                    ATR.Value = ATRValue / Period
                ElseIf Count > Period Then
                    ' With Period 14, each new range is weighted by 2 / 15: an ATR of 1 and a
                    ' range of 2.5 give 1.2.
                    ATR.Value = (((2 / (1 + Period)) * (CurrTR - ATR.Value)) + ATR.Value)
                End If
                Count = Count + 1
            Next BarIdx
            If ATR.Value > -1 Then
                ATR.RC = SMA_RC_GOOD
                ATR.Value = ATR.Value
            Else
                ATR.RC = SMA_RC_INCOMPLT
                ATR.Value = ATR.Value
            End If
        Else
            ATR.Value = -1
            If InErr Then
                ATR.RC = SMA_RC_UNABLE
            Else
                ATR.RC = SMA_RC_INVPARMS
            End If
        End If

        Return ATR

    End Function

    ''' <summary>
    ''' Plain average of the last Period true ranges ending at UpThruBar, with no exponential
    ''' warm-up; the Keltner functions use it.
    ''' </summary>
    Public Function CalcATRSMA(ByVal UpThruBar As Integer, ByVal Period As Integer) As CalcResult
        Dim InErrBar As Boolean
        Dim CurrTr, Tr1, Tr2, Tr3 As Double
        Dim StartATR As Boolean
        Dim BarIdx As Integer
        Dim Count As Integer
        Dim InErr As Boolean
        Dim InParmErr As Boolean
        Dim ATR As CalcResult
        Dim ATRValue As Double
        InErr = False
        InParmErr = False
        If UpThruBar > 0 Then
            InParmErr = True
        End If
        If UpThruBar < 0 - (NumBars - 1) Then
            InErr = True
        End If
        ' Each true range also needs the close of the bar older than it.
        If NumBars <= (0 - UpThruBar + Period) Then
            InErr = True
        End If
        If Not InParmErr And Not InErr Then
            StartATR = False
            ATRValue = 0
            Count = 1
            For BarIdx = 0 - UpThruBar + Period - 1 To 0 - UpThruBar Step -1
                Tr1 = History(BarIdx).High - History(BarIdx).Low
                Tr2 = Math.Abs(History(BarIdx).Low - History(BarIdx + 1).Close)
                Tr3 = Math.Abs(History(BarIdx).High - History(BarIdx + 1).Close)
                CurrTr = Math.Max(Tr1, Tr2)
                CurrTr = Math.Max(CurrTr, Tr3)
                If Count < Period Then
                    ATRValue = ATRValue + CurrTr
                    ATR.Value = 0
                ElseIf Count = Period Then
                    ATRValue = ATRValue + CurrTr
                    ATR.Value = ATRValue / Period
                End If

                Count = Count + 1

            Next BarIdx
            If ATR.Value > -1 Then
                ATR.RC = SMA_RC_GOOD
                ATR.Value = ATR.Value
            Else
                ATR.RC = SMA_RC_INCOMPLT
                ATR.Value = ATR.Value
            End If
        Else
            ATR.Value = -1
            If InErr Then
                ATR.RC = SMA_RC_UNABLE
            Else
                ATR.RC = SMA_RC_INVPARMS
            End If
        End If

        Return ATR

    End Function

    ''' <summary>
    ''' Returns ADX alone; the overload that takes NOOP also returns the DI values.
    ''' </summary>
    Public Function CalcADX(ByVal UpThruBar As Integer, ByVal Period As Integer) As CalcResult
        Dim Result As CalcADXResult
        Dim ADX As CalcResult

        Result = InnerADX(UpThruBar, Period)
        ADX.RC = Result.RC
        ADX.Value = Result.ADXValue
        Return ADX
    End Function

    ''' <summary>
    ''' NOOP only tells the overloads apart; its value is ignored.
    ''' </summary>
    Public Function CalcADX(ByVal UpThruBar As Integer, ByVal Period As Integer, ByVal NOOP As Boolean) As CalcADXResult
        Dim Result As CalcADXResult
        Result = InnerADX(UpThruBar, Period)
        Return Result
    End Function

    ''' <summary>
    ''' Computes ADX and the DI lines over at most Period + 40 bars before UpThruBar. Each bar's
    ''' directional move is divided by its own true range. The ratios are then averaged like
    ''' CalcATR: a plain mean of the first Period, then exponential weight 2 / (1 + Period).
    ''' </summary>
    Private Function InnerADX(ByVal UpThruBar As Integer, ByVal Period As Integer) As CalcADXResult
        Dim BarIdx As Integer
        Dim ADXCalc As Integer
        Dim MinusDMComp As Double
        Dim MinusDM As Double
        Dim CurrMinusDM As Double
        Dim PlusDMComp As Double
        Dim PlusDM As Double
        Dim CurrPlusDM As Double
        Dim Range As Double
        Dim PrevMinusDI As Double
        Dim PrevPlusDI As Double
        Dim PrevADX As Double
        Dim Tr1 As Double
        Dim Tr2 As Double
        Dim Tr3 As Double
        Dim CurrTR As Double
        Dim Count As Integer
        Dim InErr As Boolean
        Dim InParmErr As Boolean
        Dim ADX As CalcADXResult
        Dim ADXValue As Double
        Dim DIPlusValue As Double
        Dim DIMinusValue As Double
        Dim AccumDX As Double

        InErr = False
        InParmErr = False
        If UpThruBar > 0 Then
            InParmErr = True
        End If
        If UpThruBar < 0 - (NumBars - 1) Then
            InErr = True
        End If
        If NumBars < (0 - UpThruBar + Period) Then
            InErr = True
        End If
        If Not InParmErr And Not InErr Then
            'Start the calculation at most Period + 40 bars before UpThruBar
            If NumBars > (0 - UpThruBar + Period + 40) Then
                ADXCalc = 0 - UpThruBar + Period + 40
            Else : ADXCalc = NumBars - 1
            End If
            ADXValue = 0
            DIPlusValue = 0
            DIMinusValue = 0
            AccumDX = 0
            Count = 1
            For BarIdx = ADXCalc - 1 To 0 - UpThruBar Step -1
                PlusDMComp = History(BarIdx).High - History(BarIdx + 1).High
                MinusDMComp = History(BarIdx + 1).Low - History(BarIdx).Low
                ' Only the larger of the up move and the down move counts, and only if positive,
                ' so an inside bar counts for neither.
                If MinusDMComp > PlusDMComp And MinusDMComp > 0 Then
                    CurrMinusDM = MinusDMComp
                Else
                    CurrMinusDM = 0
                End If
                If PlusDMComp > MinusDMComp And PlusDMComp > 0 Then
                    CurrPlusDM = PlusDMComp
                Else
                    CurrPlusDM = 0
                End If
                Tr1 = History(BarIdx).High - History(BarIdx).Low
                Tr2 = Math.Abs(History(BarIdx).Low - History(BarIdx + 1).Close)
                Tr3 = Math.Abs(History(BarIdx).High - History(BarIdx + 1).Close)
                CurrTR = Math.Max(Tr1, Tr2)
                CurrTR = Math.Max(CurrTR, Tr3)
                ' A bar with no true range contributes 0 to both sides.
                If CurrTR > 0 Then
                    DIMinusValue = CurrMinusDM / CurrTR
                    DIPlusValue = CurrPlusDM / CurrTR
                Else
                    DIMinusValue = 0
                    DIPlusValue = 0
                End If
                If Count < Period Then
                    MinusDM = MinusDM + DIMinusValue
                    PlusDM = PlusDM + DIPlusValue
                    PrevPlusDI = 0
                    PrevMinusDI = 0
                    PrevADX = -1
                End If
                ' At Count Period the DI lines are seeded from the plain means. From the next bar
                ' on they move exponentially, and each bar's DX is taken from the DI values before
                ' that bar's update.
                If Count = Period Then
                    MinusDM = MinusDM + DIMinusValue
                    PrevMinusDI = MinusDM / Period
                    PlusDM = PlusDM + DIPlusValue
                    PrevPlusDI = PlusDM / Period
                End If
                ' DX is 0 while both DI are 0 (no directional move yet), not 0 / 0.
                If Count >= Period And Count < Period * 2 Then
                    AccumDX = AccumDX + If(PrevPlusDI + PrevMinusDI = 0, 0, 100 * (Math.Abs(PrevPlusDI - PrevMinusDI) / (PrevPlusDI + PrevMinusDI)))
                    PrevADX = -1
                End If
                ' DX is summed from Count Period through 2 × Period, then divided by Period to
                ' seed ADX. As a DX example, DI values of 0.3 and 0.1 give 100 × 0.2 / 0.4 = 50.
                If Count = (Period * 2) Then
                    AccumDX = AccumDX + If(PrevPlusDI + PrevMinusDI = 0, 0, 100 * (Math.Abs(PrevPlusDI - PrevMinusDI) / (PrevPlusDI + PrevMinusDI)))
                    PrevADX = AccumDX / Period
                End If
                If Count > Period Then
                    PrevPlusDI = ((2 / (1 + Period)) * (DIPlusValue - PrevPlusDI)) + PrevPlusDI
                    PrevMinusDI = ((2 / (1 + Period)) * (DIMinusValue - PrevMinusDI)) + PrevMinusDI
                End If
                ' After the seed, ADX is an exponential average of DX with the same weight as the
                ' DI lines.
                If Count > (Period * 2) Then
                    PrevADX = ((2 / (1 + Period)) * (If(PrevPlusDI + PrevMinusDI = 0, 0, 100 * (Math.Abs(PrevPlusDI - PrevMinusDI) / (PrevPlusDI + PrevMinusDI))) - PrevADX)) + PrevADX
                End If
                Count = Count + 1
            Next BarIdx
            ' ADX still at -1 means fewer than 2 × Period bars were processed, so the result is
            ' SMA_RC_INCOMPLT.
            If PrevADX > -1 Then
                ADX.RC = SMA_RC_GOOD
                ADX.ADXValue = PrevADX
                ADX.DIPlusValue = PrevPlusDI * 100
                ADX.DIMinusValue = PrevMinusDI * 100
            Else
                ADX.RC = SMA_RC_INCOMPLT
                ADX.ADXValue = PrevADX
                ADX.DIPlusValue = DIPlusValue
                ADX.DIMinusValue = DIMinusValue
            End If
        Else
            ADX.ADXValue = -1
            ADX.DIPlusValue = -1
            ADX.DIMinusValue = -1
            If InErr Then
                ADX.RC = SMA_RC_UNABLE
            Else
                ADX.RC = SMA_RC_INVPARMS
            End If
        End If

        Return ADX

    End Function

    ''' <summary>
    ''' Exponential average of one field, warmed up from at most Period + 40 bars before UpThruBar.
    ''' Older bars have no influence, so the value can differ slightly from an average run over the
    ''' whole history.
    ''' </summary>
    Public Function CalcEMA(ByVal OHLCV As Short, ByVal UpThruBar As Integer, _
            ByVal Period As Integer) As CalcResult
        Dim EMACalc As Integer
        Dim Count As Integer
        Dim InErr As Boolean
        Dim BarIdx As Integer
        Dim InParmErr As Boolean
        Dim EMA As CalcResult
        Dim EMAValue As Double
        Dim CurrPx As Double
        InErr = False
        InParmErr = False
        If UpThruBar > 0 Then
            InParmErr = True
        End If
        If UpThruBar < 0 - (NumBars - 1) Then
            InErr = True
        End If
        If NumBars < (0 - UpThruBar + Period) Then
            InErr = True
        End If
        If (OHLCV < LA_OPEN) Or (OHLCV > LA_PIVOT) Then
            InParmErr = True
        End If
        If Not InParmErr And Not InErr Then
            'Start the calculation at most Period + 40 bars before UpThruBar,
            'seeding the exponential average with a simple average of Period bars

            If NumBars > (0 - UpThruBar + Period + 40) Then
                EMACalc = 0 - UpThruBar + Period + 40
            Else : EMACalc = NumBars - 1
            End If
            EMAValue = 0
            Count = 1
            ' Unlike CalcATR, this reads no older neighbour, so the loop starts at EMACalc itself.
            For BarIdx = EMACalc To 0 - UpThruBar Step -1
                If OHLCV = LA_OPEN Then
                    CurrPx = History(BarIdx).Open
                ElseIf OHLCV = LA_HIGH Then
                    CurrPx = History(BarIdx).High
                ElseIf OHLCV = LA_LOW Then
                    CurrPx = History(BarIdx).Low
                ElseIf OHLCV = LA_CLOSE Then
                    CurrPx = History(BarIdx).Close
                ElseIf OHLCV = LA_VOLUME Then
                    CurrPx = History(BarIdx).Volume
                ElseIf OHLCV = LA_PIVOT Then
                    CurrPx = (History(BarIdx).High + History(BarIdx).Low + _
                        History(BarIdx).Close) / 3
                End If
                If Count < Period Then
                    EMAValue = EMAValue + CurrPx
                    EMA.Value = -1
                ElseIf Count = Period Then
                    EMAValue = EMAValue + CurrPx
                    EMA.Value = EMAValue / Period
                ElseIf Count > Period Then
                    ' Weight 2 / (1 + Period): with Period 3, prices 10, 11 and 12 seed 11, then a
                    ' price of 14 gives 11 + 0.5 × 3 = 12.5.
                    EMA.Value = ((2 / (1 + Period)) * (CurrPx - EMA.Value)) + EMA.Value
                End If
                Count = Count + 1
            Next BarIdx
            If EMA.Value > -1 Then
                EMA.RC = SMA_RC_GOOD
                EMA.Value = EMA.Value
            Else
                EMA.RC = SMA_RC_INCOMPLT
                EMA.Value = EMA.Value
            End If
        Else
            EMA.Value = -1
            If InErr Then
                EMA.RC = SMA_RC_UNABLE
            Else
                EMA.RC = SMA_RC_INVPARMS
            End If
        End If

        Return EMA
    End Function
    ''' <summary>
    ''' Lower channel: the simple average close over SMAPeriod minus Multiplier times CalcATRSMA
    ''' over ATRPeriod. SMA 100, ATR 2 and Multiplier 1.5 give 97.
    ''' </summary>
    Public Function CalcKeltnerLower(ByVal UpThruBar As Integer, _
            ByVal SMAPeriod As Integer, _
            ByVal Multiplier As Double, _
            ByVal ATRPeriod As Integer) As CalcResult
        Dim KeltnerValue As Double
        Dim InErr As Boolean
        Dim ATR As Double
        Dim SMA As Double
        Dim KeltnerLower As CalcResult
        InErr = False

        If UpThruBar > 0 Then
            InErr = True
        End If
        ' Both windows must end at least one bar short of the oldest, which also covers the older
        ' close that each true range needs.
        If 0 - UpThruBar + SMAPeriod >= BarCount - 1 Then
            InErr = True
        End If
        If 0 - UpThruBar + ATRPeriod >= BarCount - 1 Then
            InErr = True
        End If

        If InErr = False Then
            SMA = (CalcSMA(LA_CLOSE, UpThruBar, SMAPeriod).Value)
            ATR = (CalcATRSMA(UpThruBar, ATRPeriod).Value)
            KeltnerValue = SMA - (Multiplier * ATR)
            If KeltnerValue > -1 Then
                KeltnerLower.RC = SMA_RC_GOOD
                KeltnerLower.Value = KeltnerValue
            Else
                KeltnerLower.RC = SMA_RC_INCOMPLT
                KeltnerLower.Value = KeltnerValue
            End If
        Else
            KeltnerLower.Value = -1
            If InErr Then
                KeltnerLower.RC = SMA_RC_UNABLE
            Else
                KeltnerLower.RC = SMA_RC_INVPARMS
            End If
        End If

        Return KeltnerLower
    End Function

    ''' <summary>
    ''' Upper channel, the mirror of CalcKeltnerLower: the same example gives 100 + 3 = 103.
    ''' </summary>
    Public Function CalcKeltnerUpper(ByVal UpThruBar As Integer, _
            ByVal SMAPeriod As Integer, _
            ByVal Multiplier As Double, _
            ByVal ATRPeriod As Integer) As CalcResult
        Dim KeltnerValue As Double
        Dim InErr As Boolean
        Dim ATR As Double
        Dim SMA As Double
        Dim KeltnerUpper As CalcResult
        InErr = False

        If UpThruBar > 0 Then
            InErr = True
        End If
        If 0 - UpThruBar + SMAPeriod >= BarCount - 1 Then
            InErr = True
        End If
        If 0 - UpThruBar + ATRPeriod >= BarCount - 1 Then
            InErr = True
        End If

        If InErr = False Then
            SMA = (CalcSMA(LA_CLOSE, UpThruBar, SMAPeriod).Value)
            ATR = (CalcATRSMA(UpThruBar, ATRPeriod).Value)
            KeltnerValue = SMA + (Multiplier * ATR)
            If KeltnerValue > -1 Then
                KeltnerUpper.RC = SMA_RC_GOOD
                KeltnerUpper.Value = KeltnerValue
            Else
                KeltnerUpper.RC = SMA_RC_INCOMPLT
                KeltnerUpper.Value = KeltnerValue
            End If
        Else
            KeltnerUpper.Value = -1
            If InErr Then
                KeltnerUpper.RC = SMA_RC_UNABLE
            Else
                KeltnerUpper.RC = SMA_RC_INVPARMS
            End If
        End If

        Return KeltnerUpper
    End Function
    ''' <summary>
    ''' Zig-zag line over closes, rebuilt from the whole history on every call and read at
    ''' UpThruBar. Thresh is a fraction: 0.05 means a 5% move.
    ''' </summary>
    Public Function CalcZigZagClose(ByVal UpThruBar As Integer, ByVal Thresh As Double) As CalcResult
        Dim UpDown As Boolean
        Dim DebugX As Integer
        Dim Idx As Long
        Dim LastHigh As Long = -1
        Dim LastLow As Long = -1
        Dim ZigZagCalc As CalcResult
        Dim CurrState As Short = 0
        Dim Result() As Double
        Dim LastTemp As Long

        'The zig zag is traced from the oldest bar to the latest one,
        'finding the highs and lows and interpolating the line between them.
        UpDown = False
        If History IsNot Nothing Then
            If NumBars > 1 Then
                ' Result shares History's indexing. Entries between confirmed turning points are
                ' filled by straight-line interpolation.
                ReDim Result(NumBars)
                CurrState = 0
                LastHigh = NumBars - 1
                LastLow = NumBars - 1
                For Idx = NumBars - 1 To 1 Step -1
                    ' State 0 is undecided, 1 rising toward a peak, 2 falling toward a trough.
                    ' Both marks start at the oldest bar. The direction is set by the first close
                    ' more than Thresh away from it, such as above 105 or below 95 from 100 with
                    ' Thresh 0.05. State 0 covers the oldest bar, so Idx + 1 is only read below
                    ' it.
                    If CurrState = 0 Then
                        'Determine the initial direction, Up trend or Down Trend
                        If (History(Idx).Close - History(LastLow).Close) / History(LastLow).Close > Thresh Then
                            CurrState = 1
                        End If
                        If (History(LastHigh).Close - History(Idx).Close) / History(LastHigh).Close > Thresh Then
                            CurrState = 2
                        End If
                    ElseIf CurrState = 1 Then
                        'Find highest high that ends the current segment
                        UpDown = False
                        'If current bar is higher than the prior bar and the
                        'next bar, mark this bar as a high point
                        If History(Idx).Close >= History(Idx - 1).Close And _
                                History(Idx).Close > History(Idx + 1).Close Then
                            If LastHigh > -1 Then
                                If History(Idx).Close > History(LastHigh).Close Then
                                    LastHigh = Idx
                                    UpDown = True
                                End If
                            Else
                                LastHigh = Idx
                                UpDown = True
                            End If
                        End If
                        If UpDown Then
                            ' New High detected
                            'Interpolate the line from the last low to the current high
                            For LastTemp = LastLow To Idx Step -1
                                Result(LastTemp) = History(LastLow).Close + _
                                    ((History(Idx).Close - History(LastLow).Close) * _
                                    ((LastLow - LastTemp) / (LastLow - Idx)))
                            Next
                            'If price drops more than thresh percent below the high,
                            'change direction to down
                        ElseIf History(Idx).Close <= History(Idx - 1).Close And _
                                History(Idx).Close < History(Idx + 1).Close And _
                                (History(LastHigh).Close - History(Idx).Close) / _
                                History(LastHigh).Close > Thresh Then
                            CurrState = 2
                            LastLow = Idx
                            For LastTemp = LastHigh To Idx Step -1
                                Result(LastTemp) = History(LastHigh).Close - _
                                    ((History(LastHigh).Close - History(Idx).Close) * _
                                    ((LastHigh - LastTemp) / (LastHigh - Idx)))
                            Next
                        End If
                    Else 'In this case CurrState = 2
                        'Find the lowest low to end the current segment
                        UpDown = False
                        ' Mirror of the rising state, for troughs.
                        If History(Idx).Close <= History(Idx - 1).Close And _
                                History(Idx).Close < History(Idx + 1).Close Then
                            If LastLow > -1 Then
                                If History(Idx).Close < History(LastLow).Close Then
                                    LastLow = Idx
                                    UpDown = True
                                End If
                            Else
                                LastLow = Idx
                                UpDown = True
                            End If
                        End If
                        If UpDown Then
                            For LastTemp = LastHigh To Idx Step -1
                                Result(LastTemp) = History(LastHigh).Close - _
                                    ((History(LastHigh).Close - History(Idx).Close) * _
                                    ((LastHigh - LastTemp) / (LastHigh - Idx)))
                            Next
                            'If price rises more than Thresh percent above the low,
                            'change direction to up
                        ElseIf History(Idx).Close >= History(Idx - 1).Close And _
                                History(Idx).Close > History(Idx + 1).Close And _
                                (History(Idx).Close - History(LastLow).Close) / _
                                History(LastLow).Close > Thresh Then
                            CurrState = 1
                            LastHigh = Idx
                            For LastTemp = LastLow To Idx Step -1
                                Result(LastTemp) = History(LastLow).Close + _
                                (History(Idx).Close - History(LastLow).Close) * _
                                ((LastLow - LastTemp) / (LastLow - Idx))

                            Next
                        End If
                    End If
                Next
                'The above loop checks all bars except the current one
                'The below two code blocks deal with the latest Bar
                If CurrState = 1 Then
                    UpDown = False
                    If History(0).Close >= History(1).Close Then
                        If LastHigh > -1 Then
                            If History(0).Close > History(LastHigh).Close Then
                                LastHigh = 0
                                UpDown = True
                            End If
                        Else
                            LastHigh = 0
                            UpDown = True
                        End If
                    End If
                    If UpDown Then
                        For LastTemp = LastLow To 0 Step -1
                            Result(LastTemp) = History(LastLow).Close + _
                                (History(0).Close - History(LastLow).Close) * _
                                ((LastLow - LastTemp) / (LastLow - 0))
                        Next
                    ElseIf History(0).Close <= History(1).Close And _
                            (History(LastHigh).Close - History(0).Close) / _
                            History(LastHigh).Close > Thresh Then
                        CurrState = 2
                        LastLow = 0
                        For LastTemp = LastHigh To 0 Step -1
                            Result(LastTemp) = History(LastHigh).Close - _
                                (History(LastHigh).Close - History(0).Close) * _
                                ((LastHigh - LastTemp) / (LastHigh - 0))
                        Next
                    End If
                Else 'In this case CurrState = 2
                    UpDown = False
                    If History(0).Close <= History(1).Close Then
                        If LastLow > -1 Then
                            If History(0).Close < History(LastLow).Close Then
                                LastLow = 0
                                UpDown = True
                            End If
                        Else
                            LastLow = 0
                            UpDown = True
                        End If
                    End If
                    If UpDown Then
                        For LastTemp = LastHigh To 0 Step -1
                            Result(LastTemp) = History(LastHigh).Close - _
                                (History(LastHigh).Close - History(0).Close) * _
                                ((LastHigh - LastTemp) / (LastHigh - 0))
                        Next
                    ElseIf History(0).Close >= History(1).Close And _
                            (History(0).Close - History(LastLow).Close) / _
                            History(LastLow).Close > Thresh Then
                        CurrState = 1
                        LastHigh = 0
                        For LastTemp = LastLow To 0 Step -1
                            Result(LastTemp) = History(LastLow).Close + _
                                (History(0).Close - History(LastLow).Close) * _
                                ((LastLow - LastTemp) / (LastLow - 0))
                        Next
                    End If
                End If
                'Bars after the last extreme are set to -1 to show the
                'line is not yet determined there
                If CurrState = 1 Then
                    If LastHigh > 0 Then
                        For LastTemp = LastHigh - 1 To 0 Step -1
                            Result(LastTemp) = -1
                        Next
                    End If
                Else
                    If LastLow > 0 Then
                        For LastTemp = LastLow - 1 To 0 Step -1
                            Result(LastTemp) = -1
                        Next
                    End If
                End If
                DebugX = 1
                ' UpThruBar indexes Result directly once negated, so it must lie between 0 and
                ' -(NumBars - 1).
                ZigZagCalc.Value = Result(0 - UpThruBar)
                If ZigZagCalc.Value > -1 Then
                    ZigZagCalc.RC = SMA_RC_GOOD
                Else
                    ZigZagCalc.RC = SMA_RC_UNABLE
                End If
            Else
                ZigZagCalc.RC = SMA_RC_UNABLE
                ' Too few bars report a Value of 1 with SMA_RC_UNABLE.
                ZigZagCalc.Value = 1
            End If
        Else
            ZigZagCalc.RC = SMA_RC_UNABLE
            ZigZagCalc.Value = 1
        End If

        Return ZigZagCalc

    End Function

    ''' <summary>
    ''' Same trace as CalcZigZagClose, but on bar ranges: peaks are judged and drawn on High and
    ''' troughs on Low. The threshold compares a high against a low.
    ''' </summary>
    Public Function CalcZigZagRange(ByVal UpThruBar As Integer, ByVal Thresh As Double) As CalcResult
        Dim UpDown As Boolean
        Dim Idx As Long
        Dim LastHigh As Long = -1
        Dim LastLow As Long = -1
        Dim ZigZagCalc As CalcResult
        Dim CurrState As Short = 0
        Dim Result() As Double
        Dim LastTemp As Long

        'The zig zag is traced from the oldest bar to the latest one,
        'finding the highs and lows and interpolating the line between them.
        UpDown = False
        If History IsNot Nothing Then
            If NumBars > 1 Then
                ReDim Result(NumBars)
                CurrState = 0
                LastHigh = NumBars - 1
                LastLow = NumBars - 1
                For Idx = NumBars - 1 To 1 Step -1
                    If CurrState = 0 Then
                        'Determine the initial direction, Up trend or Down Trend
                        If (History(Idx).High - History(LastLow).Low) / History(LastLow).Low > Thresh Then
                            CurrState = 1
                        End If
                        If (History(LastHigh).High - History(Idx).Low) / History(LastHigh).High > Thresh Then
                            CurrState = 2
                        End If
                    ElseIf CurrState = 1 Then
                        'Find highest high that ends the current segment
                        UpDown = False
                        'If current bar is higher than the prior bar and the
                        'next bar, mark this bar as a high point
                        If History(Idx).High >= History(Idx - 1).High And _
                                History(Idx).High > History(Idx + 1).High Then
                            If LastHigh > -1 Then
                                If History(Idx).High > History(LastHigh).High Then
                                    LastHigh = Idx
                                    UpDown = True
                                End If
                            Else
                                LastHigh = Idx
                                UpDown = True
                            End If
                        End If
                        If UpDown Then
                            ' New High detected
                            'Interpolate the line from the last low to the current high
                            For LastTemp = LastLow To Idx Step -1
                                Result(LastTemp) = History(LastLow).Low + _
                                    ((History(Idx).High - History(LastLow).Low) * _
                                    ((LastLow - LastTemp) / (LastLow - Idx)))
                            Next
                            'If price drops more than thresh percent below the high,
                            'change direction to down
                        ElseIf History(Idx).Low <= History(Idx - 1).Low And _
                                History(Idx).Low < History(Idx + 1).Low And _
                                (History(LastHigh).High - History(Idx).Low) / _
                                History(LastHigh).High > Thresh Then
                            CurrState = 2
                            LastLow = Idx
                            For LastTemp = LastHigh To Idx Step -1
                                Result(LastTemp) = History(LastHigh).High - _
                                    ((History(LastHigh).High - History(Idx).Low) * _
                                    ((LastHigh - LastTemp) / (LastHigh - Idx)))
                            Next
                        End If
                    Else 'In this case CurrState = 2
                        'Find the lowest low to end the current segment
                        UpDown = False
                        If History(Idx).Low <= History(Idx - 1).Low And _
                                History(Idx).Low < History(Idx + 1).Low Then
                            If LastLow > -1 Then
                                If History(Idx).Low < History(LastLow).Low Then
                                    LastLow = Idx
                                    UpDown = True
                                End If
                            Else
                                LastLow = Idx
                                UpDown = True
                            End If
                        End If
                        If UpDown Then
                            For LastTemp = LastHigh To Idx Step -1
                                Result(LastTemp) = History(LastHigh).High - _
                                    ((History(LastHigh).High - History(Idx).Low) * _
                                    ((LastHigh - LastTemp) / (LastHigh - Idx)))
                            Next
                            'If price rises more than Thresh percent above the low,
                            'change direction to up
                        ElseIf History(Idx).High >= History(Idx - 1).High And _
                                History(Idx).High > History(Idx + 1).High And _
                                (History(Idx).High - History(LastLow).Low) / _
                                History(LastLow).Low > Thresh Then
                            CurrState = 1
                            LastHigh = Idx
                            For LastTemp = LastLow To Idx Step -1
                                Result(LastTemp) = History(LastLow).Low + _
                                    (History(Idx).High - History(LastLow).Low) * _
                                    ((LastLow - LastTemp) / (LastLow - Idx))

                            Next
                        End If
                    End If
                Next
                'The above loop checks all bars except the current one
                'The below two code blocks deal with the latest Bar
                If CurrState = 1 Then
                    UpDown = False
                    If History(0).High >= History(1).High Then
                        If LastHigh > -1 Then
                            If History(0).High > History(LastHigh).High Then
                                LastHigh = 0
                                UpDown = True
                            End If
                        Else
                            LastHigh = 0
                            UpDown = True
                        End If
                    End If
                    If UpDown Then
                        For LastTemp = LastLow To 0 Step -1
                            Result(LastTemp) = History(LastLow).Low + _
                                (History(0).High - History(LastLow).Low) * _
                                ((LastLow - LastTemp) / (LastLow - 0))
                        Next
                    ElseIf History(0).Low <= History(1).Low And _
                            (History(LastHigh).High - History(0).Low) / _
                            History(LastHigh).High > Thresh Then
                        CurrState = 2
                        LastLow = 0
                        For LastTemp = LastHigh To 0 Step -1
                            Result(LastTemp) = History(LastHigh).High - _
                                (History(LastHigh).High - History(0).Low) * _
                                ((LastHigh - LastTemp) / (LastHigh - 0))
                        Next
                    End If
                Else 'In this case CurrState = 2
                    UpDown = False
                    If History(0).Low <= History(1).Low Then
                        If LastLow > -1 Then
                            If History(0).Low < History(LastLow).Low Then
                                LastLow = 0
                                UpDown = True
                            End If
                        Else
                            LastLow = 0
                            UpDown = True
                        End If
                    End If
                    If UpDown Then
                        For LastTemp = LastHigh To 0 Step -1
                            Result(LastTemp) = History(LastHigh).High - _
                                (History(LastHigh).High - History(0).Low) * _
                                ((LastHigh - LastTemp) / (LastHigh))
                        Next
                    ElseIf History(0).High >= History(1).High And _
                            (History(0).High - History(LastLow).Low) / _
                            History(LastLow).Low > Thresh Then
                        CurrState = 1
                        LastHigh = 0
                        For LastTemp = LastLow To 0 Step -1
                            Result(LastTemp) = History(LastLow).Low + _
                                (History(0).High - History(LastLow).Low) * _
                                ((LastLow - LastTemp) / (LastLow))
                        Next
                    End If
                End If
                'Bars after the last extreme are set to -1 to show the
                'line is not yet determined there
                If CurrState = 1 Then
                    If LastHigh > 0 Then
                        For LastTemp = LastHigh - 1 To 0 Step -1
                            Result(LastTemp) = -1
                        Next
                    End If
                Else
                    If LastLow > 0 Then
                        For LastTemp = LastLow - 1 To 0 Step -1
                            Result(LastTemp) = -1
                        Next
                    End If
                End If
                ZigZagCalc.Value = Result(0 - UpThruBar)
                If ZigZagCalc.Value > -1 Then
                    ZigZagCalc.RC = SMA_RC_GOOD
                Else
                    ZigZagCalc.RC = SMA_RC_UNABLE
                End If
            Else
                ZigZagCalc.RC = SMA_RC_UNABLE
                ZigZagCalc.Value = 1
            End If
        Else
            ZigZagCalc.RC = SMA_RC_UNABLE
            ZigZagCalc.Value = 1
        End If

        Return ZigZagCalc

    End Function

    ''' <summary>
    ''' Lowest low over Periods bars from UpThruBar back; lows ranging from 47 to 52 give 47.
    ''' </summary>
    Public Function CalcDonchianLower(ByVal UpThruBar As Integer, ByVal Periods As Integer) As CalcResult
        Dim IsError As Boolean
        Dim DonchianLower As CalcResult
        Dim Highest As Double = -999999999
        Dim Count As Integer
        Dim Lowest As Double = 999999999

        IsError = False
        If UpThruBar > 0 Then
            IsError = True
        End If
        ' Window rule as in CalcCMF. Every failure here sets SMA_RC_UNABLE.
        If 0 - UpThruBar + Periods >= BarCount - 1 Then
            IsError = True
        End If

        If IsError = False Then
            For Count = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                If History(Count).High > Highest Then
                    Highest = History(Count).High
                End If
                If History(Count).Low < Lowest Then
                    Lowest = History(Count).Low
                End If
            Next Count
            ' The sentinel survives only when the loop never ran (Periods of 0 or less) or every
            ' low was at least 999999999.
            If Lowest < 999999999 Then
                DonchianLower.RC = SMA_RC_GOOD
                DonchianLower.Value = Lowest
            Else
                DonchianLower.RC = SMA_RC_INCOMPLT
                DonchianLower.Value = -1
            End If
        Else
            DonchianLower.Value = -1
            If IsError Then
                DonchianLower.RC = SMA_RC_UNABLE
            Else
                DonchianLower.RC = SMA_RC_INVPARMS
            End If
        End If

        Return DonchianLower

    End Function

    ''' <summary>
    ''' Highest high over the same window; highs topping out at 52 give 52.
    ''' </summary>
    Public Function CalcDonchianUpper(ByVal UpThruBar As Integer, ByVal Periods As Integer) As CalcResult
        Dim IsError As Boolean
        Dim DonchianUpper As CalcResult
        Dim Highest As Double = -999999999
        Dim Count As Integer
        Dim Lowest As Double = 999999999

        IsError = False
        If UpThruBar > 0 Then
            IsError = True
        End If
        If 0 - UpThruBar + Periods >= BarCount - 1 Then
            IsError = True
        End If

        If IsError = False Then
            For Count = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                If History(Count).High > Highest Then
                    Highest = History(Count).High
                End If
                If History(Count).Low < Lowest Then
                    Lowest = History(Count).Low
                End If
            Next Count
            If Lowest < 999999999 Then
                DonchianUpper.RC = SMA_RC_GOOD
                DonchianUpper.Value = Highest
            Else
                DonchianUpper.RC = SMA_RC_INCOMPLT
                DonchianUpper.Value = -1
            End If
        Else
            DonchianUpper.Value = -1
            If IsError Then
                DonchianUpper.RC = SMA_RC_UNABLE
            Else
                DonchianUpper.RC = SMA_RC_INVPARMS
            End If
        End If

        Return DonchianUpper

    End Function

    ''' <summary>
    ''' Midpoint of that highest high and lowest low: 52 and 47 give 49.5.
    ''' </summary>
    Public Function CalcDonchianMid(ByVal UpThruBar As Integer, ByVal Periods As Integer) As CalcResult
        Dim IsError As Boolean
        Dim DonchianMid As CalcResult
        Dim Highest As Double = -999999999
        Dim Count As Integer
        Dim Lowest As Double = 999999999

        IsError = False
        If UpThruBar > 0 Then
            IsError = True
        End If
        If 0 - UpThruBar + Periods >= BarCount - 1 Then
            IsError = True
        End If

        If IsError = False Then
            For Count = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                If History(Count).High > Highest Then
                    Highest = History(Count).High
                End If
                If History(Count).Low < Lowest Then
                    Lowest = History(Count).Low
                End If
            Next Count
            If Lowest < 999999999 Then
                DonchianMid.RC = SMA_RC_GOOD
                DonchianMid.Value = (Highest + Lowest) / 2
            Else
                DonchianMid.RC = SMA_RC_INCOMPLT
                DonchianMid.Value = -1
            End If
        Else
            DonchianMid.Value = -1
            If IsError Then
                DonchianMid.RC = SMA_RC_UNABLE
            Else
                DonchianMid.RC = SMA_RC_INVPARMS
            End If
        End If

        Return DonchianMid

    End Function

    ''' <summary>
    ''' Commodity channel index at UpThruBar: the distance of the bar's typical price from the mean
    ''' typical price over Periods bars, in units of 0.015 times the mean absolute deviation. A mean
    ''' of 100, a deviation of 2 and a current typical price of 103 give 3 / 0.03 = 100.
    ''' </summary>
    Public Function CalcCCI(ByVal UpThruBar As Integer, ByVal Periods As Integer) As CalcResult
        Dim IsError As Boolean
        Dim CCI As CalcResult
        Dim Count As Integer
        Dim CurrentTypicalPrice As Double
        Dim TypicalPriceAverage As Double = 0
        Dim HighestTypicalPrice As Double = -99999
        Dim LowestTypicalPrice As Double = 99999
        Dim MeanDeviationMultiplier As Double
        Dim CCIValue As Double
        Dim AverageMeanDeviation As Double

        IsError = False
        If UpThruBar > 0 Then
            IsError = True
        End If
        ' Window rule as in CalcCMF.
        If 0 - UpThruBar + Periods >= BarCount - 1 Then
            IsError = True
        End If
        If IsError = False Then
            TypicalPriceAverage = 0

            For Count = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                TypicalPriceAverage = TypicalPriceAverage + (History(Count).High + _
                            History(Count).Low + History(Count).Close) / 3
            Next Count
            TypicalPriceAverage = TypicalPriceAverage / Periods
            AverageMeanDeviation = 0
            For Count = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                CurrentTypicalPrice = (History(Count).High + _
                            History(Count).Low + History(Count).Close) / 3
                AverageMeanDeviation = AverageMeanDeviation + _
                Math.Abs(CurrentTypicalPrice - TypicalPriceAverage)
            Next Count
            AverageMeanDeviation = AverageMeanDeviation / Periods
            CurrentTypicalPrice = (History(0 - UpThruBar).High + _
                        History(0 - UpThruBar).Low + _
                        History(0 - UpThruBar).Close) / 3
            CCI.RC = SMA_RC_GOOD
            If AverageMeanDeviation = 0 Then
                ' A flat window: every typical price sits on the average, so 0.
                CCI.Value = 0
            Else
                CCI.Value = (CurrentTypicalPrice - TypicalPriceAverage) / _
                    (0.015 * AverageMeanDeviation)
            End If
        Else
            CCI.Value = -1
            If IsError Then
                CCI.RC = SMA_RC_UNABLE
            Else
                CCI.RC = SMA_RC_INVPARMS
            End If
        End If

        Return CCI

    End Function

    ''' <summary>
    ''' Prepares History for bulk loading. It allocates Barcount slots, counts them all as bars at
    ''' once, and points QuickAddBar at the oldest slot. Existing bars are discarded and no events
    ''' are raised.
    ''' </summary>
    Public Sub QuickSize(ByVal Barcount As Integer)
        ReDim History(Barcount - 1)
        NumBars = Barcount
        Position = NumBars - 1
    End Sub

    ''' <summary>
    ''' Fills slots from oldest to newest, so bars must be passed oldest first: after QuickSize(3),
    ''' three calls fill indexes 2, 1 and 0. A fourth call indexes -1 and throws
    ''' IndexOutOfRangeException. NumBars already counts slots not yet filled.
    ''' </summary>
    Public Sub QuickAddBar(ByVal newbar As Bar)
        History(Position) = newbar
        Position = Position - 1
    End Sub

    ''' <summary>
    ''' Stochastic of RSI: where the current RSI sits between the highest and lowest RSI of the
    ''' Period bars ending at UpThruBar, on a 0 to 1 scale. Period also serves as the RSI period.
    ''' RSIs of 40 and 70 with a current value of 55 give 0.5. No return type is declared, so the
    ''' CalcResult comes back as Object.
    ''' </summary>
    Public Function CalcStochRSI(ByVal UpThruBar As Integer, _
            ByVal Period As Integer)
        Dim Idx As Integer
        Dim RSIValue As Double
        Dim BarIdx As Integer
        Dim Result As Integer
        Dim Val1 As Double
        Dim Lowest As Double = 999999
        Dim Highest As Double = -999999
        Dim CurrRSI As Double = -999999
        Dim BarCalcLimit As Integer
        Dim StochRSI As CalcResult

        BarCalcLimit = BarCount - Period - 1
        If BarCalcLimit > 0 - UpThruBar Then
            ' Idx counts down, so BarIdx walks from UpThruBar to Period - 1 bars older. Each
            ' CalcRSI call may read or fill the RSI cache.
            For Idx = 0 To 0 - (Period - 1) Step -1
                BarIdx = UpThruBar + Idx
                Dim CalcRes As CalcResult = CalcRSI(BarIdx, Period)
                ' An RSI that fails CalcRSI's 100-bar check is left out of the range. If the
                ' current one fails, CurrRSI keeps its mark and the result is SMA_RC_INCOMPLT.
                If CalcRes.RC >= 0 Then
                    RSIValue = CalcRes.Value
                    If Idx = 0 Then
                        CurrRSI = RSIValue
                    End If
                    If RSIValue > Highest Then
                        Highest = RSIValue
                    End If
                    If RSIValue < Lowest Then
                        Lowest = RSIValue
                    End If
                Else
                    Result = 2
                End If
            Next Idx
            ' A flat RSI range also gives SMA_RC_INCOMPLT with -1 instead of dividing by zero.
            If Highest <> -999999 And Lowest <> 999999 And CurrRSI <> -999999 And _
                    Highest - Lowest <> 0 Then
                StochRSI.Value = (CurrRSI - Lowest) / (Highest - Lowest)
                StochRSI.RC = SMA_RC_GOOD
            Else
                StochRSI.RC = SMA_RC_INCOMPLT
                StochRSI.Value = -1
            End If
        Else
            StochRSI.Value = -1
            StochRSI.RC = SMA_RC_UNABLE
        End If

        Return StochRSI
    End Function

    ''' <summary>
    ''' MACD at UpThruBar: the fast minus slow EMA of the close, a signal line that is an EMA of the
    ''' MACD values, and their difference. The MACD series for the 101 bars ending at UpThruBar is
    ''' stored as closes in a scratch LAHist so that CalcEMA can run on it.
    ''' </summary>
    Public Function CalcMACD(ByVal UpThruBar As Integer, _
                             ByVal FastPeriods As Integer, _
                             ByVal SlowPeriods As Integer, _
                             ByVal SignalPeriods As Integer) As CalcMACDResult
        Dim temp As New LAHist("MACD", Period, TickSize)       ' We need a place to store small lists of data
        Dim intCalcBar As Integer           ' Used as an index for the For...Next loop
        Dim EMA As CalcResult
        Dim MACDValue As Double
        Dim Signal As Double
        Dim Histogram As Double
        Dim MACDValueBar As Bar
        Dim TempBar As Bar
        TempBar = New Bar
        MACDValueBar = New Bar


        Dim valReturn As CalcMACDResult

        ' BarCount must exceed 150 plus the bars before UpThruBar, so more than 150 bars at
        ' UpThruBar 0. This leaves room for 101 MACD values, each needing its own EMA warm-up.
        If Me.BarCount > 150 - UpThruBar Then     ' We will need to reconsider the +150 if I default things future

            '
            ' first, we will need to calculate our MACD series before we can compute the
            ' signal line.
            '
            ' value from -upThruBar (i.e. the most recent) to -upthrubar-100 (i.e. going back 100 from most recent)
            '
            For intCalcBar = UpThruBar - 100 To UpThruBar

                Dim fast As Double? = Nothing
                Dim slow As Double? = Nothing

                MACDValueBar = Me.GetBar(intCalcBar).Bar
                ' We will always keep our minimum bar count available high enough so as not to worry about
                ' insufficient calculated bars
                EMA = Me.CalcEMA(LA_CLOSE, intCalcBar, FastPeriods)
                ' Only bars where both EMAs return an RC of 0 or more become scratch bars; a bar
                ' with either EMA failing is skipped.
                If EMA.RC >= 0 Then fast = EMA.Value
                EMA = Me.CalcEMA(LA_CLOSE, intCalcBar, SlowPeriods)
                If EMA.RC >= 0 Then slow = EMA.Value

                If fast.HasValue And slow.HasValue Then
                    MACDValue = fast.GetValueOrDefault - slow.GetValueOrDefault
                    TempBar = New Bar
                    TempBar.Close = MACDValue
                    TempBar.BarDtTm = MACDValueBar.BarDtTm
                    temp.AddBar(TempBar, True)
                End If

            Next intCalcBar

            ' Now, compute the signal
            '
            ' MACD
            intCalcBar = UpThruBar
            Dim fast1 As Double? = Nothing
            Dim slow1 As Double? = Nothing

            MACDValueBar = Me.GetBar(intCalcBar).Bar
            ' We will always keep our minimum bar count available high enough so as not to worry about
            ' insufficient calculated bars
            EMA = Me.CalcEMA(LA_CLOSE, intCalcBar, FastPeriods)
            If EMA.RC >= 0 Then fast1 = EMA.Value
            EMA = Me.CalcEMA(LA_CLOSE, intCalcBar, SlowPeriods)
            If EMA.RC >= 0 Then slow1 = EMA.Value

            ' The MACD at UpThruBar is computed again here for the returned value.
            If fast1.HasValue And slow1.HasValue Then
                ' MACD
                MACDValue = fast1.GetValueOrDefault - slow1.GetValueOrDefault

                '
                ' Signal
                '
                EMA = temp.CalcEMA(LA_CLOSE, 0, SignalPeriods)
                If EMA.RC >= 0 Then
                    Dim PartialSignal As Double? = EMA.Value
                    valReturn.Signal = PartialSignal
                    Dim PartialHistogram As Double?
                    '
                    ' if partial signal is null, change to zero
                    '
                    If PartialSignal.HasValue = False Then PartialSignal = 0
                    PartialHistogram = MACDValue - PartialSignal
                    valReturn.Histogram = PartialHistogram

                    '
                    valReturn.MACDValue = MACDValue
                    valReturn.RC = SMA_RC_GOOD
                Else
                    valReturn.RC = SMA_RC_UNABLE
                End If
            End If
        Else
            valReturn.RC = SMA_RC_UNABLE
        End If


        Return valReturn
    End Function

End Class
