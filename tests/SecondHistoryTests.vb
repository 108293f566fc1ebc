''' <summary>
''' SecondHistory.SecondHistory: second bars and minute bars from ticks, minutes folded into
''' bigger bars, bars read by index and by time, and the indicators. Bar 0 is the newest.
''' </summary>
Public Class SecondHistoryTests

    Private Shared Function MakeBar(ByVal DtTm As Date, ByVal O As Double, ByVal H As Double, ByVal L As Double, ByVal C As Double, ByVal V As Long) As SecondHistory.SecondHistory.Bar
        Dim B As New SecondHistory.SecondHistory.Bar
        B.BarDtTm = DtTm
        B.Open = O
        B.High = H
        B.Low = L
        B.Close = C
        B.Volume = V
        Return B
    End Function

    ' The same six one-minute bars as in LAHistTests, oldest first (O, H, L, C, V):
    '   09:01 10 11  9 10 100 | 09:02 10 12 10 12 200 | 09:03 12 13 10 11 100
    '   09:04 12 15 12 15 300 | 09:05 15 16 13 13 100 | 09:06 13 14 12 14 200
    Private Shared Function SixBars() As SecondHistory.SecondHistory
        Dim Hist As New SecondHistory.SecondHistory("ESH26", 1, 0.25)
        Dim T As New Date(2026, 3, 10, 9, 0, 0)
        Hist.AddBar(MakeBar(T.AddMinutes(1), 10, 11, 9, 10, 100), False)
        Hist.AddBar(MakeBar(T.AddMinutes(2), 10, 12, 10, 12, 200), False)
        Hist.AddBar(MakeBar(T.AddMinutes(3), 12, 13, 10, 11, 100), False)
        Hist.AddBar(MakeBar(T.AddMinutes(4), 12, 15, 12, 15, 300), False)
        Hist.AddBar(MakeBar(T.AddMinutes(5), 15, 16, 13, 13, 100), False)
        Hist.AddBar(MakeBar(T.AddMinutes(6), 13, 14, 12, 14, 200), False)
        Return Hist
    End Function

    Private Shared Sub AssertBar(ByVal Expected As String, ByVal B As SecondHistory.SecondHistory.Bar)
        Assert.Equal(Expected, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3} {4} {5}", B.BarDtTm, B.Open, B.High, B.Low, B.Close, B.Volume))
    End Sub

    ' Second bars: one bar per tick time stamp. Minute bars: stamped with the end of their minute.
    <Fact>
    Public Sub BuildsSecondAndMinuteBarsFromTicks()
        Dim Secs As New SecondHistory.SecondHistory("ESH26", 1, 0.25)
        Dim T As New Date(2026, 3, 10, 9, 30, 1)
        Secs.AddTickForSecsBar(T, 100, 1, 1)
        Secs.AddTickForSecsBar(T, 102, 1, 2)
        Secs.AddTickForSecsBar(T, 99, 1, 3)
        Secs.AddTickForSecsBar(T.AddSeconds(1), 101, 1, 4)
        Assert.Equal(2, Secs.BarCount)
        AssertBar("2026-03-10 09:30:01 100 102 99 99 0", Secs.GetBar(-1).Bar)
        AssertBar("2026-03-10 09:30:02 101 101 101 101 0", Secs.GetBar(0).Bar)

        Dim Mins As New SecondHistory.SecondHistory("ESH26", 1, 0.25)
        Mins.AddTick(T.AddSeconds(9), 100, 1, 1)
        Mins.AddTick(T.AddSeconds(49), 101, 2, 3)
        Mins.AddTick(T.AddSeconds(59), 99, 4, 7)
        Assert.Equal(2, Mins.BarCount)
        AssertBar("2026-03-10 09:31:00 100 101 100 101 3", Mins.GetBar(-1).Bar)
        AssertBar("2026-03-10 09:32:00 99 99 99 99 4", Mins.GetBar(0).Bar)
    End Sub

    ' 5-minute bars from one-minute bars: minutes 09:31..09:35 make the 09:35 bar. Open and close
    ' go by minute time, so the 09:31 minute arriving late still gives the open. 09:31:45 rounds to 09:32.
    <Fact>
    Public Sub Add1MinBarFoldsMinutesIntoBiggerBars()
        Dim Hist As New SecondHistory.SecondHistory("ESH26", 5, 0.25)
        Dim T As New Date(2026, 3, 10, 9, 30, 0)
        Hist.Add1MinBar(MakeBar(T.AddMinutes(1).AddSeconds(45), 11, 13, 10, 12, 50))
        Hist.Add1MinBar(MakeBar(T.AddMinutes(1), 10, 12, 9, 11, 100))
        Hist.Add1MinBar(MakeBar(T.AddMinutes(3), 12, 14, 11, 13, 70))
        Hist.Add1MinBar(MakeBar(T.AddMinutes(5), 13, 13, 12, 12, 30))
        Hist.Add1MinBar(MakeBar(T.AddMinutes(6), 12, 12, 11, 11, 20))
        Assert.Equal(2, Hist.BarCount)
        AssertBar("2026-03-10 09:35:00 10 14 9 12 250", Hist.GetBar(-1).Bar)
        AssertBar("2026-03-10 09:40:00 12 12 11 11 20", Hist.GetBar(0).Bar)
    End Sub

    <Fact>
    Public Sub ReadsBarsByIndexByTimeAndByDay()
        Dim Hist As SecondHistory.SecondHistory = SixBars()
        Dim T As New Date(2026, 3, 10, 9, 0, 0)
        AssertBar("2026-03-10 09:06:00 13 14 12 14 200", Hist.GetBar(0).Bar)
        AssertBar("2026-03-10 09:01:00 10 11 9 10 100", Hist.GetBar(-5).Bar)
        Assert.False(Hist.GetBar(-6).ValidBar)
        Assert.False(Hist.GetBar(1).ValidBar)
        For M As Integer = 1 To 6
            Assert.Equal(M - 6, Hist.GetBar(T.AddMinutes(M)).RelBar)
        Next
        Assert.False(Hist.GetBar(T.AddMinutes(3.5)).ValidBar)

        ' Two bars on 9 March, three on 10 March, two on 11 March.
        Dim Days As New SecondHistory.SecondHistory("ESH26", 60, 0.25)
        For Each S As String In {"2026-03-09 10:00", "2026-03-09 15:00", "2026-03-10 09:00", "2026-03-10 12:00",
                                 "2026-03-10 16:00", "2026-03-11 10:00", "2026-03-11 14:00"}
            Days.AddBar(MakeBar(Date.Parse(S), 1, 1, 1, 1, 1), False)
        Next
        Dim R As SecondHistory.SecondHistory.FirstLastResult = Days.GetFirstLastBar(New Date(2026, 3, 10, 13, 0, 0))
        Assert.True(R.ValidDate)
        Assert.Equal(-4, R.FirstBar)
        Assert.Equal(-2, R.LastBar)
        Assert.False(Days.GetFirstLastBar(New Date(2026, 3, 12)).ValidDate)
    End Sub

    ' Worked as in LAHistTests. RSI (period 2) seeds on the 2 changes before the last 2, then
    ' Wilder-smooths: changes -1, +4 give rise 2 and fall 0.5; -2 gives 1 and 1.25; +1 gives 1 and
    ' 0.625; RSI = 100 - 100 / (1 + 1 / 0.625) = 61.538462.
    <Theory>
    <InlineData("SMA", 0, 14.0)>
    <InlineData("SMA", -1, 13.0)>
    <InlineData("EMA", 0, 13.5)>
    <InlineData("EMA", -1, 13.0)>
    <InlineData("ATR", 0, 2.5)>
    <InlineData("ATRSMA", 0, 3.0)>
    <InlineData("RSI", 0, 61.538462)>
    <InlineData("BBUpper", 0, 15.632993)>
    <InlineData("BBLower", 0, 12.367007)>
    <InlineData("DonchianMid", 0, 14.0)>
    <InlineData("ROC", 0, 27.272727)>
    <InlineData("StochFastK", 0, 50.0)>
    <InlineData("CCI", 0, -100.0)>
    <InlineData("CMF", 0, 0.666667)>
    <InlineData("KeltnerUpper", 0, 20.0)>
    Public Sub IndicatorsGiveTheHandWorkedValues(ByVal Name As String, ByVal UpThruBar As Integer, ByVal Expected As Double)
        Dim H As SecondHistory.SecondHistory = SixBars()
        Dim R As SecondHistory.SecondHistory.CalcResult
        Select Case Name
            Case "SMA" : R = H.CalcSMA(SecondHistory.SecondHistory.LA_CLOSE, UpThruBar, 3)
            Case "EMA" : R = H.CalcEMA(SecondHistory.SecondHistory.LA_CLOSE, UpThruBar, 3)
            Case "ATR" : R = H.CalcATR(UpThruBar, 3)
            Case "ATRSMA" : R = H.CalcATRSMA(UpThruBar, 3)
            Case "RSI" : R = H.CalcRSI(UpThruBar, 2)
            Case "BBUpper" : R = H.CalcBBUpper(UpThruBar, 3, 2)
            Case "BBLower" : R = H.CalcBBLower(UpThruBar, 3, 2)
            Case "DonchianMid" : R = H.CalcDonchianMid(UpThruBar, 3)
            Case "ROC" : R = H.CalcROC(UpThruBar, 3)
            Case "StochFastK" : R = H.CalcStochFastK(UpThruBar, 3)
            Case "CCI" : R = H.CalcCCI(UpThruBar, 3)
            Case "CMF" : R = H.CalcCMF(UpThruBar, 3)
            Case "KeltnerUpper" : R = H.CalcKeltnerUpper(UpThruBar, 3, 2, 3)
        End Select
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_GOOD, R.RC)
        Assert.Equal(Expected, R.Value, 5)
    End Sub

    <Fact>
    Public Sub IndicatorsRefuseWindowsBeyondTheBarsAndBadParameters()
        Dim H As SecondHistory.SecondHistory = SixBars()
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_UNABLE, H.CalcSMA(SecondHistory.SecondHistory.LA_CLOSE, -4, 3).RC)
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_INVPARMS, H.CalcSMA(SecondHistory.SecondHistory.LA_CLOSE, 1, 3).RC)
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_INVPARMS, H.CalcEMA(SecondHistory.SecondHistory.LA_CC, 0, 3).RC)
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_UNABLE, H.CalcATR(0, 7).RC)
        ' RSI 2 needs 2 x 2 + 1 bars older than its bar, so bar -1 has too few.
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_UNABLE, H.CalcRSI(-1, 2).RC)
        ' True ranges read the bar before each, so 6 ranges need 7 bars.
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_UNABLE, H.CalcATRSMA(0, 6).RC)
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_UNABLE, H.CalcATR(0, 6).RC)
        ' SAR reads two bars older than each step; bar -4 has only one, and by bar -3 no trend
        ' has started yet.
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_UNABLE, H.CalcSAR(-4, 0.02, 0.2).RC)
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_INCOMPLT, H.CalcSAR(-3, 0.02, 0.2).RC)
        ' SlowD 2, 2 at bar 0 averages SlowK at -1, which has too few bars.
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_UNABLE, H.CalcStochSlowD(0, 2, 2).RC)
    End Sub

    ' A bar with High = Low adds no money flow: bars 09:07 (no range, 100), 09:06 (+200) and
    ' 09:05 (-100) give 100 / 400. Three flat bars give %K the neutral 50 and CCI 0.
    <Fact>
    Public Sub FlatBarsGiveNumbers()
        Dim H As SecondHistory.SecondHistory = SixBars()
        H.AddBar(MakeBar(New Date(2026, 3, 10, 9, 7, 0), 14, 14, 14, 14, 100), False)
        Dim R As SecondHistory.SecondHistory.CalcResult = H.CalcCMF(0, 3)
        Assert.Equal(SecondHistory.SecondHistory.SMA_RC_GOOD, R.RC)
        Assert.Equal(0.25, R.Value, 5)
        H.AddBar(MakeBar(New Date(2026, 3, 10, 9, 8, 0), 14, 14, 14, 14, 100), False)
        H.AddBar(MakeBar(New Date(2026, 3, 10, 9, 9, 0), 14, 14, 14, 14, 100), False)
        Assert.Equal(50.0, H.CalcStochFastK(0, 3).Value, 5)
        Assert.Equal(0.0, H.CalcCCI(0, 3).Value, 5)
    End Sub

    ' Daily bars (Per 1440) are stamped at the day's midnight and take all of that day's ticks.
    ' A minute bar for a bar built from ticks keeps its Open and gives its Close.
    <Fact>
    Public Sub TicksFillTheirDailyBarAndMinutesCloseATickBar()
        Dim Days As New SecondHistory.SecondHistory("ESH26", 1440, 0.25)
        Dim T As New Date(2026, 3, 10, 9, 30, 0)
        Days.AddTick(T, 100, 1, 1)
        Days.AddTick(T.AddHours(1), 102, 2, 3)
        Days.AddTick(T.AddHours(5), 99, 1, 4)
        Days.AddTick(T.AddDays(1), 101, 1, 5)
        Assert.Equal(2, Days.BarCount)
        AssertBar("2026-03-10 00:00:00 100 102 99 99 4", Days.GetBar(-1).Bar)
        AssertBar("2026-03-11 00:00:00 101 101 101 101 1", Days.GetBar(0).Bar)

        Dim Five As New SecondHistory.SecondHistory("ESH26", 5, 0.25)
        Five.AddTick(T.AddSeconds(70), 100, 1, 1)
        Five.AddTick(T.AddSeconds(140), 101, 2, 3)
        Five.Add1MinBar(MakeBar(T.AddMinutes(4), 102, 103, 99, 102.5, 10))
        AssertBar("2026-03-10 09:35:00 100 103 99 102.5 13", Five.GetBar(0).Bar)
    End Sub

    ' RemoveCurrentBar leaves no copy of the oldest bar to be counted after the next AddBar.
    <Fact>
    Public Sub RemoveCurrentBarLeavesNoStaleBar()
        Dim H As SecondHistory.SecondHistory = SixBars()
        Assert.True(H.RemoveCurrentBar())
        H.AddBar(MakeBar(New Date(2026, 3, 10, 9, 7, 0), 14, 15, 13, 15, 100), False)
        Assert.Equal(6, H.BarCount)
        AssertBar("2026-03-10 09:01:00 10 11 9 10 100", H.GetBar(-5).Bar)
        Assert.False(H.GetBar(-6).ValidBar)
    End Sub

    ' A NewTick handler that throws must not leave the machine-wide CurrBarMutex held: a tick
    ' on another thread still goes through.
    <Fact>
    Public Sub AThrowingHandlerLeavesTheMutexFree()
        Dim Hist As New SecondHistory.SecondHistory("ESH26", 1, 0.25)
        Dim T As New Date(2026, 3, 10, 9, 30, 0)
        Hist.AddTick(T, 100, 1, 1)
        AddHandler Hist.NewTick, Sub(B As SecondHistory.SecondHistory.Bar) Throw New InvalidOperationException("handler")
        Assert.Throws(Of InvalidOperationException)(Sub() Hist.AddTick(T.AddSeconds(1), 101, 1, 2))
        Dim Other As New SecondHistory.SecondHistory("NQH26", 1, 0.25)
        Dim Worker As New Thread(Sub() Other.AddTick(T, 100, 1, 1))
        Worker.Start()
        Dim Done As Boolean = Worker.Join(5000)
        If Not Done Then
            ' Free the mutex this thread still holds so the worker and later tests go on.
            Mutex.OpenExisting("CurrBarMutex").ReleaseMutex()
            Worker.Join()
        End If
        Assert.True(Done)
        Assert.Equal(1, Other.BarCount)
    End Sub
End Class
