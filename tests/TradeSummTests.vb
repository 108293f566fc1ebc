''' <summary>
''' Writes a data folder for the GF.Api stand-in and signs a MainForm on with it, as SignIn does;
''' Pump runs the UI thread's messages, where MainForm hands GFAPI's events.
''' </summary>
Friend Module S5Session
    ''' <summary>
    ''' Orders as "id,side,qty,price,seconds" (account ACC1 unless a sixth field names one), each
    ''' filled whole at its time; ticks as "seconds:count:price", count ticks a second apart.
    ''' </summary>
    Public Function WriteData(ByVal Orders As String(), ByVal Ticks As String(), Optional ByVal Positions As String = "") As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "s5data-" & Guid.NewGuid.ToString("N"))
        Dim Ords As String = "id,account,symbol,side,type,quantity,price,seconds,parent" & vbLf
        Dim Fills As String = "order_id,seconds,quantity,price" & vbLf
        Dim Tcks As String = "symbol,seconds,price,volume" & vbLf
        Directory.CreateDirectory(Dir)
        For Each O As String In Orders
            Dim F As String() = O.Split(","c)
            Ords &= F(0) & "," & If(F.Length > 5, F(5), "ACC1") & ",ESZ6," & F(1) & ",Market," & F(2) & ",0," & F(4) & "," & vbLf
            Fills &= F(0) & "," & F(4) & "," & F(2) & "," & F(3) & vbLf
        Next
        For Each T As String In Ticks
            Dim F As String() = T.Split(":"c)
            For i As Integer = 0 To CInt(F(1)) - 1
                Tcks &= "ESZ6," & (CInt(F(0)) + i) & "," & F(2) & ",1" & vbLf
            Next
        Next
        File.WriteAllText(Path.Combine(Dir, "users.csv"), "user,password,status" & vbLf & "demo,demo123," & vbLf)
        File.WriteAllText(Path.Combine(Dir, "accounts.csv"), "user,account" & vbLf & "demo,ACC1" & vbLf & "demo,ACC2" & vbLf)
        File.WriteAllText(Path.Combine(Dir, "contracts.csv"), "id,symbol,base_symbol,base_name,group,is_future,tick_size,price_format" & vbLf &
                          "1,ESZ6,ES,E-mini S&P 500,Indices,True,0.25,2" & vbLf)
        File.WriteAllText(Path.Combine(Dir, "positions.csv"), "account,symbol,prev_qty,prev_price" & vbLf & Positions)
        File.WriteAllText(Path.Combine(Dir, "orders.csv"), Ords)
        File.WriteAllText(Path.Combine(Dir, "fills.csv"), Fills)
        File.WriteAllText(Path.Combine(Dir, "ticks.csv"), Tcks)
        Environment.SetEnvironmentVariable("GF_API_DATA", Dir)
        Return Dir
    End Function

    Public Sub Pump(ByVal Done As Func(Of Boolean), Optional ByVal Secs As Double = 10)
        Dim Limit As Date = Now.AddSeconds(Secs)
        Do Until Done() OrElse Now > Limit
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Private ReadOnly MachineZone As String = Environment.GetEnvironmentVariable("TZ")

    ''' <summary>
    ''' Makes Zone (a tz name such as Asia/Kolkata; Nothing for the machine's own) the local time
    ''' zone. Mono's TimeZone.CurrentTimeZone keeps its zone for a minute, so its field is cleared.
    ''' </summary>
    Public Sub UseZone(ByVal Zone As String)
        Environment.SetEnvironmentVariable("TZ", If(Zone, MachineZone))
        TimeZoneInfo.ClearCachedData()
        GetType(TimeZone).GetField("currentTimeZone", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    Public Function SignOn() As MainForm
        Dim Mn As New MainForm
        Mn.GFUserID = "demo"
        Mn.GFXFace.Connect("demo", "demo123", GFAPI.EnvType.Demo)
        Pump(Function() Mn.InSession AndAlso Mn.Visible)
        Return Mn
    End Function

    ''' <summary>
    ''' Picks the group, base contract and contract as the user does, opens the Trade Summary and
    ''' lets the minute and second bars it asked for arrive.
    ''' </summary>
    Public Function OpenSumm(ByVal Mn As MainForm, Optional ByVal Bars As Boolean = True) As TradeSumm
        Mn.CBGroup.SelectedIndex = 0
        Mn.CBBase.SelectedIndex = 0
        Pump(Function() Mn.CBContract.Items.Count > 0)
        Mn.BtnOpen.PerformClick()
        Dim TS As TradeSumm = Application.OpenForms.OfType(Of TradeSumm).First
        Dim xcomm As Commodity = CType(Mn.Comms.CommodityList(TS.Sym), Commodity)
        If Bars Then Pump(Function() xcomm.SecHist.BarCount > 0 AndAlso xcomm.MinHist.BarCount > 0)
        Pump(Function() False, 1)
        TS.NewAnalyzeTrades()
        TS.DispOpen()
        Return TS
    End Function
End Module

<Collection("GFData")>
Public Class TradeSummTests
    ' A carried-in long 1 @ 101 closed, then a long, a short, a scale-in/scale-out, a long that a
    ' sell of 3 reverses into a short, and an open long (2 @ 100, 1 @ 103, sold 1 @ 104).
    Private Shared ReadOnly DayOrders As String() = {"1,Sell,1,100,-1600", "2,Buy,1,100,-1500", "3,Sell,1,101,-1300",
        "4,SellShort,2,102,-1200", "5,CoverShort,2,102.5,-1170", "6,Buy,1,100,-1000", "7,Buy,1,99,-900",
        "8,Sell,1,101,-800", "9,Sell,1,102,-700", "10,Buy,2,100,-600", "11,Sell,3,101,-500", "12,Buy,1,100.5,-400",
        "13,Buy,2,100,-300", "14,Buy,1,103,-200", "15,Sell,1,104,-100", "16,Buy,5,90,-1100,ACC2"}
    ' Each trade segment's high and low last 3 to 5 seconds, whatever second the logon falls on.
    Private Shared ReadOnly DayTicks As String() = {"-1480:1:100.25", "-1450:5:99.5", "-1400:5:101.5", "-1350:1:100.75",
        "-1195:3:102.75", "-1185:3:101.5", "-1176:1:102.25",
        "-990:5:100.5", "-950:5:98.75", "-910:1:99", "-880:5:98.5", "-850:5:101.5", "-810:1:101",
        "-780:5:102.5", "-750:5:100", "-710:1:102", "-590:5:99.75", "-560:5:101.5", "-520:1:100.5",
        "-480:5:101.25", "-450:5:100.25", "-420:1:100.75", "-290:1:100.5", "-150:1:103.5", "-50:1:104"}

    <Fact>
    Public Sub RoundTripsAndOpenTradeFromTheDaysFills()
        WriteData(DayOrders, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn)
            Dim Trades = CType(Mn.Comms.CommodityList("ESZ6"), Commodity).Trades.TradeList
            ' In ticks of 0.25: PL, MaxPos, MFE, MAE, BSO; TIT and TSB in seconds. Trade 2's high is
            ' in the minute bars, trade 3 (30 s) only in the second bars. Trade 4: MFE 18 on its last
            ' segment (closed 101 - 99 plus open 102.5 - 100), MAE 8 on its second (2 @ 100 and 99
            ' against 98.5), BSO 10 (102 against the 99.5 average).
            Dim Expect As Double()() = {New Double() {-4, 1, 0, 0, 0, 0, 0}, New Double() {4, 1, 6, 2, 4, 200, 100},
                New Double() {-4, -2, 4, 6, 0, 30, 100}, New Double() {16, 2, 18, 8, 10, 300, 170},
                New Double() {8, 2, 12, 2, 4, 100, 100}, New Double() {2, -1, 3, 1, 2, 100, 0}}
            Assert.Equal(Expect.Length, Trades.Count)
            For i As Integer = 0 To Trades.Count - 1
                With Trades(i)
                    Assert.Equal(Expect(i), New Double() {.PL, .MaxPos, .MFE, .MAE, .BSO, .TIT.TotalSeconds, .TSB.TotalSeconds})
                    Assert.Equal(i = 0, .PrevPosTrade)
                End With
            Next
            ' Open trade: (200 + 103 - 104) / 2.
            Assert.Equal("99.50", TS.LblTheo.Text)
            Assert.Equal("2", TS.LblPos.Text)
        Finally
            Mn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DailyGridShowsTextsAndColours()
        WriteData(DayOrders, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn)
            TS.TabControl1.SelectedIndex = 1
            TS.DispGrid()
            Dim Rows As String()() = {New String() {"1*", "00:00:00", "0", "0", "0", "+1", "00:00:00", "00:00:00", "-4", "-4"},
                New String() {"2", "", "6", "2", "4", "+1", "00:03:20", "00:01:40", "4", "0"},
                New String() {"3", "", "4", "6", "0", "-2", "00:00:30", "00:01:40", "-4", "-4"},
                New String() {"4", "", "18", "8", "10", "+2", "00:05:00", "00:02:50", "16", "12"}}
            Dim Side As Color() = {Color.PaleGreen, Color.PaleGreen, Color.Pink, Color.PaleGreen}
            Dim GL As Color() = {Color.Red, Color.LimeGreen, Color.Red, Color.LimeGreen}
            ' A running P&L of 0 gets no colour: the grid's alternating grey of row 1 shows.
            Dim RunPL As Color() = {Color.Red, Color.LightGray, Color.Red, Color.LimeGreen}
            For r As Integer = 0 To 3
                For c As Integer = 0 To 9
                    Dim Cell As Control = TS.GroupBox1.Controls("LB-" & r.ToString("D3") & "-" & c.ToString("D3"))
                    If Rows(r)(c) <> "" Then Assert.Equal(Rows(r)(c), Cell.Text)
                    Assert.Equal(If(c <= 7, Side(r), If(c = 8, GL(r), RunPL(r))).ToArgb, Cell.BackColor.ToArgb)
                Next
            Next
        Finally
            Mn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ChangingTheAccountGivesItsFillsAndCarriedInPosition()
        WriteData(DayOrders, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn, False)
            ' ACC2 carries nothing in and has bought 5 @ 90: no round trip, an open long 5.
            Mn.CBAccount.SelectedIndex = 1
            TS.NewAnalyzeTrades()
            TS.DispOpen()
            Assert.Empty(CType(Mn.Comms.CommodityList("ESZ6"), Commodity).Trades.TradeList)
            Assert.Equal({"90.00", "5"}, {TS.LblTheo.Text, TS.LblPos.Text})
        Finally
            Mn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ChangingToAnAccountWithNoFillsEmptiesTheDailyGridAndCurrentTab()
        ' ACC2's order left out: it has no fills and no position in ESZ6.
        WriteData(DayOrders.Take(15).ToArray, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn, False)
            TS.DispGrid()
            Assert.Equal("1*", TS.GroupBox1.Controls("LB-000-000").Text)
            Mn.CBAccount.SelectedIndex = 1
            TS.NewAnalyzeTrades()
            TS.DispOpen()
            TS.DispGrid()
            Assert.Equal("", TS.GroupBox1.Controls("LB-000-000").Text)
            Assert.Empty(CType(Mn.Comms.CommodityList("ESZ6"), Commodity).Trades.TradeList)
            Assert.Equal("", TS.LblPos.Text)
        Finally
            Mn.Close()
        End Try
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("Asia/Kolkata")>
    Public Sub LogTradesWritesTheAccountsOrdersOfTheContract(ByVal Zone As String)
        UseZone(Zone)
        Dim OutFile As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "Trades-ESZ6-" & Now.ToString("yyyyMMdd") & ".csv")
        WriteData(DayOrders, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Dim Dismiss As New Windows.Forms.Timer With {.Interval = 200}
        ' Closes the "Trades written" message box.
        AddHandler Dismiss.Tick, Sub()
                                     For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
                                         If F.GetType.Name.Contains("MessageBox") Then F.Close()
                                     Next
                                 End Sub
        Try
            Dim TS As TradeSumm = OpenSumm(Mn)
            File.Delete(OutFile)
            TS.TabControl1.SelectedIndex = 1
            Dismiss.Start()
            TS.BtnLogTrades.PerformClick()
            Dim Lines As String() = File.ReadAllLines(OutFile)
            Assert.Equal("Previous position:,,,,,,1", Lines(0))
            ' The 15 orders of ACC1, in time order; ACC2's order is left out.
            Assert.Equal(18, Lines.Length)
            Assert.Equal(",4,SellShort,2,ESZ6,2,-2", Lines(6).Substring(Lines(6).IndexOf(",")))
            Assert.Equal(",5,CoverShort,2,ESZ6,2,2", Lines(7).Substring(Lines(7).IndexOf(",")))
            Assert.Equal(",11,Sell,3,ESZ6,3,-3", Lines(13).Substring(Lines(13).IndexOf(",")))
            ' Order 4 and trade 3, which its fill starts, at the local time, a half-hour offset too.
            Dim At As Date = Date.SpecifyKind(Mn.Ords.First(Function(O) O.ID.ToString = "4").Timestamp, DateTimeKind.Utc).ToLocalTime
            Assert.Equal(At.ToString, Lines(6).Remove(Lines(6).IndexOf(",")))
            Assert.Equal(At, CType(Mn.Comms.CommodityList("ESZ6"), Commodity).Trades.TradeList(2).StartTime)
        Finally
            UseZone(Nothing)
            Dismiss.Dispose()
            Mn.Close()
            File.Delete(OutFile)
        End Try
    End Sub

    <Fact>
    Public Sub CloseOpenPLAndPeriodOHLCEdges()
        WriteData(New String() {}, New String() {})
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn, False)
            Dim T0 As Date = Today.AddHours(10).AddMinutes(3).AddSeconds(20)
            Dim Fills As TradeSumm.NewFillStruct() = {Fill(T0, OrderSide.Buy, 1, 100), Fill(T0.AddSeconds(5), OrderSide.Buy, 1, 102),
                                                      Fill(T0.AddSeconds(9), OrderSide.Sell, 1, 103), Fill(T0, OrderSide.Sell, 2, 102)}
            Dim PL As TradeSumm.PLStruct
            ' The sell matches the newest buy (102): 1 point closed; the buy at 100 is open, 4 points at 104.
            PL = TS.CalcCloseOpenPL(Fills, 0, 2, 104)
            Assert.Equal(New Double() {4, 16, 1}, New Double() {PL.ClosePL, PL.OpenPL, PL.CloseCount})
            PL = TS.CalcCloseOpenPL(Fills, 0, 2, -999999)
            Assert.Equal(New Double() {4, 0}, New Double() {PL.ClosePL, PL.OpenPL})
            PL = TS.CalcCloseOpenPL(Fills, 3, 3, 101)
            Assert.Equal(New Double() {0, 8, 0}, New Double() {PL.ClosePL, PL.OpenPL, PL.CloseCount})
            PL = TS.CalcCloseOpenPL(Nothing, 0, 2, 104)
            Assert.Equal(New Double() {0, 0}, New Double() {PL.ClosePL, PL.OpenPL})

            ' 10:03:20 to 10:07:45: second bars in (10:03:20, 10:04:00] and (10:07:00, 10:07:45], minute
            ' bars from 10:04 up to but not 10:07. Bars outside have highs of 500 or more and lows of 1 or
            ' less; the high is the last second bar's, the low the 10:04:00 second bar's.
            Dim B As Date = Today.AddHours(10).AddMinutes(3)
            Dim X As New Commodity With {.Symbol = "X", .SecHist = New SecondHistory.SecondHistory("X", 1, 0.25), .MinHist = New LAHist.LAHist("X", 1, 0.25)}
            Dim Sec As Double(,) = {{20, 500, 1}, {40, 102, 98}, {60, 103, 80}, {120, 500, 1}, {240, 500, 1}, {265, 104, 96}, {285, 120, 95}, {286, 500, 1}}
            For i As Integer = 0 To Sec.GetLength(0) - 1
                X.SecHist.AddBar(New SecondHistory.SecondHistory.Bar With {.BarDtTm = B.AddSeconds(Sec(i, 0)), .Open = 100, .High = Sec(i, 1), .Low = Sec(i, 2), .Close = 100}, False)
            Next
            Dim Mins As Double(,) = {{0, 600, 0}, {1, 111, 89}, {3, 112, 88}, {4, 600, 0}}
            For i As Integer = 0 To Mins.GetLength(0) - 1
                X.MinHist.AddBar(New LAHist.LAHist.Bar With {.BarDtTm = B.AddMinutes(Mins(i, 0)), .Open = 100, .High = Mins(i, 1), .Low = Mins(i, 2), .Close = 100}, False)
            Next
            Dim P As TradeSumm.PeriodOHLCStruct = CType(TS.PeriodOHLC(X, T0, T0.AddSeconds(265)), TradeSumm.PeriodOHLCStruct)
            Assert.Equal(New Double() {120, 80}, New Double() {P.High, P.Low})
            ' Under a minute: second bars only, the 10:03:40 bar.
            P = CType(TS.PeriodOHLC(X, T0, T0.AddSeconds(30)), TradeSumm.PeriodOHLCStruct)
            Assert.Equal(New Double() {102, 98, 1}, New Double() {P.High, P.Low, P.NumBars})
            ' No bars: the sentinels.
            Dim E As New Commodity With {.SecHist = New SecondHistory.SecondHistory("E", 1, 0.25), .MinHist = New LAHist.LAHist("E", 1, 0.25)}
            P = CType(TS.PeriodOHLC(E, T0, T0.AddSeconds(265)), TradeSumm.PeriodOHLCStruct)
            Assert.Equal(New Double() {-999999, 999999}, New Double() {P.High, P.Low})
        Finally
            Mn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SaveWritesTheTradesAndLogsTheNextPass()
        Dim OutFile As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "ESZ6-" & Now.ToString("yyyy-MM-dd") & ".csv")
        Dim LogFile As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, Now.DayOfWeek.ToString.Substring(0, 3) & "Log.TXT")
        Dim Logged = Function() File.ReadAllLines(LogFile).Count(Function(L) L.Contains("Logging analysis for market: ESZ6"))
        WriteData(DayOrders, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        ' Accepts the save dialog (under Mono a managed form) with its default name, then closes
        ' the "Trades written" message box.
        Dim Accept As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler Accept.Tick, Sub()
                                    For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
                                        If F.GetType.Name = "DialogForm" Then F.AcceptButton.PerformClick()
                                        If F.GetType.Name.Contains("MessageBox") Then F.Close()
                                    Next
                                End Sub
        Try
            Dim TS As TradeSumm = OpenSumm(Mn)
            File.Delete(OutFile)
            TS.TabControl1.SelectedIndex = 1
            Dim Before As Integer = Logged()
            Accept.Start()
            TS.BtnSave.PerformClick()
            Dim Lines As String() = File.ReadAllLines(OutFile)
            Assert.Equal({"", "Date: " & Now.ToShortDateString, "Contract: ESZ6 - E-mini S&P 500",
                          "Trade No.,Time,MFE,MAE,BSO,Max Pos,TIT,TSB,Gain/Loss,Running P/L",
                          "1,00:00:00,0,0,0,1,00:00:00,00:00:00,-4,-4"}, Lines.Take(5))
            ' Running P/L -4, 0, -4, 12, 20, 22; the time of day left out.
            Assert.Equal(10, Lines.Length)
            Assert.Equal("4,18,8,10,2,00:05:00,00:02:50,16,12", Lines(7).Remove(1, 9))
            Assert.Equal("6,3,1,2,-1,00:01:40,00:00:00,2,22", Lines(9).Remove(1, 9))
            ' The next pass logs once; the one after does not.
            TS.NewAnalyzeTrades()
            Assert.Equal(Before + 1, Logged())
            TS.NewAnalyzeTrades()
            Assert.Equal(Before + 1, Logged())
        Finally
            Accept.Dispose()
            Mn.Close()
            File.Delete(OutFile)
        End Try
    End Sub

    <Fact>
    Public Sub StayOnTopAndTheMovedPositionIsSaved()
        WriteData(DayOrders, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn, False)
            TS.CBStayontop.Checked = True
            Assert.True(TS.TopMost)
            TS.CBStayontop.Checked = False
            Assert.False(TS.TopMost)
            ' Stored on the next TimerPop and read back from the file.
            TS.Location = New Point(123, 77)
            Dim Saved As SavedMktClass.SavedMkt = CType(Mn.SavedMkts.SavedMktList("ESZ6"), SavedMktClass.SavedMkt)
            Pump(Function() Saved.LocX = 123, 3)
            Saved = CType(New SavedMktClass().SavedMktList("ESZ6"), SavedMktClass.SavedMkt)
            Assert.Equal({123, 77}, {Saved.LocX, Saved.Locy})
            ' Closed and opened again, the summary comes back there.
            TS.Close()
            Mn.BtnOpen.PerformClick()
            TS = Application.OpenForms.OfType(Of TradeSumm).First
            Assert.Equal(New Point(123, 77), TS.Location)
        Finally
            Mn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DailyRowsScrollAndRefitToTheHeight()
        WriteData(DayOrders, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn, False)
            Dim Rows = Function() TS.GroupBox1.Controls.Cast(Of Control).Count(Function(C) C.Name Like "LB-###-000")
            TS.TabControl1.SelectedIndex = 1
            ' BtnDn keeps its distance K from the bottom; rows are (BtnDn's Y - 58) \ 23: BtnDn at 183
            ' gives 5 rows for the 6 trades, at 344 12 rows.
            Dim K As Integer = TS.ClientSize.Height - TS.BtnDn.Top
            TS.ClientSize = New Size(TS.ClientSize.Width, K + 183)
            Assert.Equal(5, Rows())
            TS.BtnDn.PerformClick()
            TS.BtnDn.PerformClick()
            Assert.Equal("3", TS.GroupBox1.Controls("LB-000-000").Text)
            TS.BtnUp.PerformClick()
            Assert.Equal("2", TS.GroupBox1.Controls("LB-000-000").Text)
            TS.ClientSize = New Size(TS.ClientSize.Width, K + 344)
            Assert.Equal(12, Rows())
        Finally
            Mn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TimerPopRefreshesAndClosingTheMainWindowClosesTheSummary()
        ' A sell of 2 @ 101 five seconds after logon closes the open long: 104 + 202 - 303 = 3
        ' points, 12 ticks.
        WriteData(DayOrders.Concat({"17,Sell,2,101,5"}).ToArray, DayTicks, "ACC1,ESZ6,1,101")
        Dim Mn As MainForm = SignOn()
        Try
            Dim TS As TradeSumm = OpenSumm(Mn, False)
            Dim Trades As List(Of TradeClass.Trade) = Nothing
            Assert.Equal(6, CType(Mn.Comms.CommodityList("ESZ6"), Commodity).Trades.TradeList.Count)
            Pump(Function()
                     Trades = CType(Mn.Comms.CommodityList("ESZ6"), Commodity).Trades.TradeList
                     Return Trades.Count = 7
                 End Function)
            Assert.Equal(7, Trades.Count)
            Assert.Equal(12, Trades(6).PL)
            Assert.Equal("", TS.LblPos.Text)
            Mn.Close()
            Assert.True(TS.IsDisposed)
        Finally
            If Not Mn.IsDisposed Then Mn.Close()
        End Try
    End Sub

    Private Shared Function Fill(ByVal T As Date, ByVal Side As OrderSide, ByVal Qty As Integer, ByVal Price As Double) As TradeSumm.NewFillStruct
        Return New TradeSumm.NewFillStruct With {.FillTime = T, .Side = Side, .Qty = Qty, .Price = Price}
    End Function
End Class
