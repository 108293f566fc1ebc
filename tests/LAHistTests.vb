''' <summary>
''' LAHist.LAHist: bars built from ticks, bars read by index and by time, and the indicators.
''' Bar 0 is the newest; relative bar -n is n bars older.
''' </summary>
Public Class LAHistTests

    Private Shared Function MakeBar(ByVal DtTm As Date, ByVal O As Double, ByVal H As Double, ByVal L As Double, ByVal C As Double, ByVal V As Long) As LAHist.LAHist.Bar
        Dim B As New LAHist.LAHist.Bar
        B.BarDtTm = DtTm
        B.Open = O
        B.High = H
        B.Low = L
        B.Close = C
        B.Volume = V
        Return B
    End Function

    ' Six one-minute bars, oldest first (O, H, L, C, V):
    '   09:01 10 11  9 10 100 | 09:02 10 12 10 12 200 | 09:03 12 13 10 11 100
    '   09:04 12 15 12 15 300 | 09:05 15 16 13 13 100 | 09:06 13 14 12 14 200
    Private Shared Function SixBars() As LAHist.LAHist
        Dim Hist As New LAHist.LAHist("ESH26", 1, 0.25)
        Dim T As New Date(2026, 3, 10, 9, 0, 0)
        Hist.AddBar(MakeBar(T.AddMinutes(1), 10, 11, 9, 10, 100), False)
        Hist.AddBar(MakeBar(T.AddMinutes(2), 10, 12, 10, 12, 200), False)
        Hist.AddBar(MakeBar(T.AddMinutes(3), 12, 13, 10, 11, 100), False)
        Hist.AddBar(MakeBar(T.AddMinutes(4), 12, 15, 12, 15, 300), False)
        Hist.AddBar(MakeBar(T.AddMinutes(5), 15, 16, 13, 13, 100), False)
        Hist.AddBar(MakeBar(T.AddMinutes(6), 13, 14, 12, 14, 200), False)
        Return Hist
    End Function

    Private Shared Sub AssertBar(ByVal Expected As String, ByVal B As LAHist.LAHist.Bar)
        Assert.Equal(Expected, String.Format("{0:yyyy-MM-dd HH:mm} {1} {2} {3} {4} {5}", B.BarDtTm, B.Open, B.High, B.Low, B.Close, B.Volume))
    End Sub

    ' 5-minute bars are stamped with the end of their interval: 09:30:00 up to 09:35:00 is the 09:35 bar.
    <Fact>
    Public Sub BuildsMinuteBarsFromTicks()
        Dim Hist As New LAHist.LAHist("ESH26", 5, 0.25)
        Dim Events As New List(Of String)
        AddHandler Hist.BarEvent, Sub(Sym, Per, NewBar, PrevBar) Events.Add(String.Format("{0:HH:mm}<{1:HH:mm}", PrevBar.BarDtTm, NewBar.BarDtTm))
        Dim D As New Date(2026, 3, 10)
        Hist.AddTick(D.AddHours(9).AddMinutes(30).AddSeconds(10), 100, 1, 1)
        Hist.AddTick(D.AddHours(9).AddMinutes(31), 102, 2, 3)
        Hist.AddTick(D.AddHours(9).AddMinutes(34).AddSeconds(59), 99, 1, 4)
        Hist.AddTick(D.AddHours(9).AddMinutes(35), 101, 5, 9)
        ' A tick older than the current bar changes nothing.
        Hist.AddTick(D.AddHours(9).AddMinutes(33), 90, 7, 16)

        Assert.Equal(2, Hist.BarCount)
        AssertBar("2026-03-10 09:35 100 102 99 99 4", Hist.GetBar(-1).Bar)
        AssertBar("2026-03-10 09:40 101 101 101 101 5", Hist.GetBar(0).Bar)
        Assert.Equal({"09:35<09:40"}, Events)
        ' A tick just before midnight opens the bar stamped 00:00 the next day.
        Hist.AddTick(D.AddHours(23).AddMinutes(58), 103, 1, 17)
        AssertBar("2026-03-11 00:00 103 103 103 103 1", Hist.GetBar(0).Bar)
    End Sub

    ' Daily bars take the feed's running total as volume and go by TradeDate when it is given;
    ' weekly bars run seven days from their first tick's date.
    <Fact>
    Public Sub BuildsDailyAndWeeklyBarsFromTicks()
        Dim Daily As New LAHist.LAHist("ESH26", 1440, 0.25)
        Dim D As New Date(2026, 3, 10)
        Daily.AddTick(D.AddHours(9), 10, 100, 100, D)
        Daily.AddTick(D.AddHours(15), 12, 50, 150, D)
        Daily.AddTick(D.AddHours(18), 11, 30, 30, D.AddDays(1))
        Daily.AddTick(D.AddDays(1).AddHours(9), 9, 20, 50, D.AddDays(1))
        Assert.Equal(2, Daily.BarCount)
        AssertBar("2026-03-10 00:00 10 12 10 12 150", Daily.GetBar(-1).Bar)
        AssertBar("2026-03-11 00:00 11 11 9 9 50", Daily.GetBar(0).Bar)

        Dim Weekly As New LAHist.LAHist("ESH26", 10080, 0.25)
        Weekly.AddTick(New Date(2026, 3, 11, 9, 0, 0), 10, 1, 1)
        Weekly.AddTick(New Date(2026, 3, 17, 23, 0, 0), 14, 1, 2)
        Weekly.AddTick(New Date(2026, 3, 18, 1, 0, 0), 13, 1, 3)
        Assert.Equal(2, Weekly.BarCount)
        Assert.Equal(New Date(2026, 3, 11), Weekly.GetBar(-1).Bar.BarDtTm)
        Assert.Equal(14.0, Weekly.GetBar(-1).Bar.Close)
        Assert.Equal(New Date(2026, 3, 18), Weekly.GetBar(0).Bar.BarDtTm)
    End Sub

    <Fact>
    Public Sub TradeCountBarsHoldPeriodTrades()
        Dim Hist As New LAHist.LAHist("ESH26", 3, 0.25, False)
        Dim T As New Date(2026, 3, 10, 9, 30, 0)
        Hist.AddTick(T, 100, 1, 1)
        Hist.AddTick(T.AddSeconds(1), 103, 2, 3)
        Hist.AddTick(T.AddSeconds(2), 98, 3, 6)
        Hist.AddTick(T.AddSeconds(3), 99, 4, 10)
        Assert.Equal(2, Hist.BarCount)
        AssertBar("2026-03-10 09:30 100 103 98 98 6", Hist.GetBar(-1).Bar)
        Assert.Equal(T.AddSeconds(3), Hist.GetBar(0).Bar.BarDtTm)
    End Sub

    <Fact>
    Public Sub ReadsBarsByIndexAndByTime()
        Dim Hist As LAHist.LAHist = SixBars()
        Dim T As New Date(2026, 3, 10, 9, 0, 0)
        Assert.Equal(6, Hist.BarCount)
        AssertBar("2026-03-10 09:06 13 14 12 14 200", Hist.GetBar(0).Bar)
        AssertBar("2026-03-10 09:01 10 11 9 10 100", Hist.GetBar(-5).Bar)
        Assert.False(Hist.GetBar(-6).ValidBar)
        Assert.False(Hist.GetBar(1).ValidBar)

        For M As Integer = 1 To 6
            Dim R As LAHist.LAHist.GetBarResult = Hist.GetBar(T.AddMinutes(M))
            Assert.True(R.ValidBar)
            Assert.Equal(M - 6, R.RelBar)
        Next
        Assert.False(Hist.GetBar(T.AddMinutes(3.5)).ValidBar)
        Assert.False(Hist.GetBar(T.AddMinutes(7)).ValidBar)

        ' A bar whose time, rounded to the minute, is already there is kept unless overlaid.
        Assert.False(Hist.AddBar(MakeBar(T.AddMinutes(3).AddSeconds(20), 1, 1, 1, 1, 1), False))
        Assert.Equal(11.0, Hist.GetBar(-3).Bar.Close)
        Hist.AddBar(MakeBar(T.AddMinutes(2).AddSeconds(40), 1, 1, 1, 1, 1), True)
        Assert.Equal(1.0, Hist.GetBar(-3).Bar.Close)
        ' An older bar goes to the old end.
        Assert.True(Hist.AddBar(MakeBar(T, 1, 1, 1, 1, 1), False))
        Assert.Equal(7, Hist.BarCount)
        Assert.Equal(-6, Hist.GetBar(T).RelBar)
    End Sub

    ' Bars over three days, oldest first: two on 9 March, three on 10 March, two on 11 March.
    <Fact>
    Public Sub GetFirstLastBarFindsTheBarsOfADay()
        Dim Hist As New LAHist.LAHist("ESH26", 60, 0.25)
        For Each S As String In {"2026-03-09 10:00", "2026-03-09 15:00", "2026-03-10 09:00", "2026-03-10 12:00",
                                 "2026-03-10 16:00", "2026-03-11 10:00", "2026-03-11 14:00"}
            Hist.AddBar(MakeBar(Date.Parse(S), 1, 1, 1, 1, 1), False)
        Next
        Dim R As LAHist.LAHist.FirstLastResult = Hist.GetFirstLastBar(New Date(2026, 3, 10, 13, 0, 0))
        Assert.True(R.ValidDate)
        Assert.Equal(-4, R.FirstBar)
        Assert.Equal(-2, R.LastBar)
        R = Hist.GetFirstLastBar(New Date(2026, 3, 9))
        Assert.Equal(-6, R.FirstBar)
        Assert.Equal(-5, R.LastBar)
        Assert.False(Hist.GetFirstLastBar(New Date(2026, 3, 12)).ValidDate)
    End Sub

    ' Worked on SixBars. Closes 10 12 11 15 13 14; true ranges of bars 09:02..09:06 are
    ' 2 3 4 3 2 (09:04 gaps up from 11 to a 12-15 bar, so 4, not 3).
    ' EMA 3: seed (10+12+11)/3 = 11, then weight 1/2: 13, 13, 13.5. ATR 3: seed (2+3+4)/3 = 3, then 3, 2.5.
    <Theory>
    <InlineData("SMA", 0, 14.0)>
    <InlineData("SMA", -1, 13.0)>
    <InlineData("SMAHigh", 0, 15.0)>
    <InlineData("SMAVolume", 0, 200.0)>
    <InlineData("EMA", 0, 13.5)>
    <InlineData("EMA", -1, 13.0)>
    <InlineData("ATR", 0, 2.5)>
    <InlineData("ATRSMA", 0, 3.0)>
    <InlineData("BBUpper", 0, 15.632993)>
    <InlineData("BBLower", 0, 12.367007)>
    <InlineData("DonchianUpper", 0, 16.0)>
    <InlineData("DonchianLower", 0, 12.0)>
    <InlineData("DonchianMid", 0, 14.0)>
    <InlineData("ROC", 0, 27.272727)>
    <InlineData("StochFastK", 0, 50.0)>
    <InlineData("CCI", 0, -100.0)>
    <InlineData("CMF", 0, 0.666667)>
    <InlineData("KeltnerUpper", 0, 20.0)>
    <InlineData("KeltnerLower", 0, 8.0)>
    Public Sub IndicatorsGiveTheHandWorkedValues(ByVal Name As String, ByVal UpThruBar As Integer, ByVal Expected As Double)
        Dim H As LAHist.LAHist = SixBars()
        Dim R As LAHist.LAHist.CalcResult
        Select Case Name
            Case "SMA" : R = H.CalcSMA(LAHist.LAHist.LA_CLOSE, UpThruBar, 3)
            Case "SMAHigh" : R = H.CalcSMA(LAHist.LAHist.LA_HIGH, UpThruBar, 2)
            Case "SMAVolume" : R = H.CalcSMA(LAHist.LAHist.LA_VOLUME, UpThruBar, 3)
            Case "EMA" : R = H.CalcEMA(LAHist.LAHist.LA_CLOSE, UpThruBar, 3)
            Case "ATR" : R = H.CalcATR(UpThruBar, 3)
            Case "ATRSMA" : R = H.CalcATRSMA(UpThruBar, 3)
            ' Closes 15 13 14: mean 14, population deviation sqrt(2/3) = 0.816497.
            Case "BBUpper" : R = H.CalcBBUpper(UpThruBar, 3, 2)
            Case "BBLower" : R = H.CalcBBLower(UpThruBar, 3, 2)
            Case "DonchianUpper" : R = H.CalcDonchianUpper(UpThruBar, 3)
            Case "DonchianLower" : R = H.CalcDonchianLower(UpThruBar, 3)
            Case "DonchianMid" : R = H.CalcDonchianMid(UpThruBar, 3)
            ' (14 - 11) / 11.
            Case "ROC" : R = H.CalcROC(UpThruBar, 3)
            ' Close 14 in the range 12..16.
            Case "StochFastK" : R = H.CalcStochFastK(UpThruBar, 3)
            ' Typical prices 40/3, 14, 14: mean 124/9, mean deviation 8/27, (-4/9) / (0.015 * 8/27).
            Case "CCI" : R = H.CalcCCI(UpThruBar, 3)
            ' Multipliers +1, -1, +1 on volumes 200, 100, 300: 400 / 600.
            Case "CMF" : R = H.CalcCMF(UpThruBar, 3)
            ' SMA 14 plus or minus 2 x ATRSMA 3.
            Case "KeltnerUpper" : R = H.CalcKeltnerUpper(UpThruBar, 3, 2, 3)
            Case "KeltnerLower" : R = H.CalcKeltnerLower(UpThruBar, 3, 2, 3)
        End Select
        Assert.Equal(LAHist.LAHist.SMA_RC_GOOD, R.RC)
        Assert.Equal(Expected, R.Value, 5)
    End Sub

    <Fact>
    Public Sub IndicatorsRefuseWindowsBeyondTheBarsAndBadParameters()
        Dim H As LAHist.LAHist = SixBars()
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcSMA(LAHist.LAHist.LA_CLOSE, 0, 7).RC)
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcSMA(LAHist.LAHist.LA_CLOSE, -4, 3).RC)
        Assert.Equal(LAHist.LAHist.SMA_RC_INVPARMS, H.CalcSMA(LAHist.LAHist.LA_CLOSE, 1, 3).RC)
        Assert.Equal(LAHist.LAHist.SMA_RC_INVPARMS, H.CalcSMA(LAHist.LAHist.LA_CC, 0, 3).RC)
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcEMA(LAHist.LAHist.LA_CLOSE, -4, 3).RC)
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcATR(0, 7).RC)
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcBBUpper(0, 5, 2).RC)
        ' Six true ranges need seven bars.
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcATRSMA(0, 6).RC)
        ' Slow %D over 2 needs the slow %K of bar -1, which has too few bars.
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcStochSlowD(0, 2, 2).RC)
        ' SAR reads two bars older than each step; bar -4 has only one, and by bar -3 no trend
        ' has started yet.
        Assert.Equal(LAHist.LAHist.SMA_RC_UNABLE, H.CalcSAR(-4, 0.02, 0.2).RC)
        Assert.Equal(LAHist.LAHist.SMA_RC_INCOMPLT, H.CalcSAR(-3, 0.02, 0.2).RC)
    End Sub

    ' Removing the forming bar and adding a newer one leaves six bars, the oldest once.
    <Fact>
    Public Sub RemoveCurrentBarThenAddBarKeepsTheHistory()
        Dim Hist As LAHist.LAHist = SixBars()
        Assert.True(Hist.RemoveCurrentBar())
        Assert.True(Hist.AddBar(MakeBar(New Date(2026, 3, 10, 9, 7, 0), 13, 14, 12, 13, 100), False))
        Assert.Equal(6, Hist.BarCount)
        AssertBar("2026-03-10 09:01 10 11 9 10 100", Hist.GetBar(-5).Bar)
        AssertBar("2026-03-10 09:02 10 12 10 12 200", Hist.GetBar(-4).Bar)
        ' A positive bar number, such as the date lookups' miss value 1, is refused.
        Assert.False(Hist.SetBar(1, Hist.GetBar(0).Bar))
        Assert.True(Hist.SetBar(-1, Hist.GetBar(0).Bar))
    End Sub

    ' RSI runs over the 100 changes ending at the bar: here 98 flat closes, then +3 and -1.
    ' Period 2 with Wilder smoothing: after +3 the average rise is 3/2 = 1.5; after -1 the average
    ' fall is 1/2 = 0.5 and the average rise 1.5/2 = 0.75; RSI = 100 - 100 / (1 + 0.75/0.5) = 60.
    <Fact>
    Public Sub CalcRSIUsesWilderSmoothingOverTheLast100Changes()
        Dim Hist As New LAHist.LAHist("ESH26", 1, 0.25)
        Dim T As New Date(2026, 3, 10, 9, 0, 0)
        For M As Integer = 0 To 98
            Hist.AddBar(MakeBar(T.AddMinutes(M), 100, 100, 100, 100, 1), False)
        Next
        Hist.AddBar(MakeBar(T.AddMinutes(99), 103, 103, 103, 103, 1), False)
        Assert.Equal(LAHist.LAHist.SMA_RC_INVPARMS, Hist.CalcRSI(0, 2).RC)
        Hist.AddBar(MakeBar(T.AddMinutes(100), 102, 102, 102, 102, 1), False)

        Dim R As LAHist.LAHist.CalcResult = Hist.CalcRSI(0, 2)
        Assert.Equal(LAHist.LAHist.SMA_RC_GOOD, R.RC)
        Assert.Equal(60.0, R.Value, 6)
    End Sub

    ' 110 one-minute bars whose closes rise and fall: 100 + ((7 x M) Mod 11) / 4.
    Private Shared Function WavyBars() As LAHist.LAHist
        Dim Hist As New LAHist.LAHist("ESH26", 1, 0.25)
        For M As Integer = 0 To 109
            Dim C As Double = 100 + ((7 * M) Mod 11) / 4
            Hist.AddBar(MakeBar(New Date(2026, 3, 10, 9, 0, 0).AddMinutes(M), C, C + 0.5, C - 0.5, C, 1), False)
        Next
        Return Hist
    End Function

    ' A closed bar's cached RSI and Smith DMI are used only for the parameters they were made with.
    <Fact>
    Public Sub CachedRSIAndDMISmithFollowTheirParameters()
        Dim H As LAHist.LAHist = WavyBars()
        H.CalcRSI(-3, 2)
        H.CalcDMISmith(-3, 5)
        Assert.Equal(WavyBars().CalcRSI(-3, 5).Value, H.CalcRSI(-3, 5).Value, 6)
        Assert.Equal(WavyBars().CalcRSI(-3, 5, 3).Value, H.CalcRSI(-3, 5, 3).Value, 6)
        Assert.Equal(WavyBars().CalcDMISmith(-3, 20).Value, H.CalcDMISmith(-3, 20).Value, 6)
    End Sub

    ' RSI and Smith DMI taken while a two-trade bar forms are not kept once its second trade comes.
    <Fact>
    Public Sub TradeCountBarDropsIndicatorsTakenWhileItForms()
        Dim H As New LAHist.LAHist("ESH26", 2, 0.25, False)
        Dim Fresh As New LAHist.LAHist("ESH26", 2, 0.25, False)
        Dim T As New Date(2026, 3, 10, 9, 30, 0)
        For k As Integer = 0 To 209
            If k = 205 Then
                H.CalcRSI(0, 2)
                H.CalcDMISmith(0)
            End If
            H.AddTick(T.AddSeconds(k), 100 + ((7 * k) Mod 11) / 4, 1, k + 1)
            Fresh.AddTick(T.AddSeconds(k), 100 + ((7 * k) Mod 11) / 4, 1, k + 1)
        Next
        ' The bar of ticks 204 and 205 is now bar -2.
        Assert.Equal(Fresh.CalcRSI(-2, 2).Value, H.CalcRSI(-2, 2).Value, 6)
        Assert.Equal(Fresh.CalcDMISmith(-2).Value, H.CalcDMISmith(-2).Value, 6)
    End Sub

    ' Bars whose high equals their low give numbers, not NaN.
    <Fact>
    Public Sub FlatBarsGiveNumbers()
        Dim H As LAHist.LAHist = SixBars()
        For M As Integer = 7 To 9
            H.AddBar(MakeBar(New Date(2026, 3, 10, 9, M, 0), 14, 14, 14, 14, 100), False)
        Next
        ' 09:07 to 09:09 are flat: no money flow, %K at the neutral 50, CCI 0.
        Assert.Equal(0.0, H.CalcCMF(0, 3).Value, 6)
        ' Multipliers 0, 0, +1 on volumes 100, 100, 200 (09:06): 200 / 400.
        Assert.Equal(0.5, H.CalcCMF(-1, 3).Value, 6)
        Assert.Equal(50.0, H.CalcStochFastK(0, 3).Value, 6)
        Assert.Equal(0.0, H.CalcCCI(0, 3).Value, 6)
        ' With no directional move at all every DX is 0, so ADX is 0.
        Dim Flat As New LAHist.LAHist("ESH26", 1, 0.25)
        For M As Integer = 1 To 6
            Flat.AddBar(MakeBar(New Date(2026, 3, 10, 9, M, 0), 14, 14, 14, 14, 100), False)
        Next
        Assert.Equal(0.0, Flat.CalcADX(0, 2).Value, 6)
    End Sub
End Class
