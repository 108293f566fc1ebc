Option Explicit On
Imports System
Imports System.Math
Imports Logger

Public Class SecondHistory

    ''' <summary>
    ''' BarDtTm is the bar's time stamp. For intraday time bars it is the end of the interval.
    ''' Volume is summed within the bar, and TotVol is the feed's cumulative volume as last
    ''' reported.
    ''' </summary>
    Structure Bar
        Dim BarDtTm As Date

        Dim Open As Double

        Dim High As Double

        Dim Low As Double

        Dim Close As Double

        Dim Volume As Long

        Dim TotVol As Long
    End Structure


    Public Structure Stochastic_Compute
        Dim close As Double
        Dim lowestLow As Double
        Dim highestHigh As Double
        Dim K As Double
        Dim D As Double
    End Structure


    Public Structure RSI_Compute
        Dim positiveDiff As Double
        Dim negativeDiff As Double
        Dim firstAvgGain As Double
        Dim firstAvgLoss As Double
        Dim AvgGain As Double
        Dim AvgLoss As Double
        Dim RS As Double
        Dim RSI As Double
    End Structure


    Private i As Int32
    Private log As New Logger.Logger(My.Computer.FileSystem.SpecialDirectories.Desktop, False)

    ''' <summary>
    ''' MaxValue marks that no tick has arrived yet. The first tick's time is kept for good and
    ''' is later used by Add1MinBar to weight the volume of the minute it fell in.
    ''' </summary>
    Private earliestTickTime As Date = DateTime.MaxValue
    Private CurrBarrequestInitialOwnership As Boolean = True
    Private CurrbarmutexWasCreated As Boolean
    ''' <summary>
    ''' Ownership is requested at creation but granted only when this call creates the named
    ''' mutex. CurrbarmutexWasCreated records which case happened, and each constructor releases
    ''' ownership only in the first case.
    ''' </summary>
    Private CurrBarmutex As New Threading.Mutex(CurrBarrequestInitialOwnership, "CurrBarMutex", CurrbarmutexWasCreated)

    Private AddedTicksToBarDtTm As Date
    Private MinsOrTrds As Boolean
    ''' <summary>
    ''' Counts the ticks in the newest trade-count bar. It starts at 0 from the constructors, so
    ''' with history already loaded the first ticks extend the existing newest bar until Period
    ''' ticks are counted.
    ''' </summary>
    Private TradesInCurrBar As Int32
    Private HoldTickBar As Bar

    Private getRSI(500) As RSI_Compute

    Private getStochastic(500) As Stochastic_Compute

    ''' <summary>
    ''' Selectors for which bar field an average reads. LA_PIVOT is (High + Low + Close) / 3.
    ''' CalcSMA and CalcEMA accept only 1 through 6, so LA_CC is rejected there.
    ''' </summary>
    Public Const LA_OPEN As Int16 = 1
    Public Const LA_HIGH As Int16 = 2
    Public Const LA_LOW As Int16 = 3
    Public Const LA_CLOSE As Int16 = 4
    Public Const LA_VOLUME As Int16 = 5
    Public Const LA_PIVOT As Int16 = 6
    Public Const LA_CC As Int16 = 7
    Public Const SMA_RC_GOOD As Int16 = 0
    Public Const SMA_RC_UNABLE As Int16 = -8
    Public Const SMA_RC_INVPARMS As Int16 = -16
    Public Const SMA_RC_INCOMPLT As Int16 = 4

    ''' <summary>
    ''' BarEvent and NewTick are raised synchronously on the adding thread, usually while
    ''' CurrBarMutex is held. A slow handler therefore delays tick processing for every
    ''' instance. The mutex is re-entrant for its owner, so a handler that calls back into this
    ''' class on the same thread does not deadlock.
    ''' </summary>
    Public Event BarEvent(ByVal Symbol As String, ByVal Period As Int32, ByVal NewBar As Bar, ByVal PrevBar As Bar)
    Public Event NewTick(ByVal CurrBar As Bar)

    ''' <summary>
    ''' The array is kept newest first: History(0) is the latest bar and times fall as the index
    ''' rises. A relative bar number of 0 or less maps to History(-RelBar), so -1 is the bar
    ''' before the newest.
    ''' </summary>
    Private History() As Bar
    Private Sym As String
    Private ShortSym As String
    ''' <summary>
    ''' NumBars equals History.Length, as RemoveCurrentBar shrinks the array too.
    ''' GetBar(RelBar), SetBar and the indicators go by NumBars, while the date searches and
    ''' AddBar go by UBound(History).
    ''' </summary>
    Private NumBars As Int32
    ''' <summary>
    ''' Per is minutes per bar when MinsOrTrds is True and trades per bar when it is False.
    ''' </summary>
    Private Per As Int32
    ''' <summary>
    ''' -1 means AddBar may grow History without limit. A positive value caps it at that many
    ''' bars, and AddBar then drops the oldest bar to make room.
    ''' </summary>
    Private ArraySize As Int32 = -1
    Private TickSz As Double
    ''' <summary>
    ''' Keeps the latest tick time seen, even when ticks arrive out of order.
    ''' </summary>
    Private TickTm As DateTime = DateTime.MinValue
    Private Position As Integer
    ''' <summary>
    ''' Identifies the bar that Add1MinBar last created. The next two fields hold the times of
    ''' the earliest and latest minute bars folded into it, so out-of-order minutes set Open and
    ''' Close by time rather than by arrival.
    ''' </summary>
    Private CurrBigBarDtTm As DateTime = DateTime.MinValue
    Private CurrBigBarEarliestOpen As DateTime
    Private CurrBigBarLatestClose As DateTime
    ''' <summary>
    ''' Cumulative volume reported by the previous tick. When a new minute bar starts it is
    ''' copied to StartBarTotVol before this tick's total replaces it.
    ''' </summary>
    Private LastTotVol As Long
    Private StartBarTotVol As Long
    Private AccumVol As Long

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


    Public ReadOnly Property Period() As Int32
        Get
            Period = Per
        End Get
    End Property

    Public ReadOnly Property BarCount() As Int32
        Get
            BarCount = NumBars
        End Get
    End Property


    Public ReadOnly Property TickSize() As Double
        Get
            TickSize = TickSz
        End Get
    End Property

    Public ReadOnly Property LastTickTime() As DateTime
        Get
            LastTickTime = TickTm
        End Get
    End Property

    Public ReadOnly Property MinsOrTrades() As Boolean
        Get
            MinsOrTrades = MinsOrTrds
        End Get
    End Property


    Sub New(ByVal NewSymbol As String, ByVal Period As Int32, ByVal TickSize As Double)

        MyBase.New()

        ' In VB, field initializers run after MyBase.New, so the mutex and
        ' CurrbarmutexWasCreated are already set here. If another instance had already created
        ' the mutex, this one never owned it and must not release it.
        If CurrbarmutexWasCreated Then
            CurrBarmutex.ReleaseMutex()
        End If

        Sym = NewSymbol
        NumBars = 0
        History = Nothing
        Per = Period
        TickSz = TickSize
        MinsOrTrds = True
        TradesInCurrBar = 0
        ShortSym = ParseShortSym(NewSymbol)
        AddedTicksToBarDtTm = DateTime.MinValue
    End Sub


    Sub New(ByVal NewSymbol As String, ByVal Period As Int32, ByVal TickSize As Double, MinsOrTrades As Boolean)

        MyBase.New()

        If CurrbarmutexWasCreated Then
            CurrBarmutex.ReleaseMutex()
        End If

        Sym = NewSymbol
        NumBars = 0
        History = Nothing
        Per = Period
        TickSz = TickSize
        MinsOrTrds = MinsOrTrades
        TradesInCurrBar = 0
        ShortSym = ParseShortSym(NewSymbol)
        AddedTicksToBarDtTm = DateTime.MinValue
    End Sub


    ''' <summary>
    ''' SizeArray is stored as given, even 0 or negative. The five-argument overload keeps -1
    ''' (no limit) unless SizeArray is positive.
    ''' </summary>
    Sub New(ByVal NewSymbol As String, ByVal Period As Int32, ByVal TickSize As Double, ByVal SizeArray As Int32)

        MyBase.New()

        If CurrbarmutexWasCreated Then
            CurrBarmutex.ReleaseMutex()
        End If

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


    Sub New(ByVal NewSymbol As String, ByVal Period As Int32, ByVal TickSize As Double, ByVal SizeArray As Int32, ByVal MinsOrTrades As Boolean)

        MyBase.New()

        If CurrbarmutexWasCreated Then
            CurrBarmutex.ReleaseMutex()
        End If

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
        HoldTickBar.Open = 0
        HoldTickBar.Close = 0
        HoldTickBar.High = 0
        HoldTickBar.Low = 999999
        HoldTickBar.Volume = 0
        ShortSym = ParseShortSym(NewSymbol)
        AddedTicksToBarDtTm = DateTime.MinValue
    End Sub


    Public Sub Dispose()
    End Sub

    ''' <summary>
    ''' RelBar is 0 or negative when ValidBar is True. A failed date lookup sets it to 1.
    ''' </summary>
    Public Structure GetBarResult
        Dim ValidBar As Boolean
        Dim Bar As Bar
        Dim RelBar As Int32
    End Structure

    ' This overloaded GetBar routine gets the bar for the current cycle as of when the symbol was started for monitoring.
    Public Function GetBar(ByVal RelBar As Int32) As GetBarResult

        Dim Results As GetBarResult

        Results.RelBar = RelBar
        If Not History Is Nothing Then
            ' Valid positions run from 0 (the newest bar) down to -(NumBars - 1). Positive
            ' values fail, and a failed result carries zero prices and a time of MinValue.
            If RelBar <= 0 And Math.Abs(RelBar) < NumBars And NumBars > 0 Then
                Results.ValidBar = True
                Results.Bar = History(0 - RelBar)
            Else
                Results.ValidBar = False
                Results.Bar.BarDtTm = DateTime.MinValue
                Results.Bar.Open = 0.0
                Results.Bar.High = 0.0
                Results.Bar.Low = 0.0
                Results.Bar.Close = 0.0
                Results.Bar.Volume = 0
                Results.Bar.TotVol = 0
            End If
        Else
            Results.ValidBar = False
            Results.Bar.BarDtTm = DateTime.MinValue
            Results.Bar.Open = 0.0
            Results.Bar.High = 0.0
            Results.Bar.Low = 0.0
            Results.Bar.Close = 0.0
            Results.Bar.Volume = 0
            Results.Bar.TotVol = 0
        End If

        GetBar = Results

    End Function

    'This overloaded GetBar routine returns the bar that corresponds to the provided date/time.
    '  If an exact bar time match isn't found, the next oldest bar time is returned.
    Public Function GetBar(ByVal InDtTm As Date) As GetBarResult

        'Do a binary search for the bar we want
        Dim Lb, Ub, Hb, Cb As Int32
        Dim BarSearch As Boolean = False
        Dim BarNum As Int32 = -1
        Dim Results As GetBarResult

        If Not History Is Nothing Then
            ' The search spans the whole array up to UBound, not just NumBars.
            Ub = UBound(History)
            Lb = 0
            ' Binary search over an array sorted newest first. A bar is reported only on an
            ' exact time match. Otherwise ValidBar is False and RelBar is 1, which
            ' GetBar(RelBar) always rejects.
            Do While Not BarSearch
                If History(Lb).BarDtTm = InDtTm Then
                    'We've found the bar
                    BarNum = Lb
                    BarSearch = True
                ElseIf History(Ub).BarDtTm = InDtTm Then
                    'We've found the bar
                    BarNum = Ub
                    BarSearch = True
                End If
                ' The time is newer than the newest bar in range, or older than the oldest, so
                ' no match is possible.
                If InDtTm > History(Lb).BarDtTm Or InDtTm < History(Ub).BarDtTm Then
                    BarSearch = True
                End If

                If Not BarSearch Then
                    'Didn't find a match yet, so try narrowing the search range
                    Hb = Ub - Lb + 1
                    ' Both ends were compared at the top of this pass, so two adjacent slots
                    ' with no match means the time is absent.
                    If Hb > 2 Then
                        'Range not yet fully narrowed, so continue narrowing
                        Cb = Int(Hb / 2) + Lb
                        ' Times fall as the index rises, so an equal or later time lies
                        ' between Lb and Cb. For example, Lb 0 and Ub 9 give Hb 10 and Cb 5.
                        If InDtTm >= History(Cb).BarDtTm Then
                            Ub = Cb
                        Else
                            Lb = Cb
                        End If
                    Else
                        'Search range is fully narrowed
                        BarSearch = True
                    End If
                End If
            Loop
        End If

        If BarNum > -1 Then
            Results.Bar = History(BarNum)
            Results.ValidBar = True
            Results.RelBar = 0 - BarNum
        Else
            Results.ValidBar = False
            Results.RelBar = 1
        End If

        GetBar = Results

    End Function

    ''' <summary>
    ''' FirstBar and LastBar are relative bar numbers, 0 or negative. On failure both are -1,
    ''' which is also a valid position, so check ValidDate first.
    ''' </summary>
    Public Structure FirstLastResult
        Dim ValidDate As Boolean
        Dim FirstBar As Integer
        Dim LastBar As Integer
    End Structure

    Public Function GetFirstLastBar(InDate As Date) As FirstLastResult
        'Do a binary search for the first and last bar starting with the provided date (to midnight of that day)

        Dim Lb, Ub, Hb, Cb As Int32
        Dim Search As Boolean = False
        Dim FirstBar As Integer = -1
        Dim LastBar As Integer = -1
        Dim EODDtTm As Date
        Dim Results As FirstLastResult

        ' Assigning the short date string back to a Date drops the time of day, giving
        ' midnight. This relies on the current culture parsing its own short date format, and
        ' EODDtTm depends on the same round trip.
        InDate = InDate.ToShortDateString

        EODDtTm = (InDate.ToShortDateString + " 11:59:59 PM")
        If Not History Is Nothing Then

            'Find the last bar on the requested date
            Ub = UBound(History)
            Lb = 0
            Do While Not Search
                ' Bars on the same calendar day are matched by comparing short date strings.
                If InDate.ToShortDateString = History(Ub).BarDtTm.ToShortDateString Then
                    'We've found a bar on the requested date
                    If Ub = UBound(History) Then
                        LastBar = Ub
                        Search = True
                    ElseIf History(Ub).BarDtTm.ToShortDateString <> History(Ub + 1).BarDtTm.ToShortDateString Then
                        LastBar = Ub
                        Search = True
                    End If
                End If
                If InDate.ToShortDateString = History(Lb).BarDtTm.ToShortDateString Then
                    'We've found a bar on the requested date
                    If Lb = UBound(History) Then
                        'This is the last bar we have for the last date collected
                        LastBar = Ub
                        Search = True
                    ElseIf History(Lb).BarDtTm.ToShortDateString <> History(Lb + 1).BarDtTm.ToShortDateString Then
                        'This is the last bar for the search date
                        LastBar = Lb
                        Search = True
                    End If
                End If
                If InDate > History(Lb).BarDtTm Then
                    'All bars are before the requested date
                    Search = True
                End If
                If EODDtTm < History(Ub).BarDtTm Then
                    'All bars are after the requested date
                    Search = True
                End If
                If Not Search Then
                    'Didn't find a match yet, so try narrowing the search range
                    Hb = Ub - Lb + 1
                    If Hb > 2 Then
                        'Range not yet fully narrowed, so continue narrowing
                        Cb = Int(Hb / 2) + Lb
                        ' Moves Ub toward newer bars while the midpoint bar is still before
                        ' the requested day.
                        If InDate > History(Cb).BarDtTm Then
                            Ub = Cb
                        Else
                            Lb = Cb
                        End If
                    Else
                        'Search range is fully narrowed
                        Search = True
                    End If
                End If
            Loop

            'Now find the first bar on the requested date
            Ub = UBound(History)
            Lb = 0
            Search = False
            Do While Not Search
                If InDate.ToShortDateString = History(Ub).BarDtTm.ToShortDateString Then
                    'We've found a bar on the requested date
                    If Ub = 0 Then
                        FirstBar = Ub
                        Search = True
                    ElseIf History(Ub).BarDtTm.ToShortDateString <> History(Ub - 1).BarDtTm.ToShortDateString Then
                        FirstBar = Ub
                        Search = True
                    End If
                End If
                If InDate.ToShortDateString = History(Lb).BarDtTm.ToShortDateString Then
                    'We've found a bar on the requested date
                    If Lb = 0 Then
                        FirstBar = Lb
                        Search = True
                    ElseIf History(Lb).BarDtTm.ToShortDateString <> History(Lb - 1).BarDtTm.ToShortDateString Then
                        FirstBar = Lb
                        Search = True
                    End If
                End If
                If InDate > History(Lb).BarDtTm Then
                    'All bars are before the requested date
                    Search = True
                End If
                If EODDtTm < History(Ub).BarDtTm Then
                    'All bars are after the requested date
                    Search = True
                End If
                If Not Search Then
                    'Didn't find a match yet, so try narrowing the search range
                    Hb = Ub - Lb + 1
                    If Hb > 2 Then
                        'Range not yet fully narrowed, so continue narrowing
                        Cb = Int(Hb / 2) + Lb
                        If EODDtTm > History(Cb).BarDtTm Then
                            Ub = Cb
                        Else
                            Lb = Cb
                        End If
                    Else
                        'Search range is fully narrowed
                        Search = True
                    End If
                End If
            Loop
        End If

        ' The indices are negated into relative bar numbers and swapped into time order. If
        ' the day occupies indices 3 through 7, FirstBar becomes -7 (earliest) and LastBar
        ' becomes -3 (latest).
        If FirstBar > -1 And LastBar > -1 Then
            Results.ValidDate = True
            Results.LastBar = 0 - FirstBar
            Results.FirstBar = 0 - LastBar
        Else
            Results.ValidDate = False
            Results.LastBar = -1
            Results.FirstBar = -1
        End If

        GetFirstLastBar = Results

    End Function

    Public Function SetBar(ByVal BarNum As Int32, ByVal Bar As Bar) As Boolean

        SetBar = False

        If Not History Is Nothing Then
            ' BarNum is expected as a relative bar number, 0 or negative, and only its
            ' absolute value is range checked. The bar is overwritten without any time-order
            ' check and without raising an event.
            If Math.Abs(BarNum) < BarCount Then
                SetBar = True
                History(0 - BarNum) = Bar
            End If
        End If

    End Function

    'This routine adds a closed footprint bar to the historical collection
    Public Function AddBar(ByVal InBar As Bar, ByVal OverLayExistingBar As Boolean) As Boolean

        Dim i1, i2 As Int32
        Dim FBarFound As Boolean
        Dim NewBarIdx As Int32 = -1
        Dim NewBar As Boolean = False

        ' The first bar creates a one-element array whatever ArraySize is.
        If History Is Nothing Then
            ReDim History(0)
            History(0) = InBar
            NumBars = 1
            NewBarIdx = 0
            NewBar = True
        ElseIf OverLayExistingBar Or Not GetBar(InBar.BarDtTm).ValidBar Then
            i1 = 0
            i2 = UBound(History)
            FBarFound = False
            ' The scan runs from newest to oldest, so the first stored bar older than InBar is
            ' the slot where InBar goes. Bars after it shift one place older.
            Do While i1 <= i2
                If History(i1).BarDtTm = InBar.BarDtTm Then
                    'History collection exists and time matches the current bar, so replace the history bar with the current bar
                    If i1 = 0 Then
                        If History(i1).Open <> InBar.Open Or History(i1).High <> InBar.High Or
                            History(i1).Low <> InBar.Low Or History(i1).Close <> InBar.Close Or
                            History(i1).Volume <> InBar.Volume Then
                            RaiseEvent NewTick(InBar)
                        End If
                    End If
                    History(i1) = InBar
                    NewBar = False
                    FBarFound = True
                    Exit Do
                ElseIf InBar.BarDtTm > History(i1).BarDtTm Then
                    'History exists, but the current bar is older, so add the current bar before the history bar
                    Dim LastBar As Integer = UBound(History)
                    ' At capacity the array is not grown. The shift then overwrites the last
                    ' slot, dropping the oldest bar. For example, with ArraySize 3 holding
                    ' times t5, t4, t3, inserting t6 leaves t6, t5, t4.
                    If ArraySize = -1 Or NumBars < ArraySize Then
                        LastBar += 1
                        ReDim Preserve History(LastBar)
                    End If
                    'Move history forward 1
                    For i2 = LastBar - 1 To i1 Step -1
                        History(i2 + 1) = History(i2)
                    Next
                    History(i1) = InBar
                    NewBarIdx = i1
                    NewBar = True
                    FBarFound = True
                    NumBars = LastBar + 1
                    Exit Do
                ElseIf ArraySize = -1 Or NumBars < ArraySize Then
                    If i1 = UBound(History) Then
                        'History collection exists, and the current bar is younger than any history bars, so we need to add the bar to the end
                        Dim LastBar As Integer = UBound(History)
                        LastBar += 1
                        ReDim Preserve History(LastBar)
                        i1 += 1
                        History(i1) = InBar
                        NewBarIdx = i1
                        NewBar = True
                        FBarFound = True
                        NumBars = LastBar + 1
                        Exit Do
                    End If
                End If
                i1 += 1
            Loop
        Else
            NewBar = False
        End If

        ' BarEvent passes the inserted bar and the next older one. It is not raised for the
        ' very first bar or for a bar appended at the oldest end, because neither has an older
        ' neighbour.
        If NewBar And NumBars > 1 Then
            If NewBarIdx + 1 < NumBars Then
                RaiseEvent BarEvent(Symbol, Per, History(NewBarIdx), History(NewBarIdx + 1))
            End If
        End If

        Return NewBar

    End Function

    ''' <summary>
    ''' Always puts InBar at index 0 as the newest bar, without checking its time against
    ''' History(0) and without honoring ArraySize. The array grows by one element on every call.
    ''' </summary>
    Public Function AddNextBar(ByVal InBar As Bar) As Boolean
        Dim Cnt As Integer

        If History Is Nothing Then
            ReDim History(0)
        Else
            ReDim Preserve History(History.Length)

            For Cnt = UBound(History) To 1 Step -1
                History(Cnt) = History(Cnt - 1)
            Next
        End If

        History(0) = InBar
        NumBars = History.Length

        If NumBars > 1 Then
            RaiseEvent BarEvent(Symbol, Per, History(0), History(1))
        End If

        Return True
    End Function

    'This routine adds a closed one-min bar to the 'NumMins' minute bar
    Public Function Add1MinBar(ByVal In1MinBar As Bar) As Boolean

        Dim CurrBarDtTm As DateTime
        Dim GBR As GetBarResult
        Dim SBar As Bar
        Dim TOM As Integer
        Dim BarNo As Integer
        Dim BarClock As Integer
        Dim BarStartDtTm As DateTime
        Dim MDvar As DateTime
        Dim MsTicks As Long

        ' CurrBarMutex is a named system mutex, so every instance of this class, for every
        ' symbol, and any other process in the same session using that name, waits on this one
        ' lock. Finally releases it on every path, an exception from an event handler too, or
        ' all instances would block.
        CurrBarmutex.WaitOne()
        Try

            ' Rounds the minute bar to the nearest whole minute. 09:31:29 becomes 09:31:00 and
            ' 09:31:30 becomes 09:32:00.
            If In1MinBar.BarDtTm.Second > 0 Then
                If In1MinBar.BarDtTm.Second < 30 Then
                    In1MinBar.BarDtTm = New DateTime(In1MinBar.BarDtTm.Year, In1MinBar.BarDtTm.Month, In1MinBar.BarDtTm.Day, In1MinBar.BarDtTm.Hour, In1MinBar.BarDtTm.Minute, 0)
                Else
                    In1MinBar.BarDtTm = New DateTime(In1MinBar.BarDtTm.Year, In1MinBar.BarDtTm.Month, In1MinBar.BarDtTm.Day, In1MinBar.BarDtTm.Hour, In1MinBar.BarDtTm.Minute, 0)
                    In1MinBar.BarDtTm = In1MinBar.BarDtTm.AddMinutes(1)
                End If
            End If

            ' find the time of day this one-min bar is for
            TOM = In1MinBar.BarDtTm.TimeOfDay.TotalMinutes

            ' given the time of the 1-min bar and the size of the bars to be generated, find the bar # within the day that we should be working on
            BarNo = Int(TOM / Per)
            If TOM / Per > Int(TOM / Per) Then BarNo += 1

            ' find the date of the 1-min bar
            BarStartDtTm = New DateTime(In1MinBar.BarDtTm.Year, In1MinBar.BarDtTm.Month, In1MinBar.BarDtTm.Day, 0, 0, 0)

            ' add minutes to account for where the current bar starts
            BarStartDtTm = BarStartDtTm.AddMinutes(BarNo * Per)

            ' get the current big bar and its time
            GBR = GetBar(BarStartDtTm)

            If GBR.ValidBar Then
                SBar = GBR.Bar

                ' adjust the minute bar for this current 1 min bar
                If In1MinBar.High > SBar.High Then SBar.High = In1MinBar.High
                If In1MinBar.Low < SBar.Low Then SBar.Low = In1MinBar.Low
                SBar.Volume += In1MinBar.Volume

                ' Open and Close are reordered by minute time only for the bar this method created
                ' last. For any other existing bar, such as one built from ticks, the branch below
                ' takes the minute as the latest: Open stays and Close is this minute's close.
                If CurrBigBarDtTm = BarStartDtTm Then
                    If In1MinBar.BarDtTm < CurrBigBarEarliestOpen Then
                        SBar.Open = In1MinBar.Open
                        CurrBigBarEarliestOpen = In1MinBar.BarDtTm
                    End If
                    If In1MinBar.BarDtTm > CurrBigBarLatestClose Then
                        SBar.Close = In1MinBar.Close
                        If In1MinBar.TotVol > 0 Then
                            SBar.TotVol = In1MinBar.TotVol
                        End If
                        CurrBigBarLatestClose = In1MinBar.BarDtTm
                    End If
                    ' This applies only when the first tick came 1 to 59 seconds before this
                    ' minute's stamp. With the first tick at 09:31:20 and the minute at 09:32:00,
                    ' BarClock is 40, so 20/60 of the minute's volume (100 of 300) is added on top
                    ' of the full amount already added. The Double result is converted to Long.
                    If earliestTickTime < In1MinBar.BarDtTm Then
                        BarClock = (DateDiff(DateInterval.Second, earliestTickTime, In1MinBar.BarDtTm))
                        If BarClock > 0 And BarClock < 60 Then
                            SBar.Volume = SBar.Volume + ((60 - BarClock) / 60 * In1MinBar.Volume)
                        End If
                    End If
                    SetBar(GBR.RelBar, SBar)
                Else
                    SBar.Close = In1MinBar.Close
                    If In1MinBar.High > SBar.High Then SBar.High = In1MinBar.High
                    If In1MinBar.Low < SBar.Low Then SBar.Low = In1MinBar.Low
                    If earliestTickTime < In1MinBar.BarDtTm Then
                        BarClock = (DateDiff(DateInterval.Second, earliestTickTime, In1MinBar.BarDtTm))
                        If BarClock > 0 And BarClock < 60 Then
                            SBar.Volume = SBar.Volume + ((60 - BarClock) / 60 * In1MinBar.Volume)
                        End If
                    End If
                    SetBar(GBR.RelBar, SBar)
                End If
            Else
                SBar.BarDtTm = BarStartDtTm
                SBar.Open = In1MinBar.Open
                SBar.Close = In1MinBar.Close
                SBar.High = In1MinBar.High
                SBar.Low = In1MinBar.Low
                SBar.Volume = In1MinBar.Volume
                ' TotVol stays 0 when the minute bar reports no cumulative volume.
                If In1MinBar.TotVol > 0 Then
                    SBar.TotVol = In1MinBar.TotVol
                End If

                ' GetBar has just found no bar at this time, so AddBar inserts it in time order.
                ' At a full ArraySize, a bar older than every stored bar is not kept.
                AddBar(SBar, False)

                ' Starts tracking this bar so later minutes for it can be ordered by time.
                CurrBigBarDtTm = SBar.BarDtTm
                CurrBigBarEarliestOpen = In1MinBar.BarDtTm
                CurrBigBarLatestClose = In1MinBar.BarDtTm
            End If

        Finally
            CurrBarmutex.ReleaseMutex()
        End Try

    End Function


    Public Function AddTick(ByVal TickDtTm As DateTime, ByVal TickPrice As Double,
                        ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean
        Dim ATRes As Boolean = False
        ' MinsOrTrds True builds bars of Per minutes. False builds bars of Per trades each.
        If MinsOrTrds Then
            ATRes = AddTickForMinsBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
        Else
            ATRes = AddTickForTickBar(TickDtTm, TickPrice, TickIncVol, TickTotVol)
        End If
        Return ATRes
    End Function


    'This routine adds an unclosed footprint bar to the historical collection
    Public Function AddTickForSecsBar(ByVal TickDtTm As DateTime, ByVal TickPrice As Double,
                                 ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean

        Dim CurrBar As Bar
        Dim GuessBar As Bar
        Dim GetBarRes As GetBarResult
        Dim NewBar As Boolean

        CurrBarmutex.WaitOne()
        Try

            'Get the bar we're currently working with.  It could be bar #1 at the end, or it could be a bar in the middle
            GetBarRes = GetBar(0)

            If GetBarRes.ValidBar Then
                CurrBar = GetBarRes.Bar

                'We found a bar, now see if it's the current bar, or if we need to backfill
                If CurrBar.BarDtTm = TickDtTm Then
                    NewBar = False
                Else
                    NewBar = True
                End If
            Else
                'We need to create a new bar
                NewBar = True
            End If

            If NewBar Then
                'We need to create a new bar
                GuessBar.BarDtTm = TickDtTm
                GuessBar.Open = TickPrice
                GuessBar.High = TickPrice
                GuessBar.Low = TickPrice
                GuessBar.Close = TickPrice
                AddBar(GuessBar, True)
            Else
                'Existing bar
                If TickPrice > GetBarRes.Bar.High Then
                    CurrBar.High = TickPrice
                Else
                    CurrBar.High = GetBarRes.Bar.High
                End If
                If TickPrice < GetBarRes.Bar.Low Then
                    CurrBar.Low = TickPrice
                Else
                    CurrBar.Low = GetBarRes.Bar.Low
                End If
                CurrBar.Close = TickPrice
                History(0) = CurrBar
            End If

        Finally
            CurrBarmutex.ReleaseMutex()
        End Try
    End Function


    Public Function AddTickForMinsBar(ByVal TickDtTm As DateTime, ByVal TickPrice As Double,
                                 ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean

        Dim CurrBar As Bar
        Dim GuessBar As Bar
        Dim GetBarRes As GetBarResult
        Dim NewBar As Boolean = True
        Dim OpenTickDT, CloseTickDT As DateTime
        Dim MinsOfDay As Integer
        Dim BarHr, BarMin As Integer
        Dim NewBarDtTm As DateTime

        CurrBarmutex.WaitOne()
        Try

            If earliestTickTime = DateTime.MaxValue Then
                earliestTickTime = TickDtTm
            End If

            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If

            'Get the bar we're currently working with.  It could be bar #1 at the end, or it could be a bar in the middle
            Dim CreateBar As Boolean = False
            GetBarRes = GetBar(0)

            If GetBarRes.ValidBar Then
                CurrBar = GetBarRes.Bar

                ' For intraday periods the bar time marks the window's end. With Per 5, bar 09:35
                ' takes ticks from 09:30:00 up to, but not including, 09:35:00. For Per 1440 or
                ' more the window starts at the bar time and spans one day.
                If Per < 1440 Then
                    OpenTickDT = DateAdd(DateInterval.Minute, 0 - Per, CurrBar.BarDtTm)
                    CloseTickDT = CurrBar.BarDtTm
                Else
                    OpenTickDT = CurrBar.BarDtTm
                    CloseTickDT = DateAdd(DateInterval.Day, 1, OpenTickDT)
                End If
                If TickDtTm >= OpenTickDT And TickDtTm < CloseTickDT Then
                    Dim oldvol As Long = GetBarRes.Bar.Volume
                    CurrBar.BarDtTm = GetBarRes.Bar.BarDtTm
                    CurrBar.Open = GetBarRes.Bar.Open
                    If TickPrice > GetBarRes.Bar.High Then
                        CurrBar.High = TickPrice
                    Else
                        CurrBar.High = GetBarRes.Bar.High
                    End If
                    If TickPrice < GetBarRes.Bar.Low Then
                        CurrBar.Low = TickPrice
                    Else
                        CurrBar.Low = GetBarRes.Bar.Low
                    End If
                    CurrBar.Close = TickPrice
                    ' Volume accumulates the tick's increment, while TotVol is replaced by the
                    ' feed's running total.
                    CurrBar.Volume = GetBarRes.Bar.Volume + TickIncVol
                    CurrBar.TotVol = TickTotVol
                    History(0) = CurrBar
                    RaiseEvent NewTick(CurrBar)
                    AddedTicksToBarDtTm = CurrBar.BarDtTm
                Else
                    CreateBar = True 'have a bar, but not current so have create new bar
                End If
            Else
                'We need to create a new bar
                CreateBar = True
            End If
            ' A tick older than the newest bar's window fails both tests and is dropped. Only a
            ' tick at or after CloseTickDT, or the first tick with no history, starts a new bar.
            If CreateBar AndAlso ((Not GetBarRes.ValidBar) Or (GetBarRes.ValidBar And TickDtTm >= CloseTickDT)) Then 'this call when new day

                ' The bar end is the next Per boundary strictly after the tick's minute, and
                ' seconds are ignored. With Per 5, 09:32:10 gives 575 minutes (09:35). A tick at
                ' exactly 09:35:00 gives 580 (09:40), matching the half-open window above. For
                ' Per 1440 or more the bar is stamped at the tick's midnight, where its window
                ' above starts.
                MinsOfDay = TickDtTm.Hour * 60 + TickDtTm.Minute
                MinsOfDay = (Int(MinsOfDay / Per) + 1) * Per
                If Per >= 1440 Then MinsOfDay = 0
                BarHr = Int(MinsOfDay / 60)
                BarMin = MinsOfDay - (Int(MinsOfDay / 60) * 60)
                Dim time As String = TickDtTm.ToShortDateString + " " + CStr(BarHr) + ":" + BarMin.ToString("D2")

                NewBarDtTm = (TickDtTm.ToShortDateString)
                ' A boundary of 1440 minutes is midnight of the next day. For example, Per 60 and
                ' a tick at 23:15 give a bar at 00:00 the following day.
                If BarHr = 24 Then
                    BarHr = 0
                    NewBarDtTm = DateAdd(DateInterval.Day, 1, NewBarDtTm)
                End If

                ' Captures the cumulative volume from before this bar's first tick.
                StartBarTotVol = LastTotVol
                ' The bar time is rebuilt from a short date string plus H:MM text, so it depends
                ' on the current culture parsing its own date format.
                GuessBar.BarDtTm = (NewBarDtTm.ToShortDateString + " " + CStr(BarHr) + ":" + BarMin.ToString("D2"))
                GuessBar.Open = TickPrice
                GuessBar.High = TickPrice
                GuessBar.Low = TickPrice
                GuessBar.Close = TickPrice
                AccumVol = TickIncVol
                GuessBar.Volume = TickIncVol
                GuessBar.TotVol = TickTotVol
                AddBar(GuessBar, True)
                AddedTicksToBarDtTm = GuessBar.BarDtTm

            End If
            LastTotVol = TickTotVol
        Finally
            CurrBarmutex.ReleaseMutex()
        End Try

        Return NewBar

    End Function


    Public Function AddTickForTickBar(ByVal TickDtTm As DateTime, ByVal TickPrice As Double,
                                 ByVal TickIncVol As Long, ByVal TickTotVol As Long) As Boolean

        Dim CurrBar As Bar
        Dim GetBarRes As GetBarResult
        Dim RetVal As Boolean = True

        CurrBarmutex.WaitOne()
        Try


            If earliestTickTime = DateTime.MaxValue Then
                earliestTickTime = TickDtTm
            End If

            If TickDtTm > TickTm Then
                TickTm = TickDtTm
            End If

            'Get the bar we're currently working with.  It could be bar #1 at the end, or it could be a bar in the middle
            Dim CreateBar As Boolean = False
            GetBarRes = GetBar(0)

            If GetBarRes.ValidBar Then
                'Get the current bar
                If TradesInCurrBar < Period Then
                    CurrBar = GetBarRes.Bar

                    If TickPrice > GetBarRes.Bar.High Then
                        CurrBar.High = TickPrice
                    Else
                        CurrBar.High = GetBarRes.Bar.High
                    End If
                    If TickPrice < GetBarRes.Bar.Low Then
                        CurrBar.Low = TickPrice
                    Else
                        CurrBar.Low = GetBarRes.Bar.Low
                    End If
                    CurrBar.Close = TickPrice
                    CurrBar.Volume = GetBarRes.Bar.Volume + TickIncVol
                    CurrBar.TotVol = TickTotVol
                    LastTotVol = TickTotVol
                    History(0) = CurrBar
                    AddedTicksToBarDtTm = CurrBar.BarDtTm
                    RaiseEvent NewTick(CurrBar)
                    TradesInCurrBar += 1 'increment bar trade counter
                Else
                    CreateBar = True 'have a bar, but not current so have create new bar
                End If
            Else
                'We need to create a new bar
                CreateBar = True
            End If
            If CreateBar Then
                'We need to create a new bar
                CurrBar.BarDtTm = TickDtTm
                CurrBar.Open = TickPrice
                CurrBar.High = TickPrice
                CurrBar.Low = TickPrice
                CurrBar.Close = TickPrice
                CurrBar.Volume = TickIncVol
                CurrBar.TotVol = TickTotVol
                ' AddNextBar always makes this the newest bar, regardless of timestamps or
                ' ArraySize.
                AddNextBar(CurrBar)
                AddedTicksToBarDtTm = CurrBar.BarDtTm
                TradesInCurrBar = 1 'int the new bar so set trade counter to 1
            End If

        Finally
            CurrBarmutex.ReleaseMutex()
        End Try

        Return RetVal

    End Function

    Public Function RemoveCurrentBar() As Boolean
        Dim i As Int32

        RemoveCurrentBar = True

        If Not History Is Nothing Then
            ' The only remaining bar is never removed.
            If NumBars > 1 Then
                ' Bars shift one place toward index 0, and the array drops its last slot, which
                ' would still hold a copy of the previously oldest bar.
                For i = 0 To UBound(History) - 1
                    History(i) = History(i + 1)
                Next
                NumBars -= 1
                ReDim Preserve History(NumBars - 1)
            Else
                RemoveCurrentBar = False
            End If
        Else
            RemoveCurrentBar = False
        End If

        Return RemoveCurrentBar

    End Function

    Private Function ParseShortSym(FullSymbol As String) As String

        ' Upper-cases and trims, strips up to two trailing digits, then drops one more
        ' trailing character. For example, "XYZ24" becomes "XYZ2", then "XYZ", then "XY".
        FullSymbol = Trim(FullSymbol.ToUpper)
        'Parse the contract month off the end
        If FullSymbol.Length > 1 Then
            If FullSymbol.Substring(FullSymbol.Length - 1, 1) >= "0" And FullSymbol.Substring(FullSymbol.Length - 1, 1) <= "9" Then
                FullSymbol = FullSymbol.Substring(0, FullSymbol.Length - 1)
            End If
        End If
        If FullSymbol.Length > 1 Then
            If FullSymbol.Substring(FullSymbol.Length - 1, 1) >= "0" And FullSymbol.Substring(FullSymbol.Length - 1, 1) <= "9" Then
                FullSymbol = FullSymbol.Substring(0, FullSymbol.Length - 1)
            End If
        End If

        'Start by removing non-month letters from the end
        Select Case FullSymbol.Length
            Case Is > 1
                FullSymbol = FullSymbol.Substring(0, FullSymbol.Length - 1)
        End Select

        Return FullSymbol.Trim

    End Function

    ''' <summary>
    ''' RC is SMA_RC_GOOD (0), SMA_RC_INCOMPLT (4), SMA_RC_UNABLE (-8) or SMA_RC_INVPARMS (-16).
    ''' Most failures also return a Value of -1.0, so a genuine result at or below -1 is
    ''' reported as INCOMPLT.
    ''' </summary>
    Public Structure CalcResult
        Dim RC As Int16
        Dim Value As Double
    End Structure

    Public Structure CalcADXResult
        Dim RC As Int16
        Dim ADXValue As Double
        Dim DIPlusValue As Double
        Dim DIMinusValue As Double
    End Structure


    Public Function CalcSMA(OHLCV As Int16, UpThruBar As Int32, Period As Int32) As CalcResult

        'This subroutine calculates a simple moving average
        Dim i As Int32
        Dim AvgPrice As Double
        Dim SumPrices As Double
        Dim SumPtr As Int32
        Dim TickPrice As Double
        Dim BadParm As Boolean = False
        Dim TickPriceBD As Boolean = False

        Dim MAv As CalcResult

        ' UpThruBar is a relative bar number: 0 is the newest bar and positive values are
        ' refused. The window covers Period bars counting back from it.
        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            TickPriceBD = True
        End If

        If UpThruBar < (0 - (NumBars - 1)) Then 'Backfill only goes back to bar 1
            BadParm = True
        End If

        ' Bars -UpThruBar through -UpThruBar + Period - 1 must exist. For example, UpThruBar
        ' -2 and Period 10 read indices 2 through 11, so 12 bars are needed.
        If NumBars < (0 - UpThruBar + Period) Then 'Make sure we have enough bars to compute the requested SMA
            BadParm = True
        End If

        If OHLCV < LA_OPEN Or OHLCV > LA_PIVOT Then 'Price indicator is invalid
            TickPriceBD = True
        End If

        If Not TickPriceBD And Not BadParm Then
            AvgPrice = 0
            SumPtr = 0
            For i = 0 - UpThruBar To (0 - UpThruBar + Period - 1)
                If OHLCV = LA_OPEN Then
                    TickPrice = History(i).Open
                ElseIf OHLCV = LA_HIGH Then
                    TickPrice = History(i).High
                ElseIf OHLCV = LA_LOW Then
                    TickPrice = History(i).Low
                ElseIf OHLCV = LA_CLOSE Then
                    TickPrice = History(i).Close
                ElseIf OHLCV = LA_VOLUME Then
                    TickPrice = History(i).Volume
                ElseIf OHLCV = LA_PIVOT Then
                    TickPrice = (History(i).High + History(i).Low + History(i).Close) / 3
                End If
                ' Non-positive prices (and negative volumes) are skipped rather than averaged
                ' in. Any skip makes the result INCOMPLT, and if every bar is skipped the
                ' result is UNABLE.
                If OHLCV = LA_VOLUME Then
                    If TickPrice >= 0 Then
                        AvgPrice += TickPrice
                        SumPtr += 1
                    End If
                Else
                    If TickPrice > 0 Then
                        AvgPrice += TickPrice
                        SumPtr += 1
                    End If
                End If
            Next i
            If SumPtr > 0 Then
                MAv.Value = AvgPrice / SumPtr
                If SumPtr = Period Then
                    MAv.RC = SMA_RC_GOOD
                Else
                    MAv.RC = SMA_RC_INCOMPLT
                End If
            Else
                BadParm = True
                MAv.RC = SMA_RC_UNABLE
                MAv.Value = 0
            End If
        Else
            MAv.Value = 0
            If BadParm Then
                MAv.RC = SMA_RC_UNABLE
            Else
                MAv.RC = SMA_RC_INVPARMS
            End If
        End If

        CalcSMA = MAv

    End Function

    Public Function CalcCMF(UpThruBar As Int32, Periods As Int32) As CalcResult

        'This subroutine calculates a chaikin money flow
        Dim CMFPrice As Double = 0.0
        Dim MFMVol As Double = 0.0
        Dim CMFSum As Double = 0.0
        Dim CMFVolSum As Double = 0.0
        Dim CMFVal As CalcResult
        Dim BadParm As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        ' Unlike CalcSMA, this and the other band and channel checks require two bars beyond
        ' the window: -UpThruBar + Periods must be below BarCount - 1.
        If (0 - UpThruBar + Periods) >= (BarCount - 1) Then 'Make sure we have enough bars to compute the CMFPriceLinReg
            BadParm = True
        End If

        If Not BadParm Then
            ' The loop counter here is the class field i, not a local variable.
            For i = 0 - UpThruBar To (0 - UpThruBar + Periods - 1)
                'MFM = volume * (((close - low) - (high - close)) / (high - low))
                'MFM = Volume x [(Close - Low) - (High - Close)]/ (High - Low) 
                '   where MFM = Money Flow Volum
                MFMVol = (((History(i).Close - History(i).Low) - (History(i).High - History(i).Close)) / (History(i).High - History(i).Low)) * History(i).Volume
                ' A bar with no range (High = Low) adds no money flow, only its volume.
                If History(i).High = History(i).Low Then MFMVol = 0.0
                CMFSum += MFMVol
                CMFVolSum += History(i).Volume
            Next i

            If CMFVolSum = 0.0 Then
                CMFPrice = 0.0
            Else
                'CMF = 21 Period Sum of Money Flow Volume / 21 Period Sum of Volume 
                CMFPrice = CMFSum / CMFVolSum
            End If

            If CMFPrice > -1.0 Then
                CMFVal.RC = SMA_RC_GOOD
                CMFVal.Value = CMFPrice
            Else
                CMFVal.RC = SMA_RC_INCOMPLT
                CMFVal.Value = CMFPrice
            End If
        Else
            CMFVal.Value = -1.0
            CMFVal.RC = SMA_RC_INVPARMS
        End If

        CalcCMF = CMFVal

    End Function

    Public Function CalcBBLower(UpThruBar As Int32, Periods As Int32, NumofDevs As Single) As CalcResult

        Dim i As Int32
        Dim SumClose As Double = 0.0
        Dim BBLOWER As Double
        Dim BBLowerVal As CalcResult
        Dim BadParm As Boolean = False
        Dim SMA As Double

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If
        If (0 - UpThruBar + Periods) >= (BarCount - 1) Then 'Make sure we have enough bars 
            BadParm = True
        End If

        If Not BadParm Then
            For i = 0 - UpThruBar To (0 - UpThruBar + Periods - 1)
                SumClose += History(i).Close
            Next i
            ' Population standard deviation, dividing by Periods. For example, closes 10, 12
            ' and 14 give an SMA of 12 and a deviation of 1.633, so 2 deviations put the bands
            ' at 8.734 and 15.266.
            SMA = SumClose / Periods

            SumClose = 0.0
            For i = 0 - UpThruBar To (0 - UpThruBar + Periods - 1)
                SumClose += (History(i).Close - SMA) ^ 2
            Next i

            BBLOWER = SMA - (NumofDevs * Sqrt(SumClose / Periods))

            If BBLOWER > -1 Then
                BBLowerVal.RC = SMA_RC_GOOD
                BBLowerVal.Value = BBLOWER
            Else
                BBLowerVal.RC = SMA_RC_INCOMPLT
                BBLowerVal.Value = BBLOWER
            End If
        Else
            BBLowerVal.Value = -1.0
            If BadParm Then
                BBLowerVal.RC = SMA_RC_UNABLE
            Else
                BBLowerVal.RC = SMA_RC_INVPARMS
            End If
        End If


        CalcBBLower = BBLowerVal

    End Function

    Public Function CalcBBUpper(UpThruBar As Int32, Periods As Int32, NumofDevs As Single) As CalcResult

        Dim i As Int32
        Dim SumClose As Double = 0.0
        Dim BBUPPER As Double
        Dim BBUpperVal As CalcResult
        Dim BadParm As Boolean = False
        Dim SMA As Double

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + Periods) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            For i = 0 - UpThruBar To (0 - UpThruBar + Periods - 1)
                SumClose += History(i).Close
            Next i
            SMA = SumClose / Periods

            SumClose = 0.0
            For i = 0 - UpThruBar To (0 - UpThruBar + Periods - 1)
                SumClose += (History(i).Close - SMA) ^ 2
            Next i

            BBUPPER = SMA + (NumofDevs * Sqrt(SumClose / Periods))

            If BBUPPER > -1 Then
                BBUpperVal.RC = SMA_RC_GOOD
                BBUpperVal.Value = BBUPPER
            Else
                BBUpperVal.RC = SMA_RC_INCOMPLT
                BBUpperVal.Value = BBUPPER
            End If
        Else
            BBUpperVal.Value = -1.0
            If BadParm Then
                BBUpperVal.RC = SMA_RC_UNABLE
            Else
                BBUpperVal.RC = SMA_RC_INVPARMS
            End If
        End If

        CalcBBUpper = BBUpperVal

    End Function

    Public Function CalcSAR(UpThruBar As Int32, AccFact As Double, AccLimit As Double) As CalcResult
        Dim i As Integer
        Dim SARValue As CalcResult
        Dim AF As Double = 0.02
        Dim CurrSAR, PrevSAR As Double
        Dim StartDown, StartUp, InDownTrend, InUpTrend As Boolean
        Dim SwitchOver As Int16 = 0 '+1 = switch to Down Trend, -1 = switch to Up Trend, 0 = stay in trend
        Dim UDInd As String = ""
        Dim NewExtreme As Boolean
        Dim CountInTrend As Integer
        Dim SAREmptyValue As Double
        Dim HighHigh As Double = 0.0
        Dim LowLow As Double = 999999.0
        Dim BadParm As Boolean = False
        'if there is enough data to compute SAR
        'iterate thru bars from oldest bar to current bar to build SAR
        'first find appropriate start for the algorithm, analyze bar n and bar n+1
        'if current high is > previous high and current low > previous low, start up trend
        'if current high is < previous high and current low < previous low, start down trend

        If (Math.Abs(UpThruBar) >= (BarCount - 2)) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            ' Walks from the oldest bar that still has two older neighbours toward the target
            ' bar, carrying all SAR state between calls. With fewer than three bars the check
            ' above refuses.
            For i = (BarCount - 3) To (0 - UpThruBar) Step -1
                SAREmptyValue = InnerSARCalc(i, AF, CurrSAR, PrevSAR, StartDown, StartUp, InDownTrend, InUpTrend, SwitchOver, UDInd, NewExtreme, CountInTrend, HighHigh, LowLow, AccFact, AccLimit)

            Next i

            ' Until a trend has started (UDInd still empty) the value is 0, not a SAR.
            If SAREmptyValue > -1 And UDInd <> "" Then
                SARValue.RC = SMA_RC_GOOD
                SARValue.Value = SAREmptyValue
            Else
                SARValue.RC = SMA_RC_INCOMPLT
                SARValue.Value = SAREmptyValue
            End If
        Else
            SARValue.Value = -1.0
            SARValue.RC = SMA_RC_UNABLE
        End If
        Return SARValue
    End Function

    ''' <summary>
    ''' Reads bars Idx, Idx+1 and Idx+2 (current, previous and two back), so Idx must be at most
    ''' UBound - 2. Declared without a return type, it returns CurrSAR as Object, which CalcSAR
    ''' converts.
    ''' </summary>
    Public Function InnerSARCalc(ByVal Idx As Integer, ByRef AF As Double, ByRef CurrSAR As Double, ByRef PrevSAR As Double, ByRef StartDown As Boolean, ByRef StartUp As Boolean, ByRef InDownTrend As Boolean, ByRef InUpTrend As Boolean, ByRef SwitchOver As Int16, ByRef UDInd As String, ByRef NewExtreme As Boolean, ByRef CountInTrend As Integer, ByRef HighHigh As Double, ByRef LowLow As Double, AccFact As Double, AccLimit As Double)
        'takes a bar index and a boolean, either select high or low
        'and uses to update the SAR value, AF value and UD indicator state
        'sets the state of SAR variables on exit so if re-executed for next performed again, values match existing state from previous execution
        NewExtreme = False
        PrevSAR = CurrSAR
        ' StartUp and StartDown are never cleared once set, so they re-seed SwitchOver at the
        ' start of every call before the trend blocks below overwrite it.
        If StartUp Then
            SwitchOver = -1
        End If
        If StartDown Then
            SwitchOver = 1
        End If
        If (Not StartUp And Not StartDown) AndAlso (Not InDownTrend And Not InUpTrend) Then
            If (History(Idx).High > History(Idx + 1).High And History(Idx).Low > History(Idx + 1).Low) Then StartUp = True
            If (History(Idx).High < History(Idx + 1).High And History(Idx).Low < History(Idx + 1).Low) Then StartDown = True
        End If

        If InUpTrend Then
            'must extend trend to bar n-2 so level can be calculated
            'any new highs in bar n-2 or n-1?
            If History(Idx + 1).High > HighHigh Then
                HighHigh = History(Idx + 1).High
                NewExtreme = True
            End If
            'only increase acceleration if temp Extreme point changes and acc factor < 0.2
            If NewExtreme And CountInTrend > 0 Then
                ' Rounding stops drift from allowing an extra step. Adding 0.02 ten times
                ' gives 0.19999999999999998, which rounds to 0.2 and is not below a limit of
                ' 0.2, so AF stays at 0.20 instead of reaching 0.22.
                If Round(AF, 2) < AccLimit Then AF += AccFact
            End If
            ' SAR moves toward the extreme point by AF. For example, PrevSAR 100, HighHigh 110
            ' and AF 0.02 give 100.2. It is then capped at the lower low of the two prior
            ' bars.
            CurrSAR = PrevSAR + (AF * (HighHigh - PrevSAR))
            Dim MinLow As Double = (Min(History(Idx + 2).Low, History(Idx + 1).Low))
            If (CurrSAR > MinLow) Then
                CurrSAR = MinLow
            End If
            If (CurrSAR < History(Idx).Low) Then
                'stay in uptrend
                SwitchOver = 0
            Else
                SwitchOver = 1
                AF = AccFact
                LowLow = History(Idx + 1).Low
                CurrSAR = History(Idx + 1).High
            End If
            CountInTrend += 1
        End If

        If InDownTrend Then
            'must extend trend to bar n-2 so level can be calculated
            'any new low in bar n-2 or n-1?
            If History(Idx + 1).Low < LowLow Then
                LowLow = History(Idx + 1).Low
                NewExtreme = True
            End If
            'only increase acceleration if temp Extreme point changes and acc factor < 0.2
            If NewExtreme And CountInTrend > 0 Then
                If Round(AF, 2) < AccLimit Then AF += AccFact
            End If
            CurrSAR = PrevSAR + (AF * (LowLow - PrevSAR))
            Dim MaxHigh As Double = (Max(History(Idx + 2).High, History(Idx + 1).High))
            If (CurrSAR < MaxHigh) Then
                CurrSAR = MaxHigh
            End If
            If (CurrSAR > History(Idx).High) Then
                'stay in Downtrend
                SwitchOver = 0
            Else
                SwitchOver = -1
                AF = AccFact
                HighHigh = History(Idx + 1).High
                CurrSAR = History(Idx + 1).Low
            End If
            CountInTrend += 1
        End If
        If SwitchOver = 0 Then
            'We are not switching, so keep track of new High High or Low high in uptrend or downtrend
            If History(Idx + 1).Low < LowLow Then LowLow = History(Idx + 1).Low
            If History(Idx + 1).High > HighHigh Then HighHigh = History(Idx + 1).High
        End If
        ' Set the trend state and the UD indicator
        If SwitchOver = 1 Then
            InDownTrend = True
            InUpTrend = False
            CurrSAR = Max(HighHigh, History(Idx).High)
            If History(Idx + 1).Low < LowLow Then LowLow = History(Idx + 1).Low
            HighHigh = 0.0
            CountInTrend = 0
        End If
        If SwitchOver = -1 Then
            InDownTrend = False
            InUpTrend = True
            CurrSAR = Min(LowLow, History(Idx).Low)
            LowLow = 999999.0
            If History(Idx + 1).High > HighHigh Then HighHigh = History(Idx + 1).High
            CountInTrend = 0
        End If
        UDInd = ""
        If InDownTrend Then UDInd = "DnTr"
        If InUpTrend Then UDInd = "UpTr"
        Return CurrSAR
    End Function

    Public Function CalcRSI(UpThruBar As Int32, Period As Int32) As CalcResult
        Dim i As Int32
        Dim RSI As CalcResult
        Dim Gain As Double
        Dim Loss As Double
        Dim CurrAvgGain As Double = 0.0
        Dim CurrAvgLoss As Double = 0.0
        Dim RS As Double
        Dim RSIVal As Double
        Dim CurrRS As Double
        Dim CurrRSI As Double 'RSI

        'if there is enough data to compute RSI
        'iterate thru bars from 14 bars before bar n to current bar holding most recent 14 bar avg gain and loss
        'take average of gain or loss going back 14 times for first RSI value
        'iterate thru bars again and use smoothing to compute average gain or loss value to use in current bar RSI calculation

        If ((BarCount - ((2 * Period) + 1)) > (0 - UpThruBar)) Then
            ' The seed is a plain average of the Period changes from bars -UpThruBar + 2P - 1
            ' down to -UpThruBar + P.
            For i = (0 - UpThruBar + ((2 * Period) - 1)) To (0 - UpThruBar) + ((2 * Period) - Period) Step -1
                If (History(i).Close - History(i + 1).Close) > 0 Then
                    CurrAvgGain = CurrAvgGain + History(i).Close - History(i + 1).Close
                End If
                If (History(i).Close - History(i + 1).Close) < 0 Then
                    CurrAvgLoss -= (History(i).Close - History(i + 1).Close)
                End If
            Next i

            CurrAvgGain = (CurrAvgGain / Period)
            CurrAvgLoss = (CurrAvgLoss / Period)

            For i = (0 - UpThruBar + ((2 * Period) - Period - 1)) To (0 - UpThruBar) Step -1
                If (History(i).Close - History(i + 1).Close) > 0 Then
                    Gain = (History(i).Close - History(i + 1).Close)
                Else
                    Gain = 0
                End If
                ' Wilder smoothing with weight 1/Period over the next Period changes, ending
                ' at the target bar.
                CurrAvgGain = ((CurrAvgGain * (Period - 1)) + Gain) / Period
                If (History(i).Close - History(i + 1).Close) < 0 Then
                    Loss = -(History(i).Close - History(i + 1).Close)
                Else
                    Loss = 0
                End If
                CurrAvgLoss = ((CurrAvgLoss * (Period - 1)) + Loss) / Period
            Next i

            'RS = Average Gain of n periods / Average Loss of n periods
            'RSI = 100 - (100/ (1 + RS))

            If CurrAvgLoss = 0 Then
                RSIVal = 100.0
            Else
                CurrRS = CurrAvgGain / CurrAvgLoss
                RSIVal = 100.0 - (100.0 / (1 + CurrRS))
            End If

            If RSIVal > -1 Then
                RSI.RC = SMA_RC_GOOD
                RSI.Value = RSIVal
            Else
                RSI.RC = SMA_RC_INCOMPLT
                RSI.Value = RSIVal
            End If
        Else
            RSI.Value = -1.0
            RSI.RC = SMA_RC_UNABLE
        End If
        Return RSI
    End Function

    Public Function CalcRSI_Pivot(UpThruBar As Int32, Period As Int32) As CalcResult
        Dim i As Int32
        Dim RSI As CalcResult
        Dim Gain As Double
        Dim Loss As Double
        Dim CurrAvgGain As Double = 0.0
        Dim CurrAvgLoss As Double = 0.0
        Dim RS As Double
        Dim RSIVal As Double
        Dim CurrRS As Double
        Dim CurrRSI As Double 'RSI
        Dim ThisDayPP, PreviousDayPP As Double

        'if there is enough data to compute RSI
        'iterate thru bars from 14 bars before bar n to current bar holding most recent 14 bar avg gain and loss
        'take average of gain or loss going back 14 times for first RSI value
        'iterate thru bars again and use smoothing to compute average gain or loss value to use in current bar RSI calculation

        If ((BarCount - ((2 * Period) + 1)) > (0 - UpThruBar)) Then
            For i = (0 - UpThruBar + ((2 * Period) - 1)) To (0 - UpThruBar) + ((2 * Period) - Period) Step -1
                ' Same scheme as CalcRSI but on typical price, (High + Low + Close) / 3.
                ThisDayPP = ((History(i).High + History(i).Low + History(i).Close) / 3)
                PreviousDayPP = ((History(i + 1).High + History(i + 1).Low + History(i + 1).Close) / 3)
                If (ThisDayPP - PreviousDayPP) > 0 Then
                    CurrAvgGain = CurrAvgGain + ThisDayPP - PreviousDayPP
                End If
                If (ThisDayPP - PreviousDayPP) < 0 Then
                    CurrAvgLoss -= (ThisDayPP - PreviousDayPP)
                End If
            Next i

            CurrAvgGain = (CurrAvgGain / Period)
            CurrAvgLoss = (CurrAvgLoss / Period)

            For i = (0 - UpThruBar + ((2 * Period) - Period - 1)) To (0 - UpThruBar) Step -1
                ThisDayPP = ((History(i).High + History(i).Low + History(i).Close) / 3)
                PreviousDayPP = ((History(i + 1).High + History(i + 1).Low + History(i + 1).Close) / 3)
                If (ThisDayPP - PreviousDayPP) > 0 Then
                    Gain = (ThisDayPP - PreviousDayPP)
                Else
                    Gain = 0
                End If
                CurrAvgGain = ((CurrAvgGain * (Period - 1)) + Gain) / Period
                If (ThisDayPP - PreviousDayPP) < 0 Then
                    Loss = -(ThisDayPP - PreviousDayPP)
                Else
                    Loss = 0
                End If
                CurrAvgLoss = ((CurrAvgLoss * (Period - 1)) + Loss) / Period
            Next i

            'RS = Average Gain of n periods / Average Loss of n periods
            'RSI = 100 - (100/ (1 + RS))

            If CurrAvgLoss = 0 Then
                RSIVal = 100.0
            Else
                CurrRS = CurrAvgGain / CurrAvgLoss

                RSIVal = 100.0 - (100.0 / (1 + CurrRS))
            End If

            If RSIVal > -1 Then
                RSI.RC = SMA_RC_GOOD
                RSI.Value = RSIVal
            Else
                RSI.RC = SMA_RC_INCOMPLT
                RSI.Value = RSIVal
            End If
        Else
            RSI.Value = -1.0
            RSI.RC = SMA_RC_UNABLE
        End If
        Return RSI
    End Function

    Public Function CalcROC(UpThruBar As Int32, Period As Int32) As CalcResult
        Dim ROC As CalcResult
        Dim BadParm As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + Period) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            ROC.RC = SMA_RC_GOOD
            ' Percent change over Period bars. A close of 110 against 100 gives 10. A zero
            ' close Period bars back gives Infinity or NaN rather than an error.
            ROC.Value = ((History(0 - UpThruBar).Close - History(0 - UpThruBar + Period).Close) / History(0 - UpThruBar + Period).Close) * 100.0
        End If
        If BadParm Then
            ROC.Value = -1.0
            ROC.RC = SMA_RC_UNABLE
        End If
        Return ROC
    End Function

    Public Function CalcStochFastK(UpThruBar As Int32, Period As Int32) As CalcResult
        Dim i As Int32
        Dim StochFastK As CalcResult
        Dim FastKVal As Double
        Dim LowestL As Double = 9999999
        Dim HighestH As Double = -9999999

        If ((BarCount - (Period) - 1) > (0 - UpThruBar)) Then
            For i = (0 - UpThruBar + (Period - 1)) To (0 - UpThruBar) Step -1
                If History(i).High > HighestH Then HighestH = History(i).High
                If History(i).Low < LowestL Then LowestL = History(i).Low
            Next

            StochFastK.RC = SMA_RC_GOOD
            ' For example, close 105 with a lowest low of 100 and a highest high of 110 gives
            ' 50. A window with no range has no place for the close, so it gives the neutral 50.
            StochFastK.Value = 100.0 * ((History(0 - UpThruBar).Close - LowestL) / (HighestH - LowestL))
            If HighestH = LowestL Then StochFastK.Value = 50.0
        Else
            StochFastK.Value = -1.0
            StochFastK.RC = SMA_RC_UNABLE
        End If
        Return StochFastK
    End Function

    Public Function CalcStochSlowK(UpThruBar As Int32, Period1 As Int32, Period2 As Int32) As CalcResult
        Dim i As Int32
        Dim StochSlowK As CalcResult
        Dim CurrSum As Double = 0.0
        Dim PeriodCount As Integer = 0

        If ((BarCount - (Period1 + Period2) - 1) > (0 - UpThruBar)) Then
            If Period2 > 0 Then
                For i = (0 - UpThruBar + (Period2 - 1)) To (0 - UpThruBar) Step -1
                    ' CalcStochFastK takes a relative bar number, so the array index is
                    ' negated back.
                    CurrSum += CalcStochFastK(0 - i, Period1).Value
                    PeriodCount += 1
                Next
                StochSlowK.RC = SMA_RC_GOOD
                StochSlowK.Value = CurrSum / PeriodCount
            Else
                StochSlowK.Value = -1.0
                StochSlowK.RC = SMA_RC_INVPARMS
            End If
        Else
            StochSlowK.Value = -1.0
            StochSlowK.RC = SMA_RC_UNABLE
        End If
        Return StochSlowK
    End Function

    Public Function CalcStochFastD(UpThruBar As Int32, Period1 As Int32, Period2 As Int32) As CalcResult
        'same as stoch slow %K
        Return CalcStochSlowK(UpThruBar, Period1, Period2)
    End Function

    Public Function CalcStochSlowD(UpThruBar As Int32, Period1 As Int32, Period2 As Int32) As CalcResult
        Dim i As Int32
        Dim StochSlowD As CalcResult
        Dim CurrSum As Double = 0.0
        Dim PeriodCount As Integer = 0

        ' The oldest SlowK, at UpThruBar - Period2 + 1, checks its own bar count, so this needs
        ' Period2 - 1 bars more than CalcStochSlowK.
        If ((BarCount - (Period1 + Period2 + Period2)) > (0 - UpThruBar)) Then
            If Period2 > 0 Then
                ' The loop runs over relative bar numbers. With UpThruBar 0 and Period2 3 it
                ' averages SlowK at -2, -1 and 0.
                For i = (UpThruBar - Period2 + 1) To (UpThruBar)
                    CurrSum += CalcStochSlowK(i, Period1, Period2).Value
                    PeriodCount += 1
                Next
                StochSlowD.RC = SMA_RC_GOOD
                StochSlowD.Value = CurrSum / PeriodCount
            Else
                StochSlowD.Value = -1.0
                StochSlowD.RC = SMA_RC_INVPARMS
            End If
        Else
            StochSlowD.Value = -1.0
            StochSlowD.RC = SMA_RC_UNABLE
        End If
        Return StochSlowD
    End Function

    Public Function CalcATR(UpThruBar As Int32, Period As Int32) As CalcResult
        'original function did not eliminate gaps, just set tr = abs(diff of hi to close or lo to close)
        'new function used gaps in ranges if they exist. If not TR = hi-lo
        Dim i As Int32
        Dim CalcDepth As Integer
        Dim PRng As Double
        Dim PDn As Double
        Dim PUp As Double
        Dim CPrice As Double
        Dim ImmedTR As Double
        Dim ATRVal As Double
        Dim IdxTR As Integer
        Dim TR As CalcResult
        Dim BadParm As Boolean = False
        Dim TickPriceBD As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            TickPriceBD = True
        End If

        If UpThruBar < (0 - (NumBars - 1)) Then 'Backfill only goes back to bar 1
            BadParm = True
        End If

        ' Each true range reads the close of the bar before it, so one bar more than Period.
        If NumBars < (0 - UpThruBar + Period + 1) Then 'Make sure we have enough bars to compute the requested SMA
            BadParm = True
        End If

        If Not TickPriceBD And Not BadParm Then
            'Determine depth of computation (intended to be 40 though smaller if the period is really long)
            If NumBars > (0 - UpThruBar + Period + 40) Then
                CalcDepth = (0 - UpThruBar + Period + 40)
            Else
                CalcDepth = NumBars - 1
            End If
            CPrice = 0.0
            IdxTR = 1
            For i = CalcDepth - 1 To (0 - UpThruBar) Step -1
                PRng = History(i).High - History(i).Low
                PDn = Math.Abs(History(i).Low - History(i + 1).Close)
                PUp = Math.Abs(History(i).High - History(i + 1).Close)
                ImmedTR = Math.Max(PRng, PDn)
                ImmedTR = Math.Max(ImmedTR, PUp)
                ' The first Period ranges are averaged to seed the value. After that the
                ' weight is 2 / (Period + 1), for example 0.133 for Period 14.
                If IdxTR < Period Then
                    CPrice += ImmedTR
                    ATRVal = 0.0
                ElseIf IdxTR = Period Then
                    CPrice += ImmedTR
                    ATRVal = CPrice / Period
                ElseIf IdxTR > Period Then
                    'For all BarNums up to the bar of interest, calculate wilders EMA value
                    ATRVal = (2 / (1 + Period)) * (ImmedTR - ATRVal) + ATRVal
                End If
                IdxTR += 1
            Next
            If ATRVal > -1.0 Then
                TR.RC = SMA_RC_GOOD
                TR.Value = ATRVal
            Else
                TR.RC = SMA_RC_INCOMPLT
                TR.Value = ATRVal
            End If
        Else
            TR.Value = -1.0
            If BadParm Then
                TR.RC = SMA_RC_UNABLE
            Else
                TR.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcATR = TR

    End Function


    Public Function CalcATRSMA(UpThruBar As Int32, Period As Int32) As CalcResult
        Dim i As Int32
        Dim PRng As Double
        Dim PDn As Double
        Dim PUp As Double
        Dim CPrice As Double
        Dim ImmedTR As Double
        Dim ATRVal As Double
        Dim IdxTR As Integer
        Dim ATR As CalcResult
        Dim BadParm As Boolean = False
        Dim TickPriceBD As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            TickPriceBD = True
        End If

        If UpThruBar < (0 - (NumBars - 1)) Then 'Backfill only goes back to bar 1
            BadParm = True
        End If

        ' Each true range reads the close of the bar before it, so one bar more than Period.
        If NumBars < (0 - UpThruBar + Period + 1) Then 'Make sure we have enough bars to compute the requested SMA
            BadParm = True
        End If

        If Not TickPriceBD And Not BadParm Then
            CPrice = 0.0
            IdxTR = 1
            ' A plain average of the last Period true ranges, each needing the previous bar's
            ' close.
            For i = (0 - UpThruBar + Period - 1) To (0 - UpThruBar) Step -1
                PRng = History(i).High - History(i).Low
                PDn = Math.Abs(History(i).Low - History(i + 1).Close)
                PUp = Math.Abs(History(i).High - History(i + 1).Close)
                ImmedTR = Math.Max(PRng, PDn)
                ImmedTR = Math.Max(ImmedTR, PUp)
                If IdxTR < Period Then
                    CPrice += ImmedTR
                    ATRVal = 0.0
                ElseIf IdxTR = Period Then
                    CPrice += ImmedTR
                    ATRVal = CPrice / Period
                End If
                IdxTR += 1
            Next
            If ATRVal > -1.0 Then
                ATR.RC = SMA_RC_GOOD
                ATR.Value = ATRVal
            Else
                ATR.RC = SMA_RC_INCOMPLT
                ATR.Value = ATRVal
            End If
        Else
            ATR.Value = -1.0
            If BadParm Then
                ATR.RC = SMA_RC_UNABLE
            Else
                ATR.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcATRSMA = ATR

    End Function

    Public Function CalcADX(UpThruBar As Int32, Period As Int32) As CalcResult
        Dim ADRes As CalcADXResult
        Dim ADX As CalcResult
        ADRes = InnerADX(UpThruBar, Period)
        ADX.RC = ADRes.RC
        ADX.Value = ADRes.ADXValue
        Return ADX
    End Function


    ''' <summary>
    ''' The unused Boolean lets this overload differ from the one above, since VB cannot
    ''' overload on return type alone.
    ''' </summary>
    Public Function CalcADX(UpThruBar As Int32, Period As Int32, NOOP As Boolean) As CalcADXResult
        'ADX calc by self
        Return InnerADX(UpThruBar, Period)
    End Function

    Private Function InnerADX(UpThruBar As Int32, Period As Int32) As CalcADXResult
        'ADX calc with DI+ and DI-
        Dim i As Int32
        Dim CalcDepth As Integer
        Dim upMove As Double
        Dim downMove As Double
        Dim PlusDM As Double
        Dim MinusDM As Double
        Dim PRng As Double
        Dim PDn As Double
        Dim PUp As Double
        Dim ADX As CalcADXResult
        Dim BadParm As Boolean = False
        Dim TickPriceBD As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            TickPriceBD = True
        End If

        If UpThruBar < (0 - (NumBars - 1)) Then 'Backfill only goes back to bar 1
            BadParm = True
        End If

        If NumBars < (0 - UpThruBar + Period) Then 'Make sure we have enough bars to compute the requested SMA
            BadParm = True
        End If

        If Not TickPriceBD And Not BadParm Then
            'Determine depth of computation (intended to be 40 though smaller if the period is really long)
            If NumBars > (0 - UpThruBar + Period + 40) Then
                CalcDepth = (0 - UpThruBar + Period + 40)
            Else
                CalcDepth = NumBars - 1
            End If
            Dim RunSum1 As Double = 0.0
            Dim RunSum2 As Double = 0.0
            Dim RunSum3 As Double = 0.0
            Dim CalcDI1 As Double
            Dim CalcDI2 As Double
            Dim ImmedTR As Double
            Dim ImmedDIP As Double
            Dim ImmedDIM As Double
            Dim ADXVal As Double

            'Needs a full ADX period of data to calc first DI values.
            'Needs 2 ADX periods of DIs to calc first ADX value
            Dim TRIdx As Integer = 1
            ' A first ADX needs 2 * Period steps. With the full depth of Period + 40 steps
            ' that requires Period of 40 or less. For example, Period 14 gives 54 steps: 28 to
            ' seed and 26 smoothed.
            For i = CalcDepth - 1 To (0 - UpThruBar) Step -1
                'Directional movement
                upMove = History(i).High - History(i + 1).High
                downMove = History(i + 1).Low - History(i).Low
                If (upMove > downMove) And (upMove > 0) Then
                    PlusDM = upMove
                Else
                    PlusDM = 0.0#
                End If
                If (downMove > upMove) And (downMove > 0) Then
                    MinusDM = downMove
                Else
                    MinusDM = 0.0#
                End If

                'True range
                PRng = History(i).High - History(i).Low
                PDn = Math.Abs(History(i).Low - History(i + 1).Close)
                PUp = Math.Abs(History(i).High - History(i + 1).Close)
                ImmedTR = Math.Max(PRng, PDn)
                ImmedTR = Math.Max(ImmedTR, PUp)
                'Only divide by the true range when it is greater than zero
                If ImmedTR > 0.0# Then
                    ImmedDIP = (PlusDM / ImmedTR)
                    ImmedDIM = (MinusDM / ImmedTR)
                Else
                    ImmedDIP = 0.0#
                    ImmedDIM = 0.0#
                End If
                'Accumulate the first period of DI values
                If TRIdx < Period Then
                    RunSum1 += ImmedDIP
                    CalcDI1 = 0.0#
                    RunSum2 += ImmedDIM
                    CalcDI2 = 0.0#
                    ADXVal = -1.0#
                End If
                'First DI = total of the period / the period
                If TRIdx = Period Then
                    RunSum1 += ImmedDIP
                    CalcDI1 = (RunSum1 / Period)
                    RunSum2 += ImmedDIM
                    CalcDI2 = (RunSum2 / Period)
                End If
                'Accumulate DX values during the second period
                If (TRIdx >= Period) And (TRIdx < (Period * 2)) Then
                    ' DX uses the DI values from before this bar's smoothing, because
                    ' smoothing runs further down. When both DIs are zero, DX is 0/0, which
                    ' gives NaN, and the result ends up INCOMPLT.
                    RunSum3 += 100 * (Math.Abs(CalcDI1 - CalcDI2) / (CalcDI1 + CalcDI2))
                    ADXVal = -1.0#
                End If
                'At the end of the second period calc the first ADX value
                If TRIdx = (Period * 2) Then
                    RunSum3 += 100 * (Math.Abs(CalcDI1 - CalcDI2) / (CalcDI1 + CalcDI2))
                    ADXVal = RunSum3 / Period
                End If

                'Smooth the DI values
                If TRIdx > Period Then
                    ' DI and ADX smoothing use the weight 2 / (Period + 1).
                    CalcDI1 = (2 / (1 + Period)) * (ImmedDIP - CalcDI1) + CalcDI1
                    CalcDI2 = (2 / (1 + Period)) * (ImmedDIM - CalcDI2) + CalcDI2
                End If
                'Smooth the ADX value
                If TRIdx > (Period * 2) Then
                    ADXVal = (2 / (1 + Period)) *
                               ((100 * (Math.Abs(CalcDI1 - CalcDI2) / (CalcDI1 + CalcDI2))) -
                                ADXVal) + ADXVal
                End If
                TRIdx += 1
            Next i
            If ADXVal > -1.0# Then
                ADX.RC = SMA_RC_GOOD
                ADX.ADXValue = ADXVal
                ADX.DIPlusValue = CalcDI1 * 100
                ADX.DIMinusValue = CalcDI2 * 100
            Else
                ' On this path the DI fields carry the last bar's unsmoothed ratios, not
                ' scaled by 100.
                ADX.RC = SMA_RC_INCOMPLT
                ADX.ADXValue = ADXVal
                ADX.DIPlusValue = ImmedDIP
                ADX.DIMinusValue = ImmedDIM
            End If
        Else
            ADX.ADXValue = -1.0#
            ADX.DIPlusValue = -1.0#
            ADX.DIMinusValue = -1.0#
            If BadParm Then
                ADX.RC = SMA_RC_UNABLE
            Else
                ADX.RC = SMA_RC_INVPARMS
            End If
        End If
        InnerADX = ADX
    End Function

    Public Function CalcEMA(OHLCV As Int16, UpThruBar As Int32, Period As Int32) As CalcResult
        'This subroutine calculates an exponetial moving average using an actual EMA formula
        Dim i As Int32
        Dim CalcDepth As Integer
        Dim TickPrice As Double
        Dim CPrice As Double
        Dim IdxTR As Integer
        Dim EMAV As CalcResult
        Dim BadParm As Boolean = False
        Dim TickPriceBD As Boolean = False


        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            TickPriceBD = True
        End If

        If UpThruBar < (0 - (NumBars - 1)) Then 'Backfill only goes back to bar 1
            BadParm = True
        End If

        If NumBars < (0 - UpThruBar + Period) Then 'Make sure we have enough bars to compute the requested SMA
            BadParm = True
        End If

        If OHLCV < LA_OPEN Or OHLCV > LA_PIVOT Then 'Price indicator is invalid
            TickPriceBD = True
        End If

        If Not TickPriceBD And Not BadParm Then
            'Determine depth of computation (intended to be 40 though smaller if the period is really long)
            If NumBars > (0 - UpThruBar + Period + 40) Then
                CalcDepth = (0 - UpThruBar + Period + 40)

            Else
                CalcDepth = NumBars - 1
            End If
            CPrice = 0.0
            IdxTR = 1
            ' Starts at CalcDepth itself, since no previous bar is read. Unlike CalcSMA, zero
            ' prices are included.
            For i = CalcDepth To (0 - UpThruBar) Step -1
                If OHLCV = LA_OPEN Then
                    TickPrice = History(i).Open
                ElseIf OHLCV = LA_HIGH Then
                    TickPrice = History(i).High
                ElseIf OHLCV = LA_LOW Then
                    TickPrice = History(i).Low
                ElseIf OHLCV = LA_CLOSE Then
                    TickPrice = History(i).Close
                ElseIf OHLCV = LA_VOLUME Then
                    TickPrice = History(i).Volume
                ElseIf OHLCV = LA_PIVOT Then
                    TickPrice = (History(i).High + History(i).Low + History(i).Close) / 3
                End If
                ' The value stays -1.0 until Period prices are seeded, then uses the weight 2
                ' / (Period + 1), for example 0.182 for Period 10.
                If IdxTR < Period Then
                    CPrice += TickPrice
                    EMAV.Value = -1.0
                ElseIf IdxTR = Period Then
                    CPrice += TickPrice
                    EMAV.Value = CPrice / Period
                ElseIf IdxTR > Period Then
                    'For all BarNums up to the bar of interest, calculate wilders EMA value
                    EMAV.Value = (2 / (1 + Period)) * (TickPrice - EMAV.Value) + EMAV.Value
                End If
                IdxTR += 1
            Next
            If EMAV.Value > -1.0 Then
                EMAV.RC = SMA_RC_GOOD
            Else
                EMAV.RC = SMA_RC_INCOMPLT
            End If
        Else
            EMAV.Value = -1.0
            If BadParm Then
                EMAV.RC = SMA_RC_UNABLE
            Else
                EMAV.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcEMA = EMAV
    End Function

    Public Function CalcKeltnerLower(UpThruBar As Int32, SMAPeriod As Int32, Multiplier As Double, ATRPeriod As Int32) As CalcResult
        Dim KELTNER As Double
        Dim Keltnerlow As CalcResult
        Dim ATRVal As Double
        Dim BadParm As Boolean = False
        Dim KeltnerSMA As Double

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + SMAPeriod) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If (0 - UpThruBar + ATRPeriod) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            ' SMA of closes plus or minus Multiplier times a simple ATR. For example, SMA 100,
            ' ATR 2 and multiplier 1.5 give 97 and 103. The sub-results' RC values are not
            ' checked, because the bar-count tests above already cover both windows.
            KeltnerSMA = CalcSMA(LA_CLOSE, UpThruBar, SMAPeriod).Value
            ATRVal = CalcATRSMA(UpThruBar, ATRPeriod).Value
            KELTNER = (KeltnerSMA - (Multiplier * ATRVal))

            If KELTNER > -1 Then
                Keltnerlow.RC = SMA_RC_GOOD
                Keltnerlow.Value = KELTNER
            Else
                Keltnerlow.RC = SMA_RC_INCOMPLT
                Keltnerlow.Value = KELTNER
            End If
        Else
            Keltnerlow.Value = -1.0
            If BadParm Then
                Keltnerlow.RC = SMA_RC_UNABLE
            Else
                Keltnerlow.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcKeltnerLower = Keltnerlow
    End Function

    Public Function CalcKeltnerUpper(UpThruBar As Int32, SMAPeriod As Int32, Multiplier As Double, ATRPeriod As Int32) As CalcResult
        Dim KELTNER As Double
        Dim Keltnerhigh As CalcResult
        Dim ATRVal As Double 'real
        Dim BadParm As Boolean = False
        Dim KeltnerSMA As Double

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + SMAPeriod) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If (0 - UpThruBar + ATRPeriod) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            KeltnerSMA = CalcSMA(LA_CLOSE, UpThruBar, SMAPeriod).Value
            ATRVal = CalcATRSMA(UpThruBar, ATRPeriod).Value
            KELTNER = (KeltnerSMA + (Multiplier * ATRVal))

            If KELTNER > -1 Then
                Keltnerhigh.RC = SMA_RC_GOOD
                Keltnerhigh.Value = KELTNER
            Else
                Keltnerhigh.RC = SMA_RC_INCOMPLT
                Keltnerhigh.Value = KELTNER
            End If
        Else
            Keltnerhigh.Value = -1.0
            If BadParm Then
                Keltnerhigh.RC = SMA_RC_UNABLE
            Else
                Keltnerhigh.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcKeltnerUpper = Keltnerhigh
    End Function

    Public Function CalcZigZagClose(UpThruBar As Int32, Thresh As Double) As CalcResult
        Dim i As Long
        Dim i2 As Long
        Dim i3 As Long
        Dim ZZ() As Double
        Dim ZZHiIdx As Long = -1
        Dim ZZLoIdx As Long = -1
        Dim NewHi As Boolean
        Dim NewLo As Boolean
        Dim State As Int16 = 0
        Dim RetVal As CalcResult

        If History IsNot Nothing Then
            If NumBars > 1 Then
                ' ZZ has NumBars + 1 slots, and any slot never written stays 0. The whole line
                ' is rebuilt on every call.
                ReDim ZZ(NumBars)
                State = 0
                ZZHiIdx = NumBars - 1
                ZZLoIdx = NumBars - 1
                ' Walks from oldest to newest. Index i - 1 is the newer neighbour and i + 1
                ' the older one. State 0 never reads i + 1 and always handles i = NumBars - 1,
                ' so later reads stay in range.
                For i = NumBars - 1 To 1 Step -1
                    If State = 0 Then 'Not yet determined if we're in a down trend or up trend initially
                        ' Thresh is a fraction, so 0.05 means a 5% move from the oldest close.
                        ' Until such a move occurs, both pivots stay on the oldest bar.
                        If ((History(i).Close - History(ZZLoIdx).Close) / History(ZZLoIdx).Close) > Thresh Then     'This is where the threshold comes in
                            State = 1
                        End If
                        If ((History(ZZHiIdx).Close - History(i).Close) / History(ZZHiIdx).Close) > Thresh Then     'This is where the threshold comes in
                            State = 2
                        End If
                    ElseIf State = 1 Then   'Currently in down trend
                        NewLo = False
                        ' In State 1 the leg runs up from ZZLoIdx. A higher local peak moves
                        ' ZZHiIdx and redraws the leg, and a local trough more than Thresh
                        ' below the peak switches to State 2.
                        If History(i).Close >= History(i - 1).Close And History(i).Close > History(i + 1).Close Then
                            If ZZHiIdx > -1 Then
                                If History(i).Close > History(ZZHiIdx).Close Then
                                    ZZHiIdx = i
                                    NewLo = True
                                End If
                            Else
                                ZZHiIdx = i
                                NewLo = True
                            End If
                        End If
                        If NewLo Then   'Lot's of new stuff below here
                            For i2 = ZZLoIdx To i Step -1
                                ' Linear interpolation between pivots. With a low of 100 at
                                ' index 10 and a high of 108 at index 6, index 8 gets 104.
                                ZZ(i2) = History(ZZLoIdx).Close + ((History(i).Close - History(ZZLoIdx).Close) * ((ZZLoIdx - i2) / (ZZLoIdx - i)))
                            Next
                        ElseIf History(i).Close <= History(i - 1).Close And History(i).Close < History(i + 1).Close Then
                            'Same as earlier except looking for a new trend change
                            If (History(ZZHiIdx).Close - History(i).Close) / History(ZZHiIdx).Close > Thresh Then
                                State = 2
                                ZZLoIdx = i
                                For i2 = ZZHiIdx To i Step -1
                                    ZZ(i2) = History(ZZHiIdx).Close - ((History(ZZHiIdx).Close - History(i).Close) * ((ZZHiIdx - i2) / (ZZHiIdx - i)))
                                Next
                            End If
                        End If
                    Else    'State = 2; in an up trend (uses down wedges)
                        NewHi = False
                        If History(i).Close <= History(i - 1).Close And History(i).Close < History(i + 1).Close Then
                            If ZZLoIdx > -1 Then
                                If History(i).Close < History(ZZLoIdx).Close Then
                                    ZZLoIdx = i
                                    NewHi = True
                                End If
                            Else
                                ZZLoIdx = i
                                NewHi = True
                            End If
                        End If
                        If NewHi Then
                            For i2 = ZZHiIdx To i Step -1
                                ZZ(i2) = History(ZZHiIdx).Close - ((History(ZZHiIdx).Close - History(i).Close) * ((ZZHiIdx - i2) / (ZZHiIdx - i)))
                            Next
                        ElseIf History(i).Close >= History(i - 1).Close And History(i).Close > History(i + 1).Close Then
                            If (History(i).Close - History(ZZLoIdx).Close) / History(ZZLoIdx).Close > Thresh Then
                                State = 1
                                ZZHiIdx = i
                                For i2 = ZZLoIdx To i Step -1
                                    ZZ(i2) = History(ZZLoIdx).Close + ((History(i).Close - History(ZZLoIdx).Close) * ((ZZLoIdx - i2) / (ZZLoIdx - i)))
                                Next
                            End If
                        End If
                    End If
                Next

                ' Bar 0 has no newer neighbour, so it is tested against bar 1 only.
                If State = 1 Then
                    NewHi = False

                    If History(0).Close >= History(1).Close Then
                        If ZZHiIdx > -1 Then
                            If History(0).Close > History(ZZHiIdx).Close Then
                                ZZHiIdx = 0
                                NewHi = True
                            End If
                        Else
                            ZZHiIdx = 0
                            NewHi = True
                        End If
                    End If
                    If NewHi Then
                        For i2 = ZZLoIdx To 0 Step -1
                            ZZ(i2) = History(ZZLoIdx).Close + ((History(0).Close - History(ZZLoIdx).Close) * ((ZZLoIdx - i2) / (ZZLoIdx - 0)))
                        Next
                    ElseIf History(0).Close <= History(1).Close Then
                        If (History(ZZHiIdx).Close - History(0).Close) / History(ZZHiIdx).Close > Thresh Then
                            State = 2
                            ZZLoIdx = 0
                            For i2 = ZZHiIdx To 0 Step -1
                                ZZ(i2) = History(ZZHiIdx).Close - ((History(ZZHiIdx).Close - History(0).Close) * ((ZZHiIdx - i2) / (ZZHiIdx - 0)))
                            Next
                        End If
                    End If
                Else
                    NewLo = False
                    If History(0).Close <= History(1).Close Then
                        If ZZLoIdx > -1 Then
                            If History(0).Close < History(ZZLoIdx).Close Then
                                ZZLoIdx = 0
                                NewLo = True
                            End If
                        Else
                            ZZLoIdx = 0
                            NewLo = True
                        End If
                    End If
                    If NewLo Then
                        For i2 = ZZHiIdx To 0 Step -1
                            ZZ(i2) = History(ZZHiIdx).Close - ((History(ZZHiIdx).Close - History(0).Close) * ((ZZHiIdx - i2) / (ZZHiIdx)))
                        Next
                    ElseIf History(0).Close >= History(1).Close Then
                        If (History(0).Close - History(ZZLoIdx).Close) / History(ZZLoIdx).Close > Thresh Then
                            State = 1
                            ZZHiIdx = 0
                            For i2 = ZZLoIdx To 0 Step -1
                                ZZ(i2) = History(ZZLoIdx).Close + ((History(0).Close - History(ZZLoIdx).Close) * ((ZZLoIdx - i2) / (ZZLoIdx)))
                            Next
                        End If
                    End If
                End If

                ' Bars newer than the last confirmed pivot are set to -1 and reported as
                ' UNABLE. A series that never crossed Thresh ends with every bar except the
                ' oldest at -1.
                If State = 1 Then
                    If ZZHiIdx > 0 Then
                        For i3 = ZZHiIdx - 1 To 0 Step -1
                            ZZ(i3) = -1
                        Next
                    End If
                ElseIf ZZLoIdx > 0 Then
                    For i3 = ZZLoIdx - 1 To 0 Step -1
                        ZZ(i3) = -1
                    Next
                End If
                ' UpThruBar must be 0 or negative. It indexes ZZ directly.
                RetVal.Value = ZZ(0 - UpThruBar)
                If RetVal.Value > -1 Then
                    RetVal.RC = SMA_RC_GOOD
                Else
                    RetVal.RC = SMA_RC_UNABLE
                End If
            Else
                ' With no history or a single bar, Value is 1 rather than -1, so callers must
                ' check RC.
                RetVal.RC = SMA_RC_UNABLE
                RetVal.Value = 1
            End If
        Else
            RetVal.RC = SMA_RC_UNABLE
            RetVal.Value = 1
        End If
        CalcZigZagClose = RetVal

    End Function

    Public Function CalcZigZagRange(UpThruBar As Int32, Thresh As Double) As CalcResult
        'this function uses candlestick geometry to plot the zig zag
        Dim i As Long
        Dim i2 As Long
        Dim i3 As Long
        Dim ZZ() As Double
        Dim ZZHiIdx As Long = -1
        Dim ZZLoIdx As Long = -1
        Dim NewHi As Boolean
        Dim NewLo As Boolean
        Dim State As Int16 = 0
        Dim RetVal As CalcResult


        If History IsNot Nothing Then
            If NumBars > 1 Then
                ReDim ZZ(NumBars)
                State = 0
                ZZHiIdx = NumBars - 1
                ZZLoIdx = NumBars - 1
                For i = NumBars - 1 To 1 Step -1
                    If State = 0 Then 'Not yet determined if we're in a down trend or up trend initially
                        ' Same algorithm as CalcZigZagClose, but peaks use High and troughs
                        ' use Low.
                        If ((History(i).High - History(ZZLoIdx).Low) / History(ZZLoIdx).Low) > Thresh Then     'This is where the threshold comes in
                            State = 1
                        End If
                        If ((History(ZZHiIdx).High - History(i).Low) / History(ZZHiIdx).High) > Thresh Then     'This is where the threshold comes in
                            State = 2
                        End If
                    ElseIf State = 1 Then   'Currently in down trend
                        NewLo = False
                        If History(i).High >= History(i - 1).High And History(i).High > History(i + 1).High Then
                            If ZZHiIdx > -1 Then
                                If History(i).High > History(ZZHiIdx).High Then
                                    ZZHiIdx = i
                                    NewLo = True
                                End If
                            Else
                                ZZHiIdx = i
                                NewLo = True
                            End If
                        End If
                        If NewLo Then   'Lot's of new stuff below here
                            For i2 = ZZLoIdx To i Step -1
                                ZZ(i2) = History(ZZLoIdx).Low + ((History(i).High - History(ZZLoIdx).Low) * ((ZZLoIdx - i2) / (ZZLoIdx - i)))
                            Next
                        ElseIf History(i).Low <= History(i - 1).Low And History(i).Low < History(i + 1).Low Then
                            'Same as earlier except looking for a new trend change
                            If (History(ZZHiIdx).High - History(i).Low) / History(ZZHiIdx).High > Thresh Then
                                State = 2
                                ZZLoIdx = i
                                For i2 = ZZHiIdx To i Step -1
                                    ZZ(i2) = History(ZZHiIdx).High - ((History(ZZHiIdx).High - History(i).Low) * ((ZZHiIdx - i2) / (ZZHiIdx - i)))
                                Next
                            End If
                        End If
                    Else    'State = 2; in an up trend (uses down wedges)
                        NewHi = False
                        If History(i).Low <= History(i - 1).Low And History(i).Low < History(i + 1).Low Then
                            If ZZLoIdx > -1 Then
                                If History(i).Low < History(ZZLoIdx).Low Then
                                    ZZLoIdx = i
                                    NewHi = True
                                End If
                            Else
                                ZZLoIdx = i
                                NewHi = True
                            End If
                        End If
                        If NewHi Then
                            For i2 = ZZHiIdx To i Step -1
                                ZZ(i2) = History(ZZHiIdx).High - ((History(ZZHiIdx).High - History(i).Low) * ((ZZHiIdx - i2) / (ZZHiIdx - i)))
                            Next
                        ElseIf History(i).High >= History(i - 1).High And History(i).High > History(i + 1).High Then
                            If (History(i).High - History(ZZLoIdx).Low) / History(ZZLoIdx).Low > Thresh Then
                                State = 1
                                ZZHiIdx = i
                                For i2 = ZZLoIdx To i Step -1
                                    ZZ(i2) = History(ZZLoIdx).Low + ((History(i).High - History(ZZLoIdx).Low) * ((ZZLoIdx - i2) / (ZZLoIdx - i)))
                                Next
                            End If
                        End If
                    End If
                Next

                If State = 1 Then
                    NewHi = False
                    If History(0).High >= History(1).High Then
                        If ZZHiIdx > -1 Then
                            If History(0).High > History(ZZHiIdx).High Then
                                ZZHiIdx = 0
                                NewHi = True
                            End If
                        Else
                            ZZHiIdx = 0
                            NewHi = True
                        End If
                    End If
                    If NewHi Then
                        For i2 = ZZLoIdx To 0 Step -1
                            ZZ(i2) = History(ZZLoIdx).Low + ((History(0).High - History(ZZLoIdx).Low) * ((ZZLoIdx - i2) / (ZZLoIdx)))
                        Next
                    ElseIf History(0).Low <= History(1).Low Then
                        If (History(ZZHiIdx).High - History(0).Low) / History(ZZHiIdx).High > Thresh Then
                            State = 2
                            ZZLoIdx = 0
                            For i2 = ZZHiIdx To 0 Step -1
                                ZZ(i2) = History(ZZHiIdx).High - ((History(ZZHiIdx).High - History(0).Low) * ((ZZHiIdx - i2) / (ZZHiIdx)))
                            Next
                        End If
                    End If
                Else
                    NewLo = False
                    If History(0).Low <= History(1).Low Then
                        If ZZLoIdx > -1 Then
                            If History(0).Low < History(ZZLoIdx).Low Then
                                ZZLoIdx = 0
                                NewLo = True
                            End If
                        Else
                            ZZLoIdx = 0
                            NewLo = True
                        End If
                    End If
                    If NewLo Then
                        For i2 = ZZHiIdx To 0 Step -1
                            ZZ(i2) = History(ZZHiIdx).High - ((History(ZZHiIdx).High - History(0).Low) * ((ZZHiIdx - i2) / (ZZHiIdx)))
                        Next
                    ElseIf History(0).High >= History(1).High Then
                        If (History(0).High - History(ZZLoIdx).Low) / History(ZZLoIdx).Low > Thresh Then
                            State = 1
                            ZZHiIdx = 0
                            For i2 = ZZLoIdx To 0 Step -1
                                ZZ(i2) = History(ZZLoIdx).Low + ((History(0).High - History(ZZLoIdx).Low) * ((ZZLoIdx - i2) / (ZZLoIdx)))
                            Next
                        End If
                    End If
                End If

                If State = 1 Then
                    If ZZHiIdx > 0 Then
                        For i3 = ZZHiIdx - 1 To 0 Step -1
                            ZZ(i3) = -1
                        Next
                    End If
                ElseIf ZZLoIdx > 0 Then
                    For i3 = ZZLoIdx - 1 To 0 Step -1
                        ZZ(i3) = -1
                    Next
                End If
                RetVal.Value = ZZ(0 - UpThruBar)
                If RetVal.Value > -1 Then
                    RetVal.RC = SMA_RC_GOOD
                Else
                    RetVal.RC = SMA_RC_UNABLE
                End If
            Else
                RetVal.RC = SMA_RC_UNABLE
                RetVal.Value = 1
            End If
        Else
            RetVal.RC = SMA_RC_UNABLE
            RetVal.Value = 1
        End If
        CalcZigZagRange = RetVal

    End Function

    Public Function CalcDonchianLower(UpThruBar As Int32, Periods As Int32) As CalcResult

        Dim i As Int32
        Dim Donchian As Double
        Dim lowest As Double = 999999999.0
        Dim highest As Double = -999999999.0
        Dim DonchianLowerVal As CalcResult
        Dim BadParm As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + Periods) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            For i = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                If History(i).High > highest Then highest = History(i).High
                If History(i).Low < lowest Then lowest = History(i).Low
            Next
            Donchian = lowest

            ' The sentinel start values mean only a window whose lows are all 999999999 or
            ' more reports INCOMPLT.
            If lowest < 999999999.0 Then
                DonchianLowerVal.RC = SMA_RC_GOOD
                DonchianLowerVal.Value = Donchian
            Else
                DonchianLowerVal.RC = SMA_RC_INCOMPLT
                DonchianLowerVal.Value = -1.0
            End If
        Else
            DonchianLowerVal.Value = -1.0
            If BadParm Then
                DonchianLowerVal.RC = SMA_RC_UNABLE
            Else
                DonchianLowerVal.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcDonchianLower = DonchianLowerVal

    End Function

    Public Function CalcDonchianUpper(UpThruBar As Int32, Periods As Int32) As CalcResult

        Dim i As Int32
        Dim Donchian As Double
        Dim lowest As Double = 999999999.0
        Dim highest As Double = -999999999.0
        Dim DonchianUpperVal As CalcResult
        Dim BadParm As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + Periods) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            For i = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                If History(i).High > highest Then highest = History(i).High
                If History(i).Low < lowest Then lowest = History(i).Low
            Next
            Donchian = highest

            If lowest < 999999999.0 Then
                DonchianUpperVal.RC = SMA_RC_GOOD
                DonchianUpperVal.Value = Donchian
            Else
                DonchianUpperVal.RC = SMA_RC_INCOMPLT
                DonchianUpperVal.Value = -1.0
            End If
        Else
            DonchianUpperVal.Value = -1.0
            If BadParm Then
                DonchianUpperVal.RC = SMA_RC_UNABLE
            Else
                DonchianUpperVal.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcDonchianUpper = DonchianUpperVal

    End Function

    Public Function CalcDonchianMid(UpThruBar As Int32, Periods As Int32) As CalcResult

        Dim i As Int32
        Dim Donchian As Double
        Dim lowest As Double = 999999999.0
        Dim highest As Double = -999999999.0
        Dim DonchianMidVal As CalcResult
        Dim BadParm As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + Periods) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            For i = 0 - UpThruBar To 0 - UpThruBar + Periods - 1
                If History(i).High > highest Then highest = History(i).High
                If History(i).Low < lowest Then lowest = History(i).Low
            Next
            Donchian = ((highest + lowest) / 2)

            If lowest < 999999999.0 Then
                DonchianMidVal.RC = SMA_RC_GOOD
                DonchianMidVal.Value = Donchian
            Else
                DonchianMidVal.RC = SMA_RC_INCOMPLT
                DonchianMidVal.Value = -1.0
            End If
        Else
            DonchianMidVal.Value = -1.0
            If BadParm Then
                DonchianMidVal.RC = SMA_RC_UNABLE
            Else
                DonchianMidVal.RC = SMA_RC_INVPARMS
            End If
        End If
        CalcDonchianMid = DonchianMidVal

    End Function

    Public Function CalcCCI(UpThruBar As Int32, Periods As Int32) As CalcResult

        'degration that calculates a simple moving average for CCI
        Dim i As Int32
        Dim RetVal As CalcResult
        Dim typprice As Double = 0
        Dim Avgprice As Double = 0
        Dim SumPrices As Double = 0
        Dim BadParm As Boolean = False

        If UpThruBar > 0 Then 'Backfill only allowed to current bar
            BadParm = True
        End If

        If (0 - UpThruBar + Periods) >= (BarCount - 1) Then 'Make sure we have enough bars
            BadParm = True
        End If

        If Not BadParm Then
            For i = 0 - UpThruBar To (0 - UpThruBar + Periods - 1)
                SumPrices += ((History(i).High + History(i).Low + History(i).Close) / 3)
            Next i
            'Get simple moving average
            'Note: if we want weighted ma we just need to weight the sumprices
            SumPrices = SumPrices / Periods

            'Now get the mean deviation
            Avgprice = 0
            ' Mean absolute deviation of typical prices from their SMA.
            For i = 0 - UpThruBar To (0 - UpThruBar + Periods - 1)
                typprice = ((History(i).High + History(i).Low + History(i).Close) / 3)
                Avgprice += Math.Abs(typprice - SumPrices)
            Next i
            Avgprice = (Avgprice / Periods)

            'get current typical price, notice it is the same as the average price in the sum prices
            'calc unless weighted ma is needed
            typprice = ((History(0 - UpThruBar).High + History(0 - UpThruBar).Low + History(0 - UpThruBar).Close) / 3)
            ''NOTE: Consider adding in your INI file the constant 0.015
            RetVal.RC = SMA_RC_GOOD
            ' 0.015 is the usual CCI scaling constant. For example, typical price 105, SMA 100
            ' and deviation 2 give 166.7. If all typical prices are equal, the value is 0.
            RetVal.Value = (typprice - SumPrices) / (0.015 * Avgprice)
            If Avgprice = 0 Then RetVal.Value = 0.0

        Else
            RetVal.Value = -1.0
            If BadParm Then
                RetVal.RC = SMA_RC_UNABLE
            Else
                RetVal.RC = SMA_RC_INVPARMS
            End If
        End If

        CalcCCI = RetVal

    End Function


    ''' <summary>
    ''' Preallocates Barcount empty bars and sets NumBars at once. Until they are filled,
    ''' indicators read all-zero bars.
    ''' </summary>
    Public Sub QuickSize(ByVal Barcount As Integer)
        ReDim History(Barcount - 1)
        NumBars = Barcount
        Position = (NumBars - 1)
    End Sub

    Public Sub QuickAddBar(ByVal newbar As Bar)
        ' Fills from the oldest slot toward index 0, so bars must be passed oldest first. Call
        ' number Barcount + 1 goes past index 0.
        History(Position) = newbar
        Position = Position - 1
    End Sub

End Class
